Imports System.Data.SqlClient
Imports Xunit
Imports DorleTra
Imports SyncUtilLib

''' <summary>The database utility's jobs, run through its own code against the SQL Server stand-in.</summary>
<Collection("cMELRADEX")>
Public Class UtilTests

    ''' <summary>ValidateDB without prompting, as a program calls it at start; the return code and the message it leaves.</summary>
    Private Shared Function Validate(Name As String, ByRef ErrorMsg As String) As Integer
        Dim JetPath As String = "", SQLServer As String = Server, FailServer As String = "", DBName As String = Name
        ' The login goes in its stored, encrypted forms, Register1 for the user and Register2 for
        ' the password, not as plain text.
        Dim R1 As String = Register1, R2 As String = Register2
        ' The return code is the result: the tests below expect 0 on success and 1010 when the
        ' database cannot be opened or the lock folder's window is reached, with ErrorMsg holding
        ' the message.
        Return New MELRADEXSyncUtil(cMELRADEX).ValidateDB(ErrorMsg, JetPath, SQLServer, FailServer, DBName, R1, R2, "")
    End Function

    ''' <summary>
    ''' A database at the current version, with its lock folder set (a new one asks for it in a
    ''' window, which cannot open here), as the utility creates it from an empty one.
    ''' </summary>
    Private Shared Function NewUtilityDatabase() As String
        Dim Name As String = NewEmptyDatabase()
        ' This first validation builds the tables and starting rows on the empty database; its
        ' code and message are dropped, since the lock folder it asks for is only set by the next
        ' step.
        Validate(Name, "")
        ' Every column of the control row gets a value, and only StringValue carries the lock
        ' folder, so later validations find it set.
        ExecuteSql(Name, "INSERT INTO MELRADEX_Control (ItemName, ItemDescription, IntegerValue, Integer2Value, FloatValue, CurrencyValue, DateValue, StringValue, AlterDate, AlterUser) " &
                         "VALUES ('LockFolder', '', 0, 0, 0, 0, '19000101', '\\server\locks\', GETUTCDATE(), 'Test')")
        Return Name
    End Function

    <Fact>
    Public Sub ValidateDB_OnAnEmptyDatabase_CreatesItsTablesAndStartingRows()
        ' Each test calls Init first, because cMELRADEX, which Validate passes to the utility,
        ' must exist before any call.
        Init()
        Dim Name As String = NewEmptyDatabase()
        Validate(Name, "")
        ' 84 is the version an empty database is created at, the same one the upgrade tests below
        ' must reach.
        Assert.Equal(84, CInt(Scalar(Name, "SELECT IntegerValue FROM MELRADEX_Control WHERE ItemName='DBVersion'")))
        Assert.Equal(3, CInt(Scalar(Name, "SELECT COUNT(*) FROM PriorityDefinitions")))
        ' The default priority is found by joining the control row's IntegerValue to a PriorityId.
        Assert.Equal("Normal", CStr(Scalar(Name, "SELECT p.PriorityName FROM PriorityDefinitions p, MELRADEX_Control c WHERE c.ItemName='DefaultPriorityId' AND p.PriorityId=c.IntegerValue")))
        Assert.Equal(1, CInt(Scalar(Name, "SELECT COUNT(*) FROM DesktopFolders WHERE DesktopFolderId=0")))
        Assert.Equal(5, CInt(Scalar(Name, "SELECT COUNT(*) FROM ArchiveRules")))
        Assert.Equal(3, CInt(Scalar(Name, "SELECT COUNT(*) FROM ArchiveRuleIntervals i, ArchiveRules r WHERE i.ArchiveRuleId=r.ArchiveRuleId AND r.ArchiveRuleName='Normal Documents'")))
    End Sub

    <Fact>
    Public Sub ValidateDB_OnADatabaseOfTheCurrentVersion_Succeeds()
        Init()
        Dim Name As String = NewUtilityDatabase()
        Dim ErrorMsg As String = ""
        Assert.True(Validate(Name, ErrorMsg) = 0, ErrorMsg)
    End Sub

    <Fact>
    Public Sub ValidateDB_WithTheLockFolderInTheSharedDataFolder_AsksForItAgain()
        Init()
        Dim Name As String = NewUtilityDatabase()
        ' A parameter carries the shared data folder, whose path is only known at run time.
        Using cn As New SqlConnection(ProviderConnectionString(Name)), cm As New SqlCommand("UPDATE MELRADEX_Control SET StringValue=@Folder WHERE ItemName='LockFolder'", cn)
            cm.Parameters.AddWithValue("@Folder", cMELRADEX.SharedDataFolderForProductVersion)
            cn.Open()
            cm.ExecuteNonQuery()
        End Using
        Dim ErrorMsg As String = ""
        ' The lock folder's window cannot open here, so reaching it ends the call with its error.
        Assert.Equal(1010, Validate(Name, ErrorMsg))
        ' The message carries the window's exception, which names the System.Windows namespace.
        Assert.Contains("System.Windows", ErrorMsg)
    End Sub

    <Fact>
    Public Sub ValidateDB_OnAVersion83Database_UpgradesItTo84()
        Init()
        Dim Name As String = NewUtilityDatabase()
        ' Dropping TimeoutSeconds and setting the version to 83 makes a version-83 database. The
        ' query below only succeeds if the upgrade added the column back, and since COUNT skips
        ' nulls, 0 also means no row holds a value.
        ExecuteSql(Name, "ALTER TABLE Servers DROP COLUMN TimeoutSeconds")
        ExecuteSql(Name, "UPDATE MELRADEX_Control SET IntegerValue=83 WHERE ItemName='DBVersion'")
        Dim ErrorMsg As String = ""
        Assert.True(Validate(Name, ErrorMsg) = 0, ErrorMsg)
        Assert.Equal(84, CInt(Scalar(Name, "SELECT IntegerValue FROM MELRADEX_Control WHERE ItemName='DBVersion'")))
        Assert.Equal(0, CInt(Scalar(Name, "SELECT COUNT(TimeoutSeconds) FROM Servers")))
    End Sub

    <Fact>
    Public Sub ValidateDB_OnAVersion80Database_TakesEveryStepTo84()
        Init()
        Dim Name As String = NewUtilityDatabase()
        ' With both columns gone and the version at 80, the upgrade has to add each back on its
        ' way from 80 to 84.
        ExecuteSql(Name, "ALTER TABLE RootPaths DROP COLUMN AltRootPath")
        ExecuteSql(Name, "ALTER TABLE Servers DROP COLUMN TimeoutSeconds")
        ExecuteSql(Name, "UPDATE MELRADEX_Control SET IntegerValue=80 WHERE ItemName='DBVersion'")
        Dim ErrorMsg As String = ""
        Assert.True(Validate(Name, ErrorMsg) = 0, ErrorMsg)
        Assert.Equal(84, CInt(Scalar(Name, "SELECT IntegerValue FROM MELRADEX_Control WHERE ItemName='DBVersion'")))
        Assert.Equal(0, CInt(Scalar(Name, "SELECT COUNT(AltRootPath) FROM RootPaths")))
        Assert.Equal(0, CInt(Scalar(Name, "SELECT COUNT(TimeoutSeconds) FROM Servers")))
    End Sub

    <Fact>
    Public Sub ValidateDB_ReadsAVersionKeptAsADecimal()
        Init()
        Dim Name As String = NewUtilityDatabase()
        ExecuteSql(Name, "ALTER TABLE Servers DROP COLUMN TimeoutSeconds")
        ' IntegerValue 0 with FloatValue 8.3 keeps the version as a decimal. Read as 83, it sends
        ' the database through the step to 84, which puts back the dropped TimeoutSeconds.
        ExecuteSql(Name, "UPDATE MELRADEX_Control SET IntegerValue=0, FloatValue=8.3 WHERE ItemName='DBVersion'")
        Dim ErrorMsg As String = ""
        Assert.True(Validate(Name, ErrorMsg) = 0, ErrorMsg)
        Assert.Equal(84, CInt(Scalar(Name, "SELECT IntegerValue FROM MELRADEX_Control WHERE ItemName='DBVersion'")))
    End Sub

    <Fact>
    Public Sub ValidateDB_OnADatabaseThatCannotBeOpened_Returns1010()
        Init()
        Dim ErrorMsg As String = ""
        ' A fresh name built as NewEmptyDatabase builds one but never created, so opening it
        ' fails.
        Assert.Equal(1010, Validate("Util" & Guid.NewGuid.ToString("N").Substring(0, 12), ErrorMsg))
        Assert.NotEmpty(ErrorMsg)
    End Sub
End Class
