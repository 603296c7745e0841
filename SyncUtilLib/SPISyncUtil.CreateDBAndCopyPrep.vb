' Prepares a copy of the sync database into a new Jet or SQL Server database, and adds foreign-key
' relationships to a newly created database. CopyDatabasePrepare resets the copy state and keeps
' the current connection as cOldAdoNet, along with a second raw connection to it. It then creates
' a fresh cAdoNet and picks a preparation routine from the source type and the target format in
' m_NewDBFormat. A preparation routine fills m_OldDataSource, m_NewDataSource and, for SQL
' targets, the m_NewSQL* and m_NewRegister* fields, then opens cAdoNet on the target. The caller
' then attaches cAdoNet to cSyncDBAccess and initializes it. The larger routines bracket their
' work with SPI_RoutinePush and a Finally SPI_RoutinePop, so the routine stack is restored even
' when SPI_AssertErrAttach reports an exception and it is rethrown.
#Region "ImportsStatements"
Imports ADODB
Imports ADOX
Imports System.ComponentModel
Imports System.Data
Imports System.Data.SqlClient
Imports System.IO
Imports DorleTra.SPICommon
Imports SyviRel
Imports SyncDBLib
Imports SPILicenseLib4
#End Region

Partial Public Class MELRADEXSyncUtil
    Implements IDisposable

#Region "ClassLevelVariables"
#End Region

#Region "CreateDB"
    ''' <summary>
    ''' SPI_CreateDBRelationships
    ''' </summary>
    ''' <param name="clsADOX"></param>
    Private Sub SPI_CreateDBRelationships(clsADOX As MELRADEXAdoXUtility)
        ' Adds each foreign key with the helper's three-call sequence: CreateRelationshipStart
        ' names the child table, the relationship and the parent table, CreateRelationshipColumn
        ' pairs a child column with a parent column, and CreateRelationshipFinish commits it.
        ' Starting a new relationship before finishing the previous one breaks this sequence.
        Const cProc As String = "SPISyncUtil.SPI_CreateDBRelationships"
        Dim RoutineLevel As Integer
        Try
            RoutineLevel = cSPI.SPI_RoutinePush(cProc, -2)

            ' The status text is the shared message for index 2137 followed by the child table
            ' name, so the welcome form shows which table is being linked.
            Dim StatusMsg As String = SPI_Msg(2137) & "AgentConfigs"
            MELRADEX_CreateDBStatus(StatusMsg)
            clsADOX.CreateRelationshipStart("AgentConfigs", "ServersAgentConfigs", 2, "Servers", 1, 1)
            ' The child column and the parent column can have different names:
            ' AgentConfigs.AgentId refers to Servers.ServerId.
            clsADOX.CreateRelationshipColumn("AgentId", "ServerId")
            clsADOX.CreateRelationshipFinish()

            StatusMsg = SPI_Msg(2137) & "ArchiveRuleIntervals"
            MELRADEX_CreateDBStatus(StatusMsg)
            clsADOX.CreateRelationshipStart("ArchiveRuleIntervals", "ArchiveRulesArchiveRuleIntervals", 2, "ArchiveRules", 1, 1)
            clsADOX.CreateRelationshipColumn("ArchiveRuleId", "ArchiveRuleId")
            clsADOX.CreateRelationshipFinish()

            StatusMsg = SPI_Msg(2137) & "JobDefinitions"
            MELRADEX_CreateDBStatus(StatusMsg)
            ' From here the relationship names are brace-wrapped GUID strings instead of composed
            ' table names, and they are passed to ADOX unchanged.
            clsADOX.CreateRelationshipStart("JobDefinitions", "{58229F12-ACF9-11D3-9BE8-0050DA6BFA5E}", 2, "RelationRoots", 1, 1)
            clsADOX.CreateRelationshipColumn("RelationId", "RelationId")
            clsADOX.CreateRelationshipFinish()

            ' JobDefinitions gets a second relationship, to Schedules. No new status message is
            ' sent first, so the form still shows the JobDefinitions message.
            clsADOX.CreateRelationshipStart("JobDefinitions", "{58229F16-ACF9-11D3-9BE8-0050DA6BFA5E}", 2, "Schedules", 1, 1)
            clsADOX.CreateRelationshipColumn("ScheduleId", "ScheduleId")
            clsADOX.CreateRelationshipFinish()

            StatusMsg = SPI_Msg(2137) & "MonitorIntervals"
            MELRADEX_CreateDBStatus(StatusMsg)
            clsADOX.CreateRelationshipStart("MonitorIntervals", "{58229F17-ACF9-11D3-9BE8-0050DA6BFA5E}", 2, "Schedules", 1, 1)
            clsADOX.CreateRelationshipColumn("ScheduleId", "ScheduleId")
            clsADOX.CreateRelationshipFinish()

            StatusMsg = SPI_Msg(2137) & "RelationRoots"
            MELRADEX_CreateDBStatus(StatusMsg)

            StatusMsg = SPI_Msg(2137) & "RelationRulePaths"
            MELRADEX_CreateDBStatus(StatusMsg)
            clsADOX.CreateRelationshipStart("RelationRulePaths", "{58229F13-ACF9-11D3-9BE8-0050DA6BFA5E}", 2, "RelationRoots", 1, 1)
            clsADOX.CreateRelationshipColumn("RelationId", "RelationId")
            clsADOX.CreateRelationshipFinish()

            StatusMsg = SPI_Msg(2137) & "RelationRules"
            MELRADEX_CreateDBStatus(StatusMsg)
            clsADOX.CreateRelationshipStart("RelationRules", "{58229F14-ACF9-11D3-9BE8-0050DA6BFA5E}", 2, "RelationRoots", 1, 1)
            clsADOX.CreateRelationshipColumn("RelationId", "RelationId")
            clsADOX.CreateRelationshipFinish()

            StatusMsg = SPI_Msg(2137) & "RootPaths"
            MELRADEX_CreateDBStatus(StatusMsg)
            clsADOX.CreateRelationshipStart("RootPaths", "{58229F15-ACF9-11D3-9BE8-0050DA6BFA5E}", 2, "RelationRoots", 1, 1)
            clsADOX.CreateRelationshipColumn("RelationId", "RelationId")
            clsADOX.CreateRelationshipFinish()

            StatusMsg = SPI_Msg(2137) & "Schedules"
            MELRADEX_CreateDBStatus(StatusMsg)
        Catch ex As Exception
            SPI_AssertErrAttach(ex, "", "")
            Throw
        Finally
            cSPI.SPI_RoutinePop(RoutineLevel)
        End Try
    End Sub

    ''' <summary>
    ''' SPI_CreateDBQueries
    ''' </summary>
    ''' <param name="clsADOX"></param>
    Private Sub SPI_CreateDBQueries(clsADOX As MELRADEXAdoXUtility)
        Const cProc As String = "SPISyncUtil.SPI_CreateDBQueries"
        Dim RoutineLevel As Integer
        Try
            RoutineLevel = cSPI.SPI_RoutinePush(cProc, -2)

        Catch ex As Exception
            SPI_AssertErrAttach(ex, "", "")
            Throw
        Finally
            cSPI.SPI_RoutinePop(RoutineLevel)
        End Try
    End Sub

    ''' <summary>
    ''' Status updates are dropped silently when no welcome form is attached, so this routine can
    ''' run without a UI. StatusMsg is passed ByRef but is only read.
    ''' </summary>
    Private Sub MELRADEX_CreateDBStatus(ByRef StatusMsg As String)
        If (m_WelcomeForm IsNot Nothing) Then
            m_WelcomeForm.WelcomeMessage = StatusMsg
        End If
    End Sub

    ''' <summary>
    ''' doubles single quotes (') for use in SQL strings
    ''' </summary>
    ''' <param name="SQLString"></param>
    ''' <returns></returns>
    Private Function DblQuotes(ByRef SQLString As String) As String
        ' Makes text safe to embed between single quotes in SQL by doubling each quote, so O'Neil
        ' becomes O''Neil. The argument itself is left unchanged.
        Return Replace(SQLString, "'", "''")
    End Function

#End Region



#Region "CopyDatabase"
    ''' <summary>
    ''' Copy the database so we can add the new fields and convert the database.
    ''' </summary>
    ''' <param name="DBName"></param>
    ''' <param name="DBServer"></param>
    ''' <param name="DBFilePath"></param>
    ''' <remarks></remarks>
    Private Sub CopyDatabasePrepare(DBName As String, DBServer As String, DBFailServer As String, _
                                    DBFilePath As String, Register1 As String, Register2 As String, _
                                    Optional DBSuffix As String = "~~New.mdb")
        Const cProc As String = "SPISyncUtil.CopyDatabasePrepare"
        Dim RoutineLevel As Integer
        Try
            RoutineLevel = cSPI.SPI_RoutinePush(cProc, -2)

            ' Clears the cancel flag, resets the copy counter and records the UTC start time
            ' before any work, so a previous run's state does not carry into this copy.
            CancelRequested = False
            Copy_ResetCounter()
            g_DBCopyStart = DateTime.UtcNow

            'cSyncDBAccess for SPISyncUtil is persistent so make sure this re-instantiated if needed.
            If (cSyncDBAccess.Tables IsNot Nothing) Then
                ' The old table set is disposed before it is replaced, so its resources are
                ' released rather than left to garbage collection.
                cSyncDBAccess.Tables.Dispose()
                cSyncDBAccess.Tables = Nothing
            End If

            cSyncDBAccess.Tables = New DBTables

            'Keep a copy of the original database connection. First have to create the copy so we can set
            ' connection values in the object and then get them to set the complete connection.
            cOldAdoNet = cAdoNet
            ' When there is no current connection, a new one is built with empty connection values
            ' and pooling off, then opened, so that the source can still be read.
            If (cOldAdoNet Is Nothing) Then
                cOldAdoNet = New SPIAdoNet(cSPI)
                cOldAdoNet.ConnectionPooling = False
                cOldAdoNet.SaveConnectionInfo("", "", "")
                cOldAdoNet.OpenDatabase("", False, True)
            End If

            ' A second plain ADO.NET connection to the source is opened, using the same connection
            ' string. It is kept in class fields and stays open after this routine returns.
            If (cOldAdoNet.IsSqlServer) Then
                OldDB_SQLConnection = New SqlConnection(cOldAdoNet.SQLDBConnection.ConnectionString)
                OldDB_SQLConnection.Open()
            Else
                OldDB_OleConnection = New OleDb.OleDbConnection(cOldAdoNet.OleDBConnection.ConnectionString)
                OldDB_OleConnection.Open()
            End If

            'Create a separate object for the new database. If everything is successful we'll assign the
            ' newly created database to cAdoNet. This was created for the sync utility and will only be
            ' created when needed (IE: no copy is done), so it will have to be created pretty much for
            ' every case. It will be reinstantiated if if has already been created (IE: Resync with an
            ' existing database)
            cAdoNet = Nothing
            ' The new connection object is created before dispatch because each preparation
            ' routine configures and opens cAdoNet as the target.
            cAdoNet = New SPIAdoNet(cSPI)

            ' The source type comes from the old connection and the target type from
            ' m_NewDBFormat. Any value other than "Jet" is treated as SQL Server, which gives four
            ' possible preparation paths.
            If (cOldAdoNet.IsJet) Then
                If (m_NewDBFormat = "Jet") Then
                    CopyPrepJetToJet(DBFilePath, DBSuffix)
                Else
                    CopyPrepJetToSQL(DBFilePath, DBSuffix, DBName, DBServer, DBFailServer, Register1, Register2)
                End If
            Else
                If (m_NewDBFormat = "Jet") Then
                    CopyPrepSQLToJet(DBFilePath)
                Else
                    CopyPrepSQLToSQL(DBFilePath, DBSuffix, DBName, DBServer, DBFailServer, Register1, Register2)
                End If
            End If

            ' Gives a pending cancel request a chance to act after the target database exists but
            ' before it is attached and initialized.
            Copy_TestCancel(100)

            'Set the AdoNet connection to the new database. 
            cSyncDBAccess.SetAdoNet(cAdoNet)

            ' If the new database cannot be initialized, error 1003 is reported through
            ' SPI_ErrAttach with message 964.
            If (Not InitializeNewDB(False)) Then
                cSPI.SPI_ErrAttach(1003, SPI_Msg(964), True, True, -1, False, , , Nothing, "")
            End If

            ' Constraint enforcement on the table set is switched off only after the new
            ' connection has been attached and initialized.
            cSyncDBAccess.Tables.EnforceConstraints = False

        Catch ex As Exception
            SPI_AssertErrAttach(ex, "", "")
            Throw
        Finally
            cSPI.SPI_RoutinePop(RoutineLevel)
        End Try
    End Sub

    ''' <summary>
    ''' Copy Jet to Jet
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub CopyPrepJetToJet(DBFilePath As String, DBSuffix As String)
        Const cProc As String = "SPISyncUtil.CopyPrepJetToJet"
        Dim RoutineLevel As Integer
        Try
            RoutineLevel = cSPI.SPI_RoutinePush(cProc, -2)

            Dim StatusMsg As String

            ' For a Jet source, the old data source is the file path of the open Jet database. The
            ' new path defaults to the old path up to its last dot plus DBSuffix. For example,
            ' C:\Data\Sync.mdb with the default suffix gives C:\Data\Sync~~New.mdb.
            m_OldDataSource = cOldAdoNet.JetPath
            Dim dotPos As Integer = InStrRev(m_OldDataSource, ".", -1, CompareMethod.Text)   'Find the dot
            If Len(DBFilePath) = 0 Then
                'Fix to set name based on provided name, use "~~new.mdb" instead of using these db names.
                m_NewDataSource = Left(m_OldDataSource, dotPos - 1) & DBSuffix
            Else
                m_NewDataSource = DBFilePath
            End If

            If Not m_CopyToExistingDB Then
                ' The backup path drops the last four characters of the source path, so
                ' C:\Data\Sync.mdb becomes C:\Data\Sync.bak. This assumes a three-letter
                ' extension.
                m_BackupDBPath = Left(m_OldDataSource, Len(m_OldDataSource) - 4) & ".bak"
                ' Only the default suffix triggers the backup check. If a backup exists, the user
                ' is asked to confirm, declining reports error 1001, and the old backup is then
                ' deleted. A custom suffix skips both the prompt and the deletion.
                If (DBSuffix = "~~New.mdb") AndAlso (File.Exists(m_BackupDBPath)) Then
                    If Not g_WPFThemes.DisplayConfirm(SPI_Msg(5625) & m_BackupDBPath & Environment.NewLine & Environment.NewLine & SPI_Msg(5626),
                                                      Nothing, Nothing, System.Windows.WindowStartupLocation.CenterOwner, Nothing, 400, True) Then
                        'We don't want to do this
                        cSPI.SPI_ErrAttach(1001, SPI_Msg(963), True, True, -1, False, , , Nothing, "")
                    End If
                    'Remove the backup
                    DeleteFileWithRetry(m_BackupDBPath)
                End If
            End If

            ' When creating a fresh Jet file, any existing file at the target path is deleted
            ' first, because creating the catalog needs a path where no file exists.
            If Not m_CopyToExistingDB Then
                'Remove an existing file at the new location
                If File.Exists(m_NewDataSource) Then
                    DeleteFileWithRetry(m_NewDataSource)
                End If

                StatusMsg = SPI_Msg(3241)
                'Update the copy status message
                MELRADEX_CreateDBStatus(StatusMsg)

                'Create a new database
                cAdoNet.Register1 = ""
                ' A Jet file needs no credentials, so both register values are cleared before the
                ' connection info is saved and used to build DBConnString for ADOX.
                cAdoNet.Register2 = ""
                cAdoNet.SaveConnectionInfo(m_NewDataSource, "", "")

                Dim catalog As New ADOX.Catalog()
                ' Catalog.Create makes the new empty Jet file and leaves an ADODB connection open
                ' on it.
                catalog.Create(cAdoNet.DBConnString)

                'TEKLIBX-128: Sync record to new database
                'Add the DSNLess connection string to the SPIAdonet object.
                cAdoNet.DBConnString = DirectCast(catalog.ActiveConnection, ADODB.Connection).ConnectionString
                ' The connection string ADOX actually used replaces the saved one, so later opens
                ' use the same provider settings. The ADODB connection is then closed so that
                ' cAdoNet can open the file itself.
                DirectCast(catalog.ActiveConnection, ADODB.Connection).Close()
            Else
                ' When copying into an existing database, the target comes entirely from the
                ' m_New* fields. This routine does not assign them, so they must already hold the
                ' target server, database, path and credentials.
                cAdoNet.Register1 = m_NewRegister1
                cAdoNet.Register2 = m_NewRegister2
                cAdoNet.JetPath = m_NewDataSource
                cAdoNet.SQLServerName = m_NewSQLServer
                cAdoNet.SQLFailoverPartner = m_NewSQLFailServer
                cAdoNet.SQLDBName = m_NewSQLDatabase
                cAdoNet.SQLFailoverPartner = m_NewSQLFailServer
            End If
            ' Both branches reach this point, so cAdoNet is open on the target when the routine
            ' returns normally.
            cAdoNet.OpenDatabase("", False, True)

        Catch ex As Exception
            SPI_AssertErrAttach(ex, "", "")
            Throw
        Finally
            cSPI.SPI_RoutinePop(RoutineLevel)
        End Try
    End Sub

    ''' <summary>
    ''' Copy Jet to Sql Server
    ''' 
    ''' ''{New1-MDB-1s}'' Wherever we copy to the Sql server, basically when we want to auto-create a new database:
    ''' We need to fix it so that the default behavior is to create a database with the default database name
    ''' If is specified, then try to create it with this name, if the database exists, then fail gracefully
    ''' ''
    ''' </summary>
    ''' <param name="DBFilePath"></param>
    ''' <param name="DBName"></param>
    ''' <param name="DBServer"></param>
    ''' <remarks></remarks>
    Private Sub CopyPrepJetToSQL(DBFilePath As String, DBSuffix As String, 
                                 DBName As String, DBServer As String, DBSQLFailServer As String, Register1 As String, Register2 As String)
        Const cProc As String = "SPISyncUtil.CopyPrepJetToSQL"
        Dim RoutineLevel As Integer
        Try
            RoutineLevel = cSPI.SPI_RoutinePush(cProc, -2)

            Dim StatusMsg As String

            ' The target settings are stored in the m_New* fields as well as applied to cAdoNet,
            ' so later steps and the copy-to-existing Jet path can reuse them.
            m_OldDataSource = cOldAdoNet.JetPath
            If (m_CopyToExistingDB) Then
                m_NewSQLDatabase = DBName
                If Len(DBServer) = 0 Then
                    ' An empty server name defaults to "(local)" in both branches of this routine.
                    m_NewSQLServer = "(local)"
                Else
                    m_NewSQLServer = DBServer
                End If
                m_NewSQLFailServer = DBSQLFailServer
                m_NewRegister1 = Register1
                m_NewRegister2 = Register2

                cAdoNet.Register1 = m_NewRegister1
                cAdoNet.Register2 = m_NewRegister2
                ' In copy-to-existing mode the target database is opened as given. It is neither
                ' searched for nor created.
                cAdoNet.SaveConnectionInfo("", m_NewSQLFailServer, "", m_NewSQLServer, m_NewSQLDatabase)
                cAdoNet.OpenDatabase("", False, True)
            Else
                ' Without an explicit name, the SQL database name is the source file name without
                ' its folder or extension. For C:\Data\Sync.mdb, the dot is at position 13, so
                ' Left gives C:\Data\Sync, the last backslash is at 8, and Mid gives Sync.
                Dim dotPos As Integer = InStrRev(m_OldDataSource, ".", -1, CompareMethod.Text)   'Find the dot
                Dim Found As Boolean = True
                Dim LogDBFilePath As String

                If dotPos > 0 Then
                    If Len(DBName) = 0 Then
                        m_NewSQLDatabase = Left(m_OldDataSource, dotPos - 1)
                        Dim slashPos1 As Integer = InStrRev(m_NewSQLDatabase, "\", -1, CompareMethod.Text)    'Find the slash
                        If slashPos1 > 0 Then m_NewSQLDatabase = Mid(m_NewSQLDatabase, slashPos1 + 1)
                    Else
                        m_NewSQLDatabase = DBName
                    End If

                    If Len(DBFilePath) = 0 Then
                        ' Without an explicit file path, the data and log files sit beside the
                        ' source file, for example C:\Data\Sync.mdf and C:\Data\Sync_log.ldf.
                        m_NewDataSource = Left(m_OldDataSource, dotPos - 1) & ".mdf"
                        LogDBFilePath = Left(m_OldDataSource, dotPos - 1) & "_log.ldf"
                    Else
                        m_NewDataSource = DBFilePath
                        ' With an explicit file path, the log file is named from that path, with
                        ' _log.ldf replacing the extension or appended when there is none.
                        dotPos = InStrRev(m_NewDataSource, ".", -1, CompareMethod.Text)   'Find the dot
                        If dotPos > 0 Then
                            LogDBFilePath = Left(m_NewDataSource, dotPos - 1) & "_log.ldf"
                        Else
                            LogDBFilePath = m_NewDataSource & "_log.ldf"
                        End If
                    End If
                Else
                    ' A source path without a dot keeps its full file name as the database name,
                    ' and .mdf or _log.ldf is appended rather than substituted.
                    If Len(DBName) = 0 Then
                        m_NewSQLDatabase = m_OldDataSource
                        Dim slashPos1 As Integer = InStrRev(m_NewSQLDatabase, "\", -1, CompareMethod.Text)    'Find the slash
                        If slashPos1 > 0 Then m_NewSQLDatabase = Mid(m_NewSQLDatabase, slashPos1 + 1)
                    Else
                        m_NewSQLDatabase = DBName
                    End If

                    If (Len(DBFilePath) = 0) Then
                        m_NewDataSource = m_OldDataSource & ".mdf"
                        LogDBFilePath = m_OldDataSource & "_log.ldf"
                    Else
                        m_NewDataSource = DBFilePath
                        dotPos = InStrRev(m_NewDataSource, ".", -1, CompareMethod.Text)
                        If dotPos > 0 Then
                            LogDBFilePath = Left(m_NewDataSource, dotPos - 1) & "_log.ldf"
                        Else
                            LogDBFilePath = m_NewDataSource & "_log.ldf"
                        End If
                    End If
                End If

                If Len(DBServer) = 0 Then
                    m_NewSQLServer = "(local)"
                Else
                    m_NewSQLServer = DBServer
                End If
                m_NewSQLFailServer = DBSQLFailServer
                m_NewRegister1 = Register1
                m_NewRegister2 = Register2

                StatusMsg = String.Format(SPI_Msg(3624), m_NewSQLServer)
                'Update the copy status message
                MELRADEX_CreateDBStatus(StatusMsg)

                ' This connection names only the server and no database. Empty m_NewRegister1
                ' selects Windows authentication. Otherwise the user name and password are decoded
                ' from the two register values inside a SPILicense scope and placed in the
                ' connection string.
                Dim sqlBuf As String = String.Format("Server={0};", m_NewSQLServer)
                If Len(m_NewRegister1) = 0 Then
                    sqlBuf &= "Integrated Security=True;"
                Else
                    Using License As New SPILicense(cSPI)
                        Dim UserName As String = SPICrypto.Symmetric.TranslateFrom(m_NewRegister1, 1)
                        Dim Password As String = SPICrypto.Symmetric.TranslateFrom(m_NewRegister2, 2)
                        sqlBuf &= String.Format("uid={0};pwd={1};", UserName, Password)
                    End Using
                End If

                Dim sourceSqlConnection As New SqlClient.SqlConnection(sqlBuf)
                Try
                sourceSqlConnection.Open()
                ' Database names are matched against the server's catalog case-insensitively. Only
                ' the first match is examined, because the loop exits after it.
                Dim DataBaseTable As DataTable = sourceSqlConnection.GetSchema("DataBases")
                For Each DataBaseRow As DataRow In DataBaseTable.Rows
                    If StrComp(cSPI.SPI_StringFromObj(DataBaseRow.Item("database_name")), m_NewSQLDatabase, CompareMethod.Text) = 0 Then
                        'Make sure the database is valid or reset the database
                        Try
                            cAdoNet.Register1 = m_NewRegister1
                            cAdoNet.Register2 = m_NewRegister2
                            cAdoNet.SaveConnectionInfo("", m_NewSQLFailServer, "", m_NewSQLServer, m_NewSQLDatabase)
                            ' The connection is opened on the same-named database. If it has no
                            ' tables, Found becomes False and that empty database is reused, with
                            ' cAdoNet already open on it.
                            cAdoNet.OpenDatabase("", False, True)
                            Dim tabRows As DataTable = cAdoNet.SQLDBConnection.GetSchema("Tables")
                            If tabRows.Rows.Count <= 0 Then
                                Found = False
                            End If
                        Catch ex2 As Exception
                            'Don't reuse the SQL database
                            cSPI.cSPILog.InsertMsg("Unable to use existing database", True, True)
                        End Try
                        Exit For
                    End If
                Next

                ' Found is still True when no same-named database exists, when the existing one
                ' has tables, or when it could not be opened. In every such case CREATE DATABASE
                ' is issued, and SQL Server rejects it if the name is already taken.
                If Found Then
                    StatusMsg = SPI_Msg(3242)
                    'Update the copy status message
                    MELRADEX_CreateDBStatus(StatusMsg)

                    ' The name is escaped two ways: ] is doubled for the bracketed identifier, and
                    ' ' is doubled inside the quoted NAME and FILENAME literals. For example,
                    ' A]B'C becomes [A]]B'C] and 'A]B''C'.
                    Dim bracketDBName As String = Replace(m_NewSQLDatabase, "]", "]]")
                    ' The log file's logical name is the database name plus _log. The database
                    ' uses a fixed case-insensitive, kana- and width-sensitive collation.
                    Dim newDB As String = "CREATE DATABASE [" & bracketDBName &
                                        "] ON PRIMARY (NAME = '" & Replace(m_NewSQLDatabase, "'", "''") &
                                        "', FILENAME = '" & Replace(m_NewDataSource, "'", "''") &
                                        "', FILEGROWTH = 20MB) LOG ON (NAME = '" & Replace(m_NewSQLDatabase, "'", "''") & "_log" &
                                        "', FILENAME = '" & Replace(LogDBFilePath, "'", "''") &
                                        "', SIZE = 10, FILEGROWTH = 20%) COLLATE Latin1_General_CI_AS_KS_WS"

                    Using sqlCommand As New SqlClient.SqlCommand(newDB, sourceSqlConnection)
                        sqlCommand.ExecuteNonQuery()
                    End Using

                    ' Turns off automatic closing and shrinking on the new database. WITH ROLLBACK
                    ' AFTER 30 SECONDS rolls back other sessions' open transactions after 30
                    ' seconds, so the change cannot wait forever.
                    Using sqlCommand As New SqlCommand(String.Format("ALTER DATABASE [{0}] SET AUTO_CLOSE OFF WITH ROLLBACK AFTER 30 SECONDS", bracketDBName), sourceSqlConnection)
                        sqlCommand.ExecuteNonQuery()
                    End Using
                    Using sqlCommand As New SqlCommand(String.Format("ALTER DATABASE [{0}] SET AUTO_SHRINK OFF WITH ROLLBACK AFTER 30 SECONDS", bracketDBName), sourceSqlConnection)
                        sqlCommand.ExecuteNonQuery()
                    End Using

                    'Make the source the new source
                    sourceSqlConnection.Dispose()
                    sourceSqlConnection = Nothing

                    StatusMsg = SPI_Msg(3623)
                    'Update the copy status message
                    MELRADEX_CreateDBStatus(StatusMsg)

                    cAdoNet.Register1 = m_NewRegister1
                    cAdoNet.Register2 = m_NewRegister2
                    cAdoNet.SaveConnectionInfo("", m_NewSQLFailServer, "", m_NewSQLServer, m_NewSQLDatabase)
                    ' cAdoNet is opened on the newly created database, which becomes the copy
                    ' target.
                    cAdoNet.OpenDatabase("", False, True)
                Else
                    sourceSqlConnection.Dispose()
                    sourceSqlConnection = Nothing
                End If
                Finally
                    ' Disposes the server-level connection if an exception happened before either
                    ' branch released it.
                    If sourceSqlConnection IsNot Nothing Then
                        sourceSqlConnection.Dispose()
                    End If
                End Try
            End If

        Catch ex As Exception
            SPI_AssertErrAttach(ex, "", "")
            Throw
        Finally
            cSPI.SPI_RoutinePop(RoutineLevel)
        End Try
    End Sub

    ''' <summary>
    ''' Copy Sql Server to to Jet
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub CopyPrepSQLToJet(DBFilePath As String)
        Const cProc As String = "SPISyncUtil.CopyPrepSQLToJet"
        Dim RoutineLevel As Integer
        Try
            RoutineLevel = cSPI.SPI_RoutinePush(cProc, -2)

            Dim StatusMsg As String

            If Len(DBFilePath) = 0 Then
                Dim FilesTable As New DataTable
                ' Without an explicit path, the source file location is read from sysfiles, taking
                ' the first data file in group 1. If no row comes back, m_OldDataSource keeps
                ' whatever value it already held.
                cOldAdoNet.FillDataTable("SELECT Name, Filename FROM sysfiles WHERE GroupId=1", False,
                                         Nothing, CommandType.Text, 600, Nothing, Nothing, False, FilesTable, 0, Nothing, Nothing, False)
                If FilesTable.Rows.Count > 0 Then
                    m_OldDataSource = CStr(FilesTable.Rows(0).Item("FileName")).Trim
                End If
                FilesTable.Dispose()
                FilesTable = Nothing

                Dim dotPos As Integer = InStrRev(m_OldDataSource, ".", -1, CompareMethod.Text)   'Find the dot
                ' The Jet file is placed beside the SQL data file with its extension changed, so
                ' D:\SQL\Sync.mdf becomes D:\SQL\Sync.mdb.
                m_NewDataSource = Left(m_OldDataSource, dotPos - 1) & ".mdb"
            Else
                m_NewDataSource = DBFilePath
            End If

            'Remove an existing file at the new location
            If File.Exists(m_NewDataSource) Then
                ' Unlike the Jet-to-Jet path, any existing file at the target is deleted without a
                ' prompt.
                DeleteFileWithRetry(m_NewDataSource)
            End If

            StatusMsg = SPI_Msg(3241)
            'Update the copy status message
            MELRADEX_CreateDBStatus(StatusMsg)

            cAdoNet.Register1 = ""
            cAdoNet.Register2 = ""
            cAdoNet.SaveConnectionInfo(m_NewDataSource, "", "")

            'Create a new database
            Dim catalog As New ADOX.Catalog()
            ' The same Create, replace connection string, close and reopen sequence as the
            ' Jet-to-Jet path: the empty Jet file is created, its actual connection string is kept
            ' in cAdoNet, and ADOX's connection is closed before cAdoNet opens the file.
            catalog.Create(cAdoNet.DBConnString)

            'TEKLIBX-128: Sync record to new database
            'Add the DSNLess connection string to the SPIAdonet object.
            cAdoNet.DBConnString = DirectCast(catalog.ActiveConnection, ADODB.Connection).ConnectionString
            DirectCast(catalog.ActiveConnection, ADODB.Connection).Close()

            cAdoNet.OpenDatabase("", False, True)
        Catch ex As Exception
            SPI_AssertErrAttach(ex, "", "")
            Throw
        Finally
            cSPI.SPI_RoutinePop(RoutineLevel)
        End Try
    End Sub

#End Region

End Class
