' Returns finished file-task requests to the agents that sent them, and sends requests on to
' remote services, routing through an intermediate connection when needed. Completed requests go
' through FileTaskRequestComplete and QueueRequestForReturn into m_RequestsToReturnPool.
' QueueRequestForReturn signals m_RequestsAvailableForReturn, which wakes ReturnRequestThread to
' send each response back through the agent stored on the request. The pool and m_JobStates are
' shared across threads and are only touched under SyncLock on themselves. Each entry method
' pushes a routine id for logging and pops it in its Finally block, even when an exception is
' caught.
Imports System.Threading

Imports MELRADEXComServiceSetLib
Imports AltaNix
Imports MELRADEXFileIOShared
Imports DorleTra.MELRADEXCommon
Imports RalveTec
Imports DorleTra
Imports MELRADEXThrottleLib

Partial Public Class FileIOService
    Inherits MELRADEXServiceBase
    Implements IFileIOService, IUdpFileIOService


    ''' <summary>
    ''' Completed requests waiting for ReturnRequestThread. Every access is made under SyncLock on
    ''' this field, and Dequeue returning Nothing is taken to mean the pool is empty.
    ''' </summary>
    Private m_RequestsToReturnPool As PriorityQueue(Of RequestToReturn)

#Region "Private Methdos"
    ''' <summary>
    ''' Entry point for an incoming request. It stamps the arrival order, resolves the sending agent
    ''' from the message header, logs where the request came from and queues it. Exceptions are
    ''' attached to the error log and are not rethrown to the caller.
    ''' </summary>
    Private Sub FileIORequest(Request As FileTaskRequest, IsOneWay As Boolean)
        Dim RoutineId As Integer
        Dim LogLineMax As Integer
        Try

            Dim SourceMachine As String
            Dim SessionId As String
            Dim ServiceItem As ComServiceItem

            ' Only a request still carrying order 0 is stamped, so a request that comes back
            ' through here keeps its first order and time. Interlocked keeps the counter unique
            ' across threads: if the shared counter is 41, this request gets 42.
            If Request.RequestOrder = 0L Then
                Request.RequestOrder = Interlocked.Increment(FileTaskRequest.s_RequestOrder)
                Request.WhenToProcess = Date.UtcNow
            End If

            cMELRADEX.LogTaskId = Request.JobDisplayId
            ' The current buffered-line limit is saved so the Finally block can restore it after
            ' the service-bus default has been used for this call.
            LogLineMax = cMELRADEX.cMELRADEXLog.BufferedLinesMax
            cMELRADEX.cMELRADEXLog.BufferedLinesMax = ServiceBus.DefaultBufferedLinesMax
            RoutineId = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".FileIORequest", -2)

            SourceMachine = ""
            SessionId = ""
            ' SessionId and SourceMachine are filled in by reference, and the agent item found for
            ' the source id is returned.
            ServiceItem = ExtractHeaderValues(Request.SourceId, SessionId, SourceMachine)

            ' ReturnRequestThread later reads this agent back from the request to deliver the
            ' response, so it must be attached before the request is queued.
            Request.ServiceItem = ServiceItem

            If cMELRADEX.cMELRADEXLog.LogIsActive() Then
                Call cMELRADEX.cMELRADEXLog.InsertMsg($"SourceMachine={SourceMachine}, SesssionId={SessionId}, SourceId={Request.SourceId}", True, True)
            End If
            cMELRADEX.TraceCPUUsageForProcess()

            QueueReceivedRequest(Request)

            GarbageCollect()
        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex, "", "")
        Finally
            cMELRADEX.MELRADEX_RoutinePop(RoutineId)
            cMELRADEX.cMELRADEXLog.BufferedLinesMax = LogLineMax
        End Try
    End Sub

    ''' <summary>
    ''' Drops the agent's callback session for the caller. For a non-empty JobId it also removes the
    ''' job's state, but only when the agent has no fully open connection left. An unknown agent is
    ''' logged and ignored.
    ''' </summary>
    Private Sub DisconnectFromService(JobId As Guid) Implements IFileIOService.DisconnectFromService
        Dim RoutineId As Integer
        Dim LogLineMax As Integer
        Try
            Dim SourceMachine As String
            Dim SessionId As String
            Dim ServiceItem As ComServiceItem
            Dim SourceId As Guid

            cMELRADEX.LogTaskId = ServiceLogTaskId
            LogLineMax = cMELRADEX.cMELRADEXLog.BufferedLinesMax
            cMELRADEX.cMELRADEXLog.BufferedLinesMax = ServiceBus.DefaultBufferedLinesMax
            RoutineId = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".DisconnectFromService", -2)

            SourceMachine = ""
            SessionId = ""
            ServiceItem = ExtractHeaderValues(SourceId, SessionId, SourceMachine)

            If cMELRADEX.cMELRADEXLog.LogIsActive() Then
                cMELRADEX.cMELRADEXLog.InsertMsg($"JobId={JobId.ToString}, SourceMachine={SourceMachine}, SourceId={SourceId}, SessionId={SessionId}", True, True)
            End If

            If ServiceItem Is Nothing Then
                If cMELRADEX.cMELRADEXLog.LogIsActive() Then
                    cMELRADEX.cMELRADEXLog.InsertMsg("Ignoring request because the source agent was not found. ", True, True)
                End If

            Else
                ServiceItem.FileIODropCallbackSession(SessionId)
                If JobId <> Guid.Empty Then
                    ' Exit Sub leaves from inside the Try, so the Finally block still pops the
                    ' routine and restores the log limit.
                    If ServiceItem.FileIOAnyConnectionFullyOpen() Then Exit Sub
                    DropJobStateFromList(JobId, True)
                End If

            End If
        Catch ex As Exception
            MELRADEX_AssertNotify(ex, "", "")
        Finally
            cMELRADEX.MELRADEX_RoutinePop(RoutineId)
            cMELRADEX.cMELRADEXLog.BufferedLinesMax = LogLineMax
        End Try
    End Sub

    ''' <summary>
    ''' Refreshes the job's last-reference time, then adds the request to the return pool and wakes
    ''' the return thread. The two locks are taken one after the other, never nested.
    ''' </summary>
    Private Sub QueueRequestForReturn(RequestToReturn As RequestToReturn)
        Dim RoutineId As Integer
        Try
            RoutineId = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".QueueRequestForReturn", -2)

            SyncLock m_JobStates
                Dim JobStateItem As JobStateItem = Nothing
                ' A request whose job has no state entry is still queued; only the timestamp
                ' update is skipped.
                If m_JobStates.TryGetValue(RequestToReturn.Request.JobId, JobStateItem) Then
                    JobStateItem.LastJobReference = Date.UtcNow
                End If
            End SyncLock

            SyncLock m_RequestsToReturnPool
                m_RequestsToReturnPool.Enqueue(RequestToReturn)
                If cMELRADEX.cMELRADEXLog.LogIsActive() Then
                    With RequestToReturn.Request
                        cMELRADEX.cMELRADEXLog.InsertMsg($"QueueRequestForReturn RequestId={ .RequestId}, WhenToProcess={ .WhenToProcess}, RequestOrder={ .RequestOrder:n0}, m_RequestsToReturnPool.Count={m_RequestsToReturnPool.Count():n0}", True, True)
                    End With
                End If
                ' Set happens inside the pool lock, and ReturnRequestThread only resets the event
                ' inside the same lock once the pool is empty. So a wake-up cannot be lost between
                ' the dequeue and the reset, and one signal can drain several queued items.
                m_RequestsAvailableForReturn.Set()
            End SyncLock
        Catch ex As Exception
            MELRADEX_AssertNotify(ex, "", "")
        Finally
            cMELRADEX.MELRADEX_RoutinePop(RoutineId)
        End Try
    End Sub

    ''' <summary>
    ''' Queues a finished request for return to its agent. Returns Nothing on success, or the last
    ''' recorded exception after the failure has been attached.
    ''' </summary>
    Friend Function FileTaskRequestComplete(Request As FileTaskRequest) As MELRADEXException
        Dim RoutineId As Integer
        Dim RequestToReturn As RequestToReturn
        Dim ex As MELRADEXException = Nothing
        Try
            cMELRADEX.LogTaskId = Request.JobDisplayId
            RoutineId = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".FileTaskRequestComplete", -2)

            RequestToReturn = New RequestToReturn()
            RequestToReturn.Request = Request

            QueueRequestForReturn(RequestToReturn)

        Catch ex2 As Exception
            MELRADEX_AssertErrAttach(ex2, "", "")
            ex = cMELRADEX.MELRADEXErr_LastException
        Finally
            cMELRADEX.MELRADEX_RoutinePop(RoutineId)
        End Try
        Return ex
    End Function

    ''' <summary>
    ''' Prepares a request and sends it over the connection that reaches its target server. Request
    ''' is replaced by the request that comes back. Returns True unless a connection failure or
    ''' another exception came up, in which case MELRADEXEx is also stored in Request.ex.
    ''' </summary>
    Friend Function SendRequestToRemotes(ByRef Request As FileTaskRequest, ByRef MELRADEXEx As MELRADEXException, ParentSourceId As Guid, ParentSourceAgent As ComServiceItem, Optional ForwardingRequest As Boolean = False) As Boolean
        Dim AllowAsync As Boolean
        Dim RoutineId As Integer
        Dim Progress As Boolean
        Dim ResponseExpected As Boolean
        Dim DestinationCom As ComServiceItem
        Dim ServerName As String

        MELRADEXEx = Nothing

        Try

            ' Both a job id and a display id are needed for a per-job log file; otherwise the
            ' request logs under the service task id.
            If Request.JobId <> Guid.Empty AndAlso Len(Request.JobDisplayId) > 0 Then
                cMELRADEX.LogTaskId = Request.JobDisplayId
                cMELRADEX.cMELRADEXLog.StartFileNameWithDate = False
                cMELRADEX.cMELRADEXLog.LogFileNamePrefix = (Request.JobDisplayId & " FileIO")
            Else
                cMELRADEX.LogTaskId = ServiceLogTaskId
                cMELRADEX.cMELRADEXLog.StartFileNameWithDate = False
                cMELRADEX.cMELRADEXLog.LogFileNamePrefix = ServiceLogTaskId
            End If

            RoutineId = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".SendRequestToRemotes", -2)

            'The exception needs to ride along on the next host.
            If Not Request.ex Is Nothing Then
                ' The live exception is replaced by a data snapshot and cleared, so only the
                ' snapshot travels with the request.
                Request.exData = New MELRADEXExceptionData(Request.ex)
                Request.ex = Nothing
            End If

            If Not Request.ActionPaths Is Nothing Then
                For Each ActionPath As ActionPath In Request.ActionPaths.Where(Function(ap) Not (ap Is Nothing))
                    If Not ActionPath.ResultEx Is Nothing Then
                        ActionPath.ResultExData = New MELRADEXExceptionData(ActionPath.ResultEx)
                        ActionPath.ResultEx = Nothing
                    End If
                    ' When several action paths match the request's server, the last one wins
                    ' because the loop does not stop at the first.
                    If Request.ComServerNameUpper = ActionPath.ComServerNameUpper Then
                        Request.AgentReg1 = ActionPath.AgentReg1
                        Request.AgentReg2 = ActionPath.AgentReg2
                    End If
                Next
            End If

            ' ReturnRequestThread sets this flag on responses, so clearing it here keeps an
            ' outgoing request from looking like an answer.
            Request.Flags = Request.Flags And Not FileTaskRequest.RequestFlags.ExplicitActionType
            ' This is computed before any routing rewrite, and IsResponseRequired looks through
            ' RouteRequest to the forwarded action in any case.
            ResponseExpected = IsResponseRequired(Request)

            If cMELRADEX.cMELRADEXLog.LogIsActive() Then
                Call cMELRADEX.cMELRADEXLog.InsertMsg($"Preparing RequestId={Request.RequestId}, FileAction={Request.FileAction}, ResponseExpected={ResponseExpected}", True, True)
            End If

            DestinationCom = Nothing
            ServerName = ""
            ' A missing connection throws a ServiceConnectionFailure, which the MELRADEXException
            ' handler below turns into MELRADEXEx and a False result.
            If Not IsServiceConnected(Request, ParentSourceId, ParentSourceAgent, DestinationCom, ForwardingRequest, ServerName) Then
                Throw New MELRADEXException(cMELRADEX, Nothing, 0, $"{m_ServiceSet.LocalServiceItem.DisplayName(False)} does not have a connection to '{Request.ComServerName}'. ", _
                                       EventSeverity.ErrorWithTermination, EventCategory.ServiceConnectionFailure, "")
            End If

            ' ServerName is the final target reported by IsServiceConnected. When it differs from
            ' the connection found, the request must be relayed through that connection.
            If DestinationCom.ComServerNameUpper = ServerName Then
                If cMELRADEX.cMELRADEXLog.LogIsActive() Then
                    Call cMELRADEX.cMELRADEXLog.InsertMsg($"Sending message to '{DestinationCom.ComServerName}', ResponseExpected={ResponseExpected}, SourceId={Request.SourceId}", True, True)
                End If
            Else
                If cMELRADEX.cMELRADEXLog.LogIsActive() Then
                    Call cMELRADEX.cMELRADEXLog.InsertMsg($"Sending message to '{ServerName}' via '{DestinationCom.ComServerName}', ResponseExpected={ResponseExpected}, SourceId={Request.SourceId}", True, True)
                End If
                ' The guard keeps an already relayed request from overwriting its saved action
                ' with RouteRequest, which would lose the real action.
                If Request.FileAction <> FileTaskRequest.ActionRequests.RouteRequest Then
                    Request.ForwardedFileAction = Request.FileAction
                    Request.FileAction = FileTaskRequest.ActionRequests.RouteRequest
                End If
            End If


            Call cMELRADEXThrottle.SaveJobInfo(Guid.Empty, "", 0, m_ServiceSet.SystemLimitPercentOfNet)
            ' Async sending starts allowed, the job's own setting can turn it off, and a system
            ' limit below 100 percent always turns it off. For example, a limit of 0.5 gives
            ' False, while 1.0 leaves the job's value.
            AllowAsync = True
            SyncLock m_JobStates
                Dim jsi As JobStateItem = Nothing
                If m_JobStates.TryGetValue(Request.JobId, jsi) Then
                    jsi.LastJobReference = Date.UtcNow
                    AllowAsync = jsi.AllowAsync
                    If Not AllowAsync AndAlso cMELRADEX.cMELRADEXLog.LogIsActive() Then
                        cMELRADEX.cMELRADEXLog.InsertMsg($"AllowAsync={AllowAsync} due to PeakBandwidth={jsi.PeakBandwidth}, MaxNetLoad={jsi.MaxNetLoad}", True, True)
                    End If
                End If
                If m_ServiceSet.SystemLimitPercentOfNet < 1.0 Then
                    AllowAsync = False
                    If cMELRADEX.cMELRADEXLog.LogIsActive() Then
                        cMELRADEX.cMELRADEXLog.InsertMsg($"AllowAsync={AllowAsync} due to SystemLimitPercentOfNet={m_ServiceSet.SystemLimitPercentOfNet}", True, True)
                    End If
                End If
            End SyncLock

            Request = DestinationCom.FileIOFileTaskRequest(Request, ResponseExpected, AllowAsync, Integer.MaxValue)
            ' Only a connection failure in the returned request counts as a failure here. Any
            ' other exception is left on the request and the result stays True.
            If Not Request.ex Is Nothing Then
                If Request.ex.EventCategory = EventCategory.ServiceConnectionFailure Then
                    MELRADEXEx = Request.ex
                End If
            End If
        Catch ex As MELRADEXException
            MELRADEXEx = ex
        Catch ex As Exception
            ' Any exception that is not a MELRADEXException is reported as a dropped connection to
            ' the target server.
            MELRADEXEx = CreateDroppedConnectionException(ex, Request.ComServerName, Request.ComServiceAccessName, 0, Request.SourceId <> Guid.Empty, Nothing, "")
        Finally
            'When there is no connection to the remote server, there is no exception mapped in the request.
            Progress = (MELRADEXEx Is Nothing)
            ' The error is logged whether or not logging is active, and it is put on the request
            ' so the caller sees it there as well as in MELRADEXEx.
            If Not MELRADEXEx Is Nothing Then
                Request.ex = MELRADEXEx
                Call cMELRADEX.cMELRADEXLog.InsertMsg(MELRADEXEx.ToString, True, True)
            End If
            cMELRADEX.MELRADEX_RoutinePop(RoutineId)
        End Try

        Return Progress
    End Function

    ''' <summary>
    ''' A response is expected by default. A routed request is judged by its forwarded action. A
    ''' file-presence check expects a reply only when its buffer has the FileComparison bit set, and
    ''' the listed SQLD actions never expect one. For example, RouteRequest forwarding SQLDRestore
    ''' gives False.
    ''' </summary>
    Friend Function IsResponseRequired(Request As FileTaskRequest) As Boolean
        Dim Response As Boolean = True
        Dim FileAction = Request.FileAction
        If FileAction = FileTaskRequest.ActionRequests.RouteRequest Then
            FileAction = Request.ForwardedFileAction
        End If
        Select Case FileAction
            Case FileTaskRequest.ActionRequests.IsFileAlreadyOnFile
                Response = (CBool(Request.Buffer.BlockType And MELRADEXFileIOShared.BufferBlock.BufferType.FileComparison))

            Case FileTaskRequest.ActionRequests.SQLDBackup _
                , FileTaskRequest.ActionRequests.SQLDBackupGetMedia _
                , FileTaskRequest.ActionRequests.SQLDBackupIsFinished _
                , FileTaskRequest.ActionRequests.SQLDBackupVerifyHeader _
                , FileTaskRequest.ActionRequests.SQLDDropDatabase _
                , FileTaskRequest.ActionRequests.SQLDGetDriveInfo _
                , FileTaskRequest.ActionRequests.SQLDTransactionLogBackup _
                , FileTaskRequest.ActionRequests.SQLDRestore
                Response = False

        End Select
        Return Response
    End Function


    Public Sub ShutdownService() Implements IUdpFileIOService.ShutdownService

        'Application termination will finish the job..
    End Sub

    ''' <summary>
    ''' Long-running loop that delivers queued responses. It waits for the signal, takes one request
    ''' from the pool, turns exceptions into data snapshots, undoes or applies routing, and hands
    ''' the request to its agent. Failures on a single item are reported and the loop goes on.
    ''' Failures in setup end the thread and release it.
    ''' </summary>
    Private Sub ReturnRequestThread()
        Dim RequestToReturn As RequestToReturn = Nothing
        Dim RoutineId As Integer
        Try
            Dim Request As FileTaskRequest
            Dim ServiceItem As ComServiceItem


            cMELRADEX.LogTaskId = ServiceLogTaskId
            RoutineId = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".ReturnRequestThread", -2)

            If Len(Thread.CurrentThread.Name) = 0 Then
                Thread.CurrentThread.Name = "FileIOReturnRequest"
            End If

            ' Performance-counter setup runs on its own long-running task and is not awaited, so
            ' responses can be returned before it finishes.
            Task.Factory.StartNew(Sub()
                                      cMELRADEX.LogTaskId = ServiceLogTaskId
                                      MELRADEXThrottle.cMELRADEXThrottle.InitializePerformanceCounters()
                                  End Sub, TaskCreationOptions.LongRunning)


            While True
                Try
                    m_RequestsAvailableForReturn.WaitOne()
                    ' The terminate flag is only checked after a wake-up, so the thread notices
                    ' shutdown only once the event is signaled.
                    If cMELRADEX.MELRADEX_TerminateProgram Then Exit While

                    SyncLock m_RequestsToReturnPool
                        RequestToReturn = m_RequestsToReturnPool.Dequeue()
                        If RequestToReturn Is Nothing Then
                            ' An empty pool resets the event under the pool lock. The next wait
                            ' then blocks until QueueRequestForReturn signals again.
                            m_RequestsAvailableForReturn.Reset()
                            Continue While
                        End If
                    End SyncLock

                    Request = RequestToReturn.Request

                    cMELRADEX.LogTaskId = Request.JobDisplayId
                    If cMELRADEX.cMELRADEXLog.LogIsActive() Then
                        cMELRADEX.cMELRADEXLog.InsertMsg($"m_RequestsAvailableForReturn dequeued RequestId={Request.RequestId}, WhenToProcess={Request.WhenToProcess}, RequestOrder={Request.RequestOrder:n0}, m_RequestsToReturnPool.Count={m_RequestsToReturnPool.Count():n0}", True, True)
                    End If

                    'The exception needs to ride along on the next host.
                    If Not Request.ex Is Nothing Then
                        Request.exData = New MELRADEXExceptionData(Request.ex)
                        Request.ex = Nothing
                    End If

                    If Not Request.ActionPaths Is Nothing Then
                        For Each ActionPath As ActionPath In Request.ActionPaths.Where(Function(ap) Not (ap Is Nothing))
                            If Not ActionPath.ResultEx Is Nothing Then
                                ActionPath.ResultExData = New MELRADEXExceptionData(ActionPath.ResultEx)
                                ActionPath.ResultEx = Nothing
                            End If
                        Next
                    End If

                    ' A response to a relayed request gets its real action back. For example,
                    ' RouteRequest with a forwarded action of X becomes X, the forwarded action is
                    ' cleared, and ReverseActionOverride marks the reversal.
                    If Request.FileAction = FileTaskRequest.ActionRequests.RouteRequest Then
                        Request.FileAction = Request.ForwardedFileAction
                        Request.ForwardedFileAction = Nothing
                        Request.Flags = Request.Flags Or FileTaskRequest.RequestFlags.ReverseActionOverride
                    End If

                    ' Every response sent back carries ExplicitActionType. SendRequestToRemotes
                    ' clears this flag on requests going out.
                    Request.Flags = Request.Flags Or FileTaskRequest.RequestFlags.ExplicitActionType

                    ServiceItem = DirectCast(Request.ServiceItem, ComServiceItem)

                    If Not Request.FileAction = FileTaskRequest.ActionRequests.RouteRequest Then
                        ' When the agent that takes the response is not the origin server
                        ' (compared in upper case), the response is wrapped as a route request
                        ' again so it can be relayed on.
                        If Not ServiceItem.ComServerNameUpper = Request.OriginComServerName.ToUpperInvariant Then
                            'Set the fileaction based on the source - destination.
                            Request.ForwardedFileAction = Request.FileAction
                            Request.FileAction = FileTaskRequest.ActionRequests.RouteRequest
                        End If
                    End If

                    ' Buffers are released after the response has been handed to the agent, or
                    ' after the hand-off has failed.
                    Try
                        ' Buffers are released even when the hand-off throws. The exception then
                        ' reaches the per-item handler below, and the loop keeps going.
                        ServiceItem.FileIOResponse(RequestToReturn.Request)
                    Finally
                        ServiceSet.ReleaseBuffers(RequestToReturn.Request)
                    End Try

                    ' The reference is cleared so the finished request is not held until the next
                    ' wake-up.
                    Request = Nothing

                Catch ex2 As Exception
                    MELRADEX_AssertNotify(ex2, "", "")
                End Try
            End While

        Catch ex As Exception
            cMELRADEX.LogTaskId = ServiceLogTaskId
            MELRADEX_AssertNotify(ex, "", "")
        Finally
            cMELRADEX.LogTaskId = ServiceLogTaskId
            cMELRADEX.MELRADEX_RoutinePop(RoutineId)
            cMELRADEX.ThreadRelease()
        End Try
    End Sub

#End Region

End Class
