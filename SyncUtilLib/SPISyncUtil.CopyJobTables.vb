' Migrates each job's node tree, file-action records and file-history records from an old database
' into the new one during an upgrade, with UpgradeFrom choosing which old table names, columns and
' date scaling apply. CopyJobTables walks the RelationRoots rows and reads each relation's nodes
' from the old connection. It then hands off to CopyHistory or CopyHistoryByNodes to copy
' FileActions and FileHistory. Both methods append to the same in-memory Nodes, FileActions and
' FileHistory tables of cSyncDBAccess and write all three together in one transaction every 200
' rows, so one flush can carry rows added by the other method. CopyJobTables must set up those
' adapters before CopyHistory runs, and afterwards it does the final flush, the NodeId repair in
' FileHistory and the release of the adapters.
Imports System.Security.Cryptography
Imports DorleTra
Imports PelneVex
Imports SPIFileIOShared
Imports QuaroTo
Imports SyncCommonLib
Imports SyncDBLib
Imports Telerik.Windows.Controls

Partial Public Class MELRADEXSyncUtil
    Implements IDisposable

#Region "Create Common Tables"

#Region "Copy Old Job & History Tables"

    ''' <summary>
    ''' ConvertNodePath rebuilds parent links from each old NodePath string through GetParentNode
    ''' instead of reading ParentNodeId and NodeName columns. UpgradeFrom is the old schema level:
    ''' for example, the default 84 reads the shared Nodes table and takes both thin dates; it also
    ''' sets IsNT8Plus and, without ConvertNodePath, copies history through CopyHistoryByNodes.
    ''' </summary>
    Private Sub CopyJobTables(Optional ConvertNodePath As Boolean = False, Optional ByVal UpgradeFrom As Int32 = 84)

        Dim SP_RtnLevel As Int32

        Dim OldReader As System.Data.Common.DbDataReader = Nothing
        Dim ret_NodeId As Int32
        Dim RecCount As Int32
        Dim NodeName As String = ""
        Dim ParentNodeId As Int32
        Dim ActivityLine As String
        ' An old SQL Server database forces the NodeId repair and orphan delete further down,
        ' whatever UpgradeFrom is.
        Dim CopyThin As Boolean = cOldAdoNet.IsSqlServer
        Dim ShowMessage As Boolean
        ' At levels 54 and up the Nodes rows are kept in memory across the 200-row flushes in the
        ' node loop.
        Dim IsNT8Plus As Boolean = UpgradeFrom >= 54

        Try
            ' The level returned here is restored by SPI_RoutinePop in the Finally block, so push
            ' and pop stay paired even when the copy throws.
            SP_RtnLevel = cSPI.SPI_RoutinePush("SPISyncUtil.CopyJobTables", -2)

            'Copy the table Definitions
            'Copy the RootPaths Record
            m_WelcomeForm.WelcomeMessage = SPI_Msg("5644") 'Copying Jobs to new File format.
            ' Called at the start of each phase and each relation, so every phase restarts its
            ' count.
            Copy_ResetCounter()

            'Get the relation roots table
            'Use Node tables or build Subnodes from NodePath
            'If Use Node tables then copy entire content, otherwise use the node path to add Subsync nodes
            'Copy File Action Table
            'Copy FileHistory Table

            'PROCESS the RelationRoots table.
            'For each record, the corresponding  Node table is processed.

            cSyncDBAccess.Tables.Nodes.Clear()
            ' Each copied table is emptied before its adapter is set up, so no rows left from an
            ' earlier run are written along with this one.
            cSyncDBAccess.DataAdapterInit(cSyncDBAccess.Tables.Nodes, True)

            cSyncDBAccess.Tables.FileActions.Clear()
            cSyncDBAccess.DataAdapterInit(cSyncDBAccess.Tables.FileActions, True)

            cSyncDBAccess.Tables.FileHistory.Clear()
            cSyncDBAccess.DataAdapterInit(cSyncDBAccess.Tables.FileHistory, True)

            cSyncDBAccess.DataAdapterInit(cSyncDBAccess.Tables.RootPaths, True)
            ' RootPaths is filled once up front and then filtered per relation inside the loop
            ' with DataTable.Select.
            cSyncDBAccess.DataAdapterFill(cSyncDBAccess.Tables.RootPaths, False)

            'If less than 60 then this is the first time that RelationRules exist
            'Get the new RelationRules table.
            If UpgradeFrom < 60 Then
                ' Below level 60, RelationRules is filled so the SaveHistory query in the loop has
                ' rows to search. The RelationRoots adapter is set up so the flag write-back
                ' inside the loop can be saved; both steps happen only at those levels.
                cSyncDBAccess.DataAdapterInit(cSyncDBAccess.Tables.RelationRules, True)
                cSyncDBAccess.DataAdapterFill(cSyncDBAccess.Tables.RelationRules, False)
                cSyncDBAccess.DataAdapterInit(cSyncDBAccess.Tables.RelationRoots, True)
            End If

            ' Each relation is handled on its own: node rows, then history, then the FileHistory
            ' repair. The in-memory tables and RecCount are reset between relations.
            For Each RelRow As DBTables.RelationRootsRow In cSyncDBAccess.Tables.RelationRoots.Rows
                ActivityLine = String.Format("Copying Job: {0}", RelRow.RelationName) & Environment.NewLine
                Copy_ResetCounter()

                ' True when the relation's flag word has the UseNodeTable bit set.
                Dim UseNodeTable = (RelRow.Flags And PelneVex.SingleRelFlags.SingleRel_UseNodeTable) <> 0
                Dim AllInMasterSync As Boolean = True

                ' SubServerExists turns True if any root path has the slave-path bit.
                ' AllInMasterSync turns False once any root path has an AgentId that differs from
                ' its ServerId. A relation with no root paths keeps the defaults False and True.
                Dim SubServerExists As Boolean = False
                'Scan the RootPath array looking for one or more Slave servers or a folder that is on a different Server or Agent
                For Each SPathRow As DBTables.RootPathsRow In cSyncDBAccess.Tables.RootPaths.Select("RelationId=" & RelRow.RelationId)
                    If (SPathRow.Flags And PelneVex.SubSyncRootFlags.SubSync_SlavePath) <> 0 Then
                        SubServerExists = True
                    End If
                    If SPathRow.AgentId <> SPathRow.ServerId Then
                        AllInMasterSync = False
                    End If
                Next

                ' ShowMessage latches after the first alert, so at most one alert appears per call
                ' however many relations qualify.
                If UpgradeFrom < 60 AndAlso Not ShowMessage Then
                    ' The alert needs all three conditions: every root path on its own server, the
                    ' relation's SaveHistory flag, and at least one RelationRules row for this
                    ' relation with SaveHistory nonzero.
                    If AllInMasterSync AndAlso (RelRow.Flags And PelneVex.SingleRelFlags.SingleRel_SaveHistory) <> 0 AndAlso
                        cSyncDBAccess.Tables.RelationRules.Select("RelationId=" & RelRow.RelationId & " and SaveHistory <> 0").Length > 0 Then
                        'Find all Relations with SaveHistory in Master Only Subsyncs and add rule based SaveHistory records
                        ShowMessage = True
                        g_WPFThemes.DisplayAlert(SPI_Msg("5645") & SPI_Msg("5646") & SPI_Msg("6492") & SPI_Msg("5648") & SPI_Msg("6493") & Environment.NewLine & Environment.NewLine & SPI_Msg("5650") & SPI_Msg("5651"))
                    End If
                    If Not UseNodeTable Then
                        RelRow.Flags = RelRow.Flags And Not PelneVex.SingleRelFlags.SingleRel_UseNodeTable
                        cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.RelationRoots)
                    End If
                End If

                ' A relation with neither a node table nor a slave path gets no nodes, file
                ' actions or history copied, and it also skips the FileHistory repair.
                If UseNodeTable OrElse SubServerExists Then
                    m_WelcomeForm.WelcomeMessage = ActivityLine & SPI_Msg("3272") 'Copying node..."

                    Copy_ResetCounter()

                    'Select * from Nodes where RelationId=
                    Dim strSQL As String
                    ' From level 50 the old database has one Nodes table keyed by RelationId.
                    ' Below that, each relation has its own table named Nodes plus the id, e.g.
                    ' Nodes12 for relation 12.
                    If UpgradeFrom >= 50 Then
                        strSQL = "Select * From Nodes Where RelationId=" & RelRow.RelationId
                    Else
                        If ConvertNodePath Then
                            ' Ordering by NodePath puts each folder's path ahead of every longer
                            ' path that starts with it, so a parent row is read before its
                            ' children.
                            strSQL = "Select * From Nodes" & RelRow.RelationId & " Order By NodePath"
                        Else
                            strSQL = "Select * from Nodes" & RelRow.RelationId
                        End If
                    End If

                    ' Holds the highest NodeId read for this relation, stored afterwards as the
                    ' relation's NodeId control value.
                    Dim MaxNodeId As Int32 = 0

                    Copy_ResetCounter()

                    ' The old database is read through its own SQL Server or OLE DB connection,
                    ' apart from cAdoNet, which writes the new one. The 300-second timeout allows
                    ' for long scans.
                    If cOldAdoNet.IsSqlServer Then
                        Dim DBCmd = New System.Data.SqlClient.SqlCommand(strSQL, OldDB_SQLConnection)
                        DBCmd.CommandTimeout = 300
                        OldReader = DBCmd.ExecuteReader
                    Else
                        Dim DBCmd = New System.Data.OleDb.OleDbCommand(strSQL, OldDB_OleConnection)
                        DBCmd.CommandTimeout = 300
                        OldReader = DBCmd.ExecuteReader
                    End If

                    With OldReader
                        ' Ordinals are resolved once before the loop. A column that exists only
                        ' from some level on is looked up only when UpgradeFrom reaches that
                        ' level, since GetOrdinal throws for a missing column.
                        Dim ch_NodeId As Int32 = .GetOrdinal("NodeId")
                        Dim ch_Flags As Int32 = .GetOrdinal("Flags")

                        Dim ch_NodePath As Int32
                        Dim ch_ParentNodeId As Int32
                        Dim ch_NodeName As Int32

                        ' With ConvertNodePath only NodePath is needed; otherwise the parent id
                        ' and name come straight from the row.
                        If ConvertNodePath Then
                            ch_NodePath = .GetOrdinal("NodePath")
                        Else
                            ch_ParentNodeId = .GetOrdinal("ParentNodeId")
                            ch_NodeName = .GetOrdinal("NodeName")
                        End If

                        Dim ch_NextArchiveThin As Int32
                        If UpgradeFrom >= 50 Then
                            ch_NextArchiveThin = .GetOrdinal("NextArchiveThin")
                        End If

                        Dim ch_NextBackupThin As Int32
                        If UpgradeFrom >= 80 Then
                            ch_NextBackupThin = .GetOrdinal("NextBackupThin")
                        End If

                        Do While (OldReader.Read())
                            Copy_TestCancel(100)

                            Dim NodesRow = cSyncDBAccess.Tables.Nodes.NewNodesRow()

                            If ConvertNodePath Then
                                ' The parent id and NodeName come back from GetParentNode, which
                                ' works from the full path; the row's own NodeId is still read
                                ' from the old record below.
                                ret_NodeId = GetParentNode(RelRow.RelationId, .GetString(ch_NodePath), NodeName, ParentNodeId, MaxNodeId)
                            Else
                                ret_NodeId = .GetInt32(ch_ParentNodeId)
                                NodeName = .GetString(ch_NodeName)
                            End If

                            NodeName = MaxTextValue(NodeName, "Node record for folder=" & NodeName)

                            NodesRow.RelationId = RelRow.RelationId
                            NodesRow.NodeId = .GetInt32(ch_NodeId)
                            NodesRow.ParentNodeId = ret_NodeId
                            NodesRow.NodeName = NodeName
                            NodesRow.Flags = .GetInt32(ch_Flags)
                            If UpgradeFrom >= 50 Then
                                NodesRow.NextArchiveThin = .GetDateTime(ch_NextArchiveThin)
                            Else
                                ' Rows from below level 50 have no NextArchiveThin column, so a
                                ' fixed far-future date is written instead; NextBackupThin gets
                                ' the same treatment below level 80.
                                NodesRow.NextArchiveThin = #12/31/2099#
                            End If
                            If UpgradeFrom >= 80 Then
                                NodesRow.NextBackupThin = .GetDateTime(ch_NextBackupThin)
                            Else
                                NodesRow.NextBackupThin = #12/31/2099#
                            End If

                            cSyncDBAccess.Tables.Nodes.AddNodesRow(NodesRow)
                            RecCount += 1
                            If NodesRow.NodeId > MaxNodeId Then
                                MaxNodeId = NodesRow.NodeId
                            End If


                            ' Every 200 added rows, all three tables are written in one
                            ' transaction. FileHistory and FileActions are then emptied, but Nodes
                            ' is emptied only when neither ConvertNodePath nor IsNT8Plus is set;
                            ' otherwise the copied node rows remain in memory.
                            If RecCount >= 200 Then
                                cAdoNet.BeginTransaction()
                                cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.Nodes)
                                cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.FileActions)
                                cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.FileHistory)
                                cAdoNet.CommitTransaction(False)
                                cSyncDBAccess.Tables.FileHistory.Clear()
                                cSyncDBAccess.Tables.FileActions.Clear()
                                If Not ConvertNodePath AndAlso Not IsNT8Plus Then
                                    cSyncDBAccess.Tables.Nodes.Clear()
                                End If
                                RecCount = 0
                            End If
                        Loop

                    End With
                    ' Closed here so the next relation can open a new reader; setting it to
                    ' Nothing keeps the Finally block from closing it twice.
                    If OldReader IsNot Nothing Then
                        OldReader.Close()
                        OldReader = Nothing
                    End If

                    ' Example: for relation 7 with nodes up to NodeId 42, the value 42 is stored
                    ' under the key NodeId7. A relation whose query returns no rows stores 0.
                    cSyncDBAccess.ControlValueSet("NodeId" & RelRow.RelationId, MaxNodeId)

                    ' CopyHistoryByNodes is chosen only when IsNT8Plus is set and ConvertNodePath
                    ' is not; every other case goes through CopyHistory.
                    If IsNT8Plus AndAlso Not ConvertNodePath AndAlso UpgradeFrom >= 53 Then
                        CopyHistoryByNodes(RelRow, UpgradeFrom, AllInMasterSync)
                    Else
                        CopyHistory(RelRow, ConvertNodePath, UpgradeFrom, AllInMasterSync)
                    End If

                    ' The database is opened before this relation's closing transaction, which
                    ' writes whatever the node loop and history copy left unflushed.
                    cAdoNet.OpenDatabase()
                    cAdoNet.BeginTransaction()
                    cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.Nodes)
                    cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.FileActions)
                    cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.FileHistory)
                    cAdoNet.CommitTransaction(False)

                    ' All three tables are emptied after the write, so the next relation starts
                    ' with none of this relation's rows.
                    cSyncDBAccess.Tables.FileHistory.Clear()
                    cSyncDBAccess.Tables.FileActions.Clear()
                    cSyncDBAccess.Tables.Nodes.Clear()
                    RecCount = 0

                    ' The UPDATE ... FROM ... INNER JOIN form is SQL Server syntax, so this repair
                    ' runs only when the new database is SQL Server. It copies the FileActions
                    ' NodeId onto FileHistory rows with the same FileId and relation where the
                    ' NodeId is null or differs.
                    If cAdoNet.IsSqlServer Then
                        If UpgradeFrom < 53 OrElse CopyThin Then
                            m_WelcomeForm.WelcomeMessage = ActivityLine & SPI_Msg("4182") 'Updating NodeId records in FileHistory table...
                            Copy_ResetCounter()
                            'Copy NodeId's to the FileHistory records
                            cAdoNet.ExecuteCmd("UPDATE FileHistory SET FileHistory.NodeId = [FileActions].[NodeId] " _
                                                   & "From FileHistory INNER JOIN FileActions " _
                                                   & "ON (FileActions.FileId = FileHistory.FileId) AND (FileActions.RelationId = FileHistory.RelationId) " _
                                                   & "Where (FileHistory.NodeId Is Null or FileHistory.NodeId <> [FileActions].[NodeId]) And FileHistory.RelationId=" & RelRow.RelationId)
                        End If
                    End If
                    ' Runs for any target database and removes this relation's history rows whose
                    ' NodeId is still 0.
                    If UpgradeFrom < 53 OrElse CopyThin Then
                        m_WelcomeForm.WelcomeMessage = ActivityLine & SPI_Msg("4183") 'Deleting ClpBrdPath records in FileHistory table...
                        Copy_ResetCounter()
                        'Delete all orphan ClpBrdPath records in the FileHistory table where there is no corresponding link in the Nodes table.
                        Dim DelRecCount As Int32
                        ' Deletes in pages: it reads up to 8000 NodeId-0 rows ordered by FileId,
                        ' then deletes every such row up to the last FileId read. Example: if the
                        ' 8000th row has FileId 9150, all NodeId-0 rows with FileId 9150 or lower
                        ' go in one statement. The loop repeats until the read returns nothing.
                        If cAdoNet.IsJet Then 'Access has a limit of 10,000  records in a transaction which we exceeded in an old production system. By putting in a delete range
                            'it could keep the size of the logfile down.
                            Dim FileHistoryTable As New DBTables.FileHistoryDataTable
                            Do
                                cAdoNet.FillDataTable("Select top 8000 * from FileHistory " _
                                                      & "WHERE FileHistory.NodeId = 0 And FileHistory.RelationId=" & RelRow.RelationId & " Order by FileId ", False, FileHistoryTable)
                                If FileHistoryTable.Rows.Count = 0 Then
                                    Exit Do
                                End If
                                DelRecCount = cAdoNet.ExecuteCmd("DELETE FileHistory.* FROM FileHistory " _
                                               & "WHERE FileHistory.NodeId = 0 And FileHistory.RelationId=" & RelRow.RelationId _
                                               & " and FileId <= " & FileHistoryTable(FileHistoryTable.Rows.Count - 1).FileId)
                                m_RecCount += (DelRecCount - 1)
                                Copy_TestCancel()
                            Loop

                        End If
                        ' On Jet the paged loop has already removed these rows; on other databases
                        ' this single statement does the whole delete.
                        DelRecCount = cAdoNet.ExecuteCmd("DELETE FROM FileHistory " _
                                                           & "WHERE FileHistory.NodeId = 0 And FileHistory.RelationId=" & RelRow.RelationId)
                    End If

                End If
            Next

            'Cleanup for the next round
            cAdoNet.BeginTransaction()
            ' Writes any rows still pending in the in-memory tables before the adapters are
            ' released.
            cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.Nodes)
            cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.FileActions)
            cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.FileHistory)
            cAdoNet.CommitTransaction(False)

            ' Frees every adapter set up before and during the loop, then empties the in-memory
            ' tables.
            cSyncDBAccess.DataAdapterFree(cSyncDBAccess.Tables.Nodes)
            cSyncDBAccess.DataAdapterFree(cSyncDBAccess.Tables.FileActions)
            cSyncDBAccess.DataAdapterFree(cSyncDBAccess.Tables.FileHistory)
            cSyncDBAccess.DataAdapterFree(cSyncDBAccess.Tables.RelationRules)
            cSyncDBAccess.DataAdapterFree(cSyncDBAccess.Tables.RootPaths)
            cSyncDBAccess.DataAdapterFree(cSyncDBAccess.Tables.RelationRoots)
            cSyncDBAccess.Tables.FileHistory.Clear()
            cSyncDBAccess.Tables.FileActions.Clear()
            cSyncDBAccess.Tables.Nodes.Clear()
            cSyncDBAccess.Tables.RelationRules.Clear()
            cSyncDBAccess.Tables.RootPaths.Clear()

        Catch ex As Exception
            ' The exception is rethrown unchanged; the Finally block still closes any open reader
            ' and pops the routine level.
            Throw
        Finally
            ' Non-Nothing here only when an exception left a reader open.
            If OldReader IsNot Nothing Then
                OldReader.Close()
                OldReader = Nothing
            End If
            cSPI.SPI_RoutinePop(SP_RtnLevel)
        End Try

    End Sub

    ''' <summary>
    ''' Copies one relation's FileActions rows and then its FileHistory rows from the old database
    ''' into the shared in-memory tables, writing them every 200 kept rows in a transaction that
    ''' also writes Nodes. When SaveMultiWayHistory is False, only rows with a promote-history bit
    ''' are kept. FileActions goes first because, below level 53 on Jet, each history row takes its
    ''' NodeId from the matching FileActions row still in memory.
    ''' </summary>
    Private Sub CopyHistory(RelRow As DBTables.RelationRootsRow, ConvertNodePath As Boolean, UpgradeFrom As Int32, SaveMultiWayHistory As Boolean)

        Dim SP_RtnLevel As Int32

        Dim OldReader As System.Data.Common.DbDataReader = Nothing

        Try
            SP_RtnLevel = cSPI.SPI_RoutinePush("SPISyncUtil.CopyHistory", -2)

            'Get the FileActions table
            'Copy the FileAction records

            Dim ActivityLine As String = String.Format(SPI_Msg(5652), RelRow.RelationName) & Environment.NewLine
            m_WelcomeForm.WelcomeMessage = ActivityLine & SPI_Msg(3273) 'Copying detail File Actions history..."

            Copy_ResetCounter()

            Dim strSQL As String
            ' Below level 50 each relation has its own table, e.g. FileActions12 for relation 12.
            If UpgradeFrom >= 50 Then
                strSQL = "Select * From FileActions Where RelationId=" & RelRow.RelationId
            Else
                strSQL = "Select * From FileActions" & RelRow.RelationId
            End If

            ' Holds the highest kept FileId, saved after the loop as the relation's FileId control
            ' value.
            Dim MaxFileId As Int32 = 0
            Dim RecCount As Int32
            Dim FileName As String

            If cOldAdoNet.IsSqlServer Then
                Dim DBcmd = New System.Data.SqlClient.SqlCommand(strSQL, OldDB_SQLConnection)
                DBcmd.CommandTimeout = 300 'Needed if we have over 100,000 records.
                OldReader = DBcmd.ExecuteReader
            Else
                Dim DBCmd = New System.Data.OleDb.OleDbCommand(strSQL, OldDB_OleConnection)
                DBCmd.CommandTimeout = 300 'Needed if we have over 1,000,000 records.
                OldReader = DBCmd.ExecuteReader
            End If

            With OldReader
                Dim ch_FileName As Int32 = .GetOrdinal("FileName")
                Dim ch_NodeId As Int32 = .GetOrdinal("NodeId")
                Dim ch_FileId As Int32 = .GetOrdinal("FileId")
                Dim ch_Method As Int32 = .GetOrdinal("Method")
                Dim ch_RuleNumber As Int32 = .GetOrdinal("RuleNumber")
                Dim ch_SaveHistory As Int32 = .GetOrdinal("SaveHistory")
                Dim ch_Flags As Int32 = .GetOrdinal("Flags")


                Do While (OldReader.Read())
                    Copy_TestCancel(100)

                    ' Rows that fail this test are skipped and do not count toward the 200-row
                    ' batch.
                    If SaveMultiWayHistory OrElse (.GetInt32(ch_Flags) And PelneVex.ArchFlags.FA_PromoteHistory) <> 0 Then

                        Dim FileactionsRow = cSyncDBAccess.Tables.FileActions.NewFileActionsRow()
                        FileName = MaxTextValue(.GetString(ch_FileName), "File Actions for file=" & .GetString(ch_FileName), True)
                        FileactionsRow.RelationId = RelRow.RelationId
                        FileactionsRow.FileName = FileName
                        FileactionsRow.NodeId = .GetInt32(ch_NodeId)
                        FileactionsRow.FileId = .GetInt32(ch_FileId)
                        FileactionsRow.Method = .GetByte(ch_Method)
                        FileactionsRow.RuleNumber = .GetInt16(ch_RuleNumber)
                        FileactionsRow.SaveHistory = .GetBoolean(ch_SaveHistory)
                        ' Every copied row starts with ArchiveVersion 0.
                        FileactionsRow.ArchiveVersion = 0
                        ' Bit &H8000 is always cleared from the copied flags; below level 50,
                        ' FA_HasBackupRecord is cleared as well.
                        FileactionsRow.Flags = .GetInt32(ch_Flags) And Not &H8000
                        If UpgradeFrom < 50 Then
                            FileactionsRow.Flags = FileactionsRow.Flags And Not PelneVex.ArchFlags.FA_HasBackupRecord
                        End If

                        cSyncDBAccess.Tables.FileActions.AddFileActionsRow(FileactionsRow)
                        RecCount += 1
                        If FileactionsRow.FileId > MaxFileId Then
                            MaxFileId = FileactionsRow.FileId
                        End If

                        ' Flushes the same way as CopyJobTables, with two differences. FileActions
                        ' stays in memory when the level is below 53 and the new database is not
                        ' SQL Server, so the history pass can look up NodeId there. Nodes stays in
                        ' memory when ConvertNodePath is set.
                        If RecCount >= 200 Then
                            cAdoNet.BeginTransaction(System.Transactions.IsolationLevel.Unspecified, -1)
                            cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.Nodes)
                            cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.FileActions)
                            cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.FileHistory)
                            cAdoNet.CommitTransaction(False)
                            cSyncDBAccess.Tables.FileHistory.Clear()
                            If UpgradeFrom >= 53 OrElse cAdoNet.IsSqlServer Then
                                cSyncDBAccess.Tables.FileActions.Clear()
                            End If
                            If Not ConvertNodePath Then
                                cSyncDBAccess.Tables.Nodes.Clear()
                            End If
                            RecCount = 0
                        End If

                    End If
                Loop

            End With
            If OldReader IsNot Nothing Then
                OldReader.Close()
                OldReader = Nothing
            End If

            ' Stored under FileId plus the RelationId, e.g. FileId12; the value is 0 when no row
            ' was kept.
            cSyncDBAccess.ControlValueSet("FileId" & RelRow.RelationId, MaxFileId, Integer.MinValue, "")

            'Get the FileHistory table
            'Copy the history records

            m_WelcomeForm.WelcomeMessage = ActivityLine & SPI_Msg(3274) 'Copying detail File History table"

            Copy_ResetCounter()

            ' Uses the same split as FileActions: a shared FileHistory table from level 50, and a
            ' per-relation table below it.
            If UpgradeFrom >= 50 Then
                strSQL = "Select * From FileHistory Where RelationId=" & RelRow.RelationId
            Else
                strSQL = " Select * from FileHistory" & RelRow.RelationId
            End If

            If cOldAdoNet.IsSqlServer Then
                Dim DBcmd = New System.Data.SqlClient.SqlCommand(strSQL, OldDB_SQLConnection)
                DBcmd.CommandTimeout = 300 'Needed if we have over 100,000 records.
                OldReader = DBcmd.ExecuteReader
            Else
                Dim DBCmd = New System.Data.OleDb.OleDbCommand(strSQL, OldDB_OleConnection)
                DBCmd.CommandTimeout = 300 'Needed if we have over 1,000,000 records.
                OldReader = DBCmd.ExecuteReader
            End If

            With OldReader
                Dim ch_FileId As Int32 = .GetOrdinal("FileId")
                Dim ch_FileName As Int32 = .GetOrdinal("FileName")
                Dim ch_RootNumber As Int32 = .GetOrdinal("RootNumber")
                Dim ch_FileAction As Int32 = .GetOrdinal("FileAction")
                Dim ch_OrigFileAction As Int32 = .GetOrdinal("OrigFileAction")
                Dim ch_DirAction As Int32 = .GetOrdinal("DirAction")
                Dim ch_OrigDirAction As Int32 = .GetOrdinal("OrigDirAction")
                Dim ch_Attributes As Int32 = .GetOrdinal("Attributes")
                Dim ch_OrigAttr As Int32 = .GetOrdinal("OrigAttr")
                Dim ch_FileSize As Int32 = .GetOrdinal("FileSize")
                Dim ch_Flags As Int32 = .GetOrdinal("Flags")
                Dim ch_AlterDate As Int32 = .GetOrdinal("AlterDate")
                Dim ch_OrigDate As Int32 = .GetOrdinal("OrigDate")

                Dim ch_CreateDate As Int32
                ' CreateDate exists from level 41 and NodeId from level 53. Below those levels the
                ' ordinal stays 0 and is never read.
                If UpgradeFrom >= 41 Then
                    ch_CreateDate = .GetOrdinal("CreateDate")
                End If

                Dim ch_NodeId As Int32
                If UpgradeFrom >= 53 Then
                    ch_NodeId = .GetOrdinal("NodeId")
                End If

                Do While (OldReader.Read())
                    Copy_TestCancel(100)

                    ' As with FileActions, either SaveMultiWayHistory or the promote-history
                    ' attribute bit admits the row.
                    If SaveMultiWayHistory OrElse (.GetInt32(ch_Attributes) And PelneVex.ArchAttributes.ABUAttr_PromoteHistory) <> 0 Then
                        Dim FilehistoryRow = cSyncDBAccess.Tables.FileHistory.NewFileHistoryRow()

                        'There is a very rare case where no FileId is created in the file history record
                        'This means we cannot import the record. We do not have a File Name so we pass over the record.
                        'This should only happen with very old records, before 3.9.5.9 The SyncJob rec Flags=16720
                        If .IsDBNull(ch_FileId) Then
                            ' The row created above is dropped without being added, and RecCount
                            ' does not advance.
                            Continue Do
                        End If

                        FileName = MaxTextValue(.GetString(ch_FileName), "File History for file=" & .GetString(ch_FileName), True)
                        Dim CreateDate As Decimal
                        ' Old rows with no CreateDate column reuse AlterDate as the creation date.
                        If UpgradeFrom < 41 Then
                            CreateDate = .GetDecimal(ch_AlterDate)
                        Else
                            CreateDate = .GetDecimal(ch_CreateDate)
                        End If


                        FilehistoryRow.RelationId = RelRow.RelationId
                        FilehistoryRow.FileName = FileName
                        FilehistoryRow.FileId = .GetInt32(ch_FileId)
                        FilehistoryRow.RootNumber = .GetInt16(ch_RootNumber)
                        FilehistoryRow.FileAction = .GetByte(ch_FileAction)
                        FilehistoryRow.OrigFileAction = .GetByte(ch_OrigFileAction)
                        FilehistoryRow.DirAction = .GetByte(ch_DirAction)
                        FilehistoryRow.OrigDirAction = .GetByte(ch_OrigDirAction)
                        FilehistoryRow.Attributes = .GetInt32(ch_Attributes)
                        FilehistoryRow.OrigAttr = .GetInt32(ch_OrigAttr)
                        FilehistoryRow.FileSize = .GetDecimal(ch_FileSize)
                        ' The promote-history, sync-job and sort bits are stripped from Flags
                        ' before the row is stored.
                        FilehistoryRow.Flags = .GetInt32(ch_Flags) And Not (PelneVex.ArchAttributes.ABUAttr_PromoteHistory Or PelneVex.ArchAttributes.ABUAttr_SyncJobRec Or PelneVex.ArchAttributes.ABUAttr_SortMask)

                        If UpgradeFrom >= 50 Then
                            FilehistoryRow.AlterDate = .GetDecimal(ch_AlterDate)
                            FilehistoryRow.OrigDate = .GetDecimal(ch_OrigDate)
                            FilehistoryRow.CreateDate = CreateDate
                        Else
                            ' Dates below level 50 are scaled by 10, e.g. a stored 1234 becomes
                            ' 12340. The SameFileOrigDate bit is also cleared from Flags.
                            FilehistoryRow.AlterDate = .GetDecimal(ch_AlterDate) * 10
                            FilehistoryRow.OrigDate = .GetDecimal(ch_OrigDate) * 10
                            FilehistoryRow.CreateDate = CreateDate * 10
                            FilehistoryRow.Flags = FilehistoryRow.Flags And Not PelneVex.RelRootConstants.Rootconst_SameFileOrigDate
                        End If

                        If UpgradeFrom >= 53 Then
                            'Retrieve NodeId from old history record
                            If .IsDBNull(ch_NodeId) Then
                                FilehistoryRow.NodeId = 0
                            Else
                                FilehistoryRow.NodeId = .GetInt32(ch_NodeId)
                            End If
                        Else
                            'If version < 53 then get the NodeId from the previously created FileAction record
                            'Read existing NodeId for this file from the newly updated FileActions table.

                            'History cannot be modified except when a Reset is done. A Reset involves the selection by the
                            'user of FAT/NTFS security and dates and/or attributes. The NodeId will be found if the record
                            'was found in FileActions table which only occurs if an archive or Reset took place.

                            'If the NodeId is 0 then the record is generally displayed as an orphan record somewhere in the history maintenance tree system.

                            'With SQL Server missing NodeId is removed below.

                            FilehistoryRow.NodeId = 0
                            ' The lookup happens only on Jet, where this relation's FileActions
                            ' rows are still in memory. On SQL Server the NodeId stays 0 here and
                            ' the UPDATE in CopyJobTables fills it.
                            If cAdoNet.IsJet Then
                                Dim FilesRow As DBTables.FileActionsRow
                                FilesRow = cSyncDBAccess.Tables.FileActions.FindByRelationIdFileId(FilehistoryRow.RelationId, FilehistoryRow.FileId)
                                If FilesRow IsNot Nothing Then
                                    FilehistoryRow.NodeId = FilesRow.NodeId
                                End If
                            End If
                        End If

                        cSyncDBAccess.Tables.FileHistory.AddFileHistoryRow(FilehistoryRow)

                        RecCount += 1
                        ' Flushes with the same 200-row rule and the same retention conditions as
                        ' the FileActions loop.
                        If RecCount >= 200 Then
                            cAdoNet.BeginTransaction(System.Transactions.IsolationLevel.Unspecified, -1)
                            cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.Nodes)
                            cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.FileActions)
                            cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.FileHistory)
                            cAdoNet.CommitTransaction(False)
                            cSyncDBAccess.Tables.FileHistory.Clear()
                            If UpgradeFrom >= 53 OrElse cAdoNet.IsSqlServer Then
                                cSyncDBAccess.Tables.FileActions.Clear()
                            End If
                            If Not ConvertNodePath Then
                                cSyncDBAccess.Tables.Nodes.Clear()
                            End If
                            RecCount = 0
                        End If

                    End If
                Loop
            End With

            ' Closed and cleared here, so the Finally block has nothing to close on the normal
            ' path.
            If OldReader IsNot Nothing Then
                OldReader.Close()
                OldReader = Nothing
            End If
        Catch ex As Exception
            ' Rethrown as is; the Finally block closes the reader and restores the routine level.
            Throw
        Finally
            If OldReader IsNot Nothing Then
                OldReader.Close()
                OldReader = Nothing
            End If
            cSPI.SPI_RoutinePop(SP_RtnLevel)
        End Try

    End Sub

#End Region

#End Region

End Class
