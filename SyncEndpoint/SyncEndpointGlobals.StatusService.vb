Imports MELRADEXClientConfigLib
Imports DorleTra
Imports MELRADEXCommonSource
Imports MELRADEXComServiceSetLib
Imports SyviRel
Imports PelneVex
Imports MELRADEXFileIOShared
Imports GalbeTec
Imports SyncCommonLib
Imports SyncUtilLib

Partial Module SyncEndpointGlobals

#Region "Scheduler Connect Support"
    ''' <summary>
    ''' This function subscribes to the Status service residing on the local machine so that we can
    ''' get status change event notifications. We try each time the function is called (every minute basically).
    ''' The idea is that while we are installing this the services will be stopped and installed, then started.
    ''' While they are starting up, the DLL will not be registered so this code will fail. As soon as the services
    ''' are started, we can subscribe to the Status service. If the Status service restarts, we will be unaware
    ''' so we will still be getting Heartbeats but we will not be getting status objectChanges. When the service
    ''' stops, we lose our subscription and this code can setup a new subscription when the service is restarted.
    ''' </summary>
    Friend Function ConnectToLocalStatusService(ForceNewSubscription As Boolean) As Boolean
        Dim SubscribeRequest As SubscribeRequest
        ' Static, so it keeps its value across calls. It starts True so that the first successful
        ' connect logs nothing. Message 5501 is logged only on the first success after a failure
        ' has set this to False.
        Static RegistrationComplete As Boolean = True
        Dim RoutineId As Integer

        ' When already connected, no new subscription is made unless ForceNewSubscription is True.
        If ServiceSet.LocalServiceItem.StatusConnected AndAlso ForceNewSubscription = False Then
            ConnectToLocalStatusService = True
            Exit Function
        End If

        ConnectToLocalStatusService = False
        Try
            RoutineId = cMELRADEX.MELRADEX_RoutinePush("SyncEndpointGlobals.ConnectToLocalStatusService", -2)

            Dim RetVal As MELRADEXException = Nothing

            If Not ServiceSet.LocalServiceItem.StatusConnectToService(RetVal) Then
                RegistrationComplete = False
                RetVal.AddMessagePrefix(MELRADEX_Msg(5500))
                cMELRADEX.MELRADEX_LogEvent(MELRADEXException.MELRADEX_ExceptionMessage(RetVal), EventLogEntryType.Information, 0)
            Else
                'It worked, if this is the first time since we failed we will generate an event log
                If RegistrationComplete = False Then
                    cMELRADEX.MELRADEX_LogEvent(MELRADEX_Msg(5501), EventLogEntryType.Information, 0)
                End If

                RegistrationComplete = True
            End If

            ' The result reflects only the connect outcome. Errors from the subscribe below do not
            ' change it.
            ConnectToLocalStatusService = RegistrationComplete

            ' Now subscribe to the status service to get change event notifications and current status data.
            If RegistrationComplete Then

                SubscribeRequest = New SubscribeRequest()
                SubscribeRequest.RequestId = Guid.NewGuid()
                SubscribeRequest.DBGuid = g_LocalDBGuid
                ' The flags are combined with Or, so one subscription asks for schedule, job and
                ' exec detail together.
                SubscribeRequest.DetailsNeeded = SubscribeRequest.StatusDetailFlags.ScheduleDetail Or
                                                 SubscribeRequest.StatusDetailFlags.JobDetail Or SubscribeRequest.StatusDetailFlags.ExecDetail
                SubscribeRequest.JobId = Guid.Empty
                SubscribeRequest.RequestorGroups = GetClientSecurityGroups()

                ' There is a bug in the status subscribe code when multiple clients try subscribing at exactly the same time
                ' Because our status subscription request is still result in an error (even though it works correctly, only the first request is an error)
                ' ignoring the subscription, eventually we settle down so we will just ignore the error result here
                Try
                    ' A failed subscribe is only logged and the function still returns True. Later
                    ' calls exit early while StatusConnected stays True, so the subscribe is only
                    ' retried when ForceNewSubscription is passed or the connection drops.
                    ServiceSet.LocalServiceItem.StatusSubscribe(SubscribeRequest)
                Catch ex As Exception
                    ' We can ignor the result and wait for the next minute pop called.
                    cMELRADEX.MELRADEX_LogEvent($"Unable to communicate with the Status service on '{ServiceSet.LocalServiceItem.DisplayName(False)}'. " & vbNewLine &
                                      MELRADEXException.MELRADEX_ExceptionMessage(ex),
                                      EventLogEntryType.Information, 0)
                End Try

            End If

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Nothing, "", "")
        Finally
            cMELRADEX.MELRADEX_RoutinePop(RoutineId)
        End Try

    End Function


    ''' <summary>
    ''' Get the Security Identifier (SID) for the local machine,
    ''' </summary>
    Friend Function GetLocalMachineSID() As String
        Dim Win32Err As Integer
        Dim RoutineId As Integer

        ' The result stays "" if an exception is thrown before the call returns.
        GetLocalMachineSID = ""
        Try
            RoutineId = cMELRADEX.MELRADEX_RoutinePush("SyncEndpointGlobals.GetLocalMachineSID", -2)

            ' Win32Err is only reported when logging is active. The returned string is passed back
            ' whatever its value.
            GetLocalMachineSID = cMELRADEX.MELRADEX_GetLocalComputerSID(Win32Err)
            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                If Win32Err <> 0 Then
                    cMELRADEX.cMELRADEXLog.InsertMsg($"Error obtaining local machine SID - {Win32Err}", True, True)
                Else
                    cMELRADEX.cMELRADEXLog.InsertMsg($"Local machine SID is: {GetLocalMachineSID}", True, True)
                End If
            End If

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Nothing, "", "")
        Finally
            cMELRADEX.MELRADEX_RoutinePop(RoutineId)
        End Try
    End Function

    ''' <summary>
    ''' Process an incoming Commands byfrom an agent (i.e. SyncServer Configuration Editor, SyncDBEditor, etc.)
    ''' </summary>
    Private Sub ServiceSet_StatusCommand(CommandRequest As CommandRequest, ComServiceId As Guid) Handles ServiceSet.StatusCommand
        ' Not implemented here - not needed
        Dim RoutineId As Integer

        Try
            ' Commands are accepted and ignored. Only the push and pop are done, so the trace
            ' stack stays balanced.
            RoutineId = cMELRADEX.MELRADEX_RoutinePush("SyncEndpointGlobals.ServiceSet_StatusCommand", -2)

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Nothing, "", "")
        Finally
            cMELRADEX.MELRADEX_RoutinePop(RoutineId)
        End Try
    End Sub


    ''' <summary>
    ''' Status Change Event (change to Status object or NotificationObject). All clients
    ''' are subscribed to the Scheduler service and will receive notification of StatusObject
    ''' changes from all Schedulers this client is connected to. These are routed to the appripriate
    ''' Sync DB (either updates to the local DB from local agent or from/to the remote DB. Note
    ''' that the local DB contains status/notification objects for ALL sync processes connected
    ''' to the local scheduler. Updates to the remote DB have to be filtered so that no objects
    ''' accessable to a user of this client are updated.
    ''' </summary>
    ''' <param name="ObjectChange"></param>
    ''' <param name="ComServiceId"></param>
    Private Sub ServiceSet_StatusObjectChange(ObjectChange As ObjectChange, ComServiceId As Guid) Handles ServiceSet.StatusObjectChange
        Dim ProcLevel As Integer

        Try
            ProcLevel = cMELRADEX.MELRADEX_RoutinePush("SyncEndpointGlobals.ServiceSet_StatusObjectChange", -2)
            ' Exit Sub inside Try still runs Finally, so RoutinePop always balances the
            ' RoutinePush above.
            If SyncEndpointWindow.ShutDown Then Exit Sub

            Dim ComServiceItem = ServiceSet.Item(ComServiceId)

            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                cMELRADEX.cMELRADEXLog.InsertMsg($"ComServiceId={ComServiceId.ToString}, ReportingAgent={ComServiceItem.DisplayName(False)}" & vbNewLine &
                                       ObjectChange.ToString,
                                       True, True)
            End If

            ' Make sure we know where this object comes from!
            If ObjectChange.DBGuid <> g_LocalDBGuid AndAlso
                    (ObjectChange.DBGuid <> g_RemoteDBGuid) Then
                ' Changes whose DBGuid matches neither the local DB nor the remote DB are dropped
                ' before any routing.
                If cMELRADEX.cMELRADEXLog.LogIsActive Then
                    cMELRADEX.cMELRADEXLog.InsertMsg($"Ignoring object change from unknown DBGuid={ObjectChange.DBGuid.ToString}", True, True)
                End If
                Exit Sub
            End If


            ' Status changes from the local DB are applied locally (to update screens)
            ' Because the local agent updates the local Sync database directly, we don't need
            ' to synchronize the database here as it will be handled with any group related
            ' table changes.
            If (ComServiceItem Is ServiceSet.LocalServiceItem) AndAlso
               (ObjectChange.DBGuid = g_LocalDBGuid) Then
                ' Change is on the local DB
                ' Update the monitored jobs, then refresh the status icon on the dispatcher thread

                SyncLock g_UtilityLock
                    ' Every monitor job sharing the ScheduleId is updated. g_UtilityLock is also
                    ' held by ProcessRemoteObjectChange and ServiceSet_StatusPackages while they
                    ' read or change g_MonitorJobs.
                    For Each MonitorJob In SyncEndpointGlobals.g_MonitorJobs
                        If MonitorJob.ScheduleId = ObjectChange.ScheduleId Then
                            MonitorJob.Status = ObjectChange.NewStatus
                            MonitorJob.JobID = ObjectChange.JobId
                        End If
                    Next
                End SyncLock

                ' BeginInvoke queues the refresh without waiting, so the icon is updated on the
                ' dispatcher thread after g_UtilityLock has been released.
                g_SyncEndpointWindow.Dispatcher.BeginInvoke(
                    Sub()
                        g_SyncEndpointWindow.SetAppStatusIcon()
                    End Sub)

                ' Changes from the local service about the local DB never reach the remote
                ' processing below.
                Exit Sub
            End If

            ' If we are busy syncing the DB to the remote, these events are ignored
            If g_LockDBUpdates.WaitOne(15) = False Then
                ' We are busy running the preliminary DB sync, don't process any updates until we release
                ' After the Utility and Notifications are done, they will request a re-sync which will re-apply these group updates if any
                If cMELRADEX.cMELRADEXLog.LogIsActive Then
                    cMELRADEX.cMELRADEXLog.InsertMsg("Ignoring event because we are already busy initializing the database. ", True, True)
                End If

                ' Returning here skips ReleaseMutex, because WaitOne did not acquire it. When
                ' WaitOne does succeed, the mutex is released straight away. The lock is only
                ' probed on this thread, and ProcessRemoteObjectChange takes it again on its own
                ' task.
                Exit Sub
            End If

            ' Release the mutex
            g_LockDBUpdates.ReleaseMutex()

            ' Start synchronizing the remote DB (and update our local DB) to match changes from a remote, disconnected DB.
            ' We do this on a background thread task since some operations take over 15 milliseconds, mostly operations against the group hierarchy.
            Task.Factory.StartNew(Sub() ProcessRemoteObjectChange(ObjectChange, ComServiceId))

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Nothing, "", "")

        Finally
            cMELRADEX.MELRADEX_RoutinePop(ProcLevel)
        End Try
    End Sub


    ''' <summary>
    ''' OK - we are minimally disconnected from the remote scheduler and we want to synchronize the changes to
    ''' our local DB so status will update. Just like the preliminary sync, we should occur on a background thread task.
    ''' </summary>
    ''' <param name="ObjectChange"></param>
    ''' <param name="ComServiceId"></param>
    Private Sub ProcessRemoteObjectChange(ObjectChange As ObjectChange, ComServiceId As Guid)
        Dim ProcedureLevel As Integer

        Try
            ProcedureLevel = cMELRADEX.MELRADEX_RoutinePush("SyncEndpointGlobals.ProcessRemoteObjectChange", -2)

            ' Lock down the DB for updates
            LockDBUpdates()

            ' This object came from a remote Sync DB (i.e. a disconnected client).
            ' Make sure that the corresponding Scheduler is in our Servers collection here.
            ' See if the Schedule Server is already in our Servers list
            Dim ComServiceItem = ServiceSet.Item(ComServiceId)
            Dim Server As SchedulerServiceItem = Nothing
            SyncLock g_Servers
                For Each ServerItem In g_Servers
                    ' Matching is by reference to the same ComServiceItem instance, not by name or
                    ' Guid.
                    If ServerItem.ComService Is ComServiceItem Then
                        Server = ServerItem
                        Exit For
                    End If
                Next
            End SyncLock

            If Server Is Nothing Then
                If cMELRADEX.cMELRADEXLog.LogIsActive Then
                    cMELRADEX.cMELRADEXLog.InsertMsg($"Failed to find SchedulerServiceItem for {ComServiceItem.DisplayName(False)}", True, True)
                End If
                ' Exit Sub inside Try still runs Finally, which pops the routine and releases the
                ' DB update lock.
                Exit Sub
            End If

            With ObjectChange
                ' When we get status updates from disconnected Schedulers. we are only interested in updates to
                ' running (or queued) JobExec objects or notifications. All other status update events
                ' on reconnect will be gathered in the DB sync to synchronize the configuration.
                ' If any status events affect those objects, they will be reflected in the NotificationLog update
                Dim RelatedMonitorJob As MonitorJob = Nothing
                ' A non-zero ScheduleId selects the schedule path. A zero ScheduleId selects the
                ' relation path, which must pass the property type filter and the relation
                ' existence check.
                If .ScheduleId <> 0 Then
                    ' The object has been deleted or disabled (the schedule was disabled which cancels all executing jobs)
                    SyncLock g_UtilityLock
                        For Each MonitorJob In SyncEndpointGlobals.g_MonitorJobs
                            If MonitorJob.ScheduleId = .ScheduleId Then
                                RelatedMonitorJob = MonitorJob
                                Exit For
                            End If
                        Next
                    End SyncLock

                    ' We are looking for objects we need to sync from a disconnected scheduler.
                    ' Here we are looking for objects we are not currently tracking and we ignore them
                    If RelatedMonitorJob Is Nothing AndAlso
                       .NewStatus = MELRADEXEnums.JobObjectStatus.Canceled Then
                        ' An untracked schedule that is being canceled has nothing to stop. An
                        ' untracked schedule with any other status falls through to
                        ' GetJobDefinitionsAndExecute.
                        Exit Sub
                    End If

                Else

                    ' We are monitoring for changes in scheduled executions.
                    ' Ignore all events except those falling into the general categories
                    ' we want to process for executing scheduled jobs and reports
                    If .RelationId = 0 OrElse
                       ((.PropertyType <> MELRADEXEnums.PropertyPageTypes.Execute) AndAlso
                        (.PropertyType <> MELRADEXEnums.PropertyPageTypes.RelationDefn) AndAlso
                        (.PropertyType <> MELRADEXEnums.PropertyPageTypes.Uninitialized)) Then

                        ' A zero RelationId, or any property type other than Execute, RelationDefn
                        ' or Uninitialized, is not a scheduled execution change and is dropped.
                        Exit Sub
                    Else

                        ' We had an event with a Relation. Make sure the Relation is not deleted.

                        ' Validate the relation is not deleted
                        Dim Obj As Object = Nothing
                        cAdoNet.ExecuteCmd(
                            $"select count(*) from Relations where RelationId={.RelationId}",
                            CommandType.Text, 600, Nothing, Nothing, Obj, True)
                        ' No result or a count of zero means the relation row is gone, so the
                        ' change is not executed.
                        If Obj Is Nothing OrElse CInt(Obj) = 0 Then
                            Exit Sub
                        End If

                    End If

                End If

                ' Do we have a change of state (not a status count update)? Has the change status already been processed?
                If RelatedMonitorJob IsNot Nothing Then
                    ' A Canceled change only acts on a running job, and any other status only acts
                    ' on a job that is not running. For example, a Queued change for a job already
                    ' running is dropped as already processed.
                    If .NewStatus = MELRADEXEnums.JobObjectStatus.Canceled AndAlso RelatedMonitorJob.IsRunning = False Then
                        Exit Sub
                    End If

                    If .NewStatus <> MELRADEXEnums.JobObjectStatus.Canceled AndAlso RelatedMonitorJob.IsRunning Then
                        Exit Sub
                    End If
                End If

                ' IsEnabled is cleared before Cancel, so the job is already marked disabled when
                ' its execution wait ends.
                If .NewStatus = MELRADEXEnums.JobObjectStatus.Canceled AndAlso RelatedMonitorJob IsNot Nothing Then
                    ' The current object has been disabled
                    RelatedMonitorJob.IsEnabled = False

                    ' Cancel the execution wait on the object, if we are executing it
                    RelatedMonitorJob.Cancel()

                    ' Clear the next execution time
                    g_SyncEndpointWindow.Dispatcher.BeginInvoke(Sub() RelatedMonitorJob.SetNextExecTime(Nothing))

                    ' Update the status icons
                    g_SyncEndpointWindow.Dispatcher.BeginInvoke(
                        Sub()
                            g_SyncEndpointWindow.SetAppStatusIcon()
                        End Sub)

                    ' All done
                    Exit Sub
                End If


                ' The object changed
                ' Maybe this scheduler is disconected and schedules jobs or reports to run. Get the job/report definitions
                ' and add it to our local job queue for execution and monitoring.
                GetJobDefinitionsAndExecute(ComServiceItem, Server, .ScheduleId)
            End With

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Nothing, "", "")
        Finally
            cMELRADEX.MELRADEX_RoutinePop(ProcedureLevel)
            ' Pairs with LockDBUpdates. Every Exit Sub after the lock is taken passes through this
            ' Finally, so the DB update lock is always given back on those paths.
            g_LockDBUpdates.ReleaseMutex()
            cMELRADEX.ThreadRelease()
        End Try
    End Sub

    ''' <summary>
    ''' Receiving StatusPackage events. Note that we use the ObjectChange events to keep our local state
    ''' of work correct. StatusPackages are used when we are connected to maintain up to date JobExec and SchdulerExec
    ''' state information. STatusPackages do NOT update the local DB - that is done by the corresponding agent.
    ''' Status objects contain detailed information about jobs, execution details, etc. In continuous mode (not
    ''' a request response mode) they are sent to the client whenever there is a change in the Scheduler internal
    ''' structures. The agent uses this to maintain it's local instances of status objects which are saved in the
    ''' local DB. This is the temporary Sync state variables (for all jobs currently tracked by the local scheduler).
    ''' Packages from other schedulers are passed on as object changes; packages from the local scheduler
    ''' only update the monitored jobs.
    ''' </summary>
    ''' <param name="StatusPackages"></param>
    Private Sub ServiceSet_StatusPackages(StatusPackages() As StatusPackage, ComServiceId As Guid) Handles ServiceSet.StatusPackages
        Dim RoutineId As Integer

        Try
            RoutineId = cMELRADEX.MELRADEX_RoutinePush("SyncEndpointGlobals.ServiceSet_StatusPackages", -2)

            If SyncEndpointWindow.ShutDown Then Exit Sub

            ' Status packages go to the Utility and do not update the DB
            Dim ComServiceItem = ServiceSet.Item(ComServiceId)
            ' Packages from services other than the local one are turned into object changes and
            ' do not update monitor jobs directly.
            If ComServiceItem IsNot ServiceSet.LocalServiceItem Then
                For Each StatusPackage In StatusPackages
                    If StatusPackage.ObjectChangeList IsNot Nothing Then
                        For Each ObjectChange In StatusPackage.ObjectChangeList
                            ' Each change is passed with m_ActiveSchedulerAgent.ComServerGuid
                            ' rather than the ComServiceId of this event. The handler then looks
                            ' up that agent's item and applies its full filter, lock probe and
                            ' background task.
                            ServiceSet_StatusObjectChange(ObjectChange, m_ActiveSchedulerAgent.ComServerGuid)
                        Next
                    End If
                Next
                Exit Sub
            End If

            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                cMELRADEX.cMELRADEXLog.InsertMsg($"StatusPackages received from {ComServiceItem.ComServerName}, Pkgs={StatusPackages.Length:n0}", True, True)
                ' Show status packages if we are debugging
                For Each StatusPackage In StatusPackages
                    cMELRADEX.cMELRADEXLog.InsertMsg(StatusPackage.ToString, True, True)
                Next
            End If

            SyncLock g_UtilityLock

                For Each StatusPackage In StatusPackages
                    ' Update our monitor records with execution status
                    For Each MonitorJob In SyncEndpointGlobals.g_MonitorJobs
                        ' Only packages for the local DB that carry a JobStatus update a monitor
                        ' job. Every monitor job with a matching ScheduleId is updated, not just
                        ' the first one.
                        If StatusPackage.DBGuid = g_LocalDBGuid AndAlso
                               MonitorJob.ScheduleId = StatusPackage.ScheduleId AndAlso StatusPackage.JobStatus IsNot Nothing Then

                            MonitorJob.ExecID = StatusPackage.JobStatus.ExecId
                            MonitorJob.JobID = StatusPackage.JobId
                            ' A JobCompletedTime equal to this literal maps to Queued. Any other
                            ' value maps to Canceled.
                            If StatusPackage.JobStatus.JobCompletedTime = #1/1/1900# Then
                                MonitorJob.Status = MELRADEXEnums.JobObjectStatus.Queued
                            Else
                                MonitorJob.Status = MELRADEXEnums.JobObjectStatus.Canceled
                            End If

                            ' One icon refresh is queued for every matching package and job pair,
                            ' so a large batch can queue many refreshes.
                            g_SyncEndpointWindow.Dispatcher.BeginInvoke(
                                    Sub()
                                        g_SyncEndpointWindow.SetAppStatusIcon()
                                    End Sub)
                        End If
                    Next

                Next

            End SyncLock

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Nothing, "", "")

        Finally
            cMELRADEX.MELRADEX_RoutinePop(RoutineId)
        End Try
    End Sub

    ''' <summary>
    ''' Wait until we own the DB update lock.
    ''' </summary>
    Friend Sub LockDBUpdates()
        ' Blocks with no time limit. Each pass waits up to 500 ms for the mutex and then sleeps 15
        ' ms, so it retries about every half second until the lock is owned.
        Do Until g_LockDBUpdates.WaitOne(500)
            cMELRADEX.MELRADEX_Sleep(15, False)
        Loop
    End Sub

#End Region

End Module
