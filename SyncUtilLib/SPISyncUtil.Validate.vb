' Connects the sync utility to its Jet or SQL Server database, creating, repairing or choosing a
' database as needed, and then checks and upgrades its schema version. ValidateDB builds a fresh
' SPIAdoNet and a SyncDBAccess and SyncCommon on top of it, then loops over opening the database,
' probing its tables, initializing it when empty and calling IsValidDatabaseVersion.
' IsValidDatabaseVersion reads the stored version and either runs in-place conversions or starts a
' background upgrade behind the Welcome form. The two methods share cAdoNet, cSyncDBAccess,
' m_WelcomeForm, m_CopyError, m_AbortSyncOpen and m_NewDBFormat. ValidateDB must set up cAdoNet
' before IsValidDatabaseVersion runs, and it closes and disposes that connection before it
' returns.
Option Strict Off
Option Explicit On

Imports System.ComponentModel
Imports SyncUtilLib.WPFGlobals
Imports SPILicenseLib4
Imports SyviRel
Imports SyncDBLib
Imports System.Data.SqlClient
Imports SPIFileIOShared
Imports DorleTra


Partial Public Class MELRADEXSyncUtil
    Implements IDisposable

#Region "Class Private Variables"

#End Region
#Region "Class Instance Variables"
#End Region

#Region "IsValidDatabaseVersion - check if DB version is valid. show Upgrade if needed."
    ''' <summary>
    ''' Check if DB version is valid. show Upgrade if needed.
    ''' </summary>
    Private Function IsValidDatabaseVersion() As Boolean
        Dim iDatabaseVersion As Integer
        Dim bReturn As Boolean
        Try
            ' Relies on ValidateDB having already built and configured cAdoNet and cSyncDBAccess;
            ' this opens that same connection to read the Control table.
            cAdoNet.OpenDatabase("", False, True)
            Try
                ' The version is first read as an integer. If that yields 0 it is read again as a
                ' decimal and scaled by ten, so a stored 8.3 becomes 83. When no value is stored,
                ' the default 1.0 gives 10, which later fails the minimum check.
                iDatabaseVersion = cSyncDBAccess.ControlValueGet("DBVersion", iDatabaseVersion)
                If iDatabaseVersion = 0 Then iDatabaseVersion = cSyncDBAccess.ControlValueGet("DBVersion", 1.0) * 10.0
            Catch ex As Exception

            End Try
            ' Reached only when both reads above threw or returned 0; the Control table is then
            ' queried directly and scaled the same way, so 7.2 becomes 72.
            If iDatabaseVersion = 0 Then
                Try
                    Dim tbl As New DataTable
                    cAdoNet.FillDataTable("Select CurrencyValue from Control Where ItemCode='DBVersion'", False, Nothing, CommandType.Text, 600, Nothing, Nothing, False, tbl, 0, Nothing, Nothing, False)
                    If tbl.Rows.Count > 0 Then iDatabaseVersion = CDbl(tbl.Rows(0).Item("CurrencyValue")) * 10.0
                    tbl.Dispose()
                Catch ex As Exception

                End Try
            End If

            ' Versions below 31, including 0 when every read failed, skip this block and fall
            ' through to VersionFailed.
            If iDatabaseVersion >= 31 Then
                m_NewDBFormat = If(cAdoNet.IsJet, "Jet", "SQL")

                bReturn = True
                ' Exit Try jumps past VersionFailed, so an up-to-date database returns True
                ' without an alert.
                If iDatabaseVersion >= m_CurrentDBVersion Then Exit Try
                'Determine how far we are behind and perform necessary conversions
                If iDatabaseVersion = 73 Then
                    ' The 73, 72 and 71 conversions go straight to the 74 layout and leave
                    ' iDatabaseVersion unchanged, so the checks below still see the original
                    ' number.
                    If ConvertDatabase73to74() = False Then
                        GoTo VersionFailed
                    End If
                End If
                If iDatabaseVersion = 72 Then
                    If ConvertDatabase72to74() = False Then
                        GoTo VersionFailed
                    End If
                End If
                If iDatabaseVersion = 71 Then
                    If ConvertDatabase71to74() = False Then
                        GoTo VersionFailed
                    End If
                End If
                ' Versions from 80 are converted one step at a time, and each step rewrites
                ' iDatabaseVersion so the next If picks up from there: 80 runs all four
                ' conversions and ends at m_CurrentDBVersion.
                If iDatabaseVersion = 80 Then
                    If ConvertDatabase80to81() = False Then
                        GoTo VersionFailed
                    End If
                    iDatabaseVersion = 81
                End If
                If iDatabaseVersion = 81 Then
                    If ConvertDatabase81to82() = False Then
                        GoTo VersionFailed
                    End If
                    iDatabaseVersion = 82
                End If
                If iDatabaseVersion = 82 Then
                    If ConvertDatabase82to83() = False Then
                        GoTo VersionFailed
                    End If
                    iDatabaseVersion = 83
                End If
                If iDatabaseVersion = 83 Then
                    If ConvertDatabase83to84() = False Then
                        GoTo VersionFailed
                    End If
                    iDatabaseVersion = m_CurrentDBVersion
                End If
                If iDatabaseVersion >= m_CurrentDBVersion Then Exit Try

                ' With no user interface the upgrade is skipped, and bReturn is still True from
                ' above, so an older but convertible database is accepted.
                If cSPI.NoUserInterface Then
                    Exit Try
                Else
                    ' The Welcome form is created once and reused; it is cleared in Finally so the
                    ' next call builds a new one.
                    UtilDialog = UtilDialog_UpgradeDB
                    If m_WelcomeForm Is Nothing Then
                        m_WelcomeForm = New Welcome()
                        SetWinOwner(m_WelcomeForm)
                    End If
                    ' If the user declines, control drops out of these blocks into VersionFailed,
                    ' which returns False and shows the failure alert.
                    If AskToUpgrade(iDatabaseVersion, True) Then
                        m_UpgradeDatabase = New BackgroundWorker
                        ' The current version is passed as the worker argument, and the modal
                        ' ShowDialog blocks this thread until the form is closed. Any error the
                        ' upgrade leaves in m_CopyError is checked only after that.
                        m_UpgradeDatabase.RunWorkerAsync(iDatabaseVersion)
                        m_WelcomeForm.ShowDialog()
                        If m_CopyError IsNot Nothing Then
                            bReturn = False
                            ' This exception is caught by the outer Catch below, which reports it
                            ' through DebugNotify, so the failure alert under VersionFailed is not
                            ' shown for it.
                            Throw New ApplicationException(SPI_Msg(5597), m_CopyError)
                        End If
                        bReturn = True
                        Exit Try
                    End If
                End If
            End If

' Reached by a failed conversion, by a version below 31, or by a declined upgrade.
VersionFailed:
            bReturn = False
            g_WPFThemes.DisplayAlert(String.Format(SPI_Msg(5598), cSPI.ProductName, cSPI.ProductName) & SPI_Msg(921), Nothing, Nothing, System.Windows.WindowStartupLocation.CenterOwner, Nothing, 400)
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Nothing, SPI_Msg(1922), "")
            bReturn = False
        Finally
            m_WelcomeForm = Nothing
        End Try
        Return bReturn
    End Function

#End Region
#Region "ValidateDB - Validates Database connection. May be used for program bring-up which will"

#Region "ValidateDB - Validates Database connection. May be used for program bring-up which will"

    ''' <summary>
    ''' Validates Database connection. May be used for program bring-up which will
    ''' automatically create DB and etc. if it isn't in place or will open a form to allow
    ''' user control the connection settings.
    ''' </summary>
    ''' <param name="ErrorMsg">String returned with error description, if any.</param>
    ''' <param name="JetPath">IN/OUT Jet database path. Returns rtn path string.</param>
    ''' <param name="SQLServerName">IN/OUT SQL Server name. Returns rtn server name string.</param>
    ''' <param name="SQLFailServer">IN/OUT SQL Failover Server 8.5.1</param>
    ''' <param name="SQLDBName">IN/OUT SQL Database catalog name. Returns rtn DB name string.</param>
    ''' <param name="Register1">IN/OUT Encrypted username for the SQL user. Returns rtn name string.</param>
    ''' <param name="Register2">IN/OUT Encrypted password for the SQL user. Returns rtn name string.</param>
    ''' <param name="DBInfoFileName">IN - Name of file used to store and retrieve connection info.</param>
    ''' <param name="Options">IN/OUT Options bit code. Remember to Or the bit settings.</param>
    ''' <param name="Prompt">IN PromptOption.PromptNever, PromptOption.PromptError, PromptOption.PromptAlways.</param>
    ''' <returns>Returns 0 for success.</returns>
    Public Function ValidateDB(ByRef ErrorMsg As String, ByRef JetPath As String, ByRef SQLServerName As String, ByRef SQLFailServer As String,
                                   ByRef SQLDBName As String, ByRef Register1 As String, ByRef Register2 As String,
                                   DBInfoFileName As String,
                                   Optional ByRef Options As Integer = 0,
                                   Optional Prompt As PromptOptions = PromptOptions.PromptNever) As Integer
        ' Forwards to the full overload with no severe-error callback.
        Return ValidateDB(ErrorMsg, JetPath, SQLServerName, SQLFailServer,
                                   SQLDBName, Register1, Register2,
                                   DBInfoFileName, Nothing, Options, Prompt)
    End Function

    ''' <summary>
    ''' Returns 0 when a database is open, valid and at the right version. It returns 1001 when the
    ''' user cancels or no connection was chosen, 1003 when initializing a new database reports an
    ''' invalid license, and otherwise the last errorNum reached, usually 1010. The ByRef connection
    ''' fields are written back to the caller in Finally.
    ''' </summary>
    Public Function ValidateDB(ByRef ErrorMsg As String, ByRef JetPath As String, ByRef SQLServerName As String, ByRef SQLFailServer As String,
                                   ByRef SQLDBName As String, ByRef Register1 As String, ByRef Register2 As String,
                                   DBInfoFileName As String,
                                   SevereDBErrorCallback As SPIAdoNet.SevereDBErrorDelegate,
                                   Optional ByRef Options As Integer = 0,
                                   Optional Prompt As PromptOptions = PromptOptions.PromptNever) As Integer
        Dim RoutineId As Integer
        Dim errorNum As Integer
        Dim lReturn As Integer
        Dim bAsked As Boolean
        Dim cat As ADOX.Catalog = Nothing

        ' If an exception occurs before the routine push and option setup below, the function
        ' returns this 6.
        errorNum = 6
        'Open database at the place that user specifies
        Try
            RoutineId = cSPI.SPI_RoutinePush("SPISyncUtil.ValidateDB", -2)
            m_CopyError = Nothing
            ' The caller's NoUserInterface setting is saved and restored in Finally; while this
            ' runs it is True only for PromptNever.
            bAsked = cSPI.NoUserInterface
            cSPI.NoUserInterface = Prompt = PromptOptions.PromptNever
            errorNum = 1010
            Dim bIsValidDB As Boolean
            Dim bPrompt As MsgBoxResult
            Dim bOpenForm1 As Boolean

            Dim newOptions = Options
            ' Any earlier connection object is closed and discarded, so each call starts from a
            ' fresh SPIAdoNet.
            If cAdoNet IsNot Nothing Then
                cAdoNet.CloseDB(False)
                cAdoNet.Dispose()
                cAdoNet = Nothing
            End If
            If Not IO.Directory.Exists(cSPI.SharedDataFolderForProductVersion) Then
                IO.Directory.CreateDirectory(cSPI.SharedDataFolderForProductVersion)
            End If
            cAdoNet = New SPIAdoNet(cSPI)
            cAdoNet.SevereDBErrorCallback = SevereDBErrorCallback
            cAdoNet.DBInfoFileName = DBInfoFileName
            cAdoNet.Register1 = Register1
            cAdoNet.Register2 = Register2
            'In Jet any used fields are kept in cAdoNet. Just use these!
            'Write connection info here too now that fields are read to read eventual SQL connection info settings.
            cAdoNet.SaveConnectionInfo("", SQLFailServer, JetPath, SQLServerName, SQLDBName)
            JetPath = cAdoNet.JetPath
            SQLServerName = cAdoNet.SQLServerName
            SQLFailServer = cAdoNet.SQLFailoverPartner
            SQLDBName = cAdoNet.SQLDBName
            Register1 = cAdoNet.Register1
            Register2 = cAdoNet.Register2

            If cSyncCommon IsNot Nothing Then
                cSyncCommon.Dispose()
                cSyncCommon = Nothing
            End If
            If cSyncDBAccess IsNot Nothing Then
                cSyncDBAccess.Dispose()
                cSyncDBAccess = Nothing
            End If
            ' Order matters here: SyncDBAccess wraps the new cAdoNet, and SyncCommon wraps that
            ' SyncDBAccess, so both must be rebuilt after the connection object is replaced.
            cSyncDBAccess = New SyncDBAccess(cSPI, cAdoNet)
            cSyncCommon = New SyncCommonLib.SyncCommon(cSPI, True, cSyncDBAccess)

' GoTo KeepTrying restarts the outer loop, so the default-database branch is checked again with
' the values current at that point.
KeepTrying:
            While True
                'If no path or formatted SQL DB specified, create Jet DB at default location
                If Len(JetPath) = 0 AndAlso Len(SQLDBName) = 0 AndAlso Prompt <> PromptOptions.PromptAlways Then
                    newOptions = newOptions Or 16
                    JetPath = cSPI.SharedDataFolderForProductVersion
                    Try
                        If Not IO.Directory.Exists(JetPath) Then
                            IO.Directory.CreateDirectory(JetPath)
                        End If

                        ' The folder path is joined to the file name with no separator added, so
                        ' the shared data folder path has to end with one for the file to land
                        ' inside it.
                        JetPath = JetPath & cSPI.ProductName & ".mdb"
                        cAdoNet.JetPath = JetPath
                        ' Only the SyncFiles program creates the file, and only when it does not
                        ' exist yet; pooling is switched on just for the ADOX create call and
                        ' switched off again afterwards.
                        If cSPI.MELRADEXProgramId = SPICommon.MELRADEXProgramIds.SyncFiles AndAlso IO.File.Exists(JetPath) = False Then
                            cSPI.cSPILog.InsertMsg("About to create a database.", True, True)
                            cAdoNet.ConnectionPooling = True
                            'Create a new database
                            cat = New ADOX.Catalog
                            cat.Create(cAdoNet.DBConnString)
                            cat.ActiveConnection = Nothing
                            cat = Nothing
                            cAdoNet.ConnectionPooling = False
                        End If
                    Catch ex As Exception
                        SPI_AssertErrAttach(ex, "", "")
                        ' Clearing JetPath on failure makes the prompt condition below treat the
                        ' location as unset.
                        JetPath = ""
                    End Try
                    'Done creating new database. Check Version
                    If cSPI.MELRADEX_ProductId <> SPICommon.ProductIds.BNGSync Then
                        Prompt = PromptOptions.PromptAlways
                        g_WPFThemes.DisplayAlert(SPI_Msg(5599) & SPI_Msg(5600) & SPI_Msg(5601),
                                             Nothing, Nothing, System.Windows.WindowStartupLocation.CenterOwner, Nothing, 400)
                    End If
                End If
                ' The inner loop ends through Exit While once the version check passes, or leaves
                ' the method through Exit Try. The outer loop does not repeat by itself and only
                ' runs again through GoTo KeepTrying.
                While True
                    ' The connection is closed before each attempt so that a failed or previous
                    ' open does not carry over.
                    cAdoNet.CloseDB(True)
                    'Otherwise, test if DB is SureSync or blank. Ask to create database if not.
                    If (Len(JetPath) = 0 AndAlso Len(SQLDBName) = 0 AndAlso Prompt <> PromptOptions.PromptNever) OrElse
                        Prompt = PromptOptions.PromptAlways Then
                        ' Yes clears the DisplayForCurrentPassword flag, which leads to the
                        ' create-new form; No sets it, which leads to the open-existing form;
                        ' Cancel returns 1001.
                        If (newOptions And 16) <> 0 Then
                            bPrompt = cSPI.MELRADEXMsgBox(SPI_Msg(3233) & Environment.NewLine & Environment.NewLine & SPI_Msg(3234),
                                                        MsgBoxStyle.YesNoCancel, "", MsgBoxResult.Cancel)
                            If bPrompt = MsgBoxResult.Cancel Then
                                errorNum = 1001
                                Exit Try
                            End If
                            If bPrompt = MsgBoxResult.Yes Then
                                newOptions = newOptions And Not SetPasswordOptions.DisplayForCurrentPassword
                            Else
                                newOptions = newOptions Or SetPasswordOptions.DisplayForCurrentPassword
                            End If
                        End If

                        cSPI.cSPILog.InsertMsg("Getting reference to form to open/create a database.", True, True)
                        Dim optOpenForm As New OpenDatabase
                        SetWinOwner(optOpenForm)
                        bOpenForm1 = True
                        If (newOptions And SetPasswordOptions.DisplayForCurrentPassword) = 0 Then
                            optOpenForm.CreateNewDB()
                        Else
                            optOpenForm.OpenExistingDB()
                        End If
                        optOpenForm = Nothing
                        ' The form reports its choice through cAdoNet, so if both locations are
                        ' still empty the user backed out, and the result is 1001.
                        If Len(cAdoNet.JetPath) = 0 AndAlso Len(cAdoNet.SQLDBName) = 0 Then
                            'Take no path is exit
                            cSPI.cSPILog.InsertMsg("No Connect String returned from form.", True, True)
                            errorNum = 1001
                            Exit Try
                        End If
                    End If
                    ' The abort flag and the error state are reset so that ErrorMsg describes only
                    ' this open attempt.
                    m_AbortSyncOpen = False
                    cSPI.MELRADEX_ErrClear()
                    lReturn = cAdoNet.OpenDatabase("", False, False)
                    ErrorMsg = cSPI.MELRADEXErr_Description
                    If lReturn <> 0 Then
                        ' Without a user interface the method logs and leaves with errorNum 1010.
                        ' Finally first clears the outputs, then refills them from cAdoNet,
                        ' because the abort flag is still False.
                        If cSPI.NoUserInterface Then
                            cSPI.MELRADEX_LogEvent(String.Format(SPI_Msg(2827), cSPI.ProductName) & ErrorMsg, EventLogEntryType.Warning, 0)
                            Exit Try
                        End If
                        ' For SPISync the broken Jet file is deleted and the outer loop restarts
                        ' with an empty JetPath. The default branch then recreates the file when
                        ' SQLDBName is also empty and prompting is not forced. A SQL Server
                        ' database has no file to recreate, so it takes the prompt below.
                        If cSPI.MELRADEXProgramId = SPICommon.MELRADEXProgramIds.SyncFiles AndAlso Not cAdoNet.IsSqlServer Then
                            cSPI.MELRADEX_LogEvent(
                                String.Format(SPI_Msg(2827), cSPI.ProductName) & Environment.NewLine & "The database will be recreated." &
                                Environment.NewLine & ErrorMsg, EventLogEntryType.Error, 0)
                            If Not String.IsNullOrEmpty(cAdoNet.JetPath) Then
                                SPICommon.DeleteFileIfExists(cAdoNet.JetPath)
                            End If
                            JetPath = ""
                            GoTo KeepTrying
                        Else
                            ' Other programs, and SPISync on SQL Server, show the error and loop
                            ' again with the prompt forced.
                            g_WPFThemes.DisplayAlert(String.Format(SPI_Msg(2827), cSPI.ProductName) & Environment.NewLine & ErrorMsg, Nothing, Nothing, System.Windows.WindowStartupLocation.CenterOwner, Nothing, 400)
                            Prompt = PromptOptions.PromptAlways
                            newOptions = newOptions Or 16
                        End If
                    Else
                        ' After a successful open the caller's fields take the values cAdoNet
                        ' actually used, which may differ from the values passed in if the form
                        ' changed them.
                        JetPath = cAdoNet.JetPath
                        SQLServerName = cAdoNet.SQLServerName
                        SQLFailServer = cAdoNet.SQLFailoverPartner
                        SQLDBName = cAdoNet.SQLDBName
                        Register1 = cAdoNet.Register1
                        Register2 = cAdoNet.Register2

                        cSPI.cSPILog.InsertMsg("Testing if this is a SureSync database.", True, True)
                        Try
                            'Check if table has been set up. If setup properly then conintue. If not, because default value, prompt for default data
                            cAdoNet.ExecuteCmd("select top 1 RelationId from RelationRoots", CommandType.Text, 600, Nothing, Nothing, Nothing, False)
                        Catch ex As Exception
                            cSPI.SPI_ErrAttach(0, "", True, False, -1, False, , , ex, "")
                            Dim dbSQLExists As Boolean
                            If cAdoNet.IsSqlServer Then
                                'Check if there are any Tables in the SQL DB
                                dbSQLExists = False
                                ' Emptiness is checked over a separate SqlConnection. It uses
                                ' Windows authentication unless Register1 holds a value; in that
                                ' case Register1 and Register2 are passed through
                                ' SPICrypto.Symmetric.TranslateFrom with selectors 1 and 2 to get
                                ' the user name and password.
                                Dim builder = New SqlConnectionStringBuilder
                                With builder
                                    .ApplicationName = "EntityFramework"
                                    .DataSource = cAdoNet.SQLServerName
                                    .FailoverPartner = ""
                                    .InitialCatalog = cAdoNet.SQLDBName
                                    .IntegratedSecurity = True
                                    .MultipleActiveResultSets = True
                                    If Len(cAdoNet.Register1) > 0 Then
                                        .IntegratedSecurity = False
                                        Using cAppLicense = New SPILicense(cSPI)
                                            .UserID = SPICrypto.Symmetric.TranslateFrom(cAdoNet.Register1, 1)
                                            .Password = SPICrypto.Symmetric.TranslateFrom(cAdoNet.Register2, 2)
                                        End Using
                                    End If
                                End With

                                Dim cs = builder.ConnectionString
                                Using conn As New SqlConnection(cs)
                                    conn.Open()
                                    ' Table exists
                                    Using ycmd As New SqlCommand("select count(*) from sys.Tables where type='U' and name not like 'sys%'", conn)
                                        ' ExecuteScalar returns an Object, which Option Strict Off
                                        ' lets convert implicitly to Integer.
                                        Dim numTables As Integer = ycmd.ExecuteScalar()
                                        If numTables > 0 Then
                                            dbSQLExists = True
                                        End If
                                    End Using
                                End Using
                            Else
                                ' For Jet the table list is read through an ADOX catalog on its
                                ' own Jet OLEDB connection. Only entries of type TABLE count, so
                                ' system tables and views alone leave the database treated as
                                ' empty.
                                cat = New ADOX.Catalog
                                Dim cat_connection = New ADODB.Connection
                                cat_connection.ConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & cAdoNet.JetPath & ";"
                                If cSPI.cSPILog.LogIsActive Then
                                    cSPI.cSPILog.InsertMsg("Connecting with: " & cat_connection.ConnectionString, True, True)
                                End If
                                cat_connection.Open("", "", "", -1)
                                cat.ActiveConnection = cat_connection
                                dbSQLExists = False
                                For Each Tbl As ADOX.Table In cat.Tables
                                    If Tbl.Type = "TABLE" Then
                                        dbSQLExists = True
                                        Exit For
                                    End If
                                Next
                                If cat IsNot Nothing Then
                                    cat.ActiveConnection = Nothing
                                    cat = Nothing
                                End If
                            End If

                            'No tables present in database. Try to create it unless we already tried once
                            If dbSQLExists = False Then
                                If cAdoNet.IsJet Then
                                    m_NewDBFormat = "Jet"
                                Else
                                    m_NewDBFormat = "SQL"
                                End If
                                If cSyncDBAccess.Tables IsNot Nothing Then
                                    cSyncDBAccess.Tables.Dispose()
                                    cSyncDBAccess.Tables = Nothing
                                End If
                                cSyncDBAccess.Tables = New DBTables

                                'set variables for InitializeNewDB
                                m_NewRegister1 = Register1
                                m_NewRegister2 = Register2
                                Dim bValidLicense = InitializeNewDB(True)
                                If Not bValidLicense Then
                                    ' This is false if the license is invalid
                                    errorNum = 1003
                                    Exit Try
                                End If

                                ' These run only after InitializeNewDB succeeded, adding default
                                ' folder, security and archive data to the new schema.
                                CreateDesktopFoldersTable()
                                CreateDefaultSecurity()
                                CreateDefaultArchiveRules()
                            Else
                                'Happens only when tables are present but 'faulty'
                                g_WPFThemes.DisplayAlert(String.Format(SPI_Msg(3252), cSPI.ProductName) & SPI_Msg(931), Nothing, Nothing, System.Windows.WindowStartupLocation.CenterOwner, Nothing, 400)
                                Prompt = PromptOptions.PromptAlways
                                newOptions = newOptions Or 16
                                GoTo KeepTrying
                            End If
                        End Try
                        'Valid Database. Version check
                        bIsValidDB = IsValidDatabaseVersion()
                        If m_AbortSyncOpen Then
                            errorNum = 1001
                            Exit Try
                        End If
                        If bIsValidDB Then Exit While
                        errorNum = 1010
                        ' Without a user interface the abort flag is set, which makes Finally
                        ' leave the caller's fields cleared instead of refilling them from
                        ' cAdoNet.
                        If cSPI.NoUserInterface Then
                            m_AbortSyncOpen = True
                            Exit Try
                        Else
                            cSPI.cSPILog.InsertMsg("Database was not the proper version.", True, True)
                            Prompt = PromptOptions.PromptAlways
                            newOptions = newOptions Or 16
                            ' When m_ChangeSyncOpen is set, the caller's fields are blanked before
                            ' the forced prompt opens the form again.
                            If m_ChangeSyncOpen Then
                                JetPath = String.Empty
                                SQLDBName = String.Empty
                                SQLFailServer = ""
                                Register1 = ""
                                Register2 = ""
                            End If
                        End If
                    End If
                End While
                Exit While
            End While

            'On Cloud installations this setting is stored at the client right now, but should probably
            'better be stored at the RelationRoot or Connection level.
            If Not bOpenForm1 Then
                Dim lockFolder As String = cSyncDBAccess.ControlValueGet("LockFolder", "")
                If Len(lockFolder) = 0 OrElse lockFolder.ToUpperInvariant().StartsWith(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData).ToUpperInvariant()) Then
                    bOpenForm1 = True
                End If
            End If
            ' Bit 32 in the options forces the lock folder step as well.
            If (newOptions And 32) > 0 Then bOpenForm1 = True

            If bOpenForm1 Then
                ' SQL Server has no file location to derive from, so the user chooses a folder;
                ' for Jet the folder of the database file, in UNC form, is stored as LockFolder.
                If cAdoNet.IsSqlServer Then
                    Dim frmLock As New GetLockPath
                    SetWinOwner(frmLock)
                    frmLock.GetLockFolder(cSyncDBAccess)
                    frmLock = Nothing
                Else
                    cSyncDBAccess.ControlValueSet("LockFolder", cSPI.MELRADEX_GetDirFromPath(cSPI.MELRADEX_UNCPath(cAdoNet.JetPath), True), "", "")
                End If
            End If
            ' Reached only when nothing above left through Exit Try or an exception.
            errorNum = 0
        Catch ex As Exception
            SPI_AssertErrAttach(ex, "", "")
            ' errorNum keeps its last value here, usually 1010, so the caller still sees a failure
            ' code together with this message.
            ErrorMsg = String.Format(SPI_Msg(2827), cSPI.ProductName) & SPI_Msg(1871) & cSPI.MELRADEXErr_Number & ", " & cSPI.MELRADEXErr_Description & "  Connection=" & cAdoNet.DBConnString
        Finally
            Try
                ' On any failure the caller's connection fields are blanked; the 1001 log line
                ' leaves out the error description because a cancel has none.
                If errorNum <> 0 Then
                    If cAdoNet IsNot Nothing Then
                        If errorNum = 1001 Then
                            cSPI.cSPILog.InsertMsg("Error on the DatabaseOpen. ErrNum = " & errorNum & ", " &
                                                   "JetPath='" & cAdoNet.JetPath & ", " & "SQLServerName=" & cAdoNet.SQLServerName & ", " & "SQLDBName=" & cAdoNet.SQLDBName, True, True)
                        Else
                            cSPI.cSPILog.InsertMsg("Error on the DatabaseOpen. ErrNum = " & errorNum & ", " & "Desc=" & cSPI.MELRADEXErr_Description & ", " &
                                                   "JetPath='" & cAdoNet.JetPath & ", " & "SQLServerName=" & cAdoNet.SQLServerName & ", " & "SQLDBName=" & cAdoNet.SQLDBName, True, True)
                        End If
                        JetPath = ""
                        SQLServerName = ""
                        SQLFailServer = ""
                        SQLDBName = ""
                        Register1 = ""
                        Register2 = ""
                    End If
                End If
                ' Unless the user cancelled or the version check aborted, the fields are refilled
                ' from cAdoNet even after a failure, and with a user interface the connection info
                ' is saved.
                If Not m_AbortSyncOpen AndAlso errorNum <> 1001 AndAlso cAdoNet IsNot Nothing Then
                    JetPath = cAdoNet.JetPath
                    SQLServerName = cAdoNet.SQLServerName
                    SQLFailServer = cAdoNet.SQLFailoverPartner
                    SQLDBName = cAdoNet.SQLDBName
                    Register1 = cAdoNet.Register1
                    Register2 = cAdoNet.Register2
                    If cSPI.NoUserInterface = False Then
                        cAdoNet.WriteConnectionInfo("", "")
                    End If
                End If
                ' Everything is released before returning, so callers get a closed, disposed
                ' connection, and later database work must open its own.
                cSyncDBAccess.DataAdapterFreeAll()
                If cAdoNet IsNot Nothing Then
                    cAdoNet.CloseDB(False)
                    cAdoNet.Dispose()
                    cAdoNet = Nothing
                End If
                If cat IsNot Nothing Then
                    cat.ActiveConnection = Nothing
                    cat = Nothing
                End If
                m_WelcomeForm = Nothing
                ' Restores the caller's NoUserInterface value saved at the start.
                cSPI.NoUserInterface = bAsked
            Catch ex As Exception
                SPI_AssertErrAttach(ex, "", "")
                Throw
            End Try
            ' Pops the routine pushed at the start; this sits in Finally, so every normal exit
            ' path, including Exit Try, passes through it.
            cSPI.SPI_RoutinePop(RoutineId)
        End Try
        Return errorNum
    End Function


#End Region
#End Region
End Class
