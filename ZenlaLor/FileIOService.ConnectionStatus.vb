#Region "Imports directives"
Imports System.ServiceModel
Imports System.ServiceModel.Channels
Imports System.IO

Imports DorleTra.MELRADEXCommon
Imports DorleTra.MELRADEXCommon.Service
Imports MELRADEXFileIOShared
Imports System.Threading
Imports PelneVex.MELRADEXEnums
Imports PelneVex.MFTEnums
Imports DorleTra
Imports MELRADEXFileIOShared.FileTaskRequest
Imports System.ServiceModel.Description
Imports MELRADEXFileIOShared.FileActionStatus
Imports RalveTec
Imports System.Data.SqlClient
Imports System.Runtime
Imports MELRADEXComServiceSetLib
Imports MELRADEXThrottleLib

#End Region

'NOTE: If you change the class name "FileIOService" here, you must also update the reference to "FileIOService" in App.config.
Partial Public Class FileIOService
    Inherits AltaNix.MELRADEXServiceBase
    Implements MELRADEXFileIOShared.IFileIOService
    Implements MELRADEXFileIOShared.IUdpFileIOService

    'This object is responsible for keep track of the state of jobs and provides lookup for various information.

    'This object is responsible for keeping track of files that delay copy progress reporting
    Dim m_DelayedCopyProgress As Dictionary(Of String, List(Of FileActionStatus))

    'This object is used to signale the wakeup thread that it should check the next 

    'Stores references to all of the active copy block tasks. 


    'This indicates force to use wrap trace.

    Friend Function GarbageCollect() As Boolean
        ' Static locals persist for this instance between calls. The first call collects as soon
        ' as use exceeds 50 MB.
        Static ComputeNextGCTime As DateTime = DateTime.UtcNow
        Static NextMaxMemoryNeeded As Long = 50 * 1024 * 1024
        Static GarbageCollectLock As New MELRADEXMutexTraced("LockGarbageCollect")
        Dim GcRequired As Boolean

        ' Callers are serialised so the threshold and the next check time are not updated by two
        ' threads at once.
        Using New MELRADEXMutexWait(GarbageCollectLock)
            GcRequired = False

            'Check time to see if we want to collect
            If DateTime.UtcNow > ComputeNextGCTime Then
                'Collect all generations of memory. We use lower GC so we can turn on optimized which is faster.
                Dim testbuffer As Byte()
                testbuffer = DorleTra.BufferManager.GetBuffer(16, False)
                DorleTra.BufferManager.ReleaseBuffer(testbuffer)

                Dim TotalMemory As Long
                TotalMemory = GC.GetTotalMemory(False)

                If TotalMemory > NextMaxMemoryNeeded Then
                    ' CompactOnce applies to the next full blocking collection and then reverts,
                    ' so the large object heap is compacted once each time the threshold is
                    ' crossed.
                    System.Runtime.GCSettings.LargeObjectHeapCompactionMode = GCLargeObjectHeapCompactionMode.CompactOnce
                    GC.Collect(GC.MaxGeneration, GCCollectionMode.Optimized, False)
                    GcRequired = True

                    'After collection, we set the next max memory needed to be 50 MB more than currently in use.
                    Dim TotalMemoryAfterGC As Long
                    ' Passing True waits for a collection before measuring, so the new threshold
                    ' is based on memory that actually survived.
                    TotalMemoryAfterGC = GC.GetTotalMemory(True)
                    ' The next threshold is 50 MB above what survived this collection. For
                    ' example, 120 MB left after the collection means the next one runs only once
                    ' use passes 170 MB.
                    NextMaxMemoryNeeded = TotalMemoryAfterGC + 50 * 1024 * 1024

                    If cMELRADEX.cMELRADEXLog.LogIsActive Then
                        ' The figure is after minus before, so memory freed is logged as a
                        ' negative count.
                        cMELRADEX.cMELRADEXLog.InsertMsg($"---- Garbage collected {(TotalMemoryAfterGC - TotalMemory) \ 1024:n0}K, Total Managed Memory= {TotalMemoryAfterGC \ 1024:n0}K, WorkingSet={Environment.WorkingSet \ 1024:n0}K")
                    End If

                    ' This is checked only when a collection ran above, and tracing starts only if
                    ' the log is not already open.
                    If TotalMemoryAfterGC >= 4000000000 Then
                        If Not cMELRADEX.cMELRADEXLog.LogIsOpen Then
                            cMELRADEX.cMELRADEXLog.LogStart(True, True, 0)
                            cMELRADEX.cMELRADEXLog.MemoryStatsStart()
                            cMELRADEX.cMELRADEXLog.DetailLevel = cMELRADEX.cMELRADEXLog.DetailLevel Or LogDetailLevels.ldTraceReqRsp
                            cMELRADEX.MELRADEX_LogEvent($"Excessive memory usage detected by the SureSync agent. {cMELRADEX.MELRADEX_FormatByteCount(TotalMemoryAfterGC)} in use. " &
                                           $"A full trace log has been started. ", EventLogEntryType.Error)

                            'Open Trace runnning wrapping trace indefinately.
                            m_ServiceUsingWrapTrace = False
                            m_ServiceTraceFlags = m_ServiceTraceFlags Or LogDetailLevels.ldTraceFunctionCalls Or LogDetailLevels.ldTraceReqRsp
                            Dim TraceReq As New RequestTrace
                            TraceReq.JobDisplayId = ""
                            TraceReq.JobId = Guid.Empty
                            TraceReq.LogDetailLevel = LogDetailLevels.ldTraceReqRsp Or LogDetailLevels.ldConnStatus Or LogDetailLevels.ldTraceMemoryStats
                            TraceReq.RequestType = RequestTrace.RequestTypes.Enable

                            m_ServiceSet.LocalServiceItem.JrnlTraceRequest(TraceReq)

                            ' The same request object is reused, so the journal request above must
                            ' be sent before the level is narrowed. The journal gets ReqRsp,
                            ' ConnStatus and MemoryStats, while the status request gets only
                            ' ReqRsp.
                            TraceReq.LogDetailLevel = LogDetailLevels.ldTraceReqRsp

                            m_ServiceSet.LocalServiceItem.StatusTraceRequest(TraceReq)

                        End If
                    End If

                End If
                ' The timer is reset whether or not a collection ran, so memory is checked at most
                ' once every 30 seconds.
                ComputeNextGCTime = DateTime.UtcNow.AddSeconds(30)
            End If
        End Using
        Return GcRequired
    End Function

    Public Function SendConnectionStatusWithReply(ConnectionStatus As MELRADEXFileIOShared.ConnectionStatus) As MELRADEXFileIOShared.ConnectionStatus Implements MELRADEXFileIOShared.IFileIOService.SendConnectionStatusWithReply
        Dim ReturnResponse As MELRADEXFileIOShared.ConnectionStatus = Nothing

        SendConnectionStatus(ConnectionStatus, IsOneWay:=False)
        ' Callers of the reply form always receive Nothing, because the status is only logged.
        Return ReturnResponse
    End Function

    Public Sub SendConnectionStatus(ConnectionStatus As MELRADEXFileIOShared.ConnectionStatus) Implements MELRADEXFileIOShared.IFileIOService.SendConnectionStatus
        SendConnectionStatus(ConnectionStatus, IsOneWay:=True)
    End Sub

    Private Sub SendConnectionStatus(ConnectionStatus As MELRADEXFileIOShared.ConnectionStatus, ByVal IsOneWay As Boolean)
        Dim iRtn As Integer

        Try
            ' The task id is set first so that the routine trace and message go to the service
            ' log.
            cMELRADEX.LogTaskId = ServiceLogTaskId

            iRtn = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".SendConnectionStatus")
            Dim SourceMachine As String = ""
            Dim SessionId As String = ""

            Dim id As Guid
            ExtractHeaderValues(id, SessionId, SourceMachine)

            'Trace this routine 
            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("SourceMachine={0}, SourceId={1}, SessionId={2}", SourceMachine, id, SessionId) & Environment.NewLine & ConnectionStatus.ToString())
            End If

        Catch ex As Exception
            ' Errors are reported here and not returned to the WCF caller.
            MELRADEX_AssertNotify(ex)
        Finally
            cMELRADEX.MELRADEX_RoutinePop(iRtn)
        End Try
    End Sub

    Private Sub m_ServiceSet_PingCopyBlockTask(ServiceItem As ComServiceItem, TaskId As Guid) Handles m_ServiceSet.PingCopyBlockTask
        Try
            Dim TestCopyBlockTask As CopyBlockTask

            ' An empty task id is ignored without logging.
            If TaskId = Guid.Empty Then Exit Sub

            SyncLock m_CopyBlockTasksForRemotes
                TestCopyBlockTask = Nothing
                If m_CopyBlockTasksForRemotes.TryGetValue(TaskId, TestCopyBlockTask) Then
                    cMELRADEX.LogTaskId() = TestCopyBlockTask.JobState.JobDisplayId
                    ' The task and its job get the same timestamp, so neither looks idle to code
                    ' that checks these times.
                    TestCopyBlockTask.LastActivityTime = DateTime.UtcNow
                    TestCopyBlockTask.JobState.LastJobReference = TestCopyBlockTask.LastActivityTime

                    If cMELRADEX.cMELRADEXLog.LogIsActive Then
                        cMELRADEX.cMELRADEXLog.InsertMsg($"m_ServiceSet_PingCopyBlockTask TaskId={TaskId.ToString()}, ComService={ServiceItem.DisplayName}")
                    End If
                Else
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then
                        cMELRADEX.cMELRADEXLog.InsertMsg($"m_ServiceSet_PingCopyBlockTask failed to find TaskId={TaskId.ToString()}, ComService={ServiceItem.DisplayName}")
                    End If
                End If
            End SyncLock
        Catch ex As Exception
            MELRADEX_AssertNotify(ex)
        End Try
    End Sub

    Private Function IsServiceConnected(Request As MELRADEXFileIOShared.FileTaskRequest, ParentSourceId As Guid,
                                        ParentSourceAgent As MELRADEXComServiceSetLib.ComServiceItem,
                                        ByRef ServiceForSending As ComServiceItem, ForwardingRequest As Boolean,
                                        ByRef DestServerName As String) As Boolean
        Dim ServiceName As String = Request.ComServiceAccessName
        Dim IsConnected As Boolean

        'When sendback to origin is invloved, the request may have been forwarded to a new destination.
        DestServerName = Request.ComServerNameUpper
        ' With the callback flag set, the origin's service and server are used, and the caller's
        ' DestServerName is overwritten with the origin name in upper case.
        If (Request.Flags And FileTaskRequest.ActionFlags.ForceFileCopyBlockServiceCallback) <> 0 Then
            ServiceName = Request.OriginServiceAccessName
            DestServerName = Request.OriginComServerName.ToUpperInvariant()
        End If

        ServiceForSending = CType(Request.ServiceItem, ComServiceItem)

        If ServiceForSending IsNot Nothing Then
            'If IsConnected -- if the job access is directly, use it -- also ignore the copy block prefer callback flag.
            If Request.SourceId = Guid.Empty AndAlso ServiceForSending.FileIOConnected Then
                IsConnected = True
                If cMELRADEX.cMELRADEXLog.LogIsActive Then
                    cMELRADEX.cMELRADEXLog.InsertMsg($"Direct connection to {ServiceForSending.ComServerName}, SourceId={Request.SourceId}, IsServiceConnected={IsConnected}")
                End If
                Return IsConnected
            End If
            'Else if connected via a callback from the requesting server
            IsConnected = ServiceForSending.FileIOAnyCallbackConnections(Request.SourceId)

            'If the source is allowed to create its own connections, we don't need to use it as a parent ever itself.
            If Not IsConnected AndAlso ServiceForSending.ClientCreatesConnection Then Return IsConnected

            If IsConnected Then
                If cMELRADEX.cMELRADEXLog.LogIsActive Then
                    cMELRADEX.cMELRADEXLog.InsertMsg($"Callback connection to {ServiceForSending.ComServerName}, SourceId={Request.SourceId}, IsServiceConnected={IsConnected}")
                End If
                Return IsConnected
            End If

            ServiceForSending = Nothing
        End If

        ' SourceId is cleared so that later checks treat the request as direct, unless the parent
        ' route below sets it again.
        Request.SourceId = Guid.Empty

        'Use the callback connection from the same server. This occurs when the wrong name is used to access the job.
        'Or when Source callback is disabled and file copies callback from destination.
        ServiceForSending = m_ServiceSet.FindServiceByComputerName(DestServerName)
        'Don't allow use of callback service to allow for load balancing. The ServiceForSending.ClientCreatesConnection issue the 
        '  request and then this connection is used only after its validated the connection exists.

        IsConnected = ServiceForSending IsNot Nothing AndAlso ServiceForSending.FileIOAnyConnectionFullyOpen
        If IsConnected Then
            cMELRADEX.cMELRADEXLog.InsertMsg($"Direct connection available to {ServiceForSending.DisplayName}")
            Return IsConnected
        End If

        'It's possible the JobState may null if the job was just dropped as the application processes its final callbacks to receive them.
        ' Callbacks happen after the job is dropped, but while the job queues in the service may still be processing the last callbacks.
        Dim JobId As Guid = Request.JobId
        Dim JobState As JobStateItem = Nothing
        SyncLock m_JobStates
            If Not m_JobStates.TryGetValue(JobId, JobState) Then
                ' The job state serves only as an existence check. A missing job aborts routing
                ' with an exception rather than returning False.
                Throw New MELRADEXException(cMELRADEX, Nothing, 0, $"JobState not found for JobId={JobId}.")
            End If
        End SyncLock

        ' A direct connection is made when there is nothing to forward through, or when forwarding
        ' would loop back through this agent.
        If ForwardingRequest OrElse ParentSourceAgent Is Nothing OrElse ParentSourceAgent Is m_ServiceSet.LocalServiceItem OrElse ServiceForSending Is m_ServiceSet.LocalServiceItem Then

            ServiceForSending = m_ServiceSet.FindOrCreateServiceItem(DestServerName, ServiceName, ComServiceItem.IsSecondaryDriveConnection)
            ServiceForSending.AttemptDirectConnect = True

            'Do not create connections when processing connect requests because we are tell to make connections 
            '  in response to problems creating connections that the requesting server is having.
            If Not ServiceForSending.FileIOConnected Then ServiceForSending.FileIOConnectToService(Guid.Empty, Request.ex, Request.JobId, Request.JobDisplayId)
        Else
            'else -- direct connects not avaiable so must forward 
            ServiceForSending = ParentSourceAgent
            ' The parent's SourceId is used so that the callback connections checked below are the
            ' parent's.
            Request.SourceId = ParentSourceId

            'Direct connect failed. If the source is 2nd best choice for sending to the destination, switch to forwarding.
            If Not DestServerName.Equals(ServiceForSending.ComServerNameUpper, StringComparison.InvariantCultureIgnoreCase) _
                    AndAlso Request.FileAction <> FileTaskRequest.ActionRequests.FileForwardingRequest Then
                Request.ForwardedFileAction = Request.FileAction
                Request.FileAction = FileTaskRequest.ActionRequests.FileForwardingRequest
                cMELRADEX.cMELRADEXLog.InsertMsg($"Changing request to forward via Computer={ServiceForSending.ComServerName}")
            Else
                cMELRADEX.cMELRADEXLog.InsertMsg($"Using callback to job for destination: {DestServerName}")

            End If
        End If

        'Don't create connections unless the source approves doing so.
        If Request.SourceId = Guid.Empty AndAlso Not ServiceForSending.ClientCreatesConnection Then
            IsConnected = ServiceForSending.FileIOConnected
        Else
            IsConnected = ServiceForSending.FileIOAnyCallbackConnections(Request.SourceId)
        End If

        If cMELRADEX.cMELRADEXLog.LogIsActive Then
            cMELRADEX.cMELRADEXLog.InsertMsg($"Using connection to {ServiceForSending.ComServerName}, SourceId={Request.SourceId}, IsServiceConnected={IsConnected}")
        End If

        Return IsConnected
    End Function

    Private Function CreateDroppedConnectionException(ex As Exception, ServerName As String, AccessName As String, Optional TimeoutSeconds As Integer = 0, Optional ViaCallback As Boolean = True,
                                                      Optional ForwardedThru As ComServiceItem = Nothing, Optional SuffixMsg As String = "") As MELRADEXException
        Dim ReasonString As String = ""
        Dim DroppedMayBeTransient As Boolean

        Dim ConnectionName As String = ServerName
        ' Server "HOST" with access name "ALIAS" gives "HOST{ALIAS}". If the names match ignoring
        ' case, the result is just "HOST". AccessName must not be Nothing, or Equals throws.
        If Not AccessName.Equals(ServerName, StringComparison.InvariantCultureIgnoreCase) Then ConnectionName &= "{" & AccessName & "}"

        'If a network name changed, the WCF throws an exception of this type.
        If TypeOf ex Is EndpointNotFoundException OrElse TypeOf ex Is ServiceModel.CommunicationObjectFaultedException Then
            ReasonString = MELRADEX_Msg(5777)
            DroppedMayBeTransient = True

        ElseIf TypeOf ex Is ServiceModel.CommunicationObjectAbortedException Then
            ReasonString = MELRADEX_Msg(5793)
            DroppedMayBeTransient = True

        ElseIf TypeOf ex Is TimeoutException OrElse TimeoutSeconds > 0 Then
            'Occurs when a connection isn't reestablished after a reasonable period of time (i.e. a timer expired).
            DroppedMayBeTransient = True
            ' Timeouts of 120 seconds or more are shown in whole minutes, so 150 becomes 2. A
            ' value of 0 is reached only for a TimeoutException.
            If TimeoutSeconds >= 120 Then
                ReasonString = String.Format(MELRADEX_Msg(5778), TimeoutSeconds \ 60)
            ElseIf TimeoutSeconds = 0 Then
                ReasonString = MELRADEX_Msg(5779)
            Else
                ReasonString = String.Format(MELRADEX_Msg(5780), TimeoutSeconds)
            End If
        End If

        ' SuffixMsg is appended with no separator, so it should carry its own spacing.
        ReasonString &= SuffixMsg

        ' ViaCallback defaults to True, so callers on a direct connection must pass False.
        If ViaCallback Then ReasonString &= "Connection was via a callback. "
        If ForwardedThru IsNot Nothing Then ReasonString &= $"Messages are forwarded through '{ForwardedThru.DisplayName}'. "

        If cMELRADEX.cMELRADEXLog.LogIsActive Then
            ' This exception is built only when logging is active, and it is neither returned nor
            ' thrown.
            Dim LogEx As New MELRADEXException(cMELRADEX, EventSeverity.Error, EventCategory.Connectivity, $"{String.Format(MELRADEX_Msg(5794), ServiceSet.LocalServiceItem.DisplayName, ConnectionName)}{ReasonString}", 0, "", True, ex)
        End If

        Dim returnException As MELRADEXException
        If TypeOf ex Is MELRADEXException Then
            returnException = CType(ex, MELRADEXException)
            ' The Contains check stops the same reason being added again when an existing
            ' exception passes through here more than once.
            If Len(ReasonString) > 0 AndAlso Not returnException.Message.Contains(ReasonString) Then
                returnException.AddMessage(ReasonString)
            End If
        Else
            'Suppress known exception types we don't need to log.
            If DroppedMayBeTransient Then
                ' Transient drops lose their inner exception, so the returned exception carries
                ' only the reason text.
                ex = Nothing
            End If

            'Otherwise, create a new MELRADEXException adding the reason string.
            returnException = New MELRADEXException(cMELRADEX, False, ex, 0, $"{String.Format(MELRADEX_Msg(5782), ServiceSet.LocalServiceItem.DisplayName, ConnectionName)}{ReasonString}", EventSeverity.Error, EventCategory.Connectivity)
        End If

        Return returnException

    End Function

    Friend Sub DropJobStateFromList(ByVal JobId As Guid, ByVal DisposeJob As Boolean)
        'This object saves the state of the job.
        Dim ToDropJobState As JobStateItem = Nothing

        SyncLock m_JobStates
            If m_JobStates.TryGetValue(JobId, ToDropJobState) Then
                'update job state object to indicate it should no longer be used.
                'obsolete this jobstate so its thread will no longer accept work.
                'be sure to close down file transfer if open
                'disable callbacks for progress status.
                If cMELRADEX.cMELRADEXLog.LogIsActive Then
                    'Set the log task Id to the Displayname so we will log it.
                    Dim SavedTaskId As String = cMELRADEX.LogTaskId
                    cMELRADEX.LogTaskId = ToDropJobState.JobDisplayId
                    cMELRADEX.cMELRADEXLog.InsertMsg($"DropJobStateFromList Dropping JobState for JobId={JobId}")
                    'Set the log task Id back to its original value
                    cMELRADEX.LogTaskId = SavedTaskId

                    ' Logging this again after restoring the task id puts the message in both the
                    ' job's log and the caller's log.
                    cMELRADEX.cMELRADEXLog.InsertMsg($"DropJobStateFromList Dropping JobState for JobId={JobId}")
                End If

                m_JobStates.Remove(JobId)
            End If
        End SyncLock

        ' Threads are released outside the m_JobStates lock.
        If ToDropJobState IsNot Nothing Then ThreadPoolItem.ReleaseJobIdThreads(ToDropJobState)

        SyncLock m_DelayedCopyProgress
            Dim StartsWithJobId As String = JobId.ToString()

            'Get a list of ids
            Dim ProgressList As List(Of String) = (From k As String In m_DelayedCopyProgress.Keys
                                                  Where k.StartsWith(StartsWithJobId)
                                                  Select k).ToList()

            'Drop job info for delayed copy progress.
            For Each k As String In ProgressList
                m_DelayedCopyProgress.Remove(k)
            Next
        End SyncLock

        'This object may be used on a thread.
        'Performing a DoEvents to process events doesn't work here because some DoEvents are initiated by Ivrx.dll
        'and others are executed directly on the tread. Starting a task avoids reentrancy issues.
        If ToDropJobState IsNot Nothing Then
            If DisposeJob Then
                'Dispose structures in the job to avoid memory leaks.
                If cMELRADEX.cMELRADEXLog.LogIsActive Then
                    cMELRADEX.cMELRADEXLog.InsertMsg($"Starting dispose of JobState on worker thread.")
                End If
                'Kick off a task to dispose of the JobState.
                Dim JobStateToDispose As JobStateItem = ToDropJobState
                ' The current task id is captured so that disposal logs under the same task even
                ' though it runs on another thread.
                Dim StartingTaskId As String = cMELRADEX.LogTaskId
                Task.Factory.StartNew(Sub() JobStateToDispose.Dispose(StartingTaskId))
            End If

            'Close out all other tasks in the box just in case they have the wrong taskIds and are not closing.
            Dim Tasks As String() = cMELRADEX.InactiveLogTaskIds(DateTime.UtcNow.AddHours(-8))
            ' The loop below changes LogTaskId, so the caller's value is saved here and restored
            ' afterwards.
            Dim ClearThisTaskWhenComplete As String = cMELRADEX.LogTaskId
            For Each Id As String In Tasks
                'Only close FileIO and Jrnl tasks -- we must not change the primary task id.
                If Id.Contains(" FileIO ") OrElse Id.Contains(" Jrnl ") Then

                    cMELRADEX.LogTaskId = Id
                    cMELRADEX.cMELRADEXLog.InsertMsg($"Closing log due to inactivity. ")
                    cMELRADEX.LogTaskIdClose(Id)

                End If
            Next
            cMELRADEX.LogTaskId = ClearThisTaskWhenComplete


        End If

        'signle the wakeup thread that more work may be available.
        m_ReceviedRequestAvailable.Set()
    End Sub

    Public Sub PingCopyBlockTask(ByVal TaskId As Guid) Implements MELRADEXFileIOShared.IFileIOService.PingCopyBlockTask
        Try
            Dim TestCopyBlockTask As CopyBlockTask
            Dim SourceMachine As String = ""
            Dim SessionId As String = ""
            Dim SourceId As Guid

            ' Header values are read only for the trace message below.
            ExtractHeaderValues(SourceId, SessionId, SourceMachine)

            SyncLock m_CopyBlockTasksForRemotes
                TestCopyBlockTask = Nothing
                If m_CopyBlockTasksForRemotes.TryGetValue(TaskId, TestCopyBlockTask) Then
                    cMELRADEX.LogTaskId() = TestCopyBlockTask.JobState.JobDisplayId
                    TestCopyBlockTask.LastActivityTime = DateTime.UtcNow
                    TestCopyBlockTask.JobState.LastJobReference = TestCopyBlockTask.LastActivityTime

                    If cMELRADEX.cMELRADEXLog.LogIsActive Then
                        cMELRADEX.cMELRADEXLog.InsertMsg($"PingCopyBlockTask SourceMachine={SourceMachine}, SourceId={SourceId}, SessionId={SessionId}, TaskId={TaskId}")
                    End If
                Else
                    ' On a miss the log task is reset to the service log, because no job display
                    ' id is available.
                    cMELRADEX.LogTaskId = ServiceLogTaskId
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then
                        cMELRADEX.cMELRADEXLog.InsertMsg($"PingCopyBlockTask failed to find TaskId={TaskId.ToString()}")
                    End If
                End If
            End SyncLock
        Catch ex As Exception
            cMELRADEX.LogTaskId = ServiceLogTaskId
            MELRADEX_AssertNotify(ex)
        End Try
    End Sub


End Class
