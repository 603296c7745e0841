' Keeps an in-memory tree of folder nodes for one job. Each node caches per-file, per-root entries
' merged from the history database and from concurrent per-root folder reads. ReadFileHistory
' fills a node's m_FileList: history first through PlaceHistoryRecsInCache, then one read task per
' root. NextFile pops one name at a time and spreads its entries into each root's RootCacheEntry
' and RootFileHist and into the shared Actn* globals, and SaveUpdatedFileInfo copies the outcome
' back into the cached entries. Sub-nodes are registered in the job's FolderNodesByFolderId, idle
' nodes wait in its NodeAgingList until DisposeIfNotInUse or Dispose unlinks them, and database
' edits run under the g_LockFileTables mutex.
Imports System.Collections.Concurrent
Imports System.Text
Imports System.Threading
Imports WelreRix
Imports SPIFileIOShared
Imports SPIStdBaseLib
Imports SPIStdBaseLib.SPIBase
Imports SPIStdEnumLib
Imports SPIStdEnumLib.MFTEnums
Imports SPIStdEnumLib.SPIEnums
Imports SPIStdEnumLib.WinAPIs
Imports SyncCommonLib
Imports SyncSQLDBLib

Namespace SyncFilesRoot
''' <summary>
''' A node owns its sub-nodes. Disposing it disposes them first, and disposal cannot finish while
''' the node is the job's CurrentNodeItem or while any sub-node is still listed in m_SubNodes.
''' </summary>
Friend Class NodeItem
    Implements IDisposable

    ''' <summary>
    ''' Prefix for trace entries. Before the constructor assigns m_JobItem, and after Dispose clears
    ''' it, the name is plain NodeItem. Otherwise NodeItemId is appended, e.g.
    ''' NodeItem[3|\DOCS\Q1\].
    ''' </summary>
    Private ReadOnly Property ModuleName As String
        Get
            Dim rtn As String

            If m_JobItem Is Nothing Then
                rtn = "NodeItem"
            Else
                rtn = "NodeItem[" & NodeItemId & "]"
            End If
            Return rtn
        End Get
    End Property

    Public SkipProcessingFolder As Boolean                              'This is only used by the first Highest Level node.
    ''' <summary>
    ''' Keyed by RootPathId, with one entry for each root the job had when this node was
    ''' constructed. ParentFolderExists reads and fills in a parent's entries lazily, and Dispose
    ''' sets the dictionary to Nothing.
    ''' </summary>
    Friend FolderInfoByPath As New Dictionary(Of Guid, FolderInfo)      'Indicates if the path for each root exists for this Node

    ''' <summary>
    ''' When True, the node is placed at the front of NodeAgingList instead of the back (see
    ''' LastAccess and RemoveSubNode), and Dispose re-queues a scan with reason FOLDER_DELETED.
    ''' </summary>
    Private _FolderDeletePending As Boolean
    Friend Property FolderDeletePending As Boolean
        Get
            Return _FolderDeletePending
        End Get
        Set(value As Boolean)
            _FolderDeletePending = value
        End Set
    End Property

    ''' <summary>
    ''' Reverses ordinal order. Compare("b","a") returns -1, so "b" sorts before "a"; equal strings
    ''' return 0.
    ''' </summary>
    Private Class SortStringDescending
        Implements IComparer(Of String)
        Public Function Compare(x As String, y As String) As Integer Implements IComparer(Of String).Compare
            Dim rtn As Integer
            Dim cmp As Integer

            cmp = String.Compare(x, y, StringComparison.Ordinal)
            If cmp = 0 Then
                rtn = 0
            ElseIf cmp > 0 Then
                rtn = -1
            Else
                rtn = 1
            End If
            Return rtn
        End Function
    End Class

    ''' <summary>
    ''' Per-root memo of whether a folder path exists. FolderTested records that FolderExists has
    ''' already been computed, so DirExists is probed at most once per root and node.
    ''' </summary>
    Friend Class FolderInfo
        Public Property RootPathId As Guid
        Public Property FolderExists As Boolean
        Public Property FolderTested As Boolean
    End Class

    ''' <summary>
    ''' Child nodes keyed by their upper-case name (ToUpperInvariant of the folder name, or the
    ''' row's FileNameKey) under an ordinal comparer. Guarded by SyncLock on the dictionary itself.
    ''' </summary>
    Private WithEvents m_SubNodes As New SortedDictionary(Of String, NodeItem)(StringComparer.Ordinal)
    Private m_ParentNodeItem As NodeItem
    ''' <summary>
    ''' This node's link in the job's NodeAgingList, or Nothing when the node is not listed. It is
    ''' changed only under SyncLock on that list.
    ''' </summary>
    Private m_AgingNode As LinkedListNode(Of NodeItem)
    ''' <summary>
    ''' Pending names for the current folder pass, keyed by upper-invariant name and compared
    ''' ignoring case. NextFile always removes index 0, so names come out in ascending key order.
    ''' Each value groups that name's entries by root. Guarded by SyncLock m_FileList.
    ''' </summary>
    Private ReadOnly m_FileList As New SortedList(Of String, FileCacheForName)(256, StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' The folder's own FileActions row. FolderId and FolderName read through it, so it must be set
    ''' before either is used; the constructor assigns it before building the path, and Dispose sets
    ''' it to Nothing.
    ''' </summary>
    Public Property NodeFileActionsRow As FileAction
    Public ReadOnly Property FolderId As Long
        Get
            Return NodeFileActionsRow.FileId
        End Get
    End Property
    Public Property LastFolderScanStarted As Date = SPIBase.DBDateZero
    Public Property RootFolderScanStartTime As Date = SPIBase.DBDateZero
    ''' <summary>
    ''' Browse results kept between BrowseFolderContents calls so that a CONTINUATION request can
    ''' drain the rest. The queue is replaced on every non-continuation call.
    ''' </summary>
    Private m_FolderContents As ConcurrentQueue(Of FileVersion)
    ''' <summary>
    ''' Once True it stays True for the node's life, because ReadFileHistory ORs in the job's
    ''' SavesHistory before deciding whether to load history.
    ''' </summary>
    Public Property MayHaveHistory As Boolean
    Private m_JobItem As JobItem
    ''' <summary>
    ''' Identity string that DisposeIfNotInUse passes to the queue manager. It is built from the
    ''' job's RelIndex and the upper-case path, e.g. RelIndex 3 and path \Docs\Q1\ give 3|\DOCS\Q1\.
    ''' It changes when FullSubFolder is cleared and rebuilt after a rename.
    ''' </summary>
    Public ReadOnly Property NodeItemId As String
        Get
            Return m_JobItem.RelIndex.ToString() & "|" & FullSubFolder.ToUpperInvariant
        End Get
    End Property
    Private _LastAccess As Date = SPIBase.DBDateZero
    ''' <summary>
    ''' Setting LastAccess also reorders NodeAgingList, but only when the node is already listed. A
    ''' delete-pending node moves to the front and the job's NextNodePurgeTime is reset. The move is
    ''' skipped only when the node is already first and the new value is DBDateZero. Any other node
    ''' moves to the back unless it is already last. The front therefore holds delete-pending nodes
    ''' and then the longest-idle ones.
    ''' </summary>
    Public Property LastAccess As Date
        Get
            Return _LastAccess
        End Get
        Set(value As Date)
            _LastAccess = value
            SyncLock m_JobItem.NodeAgingList
                If m_AgingNode IsNot Nothing Then
                    If FolderDeletePending Then
                        If _LastAccess <> SPIBase.DBDateZero OrElse
                            m_AgingNode IsNot m_JobItem.NodeAgingList.First Then
                            m_JobItem.NodeAgingList.Remove(m_AgingNode)
                            ' The assigned time is discarded, so reading LastAccess afterwards
                            ' gives DBDateZero for a delete-pending node.
                            _LastAccess = SPIBase.DBDateZero
                            m_AgingNode = m_JobItem.NodeAgingList.AddFirst(Me)
                            If cSPI.cSPILog.LogIsActive Then
                                cSPI.cSPILog.InsertMsg(String.Format("{0} placed at start of NodeAgingList. NodeAgingList.Count={1:n0}",
                                                        NodeFileActionsRow.FileName, m_JobItem.NodeAgingList.Count))
                            End If
                            ' NextNodePurgeTime is zeroed on every move to the front, the same as
                            ' in RemoveSubNode.
                            m_JobItem.NextNodePurgeTime = SPIBase.DBDateZero
                        End If
                    Else
                        If m_AgingNode IsNot m_JobItem.NodeAgingList.Last Then
                            m_JobItem.NodeAgingList.Remove(m_AgingNode)
                            m_AgingNode = m_JobItem.NodeAgingList.AddLast(Me)
                            If cSPI.cSPILog.LogIsActive Then
                                cSPI.cSPILog.InsertMsg(String.Format("{0} placed at end of NodeAgingList. NodeAgingList.Count={1:n0}",
                                                        NodeFileActionsRow.FileName, m_JobItem.NodeAgingList.Count))
                            End If
                        End If
                    End If
                End If
            End SyncLock
        End Set
    End Property

    ''' <summary>
    ''' Rebuilds m_FileList for one pass over this folder: history rows first, then live entries
    ''' from every valid root read in parallel. A SearchKey ending in * or equal to . selects the
    ''' whole folder and also triggers AddMissingFolders and an archive-thin reset. Any other key
    ''' names a single file, or a pattern using ? or *. Exceptions cancel the job instead of
    ''' propagating, and Finally refreshes LastAccess on every exit.
    ''' </summary>
    Public Sub ReadFileHistory(SearchKey As String, TriggerRequest As FileTaskRequest)

        Dim EnterId As Integer
        Dim hasArchiveRoot As Boolean
        Const c_ModName As String = "ReadFileHistory"

        Try
            EnterId = cSPI.SPIEnter(ModuleName & "." & c_ModName)
            If cSPI.cSPILog.LogIsActive Then
                cSPI.cSPILog.InsertMsg(String.Format("SearchKey={0}",
                                        SearchKey))
            End If

            ' Runs while the previous pass's entries are still in m_FileList; the Clear below then
            ' drops them all.
            FlushHistoryRecords()

            SyncLock m_FileList
                m_FileList.Clear()
            End SyncLock
            SearchKey.ToUpperInvariant()

            ' The OR keeps a True from an earlier pass. History is loaded whenever this node has
            ' had history before or the job saves history now.
            MayHaveHistory = MayHaveHistory Or m_JobItem.SavesHistory
            If MayHaveHistory Then
                PlaceHistoryRecsInCache(SearchKey)
            End If

            ' In EXEC_BACKUP_THIN mode the pass ends here. No root is read, AddMissingFolders does
            ' not run, and the scanned counter is not touched; Finally still sets LastAccess.
            If SyncRunMode = SureSyncEnums.SyncRunModes.EXEC_BACKUP_THIN Then Exit Sub

            ' Only roots that actually receive a task are recorded in listRootItems, so only those
            ' are checked for read errors after the wait.
            Dim ct_read_tasks As New List(Of Task)
            Dim listRootItems As New List(Of RootPathItem)
            Dim ShouldUseRootItem As Boolean


            'The following code starts a task for each root. 
            'The reads will be blocked if the send queues reach the high watermark. 
            'This is done so the queues don't load too many items into memory. 
            For Each rootItem As RootPathItem In m_JobItem.Roots.RootPathDictionary.Values

                ' Invalid roots get no task and are not checked for errors afterwards.
                If rootItem.IsValid Then

                    ShouldUseRootItem = SyncRunMode <> SureSyncEnums.SyncRunModes.EXEC_BACKUP_THIN

                    If SyncRunMode = SureSyncEnums.SyncRunModes.EXEC_BACKUP_THIN AndAlso
                            rootItem.IsArchiveRoot Then
                        ShouldUseRootItem = True
                    End If

                    If ShouldUseRootItem Then
                        If cSPI.cSPILog.LogIsActive Then
                            cSPI.cSPILog.InsertMsg(String.Format("Starting ReadFolderContents task for [{0}]{1}",
                                                    rootItem.ComServiceName, rootItem.Path))
                        End If
                        listRootItems.Add(rootItem)
                        ' The For Each variable is a new variable on each iteration, so each
                        ' lambda reads its own rootItem. The reads run concurrently with this
                        ' thread and with each other. Failures are looked up afterwards in each
                        ' root's ReadFolderException.
                        ct_read_tasks.Add(Task.Factory.StartNew(Sub() rootItem.ReadFolderContents(SearchKey, TriggerRequest)))
                    End If
                    hasArchiveRoot = hasArchiveRoot Or rootItem.IsArchiveRoot
                End If
            Next

            If ct_read_tasks.Count > 0 Then

                ' Waits in 10-second slices (10 * 1000 ms), so a job cancel is noticed within
                ' about ten seconds. On cancel the method returns even though read tasks may still
                ' be running. A faulted task makes WaitAll throw an AggregateException, which the
                ' outer Catch turns into a job cancel.
                While Not Task.WaitAll(ct_read_tasks.ToArray(), 10 * 1000)
                    'The wait was canceled due to a timeout
                    If Globals.IsJobCanceling() Then
                        Exit Sub
                    End If
                End While

                ' Read errors are reported only when the job is not canceling. An SPIException is
                ' logged as it is; any other exception is first attached and then logged as an
                ' application-logic error. In both cases the root's path is invalidated through
                ' its RelItem.
                If Not Globals.IsJobCanceling Then
                    For Each rootItem As RootPathItem In listRootItems
                        With rootItem
                            If .ReadFolderException IsNot Nothing Then

                                If TypeOf .ReadFolderException Is SPIException Then
                                    Globals.cSyncCommon.LogEvent(DirectCast(.ReadFolderException, SPIException), .ComService.DisplayName,
                                                                 .Path,
                                                                 RelationId:=m_JobItem.RelationId,
                                                                 RootPathId:=.RootPathId, SyncFolderId:=FolderId,
                                                                 ExtDetailText:=rootItem(False),
                                                                 AlertFilters:=AlertFilter_FilterTypes.CATCH_READ_FOLDER)
                                Else
                                    cSPI.SPI_ErrAttach(0, , Exception:=.ReadFolderException)
                                    Globals.cSyncCommon.LogEvent(SPIBase.EventSeverity.EVT_Error, SPIBase.EventCategory.CAT_App_Logic,
                                                                     SPI_Msg(4762), LocalPath:=.Path,
                                                                     ComServer:=.ComService.DisplayName, RelationId:=m_JobItem.RelationId,
                                                                     RootPathId:=.RootPathId, SyncFolderId:=FolderId,
                                                                     ExtDetailText:=rootItem(False),
                                                                     AlertFilters:=AlertFilter_FilterTypes.CATCH_READ_FOLDER)
                                End If
                                rootItem.RelItem.InvalidatePath(rootItem)    'Close the com connection

                            End If
                        End With
                    Next
                End If
            End If


            ' Whole-folder pass only. AddMissingFolders adds database sub-folders that are absent
            ' from the cache, and NextArchiveThin is set to DBDateSafeMax, which
            ' SaveNextArchiveThin later stores as NULL.
            If SearchKey.EndsWith("*") OrElse SearchKey = "." Then
                AddMissingFolders()
                NextArchiveThin = SPIBase.DBDateSafeMax
            End If

            ' A single-name lookup that found nothing still counts as one scanned item. For
            ' example, SearchKey REPORT.TXT with no history row and no root entry leaves
            ' m_FileList empty and increments the counter.
            If Not SearchKey.EndsWith("*") AndAlso Not SearchKey.EndsWith(".") AndAlso
                    m_FileList.Count = 0 Then
                Globals.cProgress.IncrementScanned(False)
            End If
        Catch ex As Exception
            AssertDebugNotify(ex)
            Globals.cSyncWatch.CancelJob()
        Finally
            LastAccess = DateTime.UtcNow
            cSPI.SPIExit(EnterId)
        End Try
    End Sub
    ''' <summary>
    ''' Returns folder contents to a browse command in pages of at most 100 FileVersion items. A
    ''' fresh request (no buffer yet, or CONTINUATION not set) reads every valid root into
    ''' m_FolderContents in parallel; EXEC_ARCHIVE_FOLDER_READ reads archive roots only. Later
    ''' CONTINUATION calls only drain the buffer. Errors are never thrown: they go into
    ''' Command.ExData, which also clears CONTINUATION, and the caller gets an empty or partial
    ''' list.
    ''' </summary>
    Friend Function BrowseFolderContents(Command As CommandRequest) As List(Of FileVersion)

        Dim rslt As New List(Of FileVersion)
        Dim EnterId As Integer
        Const c_ModName As String = "BrowseFolderContents"

        Try
            EnterId = cSPI.SPIEnter(ModuleName & "." & c_ModName)

            ' A CONTINUATION flag is honored only when a buffer from an earlier call exists.
            ' Otherwise the read starts over and the flag is cleared at once.
            If m_FolderContents Is Nothing OrElse
                    (Command.Flags And CommandRequest.CommandFlags.CONTINUATION) = 0 Then
                Command.Flags = Command.Flags And Not CommandRequest.CommandFlags.CONTINUATION
                ' Replacing the queue discards any items an earlier caller did not drain.
                m_FolderContents = New ConcurrentQueue(Of FileVersion)

                Dim ct_read_tasks As New List(Of Task)
                Dim listRootItems As New List(Of RootPathItem)

                'The following code starts a task for each root. 
                'The reads will be blocked if the send queues reach the high watermark. 
                'This is done so the queues don't load too many items into memory. 
                For Each rootItem As RootPathItem In m_JobItem.Roots.RootPathDictionary.Values

                    If rootItem.IsValid Then

                        ' For an archive-folder read only archive roots take part. Every other
                        ' command type reads all valid roots.
                        If Command.CommandType = CommandRequest.CommandTypes.EXEC_ARCHIVE_FOLDER_READ AndAlso
                            Not rootItem.IsArchiveRoot Then
                            Continue For
                        End If

                        If cSPI.cSPILog.LogIsActive Then
                            cSPI.cSPILog.InsertMsg(String.Format("Starting ReadFolderContents task for [{0}]{1}",
                                                   rootItem.ComServiceName, rootItem.Path))
                        End If
                        listRootItems.Add(rootItem)

                        ' Every root task receives the same ConcurrentQueue instance. The lambda
                        ' reads the m_FolderContents field, which was assigned just above and is
                        ' not replaced until the next fresh request.
                        ct_read_tasks.Add(Task.Factory.StartNew(Sub() rootItem.BrowseFolderContents(Command, m_FolderContents)))
                    End If
                Next

                ' With no eligible root the command gets an empty list and no error. The new empty
                ' buffer stays in place, so a later continuation call also returns nothing.
                If ct_read_tasks.Count = 0 Then
                    cSPI.cSPILog.InsertMsg("No roots were selected to browse.", True)
                    Exit Try
                End If

                ' Same 10-second wait as in ReadFileHistory. If the job is canceling, the command
                ' gets an empty list and no error.
                While Not Task.WaitAll(ct_read_tasks.ToArray(), 10 * 1000)
                    'The wait was canceled due to a timeout
                    If Globals.IsJobCanceling() Then
                        Exit Try
                    End If
                End While

                For Each rootItem As RootPathItem In listRootItems
                    With rootItem
                        If .ReadFolderException IsNot Nothing Then

                            Dim SpiEx As SPIException

                            If TypeOf .ReadFolderException Is SPIException Then
                                SpiEx = DirectCast(.ReadFolderException, SPIException)
                            Else
                                ' Non-SPI exceptions are wrapped, so every root error can be
                                ' logged and stored in the same way.
                                SpiEx = New SPIException(cSPI, .ReadFolderException, 0, SPI_Msg(4762),
                                                         SPIBase.EventSeverity.EVT_Error,
                                                           SPIBase.EventCategory.CAT_App_Logic)
                            End If
                            Globals.cSyncCommon.LogEvent(SpiEx, .ComService.DisplayName,
                                                         .Path,
                                                         RelationId:=m_JobItem.RelationId,
                                                         RootPathId:=.RootPathId,
                                                         SyncFolderId:=FolderId,
                                                         ExtDetailText:=rootItem(False),
                                                         AlertFilters:=AlertFilter_FilterTypes.CATCH_READ_FOLDER)
                            ' The first root error becomes Command.ExData. Messages from later
                            ' failing roots are appended on new lines, so the caller sees one
                            ' combined error.
                            If Command.ExData Is Nothing Then
                                Command.ExData = New SPIExceptionData(SpiEx)
                            Else
                                With Command.ExData
                                    'Additional exceptions may have been encountered on the other roots. 
                                    .Message &= vbCrLf & SPIException.SPI_ExceptionMessage(SpiEx)
                                End With
                            End If
                            rootItem.RelItem.InvalidatePath(rootItem)
                        End If
                    End With
                Next

                If Command.ExData IsNot Nothing Then
                    'Do not return anything because of the exception that was encountered. 
                    Exit Try
                End If
            End If
            ' The flag is cleared before draining and set again only if items remain after 100
            ' have been taken. Example: 250 buffered items come back as 100 (flag set), 100 (flag
            ' set), then 50 (flag clear). Exactly 100 items come back in one call with the flag
            ' clear, because the loop ends when the queue empties.
            Command.Flags = Command.Flags And Not CommandRequest.CommandFlags.CONTINUATION
            While m_FolderContents.Count > 0
                If rslt.Count >= 100 Then
                    'Set the continuation flag so we can return the rest of the files.
                    Command.Flags = Command.Flags Or CommandRequest.CommandFlags.CONTINUATION
                    Exit Try
                Else
                    Dim tmp As FileVersion = Nothing
                    ' TryDequeue returns False only when the queue is empty at that moment; the
                    ' loop condition then ends the drain.
                    If m_FolderContents.TryDequeue(tmp) Then
                        rslt.Add(tmp)
                    End If
                End If
            End While
        Catch ex As SPIException
            ' Errors thrown while reading or draining reach the caller through Command.ExData
            ' rather than as exceptions, and Finally then clears CONTINUATION.
            Command.ExData = New SPIExceptionData(ex)
        Catch ex As Exception
            Command.ExData = New SPIExceptionData(New SPIException(cSPI, ex, 0, "", SPIBase.EventSeverity.EVT_Error,
                                                                   SPIBase.EventCategory.CAT_App_Logic))
        Finally
            If Command.ExData IsNot Nothing Then
                Command.Flags = Command.Flags And Not CommandRequest.CommandFlags.CONTINUATION
            End If
            cSPI.SPIExit(EnterId)
        End Try

        Return rslt
    End Function
    ''' <summary>
    ''' Loads this folder's FileActions rows with their FileHistories rows and passes each history
    ''' row to AddListItem with FromDatabase True. Along the way it rewrites SaveHistory wherever
    ''' the rule settings disagree, deletes history rows for roots no longer in the job, and adds a
    ''' blank placeholder for every root without history, so each root has an entry for each name.
    ''' Runs under the g_LockFileTables mutex, and errors are rethrown to ReadFileHistory.
    ''' </summary>
    Private Sub PlaceHistoryRecsInCache(SearchKey As String)

        Dim EnterId As Integer
        Const c_ModName As String = "PlaceHistoryRecsInCache"
        Dim rtnDataList As List(Of HistoryQueryItem)

        Try
            EnterId = cSPI.SPIEnter(ModuleName & "." & c_ModName)
            ' The mutex is taken before the mode check, so the Exit Sub below still passes through
            ' Finally, which releases it.
            g_LockFileTables.WaitOne()

            If SyncRunMode = SureSyncEnums.SyncRunModes.EXEC_BACKUP_THIN Then Exit Sub

            ' Rows are read with AsNoTracking, so the changes below are made with explicit SQL
            ' statements rather than SaveChanges.
            Using cntxt As SureSyncEntities = cSyncDBAccess.CreateDBContext(IsolationLevel.ReadCommitted)

                Dim nodeSearchKey As String = SearchKey.ToUpperInvariant

                Dim dbFileActions = cntxt.FileActions.AsNoTracking
                Dim dbFileHistories = cntxt.FileHistories.AsNoTracking

                ' The Group Join keeps every FileActions row of this relation whose parent is this
                ' folder, even one with no history (HistItems is then empty). Each row is paired
                ' with its FileHistories rows by RelationId and FileId.
                Dim histQuery = From fa In dbFileActions
                                Group Join fh In dbFileHistories
                                    On fa.RelationId Equals fh.RelationId And fa.FileId Equals fh.FileId
                                    Into HistItems = Group
                                Where fa.RelationId = m_JobItem.RelationId AndAlso
                                      fa.ParentFileId = FolderId
                                Select FileItem = fa, HistItems

                ' Whole-folder keys (ending in * or exactly .) keep all rows. A key containing ?
                ' or * becomes a Like pattern on FileNameKey. Any other key must equal FileNameKey
                ' exactly, e.g. report.txt matches the key REPORT.TXT because nodeSearchKey is
                ' upper-cased.
                If Not SearchKey.EndsWith("*") AndAlso Not SearchKey = "." Then
                    If SearchKey.Contains("?") OrElse SearchKey.Contains("*") Then
                        histQuery = From r In histQuery
                                    Where r.FileItem.FileNameKey Like nodeSearchKey
                                    Select r
                    Else
                        histQuery = From r In histQuery
                                    Where r.FileItem.FileNameKey = nodeSearchKey
                                    Select r
                    End If
                End If

                ' The lambda materializes both the rows and each history list with ToList, so the
                ' loop below works on in-memory data while the same context issues SQL updates.
                rtnDataList = EntityHelper.ExecuteLinqQuery(Of List(Of HistoryQueryItem))(Function()
                                                                                              Return (From r In histQuery
                                                                                                      Select New HistoryQueryItem With
                                                                                                      {.FileActionRow = r.FileItem,
                                                                                                       .HistoryList = r.HistItems.ToList()}
                                                                                                     ).ToList()
                                                                                          End Function, "HistData")

                If cSPI.cSPILog.LogIsActive Then
                    cSPI.cSPILog.InsertMsg(String.Format("Processing history records for {0:n0} files. ",
                                                         rtnDataList.Count))
                End If

                For Each data As HistoryQueryItem In rtnDataList

                    If SyncRunMode <> SureSyncEnums.SyncRunModes.EXEC_BACKUP_THIN Then

                        'Update the SaveHistory flag based on the current rule settings. 
                        Dim rule As RuleItem = Nothing
                        ' With RuleNumber 0, or a number FindRuleForRuleNumber cannot resolve,
                        ' rule stays Nothing and SaveHistory is forced to False below.
                        If data.FileActionRow.RuleNumber <> 0 Then
                            rule = m_JobItem.Rules.FindRuleForRuleNumber(data.FileActionRow.RuleNumber)
                        End If
                        ' SaveHistory must be True exactly when a rule exists, the job saves
                        ' history and the rule is a MultiWayRule. The database is written only
                        ' when the cached value disagrees, so rows that are already right cost no
                        ' update.
                        If (rule IsNot Nothing) AndAlso
                            m_JobItem.SavesHistory AndAlso rule.MultiWayRule Then

                            If data.FileActionRow.SaveHistory = False Then
                                data.FileActionRow.SaveHistory = True
                                cSyncDBAccess.ExecuteSqlCommand(cntxt, "Update FileActions Set SaveHistory=@P0 Where RelationId=@P1 and FileId=@P2 ",
                                                                data.FileActionRow.SaveHistory, data.FileActionRow.RelationId, data.FileActionRow.FileId)
                            End If
                        Else
                            If data.FileActionRow.SaveHistory Then
                                data.FileActionRow.SaveHistory = False
                                cSyncDBAccess.ExecuteSqlCommand(cntxt, "Update FileActions Set SaveHistory=@P0 Where RelationId=@P1 and FileId=@P2 ",
                                                                data.FileActionRow.SaveHistory, data.FileActionRow.RelationId, data.FileActionRow.FileId)
                            End If
                        End If
                    End If

                    'Save the list of roots that we placed history in cache for so we can 
                    'add placeholders for those roots that don't have cached history entries. 
                    Dim rootsWithHistory As New List(Of Guid)

                    For Each history As FileHistory In data.HistoryList

                        ' Each history row is cached unless the mode is EXEC_BACKUP_THIN and the
                        ' action row is flagged neither SUCCESS nor PENDING.
                        If SyncRunMode <> SureSyncEnums.SyncRunModes.EXEC_BACKUP_THIN OrElse
                                ((data.FileActionRow.Flags And FileTaskRequest.FileActionsFlags.SUCCESS) <> 0) OrElse
                                ((data.FileActionRow.Flags And FileTaskRequest.FileActionsFlags.PENDING) <> 0) Then
                            Dim tmpRootItem As RootPathItem = Nothing

                            ' A row for a vanished root is neither cached nor added to
                            ' rootsWithHistory, so only current roots can receive placeholders
                            ' below.
                            If Not m_JobItem.Roots.RootPathDictionary.TryGetValue(history.RootPathId, tmpRootItem) Then

                                'Root is no longer present in the db.  
                                'Delete history records for the roots that no longer exist. 
                                cSyncDBAccess.ExecuteSqlCommand(cntxt, "Delete FileHistory Where RelationId=@P0 and FileId=@P1 and RootPathId=@P2 ",
                                                                history.RelationId, history.FileId, history.RootPathId)
                            Else
                                ' The entry always copies attributes, size, root and the history
                                ' row itself. The block just below fills the action-related fields
                                ' only in EXEC_BACKUP_THIN mode.
                                Dim cacheItem As New FileCacheEntry
                                With cacheItem
                                    ' Update the fields that are output 
                                    'during a backup thin db update, b/c the date 
                                    'that the file was backed up is stored in 
                                    'the history record, and is available in the action record. 
                                    If SyncRunMode = SureSyncEnums.SyncRunModes.EXEC_BACKUP_THIN Then
                                        .AccessDate = history.ModificationDate
                                        .ActnFlags = data.FileActionRow.Flags
                                        .ModificationDate = history.ModificationDate
                                        If tmpRootItem.IsArchiveRoot Then
                                            .ArchVersion = data.FileActionRow.ArchiveVersion
                                        End If
                                        ' Create dates and original dates are stored as Windows
                                        ' file times and converted back with FromFileTimeUtc.
                                        .CreateDate = Date.FromFileTimeUtc(CLng(history.CreateDate))
                                        .DirAction = history.DirAction
                                        .FileAction = history.FileAction
                                        .HistFlags = history.Flags
                                        .OrigDirAction = history.OrigDirAction
                                        .OrigFileAction = history.OrigFileAction
                                        .RuleNumber = data.FileActionRow.RuleNumber
                                    End If

                                    .Attr = CType(history.Attributes, FileAttributes)
                                    .ArchiveType = ArchInternalTypes.ARCHIVE_UNSPECIFIED 'The attributes will tell folder data
                                    ' The history row's own name wins only when it is non-empty
                                    ' and differs from the action row's name. For example, a
                                    ' history name Old.txt against the action name New.txt keeps
                                    ' Old.txt for that root.
                                    If Len(history.FileName) = 0 OrElse history.FileName = data.FileActionRow.FileName Then
                                        .FileName = data.FileActionRow.FileName
                                    Else
                                        .FileName = history.FileName
                                    End If

                                    .FileHistoryRow = history
                                    .FileSize = history.FileSize
                                    .RootPathId = history.RootPathId
                                    .OrigAttr = CType(history.OrigAttr, FileAttributes)
                                    .OrigModDate = Date.FromFileTimeUtc(CLng(history.OrigDate))

                                    ' Rows marked IsFolder always get the Directory bit in both
                                    ' Attr and OrigAttr, whatever the stored attributes say.
                                    If data.FileActionRow.IsFolder Then
                                        .Attr = .Attr Or FileAttributes.Directory
                                        .OrigAttr = .OrigAttr Or FileAttributes.Directory
                                    End If
                                End With

                                ' FromDatabase True stamps EntryCreateTime with DBDateZero, and it
                                ' lets this entry's FileHistoryRow and Orig* fields replace those
                                ' of an existing entry during a merge.
                                AddListItem(cacheItem, data.FileActionRow, True)

                                rootsWithHistory.Add(history.RootPathId)
                            End If   'Root is no longer present in the db.  
                        End If

                    Next

                    'Create blank history records for the roots that have no history. 
                    If m_JobItem.Roots.RootPathDictionary.Values.Any(Function(r) Not rootsWithHistory.Contains(r.RootPathId)) Then
                        ' Example: with roots A, B and C and history only for A, placeholders are
                        ' added for B and C. With history for all three, Any is False and nothing
                        ' is added.
                        For Each rootPath As RootPathItem In m_JobItem.Roots.RootPathDictionary.Values
                            If rootsWithHistory.Contains(rootPath.RootPathId) Then
                                'File already has history recorded for this root. 
                            Else
                                'Add the file to the file cache. 
                                Dim cacheItems As FileCacheEntry
                                cacheItems = New FileCacheEntry
                                With cacheItems
                                    .CreateDate = DBDateZero
                                    .DirAction = SureSyncEnums.SyncActions.UNDEFINED
                                    .EntryCreateTime = DBDateZero
                                    .FileAction = SureSyncEnums.SyncActions.UNDEFINED
                                    .FileHistoryRow = Nothing
                                    .FileName = data.FileActionRow.FileName
                                    .ModificationDate = DBDateZero
                                    .NextRelDate = DBDateZero
                                    .OrigDirAction = SureSyncEnums.SyncActions.UNDEFINED
                                    .OrigFileAction = SureSyncEnums.SyncActions.UNDEFINED
                                    .OrigModDate = DBDateZero
                                    .RootPathId = rootPath.RootPathId
                                    .RuleNumber = data.FileActionRow.RuleNumber
                                    .SecurityDescriptor = Nothing
                                    If data.FileActionRow.IsFolder Then
                                        .Attr = .Attr Or FileAttributes.Directory
                                        .OrigAttr = .OrigAttr Or FileAttributes.Directory
                                    End If
                                End With

                                AddListItem(cacheItems, data.FileActionRow, True)

                            End If
                        Next
                    End If
                Next

            End Using

        Catch ex As Exception
            ' Rethrown after attaching, so the Catch in ReadFileHistory cancels the job.
            SPI_AssertErrAttach(ex)
            Throw
        Finally
            cSPI.SPIExit(EnterId)
            g_LockFileTables.ReleaseMutex()
        End Try

    End Sub
    ''' <summary>
    ''' Lookup only: returns the existing child whose upper-case name matches, or Nothing. Unlike
    ''' AddSubfolderFromName it neither creates a node nor refreshes LastAccess. A Nothing
    ''' FolderName throws inside the Try, cancels the job and returns Nothing.
    ''' </summary>
    Public Function FindSubNode(FolderName As String) As NodeItem

        Dim EnterId As Integer
        Const c_ModName As String = "." & NameOf(FindSubNode)
        Dim rtn As NodeItem = Nothing

        Try
            EnterId = cSPI.SPIEnter(ModuleName & c_ModName, EnterExitTraceLevels.PUBLIC_INTERFACE)

            Dim NodeNameUpperCase As String = FolderName.ToUpperInvariant

            SyncLock m_SubNodes
                m_SubNodes.TryGetValue(NodeNameUpperCase, rtn)
            End SyncLock

        Catch ex As Exception
            AssertDebugNotify(ex)
            Globals.cSyncWatch.CancelJob()
        Finally
            If cSPI.cSPILog.LogIsActive AndAlso rtn IsNot Nothing Then
                cSPI.cSPILog.InsertMsg(String.Format("Found FolderId={0:n0} for {1}",
                                       rtn.FolderId, FolderName))
            End If
            cSPI.SPIExit(EnterId)
        End Try

        Return rtn
    End Function
    ''' <summary>
    ''' Returns the child node for FolderName, creating its FileActions row and NodeItem when needed
    ''' and registering it under the upper-case name. The lock is released while
    ''' FindOrCreateFileActionsRow runs, so the name is checked again under the lock before adding,
    ''' which keeps m_SubNodes free of duplicate keys. AllowCaseCorrection lets a spelling
    ''' difference rewrite the cached row name and rebuild cached paths below it. Errors cancel the
    ''' job and return whatever rtn held at that point.
    ''' </summary>
    Public Function AddSubfolderFromName(FolderName As String, AllowCaseCorrection As Boolean) As NodeItem

        Dim EnterId As Integer
        Const c_ModName As String = ".AddSubfolderFromName"
        Dim rtn As NodeItem = Nothing

        Try
            EnterId = cSPI.SPIEnter(ModuleName & c_ModName & String.Format(" FolderName={0}", FolderName),
                                     EnterExitTraceLevels.PUBLIC_INTERFACE)

            ' A Nothing name becomes an empty key here instead of throwing.
            Dim NodeNameUpperCase As String = If(FolderName, "").ToUpperInvariant

            If cSPI.cSPILog.LogIsActive Then
                If m_JobItem Is Nothing Then
                    cSPI.cSPILog.InsertMsg("m_JobItem is Nothing", True)
                Else
                    If m_JobItem.NodeAgingList Is Nothing Then
                        cSPI.cSPILog.InsertMsg("m_JobItem.NodeAgingList is Nothing", True)
                    End If
                    If m_JobItem.FolderNodesByFolderId Is Nothing Then
                        cSPI.cSPILog.InsertMsg("m_JobItem.FolderNodesByFolderId is Nothing", True)
                    End If
                End If
                If NodeFileActionsRow Is Nothing Then
                    cSPI.cSPILog.InsertMsg("NodeFileActionsRow is Nothing", True)
                End If
                If m_SubNodes Is Nothing Then
                    cSPI.cSPILog.InsertMsg("m_SubNodes is Nothing", True)
                End If
            End If

            ' Touching LastAccess first moves this parent to the back of the aging list, if it is
            ' listed, before any child work begins.
            LastAccess = DateTime.UtcNow

            SyncLock m_SubNodes
                'If the file has been moved to a new location then change the name if needed. 
                If m_SubNodes.TryGetValue(NodeNameUpperCase, rtn) Then
                    If cSPI.cSPILog.LogIsActive Then
                        cSPI.cSPILog.InsertMsg(String.Format("Referencing existing node: {0}, FolderId={1:n0}, m_SubNodes.Count={2:n0}",
                                                  FolderName, rtn.FolderId, m_SubNodes.Count), True)
                    End If
                    ' With AllowCaseCorrection, an existing child stored as Docs and requested as
                    ' DOCS gets FileName DOCS in memory. Its FullSubFolder and every descendant's
                    ' path are cleared, so they rebuild with the new spelling when next read.
                    If AllowCaseCorrection AndAlso rtn.FolderName <> FolderName Then
                        If cSPI.cSPILog.LogIsActive Then
                            cSPI.cSPILog.InsertMsg("Correct node case for renamed folder. ", True)
                        End If
                        rtn.NodeFileActionsRow.FileName = FolderName
                        rtn.FullSubFolder = ""
                        rtn.ClearPathForSubnodes()
                    End If
                    ' The child's LastAccess is refreshed as well, which moves it to the back of
                    ' the aging list.
                    rtn.LastAccess = DateTime.UtcNow
                    Exit Try
                End If
            End SyncLock

            ' Called with no node lock held.
            Dim NewActionsRecord As FileAction = Globals.FindOrCreateFileActionsRow(FolderName, FolderId, True, m_JobItem)
            If NewActionsRecord Is Nothing Then
                If cSPI.cSPILog.LogIsActive Then
                    cSPI.cSPILog.InsertMsg("NewActionsRecord is nothing", True)
                End If
            End If

            ' A node already registered for this FileId is reused rather than built again. The
            ' constructor adds a new node to FolderNodesByFolderId while this lock is held, which
            ' works because SyncLock can be re-entered by the same thread.
            SyncLock m_JobItem.FolderNodesByFolderId
                If Not m_JobItem.FolderNodesByFolderId.TryGetValue(NewActionsRecord.FileId, rtn) Then
                    rtn = New NodeItem(Me, m_JobItem, NewActionsRecord)
                End If
            End SyncLock

            'Ensure the application does not create duplicate entries for the same node name.
            SyncLock m_SubNodes
                ' Second check: another thread may have added the same name while the lock was
                ' released for the row lookup.
                If m_SubNodes.ContainsKey(NodeNameUpperCase) Then
                    If cSPI.cSPILog.LogIsActive Then
                        cSPI.cSPILog.InsertMsg(String.Format("Referencing existing node: {0}, FolderId={1:n0}, m_SubNodes.Count={2:n0}",
                                                  FolderName, rtn.FolderId, m_SubNodes.Count), True)
                    End If
                    'If the file has been moved to a new location then change the name if needed. 
                    If AllowCaseCorrection AndAlso rtn.FolderName <> FolderName Then
                        If cSPI.cSPILog.LogIsActive Then
                            cSPI.cSPILog.InsertMsg("Correct node case for renamed folder. ", True)
                        End If
                        rtn.NodeFileActionsRow.FileName = FolderName
                        rtn.FullSubFolder = ""
                        rtn.ClearPathForSubnodes()
                    End If
                    Exit Try
                Else
                    If cSPI.cSPILog.LogIsActive Then
                        cSPI.cSPILog.InsertMsg(String.Format("Adding new SubNode={0} to {1}", FolderName, FullSubFolder), True)
                    End If
                    ' The key is checked and added under the same lock, so it can never appear
                    ' twice.
                    m_SubNodes.Add(NodeNameUpperCase, rtn)
                    TraceSubNodeList()

                End If
            End SyncLock
        Catch ex As Exception
            ' On failure the child list is traced under its lock, ignoring any error from the
            ' trace itself, and then the job is canceled.
            AssertDebugNotify(ex)
            SyncLock m_SubNodes
                Try
                    TraceSubNodeList()
                Catch ex2 As Exception
                    'Don't propagate exception from this
                End Try
            End SyncLock
            Globals.cSyncWatch.CancelJob()
        Finally
            ' LastAccess is refreshed on every exit path, including the early Exit Try for an
            ' existing child.
            LastAccess = DateTime.UtcNow
            cSPI.SPIExit(EnterId)
        End Try

        Return rtn
    End Function
    ''' <summary>
    ''' Same find-or-create flow as AddSubfolderFromName, but for a row already read from the
    ''' database. The key is the row's stored FileNameKey, no FileActions lookup is made and there
    ''' is no case correction.
    ''' </summary>
    Public Function AddSubfolderFromFileAction(NewActionsRecord As FileAction) As NodeItem

        Dim EnterId As Integer
        Const c_ModName As String = ".AddSubfolderFromFileAction"
        Dim rtn As NodeItem = Nothing

        Try
            EnterId = cSPI.SPIEnter(ModuleName & c_ModName)

            SyncLock m_SubNodes
                ' The row's FileNameKey is used as the key exactly as stored; it is not
                ' upper-cased here.
                If m_SubNodes.TryGetValue(NewActionsRecord.FileNameKey, rtn) Then
                    If cSPI.cSPILog.LogIsActive Then
                        cSPI.cSPILog.InsertMsg(String.Format("Referencing existing node: {0}, FolderId={1:n0}, m_SubNodes.Count={2:n0}",
                                                  FolderName, rtn.FolderId, m_SubNodes.Count), True)
                    End If
                    Exit Try
                End If
            End SyncLock

            SyncLock m_JobItem.FolderNodesByFolderId
                ' A node already registered for this FileId is reused. Otherwise the constructor
                ' builds and registers one while this lock is held.
                If Not m_JobItem.FolderNodesByFolderId.TryGetValue(NewActionsRecord.FileId, rtn) Then
                    rtn = New NodeItem(Me, m_JobItem, NewActionsRecord)
                End If
            End SyncLock

            'Ensure the application does not create duplicate entries for the same node name.
            SyncLock m_SubNodes
                If m_SubNodes.ContainsKey(NewActionsRecord.FileNameKey) Then
                    If cSPI.cSPILog.LogIsActive Then
                        cSPI.cSPILog.InsertMsg(String.Format("Referencing existing node: {0}, FolderId={1:n0}, m_SubNodes.Count={2:n0}",
                                                  FolderName, rtn.FolderId, m_SubNodes.Count), True)
                    End If
                    Exit Try
                Else
                    If cSPI.cSPILog.LogIsActive Then
                        cSPI.cSPILog.InsertMsg("Adding new SubNode: " & NewActionsRecord.FileName, True)
                    End If
                    m_SubNodes.Add(NewActionsRecord.FileNameKey, rtn)
                    TraceSubNodeList()

                End If
            End SyncLock

        Catch ex As Exception
            AssertDebugNotify(ex)
            Globals.cSyncWatch.CancelJob()
        Finally
            LastAccess = DateTime.UtcNow
            cSPI.SPIExit(EnterId)
        End Try

        Return rtn
    End Function
    ''' <summary>
    ''' Cached relative path with a leading and a trailing backslash. An empty string means it has
    ''' not been computed yet.
    ''' </summary>
    Private _FullSubFolder As String = ""

    ''' <summary>
    ''' Built lazily from the parent chain: the root is \, and a child named Q1 under \Docs\ becomes
    ''' \Docs\Q1\. Assigning an empty string forces a rebuild on the next read, which is how renames
    ''' reach descendants (see ClearPathForSubnodes).
    ''' </summary>
    Public Property FullSubFolder As String
        Get
            If String.IsNullOrEmpty(_FullSubFolder) Then
                If m_ParentNodeItem Is Nothing Then
                    _FullSubFolder = "\"
                Else
                    _FullSubFolder = m_ParentNodeItem.FullSubFolder & FolderName & "\"
                End If
            End If
            Return _FullSubFolder
        End Get
        Set(value As String)
            _FullSubFolder = value
        End Set
    End Property
    ''' <summary>
    ''' Nothing until the value is first read from the row or set. After that it holds the working
    ''' value, which may differ from the row until SaveNextArchiveThin runs.
    ''' </summary>
    Private _NextArchiveThin As Date?
    ''' <summary>
    ''' A NULL row reads as DBDateSafeMax. The setter only changes the cached value and logs;
    ''' nothing reaches the database until SaveNextArchiveThin.
    ''' </summary>
    Public Property NextArchiveThin As Date
        Get
            If Not _NextArchiveThin.HasValue Then
                _NextArchiveThin = NodeFileActionsRow.NextArchiveThin
            End If
            Return If(_NextArchiveThin, DBDateSafeMax)
        End Get
        Set(value As Date)

            ' The comparison goes through the getter, so the action row's value is loaded first
            ' and a change from a stored date to DBDateSafeMax is kept for the save.
            If NextArchiveThin <> value Then
                _NextArchiveThin = value
                If cSPI.cSPILog.LogIsActive Then
                    cSPI.cSPILog.InsertMsg(String.Format("NextArchiveThin.ToLocalTime={0:yyyy-MM-dd HH:mm:ss}, Path={1}",
                                           value.ToLocalTime(), FullSubFolder))
                End If
            End If
        End Set
    End Property
    ''' <summary>
    ''' Writes the cached value to the row and the database only when it was loaded or set and
    ''' differs from the row; DBDateSafeMax is stored as NULL. Example: the row holds a date,
    ''' ReadFileHistory sets DBDateSafeMax, and this call writes NULL. If the value was never
    ''' touched, nothing is written.
    ''' </summary>
    Friend Sub SaveNextArchiveThin()
        If _NextArchiveThin.HasValue Then
            If Not NodeFileActionsRow.NextArchiveThin.HasValue OrElse
                    _NextArchiveThin <> NodeFileActionsRow.NextArchiveThin Then
                If _NextArchiveThin = DBDateSafeMax Then
                    NodeFileActionsRow.NextArchiveThin = Nothing
                Else
                    NodeFileActionsRow.NextArchiveThin = _NextArchiveThin
                End If
                If cSPI.cSPILog.LogIsActive Then
                    cSPI.cSPILog.InsertMsg(String.Format("Saving NextArchiveThin.ToLocalTime={0:yyyy-MM-dd HH:mm:ss}, Path={1}",
                                           _NextArchiveThin.Value.ToLocalTime(), FullSubFolder))
                End If

                Using cntxt As SureSyncEntities = cSyncDBAccess.CreateDBContext(IsolationLevel.ReadCommitted)
                    cSyncDBAccess.ExecuteSqlCommand(cntxt, "Update FileActions Set NextArchiveThin=@P0 Where RelationId=@P1 and FileId=@P2 ",
                                                    NodeFileActionsRow.NextArchiveThin, NodeFileActionsRow.RelationId, NodeFileActionsRow.FileId)
                End Using
            End If

        End If
    End Sub
    ''' <summary>
    ''' Unlike NextArchiveThin there is no separate cache. The row is the value, each real change is
    ''' written to the database at once, and DBDateSafeMax is stored as NULL. Setting the current
    ''' value does nothing.
    ''' </summary>
    Public Property NextBackupThin As Date
        Get
            Return If(NodeFileActionsRow.NextBackupThin, DBDateSafeMax)
        End Get
        Set(value As Date)

            If If(NodeFileActionsRow.NextBackupThin, DBDateSafeMax) <> value Then
                If value = DBDateSafeMax Then
                    NodeFileActionsRow.NextBackupThin = Nothing
                Else
                    NodeFileActionsRow.NextBackupThin = value
                End If
                If cSPI.cSPILog.LogIsActive Then
                    cSPI.cSPILog.InsertMsg(String.Format("NextBackupThin={0:yyyy-MM-dd HH:mm:ss}, Path={1}", value, FullSubFolder))
                End If

                Using cntxt As SureSyncEntities = cSyncDBAccess.CreateDBContext(IsolationLevel.ReadCommitted)
                    cSyncDBAccess.ExecuteSqlCommand(cntxt, "Update FileActions Set NextBackupThin=@P0 Where RelationId=@P1 and FileId=@P2 ",
                                                    NodeFileActionsRow.NextBackupThin, NodeFileActionsRow.RelationId, NodeFileActionsRow.FileId)
                End Using
            End If

        End Set
    End Property

    ''' <summary>
    ''' 0 for the root node, which has no parent.
    ''' </summary>
    Public ReadOnly Property ParentNodeId As Long
        Get
            Return If(ParentNodeItem Is Nothing, 0, ParentNodeItem.FolderId)
        End Get
    End Property


    Public ReadOnly Property ParentNodeItem As NodeItem
        Get
            Return m_ParentNodeItem
        End Get
    End Property
    ''' <summary>
    ''' Default property, so node(rootItem) tests the parent folder under that root. For a child of
    ''' the root the answer is already True from the root's constructor. Deeper nodes probe
    ''' DirExists once per root, on the root path plus the parent's FullSubFolder, and cache the
    ''' answer in the parent's FolderInfo, which all siblings share. A root id missing from the
    ''' parent's dictionary makes the Dictionary indexer throw KeyNotFoundException.
    ''' </summary>
    Default Public ReadOnly Property ParentFolderExists(RootItem As RootPathItem) As Boolean
        Get
            'Returns True if a subfolder with the same path exists relative to the root path
            Dim rtn As Boolean
            Dim folderInfo As FolderInfo

            If m_ParentNodeItem Is Nothing Then
                rtn = True
            Else
                folderInfo = m_ParentNodeItem.FolderInfoByPath(RootItem.RootPathId)
                If Not folderInfo.FolderTested Then
                    folderInfo.FolderTested = True
                    folderInfo.FolderExists = RootItem.DirExists(RootItem.Path & m_ParentNodeItem.FullSubFolder)
                End If
                rtn = folderInfo.FolderExists
            End If

            Return rtn
        End Get
    End Property

    Public ReadOnly Property FolderName As String
        Get
            Return NodeFileActionsRow.FileName
        End Get
    End Property
    ''' <summary>
    ''' Walks up the ancestor chain. It returns True as soon as a level whose folder name equals the
    ''' data member's name also matches some root's current cache entry: the 1024 bit set, identical
    ''' attributes, and Modified equal to that entry's AccessDate. The root node always answers
    ''' False, so a chain with no match returns False. Roots are taken from Globals.CurJobItem, not
    ''' from this node's job.
    ''' </summary>
    Public Function MatchesNodeName(DataMember As SPIFindDataMember) As Boolean
        Dim rtn As Boolean

        If m_ParentNodeItem Is Nothing Then
            rtn = False
        Else
            If DataMember.FileName = FolderName Then
                For Each rootItem As RootPathItem In Globals.CurJobItem.Roots.RootPathDictionary.Values
                    Dim rootcache As FileCacheEntry
                    rootcache = rootItem.RootCacheEntry.FileCacheEntry
                    ' Prevent looping when root changes to a fuse drive. 
                    If rootcache IsNot Nothing AndAlso
                            (CInt(rootcache.Attr) And 1024) <> 0 AndAlso
                            DataMember.FileIOAttributes = rootcache.Attr AndAlso
                            DataMember.Modified = rootcache.AccessDate Then
                        Return True
                    End If

                Next
            End If
            rtn = m_ParentNodeItem.MatchesNodeName(DataMember)
        End If

        Return rtn
    End Function
    ''' <summary>
    ''' True when any cached name has an action row marked IsFolder. Names added by
    ''' AddMissingFolders carry no action row and are not counted.
    ''' </summary>
    Public ReadOnly Property HasSubfolders As Boolean
        Get
            Dim rtn = (From f In m_FileList.Values
                       Where f.FileActionsRow IsNot Nothing AndAlso f.FileActionsRow.IsFolder
                       Select True).FirstOrDefault()
            Return rtn
        End Get
    End Property

    ''' <summary>
    ''' Merges one per-root entry into m_FileList under the upper-invariant name, creating the name
    ''' group and root bucket on demand. An entry with ArchVersion 0 is merged into that root's
    ''' existing version-0 entry if there is one; any non-zero ArchVersion is always appended as a
    ''' separate version. FromDatabase marks history loads: they get EntryCreateTime DBDateZero and
    ''' are the only updates allowed to replace FileHistoryRow and the Orig* fields of an existing
    ''' entry. Errors cancel the job.
    ''' </summary>
    Friend Sub AddListItem(NewItem As FileCacheEntry, NewFileActionsRow As FileAction, Optional FromDatabase As Boolean = False)
        Dim KeyName As String
        Dim EntryAdded As Boolean

        Try
            ' A Nothing FileName throws here and, like any error in this method, cancels the job.
            KeyName = NewItem.FileName.ToUpperInvariant
            With NewItem
                'Provide a time stamp when the item is being added so we don't purge 
                'new items before they can be processed. 
                If FromDatabase Then
                    .EntryCreateTime = DBDateZero
                Else
                    .EntryCreateTime = DateTime.UtcNow
                End If
                ' Entries typed ARCHIVE_FOLDER or SKIPDATA_FOLDER always get the Directory bit,
                ' whatever attributes the caller supplied.
                If .ArchiveType = ArchInternalTypes.ARCHIVE_FOLDER OrElse
                        .ArchiveType = ArchInternalTypes.SKIPDATA_FOLDER Then
                    .Attr = .Attr Or FileAttributes.Directory
                End If
            End With
            Dim CacheEntryByName As FileCacheForName = Nothing
            Dim CacheEntryByRoot As FileCacheForRoot = Nothing
            Dim cacheItem As FileCacheEntry = Nothing

            SyncLock m_FileList
                ' A new name group also refreshes the progress count, since the folder now has one
                ' more pending name.
                If Not m_FileList.TryGetValue(KeyName, CacheEntryByName) Then
                    CacheEntryByName = New FileCacheForName With {.FileActionsRow = NewFileActionsRow, .FileName = NewItem.FileName}
                    m_FileList.Add(KeyName, CacheEntryByName)
                    UpdateNodeCount()
                Else
                    ' An existing group without an action row, such as one added by
                    ' AddMissingFolders, takes the row offered here.
                    If CacheEntryByName.FileActionsRow Is Nothing Then
                        CacheEntryByName.FileActionsRow = NewFileActionsRow
                    End If
                End If
                ' Buckets are found by RootPathId, and one is created only when none matches, so
                ' each name has at most one bucket per root.
                CacheEntryByRoot = (From c In CacheEntryByName.CacheByRoot
                           Where c.RootPathId = NewItem.RootPathId
                           Select c).FirstOrDefault
                If CacheEntryByRoot Is Nothing Then
                    CacheEntryByRoot = New FileCacheForRoot With {.RootPathId = NewItem.RootPathId}
                    CacheEntryByName.CacheByRoot.Add(CacheEntryByRoot)
                End If
                ' Only version-0 entries are looked up for merging. Archive versions 1, 2 and so
                ' on are appended even if the same version number is already present.
                If NewItem.ArchVersion = 0 Then
                    cacheItem = (From c In CacheEntryByRoot.FileCacheEntries
                                      Where c.ArchVersion = NewItem.ArchVersion
                                      Select c).FirstOrDefault
                End If
                If cacheItem Is Nothing Then
                    EntryAdded = True
                    CacheEntryByRoot.FileCacheEntries.Add(NewItem)
                Else
                    EntryAdded = False
                    'Need to merge in the new information. 
                    With cacheItem
                        .HistFlags = NewItem.HistFlags
                        .AccessDate = NewItem.AccessDate
                        .ActnFlags = NewItem.ActnFlags
                        .ModificationDate = NewItem.ModificationDate
                        .ArchiveType = NewItem.ArchiveType

                        ' Same name and same root, both entries with real create dates, but one is
                        ' a directory and the other is not: for example a folder Data and a file
                        ' DATA, which share the key DATA. This raises an SPIException, which the
                        ' Catch below turns into a job cancel.
                        If (.Attr And FileAttributes.Directory) <> (NewItem.Attr And FileAttributes.Directory) AndAlso
                                .RootPathId = NewItem.RootPathId AndAlso
                                NewItem.CreateDate <> DBDateZero AndAlso
                                .CreateDate <> DBDateZero Then

                            Throw New SPIException(cSPI, Desc:="Duplicate names encountered in the same folder. " & vbCrLf &
                                                                    String.Format("Job='{0}', Path={1}", m_JobItem.Name, FullSubFolder & .FileName))
                        End If

                        .Attr = NewItem.Attr
                        .CreateDate = NewItem.CreateDate
                        ' EntryCreateTime becomes now on every merge, even for a FromDatabase
                        ' update, so a merged entry never keeps a DBDateZero stamp.
                        .EntryCreateTime = DateTime.UtcNow

                        If FromDatabase Then
                            .FileHistoryRow = NewItem.FileHistoryRow
                            .OrigAttr = NewItem.OrigAttr
                            .OrigModDate = NewItem.OrigModDate
                            .OrigDirAction = NewItem.OrigDirAction
                            .OrigFileAction = NewItem.OrigFileAction
                        End If
                        .FileName = NewItem.FileName
                        .FileSize = NewItem.FileSize
                        .RootPathId = NewItem.RootPathId
                        .RuleNumber = NewItem.RuleNumber
                        .SecurityDescriptor = NewItem.SecurityDescriptor

                    End With
                    NewItem = cacheItem     'Just set the reference so it will be easier to debug. 
                End If

            End SyncLock
            If cSPI.cSPILog.LogIsActive Then
                'Need to use a StringBuilder to keep log records together. 
                Dim lb As New StringBuilder(512)
                lb.Append(ModuleName & " ")
                If EntryAdded Then
                    lb.Append("Adding new file=")
                Else
                    lb.Append("Updating existing file=")
                End If
                lb.Append(NewItem.FileName)
                If NewItem.ArchVersion <> 0 Then
                    lb.Append(", ArchType=")
                    lb.Append(NewItem.ArchiveType.ToString)
                    lb.Append(", ArchiveVer=")
                    lb.Append(NewItem.ArchVersion.ToString)
                End If
                lb.Append(vbCrLf)
                lb.AppendFormat("    FileSize={0:n0}", NewItem.FileSize)
                lb.AppendFormat(", RuleNumber={0}", NewItem.RuleNumber)
                If FromDatabase Then
                    lb.Append(", OrigAttr=")
                    lb.Append(NewItem.OrigAttr.ToString)
                    lb.Append(", OrigModDate=")
                    If NewItem.OrigModDate = DBDateZero Then
                        lb.Append("(None)")
                    Else
                        lb.AppendFormat("{0:yyyy-MM-dd HH:mm:ss}", NewItem.OrigModDate)
                    End If
                Else
                    lb.Append(", Attr=")
                    lb.Append(NewItem.Attr.ToString)
                    lb.Append(", ModDate=")
                    If NewItem.ModificationDate = DBDateZero Then
                        lb.Append("(None)")
                    Else
                        lb.AppendFormat("{0:yyyy-MM-dd HH:mm:ss}", NewItem.ModificationDate)
                    End If
                    lb.Append(", CreateDate=")
                    If NewItem.CreateDate = DBDateZero Then
                        lb.Append("(None)")
                    Else
                        lb.AppendFormat("{0:yyyy-MM-dd HH:mm:ss}", NewItem.CreateDate)
                    End If
                    lb.Append(", OrigModDate=")
                    If NewItem.OrigModDate = DBDateZero Then
                        lb.Append("(None)")
                    Else
                        lb.AppendFormat("{0:yyyy-MM-dd HH:mm:ss}", NewItem.OrigModDate)
                    End If

                End If

                lb.Append(vbCrLf)
                lb.AppendFormat("    RootPathId={0}", NewItem.RootPathId)
                If CacheEntryByName.FileActionsRow IsNot Nothing Then
                    lb.AppendFormat(", FileId={0:n0}", CacheEntryByName.FileActionsRow.FileId)
                End If
                If NewItem.SecurityDescriptor IsNot Nothing Then
                    lb.AppendFormat(", SecurityDescriptor.BinaryLength={0:n0}",
                                    NewItem.SecurityDescriptor.BinaryLength)
                Else
                    lb.Append(", SecurityDescriptor=Nothing")
                End If
                If FromDatabase AndAlso NewItem.FileHistoryRow IsNot Nothing Then
                    lb.Append(vbCrLf)
                    lb.Append(NewItem.FileHistoryRow.ToString)

                Else
                    lb.AppendFormat(", FileHistoryRow={0}", If(NewItem.FileHistoryRow Is Nothing, "(Nothing)", "(Present)"))

                End If
                cSPI.cSPILog.InsertMsg(lb.ToString, True)
            End If

        Catch ex As Exception
            AssertDebugNotify(ex)
            Globals.cSyncWatch.CancelJob()
        Finally
            LastAccess = DateTime.UtcNow
        End Try
    End Sub

    ''' <summary>
    ''' Event time for an entry. A directory uses its CreateDate. A file uses the later of
    ''' CreateDate and ModificationDate, e.g. created 10:00 and modified 09:00 gives 10:00.
    ''' </summary>
    Private Function FileEventDate(FileCacheEntry As FileCacheEntry) As Date
        Dim rtn As Date
        With FileCacheEntry
            If (.Attr And FileAttributes.Directory) <> 0 Then
                'Usually a directory event date is when it was created. 
                rtn = .CreateDate
            ElseIf .CreateDate > .ModificationDate Then
                rtn = .CreateDate
            Else
                rtn = .ModificationDate
            End If

            Return rtn
        End With

    End Function
    ''' <summary>
    ''' Takes the first name from m_FileList and prepares it as the current file. It resets the
    ''' Actn* globals, clears every root's scratch state, spreads the name's cached entries into
    ''' each root's RootCacheEntry and RootFileHist, and derives ActnFlags, ActnRuleNum, ActnMethod
    ''' and ActnArchiveVersion. Returns True when a file is ready and False when the list is empty
    ''' or processing was aborted. Names with neither valid history nor a directory entry have their
    ''' history deleted and are skipped, as are archive files with no usable version.
    ''' </summary>
    Public Function NextFile() As Boolean

        Dim ListToProcess As SortedList(Of String, FileCacheForName) = Nothing
        Dim CacheEntryName As FileCacheForName
        Dim rtn As Boolean
        Dim EnterId As Integer
        Dim ValidHistory As Boolean
        Const c_ModName As String = ".NextFile"


        Try
            EnterId = cSPI.SPIEnter(ModuleName & c_ModName)
            Globals.cSyncWatch.SendMonitorAlert(False)   'This call will reset the monitor counter in SyncWatch. 
            ' ListToProcess is the same object as m_FileList, not a copy, so entries added by
            ' other threads, or by AddListItem later in this method, are seen here.
            ListToProcess = m_FileList

            ' The outer Do restarts for a new name after a history delete or a skipped archive
            ' file, and it resets the globals. The inner While restarts only after an archive
            ' folder has been created, and it does not reset them.
            Do
                ValidHistory = False
                ' Holds the base archive entry found for this name. It is declared once per Do
                ' pass, not per root, so a base found on one archive root also serves later ones.
                Dim CacheEntryByRoot As FileCacheEntry = Nothing
                ' Globals are cleared at the start of each Do pass, so values from the previous
                ' file cannot carry over into this one.
                Globals.ActnFileActionsRow = Nothing
                DirFound = False
                AllDirPaths = True
                AllDestPaths = False
                ActnFlags = 0
                ActnFileName = ""
                HistoricalFileName = ""
                ActnArchiveVersion = 0
                ActnRuleNum = 0
                ActnMethod = 0

                ' An empty list ends the call with False. A backing array grown beyond 5,000 slots
                ' is trimmed so the memory used by a large folder is released.
                If ListToProcess.Count = 0 Then
                    'Clean out objects to release memory
                    SyncLock m_FileList
                        If ListToProcess.Capacity > 5000 Then
                            ListToProcess.TrimExcess()
                        End If
                    End SyncLock
                    Exit Try
                End If

                If cSPI.cSPILog.LogIsActive Then
                    cSPI.cSPILog.InsertMsg(String.Format("{0:n0} items remaining to process ", ListToProcess.Count), True)
                End If

                While True
                    SyncLock m_FileList
                        For Each rtItem As RootPathItem In
                            Globals.CurJobItem.Roots.RootPathDictionary.Values

                            ' Clean up previous file's caching data 
                            ' so it doesn't affect the current and future file processing. 
                            rtItem.RootFileHist = New FileHist()
                            rtItem.RootCacheEntry.ArchiveVersions.Clear()
                            rtItem.RootCacheEntry.FileCacheEntry = Nothing
                        Next


                        ' The pop and all the per-root work below happen under SyncLock
                        ' m_FileList, so AddListItem and UpdateCacheForFile on other threads wait
                        ' until this name's entries have been spread.
                        If ListToProcess.Count > 0 Then
                            CacheEntryName = ListToProcess.Values(0)
                            ListToProcess.RemoveAt(0)
                            ActnFileName = CacheEntryName.FileName
                            ' In EXEC_BACKUP_THIN mode the action row's flags, rule, method,
                            ' SaveHistory and archive version seed the globals. Otherwise they
                            ' start at zero and are gathered from the cache entries below.
                            ' HistoricalFileName is set to the row's name whenever a row exists.
                            If CacheEntryName.FileActionsRow IsNot Nothing Then
                                ActnFileActionsRow = CacheEntryName.FileActionsRow
                                If SyncRunMode = SureSyncEnums.SyncRunModes.EXEC_BACKUP_THIN Then
                                    ActnFlags = ActnFileActionsRow.Flags
                                    ActnRuleNum = ActnFileActionsRow.RuleNumber
                                    ActnMethod = ActnFileActionsRow.Method
                                    ActnSaveHistory = ActnFileActionsRow.SaveHistory
                                    ActnArchiveVersion = CacheEntryName.FileActionsRow.ArchiveVersion
                                End If
                                ActnFileName = ActnFileActionsRow.FileName
                                HistoricalFileName = ActnFileName
                            End If


                            For Each cEntryByRoot In CacheEntryName.CacheByRoot
                                Dim cItemRootItem As RootPathItem = Globals.CurJobItem.Roots.RootPathDictionary(cEntryByRoot.RootPathId)

                                ' For archive roots the version-0 entries are dropped and the rest
                                ' are sorted by EventDate, then ArchVersion, ascending. The
                                ' bucket's list is replaced, so the cache itself keeps this order.
                                If cItemRootItem.IsArchiveRoot Then
                                    'Won't always have cache entry for a late file or folder. 
                                    cEntryByRoot.FileCacheEntries = (From c In cEntryByRoot.FileCacheEntries
                                                                     Where c.ArchVersion <> 0
                                                                    Order By c.EventDate, c.ArchVersion
                                                                    Select c).ToList
                                End If

                                For Each CacheEntry As FileCacheEntry In cEntryByRoot.FileCacheEntries

                                    With CacheEntry

                                        ' The first entry seen for a root becomes that root's
                                        ' RootCacheEntry.FileCacheEntry. For an archive root, that
                                        ' is the earliest version after the sort.
                                        If cItemRootItem.RootCacheEntry.FileCacheEntry Is Nothing Then
                                            cItemRootItem.RootCacheEntry.FileCacheEntry = CacheEntry
                                        End If

                                        ' Every entry sets the root's FileActionsRow to the name
                                        ' group's row, which is Nothing for names added by
                                        ' AddMissingFolders.
                                        cItemRootItem.RootCacheEntry.FileActionsRow = CacheEntryName.FileActionsRow

                                        'Most archive files do not get cache entries.  On the other hand, if an archive root is new, but the 
                                        'corresponding destination is not new then the cache entry for the file will exist in cache. 
                                        If .ArchVersion > 0 AndAlso
                                                (.ArchiveType = ArchInternalTypes.ARCHIVE_FOLDER OrElse
                                                .ArchiveType = ArchInternalTypes.ARCHIVE_SKPDATA_FOLDER OrElse
                                                .ArchiveType = ArchInternalTypes.SKIPDATA_FOLDER) Then
                                            'This is an old archive version 
                                            ValidHistory = True
                                            DirFound = True
                                            .Attr = .Attr Or FileAttributes.Directory

                                            'There are 3 conditions here:
                                            '1) The Version has a date so the destination comparison can be performed. 
                                            '2) The Destination is an older version than the current destination. 
                                            '3) The version is "0" and already in the database. 
                                            'A. The only versions we want to sync to are the one with a date other than number 3. 
                                            'B. All files from the database should be considered as directories. 
                                        ElseIf .OrigModDate <> DBDateZero OrElse
                                           .CreateDate <> DBDateZero Then  '****options 2 & 1
                                            'This is a valid file history record 
                                            ValidHistory = True
                                            If (.Attr And FileAttributes.Directory) <> 0 Then
                                                DirFound = True
                                            Else
                                                ' AllDirPaths stays True only while every
                                                ' valid-history entry is a directory; a single valid
                                                ' file entry clears it.
                                                AllDirPaths = False
                                            End If

                                        ElseIf (.Attr And FileAttributes.Directory) <> 0 Then
                                            ' A directory entry without valid history still sets
                                            ' DirFound but leaves ValidHistory False.
                                            DirFound = True
                                        End If

                                    End With

                                    With cItemRootItem
                                        If .IsArchiveRoot Then

                                            ' On an archive root, a plain entry with a history row
                                            ' and a modification date becomes the base in
                                            ' CacheEntryByRoot, outside EXEC_BACKUP_THIN mode.
                                            ' Every other archive entry copies the current base's
                                            ' FileAction, history row and Orig* fields. Those
                                            ' above version 0 are listed in ArchiveVersions.
                                            If CacheEntry.ArchiveType = ArchInternalTypes.ARCHIVE_UNSPECIFIED AndAlso
                                                    SyncRunMode <> SureSyncEnums.SyncRunModes.EXEC_BACKUP_THIN AndAlso
                                                    CacheEntry.FileHistoryRow IsNot Nothing AndAlso
                                                    CacheEntry.ModificationDate <> DBDateZero Then

                                                CacheEntryByRoot = CacheEntry
                                            Else
                                                'Inherit the file history information from the base of the archive
                                                If CacheEntryByRoot IsNot Nothing Then
                                                    CacheEntry.FileAction = CacheEntryByRoot.FileAction
                                                    CacheEntry.FileHistoryRow = CacheEntryByRoot.FileHistoryRow
                                                    CacheEntry.OrigAttr = CacheEntryByRoot.OrigAttr
                                                    CacheEntry.OrigModDate = CacheEntryByRoot.OrigModDate
                                                    CacheEntry.OrigDirAction = CacheEntryByRoot.OrigDirAction
                                                    CacheEntry.OrigFileAction = CacheEntryByRoot.OrigFileAction
                                                End If

                                                If CacheEntry.ArchVersion > 0 Then
                                                    'Add the item to our list of old versions
                                                    .RootCacheEntry.ArchiveVersions.Add(CacheEntry)
                                                End If
                                            End If
                                        End If

                                        ' RootFileHist is overwritten by each entry in turn, so
                                        ' after the loop it holds the last entry's values; for an
                                        ' archive root that is the newest version. FileHistoryRow
                                        ' keeps the first non-Nothing value instead.
                                        .RootFileHist.AccessDate = CacheEntry.AccessDate
                                        .RootFileHist.ModificationDate = CacheEntry.ModificationDate
                                        .RootFileHist.ArchiveType = CacheEntry.ArchiveType
                                        If (CInt(.RootFileHist.Attr) And 16384) <> 0 Then
                                            'Preserve the attribute value since it will be aggregated into the 
                                            'attributes for the entire relation. 
                                            .RootFileHist.Attr = CType(CacheEntry.Attr Or 16384, FileAttributes)
                                        Else
                                            .RootFileHist.Attr = CacheEntry.Attr
                                        End If
                                        .RootFileHist.CreateDate = CacheEntry.CreateDate
                                        .RootFileHist.EntryCreateTime = CacheEntry.EntryCreateTime
                                        If .RootFileHist.FileHistoryRow Is Nothing Then
                                            .RootFileHist.FileHistoryRow = CacheEntry.FileHistoryRow
                                        End If
                                        .RootFileHist.FileName = CacheEntry.FileName
                                        .RootFileHist.FileSize = CacheEntry.FileSize
                                        .RootFileHist.Flags = CacheEntry.HistFlags
                                        .RootFileHist.OrigAttr = CacheEntry.OrigAttr
                                        .RootFileHist.OrigModDate = CacheEntry.OrigModDate

                                        ' NextRelDate is carried over only for entries without a
                                        ' rule number; entries with a rule zero it.
                                        If CacheEntry.RuleNumber = 0 AndAlso CacheEntry.NextRelDate <> DBDateZero Then
                                            .RootFileHist.NextRelDate = CacheEntry.NextRelDate
                                        Else
                                            .RootFileHist.NextRelDate = DBDateZero
                                        End If

                                        ' When no rule came from the action row, the first entry
                                        ' with a non-zero rule number sets ActnRuleNum, and
                                        ' ActnMethod is taken from ActnRuleItem.
                                        If ActnRuleNum = 0 AndAlso CacheEntry.RuleNumber <> 0 Then
                                            ActnRuleNum = CacheEntry.RuleNumber
                                            ActnMethod = ActnRuleItem.Method
                                        End If

                                        ' ActnFlags ends up as the OR of every entry's flags
                                        ' across all roots.
                                        ActnFlags = ActnFlags Or CacheEntry.ActnFlags

                                        ' In effect the first non-zero ArchVersion seen wins,
                                        ' because a 0 leaves the global free to take the next
                                        ' value.
                                        If ActnArchiveVersion = 0 Then
                                            ActnArchiveVersion = CacheEntry.ArchVersion
                                        End If

                                        'Use ActnArchiveVersion instead of CacheEntry.ArchiveVersion because 
                                        'ArchiveVersion field may be missing for some files in the EXEC_BACKUP_THIN report run mode.
                                        If ActnFileActionsRow IsNot Nothing Then
                                            .RootFileHist.ArchiveSelVer = ActnFileActionsRow.ArchiveVersion

                                            'Must correct file version since the file action row was searched at the file level. 
                                            'In other words, the ArchiveVersion is the correct version for this file, 
                                            'not neccessarily for this cache entry. 
                                            If CacheEntry.ArchiveType = ArchInternalTypes.ARCHIVE_UNSPECIFIED Then
                                                CacheEntry.ArchVersion = ActnArchiveVersion
                                            End If
                                        End If

                                        ' Only in EXEC_BACKUP_THIN mode do the history row's
                                        ' actions fill RootFileHist. Actions that are still zero
                                        ' become NO_ACTION further down.
                                        If CacheEntry.FileHistoryRow IsNot Nothing AndAlso
                                                SyncRunMode = SureSyncEnums.SyncRunModes.EXEC_BACKUP_THIN Then
                                            .RootFileHist.DirAction = CacheEntry.FileHistoryRow.DirAction
                                            .RootFileHist.FileAction = CacheEntry.FileHistoryRow.FileAction
                                            .RootFileHist.OrigFileAction = CacheEntry.FileHistoryRow.OrigFileAction
                                            .RootFileHist.OrigDirAction = CacheEntry.FileHistoryRow.OrigDirAction
                                        End If
                                        .RootFileHist.SecurityDescriptor = CacheEntry.SecurityDescriptor
                                    End With
                                Next

                            Next
                            ' With a rule, SaveHistory needs both the job setting and MultiWayRule;
                            ' with no rule the job setting decides. The action row's SaveHistory
                            ' and RuleNumber are written to the database only when they differ.
                            If ActnRuleItem IsNot Nothing Then
                                ActnSaveHistory = m_JobItem.SavesHistory AndAlso ActnRuleItem.MultiWayRule
                            Else
                                ActnSaveHistory = m_JobItem.SavesHistory
                            End If
                            If CacheEntryName.FileActionsRow IsNot Nothing Then
                                If Globals.ActnSaveHistory Then
                                    If Not CacheEntryName.FileActionsRow.SaveHistory Then
                                        CacheEntryName.FileActionsRow.SaveHistory = True
                                        Using cntxt As SureSyncEntities = cSyncDBAccess.CreateDBContext(IsolationLevel.ReadCommitted)
                                            cSyncDBAccess.ExecuteSqlCommand(cntxt,
                                                                            "Update FileActions Set SaveHistory=@P0 Where RelationId=@P1 and FileId=@P2 ",
                                                                    CacheEntryName.FileActionsRow.SaveHistory,
                                                                    CacheEntryName.FileActionsRow.RelationId,
                                                                    CacheEntryName.FileActionsRow.FileId)
                                        End Using
                                    End If
                                ElseIf CacheEntryName.FileActionsRow.SaveHistory Then
                                    CacheEntryName.FileActionsRow.SaveHistory = False
                                    Using cntxt As SureSyncEntities = cSyncDBAccess.CreateDBContext(IsolationLevel.ReadCommitted)
                                        cSyncDBAccess.ExecuteSqlCommand(cntxt,
                                                                        "Update FileActions Set SaveHistory=@P0 Where RelationId=@P1 and FileId=@P2 ",
                                                                CacheEntryName.FileActionsRow.SaveHistory,
                                                                CacheEntryName.FileActionsRow.RelationId,
                                                                CacheEntryName.FileActionsRow.FileId)
                                    End Using
                                End If
                                ' RuleNumber is written back whenever the gathered ActnRuleNum
                                ' differs. For example, a row stored with rule 0 whose cache entry
                                ' carries rule 2 is updated to 2.
                                If CacheEntryName.FileActionsRow.RuleNumber <> ActnRuleNum Then
                                    CacheEntryName.FileActionsRow.RuleNumber = CShort(ActnRuleNum)
                                    Using cntxt As SureSyncEntities = cSyncDBAccess.CreateDBContext(IsolationLevel.ReadCommitted)
                                        cSyncDBAccess.ExecuteSqlCommand(cntxt,
                                                                        "Update FileActions Set RuleNumber=@P0 Where RelationId=@P1 and FileId=@P2 ",
                                                                ActnRuleNum,
                                                                CacheEntryName.FileActionsRow.RelationId,
                                                                CacheEntryName.FileActionsRow.FileId)
                                    End Using
                                End If
                            End If

                        End If
                    End SyncLock


                    ' Neither ValidHistory nor DirFound is set, e.g. for a name added by
                    ' AddMissingFolders with no per-root entries, or one whose entries are all
                    ' non-folder placeholders. Its history is deleted through DeleteDBHistory, and
                    ' the Do restarts with the next name, resetting the globals.
                    If Not ValidHistory AndAlso Not DirFound Then

                        DeleteDBHistory(True, Force:=True)
                        If cSPI.cSPILog.LogIsActive Then
                            cSPI.cSPILog.InsertMsg("Restarting Processing after history delete.", True)
                        End If

                        Continue Do
                    End If

                    ' Example: root A has a valid folder history entry and root B only a
                    ' placeholder, so AllDirPaths stays True and HISTORY_USED and COLLISION_CHECK
                    ' are added. It also stays True when no root has valid history but a directory
                    ' entry exists.
                    If AllDirPaths Then

                        ActnFlags = ActnFlags Or FileTaskRequest.FileActionsFlags.HISTORY_USED Or FileTaskRequest.FileActionsFlags.COLLISION_CHECK
                    End If

                    ' Mixed result: some entry is a directory but some valid entry is a file, so
                    ' IGNORE_UNC_ROOTS is added.
                    If DirFound AndAlso Not AllDirPaths Then
                        ActnFlags = ActnFlags Or FileTaskRequest.FileActionsFlags.IGNORE_UNC_ROOTS
                    End If

                    ' In EXEC_BACKUP_THIN mode the action row's rule, method and SaveHistory
                    ' override whatever the cache entries supplied. A row with rule 0 but
                    ' RULE_NO_DEST_ACT in the gathered flags is treated as rule 1.
                    If ActnFileActionsRow IsNot Nothing AndAlso
                            Globals.SyncRunMode = SureSyncEnums.SyncRunModes.EXEC_BACKUP_THIN Then

                        'Assume from this point on we are calculating from All Dest Paths.
                        AllDestPaths = False
                        ActnRuleNum = ActnFileActionsRow.RuleNumber
                        ActnMethod = ActnFileActionsRow.Method
                        ActnSaveHistory = ActnFileActionsRow.SaveHistory
                        If ActnRuleNum = 0 AndAlso (ActnFlags And FileTaskRequest.FileActionsFlags.RULE_NO_DEST_ACT) <> 0 Then
                            ActnRuleNum = 1
                            ActnMethod = ActnRuleItem.Method
                        End If

                    End If
                    ' DestinationRootsForFile is shared state rebuilt for each file. Only the
                    ' EXEC_BACKUP_THIN branch below adds roots to it.
                    DestinationRootsForFile.Clear()
                    Dim CurrentRootContainingFile As Guid = Guid.Empty

                    For Each cItemRootItem2 As RootPathItem In Globals.CurJobItem.Roots.RootPathDictionary.Values
                        Dim CacheEntryDestRoot As CacheEntryForRoot = cItemRootItem2.RootCacheEntry

                        ' A root with no cache entry for this name gets a synthesized entry held
                        ' only in the local CacheEntryDestRoot. The root's RootCacheEntry is not
                        ' replaced, so SaveUpdatedFileInfo later skips this root's prime update.
                        If CacheEntryDestRoot.FileCacheEntry Is Nothing Then
                            CacheEntryDestRoot = New CacheEntryForRoot()
                            CacheEntryDestRoot.FileCacheEntry = New FileCacheEntry
                            CacheEntryDestRoot.FileActionsRow = ActnFileActionsRow
                            With CacheEntryDestRoot.FileCacheEntry
                                .FileName = ActnFileName
                                .RuleNumber = CShort(ActnRuleNum)
                                .NextRelDate = DBDateZero
                                .RootPathId = cItemRootItem2.RootPathId
                                If AllDirPaths Then
                                    CacheEntryDestRoot.FileCacheEntry.Attr = FileAttributes.Directory
                                End If
                            End With
                        End If

                        With CacheEntryDestRoot.FileCacheEntry

                            ' Missing rule numbers and names are filled in from the gathered
                            ' globals. For roots with a real entry this changes the cached entry
                            ' itself.
                            If .RuleNumber = 0 Then
                                .RuleNumber = CShort(ActnRuleNum)
                            End If
                            If Len(.FileName) = 0 Then
                                .FileName = ActnFileName
                            End If
                        End With

                        With cItemRootItem2.RootFileHist
                            ' When every path is a directory, each root's RootFileHist and entry
                            ' get the Directory bit, even on roots that had no entry.
                            If AllDirPaths Then
                                .Attr = .Attr Or FileAttributes.Directory
                                CacheEntryDestRoot.FileCacheEntry.Attr = .Attr
                            End If

                            If Len(.FileName) = 0 Then
                                .FileName = ActnFileName
                            End If

                            'Update the history to include the correct information on the history file
                            If .DirAction = 0 Then
                                .DirAction = SureSyncEnums.SyncActions.NO_ACTION
                            End If

                            If .FileAction = 0 Then
                                .FileAction = SureSyncEnums.SyncActions.NO_ACTION
                            End If

                            If cItemRootItem2.IsArchiveRoot Then
                                If CacheEntryByRoot IsNot Nothing Then
                                    .FileHistoryRow = CacheEntryByRoot.FileHistoryRow
                                End If

                                If ActnRuleNum <> 0 AndAlso .CreateDate <> DBDateZero Then
                                    ' Do not create archive folder record or modify time stamp on 
                                    'folders that do not need to be archived.  
                                    'This will prevent new archive folder records that are never going to created on the archive device. 
                                    Select Case ActnMethod
                                        Case SureSyncEnums.RuleMethods.ARCHIVE_THICK, SureSyncEnums.RuleMethods.ARCHIVE_B2M, SureSyncEnums.RuleMethods.ARCHIVE_REVERSE_D2B
                                            .ArchiveType = ArchInternalTypes.ARCHIVE_FILE   'Tells TraverseFiles logic to look for a file with the new version. 
                                            .ArchiveSelVer = ActnArchiveVersion

                                            'Don't set the modified time stamp if it is already set in cache. 
                                            If .ModificationDate = DBDateZero Then
                                                ' ARCHIVE_SKIP_FOLDER is set only when no
                                                ' modification date was cached. The step at the end
                                                ' of this root's pass zeroes ModificationDate again
                                                ' for that type, so the time set here lasts only
                                                ' until then, unless the type is changed in between.
                                                .ArchiveType = ArchInternalTypes.ARCHIVE_SKIP_FOLDER
                                                .ModificationDate = DateTime.UtcNow
                                            End If
                                    End Select

                                End If
                            End If

                            If SyncRunMode = SureSyncEnums.SyncRunModes.EXEC_BACKUP_THIN Then
                                ' If there are no successful destinations then differentiate between 
                                'what to do if the directory only exists in history versus what to do when the file only 
                                'exists in history. 
                                If DirFound Then
                                    CurrentRootContainingFile = cItemRootItem2.RootPathId

                                    Select Case .DirAction
                                        Case SureSyncEnums.SyncActions.COPY_TO_DEST,
                                        SureSyncEnums.SyncActions.MOVE_TO_DEST,
                                        SureSyncEnums.SyncActions.DATE_SIZE_TO_DEST,
                                        SureSyncEnums.SyncActions.DATE_TO_DEST,
                                        SureSyncEnums.SyncActions.DELETE_FROM_DEST
                                            DestinationRootsForFile.Add(cItemRootItem2)
                                        Case SureSyncEnums.SyncActions.DELETE_FROM_SOURCE,
                                        SureSyncEnums.SyncActions.MOVE_TO_SOURCE,
                                        SureSyncEnums.SyncActions.UNDEFINED

                                    End Select

                                Else
                                    Select Case .FileAction
                                        Case SureSyncEnums.SyncActions.COPY_TO_DEST,
                                        SureSyncEnums.SyncActions.MOVE_TO_DEST,
                                        SureSyncEnums.SyncActions.DATE_SIZE_TO_DEST,
                                        SureSyncEnums.SyncActions.DATE_TO_DEST,
                                        SureSyncEnums.SyncActions.DELETE_FROM_DEST
                                            CurrentRootContainingFile = cItemRootItem2.RootPathId
                                            DestinationRootsForFile.Add(cItemRootItem2)
                                        Case SureSyncEnums.SyncActions.DELETE_FROM_SOURCE,
                                        SureSyncEnums.SyncActions.MOVE_TO_SOURCE,
                                        SureSyncEnums.SyncActions.UNDEFINED
                                    End Select
                                End If
                            End If  'If  SyncRunMode.EXEC_BACKUP_THIN 

                            'Save time for last rule processing to archive root so they can be combined
                            .Flags = CacheEntryDestRoot.FileCacheEntry.HistFlags
                        End With

                        With cItemRootItem2
                            If .IsArchiveRoot Then

                                ' ArchiveBuildAVInfo runs first, and ArchiveSelVerIdx is read
                                ' right after it. A negative index leads to the branch that may
                                ' create a first archive version for a folder.
                                .ArchiveBuildAVInfo()
                                If .ArchiveSelVerIdx < 0 Then
                                    'These archive roots should always have at least a "0" archive version.  
                                    ' Restoring files from the history view may result in an error.  Restoring from the browse view works. 
                                    'Added logic here to put in a "0" based archive record when the ArchiveSelVer is not right.  This
                                    'was failing on the restore of directories with #5 archive option.  
                                    If (ActnMethod = SureSyncEnums.RuleMethods.ARCHIVE_THICK OrElse
                                            ActnMethod = SureSyncEnums.RuleMethods.ARCHIVE_B2M OrElse
                                            ActnMethod = SureSyncEnums.RuleMethods.ARCHIVE_REVERSE_D2B) AndAlso
                                            cItemRootItem2.ArchiveVersionInfo.VersionCount = 0 AndAlso DirFound Then

                                        Dim fileName As String
                                        Dim fileRequest As SPIFileRequest2
                                        Dim CmdRequest As FileTaskRequest
                                        ' The new folder is version 1 at the root path plus the
                                        ' job's SubDir plus the name ArchiveBuildName returns for
                                        ' version 1 and ARCHIVE_FOLDER. It gets OrigAttr and the
                                        ' create date of the cached entry.
                                        fileName = String.Concat(cItemRootItem2.Path, m_JobItem.SubDir, Globals.ArchiveBuildName(CacheEntryDestRoot.FileCacheEntry.FileName, 1,
                                            ArchInternalTypes.ARCHIVE_FOLDER))
                                        fileRequest = New SPIFileRequest2
                                        fileRequest.NewAttributes = CacheEntryDestRoot.FileCacheEntry.OrigAttr
                                        fileRequest.NewCreateDate = CacheEntryDestRoot.FileCacheEntry.CreateDate
                                        CmdRequest = New FileTaskRequest(1)
                                        CmdRequest.RequestId = Guid.NewGuid
                                        CmdRequest.FileAction = FileTaskRequest.ActionRequests.CREATE_ARCH_FOLDER
                                        CmdRequest.ComServiceAccessName = cItemRootItem2.ComService.AccessName
                                        CmdRequest.ComServerName = cItemRootItem2.ComService.ComServerName
                                        CmdRequest.JobDisplayId = Globals.ServiceSet.JobDisplayId
                                        CmdRequest.IsFolder = False
                                        ' The action path carries the root's connection details:
                                        ' com service and server names, agent registration values,
                                        ' FTP settings, path credentials and required privileges.
                                        With CmdRequest.ActionPaths(0)
                                            .ActionResult = CType(1, ActionPath.ActionResults)
                                            .ComServiceAccessName = CmdRequest.ComServiceAccessName
                                            .ComServerName = CmdRequest.ComServerName
                                            .SuperOpenParams = fileRequest
                                            .FileName = fileName
                                            If cItemRootItem2.UseChangeJournal Then
                                                .Flags = .Flags Or ActionPath.ActionPathFlags.USE_CHANGE_JOURNAL
                                            End If
                                            If (cItemRootItem2.Flags And 262144) <> 0 Then
                                                .Flags = .Flags Or ActionPath.ActionPathFlags.SKIP_ROOT_FILE_BACKUP
                                            End If
                                            .IsFTP = cItemRootItem2.IsFtp
                                            .FtpProperties = cItemRootItem2.FTPInfo
                                            .RequiredPrivileges = cItemRootItem2.Server.PrivilegesNeeded
                                            .ServerName = cItemRootItem2.Server.ServerName
                                            .AgentReg1 = cItemRootItem2.AgentServer.AgentReg1S
                                            .AgentReg2 = cItemRootItem2.AgentServer.AgentReg2S
                                            .PathUserId = cItemRootItem2.PathUserId
                                            .PathPassword = cItemRootItem2.PathPassword
                                        End With
                                        ' The request is replaced by the one the com service
                                        ' returns. An ex or exData on that result marks the action
                                        ' FAILED.
                                        CmdRequest = cItemRootItem2.ComService.FileIOFileTaskRequest(CmdRequest, True)
                                        If CmdRequest.ex IsNot Nothing Then
                                            CmdRequest.ActionPaths(0).ActionResult = ActionPath.ActionResults.FAILED
                                            CmdRequest.ActionPaths(0).ResultExData = New SPIExceptionData(CmdRequest.ex)
                                        ElseIf CmdRequest.exData IsNot Nothing Then
                                            CmdRequest.ActionPaths(0).ActionResult = ActionPath.ActionResults.FAILED
                                            CmdRequest.ActionPaths(0).ResultExData = CmdRequest.exData
                                        End If

                                        ' Any result other than SUCCESS logs a warning, aborts the
                                        ' relation and cancels the job. Exit Try skips the rtn =
                                        ' True line, so NextFile returns False.
                                        If CmdRequest.ActionPaths(0).ActionResult <> ActionPath.ActionResults.SUCCESS Then
                                            cSPI.SPI_ErrAttach(Exception:=CmdRequest.ActionPaths(0).ResultExData.CreateSPIException(cSPI))
                                            Globals.cSyncCommon.LogEvent(EventSeverity.EVT_Warning,
                                                                     EventCategory.CAT_App_Logic, SPI_Msg(4451),
                                                                     LocalPath:=fileName,
                                                                     RelationId:=m_JobItem.RelationId, RootPathId:=cItemRootItem2.RootPathId,
                                                                     SyncFolderId:=FolderId, ExtDetailText:="[" & cItemRootItem2.ComService.DisplayName & "]" & fileName,
                                                                     AlertFilters:=AlertFilter_FilterTypes.EVENTVIEWER)
                                            Globals.JobSet.RelationAborted = True
                                            Globals.cSyncWatch.CancelJob()
                                            Exit Try
                                        End If

                                        'Create cache entry for folder. 
                                        Dim fileInfo As SPIFindDataMember
                                        fileInfo = Nothing
                                        ' A non-zero error number from GetFindData is handled the
                                        ' same way as a failed create.
                                        Dim errNum As Integer = cItemRootItem2.GetFindData(fileName, fileInfo)
                                        If errNum Then
                                            cSPI.SPI_ErrAttach(0, "", False, errNum)
                                            Globals.cSyncCommon.LogEvent(EventSeverity.EVT_Warning,
                                                                     EventCategory.CAT_App_Logic, "Error in GetFindData for new Archive record. ",
                                                                     LocalPath:=fileName,
                                                                     RelationId:=m_JobItem.RelationId, RootPathId:=cItemRootItem2.RootPathId,
                                                                     SyncFolderId:=FolderId, ExtDetailText:="[" & cItemRootItem2.ComService.DisplayName & "]" & fileName,
                                                                     AlertFilters:=AlertFilter_FilterTypes.EVENTVIEWER)
                                            Globals.JobSet.RelationAborted = True
                                            Globals.cSyncWatch.CancelJob()
                                            Exit Try
                                        End If
                                        ' The new folder is cached as version 1 with type
                                        ' ARCHIVE_FOLDER and the attributes, dates and security
                                        ' from the find data. The name was removed from m_FileList
                                        ' when it was popped, so AddListItem creates a new name
                                        ' group for it.
                                        Dim cacheEntry As New FileCacheEntry
                                        With cacheEntry
                                            .AccessDate = fileInfo.Accessed
                                            .ActnFlags = 0
                                            .ModificationDate = fileInfo.Modified
                                            .ArchiveType = ArchInternalTypes.ARCHIVE_FOLDER
                                            .ArchVersion = 1
                                            .Attr = fileInfo.dwFileAttributes
                                            .CreateDate = fileInfo.Created
                                            .FileName = CacheEntryDestRoot.FileCacheEntry.FileName
                                            .FileSize = 0
                                            .HistFlags = 0
                                            .RootPathId = cItemRootItem2.RootPathId
                                            .OrigAttr = 0
                                            .OrigModDate = DBDateZero
                                            .RuleNumber = CShort(ActnRuleNum)
                                            .NextRelDate = DBDateZero
                                            .SecurityDescriptor = Nothing
                                            ' The security descriptor is built as a container
                                            ' descriptor when the found item has the Directory
                                            ' attribute.
                                            If fileInfo.Security IsNot Nothing Then
                                                .SecurityDescriptor = New System.Security.AccessControl.CommonSecurityDescriptor(
                                                ((fileInfo.dwFileAttributes And FileAttributes.Directory) <> 0),
                                                False,
                                                fileInfo.Security, 0)
                                            End If

                                            AddListItem(cacheEntry, ActnFileActionsRow)
                                        End With

                                        ' Continue While pops the first key of m_FileList again
                                        ' and rebuilds every root's state from it. The Actn*
                                        ' globals are not reset on this path.
                                        Continue While
                                    End If

                                    If Not DirFound AndAlso (cItemRootItem2.ArchiveSelAttr And FileAttributes.Directory) <> 0 Then
                                        ' If the archive version does not exist for the archive folder then it
                                        'might have been a file in a previous version. If the archive selected version is a folder then 
                                        'we want to force the removal of any files in the folder. 
                                        DirFound = True
                                    End If
                                    'Archive Selected Version and Selected Attributes will tell
                                    'Note: attributes could indicate a file or folder
                                    .RootFileHist.ArchiveSelVer = cItemRootItem2.ArchiveSelVersionNum
                                    'C491.09: Exit traversefiles module when archive is expected, but not available
                                    If ActnMethod <> SureSyncEnums.RuleMethods.ARCHIVE_THICK AndAlso
                                            ActnMethod <> SureSyncEnums.RuleMethods.ARCHIVE_B2M AndAlso
                                            ActnMethod <> SureSyncEnums.RuleMethods.ARCHIVE_REVERSE_D2B OrElse
                                            DirFound OrElse
                                            cItemRootItem2.ArchiveFileVerIdx >= 0 Then
                                        'Continue processing if valid archive version 
                                        'or it is defined as a directory
                                    Else
                                        cSPI.cSPILog.InsertMsg("Skipping archive file restore since no restore index was set.", True)
                                        Continue Do
                                    End If
                                Else
                                    ' A selected version exists, and its entry supplies the dates,
                                    ' attributes, size, name, version and archive type for
                                    ' RootFileHist. Its flags are ORed into ActnFlags and
                                    ' RootFileHist.Flags.
                                    cItemRootItem2.ArchiveCacheIdx = cItemRootItem2.ArchiveSelVerIdx
                                    Dim cCurCacheEntry As FileCacheEntry = Me.ArchiveVersionInfo(cItemRootItem2, cItemRootItem2.ArchiveCacheIdx)
                                    ActnArchiveVersion = cCurCacheEntry.ArchVersion

                                    .RootFileHist.ModificationDate = cCurCacheEntry.ModificationDate
                                    .RootFileHist.CreateDate = cCurCacheEntry.CreateDate
                                    .RootFileHist.AccessDate = cCurCacheEntry.AccessDate
                                    If (CInt(.RootFileHist.Attr) And 16384) <> 0 Then
                                        'Preserve the attribute value since it will be aggregated into the 
                                        'attributes for the entire relation. 
                                        .RootFileHist.Attr = CType(cCurCacheEntry.Attr Or 16384, FileAttributes)
                                    Else
                                        .RootFileHist.Attr = cCurCacheEntry.Attr
                                    End If
                                    .RootFileHist.OrigAttr = cCurCacheEntry.OrigAttr
                                    .RootFileHist.OrigModDate = cCurCacheEntry.OrigModDate

                                    ActnFlags = ActnFlags Or cCurCacheEntry.ActnFlags

                                    .RootFileHist.Flags = .RootFileHist.Flags Or cCurCacheEntry.HistFlags

                                    .RootFileHist.ArchiveSelVer = cCurCacheEntry.ArchVersion
                                    .RootFileHist.ArchiveType = cCurCacheEntry.ArchiveType

                                    .RootFileHist.FileName = cCurCacheEntry.FileName
                                    .RootFileHist.FileSize = cCurCacheEntry.FileSize

                                    ' A selected version whose rule number is higher than any
                                    ' gathered so far takes over ActnRuleNum and ActnMethod.
                                    If cCurCacheEntry.RuleNumber > ActnRuleNum Then
                                        ActnRuleNum = cCurCacheEntry.RuleNumber
                                        ActnMethod = ActnRuleItem.Method
                                    End If

                                    ActnFlags = ActnFlags Or cCurCacheEntry.ActnFlags

                                    If cItemRootItem2.ArchiveFileVerIdx >= 0 Then
                                        .RootFileHist.FileSize = cCurCacheEntry.FileSize
                                    End If
                                End If
                            End If
                        End With

                        ' SKIP_FOLDER and SKIPDATA_FOLDER results always leave this pass with
                        ' ModificationDate set to DBDateZero.
                        With cItemRootItem2.RootFileHist
                            Select Case .ArchiveType
                                Case ArchInternalTypes.ARCHIVE_SKIP_FOLDER, ArchInternalTypes.SKIPDATA_FOLDER
                                    .ModificationDate = DBDateZero
                            End Select
                        End With
                    Next
                    ' Reached after all roots are done. Both loops run once per returned file
                    ' unless one of the Continue paths above fires.
                    Exit Do
                End While
            Loop
            ' Outside EXEC_BACKUP_THIN mode, method and SaveHistory are recomputed from the final
            ' rule. With no rule at all, both are cleared in every mode, e.g. ActnRuleNum 0 gives
            ' ActnMethod 0 and ActnSaveHistory False.
            If ActnRuleNum > 0 Then
                If Globals.SyncRunMode <> SureSyncEnums.SyncRunModes.EXEC_BACKUP_THIN Then
                    ActnMethod = ActnRuleItem.Method
                    ActnSaveHistory = m_JobItem.SavesHistory AndAlso ActnRuleItem.MultiWayRule
                End If
            Else
                ActnMethod = 0
                ActnSaveHistory = False
            End If
            If cSPI.cSPILog.LogIsActive Then
                cSPI.cSPILog.InsertMsg(String.Format("Returning next file={0}, DirFound={1}, AddDirPaths={2}, FolderId={3:n0}, ActnFlags={4}",
                                       ActnFileName, DirFound, AllDirPaths, FolderId, ActnFlags.ToString()), True)
                ' Runs only when logging is active and DirFound is set. Besides logging, it copies
                ' a root's cached FileHistoryRow into an empty RootFileHist.FileHistoryRow, so
                ' that copy happens only while the log is on.
                If DirFound Then
                    For Each rootItem As RootPathItem In Globals.CurJobItem.Roots.RootPathDictionary.Values
                        Dim CacheEntryYes As String
                        Dim FileActionYes As String
                        Dim HistoryYes As String
                        Dim DebugFileId As String
                        Dim cCurCacheEntry = rootItem.RootCacheEntry.FileCacheEntry
                        If cCurCacheEntry Is Nothing Then
                            CacheEntryYes = "(Nothing)"
                            FileActionYes = "(Nothing)"
                            HistoryYes = "(Nothing)"
                            DebugFileId = ""
                        Else
                            CacheEntryYes = "Present"
                            If rootItem.RootCacheEntry.FileActionsRow Is Nothing Then
                                FileActionYes = "(Nothing)"
                                DebugFileId = ""
                            Else
                                FileActionYes = "Present"
                                DebugFileId = rootItem.RootCacheEntry.FileActionsRow.FileId
                            End If
                            If cCurCacheEntry.FileHistoryRow Is Nothing Then
                                HistoryYes = "(Nothing)"
                            Else
                                HistoryYes = "Present"
                                DebugFileId &= "(" & cCurCacheEntry.FileHistoryRow.FileId & ")"
                                If rootItem.RootFileHist.FileHistoryRow Is Nothing Then
                                    rootItem.RootFileHist.FileHistoryRow = cCurCacheEntry.FileHistoryRow
                                    HistoryYes &= "-Forced into RootFileHist"
                                End If
                            End If
                        End If

                        cSPI.cSPILog.InsertMsg(String.Format("Root={0}, CacheEntryByRoot={1}, FileActionsRow={2}, FileHistoryRow={3}, FileId={4:n0}, RootPathId={5}",
                                               rootItem.DisplayName, CacheEntryYes, FileActionYes, HistoryYes, DebugFileId, rootItem.RootPathId), True)
                    Next
                End If
            End If

            rtn = True
        Catch ex As Exception
            ' On failure this turns on DebugMode, aborts the relation, cancels the job and dumps
            ' the remaining names; NextFile then returns False.
            cSPI.DebugMode = True
            AssertDebugNotify(ex)
            Globals.JobSet.RelationAborted = True
            Globals.cSyncWatch.CancelJob()
            cSPI.cSPILog.InsertMsg(String.Format("CurJobItem Is m_Relation={0}",
                                   Globals.CurJobItem Is m_JobItem), True)
            cSPI.cSPILog.InsertMsg(String.Format("CurJobItem.Roots Is Nothing={0}",
                                   Globals.CurJobItem.Roots Is Nothing), True)
            If ListToProcess IsNot Nothing Then
                cSPI.cSPILog.InsertMsg(String.Format("ListToProcess.count={0}", ListToProcess.Count), True)
                For Each li In ListToProcess.Values
                    cSPI.cSPILog.InsertMsg(li.ToString(), True)
                Next
            End If
        Finally
            ' Runs on every exit, so the progress count reflects the pop, or the empty list, even
            ' after a failure.
            UpdateNodeCount()

            LastAccess = DateTime.UtcNow
            cSPI.SPIExit(EnterId)
        End Try
        Return rtn
    End Function

    ''' <summary>
    ''' Shared query for the one history row matching relation, file and root, read untracked. It
    ''' returns Nothing when no row matches and the first row if several do.
    ''' </summary>
    Friend Shared Function GetHistoryRow(RelationId As Integer, FileId As Long, RootPathId As Guid) As FileHistory
        Using cntxt As SureSyncEntities = cSyncDBAccess.CreateDBContext(IsolationLevel.ReadCommitted)
            GetHistoryRow = EntityHelper.ExecuteLinqQuery(Of FileHistory)(Function()
                                                                              Dim dbFileHistories = cntxt.FileHistories.AsNoTracking

                                                                              Return (From r In dbFileHistories
                                                                                      Where (r.RelationId = RelationId AndAlso
                                                                                      r.FileId = FileId AndAlso
                                                                                      r.RootPathId = RootPathId
                                                                                      )
                                                                                      Select r).FirstOrDefault()
                                                                          End Function, "GetHistoryRow")

        End Using
    End Function


    ''' <summary>Handles all the common logic needed for updating the file record 
    ''' information in the database, file history, security description, etc. 
    ''' </summary>
    ''' <param name="EventIdxTriggerRoot">The current data member being used for updating other database settings. </param>
    Public Sub SaveUpdatedFileInfo(EventIdxTriggerRoot As Integer)

        Dim EnterId As Integer
        Const ModMethName As String = ".SaveUpdatedFileInfo for "

        Try
            EnterId = cSPI.SPIEnter(ModuleName & ModMethName & Globals.ActnFileName)


            ' For each root, the values left in RootFileHist and the Actn* globals are copied back
            ' into the cached entries: first every archive version listed in ArchiveVersions, then
            ' the root's prime FileCacheEntry. A root whose RootCacheEntry has no prime entry,
            ' such as one that got only a synthesized entry in NextFile, has nothing updated for
            ' its prime entry.
            For Each rootItem As RootPathItem In m_JobItem.Roots.RootPathDictionary.Values
                Dim CacheEntryByRootPath As CacheEntryForRoot
                CacheEntryByRootPath = rootItem.RootCacheEntry

                Dim fileEntry As FileCacheEntry
                fileEntry = CacheEntryByRootPath.FileCacheEntry

                If rootItem.IsArchiveRoot AndAlso
                        CacheEntryByRootPath IsNot Nothing AndAlso
                        CacheEntryByRootPath.ArchiveVersions.Count > 0 Then
                    For Each cacheEnd As FileCacheEntry In
                        CacheEntryByRootPath.ArchiveVersions
                        With cacheEnd
                            ' Archive versions take their flags, history row, name, Orig* values
                            ' and rule from RootFileHist and the globals, but keep their own
                            ' dates, size and version number.
                            .ActnFlags = Globals.ActnFlags
                            .FileHistoryRow = rootItem.RootFileHist.FileHistoryRow
                            .FileName = rootItem.RootFileHist.FileName
                            ' An empty name falls back to ActnFileName.
                            If Len(.FileName) = 0 Then
                                .FileName = Globals.ActnFileName
                            End If
                            .HistFlags = rootItem.RootFileHist.Flags
                            .OrigAttr = rootItem.RootFileHist.OrigAttr
                            .OrigModDate = rootItem.RootFileHist.OrigModDate
                            .OrigDirAction = rootItem.RootFileHist.OrigDirAction
                            .OrigFileAction = rootItem.RootFileHist.OrigFileAction
                            .RuleNumber = CShort(Globals.ActnRuleNum)

                            If cSPI.cSPILog.LogIsActive Then
                                cSPI.cSPILog.InsertMsg(String.Format("ArchiveVersions ArchVersion={0:n0}, FolderId={1:n0}, FileId={2:n0}, RootPathId={3}, ActnFlags={4}",
                                                       .ArchVersion, FolderId,
                                                       If(CacheEntryByRootPath.FileActionsRow Is Nothing, 0L, CacheEntryByRootPath.FileActionsRow.FileId),
                                                       rootItem.RootPathId, .ActnFlags.ToString()), True)
                            End If
                        End With
                    Next
                End If

                If fileEntry IsNot Nothing Then
                    'Set the update flags on the prime record directly. 
                    With fileEntry
                        .ActnFlags = Globals.ActnFlags
                        .Attr = rootItem.RootFileHist.Attr
                        .DirAction = rootItem.RootFileHist.DirAction
                        .FileAction = rootItem.RootFileHist.FileAction
                        .FileHistoryRow = rootItem.RootFileHist.FileHistoryRow
                        .FileName = rootItem.RootFileHist.FileName
                        If Len(.FileName) = 0 Then
                            .FileName = Globals.ActnFileName
                        End If
                        .FileSize = rootItem.RootFileHist.FileSize
                        .HistFlags = rootItem.RootFileHist.Flags
                        .RootPathId = rootItem.RootPathId
                        .OrigAttr = rootItem.RootFileHist.OrigAttr
                        .OrigModDate = rootItem.RootFileHist.OrigModDate
                        .OrigDirAction = rootItem.RootFileHist.OrigDirAction
                        .OrigFileAction = rootItem.RootFileHist.OrigFileAction
                        .RuleNumber = CShort(Globals.ActnRuleNum)

                        ' Dates, archive type and version are copied only into entries of type
                        ' ARCHIVE_UNSPECIFIED; archive-typed entries keep their own values.
                        If .ArchiveType = ArchInternalTypes.ARCHIVE_UNSPECIFIED Then
                            .AccessDate = rootItem.RootFileHist.AccessDate
                            .ModificationDate = rootItem.RootFileHist.ModificationDate
                            .ArchiveType = rootItem.RootFileHist.ArchiveType
                            .ArchVersion = Globals.ActnArchiveVersion
                            .CreateDate = rootItem.RootFileHist.CreateDate
                        End If

                        If cSPI.cSPILog.LogIsActive Then
                            Dim FileActionYes As String
                            Dim HistoryYes As String
                            Dim DebugFileId As String
                            If CacheEntryByRootPath.FileActionsRow Is Nothing Then
                                FileActionYes = "(Nothing)"
                                DebugFileId = ""
                            Else
                                FileActionYes = "Present"
                                DebugFileId = String.Format("{0:n0}", CacheEntryByRootPath.FileActionsRow.FileId)
                            End If
                            If .FileHistoryRow Is Nothing Then
                                HistoryYes = "(Nothing)"
                            Else
                                HistoryYes = "Present"
                                DebugFileId &= String.Format("({0:n0})", .FileHistoryRow.FileId)
                            End If
                            cSPI.cSPILog.InsertMsg(String.Format("FolderId={0:n0}, RootPathId={1}, FileActionsRow={2}, FileHistoryRow={3}" & Environment.NewLine &
                                                   "    FileId={4:n0}, ActnFlags={5}, Root={6}",
                                                   FolderId, rootItem.RootPathId, FileActionYes, HistoryYes,
                                                   DebugFileId, .ActnFlags.ToString(), rootItem.DisplayName), True)
                        End If

                        ' Consistency check: if the root's action row and the entry's history row
                        ' name different FileIds, InvalidOperationException is thrown. The Catch
                        ' notifies and cancels the job with EXEC_ROOTPATH.
                        If CacheEntryByRootPath.FileActionsRow IsNot Nothing AndAlso
                            .FileHistoryRow IsNot Nothing Then
                            If CacheEntryByRootPath.FileActionsRow.FileId <> .FileHistoryRow.FileId Then
                                Throw New InvalidOperationException(SPI_Msg(3906))
                            End If
                        End If
                    End With
                End If
            Next
        Catch ex As Exception
            AssertDebugNotify(ex, "", "", "", True, MsgBoxStyle.OkOnly)
            Globals.cSyncWatch.CancelJob(SureSyncEnums.SyncStsTypes.EXEC_ROOTPATH)
        Finally
            cSPI.SPIExit(EnterId)
        End Try

    End Sub
    ''' <summary>
    ''' Bounds-checked access to a root's cached archive versions. A Nothing list, or an index below
    ''' 0 or at or beyond Count, gives Nothing. Only a hit refreshes LastAccess. For example, with 3
    ''' versions, indexes 0 to 2 return entries and 3 returns Nothing.
    ''' </summary>
    Friend ReadOnly Property ArchiveVersionInfo(RootItem As RootPathItem,
                                                 ArchiveIndex As Integer) As FileCacheEntry
        Get
            If RootItem.RootCacheEntry.ArchiveVersions Is Nothing Then
                Return Nothing
            ElseIf ArchiveIndex < 0 OrElse ArchiveIndex >= RootItem.RootCacheEntry.ArchiveVersions.Count Then
                Return Nothing
            Else
                LastAccess = DateTime.UtcNow
                Return RootItem.RootCacheEntry.ArchiveVersions(ArchiveIndex)
            End If
        End Get
    End Property
    Public Function NumArchiveVersions(RootItem As RootPathItem) As Integer
        'This interface returns the number of archive versions available in cache for the
        'current file

        If RootItem.RootCacheEntry.ArchiveVersions Is Nothing Then
            Return 0
        Else
            Return RootItem.RootCacheEntry.ArchiveVersions.Count
        End If

    End Function
    ''' <summary>
    ''' Applies a folder rename or move to this node and to the database, under g_LockFileTables. A
    ''' case-only rename under the same parent just rewrites FileName and FileNameKey and clears
    ''' cached paths. Any other change, including a different name under the same parent, gets a
    ''' FileActions row under the new parent, moves this folder's child rows onto it, disposes this
    ''' node's sub-nodes and detaches this node from the old parent. Exit Sub inside the Try still
    ''' releases the mutex in Finally.
    ''' </summary>
    Public Sub RenameNode(NewName As String, NewParentNode As NodeItem)

        Dim EnterId As Integer
        Const ModMethName As String = ".RenameNode"
        Dim NodeNameUpperCase As String
        Dim NewNodeNameUpperCase As String
        Dim CurNodeFolderName As String

        Try
            EnterId = cSPI.SPIEnter(ModuleName & ModMethName)
            g_LockFileTables.WaitOne()


            NodeNameUpperCase = FolderName.ToUpperInvariant
            NewNodeNameUpperCase = NewName.ToUpperInvariant
            CurNodeFolderName = FullSubFolder

            If m_ParentNodeItem Is NewParentNode Then
                If FolderName = NewName Then
                    Exit Sub
                End If
                ' The upper-case keys are equal but the spellings differ, e.g. docs becoming Docs.
                ' Only the row's name and key change, and FullSubFolder is rebuilt for this node
                ' and all its descendants.
                If NewNodeNameUpperCase = NodeNameUpperCase Then
                    'Just change the name, this is a case sensitive change.
                    'No need to change the ParentFileId parmeter since the name didn't really change. 
                    NodeFileActionsRow.FileName = NewName
                    NodeFileActionsRow.FileNameKey = NewName.ToUpperInvariant
                    Using cntxt As SureSyncEntities = cSyncDBAccess.CreateDBContext(IsolationLevel.ReadCommitted)
                        cSyncDBAccess.ExecuteSqlCommand(cntxt, "Update FileActions Set FileName=@P0, FileNameKey=@P1 Where RelationId=@P2 and FileId=@P3 ",
                                                        NodeFileActionsRow.FileName,
                                                        NodeFileActionsRow.FileNameKey,
                                                        NodeFileActionsRow.RelationId,
                                                        NodeFileActionsRow.FileId)
                    End Using
                    FullSubFolder = ""
                    ClearPathForSubnodes()
                    Exit Sub
                End If
            End If

            'The two nodes are in different parent nodes. This 
            'operation can only be done on one node for a relation at a time.
            'This could result in memory access problems because other threads
            'are still accessing the old node while it is being re-initialized.
            'd893 Use the same action row, but create a new folder for the new node.
            Dim OldParentNodeItem As NodeItem = m_ParentNodeItem
            ' The target row is looked up with tracking, by parent and upper-case name, so the
            ' Flags and SaveHistory copied onto a found row are saved by SaveChanges.
            Using cntxt As SureSyncEntities = cSyncDBAccess.CreateDBContext(IsolationLevel.ReadCommitted)
                Dim NewFolderRow As FileAction
                Dim NewSubFolderNode As NodeItem
                NewFolderRow = EntityHelper.ExecuteLinqQuery(Of FileAction)(Function()
                                                                                Dim dbFileActions = cntxt.FileActions
                                                                                Return (From r In dbFileActions
                                                                                        Where (r.RelationId = m_JobItem.RelationId AndAlso
                                                                                              r.ParentFileId = NewParentNode.FolderId AndAlso
                                                                                              r.FileNameKey = NewNodeNameUpperCase)
                                                                                        Select r).FirstOrDefault()
                                                                            End Function, "NewFolderRow")


                If NewFolderRow Is Nothing Then
                    NewFolderRow = New FileAction
                    With NewFolderRow
                        'Assume that FolderExists 
                        .ArchiveVersion = 0
                        ' A new row gets a fresh FileId from GetNewFileId and starts with
                        ' ArchiveVersion 0, Method 0 and no thin dates.
                        .FileId = Globals.GetNewFileId()
                        .FileName = NewName
                        .FileNameKey = NewNodeNameUpperCase
                        .IsFolder = True
                        .Method = 0
                        .NextArchiveThin = Nothing
                        .NextBackupThin = Nothing
                        .ParentFileId = NewParentNode.FolderId
                        .RelationId = NodeFileActionsRow.RelationId
                    End With
                    If cSPI.cSPILog.LogIsActive Then
                        cSPI.cSPILog.InsertMsg("Adding: " & NewFolderRow.ToString, True)
                    End If
                    cntxt.FileActions.Add(NewFolderRow)
                Else
                    If cSPI.cSPILog.LogIsActive Then
                        cSPI.cSPILog.InsertMsg("Found: " & NewFolderRow.ToString, True)
                    End If
                End If
                'Copy critical data from the original row
                'Files should be marked as good rather than an error. 
                NewFolderRow.Flags = NodeFileActionsRow.Flags
                NewFolderRow.SaveHistory = NodeFileActionsRow.SaveHistory
                'Update the history folder location to the new location. 
                Globals.cSyncDBAccess.SaveChanges(cntxt)

                ' AddSubfolderFromName registers the new child under the new parent. With
                ' AllowCaseCorrection True, an existing child of that name takes this spelling.
                NewSubFolderNode = NewParentNode.AddSubfolderFromName(NewName, True)

                Try
                    ' A single statement moves every row whose parent is this folder to the new
                    ' folder. If it throws, the fallback reparents row by row and leaves behind
                    ' any row whose FileNameKey already exists under the new folder, logging it as
                    ' a duplicate.
                    cSyncDBAccess.ExecuteSqlCommand(cntxt, "Update FileActions Set ParentFileId=@P0 Where RelationId=@P1 and ParentFileId=@P2 ",
                                                        NewSubFolderNode.FolderId, NodeFileActionsRow.RelationId, FolderId)

                Catch ex As Exception
                    SPI_AssertErrAttach(ex)
                    Dim extRows As List(Of FileAction) = EntityHelper.ExecuteLinqQuery(Of List(Of FileAction))(Function()
                                                                                                                   Dim dbFileActions = cntxt.FileActions.AsNoTracking
                                                                                                                   Return (From r In dbFileActions
                                                                                                                           Where (r.RelationId = m_JobItem.RelationId AndAlso
                                                                                                                                 r.ParentFileId = NewSubFolderNode.FolderId)
                                                                                                                           Select r).ToList()
                                                                                                               End Function, "ExistingFileActions")

                    ' Names already under the new folder are collected in a HashSet so each
                    ' duplicate check is a single lookup.
                    Dim ExtKeyArray As New HashSet(Of String)
                    For Each q In extRows
                        ExtKeyArray.Add(q.FileNameKey)
                    Next
                    Dim itemsToReparent As List(Of FileAction) = EntityHelper.ExecuteLinqQuery(Of List(Of FileAction))(Function()
                                                                                                                           Dim dbFileActions = cntxt.FileActions
                                                                                                                           Return (From r In dbFileActions
                                                                                                                                   Where (r.RelationId = m_JobItem.RelationId AndAlso
                                                                                                                                   r.ParentFileId = FolderId)
                                                                                                                                   Select r).ToList()
                                                                                                                       End Function, "ItemsToReparent")

                    If cSPI.cSPILog.LogIsActive Then
                        cSPI.cSPILog.InsertMsg(String.Format("ExistingFileActions={0:n0}, ItemsToReparent={1:n0}",
                                                             extRows.Count, itemsToReparent.Count), True)
                    End If

                    ' itemsToReparent is tracked, so the ParentFileId changes are saved by the
                    ' SaveChanges below. Skipped duplicates keep pointing at the old folder.
                    For Each p In itemsToReparent
                        If Not ExtKeyArray.Contains(p.FileNameKey) Then
                            p.ParentFileId = NewSubFolderNode.FolderId
                            If cSPI.cSPILog.LogIsActive Then
                                cSPI.cSPILog.InsertMsg("Updating: " & p.ToString, True)
                            End If
                        Else
                            If cSPI.cSPILog.LogIsActive Then
                                Dim existingitem1 = (From q In extRows
                                                     Where q.FileNameKey = p.FileNameKey
                                                     Select q).FirstOrDefault()
                                cSPI.cSPILog.InsertMsg("Skipping duplicate key: " & p.ToString & Environment.NewLine &
                                                       "Existing Item: " & existingitem1.ToString, True)
                            End If
                        End If
                    Next

                    cSyncDBAccess.SaveChanges(cntxt)
                End Try
                ' Snapshot first, because each child's Dispose calls this node's RemoveSubNode,
                ' which locks m_SubNodes and removes from the dictionary; enumerating the
                ' dictionary itself here would break.
                Dim SubNodes As List(Of NodeItem)
                SyncLock m_SubNodes
                    SubNodes = New List(Of NodeItem)(m_SubNodes.Values)
                End SyncLock

                'Release the resources used by previous sub nodes before the node is removed
                'from the sub node list. 
                For Each SNode As NodeItem In SubNodes
                    SNode.Dispose()
                Next

                ' The old parent loses this child under its old upper-case name. If that leaves it
                ' with no children and it is not the root, it joins the end of the aging list
                ' unless it is already listed.
                If OldParentNodeItem IsNot Nothing Then
                    SyncLock OldParentNodeItem.m_SubNodes
                        If Not OldParentNodeItem.m_SubNodes.Remove(FolderName.ToUpperInvariant()) AndAlso
                                cSPI.cSPILog.LogIsActive Then
                            cSPI.cSPILog.InsertMsg("Failed to find subnode to remove from: " & OldParentNodeItem.FullSubFolder, True)
                        End If
                        OldParentNodeItem.TraceSubNodeList()
                        If OldParentNodeItem.m_SubNodes.Count = 0 AndAlso OldParentNodeItem.FullSubFolder <> "\" Then
                            'End of the road, no more files to process, start removal 
                            'timer countdown
                            SyncLock m_JobItem.NodeAgingList
                                If OldParentNodeItem.m_AgingNode Is Nothing Then
                                    OldParentNodeItem.m_AgingNode = m_JobItem.NodeAgingList.AddLast(OldParentNodeItem)
                                    If cSPI.cSPILog.LogIsActive Then
                                        cSPI.cSPILog.InsertMsg(String.Format("{0} placed at end of NodeAgingList. NodeAgingList.Count={1:n0}",
                                                                             OldParentNodeItem.FullSubFolder, m_JobItem.NodeAgingList.Count))
                                    End If
                                End If
                            End SyncLock
                        End If
                    End SyncLock
                End If
                If cSPI.cSPILog.LogIsActive Then
                    cSPI.cSPILog.InsertMsg(String.Format("Node renamed from ""{0}"" " & Environment.NewLine &
                                                         "    to ""{1}""", CurNodeFolderName, NewSubFolderNode.FullSubFolder), True)
                End If

            End Using
            ' The node is disposed after the Using block ends. While it is the job's
            ' CurrentNodeItem it is left alive.
            If m_JobItem.CurrentNodeItem IsNot Me Then
                Dispose()
            End If
        Catch ex As Exception
            AssertDebugNotify(ex)
            Globals.cSyncWatch.CancelJob()
        Finally
            cSPI.SPIExit(EnterId)
            Globals.g_LockFileTables.ReleaseMutex()
        End Try
    End Sub
    ''' <summary>
    ''' Clears FullSubFolder on every descendant so each one rebuilds from its parent when next
    ''' read. Direct children are cleared under this node's lock, but the recursion runs on a
    ''' snapshot after the lock is released, so no two node locks are held at once.
    ''' </summary>
    Private Sub ClearPathForSubnodes()
        Dim SubNodes As List(Of NodeItem)
        SyncLock m_SubNodes
            SubNodes = New List(Of NodeItem)(m_SubNodes.Values)
            For Each SNode As NodeItem In m_SubNodes.Values
                SNode.FullSubFolder = ""
            Next
        End SyncLock
        For Each SNode2 As NodeItem In SubNodes
            SNode2.ClearPathForSubnodes()
        Next
    End Sub

    ''' <summary>
    ''' Called from a child's Dispose with the child's upper-case name. It removes the child from
    ''' m_SubNodes and the same key from m_FileList. If no children remain, the node is not yet in
    ''' the aging list and it is not the root, it is listed: at the front with LastAccess DBDateZero
    ''' when FolderDeletePending, otherwise at the back. Errors are reported and never rethrown.
    ''' </summary>
    Protected Sub RemoveSubNode(FolderNameUpper As String)
        'Removes if empty and no More SubNodes

        Dim EnterId As Integer

        Try
            EnterId = cSPI.SPIEnter(ModuleName & ".RemoveSubNode " & FolderNameUpper)

            SyncLock m_SubNodes
                'Check if this is the last subfile to be processed
                If Not m_SubNodes.Remove(FolderNameUpper) AndAlso cSPI.cSPILog.LogIsActive Then
                    cSPI.cSPILog.InsertMsg("Failed to find subnode to remove. ", True)
                End If

                TraceSubNodeList()
                ' The lock order is m_SubNodes then NodeAgingList, the same order RenameNode uses
                ' for the old parent.
                If m_SubNodes.Count = 0 AndAlso m_AgingNode Is Nothing AndAlso FullSubFolder <> "\" Then
                    'End of the road, no more files to process, start removal 
                    'timer countdown
                    SyncLock m_JobItem.NodeAgingList
                        If FolderDeletePending Then
                            'New folders being scanned are by def young. 
                            _LastAccess = DBDateZero
                            m_AgingNode = m_JobItem.NodeAgingList.AddFirst(Me)
                            If cSPI.cSPILog.LogIsActive Then
                                cSPI.cSPILog.InsertMsg(String.Format("{0} placed at start of NodeAgingList. NodeAgingList.Count={1:n0}",
                                                                     NodeFileActionsRow.FileName, m_JobItem.NodeAgingList.Count))
                            End If
                            m_JobItem.NextNodePurgeTime = DBDateZero
                        Else
                            m_AgingNode = m_JobItem.NodeAgingList.AddLast(Me)
                            If cSPI.cSPILog.LogIsActive Then
                                cSPI.cSPILog.InsertMsg(String.Format("{0} placed at end of NodeAgingList. NodeAgingList.Count={1:n0}",
                                                                     NodeFileActionsRow.FileName, m_JobItem.NodeAgingList.Count))
                            End If
                        End If
                    End SyncLock
                End If
            End SyncLock
            SyncLock m_FileList
                m_FileList.Remove(FolderNameUpper)
                UpdateNodeCount()

            End SyncLock

        Catch ex As Exception
            AssertDebugNotify(ex, "", "", "", True, MsgBoxStyle.OkOnly)

        Finally
            cSPI.SPIExit(EnterId)

        End Try

    End Sub
    ''' <summary>
    ''' Purge check. It returns True only after calling Dispose, which requires the node to be in
    ''' the aging list and to have no children. The node must also not be the root, not be listed in
    ''' g_NodeIdsForBackupThin, not be CurJobItem's current node, and not be reported in use by the
    ''' queue manager for NodeItemId. An already disposed node returns False at once.
    ''' </summary>
    Public Function DisposeIfNotInUse() As Boolean
        ' Terminates the purge process by releasing the node if it is no longer needed. 
        Dim EnterId As Integer

        If disposedValue Then Return False
        Try
            EnterId = cSPI.SPIEnter(ModuleName & ".DisposeIfNotInUse")

            If m_AgingNode Is Nothing Then
                If cSPI.cSPILog.LogIsActive Then
                    cSPI.cSPILog.InsertMsg("m_AgingNode is Nothing", True)
                End If
                Exit Try
            ElseIf m_SubNodes.Count > 0 Then
                If cSPI.cSPILog.LogIsActive Then
                    cSPI.cSPILog.InsertMsg("m_SubNodes.Count > 0", True)
                End If
                Exit Try
            ElseIf m_ParentNodeItem Is Nothing Then
                If cSPI.cSPILog.LogIsActive Then
                    cSPI.cSPILog.InsertMsg("m_ParentNodeItem is Nothing", True)
                End If
                Exit Try
            Else
                SyncLock g_NodeIdsForBackupThin
                    If g_NodeIdsForBackupThin.Contains(FolderId) Then
                        If cSPI.cSPILog.LogIsActive Then
                            cSPI.cSPILog.InsertMsg("g_NodeIdsForBackupThin.Contains(FolderId)", True)
                        End If
                        Exit Try
                    End If
                End SyncLock
                If CurJobItem IsNot Nothing AndAlso CurJobItem.CurrentNodeItem IsNot Nothing AndAlso
                    CurJobItem.CurrentNodeItem Is Me Then
                    If cSPI.cSPILog.LogIsActive Then
                        cSPI.cSPILog.InsertMsg("NodeItem is CurrentNodeItem", True)
                    End If
                    Exit Try
                End If
                If Not Globals.cQueueMgr.NodeInUse(NodeItemId, True) Then
                    Dispose()
                    Return True
                ElseIf cSPI.cSPILog.LogIsActive Then
                    cSPI.cSPILog.InsertMsg("cQueueMgr.NodeInUse=True", True)
                End If

            End If

        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            Throw
        Finally
            cSPI.SPIExit(EnterId)

        End Try
    End Function
    ''' <summary>
    ''' Concatenates the ToString of each name group, taken under the file-list lock, with no
    ''' separator between groups.
    ''' </summary>
    Friend Function DisplayLists() As String
        Dim lb As New StringBuilder(1024)

        SyncLock m_FileList
            lb.Append("File List:")
            lb.Append(vbCrLf)
            For Each CcEntry In m_FileList.Values
                lb.Append(CcEntry.ToString)
            Next
        End SyncLock
        Return lb.ToString
    End Function
    ''' <summary>
    ''' Wires a node into its job: per-root FolderInfo entries, the cached path, the aging list and
    ''' FolderNodesByFolderId. A parent that was waiting in the aging list is taken out of it, and
    ''' the new node goes to the back. FolderNodesByFolderId.Add throws on a FileId that is already
    ''' registered, and the Catch turns that into a job cancel. Callers in this file check the
    ''' lookup under its lock first.
    ''' </summary>
    Public Sub New(ParentNode As NodeItem, JobItem As JobItem, FileActionsRow As FileAction)

        Dim EnterId As Integer

        Try
            ' m_JobItem is still Nothing here, so this trace entry uses the plain NodeItem name.
            EnterId = cSPI.SPIEnter(ModuleName & ".New")
            m_ParentNodeItem = ParentNode
            m_JobItem = JobItem
            ' Must be set before the path is built below, because FolderName reads this row.
            NodeFileActionsRow = FileActionsRow
            'The following initialization logic should set the FolderExists 
            'param for the current folder because the Notification monitor 
            'does not need to initialize the tree for a monitored path. 
            For Each rootitem As RootPathItem In JobItem.Roots.RootPathDictionary.Values
                ' Every root starts untested and not existing; for the root node the loop below
                ' overrides both values.
                FolderInfoByPath.Add(rootitem.RootPathId, New FolderInfo With {.RootPathId = rootitem.RootPathId, .FolderExists = False, .FolderTested = False})
            Next
            If m_ParentNodeItem Is Nothing Then
                _FullSubFolder = "\"    'This is the parent node.
                For Each rootitem As RootPathItem In JobItem.Roots.RootPathDictionary.Values
                    Dim folderInfo As FolderInfo = FolderInfoByPath(rootitem.RootPathId)
                    'We know the root path exists so the folder test won't be needed.
                    folderInfo.FolderTested = True
                    'Folders that are the root are assumed to
                    'exist. This prevents the need to test for the 
                    'folder over a network device or remote com device. 
                    folderInfo.FolderExists = True
                Next
            Else
                _FullSubFolder = m_ParentNodeItem.FullSubFolder & FolderName & "\"
            End If

            If cSPI.cSPILog.LogIsActive Then
                cSPI.cSPILog.InsertMsg(String.Format("New NodeItemId={0}" & Environment.NewLine &
                                                     "    FileId={1:n0}, ParentFileId={2:n0}, JobName={3}",
                                                     NodeItemId, NodeFileActionsRow.FileId,
                                                     NodeFileActionsRow.ParentFileId, m_JobItem.Name), True)
            End If

            SyncLock m_JobItem.NodeAgingList
                'Move the parent to the end of the aging list since it has an active child node.  
                If m_ParentNodeItem IsNot Nothing AndAlso m_ParentNodeItem.m_AgingNode IsNot Nothing Then
                    m_JobItem.NodeAgingList.Remove(m_ParentNodeItem.m_AgingNode)
                    m_ParentNodeItem.m_AgingNode = Nothing
                    If cSPI.cSPILog.LogIsActive Then
                        cSPI.cSPILog.InsertMsg(String.Format("{0} removed from NodeAgingList. NodeAgingList.Count={1:n0}",
                                                             NodeFileActionsRow.FileName, m_JobItem.NodeAgingList.Count))
                    End If
                End If
                m_AgingNode = m_JobItem.NodeAgingList.AddLast(Me)
                If cSPI.cSPILog.LogIsActive Then
                    cSPI.cSPILog.InsertMsg(String.Format("{0} placed at end of NodeAgingList. NodeAgingList.Count={1:n0}",
                                                         NodeFileActionsRow.FileName, m_JobItem.NodeAgingList.Count))
                End If
            End SyncLock

            m_JobItem.FolderNodesByFolderId.Add(NodeFileActionsRow.FileId, Me)
            LastAccess = DateTime.UtcNow

        Catch ex As Exception
            AssertDebugNotify(ex, "", "", "", True, MsgBoxStyle.OkOnly)
            Globals.cSyncWatch.CancelJob()
        Finally
            cSPI.SPIExit(EnterId)
        End Try

    End Sub
    Friend Sub UpdateCacheForFile(RootPathId As Guid, FileActionsRow As FileAction,
                                  FileHistoryRow As FileHistory)
        'This method comes into play when processing threads have completed; 
        'it includes instances when history is available. 
        Dim EnterId As Integer
        Const c_ModName As String = ".UpdateCacheForFile"
        Dim CacheEntryByName As FileCacheForName
        Dim CacheEntryForRoot As FileCacheForRoot

        Try

            EnterId = cSPI.SPIEnter(ModuleName & c_ModName)
            ' Nothing happens when m_FileList is empty. Otherwise the name group for the row's
            ' FileNameKey takes the row, and every entry for that root, archive versions included,
            ' is pointed at FileHistoryRow. An unknown name or root is ignored, and errors are
            ' rethrown after attaching.
            SyncLock m_FileList
                If m_FileList.Count = 0 Then Exit Try 'Remove locks if there is no history being processed
                'Update the file history link to the file item provided. 
                CacheEntryByName = Nothing
                If m_FileList.TryGetValue(FileActionsRow.FileNameKey, CacheEntryByName) Then
                    CacheEntryByName.FileActionsRow = FileActionsRow
                    CacheEntryForRoot = (From c In CacheEntryByName.CacheByRoot
                                      Where c.RootPathId = RootPathId
                                    Select c).FirstOrDefault
                    If CacheEntryForRoot IsNot Nothing Then
                        For Each cacheItem As FileCacheEntry In CacheEntryForRoot.FileCacheEntries
                            cacheItem.FileHistoryRow = FileHistoryRow
                            If cSPI.cSPILog.LogIsActive Then
                                cSPI.cSPILog.InsertMsg(String.Format("Updated cache entry to reference history for RootPathId={0}", RootPathId))
                            End If
                        Next
                    End If
                End If
            End SyncLock
        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            Throw
        Finally
            cSPI.SPIExit(EnterId)
        End Try

    End Sub
    ''' <summary>
    ''' Sum of the m_FileList counts from this node up to the root, e.g. 5 pending here and 3 in the
    ''' root give 8. Each node's lock is held while its parent is counted, so the locks are taken
    ''' child first.
    ''' </summary>
    Protected ReadOnly Property ActiveFileCount As Integer
        Get
            Dim rtn As Integer = 0
            SyncLock m_FileList
                rtn += m_FileList.Count
                If m_ParentNodeItem IsNot Nothing Then
                    rtn += m_ParentNodeItem.ActiveFileCount
                End If
            End SyncLock
            Return rtn
        End Get
    End Property

    ''' <summary>
    ''' Publishes that sum as the progress QueuedFolderItems. It is called whenever a list gains or
    ''' loses names.
    ''' </summary>
    Private Sub UpdateNodeCount()
        Globals.cProgress.QueuedFolderItems = ActiveFileCount
    End Sub
    ''' <summary>
    ''' Adds the handle to a Static list that all calls share, keeping it referenced; the code here
    ''' never removes entries.
    ''' </summary>
    Public Shared Sub OrphanWaitHandle(WaitHandle As WaitHandle)
        Static OrphanedWaitHandles As New List(Of WaitHandle)
        Dim EnterId As Integer

        Try
            EnterId = cSPI.SPIEnter("NodeItem.OrphanWaitHandle", EnterExitTraceLevels.PUBLIC_INTERFACE)
            SyncLock OrphanedWaitHandles
                OrphanedWaitHandles.Add(WaitHandle)
                If cSPI.cSPILog.LogIsActive Then
                    cSPI.cSPILog.InsertMsg(String.Format("Saving un-signaled event as an orphan. OrphanedWaitHandles.Count={0:n0}", OrphanedWaitHandles.Count))
                End If
            End SyncLock
        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            Throw
        Finally
            cSPI.SPIExit(EnterId)
        End Try
    End Sub

    Private Sub AddMissingFolders()

        ' The reason for the following code is to guarantee that any folders that were added to the history database and not
        'ever added to the folder cache of this entry could be added here.  This is because we are trying to read the child
        'path values, and in the situation where the file is read from the database (history) and we didn't add the missing
        'folder information, there will never be a history link to read the key back. Even though it is NULL, and has a 
        'folder bit set, it will not go back to the database to read the next history record.
        If SyncRunMode <> SureSyncEnums.SyncRunModes.EXEC_BACKUP_THIN Then

            ' Adds a name group with no action row and no per-root entries for each folder row
            ' under this folder that m_FileList lacks. NextFile then finds no entries for such a
            ' name, sees neither valid history nor a directory, and calls DeleteDBHistory for it.
            Dim EnterId As Integer
            Const ModMethName As String = ".AddMissingFolders"
            Dim NewFolderReaderQuery As List(Of FileAction)
            Dim AddCount As Integer
            Dim CacheEntry As FileCacheForName

            Try
                EnterId = cSPI.SPIEnter(ModuleName & ModMethName)
                ' The mutex is held around both the database read and the cache update, and it is
                ' released in Finally even when the read throws.
                g_LockFileTables.WaitOne()

                Using cntxt As SureSyncEntities = cSyncDBAccess.CreateDBContext(IsolationLevel.ReadCommitted)

                    NewFolderReaderQuery = EntityHelper.ExecuteLinqQuery(Of List(Of FileAction))(Function()
                                                                                                     Dim dbFileActions = cntxt.FileActions.AsNoTracking

                                                                                                     Return (From r In dbFileActions
                                                                                                             Where r.RelationId = m_JobItem.RelationId AndAlso
                                                                                                                   r.ParentFileId = FolderId AndAlso
                                                                                                                   r.IsFolder
                                                                                                             Select r
                                                                                       ).ToList()
                                                                                                 End Function, "NewSubNodes")

                    SyncLock m_FileList
                        For Each NewFileActions In NewFolderReaderQuery
                            CacheEntry = Nothing
                            ' Keys are the rows' FileNameKey values, compared with names that
                            ' AddListItem keyed with ToUpperInvariant.
                            If m_FileList.TryGetValue(NewFileActions.FileNameKey, CacheEntry) Then
                                'Record already added
                            Else
                                CacheEntry = New FileCacheForName With {.FileActionsRow = Nothing, .FileName = NewFileActions.FileName}
                                m_FileList.Add(NewFileActions.FileNameKey, CacheEntry)
                                UpdateNodeCount()
                                AddCount += 1
                            End If
                        Next
                    End SyncLock
                    If AddCount > 0 AndAlso cSPI.cSPILog.LogIsActive Then
                        cSPI.cSPILog.InsertMsg(String.Format("{0:n0} added so history can be removed. ",
                                               AddCount))
                    End If


                End Using

            Catch ex As Exception
                SPI_AssertErrAttach(ex)
                Throw
            Finally
                cSPI.SPIExit(EnterId)
                g_LockFileTables.ReleaseMutex()
            End Try
        End If
    End Sub
#Region " IDisposable Support "
    ''' <summary>
    ''' Set only when Dispose completes or finds m_JobItem already Nothing. Deferred disposals leave
    ''' it False.
    ''' </summary>
    Private disposedValue As Boolean        'To detect redundant calls
    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Tears a node down in a fixed order. It refuses while the node is current, flushes
        ' history, disposes children from a snapshot, and stops if any child is still listed. It
        ' then re-queues a scan for a deleted folder, unlinks the node from the aging list,
        ' FolderNodesByFolderId and the parent, clears the file list and drops its references.
        Dim EnterId As Integer
        Dim cleanupDeferred As Boolean

        If Not disposedValue Then
            If disposing Then
                Try
                    EnterId = cSPI.SPIEnter(ModuleName & "." & System.Reflection.MethodBase.GetCurrentMethod.Name)
                    ' m_JobItem is cleared at the end of a completed disposal, so a later call
                    ' logs here and stops.
                    If m_JobItem Is Nothing Then
                        'Class is already disposed.
                        cSPI.cSPILog.InsertMsg("Class already disposed.", True)
                        Exit Try
                    End If
                    If cSPI.cSPILog.LogIsActive Then
                        cSPI.cSPILog.InsertMsg(String.Format("Disposing RelationId={0:n0}, FolderId={1:n0}",
                                                             m_JobItem.RelationId, FolderId), True)
                    End If
                    'If this node item is being disposed as a consequence 
                    'of a processing thread closing, then it will not be in use. 
                    If m_JobItem.CurrentNodeItem Is Me Then
                        'We shouldn't dispose of this now. 
                        If cSPI.cSPILog.LogIsActive Then
                            cSPI.cSPILog.InsertMsg("Cannot dispose CurrentNodeItem. ", True)
                        End If
                        cleanupDeferred = True
                        Exit Try
                    End If
                    ' This node's history is flushed before its children are disposed; each child
                    ' flushes its own in its own Dispose.
                    FlushHistoryRecords()

                    Dim SubNodes As List(Of NodeItem)
                    SyncLock m_SubNodes
                        SubNodes = New List(Of NodeItem)(m_SubNodes.Values)
                    End SyncLock

                    ' Each child's Dispose removes the child from this node through RemoveSubNode,
                    ' which locks m_SubNodes; that is why the snapshot above is taken first.
                    For Each SNode As NodeItem In SubNodes
                        SNode.Dispose()
                    Next

                    SyncLock m_SubNodes
                        ' A child still present means its own disposal was deferred, because it is
                        ' the current node or still has children, so this node defers too.
                        If m_SubNodes.Count > 0 Then

                            For Each snode2 In m_SubNodes
                                If cSPI.cSPILog.LogIsActive Then
                                    cSPI.cSPILog.InsertMsg(String.Format("Failed to release SubNode={0}", snode2.Key) & Environment.NewLine &
                                                           snode2.Value.NodeFileActionsRow.ToString, True)
                                End If
                            Next
                            cleanupDeferred = True
                            Exit Try

                        End If
                    End SyncLock
                    ' For a deleted folder, the queued scan row for this path whose WhenToScan
                    ' equals DBDateSafeMax is set to now with reason FOLDER_DELETED. The scan
                    ' cache is then cleared and JrnlWorkQueued is signaled. Example: path
                    ' \Docs\Q1\ gives RelativeScanPath \DOCS\Q1 and a key made of its first
                    ' s_MaxScanKeyLength characters.
                    If FolderDeletePending Then
                        Dim folderMinusSlash As String
                        Dim folderInMaxKeySubset As String

                        folderMinusSlash = FullSubFolder.TrimEnd("\"c).ToUpperInvariant
                        folderInMaxKeySubset = Left(folderMinusSlash, ScanManager.s_MaxScanKeyLength)
                        'd903 Moved code to update record in queued scan table into the scan manager. 
                        Using cntxt As SureSyncEntities = cSyncDBAccess.CreateDBContext(IsolationLevel.ReadCommitted)
                            cSyncDBAccess.ExecuteSqlCommand(cntxt,
                                                            "Update QueuedScans Set WhentoScan=@P0, ScanReason=@P5 Where RelationId=@P1 and " &
                                            "RelativeScanPathKey=@P2 and RelativeScanPath=@P3 and WhenToScan=@P4 ",
                                                            Date.UtcNow, NodeFileActionsRow.RelationId, folderInMaxKeySubset, folderMinusSlash,
                                                             DBDateSafeMax, SureSyncEnums.ScanReasons.FOLDER_DELETED)
                        End Using
                        ScanManager.ClearScanCache()
                        cQueueMgr.JrnlWorkQueued.Set()

                    End If
                    SyncLock m_JobItem.NodeAgingList
                        If m_AgingNode IsNot Nothing Then
                            m_JobItem.NodeAgingList.Remove(m_AgingNode)
                            m_AgingNode = Nothing
                        End If
                    End SyncLock

                    SyncLock m_JobItem.FolderNodesByFolderId
                        m_JobItem.FolderNodesByFolderId.Remove(FolderId)   'remove from the lookup table
                    End SyncLock

                    ' RemoveSubNode on the parent may in turn put the parent into the aging list
                    ' if this was its last child.
                    If m_ParentNodeItem IsNot Nothing Then

                        m_ParentNodeItem.RemoveSubNode(FolderName.ToUpperInvariant())
                    End If

                    ' The progress count is refreshed while m_ParentNodeItem is still set, so the
                    ' ancestors' pending names are still included.
                    SyncLock m_FileList
                        m_FileList.Clear()
                        Me.UpdateNodeCount()
                    End SyncLock

                    'Release resources and force the garbage collector to get the memory back. 
                    NodeFileActionsRow = Nothing

                    ' Clearing these references makes a later Dispose call on this instance stop
                    ' at the m_JobItem check.
                    m_ParentNodeItem = Nothing

                    FolderInfoByPath = Nothing
                    m_JobItem = Nothing
                    If m_FolderContents IsNot Nothing Then
                        m_FolderContents = Nothing
                    End If
                    GarbageCollect()
                Catch ex As Exception
                    SPI_AssertNotify(ex)
                Finally
                    cSPI.SPIExit(EnterId)
                End Try

            End If

        End If
        ' This is not set when disposal stopped early above, whether because the node is the
        ' current node or because sub-nodes remained, so a later Dispose or DisposeIfNotInUse
        ' call can still release this node.
        If Not cleanupDeferred Then
            Me.disposedValue = True
        End If
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

    ''' <summary>
    ''' Logs the child keys and names. Callers in this file invoke it while holding m_SubNodes. On
    ''' failure the partial text is logged and the error is rethrown.
    ''' </summary>
    Private Sub TraceSubNodeList()
        If cSPI.cSPILog.LogIsActive Then
            If m_SubNodes Is Nothing Then
                cSPI.cSPILog.InsertMsg(String.Format("m_SubNodes is Nothing for {0}", FullSubFolder), True)
            Else
                Dim lb As New StringBuilder(4096)
                Try
                    lb.AppendFormat("m_SubNodes.Count={0:n0} for {1}", m_SubNodes.Count, FullSubFolder)
                    For Each kvp As KeyValuePair(Of String, NodeItem) In m_SubNodes
                        lb.Append(Environment.NewLine)
                        lb.AppendFormat("    Key={0}, FolderName={1}", kvp.Key, kvp.Value.FolderName)
                        If kvp.Value.m_JobItem Is Nothing Then
                            lb.Append(" *** m_JobItem=Nothing ***")
                        End If
                    Next
                    cSPI.cSPILog.InsertMsg(lb.ToString, True)
                Catch ex As Exception
                    cSPI.cSPILog.InsertMsg(lb.ToString, True)
                    SPI_AssertErrAttach(ex)
                    Throw
                End Try
            End If

        End If

    End Sub
    ''' <summary>
    ''' Projection used by PlaceHistoryRecsInCache: one FileActions row with the list of its
    ''' FileHistories rows, which is empty when the row has none.
    ''' </summary>
    Private Class HistoryQueryItem
        Public Property FileActionRow As FileAction
        Public Property HistoryList As List(Of FileHistory)
    End Class
End Class
End Namespace
