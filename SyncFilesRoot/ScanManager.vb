Imports System.Reflection
Imports System.Data.Entity
Imports SPIStdEnumLib
Imports SPIStdEnumLib.SureSyncEnums
Imports SPIStdEnumLib.SPIEnums
Imports SPIStdBaseLib
Imports SPIStdBaseLib.SPIBase
Imports SPIFileIOShared
Imports SyncSQLDBLib
Imports WelreRix
Imports SPICommonSource
Imports SyncCommonLib

Namespace SyncFilesRoot
Public Class ScanManager
    Private Shared ModuleName As String = "ScanManager"

    ''' <summary>
    ''' Every writer and reader of RelativeScanPathKey cuts to this same length with Left. Rows
    ''' written and queries made stop matching if one place uses a different length.
    ''' </summary>
    Friend Shared s_MaxScanKeyLength As Integer = 400
    ''' <summary>
    ''' s_LockQueuedScans guards s_ScanQueue, s_MoreScansPossible, the cached counters and the
    ''' QueuedScans rows this class rewrites. Methods marked "Caller to maintain mutex" expect it to
    ''' be held already.
    ''' </summary>
    Friend Shared s_LockQueuedScans As New SPIMutexTraced("s_LockQueuedScans")
    ''' <summary>
    ''' This holds the in-memory batch in load order, priority then time. It is emptied by
    ''' GetNextScan and by ClearScanCache.
    ''' </summary>
    Private Shared s_ScanQueue As New LinkedList(Of QueuedScan)

    'Track queued scan counts between load intervals
    Private Shared _NumPendingScans As Integer
    Private Shared Property s_NumPendingScans As Integer
        Get
            Return _NumPendingScans
        End Get
        Set(value As Integer)
            ' Setting the same value again neither logs nor changes anything.
            If value <> _NumPendingScans Then
                _NumPendingScans = value
                If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg(String.Format("s_NumPendingScans={0:n0}", _NumPendingScans), True)
            End If
        End Set
    End Property
    ''' <summary>
    ''' DBDateZero makes the next NumPendingScans call recount from the database.
    ''' </summary>
    Private Shared s_ScanCountEndDate As Date = DBDateZero

    'Flag to indicate when to make another query for the next batch
    '-- If TakeSize records were obtained previously, then it is likely there are more records to load.
    '-- Otherwise, another query will not be made. Its startup and after an eligible folder SUB scan that was 
    '   initially queued. The count of these is not available via a property, it requires a database scan.
    Private Shared s_MoreScansPossible As Boolean = True

    'Count of scan types that are low count and may heavily impact activity
    Private Shared _NumRetriesQueued As Integer = -1
    ''' <summary>
    ''' -1 means unknown. The first read after a reset counts file retries, the paths not ending in
    ''' "\", from the database.
    ''' </summary>
    Public Shared ReadOnly Property NumRetriesQueued() As Integer
        Get
            ' ClearScanCache sets the count back to -1, which makes this getter query again.
            If _NumRetriesQueued < 0 Then
                Using CDB As SureSyncEntities = Globals.cSyncDBAccess.CreateDBContext()
                    _NumRetriesQueued = EntityHelper.ExecuteLinqQuery(Function() _
                            (From r In CDB.QueuedScans.AsNoTracking
                             Where Globals.JobSet.RelationIdList.Contains(r.RelationId) AndAlso
                                 Not r.RelativeScanPath.EndsWith("\")
                             Select r).Count,
                        "_NumRetriesQueued")
                    If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg(String.Format("NumRetriesQueued={0:n0}", _NumRetriesQueued), True)
                End Using
            End If
            Return _NumRetriesQueued
        End Get
    End Property
    Private Shared _NumFolderScansQueued As Integer = -1
    ''' <summary>
    ''' -1 means unknown, and ClearScanCache sets it back. The getter counts folder scans that are
    ''' not must-scan and are due within a day, or within 30 seconds while pausing.
    ''' </summary>
    Public Shared ReadOnly Property NumFolderScansQueued() As Integer
        Get
            If _NumFolderScansQueued < 0 Then
                Using CDB As SureSyncEntities = Globals.cSyncDBAccess.CreateDBContext()
                    'Do not consider scans scheduled beyond one day
                    Dim WhenToScanSubDate As Date = Date.UtcNow.AddDays(1)

                    'Task execution state update: While status is between "Pausing" and "Resume Pending", Tasks with next scheduled in 30 seconds or sooner.
                    'Move their pending scans so they don't show as necessity for fast check.
                    If Globals.cSyncCommon.SyncStatus = SyncStsTypes.SyncStsPausing Then
                        WhenToScanSubDate = Date.UtcNow.AddSeconds(30)
                    End If

                    _NumFolderScansQueued = EntityHelper.ExecuteLinqQuery(Function() _
                            (From r In CDB.QueuedScans.AsNoTracking
                             Where Globals.JobSet.RelationIdList.Contains(r.RelationId) AndAlso
                                 r.RelativeScanPath.EndsWith("\") AndAlso
                                 r.ScanReason <> ScanReasons.srMustScanFolder AndAlso
                                 r.ScanReason <> ScanReasons.srMustScanFolderSub AndAlso
                                 r.WhenToScan < WhenToScanSubDate
                             Select r).Count,
                        "_NumFolderScansQueued")
                    If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg(String.Format("NumFolderScansQueued={0:n0}", _NumFolderScansQueued), True)
                    ' Progress is refreshed only when the count is recomputed. Incremental changes
                    ' elsewhere call UpdateQueuedFolderScans themselves.
                    Globals.cProgress.UpdateQueuedFolderScans(_NumFolderScansQueued)
                End Using
            End If
            Return _NumFolderScansQueued
        End Get
    End Property

    ''' <summary>
    ''' Get the next scheduled scan
    ''' </summary>
    ''' <returns>Scan</returns>
    ''' <remarks>There is no signalling mechanism, so sometimes it will be null because a number of the last records have been provided.
    ''' The next call will make sure to load the QueuedScans table first</remarks>
    Friend Shared Function GetNextScan() As QueuedScan
        Dim IdxProc As Integer
        Dim CQ As QueuedScan = Nothing

        Try
            IdxProc = cSPI.SPIEnter(ModuleName & "." & MethodBase.GetCurrentMethod.Name, EnterExitTraceLevels.LogOnly)
            'Get next available scan whose time is right, load if necessary
            s_LockQueuedScans.WaitOne()

            ' When the batch is empty, the database is read only if more rows may exist. Otherwise
            ' Nothing is returned without a query.
            If s_ScanQueue.Count = 0 Then
                'For initialization and refresh
                If Not s_MoreScansPossible Then
                    'Not going to scan the database unless we have reason to expect to find new ones
                    Return Nothing
                Else
                    LoadQueuedScans()
                    If s_ScanQueue.Count = 0 Then
                        'Found nothing
                        Return Nothing
                    End If
                End If
            End If

            'Get the next item from the queued scan table
            CQ = s_ScanQueue.First.Value
            ' The scan is removed from the in-memory batch only. Its database row stays until
            ' ProcessCompletedScan or another delete removes it.
            s_ScanQueue.RemoveFirst()

        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            Throw
        Finally
            If cSPI.cSPILog.LogIsActive Then
                If CQ Is Nothing Then
                    cSPI.cSPILog.InsertMsg("GetNextScan: (Nothing)", True)
                Else
                    cSPI.cSPILog.InsertMsg("GetNextScan: " & CQ.ToString, True)
                End If
            End If
            cSPI.SPIExit(IdxProc)
            ' The Finally block releases the lock on every path, including the early Return
            ' Nothing exits.
            s_LockQueuedScans.ReleaseMutex()
        End Try

        Return CQ
    End Function

    ''' <summary>
    ''' Proactively create Archive thin scans when configured as a dedicated task 
    ''' </summary>
    ''' <remarks>No Throw</remarks>
    Public Shared Sub GenerateThiningScans(NextScanQuery As Date)
        Dim IdxProc As Integer

        Try
            IdxProc = cSPI.SPIEnter(ModuleName & "." & MethodBase.GetCurrentMethod.Name, EnterExitTraceLevels.LogOnly)

            ' g_LockFileTables is taken before s_LockQueuedScans and released after it. Other code
            ' taking both should keep that order.
            Globals.g_LockFileTables.WaitOne()

            s_LockQueuedScans.WaitOne()

            'Get relations for which the scan schedule has come due
            Dim lRelIds As New List(Of Integer)
            For Each RelId In Globals.JobSet.RelationIdList
                Dim Rel As JobItem = Globals.JobSet(Globals.JobSet.RelIndexFromRelationId(RelId), False)
                ' Only relations with archive roots whose every root path is valid get thinning
                ' scans.
                If Rel.HasArchiveRoots AndAlso Rel.NumValidPaths = Rel.Roots.RootPathDictionary.Count Then
                    'This relation has archive roots and is all connected
                    'Keeping in mind certain transitory, abnormal RootPath conditions where we don't want to replace the pending scan
                    lRelIds.Add(RelId)
                End If
            Next
            ' Exiting here still runs the Finally block, which releases both locks.
            If lRelIds.Count = 0 Then Exit Sub

            Using CDB As SureSyncEntities = Globals.cSyncDBAccess.CreateDBContext()
                Dim FoldersToProcess As List(Of FileAction) = EntityHelper.ExecuteLinqQuery(Function() _
                    (From r In CDB.FileActions.AsNoTracking
                     Where lRelIds.Contains(r.RelationId) AndAlso
                         r.NextArchiveThin IsNot Nothing AndAlso
                         r.NextArchiveThin < NextScanQuery
                     Select r).ToList, "FoldersToProcess")

                For Each RowFileAction In FoldersToProcess
                    Dim IdxRel As Integer = Globals.JobSet.RelIndexFromRelationId(RowFileAction.RelationId)
                    Dim Rel As JobItem = Globals.JobSet(IdxRel, False)
                    Dim FromNI As NodeItem = Rel.FindOrCreateNodeFromFolderId(RowFileAction.FileId, CDB)
                    'Insert pending scan
                    ScanManager.QueueScanRequest(Rel.RelationId, FromNI.FullSubFolder, FromNI.FolderId, RowFileAction.NextArchiveThin.Value, ScanReasons.srMustScanFolder, Guid.Empty, QueuedScan_Flags.qsf_None)
                    'Show thining not pending.
                    FromNI.NodeFileActionsRow.NextArchiveThin = NextScanQuery
                Next
            End Using

        Catch ex As Exception
            SPI_AssertNotify(ex)
        Finally
            cSPI.SPIExit(IdxProc)
            s_LockQueuedScans.ReleaseMutex()
            Globals.g_LockFileTables.ReleaseMutex()
        End Try
    End Sub
    ''' <summary>
    ''' Build a list of the next batch of scans to start
    ''' </summary>
    ''' <remarks>THREAD SAFETY: Caller to maintain mutex</remarks>
    Private Shared Sub LoadQueuedScans()
        Dim IdxProc As Integer

        Try
            IdxProc = cSPI.SPIEnter(ModuleName & "." & MethodBase.GetCurrentMethod.Name, EnterExitTraceLevels.LogOnly)

            ' Only a small batch is held in memory. GetNextScan drains it before the next query.
            Dim TakeSize As Integer = 5

            Dim ScanList As List(Of QueuedScan)
            Using CDB As SureSyncEntities = Globals.cSyncDBAccess.CreateDBContext()
                'Load the next ones.
                'Skip scans whose work is already active in the journal queue
                Dim ActiveQIDs As List(Of Guid) = Globals.cQueueMgr.JournalActiveQIDs()

                ' Rows parked at DBDateSafeMax and rows whose QueuedScanId is already active in
                ' the journal queue are skipped. The ordering puts the lower Priority value first,
                ' then the earlier time.
                ScanList = EntityHelper.ExecuteLinqQuery(Function() _
                    (From r In CDB.QueuedScans.AsNoTracking
                     Where Globals.JobSet.RelationIdList.Contains(r.RelationId) AndAlso
                        r.WhenToScan < DBDateSafeMax AndAlso
                        Not ActiveQIDs.Contains(r.QueuedScanId)
                     Order By r.Priority, r.WhenToScan
                     Select r).Take(TakeSize).ToList, "ScanList")


                ' With TakeSize 5, a batch of 5 suggests more rows are waiting. Fewer than 5 marks
                ' the table as drained until ClearScanCache or QueueScanRequest sets the flag
                ' again.
                s_MoreScansPossible = (ScanList.Count >= TakeSize)

                'Load the queue instance
                For Each QRec In ScanList
                    s_ScanQueue.AddLast(QRec)
                Next

                If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg(String.Format("s_ScanQueue.Count={0:n0}, TakeSize={1:n0}", s_ScanQueue.Count, TakeSize), True)
            End Using 'Close DB connection

        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            Throw
        Finally
            cSPI.SPIExit(IdxProc)
        End Try
    End Sub
    ''' <summary>
    ''' Clear the delayed scans in ScanManager class data
    ''' </summary>
    ''' <remarks>BLOCKING: Acquires lock</remarks>
    Friend Shared Sub ClearScanCache()
        ' The cache is emptied under the lock. The counters go to -1, so the next read of each
        ' property counts from the database.
        Using New SPIMutexWait(s_LockQueuedScans)
            'Assume the new scan might be in the database already.
            s_ScanQueue.Clear()
            s_MoreScansPossible = True
            s_ScanCountEndDate = DBDateZero
            _NumRetriesQueued = -1
            _NumFolderScansQueued = -1
            Globals.cProgress.RetryCountChanged()
        End Using
    End Sub
    ''' <summary>
    ''' Load queued scans into queue manager
    ''' </summary>
    ''' <param name="JrnlCount">Count of entries that are already in Queue Manager</param>
    ''' <param name="LowJrnlDate">LowJrnlDate var in calling procedure needs to be updated.</param>
    ''' <remarks>BLOCKING: Waits for LockQueuedScans to load from the database.
    ''' QUEUE MANAGER: Lock is released during submittal. QMgr does not call back into ScanManager
    ''' until after a downcall from QMgr.</remarks>
    Friend Shared Sub LoadScansIntoQueueManager(ByRef JrnlCount As Integer, ByRef LowJrnlDate As Date)
        Dim IdxProc As Integer

        Try
            IdxProc = cSPI.SPIEnter(ModuleName & "." & MethodBase.GetCurrentMethod.Name, EnterExitTraceLevels.LogOnly)

            'Get next available scan whose time is right, load if necessary
            s_LockQueuedScans.WaitOne()

            'Keep going until we reach a quantity we want in queue manager
            While JrnlCount < 10
                'Load delayed scans into queue manager
                Dim QScan As QueuedScan = GetNextScan()
                If QScan Is Nothing Then
                    Exit While
                End If

                'Make it a queue item
                Dim IdxRel As Integer = Globals.JobSet.RelIndexFromRelationId(QScan.RelationId)
                Dim Rel As JobItem = Globals.JobSet(IdxRel, False)

                With QScan
                    'Make sure the subfolder path is in proper form for a journal task
                    Dim SubFolder As String = .RelativeScanPath
                    Dim IsFolderPath As Boolean = SubFolder.EndsWith("\")
                    If IsFolderPath Then
                        SubFolder &= "*"
                    End If

                    ' When one valid path or fewer is left and the relation lacks enough paths,
                    ' the row is parked rather than submitted.
                    If Rel.Roots.NumValidPaths <= 1 AndAlso Rel.NotEnoughPaths(True) Then
                        '(Main loop checks for enough paths for a thinning scan)
                        cSPI.cSPILog.InsertMsg("Ignoring queue record because there are not enough paths for a productive scan. ", True)
                        'Do not make a fresh retry at minimum retry. If the reason is from being disconnected for backup, just let the retry have its natural due date.
                        If QScan.WhenToScan <= Date.UtcNow Then
                            ' QScan was read with AsNoTracking, so this assignment changes only
                            ' the in-memory copy. The database update below stores DBDateSafeMax.
                            QScan.WhenToScan = Date.UtcNow.AddSeconds(Globals.PathRetryWait)
                        End If
                        'QMgr doesn't know about this, remove any small queue xref and reload.
                        Using CDB As SureSyncEntities = Globals.cSyncDBAccess.CreateDBContext()
                            ' The row is parked at DBDateSafeMax, which LoadQueuedScans filters
                            ' out, so it is not reloaded until something makes it due again, such
                            ' as LoadQueuedRetriesForJobSet or RetryAllDelayedScans. Clearing the
                            ' cache forces the next GetNextScan to reread the table without this
                            ' row.
                            Globals.cSyncDBAccess.ExecuteSqlCommand(CDB, "Update QueuedScans Set WhenToScan=@P0 Where QueuedScanId=@P1 ", DBDateSafeMax, QScan.QueuedScanId)
                            ' ClearScanCache takes the same lock, which this method already holds.
                            ClearScanCache()
                            Continue While
                        End Using
                    End If

                    'Convert reason to event for no signaled event.  Then get ready to log the queuing
                    Dim ChangeEvent As MonitorChangeEvents = MonitorChangeEvents.mceNone
                    Select Case CType(.ScanReason, ScanReasons)
                        Case ScanReasons.srMustScanFolderOnly
                            'Make this one a non-nesting request
                            ChangeEvent = MonitorChangeEvents.mceJustScan
                    End Select
                    Dim RetryEventCategory As EventCategory = Globals.EventCategoryFromScanReason(CType(.ScanReason, ScanReasons))
                    Dim RequestFlags As FileTaskRequest.RequestFlags = Globals.RequestFlagsFromScanReason(CType(.ScanReason, ScanReasons))

                    'Check for work conflicts
                    Dim ScanFileName As String = cSPI.SPI_GetFileFromPath(SubFolder)
                    ' The file part is cut off the end to leave the folder. For example, if the
                    ' file part of "\DOCS\*" is "*", ScanSubfolder is "\DOCS\".
                    Dim ScanSubfolder As String = Left(SubFolder, Len(SubFolder) - Len(ScanFileName))

                    ' A match that carries this row's own QueuedScanId means the row is already
                    ' queued, so nothing is done and the row stays in the table.
                    Dim MatchingQID As Guid = Globals.cQueueMgr.JrnlItemAlreadyQueued(IdxRel, SubFolder, .WhenToScan)
                    If MatchingQID <> Guid.Empty Then
                        'Nothing to do on insert, already queued. 
                        'Delete this one from the scan list.
                        If cSPI.cSPILog.LogIsActive Then
                            cSPI.cSPILog.InsertMsg($"Skipping journal item that is already queued. IdxRel={IdxRel}, Path={SubFolder}, MatchingQID={MatchingQID}" & vbCrLf & $"Scheduled DB WhenToScan.ToLocalTime={ .WhenToScan.ToLocalTime:yyyy-MM-dd HH:mm:ss}, QueuedScanId={ .QueuedScanId}", True)
                        End If
                        ' Another journal item already covers this path. That item's row is marked
                        ' qsf_ClosedTaskPending and this duplicate row is deleted, so the path is
                        ' queued once.
                        If .QueuedScanId <> MatchingQID Then
                            Using CDB As SureSyncEntities = Globals.cSyncDBAccess.CreateDBContext()
                                'Retire by making the DB record same as the queued record (QMgr has to be careful not to update the db record).
                                Globals.cSyncDBAccess.ExecuteSqlCommand(CDB, "Update QueuedScans Set Flags=Flags | @P0 Where QueuedScanId=@P1 ", CInt(QueuedScan_Flags.qsf_ClosedTaskPending), MatchingQID)
                                'Remove it from the scan table so it doesn't get re-read (update is to keep it from getting read again while we disconnected)
                                Globals.cSyncDBAccess.ExecuteSqlCommand(CDB, "Delete QueuedScans Where QueuedScanId=@P0 ", .QueuedScanId)
                                'Update the status info
                                If .RelativeScanPath.EndsWith("\") Then
                                    ' Only folder scans that the folder counter includes, not
                                    ' must-scan and due within a day, are taken off it.
                                    If .ScanReason <> ScanReasons.srMustScanFolder AndAlso .ScanReason <> ScanReasons.srMustScanFolderSub Then
                                        If .WhenToScan < Date.UtcNow.AddDays(1) Then
                                            'Folder scans and non-immediate ones were not loaded from db.  Unless it was deferred due to a file, it's being skipped.
                                            _NumFolderScansQueued -= 1
                                            Globals.cProgress.UpdateQueuedFolderScans(NumFolderScansQueued)

                                            'Maximize chance of showing pending scans on UI
                                            s_ScanCountEndDate = DBDateZero
                                            'Reload
                                            ClearScanCache()
                                        End If
                                    End If
                                Else
                                    _NumRetriesQueued -= 1
                                    Globals.cProgress.RetryCountChanged()
                                End If

                            End Using
                        End If
                    Else
                        '--------------------------------------
                        'Keep of the memory image of active queue work.  
                        'QMgr has to be careful not to update the db record
                        '--------------------------------------
                        Dim ScanKey As String = IdxRel.ToString & "|" & .RelativeScanPath
                        ' While the queue manager holds this relation and path, the row is parked
                        ' at DBDateSafeMax rather than queued a second time. ReleaseDelayedScan
                        ' and RetryAllDelayedScans bring parked rows back.
                        If Globals.cQueueMgr.NodeInUse(ScanKey, False) Then
                            Using CDB As SureSyncEntities = Globals.cSyncDBAccess.CreateDBContext()
                                'Push it out so it doesn't get re-read while the node is in use
                                Globals.cSyncDBAccess.ExecuteSqlCommand(CDB, "Update QueuedScans Set WhenToScan=@P0 Where QueuedScanId=@P1 ",
                                                                        DBDateSafeMax, QScan.QueuedScanId)
                                Continue While
                            End Using
                        End If
                        Dim WhenToProcess As Date = .WhenToScan
                        ' A wildcard folder scan starts at once when no lock closes are pending.
                        ' Both fixed values lie in the past, and the root folder "\" gets the
                        ' earlier one, so it sorts ahead of other folder scans.
                        If Globals.cQueueMgr.PendingLockCloses = 0 _
                          AndAlso ScanFileName = "*" Then
                            'Force folder scan immediate if nothing waiting on it.
                            If ScanSubfolder = "\" Then
                                WhenToProcess = #1/2/2002#
                            Else
                                WhenToProcess = #3/1/2002#
                            End If
                        End If

                        '--------------------------------------
                        'Inject a queue journal item to make the work appear connected
                        '--------------------------------------
                        Dim NewJrnlItem As FileTaskRequest =
                            Globals.cSyncWatch.CreateJrnlWorkItem(Rel, .TriggerRootPathId, ScanSubfolder, ScanFileName, IsFolderPath,
                                                                    WhenToProcess, WhenToProcess,
                                                                    USN_ReasonCodes.BasicInfoChange Or USN_ReasonCodes.SecurityChange,
                                                                    RetryEventCategory, New FRN With {.FRN1 = 0, .FRN2 = 0}, 0, .QueuedScanId, False, 0,
                                                                    RequestFlags)
                        NewJrnlItem.FromQueuedScan = True

                        '121714 Where during a caught up rescan, where the Folder\* scan was already current.  All we're doing here is a checksum change that has no effect on other roots.
                        'The pending folder scan had to be reinstate in the DB so it was not lost.  Then in the caught up scan, it bubbled up to the top of the list.
                        If .ScanReason = ScanReasons.srUserScanRequested AndAlso .RelativeScanPathKey = "\" Then
                            ' QueuePriority belongs to the journal item and is separate from the
                            ' QueuedScans Priority column used to order loading.
                            NewJrnlItem.QueuePriority = 30
                        End If

                        ' Retry counts carry over only for file requests. Folder scans start with
                        ' fresh counts.
                        If Not NewJrnlItem.IsFolderScan Then
                            NewJrnlItem.FileRetriesAttempted = CInt(.RetryCount)
                            NewJrnlItem.OpenRetriesAttempted = CInt(.OpenRetryCount)
                        End If

                        If Globals.cQueueMgr.QueueJrnlWork(NewJrnlItem, False, False) Then
                            JrnlCount = Globals.cQueueMgr.JrnlWorkQueueCount(LowJrnlDate)

                            If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg(
                            String.Format("--> Queuing from QueuedScan. RelationId={0}, SubPath={1}, WhenToScan.ToLocalTime={2:yyyy-MM-dd HH:mm:ss}, RetryReason={3}",
                                           .RelationId, SubFolder, .WhenToScan.ToLocalTime, RetryEventCategory) _
                          & vbCrLf _
                          & String.Format("ChangeEvent={0}, JrnlWorkQueueCount={1:n0}, QID={2}, RequestId={3}", ChangeEvent.ToString,
                                          JrnlCount, NewJrnlItem.QID.ToString, NewJrnlItem.RequestId.ToString), True)

                            'Only keep loading while the queued work is due now or a non-nesting scan
                            If Not (WhenToProcess <= Date.UtcNow OrElse ChangeEvent = MonitorChangeEvents.mceJustScan) Then
                                Exit While
                            End If
                        Else
                            If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg(
                                String.Format("Ignoring duplicate entry for RelationId={0},Subfolder={1}",
                                               .RelationId, SubFolder), True)
                            '--------------------------------------
                            'Remove from the database queued scan list.  
                            'Too much activity to keep in queue too much of a problem to maintain
                            'Push it out so it doesn't get read & retried until there's more room for processing.
                            '--------------------------------------
                            Using CDB As SureSyncEntities = Globals.cSyncDBAccess.CreateDBContext()
                                ' A refused item is pushed ten minutes out rather than deleted, so
                                ' the scan is kept. Clearing the cache drops it from the in-memory
                                ' batch.
                                Globals.cSyncDBAccess.ExecuteSqlCommand(CDB,
                                    "Update QueuedScans Set WhenToScan=@P0 Where QueuedScanId=@P1 ",
                                     Date.UtcNow.AddMinutes(10), QScan.QueuedScanId)
                                ClearScanCache()
                            End Using
                            NewJrnlItem = Nothing
                        End If
                    End If
                End With   'WITH QScan

            End While

            ' NextQueuedScanDate takes s_LockQueuedScans again and may load a fresh batch from the
            ' database.
            If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg(String.Format("NextQueuedScanDate.ToLocalTime={0:yyyy-MM-dd HH:mm:ss}", NextQueuedScanDate.ToLocalTime), True)

        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            Throw
        Finally
            'Current queued journal counts
            JrnlCount = Globals.cQueueMgr.JrnlWorkQueueCount(LowJrnlDate)

            cSPI.SPIExit(IdxProc)
            s_LockQueuedScans.ReleaseMutex()
        End Try
    End Sub
    ''' <summary>
    ''' Load currently delayed queued records
    ''' </summary>
    ''' <remarks>BLOCKING: Acquires lock</remarks>
    Friend Shared Sub LoadQueuedRetriesForJobSet()
        Dim IdxProc As Integer

        Try
            IdxProc = cSPI.SPIEnter(ModuleName & "." & MethodBase.GetCurrentMethod.Name, EnterExitTraceLevels.LogOnly)

            s_LockQueuedScans.WaitOne()

            Using CDB As SureSyncEntities = Globals.cSyncDBAccess.CreateDBContext() 'No changes to db
                For Each Rel In Globals.JobSet.InitializedJobs
                    'Reduce scans only if we have all archive and source valid paths
                    If Rel.Roots.NumValidPaths = Rel.Roots.RootPathDictionary.Count Then
                        ' Only relations with every root path valid are released.
                        ' srReconnectedSubScan rows and rows parked at DBDateSafeMax become due
                        ' now.
                        If Globals.cSyncDBAccess.ExecuteSqlCommand(CDB, "Update QueuedScans Set WhenToScan=@P0 Where RelationId=@P1 and (ScanReason=@P2 or WhenToScan=@P3) " _
                                                                       , Date.UtcNow, Rel.RelationId, CInt(ScanReasons.srReconnectedSubScan), DBDateSafeMax) > 0 Then
                            ' The cache is cleared only when rows changed, so the next load sees
                            ' the newly due rows.
                            ClearScanCache()
                        End If
                    End If
                Next
            End Using

        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            Throw
        Finally
            cSPI.SPIExit(IdxProc)
            s_LockQueuedScans.ReleaseMutex()
        End Try
    End Sub

    ''' <summary>
    ''' Queue a scan request for later.  
    ''' </summary>
    ''' <param name="RelId">Relation Id</param>
    ''' <param name="ScanPath">Subfolder or file name to scan</param>
    ''' <param name="FolderId">Folder to scan</param>
    ''' <param name="WhenToScan">Date and time to process the request</param>
    ''' <param name="ScanReason">Reason code for the change event to be generated</param>
    ''' <param name="TriggerRootPathId">Root path causing the scan</param>
    ''' <param name="ScanFlags">Behavior of the scan</param>
    ''' <param name="RetryCount">Number of retries attempted if this is a file retry</param>
    ''' <param name="OpenRetryCount">Number of retries attempted due to an open deny file lock</param>
    ''' <remarks>No throw.  Blocking. Acquires lock</remarks>
    Public Shared Sub QueueScanRequest(RelId As Integer, ScanPath As String, FolderId As Long,
                                       WhenToScan As Date, ScanReason As ScanReasons, TriggerRootPathId As Guid,
                                       ScanFlags As QueuedScan_Flags,
                                       Optional RetryCount As Int16 = 0, Optional OpenRetryCount As Int16 = 0)
        Dim IdxProc As Integer
        Try
            IdxProc = cSPI.SPIEnter(ModuleName & ".QueueScanRequest", EnterExitTraceLevels.LogOnly)

            s_LockQueuedScans.WaitOne()

            'Look for and remove conflicts at load time on demand
            Dim ScanKey As String = ScanPath.ToUpperInvariant
            ' Rows are found through RelativeScanPathKey, the first s_MaxScanKeyLength characters
            ' of the upper-cased path, and then confirmed on the full RelativeScanPath. With the
            ' default of 400, a 450-character path keys on its first 400 characters, so two long
            ' paths with the same start share a key and are told apart only by the full path.
            Dim ScanKeyTrunc As String = Left(ScanKey, s_MaxScanKeyLength)

            Using CDB As SureSyncEntities = Globals.cSyncDBAccess.CreateDBContext()
                'LINQ working set will process multiple items more than once and they will start accumulating
                Dim ExistingScan As QueuedScan = EntityHelper.ExecuteLinqQuery(Function() _
                    (From s In CDB.QueuedScans
                     Where s.RelationId = RelId AndAlso
                        s.RelativeScanPathKey = ScanKeyTrunc AndAlso
                        s.RelativeScanPath = ScanKey
                     Select s).FirstOrDefault, "ExistingScan")

                If ExistingScan IsNot Nothing Then
                    If cSPI.cSPILog.LogIsActive Then
                        cSPI.cSPILog.InsertMsg($"New ScanReason={ScanReason}, WhenToScan.ToLocalTime={WhenToScan.ToLocalTime:yyyy-MM-dd HH:mm:ss}" & Environment.NewLine _
                        & $"    Existing ScanReason={CType(ExistingScan.ScanReason, ScanReasons)}, WhenToScan.ToLocalTime={ExistingScan.WhenToScan.ToLocalTime:yyyy-MM-dd HH:mm:ss}", True)
                    End If


                    'Don't allow change of scan reason for user request to be overridden by later requests.  You might hit the minimum retry time (8 seconds) and miss the attention request
                    If ScanReason = ScanReasons.srMustScanFolder OrElse
                        ScanReason = ScanReasons.srMustScanFolderSub Then
                        If ScanReason <> ExistingScan.ScanReason Then
                            If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg("Ignoring conflicting scan request. ", True)
                            ' This early exit skips the save, so the existing row keeps its
                            ' must-scan reason and time. The Finally block still releases the
                            ' lock.
                            Exit Sub 'No point in changing schedule, not expected to be used for most urgent retries that need less than default 8 second retry.
                        End If
                    End If

                    'Just update the time in case of change.
                    '-- If it is due right away then move the date up in the case of a change also.
                    '-- otherwise just let the first detection win.
                    If WhenToScan < Date.UtcNow.AddMinutes(5) OrElse
                            WhenToScan < ExistingScan.WhenToScan OrElse
                            ExistingScan.ScanReason = ScanReasons.srMustScanFolder OrElse
                            ExistingScan.ScanReason = ScanReasons.srMustScanFolderSub Then

                        ' OrigWhenToScan is reset together with WhenToScan, so both show the
                        ' latest accepted schedule.
                        Dim OldWhenToScan As Date = ExistingScan.WhenToScan
                        ExistingScan.WhenToScan = WhenToScan
                        ExistingScan.OrigWhenToScan = WhenToScan
                        ExistingScan.ScanReason = CType(ScanReason, Short)

                        'Watchdog update
                        'Does db query count? If they query again due to reaching the end of the queue,
                        'this would not update the counter unless it got reset to min.
                        If WhenToScan <= s_ScanCountEndDate AndAlso OldWhenToScan > s_ScanCountEndDate Then
                            ' The pending count goes up only when the change moves the row from
                            ' outside the current count window (after s_ScanCountEndDate) into it.
                            ' A row already inside the window is already counted.
                            s_NumPendingScans += 1
                        End If
                    End If

                    ' The new flags are merged into the stored ones, and qsf_ClosedTaskPending is
                    ' added while the queue manager still uses the row's QID. The merged value is
                    ' written only when it differs from the stored flags.
                    Dim fl As Integer = ExistingScan.Flags Or CType(ScanFlags, Integer)
                    If Globals.cQueueMgr.QIDInUse(ExistingScan.QueuedScanId) Then fl = fl Or CType(QueuedScan_Flags.qsf_ClosedTaskPending, Integer)
                    If fl <> ExistingScan.Flags Then ExistingScan.Flags = fl
                    ' For folder paths the reason set above is kept. Only file retries take the
                    ' newer reason here.
                    If ScanReason <> ExistingScan.ScanReason AndAlso Not ScanPath.EndsWith("\") Then
                        ExistingScan.ScanReason = CType(ScanReason, Short) 'Don't allow reason change in folder scan requests
                    End If
                    If RetryCount <> ExistingScan.RetryCount Then ExistingScan.RetryCount = RetryCount
                    If OpenRetryCount <> ExistingScan.OpenRetryCount Then ExistingScan.OpenRetryCount = OpenRetryCount

                    ' This check only chooses the log text. Changes are written by SaveChanges
                    ' further down.
                    If CDB.Entry(ExistingScan).State <> EntityState.Unchanged Then
                        If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg("Updating: " & ExistingScan.ToString, True)
                    Else
                        If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg("Existing kept: " & ExistingScan.ToString, True)
                    End If

                Else

                    ' New rows get Priority 100. LoadQueuedScans orders by Priority, so a row with
                    ' a lower value is loaded ahead of these.
                    Dim NewScan As New QueuedScan With
                                {
                                    .QueuedScanId = Guid.NewGuid,
                                    .RelationId = RelId,
                                    .FolderId = FolderId,
                                    .ScanReason = CType(ScanReason, Short),
                                    .RelativeScanPath = ScanKey,
                                    .RelativeScanPathKey = ScanKeyTrunc,
                                    .Flags = CType(ScanFlags, Integer),
                                    .WhenToScan = WhenToScan,
                                    .OrigWhenToScan = WhenToScan,
                                    .RetryCount = RetryCount,
                                    .OpenRetryCount = OpenRetryCount,
                                    .Priority = 100,
                                    .TriggerRootPathId = TriggerRootPathId
                                }

                    If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg("Adding: " & NewScan.ToString, True)

                    'Insert the record
                    CDB.QueuedScans.Add(NewScan)
                    'Watchdog update
                    If WhenToScan <= s_ScanCountEndDate Then
                        s_NumPendingScans += 1
                    End If

                    ' This counter and the one below track the filters in NumFolderScansQueued and
                    ' NumRetriesQueued: folder paths ending in "\", not a must-scan reason, and
                    ' due within one day, against every other path. Change the filters and these
                    ' increments together.
                    If ScanKey.EndsWith("\") Then
                        If ScanReason <> ScanReasons.srMustScanFolder AndAlso
                                ScanReason <> ScanReasons.srMustScanFolderSub Then
                            If WhenToScan < Date.UtcNow.AddDays(1) Then
                                'Folder scans and non-immediate ones are not loaded from db
                                'So UI signal does not get triggered automatically
                                _NumFolderScansQueued += 1
                                Globals.cProgress.UpdateQueuedFolderScans(NumFolderScansQueued)
                            End If
                        End If
                    Else
                        _NumRetriesQueued += 1
                        Globals.cProgress.RetryCountChanged()
                    End If ' ScanKey.EndsWith("\")

                    If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg(String.Format("NumFolderScansQueued={0:n0}, NumRetriesQueued={1:n0}", NumFolderScansQueued, NumRetriesQueued), True)


                    'Handle deletes of more specific entries or superseded scans for sub folders (\Projects is not superseded by \), but sub scans of a file retry are not conflicting.
                    Dim DeleteCount As Integer = 0
                    If ScanKey.EndsWith("\") Then
                        Dim CIQScans As IQueryable(Of QueuedScan) = (From qs In CDB.QueuedScans.AsNoTracking
                                       Where qs.RelationId = RelId AndAlso
                                           qs.ScanReason <> ScanReasons.srCreatePairFromFolderFile
                                       Select qs)

                        ' A full-sub scan replaces every queued row below it. For example, a new
                        ' "\PROJECTS\" deletes "\PROJECTS\A\" and "\PROJECTS\A\X.TXT" but not
                        ' itself. Any other folder scan replaces only earlier rows for the same
                        ' FolderId. srCreatePairFromFolderFile rows are never removed here.
                        If (ScanFlags And QueuedScan_Flags.qsf_FullSub) <> 0 Then
                            ' A key shorter than s_MaxScanKeyLength is the whole path, so a prefix
                            ' match on RelativeScanPathKey finds every descendant. At exactly that
                            ' length the key may be cut off, so descendants share the same key and
                            ' must be matched on the full RelativeScanPath. A path of exactly 400
                            ' characters also takes the second branch.
                            If Len(ScanKeyTrunc) < s_MaxScanKeyLength Then
                                'Delete less common child subfolders of the new record
                                CIQScans = (From r In CIQScans
                                            Where r.RelativeScanPathKey.StartsWith(ScanKeyTrunc) AndAlso
                                                  r.RelativeScanPathKey <> ScanKeyTrunc
                                            Select r)
                            Else
                                'If key is truncated don't waste time
                                CIQScans = (From r In CIQScans
                                            Where r.RelativeScanPathKey = ScanKeyTrunc AndAlso
                                                  r.RelativeScanPath.StartsWith(ScanKey) AndAlso
                                                  r.RelativeScanPath <> ScanKey
                                            Select r)
                            End If
                        Else
                            'Other scans of the same folder are superseded
                            CIQScans = (From r In CIQScans
                                        Where r.FolderId = NewScan.FolderId AndAlso
                                              r.QueuedScanId <> NewScan.QueuedScanId
                                        Select r)
                        End If

                        ' This query runs before SaveChanges, so the new row, which is only added
                        ' to the context, is not in the result. The FolderId branch also excludes
                        ' it by id.
                        Dim ScansToDelete As List(Of QueuedScan) = EntityHelper.ExecuteLinqQuery(Function() _
                            CIQScans.Select(Function(r) r).ToList, "ScansToDelete")

                        'Save any changes to records otherwise connectivity will state bounce
                        Globals.cSyncDBAccess.SaveChanges(CDB)

                        For Each Conflict In ScansToDelete
                            If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg("Deleting: " & Conflict.ToString, True)
                            ' The deletes go through raw SQL, so the context never tracks the
                            ' removed rows. DeleteCount sums the rows the database reports, which
                            ' can be fewer than ScansToDelete if a row has already gone.
                            DeleteCount += Globals.cSyncDBAccess.ExecuteSqlCommand(CDB,
                                "Delete QueuedScans Where QueuedScanId = @P0 ",
                                Conflict.QueuedScanId)
                            If Conflict.RelativeScanPath.EndsWith("\") Then
                                If Conflict.ScanReason <> ScanReasons.srMustScanFolder AndAlso
                                        Conflict.ScanReason <> ScanReasons.srMustScanFolderSub Then
                                    If Conflict.WhenToScan < Date.UtcNow.AddDays(1) Then
                                        'Folder scans and non-immediate ones are not loaded from db
                                        'So UI does not get triggered automatically
                                        _NumFolderScansQueued -= 1
                                    End If
                                End If
                            Else
                                _NumRetriesQueued -= 1
                                Globals.cProgress.RetryCountChanged()
                            End If
                        Next
                        Globals.cProgress.UpdateQueuedFolderScans(NumFolderScansQueued)
                        ' A delete resets both the count window and the in-memory cache, so the
                        ' next reads recount from the database.
                        If DeleteCount > 0 Then
                            'Need the grid to reload to avoid Entity Framework FK constraint when user creates a scan in the same run.
                            s_ScanCountEndDate = DBDateZero
                            ClearScanCache()
                        End If
                    End If
                End If 'ExistingScan Is Nothing

                Globals.cSyncDBAccess.SaveChanges(CDB)

                'No scan lists have been processed yet
                s_MoreScansPossible = True
            End Using

            ' A queued root scan "\" ends the relation's first-use state.
            If ScanPath = "\" Then
                'Clear FirstUse case once a root path is scanned.
                Dim Rel As JobItem = Globals.JobSet.JobItemForRelationId(RelId)
                If Rel IsNot Nothing Then
                    Rel.ClearFirstUse()
                End If
            End If

        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            Throw
        Finally
            ' NumPendingScans may query the database here when the 30-second window has expired.
            If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg(String.Format("NumPendingScans={0:n0}, s_ScanCountEndDate.ToLocalTime={1:yyyy-MM-dd HH:mm:ss}", NumPendingScans(False), s_ScanCountEndDate.ToLocalTime), True)
            cSPI.SPIExit(IdxProc)
            s_LockQueuedScans.ReleaseMutex()
        End Try
    End Sub
    ''' <summary>
    ''' Generate scan from FTR
    ''' </summary>
    ''' <param name="ftRequest"></param>
    ''' <param name="ScanReason">Reason to generate (required for scans)</param>
    ''' <param name="NewWhenToProcess">Time code for insertion</param>
    '''<remarks>No throw</remarks>
    Public Shared Sub CreateScanFromFileTaskRequest(ftRequest As FileTaskRequest, ScanReason As ScanReasons, Optional NewWhenToProcess As Date? = Nothing)
        Dim lProc As Integer

        Try
            lProc = cSPI.SPIEnter(ScanManager.ModuleName & "." & MethodBase.GetCurrentMethod.Name, EnterExitTraceLevels.LogOnly)

            ' A missing or DBDateZero NewWhenToProcess means the request's own WhenToProcess is
            ' used.
            If Not NewWhenToProcess.HasValue Then NewWhenToProcess = DBDateZero

            Dim NI As NodeItem
            Dim Rel As JobItem = Globals.JobSet(ftRequest.IdxRel, False)

            NI = Rel.FindNodeItemForSubfolder(ftRequest.Subfolder, False, False)
            Dim fl As QueuedScan_Flags
            Dim ScanKey As String = ftRequest.Subfolder
            ' A file that is not a wildcard is keyed by subfolder plus file name. A folder scan is
            ' keyed by the subfolder with qsf_FullSub. A wildcard file request is keyed by the
            ' subfolder alone with no flags.
            If Not ftRequest.IsFolderScan AndAlso Not ftRequest.PrimaryFileName.EndsWith("*") Then
                ScanKey &= ftRequest.PrimaryFileName
            ElseIf ftRequest.IsFolderScan Then
                fl = fl Or QueuedScan_Flags.qsf_FullSub
            End If

            Dim SaveWhenToProcess As Date = ftRequest.WhenToProcess
            If NewWhenToProcess <> DBDateZero Then
                SaveWhenToProcess = NewWhenToProcess.Value
            End If

            ' Times earlier than DBDateZero are raised to DBDateZero before they are stored.
            If SaveWhenToProcess < DBDateZero Then
                cSPI.cSPILog.InsertMsg("Invalid WhenToProcess date corrected. " & vbCrLf _
                  & ftRequest.ToString, True)
                SaveWhenToProcess = DBDateZero
            End If

            ' srNone is replaced with the reason derived from the request flags.
            If ScanReason = ScanReasons.srNone Then ScanReason = Globals.ScanReasonFromRequestFlags(ftRequest.Flags)

            Dim srcPathId As Guid = Guid.Empty
            ' The trigger index is bounds-checked against ActionPaths. Otherwise the trigger stays
            ' Guid.Empty, and ReportRetriesForNextSchedule skips such rows.
            If ftRequest.TriggerPathIdx >= 0 AndAlso
                                    ftRequest.ActionPaths IsNot Nothing AndAlso
                                    ftRequest.TriggerPathIdx <= UBound(ftRequest.ActionPaths) Then

                Dim t As ActionPath = ftRequest.ActionPaths(ftRequest.TriggerPathIdx)
                Dim Fil As String = t.NewFileName
                Dim IdxRP As Integer = t.RootIndex
                srcPathId = RootPathItem.s_RootPathFromRootIndex(IdxRP).RootPathId

            End If

            'Queue the scan request for the FTR action paths, retry count is not transferred for further retries.
            QueueScanRequest(Rel.RelationId, ScanKey, NI.FolderId, SaveWhenToProcess, ScanReason, srcPathId, fl, CShort(ftRequest.FileRetriesAttempted), CShort(ftRequest.OpenRetriesAttempted))

        Catch ex As Exception
            SPI_AssertNotify(ex)
        Finally
            cSPI.SPIExit(lProc)
        End Try
    End Sub

    ''' <summary>
    ''' Return an approximate number of queued scans pending to progress to the operator.
    ''' </summary>
    ''' <param name="Force">Force db reload right away</param>
    ''' <returns>Number of queued folder scans</returns>
    Public Shared Function NumPendingScans(Optional Force As Boolean = False) As Integer
        ' The count is cached for 30 seconds. s_ScanCountEndDate is moved forward before the
        ' query, so at time T it counts rows due by T plus 30 seconds. DBDateZero or Force makes
        ' the next call query again.
        If Date.UtcNow >= s_ScanCountEndDate OrElse Force Then
            s_ScanCountEndDate = Date.UtcNow.AddSeconds(30)
            Using CDB As SureSyncEntities = Globals.cSyncDBAccess.CreateDBContext()
                s_NumPendingScans = EntityHelper.ExecuteLinqQuery(Function() _
                        (From r In CDB.QueuedScans.AsNoTracking
                         Where Globals.JobSet.RelationIdList.Contains(r.RelationId) AndAlso
                           r.WhenToScan <= s_ScanCountEndDate
                         Select r).Count, "s_NumPendingScans")
            End Using
        End If
        Return s_NumPendingScans
    End Function

    ''' <summary>
    ''' Removes scan rows based on deleted subfolder scans that replace a folder scan
    ''' </summary>
    ''' <param name="Subfolder">Subfolder containing scans to delete </param>
    ''' <param name="RelId">Relation id to link to active job</param>
    ''' <remarks>No Throw</remarks>
    Friend Shared Sub DeleteSubfolderScans(Subfolder As String, RelId As Integer)
        Dim IdxProc As Integer
        Try
            IdxProc = cSPI.SPIEnter(ModuleName & "." & MethodBase.GetCurrentMethod.Name, EnterExitTraceLevels.LogOnly)

            ' Keys are upper-cased and end in "\", to match how QueueScanRequest stores folder
            ' rows.
            Dim ScanKey As String = Subfolder.ToUpperInvariant
            If Not ScanKey.EndsWith("\") Then ScanKey &= "\"
            Dim ScanKeyTrunc As String = Left(ScanKey, s_MaxScanKeyLength)

            Using CDB As SureSyncEntities = Globals.cSyncDBAccess.CreateDBContext()
                Dim ScanQuery As IQueryable(Of QueuedScan) = (From qs In CDB.QueuedScans
                         Where qs.RelationId = RelId
                         Select qs)

                ' Unlike QueueScanRequest, this keeps the folder's own row in the match, so it is
                ' deleted too.
                If Len(ScanKeyTrunc) < s_MaxScanKeyLength Then
                    'Delete less common child subfolders of the new record
                    ScanQuery = (From r In ScanQuery
                          Where r.RelativeScanPathKey.StartsWith(ScanKeyTrunc)
                          Select r)
                Else
                    'If key is truncated don't waste time
                    ScanQuery = (From r In ScanQuery
                         Where r.RelativeScanPathKey = ScanKeyTrunc AndAlso
                               r.RelativeScanPath.StartsWith(ScanKey)
                          Select r)
                End If

                Dim ScansToDelete As List(Of QueuedScan) = EntityHelper.ExecuteLinqQuery(Function() _
                    ScanQuery.Select(Function(r) r).ToList, "ScansToDelete")

                For Each Conflict In ScansToDelete
                    If Conflict.RelativeScanPath.EndsWith("\") Then
                        If Conflict.ScanReason <> ScanReasons.srMustScanFolder AndAlso
                                Conflict.ScanReason <> ScanReasons.srMustScanFolderSub Then
                            If Conflict.WhenToScan < Date.UtcNow.AddDays(1) Then
                                'Folder scans and non-immediate ones are not loaded from db
                                'So UI does not get triggered automatically
                                _NumFolderScansQueued -= 1
                            End If
                        End If
                    Else
                        _NumRetriesQueued -= 1
                        Globals.cProgress.RetryCountChanged()
                    End If
                    If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg("Deleting: " & Conflict.ToString, True)
                    CDB.QueuedScans.Remove(Conflict)
                Next
                ' The counters are adjusted before the save. Progress and cache are refreshed only
                ' if rows were actually removed.
                If Globals.cSyncDBAccess.SaveChanges(CDB) > 0 Then
                    Globals.cProgress.UpdateQueuedFolderScans(NumFolderScansQueued)
                    s_ScanCountEndDate = DBDateZero
                    'Need the grid to reload to avoid Entity Framework FK constraint when user creates a scan in the same run.
                    ClearScanCache()
                End If
            End Using
        Catch ex As Exception
            SPI_AssertNotify(ex)
        Finally
            cSPI.SPIExit(IdxProc)
        End Try
    End Sub

    ''' <summary>
    ''' Mark retry scan requests as due next schedule interval if not watched
    ''' </summary>
    ''' <remarks>BLOCKING: Acquires lock</remarks>
    Public Shared Sub RetryAllDelayedScans()
        Dim IdxProc As Integer

        Try
            IdxProc = cSPI.SPIEnter(ModuleName & "." & MethodBase.GetCurrentMethod.Name, EnterExitTraceLevels.LogOnly)

            s_LockQueuedScans.WaitOne()

            Using CDB As SureSyncEntities = Globals.cSyncDBAccess.CreateDBContext()
                'Clear scan time so we don't miss anything.
                ClearScanCache()

                ' Rows parked at DBDateSafeMax become due at the database's current UTC time, one
                ' relation at a time.
                For Each RelId In Globals.JobSet.RelationIdList
                    Globals.cSyncDBAccess.ExecuteSqlCommand(CDB,
                        "Update QueuedScans Set WhenToScan=GetUTCDate() where WhenToScan=@P0 and RelationId=@P1 ",
                        DBDateSafeMax, RelId)
                Next
            End Using

        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            Throw
        Finally
            cSPI.SPIExit(IdxProc)
            s_LockQueuedScans.ReleaseMutex()
        End Try
    End Sub

    ''' <summary>
    ''' Post processing for queued scans on completion
    ''' </summary>
    ''' <param name="CompletedJrnlItem">Completed queue item</param>
    ''' <remarks>No Throw.  Blocking. Acquires lock</remarks>
    Public Shared Sub ProcessCompletedScan(CompletedJrnlItem As FileTaskRequest)

        Dim lProc As Integer

        Try
            lProc = cSPI.SPIEnter(ModuleName & "." & MethodBase.GetCurrentMethod.Name, EnterExitTraceLevels.LogOnly)

            s_LockQueuedScans.WaitOne()

            'Bookkeeping for the Node Item
            Dim Rel As JobItem = Globals.JobSet(CompletedJrnlItem.IdxRel, False)
            ' The next thinning time is saved only when every archive root was valid during the
            ' folder scan.
            If CompletedJrnlItem.IsFolderScan AndAlso Rel.HasArchiveRoots Then
                'Check whether the archive roots were all connected for the scan
                If Not (From r In Rel.Roots.RootPathDictionary.Values
                        Where r.IsArchiveRoot AndAlso Not r.IsValid
                        Select True).FirstOrDefault Then
                    Dim NI As NodeItem = Rel.FindNodeItemForSubfolder(CompletedJrnlItem.Subfolder, False, False)
                    If NI IsNot Nothing Then
                        NI.SaveNextArchiveThin()
                    End If
                End If
            End If

            'The scan table is not interlocked with QueueManager.
            If Not Globals.cQueueMgr.QIDInUse(CompletedJrnlItem) Then
                Using CDB As SureSyncEntities = Globals.cSyncDBAccess.CreateDBContext()
                    Dim ScanRow As QueuedScan = EntityHelper.ExecuteLinqQuery(Function() _
                          (From r In CDB.QueuedScans
                               Where r.QueuedScanId = CompletedJrnlItem.QID
                               Select r).FirstOrDefault, "ScanRow")

                    If ScanRow Is Nothing Then
                        If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg(String.Format("Failed to find QueuedScanId={0}", CompletedJrnlItem.QID), True)
                        ' This exit still runs the Finally block, which releases the lock and
                        ' refreshes the retry count.
                        Exit Sub
                    End If
                    ' Branch order matters. Disconnected roots park the row at DBDateSafeMax.
                    ' Otherwise a closed task that was pending clears the flag and makes the row
                    ' due now. Otherwise a ReQueueAsFull request makes it due in 10 seconds.
                    If (CompletedJrnlItem.Flags And FileTaskRequest.RequestFlags.ReQueueAsFull) <> 0 _
                      OrElse (ScanRow.Flags And CInt(QueuedScan_Flags.qsf_ClosedTaskPending)) <> 0 _
                      OrElse Rel.Roots.RootPathDictionary.Count <> Rel.Roots.NumValidPaths Then
                        'The retry in QueueManager did not timeout.  
                        'Make adjustment for next scheduled scan.
                        If Rel.Roots.RootPathDictionary.Count <> Rel.Roots.NumValidPaths Then
                            'This is not a scan-level retry.  Archive paths will disconnect. It doesn't make sense to drive its scans.
                            ScanRow.WhenToScan = DBDateSafeMax
                        ElseIf (ScanRow.Flags And CInt(QueuedScan_Flags.qsf_ClosedTaskPending)) <> 0 Then
                            'Remove flag, leave the scan pending.  We know it's pending, but didn't know the closed reopened before now.
                            ScanRow.Flags = ScanRow.Flags And Not CInt(QueuedScan_Flags.qsf_ClosedTaskPending)
                            ScanRow.WhenToScan = Date.UtcNow
                            ScanRow.OrigWhenToScan = ScanRow.WhenToScan
                            ClearScanCache()
                        Else
                            '121825 Don't show attention on next reconnected scan. Except when explicitly requested
                            'Very rare case where user created a file change due to full error
                            ScanRow.WhenToScan = Date.UtcNow.AddSeconds(10)
                            ClearScanCache()
                        End If
                        If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg("Updating: " & ScanRow.ToString, True)
                        Globals.cSyncDBAccess.SaveChanges(CDB)
                        Exit Sub
                    End If

                    'If the time is short, wait another retry cycle.
                    Dim MinWhen As Date = Date.UtcNow.AddSeconds(5)
                    If ScanRow.WhenToScan < MinWhen Then
                        'Not going to re-queue, retire the row
                        If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg("Deleting: " & ScanRow.ToString, True)
                        CDB.QueuedScans.Remove(ScanRow)
                        Globals.cSyncDBAccess.SaveChanges(CDB)

                        'Watchdog update
                        s_NumPendingScans -= 1
                        'Update the status
                        If ScanRow.RelativeScanPath.EndsWith("\") Then
                            If ScanRow.ScanReason <> ScanReasons.srMustScanFolder AndAlso
                                    ScanRow.ScanReason <> ScanReasons.srMustScanFolderSub Then
                                _NumFolderScansQueued -= 1
                                Globals.cProgress.UpdateQueuedFolderScans(NumFolderScansQueued)
                            End If
                        Else
                            _NumRetriesQueued -= 1
                            Globals.cProgress.RetryCountChanged()
                        End If

                        If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg(String.Format("NumFolderScansQueued={0:n0}, NumRetriesQueued={1:n0}", NumFolderScansQueued, NumRetriesQueued), True)
                    End If
                End Using
            End If

        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            Throw
        Finally
            ' Progress is told the retry count changed on every exit, including errors and early
            ' exits.
            Globals.cProgress.RetryCountChanged()

            cSPI.SPIExit(lProc)
            s_LockQueuedScans.ReleaseMutex()
        End Try
    End Sub

    ''' <summary>
    ''' Returns the retries with highest priority
    ''' </summary>
    ''' <returns>List of queued scans</returns>
    ''' <remarks>Caller has to retain the mutex</remarks>
    Public Shared Function GetTopRetries() As List(Of QueuedScan)
        'Note: The only rows that can get onto the top are retries
        Return (From s As QueuedScan In s_ScanQueue
         Where Not s.RelativeScanPath.EndsWith("\")
         Select s).ToList
    End Function
    ''' <summary>
    ''' Free all scans that may have been waiting for an idle folder to proceed.
    ''' </summary>
    ''' <param name="SubfolderKey">Subfolder of completed scan.</param>
    ''' <remarks>BLOCKING: Acquires lock</remarks>
    Friend Shared Sub ReleaseDelayedScan(RelItem As JobItem, SubfolderKey As String)
        Dim IdxProc As Integer

        Try
            IdxProc = cSPI.SPIEnter(ModuleName & "." & MethodBase.GetCurrentMethod.Name, EnterExitTraceLevels.LogOnly)

            s_LockQueuedScans.WaitOne()

            Using CDB As SureSyncEntities = Globals.cSyncDBAccess.CreateDBContext()
                Dim ScanKey As String = SubfolderKey.ToUpperInvariant
                Dim ScanKeyTrunc As String = Left(ScanKey, s_MaxScanKeyLength)

                ' Parked rows under SubfolderKey, matched by prefix on both the key and the full
                ' path, become due at the database's current UTC time.
                If Globals.cSyncDBAccess.ExecuteSqlCommand(CDB,
      "Update QueuedScans Set WhenToScan=GetUTCDate() Where RelationId=@P0 and WhenToScan=@P1 and RelativeScanPathKey like @P2 and RelativeScanPath like @P3 ",
      RelItem.RelationId, DBDateSafeMax, ScanKeyTrunc & "%", ScanKey & "%") > 0 Then
                    ' The cache is cleared only if rows were released.
                    ClearScanCache()
                End If
            End Using
        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            Throw
        Finally
            cSPI.SPIExit(IdxProc)
            s_LockQueuedScans.ReleaseMutex()
        End Try
    End Sub
    ''' <summary>
    ''' Generate a pending scan for subfolder errors that may get converted to warnings that have a schedule configured.
    ''' This must be done inside of initial scan for subfolder errors if they get converted to warnings.
    ''' </summary>
    Public Shared Sub ReportRetriesForNextSchedule()
        Dim IdxProc As Integer

        Try
            IdxProc = cSPI.SPIEnter(ModuleName & "." & MethodBase.GetCurrentMethod.Name, EnterExitTraceLevels.LogOnly)

            s_LockQueuedScans.WaitOne()

            ' Rows due within one day with a trigger root are reported, earliest first.
            Dim NextSchedule As Date = Date.UtcNow.AddDays(1)

            Using CDB As SureSyncEntities = Globals.cSyncDBAccess.CreateDBContext()
                Dim ScanList As List(Of QueuedScan) = EntityHelper.ExecuteLinqQuery(Function() _
                    (From r In CDB.QueuedScans.AsNoTracking
                     Where Globals.JobSet.RelationIdList.Contains(r.RelationId) AndAlso
                        r.WhenToScan < NextSchedule AndAlso
                        r.TriggerRootPathId <> Guid.Empty
                     Order By r.WhenToScan
                     Select r).ToList, "ScanList")
                For Each QS In ScanList
                    With QS
                        'Generate events only if a resolver path that  supports the events is a part of the scan.
                        Dim rP As RootPathItem = Nothing
                        ' Only trigger roots of the current job item produce events. Rows from
                        ' other relations are passed over.
                        If Globals.CurJobItem IsNot Nothing AndAlso Globals.CurJobItem.Roots.RootPathDictionary.TryGetValue(.TriggerRootPathId, rP) Then
                            Select Case CType(.ScanReason, ScanReasons)
                                Case ScanReasons.srMustScanFolder, ScanReasons.srMustScanFolderSub
                                    Continue For
                            End Select

                            ' Rows under the queue manager's temp folder are not reported.
                            If Not .RelativeScanPath.EndsWith(Globals.cQueueMgr.SureSyncTempFolder) Then
                                Dim RetryDesc As String = Globals.cProgress.DescribeRetry(QS)

                                'Type of retry
                                Dim wStatus As EventSeverity = EventSeverity.Warning
                                Dim ec As EventCategory = Globals.EventCategoryFromScanReason(CType(QS.ScanReason, ScanReasons))
                                ' Close, create-folder and move-folder retries are Attention. COM
                                ' and task-assignment retries are Information. All others stay
                                ' Warning.
                                Select Case ec
                                    Case EventCategory.Close,
                                        EventCategory.CreateFolder,
                                        EventCategory.MoveFolderInFolder
                                        wStatus = EventSeverity.Attention
                                    Case EventCategory.ComError,
                                        EventCategory.TaskAssignment
                                        wStatus = EventSeverity.Information
                                    Case EventCategory.FileRetry
                                        'Default as FileRetry
                                End Select
                                'Insert log event
                                cSPI.SPI_ErrClear()
                                Globals.cSyncCommon.LogEvent(wStatus, ec, RetryDesc & SPI_Msg(6176), Nothing, rP.Path & .RelativeScanPath, False,
                                    rP.ComServiceName, False, 0, 0, rP.RelItem.RelationId, False, True, Nothing, rP.RootPathId, 0,
                                    rP(False) & .RelativeScanPath, Nothing)
                            End If
                        End If 'TryGetValue
                    End With
                Next
            End Using

        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            Throw
        Finally
            cSPI.SPIExit(IdxProc)
            s_LockQueuedScans.ReleaseMutex()
        End Try
    End Sub

    ''' <summary>
    ''' Remove subfolder scan records from the queued scans table for the deleted folder records 
    ''' </summary>
    ''' <param name="Subfolder"></param>
    ''' <remarks>No Throw. Blocking: Acquires lock</remarks>
    Public Shared Sub DeleteScansForDeletedFolders(Subfolder As String)
        Dim IdxProc As Integer
        Try
            IdxProc = cSPI.SPIEnter(ModuleName & "." & MethodBase.GetCurrentMethod.Name, EnterExitTraceLevels.LogOnly)

            s_LockQueuedScans.WaitOne()

            Dim ScanKey As String = Subfolder.ToUpperInvariant
            If Not ScanKey.EndsWith("\") Then ScanKey &= "\"
            Dim ScanKeyTrunc As String = Left(ScanKey, s_MaxScanKeyLength)
            Using CDB As SureSyncEntities = Globals.cSyncDBAccess.CreateDBContext()
                ' Only rows of the current job item's relation are deleted, whatever relation the
                ' caller works on.
                Dim QK As IQueryable(Of QueuedScan) = (From qs In CDB.QueuedScans
                         Where qs.RelationId = Globals.CurJobItem.RelationId
                         Select qs)

                If Len(ScanKeyTrunc) < s_MaxScanKeyLength Then
                    'Delete less common child subfolders of the new record
                    QK = (From r In QK
                          Where r.RelativeScanPathKey.StartsWith(ScanKeyTrunc)
                          Select r)
                Else
                    'If key is truncated don't waste time
                    QK = (From r In QK
                          Where r.RelativeScanPathKey = ScanKeyTrunc AndAlso
                          r.RelativeScanPath.StartsWith(ScanKey)
                          Select r)
                End If

                Dim ScansToDelete As List(Of QueuedScan) = EntityHelper.ExecuteLinqQuery(Function() _
                    QK.Select(Function(r) r).ToList, "ScansToDelete")

                For Each Conflict In ScansToDelete
                    If Conflict.RelativeScanPath.EndsWith("\") Then
                        If Conflict.ScanReason <> ScanReasons.srMustScanFolder AndAlso
                                Conflict.ScanReason <> ScanReasons.srMustScanFolderSub Then
                            If Conflict.WhenToScan < Date.UtcNow.AddDays(1) Then
                                'Folder scans and non-immediate ones are not loaded from db
                                'So UI does not get triggered automatically
                                _NumFolderScansQueued -= 1
                            End If
                        End If
                    Else
                        _NumRetriesQueued -= 1
                        Globals.cProgress.RetryCountChanged()
                    End If
                    If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg("Deleting: " & Conflict.ToString, True)
                    CDB.QueuedScans.Remove(Conflict)
                Next
                If Globals.cSyncDBAccess.SaveChanges(CDB) > 0 Then
                    Globals.cProgress.UpdateQueuedFolderScans(NumFolderScansQueued)
                    s_ScanCountEndDate = DBDateZero
                    'Need the grid to reload to avoid Entity Framework FK constraint when user creates a scan in the same run.
                    ClearScanCache()
                End If
            End Using

        Catch ex As Exception
            SPI_AssertNotify(ex)
        Finally
            cSPI.SPIExit(IdxProc)
            s_LockQueuedScans.ReleaseMutex()
        End Try
    End Sub
    ''' <summary>
    ''' Check for a retry on this subfolder 
    ''' </summary>
    ''' <param name="RelId">Relation id of the scan.</param>
    ''' <param name="SubfolderPath">Subfolder path to check.  
    ''' WARNING: only retries in “next schedule” and so, “current scan cycle” appear in the ScanList.  
    '''          Those beyond the next schedule will not appear.  So false positives are possible in folder moves and deletes. 
    '''          But folder creates can use this to rule out subfolder scans.  That’s the case we had to worry about in 120925 (can’t create folder “1” until folder “1” is created before scanning it)
    '''          They should be deleted when the folder renames or deletes in that scenario anyway. </param>
    ''' <returns>True if retry</returns>
    ''' <remarks>Block on ScanList</remarks>
    Public Shared Function IsRetryPresent(RelId As Integer, SubfolderPath As String) As Boolean
        ' Stored paths are upper-cased by QueueScanRequest, so upper-casing here makes the match
        ' case-insensitive.
        Dim SearchPath As String = SubfolderPath.ToUpperInvariant 'Case insensitive

        ' This first checks the in-memory batch, then the database only while more rows may exist.
        ' Parked rows at DBDateSafeMax are not counted as present.
        Dim RetryPresent As Boolean = (From s In s_ScanQueue
                       Where (s.RelationId = RelId) _
                         AndAlso (s.RelativeScanPath = SearchPath) _
                       Select True).FirstOrDefault
        If Not RetryPresent AndAlso s_MoreScansPossible Then
            'Expensively Check the database
            Using CDB As SureSyncEntities = Globals.cSyncDBAccess.CreateDBContext()
                Dim SearchKey As String = Left(SearchPath, s_MaxScanKeyLength)
                RetryPresent = EntityHelper.ExecuteLinqQuery(Function() _
                (From r In CDB.QueuedScans.AsNoTracking
                     Where r.RelationId = RelId AndAlso
                         r.WhenToScan < DBDateSafeMax AndAlso
                         r.RelativeScanPathKey = SearchKey AndAlso
                         r.RelativeScanPath = SearchPath
                     Select True).FirstOrDefault, "ScanList")
            End Using
        End If
        If RetryPresent AndAlso cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg(String.Format("IsRetryPresent=True for {0}", SubfolderPath), True)
        Return RetryPresent
    End Function


    ''' <summary>
    ''' Generate a scan for the root folder if it has not been done in over 24 hours.
    ''' </summary>
    ''' <param name="RelItem">Valid PathPairItem.</param>
    ''' <param name="ScanReason">Reason code requirement for the full scan.  Required if not 0.  
    ''' If specified, the scan request is inserted without the duplicate check </param>
    ''' <remarks>No throw</remarks>
    Friend Shared Sub GenerateNeededFullScan(RelItem As JobItem, ScanReason As ScanReasons)
        Dim IdxProc As Integer

        Try
            IdxProc = cSPI.SPIEnter(ModuleName & ".GenerateNeededFullScan ScanReason=" & ScanReason.ToString, EnterExitTraceLevels.LogOnly)

            'USNs are reset when all UI pairs/folders are reconnected
            '-- Full is required only if not using change journals or there are roots who are not UI pairs/folders
            '-- It is okay if they are all reconnected, as they can resume change journals.

            'If the parameter was specified, don't check (race condition: If it's on a queue and not in db, that's a problem)
            If ScanReason = ScanReasons.srNone Then
                'Check each root path to see if it needs a full scan.
                Dim AnyNotUsingChangeJournals As Boolean
                For Each rP As RootPathItem In RelItem.Roots.RootPathDictionary.Values
                    If Not rP.MonitorDir Then
                        ' The first root that is not monitored and was either monitored originally
                        ' or is a non-archive UNC path forces srMustScanRoot.
                        If rP.OriginalMonitorDir OrElse
                                ((Not rP.IsArchiveRoot) AndAlso rP.RootPathInfo.IsUNC) Then
                            'The path has to be the source of a UI path
                            AnyNotUsingChangeJournals = True
                            Exit For
                        End If
                    End If
                Next

                ' The first condition that holds decides the reason, in this order: root scan,
                ' first use, recursive error, relation rule, user request.
                If AnyNotUsingChangeJournals OrElse Not RelItem.UseChangeJournal Then
                    ScanReason = ScanReasons.srMustScanRoot
                ElseIf RelItem.FirstUse Then
                    ScanReason = ScanReasons.srFirstUse
                ElseIf (RelItem.Flags And JobItem.JobFlags.OneDirOnly) <> 0 Then
                    ScanReason = ScanReasons.srRecursiveScanError
                ElseIf RelItem.Rules.MustScanRelation Then
                    ScanReason = ScanReasons.srMustScanRelation
                ElseIf RelItem.UserScanRequested Then
                    ScanReason = ScanReasons.srUserScanRequested
                End If
            End If

            ' Any root still in first use forces a full scan of the relation.
            If ScanReason = ScanReasons.srNone Then
                'Some root paths are not initialized as fully scanned.  Force a full scan for the whole relation.
                For Each rP As RootPathItem In RelItem.Roots.RootPathDictionary.Values
                    If rP.PathFirstUse Then
                        ScanReason = ScanReasons.srRecursiveScanError
                        Exit For
                    End If
                Next
            End If

            'Do a full scan if needed
            If ScanReason <> ScanReasons.srNone Then
                cSPI.cSPILog.InsertMsg(String.Format("Generating scan for ScanReason={0}", ScanReason.ToString), True)
                ScanRootFolder(RelItem, ScanReason)
            End If

        Catch ex As Exception
            SPI_AssertNotify(ex)
        Finally
            cSPI.SPIExit(IdxProc)
        End Try
    End Sub
    ''' <summary>
    ''' Add a pending scan request for root folder
    ''' </summary>
    ''' <param name="RelItem"></param>
    Private Shared Sub ScanRootFolder(RelItem As JobItem, ScanReason As ScanReasons)
        Dim IdxProc As Integer

        Try
            IdxProc = cSPI.SPIEnter(ModuleName & ".ScanRootFolder", EnterExitTraceLevels.LogOnly)

            'Get current node item
            Dim fromNI As NodeItem = RelItem.RootNode

            'Querue a scan
            QueueScanRequest(RelId:=RelItem.RelationId, ScanPath:=fromNI.FullSubFolder, FolderId:=0,
                WhenToScan:=Date.UtcNow, ScanReason:=ScanReason, TriggerRootPathId:=Guid.Empty, ScanFlags:=QueuedScan_Flags.qsf_FullSub)

            'Update the USN to current so only changes missed during the full scan need to be resolved
            Dim vis As New HashSet(Of VolumeInfo)
            ' Roots that share a volume are collected once, so each volume's USN is saved once.
            For Each rP As RootPathItem In RelItem.Roots.RootPathDictionary.Values
                Dim vi As VolumeInfo = rP.Volume
                If Not vis.Contains(vi) Then
                    vis.Add(vi)
                End If
            Next
            For Each vi In vis
                ' The USN is saved after the scan is queued.
                vi.SaveUSNForFullScan(RelItem.RelIndex)
            Next
        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            Throw
        Finally
            cSPI.SPIExit(IdxProc)
        End Try
    End Sub

    ''' <summary>
    ''' Return the earliest date of a queued scan. Used in the SyncEngine wait state.  
    ''' </summary>
    ''' <returns>Earliest datetime</returns>
    ''' <remarks>Block on ScanList
    ''' WARNING: only next schedule and current scan cycle.  None after the scan order will appear.
    ''' </remarks>
    Friend Shared Function NextQueuedScanDate() As Date
        ' DBDateSafeMax is returned when nothing is queued or loadable.
        Dim LowTime As Date = DBDateSafeMax

        Using New SPIMutexWait(s_LockQueuedScans)
            If s_ScanQueue.Count = 0 Then
                'For initialization and refresh
                If Not s_MoreScansPossible Then
                    'Not going to scan the database unless we have reason to expect to find new ones
                    Return LowTime
                Else
                    LoadQueuedScans()
                    If s_ScanQueue.Count = 0 Then
                        'Found nothing
                        Return LowTime
                    End If
                End If
            End If

            ' The first entry is peeked, not removed. Batch order is priority then time, so this
            ' is the top-priority row's time.
            LowTime = s_ScanQueue.First.Value.WhenToScan
        End Using

        Return LowTime
    End Function
    ''' <summary>
    ''' Check whether there is a scan active to this subfolder.
    ''' </summary>
    ''' <param name="ftRequest">Request for the given subfolder</param>
    ''' <returns>True/False</returns>
    ''' <remarks>No Throw. BLOCKS: acquires lock</remarks>
    Public Shared Function AnyScanPending(ftRequest As FileTaskRequest) As Boolean
        Dim SubFolderKey As String

        'A pending single folder delete must complete first
        SyncLock Globals.g_LockCommandQueue
            If Globals.g_TriggerRequest IsNot Nothing AndAlso
                    Globals.g_TriggerRequest.IsFolder AndAlso
                    Globals.g_TriggerRequest.ChangeEvent = MonitorChangeEvents.mceDeletedFolder Then
                cSPI.cSPILog.InsertMsg("AnyScanPending: Must wait to un-nest single folder delete event. ", True)
                Return True
            End If
        End SyncLock

        'Avoid trunc key when sending the whole name (close locks)
        If Not ftRequest.IsFolder OrElse
            ftRequest.PrimaryFileName = Globals.cQueueMgr.SureSyncTempFolder Then
            SubFolderKey = ftRequest.NodeItemId
        Else
            SubFolderKey = ftRequest.NodeItemId & ftRequest.PrimaryFileName.ToUpperInvariant & "\"
        End If

        'Is the current node item below this folder while a folder scan is pending?
        If Globals.CurJobItem IsNot Nothing AndAlso
                Globals.CurJobItem.CurrentNodeItem IsNot Nothing AndAlso
                Globals.g_TriggerRequest IsNot Nothing AndAlso
                Globals.g_TriggerRequest.IsFolderScan AndAlso
                Globals.CurJobItem.CurrentNodeItem.NodeItemId.StartsWith(SubFolderKey) Then
            'It's pending
            Return True
        End If

        Return False
    End Function


    ''' <summary>
    ''' Return count of any pending queued activity on any roots
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>Throw.  Blocking.</remarks>
    Friend Shared Function RootScanPendingOrActive() As Boolean
        Dim IdxProc As Integer
        Dim RootPathActive As Boolean = False

        Try
            IdxProc = cSPI.SPIEnter(ModuleName & "." & MethodBase.GetCurrentMethod.Name, EnterExitTraceLevels.LogOnly)

            Using CDB As SureSyncEntities = Globals.cSyncDBAccess.CreateDBContext()
                ' The result is true if a full-sub root scan "\" is queued and not parked at
                ' DBDateSafeMax, for any relation in the job set.
                RootPathActive = EntityHelper.ExecuteLinqQuery(Function() _
                    (From r In CDB.QueuedScans.AsNoTracking
                     Where Globals.JobSet.RelationIdList.Contains(r.RelationId) AndAlso
                         r.RelativeScanPathKey = "\" AndAlso
                         (r.Flags And CInt(QueuedScan_Flags.qsf_FullSub)) <> 0 AndAlso
                         r.WhenToScan < DBDateSafeMax
                     Select True).FirstOrDefault, "RootScanPendingOrActive")
                If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg(String.Format("RootScanPendingOrActive={0}", RootPathActive), True)
            End Using
        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            Throw
        Finally
            cSPI.SPIExit(IdxProc)
        End Try

        Return RootPathActive
    End Function
End Class
End Namespace
