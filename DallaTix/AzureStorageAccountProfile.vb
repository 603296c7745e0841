' Holds a storage account's type, account name, access name and two further string settings, with
' no validation or defaults beyond the language's own.
Imports PelneVex.MELRADEXEnums
Imports MELRADEXFileIOShared

Public Class AzureStorageAccountProfile
    Public Property AccountType() As Integer
    Public Property AccountName() As String
    Public Property AccessName() As String
    Public Property Reg1() As String
    Public Property Reg2() As String
End Class
