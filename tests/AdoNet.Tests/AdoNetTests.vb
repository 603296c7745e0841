Imports System.Data.SqlClient
Imports System.IO
Imports DorleTra
Imports SyviRel
Imports Xunit

''' <summary>
''' The test database on the SQL Server stand-in (started by .ci/run), made once for the class:
''' the control table as the model declares it (029 MELRADEX_Control) and a table of items; and
''' the saved connection file (SQL login) that every test's wrapper is opened from.
''' </summary>
Public Class AdoNetDatabase
    ' The stand-in's start script (stubs/SqlServerStandIn/start.sh) takes the same variables and defaults.
    Public ReadOnly Server As String = "127.0.0.1," & If(Environment.GetEnvironmentVariable("SQLSTANDIN_PORT"), "1433")
    ''' <summary>
    ''' The login is read from the environment, with these defaults when the variables are unset.
    ''' </summary>
    Public ReadOnly User As String = If(Environment.GetEnvironmentVariable("SQLSTANDIN_USER"), "sa")
    Public ReadOnly Password As String = If(Environment.GetEnvironmentVariable("SQLSTANDIN_PASSWORD"), "StandIn_Pass1")
    ''' <summary>
    ''' A constant, so the tests can compare it with the database that the opened connection
    ''' reports.
    ''' </summary>
    Public Const DBName As String = "AdoNetTests"
    ''' <summary>
    ''' One folder per test process, so parallel runs don't read each other's connection file. The
    ''' trailing separator is part of the value handed to the wrapper.
    ''' </summary>
    Public ReadOnly InfoFolder As String = Path.Combine(Path.GetTempPath(), "AdoNetTests" & Process.GetCurrentProcess().Id) & Path.DirectorySeparatorChar

    ''' <summary>
    ''' xUnit builds this once for AdoNetTests and shares it among its facts. The database is
    ''' therefore dropped and made anew each run, and each fact inserts its own ItemIds so that the
    ''' primary key never clashes.
    ''' </summary>
    Public Sub New()
        TestBase.Init()
        ' Connects to master, since the test database may not exist yet.
        Using cn As New SqlConnection(String.Format("Data Source={0};Initial Catalog=master;User ID={1};Password={2};Pooling=False", Server, User, Password))
            cn.Open()
            Using cmd As New SqlCommand("SELECT count(*) FROM sys.databases WHERE name = @name", cn)
                cmd.Parameters.AddWithValue("@name", DBName)
                If CInt(cmd.ExecuteScalar()) > 0 Then
                    ' The name is joined into the text because DROP DATABASE and CREATE DATABASE
                    ' take no parameter for a database name.
                    cmd.CommandText = "DROP DATABASE " & DBName
                    cmd.ExecuteNonQuery()
                End If
            End Using
            Using cmd As New SqlCommand("CREATE DATABASE " & DBName, cn)
                cmd.ExecuteNonQuery()
            End Using
        End Using

        ' The connection file as the database utility writes it: the login encrypted.
        Using ado As New MELRADEXAdoNet(MELRADEXCommonSource.cMELRADEX)
            ado.DBInfoFolder = InfoFolder
            ' The login is given to the wrapper encoded with TranslateTo (keys 1 and 2), not as
            ' plain text.
            ado.Register1 = MELRADEXLicenseLib4.MELRADEXCrypto.Symmetric.TranslateTo(User, 1)
            ado.Register2 = MELRADEXLicenseLib4.MELRADEXCrypto.Symmetric.TranslateTo(Password, 2)
            ' Sets server and database. WriteConnectionInfo then writes them with the login into
            ' InfoFolder, where Open reads them back.
            ado.SaveConnectionInfo("", "", "", Server, DBName)
            ado.WriteConnectionInfo("", "")
            ado.ExecuteCmd("CREATE TABLE MELRADEX_Control (ItemName nvarchar(255) NOT NULL PRIMARY KEY, ItemDescription nvarchar(255) NULL, StringValue nvarchar(255) NULL, IntegerValue int NULL, Integer2Value int NULL, CurrencyValue money NULL, FloatValue float NULL, DateValue datetime NULL, AlterDate datetime NULL, AlterUser nvarchar(255) NULL)")
            ' ItemId is the primary key. Rows.Find in the adapter tests needs a key on the filled
            ' table.
            ado.ExecuteCmd("CREATE TABLE Items (ItemId int NOT NULL PRIMARY KEY, Name nvarchar(100) NULL, Amount int NULL)")
        End Using
    End Sub

    ''' <summary> A wrapper as a program makes one: the saved connection file read by SaveConnectionInfo. </summary>
    Public Function Open() As MELRADEXAdoNet
        ' Each fact gets a fresh wrapper set up only from the file the fixture wrote.
        Dim ado As New MELRADEXAdoNet(MELRADEXCommonSource.cMELRADEX)
        ado.DBInfoFolder = InfoFolder
        ado.SaveConnectionInfo()
        Return ado
    End Function
End Class

''' <summary>
''' xUnit runs these facts one after another, in no set order, so each one works only on its own
''' rows.
''' </summary>
Public Class AdoNetTests
    Implements IClassFixture(Of AdoNetDatabase)

    Private ReadOnly Db As AdoNetDatabase

    Public Sub New(Db As AdoNetDatabase)
        Me.Db = Db
    End Sub

    <Fact>
    Public Sub OpensTheSavedDatabaseWithItsSqlLogin()
        Using ado = Db.Open()
            Dim opened As Boolean
            ' 0 is the success result. opened comes back True.
            Assert.Equal(0, ado.OpenDatabase("", opened, True))
            Assert.True(opened)
            Assert.True(ado.IsSqlServer)
            Assert.True(ado.IsSqlServer2005)
            Assert.Equal(AdoNetDatabase.DBName, ado.SQLDBConnection.Database)
            ado.CloseDB(False)
        End Using
    End Sub

    <Fact>
    Public Sub ControlValuesRoundTripAndRefuseAStaleOriginal()
        Using ado = Db.Open()
            ' An item not yet in the control table gives the default passed in.
            Assert.Equal("none", ado.ControlValueGet("Test.Text", "none"))
            Assert.True(ado.ControlValueSet("Test.Text", "first"))
            Assert.Equal("first", ado.ControlValueGet("Test.Text", "none"))
            Dim original As String = "first"
            ' The third argument is the value the caller last read. The set goes ahead only while
            ' the stored value still equals it.
            Assert.True(ado.ControlValueSet("Test.Text", "second", original))
            ' Another writer changed the value since "first" was read: refused, and told the stored value.
            original = "first"
            ' Trace: stored is "second" and the caller claims "first", so nothing is written,
            ' False comes back, and original becomes "second" for a retry.
            Assert.False(ado.ControlValueSet("Test.Text", "third", original))
            Assert.Equal("second", original)
            Assert.Equal("second", ado.ControlValueGet("Test.Text", "none"))

            Assert.True(ado.ControlValueSet("Test.Number", 5))
            ' Same with integers: stored 5, claimed 4, so the set is refused and originalNumber
            ' becomes 5. The retry with 5 succeeds and stores 6.
            Dim originalNumber As Integer = 4
            Assert.False(ado.ControlValueSet("Test.Number", 6, originalNumber))
            Assert.Equal(5, originalNumber)
            Assert.True(ado.ControlValueSet("Test.Number", 6, originalNumber))
            Assert.Equal(6, ado.ControlValueGet("Test.Number", 0))
        End Using
    End Sub

    <Fact>
    Public Sub ExecutesWithParametersAndFillsATable()
        Using ado = Db.Open()
            Dim none As Object = Nothing
            ' The apostrophe arrives intact because it goes in as a parameter, not in the SQL
            ' text. 1 is the count of rows inserted, and False (unlike the True in the count query
            ' below) asks for no scalar.
            Assert.Equal(1, ado.ExecuteCmd("INSERT INTO Items (ItemId, Name, Amount) VALUES (@Id, @Name, @Amount)", CommandType.Text, 600, New Object() {101, "it's", 7}, New String() {"@Id", "@Name", "@Amount"}, none, False))
            Dim dt As DataTable = Nothing
            ado.FillDataTable("SELECT Name, Amount FROM Items WHERE ItemId = @Id", True, dt, CommandType.Text, 600, New Object() {101}, New String() {"@Id"})
            Assert.Equal(1, dt.Rows.Count)
            Assert.Equal("it's", dt.Rows(0)("Name"))
            Assert.Equal(7, CInt(dt.Rows(0)("Amount")))
        End Using
    End Sub

    <Fact>
    Public Sub UpdatesADataSetTableThroughItsAdapter()
        Using ado = Db.Open()
            Dim none As Object = Nothing
            ' Values and names are Nothing, so the row comes from the literal SQL alone.
            ado.ExecuteCmd("INSERT INTO Items (ItemId, Name, Amount) VALUES (201, 'old', 1)", CommandType.Text, 600, Nothing, Nothing, none, False)
            Dim ds As New DataSet()
            Dim tbl As DataTable = ds.Tables.Add("Items")
            Dim daSQL As SqlDataAdapter = Nothing
            Dim daOle As OleDb.OleDbDataAdapter = Nothing
            ado.DataAdapterInit(tbl, True, daSQL, daOle, True)
            ado.DataAdapterFill(tbl, ds, daSQL, daOle)
            ' Rows.Find needs a primary key on the table, so the fill must have brought ItemId's
            ' key over.
            tbl.Rows.Find(201)("Name") = "new"
            tbl.Rows.Add(202, "added", 2)
            ' 2 counts one changed row (201) and one added row (202).
            Assert.Equal(2, ado.DataAdapterUpdate(tbl, daSQL, daOle))

            Dim dt As DataTable = Nothing
            ado.FillDataTable("SELECT ItemId, Name FROM Items WHERE ItemId IN (201, 202) ORDER BY ItemId", True, dt)
            Assert.Equal("new", dt.Rows(0)("Name"))
            Assert.Equal("added", dt.Rows(1)("Name"))
        End Using
    End Sub

    <Fact>
    Public Sub AStaleRowUndoesTheWholeUpdate()
        Using ado = Db.Open()
            Dim none As Object = Nothing
            ado.ExecuteCmd("INSERT INTO Items (ItemId, Name, Amount) VALUES (401, 'a', 1)", CommandType.Text, 600, Nothing, Nothing, none, False)
            ado.ExecuteCmd("INSERT INTO Items (ItemId, Name, Amount) VALUES (402, 'b', 1)", CommandType.Text, 600, Nothing, Nothing, none, False)
            Dim ds As New DataSet()
            Dim tbl As DataTable = ds.Tables.Add("Items")
            Dim daSQL As SqlDataAdapter = Nothing
            Dim daOle As OleDb.OleDbDataAdapter = Nothing
            ' The select limits the table to 401 and 402, so rows left in Items by other facts
            ' take no part in the update.
            ado.DataAdapterInit(tbl, True, daSQL, daOle, True, "SELECT * FROM Items WHERE ItemId IN (401, 402) ORDER BY ItemId")
            ado.DataAdapterFill(tbl, ds, daSQL, daOle)
            ' Another writer changes 402 after it was read: its update finds no row.
            ado.ExecuteCmd("UPDATE Items SET Name = 'other' WHERE ItemId = 402", CommandType.Text, 600, Nothing, Nothing, none, False)
            tbl.Rows.Find(401)("Name") = "new"
            tbl.Rows.Find(402)("Name") = "new"
            ' The update of 402 matches on the values as read ('b'), finds 'other' instead, and
            ' changes no row, so the adapter throws.
            Assert.Throws(Of DBConcurrencyException)(Function() ado.DataAdapterUpdate(tbl, daSQL, daOle))

            Dim dt As DataTable = Nothing
            ado.FillDataTable("SELECT Name FROM Items WHERE ItemId IN (401, 402) ORDER BY ItemId", True, dt)
            ' 401 is still 'a' although it came before 402: the whole update was undone, and no
            ' transaction is left open.
            Assert.Equal("a", dt.Rows(0)("Name"))
            Assert.Equal("other", dt.Rows(1)("Name"))
            Assert.False(ado.TransactionActive)
        End Using
    End Sub

    <Fact>
    Public Sub ARolledBackTransactionLeavesNoRow()
        Using ado = Db.Open()
            Dim none As Object = Nothing
            ado.BeginTransaction()
            ado.ExecuteCmd("INSERT INTO Items (ItemId, Name) VALUES (301, 'rolled back')", CommandType.Text, 600, Nothing, Nothing, none, False)
            ado.RollbackTransaction()
            ado.BeginTransaction()
            ado.ExecuteCmd("INSERT INTO Items (ItemId, Name) VALUES (302, 'committed')", CommandType.Text, 600, Nothing, Nothing, none, False)
            ado.CommitTransaction()
            Assert.False(ado.TransactionActive)
            Dim count As Object = Nothing
            ' True here puts the scalar result into count. Only 302 exists, so the count is 1.
            ado.ExecuteCmd("SELECT count(*) FROM Items WHERE ItemId IN (301, 302)", CommandType.Text, 600, Nothing, Nothing, count, True)
            Assert.Equal(1, CInt(count))
        End Using
    End Sub

    <Fact>
    Public Sub AWrongPasswordGivesTheLoginError()
        Using ado = Db.Open()
            ' Only this wrapper's encoded password is replaced. Server and database are set as in
            ' the fixture.
            ado.Register2 = MELRADEXLicenseLib4.MELRADEXCrypto.Symmetric.TranslateTo("wrong", 2)
            ado.SaveConnectionInfo("", "", "", Db.Server, AdoNetDatabase.DBName)
            Dim watch = Stopwatch.StartNew()
            Dim ex As Exception = Record.Exception(Sub() ado.OpenDatabase("", False, True))
            ' The failed login must be reported within five minutes.
            Assert.True(watch.Elapsed.TotalMinutes < 5)
            ' The SqlException may arrive wrapped, so the InnerException chain is walked until one
            ' is found or the chain runs out.
            While ex IsNot Nothing AndAlso TypeOf ex IsNot SqlException
                ex = ex.InnerException
            End While
            Assert.NotNull(ex)
            ' 18456 is SQL Server's error number for a failed login.
            Assert.Equal(18456, DirectCast(ex, SqlException).Number)
        End Using
    End Sub
End Class
