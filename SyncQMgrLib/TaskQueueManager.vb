' Accepts FileTaskRequest objects into an in-memory planning queue, releases requests held for a
' restored path, and splits a planned request into one task per target server before handing the
' tasks to worker threads. m_RequestQueue stays sorted by a key built from WhenToProcess plus a
' rising suffix. m_DelayedRequestQueue receives, from this code, only folder deletes of
' SureSyncTempFolder that cannot run yet, and m_QueueIndexes counts queued entries per file and
' per node. LockJrnlQueues guards these collections and m_BusyRequests: QueueFileTaskRequest and
' PathRestored take it, SendRequestToService inherits it from its caller, and each releases it on
' all exit paths. After adding work, the code signals m_RequestQueued or m_JrnlWorkQueued so that
' a waiting thread can resume.
Imports System.Threading.Thread
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Threading
Imports MELRADEXComServiceSetLib.IComServiceSet
Imports PelneVex.ISPIEnum
Imports System.ServiceProcess
Imports DorleTra
Imports DorleTra.MELRADEXCommon
Imports MELRADEXComServiceSetLib.IComServer
Imports MELRADEXComServiceSetLib
Imports System.Security
Imports MELRADEXFileIOShared
Imports MELRADEXFileIOShared.FileTaskRequest
Imports MELRADEXComServiceSetLib.ComAgentClasses
Imports MELRADEXFileIOShared.ActionPath
Imports DorleTra.MELRADEXCommon.EventSeverity
Imports Microsoft.Win32.SafeHandles
Imports System.ComponentModel
Imports DorleTra.MELRADEXQueueLibExchange
Imports SyncQMgrLib.SyncJrnlRequest
Imports SyncDBLib
Imports SyncDBLib.DBTables



Partial Public Class TaskQueueManager
    Implements IDisposable

    Private Const ModuleName As String = "TaskQueueManager"

    Public ptrReleaseFileLock As ReleaseFileLock
    Private m_PumpReqThread As Thread


    Public ptrAnyScanPending As AnyScanPending
    Private _TestDelayedRequestQueue As Boolean

    ''' <summary>
    ''' Backs the Friend shared accessor cTaskQueueManager, so code in the same assembly can reach
    ''' one instance without holding a reference.
    ''' </summary>
    Private Shared _cTaskQueueManager As TaskQueueManager

    ''' <summary>
    ''' Win32 RtlMoveMemory bound to raw pointers: it copies Length bytes from Source to
    ''' DestinationAddr, handles overlapping ranges and checks no bounds, so both blocks must span
    ''' at least Length bytes.
    ''' </summary>
    Private Declare Sub CopyMemory Lib "kernel32" Alias "RtlMoveMemory" (ByVal DestinationAddr As IntPtr, ByVal Source As IntPtr, ByVal Length As Integer)
    ''' <summary>
    ''' Same entry point, but Source is marshalled as a null-terminated UTF-16 string, so Length
    ''' counts bytes at two per character, e.g. 10 for a five-character string without its
    ''' terminator.
    ''' </summary>
    Private Declare Sub CopyMemoryString Lib "kernel32" Alias "RtlMoveMemory" (ByVal DestinationAddr As IntPtr, <MarshalAs(UnmanagedType.LPWStr)> ByVal Source As String, ByVal Length As Integer)

    ''' <summary>
    ''' Marks m_DelayedRequestQueue for another look; this code sets it when a request is delayed
    ''' and when a request completes with no pending target path.
    ''' </summary>
    Public Property TestDelayedRequestQueue() As Boolean
        Get
            Return _TestDelayedRequestQueue
        End Get
        Set(value As Boolean)
            _TestDelayedRequestQueue = value
        End Set
    End Property

    Friend Shared ReadOnly Property cTaskQueueManager As TaskQueueManager
        Get
            Return _cTaskQueueManager
        End Get
    End Property

    Public ReadOnly Property LockJrnlQueues As MELRADEXMutexTraced
        Get
            Return _LockJrnlQueues
        End Get
    End Property
    ''' <summary>
    ''' Requests handed to SendRequestToService and not yet finished; this code lowers it only with
    ''' Interlocked.Decrement, whenever a request ends without being dispatched.
    ''' </summary>
    Private m_SentToServiceCount As Int32
    Private m_PrivateTracing As Boolean

    Private m_ComServiceSet As ComServiceSet

    Private m_JrnlItemNumber As Int32
    Public ReadOnly Property LatestJrnlEventQueueTime As DateTime
        Get
            Return _LatestJrnlEventQueueTime
        End Get
    End Property
    Private m_PendingLockCloses As Int32
    ''' <summary>
    ''' Reads the counter under LockJrnlQueues so that the value matches the queue state at that
    ''' moment.
    ''' </summary>
    Public ReadOnly Property PendingLockCloses As Int32
        Get
            LockJrnlQueues.WaitOne()
            PendingLockCloses = m_PendingLockCloses
            LockJrnlQueues.ReleaseMutex()
        End Get
    End Property

    Private m_CPUCounter As PerformanceCounter
    'added to follow (and count) SelfGenEvents

    Private disposedValue As Boolean

    ''' <summary>
    ''' Sums the pending self-generated change events of every root while holding
    ''' m_SelfGenChangeEventsLock, a Monitor lock separate from LockJrnlQueues, so the roots cannot
    ''' change during the enumeration.
    ''' </summary>
    Public ReadOnly Property SelfGenChangeEventsCount As Integer
        Get
            Dim sgjr As SelfGenEventRoot
            SelfGenChangeEventsCount = 0
            SyncLock m_SelfGenChangeEventsLock
                For Each sgjr In m_SelfGenEventRoots.Values
                    SelfGenChangeEventsCount += sgjr.SelfGenChangeEvents.Count
                Next
            End SyncLock
        End Get
    End Property


    Public ReadOnly Property RequestQueueCount As Integer
        Get
            ' This counts only the number requests in the planning phase.
            ' It does not include m_BusyRequests, which are requests which have been sent off
            ' to the service, and for which nodes have reported back.
            LockJrnlQueues.WaitOne()
            RequestQueueCount = m_RequestQueue.Count
            LockJrnlQueues.ReleaseMutex()
        End Get
    End Property
    Public ReadOnly Property DelayedRequestQueueCount As Integer
        Get
            DelayedRequestQueueCount = m_DelayedRequestQueue.Count
        End Get
    End Property
    ''' <summary>
    ''' Returns count of requests in DelayedRequestQueue whose file is not the SureSync Temp folder.
    ''' </summary>
    ''' <returns></returns>
    Public ReadOnly Property DelayedRequestCountForNonTemp As Integer
        Get
            LockJrnlQueues.WaitOne()
            If Me.m_DelayedRequestQueue.Count = 0 Then
                DelayedRequestCountForNonTemp = 0
            Else
                ' Compares PrimaryFileName with SureSyncTempFolder, so the temp-folder deletes
                ' that QueueFileTaskRequest parks are left out of this count.
                DelayedRequestCountForNonTemp = (From d In Me.m_DelayedRequestQueue
                                                Where d.PrimaryFileName <> SureSyncTempFolder
                                                Select d).Count
            End If
            LockJrnlQueues.ReleaseMutex()

        End Get
    End Property
    Public ReadOnly Property Terminating As Boolean
        Get
            Return m_Terminating
        End Get
    End Property

    ''' <summary>
    ''' Adds one request to the sorted planning queue, merges it into a request already queued for
    ''' the same file, or parks it on the delayed queue. LockJrnlQueues is held for the whole call
    ''' and released in Finally, including on the early exit after a merge.
    ''' </summary>
    Public Sub QueueFileTaskRequest(ByVal Request As FileTaskRequest)
        ' Doing this in a transaction as we need to ensure that we don't
        ' get a write error on the journal before we start the relationships.

        Dim methodNum As Int32
        Try

            ' The returned number is handed back to MELRADEX_RoutinePop in Finally, so the push
            ' and the pop stay paired on every exit.
            methodNum = cMELRADEX.MELRADEX_RoutinePush("TaskQueueManager.QueueFileTaskRequest", -2)

            '*****************************************
            '** Wait for access to journal queue. **
            '*****************************************

            LockJrnlQueues.WaitOne()

            If (Request.IsCopyAction) Then RequeueDelayedRequests()    'when in doubt, requeue so items are in date order.  10/21/2019

            ' RequestQueueCount and PendingLockCloses each take LockJrnlQueues again while this
            ' thread already holds it, so this line relies on the lock being re-entrant for its
            ' owner.
            cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("RequestQueueCount={0:n0}, PendingLockCloses={1:n0}", Me.RequestQueueCount, Me.PendingLockCloses), True, True)

            Dim SendToDelayedQueue As Boolean = False

            With Request

                ' The stamp is set before the merge and delay decisions, so even a request that is
                ' merged away below carries a queue time.
                .TaskQueueTime = DateTime.UtcNow

                AddFileId(Request.FileActionsRow)

                ' Per-file key: the node id followed by the upper-cased file name, so names that
                ' differ only in case share one entry; e.g. NodeItemId N1 and file c:\Dir\a.txt
                ' give N1C:\DIR\A.TXT.
                Dim FileKey As String = .NodeItemId & .PrimaryFileName.ToUpperInvariant


                If (m_QueueIndexes.ContainsKey(FileKey)) Then

                    ' Only requests without TaskNeedsLock may merge. When MergeRequestActions
                    ' reports success, the request is absorbed into the queued one and Exit Sub
                    ' skips both counters and the queueing, while Finally still releases the lock.
                    If ((.Flags And FileTaskRequestFlags.TaskNeedsLock) = 0) AndAlso (MergeRequestActions(Request)) Then

                        Exit Sub

                    End If

                    ' Each further queued request for the same file raises that file's count, e.g.
                    ' from 1 to 2.
                    m_QueueIndexes(FileKey) += 1

                Else

                    m_QueueIndexes.Add(FileKey, 1)
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("QueueIndex created for FileKey={0}", FileKey), True, True)

                End If


                '********************************
                '** Update Node Queue Counter  **
                '********************************

                If (m_QueueIndexes.ContainsKey(.NodeItemId)) Then

                    ' Per-node totals live in the same dictionary under the bare NodeItemId key,
                    ' beside the per-file keys; a merged request above never reaches this counter.
                    m_QueueIndexes(.NodeItemId) += 1
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("QueueIndex count incremented to {0:n0} for NodeItemId={1}", m_QueueIndexes(.NodeItemId), .NodeItemId), True, True)

                Else

                    'The QueueIndex counts the number of file queuing requests

                    m_QueueIndexes.Add(.NodeItemId, 1)
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("QueueIndex created for NodeItemId={0}", .NodeItemId), True, True)

                End If

            End With

            ' Proceed with setting up the relationship and file element statuses.
            If Request.FileAction = FileTaskRequest.ActionRequests.Delete AndAlso Request.IsFolder Then
                ' Check the view to see if there are any folders pending delete from the same directory
                ' block the processing of this new delete request.
                If Request.FileAction = FileTaskRequest.ActionRequests.Delete Then
                    Dim restricted As Boolean = False
                    ' One ActionPath carrying HistoryItemRestrictChildItems is enough to register
                    ' the folder as a pending restricted delete.
                    For Each ap As ActionPath In Request.ActionPaths
                        If CBool(ap.Flags And FileHistoryFlags.HistoryItemRestrictChildItems) Then
                            restricted = True
                            Exit For
                        End If
                    Next
                    If restricted Then
                        ' The trailing backslash makes the key a prefix of the per-file key of
                        ' anything inside the folder, e.g. N1C:\DIR\ for N1C:\DIR\A.TXT.
                        Dim parentKey As String = Request.NodeItemId & Request.PrimaryFileName.ToUpperInvariant & "\"
                        ' The first RequestId registered for a folder is kept; later deletes of
                        ' the same folder do not replace it.
                        If Not m_QueuedFolderDeletes.ContainsKey(parentKey) Then
                            m_QueuedFolderDeletes.Add(parentKey, Request.RequestId)
                        End If
                    End If
                End If

                ' Only a folder delete of SureSyncTempFolder can be delayed here. It waits while
                ' WhenToProcess is still in the future or while ChildItemInUse reports a child in
                ' use; every other request goes straight to m_RequestQueue.
                If Request.PrimaryFileName = SureSyncTempFolder Then
                    SendToDelayedQueue = (Request.WhenToProcess > DateTime.UtcNow) OrElse
                                         Me.ChildItemInUse(Request, False, True)
                End If

            End If

            If SendToDelayedQueue Then
                ' Appended at the end without entering the sorted queue or signalling
                ' m_RequestQueued; TestDelayedRequestQueue flags the delayed queue for a later
                ' pass.
                m_DelayedRequestQueue.AddLast(Request)
                Me.TestDelayedRequestQueue = True

                If cMELRADEX.cMELRADEXLog.LogIsActive Then
                    cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Request placed on DelayedRequestQueue. Count={0:n0}, RequestId={1}, QID={2}" & vbCrLf &
                            "FileAction={3} for {4}",
                             m_DelayedRequestQueue.Count,
                             Request.RequestId.ToString,
                             Request.QID,
                             Request.FileAction.ToString,
                             Request.NodeItemId & Request.PrimaryFileName),
                            True,
                            True
                            )
                End If
            Else
                ' The interlocked increment keeps every key unique even when two requests share
                ' the same WhenToProcess; e.g. suffix 42 is written as 0000000042.
                Dim thisSuffix = Threading.Interlocked.Increment(m_FileTaskRequestSuffix)
                ' The key is the round-trip (o) text of WhenToProcess followed by the suffix. For
                ' UTC values this fixed-width text sorts in time order, and requests with equal
                ' times fall back to arrival order through the suffix.
                m_RequestQueue.Add(Request.WhenToProcess.ToString("o") & thisSuffix.ToString("0000000000"),
                                    Request
                                    )
                ' Signals a thread waiting on m_RequestQueued that a new entry is ready; requests
                ' parked on the delayed queue above do not set it.
                m_RequestQueued.Set()
                If cMELRADEX.cMELRADEXLog.LogIsActive Then
                    cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("RequestQueue.Count={0:n0}, DelayedRequestQueue.Count={1:n0}, MaxThreadPoolSize={2:n0}, MaxNetLoad={3}" & vbCrLf &
                                                                   "FileAction={4} for {5}" & vbCrLf &
                                                                   "RequestId={6}, QID={7}, WhenToProcess={8}",
                                                             m_RequestQueue.Count,
                                                             m_DelayedRequestQueue.Count,
                                                             MaxThreadPoolSize,
                                                             Request.MaxNetLoad,
                                                             Request.FileAction.ToString,
                                                             Request.NodeItemId & Request.PrimaryFileName,
                                                             Request.RequestId.ToString,
                                                             Request.QID.ToString,
                                                             Request.WhenToProcess.ToLocalTime
                                                            ) &
                                            Environment.NewLine &
                                            String.Format("m_SentToServiceCount={0:n0}, MaxThreadPoolSize={1:n0}",
                                                          m_SentToServiceCount,
                                                          MaxThreadPoolSize),
                                        True,
                                        True
                                        )
                End If


            End If
        Catch ex As Exception
            ' Attaches error context and rethrows to the caller; Finally still pops the routine
            ' and releases LockJrnlQueues.
            MELRADEX_AssertErrAttach(ex, "", "")
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(methodNum)
            LockJrnlQueues.ReleaseMutex()
        End Try

    End Sub

    ''' <summary>
    ''' Resets WhenToProcess to current time, so that request is not delayed
    ''' </summary>
    ''' <param name="IdxRel"></param>
    ''' <remarks></remarks>
    Public Sub PathRestored(IdxRel As Integer)
        Dim methodNum As Int32
        Dim i As Integer
        Dim moveToTop As List(Of FileTaskRequest)
        Dim ftr As FileTaskRequest

        Try

            methodNum = cMELRADEX.MELRADEX_RoutinePush("TaskQueueManager.PathRestored IdxRel=" & IdxRel, -2)

            ' Holds LockJrnlQueues for both passes, so both queues are rewritten without
            ' interleaving with QueueFileTaskRequest.
            LockJrnlQueues.WaitOne()

            moveToTop = New List(Of FileTaskRequest)

            ' Walks from the end, so removing entry i does not shift the indexes that are still to
            ' be visited.
            For i = m_RequestQueue.Count - 1 To 0 Step -1
                ' Matches only requests for this IdxRel whose WhenToProcess lies at or past the
                ' far-future cutoff, meaning held rather than scheduled; requests with a real due
                ' time are left alone.
                If m_RequestQueue.Values(i).WhenToProcess >= New DateTime(2100, 1, 1) AndAlso
                    m_RequestQueue.Values(i).IdxRel = IdxRel Then
                    moveToTop.Add(m_RequestQueue.Values(i))
                    'remove from queue, it will be added back in next part of code
                    m_RequestQueue.Remove(m_RequestQueue.Keys(i))
                End If
            Next

            For Each ftr In moveToTop
                ' The queue key embeds WhenToProcess, so the time cannot simply be changed in
                ' place. The entry was removed above and is re-added under a key built from the
                ' new time and a fresh suffix.
                ftr.WhenToProcess = DateTime.UtcNow
                Dim thisSuffix = Threading.Interlocked.Increment(m_FileTaskRequestSuffix)
                m_RequestQueue.Add(ftr.WhenToProcess.ToString("o") & thisSuffix.ToString("0000000000"),
                                    ftr
                                    )
                cMELRADEX.cMELRADEXLog.InsertMsg("Re-queued file action: " & ftr.ToString, True, True)
            Next

            If moveToTop.Count > 0 Then                  'signal the m_RequestQueued semaphore if anything was added
                m_RequestQueued.Set()
            End If

            ' The list is emptied so it can collect the matches of the journal work queue pass.
            moveToTop.Clear()

            ' The same release applies to m_JrnlWorkQueue, whose key is recomputed by JrnlItemKey
            ' after the time change.
            For i = m_JrnlWorkQueue.Count - 1 To 0 Step -1
                If m_JrnlWorkQueue.Values(i).WhenToProcess >= New DateTime(2100, 1, 1) AndAlso
                    m_JrnlWorkQueue.Values(i).IdxRel = IdxRel Then
                    moveToTop.Add(m_JrnlWorkQueue.Values(i))
                    'remove from queue, it will be added back in next part of code
                    m_JrnlWorkQueue.Remove(m_JrnlWorkQueue.Keys(i))
                End If
            Next


            For Each ftr In moveToTop
                ftr.WhenToProcess = DateTime.UtcNow
                m_JrnlWorkQueue.Add(JrnlItemKey(ftr), ftr)
                cMELRADEX.cMELRADEXLog.InsertMsg("Re-queued journal request: " & ftr.ToString, True, True)
            Next

            If moveToTop.Count > 0 Then                  'signal the m_JrnlWorkQueued semaphore if anything was added
                m_JrnlWorkQueued.Set()
            End If


        Catch ex As Exception
            ' Errors are attached and rethrown; Finally releases the lock either way.
            MELRADEX_AssertErrAttach(ex, "", "")
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(methodNum)
            LockJrnlQueues.ReleaseMutex()
        End Try
    End Sub

    ''' <summary>
    ''' Complete the request as if ResultEx is populated with an error message and the
    ''' thread was not queued. Note that the thread number was incremented prior to
    ''' calling this method.
    ''' </summary>
    ''' <param name="Request"></param>
    ''' <remarks></remarks>
    Private Sub SendRequestToService(ByVal Request As FileTaskRequest)
        ' ComServiceAccessNames and ComServerNames are parallel lists: index i in both refers to
        ' the same target server, with one entry per distinct server.
        Dim methodNum As Int32
        Dim ComServiceAccessNames As New List(Of String)
        Dim ComServerNames As New List(Of String)

        ' Starts True because the caller holds LockJrnlQueues on entry. Every early exit leaves
        ' the release to Finally, while the dispatch path releases the lock itself before starting
        ' worker tasks.
        Dim Locked As Boolean = True

        Try
            methodNum = cMELRADEX.MELRADEX_RoutinePush("TaskQueueManager.SendRequestToService",
                                             -2)


            '************************************************************************
            '** Statements below establish the file status and record then queue a  **
            '** FileTaskRequest for the composite item (file, relationship + merge) **
            '************************************************************************

            'For each node, we need to create a separate item. Only selected nodes 
            'will have a file action specified.
            Dim pathCnt As Integer = 0

            With Request

                ' Counts target paths that are still pending. The source path is excluded, so a
                ' request whose only pending path is its source counts 0.
                For Each ap In .ActionPaths
                    If ap.ActionResult = ActionResults.PendingProcessing AndAlso Not ap.IsSourcePath Then
                        pathCnt = pathCnt + 1
                    End If
                Next

                ' With no pending target path there is nothing to send: the request is completed
                ' with warning message 6455 attached, and the counter and event are restored as on
                ' the other early exits.
                If pathCnt = 0 Then
                    cMELRADEX.MELRADEX_ErrClear()
                    Request.ex = New MELRADEXException(cMELRADEX, Nothing, 0, MELRADEX_Msg(6455), EventSeverity.Event_Warning, EventCategory.AgentsCom, "")

                    '**********************************************************************************************************************************************************
                    '** make sure the DelayedRequestQueue is considered after this Request is complete in case there were Move -> Delete sequences that were held up **
                    '**********************************************************************************************************************************************************
                    TestDelayedRequestQueue = True

                    Me.FileTaskRequestComplete(Request)

                    ' Undoes the caller's increment of m_SentToServiceCount and wakes a thread
                    ' waiting on m_RequestQueued, so another request can be sent.
                    Threading.Interlocked.Decrement(m_SentToServiceCount)
                    m_RequestQueued.Set()
                    Exit Sub
                End If

                ' A file copy with a known source goes only to the source path's server, and the
                ' request takes that path's access name, server name and agent arguments.
                If .SourcePathIdx <> -1 AndAlso
                    Not .IsFolder AndAlso
                    .IsCopyAction Then
                    If .ActionPaths(.SourcePathIdx).ActionResult = ActionResults.PendingProcessing Then
                        ComServiceAccessNames.Add(.ActionPaths(.SourcePathIdx).ComServiceAccessName)
                        ComServerNames.Add(.ActionPaths(.SourcePathIdx).ComServerNameUpper)
                        .ComServiceAccessName = .ActionPaths(.SourcePathIdx).ComServiceAccessName
                        .ComServerName = .ActionPaths(.SourcePathIdx).ComServerName
                        .AgentReg1 = .ActionPaths(.SourcePathIdx).AgentReg1
                        .AgentReg2 = .ActionPaths(.SourcePathIdx).AgentReg2

                    Else
                        ' When the source path is no longer pending, the request is completed
                        ' without dispatch; trace-level message 6456 is attached only when no
                        ' ResultEx exists yet and the node was disabled or its type not found.
                        If .ActionPaths(.SourcePathIdx).ResultEx Is Nothing Then
                            cMELRADEX.MELRADEX_ErrClear()
                            If .ActionPaths(.SourcePathIdx).ActionResult = ActionResults.NodeDisabled OrElse
                                .ActionPaths(.SourcePathIdx).ActionResult = ActionResults.NodeTypeNotFound Then
                                .ActionPaths(.SourcePathIdx).ResultEx = New MELRADEXException(cMELRADEX, Nothing, 0, MELRADEX_Msg(6456), EventSeverity.Event_Trace, EventCategory.ConnectionAttempt, "")
                            End If
                        End If

                        Me.FileTaskRequestComplete(Request)

                        Threading.Interlocked.Decrement(m_SentToServiceCount)
                        m_RequestQueued.Set()
                        Exit Sub
                    End If
                ' With exactly one ActionPath, a non-zero pathCnt means that path is pending and
                ' is not the source, so it is used directly.
                ElseIf .ActionPaths.Count = 1 Then
                    ComServiceAccessNames.Add(.ActionPaths(0).ComServiceAccessName)
                    ComServerNames.Add(.ActionPaths(0).ComServerNameUpper)
                    .ComServiceAccessName = .ActionPaths(0).ComServiceAccessName
                    .ComServerName = .ActionPaths(0).ComServerName
                    .AgentReg1 = .ActionPaths(0).AgentReg1
                    .AgentReg2 = .ActionPaths(0).AgentReg2



                Else
                    ' Otherwise each pending path adds its server once, deduplicated by
                    ' upper-cased server name, and folders skip their source path. The request's
                    ' own server fields end up describing the last server added.
                    For Each ap In .ActionPaths
                        If ap.ActionResult = ActionResults.PendingProcessing Then
                            If Not (.IsFolder AndAlso
                                ap.IsSourcePath) Then   'do not add source path for folders, but do add it for files.  5/24/2019
                                If Not (ComServerNames.Contains(ap.ComServerNameUpper)) Then
                                    ComServiceAccessNames.Add(ap.ComServiceAccessName)
                                    ComServerNames.Add(ap.ComServerNameUpper)
                                    .ComServiceAccessName = ap.ComServiceAccessName
                                    .ComServerName = ap.ComServerName
                                    .AgentReg1 = ap.AgentReg1
                                    .AgentReg2 = ap.AgentReg2
                                End If
                            End If
                        End If
                    Next
                End If


            End With

            '**************************************************
            '** We shouldn't get here but if the source's   **
            '** one drive for a Relation then abort the Seq. **
            '**************************************************

            If ComServiceAccessNames.Count = 0 Then
                cMELRADEX.MELRADEX_ErrClear()
                Request.ex = New MELRADEXException(cMELRADEX, Nothing, 0, MELRADEX_Msg(6457), EventSeverity.Event_Exception, EventCategory.ConnectionAttempt, "")

                Me.FileTaskRequestComplete(Request)

                Threading.Interlocked.Decrement(m_SentToServiceCount)
                m_RequestQueued.Set()
                Exit Sub
            End If

            '************************************************************
            '** Peg statuses to record the time queued for the primary **
            '** file and for all nodes in "ComServerNames".  The nodes **
            '** will each record their start and stop time. **
            '************************************************************

            Dim Fanout As New List(Of FileTaskRequest)
            Dim thisFanout As FileTaskRequest

            ' With one server, the original request itself is dispatched and tracked in
            ' m_BusyRequests under its RequestId.
            If ComServiceAccessNames.Count = 1 Then
                Fanout.Add(Request)
                m_BusyRequests.Add(Request.RequestId, Request)
            Else
                ' With several servers, each server gets a clone that shares the original
                ' FileActionsRow and the per-path FileHistoryRow objects.
                For i = 0 To ComServiceAccessNames.Count - 1
                    thisFanout = Request.Clone(False, True, False)
                    thisFanout.FileActionsRow = Request.FileActionsRow
                    thisFanout.ComServiceAccessName = ComServiceAccessNames(i)
                    thisFanout.ComServerName = ComServerNames(i)

                    Dim Match As Boolean = False
                    For j = 0 To thisFanout.ActionPaths.Length - 1
                        With thisFanout.ActionPaths(j)
                            .FileHistoryRow = Request.ActionPaths(j).FileHistoryRow
                            If .ActionResult = ActionResults.PendingProcessing Then
                                ' Pending paths for other servers are marked NodeAlreadyProcessed
                                ' in this clone, so a pending path stays pending only in its own
                                ' server's clone; e.g. paths on S1, S2 and S1 give an S1 clone
                                ' with paths 0 and 2 pending and an S2 clone with path 1 pending.
                                If .ComServerNameUpper <> ComServerNames(i) Then

                                    '****************************************************************************
                                    '** Do not repeat an ActionPath. Otherwise, since the request on the node   **
                                    '** request queue is shared amoung all of the actions, then each of the    **
                                    '** actions will get repeated on the node.                                **
                                    '****************************************************************************

                                    .ActionResult = ActionResults.NodeAlreadyProcessed
                                Else

                                    '*******************************************************
                                    '** If an action exists for an ActionPath and the     **
                                    '** corresponding ComServer, then set the agent args **
                                    '** for the FileTaskRequest object.                  **
                                    '*******************************************************

                                    thisFanout.AgentReg1 = .AgentReg1
                                    ' When several paths match this server, the agent arguments of
                                    ' the last one are kept.
                                    thisFanout.AgentReg2 = .AgentReg2
                                    Match = True
                                End If
                            End If
                        End With
                    Next
                    ' A clone with no pending path for its server is dropped and never dispatched.
                    If Match Then
                        ' Only add to the fanout if there are tasks for this computer.
                        Fanout.Add(thisFanout)
                        m_BusyRequests.Add(thisFanout.RequestId, thisFanout)
                    End If
                Next
            End If

            ' With nothing left to send to any server, the original request is completed here
            ' instead.
            If Fanout.Count = 0 Then
                ' No file actions for all of the nodes.
                If m_BusyRequests.ContainsKey(Request.RequestId) Then m_BusyRequests.Remove(Request.RequestId)
                Me.FileTaskRequestComplete(Request)

                Threading.Interlocked.Decrement(m_SentToServiceCount)
                m_RequestQueued.Set()
                Exit Sub
            End If

            '*****************************************
            '** Dispatch Request to the worker thread
            '** Send each request one at a time
            '*****************************************

            LockJrnlQueues.ReleaseMutex()
            ' The lock is released before SetEventFilter and StartTask, so the queues are not held
            ' while tasks start; clearing Locked stops Finally from releasing it a second time.
            Locked = False

            SetEventFilter(Request, False)

            ' All split requests go to WorkerThreadItem.StartTask in one call, after
            ' SetEventFilter has been applied to the original request.
            WorkerThreadItem.StartTask(Fanout)

        Catch ex As Exception
            ' Unlike the other methods here, the exception is reported through
            ' MELRADEX_AssertNotify and not rethrown, so the caller sees a normal return; the
            ' counter and event are restored as on the early exits.
            MELRADEX_AssertNotify(ex, "", "")
            Threading.Interlocked.Decrement(m_SentToServiceCount)
            m_RequestQueued.Set()

        Finally
            cMELRADEX.MELRADEX_RoutinePop(methodNum)
            ' Locked is still True only after an early exit or after an exception raised before
            ' the explicit release.
            If Locked Then
                ' Shouldn't get here. There was an error!
                LockJrnlQueues.ReleaseMutex()
            End If
        End Try

    End Sub

End Class
