' Takes in file task requests, fixes up their action paths and flags, and sends back those that
' cannot run here. The rest go into a received queue that a dedicated thread drains, and copy
' requests are held back while the active copy limit is reached. Each request creates or refreshes
' a per-job entry in m_JobStates. A periodic timer drops jobs idle for five minutes, checks copy
' block tasks for inactivity and releases idle threads. Copy block tasks and file tasks of a job
' are cancelled one at a time: each is found under its collection's lock and cancelled outside it.
Imports System.ServiceModel
Imports MELRADEXThrottleLib
Imports DorleTra.MELRADEXCommon

Imports MELRADEXFileIOShared
Imports JaldaVia
Imports DorleTra
Imports System.Threading
Imports PelneVex
Imports AltaNix
Imports MELRADEXComServiceSetLib
Imports RalveTec
Imports Ionic.Zlib

Partial Public Class FileIOService
    Inherits MELRADEXServiceBase
    Implements IDisposable
#Region "Private and Public variables"

    ''' <summary>
    ''' Mutex taken by ReceiveRequestThread while it drains m_JobIdsToReleaseUNCConnections, so
    ''' pending UNC connection releases run under one lock.
    ''' </summary>
    Private m_LockUNCPathConnections As MELRADEXMutexTraced

    ''' <summary>
    ''' Job ids whose UNC connections still need releasing. ReceiveRequestThread drains it on each
    ''' wake, before handling the dequeued request; as a HashSet, a job id added twice is released
    ''' once.
    ''' </summary>
    Private m_JobIdsToReleaseUNCConnections As HashSet(Of Guid)

    'The request queue is a priority queue
    Private m_DelayedFileCopies As Queue(Of FileTaskRequest)


    ''' <summary>
    ''' Drives m_FileIOTimer_Elapsed. The handler disables the timer for the length of each tick and
    ''' sets the interval to 30 seconds, so any other starting interval applies only to the first
    ''' tick.
    ''' </summary>
    Private WithEvents m_FileIOTimer As System.Timers.Timer

#End Region
#Region "Public variables"


#End Region
#Region "Public Methods"
    'This sub should no longer be necessary once FileTasks terminate themselves and get cleaned up, removing themselves from the dictionary
    Friend Function TerminateCopyBlockTasksForJob(JobState As JobStateItem, SourceId As Guid) As Boolean
        ' Cancels the copy block tasks of one job, optionally only those from one SourceId
        ' (Guid.Empty matches every source), and returns True if at least one was found. Each pass
        ' removes a single match from m_CopyBlockTasksForRemotes, keyed by OriginFileTaskId, and
        ' leaves the For Each at once, since enumerating a dictionary after removing from it would
        ' throw. The scan then restarts until a pass finds nothing, and CancelCopy is set outside
        ' the lock.
        Dim RoutineId As Integer
        Dim CopyBlockTaskFound As Boolean
        Try
            RoutineId = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".TerminateCopyBlockTasksForJob", MELRADEXCommon.MELRADEXLogFlags.Normal)
            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                cMELRADEX.cMELRADEXLog.InsertMsg($"Releasing CopyBlockTasks for JobDisplayId={JobState.JobDisplayId}, JobId={JobState.JobId}, SourceId={SourceId}", True, True)
            End If
            'Find the CopyBlockTasks associated with this job
            Do
                Dim FoundCopyBlockToActivate As CopyBlockTask = Nothing
                SyncLock m_CopyBlockTasksForRemotes
                    For Each CopyBlocktask As CopyBlockTask In m_CopyBlockTasksForRemotes.Values
                        ' Jobs are matched by reference to the same JobStateItem, not by JobId.
                        If CopyBlocktask.JobState Is JobState Then
                            If SourceId = Guid.Empty OrElse CopyBlocktask.SourceId = SourceId Then
                                m_CopyBlockTasksForRemotes.Remove(CopyBlocktask.OriginFileTaskId)
                                FoundCopyBlockToActivate = CopyBlocktask
                                If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg($"Removed CopyBlockTask for OriginFileTaskId={CopyBlocktask.OriginFileTaskId}, m_CopyBlockTasksForRemotes.Count={m_CopyBlockTasksForRemotes.Count:n0}", True, True)
                                Exit For
                            End If
                        End If
                    Next
                End SyncLock
                If FoundCopyBlockToActivate Is Nothing Then Exit Do
                CopyBlockTaskFound = True
                FoundCopyBlockToActivate.CancelCopy = True
            Loop
        Catch ex As Exception
            ' Exceptions are reported rather than thrown, so the caller gets whatever
            ' CopyBlockTaskFound held when the failure happened.
            MELRADEX_AssertNotify(ex, "", "")
        Finally
            cMELRADEX.MELRADEX_RoutinePop(RoutineId)
        End Try
        Return CopyBlockTaskFound
    End Function

    ''' <summary>
    ''' Only forwards the request id to the service set's FileIORequestAborted; none of this class's
    ''' queues are touched, and a failure is reported rather than thrown.
    ''' </summary>
    Public Sub RemoveRequestFromServiceWaitQueue(request As FileTaskRequest)
        Dim RoutineId As Integer
        Try
            RoutineId = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".RemoveRequestFromServiceWaitQueue", MELRADEXCommon.MELRADEXLogFlags.Normal)
            m_ServiceSet.FileIORequestAborted(request.RequestId)
        Catch ex As Exception
            MELRADEX_AssertNotify(ex, "", "")
        Finally
            cMELRADEX.MELRADEX_RoutinePop(RoutineId)
        End Try
    End Sub

    Private Sub m_FileIOTimer_Elapsed(sender As Object, e As Timers.ElapsedEventArgs) Handles m_FileIOTimer.Elapsed
        ' Disabling the timer first keeps ticks from overlapping while the sweep runs. The Finally
        ' block turns it back on under the same lock.
        SyncLock m_FileIOTimer
            m_FileIOTimer.Enabled = False
            If m_FileIOTimer.Interval <> 30000 Then
                m_FileIOTimer.Interval = 30000
            End If
        End SyncLock
        ' Only when the common layer is initialized does a tick do any work and re-enable the
        ' timer in Finally.
        If IsMELRADEXCommonInitialized Then
            Dim RoutineId As Integer
            Try
                cMELRADEX.LogTaskId = ServiceLogTaskId
                RoutineId = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".m_FileIOTimer_Elapsed", MELRADEXCommon.MELRADEXLogFlags.Normal)
                Dim LastJobReference As DateTime = DateTime.UtcNow
                LastJobReference.AddSeconds(-60.0)

                Dim InactiveJobState As JobStateItem
                ' Each pass first refreshes LastJobReference for jobs whose tasks are running a
                ' copy action other than CopyFileBlock. It then looks for one job last referenced
                ' more than five minutes ago and drops it after the m_JobStates lock is released.
                ' Because the job is removed after enumeration ends, the search restarts until a
                ' pass finds none.
                Do
                    InactiveJobState = Nothing
                    LastJobReference = DateTime.UtcNow
                    Dim LastJobReferenceFiveCopyThresh As DateTime = LastJobReference.AddMinutes(-5.0)
                    SyncLock LockFileTaskPool
                        For Each FileTask As FileTask In m_FileTaskPool.Values
                            If FileTask.CurrentFileTaskRequest IsNot Nothing AndAlso FileTask.CurrentFileTaskRequest.IsCopyAction _
                            AndAlso FileTask.CurrentFileTaskRequest.FileAction <> FileTaskRequest.ActionRequests.CopyFileBlock _
                            Then
                                FileTask.JobState.LastJobReference = DateTime.UtcNow
                            End If
                        Next
                    End SyncLock

                    SyncLock m_JobStates
                        For Each JobState As JobStateItem In m_JobStates.Values
                            ' A wake time later than the job's last reference counts as a
                            ' reference, so time spent asleep does not make a job look inactive.
                            ' Example: now 10:00, threshold 9:55, job last referenced 9:50, wake
                            ' at 9:58; the reference becomes 9:58 and the job is kept, while
                            ' without the wake it would be dropped.
                            If DateTime.Compare(ServiceBus.cServiceBus.LastWakeTime, JobState.LastJobReference) > 0 Then
                                JobState.LastJobReference = ServiceBus.cServiceBus.LastWakeTime
                            End If
                            ' FileRelay products never drop jobs for inactivity here.
                            If cMELRADEX.ProductCategory <> MELRADEXCommon.ProductCategories.FileRelay AndAlso DateTime.Compare(JobState.LastJobReference, LastJobReferenceFiveCopyThresh) < 0 Then
                                InactiveJobState = JobState
                                ' The same message goes first to the job's log and then to the
                                ' service log; LogTaskId is set back to the service id before the
                                ' job is dropped.
                                cMELRADEX.LogTaskId = JobState.JobDisplayId
                                cMELRADEX.cMELRADEXLog.InsertMsg($"Inactive job to be terminated. JobDisplayId={JobState.JobDisplayId}, JobId={JobState.JobId}, LastJobReference.ToLocalTime={JobState.LastJobReference.ToLocalTime:yyyy-MM-dd HH:mm:ss}", True, True)

                                cMELRADEX.LogTaskId = ServiceLogTaskId
                                cMELRADEX.cMELRADEXLog.InsertMsg($"Inactive job to be terminated. JobDisplayId={JobState.JobDisplayId}, JobId={JobState.JobId}, LastJobReference.ToLocalTime={JobState.LastJobReference.ToLocalTime:yyyy-MM-dd HH:mm:ss}", True, True)
                                Exit For
                            End If
                        Next
                    End SyncLock
                    If InactiveJobState IsNot Nothing Then
                        DropJobStateFromList(InactiveJobState.JobId, True)
                    End If
                Loop While InactiveJobState IsNot Nothing
                ' Copy block tasks and job states are copied to lists under their locks, so
                ' InactivityCheck and ReleaseIdleThreads run without holding either lock.
                Dim CopyBlockTasksList As List(Of CopyBlockTask)
                SyncLock m_CopyBlockTasksForRemotes
                    CopyBlockTasksList = New List(Of CopyBlockTask)(m_CopyBlockTasksForRemotes.Values)
                End SyncLock
                For Each CopyBlockTask As CopyBlockTask In CopyBlockTasksList
                    CopyBlockTask.InactivityCheck()
                Next
                cMELRADEX.LogTaskId = ServiceLogTaskId
                Dim ThreadPoolItemsList As List(Of JobStateItem)
                SyncLock m_JobStates
                    ThreadPoolItemsList = New List(Of JobStateItem)(m_JobStates.Values)
                End SyncLock
                ThreadPoolItem.ReleaseIdleThreads(ThreadPoolItemsList)
            Catch ex As Exception
                MELRADEX_AssertNotify(ex, "", "")
            Finally
                ' Re-enabled here even after an exception, so a failed sweep does not stop later
                ' ticks.
                cMELRADEX.LogTaskId = ServiceLogTaskId
                SyncLock m_FileIOTimer
                    m_FileIOTimer.Enabled = True
                End SyncLock
                cMELRADEX.MELRADEX_RoutinePop(RoutineId)
                cMELRADEX.ThreadRelease()
            End Try
        End If
    End Sub

    'This sub should cancel all the active tasks of this job.
    Friend Sub TerminateFileTasksForJob(JobState As JobStateItem)
        ' Cancels every file task in the pool that belongs to this job, one per pass. SeenTaskList
        ' records each TaskId picked, so a task that stays in m_FileTaskPool after CancelActions
        ' is not picked again. The loop ends once no unseen task of the job remains, and
        ' CancelActions is called after LockFileTaskPool is released.
        If cMELRADEX.cMELRADEXLog.LogIsActive Then
            cMELRADEX.cMELRADEXLog.InsertMsg($"TerminateFileTasksForJob JobDisplayId={JobState.JobDisplayId}, JobId={JobState.JobId}", True, True)
        End If

        Dim SeenTaskList As New List(Of Guid)
        Do
            Dim TerminateTask As FileTask = Nothing
            SyncLock LockFileTaskPool
                For Each FileTask As FileTask In m_FileTaskPool.Values
                    If FileTask.JobState Is JobState AndAlso Not SeenTaskList.Contains(FileTask.TaskId) Then
                        TerminateTask = FileTask
                        SeenTaskList.Add(FileTask.TaskId)
                        Exit For
                    End If
                Next
            End SyncLock

            If TerminateTask Is Nothing Then Exit Do
            If TerminateTask IsNot Nothing Then
                TerminateTask.CancelActions()
            End If
        Loop

    End Sub

    ''' <summary>
    ''' Normalizes an incoming request, then does one of three things: returns it to its sender with
    ''' an error, treats it as a cancel of another request, or queues it. FileRequest and Request
    ''' refer to the same object, so changes through either alter the request itself. Setting
    ''' FileRequest to Nothing later only clears the alias.
    ''' </summary>
    Public Sub QueueReceivedRequest(Request As FileTaskRequest)
        Dim FileRequest As FileTaskRequest = Request
        cMELRADEX.LogTaskId = FileRequest.JobDisplayId
        Dim comServerNameUpper As String = MachineName.LocalMachine.ComputerNameUpper

        'METAPLEX-3209
        If FileRequest.ActionPaths Is Nothing Then
            ' ReDim to -1 gives an empty array, so later code can use Length and UBound without a
            ' null check.
            ReDim FileRequest.ActionPaths(-1)
        End If
        If FileRequest.exData IsNot Nothing Then
            ' Exception data carried on the request is rebuilt into a MELRADEXException, and the
            ' data is cleared so it is not converted again.
            FileRequest.ex = FileRequest.exData.CreateMELRADEXException(cMELRADEX)
            FileRequest.exData = Nothing
        End If

        If FileRequest.ActionPaths.Length > 0 Then
            Dim HighestIdxPath As Integer = -1
            Dim ConfirmNeedsRelocation As Boolean
            For IdxPath As Integer = 0 To UBound(FileRequest.ActionPaths)
                If FileRequest.ActionPaths(IdxPath) IsNot Nothing Then
                    With FileRequest.ActionPaths(IdxPath)

                        ' Agent versions reported for other servers are recorded on their service
                        ' items; paths on this machine, or with version 0, are skipped.
                        If .AgentVersion <> 0 _
                        AndAlso .ComServerNameUpper <> comServerNameUpper Then

                            'The following updates the ServerItems entry with the AgentVersion
                            ServiceSet.FindOrCreateServiceItem(.ComServerNameUpper, .ComServiceAccessName, MFTEnums.AgentConfig_Flags.UseDefault).SetAgentVersion(.AgentVersion)

                        End If
                        ' Any path whose IdxPath differs from its array position triggers the
                        ' relocation after the loop, and HighestIdxPath sizes the new array.
                        If .IdxPath <> IdxPath Then
                            'Will need to reformat the actionpath array after this loop
                            ConfirmNeedsRelocation = True
                        End If
                        If .IdxPath > HighestIdxPath Then HighestIdxPath = .IdxPath
                        ' The NeedSavePassword_ToCache flag is cleared from every incoming path.
                        .OpenFlags = .OpenFlags And Not MELRADEXFileRequest.MELRADEX_File_Request_Flags.NeedSavePassword_ToCache

                        If .ResultExData IsNot Nothing Then
                            .ResultEx = .ResultExData.CreateMELRADEXException(cMELRADEX)
                            .ResultExData = Nothing
                        End If

                        ' A request-level exception is cloned onto each path still in its Initial
                        ' result with no exception of its own, marking that path Requeued. The
                        ' request's own exception is cleared after the loop, so the error travels
                        ' only on the paths.
                        If FileRequest.ex IsNot Nothing AndAlso .ResultEx Is Nothing AndAlso .ActionResult = ActionPath.ActionResults.Initial Then
                            .ResultEx = FileRequest.ex.Clone()
                            .ActionResult = ActionPath.ActionResults.Requeued
                        End If
                    End With
                End If
            Next
            FileRequest.ex = Nothing

            'The following code cures a problem where an actionpaths array has a length that is greater than the largest populated index of the array.
            '  It effectively relocates actionpaths to match the index that it's instance variable "IdxPath" says is correct. 
            If ConfirmNeedsRelocation Then
                ' Example: slots 0 to 2 hold a path with IdxPath 0, Nothing, and a path with
                ' IdxPath 1. HighestIdxPath is 1, so the new array has length 2 with both paths at
                ' their own IdxPath. If two paths share an IdxPath, the later one in the old array
                ' wins.
                Dim RelocatedActionPaths(HighestIdxPath) As ActionPath
                For Idx As Integer = 0 To UBound(FileRequest.ActionPaths)
                    If FileRequest.ActionPaths(Idx) IsNot Nothing Then
                        RelocatedActionPaths(FileRequest.ActionPaths(Idx).IdxPath) = FileRequest.ActionPaths(Idx)
                    End If
                Next
                FileRequest.ActionPaths = RelocatedActionPaths

            End If
        End If

        ' A SQL authentication cancel is turned into an abort request. Otherwise any incoming
        ' IsAbortRequest flag is cleared, so the abort flag only comes from this conversion.
        If (FileRequest.Flags And FileTaskRequest.RequestFlags.SQLAuthenticationCancel) <> 0 Then
            FileRequest.Flags = FileRequest.Flags Or FileTaskRequest.RequestFlags.IsAbortRequest
            FileRequest.Flags = FileRequest.Flags And Not FileTaskRequest.RequestFlags.SQLAuthenticationCancel
        Else
            FileRequest.Flags = FileRequest.Flags And Not FileTaskRequest.RequestFlags.IsAbortRequest
        End If

        If cMELRADEX.cMELRADEXLog.LogIsActive Then
            cMELRADEX.cMELRADEXLog.InsertMsg($"QueueReceivedRequest RequestId={FileRequest.RequestId.ToString}" & Environment.NewLine &
                            $"OriginComServerName={FileRequest.OriginComServerName}, SourceId={FileRequest.SourceId}" & Environment.NewLine &
                            $"WhenToProcess={FileRequest.WhenToProcess}, RequestOrder={FileRequest.RequestOrder:n0}", True, True)
        End If

        Dim JobState As JobStateItem = GetOrCreateJobState(Request)
        ' A cancel exception saved on the job turns this request into a CancelJob carrying it. The
        ' saved exception is then cleared, so only the first request that follows is converted.
        If JobState.CancelException IsNot Nothing Then
            If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("Changing request to pass saved CancelException:" & Environment.NewLine & JobState.CancelException.ToString, True, True)
            Request.FileAction = FileTaskRequest.ActionRequests.CancelJob
            Request.Subfolder = ""
            Request.ex = JobState.CancelException
            JobState.CancelException = Nothing
        End If

        Dim RequestToReturn As RequestToReturn
        'METAPLEX-3312 - Blow away new requests from not yet completely connected remote FileIO clients
        If Request.SourceId <> Guid.Empty Then
            Dim serviceItem As ComServiceItem = DirectCast(Request.ServiceItem, ComServiceItem)
            If Not serviceItem.FileIOAnyCallbackConnections(Request.SourceId) Then
                'METAPLEX-3330
                'DO NOT CALL FileIOConnectToService.  If the request came in, then it should be assumed that the connection still exists
                Request.ex = New MELRADEXException(cMELRADEX, True, Nothing, 0, $"No available callback connection exists for '{serviceItem.DisplayName(False)}', SourceId={Request.SourceId}. " &
                                              $"FileIOConnectToService was not received. ", MELRADEXCommon.EventSeverity.ServiceRejectRequests, MELRADEXCommon.EventCategory.BadConnection, "")

                CancelJobTasks(Request.JobId, Request.SourceId)

                RequestToReturn = New RequestToReturn()
                RequestToReturn.Request = Request
            ElseIf FileRequest.ComServerNameUpper <> m_ServiceSet.LocalServiceItem.ComServerNameUpper AndAlso
                FileRequest.FileAction <> FileTaskRequest.ActionRequests.QueuePowerMode AndAlso
                FileRequest.FileAction <> FileTaskRequest.ActionRequests.CancelJob AndAlso
                FileRequest.ComServerNameUpper <> MachineName.LocalMachineClusterName.ToUpperInvariant() Then
                'Validate this is not an agent request that was intended for a different machine.
                'IMPORTANT - this needs to be aligned with FileReplyService.MoveRequestToQueue

                Dim ErrMsg As String = "An agent request was received that was intended for a different machine. " &
                    $"Expected destination={FileRequest.ComServerName}, received by={MachineName.LocalMachine.ComputerName}"

                ' Reached when the request names another server, its action is neither
                ' QueuePowerMode nor CancelJob, and the name matches neither the local service
                ' item nor the cluster name. The request is returned with a ServiceFault error
                ' instead of being run.
                If cMELRADEX.cMELRADEXLog.LogIsActive Then
                    cMELRADEX.cMELRADEXLog.InsertMsg(ErrMsg & Environment.NewLine & FileRequest.ToString, True, True)
                End If

                FileRequest.ex = New MELRADEXException(cMELRADEX, True, Nothing, 0, ErrMsg, MELRADEXCommon.EventSeverity.ServiceFault, MELRADEXCommon.EventCategory.BadConnection, "")

                RequestToReturn = New RequestToReturn()
                RequestToReturn.Request = Request

            End If

            ' RequestToReturn is set only in the two rejection branches; otherwise it stays
            ' Nothing and the request goes on to the queues.
            If RequestToReturn IsNot Nothing Then
                QueueRequestForReturn(RequestToReturn)
                Exit Sub
            End If
        End If
        FileRequest = Nothing

        ' A CancelRequest cancels its parent request and is never queued itself.
        If Request.FileAction = FileTaskRequest.ActionRequests.CancelRequest Then
            CancelRequest(Request.ParentRequestId)
            Exit Sub
        End If

        SyncLock m_ReceivedRequestQueue
            ' Example: with MaxActiveFileCopies 4 and NumActiveFileCopies 4, a copy request waits
            ' in m_DelayedFileCopies. Non-copy requests always go straight to the received queue
            ' and wake the receive thread.
            If Request.IsCopyAction AndAlso NumActiveFileCopies >= MaxActiveFileCopies Then
                m_DelayedFileCopies.Enqueue(Request)
                If cMELRADEX.cMELRADEXLog.LogIsActive Then
                    With Request
                        cMELRADEX.cMELRADEXLog.InsertMsg($"QueueReceivedRequest to m_DelayedFileCopies RequestId={Request.RequestId}, NumActiveFileCopies={NumActiveFileCopies:n0}" & Environment.NewLine &
                                          $"MaxActiveFileCopies={MaxActiveFileCopies:n0}, DelayedFileCopies.Count={m_DelayedFileCopies.Count:n0}", True, True)
                    End With
                End If
            Else
                m_ReceivedRequestQueue.Enqueue(Request)
                If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg($"m_ReceivedRequestQueue.Count={m_ReceivedRequestQueue.Count:n0}", True, True)
                m_ReceviedRequestAvailable.Set()
            End If
        End SyncLock

    End Sub

    ''' <summary>
    ''' Moves held copy requests to the received queue in arrival order, up to the number of free
    ''' copy slots. Example: max 4, active 2, five delayed; two are moved and three stay, and if
    ''' active exceeds max none move. The slot count is local, so requests moved here are not yet
    ''' counted in NumActiveFileCopies. It shares QueueReceivedRequest's lock, so delaying and
    ''' releasing do not interleave.
    ''' </summary>
    Friend Sub QueueDelayedFileCopies()
        SyncLock m_ReceivedRequestQueue
            Dim AvailabeFileCopies As Integer = MaxActiveFileCopies - NumActiveFileCopies
            While m_DelayedFileCopies.Count > 0 AndAlso AvailabeFileCopies > 0
                Dim Request As FileTaskRequest = m_DelayedFileCopies.Dequeue()
                If cMELRADEX.cMELRADEXLog.LogIsActive Then
                    With Request
                        cMELRADEX.cMELRADEXLog.InsertMsg($"QueueDelayedFileCopies RequestId={.RequestId}, WhenToProcess={.WhenToProcess}, " &
                                          $"RequestOrder={.RequestOrder:n0}, DelayedFileCopies.Count={m_DelayedFileCopies.Count:n0}", True, True)
                    End With
                End If
                m_ReceivedRequestQueue.Enqueue(Request)
                m_ReceviedRequestAvailable.Set()
                AvailabeFileCopies -= 1
            End While
        End SyncLock
    End Sub

    ''' <summary>
    ''' Finds or creates the JobStateItem for the request's JobId and sets its LastJobReference to
    ''' now, which keeps the timer from treating the job as inactive. A MaxNetLoad of 0 on the
    ''' request is replaced by 100 before it is compared or stored.
    ''' </summary>
    Private Function GetOrCreateJobState(Request As FileTaskRequest) As JobStateItem
        Dim JobState As JobStateItem = Nothing
        If Request.MaxNetLoad = 0 Then Request.MaxNetLoad = 100
        Dim NewJobState As Boolean
        SyncLock m_JobStates
            If m_JobStates.TryGetValue(Request.JobId, JobState) Then
                With JobState
                    ' If the display id, block size, net load or peak bandwidth changed, the job
                    ' takes the request's values and its throttle info is saved again.
                    If .JobDisplayId <> Request.JobDisplayId OrElse
                .MaxDataBlocksize <> Request.MaxDataBlocksize OrElse
                .MaxNetLoad <> Request.MaxNetLoad OrElse
                .PeakBandwidth <> Request.PeakBandwidth Then
                        .JobDisplayId = Request.JobDisplayId
                        .MaxDataBlocksize = Request.MaxDataBlocksize
                        .MaxNetLoad = Request.MaxNetLoad
                        .PeakBandwidth = Request.PeakBandwidth
                        NewJobState = True
                    End If
                End With
            Else
                JobState = New JobStateItem(Request.JobId)
                With JobState
                    .JobDisplayId = Request.JobDisplayId
                    .MaxDataBlocksize = Request.MaxDataBlocksize
                    .MaxNetLoad = Request.MaxNetLoad
                    .PeakBandwidth = Request.PeakBandwidth
                    NewJobState = True
                End With
                m_JobStates.Add(Request.JobId, JobState)
                If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg($"GetOrCreateJobState Created new JobState. m_JobStates.Count={m_JobStates.Count:n0}" & Environment.NewLine & JobState.ToString(), True, True)
            End If
            JobState.LastJobReference = DateTime.UtcNow
        End SyncLock

        If NewJobState Then
            ' Called outside the m_JobStates lock. MaxNetLoad is passed divided by 100, so 100
            ' becomes 1.0 and 50 becomes 0.5.
            MELRADEXThrottleLib.MELRADEXThrottle.cMELRADEXThrottle.SaveJobInfo(Request.JobId, Request.JobDisplayId, 0.0, JobState.MaxNetLoad / 100.0)
        End If

        Return JobState

    End Function


    ''' <summary>
    ''' Body of the receive thread. It waits on m_ReceviedRequestAvailable, dequeues one request
    ''' under the queue lock, releases pending UNC connections, and passes the request to
    ''' ProcessReceivedRequest. It ends only when MELRADEX_TerminateProgram is seen after a wake. In
    ''' release builds an outer Try reports any exception that escapes the loop.
    ''' </summary>
    Private Sub ReceiveRequestThread()
        Dim RoutineId As Integer
        Dim Request As FileTaskRequest = Nothing
        If Len(Thread.CurrentThread.Name) = 0 Then Thread.CurrentThread.Name = "FileIOReceiveRequest"
#If DEBUG Then
#Else
        Try
#End If
        MELRADEXCommonSource.cMELRADEX.LogTaskId = ServiceLogTaskId
        RoutineId = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".ReceiveRequestThread", MELRADEXCommon.MELRADEXLogFlags.Normal)
        Do While True
            ' Per-iteration Try: an exception while handling one request is reported, and the loop
            ' goes on to the next wake.
            Try
                MELRADEXCommonSource.cMELRADEX.LogTaskId = ServiceLogTaskId
                cMELRADEX.cMELRADEXLog.FlushBufferedLines()
                m_ReceviedRequestAvailable.WaitOne()
                If MELRADEXCommonSource.cMELRADEX.MELRADEX_TerminateProgram Then Exit Do
                Request = Nothing
                SyncLock m_ReceivedRequestQueue
                    Request = m_ReceivedRequestQueue.Dequeue()
                    ' The event is reset only when the dequeue yields Nothing; while it stays set,
                    ' the thread keeps looping and dequeuing.
                    If Request Is Nothing Then m_ReceviedRequestAvailable.Reset()
                End SyncLock

                ' Pending job ids are cleared, and their UNC connections released, under the UNC
                ' connection mutex. The list is copied first so the HashSet is not changed while it
                ' is being enumerated.
                If m_JobIdsToReleaseUNCConnections.Count > 0 Then
                    Using New MELRADEXMutexWait(m_LockUNCPathConnections)
                        Dim JobIdsList As New List(Of Guid)(m_JobIdsToReleaseUNCConnections)
                        For Each JobId As Guid In JobIdsList
                            m_JobIdsToReleaseUNCConnections.Remove(JobId)
                            ReleaseUNCConnections(JobId)
                        Next
                    End Using
                End If

                ' The UNC release above runs on every wake, even one with no request; only after
                ' it is the iteration skipped.
                If Request Is Nothing Then Continue Do
                ProcessReceivedRequest(Request)

            Catch ex As Exception
                MELRADEX_AssertNotify(ex, "", "")
            End Try
        Loop
#If DEBUG Then
#Else
        Catch ex As Exception
            MELRADEX_AssertNotify(ex, "", "")
        Finally
#End If
        ' After the loop ends, the routine is popped and the thread's common-layer state is
        ' released.
        cMELRADEX.MELRADEX_RoutinePop(RoutineId)
        cMELRADEX.ThreadRelease()
#If DEBUG Then
#Else
        End Try
#End If
    End Sub
#End Region
End Class
