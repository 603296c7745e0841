Imports DorleTra

' Data of the SQL Server browse, backup and restore calls (010 FenraLia).

''' <summary>
''' A browse request (SQL servers, their databases, a staging path) and its answer in
''' EnumeratedObjects (one named database comes as an Object() holding its MELRADEXSqlDatabase).
''' </summary>
<DataContract(), KnownType(GetType(SPISQLServer())), KnownType(GetType(MELRADEXSqlDatabase())), KnownType(GetType(MELRADEXSqlBackupFile())), KnownType(GetType(SqlFileItem())), KnownType(GetType(Object())),
 KnownType(GetType(MELRADEXSqlDatabase))>
Public Class BrowseRequest
    Public Enum RequestTypes
        None = 0
        SQLServerBrowseFirst
        SQLServerBrowseNext
        SQLServerBrowseClose
        SQLDBBrowseFirst
        SQLDBBrowseNext
        SQLDBBrowseClose
        SQLStagingBrowseFirst
        SQLStagingBrowseNext
        SQLStagingBrowseClose
        ' 009's names: one database's details are 010's database browse with Path set (its first
        ' request); the objects browse keeps its own number, which 010 has no branch for.
        SPI_drpDown_SQLDatabase = SQLDBBrowseFirst
        SPI_drpDown_SqlDbObjects = 11
    End Enum

    <Flags()> Public Enum BrowseFlags
        SPI_browseFlag_None = 0
        LastItemInDirectory = &H1
        OnlyLocalServers = &H2
        UseSQLServerAuth = &H4
        ' 009's name: database-only authentication is SQL Server authentication (SQL_DBAuthenticationCodes).
        SPI_browseFlag_SqlDBOnly = UseSQLServerAuth
    End Enum

    <DataMember()> Public RequestId As Guid
    <DataMember()> Public RequestType As RequestTypes
    <DataMember()> Public Flags As BrowseFlags
    <DataMember()> Public Path As String
    <DataMember()> Public SQLServer As String
    <DataMember()> Public SQLDb As String
    <DataMember()> Public NumberToReturn As Integer
    <DataMember()> Public AgentReg1 As String
    <DataMember()> Public AgentReg2 As String
    <DataMember()> Public SQLReg1 As String
    <DataMember()> Public SQLReg2 As String
    ''' <summary>What was found: an array of SPISQLServer, MELRADEXSqlDatabase, ... (see KnownType).</summary>
    <DataMember()> Public EnumeratedObjects As Object
    <DataMember()> Public ExceptionData As MELRADEXExceptionData
    <DataMember()> Public ViaServiceBus As Boolean
End Class

''' <summary>A SQL Server instance found on the network.</summary>
<DataContract()> Public Class SPISQLServer
    <DataMember()> Public Name As String
    <DataMember()> Public Server As String
    <DataMember()> Public Instance As String
    <DataMember()> Public Version As String
    <DataMember()> Public IsClustered As Boolean
    <DataMember()> Public IsLocal As Boolean
End Class

''' <summary>A database of a SQL Server, with its files and backup history.</summary>
<DataContract()> Public Class MELRADEXSqlDatabase
    <DataMember()> Public DBName As String
    <DataMember()> Public Status As Integer
    <DataMember()> Public LastBkupDate As DateTime
    <DataMember()> Public LastDiffBackupDate As DateTime
    <DataMember()> Public LastLogBackupDate As DateTime
    <DataMember()> Public FileList As SqlFileItem()
    <DataMember()> Public BackupFileList As MELRADEXSqlBackupFile()
End Class

''' <summary>A data or log file of a database.</summary>
<DataContract()> Public Class SqlFileItem
    <DataMember()> Public LogicalName As String
    <DataMember()> Public FileName As String
    <DataMember()> Public GroupName As String
    <DataMember()> Public IsLogFile As Boolean
    ''' <summary>The worker's: the file's flags and the root path row that records it.</summary>
    <DataMember()> Public Flags As Integer
    <DataMember()> Public RootPathId As Guid
End Class

''' <summary>A backup (or restore) in a database's history.</summary>
<DataContract()> Public Class MELRADEXSqlBackupFile
    <DataMember()> Public DataBaseName As String
    <DataMember()> Public ServerName As String
    <DataMember()> Public BkupFileName As String
    <DataMember()> Public StagingPath As String
    <DataMember()> Public BackupDate As DateTime
    <DataMember()> Public RestoredDate As DateTime
    <DataMember()> Public BackupType As Integer
    <DataMember()> Public RestoreType As String
    <DataMember()> Public FirstLSN As Decimal
    <DataMember()> Public LastLSN As Decimal
    <DataMember()> Public DatabaseBackupLSN As Decimal
    <DataMember()> Public MediaCount As Integer
    <DataMember()> Public FromSQLServer As Boolean
    <DataMember()> Public FileItems As SqlFileItem()
End Class
