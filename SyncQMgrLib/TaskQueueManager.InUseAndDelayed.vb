' Decides whether a file or folder still has pending work, moves delayed file tasks into the main
' request queue, and prunes expired self-generated change filters. Conflict checks look at
' m_RequestQueue, which is keyed by a time string plus a ten-digit suffix. They also look at
' m_DelayedRequestQueue, m_BusyRequests and m_CompletedRequestQueue, and m_QueueIndexes gives
' exact-key lookups. FileInUse, NodeInUse and QueueAllDelayedRequests hold the LockJrnlQueues
' mutex for their whole run, while ChildItemInUse and RequeueDelayedRequests take no lock
' themselves. RequeueDelayedRequests calls ChildItemInUse while the request under test is still in
' the delayed queue. Filter pruning is guarded separately by m_SelfGenChangeEventsLock.
Imports System.Collections.Generic
Imports System.Diagnostics.CodeAnalysis
Imports System.Threading
Imports DorleTra
Imports PelneVex

Partial Public Class TaskQueueManager
    Implements IDisposable
    'References to external components
    Public Sub DiscardObsoleteEventFilters(EventTime As Date, RelIdx As Integer, RootIndex As Integer, Optional ForceScan As Boolean = False)
        ' Drops expired entries from one event root's SelfGenChangeEvents, walking
        ' NextSelfGenExpires from the front. The root key packs RelIdx into the upper 32 bits and
        ' RootIndex into the lower bits, so RelIdx=3 and RootIndex=5 give 3*4294967296 Or 5 =
        ' 12884901893.
        Dim EventRootIdx As Long = (CLng(RelIdx) << 32) Or RootIndex
        Dim EventRoot As SelfGenEventRoot = Nothing
        ' Test if scan is required
        SyncLock m_SelfGenChangeEventsLock
            ' An unknown root means there are no filters to prune, so the method returns before
            ' any routine handle is pushed.
            If Not m_SelfGenEventRoots.TryGetValue(EventRootIdx, EventRoot) Then Return
            ' NextSelfChangeExpire acts as a cheap gate: while EventTime is earlier than it, no
            ' scan runs unless ForceScan is set, and only the root's state is logged.
            If EventTime < EventRoot.NextSelfChangeExpire AndAlso Not ForceScan Then
                If cMELRADEX.cMELRADEXLog.LogIsActive Then
                    With EventRoot
                        cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Filters for RelIdx={0}, RootIndex={1}. SelfGenChangeEvents.Count={2:n0}, NextSelfChangeExpire.ToLocalTime={3:yyyy-MM-dd HH:mm:ss}, NextSelfGenExpires.Count={4:n0}",
                                                             .RelIdx, .RootIdx, .SelfGenChangeEvents.Count, .NextSelfChangeExpire.ToLocalTime, .NextSelfGenExpires.Count), True, True)
                    End With
                End If
                Return
            End If
        End SyncLock
        Dim hRoutine As Integer
        Dim RemoveCount As Integer
        Try
            ' The handle pushed here is popped in Finally on every exit, including the early
            ' Return inside the loop below.
            hRoutine = cMELRADEX.MELRADEX_RoutinePush("TaskQueueManager.DiscardObsoleteEventFilters", -2)
            With EventRoot
                If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("ForceScan={0}, EventTime={1:yyyy-MM-dd HH:mm:ss}, RelIdx={2}, RootIndex={3}, NextSelfGenExpires.Count={4:n0}",
                                                                                      ForceScan, EventTime.ToLocalTime, RelIdx, RootIndex, .NextSelfGenExpires.Count), True, True)
                ' The lock is taken again for the scan, so the root's collections may have changed
                ' since the check above; the scan works on whatever the queue holds now.
                SyncLock m_SelfGenChangeEventsLock
                    ' Remove all events with an elapsed expiration time
                    While .NextSelfGenExpires.Count > 0
                        ' Only the front entry is ever examined, so the loop stops at the first
                        ' unexpired entry and leaves it and everything behind it for a later call.
                        Dim SubPath As String = .NextSelfGenExpires.Peek
                        Dim SelfGenEvent As SelfGenEventRoot.SelfGenEvent = Nothing
                        ' A SubPath no longer in SelfGenChangeEvents is a stale queue entry; it is
                        ' dropped without counting toward RemoveCount.
                        If Not .SelfGenChangeEvents.TryGetValue(SubPath, SelfGenEvent) Then
                            .NextSelfGenExpires.Dequeue()
                            Continue While
                        End If
                        ' Is this an obsolete marker event?
                        If SelfGenEvent.ExpireTime >= #12/31/2078# Then
                            ' Marker entries are dequeued, but their dictionary entry is kept, so
                            ' the filter stays in SelfGenChangeEvents.
                            .NextSelfGenExpires.Dequeue()
                            Continue While
                        End If

                        ' Does the SelfGeneratedChangeEvents dictionary have an entry that is not expired?
                        If SelfGenEvent.ExpireTime > EventTime Then
                            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                                cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Future expire time found for RelIdx={0}, RootIndex={1}, SubPath={2}, ExpireTime.ToLocalTime={3:yyyy-MM-dd HH:mm:ss}",
                                                                     RelIdx, RootIndex, SubPath, SelfGenEvent.ExpireTime.ToLocalTime), True, True)
                            End If

                            ' Leave the remainder on the queue
                            Return
                        End If

                        ' Remove events with an expiration time of EventTime or earlier
                        If cMELRADEX.cMELRADEXLog.LogIsActive Then
                            cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Removing expired filter for RelIdx={0}, RootIndex={1}, SubPath={2}, ExpireTime.ToLocalTime={3:yyyy-MM-dd HH:mm:ss}",
                                                                 RelIdx, RootIndex, SubPath, SelfGenEvent.ExpireTime.ToLocalTime), True, True)
                        End If
                        ' The dictionary entry and the queue entry are removed together so the two
                        ' collections stay in step.
                        .SelfGenChangeEvents.Remove(SubPath)
                        .NextSelfGenExpires.Dequeue()
                        RemoveCount += 1
                    End While
                End SyncLock
            End With
        Catch ex As Exception
            ' The exception is annotated, then rethrown with Throw, which keeps its original stack
            ' trace.
            MELRADEX_AssertErrAttach(ex, "", "")
            Throw
        Finally
            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                ' The summary retakes the lock because it reads the root's collections; EventRoot
                ' is set here because the earlier Returns happen before the Try.
                SyncLock m_SelfGenChangeEventsLock
                    With EventRoot
                        cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Removed {0:n0} filters for RelIdx={1}, RootIndex={2}. SelfGenChangeEvents.Count={3:n0}, NextSelfChangeExpire.ToLocalTime={4:yyyy-MM-dd HH:mm:ss}, NextSelfGenExpires.Count={5:n0}",
                                                             RemoveCount, .RelIdx, .RootIdx, .SelfGenChangeEvents.Count, .NextSelfChangeExpire.ToLocalTime, .NextSelfGenExpires.Count), True, True)
                    End With
                End SyncLock
            End If
            cMELRADEX.MELRADEX_RoutinePop(hRoutine)
        End Try
    End Sub
    ''' <summary>
    ''' Reports whether m_QueueIndexes holds an exact key for this file, built as NodeItemId
    ''' followed by the uppercased file name. For example, NodeItemId "N\" with "a.txt" looks up
    ''' "N\A.TXT". No prefix scan is made, so only a pending action on the file itself counts.
    ''' </summary>
    Public Function FileInUse(NodeItemId As String, FileName As String) As Boolean
        ' Check to see if an action is already pending for this file
        Dim hRoutine As Integer
        Try
            hRoutine = cMELRADEX.MELRADEX_RoutinePush("TaskQueueManager.FileInUse", 0)
            ' The mutex is held for the lookup and released in Finally whether the lookup succeeds
            ' or throws.
            LockJrnlQueues.WaitOne()
            FileInUse = m_QueueIndexes.ContainsKey(NodeItemId & FileName.ToUpperInvariant)
            If FileInUse AndAlso cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("FileInUse = True in QueueIndexes for " & NodeItemId & FileName.ToUpperInvariant, True, True)
        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex, "", "")
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(hRoutine)
            LockJrnlQueues.ReleaseMutex()
        End Try
    End Function
    ''' <summary>
    ''' Looks for any request whose NodeItemId starts with a prefix derived from Request and returns
    ''' on the first hit. It skips a SureSyncTempFolder wrapper entry whose NodeItemId equals that
    ''' prefix. The request and busy collections are always scanned; TestDelayed and TestCompleted
    ''' switch on the delayed and completed scans. It takes no lock itself.
    ''' </summary>
    Private Function ChildItemInUse(Request As MELRADEXFileIOShared.FileTaskRequest, TestCompleted As Boolean, TestDelayed As Boolean) As Boolean
        Dim hRoutine As Integer
        Try
            hRoutine = cMELRADEX.MELRADEX_RoutinePush("TaskQueueManager.ChildItemInUse", -2)
            Dim NodeItemId As String
            ' For an ordinary folder the prefix is the folder's own path plus a backslash, so only
            ' items inside it match: NodeItemId "N\" with folder "Sub" gives "N\SUB\". For files
            ' and the wrapper folder the prefix is the request's own NodeItemId, which also
            ' matches other items sharing that parent.
            If Request.IsFolder AndAlso Request.PrimaryFileName <> SureSyncTempFolder Then NodeItemId = Request.NodeItemId & Request.PrimaryFileName.ToUpperInvariant & "\" Else NodeItemId = Request.NodeItemId
            'Check queues for child items of this item Or the item itself
            For Each Qrequest As MELRADEXFileIOShared.FileTaskRequest In m_RequestQueue.Values
                If Qrequest.NodeItemId.StartsWith(NodeItemId) Then
                    ' Without this skip, a wrapper entry sitting at exactly the prefix would count
                    ' as a conflict.
                    If Qrequest.IsFolder AndAlso Qrequest.PrimaryFileName = SureSyncTempFolder AndAlso Qrequest.NodeItemId = NodeItemId Then Continue For ' Ignore wrapper folder
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg($"Child request in queue: {Qrequest.FileAction.ToString}, RequestId={Qrequest.RequestId.ToString}, Path={Qrequest.NodeItemId & Qrequest.PrimaryFileName}" & vbNewLine & $"New request: {Request.FileAction.ToString}, RequestId={Request.RequestId.ToString}, Path={Request.NodeItemId & Request.PrimaryFileName}", True, True)
                    Return True
                End If
            Next
            If TestDelayed Then
                For Each Qrequest As MELRADEXFileIOShared.FileTaskRequest In m_DelayedRequestQueue
                    ' Request may still be in m_DelayedRequestQueue when RequeueDelayedRequests
                    ' calls this, so it is skipped here to avoid matching itself.
                    If Qrequest Is Request OrElse Not Qrequest.NodeItemId.StartsWith(NodeItemId) Then Continue For ' Ignore this item (can't be both child and parent)
                    If Qrequest.IsFolder AndAlso Qrequest.PrimaryFileName = SureSyncTempFolder AndAlso Qrequest.NodeItemId = NodeItemId Then Continue For ' Ignore wrapper folder
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg($"DelayedRequestQueue item in use: {Qrequest.FileAction.ToString}, RequestId={Qrequest.RequestId.ToString}, Path={Qrequest.NodeItemId & Qrequest.PrimaryFileName}" & vbNewLine & $"New request: {Request.FileAction.ToString}, RequestId={Request.RequestId.ToString}, Path={Request.NodeItemId & Request.PrimaryFileName}", True, True)
                    Return True
                Next
            End If
            For Each BusyRequest As MELRADEXFileIOShared.FileTaskRequest In m_BusyRequests.Values
                If Not BusyRequest.NodeItemId.StartsWith(NodeItemId) Then Continue For
                If BusyRequest.IsFolder AndAlso BusyRequest.PrimaryFileName = SureSyncTempFolder AndAlso BusyRequest.NodeItemId = NodeItemId Then Continue For ' Ignore wrapper folder
                If cMELRADEX.cMELRADEXLog.LogIsActive Then
                    Dim FileAction = BusyRequest.FileAction
                    ' ActionResult entries carry their real action in ForwardedFileAction; the
                    ' swap only changes the log text.
                    If FileAction = MELRADEXFileIOShared.FileTaskRequest.ActionRequests.ActionResult Then FileAction = BusyRequest.ForwardedFileAction
                    cMELRADEX.cMELRADEXLog.InsertMsg($"BusyRequest item in use: {FileAction.ToString}, RequestId={BusyRequest.RequestId.ToString}, Path={BusyRequest.NodeItemId & BusyRequest.PrimaryFileName}" & vbNewLine & $"New request: {Request.FileAction.ToString}, RequestId={Request.RequestId.ToString}, Path={Request.NodeItemId & Request.PrimaryFileName}", True, True)
                End If
                Return True
            Next
            ' Check for children in the final phases of event processing
            If TestCompleted Then
                For Each Qrequest As MELRADEXFileIOShared.FileTaskRequest In m_CompletedRequestQueue
                    If Not Qrequest.NodeItemId.StartsWith(NodeItemId) Then Continue For
                    If Qrequest.IsFolder AndAlso Qrequest.PrimaryFileName = SureSyncTempFolder AndAlso Qrequest.NodeItemId = NodeItemId Then Continue For
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg($"CompletedRequestQueue item in use: {Qrequest.FileAction.ToString}, RequestId={Qrequest.RequestId.ToString}, Path={Qrequest.NodeItemId & Qrequest.PrimaryFileName}" & vbNewLine & $"New request: {Request.FileAction.ToString}, RequestId={Request.RequestId.ToString}, Path={Request.NodeItemId & Request.PrimaryFileName}", True, True)
                    Return True
                Next
            End If
        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex, "", "")
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(hRoutine)
        End Try
    End Function
    ''' <summary>
    ''' Unlike ChildItemInUse, this takes the mutex, ignores wrapper folders and always checks the
    ''' completed queue unless CheckCompleted is False (a caller that works through the completed
    ''' queue itself). Any queued request whose NodeItemId starts with the given id counts as busy.
    ''' </summary>
    Public Function NodeInUse(NodeItemId As String) As Boolean
        ' This overload always includes the completed queue in the scan.
        Return NodeInUse(NodeItemId, True)
    End Function
    ''' <summary>
    ''' Checks for an exact m_QueueIndexes key first, then prefix-scans the request, delayed and
    ''' busy collections, plus the completed queue when CheckCompleted is set. Here NodeItemId is
    ''' used unchanged as the prefix and no wrapper-folder entry is skipped. So passing "N\SUB" also
    ''' matches entries under "N\SUB2\".
    ''' </summary>
    Public Function NodeInUse(NodeItemId As String, CheckCompleted As Boolean) As Boolean
        Dim hRoutine As Integer
        Try
            hRoutine = cMELRADEX.MELRADEX_RoutinePush("TaskQueueManager.NodeInUse", -2)
            LockJrnlQueues.WaitOne()
            NodeInUse = m_QueueIndexes.ContainsKey(NodeItemId)
            If NodeInUse Then
                If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("NodeInUse=True on QueueIndexes for " & NodeItemId, True, True)
                ' Returning inside Try still runs Finally, which pops the routine handle and
                ' releases the mutex.
                Return True
            End If

            'Check queues for child items of this item Or the item itself
            For Each Qrequest In m_RequestQueue.Values
                If Qrequest.NodeItemId.StartsWith(NodeItemId) Then
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("RequestQueue item in use: " & Qrequest.NodeItemId & Qrequest.PrimaryFileName & vbNewLine &
                                                                            "For NodeItemId=" & NodeItemId, True, True)
                    Return True
                End If
            Next
            For Each Qrequest In m_DelayedRequestQueue
                If Qrequest.NodeItemId.StartsWith(NodeItemId) Then
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("DelayedRequestQueue item in use: " & Qrequest.NodeItemId & Qrequest.PrimaryFileName & vbNewLine &
                                                                            "For NodeItemId=" & NodeItemId, True, True)
                    Return True
                End If
            Next
            For Each BusyRequest In m_BusyRequests.Values
                If BusyRequest.NodeItemId.StartsWith(NodeItemId) Then
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("BusyRequest item in use: " & BusyRequest.NodeItemId & BusyRequest.PrimaryFileName & vbNewLine &
                                                                            "For NodeItemId=" & NodeItemId, True, True)
                    Return True
                End If
            Next
            ' Check for children in the final phases of event processing
            If CheckCompleted Then
            For Each Qrequest In m_CompletedRequestQueue
                If Qrequest.NodeItemId.StartsWith(NodeItemId) Then
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("CompletedRequestQueue item in use: " & Qrequest.NodeItemId & Qrequest.PrimaryFileName & vbNewLine &
                                                                            "For NodeItemId=" & NodeItemId, True, True)
                    Return True
                End If
            Next
            End If
        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex, "", "")
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(hRoutine)
            LockJrnlQueues.ReleaseMutex()
        End Try
    End Function
    ''' <summary>
    ''' Moves due delayed requests into m_RequestQueue. It runs only when TestDelayedRequestQueue is
    ''' set or when the earliest WhenToProcess seen on the last pass has arrived.
    ''' </summary>
    Private Sub RequeueDelayedRequests()
        ' Allows delayed requests to enter the request queue after a timer expires
        Static NextDelayedDate As Date = #12/31/2078#
        If TestDelayedRequestQueue OrElse Date.UtcNow >= NextDelayedDate Then
            Dim hRoutine As Integer
            Try
                hRoutine = cMELRADEX.MELRADEX_RoutinePush("TaskQueueManager.RequeueDelayedRequests", -2)
                ' Clearing the flag and the date first lets this pass recompute NextDelayedDate as
                ' the minimum over every request it examines, including those it moves.
                TestDelayedRequestQueue = False
                NextDelayedDate = #12/31/2078#
                ' 1/1/1900 means no copy has set a shared start time yet in this pass.
                Dim NextNewCopyQueued = #1/1/1900#
                ' Working with the Linked List from back to front should minimize
                ' chances of race conditions
                For i = m_DelayedRequestQueue.Count - 1 To 0 Step -1
                    ' Walking the indexes downward means Remove never shifts an entry that has not
                    ' been visited yet.
                    Dim Request = m_DelayedRequestQueue(i)
                    With Request
                        If .WhenToProcess < NextDelayedDate Then NextDelayedDate = .WhenToProcess  ' Insure that all delayed requests are examined so that NextDelayedDate is sure to be the earliest (considering DelayFileCopies setting changes)
                        ' A request that is not yet due waits only while something is queued or
                        ' busy; when both m_RequestQueue and m_BusyRequests are empty it is moved
                        ' now, whatever its WhenToProcess.
                        If .WhenToProcess > Date.UtcNow AndAlso (m_RequestQueue.Count > 0 OrElse m_BusyRequests.Count > 0) Then Continue For ' Nothing to do yet
                        ' Files and most folder actions may move at once. Folder creates and
                        ' undo-deletes first need no pending scan and no child in the request,
                        ' delayed or busy collections; the completed queue is not checked.
                        Dim CanBeQueued As Boolean = Not .IsFolder OrElse (.FileAction <> MELRADEXFileIOShared.FileTaskRequest.ActionRequests.CreateFolder AndAlso .FileAction <> MELRADEXFileIOShared.FileTaskRequest.ActionRequests.UndoDeleteFolder)
                        If Not CanBeQueued Then CanBeQueued = Not ptrAnyScanPending(Request) AndAlso Not ChildItemInUse(Request, False, True)
                        If CanBeQueued Then
                            ' A request that IsBusyFolderDeleteOrRename reports as blocked stays
                            ' delayed for a later pass.
                            If IsBusyFolderDeleteOrRename(Request, False) Then Continue For
                            ' Test if file task can be queued yet (with disk busy throttle)
                            If m_AllowDiskBusyThrottle AndAlso
                                                            .IsCopyAction Then
                                ' Make sure all ComServers involved in action are not too busy for any file copy
                                ' actions
                                Dim DiskBusyThrottleResult = False
                                ' Only paths whose ActionResult is EncryptOk are checked; a single
                                ' such ComServer with DelayFileCopies set keeps the whole copy
                                ' delayed.
                                For Each ActionPath In .ActionPaths
                                    If ActionPath.ActionResult = MELRADEXFileIOShared.ActionPath.ActionResults.EncryptOk Then
                                        Dim ComService = m_ComServiceSet.FindServiceByComputerName(ActionPath.ComServerNameUpper)
                                        If ComService.DelayFileCopies Then
                                            If cMELRADEX.cMELRADEXLog.LogIsActive Then _
                                                   cMELRADEX.cMELRADEXLog.InsertMsg($"{ComService.DisplayName(False)} is too busy to process a new copy action. ", True, True)
                                            DiskBusyThrottleResult = True
                                            Exit For
                                        End If
                                    End If
                                Next
                                If DiskBusyThrottleResult Then Continue For
                            End If

                            ' The request is removed before it is re-added, so after this step it
                            ' sits in only one queue.
                            m_DelayedRequestQueue.Remove(Request)
                            ' To avoid a race condition if a child folder is created in the same second this folder is created,
                            ' bump the WhenToProcess time so that this task goes at the end of the current second
                            If .IsFolder AndAlso (.FileAction = MELRADEXFileIOShared.FileTaskRequest.ActionRequests.CreateFolder OrElse .FileAction = MELRADEXFileIOShared.FileTaskRequest.ActionRequests.UndoDeleteFolder) Then
                                .WhenToProcess = Date.UtcNow.AddSeconds(0.5)
                            ' Once a CollisionCopyOnFromside copy is met, that copy keeps its own
                            ' WhenToProcess and sets NextNewCopyQueued to now plus one second.
                            ' Every copy met after it in this pass takes that time, and copies met
                            ' before it keep their own.
                            ElseIf .IsCopyAction Then
                                If NextNewCopyQueued > #1/1/1900# Then
                                    .WhenToProcess = NextNewCopyQueued
                                ElseIf (Request.Flags And MELRADEXFileIOShared.FileTaskRequest.Flagged.CollisionCopyOnFromside) <> 0 Then
                                    NextNewCopyQueued = Date.UtcNow.AddSeconds(1)
                                End If
                            End If
                            ' Does the item fall in to the current queue range?
                            Dim Suffix = Interlocked.Increment(m_FileTaskRequestSuffix)
                            ' The key is the round-trip "o" timestamp plus the suffix padded to
                            ' ten digits, so suffix 42 becomes "0000000042". Requests with equal
                            ' WhenToProcess thus still get distinct keys, and for times of the
                            ' same kind the string order follows time, then suffix.
                            m_RequestQueue.Add(.WhenToProcess.ToString("o") & Suffix.ToString("0000000000"), Request)
                            ' m_RequestQueued is signalled for each moved request so a waiter can
                            ' pick up the new work.
                            m_RequestQueued.Set()
                            If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Re-Queued to RequestQueue: FileAction={0}, WhenToProcess.ToLocalTime={1:yyyy-MM-dd HH:mm:ss}, Path={2}, RequestId={3}",
                                                                                                  .FileAction.ToString, .WhenToProcess.ToLocalTime, .NodeItemId & Request.PrimaryFileName, .RequestId.ToString), True, True)
                        End If
                    End With
                Next
            Catch ex As Exception
                MELRADEX_AssertErrAttach(ex, "", "")
                Throw
            Finally
                ' The summary is logged only while delayed requests remain.
                If cMELRADEX.cMELRADEXLog.LogIsActive AndAlso m_DelayedRequestQueue.Count > 0 Then
                    cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("{0:n0} items in DelayedRequestQueue. NextDelayedDate.ToLocalTime={1:yyyy-MM-dd HH:mm:ss}, m_AllowDiskBusyThrottle={2}",
                                                          m_DelayedRequestQueue.Count, NextDelayedDate.ToLocalTime, m_AllowDiskBusyThrottle), True, True)
                    ' If RequestQueue is empty and the next delayed request is later then no task is ready to process.
                    If m_RequestQueue.Count = 0 AndAlso NextDelayedDate > Date.UtcNow Then
                        ' Dump the delayed request queue to the journal file
                        For Each Req In m_DelayedRequestQueue
                            cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("DelayedRequest WhenToProcess.ToLocalTime={0:yyyy-MM-dd HH:mm:ss}, JrnlItemNumber={1}, Path={2}",
                                                                 Req.WhenToProcess.ToLocalTime, Req.JrnlItemNumber, Req.NodeItemId & Req.PrimaryFileName), True, True)
                        Next
                    End If
                End If
                ' The routine handle is popped on every exit of the timed pass, including when the
                ' loop throws.
                cMELRADEX.MELRADEX_RoutinePop(hRoutine)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Under the LockJrnlQueues mutex, moves every delayed request into m_RequestQueue at once. It
    ''' skips the scan, child, busy-folder and throttle checks that RequeueDelayedRequests applies.
    ''' </summary>
    Public Sub QueueAllDelayedRequests()
        Dim hRoutine As Integer
        Try
            hRoutine = cMELRADEX.MELRADEX_RoutinePush("TaskQueueManager.QueueAllDelayedRequests", -2)
            LockJrnlQueues.WaitOne()
            ' One UtcNow is captured so every moved request shares the same WhenToProcess, leaving
            ' only the suffix to order them. Because the walk runs back to front, with three
            ' delayed items the one at index 2 gets the smallest suffix and index 0 the largest.
            Dim UtcNow = Date.UtcNow
            For i = m_DelayedRequestQueue.Count - 1 To 0 Step -1
                Dim Request = m_DelayedRequestQueue(i)
                ' Removing the entry at the current index leaves lower indexes in place for the
                ' rest of the walk.
                m_DelayedRequestQueue.Remove(Request)
                ' Does the item fall in to the current queue range?
                Request.WhenToProcess = UtcNow
                Dim Suffix = Interlocked.Increment(m_FileTaskRequestSuffix)
                m_RequestQueue.Add(Request.WhenToProcess.ToString("o") & Suffix.ToString("0000000000"), Request)
                If cMELRADEX.cMELRADEXLog.LogIsActive Then
                    cMELRADEX.cMELRADEXLog.InsertMsg($"Re-Queued to RequestQueue: {Request.FileAction.ToString} {Request.NodeItemId & Request.PrimaryFileName}, RequestId={Request.RequestId}", True, True)
                End If
            Next
            ' The event is signalled once after the loop, even when there was nothing to move; the
            ' static NextDelayedDate in RequeueDelayedRequests is left as it was.
            m_RequestQueued.Set()
        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex, "", "")
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(hRoutine)
            ' The mutex taken at the start is released here on both normal and exceptional exit.
            LockJrnlQueues.ReleaseMutex()
        End Try
    End Sub
End Class
