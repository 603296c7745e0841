Imports System.IO
Imports Xunit
Imports DorleTra
Imports WelreRix
Imports SyncSQLDBLib
Imports SyncDBLib

''' <summary>The database class of the newer programs and the DataSet access of the older ones.</summary>
<Collection("cMELRADEX")>
Public Class SyncSQLDBTests

    <Fact>
    Public Sub CreateNewDatabase_WritesTheControlValues()
        Init()
        Dim Name As String = NewDatabaseName()
        Dim db As New SyncSQLDB(cMELRADEX)
        db.CreateNewDatabase(Server, Name, "C:\Data\" & Name & ".mdf", User, Password, Nothing)
        Assert.Null(db.ValidateDB(SyncSQLDB.ValidateDB_Options.None, New DbMRUItem With {.SQLInstanceName = Server, .DatabaseName = Name, .Register1 = MELRADEXLicenseLib4.MELRADEXCrypto.Symmetric.TranslateTo(User, 1), .Register2 = MELRADEXLicenseLib4.MELRADEXCrypto.Symmetric.TranslateTo(Password, 2)}, Nothing))
        Assert.Equal(84, db.ControlValueGet("DBVersion", 0))
        Assert.NotEqual(Guid.Empty, db.ControlValueGet("DatabaseGuid", Guid.Empty))
        Assert.Equal(cMELRADEX.ProductName, db.ControlValueGet("ProductName", ""))
    End Sub

    <Fact>
    Public Sub CreateNewDatabase_OverUserTables_IsRefused()
        Init()
        Dim Name As String = NewModelDatabase()
        Dim ex = Assert.ThrowsAny(Of Exception)(Sub() Call New SyncSQLDB(cMELRADEX).CreateNewDatabase(Server, Name, "C:\Data\" & Name & ".mdf", User, Password, Nothing))
        Assert.Contains("contains user tables", ex.Message)
    End Sub

    <Fact>
    Public Sub DataSet_FillsAndUpdatesATable_AndReadsAControlValue()
        Init()
        Dim Name As String = NewModelDatabase()
        Using ctx = NewContext(Name)
            ctx.Servers.Add(New SyncSQLDBLib.Server With {.ServerId = 3, .ServerName = "Server3", .AlterDate = Date.UtcNow, .DateChecked = Date.UtcNow})
            EntityHelper.SaveChanges(ctx, ProviderConnectionString(Name))
        End Using
        Using ado As New SyviRel.MELRADEXAdoNet(cMELRADEX)
            ado.DBInfoFolder = Path.Combine(Path.GetTempPath(), Name) & Path.DirectorySeparatorChar
            ado.Register1 = MELRADEXLicenseLib4.MELRADEXCrypto.Symmetric.TranslateTo(User, 1)
            ado.Register2 = MELRADEXLicenseLib4.MELRADEXCrypto.Symmetric.TranslateTo(Password, 2)
            ado.SaveConnectionInfo("", "", "", Server, Name)
            Dim dba As New SyncDBAccess(cMELRADEX, ado)
            dba.DataAdapterInit(dba.Tables.Servers, True)
            dba.DataAdapterFill(dba.Tables.Servers)
            dba.Tables.Servers.FindByServerId(3).ServerName = "Renamed"
            Assert.Equal(1, dba.DataAdapterUpdate(dba.Tables.Servers))
            dba.DataAdapterFill(dba.Tables.Servers)
            Assert.Equal("Renamed", dba.Tables.Servers.FindByServerId(3).ServerName)
            Assert.Equal(2, dba.ControlValueGet("DefaultPriorityId", 0))
        End Using
    End Sub
End Class
