Imports System.ServiceModel
Imports DorleTra
Imports DorleTra.MELRADEXCommon
Imports MELRADEXFileIOShared

' One client job of the journal service, with its queue of requests, its roots and the connection
' that its answers go back through.
''' <summary>
''' A job that sends the journal service requests. Requests (RequestMonitor and RequestTrace) are
''' run one after another on a worker task, in the order received; each RequestMonitor is answered
''' with a ResponseToRequest (a query of a volume's journal with a ResponseQueryJournal) that carries
''' the request's error, if any (ExData).
''' </summary>
Friend Class Job
    Implements IDisposable

    Private ModuleName As String = "Job"

    Friend ReadOnly Property JobId As Guid
    Friend ReadOnly Property JobKey As Guid
    Friend ReadOnly Property ComServiceId As Guid
    Friend ReadOnly Property JobDisplayId As String
    Friend ReadOnly Property RequesterMachine As String
    Friend Property TraceWasExplicit As Boolean
    ''' <summary>Set once the job's terminating trace request arrived: later requests are ignored.</summary>
    Friend Property Terminate As Boolean
    Friend Property ClientVersion As Integer
    ''' <summary>Lock-list blocks received ahead of ExpectedLockListBlockNumber, by block number.</summary>
    Friend Property LockListQueue As SortedList(Of Long, LockList)
    Friend Property ExpectedLockListBlockNumber As Long
    ''' <summary>The last error of the lock manager for this job; sent with the next answer.</summary>
    Friend Property LockException As MELRADEXException

    ''' <summary>
    ''' Holds both RequestMonitor and RequestTrace items in arrival order; RunRequests treats
    ''' anything that is not a RequestMonitor as a RequestTrace.
    ''' </summary>
    Private ReadOnly m_Requests As New Queue(Of Object)
    Private m_Worker As Task
    Private m_Callback As ISPIFileJrnlCallback
    Private ReadOnly m_Roots As New List(Of RootPath)
    ''' <summary>
    ''' One JournalIO per drive letter for this job; the comparer makes "c" and "C" the same key.
    ''' </summary>
    Private ReadOnly m_JournalIOs As New Dictionary(Of String, JournalIO)(StringComparer.OrdinalIgnoreCase)

    Friend Sub New(JobId As Guid, JobKey As Guid, ComServiceId As Guid, JobDisplayId As String, RequesterMachine As String)
        Me.JobId = JobId
        Me.JobKey = JobKey
        Me.ComServiceId = ComServiceId
        Me.JobDisplayId = JobDisplayId
        Me.RequesterMachine = RequesterMachine
        ' Each log entry of this job is tagged with its display id, e.g. "Job[A1]" for
        ' JobDisplayId "A1".
        ModuleName &= "[" & JobDisplayId & "]"
        SaveCallbackConnection(RequesterMachine)
    End Sub

    ''' <summary>Keeps the client's callback channel that GetServiceStatus saved for the machine.</summary>
    Friend Sub SaveCallbackConnection(RequestorMachine As String)
        ' Without the service or a machine name there is nothing to look up, and any channel
        ' already kept stays as it is.
        If MELRADEXFileJrnl.cFileJrnlService Is Nothing OrElse Len(RequestorMachine) = 0 Then Exit Sub
        Dim Context As OperationContext = MELRADEXFileJrnl.cFileJrnlService.GetJrnlOperationContext(RequestorMachine)
        If Context IsNot Nothing Then
            m_Callback = Context.GetCallbackChannel(Of ISPIFileJrnlCallback)()
        End If
    End Sub

    Friend Sub QueueRequest(Request As RequestMonitor)
        Enqueue(Request)
    End Sub

    Friend Sub QueueTraceRequest(Request As RequestTrace)
        Enqueue(Request)
    End Sub

    Private Sub Enqueue(Request As Object)
        SyncLock m_Requests
            m_Requests.Enqueue(Request)
            ' A worker is started only when none exists or the last one has finished, so at most
            ' one running worker drains the queue and requests are handled one at a time in FIFO
            ' order.
            If m_Worker Is Nothing OrElse m_Worker.IsCompleted Then
                m_Worker = Task.Factory.StartNew(AddressOf RunRequests)
            End If
        End SyncLock
    End Sub

    Private Sub RunRequests()
        Do
            Dim Request As Object
            SyncLock m_Requests
                ' The emptiness check and the dequeue happen under the same lock as Enqueue, so a
                ' request is never taken twice.
                If m_Requests.Count = 0 Then Exit Do
                Request = m_Requests.Dequeue
            End SyncLock
            ' Worker tasks run on pool threads, so the log's task id is set again for every
            ' request.
            cMELRADEX.LogTaskId = JobDisplayId
            If TypeOf Request Is RequestMonitor Then
                RunRequest(DirectCast(Request, RequestMonitor))
            Else
                RunTraceRequest(DirectCast(Request, RequestTrace))
            End If
        Loop
    End Sub

    Private Sub RunRequest(Request As RequestMonitor)
        Dim RoutineId As Integer
        Dim Response As New ResponseToRequest With {.RequestId = Request.RequestId}
        ' A query of a volume's journal is answered with the journal's state (the program waits for
        ' a ResponseQueryJournal by the request's id).
        Dim QueryResponse As ResponseQueryJournal = Nothing
        ' Only a journal query gets a ResponseQueryJournal; whether QueryResponse is Nothing later
        ' decides which of the two answers is sent.
        If Request.RequestType = RequestMonitor.RequestTypes.eQueryJournal Then QueryResponse = New ResponseQueryJournal With {.RequestId = Request.RequestId}
        Try
            RoutineId = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".RunRequest", -2)
            If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("RequestType={0}, RootKey={1}, RootPath={2}", Request.RequestType, Request.RootKey, Request.RootPath), True, True)
            ' A pending lock-manager error is reported once, as the failure of the next request;
            ' it is cleared before the throw so the following request does not report it again,
            ' and this request's own work is skipped.
            If LockException IsNot Nothing Then
                Dim LockEx As MELRADEXException = LockException
                LockException = Nothing
                Throw LockEx
            End If
            Select Case Request.RequestType
                Case RequestMonitor.RequestTypes.GetSpecificFiles, RequestMonitor.RequestTypes.RoleReversal
                    'no root path: nothing on a volume to set up
                Case RequestMonitor.RequestTypes.eQueryJournal
                    ' The journal as it is now: its id, first and next USN, maximum and used size.
                    Dim JournalData As Volume.USN_JOURNAL_DATA = MELRADEXFileJrnl.cFileJrnlService(Request.RootPath.Substring(0, 1)).QueryJournal()
                    With QueryResponse
                        .JournalId = JournalData.UsnJournalID
                        .FirstUSN = JournalData.FirstUsn
                        .USNCurrentEnd = JournalData.NextUsn
                        .MaximumSize = JournalData.MaximumSize
                        ' Used size is the USN span still in the journal, e.g. FirstUsn 4,096 and
                        ' NextUsn 1,052,672 give 1,048,576.
                        .JournalSize = JournalData.NextUsn - JournalData.FirstUsn
                    End With
                Case RequestMonitor.RequestTypes.EndRelation
                    ' Removes every root whose RootKey matches, ignoring case; with no match
                    ' nothing happens and a plain answer without error is still sent.
                    For Each Root As RootPath In RootsOf(Request)
                        SyncLock m_Roots
                            m_Roots.Remove(Root)
                        End SyncLock
                        Root.Dispose()
                    Next
                Case Else
                    ' Every other request reads the journal of the root's volume.
                    Dim JrnlVolume As Volume = MELRADEXFileJrnl.cFileJrnlService(Request.RootPath.Substring(0, 1))
                    Dim JrnlIO As JournalIO = Nothing
                    SyncLock m_JournalIOs
                        ' The first request on a volume creates its JournalIO starting at the
                        ' journal's current NextUsn, so reading begins at the present end; later
                        ' requests on that drive reuse it.
                        If Not m_JournalIOs.TryGetValue(JrnlVolume.DriveLetter, JrnlIO) Then
                            Dim JournalData As Volume.USN_JOURNAL_DATA = JrnlVolume.QueryJournal()
                            JrnlIO = New JournalIO(Me, JrnlVolume, JournalData.UsnJournalID, False) With {.NextUSN = JournalData.NextUsn}
                            m_JournalIOs.Add(JrnlVolume.DriveLetter, JrnlIO)
                        End If
                    End SyncLock
                    ' A second StartMonitoring with a RootKey that is already watched adds no
                    ' root; the root is registered both with the job and with the shared volume.
                    If Request.RequestType = RequestMonitor.RequestTypes.StartMonitoring AndAlso RootsOf(Request).Count = 0 Then
                        Dim Root As New RootPath(Request, Me) With {.JobId = JobId, .RootVolume = JrnlVolume, .JobVolJournalIO = JrnlIO}
                        SyncLock m_Roots
                            m_Roots.Add(Root)
                        End SyncLock
                        SyncLock JrnlVolume.RootsOnVolume
                            JrnlVolume.RootsOnVolume.Add(Root)
                        End SyncLock
                    End If
            End Select
        Catch ex As Exception
            ' Every failure ends here, and the answer below is still sent with the error attached,
            ' so the client always gets exactly one reply per request.
            MELRADEX_AssertErrAttach(ex)
            Response.ExData = New MELRADEXExceptionData(ex)
            If QueryResponse IsNot Nothing Then QueryResponse.ExData = Response.ExData
        Finally
            cMELRADEX.MELRADEX_RoutinePop(RoutineId)
        End Try
        If QueryResponse IsNot Nothing Then
            SendQueryResponse(Request, QueryResponse)
        Else
            SendResponse(Request, Response)
        End If
    End Sub

    Private Function RootsOf(Request As RequestMonitor) As List(Of RootPath)
        SyncLock m_Roots
            ' RootKey matching ignores case, and the result is a copy, so callers can change
            ' m_Roots while they loop over it.
            Return m_Roots.Where(Function(r) String.Equals(r.Request.RootKey, Request.RootKey, StringComparison.OrdinalIgnoreCase)).ToList
        End SyncLock
    End Function

    ''' <summary>
    ''' Answers through the journal bus when the request came in-process, else through the
    ''' client's callback channel.
    ''' </summary>
    Private Sub SendResponse(Request As RequestMonitor, Response As ResponseToRequest)
        Try
            ' Requests that came over the in-process bus are answered there and do not need the
            ' client's callback channel.
            If Request.ViaServiceBus Then
                RalveTec.MELRADEXJrnlBus.CallbackJrnl.CallbackResponse(Response)
                Exit Sub
            End If
            ' The constructor may have found no channel yet, so the lookup is tried again at send
            ' time.
            If m_Callback Is Nothing Then SaveCallbackConnection(RequesterMachine)
            If m_Callback Is Nothing Then
                If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("No connection to {0}; response not sent: {1}", RequesterMachine, Response), True, True)
                Exit Sub
            End If
            m_Callback.CallbackResponse(Response)
        Catch ex As Exception
            ' A failed send is only reported, so the worker goes on with the next queued request.
            MELRADEX_AssertNotify(ex, "", "")
        End Try
    End Sub

    ''' <summary>Answers a query of a volume's journal, by the same way as SendResponse.</summary>
    Private Sub SendQueryResponse(Request As RequestMonitor, Response As ResponseQueryJournal)
        Try
            If Request.ViaServiceBus Then
                RalveTec.MELRADEXJrnlBus.CallbackJrnl.CallbackQueryJournal(Response)
                Exit Sub
            End If
            ' Same lazy channel lookup as SendResponse; without a channel the answer is logged and
            ' dropped.
            If m_Callback Is Nothing Then SaveCallbackConnection(RequesterMachine)
            If m_Callback Is Nothing Then
                If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("No connection to {0}; journal query not answered: {1}", RequesterMachine, Response.RequestId), True, True)
                Exit Sub
            End If
            m_Callback.CallbackQueryJournal(Response)
        Catch ex As Exception
            MELRADEX_AssertNotify(ex, "", "")
        End Try
    End Sub

    Private Sub RunTraceRequest(Request As RequestTrace)
        With Request
            Select Case .RequestType
                Case RequestTrace.RequestTypes.TraceStart, RequestTrace.RequestTypes.TraceStartWrapping
                    cMELRADEX.cMELRADEXLog.DetailLevel = .LogDetailLevel
                    ' A wrapping trace passes 1000 as the third argument, a plain start passes 0;
                    ' both set the detail level first.
                    cMELRADEX.cMELRADEXLog.LogStart(True, True, If(.RequestType = RequestTrace.RequestTypes.TraceStartWrapping, 1000, 0))
                    TraceWasExplicit = True
                Case RequestTrace.RequestTypes.TraceStop
                    cMELRADEX.cMELRADEXLog.LogStop()
                    TraceWasExplicit = False
                Case RequestTrace.RequestTypes.TraceDump
                    cMELRADEX.cMELRADEXLog.DumpWrapTrace(False)
                Case RequestTrace.RequestTypes.TraceEndDumps
                    ' The job ended: last dump of its trace, and the service lets the job go.
                    cMELRADEX.cMELRADEXLog.DumpWrapTrace(True)
                    ' The job marks itself as ending and hands itself to the service to be
                    ' disposed instead of disposing itself on its own worker.
                    Terminate = True
                    MELRADEXFileJrnl.cFileJrnlService.QueueJobDispose(Me)
            End Select
        End With
    End Sub

    Friend Function GetStatistics() As JrnlJobStatistics
        ' The lock count comes from the process-wide LockManager by JobKey, and the queue and root
        ' counts are read under their own locks.
        Dim Stats As New JrnlJobStatistics With {.JobKey = JobKey, .JobDisplayId = JobDisplayId, .RequesterMachine = RequesterMachine,
                                                  .LocksHeld = LockManager.LockManagerInstance.LocksHeld(JobKey),
                                                  .ExpectedLockListBlockNumber = ExpectedLockListBlockNumber}
        SyncLock m_Requests
            Stats.RequestsQueued = m_Requests.Count
        End SyncLock
        SyncLock m_Roots
            Stats.RootPaths = m_Roots.Count
        End SyncLock
        Return Stats
    End Function

    Private disposedValue As Boolean
    Friend Sub Dispose() Implements IDisposable.Dispose
        ' A second Dispose does nothing.
        If disposedValue Then Exit Sub
        disposedValue = True
        Terminate = True
        SyncLock m_Requests
            ' Emptying the queue makes a running worker stop once its current request is done.
            m_Requests.Clear()
        End SyncLock
        SyncLock m_Roots
            For Each Root As RootPath In m_Roots
                Root.Dispose()
            Next
            m_Roots.Clear()
        End SyncLock
        SyncLock m_JournalIOs
            For Each JrnlIO As JournalIO In m_JournalIOs.Values
                JrnlIO.Dispose()
            Next
            m_JournalIOs.Clear()
        End SyncLock
        ' The job's entry in the shared lock table goes with it, so LocksHeld reports 0 for this
        ' JobKey afterwards.
        LockManager.LockManagerInstance.RemoveJob(JobKey)
    End Sub
End Class
