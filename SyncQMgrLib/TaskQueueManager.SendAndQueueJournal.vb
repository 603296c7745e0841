' Sends batches of file task requests to I/O services in parallel, and keeps a time-ordered
' journal work queue in which each new change event either merges into an item already queued or
' becomes a new item. AsyncSendRequests dispatches up to 30 requests at a time through
' asynchronous delegates and folds each reply back into the list. It then merges the whole list
' into the first request, hands that to FileTaskRequestComplete, and removes the requests from the
' busy set. QueueJrnlWork, ReQueueJrnlWork and the Finally of AsyncSendRequests all hold the
' LockJrnlQueues mutex, which guards m_JrnlWorkQueue, the m_JrnlWorkQueueIndexes lookup by path
' key and by FRN key, and the counters. QueueJrnlWork signals m_JrnlWorkQueued for each new item,
' ReQueueJrnlWork signals it on every reschedule, and the JrnlWorkQueued property exposes that
' event.
Imports System.IO
Imports System.Threading
Imports DorleTra
Imports MELRADEXComServiceSetLib
Imports MELRADEXFileIOShared.FileTaskRequest
Imports PelneVex.MELRADEXEnums
Imports MELRADEXFileIOShared

Partial Public Class TaskQueueManager
    Implements IDisposable


    ''' <summary>
    ''' Dispatches every request in the list to the I/O service named by its ComServerName, replaces
    ''' each list entry with the service's reply, then merges all results into the first request and
    ''' completes it. Errors in the body are reported and not rethrown, and the Finally always
    ''' releases the busy entries and the sent counter.
    ''' </summary>
    Friend Sub AsyncSendRequests(ByVal RequestsToSend As List(Of FileTaskRequest))
        Dim RoutineId As Integer
        ' Must Be Set To Zero for each group of tasks to be sent
        Dim ReturnedFileTaskRequest As FileTaskRequest
        Try
            ' Log lines are buffered up to this count and written out by FlushBufferedLines in the
            ' outer Finally.
            cMELRADEX.cMELRADEXLog.BufferedLinesMax = 30
            RoutineId = cMELRADEX.MELRADEX_RoutinePush("TaskQueueManager.AsyncSendRequests")

            ' Requests go out in batches of at most 30; for example, 75 requests are sent as index
            ' ranges 0-29, 30-59 and 60-74, with sentCount 30, 30 and 15.
            Dim sendStart As Integer = 0
            Do While sendStart < RequestsToSend.Count
                Dim sentCount As Integer = 0

                ' The three lists run in parallel, so position j in each belongs to request
                ' sendStart + j; every request adds exactly one entry to each list.
                Dim AsyncHandles As New List(Of WaitHandle)
                Dim AsyncDelegates As New List(Of ComServiceItem.FileIOFileTaskRequestDelegate)
                Dim AsyncResult As New List(Of IAsyncResult)
                Try
                    For rIdx As Integer = sendStart To RequestsToSend.Count - 1
                        ' Thirty handles per batch keeps WaitHandle.WaitAll under its limit of 64
                        ' handles.
                        If sentCount >= 30 Then Exit For
                        sentCount += 1

                        Dim request As FileTaskRequest = RequestsToSend(rIdx)
                        Dim ioService As ComServiceItem = m_ComServiceSet.FindServiceByComputerName(request.ComServerName)
                        ' With no service for the server name, only paths still Pending are marked
                        ' for offline retry; paths that already have a result are left as they
                        ' are.
                        If ioService Is Nothing Then
                            For Each aPath In request.ActionPaths
                                If aPath.ActionResult = ActionPath.ActionResults.Pending Then
                                    aPath.ActionResult = ActionPath.ActionResults.TargetOfflineRetryListed
                                    aPath.ResultEx = New MELRADEXException(cMELRADEX, Nothing, 3, String.Format(MELRADEX_Msg(5483), request.ComServerName))
                                End If
                            Next
                            ' An already-signalled event and Nothing placeholders keep the lists
                            ' aligned, so WaitAll does not block on this request and the result
                            ' loop finds no delegate to end.
                            AsyncHandles.Add(New ManualResetEvent(True))
                            AsyncResult.Add(Nothing)
                            AsyncDelegates.Add(Nothing)

                        Else
                            ' A file copy aimed at a remote server is sent to the local service as
                            ' CopyToNetwork, and ForwardedFileAction keeps the real action so it
                            ' can be restored after the call.
                            If ioService IsNot m_ComServiceSet.LocalServiceItem AndAlso Not request.IsFolder AndAlso request.IsCopyAction Then
                                request.ForwardedFileAction = request.FileAction
                                request.FileAction = FileTaskRequest.ActionRequests.CopyToNetwork
                                ioService = m_ComServiceSet.LocalServiceItem
                            End If
                            Dim AsyncCaller As New MELRADEXComServiceSetLib.ComServiceItem.FileIOFileTaskRequestDelegate(AddressOf ioService.FileIOFileTaskRequest)
                            If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("AsyncCall to FileIOFileTaskRequest for RequestId={0} on {1}", request.RequestId, request.ComServerName), True)
                            Dim tmpAsyncResult = AsyncCaller.BeginInvoke(request, True, Integer.MaxValue, Nothing, Nothing)
                            AsyncDelegates.Add(AsyncCaller)
                            AsyncResult.Add(tmpAsyncResult)
                            AsyncHandles.Add(tmpAsyncResult.AsyncWaitHandle)
                            ' After dispatching a copy that carries a delayed local action, the
                            ' loop pauses 500 ms and queries the service status before sending the
                            ' next request.
                            If request.IsCopyAction AndAlso (request.Flags And FileTaskRequest.RequestFlags.HasDelayedLocalAction) <> 0 Then
                                cMELRADEX.MELRADEX_Sleep(500)
                                ioService.GetIOServiceStatus()
                            End If
                        End If

                    Next

                    ' Blocks with no timeout until every call in the batch has finished, including
                    ' the pre-signalled placeholders.
                    WaitHandle.WaitAll(AsyncHandles.ToArray)
                    ' j walks the batch lists while i walks the request list; for the batch
                    ' starting at 30, i = 30 pairs with j = 0, and the loop stops once j passes
                    ' the batch size.
                    Dim j As Integer = -1
                    For i As Integer = sendStart To RequestsToSend.Count - 1
                        j += 1
                        If j >= AsyncHandles.Count Then Exit For
                        Dim request As FileTaskRequest = RequestsToSend(i)
                        ' Restores the action that was swapped for CopyToNetwork on the copy still
                        ' held in the list.
                        If request.FileAction = FileTaskRequest.ActionRequests.CopyToNetwork Then
                            request.FileAction = request.ForwardedFileAction
                        End If

                        ' WaitOne(0) tests the handle without blocking; an unsignalled handle
                        ' marks the still-Pending paths for offline retry instead of reading a
                        ' result.
                        If Not AsyncHandles(j).WaitOne(0) Then
                            For Each aPath In request.ActionPaths
                                If aPath.ActionResult = ActionPath.ActionResults.Pending Then
                                    aPath.ActionResult = ActionPath.ActionResults.TargetOfflineRetryListed
                                    aPath.ResultEx = New MELRADEXException(cMELRADEX, Nothing, 0, String.Format(MELRADEX_Msg(6214), request.ComServerName))
                                End If
                            Next

                        ElseIf AsyncDelegates(j) IsNot Nothing Then
                            Try
                                ReturnedFileTaskRequest = Nothing
                                ' EndInvoke returns the request object produced by the service,
                                ' and any exception raised during the call surfaces here and is
                                ' caught below.
                                ReturnedFileTaskRequest = AsyncDelegates.Item(j).EndInvoke(AsyncResult.Item(j))
                                ' Members that are not serialized are copied from the request that
                                ' was sent, and a zero OpenRetryDelay is replaced by the sent
                                ' value.
                                ReturnedFileTaskRequest.MergeUnSerializedMembers(request)
                                If ReturnedFileTaskRequest.OpenRetryDelay = 0 Then
                                    ReturnedFileTaskRequest.OpenRetryDelay = request.OpenRetryDelay
                                End If

                                ' Null paths in the sent request are skipped; every other path
                                ' merges its unserialized members into the returned path at the
                                ' same index.
                                For aIdx As Integer = 0 To request.ActionPaths.Count - 1
                                    If request.ActionPaths(aIdx) Is Nothing Then
                                        Continue For
                                    End If
                                    ReturnedFileTaskRequest.ActionPaths(aIdx).MergeUnSerializedMembers(request.ActionPaths(aIdx))
                                Next

                                ' The returned copy may still carry CopyToNetwork, so it takes the
                                ' action that was restored on the sent request above.
                                If ReturnedFileTaskRequest.FileAction = FileTaskRequest.ActionRequests.CopyToNetwork Then
                                    ReturnedFileTaskRequest.FileAction = request.FileAction
                                End If
                                ' Replacing the list entry is what lets the merge after the loop
                                ' see the service's results.
                                RequestsToSend(i) = ReturnedFileTaskRequest
                            Catch ex As Exception
                                MELRADEX_AssertErrAttach(ex)
                                ' Only the first error is kept on a request; a later failure does
                                ' not overwrite it.
                                If RequestsToSend(i).ex Is Nothing Then
                                    RequestsToSend(i).ex = New MELRADEXException(cMELRADEX, ex, , , , MELRADEXCommon.EventCategory.FileSystem)
                                End If
                            End Try
                        End If

                    Next

                Catch ex As Exception
                    MELRADEX_AssertErrAttach(ex)
                    ' Rethrowing ends the whole send after the Finally below has disposed this
                    ' batch's handles, and the outer Catch reports it.
                    Throw
                Finally
                    ' Disposes both the async wait handles and the placeholder events, on success
                    ' or failure.
                    For Each aHndl In AsyncHandles
                        aHndl.Dispose()
                    Next
                End Try
                sendStart += sentCount
            Loop

            ' Merge multiple file results.
            Dim SumRequest As FileTaskRequest = RequestsToSend.Item(0)
            ' The first request is the summary and later requests overwrite it in list order; an
            ' empty list makes Item(0) throw, which the outer Catch reports.
            If RequestsToSend.Count <> 1 Then
                For rIdx As Integer = 1 To RequestsToSend.Count - 1
                    ' The summary keeps its own error when it has one; otherwise it takes the
                    ' first error found among the later requests.
                    If RequestsToSend.Item(rIdx).ex IsNot Nothing AndAlso SumRequest.ex Is Nothing Then
                        SumRequest.ex = RequestsToSend.Item(rIdx).ex
                    End If
                    For aIdx As Integer = 0 To RequestsToSend.Item(rIdx).ActionPaths.Count - 1
                        ' Only paths that carry a result are copied; for example, if request 1 has
                        ' path 0 set to a result and request 2 leaves path 0 NotSet, the summary
                        ' ends with request 1's path 0.
                        If RequestsToSend.Item(rIdx).ActionPaths(aIdx).ActionResult <> ActionPath.ActionResults.NotSet Then
                            SumRequest.ActionPaths(aIdx) = RequestsToSend.Item(rIdx).ActionPaths(aIdx)
                        End If

                    Next

                Next
            End If
            ' Clears the delayed-local-action flag on the summary before it is completed.
            SumRequest.Flags = SumRequest.Flags And (Not RequestFlags.HasDelayedLocalAction)
            FileTaskRequestComplete(SumRequest)

        Catch ex As Exception
            ' Errors are reported here and not rethrown, so the Finally still frees the busy
            ' entries.
            MELRADEX_AssertNotify(ex)
        Finally

            'Return the result for each file to JrnlResultsQueue
            Try
                ' The busy entries, sent counter and queue signal are only updated when the mutex
                ' exists.
                If Me.LockJrnlQueues IsNot Nothing Then
                    Me.LockJrnlQueues.WaitOne()
                    If RequestsToSend IsNot Nothing Then
                        For Each request In RequestsToSend
                            ' Removes each request, as it now stands in the list, from the busy
                            ' set by RequestId.
                            m_BusyRequests.Remove(request.RequestId)
                        Next
                    End If
                    ' Each call to this method decrements the sent counter by exactly one, however
                    ' many requests it carried.
                    Interlocked.Decrement(m_SentToServiceCount)
                    ' Signals m_RequestQueued so a waiting dispatcher can send more work.
                    m_RequestQueued.Set()
                End If
            Catch ex As Exception
                MELRADEX_AssertNotify(ex)
            Finally
                cMELRADEX.MELRADEX_RoutinePop(RoutineId)
                ' The mutex is released after the routine is popped.
                If LockJrnlQueues IsNot Nothing Then LockJrnlQueues.ReleaseMutex()
                cMELRADEX.cMELRADEXLog.FlushBufferedLines()
            End Try
        End Try

    End Sub
    Public ReadOnly Property JrnlWorkQueued As EventWaitHandle
        Get
            Return m_JrnlWorkQueued
        End Get
    End Property
    ''' <summary>
    ''' Adds a journal change event to the work queue, or merges it into a queued item found first
    ''' by FRN key and then by path key. Returns True only when a new item is queued; a merge, a
    ''' rename match or a request with no ActionPaths returns False. RenameMatched is set True only
    ''' when the event completes a real rename of a queued item.
    ''' </summary>
    Public Function QueueJrnlWork(ByVal Request As FileTaskRequest, Optional ByRef RenameMatched As Boolean = False, Optional ByVal ClearFRN As Boolean = False) As Boolean
        Dim result As Boolean
        Dim RoutineId As Integer
        Dim ExistingQueueItem As FileTaskRequest = Nothing
        Try
            RoutineId = cMELRADEX.MELRADEX_RoutinePush("TaskQueueManager.QueueJrnlWork")
            ' The mutex is taken before any check, so even the early exits and the null throw pass
            ' through the Finally that releases it.
            Me.LockJrnlQueues.WaitOne()
            ' RenameMatched is reset on every call, so a caller's earlier True never survives.
            RenameMatched = False
            If Request Is Nothing Then Throw New ApplicationException("FileTaskRequest is nothing.")

            With Request
                If .ActionPaths Is Nothing Then
                    cMELRADEX.cMELRADEXLog.InsertMsg("FileTaskRequest ActionPaths is nothing. " & vbNewLine & .ToString, True)
                    ' Exit Function here returns False, since result is never set.
                    Exit Function
                End If
            End With

            ' Mark the trigger path and zero all other paths.
            For Each aPath In Request.ActionPaths
                ' Only the trigger path can keep its FRN, and only when ClearFRN is False; every
                ' other path's FRN is zeroed.
                If aPath.IdxPath = Request.TriggerPathIdx Then
                    ' clear FRN If not flagged To merge
                    If ClearFRN Then
                        aPath.FRN = New FRN
                    End If
                Else
                    aPath.FRN = New FRN
                End If
            Next

            Dim JrnlIndexKey As System.Text.StringBuilder = Nothing
            Dim JournalKey As String

            With Request
                ' Every queued request is turned into a Journal action, whatever action it arrived
                ' with.
                .FileAction = FileTaskRequest.ActionRequests.Journal
                ' The latest queue time only advances for first attempts (no open retries and at
                ' most one file retry) scheduled later than the current value and less than one
                ' hour ahead.
                If .OpenRetriesAttempted = 0 AndAlso .FileRetriesAttempted <= 1 AndAlso .WhenToProcess > LatestJrnlEventQueueTime AndAlso .WhenToProcess < Date.UtcNow.AddHours(1) Then _LatestJrnlEventQueueTime = .WhenToProcess
                ' The path key is NodeItemId followed by the upper-cased file name, so file names
                ' that differ only in case share one key.
                JournalKey = .NodeItemId & .PrimaryFileName.ToUpperInvariant
                ' Check for a FRN Based Action.
                Dim TriggerItemFRN = .ActionPaths(.TriggerPathIdx).FRN
                ' FRN matching only applies when the trigger path has a nonzero FRN, as a rename
                ' event.
                If TriggerItemFRN.FRN1 <> 0 OrElse .ActionPaths(.TriggerPathIdx).FRN.FRN2 <> 0 Then
                    If (.MonReason And (USN_ReasonCodes.RenameNewName Or USN_ReasonCodes.RenameOldName)) <> 0 Then
                        ' The FRN key joins IdxRel, the trigger path's VolumeKey and the FRN text
                        ' with "~"; for example, IdxRel 2 gives "2~" + VolumeKey + "~" + FRN text.
                        JrnlIndexKey = New System.Text.StringBuilder(256)
                        JrnlIndexKey.Append(.IdxRel.ToString)
                        JrnlIndexKey.Append("~"c)
                        JrnlIndexKey.Append(.ActionPaths(.TriggerPathIdx).VolumeKey)
                        JrnlIndexKey.Append("~"c)
                        JrnlIndexKey.Append(.ActionPaths(.TriggerPathIdx).FRN.ToString)
                        m_JrnlWorkQueueIndexes.TryGetValue(JrnlIndexKey.ToString, ExistingQueueItem)
                        ' A match counts only when both items use the same trigger path index.
                        If ExistingQueueItem IsNot Nothing AndAlso .TriggerPathIdx = ExistingQueueItem.TriggerPathIdx Then
                            cMELRADEX.cMELRADEXLog.InsertMsg("Matched on FRN Key=" & JrnlIndexKey.ToString, True)
                            ' A new event without RenameNewName (an old-name event) is never
                            ' merged into the matched item; it drops its FRN and key and goes on
                            ' to the path lookup.
                            If (.MonReason And USN_ReasonCodes.RenameNewName) = 0 Then
                                .ActionPaths(.TriggerPathIdx).FRN = New FRN
                                .MonReason = USN_ReasonCodes.BasicInfoChange
                                ' This gets reset below.
                                JrnlIndexKey = Nothing
                                ExistingQueueItem = Nothing
                                If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("Preventing the merge of a new Rename Old into an existing rename. ", True)

                            ElseIf (ExistingQueueItem.MonReason And USN_ReasonCodes.RenameNewName) <> 0 AndAlso .Subfolder & .PrimaryFileName <> ExistingQueueItem.ActionPaths(ExistingQueueItem.TriggerPathIdx).NewFileName Then
                                ' This gets fixed up below.
                                .ActionPaths(.TriggerPathIdx).FRN = New FRN
                                ' A new-name event that does not match the NewFileName recorded on
                                ' a queued new-name item is likewise turned into a basic info
                                ' change and sent to the path lookup.
                                .MonReason = USN_ReasonCodes.BasicInfoChange
                                JrnlIndexKey = Nothing
                                ExistingQueueItem = Nothing
                                If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("Preventing the merge of a new Rename New into an existing rename. ", True)

                            Else
                                ' A differing subfolder or full name, compared without case, marks
                                ' a real rename; an equal name means only the case changed.
                                If Not .Subfolder.Equals(ExistingQueueItem.Subfolder, StringComparison.InvariantCultureIgnoreCase) OrElse Not (.Subfolder & .PrimaryFileName).Equals(ExistingQueueItem.ActionPaths(ExistingQueueItem.TriggerPathIdx).NewFileName, StringComparison.InvariantCultureIgnoreCase) Then
                                    ' This is a actual rename event.
                                    ' Now make the existing queue item have the .Subfolder & .PrimaryFileName to use as a check for duplicate rename new's appearing later.
                                    RenameMatched = True
                                    ' RenameMatched, which the caller receives, is set just above
                                    ' only for a real rename and not for a case-only change.
                                    If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Matched for full rename on JrnlItemNumber={0}. NewName={1}", ExistingQueueItem.JrnlItemNumber, .Subfolder & .PrimaryFileName), True)
                                ElseIf cMELRADEX.cMELRADEXLog.LogIsActive Then
                                    ' We are only updating the case on the rename source.
                                    cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Matched for case change rename on JrnlItemNumber={0}. NewName={1}", ExistingQueueItem.JrnlItemNumber, .Subfolder & .PrimaryFileName), True)
                                End If
                                ' The matched item takes the new reason bits, and the new full
                                ' name is written to all of its paths, bounded by the new
                                ' request's path count.
                                ExistingQueueItem.MonReason = ExistingQueueItem.MonReason Or .MonReason
                                For pIdx As Integer = 0 To UBound(.ActionPaths)
                                    ExistingQueueItem.ActionPaths(pIdx).NewFileName = .Subfolder & .PrimaryFileName
                                Next

                                ' A pending lock close is counted once per item, when the item
                                ' first gets the flag.
                                If (.Flags And FileTaskRequest.RequestFlags.HasPendingLockClose) <> 0 AndAlso (ExistingQueueItem.Flags And FileTaskRequest.RequestFlags.HasPendingLockClose) = 0 Then
                                    ExistingQueueItem.Flags = ExistingQueueItem.Flags Or .Flags
                                    m_PendingLockCloses += 1
                                End If
                                ' An item not yet due is rescheduled three seconds from now; one
                                ' already due keeps its time. The entry is removed under the key
                                ' computed before the change and added under the key computed
                                ' after it.
                                If ExistingQueueItem.WhenToProcess >= Date.UtcNow Then
                                    m_JrnlWorkQueue.Remove(JrnlItemKey(ExistingQueueItem))
                                    ExistingQueueItem.WhenToProcess = Date.UtcNow.AddSeconds(3)
                                    m_JrnlWorkQueue.Add(JrnlItemKey(ExistingQueueItem), ExistingQueueItem)
                                End If
                                ' The new request is discarded and the call returns False.
                                Exit Function
                            End If
                        Else
                            ' Without a match, only an old-name event keeps its FRN key, which is
                            ' later indexed so the matching new-name event can find it.
                            If (.MonReason And USN_ReasonCodes.RenameOldName) = 0 Then
                                .ActionPaths(.TriggerPathIdx).FRN = New FRN
                                JrnlIndexKey = Nothing
                                ExistingQueueItem = Nothing
                            End If
                        End If
                    Else
                        ' Events that are not renames never index by FRN.
                        .ActionPaths(.TriggerPathIdx).FRN = New FRN
                    End If
                End If
            End With

            ' The path lookup runs only when no item is still held from the FRN lookup.
            If ExistingQueueItem Is Nothing AndAlso m_JrnlWorkQueueIndexes.TryGetValue(JournalKey, ExistingQueueItem) Then
                If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Matched on path for JrnlItemNumber={0}, QID={1}", ExistingQueueItem.JrnlItemNumber, ExistingQueueItem.QID.ToString), True)
                ' When the new event brings an FRN key on the item's trigger path, the existing
                ' item's other FRN keys are
                ' dropped from the index and their FRNs zeroed. This leaves at most one FRN key
                ' per item.
                If JrnlIndexKey IsNot Nothing AndAlso Request.TriggerPathIdx = ExistingQueueItem.TriggerPathIdx Then
                    ' When the new event brings an FRN key for the same trigger path, the existing
                    ' item's other nonzero FRNs are zeroed and their index keys removed, except a
                    ' key equal to the new one.
                    For Each aPath In ExistingQueueItem.ActionPaths
                        If aPath.FRN.FRN1 <> 0 OrElse aPath.FRN.FRN2 <> 0 Then
                            Dim JrnlIndexKey_2 As New System.Text.StringBuilder(256)
                            JrnlIndexKey_2.Append(ExistingQueueItem.IdxRel.ToString)
                            JrnlIndexKey_2.Append("~"c)
                            JrnlIndexKey_2.Append(aPath.VolumeKey)
                            JrnlIndexKey_2.Append("~"c)
                            JrnlIndexKey_2.Append(aPath.FRN.ToString)
                            If JrnlIndexKey_2.ToString <> JrnlIndexKey.ToString Then
                                m_JrnlWorkQueueIndexes.Remove(JrnlIndexKey_2.ToString)
                                aPath.FRN = New FRN
                            End If

                        End If
                    Next
                End If
            End If

            ' Merging folds the new event into the queued item, and the new request object is then
            ' dropped.
            If ExistingQueueItem IsNot Nothing Then
                ' Handle Event Merging.
                If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("New jrnl WhenToProcess.ToLocalTime={0:yyyy-MM-dd HH:mm:ss}, Flags={1}, MonReason={2}", Request.WhenToProcess.ToLocalTime(), Request.Flags, Request.MonReason) & Environment.NewLine & String.Format("Existing jrnl WhenToProcess.ToLocalTime={0:yyyy-MM-dd HH:mm:ss}, Flags={1}, MonReason={2}", ExistingQueueItem.WhenToProcess.ToLocalTime(), ExistingQueueItem.Flags, ExistingQueueItem.MonReason), True)
                ' Events on different trigger paths never share an FRN key; when both trigger
                ' paths carry a USN, the item is flagged as spanning volumes.
                If Request.TriggerPathIdx <> ExistingQueueItem.TriggerPathIdx Then
                    Request.ActionPaths(Request.TriggerPathIdx).FRN = New FRN
                    JrnlIndexKey = Nothing
                    If Request.ActionPaths(Request.TriggerPathIdx).USN <> 0 AndAlso ExistingQueueItem.ActionPaths(ExistingQueueItem.TriggerPathIdx).USN <> 0 Then
                        ExistingQueueItem.Flags = ExistingQueueItem.Flags Or FileTaskRequest.RequestFlags.IsMultiVolume
                    End If
                End If

                With Request ' Do this after a check Of .TriggerPathIdx
                    ' An event without Close does not bring forward an item that is waiting for a
                    ' twin path or for an open file, because it takes the item's time and so fails
                    ' the earlier-time test below.
                    If (.MonReason And USN_ReasonCodes.Close) = 0 Then
                        If ExistingQueueItem.RetryReason = MELRADEXCommon.EventCategory.WaitingForTwinPath OrElse ExistingQueueItem.RetryReason = MELRADEXCommon.EventCategory.FileIsOpen Then
                            Request.WhenToProcess = ExistingQueueItem.WhenToProcess
                        End If
                    End If

                End With
                ' Reason bits are combined with Or, so the queued item keeps every reason seen.
                ExistingQueueItem.MonReason = ExistingQueueItem.MonReason Or Request.MonReason

                ' Low grade events from the current change logs have ChangeEvent = 4.
                If ExistingQueueItem.ChangeEvent <> 4 Then ExistingQueueItem.ChangeEvent = Request.ChangeEvent

                ' Only a zero USN on the queued item is filled in from the new event; a nonzero
                ' USN is never replaced.
                For aIdx As Integer = 0 To Request.ActionPaths.Count - 1
                    If ExistingQueueItem.ActionPaths(aIdx) IsNot Nothing AndAlso Request.ActionPaths(aIdx) IsNot Nothing Then
                        If ExistingQueueItem.ActionPaths(aIdx).USN = 0 Then
                            ExistingQueueItem.ActionPaths(aIdx).USN = Request.ActionPaths(aIdx).USN
                        End If
                    End If
                Next
                ' A new pending lock close is counted once, and unless the item is a file create
                ' it is made due now, if not already due.
                If (Request.Flags And FileTaskRequest.RequestFlags.HasPendingLockClose) <> 0 AndAlso (ExistingQueueItem.Flags And FileTaskRequest.RequestFlags.HasPendingLockClose) = 0 Then
                    ExistingQueueItem.Flags = ExistingQueueItem.Flags Or Request.Flags
                    m_PendingLockCloses += 1
                    If (ExistingQueueItem.MonReason And USN_ReasonCodes.FileCreate) = 0 AndAlso ExistingQueueItem.WhenToProcess >= Date.UtcNow Then
                        m_JrnlWorkQueue.Remove(JrnlItemKey(ExistingQueueItem))

                        ' The intent here is to get the change posted within a couple of seconds for user response purposes.
                        ExistingQueueItem.WhenToProcess = Date.UtcNow
                        m_JrnlWorkQueue.Add(JrnlItemKey(ExistingQueueItem), ExistingQueueItem)
                    End If

                ElseIf Request.WhenToProcess < ExistingQueueItem.WhenToProcess Then
                    ' Otherwise the item only moves earlier, never later; the entry is removed
                    ' under its old key and added under its new one.
                    m_JrnlWorkQueue.Remove(JrnlItemKey(ExistingQueueItem))
                    ExistingQueueItem.WhenToProcess = Request.WhenToProcess
                    m_JrnlWorkQueue.Add(JrnlItemKey(ExistingQueueItem), ExistingQueueItem)
                End If


                ' The queued item's old FRN key for this path leaves the index and the new FRN and
                ' key take its place.
                If JrnlIndexKey IsNot Nothing Then
                    If ExistingQueueItem.ActionPaths(Request.TriggerPathIdx).FRN.FRN1 <> 0 OrElse ExistingQueueItem.ActionPaths(Request.TriggerPathIdx).FRN.FRN2 <> 0 Then
                        Dim JrnlIndexKey_2 As New System.Text.StringBuilder(256)
                        JrnlIndexKey_2.Append(ExistingQueueItem.IdxRel.ToString)
                        JrnlIndexKey_2.Append("~"c)
                        JrnlIndexKey_2.Append(ExistingQueueItem.ActionPaths(Request.TriggerPathIdx).VolumeKey)
                        JrnlIndexKey_2.Append("~"c)
                        JrnlIndexKey_2.Append(ExistingQueueItem.ActionPaths(Request.TriggerPathIdx).FRN.ToString)
                        m_JrnlWorkQueueIndexes.Remove(JrnlIndexKey_2.ToString)
                    End If
                    ExistingQueueItem.ActionPaths(Request.TriggerPathIdx).FRN = Request.ActionPaths(Request.TriggerPathIdx).FRN
                    ' Dictionary Add throws on a duplicate key, which the Catch below logs and
                    ' rethrows.
                    m_JrnlWorkQueueIndexes.Add(JrnlIndexKey.ToString, ExistingQueueItem)
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("JrnlWorkQueueIndexes entry added for JrnlItemNumber={0}, Key={1}", ExistingQueueItem.JrnlItemNumber, JrnlIndexKey.ToString), True)
                End If

                ' Dump The Existing Request.
                Exit Function
            End If

            ' This is a New Request.
            m_JrnlItemNumber += 1
            ' Item numbers rise by one for each new item and are never reused within the counter's
            ' range.
            Request.JrnlItemNumber = m_JrnlItemNumber
            ' The pending lock close count rises once for each new item that carries the flag.
            If (Request.Flags And FileTaskRequest.RequestFlags.HasPendingLockClose) <> 0 Then m_PendingLockCloses += 1
            ' The item goes into the timed queue and under its path key; the FRN key, when kept,
            ' is added as well.
            m_JrnlWorkQueue.Add(JrnlItemKey(Request), Request)
            m_JrnlWorkQueueIndexes.Add(JournalKey, Request)
            If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("JrnlWorkQueueIndexes entry added for JrnlItemNumber={0}, Key={1}", Request.JrnlItemNumber, JournalKey), True)
            If JrnlIndexKey IsNot Nothing Then
                m_JrnlWorkQueueIndexes.Add(JrnlIndexKey.ToString, Request)
                If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("JrnlWorkQueueIndexes entry added for JrnlItemNumber={0}, Key={1}", Request.JrnlItemNumber, JrnlIndexKey.ToString), True)
            End If
            ' Wakes any consumer waiting on JrnlWorkQueued.
            m_JrnlWorkQueued.Set()
            result = True
            If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Queued JrnlItemNumber={0}, IdxRel={1}, QID={2}, WhenToProcess.ToLocalTime={3:yyyy-MM-dd HH:mm:ss}" & vbNewLine & "Path={4}", Request.JrnlItemNumber, Request.IdxRel, Request.QID.ToString, Request.WhenToProcess.ToLocalTime, Request.NodeItemId & Request.PrimaryFileName), True)

        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex)
            ' Both requests are written to the log before the exception is rethrown.
            If Request IsNot Nothing Then cMELRADEX.cMELRADEXLog.InsertMsg("Request=" & Request.ToString, True)
            If ExistingQueueItem IsNot Nothing Then cMELRADEX.cMELRADEXLog.InsertMsg("ExistingQueueItem=" & ExistingQueueItem.ToString, True)
            Throw

        Finally
            cMELRADEX.MELRADEX_RoutinePop(RoutineId)
            ' Releases the mutex on every path out, including the early Exit Function statements.
            Me.LockJrnlQueues.ReleaseMutex()
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Moves a queued journal item to a new process time and signals the queue, under the same
    ''' mutex. An item not found in the queue is added.
    ''' </summary>
    Public Sub ReQueueJrnlWork(ByVal Request As FileTaskRequest, ByVal NewWhenToProcess As Date)
        Dim RoutineId As Integer
        Try
            RoutineId = cMELRADEX.MELRADEX_RoutinePush("TaskQueueManager.ReQueueJrnlWork")
            Me.LockJrnlQueues.WaitOne()

            With Request
                ' The key is computed before WhenToProcess changes, so the entry is removed under
                ' its old key.
                Dim ItemKey As String = JrnlItemKey(Request)
                If m_JrnlWorkQueue.ContainsKey(ItemKey) Then m_JrnlWorkQueue.Remove(ItemKey)
                .WhenToProcess = NewWhenToProcess
                ' The entry is added under the key computed from the new time.
                m_JrnlWorkQueue.Add(JrnlItemKey(Request), Request)

                ' Signals even when the new time is later, so waiting consumers recheck the queue.
                m_JrnlWorkQueued.Set()
                If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Re-Queued JrnlItemNumber={0}, IdxRel={1}, QID={2}, WhenToProcess.ToLocalTime={3:yyyy-MM-dd HH:mm:ss}" & vbNewLine & "Path={4}", .JrnlItemNumber, .IdxRel, .QID.ToString, .WhenToProcess.ToLocalTime, .NodeItemId & .PrimaryFileName), True)
            End With

        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex)
            Throw

        Finally
            cMELRADEX.MELRADEX_RoutinePop(RoutineId)
            Me.LockJrnlQueues.ReleaseMutex()
        End Try

    End Sub
End Class
