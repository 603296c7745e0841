' Applies trace-control requests to the shared log, cancels running file tasks for a job or a
' single request, and shuts the service down on Dispose. ExecuteRequest handles two kinds of
' request. Job-scoped requests switch the log task id to the job. Service-level requests update
' m_ServiceTraceFlags, and those bits are then ORed into every later job-scoped request.
' CancelJobTasks and CancelRequest find FileTask entries in m_FileTaskPool while holding
' LockFileTaskPool, then start long-running tasks that call CancelJobTask, so both return before
' cancellation finishes. m_JobStates is always locked on itself, while m_FileTaskPool is locked on
' LockFileTaskPool.
#If Not DisableCloud Then
Imports Microsoft.WindowsAzure.Storage
#End If
Imports System.IO
Imports System.Text
Imports System.ServiceModel
Imports System.Threading
Imports MELRADEXCommonSource
Imports DorleTra
Imports MELRADEXFileIOShared
Imports MELRADEXBrowseLib4
Imports PelneVex.MELRADEXEnums
Imports FenraLia
Imports MELRADEXComServiceSetLib
Imports AltaNix
Imports MELRADEXComConfigLib
Imports System.Data.SqlClient
Imports JaldaVia
Imports MELRADEXVssLibInterface
Imports RalveTec

Partial Public Class FileIOService
    Inherits AltaNix.MELRADEXServiceBase
    Implements MELRADEXFileIOShared.IFileIOService
    Implements MELRADEXFileIOShared.IUdpFileIOService
    Implements IDisposable

    ''' <summary>
    ''' Shared by every FileIOService instance; the Dispose of any one instance disposes it and sets
    ''' it to Nothing.
    ''' </summary>
    Private Shared _cVSSFunctions As MELRADEXVss

    Private WithEvents m_ServiceSet As ComServiceSet
    ''' <summary>
    ''' Job state keyed by JobId; every access in this file is inside a SyncLock on the dictionary
    ''' itself.
    ''' </summary>
    Private m_JobStates As Dictionary(Of Guid, JobStateItem)
    Private m_ReceivedRequestThread As Threading.Thread
    ''' <summary>
    ''' Dispose sets this before joining m_ReceivedRequestThread, so that thread is released from
    ''' waiting.
    ''' </summary>
    Private m_ReceviedRequestAvailable As Threading.ManualResetEvent
    ''' <summary>
    ''' Live file tasks, guarded by LockFileTaskPool rather than by the dictionary; Dispose waits
    ''' for its Count to reach zero.
    ''' </summary>
    Private m_FileTaskPool As Dictionary(Of Guid, FileTask)
    Private m_ReturnRequestThread As Threading.Thread
    ''' <summary>
    ''' Dispose sets this before joining m_ReturnRequestThread.
    ''' </summary>
    Private m_RequestsAvailableForReturn As Threading.ManualResetEvent
    ''' <summary>
    ''' Service-wide trace bits set by service-level start requests and cleared by stop; they are
    ''' ORed into the LogDetailLevel of each job-scoped request, so they carry over from job to job.
    ''' </summary>
    Private m_ServiceTraceFlags As LogDetailLevels
    ''' <summary>
    ''' Records whether the most recent service-level start was a wrap trace.
    ''' </summary>
    Private m_ServiceUsingWrapTrace As Boolean
    ''' <summary>
    ''' Set True at the end of every Dispose(Boolean) call, so the cleanup body runs at most once.
    ''' </summary>
    Private disposedValue As Boolean ' To detect redundant calls

    ''' <summary>
    ''' Restored at the start of ExecuteRequest and Dispose so service-level messages go to the
    ''' service log and not to a job's log.
    ''' </summary>
    Friend Shared ServiceLogTaskId As String
    ''' <summary>
    ''' Lock for m_FileTaskPool; the cancel methods and Dispose only enumerate or count the pool
    ''' while holding it.
    ''' </summary>
    Friend Shared LockFileTaskPool As Object

#Region "Public Service Functions"
    ''' <summary>
    ''' Returns Nothing on success or when a request is ignored; otherwise returns an exception
    ''' object built from whatever was thrown inside the Try, so failures are reported through the
    ''' return value instead of being raised.
    ''' </summary>
    Public Function ExecuteRequest(ByVal Request As RequestTrace) As MELRADEXExceptionData Implements IFileIOService.ExecuteRequest
        Dim RoutineId As Integer
        Dim ExData As MELRADEXExceptionData = Nothing
        Dim LocalSourceId As System.Guid
        Const RoutineName As String = ModuleName & ".ExecuteRequest"
        ' Bit that, once a service-level start sets it, stays in m_ServiceTraceFlags until a later
        ' start without it or a stop clears it.
        Const ServiceStickyTraceFlag As LogDetailLevels = CType(8, LogDetailLevels)

        Try
            ' Reset first because the thread may still carry an earlier job's task id; job-scoped
            ' requests overwrite it below.
            cMELRADEX.LogTaskId = ServiceLogTaskId
            RoutineId = cMELRADEX.MELRADEX_RoutinePush(RoutineName, PelneVex.MELRADEXEnums.LogDetailLevels.Service)

            Dim SourceMachine As String = ""
            Dim SessionId As String = ""
            ExtractHeaderValues(LocalSourceId, SessionId, SourceMachine)
            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("SourceMachine={0}, SourceId={1}, SessionId={2}",
                                                     SourceMachine, LocalSourceId, SessionId) & Environment.NewLine &
                                       Request.ToString)
            End If

            With Request
                Dim JobState As JobStateItem = Nothing
                ' Null is turned into "" so the later Len checks and ToUpperInvariant comparison
                ' never see Nothing; a non-empty folder is passed through MELRADEX_BackslashAtEnd
                ' so it compares consistently with LogFolder.
                .TraceFolder = If(.TraceFolder, "")
                If Len(.TraceFolder) > 0 Then
                    .TraceFolder = cMELRADEX.MELRADEX_BackslashAtEnd(.TraceFolder)
                End If

                ' A request is job-scoped only when it has both a non-empty JobId and a display
                ' id; anything else is treated as service-level trace control.
                If .JobId <> Guid.Empty AndAlso Len(.JobDisplayId) > 0 Then
                    SyncLock (m_JobStates)
                        m_JobStates.TryGetValue(.JobId, JobState)
                    End SyncLock
                    ' A stop for a job not in m_JobStates is dropped, and Exit Try skips the
                    ' Select so Nothing is returned; a start for an unknown job still goes ahead,
                    ' logging under .JobDisplayId.
                    If .RequestType = RequestTrace.RequestTypes.LogCollectStop AndAlso JobState Is Nothing Then
                        cMELRADEX.cMELRADEXLog.InsertMsg("Ignoring request because JobId is not active. ")
                        Exit Try
                    End If
                    If JobState IsNot Nothing Then
                        cMELRADEX.LogTaskId = JobState.JobDisplayId
                        JobState.TraceRequestReceived = True
                        JobState.LastJobReference = Date.UtcNow
                    Else
                        cMELRADEX.LogTaskId = .JobDisplayId
                    End If
                    ' Job logs are named from the task id plus " FileIO", with no date at the
                    ' front of the file name.
                    cMELRADEX.cMELRADEXLog.StartFileNameWithDate = False
                    cMELRADEX.cMELRADEXLog.LogFileNamePrefix = cMELRADEX.LogTaskId & " FileIO"
                    ' The service-wide bits are merged in so a job trace inherits any sticky or
                    ' network tracing turned on for the service.
                    .LogDetailLevel = .LogDetailLevel Or m_ServiceTraceFlags
                    If cMELRADEX.IsMFT Then
                        ' If this is Mongoose then trace is hardcoded. Avoid check in the routines for Len(.TraceFolder) > 0.
                        .TraceFolder = ""
                    End If
                Else
                    ' A hub decides "not from the hub service" by whether a WCF operation context
                    ' is present: a call arriving through an operation is dropped, while a call
                    ' made with no current context proceeds.
                    If cMELRADEX.ProductCategory = MELRADEXCommon.ProductCategories.Hub AndAlso ServiceModel.OperationContext.Current IsNot Nothing Then
                        ' Only obey logging requests from the hub service to IFileIOService on our local machine.
                        If cMELRADEX.cMELRADEXLog.LogIsActive Then
                            cMELRADEX.cMELRADEXLog.InsertMsg("Ignoring service trace request that is not from the hub service. ")
                        End If
                        Exit Try
                    End If

                    If .RequestType = RequestTrace.RequestTypes.LogCollectStartFull OrElse .RequestType = RequestTrace.RequestTypes.LogCollectStartWrap Then
                        m_ServiceUsingWrapTrace = .RequestType = RequestTrace.RequestTypes.LogCollectStartWrap
                        ' The And gives a number that VB converts to Boolean, so any nonzero
                        ' result counts as set; each start either sets or clears the sticky bit,
                        ' so the latest start decides it.
                        If .LogDetailLevel And ServiceStickyTraceFlag Then
                            m_ServiceTraceFlags = m_ServiceTraceFlags Or ServiceStickyTraceFlag
                        Else
                            m_ServiceTraceFlags = m_ServiceTraceFlags And (Not ServiceStickyTraceFlag)
                        End If
                        ' SizesSerializedIO also turns on NetworkTraffic. For example, a start
                        ' carrying only SizesSerializedIO leaves both bits in m_ServiceTraceFlags
                        ' and turns SharedHelper.TraceSerializedSizes on, and the next start
                        ' without it clears both bits and turns it off.
                        If .LogDetailLevel And LogDetailLevels.SizesSerializedIO Then
                            m_ServiceTraceFlags = m_ServiceTraceFlags Or LogDetailLevels.NetworkTraffic Or
                                                  LogDetailLevels.SizesSerializedIO
                            SharedHelper.TraceSerializedSizes = True
                        Else
                            m_ServiceTraceFlags = m_ServiceTraceFlags And (Not LogDetailLevels.NetworkTraffic) And (Not LogDetailLevels.SizesSerializedIO)
                            SharedHelper.TraceSerializedSizes = False
                        End If
                        ' Merged back so the Select below applies the updated service bits to the
                        ' log's detail level.
                        .LogDetailLevel = .LogDetailLevel Or m_ServiceTraceFlags
                    ' Stop clears the same three bits a start can set and leaves every other bit
                    ' in m_ServiceTraceFlags unchanged.
                    ElseIf .RequestType = RequestTrace.RequestTypes.LogCollectStop Then
                        ' Turn off all auxillary trace that had been turned on. This is the same
                        ' mechanism that is used by the hub service to the client service and vice versa.
                        m_ServiceTraceFlags = m_ServiceTraceFlags And (Not ServiceStickyTraceFlag) And
                                              (Not LogDetailLevels.NetworkTraffic) And (Not LogDetailLevels.SizesSerializedIO)
                        SharedHelper.TraceSerializedSizes = False
                    End If
                End If

                ' Both job-scoped and service-level requests reach this Select.
                Select Case .RequestType
                    Case RequestTrace.RequestTypes.LogCollectStartFull
                        ' An empty TraceFolder keeps the current folder. When the folder changes
                        ' (compared ignoring case), the open log is stopped first so the old file
                        ' is closed before LogFolder points elsewhere.
                        If Len(.TraceFolder) > 0 Then
                            If Len(cMELRADEX.cMELRADEXLog.LogFolder) > 0 AndAlso
                                cMELRADEX.cMELRADEXLog.LogFolder.ToUpperInvariant <> .TraceFolder.ToUpperInvariant Then
                                cMELRADEX.cMELRADEXLog.LogStop()
                            End If
                            cMELRADEX.cMELRADEXLog.LogFolder = .TraceFolder
                        End If
                        cMELRADEX.cMELRADEXLog.Title = .TraceTitle
                        cMELRADEX.cMELRADEXLog.DetailLevel = CType(.LogDetailLevel, Integer)
                        ' Memory stats start when either the request or the service-wide flags ask
                        ' for them.
                        If (.LogDetailLevel And LogDetailLevels.MemoryStats) <> 0 OrElse
                            (m_ServiceTraceFlags And LogDetailLevels.MemoryStats) <> 0 Then
                            cMELRADEX.cMELRADEXLog.MemoryStatsStart()
                        End If
                        cMELRADEX.cMELRADEXLog.LogStart(True)
                        cMELRADEX.cMELRADEXLog.InsertMsg("Full trace started: " & .ToString)
                    Case RequestTrace.RequestTypes.LogCollectStartWrap
                        cMELRADEX.cMELRADEXLog.Title = .TraceTitle
                        cMELRADEX.cMELRADEXLog.DetailLevel = CType(.LogDetailLevel, Integer)
                        If (.LogDetailLevel And LogDetailLevels.MemoryStats) <> 0 OrElse
                            (m_ServiceTraceFlags And LogDetailLevels.MemoryStats) <> 0 Then
                            cMELRADEX.cMELRADEXLog.MemoryStatsStart()
                        End If
                        ' Unlike a full trace, a wrap trace never applies TraceFolder and starts
                        ' the log with additional arguments.
                        cMELRADEX.cMELRADEXLog.LogStart(True, True, 1000)
                        cMELRADEX.cMELRADEXLog.InsertMsg("Wrap trace started: " & .ToString)
                    Case RequestTrace.RequestTypes.LogCollectStop
                        If Len(.RequestorUserId) > 0 Then
                            cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Trace Stop received from '{0}' on {1}. ", .RequestorUserId, .RequestorMachine))
                        End If
                        ' Stop closes both the log and the memory stats, however the trace was
                        ' started.
                        cMELRADEX.cMELRADEXLog.LogStop()
                        cMELRADEX.cMELRADEXLog.MemoryStatsStop()
                    Case RequestTrace.RequestTypes.LogSplitFile
                        If Len(.RequestorUserId) > 0 Then
                            cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Trace Split received from '{0}' on {1}. ", .RequestorUserId, .RequestorMachine))
                        End If
                        ' The split reopens the log only if it was open. If it was closed, the
                        ' folder, title and level are updated but the log stays closed. The
                        ' requester line is written before the stop and again after the restart,
                        ' so both the old file and the new file record it.
                        Dim RestartLog As Boolean = cMELRADEX.cMELRADEXLog.LogIsOpen()
                        If RestartLog Then
                            cMELRADEX.cMELRADEXLog.LogStop()
                        End If
                        If Len(.TraceFolder) > 0 Then
                            cMELRADEX.cMELRADEXLog.LogFolder = .TraceFolder
                        End If
                        If Len(.TraceTitle) > 0 Then
                            cMELRADEX.cMELRADEXLog.Title = .TraceTitle
                        End If
                        cMELRADEX.cMELRADEXLog.DetailLevel = CType(.LogDetailLevel, Integer)
                        If (.LogDetailLevel And LogDetailLevels.MemoryStats) <> 0 OrElse
                            (m_ServiceTraceFlags And LogDetailLevels.MemoryStats) <> 0 Then
                            cMELRADEX.cMELRADEXLog.MemoryStatsStart()
                        End If
                        If RestartLog Then
                            cMELRADEX.cMELRADEXLog.LogStart(True)
                            If Len(.RequestorUserId) > 0 Then
                                cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Trace Split received from '{0}' on {1}. ", .RequestorUserId, .RequestorMachine))
                            End If
                        End If
                    ' Dump and close share this branch; the only difference is the Boolean passed
                    ' to DumpWrapTrace, which is True for TraceCloseWrap, and the log message
                    ' reads TraceDumpWrap for both.
                    Case RequestTrace.RequestTypes.TraceDumpWrap, RequestTrace.RequestTypes.TraceCloseWrap
                        cMELRADEX.cMELRADEXLog.InsertMsg("TraceDumpWrap received: " & .ToString)
                        If Len(.TraceFolder) > 0 Then cMELRADEX.cMELRADEXLog.LogFolder = .TraceFolder
                        cMELRADEX.cMELRADEXLog.DumpWrapTrace(.RequestType = RequestTrace.RequestTypes.TraceCloseWrap)
                    Case Else
                        ' Unknown types reach the Catch below and come back to the caller as
                        ' ExData.
                        Throw New ApplicationException("Unrecognized Request Type=" & CType(.RequestType, Integer))
                End Select
            End With
        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex)
            ExData = New MELRADEXExceptionData(ex)
            With ExData
                ' The text from MELRADEX_Msg(4911) is put in front of the exception's own message.
                .Message = MELRADEX_Msg(4911) & .Message
            End With
        Finally
            ' Popped in Finally so the routine stack stays balanced after Exit Try or an
            ' exception.
            cMELRADEX.MELRADEX_RoutinePop(RoutineId)
        End Try

        Return ExData
    End Function
#End Region

#Region "Tasking Related"
    ''' <summary>
    ''' Steps run in order: copy-block tasks are stopped through the job state, each pooled task of
    ''' the job gets its own cancel task, a 10-second wait follows if any were started, queued
    ''' requests are aborted in ServiceSet, and file I/O is released when no copy-block request was
    ''' seen. Errors are reported by notification, not thrown.
    ''' </summary>
    Private Sub CancelJobTasks(ByVal JobId As Guid, ByVal SourceId As Guid)
        ' Cancel any RequestType.CopyFileBlock tasks associated with the passed JobId received from the SourceId.
        ' (JobId isn't used by RequestType.CopyFileBlock tasks.) The actual Terminate of the tasks is async. 
        ' So the entire Cancel will not have completed when this returns. The cancel is forced and never query's
        ' the caller. This is an abnormal termination of the tasks involved.
        Dim RoutineId As Integer
        Const RoutineName As String = ModuleName & ".CancelJobTasks"

        Const TraceFlags As LogDetailLevels = LogDetailLevels.Service Or LogDetailLevels.Minutia
        ' The buffered-line limit is raised to ServiceBus.DefaultBufferedLinesMax for this routine
        ' and restored in Finally.
        Dim LogMaxSaved As Integer = cMELRADEX.cMELRADEXLog.BufferedLinesMax
        Try
            cMELRADEX.cMELRADEXLog.BufferedLinesMax = ServiceBus.DefaultBufferedLinesMax
            RoutineId = cMELRADEX.MELRADEX_RoutinePush(RoutineName, TraceFlags)
            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("JobId={0}, SourceId={1}",
                                                      JobId, SourceId))
            End If

            Dim JobState As JobStateItem = Nothing
            SyncLock (m_JobStates)
                m_JobStates.TryGetValue(JobId, JobState)
            End SyncLock
            ' If we have a Job State then cancel the jobs using it.
            Dim SawRequest As Boolean = False
            If JobState IsNot Nothing Then
                ' SawRequest decides below whether FileIOItem.ReleaseFileIOForJob is called.
                SawRequest = TerminateCopyBlockTasksForJob(JobState, SourceId)
            End If

            ' Outstanding Create LockFiles for this job also need to be terminated.
            Dim AbortedTaskIds As New List(Of Guid)
            ' True once at least one cancel task has been started; only then is the 10-second wait
            ' taken.
            Dim PoolLocked As Boolean = False
            While True
                Dim FoundTask As FileTask = Nothing
                SyncLock LockFileTaskPool
                    For Each CurTask In m_FileTaskPool.Values
                        If CurTask.JobState.JobId = JobId Then
                            If Not AbortedTaskIds.Contains(CurTask.TaskId) Then
                                FoundTask = CurTask
                                AbortedTaskIds.Add(CurTask.TaskId)
                                Exit For
                            End If
                        End If
                    Next
                End SyncLock
                If FoundTask Is Nothing Then
                    ' No more terminations?
                    Exit While
                End If
                If cMELRADEX.cMELRADEXLog.LogIsActive Then
                    cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Creating task to cancel TaskId={0}",
                                                          FoundTask.TaskId))
                End If
                PoolLocked = True
                ' Captured so the spawned task logs under the same task id as the caller.
                Dim ParentLogTaskId As String = cMELRADEX.LogTaskId
                ' Started with the lock already released and never awaited, so this loop continues
                ' while the cancel runs.
                Threading.Tasks.Task.Factory.StartNew(Sub()
                                                          ' Assign the log task id for this task
                                                          cMELRADEX.LogTaskId = ParentLogTaskId
                                                          cMELRADEX.MELRADEX_RoutinePush(RoutineName & "_Spawned",
                                                                                TraceFlags)
                                                          FoundTask.CancelJobTask()
                                                          cMELRADEX.LogTaskIdClose()
                                                      End Sub, TaskCreationOptions.LongRunning)
            End While

            ' Now cancel any outstanding requests for this job.
            If PoolLocked Then
                ' Give the aborted tasks time to clean up before going after the queue'd requests in ServiceSet
                cMELRADEX.MELRADEX_Sleep(cMELRADEX.Milliseconds10Seconds)
            End If
            ' Runs even when no job state was found, so queued requests for the JobId are still
            ' aborted.
            ServiceSet.AbortJobRequests(JobId)
            If JobState IsNot Nothing Then
                ' Released here only when copy-block termination reported that it saw no request.
                If Not SawRequest Then
                    FileIOItem.ReleaseFileIOForJob(JobState)
                End If
            End If
            ' Other resources (Sockets for example) that are in use by tasks won't be terminated by this cancel. So Cancel is a best effort thing.
        Catch ex As Exception
            ' Failures are only notified; the caller cannot tell whether the cancel succeeded.
            MELRADEX_AssertNotify(ex)
        Finally
            cMELRADEX.MELRADEX_RoutinePop(RoutineId)
            cMELRADEX.cMELRADEXLog.BufferedLinesMax = LogMaxSaved
        End Try
    End Sub

    ''' <summary>
    ''' Matches only a FileTask whose current request has this RequestId; a request not running in a
    ''' task is not found, and the miss is only logged. The cancel runs on a spawned task, so this
    ''' returns before it completes.
    ''' </summary>
    Private Sub CancelRequest(ByVal RequestId As Guid)
        ' If in FileTask then schedule terminate (return of error result). When that happens the ServiceSet wil call 
        ' the client set which will return the termination to the client.
        Dim RoutineId As Integer
        Const RoutineName As String = ModuleName & ".CancelRequest"

        Const TraceFlags As LogDetailLevels = LogDetailLevels.Service Or LogDetailLevels.Minutia
        Try
            RoutineId = cMELRADEX.MELRADEX_RoutinePush(RoutineName, TraceFlags)
            Dim FileTaskToCancel As FileTask = Nothing
            SyncLock LockFileTaskPool
                For Each CurTask In m_FileTaskPool.Values
                    ' Tasks with no current request are skipped by the null check.
                    If CurTask.CurrentFileTaskRequest IsNot Nothing AndAlso
                       CurTask.CurrentFileTaskRequest.RequestId = RequestId Then
                        FileTaskToCancel = CurTask
                        Exit For
                    End If
                Next
            End SyncLock

            If FileTaskToCancel Is Nothing Then
                If cMELRADEX.cMELRADEXLog.LogIsActive Then
                    cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Failed to find RequestId={0} to cancel.",
                                                          RequestId))
                End If
                Exit Try
            End If

            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Starting cancel of RequestId={0}",
                                                      RequestId))
            End If

            Dim ParentLogTaskId As String = cMELRADEX.LogTaskId
            Threading.Tasks.Task.Factory.StartNew(Sub()
                                                      ' Assign the log task id for this task
                                                      cMELRADEX.LogTaskId = ParentLogTaskId
                                                      ' The spawned routine here uses
                                                      ' LogDetailLevels.Full, unlike the Service and
                                                      ' Minutia flags used in CancelJobTasks.
                                                      cMELRADEX.MELRADEX_RoutinePush(RoutineName & "_Spawned", LogDetailLevels.Full)
                                                      FileTaskToCancel.CancelJobTask()
                                                      cMELRADEX.LogTaskIdClose()
                                                  End Sub, TaskCreationOptions.LongRunning)
        Catch ex As Exception
            MELRADEX_AssertNotify(ex)
        Finally
            cMELRADEX.MELRADEX_RoutinePop(RoutineId)
        End Try
    End Sub

    ''' <summary>
    ''' Any failure is reported through MELRADEX_AssertNotify and is not passed to the caller.
    ''' </summary>
    Public Sub CancelQueuedRemoteRequest(ByVal RequestId As Guid)
        ' Find the request in one of the queues in m_ServiceSet.
        Try
            ' Handing the request straight to m_ServiceSet; unlike CancelRequest, no lookup in
            ' m_FileTaskPool is made.
            m_ServiceSet.FileIORequestAborted(RequestId)
        Catch ex As Exception
            MELRADEX_AssertNotify(ex)
        End Try
    End Sub
#End Region

#Region "IDisposable Support"
    ''' <summary>
    ''' Cleanup runs only on the first call, with disposing True and the common library initialized.
    ''' disposedValue is set even when cleanup is skipped, so Dispose(True) after Dispose(False)
    ''' does nothing. The order is: set the terminate flag, abort the host, terminate thread pool
    ''' items, wait up to 30 seconds for the task pool, log leftover tasks, wake and join both
    ''' threads, then dispose the shared VSS object.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        Dim RoutineId As Integer
        If Not Me.disposedValue Then
            If disposing AndAlso IsMELRADEXCommonInitialized Then
                ' The caller's log task id is saved and put back after the Finally closes the
                ' service one.
                Dim SaveLogTaskId As String = cMELRADEX.LogTaskId
                Try
                    cMELRADEX.LogTaskId = ServiceLogTaskId
                    Const RoutineName As String = ModuleName & ".Dispose"
                    RoutineId = cMELRADEX.MELRADEX_RoutinePush(RoutineName,
                                                       LogDetailLevels.Service Or LogDetailLevels.System)
                    cMELRADEX.MELRADEX_TerminateProgram = True

                    ' Aborted only while Opened; a host in any other state is left alone.
                    If ServiceHost IsNot Nothing AndAlso ServiceHost.State = CommunicationState.Opened Then
                        cMELRADEX.cMELRADEXLog.InsertMsg("Executing ServiceHost.Abort", True, True)
                        ServiceHost.Abort()
                    End If

                    ' Terminate any ThreadPoolItems in use. This will cause them to take the next step in their 
                    ' shutdown process.
                    Dim JobList As List(Of JobStateItem)
                    SyncLock (m_JobStates)
                        ' Copied under the lock so TerminateAllThreads runs without holding
                        ' m_JobStates.
                        JobList = New List(Of JobStateItem)(m_JobStates.Values)
                    End SyncLock
                    ThreadPoolItem.TerminateAllThreads(JobList)

                    ' Give the task pool time to shut down
                    Dim TimeOutTime As Date = Date.UtcNow.AddSeconds(30)
                    cMELRADEX.cMELRADEXLog.InsertMsg("Waiting for file tasks to terminate.", True, True)
                    ' Polls the pool count under the lock every 500 ms for up to 30 seconds. For
                    ' example, if the pool empties after 2.3 seconds, the loop exits on the check
                    ' at about 2.5 seconds. Tasks still present at the timeout are only logged as
                    ' abandoned below.
                    While Date.UtcNow < TimeOutTime
                        Dim PoolCount As Integer
                        SyncLock LockFileTaskPool
                            PoolCount = m_FileTaskPool.Count
                        End SyncLock
                        If PoolCount = 0 Then Exit While
                        cMELRADEX.MELRADEX_Sleep(500)
                    End While
                    SyncLock LockFileTaskPool
                        For Each CurTask In m_FileTaskPool.Values
                            Dim SB As New StringBuilder(4096)
                            SB.AppendFormat("Abandoned FileTask TaskId={0}, JobDisplayId={1}, JobId={2}",
                                            CurTask.TaskId, CurTask.JobState.JobDisplayId, CurTask.JobState.JobId)
                            If CurTask.CurrentFileTaskRequest IsNot Nothing Then
                                SB.Append(Environment.NewLine)
                                SB.Append(CurTask.CurrentFileTaskRequest.ToString)
                            End If
                            cMELRADEX.cMELRADEXLog.InsertMsg(SB.ToString)
                        Next
                    End SyncLock

                    ' The event is set first so the thread wakes, then the join waits at most 5
                    ' seconds; the reference is cleared even if the join timed out.
                    If m_ReturnRequestThread IsNot Nothing Then
                        m_RequestsAvailableForReturn.Set()
                        m_ReturnRequestThread.Join(5000)
                        m_ReturnRequestThread = Nothing
                    End If

                    If m_ReceivedRequestThread IsNot Nothing Then
                        m_ReceviedRequestAvailable.Set()
                        m_ReceivedRequestThread.Join(5000)
                        m_ReceivedRequestThread = Nothing
                    End If

                    ' Because the field is shared, this disposes the VSS object for every
                    ' instance, not just this one.
                    If _cVSSFunctions IsNot Nothing Then
                        _cVSSFunctions.Dispose()
                        _cVSSFunctions = Nothing
                    End If
                Catch ex As Exception
                    MELRADEX_AssertNotify(ex)
                Finally
                    cMELRADEX.MELRADEX_RoutinePop(RoutineId)
                    cMELRADEX.LogTaskIdClose()
                End Try
                cMELRADEX.LogTaskId = SaveLogTaskId
            End If
        End If
        ' Set on every path, including when cleanup was skipped.
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code. Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        ' Tells the garbage collector not to run a finalizer for this object, since cleanup has
        ' already run.
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
