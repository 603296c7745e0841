''' <summary>
''' The connection settings of one database: SQL instance, failover partner, database name and
''' the SQL login (Register1) and password (Register2); an empty Register2 means Windows
''' authentication.
''' </summary>
Public Class DbMRUItem
    Public Property DatabaseName As String
    Public Property Register1 As String
    Public Property Register2 As String
    Public Property SQLFailoverPartner As String
    Public Property SQLInstanceName As String
End Class
