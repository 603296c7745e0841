' Part of TaskQueueManager that works on the shared request and journal queues. It takes work for
' a root that went offline out of the queues, and finds journal items that are queued or
' completed. It also keeps reference counts of busy file IDs, lists active requests under a
' node-item prefix, sizes the worker pool from CPU load, and shuts the manager down. Most public
' methods first call cSPI.SPI_RoutinePush, then take the LockJrnlQueues mutex before they touch
' any queue. They release the mutex and pop the routine in Finally, so a Return or Exit Try inside
' Try still unlocks. NumBusyRequests, BusyFileIds and the private helpers take no lock themselves.
Imports System.IO
Imports System.Threading
Imports System.Reflection
Imports SPIFileIOShared
Imports SPIComServiceSetLib
Imports SyncDBLib.DBTables
Imports SPIFileIOShared.FileTaskRequest
Imports SPIFileIOShared.ActionPath
Imports SPIFileIOShared.FileTaskRequest.OriginatorTypes
Imports SPIFileIOShared.FileTaskRequest.TaskRequestPriorities
Imports SPIFileIOShared.JrnlQueueItem
Imports SPIComServiceSetLib.ComServiceItem
Partial Public Class TaskQueueManager
    Implements IDisposable

#Region "Thread Variables"
    Private Const ProcessTime_DroppedPath As Date = #1/1/2100#

#Region "JrnlWorkQueue Variables"
#End Region

#Region "RequestQueue Variables"
#End Region

#Region "SelfGenEventRoot"
    ''' <summary>
    ''' Per relation/root tracking of self-generated change events, looked up in m_SelfGenEventRoots
    ''' by the 64-bit key built in MarkLostPaths.
    ''' </summary>
    Private Class SelfGenEventRoot
        Public Class SelfGenEvent
            ''' <summary>
            ''' Flags and an expiry time describing one recorded self-generated event.
            ''' </summary>
            Public Property IsFolderTrunc As Boolean
            Public Property IsFolderSecurityChange As Boolean
            Public Property ExpireTime As Date
        End Class

        ''' <summary>
        ''' The relation and root indexes this entry belongs to.
        ''' </summary>
        Public Property RelIdx As Integer
        Public Property RootIdx As Integer
        ''' <summary>
        ''' MarkLostPaths restores this same initial value when it resets the entry, so a cleared
        ''' entry looks freshly created.
        ''' </summary>
        Public Property NextSelfChangeExpire As Date = #12/31/2078#
        ''' <summary>
        ''' Keys are matched ordinally ignoring case, so keys that differ only by letter case share
        ''' one entry; the initial capacity is 500.
        ''' </summary>
        Public Property SelfGenChangeEvents As New Dictionary(Of String, SelfGenEvent)(500, StringComparer.OrdinalIgnoreCase)
        ''' <summary>
        ''' Holds string keys in first-in, first-out order alongside SelfGenChangeEvents.
        ''' </summary>
        Public Property NextSelfGenExpires As New Queue(Of String)(200)
    End Class
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
#Disable Warning BC42106 ' Function doesn't return a value on all code paths
#End Region
#End Region

#Region "MarkLostPaths"

#Disable Warning BC42105 ' Function doesn't return a value on all code paths
#Disable Warning BC42106 ' Function doesn't return a value on all code paths
    ''' <summary>
    ''' Takes a lost root (IdxRoot) of relation IdxRel out of queued work. Each waiting path on that
    ''' root becomes ActionOffline. A request whose waiting, non-source paths were all on that root
    ''' is then finished through FileTaskRequestComplete. For example, with waiting paths on root 1
    ''' (source), root 2 and root 3 and IdxRoot=2, root 2 goes offline, root 3 counts 1, and the
    ''' request stays. A request of this relation with no waiting paths at all also has a count of 0
    ''' and is finished.
    ''' </summary>
    Public Sub MarkLostPaths(ByVal IdxRel As Integer, ByVal IdxRoot As Integer)
        Dim iStk As Integer
        Dim FoundFileActionsRow As Boolean
        Try
            iStk = cSPI.SPI_RoutinePush("TaskQueueManager.MarkLostPaths", -2)
            ' The queue mutex is taken before m_SelfGenChangeEventsLock, so this method nests the
            ' two locks in that order.
            LockJrnlQueues.WaitOne()

            SyncLock m_SelfGenChangeEventsLock
                ' Packs IdxRel into the high 32 bits and IdxRoot into the low bits; for example,
                ' IdxRel=3, IdxRoot=5 gives 3*4294967296+5 = 12884901893.
                Dim NodeKey As Long = (CType(IdxRel, Long) << 32) Or IdxRoot
                Dim SelfGenEventRoot As SelfGenEventRoot = Nothing
                If m_SelfGenEventRoots.TryGetValue(NodeKey, SelfGenEventRoot) Then
                    ' Dropping all tracked self-generated events for the lost root means none of
                    ' them will later be matched or expired for it.
                    SelfGenEventRoot.SelfGenChangeEvents.Clear()
                    SelfGenEventRoot.NextSelfGenExpires.Clear()
                    SelfGenEventRoot.NextSelfChangeExpire = #12/31/2078#
                End If
            End SyncLock

            'Change paths from ActionWaiting to ActionOffline
            Do
                ' The scan restarts from the beginning after every removal, because removing from
                ' m_RequestQueue during For Each invalidates the enumerator; the Do loop ends
                ' after a full pass that removes nothing.
                FoundFileActionsRow = False
                For Each KVPair As KeyValuePair(Of String, FileTaskRequest) In m_RequestQueue
                    Dim FileTaskRequest As FileTaskRequest = KVPair.Value
                    If FileTaskRequest.IdxRel = IdxRel Then
                        Dim OtherRootCount As Integer = 0
                        For Each ActionPath As ActionPath In FileTaskRequest.ActionPaths
                            If ActionPath.ActionResult = ActionResults.ActionWaiting Then
                                If ActionPath.RootIndex = IdxRoot Then
                                    ActionPath.ActionResult = ActionResults.ActionOffline
                                    If cSPI.cSPILog.LogIsActive Then
                                        cSPI.cSPILog.InsertMsg(String.Format("Offline path set for RequestId={0}, RootPath={1}",
                                                           FileTaskRequest.RequestId, ActionPath.RootPath), True, True)
                                    End If
                                Else
                                    ' Source paths on other roots are not counted, so a request
                                    ' that only waits on its source is still treated as finished.
                                    If Not ActionPath.IsSourcePath Then OtherRootCount += 1
                                End If
                            End If
                        Next

                        'All waiting actions have been processed.
                        'Remove the request from RequestQueue
                        If OtherRootCount = 0 Then
                            ' Drops this request's hold on its file ID before the request leaves
                            ' the queue, keeping the busy-file reference counts in step with
                            ' queued requests.
                            RemoveFileId(m_RequestQueue(KVPair.Key).FileActionsRow)
                            m_RequestQueue.Remove(KVPair.Key)
                            ' KVPair.Value is still usable after the Remove because the pair was
                            ' copied out by the enumerator.
                            FileTaskRequestComplete(KVPair.Value)
                            FoundFileActionsRow = True

                            'This is such an infrequent path edit
                            'Performance is not a concern
                            Exit For
                        End If
                    End If
                Next
            Loop While FoundFileActionsRow

            ' Same offline marking and completion pass for m_DelayedRequestQueue, which holds
            ' requests directly rather than keyed pairs; no RemoveFileId call is made on this
            ' path.
            Do
                FoundFileActionsRow = False
                For Each FileTaskRequest As FileTaskRequest In m_DelayedRequestQueue
                    If FileTaskRequest.IdxRel = IdxRel Then
                        Dim OtherRootCount As Integer = 0
                        For Each ActionPath As ActionPath In FileTaskRequest.ActionPaths
                            If ActionPath.ActionResult = ActionResults.ActionWaiting Then
                                If ActionPath.RootIndex = IdxRoot Then
                                    ActionPath.ActionResult = ActionResults.ActionOffline
                                    If cSPI.cSPILog.LogIsActive Then
                                        cSPI.cSPILog.InsertMsg(String.Format("Offline path set for RequestId={0}, RootPath={1}",
                                                           FileTaskRequest.RequestId, ActionPath.RootPath), True, True)
                                    End If
                                Else
                                    If Not ActionPath.IsSourcePath Then OtherRootCount += 1
                                End If
                            End If
                        Next

                        'All waiting actions have been processed.
                        'Remove the request from DelayedRequestQueue
                        If OtherRootCount = 0 Then
                            m_DelayedRequestQueue.Remove(FileTaskRequest)
                            FileTaskRequestComplete(FileTaskRequest)
                            FoundFileActionsRow = True

                            'This is such an infrequent path edit
                            'Performance is not a concern
                            Exit For
                        End If
                    End If
                Next
            Loop While FoundFileActionsRow

            ' Runs while the mutex is still held, after both queues have been pruned for the lost
            ' root.
            RequeueDelayedRequests()
        Catch ex As Exception
            SPI_AssertErrAttach(ex, "", "")
            ' The error is attached and rethrown; the Finally block still pops the routine and
            ' releases the mutex.
            Throw
        Finally
            cSPI.SPI_RoutinePop(iStk)
            LockJrnlQueues.ReleaseMutex()
        End Try
    End Sub
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
#Disable Warning BC42106 ' Function doesn't return a value on all code paths

#End Region

#Region "JrnlWorkQueue Compatibility"
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
#Disable Warning BC42106 ' Function doesn't return a value on all code paths
    ''' <summary>
    ''' Returns and removes the first entry of m_CompletedJrnlWork whose QID QIDInUseCounts reports
    ''' as no longer in use, or Nothing when every completed item is still referenced or the list is
    ''' empty.
    ''' </summary>
    Public Function FindCompletedJrnlItem() As FileTaskRequest
        Dim iStk As Integer
        Dim JrnlItem As FileTaskRequest = Nothing
        Dim NumRequestQueue As Integer
        Dim NumDelayedRequestQueue As Integer
        Dim NumBusyRequests As Integer
        Dim NumCompletedRequestQueue As Integer
        Dim NumJrnlWorkQueue As Integer
        Try
            iStk = cSPI.SPI_RoutinePush("TaskQueueManager.FindCompletedJrnlItem", -2)
            LockJrnlQueues.WaitOne()
            ' TestDelayedRequestQueue is set only when no request is busy; this happens before
            ' RequeueDelayedRequests runs.
            If m_BusyRequests.Count = 0 Then
                TestDelayedRequestQueue = True
            End If
            RequeueDelayedRequests()
            For Each Request As FileTaskRequest In m_CompletedJrnlWork
                If Not QIDInUseCounts(Request, NumJrnlWorkQueue, NumRequestQueue, NumDelayedRequestQueue, NumCompletedRequestQueue, NumBusyRequests) Then
                    JrnlItem = Request
                    ' Removing from the list being enumerated is only done together with Exit Try,
                    ' so the loop never advances past the removal; control goes to Finally and
                    ' then to the Return below.
                    m_CompletedJrnlWork.Remove(Request)
                    Exit Try
                End If
            Next

            ' Reached only when no item was released; the logged counts stay zero unless
            ' QIDInUseCounts sets them, and otherwise reflect the last item checked.
            If cSPI.cSPILog.LogIsActive Then
                cSPI.cSPILog.InsertMsg(String.Format("QIDInUseCounts NumBusyRequest={0:n0}, NumCompletedRequestQueue={1:n0}" & vbCrLf &
                                                     "NumDelayedRequestQueue={2:n0}, NumJrnlWorkQueue={3:n0}, NumRequestQueue={4:n0}",
                                                     NumBusyRequests, NumCompletedRequestQueue, NumDelayedRequestQueue, NumJrnlWorkQueue, NumRequestQueue), True, True)
            End If
        Catch ex As Exception
            SPI_AssertErrAttach(ex, "", "")
            Throw
        Finally
            cSPI.SPI_RoutinePop(iStk)
            LockJrnlQueues.ReleaseMutex()
        End Try
        Return JrnlItem
    End Function

    ''' <summary>
    ''' Reads m_BusyRequests.Count without taking LockJrnlQueues.
    ''' </summary>
    Public ReadOnly Property NumBusyRequests As Integer
        Get
            Return m_BusyRequests.Count
        End Get
    End Property


    ''' <summary>
    ''' Counts completed whole-folder scans for one relation: folder-scan requests of IdxRel whose
    ''' PrimaryFileName is the single wildcard "*".
    ''' </summary>
    Public Function NumCompletedJrnlScans(ByVal IdxRel As Integer) As Integer
        Dim iStk As Integer
        Dim JrnlScansFound As Integer = 0
        Try
            iStk = cSPI.SPI_RoutinePush("TaskQueueManager.NumCompletedJrnlScans", -2)
            LockJrnlQueues.WaitOne()

            For Each Request As FileTaskRequest In m_CompletedJrnlWork
                If Request.IdxRel = IdxRel AndAlso Request.IsFolderScan AndAlso Request.PrimaryFileName = "*" Then
                    JrnlScansFound += 1
                End If
            Next
        Catch ex As Exception
            SPI_AssertErrAttach(ex, "", "")
            Throw
        Finally
            ' Logging is in Finally, so the count reached so far is logged even when the loop
            ' throws.
            If cSPI.cSPILog.LogIsActive Then
                cSPI.cSPILog.InsertMsg($"NumCompletedJrnlScans={JrnlScansFound:n0} for IdxRel={IdxRel:n0}", True, True)
            End If
            cSPI.SPI_RoutinePop(iStk)
            LockJrnlQueues.ReleaseMutex()
        End Try
        Return JrnlScansFound
    End Function

    ''' <summary>
    ''' Returns the QID of a journal item for this relation and path, looking first in
    ''' m_JrnlWorkQueueIndexes and then in m_CompletedJrnlWork, or Guid.Empty when neither has one.
    ''' A queued item found here is moved earlier when NewProcessTime comes before its current
    ''' WhenToProcess.
    ''' </summary>
    Public Function JrnlItemAlreadyQueued(ByVal IdxRel As Integer, ByVal Path As String, ByVal NewProcessTime As Date) As Guid
        Dim iStk As Integer
        ' The QID of the queued or completed journal item for the path; Guid.Empty when there is none.
        Dim FoundQID As Guid = Guid.Empty
        Try
            iStk = cSPI.SPI_RoutinePush("TaskQueueManager.JrnlItemAlreadyQueued", -2)
            LockJrnlQueues.WaitOne()
            ' The path is upper-cased so lookups ignore case; for example, IdxRel 4 and path
            ' "a\b.txt" give the key "4|A\B.TXT".
            Dim Key As String = IdxRel.ToString() & "|" & Path.ToUpperInvariant
            Dim JrnlItem As FileTaskRequest = Nothing
            If m_JrnlWorkQueueIndexes.TryGetValue(Key, JrnlItem) Then
                'A journal item for Path has already been queued, possibly for an unrelated action.
                'Adjust ProcessTime, if necessary, to the earlier of the two
                If JrnlItem.WhenToProcess > NewProcessTime Then
                    With JrnlItem
                        If cSPI.cSPILog.LogIsActive Then
                            cSPI.cSPILog.InsertMsg(String.Format("Altering JrnlWorkQueue JrnlItemNumber={0} to JrnlItemNumber={1}, WhenToProcess from {2} to {3}",
                                                             .JrnlItemNumber, m_JrnlItemNumber + 1, .WhenToProcess.ToLocalTime(), NewProcessTime.ToLocalTime()), True, True)
                        End If
                        ' The entry must be removed under its old key first, because JrnlItemKey
                        ' is built from WhenToProcess and JrnlItemNumber, which the next lines
                        ' change; re-adding without this would leave the old entry behind.
                        m_JrnlWorkQueue.Remove(JrnlItemKey(JrnlItem))
                        .WhenToProcess = NewProcessTime
                        ' A fresh number from the shared counter gives the re-timed item a key
                        ' that cannot collide with an existing entry for the same time.
                        m_JrnlItemNumber += 1
                        .JrnlItemNumber = m_JrnlItemNumber
                        m_JrnlWorkQueue.Add(JrnlItemKey(JrnlItem), JrnlItem)
                        ' Signals m_JrnlWorkQueued so anything waiting on it sees that the queue
                        ' changed.
                        m_JrnlWorkQueued.Set()
                    End With
                End If

                With JrnlItem
                    ' Written whether or not LogIsActive is set.
                    cSPI.cSPILog.InsertMsg("Found queued Jrnl: " &
                                           String.Format("QID={0}, JrnlItemNumber={1}, WhenToProcess.ToLocalTime={2:yyyy-MM-dd HH:mm:ss}, Path={3}{4}",
                                                         .QID.ToString, .JrnlItemNumber, .WhenToProcess.ToLocalTime(), .Subfolder, .PrimaryFileName), True, True)
                End With
                FoundQID = JrnlItem.QID
            Else
                'Using brute force on a small list
                For Each Request As FileTaskRequest In m_CompletedJrnlWork
                    ' Brute-force match of completed requests against the same key text, built
                    ' from NodeItemId and the upper-cased file name.
                    If Request.NodeItemId & Request.PrimaryFileName.ToUpperInvariant = Key Then
                        JrnlItem = Request
                        Exit For
                    End If
                Next
                ' Returning from inside Try still runs Finally, so the mutex is released on this
                ' path too.
                If JrnlItem Is Nothing Then Return Guid.Empty

                With JrnlItem
                    cSPI.cSPILog.InsertMsg("Found completed Jrnl: " &
                                       String.Format("QID={0}, JrnlItemNumber={1}, Path={2}{3}",
                                                     .QID.ToString, .JrnlItemNumber, .Subfolder, .PrimaryFileName), True, True)
                End With
                Return JrnlItem.QID
            End If
        Catch ex As Exception
            SPI_AssertErrAttach(ex, "", "")
            Throw
        Finally
            cSPI.SPI_RoutinePop(iStk)
            LockJrnlQueues.ReleaseMutex()
        End Try

        Return FoundQID
    End Function
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
#Disable Warning BC42106 ' Function doesn't return a value on all code paths
#End Region

#Region "RequestQueue Compatibility"
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
#Disable Warning BC42106 ' Function doesn't return a value on all code paths
    ''' <summary>
    ''' Reports whether a request with the same NodeItemId and upper-cased PrimaryFileName is
    ''' already indexed in m_QueueIndexes; the result is assigned to the function name, so Finally
    ''' runs before it is returned.
    ''' </summary>
    Public Function RequestAlreadyExists(ByVal Request As FileTaskRequest) As Boolean
        Dim iStk As Integer
        Try
            iStk = cSPI.SPI_RoutinePush("TaskQueueManager.RequestAlreadyExists", -2)
            LockJrnlQueues.WaitOne()
            Dim Key As String = Request.NodeItemId & Request.PrimaryFileName.ToUpperInvariant

            'This is a lot cheaper than searching
            'the sorted list
            RequestAlreadyExists = m_QueueIndexes.ContainsKey(Key)

            If RequestAlreadyExists AndAlso cSPI.cSPILog.LogIsActive Then
                cSPI.cSPILog.InsertMsg($"Request key={Key} is already in QueueIndexes", True, True)
            End If
        Catch ex As Exception
            SPI_AssertErrAttach(ex, "", "")
            Throw
        Finally
            cSPI.SPI_RoutinePop(iStk)
            LockJrnlQueues.ReleaseMutex()
        End Try
    End Function

#End Region

    Private Function JrnlItemKey(ByVal JrnlItem As FileTaskRequest) As String
        ' The ISO "o" format cut to 23 characters keeps the date, the time and milliseconds and
        ' drops the finer digits and the zone. The item number is padded to nine digits, so number
        ' 42 becomes "000000042". The keys then compare as text in time order and then in
        ' numbering order, but only while numbers stay below one billion.
        Return JrnlItem.WhenToProcess.ToString("o").Substring(0, 23) & "|" & JrnlItem.JrnlItemNumber.ToString("000000000")
    End Function

    ''' <summary>
    ''' Standard dispose pattern. The pump thread is stopped and worker threads are terminated
    ''' before the wait handles are disposed. disposedValue is set even when disposing is False, so
    ''' a second call does nothing.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        Dim iStk As Integer
        If Not Me.disposedValue Then
            If disposing Then
                Try
                    iStk = cSPI.SPI_RoutinePush("TaskQueueManager.Dispose", -2)
                    If m_PumpReqThread IsNot Nothing Then
                        ' Setting m_RequestQueued wakes the pump thread if it is waiting on that
                        ' event; it then gets three seconds to end before Abort is used.
                        m_RequestQueued.Set()
                        If Not m_PumpReqThread.Join(TimeSpan.FromSeconds(3)) Then
                            m_PumpReqThread.Abort()
                        End If
                        m_PumpReqThread = Nothing
                    End If
                    WorkerThreadItem.TerminateAllThreads()
                    If LockJrnlQueues IsNot Nothing Then
                        LockJrnlQueues.Dispose()
                        _LockJrnlQueues = Nothing
                    End If
                    If m_JrnlWorkQueued IsNot Nothing Then
                        m_JrnlWorkQueued.Dispose()
                        m_JrnlWorkQueued = Nothing
                    End If
                    If m_RequestQueued IsNot Nothing Then
                        m_RequestQueued.Dispose()
                        m_RequestQueued = Nothing
                    End If
                    If m_CompletedRequestQueued IsNot Nothing Then
                        m_CompletedRequestQueued.Dispose()
                        m_CompletedRequestQueued = Nothing
                    End If
                Catch ex As Exception
                    ' Errors during shutdown are reported through SPI_AssertNotify and not
                    ' rethrown, so Dispose itself does not fail.
                    SPI_AssertNotify(ex, "", "")
                Finally
                    cSPI.SPI_RoutinePop(iStk)
                End Try
            End If
        End If
        Me.disposedValue = True
    End Sub
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#Region "Public API"

#Disable Warning BC42105 ' Function doesn't return a value on all code paths
#Disable Warning BC42106 ' Function doesn't return a value on all code paths

    Public Sub CancelActiveRequests(ByVal ServiceItem As ComServiceItem)
    End Sub

    'IsBusyFolderDeleteOrRename will stop pipelining requests in the event of
    'a remove folder or a folder rename.
    Private Function IsBusyFolderDeleteOrRename(ByVal Request As FileTaskRequest, ByVal Trace As Boolean) As Boolean
        ' Takes no lock itself; it reads m_BusyFolderDeletesAndRenames as it stands when called.
        With Request
            'Folder creates and updates do not wait for busy folder deletes or renames
            If .FileAction = FileTaskRequest.ActionRequests.CreateOrUpdate AndAlso .IsFolder Then
                ' Folder create/update requests return False before the prefix check, so they are
                ' never delayed here.
                Return False
            End If

            For Each KVPair As KeyValuePair(Of String, Guid) In m_BusyFolderDeletesAndRenames
                ' Prefix test: a NodeItemId that begins with the key of a busy folder delete or
                ' rename is treated as inside that folder and held back.
                If .NodeItemId.StartsWith(KVPair.Key) Then
                    If Trace AndAlso cSPI.cSPILog.LogIsActive Then
                        cSPI.cSPILog.InsertMsg(String.Format("Delaying RequestId={0} because an active folder delete or rename was found for RequestId={1}, NodeItemId={2}",
                                                             .RequestId, KVPair.Value.ToString, KVPair.Key), True, True)

                    End If
                    Return True
                End If
            Next
        End With
        Return False
    End Function

    'IsFolderDeleteQueued is used to stop pipelining requests until
    'all requests in a folder prior to a folder delete have processed.
    Public Function IsFolderDeleteQueued(ByVal Request As FileTaskRequest, ByVal Trace As Boolean) As Boolean
        Dim IsFolderQueued As Boolean = False
        Try
            LockJrnlQueues.WaitOne()
            ' An empty m_RequestQueue returns False at once, even if m_QueuedFolderDeletes still
            ' has entries; the Finally block still releases the mutex.
            If m_RequestQueue.Count = 0 Then Return False
            With Request
                'Folder Deleting: If a sub item anywhere in the folder structure is queued for processing,
                'this request must wait for the sub items to complete.
                For Each KVPair As KeyValuePair(Of String, Guid) In m_QueuedFolderDeletes
                    ' Any request whose NodeItemId begins with a queued folder delete's key must
                    ' wait.
                    If .NodeItemId.StartsWith(KVPair.Key) Then
                        If Trace AndAlso cSPI.cSPILog.LogIsActive Then
                            cSPI.cSPILog.InsertMsg(String.Format("Delaying RequestId={0} because a folder delete is queued for RequestId={1}, NodeItemId={2}",
                                                                 .RequestId, KVPair.Value.ToString, KVPair.Key), True, True)
                        End If
                        Return True
                    End If
                Next

            End With
        Catch ex As Exception
            Throw
        Finally
            LockJrnlQueues.ReleaseMutex()
        End Try
        Return False
    End Function

    'BusyFileIds is used to delay
    'delete file requests until a
    'busy restore file command completes
    'for the same file.
    Public ReadOnly Property BusyFileIds As HashSet(Of Integer)
        Get
            ' Returns the live set itself, not a copy; it holds exactly the file IDs whose count
            ' in m_BusyFileIds is above zero.
            Return _BusyFileIds
        End Get
    End Property
    Private Sub AddFileId(ByVal FileActionsRow As FileActionsRow)
        ' Detached and deleted rows are skipped, so only rows still in a table add a busy
        ' reference.
        If FileActionsRow Is Nothing OrElse FileActionsRow.RowState = DataRowState.Detached OrElse FileActionsRow.RowState = DataRowState.Deleted Then Return
        AddFileId(FileActionsRow.FileId)
    End Sub

    Private Sub RemoveFileId(ByVal FileActionsRow As FileActionsRow)
        ' Only detached rows are skipped here. A deleted row still had its ID added earlier, so it
        ' must be released.
        If FileActionsRow Is Nothing OrElse FileActionsRow.RowState = DataRowState.Detached Then Return

        Dim OldFileId As Integer
        If FileActionsRow.RowState = DataRowState.Deleted Then
            ' A deleted DataRow throws when its current values are read, so the FileId comes from
            ' the Original version.
            OldFileId = CType(FileActionsRow("FileId", DataRowVersion.Original), Integer)
        Else
            OldFileId = FileActionsRow.FileId
        End If

        RemoveFileId(OldFileId)
    End Sub

    ''' <summary>
    ''' The same for a request's FileActionsRow as either engine sets it: the DataSet row, or the
    ''' newer worker's model entity (029's FileAction), whose FileId is read late-bound.
    ''' </summary>
    Private Sub AddFileId(ByVal FileActionsRow As Object)
        ' Nothing and typed DataSet rows go to the typed overload, which already returns on
        ' Nothing; anything else has its FileId read late-bound and converted with CInt.
        If FileActionsRow Is Nothing OrElse TypeOf FileActionsRow Is FileActionsRow Then AddFileId(CType(FileActionsRow, FileActionsRow)) : Return
        AddFileId(CInt(FileActionsRow.FileId))
    End Sub

    Private Sub RemoveFileId(ByVal FileActionsRow As Object)
        If FileActionsRow Is Nothing OrElse TypeOf FileActionsRow Is FileActionsRow Then RemoveFileId(CType(FileActionsRow, FileActionsRow)) : Return
        RemoveFileId(CInt(FileActionsRow.FileId))
    End Sub

    'Add busy file ID to indexes
    Private Sub AddFileId(ByVal FileId As Integer)
        ' Reference counted: adding ID 7 twice gives a count of 2. Two RemoveFileId(7) calls are
        ' then needed before 7 leaves both m_BusyFileIds and BusyFileIds.
        If m_BusyFileIds.ContainsKey(FileId) Then
            m_BusyFileIds(FileId) += 1
        Else
            m_BusyFileIds.Add(FileId, 1)
            _BusyFileIds.Add(FileId)
        End If
    End Sub

    'Remove busy file ID from indexes
    Private Sub RemoveFileId(ByVal FileId As Integer)
        ' Removing an ID that is not tracked is ignored, so counts never go below zero through an
        ' unknown ID.
        If m_BusyFileIds.ContainsKey(FileId) Then
            m_BusyFileIds(FileId) -= 1
            If m_BusyFileIds(FileId) <= 0 Then
                m_BusyFileIds.Remove(FileId)
                _BusyFileIds.Remove(FileId)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Query active actions in queues based on the first part of the node item ID.
    ''' </summary>
    ''' <param name="NodeItemId">NodeItemId to match to the beginning of the NodeItem path queued to RequestQueue or one of the processing queues</param>
    ''' <returns>Items in the queues that match the NodeItemId test.</returns>
    Public Function ActiveActions(ByVal NodeItemId As String) As List(Of FileTaskRequest)
        Dim iStk As Integer
        Dim FileTaskRequests As New List(Of FileTaskRequest)
        Try
            iStk = cSPI.SPI_RoutinePush("TaskQueueManager.ActiveActions", -2)
            LockJrnlQueues.WaitOne()

            For Each Request As FileTaskRequest In m_RequestQueue.Values
                ' Entries whose PrimaryFileName equals the reserved temporary folder name are
                ' never reported as active.
                If Request.NodeItemId.StartsWith(NodeItemId) AndAlso Request.PrimaryFileName <> SureSyncTempFolder Then
                    If cSPI.cSPILog.LogIsActive Then
                        cSPI.cSPILog.InsertMsg("RequestQueue item in use: " & Request.NodeItemId & Request.PrimaryFileName, True, True)
                    End If
                    FileTaskRequests.Add(Request)
                End If
            Next

            For Each Request As FileTaskRequest In m_DelayedRequestQueue
                If Request.NodeItemId.StartsWith(NodeItemId) AndAlso Request.PrimaryFileName <> SureSyncTempFolder Then
                    If cSPI.cSPILog.LogIsActive Then
                        cSPI.cSPILog.InsertMsg("DelayedRequestQueue item in use: " & Request.NodeItemId & Request.PrimaryFileName, True, True)
                    End If
                    FileTaskRequests.Add(Request)
                End If
            Next

            ' Busy requests are read from the dictionary values; the match test is the same as for
            ' the other three queues.
            For Each Request As FileTaskRequest In m_BusyRequests.Values
                With Request
                    If .NodeItemId.StartsWith(NodeItemId) AndAlso .PrimaryFileName <> SureSyncTempFolder Then
                        If cSPI.cSPILog.LogIsActive Then
                            cSPI.cSPILog.InsertMsg("BusyRequest item in use: " & .NodeItemId & .PrimaryFileName, True, True)
                        End If
                        FileTaskRequests.Add(Request)
                    End If
                End With
            Next

            For Each Request As FileTaskRequest In m_CompletedRequestQueue
                If Request.NodeItemId.StartsWith(NodeItemId) AndAlso Request.PrimaryFileName <> SureSyncTempFolder Then
                    If cSPI.cSPILog.LogIsActive Then
                        cSPI.cSPILog.InsertMsg("CompletedRequestQueue item in use: " & Request.NodeItemId & Request.PrimaryFileName, True, True)
                    End If
                    FileTaskRequests.Add(Request)
                End If
            Next

            ' The summary is logged only when at least one match was found.
            If FileTaskRequests.Count > 0 AndAlso cSPI.cSPILog.LogIsActive Then
                cSPI.cSPILog.InsertMsg($"{FileTaskRequests.Count:n0} ActiveActions found for NodeItemId={NodeItemId}", True, True)
            End If
        Catch ex As Exception
            SPI_AssertErrAttach(ex, "", "")
            Throw
        Finally
            cSPI.SPI_RoutinePop(iStk)
            LockJrnlQueues.ReleaseMutex()
        End Try
        Return FileTaskRequests
    End Function

#End Region
    ''' <summary>
    ''' Sets _MaxThreadPoolSize from total CPU load. The first call only creates and primes the
    ''' counter, because the first NextValue of a rate counter reads 0; that call leaves the pool
    ''' size and m_NextMaxThreadCalc unchanged.
    ''' </summary>
    Private Sub ComputeMaxThreads()
        Dim iStk As Integer
        Try
            iStk = cSPI.SPI_RoutinePush("TaskQueueManager." & MethodBase.GetCurrentMethod.Name, -2)
            If m_CPUCounter Is Nothing Then
                m_CPUCounter = New PerformanceCounter("Processor", "% Processor Time", "_Total")
                Dim firstValueIgnored As Single = m_CPUCounter.NextValue
            Else
                Dim CPUPercent As Single = m_CPUCounter.NextValue

                ' The processor count is lowered as load rises, and only when it is above the cap.
                ' With 8 processors, 75% load gives 4, 40% gives 8, and 95% gives 1. With 32
                ' processors at 40% load the cap of 16 applies; with 4 processors at 75% it stays
                ' 4.
                Dim MaxThreadCalc As Integer = Environment.ProcessorCount
                If CPUPercent >= 90.0 Then
                    MaxThreadCalc = 1
                ElseIf CPUPercent > 80.0 AndAlso MaxThreadCalc > 2 Then
                    MaxThreadCalc = 2
                ElseIf CPUPercent > 70.0 AndAlso MaxThreadCalc > 4 Then
                    MaxThreadCalc = 4
                ElseIf CPUPercent > 60.0 AndAlso MaxThreadCalc > 5 Then
                    MaxThreadCalc = 5
                ElseIf CPUPercent > 50.0 AndAlso MaxThreadCalc > 6 Then
                    MaxThreadCalc = 6
                ElseIf MaxThreadCalc > 16 Then
                    MaxThreadCalc = 16
                End If

                If cSPI.cSPILog.LogIsActive AndAlso _MaxThreadPoolSize <> MaxThreadCalc Then
                    cSPI.cSPILog.InsertMsg(String.Format("MaxThreadPoolSize limited to {0:n0} due to CPU utilization of {1:n0}%",
                                                         MaxThreadCalc, CPUPercent), True, True)
                End If
                _MaxThreadPoolSize = MaxThreadCalc
                ' The next recalculation time is set ten seconds ahead only after a real reading.
                m_NextMaxThreadCalc = Date.UtcNow.AddSeconds(10)
            End If
        Catch ex As Exception
            ' Errors are recorded but not rethrown, so a failed reading leaves the previous pool
            ' size in place.
            SPI_AssertErrAttach(ex, "", "")
        Finally
            cSPI.SPI_RoutinePop(iStk)
        End Try
    End Sub

End Class
