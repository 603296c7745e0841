' Keeps the local sync database and the in-memory list of monitor jobs in step, and launches an
' external SyncFiles.exe process for each enabled job. Every method that reads or writes tables
' calls LockDBUpdates inside its Try and releases g_LockDBUpdates in Finally. Each method also
' brackets its work with a routine push and pop for tracing. UpdateJobDefinitionsAndLaunch applies
' a change set received as XML, then calls CreateMonitorJobs to rebuild g_MonitorJobs from the
' Schedules table, then starts a long-running task per enabled job that runs StartMonitorJob.
' g_MonitorJobs and the fields of its jobs are read and changed only under g_UtilityLock.
Imports System.ServiceModel
Imports System.IO
Imports System.Reflection
Imports System.Windows
Imports System.Windows.Controls
Imports DorleTra
Imports SyviRel
Imports PelneVex
Imports SPIClientConfigLib
Imports SyncDBLib
Imports SyncObjSecurityLib
Imports SyncCommonLib
Imports SPIComServiceSetLib
Imports SPIFileIOShared
Imports SyncUtilLib
Imports GalbeTec
Imports SPIComConfigLib
Imports System.Threading

Partial Friend Module SyncEndpointGlobals

#Region " Access Local Database "
    ''' <summary>
    ''' For each service config, finds the stored agent rows for the matching server and either
    ''' updates or adds one agent row per non-broadcast destination. All changes are then written
    ''' back to AgentConfigs in a single update.
    ''' </summary>
    Private Sub MergeInLocalConnections()
        Dim RetStk As Integer
        Try
            RetStk = cSPI.SPI_RoutinePush("SyncEndpointGlobals.MergeInLocalConnections", -2)
            LockDBUpdates()
            Dim configList As List(Of ServiceConfig) = ServiceSet.clsSPIComConfig.ServiceConfigList()
            For Each serviceConfig In configList
                ' A server matches only when its name and DBGuid are equal ignoring case and its
                ' ServerType is equal. The join ties each agent row to a server through AgentId =
                ' ServerId.
                Dim AgentList = (From a As DBTables.AgentConfigsRow In cSyncDBAccess.Tables.AgentConfigs
                                 Join s As DBTables.ServersRow In cSyncDBAccess.Tables.Servers On a.AgentId Equals s.ServerId
                                 Where String.Compare(s.ServerName, serviceConfig.ServerName, True) = 0 AndAlso
                                       s.ServerType = serviceConfig.ServerType AndAlso
                                       String.Compare(s.DBGuid, serviceConfig.DBGuid, True) = 0
                                 Select a).ToList
                ' A nonzero count converts to True. A config whose server has no agent rows is
                ' skipped, because there is no AgentId to give new rows.
                If AgentList.Count Then
                    ' Every row in AgentList belongs to the same matched server, so the first
                    ' row's AgentId is used for any rows added below.
                    Dim AgentId = AgentList(0).AgentId
                    For Each clsDestination In serviceConfig.DestinationConfigs
                        ' Broadcast destinations are never stored as agent rows.
                        If clsDestination.BindingType = MFTEnums.BindingTypes.Broadcast Then
                            Continue For
                        End If

                        ' A destination matches an existing row when the access names are equal
                        ' ignoring case and the binding types are equal. For example, "PipeA" and
                        ' "pipea" with the same binding type update one row rather than adding a
                        ' second.
                        Dim rowAgent = (From a In AgentList Where String.Compare(a.ListenAccessName, clsDestination.AccessName, True) = 0 AndAlso a.BindingType = clsDestination.BindingType Select a).FirstOrDefault
                        If rowAgent IsNot Nothing Then
                            ' Rewriting the access name copies the config's exact casing onto the
                            ' stored row.
                            rowAgent.ListenAccessName = clsDestination.AccessName
                            rowAgent.PortNumber = clsDestination.Port
                            rowAgent.EncryptionType = clsDestination.EncryptionType
                        Else
                            ' New rows get a fresh GUID as their key, a UTC alter date and an
                            ' empty AlterUser.
                            Dim New_Row = cSyncDBAccess.Tables.AgentConfigs.NewAgentConfigsRow
                            With New_Row
                                .AgentConfigId = Guid.NewGuid.ToString
                                .AgentId = AgentId
                                .AlterDate = DateTime.UtcNow
                                .AlterUser = ""
                                .BindingType = clsDestination.BindingType
                                .EncryptionType = clsDestination.EncryptionType
                                .Flags = clsDestination.Flags
                                .ListenAccessName = clsDestination.AccessName
                                .PortNumber = clsDestination.Port
                            End With
                            cSyncDBAccess.Tables.AgentConfigs.AddAgentConfigsRow(New_Row)
                        End If
                    Next
                End If
            Next

            ' Runs once, after all configs are processed, so the adds and edits from every service
            ' config are saved together.
            cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.AgentConfigs)

        Catch ex As Exception
            ' The error is attached and rethrown to the caller; the Finally block still pops the
            ' routine and releases the mutex.
            SPI_AssertErrAttach(ex, String.Empty, String.Empty)
            Throw
        Finally
            cSPI.SPI_RoutinePop(RetStk)
            g_LockDBUpdates.ReleaseMutex()
        End Try
    End Sub

#Region " Access DB Update from Status Service "
    ''' <summary>
    ''' Applies a change set sent by the status service to the local database and then starts every
    ''' enabled monitor job. Errors are reported through DebugNotify and not rethrown.
    ''' </summary>
    Private Sub UpdateJobDefinitionsAndLaunch(Command As CommandRequest)
        Dim RetStk As Integer
        Try
            RetStk = cSPI.SPI_RoutinePush("SyncEndpointGlobals.UpdateJobDefinitionsAndLaunch", -2)
            LockDBUpdates()

            ' The remote database GUID is recorded before the changes are applied.
            g_RemoteDBGuid = Command.DBGuid

            Dim changesDB = New DBTables()
            ' Constraints are off so that a partial change set can load even when rows refer to
            ' parents it does not contain.
            changesDB.EnforceConstraints = False
            Using sr = New StringReader(Command.CommandText)
                changesDB.ReadXml(sr)
            End Using

            Dim timeAdjust As TimeSpan = TimeSpan.Zero
            ' A control row named "1HrDifferential" carries the time offset as the distance of its
            ' DateValue from 1900-01-01. For example, a DateValue of 1900-01-01 01:00 gives an
            ' offset of +1 hour.
            Dim dateValue = (From c As DBTables.MELRADEX_ControlRow In changesDB.MELRADEX_Control Where c.ItemName = "1HrDifferential" Select New With {c.DateValue, c.IntegerValue}).FirstOrDefault
            If dateValue IsNot Nothing Then
                timeAdjust = dateValue.DateValue - New DateTime(1900, 1, 1)
            Else
                ' Without that row, the offset is derived by scanning the dataset, and it is
                ' logged only when it is nonzero.
                timeAdjust = SPIAdoNet.FindAdjustTime(changesDB)
                If timeAdjust <> TimeSpan.Zero Then
                    cSPI.cSPILog.InsertMsg(String.Format("TimeAdjustment={0} set from scanning dataset. ", timeAdjust), True, True)
                End If
            End If

            If timeAdjust <> TimeSpan.Zero Then
                SPIAdoNet.AdjustTimeValues(timeAdjust, changesDB)
            End If

            ' Marks every row Unchanged after the time shift, so the shifted values become the
            ' rows' original values before PerformLocalUpdates receives them.
            changesDB.AcceptChanges()

            PerformLocalUpdates(changesDB)
            changesDB.Dispose()
            changesDB = Nothing

            'Schedule changes cause CreateMonitorJobs to be called
            CreateMonitorJobs()

            ' The lock is held for the whole loop. Each started task calls StartMonitorJob, which
            ' takes the same lock, so those tasks wait until this loop finishes.
            SyncLock g_UtilityLock
                For Each monitorJob In g_MonitorJobs
                    If monitorJob.IsEnabled Then
                        Dim jobDef = monitorJob
                        If cSPI.cSPILog.LogIsActive Then
                            cSPI.cSPILog.InsertMsg($"Starting StartMonitorJob thread for job {jobDef.JobName}", True, True)
                        End If

                        ' The job is copied to a local variable so that each lambda captures its
                        ' own job. LongRunning keeps these tasks off the short-task pool.
                        Dim t = Task.Factory.StartNew(Sub() StartMonitorJob(jobDef), TaskCreationOptions.LongRunning)
                    End If
                Next
            End SyncLock
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Nothing, "", "")
        Finally
            cSPI.SPI_RoutinePop(RetStk)
            g_LockDBUpdates.ReleaseMutex()
        End Try
    End Sub

    ''' <summary>
    ''' Writes each listed table's pending changes through its data adapter, in the order listed.
    ''' The first failure stops the remaining updates and is rethrown after the error is attached.
    ''' </summary>
    Private Sub SaveDB()
        Dim RetStk As Integer
        Try
            RetStk = cSPI.SPI_RoutinePush("SyncEndpointGlobals.SaveDB", -2)
            LockDBUpdates()

            With cSyncDBAccess
                .DataAdapterUpdate(.Tables.AlertFilters)
                .DataAdapterUpdate(.Tables.AlertDefns)
                .DataAdapterUpdate(.Tables.AlertFilters)
                .DataAdapterUpdate(.Tables.Alerts)
                .DataAdapterUpdate(.Tables.SmtpProfiles)
                .DataAdapterUpdate(.Tables.MELRADEX_Control)
                .DataAdapterUpdate(.Tables.ArchiveRuleIntervals)
                .DataAdapterUpdate(.Tables.ArchiveRules)
                .DataAdapterUpdate(.Tables.Security)
                .DataAdapterUpdate(.Tables.FtpProfiles)
                .DataAdapterUpdate(.Tables.Licenses)
                .DataAdapterUpdate(.Tables.MonitorIntervals)
                .DataAdapterUpdate(.Tables.PriorityDefinitions)
                .DataAdapterUpdate(.Tables.Servers)
                .DataAdapterUpdate(.Tables.AgentConfigs)
                .DataAdapterUpdate(.Tables.AgentConnections)
                .DataAdapterUpdate(.Tables.RelationRulePaths)
                .DataAdapterUpdate(.Tables.RelationRules)
                .DataAdapterUpdate(.Tables.RootPaths)
                .DataAdapterUpdate(.Tables.JobDefinitions)
                .DataAdapterUpdate(.Tables.RelationRoots)
                .DataAdapterUpdate(.Tables.Schedules)
                .DataAdapterUpdate(.Tables.DesktopFolders)
            End With

        Catch ex As Exception
            SPI_AssertErrAttach(ex, String.Empty, String.Empty)
            Throw
        Finally
            cSPI.SPI_RoutinePop(RetStk)
            g_LockDBUpdates.ReleaseMutex()
        End Try
    End Sub

    ''' <summary>
    ''' Launches SyncFiles.exe for one job, passing the database connection details and trace
    ''' options on the command line. The process is started and not waited on. Nothing happens once
    ''' shutdown has begun.
    ''' </summary>
    Friend Sub StartMonitorJob(ByRef JobDef As MonitorJob)
        Dim RetStk As Integer
        If Not SyncEndpointWindow.StartingShutDown Then
            Try
                RetStk = cSPI.SPI_RoutinePush("SyncEndpointGlobals.StartMonitorJob", -2)
                Dim ExePath, Args As String

                SyncLock g_UtilityLock
                    ' A job started less than three minutes ago is not started again, unless it
                    ' was stopped by the client. For example, with LastStarted at 10:00, a call at
                    ' 10:02 is ignored and a call at 10:04 proceeds.
                    If Not JobDef.StoppedByClient Then
                        If JobDef.LastStarted > DateTime.UtcNow.AddMinutes(-3) Then
                            If cSPI.cSPILog.LogIsActive Then
                                cSPI.cSPILog.InsertMsg(String.Format("Ignoring request to start recently started job {0}", JobDef.JobName), True, True)
                            End If
                            ' Leaving here still runs the Finally block, so the routine pop and
                            ' ThreadRelease happen.
                            Exit Sub
                        End If
                    End If
                    ' The start time is stamped and the client-stop flag is cleared under the
                    ' lock, so a concurrent call sees the new start time.
                    JobDef.LastStarted = DateTime.UtcNow
                    JobDef.StoppedByClient = False
                End SyncLock

                ExePath = AppPath & "SyncFiles.exe"
                Args = String.Format(" /M""{0}"" /20 /37 /40 /C""{1}"" /U""{2}""", JobDef.JobName, MachineName.LocalMachine.ComputerName, Environment.UserDomainName & "\" & Environment.UserName)
                ' A Jet database is identified by its file path. SQL Server is identified by
                ' server, failover partner and database name.
                If cAdoNet.IsJet Then
                    Args &= String.Format(" /J""{0}"" ", cAdoNet.JetPath)
                Else
                    Args &= String.Format(" /I""{0}"" /H""{1}"" /D""{2}"" ", cAdoNet.SQLServerName, cAdoNet.SQLFailoverPartner, cAdoNet.SQLDBName)
                End If

                ' A non-empty trace path enables logging, but the value passed is the log folder,
                ' not TracePath itself.
                If Len(g_SyncEndpointWindow.TracePath) > 0 Then
                    Args = Args & " /P""" & cSPI.cSPILog.LogFolder & """"
                End If

                ' Each trace option adds its own switch. When wrap is set, a W-suffixed form is
                ' used instead: /TW, /TJW or /TIW.
                If g_SyncEndpointWindow.TraceClientJob Then
                    If g_SyncEndpointWindow.TraceClientWrap Then
                        Args &= " /TW"
                    Else
                        Args &= " /T"
                    End If
                End If

                If g_SyncEndpointWindow.TraceClientJournal Then
                    If g_SyncEndpointWindow.TraceClientWrap Then
                        Args &= " /TJW"
                    Else
                        Args &= " /TJ"
                    End If
                End If

                If g_SyncEndpointWindow.TraceClientIO Then
                    If g_SyncEndpointWindow.TraceClientWrap Then
                        Args &= " /TIW"
                    Else
                        Args &= " /TI"
                    End If
                End If

                Dim StartInfo As New ProcessStartInfo
                StartInfo.Arguments = Args
                StartInfo.FileName = ExePath
                StartInfo.CreateNoWindow = True
                StartInfo.WorkingDirectory = AppPath

                cSPI.cSPILog.InsertMsg("Starting Process: " & ExePath & " " & Args, True, True)
                Process.Start(StartInfo)
            Catch ex As Exception
                ' A job that fails to launch is put on hold. The status icon is then refreshed
                ' through the window's dispatcher, because this code runs on a worker thread.
                g_WPFThemes.DebugNotify(ex, Nothing, "", "")
                JobDef.Status = SPIEnums.JobObjectStatus.OnHold
                g_SyncEndpointWindow.Dispatcher.BeginInvoke(Sub() g_SyncEndpointWindow.SetAppStatusIcon())
            Finally
                cSPI.SPI_RoutinePop(RetStk)
                ' ThreadRelease runs on every path out of the Try, including the early exit for a
                ' recently started job.
                cSPI.ThreadRelease()
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Reloads DesktopFolders and Schedules from the database, then updates or adds one MonitorJob
    ''' per schedule, taking schedules in name order. Jobs are only added or changed here, never
    ''' removed.
    ''' </summary>
    Friend Sub CreateMonitorJobs()
        Dim RetStk As Integer
        Try
            RetStk = cSPI.SPI_RoutinePush("SyncEndpointGlobals.CreateMonitorJobs", -2)
            LockDBUpdates()

            ConnectToLocalStatusService(False)

            cSyncDBAccess.DataAdapterFill(cSyncDBAccess.Tables.DesktopFolders, False, 0)
            Dim ScheduleList As List(Of DBTables.SchedulesRow)
            cSyncDBAccess.DataAdapterFill(cSyncDBAccess.Tables.Schedules, False, 0)

            ScheduleList = (From s In cSyncDBAccess.Tables.Schedules Order By s.ScheduleName Select s).ToList

            For Each rowSchedule In ScheduleList
                Dim CurrentStatus As SPIEnums.JobObjectStatus = SPIEnums.JobObjectStatus.Unknown
                Dim JobId As Guid

                ' Any status letter not listed leaves the status as Unknown.
                Select Case rowSchedule.Status
                    Case "B"
                        CurrentStatus = SPIEnums.JobObjectStatus.Busy
                    Case "M"
                        CurrentStatus = SPIEnums.JobObjectStatus.Manual
                    Case "H"
                        CurrentStatus = SPIEnums.JobObjectStatus.OnHold
                    Case "R"
                        CurrentStatus = SPIEnums.JobObjectStatus.Ready
                    Case "W"
                        CurrentStatus = SPIEnums.JobObjectStatus.Waiting
                End Select

                JobId = Guid.Empty
                Dim Parts() As String
                ' BusyAgentId is expected as "agent|jobguid", and only the second segment is
                ' parsed. If there is no pipe or the GUID does not parse, JobId stays Guid.Empty.
                If Len(rowSchedule.BusyAgentId) > 0 Then
                    Parts = rowSchedule.BusyAgentId.Split("|"c)
                    If Parts.Length > 1 Then
                        Guid.TryParse(Parts(1), JobId)
                    End If
                End If

                SyncLock g_UtilityLock
                    Dim ExistingJob As MonitorJob = Nothing
                    For Each monitorJob In g_MonitorJobs
                        ' Only the first job with this ScheduleId is considered.
                        If monitorJob.ScheduleId = rowSchedule.ScheduleId Then
                            ExistingJob = monitorJob
                            ' If both ExecId and status already match, the existing job is left as
                            ' it is.
                            If ExistingJob.ExecID = rowSchedule.ExecId AndAlso ExistingJob.Status = CurrentStatus Then
                                Exit For
                            End If

                            ' A job started within the last minute keeps its current state,
                            ' because the launched process may not have reported its new status
                            ' yet.
                            If ExistingJob.LastStarted > DateTime.UtcNow.AddMinutes(-1) Then
                                If cSPI.cSPILog.LogIsActive Then
                                    cSPI.cSPILog.InsertMsg(String.Format("New job status not yet received. Schedule={0}, ExecId={1}, CurrentStatus={2}, JobId={3}", rowSchedule.ScheduleName, rowSchedule.ExecId, CurrentStatus, JobId), True, True)
                                End If
                                Exit For
                            End If

                            If cSPI.cSPILog.LogIsActive Then
                                cSPI.cSPILog.InsertMsg(String.Format("Updating Schedule={0} to ExecId={1}, CurrentStatus={2}, JobId={3}", rowSchedule.ScheduleName, rowSchedule.ExecId, CurrentStatus, JobId), True, True)
                            End If

                            ' An empty JobId never overwrites a job ID that is already known.
                            If JobId <> Guid.Empty Then
                                ExistingJob.JobID = JobId
                            End If
                            ExistingJob.ExecID = rowSchedule.ExecId
                            ExistingJob.Status = CurrentStatus
                            ' Only OnHold disables a job. Every other status, Unknown included,
                            ' leaves it enabled.
                            ExistingJob.IsEnabled = Not (CurrentStatus = SPIEnums.JobObjectStatus.OnHold)
                            Exit For
                        End If
                    Next

                    ' No job exists yet for this schedule, so one is created from the row and
                    ' added to the shared list while the lock is still held.
                    If ExistingJob Is Nothing Then
                        If cSPI.cSPILog.LogIsActive Then
                            cSPI.cSPILog.InsertMsg(String.Format("Adding Schedule={0} to ExecId={1}, CurrentStatus={2}, JobId={3}", rowSchedule.ScheduleName, rowSchedule.ExecId, CurrentStatus, JobId), True, True)
                        End If
                        Dim NewJob As New MonitorJob(rowSchedule.ScheduleName) With {
                            .JobID = JobId,
                            .Status = CurrentStatus,
                            .ExecID = rowSchedule.ExecId,
                            .ScheduleId = rowSchedule.ScheduleId,
                            .IsEnabled = Not (CurrentStatus = SPIEnums.JobObjectStatus.OnHold)
                        }
                        g_MonitorJobs.Add(NewJob)
                    End If
                End SyncLock
            Next
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Nothing, "", "")
        Finally
            cSPI.SPI_RoutinePop(RetStk)
            g_LockDBUpdates.ReleaseMutex()
        End Try
    End Sub
#End Region
#End Region

End Module
