Option Strict On
Option Explicit On

Imports System.Collections.ObjectModel
Imports SPIClientConfigLib

Partial Module SyncEndpointGlobals

    ''' <summary>
    ''' Invoked asynchronously when the status of a connection changes to connected and the chance the local scheduler agent may be running. 
    ''' Invoked when the WCF connection channel to the scheduler service faults after we are finished with it.
    ''' If not already connected, or if not connected within X seconds, this will attempt to reconnect to the scheduler via WCF.
    ''' Ignored if the WCF connection is already connected to the scheduler.
    ''' </summary>
    ''' <param name="ServiceItem">The COM service item to connect to</param>
    ''' <param name="OnlyIfNew">True to only attempt to connect if does not already contain a corresponding item in the g_Servers array whose corresponding scheduler is running.</param>
    ''' <returns>True if task was started successfully</returns>
    Friend Function ConnectToScheduler(ServiceItem As SPIComServiceSetLib.ComServiceItem, OnlyIfNew As Boolean, MarkAsScheduler As Boolean) As Boolean
        ' Stays False unless the worker task is actually started.
        ConnectToScheduler = False
        Dim Routine As Integer
        Try
            Routine = cSPI.SPI_RoutinePush("SyncEndpointGlobals.ConnectToScheduler", -2)
            LockDBUpdates()

            Dim SchedItem As SchedulerServiceItem = Nothing
            For Each sitem In g_Servers
                ' Matching is by reference to the same ComServiceItem instance, not by name.
                If sitem.ComService Is ServiceItem Then
                    SchedItem = sitem
                    ' A matching entry is skipped only when its scheduler is both running and
                    ' licensed. Otherwise the existing entry is reused for a new attempt.
                    If OnlyIfNew AndAlso sitem.SchedulerRunning AndAlso sitem.Licensed Then
                        If cSPI.cSPILog.LogIsActive Then
                            cSPI.cSPILog.InsertMsg($"Ignoring event for {sitem.DisplayName} since OnlyIfNew=True and SchedulerRunning and Licensed.", True, True)
                        End If
                        g_ConnectingToScheduler = False
                        Exit Function
                    End If
                    Exit For
                End If
            Next
            If SchedItem Is Nothing Then
                Dim NewConfig = ServiceSet.clsSPIComConfig.FindOrCreateServiceConfig(ServiceItem.ComServerName, "",
                PelneVex.MFTEnums.AgentConfig_Flags.Defaulted,
                SPIComConfigLib.BindingTypes.WcfIPCDuplex,
                SPIComConfigLib.EncryptionTypes.Both, 0,
                PelneVex.MFTEnums.Server_ServiceConfigsFlags.None)
                If MarkAsScheduler Then
                    NewConfig.Flags =
                    NewConfig.Flags Or PelneVex.MFTEnums.Server_ServiceConfigsFlags.Flg_ScheduleSync
                End If
                SchedItem = New SchedulerServiceItem(NewConfig, ServiceItem)
                ' The ObservableCollection is rebuilt from a sorted copy so the bound list stays
                ' ordered by SchedulerServiceItem's comparison. The sort happens on the copy,
                ' never on the collection itself.
                Dim NewList = New List(Of SchedulerServiceItem)(g_Servers)
                NewList.Add(SchedItem)
                NewList.Sort()
                g_Servers.Clear()
                For Each newitem In NewList
                    g_Servers.Add(newitem)
                Next
            End If
            ' NextConnectionAttempt is in UTC. The worker sets it 3 minutes ahead, so requests
            ' arriving during or shortly after an attempt are ignored here.
            If ServiceItem.HasScheduler AndAlso DateTime.UtcNow >= SchedItem.NextConnectionAttempt Then
                ConnectToScheduler = True
                ' The worker takes g_LockDBUpdates again on its own thread, and this call releases
                ' its hold in the Finally after the task is started. g_ConnectingToScheduler is
                ' cleared on every path that does not start the worker, and the worker clears it
                ' when it finishes.
                g_SchedConnectTask = Task.Factory.StartNew(Sub() ConnectToSchedulerWorker(SchedItem))
            Else
                If cSPI.cSPILog.LogIsActive Then
                    cSPI.cSPILog.InsertMsg($"Ignoring event. HasScheduler={ServiceItem.HasScheduler}, NextConnectionAttempt.ToLocalTime={SchedItem.NextConnectionAttempt.ToLocalTime}", True, True)
                End If
                g_ConnectingToScheduler = False
            End If
        Catch ex As Exception
            SPI_AssertErrAttach(ex, "", "")
            g_ConnectingToScheduler = False
        Finally
            cSPI.SPI_RoutinePop(Routine)
            ' Runs on every path, including the early Exit Function for an ignored event, so the
            ' mutex taken by LockDBUpdates is always released.
            g_LockDBUpdates.ReleaseMutex()
        End Try
    End Function

    Private Sub ConnectToSchedulerWorker(SchedItem As SchedulerServiceItem)
        Dim Routine As Integer
        Try
            Routine = cSPI.SPI_RoutinePush("SyncEndpointGlobals.ConnectToSchedulerWorker", -2)
            LockDBUpdates()
            ' The window is moved forward before the shutdown check, so even an aborted attempt
            ' blocks new attempts from ConnectToScheduler for 3 minutes.
            SchedItem.NextConnectionAttempt = DateTime.UtcNow.AddMinutes(3)      'Disable other conenct attempts until this one finishes plus a window.

            If SyncEndpointWindow.ShutDown Then Exit Sub

            Dim SubscribeRqst As New SPIFileIOShared.SubscribeRequest()
            With SubscribeRqst
                .RequestId = Guid.NewGuid()
                .DBGuid = Guid.Empty  'We are asking to be notified of any status change 
                .DetailsNeeded = SPIFileIOShared.SubscribeRequest.StatusDetailFlags.DetailCommServices Or
                        SPIFileIOShared.SubscribeRequest.StatusDetailFlags.DetailSchedulerInfo Or
                        SPIFileIOShared.SubscribeRequest.StatusDetailFlags.DetailInstanceInfo
                ' The DetailMFTMon detail is requested only when this entry is the local service
                ' item.
                If SchedItem.ComService Is ServiceSet.LocalServiceItem Then
                    .DetailsNeeded = .DetailsNeeded Or
                                SPIFileIOShared.SubscribeRequest.StatusDetailFlags.DetailMFTMon
                End If

                .JobId = Guid.Empty 'All jobs
                .RequestorGroups = ""
            End With

            'We are going to agressively subscribe for status on all agents in the group regardless of status.
            'We will check whether the scheduler service on the other side is running and ignore the status until it is.
            Try
                'We must make the call syncronously so we can detect an authentication failure.
                'Otherwise we will just keep re-trying 3 minutes after the attempt even if the credentials are wrong.
                'Fortunately a syncronous call simply returns success immediately if it is already subscribed.
                SchedItem.ToolTipMessage = ""
                ' Both flags are cleared before the call and set again only if StatusSubscribe
                ' returns without throwing. A failed subscribe therefore leaves Licensed False,
                ' which stops the job download at the check below.
                SchedItem.Licensed = False
                SchedItem.ConfiguredOnServer = False
                SchedItem.ComService.StatusSubscribe(SubscribeRqst)
                SchedItem.Licensed = True
                SchedItem.ConfiguredOnServer = True
                If Len(SubscribeRqst.RequestorGroups) > 0 Then 'This parameter is overloaded. If filled in, it contains a return string instead of an input string.
                    SchedItem.ToolTipMessage += vbCrLf & SubscribeRqst.RequestorGroups
                End If
                'In order to change the connection status of the local scheduler we must be subscribed first.
                'Fire the initial event needed to be sure the local schedulers start runnung.
                If Not SchedItem.ReportedAsConnected Then
                    ' The balloon shows once per change to connected. The flag is reset on a
                    ' failed subscribe so the next success reports again.
                    SchedItem.ReportedAsConnected = True
                    If SyncEndpointGlobals.g_WarnConnectionChanges Then g_ClientConfig.DisplayBalloonTip(String.Format(SPI_Msg(6192), SchedItem.ComService.DisplayName(False)),
                                g_SyncEndpointWindow.PopUpDisplayTime, SPI_Msg(5355), System.Windows.Forms.ToolTipIcon.Info, BalloonTip.TipTypes.ConnectStateChanged, "")
                End If
            Catch ex As Exception
                cSPI.SPI_ErrAttach(0, "", True, False, -1, False, DorleTra.MELRADEXCommon.EventSeverity.Event_None, DorleTra.MELRADEXCommon.EventCategory.None, ex, "")
                SchedItem.ReportedAsConnected = False
                SchedItem.ToolTipMessage = String.Format(SPI_Msg(5717),
                                        SchedItem.ComService.DisplayName(False)) & DorleTra.MELRADEXException.MELRADEX_ExceptionMessage(ex)
                If g_WarnConnectionChanges Then g_ClientConfig.DisplayBalloonTip(SchedItem.ToolTipMessage,
                      g_SyncEndpointWindow.PopUpDisplayTime, SPI_Msg(5357), System.Windows.Forms.ToolTipIcon.Warning, BalloonTip.TipTypes.ConnectStateChanged, "")
            End Try

            'Stop processing if there was a problem
            'Or commands to the client will be ignored.
            If SyncEndpointWindow.ShutDown Then
                Exit Sub
            End If

            g_SyncEndpointWindow.Dispatcher.BeginInvoke(Sub()
                                                            SchedItem.ComService.CheckConnectState()
                                                        End Sub)

            ' ScheduleId 0 asks for all current jobs rather than one schedule.
            If SchedItem.ComService.StatusConnected AndAlso SchedItem.Licensed AndAlso SchedItem.ComService.HasScheduler Then
                'Now that we are subscribed,retrieve job definitions from the remote scheduler to make sure if we have adequate info 
                'to send an error report in case we cannot execute a current job due to the scheduler agent or service not running.
                'This will also make sure no scheduler runs after we have deleted information about a job because
                'it may have been started from a remote monitor and deleted on the remote machine before we connected.
                'This will not remove jobs created after we end our connection to the remote scheduler because we were disconnected from the remote machine.
                GetJobDefinitionsAndExecute(SchedItem.ComService, SchedItem, 0)
            End If
            g_SyncEndpointWindow.Dispatcher.BeginInvoke(Sub()
                                                            g_SyncEndpointWindow.SetAppStatusIcon()
                                                        End Sub)

        Catch ex As Exception
            'Don't call cSPI.SPI_ErrAttach. Normal error situation
            SPI_AssertErrAttach(ex, "", "")
        Finally
            cSPI.SPI_RoutinePop(Routine)
            g_LockDBUpdates.ReleaseMutex()
            g_ConnectingToScheduler = False
            cSPI.ThreadRelease()
        End Try
    End Sub

    ''' <summary>
    ''' Invoked when a new subscription is forwarded to us for a machine running the scheduler service.
    ''' Also performed just after subscribing to a scheduler on another machine.
    ''' Try to execute the job command on the local machine, or forward it to another machine if necessary
    ''' </summary>
    ''' <param name="ComServiceItem">The COM service item running the scheduler service the subscription is being forwarded from.</param>
    ''' <param name="SchedItem">The scheduler service item containing info status info we give to the user about the remote scheduler</param>
    ''' <param name="ScheduleId">The schedule record ID of a specific job we want to execute. If zero, retrieve all current jobs and start them all.</param>
    Private Sub GetJobDefinitionsAndExecute(ComServiceItem As SPIComServiceSetLib.ComServiceItem, SchedItem As SchedulerServiceItem, ScheduleId As Integer)
        Dim Routine As Integer
        ' Static, so it is shared by every call. The Finally clears it after the first call
        ' however that call ends, including an early Exit Sub, so an ignored first call still uses
        ' up the first-start minimum delay.
        Static FirstStart As Boolean = True  'True if this is the first call after this program has started
        Try
            'No need to lock this as this agent already locks the DB
            'This downloads the job commands to our local database from the server and tries to execute any new jobs
            Routine = cSPI.SPI_RoutinePush("SyncEndpointGlobals.GetJobDefinitionsAndExecute", -2)

            SyncLock g_UtilityLock
                ' Only one scheduler agent supplies the job list at a time. While
                ' m_ActiveSchedulerAgent is set, a call for a different agent exits here without
                ' touching jobs.
                If m_ActiveSchedulerAgent IsNot Nothing AndAlso ComServiceItem IsNot m_ActiveSchedulerAgent Then
                    'Shouldn't happen. Can happen if we rely on the user status in the list of servers from another process.
                    If cSPI.cSPILog.LogIsActive Then
                        cSPI.cSPILog.InsertMsg($"Ignoring attempt to get jobs from {ComServiceItem.DisplayName(False)} since we are already reciving jobs from {m_ActiveSchedulerAgent.DisplayName(False)}. ", True, True)
                    End If
                    Exit Sub
                End If
                ' The agent is claimed before the running-job check, so a call that then exits
                ' because the job is already running still leaves this agent as the active one.
                m_ActiveSchedulerAgent = ComServiceItem

                'Don't start a job if the specific job is already running
                If ScheduleId <> 0 Then
                    For Each runjob In g_MonitorJobs
                        If runjob.ScheduleId = ScheduleId AndAlso runjob.IsRunning Then
                            'Assume default operating parameter=only start jobs when first starting this program
                            'This will break if a specified job is reset due to an error, but the job is subsequently re-started
                            'by the server for this reason, but that is better than repeatedly executing the same job
                            If cSPI.cSPILog.LogIsActive Then
                                cSPI.cSPILog.InsertMsg($"Ignoring event because the job is already running. ", True, True)
                            End If
                            Exit Sub
                        End If
                    Next
                End If
            End SyncLock

            ' The Finally always resets this flag, so early exits during the delay or at shutdown
            ' do not leave jobs shown as pending.
            SchedItem.JobStartsArePending = True
            g_SyncEndpointWindow.Dispatcher.BeginInvoke(Sub()
                                                            g_SyncEndpointWindow.SetAppStatusIcon()
                                                        End Sub)

            'End all current jobs before we retrieve new job definitions incase there are trequenctly asked to end jobs being run on other servers.
            'This will prevent us from trying to end a job after we deleted the job details.
            'Create a copy of the list since J.Cancel will remove items from the list as it exits.
            'Don't hold the lock just while we are executing the cancel statement because J.Cancel will grab the lock again
            Dim DoneJobs As New List(Of MonitorJob)
            ' Each pass restarts the scan under the lock and takes the first running job not yet
            ' in DoneJobs, then cancels it outside the lock. DoneJobs makes every job visited once
            ' even though Cancel changes g_MonitorJobs, and the loop ends when a full scan finds
            ' no unvisited running job.
            Do
                Dim FirstJob As MonitorJob = Nothing
                SyncLock g_UtilityLock
                    For Each J In g_MonitorJobs      'cancels job
                        If DoneJobs.Contains(J) Then Continue For
                        DoneJobs.Add(J)
                        If J.IsRunning Then 'if job is already done just remove its entry from the list
                            FirstJob = J
                            Exit For
                        End If
                    Next
                End SyncLock
                If FirstJob Is Nothing Then Exit Do
                FirstJob.Cancel()
            Loop

            'This second timestamp delay is needed because when stopping and starting the scheduler service (not agent)
            'the scheduler agent getting stopped and starter waits to make sure
            'all shemas are loaded before removing or restoring existing schedules.
            Dim WaitTime = DateTime.UtcNow.AddMinutes(5)
            While DateTime.UtcNow < WaitTime
                Dim result As Object = Nothing
                cAdoNet.ExecuteCmd("Select count(*) from Schedules where (Status <> 'H' and Status <> 'R') ",
                          CommandType.Text, 600, Nothing, Nothing, result, True)
                If result Is Nothing OrElse CInt(result) = 0 Then Exit While
                cSPI.MELRADEX_Sleep(2000, False)
            End While

            SyncLock g_UtilityLock
                ' Cleared only after every running job has been cancelled and the schedules have
                ' settled or timed out.
                g_MonitorJobs.Clear()
            End SyncLock

            'Wait additional time on start up to give other servers to get results first
            'and give any local schedulers to start
            Dim Status = ComServiceItem.StatusGetServiceStatus()
            ' JobRequestDelay is in seconds, one sleep of 1000 ms per unit. A server value of 0 is
            ' replaced by a random delay from 5 to 300. On the first call any value under 10 is
            ' raised to 10, for example 3 becomes about 10 seconds.
            If Status.JobRequestDelay = 0 Then Status.JobRequestDelay = cSPI.GetRandomNumber(5, 300)
            If FirstStart AndAlso Status.JobRequestDelay < 10 Then Status.JobRequestDelay = 10
            ' SPI_TerminateProgram is checked once a second, so a long delay does not hold up
            ' program exit.
            For x = 1 To Status.JobRequestDelay
                If cSPI.MELRADEX_TerminateProgram Then Exit Sub
                cSPI.MELRADEX_Sleep(1000, False)
            Next

            'Get a copy of the command schedule(s).
            'This will both try to start a new job or just download schedules from another machine
            Dim CommandRqst As New SPIFileIOShared.CommandRequest
            CommandRqst.RequestId = Guid.NewGuid()
            CommandRqst.CommandType = SPIFileIOShared.CommandRequest.CommandTypes.LoadScheduleJobs
            CommandRqst.RequestorGroups = GetClientSecurityGroups()
            CommandRqst.RequestorMachine = DorleTra.MachineName.LocalMachine.ComputerName
            ' The reply comes back in the same CommandRqst: ExData is set on error, and
            ' CommandText holds the schedules on success.
            ComServiceItem.StatusSendCommand(CommandRqst)
            If SyncEndpointWindow.StartingShutDown Then Exit Sub
            If CommandRqst.ExData IsNot Nothing Then  'A resulting error happened
                Dim ev = CommandRqst.ExData.CreateSPIException(cSPI)
                SchedItem.ConfiguredOnServer = False
                ' Only an error whose message contains "Scheduler" marks the scheduler as not
                ' running and not licensed. Any other error leaves both True and only clears
                ' ConfiguredOnServer.
                If ev.Message.Contains("Scheduler") Then
                    SchedItem.SchedulerRunning = False
                    SchedItem.Licensed = False
                Else
                    SchedItem.SchedulerRunning = True
                    SchedItem.Licensed = True
                End If
                SchedItem.ToolTipMessage = DorleTra.MELRADEXException.MELRADEX_ExceptionMessage(ev)
                g_ClientConfig.DisplayBalloonTip(SchedItem.ToolTipMessage,
                g_SyncEndpointWindow.PopUpDisplayTime, SPI_Msg(6284), System.Windows.Forms.ToolTipIcon.Error, BalloonTip.TipTypes.ConnectStateChanged, "")
            Else
                SchedItem.ToolTipMessage = ""
                ' An empty CommandText with no error means the scheduler is not added to the
                ' service or the service is not running.
                If Not String.IsNullOrEmpty(CommandRqst.CommandText) Then 'The schedule ID will be stored in the id parameter
                    SchedItem.SchedulerRunning = True
                    SchedItem.Licensed = True
                    SchedItem.ConfiguredOnServer = True
                    'This will also start the job and make sure it starts immediately if it is due to start.
                    UpdateJobDefinitionsAndLaunch(CommandRqst)
                Else 'Sechduler not added to the service or service not running
                    SchedItem.SchedulerRunning = False
                    SchedItem.Licensed = False
                    SchedItem.ConfiguredOnServer = False
                    SchedItem.ToolTipMessage = String.Format(SPI_Msg(6285),
                                             ComServiceItem.DisplayName(False))
                    g_ClientConfig.DisplayBalloonTip(SchedItem.ToolTipMessage,
                                                         g_SyncEndpointWindow.PopUpDisplayTime, SPI_Msg(6286), System.Windows.Forms.ToolTipIcon.Info, BalloonTip.TipTypes.ConnectStateChanged, "")
                End If
            End If
            g_SyncEndpointWindow.Dispatcher.BeginInvoke(Sub()
                                                            g_SyncEndpointWindow.UpdateJobStatusesAndRoot()
                                                        End Sub)
            g_SyncEndpointWindow.Dispatcher.BeginInvoke(Sub()
                                                            g_SyncEndpointWindow.SetAppStatusIcon()
                                                        End Sub)

        Catch ex As Exception
            SPI_AssertErrAttach(ex, "", "")
        Finally
            SchedItem.JobStartsArePending = False
            FirstStart = False
            cSPI.SPI_RoutinePop(Routine)
        End Try
    End Sub

    Public Function GetClientSecurityGroups() As String
        Dim Routine As Integer
        Try
            Routine = cSPI.SPI_RoutinePush("SyncEndpointGlobals.GetClientSecurityGroups", -2)
            Return ""
        Catch ex As Exception
            SPI_AssertErrAttach(ex, "", "")
            Throw
        Finally
            cSPI.SPI_RoutinePop(Routine)
        End Try
    End Function

End Module
