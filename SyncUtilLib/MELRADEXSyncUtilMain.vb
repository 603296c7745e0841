' Copies the current database into a new or existing destination, and decides through a chain of
' confirmations how an upgrade should handle the destination. CopyDatabase opens the current
' database through a fresh MELRADEXAdoNet held in cAdoNet and shares it with cSyncDBAccess. It
' records the chosen destination in the m_New* fields, calls CopyDatabasePrepare, then runs the
' copy on a BackgroundWorker while the Welcome dialog blocks this thread. To pick a database, both
' methods swap a new instance into cAdoNet, show a dialog, read the choice back from that instance
' and restore the original. AskToUpgrade only sets the m_CopyFromExistingDB and m_CopyToExistingDB
' flags and the m_New* destination fields for later use.
Imports System.ComponentModel
Imports DorleTra
Imports SyviRel
Imports SyncDBLib
Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.Windows

Partial Public Class MELRADEXSyncUtil
    Implements IDisposable

    ''' <summary>
    ''' Cleared at the start of each CopyDatabase run and checked only after the Welcome dialog
    ''' closes; a non-null value is rethrown wrapped in an ApplicationException, so the caller sees
    ''' the copy as failed.
    ''' </summary>
    Private m_CopyError As Exception
    ''' <summary>
    ''' Declared WithEvents so its events can be bound with Handles clauses; CopyDatabase creates a
    ''' new worker for every run instead of reusing one.
    ''' </summary>
    Private WithEvents m_BackgroundCopy As BackgroundWorker


    ''' <summary>
    ''' Copy subroutine to Copy all of the tables from the Current Database to a new Database saving the changes made in the structure.
    ''' </summary>
    Public Function CopyDatabase(ByRef ErrorMsg As String _
                                , ByRef CurJetPath As String _
                                , ByRef CurSQLServerName As String _
                                , ByRef CurSQLFailServer As String _
                                , ByRef CurSQLDBName As String _
                                , ByRef Register1 As String _
                                , ByRef Register2 As String _
                                , Optional ByRef Options As SyncUtilOptions = Nothing _
                                )  _
    As Boolean
        ' Returns True only when the copy finishes and the connection settings are written; any
        ' early exit or exception leaves cFuncRetVal False. On success the ByRef connection
        ' arguments are overwritten with the values of the connection actually in use, and Options
        ' may be overwritten with CopyIsSQL when the destination is SQL Server.
        Dim cRoutine As Integer
        Dim cFuncRetVal As Boolean = False
        Dim cOldAdoNet As MELRADEXAdoNet = Nothing

        Try
            ' The routine id pushed here is popped in the Finally block, so the push and pop stay
            ' paired on every exit path, including Exit Try and exceptions.
            cRoutine = cMELRADEX.MELRADEX_RoutinePush("MELRADEXSyncUtil.CopyDatabase", -2)

            m_CopyError = Nothing
            m_CopyFromExistingDB = True

            ' A non-zero result from ValidateDB means the current settings are unusable; the
            ' message it returns is kept and prefixed, and the method returns False without
            ' opening anything.
            If ValidateDB(ErrorMsg, CurJetPath, CurSQLServerName, CurSQLFailServer, CurSQLDBName, Register1, Register2, "", 0, PromptOptions.PromptOnError) _
                        <> 0 Then
                ErrorMsg = MELRADEX_Msg(3621) & ErrorMsg
                Exit Try '========>
            End If

            UtilDialog = 8

            ' The form is created only when none exists, but the Finally block drops the
            ' reference, so in practice each call builds a fresh one.
            If m_WelcomeForm Is Nothing Then
                m_WelcomeForm = New Welcome
                SetWinOwner(m_WelcomeForm)
            End If
            CancelRequested = False

            ' Any connection left from an earlier operation is closed and disposed first, so
            ' cAdoNet always refers to the source database opened just below, with pooling turned
            ' off.
            If cAdoNet IsNot Nothing Then
                cAdoNet.CloseDB(False)
                cAdoNet.Dispose()
                cAdoNet = Nothing
            End If
            cAdoNet = New MELRADEXAdoNet(cMELRADEX)
            cAdoNet.ConnectionPooling = False

            cAdoNet.Register1 = Register1
            cAdoNet.Register2 = Register2
            cAdoNet.SaveConnectionInfo("", CurSQLFailServer, CurJetPath, CurSQLServerName, CurSQLDBName)

            cAdoNet.OpenDatabase("", False, True)

            ' The values are read back after opening, so the caller's ByRef variables reflect what
            ' the connection object settled on rather than what was passed in.
            CurJetPath = cAdoNet.JetPath
            CurSQLServerName = cAdoNet.SQLServerName
            CurSQLDBName = cAdoNet.SQLDBName
            CurSQLFailServer = cAdoNet.SQLFailoverPartner
            Register1 = cAdoNet.Register1
            Register2 = cAdoNet.Register2

            cSyncDBAccess.SetAdoNet(cAdoNet)

            ' Yes leads to copying into a database the user picks; No proposes a new destination
            ' whose name is derived from the current one.
            If g_WPFThemes.DisplayConfirm(MELRADEX_Msg(5611), Nothing, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400, True) Then  'Copy to an Existing Database?
                ' The source connection is parked in cOldAdoNet because the picker dialog works on
                ' a new cAdoNet; the choice is read from that new instance below before the source
                ' is put back.
                cOldAdoNet = cAdoNet

                cAdoNet = New MELRADEXAdoNet(cMELRADEX)
                Dim oOpenDB = New OpenDatabase
                SetWinOwner(oOpenDB)
                oOpenDB.OpenExistingDB()
                oOpenDB = Nothing

                If cAdoNet.IsJet Then
                    m_NewDBFormat = "Jet"
                    m_NewDataSource = cAdoNet.JetPath
                    m_NewSQLServer = ""
                    m_NewSQLFailServer = ""
                    m_NewSQLDatabase = ""
                    m_NewRegister1 = ""
                    m_NewRegister2 = ""
                Else
                    m_NewDBFormat = "SQL"
                    m_NewDataSource = ""
                    m_NewSQLServer = cAdoNet.SQLServerName
                    m_NewSQLFailServer = cAdoNet.SQLFailoverPartner
                    m_NewSQLDatabase = cAdoNet.SQLDBName
                    m_NewRegister1 = cAdoNet.Register1
                    m_NewRegister2 = cAdoNet.Register2
                End If
                'Restore database information.
                Dim oNewAdoNet As MELRADEXAdoNet = cAdoNet
                cAdoNet = cOldAdoNet
                ' Both the Jet path and the SQL database name are empty when the dialog returned
                ' no usable database; the probe object is disposed and the copy is abandoned with
                ' a False result.
                If Len(m_NewDataSource) = 0 AndAlso
                   Len(m_NewSQLDatabase) = 0 Then
                    oNewAdoNet.Dispose()
                    oNewAdoNet = Nothing
                    cMELRADEX.cMELRADEXLog.InsertMsg("No Connect String returned from form.", True, True)
                    Exit Try '========>
                End If
                Dim sDBWarning As String = ""
                ' Starts False and becomes True only when the chosen destination is found empty
                ' enough, so any failure in the probe below blocks the copy.
                m_CopyToExistingDB = False
                Try
                    If oNewAdoNet.IsJet Then
                        oNewAdoNet.Register1 = ""
                        oNewAdoNet.Register2 = ""
                        oNewAdoNet.SaveConnectionInfo(m_NewDataSource, "", "")
                        oNewAdoNet.OpenDatabase("", False, True)

                        ' For Jet, a table list is still accepted if every row has a null
                        ' TABLE_SCHEMA; the first row with a schema value marks the file as
                        ' populated. For example, three rows all with DBNull schema leave the flag
                        ' True.
                        Dim oDT = oNewAdoNet.OleDBConnection.GetSchema("Tables")
                        If oDT.Rows.Count <= 0 Then  '"Table" 
                            m_CopyToExistingDB = True
                        Else
                            m_CopyToExistingDB = True

                            For Each oRow As DataRow In oDT.Rows
                                If Not IsDBNull(oRow("TABLE_SCHEMA")) Then
                                    m_CopyToExistingDB = False
                                    'Database is currently populated with a schema
                                    sDBWarning = MELRADEX_Msg(5612)
                                    Exit For
                                End If
                            Next
                        End If
                    Else
                        ' Options is set to CopyIsSQL as soon as the SQL branch is taken, even if
                        ' the probe then fails and the copy is abandoned.
                        Options = SyncUtilOptions.CopyIsSQL

                        oNewAdoNet.Register1 = m_NewRegister1
                        oNewAdoNet.Register2 = m_NewRegister2
                        oNewAdoNet.SaveConnectionInfo("", m_NewSQLFailServer, "", m_NewSQLServer, m_NewSQLDatabase)
                        oNewAdoNet.OpenDatabase("", False, True)

                        Dim oDT = oNewAdoNet.SQLDBConnection.GetSchema("Tables")
                        ' For SQL Server, any table row at all counts as populated; only a
                        ' database with no tables is accepted.
                        If oDT.Rows.Count <= 0 Then  '"Table" 
                            m_CopyToExistingDB = True
                        Else
                            sDBWarning = MELRADEX_Msg(5612) 'Database is currently populated with a schema. 
                        End If
                    End If

                Catch ex As Exception
                    cMELRADEX.cMELRADEXLog.InsertMsg("Unable to use existing database", True, True)
                    sDBWarning = MELRADEX_Msg(5613) 'Unable to use the selected database. We will create a new database for the destination copy of your original database.
                    sDBWarning = sDBWarning & MELRADEXException.MELRADEX_ExceptionMessage(ex)
                Finally
                    ' The probe connection serves only the emptiness check and is disposed on
                    ' every path; CopyDatabasePrepare receives only the saved m_New* values.
                    oNewAdoNet.Dispose()
                    oNewAdoNet = Nothing
                End Try

                If Not m_CopyToExistingDB Then
                    g_WPFThemes.DisplayAlert(sDBWarning, Nothing, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
                    Exit Try '========>
                End If
                CopyDatabasePrepare(m_NewSQLDatabase, m_NewSQLServer, m_NewSQLFailServer, m_NewDataSource, m_NewRegister1, m_NewRegister2, "~~New.mdb")
            Else
                ' No path: a new destination name is derived from the source and offered to the
                ' user as the default.
                Dim sNewDataSource As String
                Dim sNewSQLServer As String
                Dim sNewSQLFailServer As String = ""
                Dim sNewSQLDatabase As String

                If cAdoNet.IsJet Then
                    m_NewDBFormat = "Jet"

                    sNewDataSource = cAdoNet.JetPath
                    ' The last four characters are replaced, assuming a dot and a three-letter
                    ' extension. For example, C:\Data\Sales.mdb becomes C:\Data\Sales_Copy.mdb.
                    sNewDataSource = Left(sNewDataSource, Len(sNewDataSource) - 4) & "_Copy.mdb"
                    sNewSQLServer = ""
                    sNewSQLFailServer = ""
                    sNewSQLDatabase = ""
                Else
                    m_NewDBFormat = "SQL"

                    sNewSQLDatabase = cAdoNet.SQLDBName
                    sNewSQLDatabase = sNewSQLDatabase & "_copy"
                    sNewSQLServer = cAdoNet.SQLServerName
                    sNewSQLFailServer = cAdoNet.SQLFailoverPartner

                    Dim oTable As New DataTable
                    ' sysfiles rows with GroupId 1 belong to the primary filegroup; the first
                    ' row's physical file name is the basis for the copy's data file.
                    cAdoNet.FillDataTable("SELECT Name, Filename FROM sysfiles WHERE GroupId=1", False, Nothing, CommandType.Text, 600, Nothing, Nothing, False, oTable, 0, Nothing, Nothing, False)
                    If oTable.Rows.Count > 0 Then
                        sNewDataSource = CType(oTable.Rows.Item(0)("FileName"), String).Trim
                        ' The last dot in the path locates the extension. For D:\SQL\Sales.mdf, i
                        ' is the position of that dot, Mid keeps D:\SQL\Sales, and the result is
                        ' D:\SQL\Sales_copy.mdf.
                        Dim i As Integer = InStrRev(sNewDataSource, ".", -1, CompareMethod.Text)
                        sNewDataSource = Mid(sNewDataSource, 1, i - 1) & "_copy.mdf"
                    Else
                        ' When sysfiles returns no rows, the data file defaults to the product
                        ' name with an .mdf extension inside the product's shared data folder.
                        sNewDataSource = cMELRADEX.SharedDataFolderForProductVersion & cMELRADEX.ProductName & ".mdf"
                    End If
                    oTable.Dispose()
                    oTable = Nothing
                End If

                Dim oOpenDB = New OpenDatabase
                SetWinOwner(oOpenDB)
                Dim sRegister1 As String = ""
                Dim sRegister2 As String = ""
                ' The derived names go in as defaults; afterwards the same variables and
                ' m_NewDBFormat are read as the user's final choice.
                oOpenDB.ChooseType(m_NewDBFormat, sNewSQLDatabase, sNewSQLServer, sNewDataSource _
                                   , sRegister1 _
                                   , sRegister2 _
                                   , sNewSQLFailServer _
                                  )
                oOpenDB = Nothing

                ' An empty format after the dialog is treated as a cancel, and the method returns
                ' False.
                If Len(m_NewDBFormat) = 0 Then
                    Exit Try
                End If

                ' The last argument to CopyDatabasePrepare differs by format: Jet copies pass
                ' _Copy.mdb and SQL copies pass _Old.mdf along with the server, database and
                ' register values.
                If m_NewDBFormat = "Jet" Then
                    CopyDatabasePrepare("", "", "", sNewDataSource, "", "", "_Copy.mdb")
                Else
                    Options = SyncUtilOptions.CopyIsSQL
                    CopyDatabasePrepare(sNewSQLDatabase, sNewSQLServer, sNewSQLFailServer, sNewDataSource, sRegister1, sRegister2, "_Old.mdf")
                End If

            End If

            ' RunWorkerAsync returns at once and the copy runs on a worker thread; ShowDialog then
            ' blocks this thread until the Welcome dialog is closed, and only after that is
            ' m_CopyError inspected.
            m_BackgroundCopy = New BackgroundWorker
            m_BackgroundCopy.RunWorkerAsync()

            m_WelcomeForm.ShowDialog()
            If m_CopyError IsNot Nothing Then
                Throw New ApplicationException(MELRADEX_Msg(5614), m_CopyError)
            End If

            ' The ByRef arguments are refreshed from cAdoNet after the copy, so the caller
            ' receives the connection the copy ended with.
            CurJetPath = cAdoNet.JetPath
            CurSQLServerName = cAdoNet.SQLServerName
            CurSQLDBName = cAdoNet.SQLDBName
            Register1 = cAdoNet.Register1
            Register2 = cAdoNet.Register2

            cAdoNet.WriteConnectionInfo("", "")

            ' SQL Server databases have their lock folder chosen through the GetLockPath dialog;
            ' Jet databases store the folder of the database file, resolved to its UNC form, as
            ' the LockFolder control value.
            If cAdoNet.IsSqlServer Then
                Dim oGetLock As New GetLockPath
                SetWinOwner(oGetLock)
                oGetLock.GetLockFolder(cSyncDBAccess)
                oGetLock = Nothing
            Else
                cSyncDBAccess.ControlValueSet("LockFolder", cMELRADEX.MELRADEX_GetDirFromPath(cMELRADEX.MELRADEX_UNCPath(cAdoNet.JetPath), True), "", "")
            End If

            ' This is the only place that sets the result to True.
            cFuncRetVal = True
            Exit Try '========>

        Catch ex As Exception
            ' Any exception, including the wrapped background copy error, is reported here, and
            ' the method returns False.
            AssertDebugNotify(ex)
        Finally
            ' On failure, m_NewDataSource is deleted only when a connection with a SQL database
            ' name is still open and the existing-database path set cOldAdoNet.
            If Not cFuncRetVal AndAlso
                cAdoNet IsNot Nothing AndAlso
                Len(cAdoNet.SQLDBName) > 0 AndAlso
                cOldAdoNet IsNot Nothing Then
                DeleteFileWithRetry(m_NewDataSource)
            End If
            ' The connections held in these fields are closed if open, then disposed and cleared,
            ' whether or not the copy succeeded.
            If OldDB_OleConnection IsNot Nothing Then
                If OldDB_OleConnection.State = ConnectionState.Open Then
                    OldDB_OleConnection.Close()
                End If
                OldDB_OleConnection.Dispose()
                OldDB_OleConnection = Nothing
            End If
            If OldDB_SQLConnection IsNot Nothing Then
                If OldDB_SQLConnection.State = ConnectionState.Open Then
                    OldDB_SQLConnection.Close()
                End If

                OldDB_SQLConnection.Dispose()
                OldDB_SQLConnection = Nothing
            End If
            ' The parked source connection exists only on the existing-database path and is closed
            ' here.
            If cOldAdoNet IsNot Nothing Then
                cOldAdoNet.CloseDB(False)
                cOldAdoNet.Dispose()
                cOldAdoNet = Nothing
            End If
            ' Data adapters held by cSyncDBAccess are freed before the shared connection closes,
            ' and cAdoNet is left Nothing for the next operation to reopen.
            If cAdoNet IsNot Nothing Then
                cSyncDBAccess.DataAdapterFreeAll()
                cAdoNet.CloseDB(False)
                cAdoNet.Dispose()
                cAdoNet = Nothing
            End If

            ' Dropping the reference makes the next CopyDatabase call create a new Welcome form.
            m_WelcomeForm = Nothing

            cMELRADEX.MELRADEX_RoutinePop(cRoutine)
        End Try

        Return cFuncRetVal
    End Function

    Private Function AskToUpgrade(ByVal UpgradeFrom As Integer, Optional ByVal NewDatabase As Boolean = True) As Boolean
        ' Returns True when the user confirms an upgrade path and, where needed, a destination has
        ' been picked or created; declining any confirmation or failing a check returns False. The
        ' choice is passed on through m_CopyFromExistingDB, m_CopyToExistingDB and the m_New*
        ' fields, not through the return value.
        Dim cRoutine As Integer
        Dim cFuncRetVal As Boolean = False

        Try
            cRoutine = cMELRADEX.MELRADEX_RoutinePush("MELRADEXSyncUtil.AskToUpgrade", -2)
            ' Copying from the existing database is off by default and is switched on only by the
            ' confirmations below.
            m_CopyFromExistingDB = False

            If NewDatabase Then

                m_CopyToExistingDB = False
                ' The first confirmation is required; answering No ends the method with False
                ' before any other prompt.
                If Not g_WPFThemes.DisplayConfirm(String.Format(MELRADEX_Msg(3254), cMELRADEX.ProductName) _
                                & MELRADEX_Msg(5615) _
                                & MELRADEX_Msg(6242) & Environment.NewLine & Environment.NewLine _
                                & MELRADEX_Msg(5617) _
                                , Nothing, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400, True) Then '            "You must upgrade with a new database. Are you sure you want to proceed?"
                    Exit Try
                End If

                'Possibly Copy data to the new database?
                If UpgradeFrom < m_CurrentDBVersion Then
                    m_CopyFromExistingDB = g_WPFThemes.DisplayConfirm(MELRADEX_Msg(6243) & Environment.NewLine & Environment.NewLine _
                                    & MELRADEX_Msg(6244) _
                                    & MELRADEX_Msg(6245) _
                                    , Nothing, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400, True)

                End If

                If g_WPFThemes.DisplayConfirm(MELRADEX_Msg(5618) & Environment.NewLine & Environment.NewLine _
                                & MELRADEX_Msg(6246) _
                                & MELRADEX_Msg(6247) _
                                & MELRADEX_Msg(6248) _
                                , Nothing, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400, True) Then ' "Do you want to upgrade the existing database?" 
                    'Copy to an Existing Database?
                    ' Yes to use an existing database.
                    Dim cOldAdoNet As MELRADEXAdoNet
                    ' The same swap as in CopyDatabase: the picker works on a new cAdoNet, and the
                    ' original is restored right after the choice is read.
                    cOldAdoNet = cAdoNet

                    cAdoNet = New MELRADEXAdoNet(cMELRADEX)
                    Dim oOpenDB = New OpenDatabase
                    SetWinOwner(oOpenDB)
                    oOpenDB.OpenExistingDB()
                    oOpenDB = Nothing

                    If cAdoNet.IsJet Then
                        m_NewDBFormat = "Jet"
                        m_NewDataSource = cAdoNet.JetPath
                        m_NewSQLServer = ""
                        m_NewSQLFailServer = ""
                        m_NewSQLDatabase = ""
                        m_NewRegister1 = ""
                        m_NewRegister2 = ""
                    Else
                        m_NewDBFormat = "SQL"
                        m_NewDataSource = ""
                        m_NewSQLServer = cAdoNet.SQLServerName
                        m_NewSQLFailServer = cAdoNet.SQLFailoverPartner
                        m_NewSQLDatabase = cAdoNet.SQLDBName
                        m_NewRegister1 = cAdoNet.Register1
                        m_NewRegister2 = cAdoNet.Register2
                    End If
                    'Restore database information.
                    Dim oNewAdoNet As MELRADEXAdoNet = cAdoNet
                    cAdoNet = cOldAdoNet

                    ' No Jet path and no SQL database name means nothing was picked, so the method
                    ' returns False.
                    If Len(m_NewDataSource) = 0 AndAlso
                       Len(m_NewSQLDatabase) = 0 Then
                        oNewAdoNet.Dispose()
                        oNewAdoNet = Nothing
                        cMELRADEX.cMELRADEXLog.InsertMsg("No Connect String returned from form.", True, True)
                        Exit Try
                    End If

                    Dim sDBWarning As String = ""
                    Try
                        If oNewAdoNet.IsJet Then
                            oNewAdoNet.Register1 = ""
                            oNewAdoNet.Register2 = ""
                            ' For Jet the server and database arguments are the empty strings set
                            ' just above, so only the file path matters here.
                            oNewAdoNet.SaveConnectionInfo(m_NewDataSource, m_NewSQLServer, m_NewSQLDatabase)
                            oNewAdoNet.OpenDatabase("", False, True)

                            Dim oDT = oNewAdoNet.OleDBConnection.GetSchema("Tables")
                            If oDT.Rows.Count <= 0 Then  '"Table" 
                                m_CopyToExistingDB = True
                            Else
                                For Each oRow As DataRow In oDT.Rows
                                    If Not IsDBNull(oRow("TABLE_SCHEMA")) Then
                                        'Database is currently populated with a schema
                                        sDBWarning = MELRADEX_Msg(5612)
                                        Exit For
                                    End If
                                Next
                                ' For Jet the flag is True only when no row carried a TABLE_SCHEMA
                                ' value, because only such a row sets the warning.
                                m_CopyToExistingDB = Len(sDBWarning) = 0
                            End If
                        Else
                            oNewAdoNet.Register1 = m_NewRegister1
                            oNewAdoNet.Register2 = m_NewRegister2
                            oNewAdoNet.SaveConnectionInfo("", m_NewSQLFailServer, "", m_NewSQLServer, m_NewSQLDatabase)
                            oNewAdoNet.OpenDatabase("", False, True)

                            Dim oDT = oNewAdoNet.SQLDBConnection.GetSchema("Tables")
                            If oDT.Rows.Count <= 0 Then  '"Table" 
                                m_CopyToExistingDB = True
                            Else
                                sDBWarning = MELRADEX_Msg(5612) 'Database is currently populated with a schema. 
                            End If
                        End If
                        ' Accepting an empty existing destination also means data will be copied
                        ' from the current database.
                        If m_CopyToExistingDB Then
                            m_CopyFromExistingDB = True
                        End If

                    Catch ex As Exception
                        cMELRADEX.cMELRADEXLog.InsertMsg("Unable to use existing database", True, True)
                        sDBWarning = MELRADEX_Msg(5613) 'Unable to use the selected database. We will create a new database for the destination copy of your original database.
                        sDBWarning = sDBWarning & MELRADEXException.MELRADEX_ExceptionMessage(ex)
                    Finally
                        oNewAdoNet.Dispose()
                        oNewAdoNet = Nothing
                    End Try

                    ' A populated destination or a failed probe shows the collected warning and
                    ' returns False.
                    If Not m_CopyToExistingDB Then
                        g_WPFThemes.DisplayAlert(sDBWarning, Nothing, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
                        Exit Try
                    End If

                ElseIf m_CopyFromExistingDB Then
                    If Not g_WPFThemes.DisplayConfirm(MELRADEX_Msg(6249) _
                                & MELRADEX_Msg(6250) _
                                & MELRADEX_Msg(6251) & Environment.NewLine & Environment.NewLine _
                                & MELRADEX_Msg(957) & Environment.NewLine & Environment.NewLine _
                                & MELRADEX_Msg(5617) _
                                , Nothing, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400, True) Then
                        Exit Try
                    End If

                ElseIf m_NewDBFormat = "Jet" Then
                    If Not g_WPFThemes.DisplayConfirm(MELRADEX_Msg(5619) _
                                & MELRADEX_Msg(956) _
                                & MELRADEX_Msg(957) _
                                & String.Format(MELRADEX_Msg(3255), cMELRADEX.ProductName) & Environment.NewLine & Environment.NewLine _
                                & MELRADEX_Msg(5617) _
                                , Nothing, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400, True) Then
                        Exit Try
                    End If

                Else
                    If Not g_WPFThemes.DisplayConfirm(MELRADEX_Msg(5621) _
                                & MELRADEX_Msg(5622) _
                                & MELRADEX_Msg(957) _
                                & String.Format(MELRADEX_Msg(3255), cMELRADEX.ProductName) & Environment.NewLine & Environment.NewLine _
                                & MELRADEX_Msg(5617) _
                                , Nothing, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400, True) Then
                        Exit Try
                    End If
                End If

            Else
                'Copy to a New Database - Copy to an Existing Database?
                m_CopyToExistingDB = True

                If Not g_WPFThemes.DisplayConfirm(String.Format(MELRADEX_Msg(3254), cMELRADEX.ProductName) _
                                          & MELRADEX_Msg(960) _
                                          & String.Format(MELRADEX_Msg(5623), cMELRADEX.ProductName) & Environment.NewLine & Environment.NewLine _
                                          & MELRADEX_Msg(959) _
                                    , Nothing, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400, True) Then
                    Exit Try
                End If

            End If

            ' Runs only when data should be copied but no existing destination was accepted; a new
            ' database is created through the dialog and recorded as the destination.
            If m_CopyFromExistingDB AndAlso
                Not m_CopyToExistingDB Then
                Dim cOldAdoNet As MELRADEXAdoNet
                cOldAdoNet = cAdoNet

                ' The new instance is seeded with the current connection's settings before the
                ' dialog runs; the dialog's result is read back from it once the original is
                ' restored.
                cAdoNet = New MELRADEXAdoNet(cMELRADEX)
                cAdoNet.Register1 = cOldAdoNet.Register1
                cAdoNet.Register2 = cOldAdoNet.Register2
                cAdoNet.SaveConnectionInfo("", cOldAdoNet.SQLFailoverPartner, cOldAdoNet.JetPath, cOldAdoNet.SQLServerName, cOldAdoNet.SQLDBName)

                Dim oOpenDB = New OpenDatabase
                SetWinOwner(oOpenDB)
                oOpenDB.CreateNewDB()
                oOpenDB.Close()
                oOpenDB = Nothing

                Dim cNewAdoNet As MELRADEXAdoNet
                cNewAdoNet = cAdoNet
                cAdoNet = cOldAdoNet

                ' Neither a Jet path nor a SQL database name means no database was created, so the
                ' method returns False.
                If Len(cNewAdoNet.JetPath) = 0 AndAlso
                   Len(cNewAdoNet.SQLDBName) = 0 Then
                    cMELRADEX.cMELRADEXLog.InsertMsg("No Connect String returned from form.", True, True)
                    cNewAdoNet.Dispose()
                    cNewAdoNet = Nothing
                    Exit Try '========>
                End If

                If cNewAdoNet.IsJet Then
                    m_NewDBFormat = "Jet"
                    m_NewDataSource = cNewAdoNet.JetPath
                    m_NewSQLServer = ""
                    m_NewSQLFailServer = ""
                    m_NewSQLDatabase = ""
                    m_NewRegister1 = ""
                    m_NewRegister2 = ""
                Else
                    m_NewDBFormat = "SQL"
                    m_NewDataSource = ""

                    m_NewSQLServer = cNewAdoNet.SQLServerName
                    m_NewSQLFailServer = cNewAdoNet.SQLFailoverPartner
                    m_NewSQLDatabase = cNewAdoNet.SQLDBName
                    m_NewRegister1 = cNewAdoNet.Register1
                    m_NewRegister2 = cNewAdoNet.Register2
                End If
                ' The created database is only recorded here; its connection is closed and
                ' disposed before the copy runs.
                cNewAdoNet.CloseDB(True)
                cNewAdoNet.Dispose()
                cNewAdoNet = Nothing

                ' The newly created database now exists, so the copy later targets it as an
                ' existing destination.
                m_CopyToExistingDB = True
            End If

            cFuncRetVal = True
            Exit Try '========>

        Catch ex As Exception
            MELRADEX_AssertNotify(ex, "", "")

        Finally
            ' This runs on every exit, so m_WelcomeForm must already exist whenever this method is
            ' called.
            m_WelcomeForm.SetMessage("")

            cMELRADEX.MELRADEX_RoutinePop(cRoutine)
        End Try

        Return cFuncRetVal
    End Function

    ''' <summary>
    ''' Returns the error description held by cMELRADEX, not one kept by this class.
    ''' </summary>
    Public ReadOnly Property LastErrorMessage As String
        Get
            Return cMELRADEX.MELRADEXErr_Description
        End Get
    End Property

End Class
