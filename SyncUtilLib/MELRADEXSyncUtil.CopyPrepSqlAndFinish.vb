' Prepares a SQL Server target for a database copy and, once the copy is done, rebuilds the
' connection objects so the application runs against the new database. CopyPrepSQLToSQL either
' just connects cAdoNet to an existing database, or backs up the source, restores it as
' "<name>_old" when the target replaces it, creates the new database and reconnects the old side.
' CopyDatabaseFinish then commits and closes cAdoNet, swaps in a fresh object with the same
' connection info, and disposes the old-side connections. Fields such as m_BackupDBPath and
' m_BakDatabasePath are set during prep and read during finish, so prep must run first.
Option Strict Off
Option Explicit On

Imports System.ComponentModel
Imports System.IO
Imports System.Data.Odbc
Imports System.Data.SqlClient
Imports System.Data.SqlTypes
Imports System.Data.OleDb
Imports System.Runtime.InteropServices
Imports System.Threading.Thread
Imports System.Windows
Imports System.Windows.Controls
Imports DorleTra
Imports MELRADEXLicenseLib4
Imports SyviRel
Imports MELRADEXFileIOShared
Imports MELRADEXCommonSource.MELRADEXUtils
Imports MELRADEXCommonSource.MELRADEXAssembly
Imports GalbeTec
Imports GalbeTec.Globals
Imports PelneVex
Imports SyncDBLib
Imports SyncDBLib.Globals
Imports SyncSQLDBLib

Partial Public Class MELRADEXSyncUtil
    Implements IDisposable

    ''' <summary>
    ''' Welcome form whose message text is changed when the copy finishes.
    ''' </summary>
    Private m_WelcomeForm As Welcome
    ''' <summary>
    ''' Physical path of the source data file, read from sysfiles. After an in-place replacement it
    ''' is pointed at the restored "Old.mdf" copy instead.
    ''' </summary>
    Private m_OldDataSource As String
    ''' <summary>
    ''' When True, prep only connects cAdoNet to the named database and skips the backup, restore
    ''' and create steps.
    ''' </summary>
    Private m_CopyToExistingDB As Boolean
    ''' <summary>
    ''' When True, finish keeps cOldAdoNet, skips the Jet rename and shows only the plain completion
    ''' alert.
    ''' </summary>
    Private m_CopyFromExistingDB As Boolean
    ''' <summary>
    ''' Name of the source database that was backed up. It is set only by an in-place backup, and
    ''' finish then drops its "_old" copy and reports the backup.
    ''' </summary>
    Private m_BackupDBPath As String
    ''' <summary>
    ''' Starts as the source data file path and becomes the backup path, e.g. "D:\Data\Forms.mdf"
    ''' becomes "D:\Data\Forms.bak".
    ''' </summary>
    Private m_BakDatabasePath As String
    ''' <summary>
    ''' Collected text about truncated values; finish shows it to the user when it is non-empty.
    ''' </summary>
    Private m_TruncatedText As String = ""


    ''' <summary>
    ''' Fills the m_New* connection fields and leaves cAdoNet open on the target. An empty DBName,
    ''' or one equal to the source name on the same server, means an in-place replacement: the
    ''' source is backed up to a .bak, restored as "&lt;name&gt;_old", then dropped and recreated.
    ''' Otherwise a new database DBName is created beside the source file or at DBFilePath. An empty
    ''' DBServer becomes "(local)". Errors are attached and rethrown.
    ''' </summary>
    Private Sub CopyPrepSQLToSQL(ByVal DBFilePath As String, ByVal DBSuffix As String, ByVal DBName As String, ByVal DBServer As String, ByVal DBSQLFailServer As String, ByVal Register1 As String, ByVal Register2 As String)

        Dim iRoutine As Integer

        Try

            ' The routine index pushed here is popped in the Finally block, so the push and pop
            ' stay paired on every exit.
            iRoutine = cMELRADEX.MELRADEX_RoutinePush("MELRADEXSyncUtil.CopyPrepSQLToSQL", -2)

            If m_CopyToExistingDB = True Then
                g_WPFThemes.DisplayAlert(MELRADEX_Msg(6490) & MELRADEX_Msg(6491))

                m_NewSQLDatabase = DBName
                If Len(DBServer) = 0 Then
                    m_NewSQLServer = "(local)"
                Else
                    m_NewSQLServer = DBServer
                End If
                m_NewSQLFailServer = DBSQLFailServer
                m_NewRegister1 = Register1
                m_NewRegister2 = Register2

                cAdoNet.Register1 = m_NewRegister1
                cAdoNet.Register2 = m_NewRegister2

                ' Connection info is saved before OpenDatabase, which gets an empty argument and
                ' so relies on the saved server, failover partner and database.
                cAdoNet.SaveConnectionInfo("", m_NewSQLFailServer, "", m_NewSQLServer, m_NewSQLDatabase)
                cAdoNet.OpenDatabase("")

            Else

                Dim CopyData As Boolean = True
                Dim OldDBName As String
                Dim OldServerName As String
                Dim OldFailoverPartner As String
                Dim OldRegister1 As String
                Dim OldRegister2 As String

                ' The source settings are captured now because cOldAdoNet is closed below and
                ' reopened at the end, possibly on the renamed "_old" database.
                OldDBName = cOldAdoNet.SQLDBName
                OldServerName = cOldAdoNet.SQLServerName
                OldFailoverPartner = cOldAdoNet.SQLFailoverPartner
                OldRegister1 = cOldAdoNet.Register1
                OldRegister2 = cOldAdoNet.Register2

                Dim Cmd As String
                Dim aRows As DataTable
                Dim ExtPos As Integer
                Dim BakDBPath As Boolean
                Dim BakDataSource As String
                Dim BakLogSource As String
                Dim NewLogSource As String

                aRows = New DataTable
                ' GroupId=1 selects the primary data file, and its Filename is the .mdf path used
                ' to derive every backup and new file name. With no rows, m_OldDataSource keeps
                ' its previous value.
                cOldAdoNet.FillDataTable("SELECT Name, Filename FROM sysfiles WHERE GroupId=1", False, , , , , , , aRows)
                If aRows.Rows.Count > 0 Then
                    m_OldDataSource = CStr(aRows.Rows(0).Item("FileName")).Trim
                End If
                aRows.Dispose()
                aRows = Nothing

                ' Position of the last dot. A value of 0 means the path has no extension, which
                ' selects the second naming branch below.
                ExtPos = InStrRev(m_OldDataSource, ".", , vbTextCompare)

                ' The extra connection to the source is closed here. It is opened again at the end
                ' on whichever database cOldAdoNet then points at.
                OldDB_SQLConnection.Close()
                OldDB_SQLConnection.Dispose()
                OldDB_SQLConnection = Nothing

                m_BakDatabasePath = m_OldDataSource

                If Len(DBName) = 0 Then
                    BakDBPath = True
                Else
                    ' Name and server must both match, ignoring case: old "FORMS" on "SRV" matches
                    ' DBName "Forms" on "srv". DBServer is compared as passed, before the
                    ' empty-to-"(local)" mapping done later.
                    If StrComp(OldDBName, DBName, vbTextCompare) = 0 And StrComp(OldServerName, DBServer, vbTextCompare) = 0 Then
                        BakDBPath = True
                    Else
                        BakDBPath = False
                    End If
                End If

                If BakDBPath Then
                    CopyData = True
                End If

                ' Example for "D:\Data\Forms.mdf" in place: data "D:\Data\FormsOld.mdf", log
                ' "D:\Data\Forms_LogOld.ldf", backup "D:\Data\Forms.bak". For a new target the
                ' data path stays the source path and the log is "D:\Data\Forms_Log.ldf".
                If ExtPos > 0 Then
                    If BakDBPath Then
                        BakDataSource = Mid(m_BakDatabasePath, 1, ExtPos - 1) & "Old.mdf"
                        BakLogSource = Mid(m_BakDatabasePath, 1, ExtPos - 1) & "_LogOld.ldf"
                    Else
                        BakDataSource = m_OldDataSource
                        BakLogSource = Mid(m_BakDatabasePath, 1, ExtPos - 1) & "_Log.ldf"
                    End If
                    m_BakDatabasePath = Mid(m_BakDatabasePath, 1, ExtPos - 1) & ".bak"
                Else
                    If BakDBPath Then
                        BakDataSource = m_BakDatabasePath & "Old.mdf"
                        BakLogSource = m_BakDatabasePath & "_LogOld.ldf"
                    Else
                        BakDataSource = m_OldDataSource & ".mdf"
                        BakLogSource = m_BakDatabasePath & "_Log.ldf"
                    End If
                    m_BakDatabasePath = m_BakDatabasePath & ".bak"
                End If

                Copy_TestCancel(100)

                If BakDBPath Then
                    Dim sa() As String

                    ' The part before the backslash is the machine, so the instance is dropped:
                    ' "SRV01\SQLEXPRESS" gives "SRV01".
                    sa = cOldAdoNet.SQLServerName.Split("\"c)

                    Dim UNCBackupPath As String

                    UNCBackupPath = m_BakDatabasePath
                    ' For a remote server, the existence check goes through the drive's admin
                    ' share: "D:\Data\Forms.bak" on SRV01 becomes "\\SRV01\D$\Data\Forms.bak".
                    ' BACKUP itself still writes m_BakDatabasePath as the server sees it.
                    If sa(0).ToLower <> cMELRADEX.MELRADEX_GetComputerName().ToLower AndAlso sa(0) <> "." AndAlso sa(0).ToLower <> "(local)" AndAlso sa(0).ToLower <> "localhost" Then
                        UNCBackupPath = "\\" & sa(0) & "\" & Left(m_BakDatabasePath, 1) & "$" & Mid(m_BakDatabasePath, 3)
                    End If

                    ' An existing backup file is deleted only after the user is asked to confirm.
                    ' A declined confirmation is passed to MELRADEX_ErrAttach with code 1001.
                    If File.Exists(UNCBackupPath) = True Then
                        If g_WPFThemes.DisplayConfirm(MELRADEX_Msg(5625) & m_BakDatabasePath & Environment.NewLine & Environment.NewLine & MELRADEX_Msg(5682)) = False Then
                            cMELRADEX.MELRADEX_ErrAttach(1001, MELRADEX_Msg(963))
                        End If
                        DeleteFileWithRetry(UNCBackupPath)
                    End If

                    MELRADEX_CreateDBStatus(MELRADEX_Msg(3244) & Environment.NewLine & MELRADEX_Msg(5628))

                    ' Doubling "]" inside identifiers and "'" inside literals keeps names that
                    ' contain them valid in T-SQL. The third argument gives the command a long
                    ' timeout.
                    Cmd = "BACKUP DATABASE [" & Replace(OldDBName, "]", "]]") & "] TO DISK = '" & Replace(m_BakDatabasePath, "'", "''") & "' WITH INIT"
                    cOldAdoNet.ExecuteCmd(Cmd, , 14400)

                    MELRADEX_CreateDBStatus(MELRADEX_Msg(3245))

                    ' RESTORE FILELISTONLY returns one row per file in the backup. Type "D" is
                    ' data and "L" is log, and their LogicalName values feed the MOVE clauses
                    ' below. If a type appears more than once, the last row wins.
                    Cmd = "RESTORE FILELISTONLY FROM DISK = '" & Replace(m_BakDatabasePath, "'", "''") & "'"
                    aRows = New DataTable
                    cOldAdoNet.FillDataTable(Cmd, False, , , , , , , aRows)

                    Dim DBName2 As String = ""
                    Dim DBLogName As String = ""
                    For Each oRow As DataRow In aRows.Rows
                        Select Case CStr(oRow("Type"))
                            Case "D"
                                DBName2 = CStr(oRow("LogicalName"))
                            Case "L"
                                DBLogName = CStr(oRow("LogicalName"))
                        End Select
                    Next
                    aRows.Dispose()
                    aRows = Nothing

                    ' Both logical names must be found. If either is missing, the user is alerted
                    ' and error 1010 is attached.
                    If Len(DBName2) = 0 Or Len(DBLogName) = 0 Then
                        g_WPFThemes.DisplayAlert(MELRADEX_Msg(5629))
                        cMELRADEX.MELRADEX_ErrAttach(1010, MELRADEX_Msg(3257))

                    End If


                    MELRADEX_CreateDBStatus(String.Format(MELRADEX_Msg(3332), OldDBName & MELRADEX_Msg(5630)) & Environment.NewLine & MELRADEX_Msg(5628))

                    ' The copy is restored as "<OldDBName>_old", with MOVE placing its files at
                    ' BakDataSource and BakLogSource so they do not clash with the original
                    ' database's files.
                    Cmd = "RESTORE DATABASE [" & Replace(OldDBName, "]", "]]") & "_old] FROM DISK = '" & Replace(m_BakDatabasePath, "'", "''") & "' "
                    Cmd = Cmd & "With Move '" & Replace(DBName2, "'", "''") & "' TO '" & Replace(BakDataSource, "'", "''") & "', "
                    Cmd = Cmd & "Move '" & Replace(DBLogName, "'", "''") & "' TO '" & Replace(BakLogSource, "'", "''") & "'"
                    cOldAdoNet.ExecuteCmd(Cmd, , 14400)

                    Try
                        ' The rename is tried only when the data file's logical name differs from
                        ' the database name, ignoring case. It targets the data name "<name>" and
                        ' the log name "<name>_log".
                        If LCase(DBName2) <> LCase(OldDBName) Then
                            '2016-Feb-11: Replication Requires Backup plan for SQL.  This is a server configuration issue and doesn't stop us from continuing
                            'Try renaming the logical DB file but wrapped in a try/catch so we can recover (dev will need to manually rename the logical DB name)
                            Cmd = "Alter Database [" & Replace(OldDBName, "]", "]]") & "] "
                            Cmd = Cmd & "Modify File(Name='" & Replace(DBName2, "'", "''") & "', NewName='" & Replace(OldDBName, "'", "''") & "') "
                            cOldAdoNet.ExecuteCmd(Cmd)
                            Cmd = "Alter Database [" & Replace(OldDBName, "]", "]]") & "] "
                            Cmd = Cmd & "Modify File(Name='" & Replace(DBLogName, "'", "''") & "', NewName='" & Replace(OldDBName, "'", "''") & "_log') "
                            cOldAdoNet.ExecuteCmd(Cmd)
                        End If
                    Catch ex As Exception
                        ' A failed rename is only logged as a warning, and the copy goes on.
                        cMELRADEX.MELRADEX_LogEvent(MELRADEX_Msg(3956) & MELRADEXException.MELRADEX_ExceptionMessage(ex), System.Diagnostics.EventLogEntryType.Warning)
                        cMELRADEX.cMELRADEXLog.InsertMsg("Warning: Unable to change database logical name. " & MELRADEXException.MELRADEX_ExceptionMessage(ex), True, True)
                    End Try

                    ' Read by CopyDatabaseFinish, which drops "<OldDBName>_old" and names the
                    ' backup file in its final message.
                    m_BackupDBPath = OldDBName
                End If

                g_WPFThemes.DisplayAlert(MELRADEX_Msg(6490) & MELRADEX_Msg(6491))

                If BakDBPath Then
                    ' In place, the new database takes the source's name, server, failover
                    ' partner, credentials and original data file path. The old side is repointed
                    ' at the restored "_old" copy, so data is then read from it.
                    m_NewDataSource = m_OldDataSource
                    m_NewSQLDatabase = OldDBName

                    ' The log path comes from the backup path: "D:\Data\Forms.bak" gives
                    ' "D:\Data\Forms_log.ldf".
                    NewLogSource = Mid(m_BakDatabasePath, 1, ExtPos - 1) & "_log.ldf"
                    m_NewSQLServer = OldServerName
                    m_NewSQLFailServer = OldFailoverPartner
                    m_NewRegister1 = OldRegister1
                    m_NewRegister2 = OldRegister2

                    m_OldDataSource = BakDataSource
                    OldDBName = OldDBName & "_old"

                Else
                    m_NewSQLDatabase = DBName

                    If Len(DBServer) = 0 Then
                        m_NewSQLServer = "(local)"
                    Else
                        m_NewSQLServer = DBServer
                    End If

                    m_NewSQLFailServer = DBSQLFailServer
                    m_NewRegister1 = Register1
                    m_NewRegister2 = Register2

                    If Len(DBFilePath) = 0 Then
                        ' Without DBFilePath, the new file goes in the source's folder: source
                        ' "D:\Data\Forms.mdf" with DBName "Forms2" gives "D:\Data\Forms2.mdf" and
                        ' "D:\Data\Forms2_log.ldf". If the source path has no backslash,
                        ' m_NewDataSource keeps its previous value.
                        Dim SlashPos As Integer = InStrRev(m_OldDataSource, "\", , vbTextCompare)
                        If SlashPos > 0 Then
                            m_NewDataSource = Mid(m_OldDataSource, 1, SlashPos)
                            m_NewDataSource = m_NewDataSource & DBName & ".mdf"
                        End If
                        ExtPos = InStrRev(m_NewDataSource, ".", , vbTextCompare)
                        If ExtPos > 0 Then
                            NewLogSource = Mid(m_NewDataSource, 1, ExtPos - 1) & "_log.ldf"
                        Else
                            NewLogSource = m_NewDataSource & "_log.ldf"
                        End If
                    Else
                        m_NewDataSource = DBFilePath

                        ExtPos = InStrRev(m_NewDataSource, ".", , vbTextCompare)
                        If ExtPos > 0 Then
                            NewLogSource = Left(m_NewDataSource, ExtPos - 1) & "_log.ldf"
                        Else
                            NewLogSource = m_NewDataSource & "_log.ldf"
                        End If
                    End If

                End If

                ' cOldAdoNet is closed so the original can be dropped. In place, a failed drop
                ' throws an ApplicationException that wraps the last recorded exception.
                cOldAdoNet.CloseDB(True)
                If BakDBPath AndAlso DropSQLDatabase(m_NewSQLDatabase, m_NewSQLServer) = False Then
                    Throw New ApplicationException(MELRADEX_Msg(3815), CType(cMELRADEX.MELRADEXErr_LastException, Exception))
                End If

                Dim SQLConnect As SqlConnection
                Dim SQLConnectString As String

                MELRADEX_CreateDBStatus(String.Format(MELRADEX_Msg(3625), m_NewSQLServer))
                ' This connection names only the server, so it can check for and create the
                ' database. An empty Register1 means integrated security; otherwise the user id
                ' and password are decoded from Register1 and Register2.
                SQLConnectString = String.Format("Server={0};", m_NewSQLServer)
                If Len(m_NewRegister1) = 0 Then
                    SQLConnectString = SQLConnectString & "Integrated Security=True;"
                Else
                    Using cMELRADEXLicense As New MELRADEXLicense(cMELRADEX)
                        Dim UserId As String
                        Dim Password As String
                        UserId = MELRADEXCrypto.Symmetric.TranslateFrom(m_NewRegister1, 1)
                        Password = MELRADEXCrypto.Symmetric.TranslateFrom(m_NewRegister2, 2)
                        SQLConnectString = SQLConnectString & String.Format("uid={0};pwd={1};", UserId, Password)
                    End Using
                End If
                SQLConnect = New SqlConnection(SQLConnectString)
                Try
                SQLConnect.Open()

                '2017-Feb-16  We need to add a check for an existing database before we overwrite the current one
                Dim DBList As DataTable = SQLConnect.GetSchema("DataBases")
                ' GetSchema("DataBases") lists the server's databases, matched by name ignoring
                ' case. On the first match cAdoNet is opened on it, and if it has no tables
                ' CopyData is cleared so CREATE is skipped. Errors while opening it are only
                ' logged.
                For Each row As DataRow In DBList.Rows
                    If StrComp(cMELRADEX.MELRADEX_StringFromObj(row("database_name")), m_NewSQLDatabase, vbTextCompare) = 0 Then
                        Try
                            cAdoNet.Register1 = m_NewRegister1
                            cAdoNet.Register2 = m_NewRegister2

                            cAdoNet.SaveConnectionInfo("", m_NewSQLFailServer, "", m_NewSQLServer, m_NewSQLDatabase)
                            cAdoNet.OpenDatabase("")
                            Dim sqlTablesSchema As DataTable = cAdoNet.SQLDBConnection.GetSchema("Tables")

                            If sqlTablesSchema.Rows.Count <= 0 Then
                                CopyData = False
                            End If

                        Catch ex As Exception
                            cMELRADEX.cMELRADEXLog.InsertMsg("Unable to use existing database", True, True)

                        End Try

                        Exit For
                    End If
                Next
                '## END 23835


                If CopyData Then
                    MELRADEX_CreateDBStatus(MELRADEX_Msg(3242))

                    Dim SQLCmd As String

                    ' For "Forms2", the logical files are "Forms2" and "Forms2_log". Data grows by
                    ' 20MB, and the log starts at size 10 and grows by 20%. The collation is
                    ' case-insensitive and accent-, kana- and width-sensitive.
                    SQLCmd = "CREATE DATABASE [" & Replace(m_NewSQLDatabase, "]", "]]") & "] ON PRIMARY (NAME = '" & Replace(m_NewSQLDatabase, "'", "''") & "', "
                    SQLCmd = SQLCmd & "FILENAME = '" & Replace(m_NewDataSource, "'", "''") & "', FILEGROWTH = 20MB) LOG ON (NAME = '" & Replace(m_NewSQLDatabase, "'", "''") & "_log', "
                    SQLCmd = SQLCmd & "FILENAME = '" & Replace(NewLogSource, "'", "''") & "', SIZE = 10, FILEGROWTH = 20%) COLLATE Latin1_General_CI_AS_KS_WS"

                    Using Cmd1 As New SqlCommand(SQLCmd, SQLConnect)
                        Cmd1.ExecuteNonQuery()
                    End Using

                    ' AUTO_CLOSE and AUTO_SHRINK are turned off. WITH ROLLBACK AFTER 30 SECONDS
                    ' rolls back other sessions' open transactions that would block the change
                    ' once 30 seconds have passed.
                    Using Cmd2 As New SqlCommand(String.Format("ALTER DATABASE [{0}] SET AUTO_CLOSE OFF WITH ROLLBACK AFTER 30 SECONDS", Replace(m_NewSQLDatabase, "]", "]]")), SQLConnect)
                        Cmd2.ExecuteNonQuery()
                    End Using

                    Using Cmd3 As New SqlCommand(String.Format("ALTER DATABASE [{0}] SET AUTO_SHRINK OFF WITH ROLLBACK AFTER 30 SECONDS", Replace(m_NewSQLDatabase, "]", "]]")), SQLConnect)
                        Cmd3.ExecuteNonQuery()
                    End Using

                    ' The server-level connection is released before cAdoNet opens the new
                    ' database on its own connection.
                    SQLConnect.Dispose()
                    SQLConnect = Nothing

                    MELRADEX_CreateDBStatus(MELRADEX_Msg(3623))
                    cAdoNet.Register1 = m_NewRegister1
                    cAdoNet.Register2 = m_NewRegister2

                    cAdoNet.SaveConnectionInfo("", m_NewSQLFailServer, "", m_NewSQLServer, m_NewSQLDatabase)
                    cAdoNet.OpenDatabase("")

                Else
                    SQLConnect.Dispose()
                    SQLConnect = Nothing
                End If
                Finally
                    ' The normal paths already dispose and clear SQLConnect, so this catches only
                    ' the case where an exception left it set.
                    If SQLConnect IsNot Nothing Then SQLConnect.Dispose()
                End Try

                MELRADEX_CreateDBStatus(MELRADEX_Msg(6252))

                ' cOldAdoNet is reconnected with the captured settings. In place, OldDBName now
                ' ends in "_old", so reading comes from the restored copy.
                cOldAdoNet.Register1 = OldRegister1
                cOldAdoNet.Register2 = OldRegister2

                cOldAdoNet.SaveConnectionInfo("", OldFailoverPartner, "", OldServerName, OldDBName)
                cOldAdoNet.OpenDatabase("")

                'Also open a connection to the old database
                OldDB_SQLConnection = New SqlConnection(cOldAdoNet.SQLDBConnection.ConnectionString)
                OldDB_SQLConnection.Open()
            End If


        Catch ex As Exception

            MELRADEX_AssertErrAttach(ex)
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(iRoutine)

        End Try


    End Sub

    ''' <summary>
    ''' Commits and closes cAdoNet, replaces it with a new unpooled object carrying the same
    ''' connection info, hands it to cSyncDBAccess, and disposes the old-side connections. Unless
    ''' m_CopyFromExistingDB is set, it also disposes cOldAdoNet and renames the Jet file for the
    ''' Jet format. Returns True on success, and also when RenameJetDatabase fails; in that case
    ''' cAdoNet is not opened and no final alert appears.
    ''' </summary>
    Private Function CopyDatabaseFinish() As Boolean


        Dim iRoutine As Integer

        CopyDatabaseFinish = False

        Try
            iRoutine = cMELRADEX.MELRADEX_RoutinePush("MELRADEXSyncUtil.CopyDatabaseFinish", -2)

            cSyncDBAccess.Tables.EnforceConstraints = True

            'These variables need to be restored later
            Dim JetPath As String
            Dim SQLServer As String
            Dim SQLFailoverPartner As String
            Dim SQLDBName As String
            Dim Register1 As String
            Dim Register2 As String

            'Get the information for the database we need to save.
            JetPath = cAdoNet.JetPath
            ' These values are read before the close so the replacement object can be given
            ' exactly the same server, failover partner, database, Jet path and credentials.
            SQLServer = cAdoNet.SQLServerName
            SQLFailoverPartner = cAdoNet.SQLFailoverPartner
            SQLDBName = cAdoNet.SQLDBName
            Register1 = cAdoNet.Register1
            Register2 = cAdoNet.Register2

            cAdoNet.CommitTransaction(True)
            cAdoNet.CloseDB(False)
            cAdoNet.CloseDB(True)
            cSyncDBAccess.DataAdapterFreeAll()
            ' Freeing the adapters and replacing the table set leaves no cached adapters or rows
            ' tied to the closed connection.
            cSyncDBAccess.Tables = New SyncDBLib.DBTables

            'Create new objects for the MELRADEXAdoNet.
            'In the process of converting databases constraints and other properties are 
            'changed in the existing objects.
            'Basically we are starting over so we can use the new database.
            cAdoNet = New SyviRel.MELRADEXAdoNet(cMELRADEX)
            cAdoNet.ConnectionPooling = False
            cAdoNet.Register1 = Register1
            cAdoNet.Register2 = Register2
            cAdoNet.SaveConnectionInfo("", SQLFailoverPartner, JetPath, SQLServer, SQLDBName)

            ' cSyncDBAccess is switched to the fresh object so later data access goes through the
            ' new connection settings.
            cSyncDBAccess.SetAdoNet(cAdoNet)

            'FB 8345
            '2010 Jan 22  Make sure that we have removed the connection and object from the app space
            If Not OldDB_OleConnection Is Nothing Then
                ' The OLE DB connection is closed only if open, then always disposed and cleared.
                If OldDB_OleConnection.State = ConnectionState.Open Then
                    OldDB_OleConnection.Close()
                End If
                OldDB_OleConnection.Dispose()
                OldDB_OleConnection = Nothing
            End If

            'Make sure that the SQL connection to the old database is closed.
            'Dispose of it.
            If Not OldDB_SQLConnection Is Nothing Then

                If OldDB_SQLConnection.State = ConnectionState.Open Then
                    OldDB_SQLConnection.Close()
                End If
                OldDB_SQLConnection.Dispose()
                OldDB_SQLConnection = Nothing
            End If

            ' Truncation notes gathered during the copy are shown once here, after the connections
            ' are reset.
            If Len(m_TruncatedText) > 0 Then
                g_WPFThemes.DisplayAlert(MELRADEX_Msg(3816) & MELRADEX_Msg(3817) & Environment.NewLine & Environment.NewLine & m_TruncatedText)
            End If

            m_WelcomeForm.WelcomeMessage = MELRADEX_Msg(6253)

            Copy_ResetCounter()

            'Rename the main database after convertion with .old extension
            'FORMS.MDB should be renamed FORMSOLD.MDB

            If Not m_CopyFromExistingDB Then

                'Restore the old register1 value (needed by the license key generation routine)
                If m_NewDBFormat = "Jet" Then
                    cAdoNet.Register1 = ""
                    cAdoNet.Register2 = ""
                    ' For Jet, cAdoNet's credentials are cleared and its connection info is taken
                    ' from cOldAdoNet's Jet path, server and database name through the
                    ' three-argument overload.
                    cAdoNet.SaveConnectionInfo(cOldAdoNet.JetPath, cOldAdoNet.SQLServerName, cOldAdoNet.SQLDBName)
                End If

                ' cOldAdoNet is closed and released before the rename so the Jet file is no longer
                ' held by it.
                cOldAdoNet.CloseDB(False)
                cOldAdoNet.Dispose()
                cOldAdoNet = Nothing

                If m_NewDBFormat = "Jet" Then
                    ' If the rename fails, the function returns True at once and skips opening
                    ' cAdoNet and the final messages.
                    If RenameJetDatabase() = False Then
                        CopyDatabaseFinish = True
                        Exit Function
                    End If
                End If
            End If

            cAdoNet.OpenDatabase("")
            CopyDatabaseFinish = True

            ' A plain completion message is shown when copying from an existing database or when
            ' no backup was made. Otherwise Jet reports m_BackupDBPath, while SQL first drops
            ' "<name>_old" and then reports the .bak file path.
            If m_CopyFromExistingDB OrElse Len(m_BackupDBPath) = 0 Then
                g_WPFThemes.DisplayAlert(MELRADEX_Msg(5602))
            Else
                If m_NewDBFormat = "Jet" Then
                    g_WPFThemes.DisplayAlert(MELRADEX_Msg(949) & String.Format(MELRADEX_Msg(3235), m_BackupDBPath, cMELRADEX.ProductName))
                Else

                    DropSQLDatabase(m_BackupDBPath & "_old", cAdoNet.SQLServerName)
                    g_WPFThemes.DisplayAlert(MELRADEX_Msg(949) & String.Format(MELRADEX_Msg(5604), m_BakDatabasePath, cMELRADEX.ProductName))

                End If
            End If

        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex)
            Throw

        Finally
            cMELRADEX.MELRADEX_RoutinePop(iRoutine)

        End Try


    End Function

End Class
