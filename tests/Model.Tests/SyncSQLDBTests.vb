Imports System.IO
Imports Xunit
Imports DorleTra
Imports WelreRix
Imports SyncSQLDBLib
Imports SyncDBLib

''' <summary>The database class of the newer programs and the DataSet access of the older ones.</summary>
<Collection("cMELRADEX")>
Public Class SyncSQLDBTests

    ''' <summary>
    ''' CreateNewDatabase builds its own schema here; NewModelDatabase is not used.
    ''' </summary>
    <Fact>
    Public Sub CreateNewDatabase_WritesTheControlValues()
        Init()
        ' Only a name: the database itself is created by CreateNewDatabase.
        Dim Name As String = NewDatabaseName()
        Dim db As New SyncSQLDB(cMELRADEX)
        ' The .mdf path is handed to the server as it stands.
        db.CreateNewDatabase(Server, Name, "C:\Data\" & Name & ".mdf", User, Password, Nothing)
        ' ValidateDB returns Nothing when the database passes. The login is given the way the
        ' programs store it: the user encrypted with key 1, the password with key 2.
        Assert.Null(db.ValidateDB(SyncSQLDB.ValidateDB_Options.None, New DbMRUItem With {.SQLInstanceName = Server, .DatabaseName = Name, .Register1 = MELRADEXLicenseLib4.MELRADEXCrypto.Symmetric.TranslateTo(User, 1), .Register2 = MELRADEXLicenseLib4.MELRADEXCrypto.Symmetric.TranslateTo(Password, 2)}, Nothing))
        ' Per these asserts, creation stores DBVersion 84, a non-empty DatabaseGuid and the common
        ' instance's product name.
        Assert.Equal(84, db.ControlValueGet("DBVersion", 0))
        Assert.NotEqual(Guid.Empty, db.ControlValueGet("DatabaseGuid", Guid.Empty))
        Assert.Equal(cMELRADEX.ProductName, db.ControlValueGet("ProductName", ""))
    End Sub

    <Fact>
    Public Sub CreateNewDatabase_OverUserTables_IsRefused()
        Init()
        ' NewModelDatabase already holds the model's tables, so CreateNewDatabase must refuse to
        ' create over it.
        Dim Name As String = NewModelDatabase()
        Dim ex = Assert.ThrowsAny(Of Exception)(Sub() Call New SyncSQLDB(cMELRADEX).CreateNewDatabase(Server, Name, "C:\Data\" & Name & ".mdf", User, Password, Nothing))
        Assert.Contains("contains user tables", ex.Message)
    End Sub

    <Fact>
    Public Sub DataSet_FillsAndUpdatesATable_AndReadsAControlValue()
        Init()
        Dim Name As String = NewModelDatabase()
        Using ctx = NewContext(Name)
            ' The server row is saved through the entity model, so the DataSet side has a row to
            ' fill.
            ctx.Servers.Add(New SyncSQLDBLib.Server With {.ServerId = 3, .ServerName = "Server3", .AlterDate = Date.UtcNow, .DateChecked = Date.UtcNow})
            EntityHelper.SaveChanges(ctx, ProviderConnectionString(Name))
        End Using
        Using ado As SyviRel.MELRADEXAdoNet = NewModelAdoNet(Name)
            Dim dba As New SyncDBAccess(cMELRADEX, ado)
            dba.DataAdapterInit(dba.Tables.Servers, True)
            dba.DataAdapterFill(dba.Tables.Servers)
            dba.Tables.Servers.FindByServerId(3).ServerName = "Renamed"
            ' Update writes back the one changed row.
            Assert.Equal(1, dba.DataAdapterUpdate(dba.Tables.Servers))
            ' Filling again reads the name back from the database rather than from the edited row.
            dba.DataAdapterFill(dba.Tables.Servers)
            Assert.Equal("Renamed", dba.Tables.Servers.FindByServerId(3).ServerName)
            ' The value written by DBInitialize is visible through the DataSet side as well.
            Assert.Equal(2, dba.ControlValueGet("DefaultPriorityId", 0))
        End Using
    End Sub

    <Fact>
    Public Sub CreateNewDatabase_ASecondOnTheSameInstance_IsCreated()
        Init()
        Dim First As String = NewDatabaseName()
        ' Both names are on the same instance; creating the second must succeed after the first.
        Dim Second As String = NewDatabaseName()
        Dim db As New SyncSQLDB(cMELRADEX)
        db.CreateNewDatabase(Server, First, "C:\Data\" & First & ".mdf", User, Password, Nothing)
        db.CreateNewDatabase(Server, Second, "C:\Data\" & Second & ".mdf", User, Password, Nothing)
        Assert.Null(db.ValidateDB(SyncSQLDB.ValidateDB_Options.None, New DbMRUItem With {.SQLInstanceName = Server, .DatabaseName = Second, .Register1 = MELRADEXLicenseLib4.MELRADEXCrypto.Symmetric.TranslateTo(User, 1), .Register2 = MELRADEXLicenseLib4.MELRADEXCrypto.Symmetric.TranslateTo(Password, 2)}, Nothing))
        ' After validating the second database, its control value reads the same version.
        Assert.Equal(84, db.ControlValueGet("DBVersion", 0))
    End Sub

    <Fact>
    Public Sub ControlNumIncrement_HandsOutTheLastNumberOfABlock()
        Init()
        Dim Name As String = NewDatabaseName()
        Dim db As New SyncSQLDB(cMELRADEX)
        db.CreateNewDatabase(Server, Name, "C:\Data\" & Name & ".mdf", User, Password, Nothing)
        Dim LastNum As Integer = 0
        Dim EndOfRange As Integer = 0
        ' LastNum and EndOfRange carry the current block between calls. With block size 2 the
        ' calls return 1, 2, 3: the block's last number, 2, is handed out before a new block is
        ' taken.
        Assert.Equal(1, db.ControlNumIncrement("TestId", 2, False, LastNum, EndOfRange))
        Assert.Equal(2, db.ControlNumIncrement("TestId", 2, False, LastNum, EndOfRange))
        Assert.Equal(3, db.ControlNumIncrement("TestId", 2, False, LastNum, EndOfRange))
    End Sub

    <Fact>
    Public Sub DataSet_ControlNumIncrement_HandsOutTheLastNumberOfABlock()
        Init()
        Using ado As SyviRel.MELRADEXAdoNet = NewModelAdoNet(NewModelDatabase())
            Dim dba As New SyncDBAccess(cMELRADEX, ado)
            Dim NextNum As Integer = 0
            Dim EndOfRange As Integer = 0
            ' The same sequence on the DataSet side, starting from a model database.
            Assert.Equal(1, dba.ControlNumIncrement("TestId", 2, False, NextNum, EndOfRange))
            Assert.Equal(2, dba.ControlNumIncrement("TestId", 2, False, NextNum, EndOfRange))
            Assert.Equal(3, dba.ControlNumIncrement("TestId", 2, False, NextNum, EndOfRange))
        End Using
    End Sub

    <Fact>
    Public Sub DataSet_ControlNumIncrement_NearTheIntegerMaximum_RestartsFromOne()
        Init()
        Dim ado As SyviRel.MELRADEXAdoNet = NewModelAdoNet(NewModelDatabase())
        Dim dba As New SyncDBAccess(cMELRADEX, ado)
        ' Starts the counter one below Integer.MaxValue.
        Assert.True(dba.ControlValueSet("TestTop", Integer.MaxValue - 1))
        ' Runs on a task with a 30-second limit, so a call that never returns fails the test
        ' instead of blocking the run. From Integer.MaxValue - 1 the call returns 2 and stores 2.
        Dim Incremented = Task.Run(Function() dba.ControlNumIncrement("TestTop"))
        Assert.True(Incremented.Wait(TimeSpan.FromSeconds(30)), "ControlNumIncrement did not return")
        Assert.Equal(2, Incremented.Result)
        Assert.Equal(2, dba.ControlValueGet("TestTop", 0))
        ' Disposed only after the call has returned: a call still retrying holds the lock that
        ' Dispose waits for.
        ado.Dispose()
    End Sub

    ''' <summary>The DataSet side's connection to the model database Name.</summary>
    Private Shared Function NewModelAdoNet(Name As String) As SyviRel.MELRADEXAdoNet
        ' A DataSet connection to an existing database, built without creating anything.
        Dim ado As New SyviRel.MELRADEXAdoNet(cMELRADEX)
        ' The connection info is kept in a per-database folder under the temp path, so tests do
        ' not share it.
        ado.DBInfoFolder = Path.Combine(Path.GetTempPath(), Name) & Path.DirectorySeparatorChar
        ' Same encryption keys as the entity-model tests: 1 for the user, 2 for the password.
        ado.Register1 = MELRADEXLicenseLib4.MELRADEXCrypto.Symmetric.TranslateTo(User, 1)
        ado.Register2 = MELRADEXLicenseLib4.MELRADEXCrypto.Symmetric.TranslateTo(Password, 2)
        ' The server and the database name are the last two arguments; the first three are empty.
        ado.SaveConnectionInfo("", "", "", Server, Name)
        Return ado
    End Function
End Class
