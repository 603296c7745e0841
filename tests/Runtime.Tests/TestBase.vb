Imports DorleTra

''' <summary>
''' What these tests need beside Model.Tests' TestBase (compiled in here too): the DataSet access of
''' the older programs on a database.
''' </summary>
Public Module RuntimeTestBase
    ''' <summary>The DataSet access of the older programs on a database, through a wrapper of its own.</summary>
    Public Function NewDBAccess(Name As String) As SyncDBLib.SyncDBAccess
        Dim ado As New SyviRel.MELRADEXAdoNet(cMELRADEX)
        ado.DBInfoFolder = IO.Path.Combine(IO.Path.GetTempPath(), Name) & IO.Path.DirectorySeparatorChar
        ado.Register1 = MELRADEXLicenseLib4.MELRADEXCrypto.Symmetric.TranslateTo(User, 1)
        ado.Register2 = MELRADEXLicenseLib4.MELRADEXCrypto.Symmetric.TranslateTo(Password, 2)
        ado.SaveConnectionInfo("", "", "", Server, Name)
        Return New SyncDBLib.SyncDBAccess(cMELRADEX, ado)
    End Function
End Module
