' Routes file task requests that arrive at the service and keeps track of the shared resources
' they use. ProcessReceivedRequest takes one dequeued request and handles cancellation first. It
' then refreshes the job's cached settings in m_JobStates. After that it does one of three things:
' hands copy blocks to a CopyBlockTask, forwards inter-task messages to a running FileTask, or
' connects the request's paths and starts a new FileTask in m_FileTaskPool. CopyBlockTasks live in
' m_CopyBlockTasksForRemotes keyed by origin task id, and UNC connections in m_UNCPathConnections
' are counted by thread and job so that the last user disconnects them. FileIOResponseViaService
' stamps incoming responses with an order and queues them on the service set, reporting failures
' instead of throwing them.
Imports System.ServiceModel
Imports System.ServiceModel.Description
Imports System.Threading
Imports MELRADEXBrowseLib4
Imports JaldaVia
Imports JaldaVia.CloudUtilities
Imports DorleTra
Imports AltaNix
Imports MELRADEXComServiceSetLib
Imports PelneVex
Imports MELRADEXFileIOShared
Imports RalveTec
Imports MELRADEXThrottleLib

Partial Public Class FileIOService
   Inherits MELRADEXServiceBase
   Implements IFileIOService
   Implements IUdpFileIOService   'These members only for casting

   ''' <summary>
   ''' UNC connections keyed by PathKey. Each entry records the job ids and managed thread ids still
   ''' using it, and the release methods read and change it only while holding the
   ''' m_LockUNCPathConnections mutex.
   ''' </summary>
   Private m_UNCPathConnections As Dictionary(Of String, UNCPathConnection)

#Region "Methods"

#Region "Set Functions"
   ''' <summary>
   ''' Runs one request taken from the received queue. Each branch that finishes the request returns
   ''' early, so a new FileTask is created at the end only for a request that passes every check: it
   ''' is not a cancel, its job is known, it is not a copy block, it is not addressed to an existing
   ''' destination task, and its logins succeed. Log context is switched to the request's job for
   ''' the duration and put back in Finally.
   ''' </summary>
   Private Sub ProcessReceivedRequest(NextRequest As FileTaskRequest)
      Const cFuncName As String = "ProcessReceivedRequest"
      Dim EntryTrace As Integer

      ' Saved so the Finally block can put back the caller's log task id after this request's id
      ' has been used.
      Dim CurrentLogTaskId As String = cMELRADEX.LogTaskId
      Try
         cMELRADEX.LogTaskId = NextRequest.JobDisplayId
         cMELRADEX.cMELRADEXLog.BufferedLinesMax = ServiceBus.DefaultBufferedLinesMax
         ' The trace handle returned here is popped in Finally, so every exit path, including the
         ' early returns, unwinds it.
         EntryTrace = cMELRADEX.MELRADEX_RoutinePush(ModuleName & "." & cFuncName, MELRADEXCommon.EventLogEntryTrace.EnterExit)

         If cMELRADEX.cMELRADEXLog.LogIsActive Then
            With NextRequest
               cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("m_ReceivedRequestQueue dequeued RequestId={0}, WhenToProcess={1}, RequestOrder={2:n0}", .RequestId, .WhenToProcess, .RequestOrder), True, True)
            End With
         End If

         ' Cancels are handled before the job lookup, so they work even when no JobState exists
         ' for the job.
         If NextRequest.FileAction = FileTaskRequest.ActionRequests.CancelJobTasks Then
            ' Here Subfolder carries a comma separated list of ids, each cancelled with an empty
            ' source id. A value that is not a GUID throws, which ends the loop at that entry so
            ' later ids are not cancelled; the error is attached and not thrown on.
            If cMELRADEX.IsMFT AndAlso Len(NextRequest.Subfolder) > 0 Then
               Dim ThreadIds As String() = NextRequest.Subfolder.Split(CChar(","))
               Try
                  For Each ThreadId As String In ThreadIds
                     Me.CancelJobTasks(New Guid(ThreadId), Guid.Empty)
                  Next
               Catch ex As Exception
                  MELRADEX_AssertErrAttach(ex)
               End Try
            Else
               ' Otherwise the cancel uses the request's own job and source ids.
               Me.CancelJobTasks(NextRequest.JobId, NextRequest.SourceId)
            End If
            Return
         End If

         'Update local JobState if network settings have changed
         Dim NewThrottleLevels As Boolean = False
         Dim JobState As JobStateItem = Nothing
         SyncLock m_JobStates
            ' A request for a job with no JobState is dropped without any reply to the sender, and
            ' it is logged only when logging is active.
            If Not m_JobStates.TryGetValue(NextRequest.JobId, JobState) Then
               If cMELRADEX.cMELRADEXLog.LogIsActive Then
                  cMELRADEX.cMELRADEXLog.InsertMsg("JobState not found.  Request ignored. " & Environment.NewLine & NextRequest.ToString, True, True)
                  cMELRADEX.cMELRADEXLog.DumpWrapTrace(False)
               End If
               Return
            Else
               With JobState
                  .JobDisplayId = NextRequest.JobDisplayId
                  .MaxDataBlocksize = NextRequest.MaxDataBlocksize
                  ' A MaxNetLoad of zero is treated as 100, and the request itself is changed so
                  ' later steps also see 100.
                  If NextRequest.MaxNetLoad = 0 Then NextRequest.MaxNetLoad = 100
                  ' Only a change in load or peak bandwidth flags new throttle levels; block size
                  ' and display id are copied on every request.
                  If .MaxNetLoad <> NextRequest.MaxNetLoad OrElse .PeakBandwidth <> NextRequest.PeakBandwidth Then
                     NewThrottleLevels = True
                     .MaxNetLoad = NextRequest.MaxNetLoad
                     .PeakBandwidth = NextRequest.PeakBandwidth
                  End If

                  ' Refreshed on each request, as FileIOResponseViaService also does, so the job
                  ' shows recent activity.
                  .LastJobReference = DateTime.UtcNow
               End With
               ' From here the request carries the refreshed JobState to whichever handler
               ' processes it.
               NextRequest.JobState = JobState
            End If
         End SyncLock
         ' Saved outside the m_JobStates lock. The load is passed as a fraction, so a MaxNetLoad
         ' of 75 is saved as 0.75.
         If NewThrottleLevels Then
            cMELRADEXThrottle.SaveJobInfo(NextRequest.JobId, NextRequest.JobDisplayId, 0, JobState.MaxNetLoad / 100)
         End If

         ' Copy blocks go to the CopyBlockTask registered under the origin task id by
         ' AddCopyBlockTask or CreateAnyNeededCopyBlockTask.
         If NextRequest.FileAction = FileTaskRequest.ActionRequests.CopyBlock OrElse NextRequest.FileAction = FileTaskRequest.ActionRequests.PostCopyBlockError Then
            If cMELRADEX.cMELRADEXLog.LogIsActive Then
               Dim REQUEST_qs As String = String.Format("Received Request: m_ReceivedRequestQueue={0:n0}", m_ReceivedRequestQueue.Count()) & Environment.NewLine &
                                          NextRequest.ToString
               cMELRADEX.cMELRADEXLog.InsertMsg(REQUEST_qs, True, True)
            End If
            'Get remote copy block task
            Dim CopyBlockTask As CopyBlockTask = Nothing
            SyncLock m_CopyBlockTasksForRemotes
               m_CopyBlockTasksForRemotes.TryGetValue(NextRequest.OriginFileTaskId, CopyBlockTask)
            End SyncLock
            ' With no task for this origin, the sender gets back a reply marked retryable rather
            ' than no answer at all.
            If CopyBlockTask Is Nothing Then
               'We will release any buffers sent with the request we cannot find a task for
               ServiceSet.ReleaseBuffers(NextRequest)

               'Return not found error to requestor
               Dim RequestReturn As FileTaskRequest = NextRequest.Clone(False, True, False)
               ' The reply keeps the original RequestId so the requester can match it to what it
               ' sent.
               RequestReturn.RequestId = NextRequest.RequestId
               Dim ex As New MELRADEXException(cMELRADEX, True, Nothing, 0, MELRADEX_Msg(MELRADEXMsg.MsgIds.FileTaskNoLongerRunning), MELRADEXCommon.EventSeverity.Warning,
                                          MELRADEXCommon.EventCategory.Sending)
               ' Only paths still Pending are failed; paths that already hold a result keep it,
               ' and null entries are skipped.
               For Each actPath As ActionPath In RequestReturn.ActionPaths.Where(Function(ap) (ap IsNot Nothing))
                  If actPath.ActionResult = ActionPath.ActionResults.Pending Then
                     actPath.ActionResult = ActionPath.ActionResults.Failure_can_be_retried
                     actPath.ResultEx = ex
                  End If
               Next
               ' The buffers were released above, so the reply carries no data.
               RequestReturn.Buffer = Nothing
               RequestReturn.FileBuffers = Nothing
               'Next line is needed to avoid recursion at the time this request gets processed
               RequestReturn.FileAction = FileTaskRequest.ActionRequests.CopyBlockComplete
               'Next line is need so that FileTaskRequestComplete will return to origin machine
               RequestReturn.DestinationFileTaskId = RequestReturn.OriginFileTaskId
               FileTaskRequestComplete(RequestReturn)
            Else
               CopyBlockTask.EnqueueBuffer(NextRequest, False)
            End If
         ElseIf NextRequest.DestinationFileTaskId <> Guid.Empty AndAlso
                NextRequest.FileAction <> FileTaskRequest.ActionRequests.DestinationTaskRestarted Then
            'We now pass all requests for an existing DestinationFileTaskId to that task except
            '  the DestinationTaskRestarted message

            'In theory, the entry point service should have resent the request to the
            ' current id after the session is reconnected directly to that machine,
            ' so we can send any requests for a destination task to that task
            If cMELRADEX.cMELRADEXLog.LogIsActive Then
               cMELRADEX.cMELRADEXLog.InsertMsg("Received DestTask Request: " & NextRequest.ToString, True, True)
            End If
            'Look for a FileTask with id matching the DestinationFileTaskId on the request
            'We search the FileTask pool that holds tasks currently in progress
            Dim checkTask As FileTask = Nothing
            SyncLock LockFileTaskPool
               ' FileTasks are found by TaskId, the same key they are added under when created
               ' below and removed under in FileTaskDisposed.
               m_FileTaskPool.TryGetValue(NextRequest.DestinationFileTaskId, checkTask)
            End SyncLock
            If checkTask Is Nothing Then
               'No task exists with this id.
               NextRequest.ex = New MELRADEXException(cMELRADEX, Nothing, 0,
                                                 "Unable to locate destination FileTask", MELRADEXCommon.EventSeverity.Warning, MELRADEXCommon.EventCategory.Receiving)
            Else
               ' The task must be working on the request this message belongs to. The message's
               ' ParentRequestId has to equal either the task's current parent request id or its
               ' current request id; otherwise the message becomes an error.
               If NextRequest.ParentRequestId <> checkTask.CurrentFileTaskRequest.ParentRequestId AndAlso
                  NextRequest.ParentRequestId <> checkTask.CurrentFileTaskRequest.RequestId Then
                  NextRequest.ex = New MELRADEXException(cMELRADEX, Nothing, 0,
                                                    "Destination FileTask not processing expected request.", MELRADEXCommon.EventSeverity.Warning,
                                                    MELRADEXCommon.EventCategory.Receiving)
               Else
                  'We're sending an InterTaskRequest to this destination FileTask
                  If cMELRADEX.cMELRADEXLog.LogIsActive Then
                     cMELRADEX.cMELRADEXLog.InsertMsg("Processing request on destination FileTask", True, True)
                  End If
                  ' Pause, resume, copy block errors and resends each call a dedicated FileTask
                  ' method; any other action is queued on the task as an inter-task request.
                  Select Case NextRequest.FileAction
                     Case FileTaskRequest.ActionRequests.PauseDestCopyBlockSend,
                          FileTaskRequest.ActionRequests.ResumeDestCopyBlockSend
                        checkTask.PauseOrResumeDestWriter(NextRequest, False)
                     Case FileTaskRequest.ActionRequests.CopyBlockError
                        checkTask.CopyBlockErrorReturned(NextRequest)
                     Case FileTaskRequest.ActionRequests.ReSendFileBlock
                        ' The last argument is True when the bits of the buffer's block type
                        ' selected by OrdinalMask equal IdentifyDataBlock. The server name is
                        ' upper-cased with the invariant culture before it is passed.
                        checkTask.ResendFileBlock(NextRequest.Buffer.SequenceNumber, NextRequest.ComServerNameUpper.ToUpperInvariant,
                                                  ((NextRequest.Buffer.BlockType And MELRADEXFileIOShared.BlockTypes.OrdinalMask) = MELRADEXFileIOShared.BlockTypes.IdentifyDataBlock))
                     Case Else
                        checkTask.EnqueInterTaskRequest(NextRequest)
                  End Select
                  Return 'Do not process this request with the wrong FileTaskId
               End If
            End If
            ' Both lookup failures end here: the request and its error are queued back to the
            ' sender. The method returns either way, so no new task is started for a destination
            ' request.
            If NextRequest.ex IsNot Nothing Then
               'this error will be returned
               Dim retReq As New RequestToReturn
               retReq.Request = NextRequest
               QueueRequestForReturn(retReq)
            End If
            Return
         End If

         ' DestinationTaskRestarted requests skip path connection. All others connect their paths,
         ' and a True result marks the request's session paths as explicit.
         If NextRequest.FileAction <> FileTaskRequest.ActionRequests.DestinationTaskRestarted Then
            If ConnectToPaths(NextRequest, JobState) Then
               NextRequest.FileActnFlags = NextRequest.FileActnFlags Or FileTaskRequest.FileActionsFlags.SessionPathsExplicit
            End If
         End If

         If NextRequest.FileAction = FileTaskRequest.ActionRequests.ListDirectory Then
            Dim FindData As MELRADEXFindData = NextRequest.FindData
            ' Directory listings that have a user name and a root path but no FTP settings log on
            ' to the root path first. ProcessValue is applied to the stored user name and password
            ' before they are used.
            If Not String.IsNullOrEmpty(FindData.PathUserName) AndAlso FindData.FtpProperties Is Nothing AndAlso
                  Not String.IsNullOrEmpty(FindData.SearchPath.RootPath) Then
               NextRequest.FileActnFlags = NextRequest.FileActnFlags Or FileTaskRequest.FileActionsFlags.SessionPathsExplicit
               NextRequest.ex = ConnectToPath(ProcessValue(FindData.PathUserName), ProcessValue(FindData.PathPassword), FindData.SearchPath.RootPath, JobState)
               ' A failed log on returns the request with a login error code and stops here, so no
               ' FileTask is started.
               If NextRequest.ex IsNot Nothing Then
                  FindData.ErrorCode = MELRADEXMsg.MsgIds.LoginFailed_check_username_and_password
                  Dim retReq As New RequestToReturn
                  retReq.Request = NextRequest
                  QueueRequestForReturn(retReq)
                  Return
               End If
            End If
         ElseIf NextRequest.FileAction = FileTaskRequest.ActionRequests.GetVolumeInfo AndAlso
                     Len(NextRequest.VolumeInfo.AgentReg1) > 0 Then
            'Note: Connection info in Volume info takes precedence over explicit connection info in request
            NextRequest.FileActnFlags = NextRequest.FileActnFlags Or FileTaskRequest.FileActionsFlags.SessionPathsExplicit
            ' Volume info requests that carry AgentReg1 connect with AgentReg1 and AgentReg2 to
            ' the volume's path, after ConnectToPaths has already run. A failure is returned the
            ' same way as in the directory case.
            NextRequest.ex = ConnectToPath(NextRequest.VolumeInfo.AgentReg1, NextRequest.VolumeInfo.AgentReg2,
                                           NextRequest.VolumeInfo.Path, JobState)
            If NextRequest.ex IsNot Nothing Then
               NextRequest.VolumeInfo.ErrorCode = MELRADEXMsg.MsgIds.LoginFailed_check_username_and_password
               Dim retReq As New RequestToReturn
               retReq.Request = NextRequest
               QueueRequestForReturn(retReq)
               Return
            End If
         End If

         'At this point, we are starting a file task on a new request
         Dim NewFileTask As FileTask
         ' The task is created and added under the pool lock, so it can be found by id before its
         ' thread starts. The thread itself is started after the lock is released.
         SyncLock LockFileTaskPool
            NewFileTask = New FileTask(JobState)
            m_FileTaskPool.Add(NewFileTask.TaskId, NewFileTask)

            If cMELRADEX.cMELRADEXLog.LogIsActive Then
               cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("New FileTaskPool item. JobDisplayId={0}, m_FileTaskPool.Count={1:n0}",
                                                    NextRequest.JobDisplayId, m_FileTaskPool.Count), True, True)
            End If
         End SyncLock
         NewFileTask.StartFileTaskThread(NextRequest)

      Catch ex As Exception
         ' Errors are attached and rethrown to the caller, and Finally still runs.
         MELRADEX_AssertErrAttach(ex)
         Throw
      Finally
         cMELRADEX.MELRADEX_RoutinePop(EntryTrace)
         ' Buffered logging is set to zero here rather than restored to an earlier value.
         cMELRADEX.cMELRADEXLog.BufferedLinesMax = 0
         cMELRADEX.LogTaskId = CurrentLogTaskId
      End Try
   End Sub

   ''' <summary>
   ''' Called on the thread that used the connections; it removes the current managed thread id from
   ''' every UNC connection. When a connection has no threads left, the job is removed from it, and
   ''' a connection with no jobs left is taken out of the dictionary and disconnected. Example: a
   ''' connection used by threads 7 and 9 for one job stays open after thread 7 releases, and is
   ''' disconnected only when thread 9 releases.
   ''' </summary>
   Friend Sub ReleaseThreadConnections(JobState As JobStateItem)
      Dim EntryTrace As Integer
      Try
         EntryTrace = cMELRADEX.MELRADEX_RoutinePush(ModuleName & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, MELRADEXCommon.EventLogEntryTrace.EnterExit)

         m_LockUNCPathConnections.WaitOne()
         Dim currentThreadId As Integer = Thread.CurrentThread.ManagedThreadId
         Dim uncRemoved As New List(Of UNCPathConnection)
         For i As Integer = m_UNCPathConnections.Count - 1 To 0 Step -1
            Dim UNCConn As UNCPathConnection = m_UNCPathConnections.Values(i)
            If UNCConn.ThreadIds.Remove(currentThreadId) Then
               If cMELRADEX.cMELRADEXLog.LogIsActive Then
                  cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("ReleaseThreadConnections UNC Connection={0}, removed ThreadId={1}, JobKeys=({2}), ThreadIds=({3})", UNCConn.PathKey, currentThreadId,
                                                       MELRADEXCommon.DisplayIEnumerable(UNCConn.JobIds, True), MELRADEXCommon.DisplayIEnumerable(UNCConn.ThreadIds, True)), True, True)
               End If
               ' The job is detached only once no thread holds the connection; if the job id was
               ' already gone from the entry, nothing else changes.
               If UNCConn.ThreadIds.Count <= 0 AndAlso UNCConn.JobIds.Remove(JobState.JobId) Then
                  If cMELRADEX.cMELRADEXLog.LogIsActive Then
                     cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("ReleaseThreadConnections UNC Connection={0} released from JobId={1}, JobKeys.Count={2}", UNCConn.PathKey, JobState.JobId, UNCConn.JobIds.Count), True, True)
                  End If
                  ' Set to False whenever this job is removed from a connection in this pass.
                  JobState.HasUNCConnections = False
                  If UNCConn.JobIds.Count = 0 Then
                     uncRemoved.Add(UNCConn)
                     m_UNCPathConnections.Remove(UNCConn.PathKey)
                  End If
               End If
            End If
         Next
         'Processing disconnects could take a while, so do the actual disconnect outside the
         ' m_UNCPathConnections collection lock. Perhaps, finding a UNC connection not being 
         ' disconnected would be good.
         For Each uncRem As UNCPathConnection In uncRemoved
            'Potentially do asynchronous disconnect, here because we only have players from one WCF session in the dictionary
            Dim ServerInfo As New MELRADEXServerInfo
            ' The mutex taken above is released only in Finally, after these disconnects have
            ' finished.
            ServerInfo.Disconnect(uncRem.PathKey)
         Next

      Catch ex As Exception
         MELRADEX_AssertErrAttach(ex)
         Throw
      Finally
         cMELRADEX.MELRADEX_RoutinePop(EntryTrace)
         m_LockUNCPathConnections.ReleaseMutex()
      End Try
   End Sub
   ''' <summary>
   ''' Releases every connection held by the job, whatever thread used it. The job id is removed
   ''' from each entry, and entries with no jobs left are removed and disconnected by PathKey.
   ''' Unlike ReleaseThreadConnections, it neither checks thread ids nor changes
   ''' JobState.HasUNCConnections.
   ''' </summary>
   Private Sub ReleaseUNCConnections(JobId As Guid)
      Dim EntryTrace As Integer
      Try
         EntryTrace = cMELRADEX.MELRADEX_RoutinePush(ModuleName & String.Format(".ReleaseUNCConnections JobId={0}", JobId), MELRADEXCommon.EventLogEntryTrace.EnterExit)

         m_LockUNCPathConnections.WaitOne()
         Dim uncRemoved As New List(Of UNCPathConnection)
         For i As Integer = m_UNCPathConnections.Count - 1 To 0 Step -1
            Dim UNCConn As UNCPathConnection = m_UNCPathConnections.Values(i)
            If UNCConn.JobIds.Remove(JobId) Then
               If UNCConn.JobIds.Count = 0 Then
                  m_UNCPathConnections.Remove(UNCConn.PathKey)
                  uncRemoved.Add(UNCConn)
               End If
               ' Same test as above; this block only logs the release that is about to happen.
               If UNCConn.JobIds.Count = 0 Then
                  If cMELRADEX.cMELRADEXLog.LogIsActive Then
                     cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("ReleaseUNCConnections UNC Connection={0} will be released", UNCConn.PathKey), True, True)
                  End If
               End If
            End If
         Next
         'Processing disconnects could take a while, so do the actual disconnect outside the
         ' m_UNCPathConnections collection lock. Perhaps, finding a UNC connection not being 
         ' disconnected would be good.
         For Each uncRem As UNCPathConnection In uncRemoved
            'Potentially do asynchronous disconnect, here because we only have players from one WCF session in the dictionary
            Dim ServerInfo As New MELRADEXServerInfo
            ' The mutex taken above is released only in Finally, after these disconnects have
            ' finished.
            ServerInfo.Disconnect(uncRem.PathKey)
         Next

      Catch ex As Exception
         MELRADEX_AssertErrAttach(ex)
         Throw
      Finally
         cMELRADEX.MELRADEX_RoutinePop(EntryTrace)
         m_LockUNCPathConnections.ReleaseMutex()
      End Try
   End Sub

   ''' <summary>
   ''' Registers a CopyBlockTask under its origin task id, the key ProcessReceivedRequest uses to
   ''' route copy blocks. Dictionary.Add throws on a duplicate id, and that error is attached and
   ''' rethrown.
   ''' </summary>
   Friend Sub AddCopyBlockTask(CopyTask As CopyBlockTask)
      Dim EntryTrace As Integer
      Try
         EntryTrace = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".AddCopyBlockTask", MELRADEXCommon.EventLogEntryTrace.EnterExit)

         SyncLock m_CopyBlockTasksForRemotes
            m_CopyBlockTasksForRemotes.Add(CopyTask.OriginFileTaskId, CopyTask)
            If cMELRADEX.cMELRADEXLog.LogIsActive Then
               cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Created new CopyBlockTask for FileTaskId={0}, m_CopyBlockTasksForRemotes.Count={1:n0}", CopyTask.OriginFileTaskId, m_CopyBlockTasksForRemotes.Count), True, True)
            End If
         End SyncLock

      Catch ex As Exception
         MELRADEX_AssertErrAttach(ex)
         Throw
      Finally
         cMELRADEX.MELRADEX_RoutinePop(EntryTrace)
      End Try

   End Sub

   ''' <summary>
   ''' Returns the task registered for the origin id, or Nothing when none exists. The result is
   ''' assigned inside the lock and returned after the trace pop.
   ''' </summary>
   Friend Function GetCopyBlockTask(OriginTaskId As Guid) As CopyBlockTask
      Dim EntryTrace As Integer
      Dim CopyBlockTask As CopyBlockTask = Nothing
      Try
         EntryTrace = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".GetCopyBlockTask", MELRADEXCommon.EventLogEntryTrace.EnterExit)

         SyncLock m_CopyBlockTasksForRemotes
            Dim CopyTask As CopyBlockTask = Nothing
            If m_CopyBlockTasksForRemotes.TryGetValue(OriginTaskId, CopyTask) Then
               CopyBlockTask = CopyTask
               If cMELRADEX.cMELRADEXLog.LogIsActive Then
                  cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Returning CopyBlockTask for {0}", OriginTaskId), True, True)
               End If
            Else
               If cMELRADEX.cMELRADEXLog.LogIsActive Then
                  cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("CopyBlockTask for {0} not found", OriginTaskId), True, True)
               End If
            End If
         End SyncLock

      Catch ex As Exception
         MELRADEX_AssertErrAttach(ex)
         Throw
      Finally
         cMELRADEX.MELRADEX_RoutinePop(EntryTrace)
      End Try
      Return CopyBlockTask
   End Function

   Friend Sub CreateAnyNeededCopyBlockTask(Request As FileTaskRequest, JobState As JobStateItem)
      'This is the exception case. We normally create the CopyBlockTask when we process 
      ' the originating task, but in a DR relocation scenario can be created here. We are
      ' ensuring blocks being resent => CopyBlocks not treated as if from the destination
      SyncLock m_CopyBlockTasksForRemotes
         ' The check and the add happen under one lock, so concurrent calls for the same origin id
         ' create at most one task, and repeated calls do nothing.
         If m_CopyBlockTasksForRemotes.ContainsKey(Request.OriginFileTaskId) Then
            Return
         End If

         ' The new task reports its completed requests through FileTaskRequestComplete, the same
         ' route the not-found reply above takes.
         Dim CopyBlockTask As New CopyBlockTask(Request.OriginFileTaskId, Request.JobDisplayId,
                                       Sub(Req) FileTaskRequestComplete(Req), Nothing, Request.JobId, JobState, Request)
         m_CopyBlockTasksForRemotes.Add(Request.OriginFileTaskId, CopyBlockTask)
         If cMELRADEX.cMELRADEXLog.LogIsActive Then
            cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("CreateAnyNeededCopyBlockTask created new CopyBlockTask for OriginFileTaskId={0}, m_CopyBlockTasksForRemotes.Count={1:n0}", Request.OriginFileTaskId, m_CopyBlockTasksForRemotes.Count), True, True)
         End If
      End SyncLock
   End Sub

#End Region

#Region "Public Functions"
   ''' <summary>
   ''' An unknown id is ignored. Errors are reported through MELRADEX_AssertNotify and not thrown to
   ''' the caller.
   ''' </summary>
   Public Sub FileTaskDisposed(TaskId As Guid) Implements IFileIOService.FileTaskDisposed
      Try
         SyncLock LockFileTaskPool
            Dim checkTask As FileTask = Nothing
            ' An id that was already removed is skipped. The pool count is logged after the
            ' removal.
            If m_FileTaskPool.TryGetValue(TaskId, checkTask) Then
               m_FileTaskPool.Remove(TaskId)
               If cMELRADEX.cMELRADEXLog.LogIsActive Then
                  cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Released FileTaskPool item. m_FileTaskPool.Count={0:n0}", m_FileTaskPool.Count), True, True)
               End If
            End If
         End SyncLock

      Catch ex As Exception
         MELRADEX_AssertNotify(ex)
      End Try
   End Sub

   Public Function FileIOResponseViaServiceWithReply(Request As FileTaskRequest) As FileTaskRequestReply _
   Implements IFileIOService.FileIOResponseViaServiceWithReply
      Dim FileRequestReply As FileTaskRequestReply = Nothing
      ' Handled by the same private routine as the one-way operation, with IsOneWay False.
      FileIOResponseViaService(Request, False)
      Return FileRequestReply
   End Function
   Public Sub FileIOResponseViaService(Request As FileTaskRequest) Implements IFileIOService.FileIOResponseViaService
      FileIOResponseViaService(Request, True)
   End Sub

   Private Sub FileIOResponseViaService(Request As FileTaskRequest, IsOneWay As Boolean)
      Try
         ' Requests that arrive without an order get the next value of the shared counter
         ' s_RequestOrder and the current UTC time, while requests that already have an order keep
         ' theirs. These are the RequestOrder and WhenToProcess values logged when a request is
         ' dequeued.
         If Request.RequestOrder = 0 Then
            Request.RequestOrder = Interlocked.Increment(FileTaskRequest.s_RequestOrder)
            Request.WhenToProcess = DateTime.UtcNow
         End If
         cMELRADEX.LogTaskId = Request.JobDisplayId
         Dim SourceComputer As String = "", SourceSessionId As String = ""
         ' ExtractHeaderValues fills in the source computer and session id from the request's
         ' SourceId; here they feed only the log line.
         Dim ServiceItem As ComServiceItem = ExtractHeaderValues(Request.SourceId, SourceSessionId, SourceComputer)
         If cMELRADEX.cMELRADEXLog.LogIsActive Then
            cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("SourceMachine={0}, SourceId={1}, SessionId={2}, RequestId={3}",
                                                 SourceComputer, Request.SourceId, SourceSessionId, Request.RequestId), True, True)
         End If
         cMELRADEX.TraceCPUUsageForProcess()

         'Request processing if it was a one-way operation can return here
         'Return the request to the caller
         SyncLock m_JobStates
            Dim requestingJob As JobStateItem = Nothing
            ' Marks the job as recently referenced, matching the refresh in
            ' ProcessReceivedRequest; unknown jobs are skipped.
            If m_JobStates.TryGetValue(Request.JobId, requestingJob) Then
               requestingJob.LastJobReference = DateTime.UtcNow
            End If
         End SyncLock
         ' Queued on the service set for further processing. Exceptions anywhere above are
         ' reported through MELRADEX_AssertNotify and not thrown back to the caller.
         m_ServiceSet.EnqueueFileIOResponse(Request)

      Catch ex As Exception
         MELRADEX_AssertNotify(ex)
      End Try
   End Sub

#End Region

#End Region


End Class
