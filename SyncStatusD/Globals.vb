' Keeps the shared state of a window that watches a sync job's live status, and the helpers that
' act on it. ServiceSet_StatusPackages receives status batches from the service set, filters them
' to the subscribed job, and merges them into g_CurrentStatus under g_LockCurrentStatus. It shifts
' server times into local time and pushes the display values into g_FormDataSource. It then asks
' g_frmStatus to refresh. StopJobCommand builds a cancel request from that merged status, and
' ShowJobLog starts the separate log viewer against the same database.
Imports System.ComponentModel
Imports System.IO
Imports System.Threading
Imports System.Windows
Imports DorleTra
Imports PelneVex


Friend Module Globals

    Private Const ModuleName As String = "Globals"

    ' DQjsfTypes:
    ' This does a binary-OR of the flags you need to tell the system things:
    ' - Do you need file copy information? (FileCopyStats)
    ' - Do you need file lock information? (LockedFiles)
    ' - Do you need block level copy information? (BlockLevelCopy)
    Friend Enum RecordSourceFlags
        ''' <summary>
        ''' Each value is its own bit, so flags combine without clashing: FileCopyStats Or
        ''' BlockLevelCopy gives 5, and 5 And LockedFiles gives 0.
        ''' </summary>
        FileCopyStats = 1
        LockedFiles = 2
        BlockLevelCopy = 4
    End Enum

    ''' <summary>
    ''' StopJobCommand treats only CancelSkipStep specially, giving the request the current relation
    ''' id; the other values keep the RelationId derived from the schedule.
    ''' </summary>
    Friend Enum SyncCancelChoices
        IgnoreRequest = 0           ' Just keep running
        CancelSkipStep = 2          ' cancel, but mark as skipped and go to next step
        CancelSkipJob = 3           ' abort the entire job.
    End Enum

    ' this is the time, in UTC format (should be) the job was sent the START JOB n command to the monitored job
    Friend g_StartJobSent As Date = #1/1/1900#
    ''' <summary>
    ''' Stays at the sentinel until the first status batch arrives, then is set to UTC now on every
    ''' batch, even one whose packages are all ignored.
    ''' </summary>
    Friend g_LastPingTime As Date = #1/1/1900#
    ''' <summary>
    ''' Kept at Guid.Empty unless set elsewhere; g_DBGuid is copied into every stop command as its
    ''' DBGuid.
    ''' </summary>
    Friend g_paramJobId As Guid = Guid.Empty
    Friend g_DBGuid As Guid = Guid.Empty

    ''' <summary>
    ''' <c>cSyncCommon</c> class which provides common sync helper methods for all our apps.
    ''' </summary>
    Friend cSyncCommon As SyncCommonLib.SyncCommon

    ''' <summary>
    ''' Service set that contains the list of endpoint services available to process any given status request.
    ''' </summary>
    Friend WithEvents ServiceSet As SPIComServiceSetLib.ComServiceSet

    ''' <summary>
    ''' The one service item chosen to serve this window's status requests, out of ServiceSet.
    ''' </summary>
    Friend StatusServer As SPIComServiceSetLib.ComServiceItem

    Friend g_frmStatus As DetailDisplay

    ''' <summary>
    ''' The values the form displays; the status handler writes counts, messages and lists here
    ''' rather than into the form directly.
    ''' </summary>
    Friend g_FormDataSource As New FormDataSource

    Friend g_FromPreview As Boolean

    ''' <summary>
    ''' Job is running live, show current status.
    ''' </summary>
    Friend g_ActiveJob As Boolean

    ''' <summary>
    ''' Job was invoked via Sync Scheduler (or has schedule defined and invoked via Sync Scheduler) or not via Sync Scheduler and not scheduled.
    ''' </summary>
    Friend g_ViaScheduler As Boolean
    ''' <summary>
    ''' Sent as JobId in each stop command, while incoming packages are matched against
    ''' g_SubscriptionRequest.JobId instead.
    ''' </summary>
    Friend g_JobIdForJob As Guid

    Friend g_WPFThemes As GalbeTec.WPFTheme
    Friend g_Launch64 As Boolean

    Friend g_PermissionsReceived As Boolean

    ''' <summary>
    ''' ShowJobLog uses this Jet file path only when g_SQLDBName is empty.
    ''' </summary>
    Friend g_JetPath As String
    Friend g_SQLDBName As String
    Friend g_SQLDBServerName As String
    Friend g_SQLFailServer As String

    Friend Const HelpNavigator_TopicId As Integer = 15

    Friend g_UsesLocking As Boolean

    ''' <summary>
    ''' Passed through to the log viewer as its /$ and /# switches when a SQL database is in use.
    ''' </summary>
    Friend g_Register1 As String = ""
    Friend g_Register2 As String = ""

    Friend g_CurrentStatus As New SPIFileIOShared.StatusPackage
    ''' <summary>
    ''' Lock object guarding g_CurrentStatus; the status handler holds it for the whole merge of a
    ''' batch.
    ''' </summary>
    Friend g_LockCurrentStatus As New Object

    ''' <summary>
    ''' Its JobId decides which incoming packages are accepted, and its DetailsNeeded flags decide
    ''' whether lock counts must match the statistics exactly.
    ''' </summary>
    Friend g_SubscriptionRequest As New SPIFileIOShared.SubscribeRequest

    Friend g_StartCmdOperands As New Text.StringBuilder(512)


    ''' <summary>
    ''' Builds a command line for SyncLog.exe in the application folder and starts it on a task, so
    ''' the caller does not wait on Shell. Any caller's Parameters are kept and extended. A report
    ''' product adds /B with the product id. A missing Jet file raises an alert instead of
    ''' launching. Any exception goes to SPI_DebugNotify, and the routine push is always popped in
    ''' Finally.
    ''' </summary>
    Friend Sub ShowJobLog(Optional Parameters As String = "")
        Dim Indx As Integer = cSPI.SPI_RoutinePush("Globals.ShowJobLog", -2)
        Try

            Dim strPath = MELRADEXCommonSource.AppPath + "SyncLog.exe"
            If cSPI.ProductCategory = SPICommon.ProductCategories.SPIReport Then
                Parameters += " /B" + CInt(cSPI.MELRADEX_ProductId).ToString() + " "
            End If

            ' An empty SQL database name selects the Jet file; otherwise the database name,
            ' server, fail-over server and both registers are passed, each quoted.
            If Len(g_SQLDBName) = 0 Then
                If File.Exists(g_JetPath) Then
                    Parameters &= " /J""" & g_JetPath & """ "
                    Task.Factory.StartNew(Sub() Interaction.Shell(strPath & " " & Parameters, AppWinStyle.NormalFocus))
                Else
                    g_WPFThemes.DisplayAlert(SPI_Msg(6476) & String.Format(SPI_Msg(4383), g_JetPath))
                End If
            ElseIf Len(g_SQLDBName) > 0 Then
                Parameters &= String.Format(" /D""{0}"" /I""{1}"" /H""{2}"" /$""{3}"" /#""{4}"" ", g_SQLDBName, g_SQLDBServerName, g_SQLFailServer, g_Register1, g_Register2)
                Task.Factory.StartNew(Sub() Interaction.Shell(strPath & " " & Parameters, AppWinStyle.NormalFocus))
            End If

            Return

        Catch ex As Exception
            cSPI.SPI_DebugNotify(, MsgBoxStyle.Critical)

        Finally
            cSPI.SPI_RoutinePop(Indx)
        End Try

    End Sub


    ''' <summary>
    ''' The command that a Stop Job answer (DetailDisplay's Stop Job, from StopJobPrompt) sends to the job
    ''' through the status service: the reason, whether it stops for good, and the step to skip.
    ''' </summary>
    Friend Function StopJobCommand(userResp As SyncCancelChoices, msg As String, isForever As Boolean) As CommandRequest
        Dim commandReq As New CommandRequest()

        With commandReq
            .CommandText = msg
            .CommandType = CommandTypes.Cancel

            If g_CurrentStatus.Flags And SPIFileIOShared.StatusFlags.Grouped Then
                    .CommandType = CommandTypes.CancelJob
                Else
                    .CommandType = CommandTypes.Cancel
                End If

                .DBGuid = g_DBGuid
            .FolderId = 0
            .JobId = g_JobIdForJob
            .PermissionsGranted = 0
            .RelationId = 0
            .ScheduleId = g_CurrentStatus.ScheduleId
            .JobKey = g_CurrentStatus.JobKey
            If .ScheduleId < 0 Then
                .RelationId = 0 - .ScheduleId
                .ScheduleId = 0
            End If

            ' The caller's upper-cased group list goes with the request, fetched once and cached
            ' by SecurityUserGroups.
            .RequestorGroups = SecurityUserGroups
            If isForever Then
                .Flags = .Flags Or CommandFlags.Forever
            End If

        End With

        ' Applied after the With block, so it wins over the relation id taken from a negative
        ' schedule.
        If userResp = SyncCancelChoices.CancelSkipStep Then
            commandReq.RelationId = g_CurrentStatus.JobStatus.RelationId
        End If

        Return commandReq
    End Function

    ''' <summary>
    ''' Fetches the user's groups on first use and caches them upper-cased with the invariant
    ''' culture. An empty result is not kept, so the lookup runs again on each call until it returns
    ''' something.
    ''' </summary>
    Friend ReadOnly Property SecurityUserGroups As String
        Get
            If Len(SecurityUserGroupsGet) = 0 Then
                Dim cSecurity = New SyncObjSecurityLib.SyncObjSecurity(cSPI, cSyncCommon)
                SecurityUserGroupsGet = cSecurity.GetUserGroups.ToUpperInvariant
            End If
            Return SecurityUserGroupsGet
        End Get
    End Property

    Private SecurityUserGroupsGet As String

    ''' <summary>
    ''' Handles a batch from one service. It skips everything once the program is terminating. It
    ''' holds the status lock while each package is merged. A package is kept only if it is for the
    ''' subscribed job and is not a stand-alone job reported while a scheduled one is watched. The
    ''' form's short timer is started only if at least one package passed these filters.
    ''' </summary>
    Private Sub ServiceSet_StatusPackages(StatusPackages() As SPIFileIOShared.StatusPackage, ComServiceId As Guid) Handles ServiceSet.StatusPackages

        Dim Indx As Integer

        Dim OldStatus As SPIFileIOShared.StatusPackage

        Dim RefreshStatus As Boolean

        If cSPI.MELRADEX_TerminateProgram Then Return

        Try
            Indx = cSPI.SPI_RoutinePush("Globals.ServiceSet_StatusPackages", -2)
            ' The time offset of the service that sent this batch; every server time below that is
            ' not the sentinel has it subtracted. With a three-minute offset, a reported start of
            ' 10:03 becomes 10:00.
            Dim TimeDifference = ServiceSet(ComServiceId).ServerTimeDiff

            SyncLock g_LockCurrentStatus

                g_LastPingTime = Date.UtcNow

                ' OldStatus takes g_CurrentStatus at entry, and each accepted package's fields are
                ' merged into it.
                OldStatus = g_CurrentStatus

                For Each Package As SPIFileIOShared.StatusPackage In StatusPackages
                    With Package
                        If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg(.ToString, True, True)

                        ' Packages for any other job are logged and dropped.
                        If .JobId <> g_SubscriptionRequest.JobId Then
                            If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg("Ignoring status for an incorrect JobId. ", True, True)
                            Continue For
                        End If

                        ' if OldStatus is polling for an Active job and we've now gotten back status for a stand-alone job like output of a Windows Backup, skip it.
                        If OldStatus.ScheduleId > 0 AndAlso .ScheduleId < 0 Then
                            If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg("Ignoring status for stand-alone job. ", True, True)
                            Continue For
                        End If

                        ' Flags and ScheduleId are taken before the publisher checks, so the
                        ' SyncComparison test below sees this package's values.
                        OldStatus.Flags = .Flags
                        OldStatus.ScheduleId = .ScheduleId

                        If .PublisherType = SPICommon.MELRADEXProgramIds.SyncMirror Then
                            g_FormDataSource.Messages = .Messages
                            g_FormDataSource.ScanFolderName = .ScanSubFolder
                            ' Only an endpoint monitor published from another machine shows the
                            ' client machine area, and the list is replaced only when this package
                            ' marks client machines as changed.
                            If (.Flags And SyncPackageFlags.IsEndpointMonitor) Then
                                If .PublisherMachine.ToUpperInvariant <> DorleTra.MachineName.LocalMachine.ComputerName.ToUpperInvariant Then
                                    If (.StatusChange And StatusSendFlags.ClientMachines) Then
                                        ' player is from another machine.
                                        If .ClientMachines Is Nothing Then
                                            .ClientMachines = New List(Of String)
                                        End If
                                        .ClientMachines.Sort()
                                        ' A sorted copy is handed to the form through its
                                        ' Dispatcher, so later changes to the package's list do
                                        ' not reach the queued update.
                                        Dim strTemp = New List(Of String)(.ClientMachines)
                                        g_frmStatus.Dispatcher.BeginInvoke(Sub() g_frmStatus.UpdateClientMachineList(strTemp))
                                    End If
                                    g_FormDataSource.EndpointClientVisibility = Visibility.Visible
                                End If
                            End If
                        ' A comparison publisher updates messages only for an unscheduled
                        ' endpoint-monitor status.
                        ElseIf .PublisherType = SPICommon.MELRADEXProgramIds.SyncComparison AndAlso OldStatus.ScheduleId = 0 AndAlso ((OldStatus.Flags And SyncPackageFlags.IsEndpointMonitor) <> 0) Then
                            ' update the Started Messages for SyncCompare or SyncMerge
                            g_FormDataSource.Messages = .Messages
                        End If

                        ' When a list is marked as changed but arrives as Nothing, an empty one is
                        ' substituted so the form's list is cleared rather than left stale; the
                        ' same pattern is used for file actions, locks, pending actions and the
                        ' retry queue.
                        If Not ((.StatusChange And StatusSendFlags.ClientMachines) = StatusSendFlags.None) AndAlso .ClientMachines Is Nothing Then
                            .ClientMachines = New List(Of String)
                        End If

                        If Not ((.StatusChange And StatusSendFlags.FileActions) = StatusSendFlags.None) AndAlso .FileActionStatuses Is Nothing Then
                            .FileActionStatuses = {}
                        End If
                        If Not .FileActionStatuses Is Nothing Then
                            ' Start times are shifted to local time in place before the array is
                            ' shared with both OldStatus and the form.
                            For Each fas As SPIFileIOShared.FileActionStatus In .FileActionStatuses
                                If fas.StartTime <> #1/1/1900# Then
                                    fas.StartTime -= TimeDifference
                                End If
                            Next
                            OldStatus.FileActionStatuses = .FileActionStatuses
                            g_FormDataSource.FileActionStatuses = .FileActionStatuses
                        End If

                        If Not .DBConnectInfo Is Nothing Then
                            OldStatus.DBConnectInfo = .DBConnectInfo
                        End If

                        ' Totals combine file and folder counts: 10 files plus 2 folders added
                        ' show as 12 added. The journal total is processed plus skipped.
                        If Not .JobStatistics Is Nothing Then
                            With g_FormDataSource
                                .BytesCopied = Package.JobStatistics.BytesCopied
                                .BytesTransmitted = Package.JobStatistics.BytesTransmitted
                                .FoldersScanned = Package.JobStatistics.FoldersScanned
                                .NumAdded = Package.JobStatistics.FilesAdded + Package.JobStatistics.FoldersAdded
                                .NumAltered = Package.JobStatistics.FilesAltered + Package.JobStatistics.FoldersAltered
                                .NumDeleted = Package.JobStatistics.FilesDeleted + Package.JobStatistics.FoldersDeleted
                                .NumReplaced = Package.JobStatistics.FilesReplaced
                                .NumScanned = Package.JobStatistics.FilesScanned + Package.JobStatistics.FoldersScanned

                                .FolderAndSubScans = Package.JobStatistics.FolderAndSubScans
                                .FolderRootScans = Package.JobStatistics.FolderRootScans
                                .FolderSingleScans = Package.JobStatistics.FolderSingleScans

                                .JournalItemsProcessed = Package.JobStatistics.JournalItemsProcessed
                                .JournalItemsSkipped = Package.JobStatistics.JournalItemsSkipped
                                .JournalEventsTotal = .JournalItemsProcessed + .JournalItemsSkipped

                                .NumActiveTasks = Package.JobStatistics.NumActiveTasks
                                .NumExceptions = Package.JobStatistics.NumExceptions
                                .NumLocks = Package.JobStatistics.NumLocks
                                .NumQueuedForRetry = Package.JobStatistics.NumQueuedForRetry
                                .NumQueuedTasks = Package.JobStatistics.NumQueuedTasks
                                .NumUnresolvedAlerts = Package.JobStatistics.NumAlerts
                                .NumWarnings = Package.JobStatistics.NumWarnings

                                .QueuedFolderItems = Package.JobStatistics.QueuedFolderItems
                                .QueuedFolderScans = Package.JobStatistics.QueuedFolderScans
                                .QueuedJrnlEvents = Package.JobStatistics.QueuedJrnlEvents

                                ' The alerts button is only ever made visible here, when alerts
                                ' exist for a scheduled job; it is never hidden by this code.
                                If .NumUnresolvedAlerts > 0 AndAlso g_CurrentStatus.ScheduleId <> 0 Then
                                    g_FormDataSource.AlertsButtonVisibility = Visibility.Visible
                                End If
                            End With
                        End If

                        If Not .JobStatus Is Nothing Then
                            OldStatus.JobStatus = .JobStatus
                            With OldStatus.JobStatus

                                ' For an endpoint monitor from another machine, the completion
                                ' time is reset to the sentinel, so the shift below skips it and
                                ' it reads as unset.
                                If ((g_CurrentStatus.Flags And SyncPackageFlags.IsEndpointMonitor) <> 0) AndAlso Package.PublisherMachine.ToUpperInvariant <> DorleTra.MachineName.LocalMachine.ComputerName.ToUpperInvariant Then
                                    .JobCompletedTime = #1/1/1900#
                                End If
                                If .JobCompletedTime <> #1/1/1900# Then
                                    .JobCompletedTime -= TimeDifference
                                End If
                                If .JobStartTime <> #1/1/1900# Then
                                    .JobStartTime -= TimeDifference
                                End If

                                g_FormDataSource.ServerName = g_CurrentStatus.JobStatus.ServerName
                                g_FormDataSource.JobPackageLine = g_CurrentStatus.JobStatus.JobName
                                ' The type name is a message text by job type, with the real-time
                                ' case shown as an endpoint monitor when that flag is set.
                                Select Case .JobType
                                    Case SPIEnums.SyncObjectTypes.Unknown
                                        g_FormDataSource.JobTypeName = SPI_Msg(752)

                                    Case SPIEnums.SyncObjectTypes.SyncRealTime
                                        g_FormDataSource.JobTypeName = SPI_Msg(4715)
                                        If (g_CurrentStatus.Flags And SyncPackageFlags.IsEndpointMonitor) <> 0 Then
                                            g_FormDataSource.JobTypeName = "Endpoint Monitor"
                                        End If

                                    Case Else
                                        g_FormDataSource.JobTypeName = SPI_Msg(4716)
                                End Select

                                ' A relation that differs from the job name, or a multi-step job,
                                ' adds a second line with the relation. For an Unknown job type
                                ' the step counter is included, for example step 2 of 3. Otherwise
                                ' the second line is a blank space, so the text keeps two lines.
                                If Len(.RelationName) > 0 Then
                                    If (.RelationName <> .JobName) OrElse (.NumSteps > 1) Then
                                        g_FormDataSource.JobTypeName &= vbCrLf & SPI_Msg(4716)

                                        If .NumSteps > 1 AndAlso .JobType = SPIEnums.SyncObjectTypes.Unknown Then
                                            g_FormDataSource.JobPackageLine = .JobName & vbCrLf & .RelationName & String.Format(SPI_Msg(5552), .CurStep, .NumSteps)
                                        Else
                                            g_FormDataSource.JobPackageLine = .JobName & vbCrLf & .RelationName
                                        End If
                                    Else
                                        g_FormDataSource.JobPackageLine = .JobName & vbCrLf & " "
                                    End If
                                Else
                                    g_FormDataSource.JobPackageLine = .JobName & vbCrLf & " "
                                End If

                            End With
                        End If

                        If Not ((.StatusChange And StatusSendFlags.LockFiles) = StatusSendFlags.None) AndAlso .LockStatuses Is Nothing Then
                            .LockStatuses = {}
                        End If
                        ' An empty lock array skips the merge and leaves held locks as they are.
                        ' Inside, an empty LockId clears all held locks first. An empty FileName
                        ' removes that lock, and any other entry is added or replaced with its
                        ' start time shifted and its next test time set to now.
                        If Not .LockStatuses Is Nothing AndAlso .LockStatuses.Count > 0 Then
                            If OldStatus.LockStatusList Is Nothing Then OldStatus.LockStatusList = New Dictionary(Of Guid, SPIFileIOShared.LockStatus)
                            For Each Lock As SPIFileIOShared.LockStatus In .LockStatuses
                                With Lock
                                    If .LockId = Guid.Empty Then
                                        g_CurrentStatus.LockStatusList.Clear()
                                    End If
                                    If Len(.FileName) = 0 Then
                                        If g_CurrentStatus.LockStatusList.ContainsKey(.LockId) Then
                                            g_CurrentStatus.LockStatusList.Remove(.LockId)
                                        End If
                                    Else
                                        If .LockStartTime <> #1/1/1900# Then
                                            .LockStartTime -= TimeDifference
                                        End If
                                        Lock.NextLockTestTime = Date.UtcNow
                                        If g_CurrentStatus.LockStatusList.ContainsKey(.LockId) Then
                                            g_CurrentStatus.LockStatusList(.LockId) = Lock
                                        Else
                                            g_CurrentStatus.LockStatusList.Add(.LockId, Lock)
                                        End If
                                    End If
                                End With
                            Next
                            ' The held locks are checked against the statistics count. There are
                            ' more than the count, or the counts differ when statistics were
                            ' subscribed. The mismatch is logged, and if the statistics report no
                            ' locks the held list is emptied: 3 held with NumLocks 0 leaves 0.
                            If g_CurrentStatus.LockStatusList.Count > g_FormDataSource.NumLocks OrElse
                                    (((g_SubscriptionRequest.DetailsNeeded And SPIFileIOShared.SubscriptionDetailsNeeded.JobStatistics) <> 0) AndAlso g_CurrentStatus.LockStatusList.Count <> g_FormDataSource.NumLocks) Then
                                If cSPI.cSPILog.LogIsActive Then
                                    cSPI.cSPILog.InsertMsg(String.Format("LockStatusList.Count={0:n0} but JobStatistics.NumLocks={1:n0}", g_CurrentStatus.LockStatusList.Count, g_FormDataSource.NumLocks), True, True)
                                    Dim strTemp = New Text.StringBuilder(4096)
                                    strTemp.AppendLine("LockStatusList held by SyncStatusD:")
                                    For Each LStat In g_CurrentStatus.LockStatusList.Values
                                        strTemp.AppendLine(LStat.ToString)
                                    Next
                                    cSPI.cSPILog.InsertMsg(strTemp.ToString, True, True)
                                End If
                                If g_FormDataSource.NumLocks = 0 Then
                                    g_CurrentStatus.LockStatusList.Clear()
                                End If
                            End If
                            If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg(String.Format("g_CurrentStatus.LockStatusList.Count={0:n0}", g_CurrentStatus.LockStatusList.Count), True, True)
                        End If

                        ' Publisher identity is copied last, and RefreshStatus marks that at least
                        ' one package passed the filters.
                        OldStatus.JobId = .JobId
                        OldStatus.PublisherDetailLevel = .PublisherDetailLevel
                        OldStatus.PublisherMachine = .PublisherMachine
                        OldStatus.PublisherType = .PublisherType
                        RefreshStatus = True

                        If ((.StatusChange And StatusSendFlags.PendingActions) <> 0) AndAlso .PendingActions Is Nothing Then
                            .PendingActions = {}
                        End If
                        If Not .PendingActions Is Nothing Then
                            For Each fas As SPIFileIOShared.FileActionStatus In .PendingActions
                                If fas.StartTime <> #1/1/1900# Then
                                    fas.StartTime -= TimeDifference
                                End If
                            Next
                            g_FormDataSource.PendingActions = .PendingActions
                        End If


                        If ((.StatusChange And StatusSendFlags.QueuedForRetry) <> 0) AndAlso .QueuedForRetry Is Nothing Then
                            .QueuedForRetry = {}
                        End If
                        If Not .QueuedForRetry Is Nothing Then
                            g_FormDataSource.QueuedForRetry = .QueuedForRetry
                        End If

                        If Not .RelationStatistics Is Nothing Then
                            OldStatus.RelationStatistics = .RelationStatistics
                        End If

                    End With
                Next

            End SyncLock

            ' Called after the lock is released, so the form's refresh does not run while the
            ' merge still holds it.
            If RefreshStatus Then g_frmStatus.SetShortTimer()
            Return

        Catch ex As SPIException
            g_WPFThemes.DisplayAlert(SPIException.MELRADEX_ExceptionMessage(ex))

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)

        Finally
            cSPI.SPI_RoutinePop(Indx)

        End Try


    End Sub




End Module
