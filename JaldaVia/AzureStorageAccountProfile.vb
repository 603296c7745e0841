''' <summary>
''' Holds values only; unassigned strings stay Nothing and AccountType stays 0.
''' </summary>
Public Class AzureStorageAccountProfile
    Public Property AccountType As Integer
    Public Property AccountName As String
    Public Property AccessName As String
    Public Property Reg1 As String
    Public Property Reg2 As String
    ''' <summary>Values of AccountType; 0 is blob storage (the file-IO service sets 0 for an Azure blob path).</summary>
    Public Enum eAccountType
        Blob = 0
    End Enum

End Class
