Imports System.Threading
Imports SPIFileIOShared
Imports PelneVex
Imports PelneVex.SPIEnums
Imports DorleTra
Imports SyncDBLib.DBTables
Imports SyncQMgrLib.SyncSetHelpers.SyncDBServices
Imports System.Linq
Imports SPIComServiceSetLib

Partial Public Class TaskQueueManager
    Implements IDisposable

    'These collections are synchronized via LockJrnlQueues

    'Thread Management 

    'Keeps track of pending self-generated change events to detect echos 
    'SelfGenEventRoot key is a long integer formed by RelationIndex (high word) + RootIndex (low word)


    'Monitor completed requests and remove the journal files
    Private Sub FileTaskRequestComplete(ByRef Request As FileTaskRequest)
        Dim Indx As Integer
        Dim QueuesLocked As Boolean

        ' On shutdown, or once the lock object is gone, the request is dropped without filter
        ' updates or queueing.
        If cSPI.MELRADEX_TerminateProgram OrElse LockJrnlQueues Is Nothing Then
            'DiTTO co-existence aborts without unlocking the journal
            Exit Sub
        End If

        Try
            Indx = cSPI.SPI_RoutinePush("TaskQueueManager.FileTaskRequestComplete", -2)

            Dim ActiveRequest As FileTaskRequest = Request
            ' Clears the caller's reference because the request now belongs to the completed
            ' queue. Callers must not use their variable after this call.
            Request = Nothing

            If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg( _
                    $"Completed RequestId={ActiveRequest.RequestId}", True, True)

            For Each ActivePath In ActiveRequest.ActionPaths
                'If this root failed to return a USN change, then skip our usual USN processing here 
                If ActivePath.ActionResult = ActionPath.ActionResults.UsnNotFound Then
                    MarkLostPaths(ActiveRequest.IdxRel, ActivePath.RootIndex)
                    'Don't do anything else for this Root
                End If
            Next

            ActiveRequest.TaskFinishTime = DateTime.UtcNow

            'Set event filter for self-generated USN events
            SetEventFilter(ActiveRequest, True)

            ' The filter update above runs only under m_SelfGenChangeEventsLock.
            ' LockJrnlQueues is taken afterwards, for the queue and folder-key collections.
            LockJrnlQueues.WaitOne()
            QueuesLocked = True

            'Avoid orphan folders after the last child is deleted, because the TransWait lock
            'on the folder will remain set until we clear the May Delete flag from the last child
            If ActiveRequest.IsFolder Then
                If ActiveRequest.FileAction = FileTaskRequest.ActionRequests.DeleteFolder OrElse ActiveRequest.FileAction = FileTaskRequest.ActionRequests.RenameFolder Then
                    Dim FolderDelReq As FileTaskRequest = ActiveRequest

                    If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg( _
                            $"Completed folder delete/rename with RequestId={FolderDelReq.RequestId}, " & _
                            $"NodeItemId={FolderDelReq.NodeItemId}, PrimaryFileName={FolderDelReq.PrimaryFileName}", True, True)

                    Dim FolderKey As String
                    ' This key must be built the same way as in GetNextFileTaskRequest. A
                    ' mismatch leaves the entry in m_BusyFolderDeletesAndRenames, and every
                    ' later overlapping request stays on the delayed queue.
                    If ActiveRequest.PrimaryFileName = SureSyncTempFolder Then
                        FolderKey = ActiveRequest.NodeItemId
                    Else
                        FolderKey = ActiveRequest.NodeItemId & ActiveRequest.PrimaryFileName.ToUpperInvariant & "\"
                        If m_QueuedFolderDeletes.ContainsKey(FolderKey) Then
                            m_QueuedFolderDeletes.Remove(FolderKey)
                        End If
                    End If
                    m_BusyFolderDeletesAndRenames.Remove(FolderKey)
                End If
            End If

            'Force a recheck of the DelayedRequestQueue to ensure all delayed requests get requeued 
            TestDelayedRequestQueue = True
            ' Runs while LockJrnlQueues is held, as the delayed and request queues require.
            RequeueDelayedRequests()

            m_CompletedRequestQueue.Enqueue(ActiveRequest)
            ' Enqueued before Set, so a thread woken by the event always finds the item.
            m_CompletedRequestQueued.Set()      'Notify TaskMonitorThread for more work 
        Catch ex As Exception
            SPI_AssertErrAttach(ex, "", "")
            Throw
        Finally
            cSPI.SPI_RoutinePop(Indx)
            ' Released only if it was acquired, because releasing a Mutex the thread does not
            ' own throws.
            If QueuesLocked Then _
                LockJrnlQueues.ReleaseMutex()
        End Try

    End Sub


    'Thread to feed requests to the SyncFile service
    Private Sub PumpRequests()
        Dim Indx As Integer

        Try
            cSPI.cSPILog.BufferedLinesMax = 20
            Indx = cSPI.SPI_RoutinePush("TaskQueueManager.PumpRequests", -2)
            ' #1/1/1900# is the "nothing scheduled" value and means wait with no timeout.
            ' GetNextFileTaskRequest resets it to this value on every call.
            Dim NextAvailTime As Date = #1/1/1900#
            Do
                cSPI.cSPILog.BufferedLinesMax = 20
                If NextAvailTime <> #1/1/1900# Then
                    'Wait on m_RequestQueued or a timer expiration
                    Dim NextRequestWait As TimeSpan = NextAvailTime - DateTime.UtcNow
                    ' A due time already passed gives a negative TimeSpan, which WaitOne
                    ' rejects, and very short waits would spin. For example, a request due in
                    ' 200 ms and one overdue by 3 s both wait 500 ms.
                    If NextRequestWait.TotalMilliseconds < 500 Then NextRequestWait = TimeSpan.FromMilliseconds(500)
                    m_RequestQueued.WaitOne(NextRequestWait) 'Returns True if signaled, or False for timeout
                Else
                    'Wait indefinitely on new requests
                    m_RequestQueued.WaitOne()
                End If
                If m_Terminating Then Exit Do

                LockJrnlQueues.WaitOne()
                ' At capacity nothing is dequeued and the event is reset. The thread then
                ' sleeps until m_RequestQueued is set again, or until the due time still held
                ' in NextAvailTime runs out.
                If m_SentToServiceCount >= MaxThreadPoolSize Then
                    m_RequestQueued.Reset()
                    LockJrnlQueues.ReleaseMutex()
                Else
                    Dim FtRequest As FileTaskRequest
                    FtRequest = GetNextFileTaskRequest(NextAvailTime)
                    'GetNextFileTaskRequest() can abort program shutdown and return Nothing
                    If m_Terminating Then
                        LockJrnlQueues.ReleaseMutex()
                        Exit Do
                    End If

                    ' The count is raised before sending, so the next capacity check already
                    ' includes this request.
                    If FtRequest IsNot Nothing Then
                        'NOTE: Do not call LockJrnlQueues.ReleaseMutex() if we have a request convert to service,
                        '      because SendRequestToService() manages its own locking. 
                        Interlocked.Increment(m_SentToServiceCount)

                        cSPI.cSPILog.InsertMsg( _
                                $"Queuing to worker thread: FileAction={FtRequest.FileAction.ToString}, " & _
                                $"RequestId={FtRequest.RequestId.ToString}, m_RequestQueue.Count={m_RequestQueue.Count:n0}{Environment.NewLine}" & _
                                $"m_DelayedRequestQueue.Count={m_DelayedRequestQueue.Count:n0}, m_BusyRequests.Count={m_BusyRequests.Count:n0}, " & _
                                $"m_SentToServiceCount={m_SentToServiceCount:n0}", True, True)

                        cSPI.cSPILog.BufferedLinesMax = 0       'Flush output on the next line
                        SendRequestToService(FtRequest)

                    Else
                        LockJrnlQueues.ReleaseMutex()
                    End If
                End If
            Loop While Not m_Terminating

        Catch ex As Exception
            ' Any unexpected error here ends the whole program, not just this thread.
            SPI_AssertNotify(ex, "", "")
            cSPI.cSPILog.DumpWrapTrace(False)
            cSPI.MELRADEX_TerminateProgram = True
            m_Terminating = True
        Finally
            cSPI.SPI_RoutinePop(Indx)
            cSPI.ThreadRelease()
        End Try

    End Sub

    ''' <summary>
    ''' Removes and returns the next request that is ready to run. Folder deletes and renames,
    ''' overlapping requests and throttled copies are parked on m_DelayedRequestQueue, and the
    ''' loop tries the next entry. Returns Nothing when the queue is empty, when terminating, or
    ''' when the head is not yet due. The caller must hold LockJrnlQueues.
    ''' </summary>
    Private Function GetNextFileTaskRequest(ByRef NextAvailTime As DateTime) As FileTaskRequest
        Dim Indx As Integer
        Dim ftRequest As FileTaskRequest = Nothing

        ' Callers get the sentinel back unless the head request is scheduled in the future.
        NextAvailTime = #1/1/1900#

        Try
            Indx = cSPI.SPI_RoutinePush("TaskQueueManager.GetNextFileTaskRequest", -2)
            'If shutdown in progress, then return Nothing 
            Do
                ' m_TerminatingRelation stops dispatch here, but PumpRequests keeps running
                ' until m_Terminating is set.
                If m_Terminating OrElse m_TerminatingRelation Then
                    If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg( _
                            $"m_Terminating={m_Terminating}, m_TerminatingRelation={m_TerminatingRelation}", True, True)
                    m_RequestQueued.Reset()
                    Exit Try
                End If

                If m_RequestQueue.Count = 0 Then
                    If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg( _
                            "RequestQueue is empty.", True, True)
                    m_RequestQueued.Reset()
                    Exit Try
                End If

                ' The first value of a SortedDictionary belongs to the lowest key, so the key
                ' format decides processing order.
                ftRequest = m_RequestQueue.Values(0)

                'Check if the scheduled timer event has reached its expiration time. 
                'Allow for 1 second of late execution to account for for timer accuracy
                If ftRequest.WhenToProcess > DateTime.UtcNow.AddSeconds(1) Then
                    ' With the one-second allowance, a request due 0.8 s from now is
                    ' dispatched at once. One due 1.5 s from now is held, and its time is
                    ' handed back through NextAvailTime.
                    NextAvailTime = ftRequest.WhenToProcess
                    m_RequestQueued.Reset()
                    ftRequest = Nothing
                    If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg( _
                            $"Next request scheduled to run at LocalTime={NextAvailTime.ToLocalTime:yyyy-MM-dd HH:mm:ss}, " & _
                            $"m_RequestQueue.Count={m_RequestQueue.Count:n0}, m_DelayedRequestQueue.Count={m_DelayedRequestQueue.Count:n0}", True, True)
                    Exit Try
                End If

                'This request is ready to schedule 
                m_RequestQueue.Remove(m_RequestQueue.Keys(0))

                'Defer processing of any folder delete if any archive scan is pending 
                If ftRequest.IsFolder Then
                    If ftRequest.FileAction = FileTaskRequest.ActionRequests.DeleteFolder OrElse ftRequest.FileAction = FileTaskRequest.ActionRequests.RenameFolder Then

                        ' The request has already been removed from m_RequestQueue. The loop
                        ' moves on to the next entry, so a held-back folder request does not
                        ' block later ones.
                        If ptrAnyScanPending(ftRequest) Then 'Clock is Not allowed to run for any Archive Scan to prevent reintroducing the child item 
                            m_DelayedRequestQueue.AddLast(ftRequest)
                            If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg( _
                                    $"Scan pending for folder or subfolder. QID={ftRequest.QID} placed on DelayedRequestQueue, " & _
                                    $"Count={m_DelayedRequestQueue.Count:n0}, RequestId={ftRequest.RequestId.ToString}", True, True)
                            ftRequest = Nothing
                            Continue Do
                        End If

                        'Defer processing of any folder delete or rename to allow any inner folder action to complete first
                        'as the inner action can still be busy after the folder delete action is queued. For example 
                        '1. Sync makes a new sub folder in Folder-X that turns Folder-X into a Sync folder.
                        '2. A user deletes the new sub-folder
                        '3. SureSync again receives a folder delete request for the sub-folder from Folder-X. 
                        '4. SureSync cleans up the orphan database records inside the deleted sub-folder using a Sure Archive item 
                        '5. Now, SureSync may try to process a folder delete of Folder-X, while it is still busy archive scanning
                        ' the database records for the sub-folder.  The folder delete will reset the May Delete on the child 
                        ' items that will allow the archive scan to remove them again. Worse case an orphan folder can remain 
                        ' because the folder delete purged the May Delete before the TransWait was released on the sub-folder. 
                        '6. The problem is that the folder delete issue would have been handled with a failed check,
                        ' but that this processing was preempted by the timer to check subfolder actions. From Problem #5,
                        ' we know those archive scans are still trying to delete something inside Folder-X, so do not allow
                        ' the folder delete to make any attempt until all inner activity has completed.
                        If ChildItemInUse(ftRequest, False, True) Then
                            m_DelayedRequestQueue.AddLast(ftRequest)
                            TestDelayedRequestQueue = True
                            If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg( _
                                    $"Child item in use. RequestId={ftRequest.RequestId.ToString} " & _
                                    $"placed on DelayedRequestQueue, Count={m_DelayedRequestQueue.Count:n0}", True, True)
                            ftRequest = Nothing
                            Continue Do
                        Else
                            'Also check if any active tasks are using a child folder path
                            For Each ActiveRequest In m_BusyRequests.Values
                                ' The trailing backslash limits the match to items inside the
                                ' folder, so a busy sibling such as FOLDERX2 does not hold
                                ' back a delete of FOLDERX.
                                If ActiveRequest.NodeItemId.StartsWith(ftRequest.NodeItemId & ftRequest.PrimaryFileName.ToUpperInvariant & "\") Then
                                    'Active child found. Place parent in the delayed queue.
                                    If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg( _
                                            "Placed on DelayedRequestQueue because active task found in folder or subfolder for NodeItemId=" & ftRequest.NodeItemId, True, True)

                                    m_DelayedRequestQueue.AddLast(ftRequest)
                                    TestDelayedRequestQueue = True
                                    ftRequest = Nothing
                                    Continue Do
                                End If
                            Next
                            'END OF: Check if any active tasks are using a child folder path

                            Dim DeleteFolder = ftRequest
                            Dim FolderKey As String
                            ' Must match the key removed in FileTaskRequestComplete. The
                            ' trailing backslash keeps a folder FOO from also covering FOOBAR.
                            If ftRequest.PrimaryFileName = SureSyncTempFolder Then
                                FolderKey = ftRequest.NodeItemId
                            Else
                                FolderKey = ftRequest.NodeItemId & ftRequest.PrimaryFileName.ToUpperInvariant & "\"
                            End If

                            'Is the folder delete or rename for this folder already in progress? 
                            If m_BusyFolderDeletesAndRenames.ContainsKey(FolderKey) Then
                                If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg( _
                                        $"Moved to DelayedRequestQueue because folder delete/rename is already active " & _
                                        $"blocking RequestId={DeleteFolder.RequestId}, NodeItemId={DeleteFolder.NodeItemId}, " & _
                                        $"PrimaryFileName={DeleteFolder.PrimaryFileName}", True, True)

                                m_DelayedRequestQueue.AddLast(ftRequest)
                                TestDelayedRequestQueue = True
                                ftRequest = Nothing
                                Continue Do
                            End If

                            If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg( _
                                    $"Selecting folder delete/rename with RequestId={DeleteFolder.RequestId}, " & _
                                    $"NodeItemId={DeleteFolder.NodeItemId}, PrimaryFileName={DeleteFolder.PrimaryFileName}", True, True)

                            ' Added only after every deferral check has passed. The only
                            ' removal is in FileTaskRequestComplete, so each request selected
                            ' here must reach completion or the folder stays blocked.
                            m_BusyFolderDeletesAndRenames.Add(FolderKey, ftRequest.RequestId)
                            Exit Do
                        End If
                    End If
                End If
                'END OF: Defer processing of any folder delete if any archive scan is pending 

                If IsBusyFolderDeleteOrRename(ftRequest, True) Then
                    'Ensure that no other active or delayed tasks can set a folder delete
                    If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg( _
                    $"Moved to DelayedRequestQueue because IsBusyFolderDelete=True. " & _
                    $"RequestId={ftRequest.RequestId}, NodeItemId={ftRequest.NodeItemId}, PrimaryFileName={ftRequest.PrimaryFileName}", True, True)
                    ' Every request reaching this point, folder or file, is held while an
                    ' overlapping folder delete or rename is in progress.
                    m_DelayedRequestQueue.AddLast(ftRequest)
                    TestDelayedRequestQueue = True
                    ftRequest = Nothing
                    Continue Do
                End If

                'Delay copies if any existing COM server gets flagged for "DelayFileCopies" until the end of the next physical file copy.
                If m_AllowDiskBusyThrottle Then
                    ' Only paths already marked CopyToDelayed are checked. One flagged server
                    ' is enough to delay the whole request, and the request flag records why
                    ' it was held.
                    If ftRequest.IsCopyAction Then
                        Dim DelayForCopyThrottle As Boolean = False
                        For Each ActivePath In ftRequest.ActionPaths
                            If ActivePath.ActionResult = ActionPath.ActionResults.CopyToDelayed Then
                                With m_ComServiceSet.FindServiceByComputerName(ActivePath.ComServerNameUpper)
                                    If .DelayFileCopies Then
                                        If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg( _
                                                $"Moved to DelayedRequestQueue because {ActivePath.ComServerName} set DelayFileCopies. " & _
                                                $"RequestId={ftRequest.RequestId}, NodeItemId={ftRequest.NodeItemId}, PrimaryFileName={ftRequest.PrimaryFileName}", True, True)

                                        DelayForCopyThrottle = True
                                        ftRequest.Flags = ftRequest.Flags Or FileTaskRequest.RequestFlags.HasFilesDelayedForCopyThrottle
                                        Exit For
                                    End If
                                End With
                            End If
                        Next

                        If DelayForCopyThrottle Then
                            m_DelayedRequestQueue.AddLast(ftRequest)
                            TestDelayedRequestQueue = True
                            ftRequest = Nothing
                            Continue Do
                        End If
                    End If
                End If
                'END OF: Delay copies if any existing COM server gets flagged for "DelayFileCopies" until the end of the next physical file copy

                'If we reach this statement, then we have a request to schedule
                Exit Do
            Loop

            ' Reached only with a request in hand. Every early exit returns Nothing without
            ' setting a start time.
            ftRequest.TaskStartTime = DateTime.UtcNow

        Catch ex As Exception
            SPI_AssertNotify(ex, "", "")
            cSPI.cSPILog.DumpWrapTrace(False)
            cSPI.MELRADEX_TerminateProgram = True
            m_Terminating = True
        Finally
            cSPI.SPI_RoutinePop(Indx)
        End Try

        GetNextFileTaskRequest = ftRequest
    End Function

    'Signaled when completed request queue is not empty
    ReadOnly Property CompletedRequestAvailable As Boolean
        Get
            ' A zero timeout polls the event without blocking or changing its state.
            Return m_CompletedRequestQueued.WaitOne(0)
        End Get
    End Property

    'Check if the a completed request is ready. Wait on this object to receive any completed requests.
    ReadOnly Property CompletedRequestReady As ManualResetEvent
        Get
            ' Stays signalled until GetCompletedFileTskReq drains the queue, so waiters are
            ' woken again while items remain.
            Return m_CompletedRequestQueued
        End Get
    End Property

    'Return the next completed request from the queue or return Nothing if the queue is empty
    Function GetCompletedFileTskReq() As FileTaskRequest
        Dim ftRequest As FileTaskRequest = Nothing

        Try
            LockJrnlQueues.WaitOne()

            'Remove completed requests from the queue. 
            While m_CompletedRequestQueue.Count <> 0 AndAlso ftRequest Is Nothing
                ' Dequeues until a request is found whose two counters both exist. A request
                ' missing either counter is not returned, though its other counter is still
                ' decremented.
                ftRequest = m_CompletedRequestQueue.Dequeue

                'Decrement the queue index tracker 
                With ftRequest
                    Dim ObjName As String
                    ObjName = .NodeItemId
                    ' Each request holds two counters: one keyed by NodeItemId, and one by
                    ' NodeItemId plus the upper-cased PrimaryFileName with no trailing
                    ' backslash. Keys are removed at zero, so ContainsKey means work is still
                    ' outstanding.
                    If m_QueueIndexes.ContainsKey(ObjName) Then
                        m_QueueIndexes(ObjName) -= 1
                        If m_QueueIndexes(ObjName) = 0 Then
                            m_QueueIndexes.Remove(ObjName)
                            If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg(
                                    "Removing QueueIndex for NodeItemId=" & ObjName, True, True)
                        End If
                    Else
                        cSPI.cSPILog.InsertMsg("QueueIndex NodeItemId not found=" & ObjName, True, True)
                        ftRequest = Nothing
                    End If

                    ObjName = .NodeItemId & .PrimaryFileName.ToUpperInvariant
                    If m_QueueIndexes.ContainsKey(ObjName) Then
                        m_QueueIndexes(ObjName) -= 1
                        If m_QueueIndexes(ObjName) = 0 Then
                            m_QueueIndexes.Remove(ObjName)
                            If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg(
                                    "Removing QueueIndex for FileKey=" & ObjName, True, True)
                        End If
                    Else
                        cSPI.cSPILog.InsertMsg("QueueIndex FileKey not found=" & ObjName, True, True)
                        ftRequest = Nothing
                    End If
                End With

            End While
            'END OF: Remove completed requests from the queue.

            If m_CompletedRequestQueue.Count = 0 Then m_CompletedRequestQueued.Reset()

            'If the DelayedRequestQueue is not empty, then requeue delayed requests if and only if the BusyRequest total count is below the threshold for requeueing.
            RequeueDelayedRequests()

        Catch ex As Exception
            Throw
        Finally
            'Remove the FileId record first so that Dispose() is not called twice
            If ftRequest IsNot Nothing Then RemoveFileId(ftRequest.FileActionsRow)
            LockJrnlQueues.ReleaseMutex()
        End Try

        Return ftRequest

    End Function
    'END OF: Return the next completed request from the queue or return Nothing if the queue is empty

    'Clear the queue of self-generated events to prepare for a new batch of change events
    Sub ClearEventFilter()
        Dim Indx As Integer
        Try
            Indx = cSPI.SPI_RoutinePush("TaskQueueManager.ClearEventFilter", -2)
            'Bugfix 1551: Reload was not synchronizing access for all updates. It appears that self-generated events are being posted and received between 
            'journal processing steps in TaskQueueManager.UsnAbstractChangeJournal.ProcessJournal(), but it could be in any other thread. 
            'To synchronize the add/remove operations we are using a global lock object for all SelfGenChangeEvents
            SyncLock m_SelfGenChangeEventsLock
                ' This also drops the never-expiring filters of requests still in flight.
                m_SelfGenEventRoots.Clear()
            End SyncLock

        Catch ex As Exception
            SPI_AssertErrAttach(ex, "", "")
            Throw
        Finally
            cSPI.SPI_RoutinePop(Indx)
        End Try

    End Sub

    Function SearchEventFilter(RelIdx As Integer, RootIndex As Integer, Subpath As String, EventTime As DateTime, _
                                USN_ReasonCode As SPIEnums.USN_ReasonCodes) As Boolean
        Dim Indx As Integer
        Dim Found As Boolean

        Try
            Indx = cSPI.SPI_RoutinePush("TaskQueueManager.SearchEventFilter", -2)
            ' Key packs RelIdx into the upper 32 bits and RootIndex into the lower 32. For
            ' example, RelIdx=3 and RootIndex=5 give 3 * 2^32 + 5 = 12884901893. It must be
            ' built exactly as in SetEventFilter, or every lookup misses.
            Dim RelRootIdx As Long = CLng(CLng(RelIdx) << 32) Or CLng(RootIndex)
            Dim SelfGenEventRoot As SelfGenEventRoot = Nothing


            'Quickly check a folder truncation flag if this is a change event for a subfolder specific path
            SyncLock m_SelfGenChangeEventsLock
                ' No filters for this relation and root means the event is not self-generated.
                If Not m_SelfGenEventRoots.TryGetValue(RelRootIdx, SelfGenEventRoot) Then Exit Try
                Dim SelfSubPath As String
                Dim SelfGenChangeEvent As SelfGenEventRoot.SelfGenEvent = Nothing

                ' Keys are upper-cased with no trailing backslash, the same form
                ' SetEventFilter stores.
                SelfSubPath = cSPI.MELRADEX_NoBackslashAtEnd(Subpath, "").ToUpperInvariant
                ' Expired entries are pruned lazily here, and the event is then treated as a
                ' real change. ExpireTime is UTC, so EventTime must be UTC too.
                If SelfGenEventRoot.SelfGenChangeEvents.TryGetValue(SelfSubPath, SelfGenChangeEvent) Then
                    'Have we exceeded the expire time for this self generated event 
                    If EventTime > SelfGenChangeEvent.ExpireTime Then
                        If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg( _
                                $"Removing obsolete filter for RelIdx={RelIdx}, RootIndex={RootIndex}, SubPath={SelfSubPath}, " & _
                                $"ExpireTime={SelfGenChangeEvent.ExpireTime.ToLocalTime():yyyy-MM-dd HH:mm:ss}, " & _
                                $"NewEventTime={EventTime.ToLocalTime:yyyy-MM-dd HH:mm:ss}, ", True, True)

                        SelfGenEventRoot.SelfGenChangeEvents.Remove(SelfSubPath)

                    Else
                        'Self-generated event detected. Do not process this event. 
                        Found = True
                        Exit Try
                    End If
                End If

                'Now work our way up the directory tree looking for a truncate or security change flag
                Do
                    ' Ancestor entries suppress the event only when flagged as a folder
                    ' truncation or a matching security change; a plain ancestor entry does
                    ' not. The walk stops at the root, once one character or less remains.
                    SelfSubPath = cSPI.MELRADEX_GetDirFromPath(SelfSubPath, False)
                    'Have we reached the Root?
                    If Len(SelfSubPath) <= 1 Then Exit Do

                    If SelfGenEventRoot.SelfGenChangeEvents.TryGetValue(SelfSubPath, SelfGenChangeEvent) Then
                        If EventTime > SelfGenChangeEvent.ExpireTime Then
                            If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg( _
                                    $"Removing obsolete filter for RelIdx={RelIdx}, RootIndex={RootIndex}, SubPath={SelfSubPath}, " & _
                                    $"ExpireTime={SelfGenChangeEvent.ExpireTime.ToLocalTime:yyyy-MM-dd HH:mm:ss}, " & _
                                    $"NewEventTime={EventTime.ToLocalTime:yyyy-MM-dd HH:mm:ss}, ", True, True)

                            SelfGenEventRoot.SelfGenChangeEvents.Remove(SelfSubPath)
                        Else
                            ' True only when the reasons are SecurityChange, optionally with
                            ' Close, and nothing else. SecurityChange|Close matches;
                            ' SecurityChange|DataOverwrite does not.
                            Dim IsReverseSecurityChange = _
                                        ((USN_ReasonCode And SPIEnums.USN_ReasonCodes.USN_ReasonSecurityChange) <> 0 AndAlso
                                         (USN_ReasonCode And Not (SPIEnums.USN_ReasonCodes.USN_ReasonSecurityChange Or SPIEnums.USN_ReasonCodes.USN_ReasonClose)) = 0 AndAlso
                                         SelfGenChangeEvent.IsFolderSecurityChange)

                            If SelfGenChangeEvent.IsFolderTrunc OrElse IsReverseSecurityChange Then
                                Found = True
                                Exit Try
                            End If
                        End If
                    End If
                Loop
            End SyncLock
            'END OF: Quickly check a folder truncation flag if this is a change event for a subfolder specific path

        Catch ex As Exception
            SPI_AssertErrAttach(ex, "", "")
            Throw
        Finally
            cSPI.SPI_RoutinePop(Indx)
        End Try

        Return Found
    End Function

    ''' <summary>
    ''' Records the paths this request changes so their journal echoes can be ignored. Without
    ''' ForCompletion the entries carry #12/31/2078# and in practice never expire. At completion
    ''' they expire at the completion time, so echoes stamped up to then are still filtered and
    ''' later changes pass through.
    ''' </summary>
    Private Sub SetEventFilter(ftRequest As FileTaskRequest, Optional ForCompletion As Boolean = False)
        Dim Indx As Integer

        Try
            Indx = cSPI.SPI_RoutinePush("TaskQueueManager.SetEventFilter", -2)

            With ftRequest
                Select Case .FileAction
                    ' These actions add and remove no filters at all.
                    Case FileTaskRequest.ActionRequests.ArchiveCopy, FileTaskRequest.ActionRequests.ArchiveMove, FileTaskRequest.ActionRequests.RenameFile,
                         FileTaskRequest.ActionRequests.CreateUpdateFile, FileTaskRequest.ActionRequests.Unload
                        'These actions come through USN Extract 
                        Exit Try
                    Case Else
                        'Continue processing
                End Select

                SyncLock m_SelfGenChangeEventsLock
                    For Each ActivePath In ftRequest.ActionPaths
                        With ActivePath
                            ' Source paths never receive a filter. Only destination paths with
                            ' a nonzero RootIndex do.
                            If .IsSourcePath Then
                                If .SuperOpenParams IsNot Nothing AndAlso (.SuperOpenParams.Flags And ActionPath.ItemProperties.FileNotFound) <> 0 Then
                                    'Do not set the filter for missing source files 
                                End If

                            ElseIf .RootIndex <> 0 Then
                                'Skip file root paths
                                Dim IsAllowed As Boolean = True
                                Dim ExpireTime As Date
                                Dim RelRootIdx As Long
                                Dim SelfGenEventRoot As SelfGenEventRoot
                                Dim SelfSubPath As String

                                If ForCompletion Then
                                    Select Case ActivePath.ActionResult
                                        Case ActionPath.ActionResults.Success, ActionPath.ActionResults.AttrOnly,
                                             ActionPath.ActionResults.SkipAttr, ActionPath.ActionResults.AccessDenied,
                                             ActionPath.ActionResults.PathNotFound
                                            'Continue processing these results codes
                                        Case ActionPath.ActionResults.DestinationIsSource, ActionPath.ActionResults.ErrorDetected
                                            ' These results remove any filters set earlier for
                                            ' the path, so its events are processed again.
                                            IsAllowed = False
                                        ' All other results leave existing filters untouched.
                                        Case Else
                                            Continue For
                                    End Select

                                    ExpireTime = DateTime.UtcNow
                                Else
                                    ' Before completion, only paths whose copy or move
                                    ' finished get a filter.
                                    If .ActionResult <> ActionPath.ActionResults.MoveComplete AndAlso
                                       .ActionResult <> ActionPath.ActionResults.CopyComplete Then
                                        'The file was skipped, so the change log could not fire. 
                                        'Skip adding any self-generated change filters. 
                                        Continue For
                                    End If
                                    ExpireTime = #12/31/2078#
                                End If

                                ' Same packing as in SearchEventFilter. Changing either one
                                ' alone makes every self-generated event look like a real
                                ' change.
                                RelRootIdx = CLng(CLng(ftRequest.IdxRel) << 32) Or CLng(.RootIndex)
                                SelfGenEventRoot = Nothing
                                If Not m_SelfGenEventRoots.TryGetValue(RelRootIdx, SelfGenEventRoot) Then
                                    SelfGenEventRoot = New SelfGenEventRoot
                                    SelfGenEventRoot.RelIdx = ftRequest.IdxRel
                                    SelfGenEventRoot.RootIdx = .RootIndex
                                    m_SelfGenEventRoots.Add(RelRootIdx, SelfGenEventRoot)
                                End If

                                ' Up to four entries are written: the item, its parent folder,
                                ' and for renames the new name and its parent folder. Only the
                                ' item entry carries the truncation and security flags.
                                SelfSubPath = (ftRequest.Subfolder & .FileName).ToUpperInvariant
                                UpdateFilterItem _
                                (SelfGenEventRoot, SelfSubPath, ExpireTime, IsAllowed,
                                  (ftRequest.IsFolder AndAlso ftRequest.FileAction = FileTaskRequest.ActionRequests.DeleteFolder AndAlso
                                                    (.Flags And ActionPath.ItemProperties.RecycleAttempted) <> 0 AndAlso
                                                    (.SuperOpenParams.CurAttributes And ActionPath.ItemAttributes.Directory) <> 0),
                                  (ftRequest.IsFolder AndAlso ftRequest.FileAction = FileTaskRequest.ActionRequests.FolderSecurityChanged AndAlso .SuperOpenParams.SecurityDescriptor IsNot Nothing))

                                SelfSubPath = cSPI.MELRADEX_NoBackslashAtEnd(ftRequest.Subfolder, "").ToUpperInvariant
                                UpdateFilterItem(SelfGenEventRoot, SelfSubPath, ExpireTime, IsAllowed, False, False)

                                If Len(.NewFileName) > 0 Then
                                    SelfSubPath = cSPI.MELRADEX_NoBackslashAtEnd(.NewFileName, "").ToUpperInvariant
                                    UpdateFilterItem(SelfGenEventRoot, SelfSubPath, ExpireTime, IsAllowed, False, False)

                                    SelfSubPath = cSPI.MELRADEX_GetDirFromPath(.NewFileName, False).ToUpperInvariant
                                    UpdateFilterItem(SelfGenEventRoot, SelfSubPath, ExpireTime, IsAllowed, False, False)
                                End If
                            End If
                        End With
                    Next
                    'END OF: For Each ActivePath In ftRequest.ActionPaths

                    If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg( _
                                $"Total active filters={SelfGenChangeEventsCount:n0}", True, True)
                End SyncLock

            End With

        Catch ex As Exception
            SPI_AssertErrAttach(ex, "", "")
            Throw
        Finally
            cSPI.SPI_RoutinePop(Indx)
        End Try

    End Sub

    ''' <summary>
    ''' EventTime here is the expiry time to store. Flags are only ever switched on, never
    ''' cleared.
    ''' </summary>
    Private Sub UpdateFilterItem( _
        SelfGenEventRoot As SelfGenEventRoot, _
        Subpath As String, _
        EventTime As DateTime, _
        AllowAddFilter As Boolean, _
        IsFolderTrunc As Boolean, _
        IsFolderSecurityChange As Boolean)

        With SelfGenEventRoot
            Dim SelfGenChangeEvent As SelfGenEventRoot.SelfGenEvent = Nothing

            If .SelfGenChangeEvents.TryGetValue(Subpath, SelfGenChangeEvent) Then
                If AllowAddFilter Then

                    ' When the expiry is unchanged the call changes nothing, including the
                    ' flags.
                    If SelfGenChangeEvent.ExpireTime <> EventTime Then
                        If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg( _
                                $"UpdateFilterItem Updating RelIdx={.RelIdx}, RootIdx={.RootIdx}, Subpath={Subpath}, " & _
                                $"EventTime.ToLocalTime={EventTime.ToLocalTime:yyyy-MM-dd HH:mm:ss}, " & _
                                $"IsFolderTrunc={IsFolderTrunc}, IsFolderSecurityChange={IsFolderSecurityChange}", True, True)

                        If IsFolderTrunc Then .SelfGenChangeEvents(Subpath).IsFolderTrunc = True
                        If IsFolderSecurityChange Then .SelfGenChangeEvents(Subpath).IsFolderSecurityChange = True
                        .SelfGenChangeEvents(Subpath).ExpireTime = EventTime

                        'Optimization: Save the time of the next item to expire 
                        If EventTime < .NextSelfChangeExpire Then .NextSelfChangeExpire = EventTime

                        'Only enqueue expires that are immediate. Delayed expires only require an update to the NextSelfChangeExpire item
                        If EventTime < #12/31/2078# Then .NextSelfGenExpires.Enqueue(Subpath)
                    End If

                Else
                    If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg( _
                            $"UpdateFilterItem removing RelIdx={.RelIdx}, RootIdx={.RootIdx}, Subpath={Subpath}", True, True)

                    ' With AllowAddFilter False an existing entry is removed; a missing entry
                    ' stays absent.
                    .SelfGenChangeEvents.Remove(Subpath)
                End If

            Else
                If AllowAddFilter Then
                    If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg( _
                            $"UpdateFilterItem Adding RelIdx={.RelIdx}, RootIdx={.RootIdx}, Subpath={Subpath}, " & _
                            $"EventTime.ToLocalTime={EventTime.ToLocalTime:yyyy-MM-dd HH:mm:ss}, " & _
                            $"IsFolderTrunc={IsFolderTrunc}, IsFolderSecurityChange={IsFolderSecurityChange}", True, True)

                    SelfGenChangeEvent = New SelfGenEventRoot.SelfGenEvent With {.IsFolderTrunc = IsFolderTrunc,
                            .IsFolderSecurityChange = IsFolderSecurityChange, .ExpireTime = EventTime}
                    .SelfGenChangeEvents.Add(Subpath, SelfGenChangeEvent)

                    If EventTime < .NextSelfChangeExpire Then .NextSelfChangeExpire = EventTime
                    If EventTime < #12/31/2078# Then .NextSelfGenExpires.Enqueue(Subpath)
                End If
            End If
        End With

    End Sub

End Class
' End of TaskQueueManager Class        
' End of SyncQMgrLib namespace
