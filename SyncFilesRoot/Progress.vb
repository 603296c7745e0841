' Gathers the running progress of a sync job into one shared PublisherInfo object and publishes it
' to a list of subscribed status services. The job, step, folder and counter methods change fields
' of m_CurrentStatus under m_LockStatus and OR a section bit into StatusChange, so the bits
' collect everything that changed since the last publish. SendStatus runs from the one-second
' status timer or is called directly. It refreshes the queue, journal and lock figures, takes a
' snapshot, clears StatusChange, and sends each subscriber only the sections its StatusNeeds asks
' for, split into buffer-sized parts. Subscribers are added by SetLocalStatusService,
' ConnectToSchedulerServers and StatusPublisherRequest, and StatusPublisherRequest also recomputes
' which detailed data SendStatus must gather and whether the timer should run. Where both locks
' are held, m_LockStatus is taken before m_SchedulerServers.
Imports SPIComConfigLib.Enumerations.SPIEnumerations
Imports SPICommonSource.SPIEnumerations
Imports SPIStdBaseLib.SPIBaseWrapped
Imports SPIStdBaseLib.SPIEnterExitFlags
Imports SPIStdBaseWLib.SPIBaseWrapped.FunctionNames
Imports SPIStdEnumLib.SPIEnums
Imports SPIStdEnumLib.SureSyncEnums
Imports SyncQMgrLib.SyncQMgrLib
Imports SyncSQLDBLib.SyncSQLDBClass
Imports SyncFilesConstantsLib.SyncFilesConstantsRoot
Namespace SyncFilesRoot
''' <summary>
''' Holds the status timer and TimerPreview and disposes both. Nearly every member takes
''' m_LockStatus, so the counters can be updated from several threads while SendStatus reads them.
''' </summary>
Friend Class Progress
    Implements IDisposable
    ''' <summary>
    ''' Prefix for the trace names passed to cSPI.SPIEnter, for example "Progress.StartJob".
    ''' </summary>
    Private Const ModuleName As String = "Progress"

    Public WaitingForPreview As Boolean
    Public TimerPreview As SPITimer
    ''' <summary>
    ''' Starts True so the first ComputeNumQueuedForRetry call counts retries. RetryCountChanged and
    ''' the periodic checks set it again, and it is cleared once a count is actually taken.
    ''' </summary>
    Friend NeedRetryCounts As Boolean = True

    ''' <summary>
    ''' Offline-root text built by BuildOfflinePathsMsg. It is either empty or begins with vbCrLf,
    ''' so it can be appended straight after a message.
    ''' </summary>
    Private _OfflinePathsMsg As String = ""
    ''' <summary>
    ''' Builds the suffix appended to every status message, in this order: services delaying file
    ''' copies, the backup root scan message, then the offline roots. Each part starts with vbCrLf,
    ''' so a message "Scanning Folder. " stays on its own first line. The result is empty when there
    ''' is nothing to report.
    ''' </summary>
    Private ReadOnly Property OfflinePathsMsg As String
        Get
            Dim Result As String = ""
            If g_DelayFileCopies Then
                ' Collects the ComServerName of every service whose DelayFileCopies is set. With
                ' two such services A and B, the appended line reads "...too much activity on: A,
                ' B".
                Dim DelayCopiesInServiceNames As String() = (From s In ServiceSet.Values
                                                              Where s.DelayFileCopies
                                                              Select s.ComServerName).ToArray
                If DelayCopiesInServiceNames.Count > 0 Then
                    Result &= vbCrLf & "File copies delayed due to too much activity on: " & String.Join(", ", DelayCopiesInServiceNames)
                End If
            End If

            If Len(BackupRootScanMessage) > 0 Then
                Result &= vbCrLf & BackupRootScanMessage
            End If

            Result &= _OfflinePathsMsg

            Return Result

        End Get
    End Property

    Private _BackupRootScanMessage As String = ""
    ''' <summary>
    ''' Only a value that differs from the stored one raises the Messages bit and is logged, so
    ''' setting the same text again does not cause a resend.
    ''' </summary>
    Friend Property BackupRootScanMessage As String
        Get
            Return _BackupRootScanMessage
        End Get
        Set(value As String)
            If value <> _BackupRootScanMessage Then
                _BackupRootScanMessage = value
                m_CurrentStatus.StatusChange = m_CurrentStatus.StatusChange Or SPIFileIOShared.PublisherInfo.StatusChangeFlags.Messages
                If cSPI.cSPILog.LogIsActive Then
                    cSPI.cSPILog.InsertMsg("BackupRootScanMessage: " & BackupRootScanMessage)
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' The single live status object. Its StatusChange bits record which sections changed since
    ''' SendStatus last cleared them, and SendStatus uses those bits to decide what to clone and
    ''' send.
    ''' </summary>
    Private ReadOnly m_CurrentStatus As New SPIFileIOShared.PublisherInfo
    ''' <summary>
    ''' Subscribed status services, each with its own StatusNeeds filter and its own pending
    ''' StatusChanges. The list is locked on itself, not on m_LockStatus.
    ''' </summary>
    Private ReadOnly m_SchedulerServers As New List(Of SchedulerServer)
    ''' <summary>
    ''' Created by StartStatusTimer and set back to Nothing by StopStatusTimer and Dispose. Nothing
    ''' means no periodic publishing.
    ''' </summary>
    Private m_TimerStatus As SPITimer
    ''' <summary>
    ''' Guards m_CurrentStatus and the need flags. Code that also locks m_SchedulerServers takes
    ''' this lock first.
    ''' </summary>
    Private ReadOnly m_LockStatus As New Object

    ''' <summary>
    ''' The setter locks m_LockStatus but sets no StatusChange bit, so a new value goes out only
    ''' with the next publish that happens for another reason.
    ''' </summary>
    Public Property CurrentStatusFlags As SPIFileIOShared.StatusPackage.StatusPkg_Flags
        Get
            Return m_CurrentStatus.Flags
        End Get
        Set(value As SPIFileIOShared.StatusPackage.StatusPkg_Flags)
            SyncLock m_LockStatus
                m_CurrentStatus.Flags = value
            End SyncLock
        End Set
    End Property

    ''' <summary>
    ''' Fills the identity fields from ServiceSet and the local machine. JobStartTime and
    ''' JobCompletedTime start at DBDateZero, which JobDuration reads as "not completed", and
    ''' RelationStartTime starts at the current UTC time. The array fields get empty arrays instead
    ''' of Nothing.
    ''' </summary>
    Public Sub New()
        With m_CurrentStatus
            .RequestId = Guid.NewGuid()
            .JobDisplayId = ServiceSet.JobDisplayId
            .JobId = ServiceSet.JobId
            .JobStatistics = New SPIFileIOShared.JobStatistics
            .RelationStatistics = New SPIFileIOShared.JobStatistics
            .JobId = ServiceSet.JobId
            .JobDisplayId = ServiceSet.JobDisplayId
            .PublisherUserId = Environment.UserDomainName & "\" & Environment.UserName
            .PublisherMachine = MachineName.LocalMachine.ComputerName
            .PublisherType = cSPI.MELRADEXProgramId
            .JobStatus = New SPIFileIOShared.JobStatus
            With .JobStatus
                .JobCompletedTime = DBDateZero
                .JobStartTime = DBDateZero
                .JobStatus = JobObjectStatus.Active
                .RelationStartTime = Date.UtcNow
                .ServerName = MachineName.LocalMachine.ComputerName
                .FolderId = DesktopFolderId
                .DesktopFolderName = DesktopFolderName
                .ParentFolderIds = ParentFolderIds
                .ParentFolderNames = ParentFolderNames
            End With
            .ObjectChange = New SPIFileIOShared.ObjectChange
            With .ObjectChange
                .DBGuid = Guid.Empty
                .Flags = 0
                .JobId = ServiceSet.JobId
                .PublisherType = cSPI.MELRADEXProgramId
            End With
            .PendingActions = New SPIFileIOShared.FileActionStatus() {}
            .FileActionStatuses = New SPIFileIOShared.FileActionStatus() {}
            .QueuedForRetry = New String() {}
            .LockStatuses = New SPIFileIOShared.LockStatus() {}
        End With
    End Sub

    ''' <summary>
    ''' Records the local service id and adds the local service as a subscriber asking for JobDone
    ''' and StepDone. It adds it only while the list is empty, so calling again after other
    ''' subscribers exist adds nothing.
    ''' </summary>
    Friend Sub SetLocalStatusService()
        m_CurrentStatus.ComServiceId = ServiceSet.LocalServiceItem.ComServerGuid
        SyncLock m_SchedulerServers
            If m_SchedulerServers.Count = 0 Then
                Dim LocalServiceLog As New SchedulerServer
                LocalServiceLog.ServiceItem = ServiceSet.LocalServiceItem
                LocalServiceLog.StatusNeeds.DetailsNeeded = SPIFileIOShared.SubscribeRequest.StatusDetailFlags.JobDone Or SPIFileIOShared.SubscribeRequest.StatusDetailFlags.StepDone
                m_SchedulerServers.Add(LocalServiceLog)
            End If
        End SyncLock

    End Sub

    Friend ReadOnly Property JobName As String
        Get
            SyncLock m_LockStatus
                Return m_CurrentStatus.JobStatus.JobName
            End SyncLock
        End Get
    End Property

    Friend ReadOnly Property JobCompletionTime As Date
        Get
            SyncLock m_LockStatus
                Return m_CurrentStatus.JobStatus.JobCompletedTime
            End SyncLock
        End Get
    End Property
    Friend ReadOnly Property JobStartTime As Date
        Get
            SyncLock m_LockStatus
                Return m_CurrentStatus.JobStatus.JobStartTime
            End SyncLock
        End Get
    End Property
    ''' <summary>
    ''' Step time comes from RelationStartTime, which is set by the constructor, by
    ''' SetIntervalStartTime, and by StartStep when it clears the relation statistics.
    ''' </summary>
    Friend ReadOnly Property StepStartTime As Date
        Get
            SyncLock m_LockStatus
                Return m_CurrentStatus.JobStatus.RelationStartTime
            End SyncLock
        End Get
    End Property
    Friend Sub SetIntervalStartTime(StartTime As Date)
        SyncLock m_LockStatus
            m_CurrentStatus.JobStatus.RelationStartTime = StartTime
        End SyncLock
    End Sub
    ''' <summary>
    ''' While JobCompletedTime is still DBDateZero the job counts as running and is measured up to
    ''' now. For example, a start at 10:00 UTC read at 10:05 gives 5 minutes; after JobCompleted
    ''' stamps 10:07, the value stays fixed at 7 minutes. All stamps are UTC.
    ''' </summary>
    Friend ReadOnly Property JobDuration As TimeSpan
        Get
            SyncLock m_LockStatus
                With m_CurrentStatus.JobStatus
                    If .JobCompletedTime = DBDateZero Then
                        Return Date.UtcNow - .JobStartTime
                    Else
                        Return .JobCompletedTime - .JobStartTime
                    End If
                End With
            End SyncLock
        End Get
    End Property
    ''' <summary>
    ''' Always measured up to now, because no step completion time is stored.
    ''' </summary>
    Friend ReadOnly Property StepDuration As TimeSpan
        Get
            SyncLock m_LockStatus
                With m_CurrentStatus.JobStatus
                    Return Date.UtcNow - .RelationStartTime
                End With
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' Advanced only by StartStep when IncrementStep is True, and copied into JobStatus.CurStep
    ''' there.
    ''' </summary>
    Private m_CurStep As Integer
    ''' <summary>
    ''' The getter reads without the lock, while the setter locks and raises JobInfo so subscribers
    ''' learn the new step total.
    ''' </summary>
    Friend Property StepCount As Integer
        Get
            Return m_CurrentStatus.JobStatus.NumSteps
        End Get
        Set(value As Integer)
            SyncLock m_LockStatus
                m_CurrentStatus.JobStatus.NumSteps = value
                m_CurrentStatus.StatusChange = m_CurrentStatus.StatusChange Or SPIFileIOShared.PublisherInfo.StatusChangeFlags.JobInfo
            End SyncLock
        End Set
    End Property

    ''' <summary>
    ''' Clone runs inside m_LockStatus, so it cannot run while an increment method is changing the
    ''' counters. The relation version below works the same way.
    ''' </summary>
    Friend ReadOnly Property CurrentJobStatistics As SPIFileIOShared.JobStatistics
        Get
            SyncLock m_LockStatus
                Return m_CurrentStatus.JobStatistics.Clone()
            End SyncLock
        End Get
    End Property

    Friend ReadOnly Property CurrentRelationStatistics As SPIFileIOShared.JobStatistics
        Get
            SyncLock m_LockStatus
                Return m_CurrentStatus.RelationStatistics.Clone()
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' Zero or negative byte counts are ignored. A positive count is added to both the job and the
    ''' relation totals, and both the Performance and RelationPerformance bits are raised. For
    ''' example, job 5,000 and step 2,000 plus NumBytes 1,000 give 6,000 and 3,000. RelItem is used
    ''' only to name the relation in the log line.
    ''' </summary>
    Friend Sub IncrementStepBytesCopied(NumBytes As Long, Optional RelItem As JobItem = Nothing)
        If NumBytes > 0 Then
            SyncLock m_LockStatus
                m_CurrentStatus.StatusChange = m_CurrentStatus.StatusChange Or SPIFileIOShared.PublisherInfo.StatusChangeFlags.Performance
                m_CurrentStatus.JobStatistics.BytesCopied += NumBytes
                m_CurrentStatus.RelationStatistics.BytesCopied += NumBytes
                m_CurrentStatus.StatusChange = m_CurrentStatus.StatusChange Or SPIFileIOShared.PublisherInfo.StatusChangeFlags.RelationPerformance
                If cSPI.cSPILog.LogIsActive Then
                    Dim RelationName As String = ""
                    If RelItem IsNot Nothing Then
                        RelationName = RelItem.Name
                    End If
                    cSPI.cSPILog.InsertMsg($"New Bytes={NumBytes:n0} for '{RelationName}', Job BytesCopied={m_CurrentStatus.JobStatistics.BytesCopied:n0}, Step BytesCopied={m_CurrentStatus.RelationStatistics.BytesCopied:n0}")
                End If
            End SyncLock
        End If
    End Sub

    ''' <summary>
    ''' Copies the running totals from JobSet and Job instead of adding to them. It sets the change
    ''' bits only when either total differs, so repeated calls with no new traffic do not trigger a
    ''' publish.
    ''' </summary>
    Friend Sub SaveBytesTransmitted(Job As JobItem)
        SyncLock m_LockStatus
            If m_CurrentStatus.JobStatistics.BytesTransmitted <> JobSet.BytesTransmitted OrElse
                     m_CurrentStatus.RelationStatistics.BytesTransmitted <> Job.BytesTransmitted Then
                m_CurrentStatus.StatusChange = m_CurrentStatus.StatusChange Or SPIFileIOShared.PublisherInfo.StatusChangeFlags.Performance
                m_CurrentStatus.JobStatistics.BytesTransmitted = JobSet.BytesTransmitted
                m_CurrentStatus.RelationStatistics.BytesTransmitted = Job.BytesTransmitted
                m_CurrentStatus.StatusChange = m_CurrentStatus.StatusChange Or SPIFileIOShared.PublisherInfo.StatusChangeFlags.RelationPerformance
                If cSPI.cSPILog.LogIsActive Then
                    cSPI.cSPILog.InsertMsg($"Job '{Job.Name}', BytesTransmitted={m_CurrentStatus.JobStatistics.BytesTransmitted:n0}, Step BytesTransmitted={m_CurrentStatus.RelationStatistics.BytesTransmitted:n0}")
                End If
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Items loaded in the current folder. StartFolder resets it and IncrementItemsRead advances
    ''' it.
    ''' </summary>
    Private m_FolderItemsLoaded As Integer
    ''' <summary>
    ''' Set by StatusPublisherRequest when any subscriber asks for the retry queue. It turns on the
    ''' queue and activity gathering in SendStatus and the retry listing in
    ''' ComputeNumQueuedForRetry.
    ''' </summary>
    Private m_NeedDetailedStatus As Boolean
    ''' <summary>
    ''' Set when any subscriber asks for lock status, so SendStatus queries the locking controller
    ''' in detail.
    ''' </summary>
    Private m_NeedLockStatus As Boolean
    ''' <summary>
    ''' Set when a lock-status subscriber also asks for agent lock status. It is passed to
    ''' GetLockStatus as the all-locks switch.
    ''' </summary>
    Private m_NeedAllLockStatus As Boolean

    ''' <summary>
    ''' Performance is raised only on an actual change of the value.
    ''' </summary>
    Public Property QueuedFolderItems As Integer
        Get
            Return m_CurrentStatus.JobStatistics.QueuedFolderItems
        End Get
        Set(value As Integer)
            SyncLock m_LockStatus
                If m_CurrentStatus.JobStatistics.QueuedFolderItems <> value Then
                    m_CurrentStatus.JobStatistics.QueuedFolderItems = value
                    m_CurrentStatus.StatusChange = m_CurrentStatus.StatusChange Or SPIFileIOShared.PublisherInfo.StatusChangeFlags.Performance
                End If
            End SyncLock
        End Set
    End Property

    ''' <summary>
    ''' Returns the live object, not a snapshot. Changes made through it bypass m_LockStatus and set
    ''' no StatusChange bits.
    ''' </summary>
    Public ReadOnly Property CurrentStatus As SPIFileIOShared.PublisherInfo
        Get
            Return m_CurrentStatus
        End Get
    End Property

    ''' <summary>
    ''' Replaces Messages with Msg followed by the offline suffix. When ClearScanSubfolder is True
    ''' (the default) it also blanks ScanSubFolder. SendImmediately can only be switched on here;
    ''' SendStatus switches it off. The immediate send runs after the lock is released, so the lock
    ''' is not held during publishing.
    ''' </summary>
    Public Sub StartInitTask(Msg As String, Optional SendImmediately As Boolean = False, Optional ClearScanSubfolder As Boolean = True)
        SyncLock m_LockStatus
            If ClearScanSubfolder Then
                m_CurrentStatus.ScanSubFolder = ""
            End If
            m_CurrentStatus.Messages = Msg & OfflinePathsMsg
            If SendImmediately Then
                m_CurrentStatus.SendImmediately = SendImmediately
            End If
            m_CurrentStatus.StatusChange = m_CurrentStatus.StatusChange Or SPIFileIOShared.PublisherInfo.StatusChangeFlags.Messages
        End SyncLock

        If cSPI.cSPILog.LogIsActive Then
            cSPI.cSPILog.InsertMsg("StartInitTask: " & Msg)
        End If

        If SendImmediately Then
            SendStatus()
        End If

    End Sub

    ''' <summary>
    ''' Sets the job name, which also becomes the log title, and the job type, then raises JobInfo.
    ''' In immediate command-line mode a message suffix is added to the published name but not to
    ''' the log title.
    ''' </summary>
    Public Sub InitializeJob(JobName As String, ObjType As SyncObjectTypes)
        SyncLock m_LockStatus
            m_CurrentStatus.JobStatus.JobName = JobName
            cSPI.cSPILog.Title = JobName
            If SyncRunMode = SyncRunModes.CommandLineImmediate Then
                m_CurrentStatus.JobStatus.JobName &= SPI_Msg(MsgName.Msg_Legacy_CommandLine)
            End If
            m_CurrentStatus.JobStatus.JobType = ObjType
            m_CurrentStatus.StatusChange = m_CurrentStatus.StatusChange Or SPIFileIOShared.PublisherInfo.StatusChangeFlags.JobInfo
        End SyncLock
    End Sub

    ''' <summary>
    ''' Resets the status for a new run: database guid, job identity, start time, Active state and
    ''' RelationId 0. It then builds DBConnectInfo with the job permissions. Messages, JobInfo,
    ''' DBInfo and RelationInfo are all raised so the next publish carries the whole picture. Any
    ''' failure is attached and rethrown to the caller.
    ''' </summary>
    Public Sub StartJob()
        ' Stays 0 if SPIEnter throws, and that value is what the Finally block passes to SPIExit.
        Dim StartHandle As Integer = Nothing
        Try
            StartHandle = cSPI.SPIEnter(ModuleName & ".StartJob")

            SyncLock m_LockStatus
                With m_CurrentStatus
                    ' The same DBGuid is copied into JobStatus, DBConnectInfo and ObjectChange
                    ' below, so all sections report one database.
                    .DBGuid = New Guid(cSyncCommon.GetDatabaseGUID())
                    .JobDisplayId = ServiceSet.JobDisplayId
                    .JobId = ServiceSet.JobId
                    m_CurrentStatus.StatusChange = m_CurrentStatus.StatusChange Or SPIFileIOShared.PublisherInfo.StatusChangeFlags.Messages
                    With .JobStatus
                        .DBGuid = m_CurrentStatus.DBGuid
                        .ExecId = cSyncCommon.ExecId
                        .DesktopFolderName = DesktopFolderName
                        .FolderId = DesktopFolderId
                        .ParentFolderIds = ParentFolderIds
                        .ParentFolderNames = ParentFolderNames
                        .JobDisplayId = ServiceSet.JobDisplayId
                        .JobName = JobSet.Name
                        If SyncRunMode = SyncRunModes.CommandLineImmediate Then
                            .JobName &= SPI_Msg(MsgName.Msg_Legacy_CommandLine)
                        End If
                        .JobStartTime = Date.UtcNow
                        .JobStatus = JobObjectStatus.Active
                        .JobType = SyncObjType
                        .RelationId = 0
                        .ScheduleId = cSyncCommon.ScheduleId
                        .ServerName = MachineName.LocalMachine.ComputerName
                    End With
                    m_CurrentStatus.StatusChange = m_CurrentStatus.StatusChange Or SPIFileIOShared.PublisherInfo.StatusChangeFlags.JobInfo
                    .DBConnectInfo = New SPIFileIOShared.DBConnectInfo
                    With .DBConnectInfo
                        .DBGuid = m_CurrentStatus.DBGuid
                        .JetPath = ""
                        .SQLDBName = cSyncDBAccess.SQLDatabaseName
                        .SQLServerName = cSyncDBAccess.SQLServerName
                        .Register1 = cSyncDBAccess.Register1
                        .Register2 = cSyncDBAccess.Register2
                        .SQLFailServer = cSyncDBAccess.SQLFailoverPartner

                        'Sync. security has more of the job permissions details
                        Dim JobRelationId As Integer
                        ' ShowDeleted is True when the DisableContinuousLogging flag is set.
                        ' Without a schedule (ScheduleId <= 0) the flag and RelationId come from
                        ' the first job item, fetched by index 1. With a schedule they come from
                        ' the schedule flags and RelationId stays 0. An empty JobSet leaves
                        ' RelationId 0 and ShowDeleted True.
                        Dim ShowDeleted As Boolean = True
                        If cSyncCommon.ScheduleId <= 0 Then
                            If JobSet.Count > 0 Then
                                JobRelationId = JobSet.Item(1, False).RelationId
                                ShowDeleted = (JobSet.Item(1, False).Flags And SyncRelationFlags.DisableContinuousLogging) <> 0
                            End If
                        Else
                            ShowDeleted = (JobSet.SchedFlags And SyncScheduleFlags.DisableContinuousLogging) <> 0
                        End If

                        ' The permission flags that come back are stored in PermissionsGranted
                        ' next to PermissionsGroups. The PermissionsGranted function later pairs
                        ' the two arrays by index, so their order has to match.
                        Using JobSecurity As New SyncObjSecurityLib.SyncObjSecurity(cSPI, cSPIW, cSyncCommon)
                            Dim JobPermissions() As SPIEnums.PermissionGrantedFlags = Nothing
                            JobSecurity.JobPermissions(DesktopFolderId, cSyncCommon.ScheduleId, JobRelationId, ShowDeleted, .PermissionsGroups, JobPermissions, cSyncCommon.cSyncDBAccess.Tables.Security)
                            .PermissionsGranted = JobPermissions
                        End Using
                    End With

                    m_CurrentStatus.StatusChange = m_CurrentStatus.StatusChange Or SPIFileIOShared.PublisherInfo.StatusChangeFlags.DBInfo

                    .ObjectChange.DBGuid = m_CurrentStatus.DBGuid

                    m_CurrentStatus.StatusChange = m_CurrentStatus.StatusChange Or SPIFileIOShared.PublisherInfo.StatusChangeFlags.RelationInfo
                    If cSPI.cSPILog.LogIsActive Then
                        cSPI.cSPILog.InsertMsg("Current Status on job start:" & Environment.NewLine & m_CurrentStatus.ToString())
                    End If

                End With

            End SyncLock

        Catch ex As Exception
            ' The exception is rethrown after being attached, so the caller sees the failure, and
            ' the Finally block still closes the trace entry.
            SPI_AssertErrAttach(ex)

            Throw
        Finally
            cSPI.SPIExit(StartHandle)
        End Try
    End Sub

    ''' <summary>
    ''' Decides whether the one-second publisher should run. It never runs once TerminateProg is
    ''' set. Otherwise it runs if any subscriber's DetailsNeeded shares a bit with the fixed mask
    ''' below. Start and stop are called after both locks are released, and each does nothing if the
    ''' timer is already in the wanted state.
    ''' </summary>
    Public Sub CheckIfStatusTimerIsNeeded()
        Dim NeedStatusTimer As Boolean
        SyncLock m_LockStatus
            If TerminateProg Then
                NeedStatusTimer = False
            Else
                SyncLock m_SchedulerServers
                    For Each SchedServer As SchedulerServer In m_SchedulerServers
                        If SchedServer.StatusNeeds IsNot Nothing Then
                            ' Subscribers that have not yet sent a request may have StatusNeeds
                            ' set to Nothing, so they are skipped rather than dereferenced.
                            If (SchedServer.StatusNeeds.DetailsNeeded And CType(14, SPIFileIOShared.SubscribeRequest.StatusDetailFlags)) <> 0 Then
                                NeedStatusTimer = True
                                Exit For
                            End If
                        End If
                    Next
                End SyncLock
            End If
        End SyncLock
        If NeedStatusTimer Then
            StartStatusTimer()
        Else
            StopStatusTimer()
        End If

    End Sub

    ''' <summary>
    ''' Creates the timer only when none exists, so repeated calls keep the one running timer. A
    ''' 1000 ms interval with EventType SendStatus is the case StatusTimer_Elapsed routes to
    ''' SendStatus.
    ''' </summary>
    Private Sub StartStatusTimer()
        Dim StartHandle As Integer = Nothing
        Try
            StartHandle = cSPI.SPIEnter(ModuleName & ".StartStatusTimer")
            SyncLock m_LockStatus
                If m_TimerStatus Is Nothing Then
                    m_TimerStatus = New SPITimer(1000, SPITimer.TimerTypes.SyncProgressTimer)
                    m_TimerStatus.EventType = EnumTimers.SendStatus
                    m_TimerStatus.StartTimer()
                End If
            End SyncLock
        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            Throw
        Finally
            cSPI.SPIExit(StartHandle)
        End Try
    End Sub

    ''' <summary>
    ''' Stops, disposes and clears the timer, so a later StartStatusTimer creates a fresh one.
    ''' Calling it with no timer does nothing.
    ''' </summary>
    Private Sub StopStatusTimer()
        Dim StopHandle As Integer = Nothing
        Try
            StopHandle = cSPI.SPIEnter(ModuleName & ".StopStatusTimer")
            SyncLock m_LockStatus
                If m_TimerStatus IsNot Nothing Then
                    m_TimerStatus.StopTimer()
                    m_TimerStatus.Dispose()
                    m_TimerStatus = Nothing
                End If
            End SyncLock
        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            Throw
        Finally
            cSPI.SPIExit(StopHandle)
        End Try

    End Sub

    ''' <summary>
    ''' Sets the step identity and folder details and raises JobInfo. Relation statistics are reset
    ''' only when ClearStats is True and SyncObjType is None. The message is reset to just the
    ''' offline suffix. In CommandLineEdit mode the status is pushed at once. Every exception is
    ''' reported through AssertDebugNotify and not rethrown, so starting a step does not fail the
    ''' caller.
    ''' </summary>
    Public Sub StartStep(StepName As String, RelId As Integer, ClearStats As Boolean, Optional IncrementStep As Boolean = False)
        Dim StepHandle As Integer = Nothing
        Try
            StepHandle = cSPI.SPIEnter(ModuleName & ".StartStep " & StepName)

            SyncLock m_LockStatus
                If IncrementStep Then
                    m_CurStep += 1
                End If
                With m_CurrentStatus.JobStatus
                    .CurStep = m_CurStep
                    .RelationId = RelId
                    ' A Nothing step name is published as an empty string.
                    .RelationName = If(StepName, "")
                    .DesktopFolderName = DesktopFolderName
                    .FolderId = DesktopFolderId
                    .ParentFolderIds = ParentFolderIds
                    .ParentFolderNames = ParentFolderNames
                End With
                m_CurrentStatus.StatusChange = m_CurrentStatus.StatusChange Or SPIFileIOShared.PublisherInfo.StatusChangeFlags.JobInfo

                ' Example: ClearStats True for a normal relation job restarts the step clock at
                ' now and replaces the relation counters with a new JobStatistics. For any other
                ' SyncObjType the step figures keep running.
                If ClearStats AndAlso SyncObjType = SPIEnums.SyncObjectTypes.None Then
                    m_CurrentStatus.JobStatus.RelationStartTime = Date.UtcNow
                    m_CurrentStatus.RelationStatistics = New SPIFileIOShared.JobStatistics
                    m_CurrentStatus.StatusChange = m_CurrentStatus.StatusChange Or SPIFileIOShared.PublisherInfo.StatusChangeFlags.RelationPerformance
                End If
                m_CurrentStatus.Messages = OfflinePathsMsg
                ' A job with a single step logs no begin-step event; only jobs with two or more
                ' steps record each step start.
                If m_CurrentStatus.JobStatus.NumSteps > 1 AndAlso SyncObjType = SyncObjectTypes.None Then
                    cSyncCommon.LogEvent(EventSeverity.Information, EventCategory.JobInfo, String.Format(SPI_Msg(MsgName.MsgSyncBeginStep), StepName), relationId:=RelId)
                End If

            End SyncLock

            If SyncRunMode = SyncRunModes.CommandLineEdit Then
                SyncLock m_LockStatus
                    m_CurrentStatus.SendImmediately = True
                End SyncLock
                SendStatus()
            End If

            ' ConnectToSchedulerServers rate-limits itself to once an hour, so calling it on every
            ' step is cheap after the first time.
            ConnectToSchedulerServers()

        Catch ex As Exception
            AssertDebugNotify(ex)
        Finally
            cSPI.SPIExit(StepHandle)
        End Try

    End Sub

    ''' <summary>
    ''' Resets the per-folder item counter used by IncrementItemsRead and publishes the folder being
    ''' scanned. A folder-scan trigger adds the scan reason to the message; other triggers leave
    ''' only the offline suffix. The log line is written from a copy after the lock is released.
    ''' </summary>
    Public Sub StartFolder(TriggerRequest As SPIFileIOShared.FileTaskRequest)
        Dim InsertMsg As String
        SyncLock m_LockStatus
            m_CurrentStatus.StatusChange = m_CurrentStatus.StatusChange Or SPIFileIOShared.PublisherInfo.StatusChangeFlags.Messages
            m_FolderItemsLoaded = 0
            m_CurrentStatus.ScanSubFolder = CurJobItem.SubDir
            m_CurrentStatus.StatusChange = m_CurrentStatus.StatusChange Or SPIFileIOShared.PublisherInfo.StatusChangeFlags.Messages
            If TriggerRequest.IsFolderScan Then
                m_CurrentStatus.Messages = "Scanning Folder. "
                m_CurrentStatus.Messages &= cSyncWatch.DisplayScanReason(TriggerRequest.Flags) & OfflinePathsMsg
            Else
                m_CurrentStatus.Messages = OfflinePathsMsg
            End If

            InsertMsg = "StartFolder " & CurJobItem.SubDir &
                vbCrLf & m_CurrentStatus.Messages
        End SyncLock
        cSPI.cSPILog.InsertMsg(InsertMsg)
    End Sub

    ''' <summary>
    ''' Raises the Messages bit on every call, but rewrites the text only on every 1000th item. For
    ''' example, item 1,000 and item 2,000 change the "items loaded" text, while item 1,500 only
    ''' advances the counter.
    ''' </summary>
    Public Sub IncrementItemsRead()
        SyncLock m_LockStatus
            m_CurrentStatus.StatusChange = m_CurrentStatus.StatusChange Or SPIFileIOShared.PublisherInfo.StatusChangeFlags.Messages
            m_FolderItemsLoaded += 1
            If m_FolderItemsLoaded Mod 1000 = 0 Then
                m_CurrentStatus.Messages = "Scanning Folder. "
                m_CurrentStatus.Messages &= String.Format(SPI_Msg(MsgName.MsgScanFolderItemsLoaded), m_FolderItemsLoaded) & OfflinePathsMsg
                m_CurrentStatus.StatusChange = m_CurrentStatus.StatusChange Or SPIFileIOShared.PublisherInfo.StatusChangeFlags.Messages
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' A job without a schedule (ScheduleId &lt;= 0) is marked Qualified; a scheduled job keeps its
    ''' current state. Stamping JobCompletedTime freezes JobDuration. The message reports either
    ''' cancellation, with CancelReason on its own line if one is given, or completion, and the
    ''' status is sent immediately.
    ''' </summary>
    Public Sub JobCompleted(NextExecution As Date, Optional CancelReason As String = "")

        Dim StartHandle As Integer = cSPI.SPIEnter(ModuleName & ".JobCompleted")
        SyncLock m_LockStatus
            If cSyncCommon.ScheduleId <= 0 Then
                m_CurrentStatus.JobStatus.JobStatus = JobObjectStatus.Qualified
            End If
            m_CurrentStatus.StatusChange = m_CurrentStatus.StatusChange Or SPIFileIOShared.PublisherInfo.StatusChangeFlags.JobInfo Or SPIFileIOShared.PublisherInfo.StatusChangeFlags.Messages
            m_CurrentStatus.JobStatus.JobCompletedTime = Date.UtcNow
            m_CurrentStatus.JobStatus.NextExecution = NextExecution
            If cSyncCommon.SyncStatus = SyncStsTypes.Canceled Then
                m_CurrentStatus.Messages = String.Format(SPI_Msg(MsgName.MsgJobCanceled), SyncObjTypeName)
                If Len(CancelReason) > 0 Then
                    m_CurrentStatus.Messages &= vbCrLf & CancelReason
                End If
            Else
                m_CurrentStatus.Messages = String.Format(SPI_Msg(MsgName.MsgJobSyncCompleted), SyncObjTypeName)
            End If
            m_CurrentStatus.Messages &= OfflinePathsMsg
            m_CurrentStatus.SendImmediately = True
        End SyncLock
        SendStatus()
        cSPI.SPIExit(StartHandle)
    End Sub

    ''' <summary>
    ''' Each increment method updates the job total and the current relation total together and
    ''' raises both the Performance and RelationPerformance bits.
    ''' </summary>
    Public Sub IncrementFolderScans()
        SyncLock m_LockStatus
            m_CurrentStatus.JobStatistics.FoldersScanned += 1
            m_CurrentStatus.StatusChange = m_CurrentStatus.StatusChange Or SPIFileIOShared.PublisherInfo.StatusChangeFlags.Performance
            m_CurrentStatus.RelationStatistics.FoldersScanned += 1
            m_CurrentStatus.StatusChange = m_CurrentStatus.StatusChange Or SPIFileIOShared.PublisherInfo.StatusChangeFlags.RelationPerformance
        End SyncLock
    End Sub

    ''' <summary>
    ''' Always refreshes the alert counts from cAlertMessage. A Severity whose value is 50 or more
    ''' counts as a warning, the Exception severity counts as an exception, and any other severity
    ''' only refreshes the alert figures.
    ''' </summary>
    Public Sub IncrementErrors(Severity As EventSeverity)
        SyncLock m_LockStatus
            m_CurrentStatus.StatusChange = m_CurrentStatus.StatusChange Or SPIFileIOShared.PublisherInfo.StatusChangeFlags.Performance

            m_CurrentStatus.JobStatistics.NumAlerts = cSyncCommon.cAlertMessage.NumCurrentAlerts
            m_CurrentStatus.JobStatistics.NumResolvedAlerts = cSyncCommon.cAlertMessage.NumCurrentResolvedAlerts
            If Severity >= CType(50, EventSeverity) Then
                m_CurrentStatus.JobStatistics.NumWarnings += 1
                m_CurrentStatus.RelationStatistics.NumWarnings += 1
                m_CurrentStatus.StatusChange = m_CurrentStatus.StatusChange Or SPIFileIOShared.PublisherInfo.StatusChangeFlags.RelationPerformance
            ElseIf Severity = EventSeverity.Exception Then
                m_CurrentStatus.JobStatistics.NumExceptions += 1
                m_CurrentStatus.RelationStatistics.NumExceptions += 1
                m_CurrentStatus.StatusChange = m_CurrentStatus.StatusChange Or SPIFileIOShared.PublisherInfo.StatusChangeFlags.RelationPerformance
            End If
        End SyncLock
    End Sub
    ''' <summary>
    ''' Also advances CurJobItem.FullScanNumFiles under the same lock, so the item's full-scan count
    ''' stays in step with FilesScanned.
    ''' </summary>
    Public Sub IncrementScanned(IsDir As Boolean)
        SyncLock m_LockStatus
            m_CurrentStatus.StatusChange = m_CurrentStatus.StatusChange Or SPIFileIOShared.PublisherInfo.StatusChangeFlags.Performance
            m_CurrentStatus.JobStatistics.FilesScanned += 1
            m_CurrentStatus.RelationStatistics.FilesScanned += 1
            m_CurrentStatus.StatusChange = m_CurrentStatus.StatusChange Or SPIFileIOShared.PublisherInfo.StatusChangeFlags.RelationPerformance
            CurJobItem.FullScanNumFiles += 1
        End SyncLock

    End Sub

    ''' <summary>
    ''' Adds Count rather than 1. For example, IsDir False with Count 3 adds 3 to FilesAdded for
    ''' both the job and the relation. IncrementDeleted below follows the same pattern.
    ''' </summary>
    Public Sub IncrementAdded(IsDir As Boolean, Count As Integer)
        SyncLock m_LockStatus
            m_CurrentStatus.StatusChange = m_CurrentStatus.StatusChange Or SPIFileIOShared.PublisherInfo.StatusChangeFlags.Performance
            If IsDir Then
                m_CurrentStatus.JobStatistics.FoldersAdded += Count
                m_CurrentStatus.RelationStatistics.FoldersAdded += Count
                m_CurrentStatus.StatusChange = m_CurrentStatus.StatusChange Or SPIFileIOShared.PublisherInfo.StatusChangeFlags.RelationPerformance
            Else
                m_CurrentStatus.JobStatistics.FilesAdded += Count
                m_CurrentStatus.RelationStatistics.FilesAdded += Count
                m_CurrentStatus.StatusChange = m_CurrentStatus.StatusChange Or SPIFileIOShared.PublisherInfo.StatusChangeFlags.RelationPerformance
            End If
        End SyncLock
    End Sub

    Public Sub IncrementDeleted(IsDir As Boolean, Count As Integer)
        SyncLock m_LockStatus
            m_CurrentStatus.StatusChange = m_CurrentStatus.StatusChange Or SPIFileIOShared.PublisherInfo.StatusChangeFlags.Performance
            If IsDir Then
                m_CurrentStatus.JobStatistics.FoldersDeleted += Count
                m_CurrentStatus.RelationStatistics.FoldersDeleted += Count
                m_CurrentStatus.StatusChange = m_CurrentStatus.StatusChange Or SPIFileIOShared.PublisherInfo.StatusChangeFlags.RelationPerformance
            Else
                m_CurrentStatus.JobStatistics.FilesDeleted += Count
                m_CurrentStatus.RelationStatistics.FilesDeleted += Count
                m_CurrentStatus.StatusChange = m_CurrentStatus.StatusChange Or SPIFileIOShared.PublisherInfo.StatusChangeFlags.RelationPerformance
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Replacements are always counted one at a time and only as files.
    ''' </summary>
    Public Sub IncrementReplaced()
        SyncLock m_LockStatus
            m_CurrentStatus.StatusChange = m_CurrentStatus.StatusChange Or SPIFileIOShared.PublisherInfo.StatusChangeFlags.Performance
            m_CurrentStatus.JobStatistics.FilesReplaced += 1
            m_CurrentStatus.RelationStatistics.FilesReplaced += 1
            m_CurrentStatus.StatusChange = m_CurrentStatus.StatusChange Or SPIFileIOShared.PublisherInfo.StatusChangeFlags.RelationPerformance
        End SyncLock
    End Sub

    ''' <summary>
    ''' Adds one altered item, to the folder counters when IsDir is True and to the file counters
    ''' otherwise.
    ''' </summary>
    Public Sub IncrementAltered(IsDir As Boolean)
        SyncLock m_LockStatus
            m_CurrentStatus.StatusChange = m_CurrentStatus.StatusChange Or SPIFileIOShared.PublisherInfo.StatusChangeFlags.Performance
            If IsDir Then
                m_CurrentStatus.JobStatistics.FoldersAltered += 1
                m_CurrentStatus.RelationStatistics.FoldersAltered += 1
                m_CurrentStatus.StatusChange = m_CurrentStatus.StatusChange Or SPIFileIOShared.PublisherInfo.StatusChangeFlags.RelationPerformance
            Else
                m_CurrentStatus.JobStatistics.FilesAltered += 1
                m_CurrentStatus.RelationStatistics.FilesAltered += 1
                m_CurrentStatus.StatusChange = m_CurrentStatus.StatusChange Or SPIFileIOShared.PublisherInfo.StatusChangeFlags.RelationPerformance
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Zeroes the copy, change and error counters in both the job and relation statistics and
    ''' empties FileActionStatuses. Scan counts, transmitted bytes, alert figures and queue figures
    ''' are left as they are.
    ''' </summary>
    Public Sub ResetJobCounters()
        SyncLock m_LockStatus
            With m_CurrentStatus.JobStatistics
                .BytesCopied = 0
                .FilesAdded = 0
                .FilesAltered = 0
                .FilesDeleted = 0
                .FilesReplaced = 0
                .FoldersAdded = 0
                .FoldersAltered = 0
                .FoldersAltered = 0
                .FoldersDeleted = 0
                .NumExceptions = 0
                .NumWarnings = 0
            End With
            m_CurrentStatus.StatusChange = m_CurrentStatus.StatusChange Or SPIFileIOShared.PublisherInfo.StatusChangeFlags.Performance
            m_CurrentStatus.FileActionStatuses = New SPIFileIOShared.FileActionStatus() {}
            With m_CurrentStatus.RelationStatistics
                .BytesCopied = 0
                .FilesAdded = 0
                .FilesAltered = 0
                .FilesDeleted = 0
                .FilesReplaced = 0
                .FoldersAdded = 0
                .FoldersAltered = 0
                .FoldersAltered = 0
                .FoldersDeleted = 0
                .NumExceptions = 0
                .NumWarnings = 0
            End With
            m_CurrentStatus.StatusChange = m_CurrentStatus.StatusChange Or SPIFileIOShared.PublisherInfo.StatusChangeFlags.RelationPerformance
        End SyncLock
    End Sub

    ''' <summary>
    ''' SendStatus is 1 and the others follow as 2 and 3. StatusTimer_Elapsed handles only
    ''' SendStatus and PingPreview; any other value passes through with no action.
    ''' </summary>
    Public Enum EnumTimers
        SendStatus = 1
        PingPreview
        SyncWatch
    End Enum

    ''' <summary>
    ''' Routes a timer tick by EventType. Afterwards the interval is raised to at least 1000 ms, so
    ''' a timer created with a shorter interval fires at most once a second after its first tick.
    ''' Exceptions are reported and not rethrown out of the timer callback.
    ''' </summary>
    Friend Sub StatusTimer_Elapsed(Timer As SPITimer)
        Dim TrackHandle As Integer = Nothing
        Try
            TrackHandle = cSPI.SPIEnter(ModuleName & ".StatusTimer_Elapsed")

            Select Case Timer.EventType
                Case EnumTimers.SendStatus
                    SendStatus()
                Case EnumTimers.PingPreview
                    PingPreview()
            End Select

            If Timer.Interval < 1000 Then Timer.Interval = 1000
        Catch ex As Exception

            AssertDebugNotify(ex)
        Finally
            cSPI.SPIExit(TrackHandle)
        End Try

    End Sub

    ''' <summary>
    ''' Replaces the relation counters with a new JobStatistics object instead of zeroing fields,
    ''' which resets every counter, including ones ResetJobCounters leaves alone.
    ''' </summary>
    Friend Sub ClearRelationStatistics()
        SyncLock m_LockStatus
            m_CurrentStatus.RelationStatistics = New SPIFileIOShared.JobStatistics
            m_CurrentStatus.StatusChange = m_CurrentStatus.StatusChange Or SPIFileIOShared.PublisherInfo.StatusChangeFlags.RelationPerformance
        End SyncLock
    End Sub

    ''' <summary>
    ''' Publishes the status. It first refreshes alert, journal, activity, queue and lock figures,
    ''' merging each result into m_CurrentStatus under the lock while the slow queries run outside
    ''' it. It then snapshots the status and clears StatusChange, and finally sends each subscriber
    ''' the sections it needs. Pending bits collect per subscriber in StatusChanges, so a failed
    ''' send is retried with everything next time.
    ''' </summary>
    Public Sub SendStatus()
        Static LastStatusSent As Date = DBDateZero
        ' A Static local, so one mutex per instance serializes this method across the timer thread
        ' and direct callers. Two publishes never interleave their parts. It is released in
        ' Finally.
        Static LockSendStatus As New SPIMutexTraced("LockSendStatus")
        Dim StatusHandle As Integer = Nothing
        Dim ComServices As List(Of SPIComServiceSetLib.ComServiceItem)
        Try
            StatusHandle = cSPI.SPIEnter(ModuleName & ".SendStatus")

            ComServices = ServiceSet.CloneAgentList

            LockSendStatus.WaitOne()
            Dim NeedDetailedStatus As Boolean
            Dim NeedLockStatus As Boolean
            Dim NeedAllLockStatus As Boolean
            Dim CurStatus As SPIFileIOShared.PublisherInfo
            SyncLock m_LockStatus
                ' The need flags are copied under the lock, so the rest of this pass works with
                ' one consistent set even if StatusPublisherRequest changes them meanwhile.
                NeedDetailedStatus = m_NeedDetailedStatus
                NeedLockStatus = m_NeedLockStatus
                NeedAllLockStatus = m_NeedAllLockStatus

                ' ScheduleId and JobKey are filled in on the first publish that still finds
                ' ScheduleId at 0.
                If m_CurrentStatus.ScheduleId = 0 Then
                    m_CurrentStatus.ScheduleId = cSyncCommon.ScheduleId
                    m_CurrentStatus.JobKey = cSyncCommon.JobKey
                End If
                ' Long messages are cut. For example, a 1,250-character message becomes its first
                ' 1,000 characters plus "...", 1,003 characters in all.
                If Len(m_CurrentStatus.Messages) > 1000 Then
                    m_CurrentStatus.Messages = Left(m_CurrentStatus.Messages, 1000) & "..."
                End If
                With m_CurrentStatus.JobStatistics
                    If m_CurrentStatus.JobStatistics.NumAlerts <> cSyncCommon.cAlertMessage.NumCurrentAlerts OrElse
                        m_CurrentStatus.JobStatistics.NumResolvedAlerts <> cSyncCommon.cAlertMessage.NumCurrentResolvedAlerts Then
                        m_CurrentStatus.JobStatistics.NumAlerts = cSyncCommon.cAlertMessage.NumCurrentAlerts
                        m_CurrentStatus.JobStatistics.NumResolvedAlerts = cSyncCommon.cAlertMessage.NumCurrentResolvedAlerts
                        m_CurrentStatus.StatusChange = m_CurrentStatus.StatusChange Or SPIFileIOShared.PublisherInfo.StatusChangeFlags.Performance
                    End If
                    ' The journal totals are rebuilt by summing every agent's counters.
                    ' Performance is raised only when the combined sum moves. For example, a
                    ' previous 40 processed plus 10 skipped (50) against a new 45 plus 10 (55)
                    ' raises it.
                    Dim PrevJrnlCount As Long = .JournalItemsSkipped +
                        .JournalItemsProcessed
                    .JournalItemsProcessed = 0
                    .JournalItemsSkipped = 0
                    For Each ComService As SPIComServiceSetLib.ComServiceItem In ComServices
                        .JournalItemsProcessed += ComService.JrnlNumItemsReturned
                        .JournalItemsSkipped += ComService.JrnlNumItemsSkipped
                    Next
                    If PrevJrnlCount <> .JournalItemsSkipped +
                     .JournalItemsProcessed Then
                        m_CurrentStatus.StatusChange = m_CurrentStatus.StatusChange Or SPIFileIOShared.PublisherInfo.StatusChangeFlags.Performance
                    End If
                End With

            End SyncLock

            ' Active copies, journal backlog and queued actions are gathered only when some
            ' subscriber asked for the retry queue and a queue manager exists.
            If NeedDetailedStatus AndAlso cQueueMgr IsNot Nothing Then
                Dim FileActions As List(Of SPIFileIOShared.FileActionStatus) = Nothing
                ' Once the job is canceled or beyond, an empty list is used instead of asking the
                ' queue manager.
                If cSyncCommon.SyncStatus >= SyncStsTypes.Canceled Then
                    'File copies are all canceled. So clear the FileActions
                    FileActions = New List(Of SPIFileIOShared.FileActionStatus)
                Else
                    cQueueMgr.GetActiveFileCopyStatus(FileActions)
                End If
                SyncLock m_LockStatus
                    ' With no active copies, the list and active byte totals are cleared, and the
                    ' bits raised, only if the list still had entries. Repeated idle passes
                    ' therefore publish nothing.
                    If FileActions Is Nothing OrElse FileActions.Count = 0 Then
                        'Clear status when no active files present
                        If m_CurrentStatus.FileActionStatuses IsNot Nothing AndAlso m_CurrentStatus.FileActionStatuses.Length <> 0 Then
                            m_CurrentStatus.StatusChange = m_CurrentStatus.StatusChange Or SPIFileIOShared.PublisherInfo.StatusChangeFlags.Activity Or SPIFileIOShared.PublisherInfo.StatusChangeFlags.Performance
                            m_CurrentStatus.JobStatistics.ActiveBytesCopied = 0
                            m_CurrentStatus.JobStatistics.ActiveBytesTransmitted = 0
                            m_CurrentStatus.FileActionStatuses = New SPIFileIOShared.FileActionStatus() {}
                        End If
                        If m_CurrentStatus.JobStatistics.NumActiveTasks <> 0 Then
                            m_CurrentStatus.StatusChange = m_CurrentStatus.StatusChange Or SPIFileIOShared.PublisherInfo.StatusChangeFlags.Performance
                            m_CurrentStatus.JobStatistics.NumActiveTasks = 0
                        End If

                    Else
                        'Recreate the sent status whenever any file act changes
                        m_CurrentStatus.StatusChange = m_CurrentStatus.StatusChange Or SPIFileIOShared.PublisherInfo.StatusChangeFlags.Activity Or SPIFileIOShared.PublisherInfo.StatusChangeFlags.Performance
                        m_CurrentStatus.JobStatistics.ActiveBytesCopied = 0
                        m_CurrentStatus.JobStatistics.ActiveBytesTransmitted = 0
                        Dim InstIndex As Integer
                        ' The loop runs backwards so RemoveAt does not shift entries still to be
                        ' visited. Entries with negative BytesTransmitted are dropped without
                        ' being counted. Valid ones are added to the active totals first and only
                        ' then trimmed while more than 30 remain. With 35 valid entries, indexes
                        ' 34 to 30 are counted and removed, indexes 29 to 0 stay, and the totals
                        ' include all 35.
                        For InstIndex = FileActions.Count - 1 To 0 Step -1
                            Dim InstItem As SPIFileIOShared.FileActionStatus = FileActions(InstIndex)
                            If InstItem.BytesTransmitted < 0 Then
                                FileActions.RemoveAt(InstIndex)

                            Else
                                m_CurrentStatus.JobStatistics.ActiveBytesCopied += InstItem.BytesCopied
                                m_CurrentStatus.JobStatistics.ActiveBytesTransmitted += InstItem.BytesTransmitted
                                'Lets try up to 30 active copies on status reports
                                If FileActions.Count > 30 Then
                                    FileActions.RemoveAt(InstIndex)
                                End If
                            End If
                        Next

                        m_CurrentStatus.FileActionStatuses = FileActions.ToArray
                        ' NumActiveTasks reports the entries kept for display, at most 30, not
                        ' every copy that was counted.
                        If m_CurrentStatus.JobStatistics.NumActiveTasks <> FileActions.Count Then
                            m_CurrentStatus.StatusChange = m_CurrentStatus.StatusChange Or SPIFileIOShared.PublisherInfo.StatusChangeFlags.Performance
                            m_CurrentStatus.JobStatistics.NumActiveTasks = FileActions.Count
                        End If
                    End If
                End SyncLock

                Dim LatestJrnlTime As Date
                Dim JournalCount As Integer = cQueueMgr.JrnlWorkQueueCount(LatestJrnlTime)
                SyncLock m_LockStatus
                    ' The journal backlog count is published only when it changes.
                    If m_CurrentStatus.JobStatistics.QueuedJrnlEvents <> JournalCount Then
                        m_CurrentStatus.StatusChange = m_CurrentStatus.StatusChange Or SPIFileIOShared.PublisherInfo.StatusChangeFlags.Performance
                        m_CurrentStatus.JobStatistics.QueuedJrnlEvents = JournalCount
                    End If
                End SyncLock

                Dim QueuedFileActs As List(Of SPIFileIOShared.FileActionStatus) = Nothing
                Dim ReplacedCount As Integer
                ' Fills the queued actions and ReplacedCount. ReplacedCount, not the list length,
                ' becomes NumQueuedTasks.
                cQueueMgr.GetQueuedEventStatus(QueuedFileActs, ReplacedCount, "")

                SyncLock m_LockStatus
                    If QueuedFileActs Is Nothing OrElse QueuedFileActs.Count = 0 Then
                        If m_CurrentStatus.PendingActions IsNot Nothing AndAlso m_CurrentStatus.PendingActions.Length > 0 Then
                            m_CurrentStatus.StatusChange = m_CurrentStatus.StatusChange Or SPIFileIOShared.PublisherInfo.StatusChangeFlags.PendingActions
                            m_CurrentStatus.PendingActions = New SPIFileIOShared.FileActionStatus() {}
                        End If

                        If m_CurrentStatus.JobStatistics.NumQueuedTasks <> 0 Then
                            m_CurrentStatus.StatusChange = m_CurrentStatus.StatusChange Or SPIFileIOShared.PublisherInfo.StatusChangeFlags.Performance
                            m_CurrentStatus.JobStatistics.NumQueuedTasks = 0
                        End If
                    Else
                        Dim NewPendingStatus As Boolean
                        ' PendingActions is replaced only when the queue looks different: a
                        ' different length, or any position whose FileName, SourceRoot (Nothing
                        ' compared as "") or DestRoots joined with "|" differ. A queue that only
                        ' changes its destination set still counts as new; an identical queue
                        ' raises no PendingActions bit.
                        If m_CurrentStatus.PendingActions Is Nothing OrElse m_CurrentStatus.PendingActions.Length <> QueuedFileActs.Count Then
                            NewPendingStatus = True
                        Else
                            For Index As Integer = 0 To QueuedFileActs.Count - 1
                                If m_CurrentStatus.PendingActions(Index).FileName = QueuedFileActs(Index).FileName Then
                                    If (If(m_CurrentStatus.PendingActions(Index).SourceRoot, "") = If(QueuedFileActs(Index).SourceRoot, "")) AndAlso
                                        String.Join("|", m_CurrentStatus.PendingActions(Index).DestRoots) = String.Join("|", QueuedFileActs(Index).DestRoots) Then
                                        Continue For
                                    End If
                                End If
                                NewPendingStatus = True
                                Exit For
                            Next
                        End If

                        If NewPendingStatus Then
                            m_CurrentStatus.StatusChange = m_CurrentStatus.StatusChange Or SPIFileIOShared.PublisherInfo.StatusChangeFlags.PendingActions
                            m_CurrentStatus.PendingActions = QueuedFileActs.ToArray
                        End If

                        If m_CurrentStatus.JobStatistics.NumQueuedTasks <> ReplacedCount Then
                            m_CurrentStatus.StatusChange = m_CurrentStatus.StatusChange Or SPIFileIOShared.PublisherInfo.StatusChangeFlags.Performance
                            m_CurrentStatus.JobStatistics.NumQueuedTasks = ReplacedCount
                        End If
                    End If
                End SyncLock

            End If
            ' Detailed lock data is gathered only when a subscriber asked for it, a locking
            ' controller exists and JobSet is initialized. ScanLockers turns on if any subscriber
            ' has the fixed bit below pending; StatusPublisherRequest sets that same bit for
            ' retry-queue subscribers.
            If NeedLockStatus AndAlso g_LockingController IsNot Nothing _
                        AndAlso JobSet.Initialized Then
                Dim ScanLockers As Boolean = False
                SyncLock m_SchedulerServers
                    For Each SchedServer As SchedulerServer In m_SchedulerServers
                        If (SchedServer.StatusChanges And CType(1024, SPIFileIOShared.PublisherInfo.StatusChangeFlags)) <> 0 Then
                            ScanLockers = True
                            Exit For
                        End If
                    Next
                End SyncLock
                Dim JobLocks As Dictionary(Of Guid, SPIFileIOShared.LockStatus) = Nothing
                ' Returns the active lock count and fills JobLocks. NeedAllLockStatus is the copy
                ' taken at the start of this pass.
                Dim NumActiveLocks As Integer = g_LockingController.GetLockStatus(JobLocks, NeedAllLockStatus, ScanLockers)

                SyncLock m_LockStatus
                    If m_CurrentStatus.JobStatistics.NumLocks <> NumActiveLocks Then
                        m_CurrentStatus.JobStatistics.NumLocks = NumActiveLocks
                        m_CurrentStatus.StatusChange = m_CurrentStatus.StatusChange Or SPIFileIOShared.PublisherInfo.StatusChangeFlags.Performance Or SPIFileIOShared.PublisherInfo.StatusChangeFlags.LockStatus
                    End If
                    ' Any non-null lock dictionary replaces LockStatusList and raises LockStatus,
                    ' even when its contents match the previous one.
                    If JobLocks IsNot Nothing Then
                        m_CurrentStatus.LockStatusList = JobLocks
                        m_CurrentStatus.StatusChange = m_CurrentStatus.StatusChange Or SPIFileIOShared.PublisherInfo.StatusChangeFlags.LockStatus
                    End If
                End SyncLock
            ElseIf NeedDetailedStatus AndAlso g_LockingController IsNot Nothing Then
                ' Without lock subscribers, detailed-status passes still keep the lock count
                ' current, using the cheaper count property.
                Dim NumActiveLocks As Integer = g_LockingController.NumActiveLocks
                SyncLock m_LockStatus
                    If NumActiveLocks <> m_CurrentStatus.JobStatistics.NumLocks Then
                        m_CurrentStatus.JobStatistics.NumLocks = NumActiveLocks
                        m_CurrentStatus.StatusChange = m_CurrentStatus.StatusChange Or SPIFileIOShared.PublisherInfo.StatusChangeFlags.Performance
                    End If
                End SyncLock
            End If
            Dim StatusChangeMade As SPIFileIOShared.PublisherInfo.StatusChangeFlags = 0
            ' Static, so it starts at the time of the first call and afterwards moves only when a
            ' part is actually published.
            Static LastSuccessfulSend As Date = Date.UtcNow
            SyncLock m_LockStatus
                ' Keep-alive: when nothing changed, detailed status is wanted and 40 seconds or
                ' more have passed since the last publish, activity and performance are forced out
                ' with the active byte totals zeroed. For example, a last send at 10:00:00 and an
                ' idle pass at 10:00:41 still publishes.
                If m_CurrentStatus.StatusChange = 0 Then
                    If NeedDetailedStatus Then
                        If (Date.UtcNow - LastSuccessfulSend).TotalSeconds >= 40 Then
                            m_CurrentStatus.StatusChange = m_CurrentStatus.StatusChange Or SPIFileIOShared.PublisherInfo.StatusChangeFlags.Activity Or SPIFileIOShared.PublisherInfo.StatusChangeFlags.Performance
                            m_CurrentStatus.JobStatistics.ActiveBytesCopied = 0
                            m_CurrentStatus.JobStatistics.ActiveBytesTransmitted = 0
                            If m_CurrentStatus.FileActionStatuses Is Nothing Then
                                m_CurrentStatus.FileActionStatuses = New SPIFileIOShared.FileActionStatus() {}
                            End If
                        End If
                    End If
                End If
                ' The snapshot step: the accumulated bits are recorded, a full clone is taken, and
                ' StatusChange and SendImmediately are cleared. Any change made after this point
                ' therefore waits for the next call.
                StatusChangeMade = m_CurrentStatus.StatusChange
                CurStatus = m_CurrentStatus.Clone(SPIFileIOShared.PublisherInfo.StatusChangeFlags.AllStatus)
                ' The pending-delete note is added to the snapshot's Messages, not to
                ' m_CurrentStatus. A count of 12345 adds "12,345 history record deletes pending.
                ' ", with the thousands separator set by the current culture.
                If cSyncDBAccess.PendingDeleteCount > 0 Then
                    If Len(CurStatus.Messages) > 0 Then CurStatus.Messages &= Environment.NewLine
                    CurStatus.Messages &= String.Format("{0:n0} history record deletes pending. ", cSyncDBAccess.PendingDeleteCount)
                End If
                CurStatus.LockStatusList = m_CurrentStatus.LockStatusList
                m_CurrentStatus.SendImmediately = False
                m_CurrentStatus.StatusChange = 0

            End SyncLock
            ' Each pass locks the list only long enough to fetch one entry by index. Publishing
            ' happens without holding the list lock, and subscribers added during the loop are
            ' still reached at the end.
            Dim SchedInst As Integer = -1
            While True
                SchedInst += 1
                Dim SchedServer As SchedulerServer = Nothing
                SyncLock m_SchedulerServers
                    If SchedInst >= m_SchedulerServers.Count Then
                        Exit While
                    Else
                        SchedServer = m_SchedulerServers(SchedInst)
                    End If

                End SyncLock
                With SchedServer
                    ' A disconnected subscriber gets a connect attempt only once
                    ' NextConnectAttempt has passed, and is skipped if the attempt fails or is not
                    ' yet due. A skipped subscriber does not store this round's bits, because the
                    ' merge below comes after the skip.
                    If Not .ServiceItem.StatusConnected Then
                        If cSPI.cSPILog.LogIsActive Then
                            cSPI.cSPILog.InsertMsg($"Not connected to Status service on {SchedServer.ServiceItem.DisplayName}, NextConnectAttempt.ToLocalTime={SchedServer.NextConnectAttempt.ToLocalTime:yyyy-MM-dd HH:mm:ss}")
                        End If
                        If Date.UtcNow >= SchedServer.NextConnectAttempt Then
                            If Not SendStatusSubscription(SchedServer) Then
                                Continue While
                            End If
                        Else
                            Continue While
                        End If
                    End If
                    ' This round's bits are added to the subscriber's own pending set, then the
                    ' sections its DetailsNeeded does not request are masked off. The masked bits
                    ' are discarded, not kept for later. Each test pairs one detail bit, some
                    ' written as plain numbers, with the change sections it controls.
                    ' RelationPerformance is also removed whenever SyncObjType is not None.
                    .StatusChanges = .StatusChanges Or StatusChangeMade
                    If (.StatusNeeds.DetailsNeeded And CType(1, SPIFileIOShared.SubscribeRequest.StatusDetailFlags)) = 0 Then
                        .StatusChanges = .StatusChanges And Not SPIFileIOShared.PublisherInfo.StatusChangeFlags.RelationInfo
                    End If
                    If (.StatusNeeds.DetailsNeeded And CType(256, SPIFileIOShared.SubscribeRequest.StatusDetailFlags)) = 0 Then
                        .StatusChanges = .StatusChanges And Not SPIFileIOShared.PublisherInfo.StatusChangeFlags.DBInfo
                    End If
                    If (.StatusNeeds.DetailsNeeded And CType(2, SPIFileIOShared.SubscribeRequest.StatusDetailFlags)) = 0 Then
                        .StatusChanges = .StatusChanges And Not (SPIFileIOShared.PublisherInfo.StatusChangeFlags.Messages Or SPIFileIOShared.PublisherInfo.StatusChangeFlags.JobInfo Or SPIFileIOShared.PublisherInfo.StatusChangeFlags.Performance)
                    End If
                    If (.StatusNeeds.DetailsNeeded And CType(1024, SPIFileIOShared.SubscribeRequest.StatusDetailFlags)) = 0 Then
                        .StatusChanges = .StatusChanges And Not SPIFileIOShared.PublisherInfo.StatusChangeFlags.Activity
                    End If
                    If (.StatusNeeds.DetailsNeeded And CType(2048, SPIFileIOShared.SubscribeRequest.StatusDetailFlags)) = 0 Then
                        .StatusChanges = .StatusChanges And Not (SPIFileIOShared.PublisherInfo.StatusChangeFlags.PendingActions Or SPIFileIOShared.PublisherInfo.StatusChangeFlags.RetryStatus)
                    End If
                    If (.StatusNeeds.DetailsNeeded And SPIFileIOShared.SubscribeRequest.StatusDetailFlags.LockStatus) = 0 Then
                        .StatusChanges = .StatusChanges And Not SPIFileIOShared.PublisherInfo.StatusChangeFlags.LockStatus
                    End If
                    If (.StatusNeeds.DetailsNeeded And CType(128, SPIFileIOShared.SubscribeRequest.StatusDetailFlags)) = 0 OrElse SyncObjType <> SyncObjectTypes.None Then
                        .StatusChanges = .StatusChanges And Not SPIFileIOShared.PublisherInfo.StatusChangeFlags.RelationPerformance
                    End If
                    Dim PubInfoToSend As SPIFileIOShared.PublisherInfo
                    If .StatusChanges = 0 Then
                        If cSPI.cSPILog.LogIsActive Then
                            cSPI.cSPILog.InsertMsg($"No status is needed for {SchedServer.ServiceItem.DisplayName}")
                        End If

                    Else
                        ' Shared by all subscribers and kept between calls. It holds the time of
                        ' the first failure in the current run of failures and goes back to
                        ' DBDateZero on any successful publish.
                        Static FirstAttemptFailed As Date = DBDateZero
                        Try
                            'Send the status for the events that are needed
                            If cSPI.cSPILog.LogIsActive Then
                                cSPI.cSPILog.InsertMsg($"Cloning CurrentStatus for StatusNeeded={.StatusChanges.ToString()}, for Destination={.ServiceItem.DisplayTraceName}")
                            End If
                            ' The clone covers only the sections this subscriber still needs.
                            PubInfoToSend = CurStatus.Clone(.StatusChanges)
                            ' For a remote subscriber under the central product category, the
                            ' package is tagged PubToCentralServer and ObjectChange and its
                            ' RelationInfo bit are dropped. Under the agent category, every
                            ' subscriber, local included, gets PubToAgentServer.
                            If .ServiceItem IsNot ServiceSet.LocalServiceItem AndAlso cSPI.ProductCategory = SPIBase.ProductCategories.SureSyncCentral Then
                                PubInfoToSend.Flags = PubInfoToSend.Flags Or SPIFileIOShared.StatusPackage.StatusPkg_Flags.PubToCentralServer
                                PubInfoToSend.ObjectChange = Nothing
                                PubInfoToSend.StatusChange = PubInfoToSend.StatusChange And Not SPIFileIOShared.PublisherInfo.StatusChangeFlags.RelationInfo
                            ElseIf cSPI.ProductCategory = SPIBase.ProductCategories.SureSyncAgent Then
                                PubInfoToSend.Flags = PubInfoToSend.Flags Or SPIFileIOShared.StatusPackage.StatusPkg_Flags.PubToAgentServer
                            End If
                            ' For a log receiver, an ObjectChange without a schedule (ScheduleId
                            ' 0) is dropped together with its RelationInfo bit, and a scheduled
                            ' one is tagged for the log service. The job type is reported as
                            ' SuiteScheduler.
                            If .IsLogReceiver Then
                                PubInfoToSend.Flags = PubInfoToSend.Flags Or SPIFileIOShared.StatusPackage.StatusPkg_Flags.PubToLogService
                                If PubInfoToSend.ObjectChange IsNot Nothing Then
                                    If PubInfoToSend.ObjectChange.ScheduleId = 0 Then
                                        PubInfoToSend.ObjectChange = Nothing
                                        PubInfoToSend.StatusChange = PubInfoToSend.StatusChange And Not SPIFileIOShared.PublisherInfo.StatusChangeFlags.RelationInfo
                                    Else
                                        PubInfoToSend.ObjectChange.Flags = PubInfoToSend.ObjectChange.Flags Or SPIFileIOShared.ObjectChange.ObjChangeFlags.PubToLogService
                                    End If
                                End If
                                If PubInfoToSend.JobStatus IsNot Nothing Then
                                    PubInfoToSend.JobStatus.JobType = SyncObjectTypes.SuiteScheduler
                                End If
                            End If
                            ' Carries the subscriber's pending bit with that fixed value into the
                            ' outgoing package's StatusChange.
                            If (.StatusChanges And CType(1024, SPIFileIOShared.PublisherInfo.StatusChangeFlags)) <> 0 Then
                                PubInfoToSend.StatusChange = PubInfoToSend.StatusChange Or CType(1024, SPIFileIOShared.PublisherInfo.StatusChangeFlags)
                            End If
                            PubInfoToSend.LockStatusList = CurStatus.LockStatusList
                            PubInfoToSend.PublisherDetailLevel = .StatusNeeds.DetailsNeeded
                            ' Pending bits are cleared before sending. Both Catch blocks reset
                            ' them to AllStatus, so after a failure the next publish repeats every
                            ' section.
                            .StatusChanges = 0
                            ' The package is sent in parts, each limited by MoveStatus to half of
                            ' the configured buffer less 2048. For example, a 65,536 buffer gives
                            ' (65,536 - 2,048) >> 1 = 31,744. The loop stops when StatusChange is
                            ' zero or when a returned part carries no change bits.
                            While PubInfoToSend.StatusChange <> 0
                                Dim DataToSend As SPIFileIOShared.PublisherInfo = PubInfoToSend.MoveStatus((ServiceSet.clsSPIComConfig.DefaultMaxBuffSize - 2048) >> 1, .LockStatusSent, (.StatusNeeds.DetailsNeeded And SPIFileIOShared.SubscribeRequest.StatusDetailFlags.LockAgentStatus) <> 0)
                                If DataToSend.LockStatuses IsNot Nothing Then
                                    ' Every lock status in the part is stamped with this job's key
                                    ' before publishing.
                                    For Each LockStatusRes As SPIFileIOShared.LockStatus In DataToSend.LockStatuses
                                        LockStatusRes.JobKey = ServiceSet.JobKey
                                    Next
                                End If
                                If DataToSend.StatusChange <> 0 Then
                                    .ServiceItem.StatusPublish(DataToSend)
                                    LastSuccessfulSend = Date.UtcNow
                                    FirstAttemptFailed = DBDateZero
                                Else
                                    ' An empty part while bits other than ClientMachines remain is
                                    ' only logged. The loop still exits, so it cannot spin on a
                                    ' part that never moves.
                                    If PubInfoToSend.StatusChange <> 0 AndAlso PubInfoToSend.StatusChange <> SPIFileIOShared.PublisherInfo.StatusChangeFlags.ClientMachines Then
                                        If cSPI.cSPILog.LogIsActive Then
                                            cSPI.cSPILog.InsertMsg($"PubInfoToSend.StatusChange={PubInfoToSend.StatusChange}. Expected None or ClientMachines.")
                                        End If
                                    End If
                                    Exit While
                                End If

                            End While
                        Catch ex As SPIException
                            ' Only failures to the local service count toward canceling. The first
                            ' failure starts the clock, and a later failure 60 or more seconds
                            ' after it cancels the job. For example, failures at 10:00:00,
                            ' 10:00:30 and 10:01:05 cancel on the third. Failures to remote
                            ' services are only logged.
                            If .ServiceItem Is ServiceSet.LocalServiceItem Then
                                If FirstAttemptFailed > DBDateZero Then
                                    If (Date.UtcNow - FirstAttemptFailed).TotalSeconds >= 60 Then
                                        cSPI.cSPILog.InsertMsg("Unable to send status for over 60 seconds. Canceling the job package. ")
                                        cSPI.cSPILog.DumpWrapTrace()
                                        cSyncCommon.SyncStatus = SyncStsTypes.Canceled
                                    End If
                                Else
                                    FirstAttemptFailed = Date.UtcNow
                                End If
                            End If
                            ex.EventSeverity = EventSeverity.Warning
                            ex.AddMessagePrefix(SPI_Msg(MsgName.MsgErrFailedSendStatus))
                            cSyncCommon.LogEvent(ex, SchedServer.ServiceItem.DisplayName,, False)
                            SchedServer.StatusChanges = SPIFileIOShared.PublisherInfo.StatusChangeFlags.AllStatus
                        Catch ex As Exception

                            If .ServiceItem Is ServiceSet.LocalServiceItem Then
                                If FirstAttemptFailed > DBDateZero Then
                                    If (Date.UtcNow - FirstAttemptFailed).TotalSeconds >= 60 Then
                                        cSPI.cSPILog.InsertMsg("Unable to send status for over 60 seconds. Canceling the job package. ")
                                        cSPI.cSPILog.DumpWrapTrace()
                                        cSyncCommon.SyncStatus = SyncStsTypes.Canceled
                                    End If
                                Else
                                    FirstAttemptFailed = Date.UtcNow
                                End If
                            End If
                            SPI_AssertErrAttach(ex)
                            cSyncCommon.LogEvent(EventSeverity.Warning, EventCategory.InterProcessComm, SPI_Msg(MsgName.MsgErrFailedSendStatus),
                            ComServer:=SchedServer.ServiceItem.DisplayName)
                            SchedServer.StatusChanges = SPIFileIOShared.PublisherInfo.StatusChangeFlags.AllStatus
                        End Try
                    End If
                End With
            End While

        Catch ex As Exception
            SPI_AssertNotify(ex)
        Finally
            cSPI.SPIExit(StatusHandle)
            ' Runs in Finally, so the mutex is released after errors as well.
            LockSendStatus.ReleaseMutex()
        End Try
    End Sub

    ''' <summary>
    ''' Stops the preview timer while the ping command is outstanding, so it cannot fire again
    ''' meanwhile. It works through the global cProgress instance. If the command returns ExData,
    ''' the failure is logged as a stalled preview and the job is canceled without restarting the
    ''' timer; otherwise the timer is restarted for the next ping.
    ''' </summary>
    Private Sub PingPreview()
        Dim PingHandle As Integer = Nothing
        Try
            PingHandle = cSPI.SPIEnter(ModuleName & ".PingPreview")

            cProgress.TimerPreview.StopTimer()
            Dim ProgressRequest As New SPIFileIOShared.CommandRequest
            ProgressRequest.CommandType = SPIFileIOShared.CommandRequest.CommandTypes.PingPreview
            ProgressRequest.DBGuid = New Guid(cSyncCommon.GetDatabaseGUID())
            ProgressRequest.JobId = g_PreviewJobId
            ProgressRequest.RelationId = 0
            ServiceSet.LocalServiceItem.StatusSendCommand(ProgressRequest)

            If ProgressRequest.ExData IsNot Nothing Then
                Dim ProgressException As SPIException = ProgressRequest.ExData.CreateSPIException(cSPI)
                ProgressException.AddMessagePrefix(SPI_Msg(MsgName.MsgStallPreview))
                cSyncCommon.LogEvent(ProgressException, filterType:=MFTEnums.AlertFilter_FilterTypes.Connections)
                cSyncWatch.CancelJob(SyncStsTypes.Canceled)
            Else
                cProgress.TimerPreview.StartTimer()
            End If

        Catch ex As Exception
            cSyncCommon.DebugNotify(ex, , MsgBoxStyle.Critical)
        Finally
            cSPI.SPIExit(PingHandle)
        End Try
    End Sub

    ''' <summary>
    ''' Performance is raised only when the queued folder-scan count changes.
    ''' </summary>
    Friend Sub UpdateQueuedFolderScans(QueuedFolderScans As Integer)
        SyncLock m_LockStatus
            If m_CurrentStatus.JobStatistics.QueuedFolderScans <> QueuedFolderScans Then
                m_CurrentStatus.JobStatistics.QueuedFolderScans = QueuedFolderScans
                m_CurrentStatus.StatusChange = m_CurrentStatus.StatusChange Or SPIFileIOShared.PublisherInfo.StatusChangeFlags.Performance
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Earliest time a new retry recount may run outside initialization. It is set 5 seconds after
    ''' each count; DBDateZero, set by RetryCountChanged, lets the next call count at once.
    ''' </summary>
    Private m_NextAllowedRetryCountCheck As Date = DBDateZero

    ''' <summary>
    ''' Refreshes the retry total and, when a subscriber wants the retry queue, the listing of the
    ''' next retries. Outside initialization a recount is allowed at most every 5 seconds, and
    ''' during initialization or detailed status a recount is forced every 10 seconds. Without
    ''' detailed status, any existing listing is cleared.
    ''' </summary>
    Friend Sub ComputeNumQueuedForRetry()
        ' Static and shared between the two forcing checks below, so forced recounts happen at
        ' most once every 10 seconds.
        Static NextFullRecalc As Date = DBDateZero
        If cSyncCommon.SyncStatus = SyncStsTypes.Initializing AndAlso Date.UtcNow > NextFullRecalc Then
            m_NextAllowedRetryCountCheck = Date.UtcNow
            NeedRetryCounts = True
            NextFullRecalc = Date.UtcNow.AddSeconds(10)
        End If
        Dim ManageForStatus As Boolean
        SyncLock m_LockStatus
            If m_NeedDetailedStatus AndAlso m_CurrentStatus.QueuedForRetry IsNot Nothing AndAlso Date.UtcNow > NextFullRecalc Then
                m_NextAllowedRetryCountCheck = Date.UtcNow
                NeedRetryCounts = True
                NextFullRecalc = Date.UtcNow.AddSeconds(10)
            End If
            ManageForStatus = m_NeedDetailedStatus
            ' While detailed status is wanted, a count is requested on every call; the throttle
            ' below decides whether it runs.
            NeedRetryCounts = NeedRetryCounts OrElse ManageForStatus
        End SyncLock
        If NeedRetryCounts Then
            ' Without detailed status and outside initialization nothing is counted, and
            ' NeedRetryCounts stays set for a later call.
            If ManageForStatus OrElse cSyncCommon.SyncStatus = SyncStsTypes.Initializing Then
                ' Outside initialization the call returns early until m_NextAllowedRetryCountCheck
                ' passes, keeping the request pending.
                If cSyncCommon.SyncStatus <> SyncStsTypes.Initializing AndAlso Date.UtcNow < m_NextAllowedRetryCountCheck Then
                    'Can't be more accurate until a database action has completed again
                    NeedRetryCounts = True
                    Exit Sub
                End If
                If cSyncWatch IsNot Nothing AndAlso JobSet.RelationNames.Count <> 0 Then
                    Dim RetryStatusHandle As Integer = Nothing
                    Try
                        RetryStatusHandle = cSPI.SPIEnter(ModuleName & ".ComputeNumQueuedForRetry")
                        ' LockTables is held for the whole count and released in Finally. The Exit
                        ' Sub statements inside this Try still pass through that release.
                        cSyncCommon.LockTables.WaitOne()
                        NeedRetryCounts = False
                        ' Starts at one hour ahead. During initialization it is cut to five
                        ' minutes ahead unless the latest queued journal event time plus one
                        ' second is later. For example, at 10:00 with the latest event at
                        ' 10:07:30, it becomes 10:07:31.
                        Dim MaxRetryTime As Date = Date.UtcNow.AddHours(1)
                        If cSyncCommon.SyncStatus = SyncStsTypes.Initializing Then
                            If MaxRetryTime > Date.UtcNow.AddMinutes(5) Then
                                MaxRetryTime = Date.UtcNow.AddMinutes(5)
                            End If
                            Dim MinTimeNewEvent As Date = cQueueMgr.LatestJrnlEventQueueTime.AddSeconds(1)
                            If MinTimeNewEvent > MaxRetryTime Then MaxRetryTime = MinTimeNewEvent
                        End If
                        m_NextAllowedRetryCountCheck = Date.UtcNow.AddSeconds(5)
                        If cSPI.cSPILog.LogIsActive Then
                            cSPI.cSPILog.InsertMsg($"MaxRetryTime.ToLocalTime={MaxRetryTime.ToLocalTime():yyyy-MM-dd HH:mm:ss}")
                        End If

                        ' The total is saved on JobSet even when no listing is kept.
                        JobSet.NumFileRetriesQueued = ScanManager.NumRetriesQueued
                        ' With no subscriber for the retry queue, the listing is emptied, raising
                        ' RetryStatus only if it had entries, and counting stops here.
                        If Not ManageForStatus Then
                            SyncLock m_LockStatus
                                If m_CurrentStatus.QueuedForRetry IsNot Nothing AndAlso m_CurrentStatus.QueuedForRetry.Length <> 0 Then
                                    m_CurrentStatus.QueuedForRetry = New String() {}
                                    m_CurrentStatus.StatusChange = m_CurrentStatus.StatusChange Or SPIFileIOShared.PublisherInfo.StatusChangeFlags.RetryStatus
                                End If
                            End SyncLock
                            Exit Sub
                        End If

                        SyncLock m_LockStatus
                            If JobSet.NumFileRetriesQueued <> m_CurrentStatus.JobStatistics.NumQueuedForRetry Then
                                m_CurrentStatus.JobStatistics.NumQueuedForRetry = JobSet.NumFileRetriesQueued
                                m_CurrentStatus.StatusChange = m_CurrentStatus.StatusChange Or
                                    SPIFileIOShared.PublisherInfo.StatusChangeFlags.Performance
                            End If
                        End SyncLock
                        If cSPI.cSPILog.LogIsActive Then
                            cSPI.cSPILog.InsertMsg($"NumFileRetriesQueued={JobSet.NumFileRetriesQueued:n0}, NumFolderScansQueued={ScanManager.NumFolderScansQueued:n0}")
                        End If
                        Dim QueInfo As List(Of SyncSQLDBLib.QueuedScan) = ScanManager.GetTopRetries
                        SyncLock m_LockStatus
                            ' With no top retries, the listing is cleared only when the stored
                            ' retry total is also zero.
                            If QueInfo.Count = 0 Then
                                If m_CurrentStatus.QueuedForRetry IsNot Nothing AndAlso m_CurrentStatus.JobStatistics.NumQueuedForRetry = 0 Then
                                    m_CurrentStatus.StatusChange = m_CurrentStatus.StatusChange Or SPIFileIOShared.PublisherInfo.StatusChangeFlags.RetryStatus
                                    m_CurrentStatus.QueuedForRetry = New String() {}
                                End If
                                Exit Sub
                            End If

                            Dim RetryStatus As New List(Of String)
                            ' Each line has the form " (relation) path in <time> <retry text>".
                            ' More than 24 hours away uses the "over 24 hours" message, and 5
                            ' seconds or less adds no time. For example, WhenToScan 90 seconds
                            ' ahead shows the 90-second display.
                            For Each RetryRow As SyncSQLDBLib.QueuedScan In QueInfo
                                Dim RetrySched As SyncSQLDBLib.QueuedScan = RetryRow
                                ' Finds the relation by id to get its name for the line.
                                Dim InstIndex As Integer = JobSet.RelIndexFromRelationId(RetrySched.RelationId)
                                Dim RelItem As JobItem = JobSet(InstIndex, False)

                                'Format the row as a certain string
                                Dim DescribeScan As New System.Text.StringBuilder(1024)
                                DescribeScan.Append(" "c)
                                DescribeScan.AppendFormat("({0}) ", RelItem.Name)
                                DescribeScan.Append(RetrySched.RelativeScanPath)
                                DescribeScan.Append(" "c)
                                Dim RemainingTime As TimeSpan = RetrySched.WhenToScan - Date.UtcNow
                                If RemainingTime.TotalHours > 24 Then
                                    DescribeScan.Append(SPI_Msg(MsgName.Msg_InOver24Hours))
                                ElseIf RemainingTime.TotalSeconds > 5 Then
                                    DescribeScan.AppendFormat(SPI_Msg(MsgName.Msg_In_timespan), cSPI.SPI_TimeSpanDisplay(RemainingTime))
                                End If

                                'Add the retry counts, status and reason for scan
                                DescribeScan.Append(DescribeRetry(RetryRow))

                                RetryStatus.Add(DescribeScan.ToString())
                            Next

                            'Only define the QueInfo if any change occurred
                            If (m_CurrentStatus.QueuedForRetry Is Nothing AndAlso RetryStatus.Count > 0) OrElse
                                    (m_CurrentStatus.QueuedForRetry IsNot Nothing AndAlso RetryStatus.Count <> m_CurrentStatus.QueuedForRetry.Length) Then
                                m_CurrentStatus.StatusChange = m_CurrentStatus.StatusChange Or SPIFileIOShared.PublisherInfo.StatusChangeFlags.RetryStatus
                            ElseIf (m_CurrentStatus.StatusChange And SPIFileIOShared.PublisherInfo.StatusChangeFlags.RetryStatus) = 0 AndAlso
                                RetryStatus.Count > 0 Then
                                ' The counts are equal by this point, so indexing both lists by
                                ' the stored array's bounds stays in range.
                                For Inst As Integer = 0 To UBound(m_CurrentStatus.QueuedForRetry)
                                    If m_CurrentStatus.QueuedForRetry(Inst) <> RetryStatus(Inst) Then
                                        m_CurrentStatus.StatusChange = m_CurrentStatus.StatusChange Or SPIFileIOShared.PublisherInfo.StatusChangeFlags.RetryStatus
                                        Exit For
                                    End If
                                Next

                            End If
                            If (m_CurrentStatus.StatusChange And SPIFileIOShared.PublisherInfo.StatusChangeFlags.RetryStatus) <> 0 Then
                                m_CurrentStatus.QueuedForRetry = RetryStatus.ToArray
                            End If

                        End SyncLock

                    Catch ex As Exception
                        cSyncCommon.DebugNotify(ex, , MsgBoxStyle.Exclamation)
                    Finally
                        cSPI.SPIExit(RetryStatusHandle)
                        cSyncCommon.LockTables.ReleaseMutex()
                    End Try
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds the retry part of a listing line. A nonzero open-retry count takes precedence over
    ''' the copy-retry count, with singular and plural messages. The scan reason always follows the
    ''' "for" text. For example, OpenRetryCount 0 with RetryCount 3 gives the plural copy-retry
    ''' message with 3; both zero gives only the reason.
    ''' </summary>
    Friend Function DescribeRetry(QueuedScanRow As SyncSQLDBLib.QueuedScan) As String
        Dim Buffer As New System.Text.StringBuilder(1024)
        With QueuedScanRow
            If .OpenRetryCount > 0 Then
                If .OpenRetryCount = 1 Then
                    Buffer.Append(SPI_Msg(MsgName.Msg_OneOpenRetry))
                Else
                    Buffer.AppendFormat(SPI_Msg(MsgName.Msg_n0_OpenRetries), .OpenRetryCount)
                End If
            ElseIf .RetryCount > 0 Then
                If .RetryCount = 1 Then
                    Buffer.Append(SPI_Msg(MsgName.Msg_OneCopyRetry))
                Else
                    Buffer.AppendFormat(SPI_Msg(MsgName.Msg_nr0_CopyRetries), .RetryCount)
                End If
            End If

            Buffer.Append(SPI_Msg(MsgName.Msg_For))
            Buffer.Append(cSyncWatch.DisplayScanReason(CType(.ScanReason, SureSyncEnums.ScanReasons)))
        End With
        Return Buffer.ToString()
    End Function

    ''' <summary>
    ''' Registers every server that has a scheduler and either a busy process id or the central
    ''' category, plus every log receiver, matching existing entries by ComService identity. The
    ''' local service is added if nothing else qualifies outside the central category. It then
    ''' subscribes each entry and picks the log agent. It does nothing while terminating and runs at
    ''' most once an hour unless ForceAttempt is True.
    ''' </summary>
    Friend Sub ConnectToSchedulerServers(Optional ForceAttempt As Boolean = False)
        Static NextServerSchedulerConnect As Date = DBDateZero
        If TerminateProg OrElse cSPI.MELRADEX_TerminateProgram Then Exit Sub

        If (NextServerSchedulerConnect < Date.UtcNow) OrElse ForceAttempt Then
            Dim StartHandle As Integer = Nothing
            Try
                StartHandle = cSPI.SPIEnter(ModuleName & ".ConnectToSchedulerServers")
                ' The next allowed time is set before any work, so a failing attempt is not
                ' repeated on every call during the next hour.
                NextServerSchedulerConnect = Date.UtcNow.AddHours(1)

                SyncLock m_LockStatus
                    For Each ServerItem As SPIServerItem In ServerSet.Servers
                        If (ServerItem.HasScheduler AndAlso
                            (ServerItem.SchedBusyProcessId <> 0 OrElse cSPI.ProductCategory = SPIBase.ProductCategories.SureSyncCentral)) OrElse
                           ServerItem.IsLogReceiver Then
                            Dim SchedulerFound As Boolean
                            SyncLock m_SchedulerServers
                                For Each Server As SchedulerServer In m_SchedulerServers
                                    If Server.ServiceItem Is ServerItem.ComService Then
                                        SchedulerFound = True
                                        Exit For
                                    End If
                                Next
                                If Not SchedulerFound Then
                                    Dim SchedSvr As New SchedulerServer
                                    SchedSvr.ServiceItem = ServerItem.ComService
                                    ' A server counts as a log receiver only if its service is not
                                    ' on the local machine.
                                    SchedSvr.IsLogReceiver = ServerItem.IsLogReceiver AndAlso Not ServerItem.ComService.OnLocalMachine

                                    m_SchedulerServers.Add(SchedSvr)
                                End If
                            End SyncLock
                        End If
                    Next
                    SyncLock m_SchedulerServers
                        If m_SchedulerServers.Count = 0 AndAlso cSPI.ProductCategory <> SPIBase.ProductCategories.SureSyncCentral Then
                            Dim LocalSchedServer As New SchedulerServer
                            LocalSchedServer.ServiceItem = ServiceSet.LocalServiceItem
                            m_SchedulerServers.Add(LocalSchedServer)
                        End If
                    End SyncLock
                End SyncLock

                'Start a status subscription and create the status for the scheduler GUI
                Dim TheRemoteScheduler As SchedulerServer = Nothing
                Dim SchedServerCopy As List(Of SchedulerServer)
                SyncLock m_SchedulerServers
                    ' Subscribing works on a copy of the list, so no lock is held while
                    ' connecting.
                    SchedServerCopy = New List(Of SchedulerServer)(m_SchedulerServers)
                End SyncLock
                For Each SchedServer As SchedulerServer In SchedServerCopy
                    With SchedServer
                        SendStatusSubscription(SchedServer)
                        If cSPI.cSPILog.LogIsActive Then
                            cSPI.cSPILog.InsertMsg($"Processing Scheduler={SchedServer.ServiceItem.DisplayName}, StatusConnected={SchedServer.ServiceItem.StatusConnected}")
                        End If
                        If SchedServer.ServiceItem.StatusConnected Then
                            ' The last connected entry in list order becomes TheRemoteScheduler,
                            ' which may be the local service.
                            TheRemoteScheduler = SchedServer
                        End If


                        If SchedServer.ServiceItem Is ServiceSet.LocalServiceItem Then
                            cSyncCommon.LocalSchedulerIsActive = .ServiceItem.StatusConnected
                        End If
                    End With
                Next
                If cSPI.cSPILog.LogIsActive Then
                    cSPI.cSPILog.InsertMsg($"MELRADEX_ProductId={cSPI.MELRADEX_ProductId.ToString}, ProductCategory={cSPI.ProductCategory.ToString}, JobSet IsNot Nothing={JobSet IsNot Nothing}, RemoteScheduler IsNot Nothing={TheRemoteScheduler IsNot Nothing}")
                End If

                ' Under the central category the chosen service always becomes the log agent.
                ' Otherwise it does so only if it is a log receiver, and then no connection to the
                ' log agent is required.
                If JobSet IsNot Nothing AndAlso TheRemoteScheduler IsNot Nothing Then
                    If cSPI.ProductCategory = SPIBase.ProductCategories.SureSyncCentral Then
                        cSyncCommon.ServerLogAgent = TheRemoteScheduler.ServiceItem
                    ElseIf TheRemoteScheduler.IsLogReceiver Then
                        cSyncCommon.ServerLogAgent = TheRemoteScheduler.ServiceItem
                        cSyncCommon.MustConnectToServerLogAgent = False
                    End If
                End If
                CheckIfStatusTimerIsNeeded()
            Catch ex As Exception
                AssertDebugNotify(ex, , , , , MsgBoxStyle.Exclamation)
            End Try
            cSPI.SPIExit(StartHandle)

        End If

    End Sub

    ''' <summary>
    ''' Attempts a connection only when it is due and not already connected. On success the
    ''' subscriber's needs drop back to JobDone and StepDone and Messages is marked pending. On
    ''' failure the next attempt waits 5 minutes and a warning is logged. It returns True only when
    ''' this call made the connection; an already connected or not-yet-due subscriber gives False.
    ''' </summary>
    Private Function SendStatusSubscription(SchedServer As SchedulerServer) As Boolean
        Dim SchedServerHandle As Integer
        Try
            SchedServerHandle = cSPI.SPIEnter(ModuleName & ".SendStatusSubscription")
            With SchedServer

                If Date.UtcNow >= .NextConnectAttempt AndAlso
                    Not .ServiceItem.StatusConnected Then
                    Dim FailNotice As SPIException = Nothing
                    If .ServiceItem.StatusConnectToService(FailNotice) Then
                        .StatusNeeds.DetailsNeeded = SPIFileIOShared.SubscribeRequest.StatusDetailFlags.JobDone Or
                                SPIFileIOShared.SubscribeRequest.StatusDetailFlags.StepDone
                        .StatusChanges = SPIFileIOShared.PublisherInfo.StatusChangeFlags.Messages
                        SendStatusSubscription = True
                    Else
                        .NextConnectAttempt = Date.UtcNow.AddMinutes(5)
                        cSPI.SPI_ErrClear()

                        FailNotice.EventSeverity = EventSeverity.Warning
                        cSyncCommon.LogEvent(FailNotice, .ServiceItem.DisplayName)
                    End If
                End If

            End With
        Catch ex As Exception
            cSyncCommon.DebugNotify(ex, SPI_Msg(MsgName.Msg_ErrFailedConnectToScheduler), MsgBoxStyle.Critical)
        Finally
            cSPI.SPIExit(SchedServerHandle)
        End Try

    End Function
    ''' <summary>
    ''' Applies a subscriber's new StatusNeeds, adding the subscriber if its service is not yet
    ''' listed. It then recomputes the shared need flags from all subscribers and marks every
    ''' section changed. Requests for an unknown ComServiceId are logged and ignored.
    ''' </summary>
    Friend Sub StatusPublisherRequest(StatusNeedChangeInfo As SPIFileIOShared.PublisherRequest)
        Static ForceRetryStatusSent As Boolean
        Dim StatusSubHandle As Integer
        Try
            StatusSubHandle = cSPI.SPIEnter(ModuleName & ".StatusPublisherRequest")

            If cSPI.cSPILog.LogIsActive Then
                cSPI.cSPILog.InsertMsg(StatusNeedChangeInfo.ToString())
            End If
            Dim ComService As SPIComServiceSetLib.ComServiceItem = Nothing
            If Not ServiceSet.TryGetValue(StatusNeedChangeInfo.ComServiceId, ComService) Then
                cSPI.cSPILog.InsertMsg($"Failed to find ComServiceItem for Key={StatusNeedChangeInfo.ComServiceId.ToString()}")
                Exit Sub
            End If
            SyncLock m_LockStatus
                Dim SchedServer As SchedulerServer = Nothing
                SyncLock m_SchedulerServers
                    For Each ServerInst As SchedulerServer In m_SchedulerServers
                        If ServerInst.ServiceItem IsNot Nothing AndAlso ServerInst.ServiceItem Is ComService Then
                            SchedServer = ServerInst
                            Exit For
                        End If
                    Next
                    If SchedServer Is Nothing Then
                        cSPI.cSPILog.InsertMsg($"Adding new Status Service for Key={StatusNeedChangeInfo.ComServiceId.ToString()}")
                        SchedServer = New SchedulerServer
                        SchedServer.ServiceItem = ComService
                        m_SchedulerServers.Add(SchedServer)
                    End If
                End SyncLock
                SchedServer.StatusNeeds = StatusNeedChangeInfo
                ' Static flag: in that run mode, only the first request handled by this instance
                ' gets RetryQueue added to its needs.
                If Globals.SyncRunMode = CType(2, SyncRunModes) AndAlso Not ForceRetryStatusSent _
                        Then
                    ForceRetryStatusSent = True
                    SchedServer.StatusNeeds.DetailsNeeded = SchedServer.StatusNeeds.DetailsNeeded Or SPIFileIOShared.SubscribeRequest.StatusDetailFlags.RetryQueue
                End If
                ' The flags are cleared before the scan, so a need dropped by every subscriber
                ' really turns off.
                m_NeedDetailedStatus = False
                m_NeedLockStatus = False
                m_NeedAllLockStatus = False
                SyncLock m_SchedulerServers
                    For Each Server As SchedulerServer In m_SchedulerServers
                        cSPI.cSPILog.InsertMsg($"Examining needs for {Server.ServiceItem.DisplayTraceName}, StatusNeeds={Server.StatusNeeds.ToString()}.")
                        With Server.StatusNeeds
                            If (.DetailsNeeded And SPIFileIOShared.SubscribeRequest.StatusDetailFlags.RetryQueue) <> 0 Then
                                ' Only the first retry-queue subscriber found calls
                                ' RetryCountChanged, which lifts the recount throttle once for the
                                ' whole scan.
                                If Not m_NeedDetailedStatus Then
                                    m_NeedDetailedStatus = True
                                    RetryCountChanged()
                                End If
                                Server.StatusChanges = Server.StatusChanges Or CType(1024, SPIFileIOShared.PublisherInfo.StatusChangeFlags)
                            End If
                            If (.DetailsNeeded And SPIFileIOShared.SubscribeRequest.StatusDetailFlags.LockStatus) <> 0 Then
                                m_NeedLockStatus = True
                                If (.DetailsNeeded And SPIFileIOShared.SubscribeRequest.StatusDetailFlags.LockAgentStatus) <> 0 Then
                                    m_NeedAllLockStatus = True
                                End If
                            End If
                        End With
                    Next
                End SyncLock
                ' Everything is marked changed, so the next publish gives each subscriber a full
                ' refresh filtered by its new needs.
                m_CurrentStatus.StatusChange = SPIFileIOShared.PublisherInfo.StatusChangeFlags.AllStatus
            End SyncLock
            CheckIfStatusTimerIsNeeded()

        Catch ex As Exception
            SPI_AssertNotify(ex)
        Finally
            cSPI.SPIExit(StatusSubHandle)
        End Try
    End Sub

    ''' <summary>
    ''' Combines the flags of every group in the comma-separated Groups list. Without DBConnectInfo
    ''' or groups it returns the fixed value 16. The static lookup is built once,
    ''' case-insensitively, from the first DBConnectInfo found, and is reused on later calls.
    ''' </summary>
    Public Function PermissionsGranted(Groups As String) As SPIEnums.PermissionGrantedFlags
        Dim PermHandle As Integer
        Dim Result As SPIEnums.PermissionGrantedFlags = Nothing
        Static GrantedByGroup As Dictionary(Of String, SPIEnums.PermissionGrantedFlags)

        Try
            PermHandle = cSPI.SPIEnter(ModuleName & ".PermissionsGranted")

            SyncLock m_LockStatus
                If m_CurrentStatus.DBConnectInfo Is Nothing OrElse m_CurrentStatus.DBConnectInfo.PermissionsGroups Is Nothing Then
                    Result = CType(16, SPIEnums.PermissionGrantedFlags)
                    Return Result
                End If
                If GrantedByGroup Is Nothing Then
                    GrantedByGroup = New Dictionary(Of String, SPIEnums.PermissionGrantedFlags)(256, StringComparer.OrdinalIgnoreCase)
                    With m_CurrentStatus.DBConnectInfo
                        For Inst As Integer = 0 To UBound(.PermissionsGroups)
                            GrantedByGroup.Add(.PermissionsGroups(Inst), .PermissionsGranted(Inst))
                        Next
                    End With
                End If
            End SyncLock


            ' Names are split on commas only, so a name with surrounding spaces does not match a
            ' stored group. Unknown names add nothing.
            For Each GroupName As String In Groups.Split(","c)
                GroupName = GroupName.ToUpperInvariant()
                Dim GroupPermission As SPIEnums.PermissionGrantedFlags
                If GrantedByGroup.TryGetValue(GroupName, GroupPermission) Then
                    Result = Result Or GroupPermission
                End If
            Next

            ' Fixed precedence rules follow. One bit, if present, becomes the whole result, and
            ' several others each clear a paired bit. For example, 256 or 4 or 1 becomes 257.
            If (Result And CType(64, SPIEnums.PermissionGrantedFlags)) <> 0 Then
                Result = CType(64, SPIEnums.PermissionGrantedFlags)
            End If
            If (Result And CType(256, SPIEnums.PermissionGrantedFlags)) <> 0 Then
                Result = Result And Not CType(4, SPIEnums.PermissionGrantedFlags)
            End If
            If (Result And CType(128, SPIEnums.PermissionGrantedFlags)) <> 0 Then
                Result = Result And Not CType(2, SPIEnums.PermissionGrantedFlags)
            End If
            If (Result And CType(512, SPIEnums.PermissionGrantedFlags)) <> 0 Then
                Result = Result And Not CType(8, SPIEnums.PermissionGrantedFlags)
            End If
            If (Result And CType(2048, SPIEnums.PermissionGrantedFlags)) <> 0 Then
                Result = Result And Not CType(32, SPIEnums.PermissionGrantedFlags)
            End If
            If (Result And CType(1024, SPIEnums.PermissionGrantedFlags)) <> 0 Then
                Result = Result And Not CType(16, SPIEnums.PermissionGrantedFlags)
            End If

            ' DisplayJobs, when present after the rules above, replaces the whole result with a
            ' fixed combined value.
            If (Result And SPIEnums.PermissionGrantedFlags.DisplayJobs) <> 0 Then
                Result = CType(20543, SPIEnums.PermissionGrantedFlags)
            End If
        Catch ex As Exception
            SPI_AssertErrAttach(ex)

            Throw
        Finally
            cSPI.SPIExit(PermHandle)
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Publishes a schedule change. Each schedule status constant maps to a JobObjectStatus, with
    ''' anything unmatched mapped to Paused. The same state is also written to JobStatus. Monitoring
    ''' schedules use the Continuous property page instead of Schedule.
    ''' </summary>
    Friend Sub SendRecScheduleChanged(SchedulesRow As SyncSQLDBLib.Schedule)

        Dim RecSchedHandle As Integer
        Try
            RecSchedHandle = cSPI.SPIEnter(ModuleName & ".SendRecScheduleChanged")
            ' Runs first so any newly qualifying scheduler is subscribed before this change goes
            ' out.
            Globals.cProgress.ConnectToSchedulerServers()
            SyncLock m_LockStatus
                With m_CurrentStatus.ObjectChange
                    .Flags = SPIFileIOShared.ObjectChange.ObjChangeFlags.PubToCentralServer Or SPIFileIOShared.ObjectChange.ObjChangeFlags.PubToSchedEngine
                    .FolderId = DesktopFolderId
                    ' Reading JobName takes m_LockStatus again, which is allowed because the same
                    ' thread already holds it.
                    .JobName = JobName
                    Select Case SchedulesRow.Status
                        Case ScheduleStatus_Hold
                            .NewStatus = JobObjectStatus.OnHold
                        Case ScheduleStatus_Busy
                            .NewStatus = JobObjectStatus.Active
                        Case ScheduleStatus_Done
                            .NewStatus = JobObjectStatus.Idle
                        Case ScheduleStatus_BetweenIntervals
                            .NewStatus = JobObjectStatus.Delayed
                        Case ScheduleStatus_Ready
                            .NewStatus = JobObjectStatus.Qualified
                        Case Else
                            .NewStatus = JobObjectStatus.Paused
                    End Select
                    m_CurrentStatus.JobStatus.JobStatus = .NewStatus
                    .NextExecution = SchedulesRow.NextExecution
                    .PropertyType = SPIEnums.PropertyPageTypes.Schedule
                    If SchedulesRow.ScheduleType = SyncCommonLib.SyncCommon.ScheduleTypes.Monitoring Then
                        .PropertyType = SPIEnums.PropertyPageTypes.Continuous
                    End If
                    .RelationId = 0
                    .RuleNumber = 0
                    .ScheduleId = SchedulesRow.ScheduleId
                    .JobKey = JobKeyGuid(SchedulesRow.JobKey)
                    ' Fields are joined with "|", and any "|" inside the machine name or
                    ' description becomes ";" so a receiver splitting on "|" gets exactly three
                    ' parts. For example, the description "A|B" is sent as "A;B".
                    .ChangeText = $"{SchedulesRow.Flags}|{MachineName.LocalMachine.ComputerNameUpper.Replace("|"c, ";"c)}|{SchedulesRow.Description.Replace("|"c, ";"c)}"
                End With
                m_CurrentStatus.StatusChange = m_CurrentStatus.StatusChange Or SPIFileIOShared.PublisherInfo.StatusChangeFlags.RelationInfo
            End SyncLock

            SendStatus()

        Catch ex As Exception
            AssertDebugNotify(ex, , , , True, MsgBoxStyle.Information)
        Finally
            cSPI.SPIExit(RecSchedHandle)
        End Try
    End Sub

    ''' <summary>
    ''' Publishes a relation change: Active while BusyProcessId is nonzero and Idle otherwise, with
    ''' the property page chosen by the Advanced flag.
    ''' </summary>
    Friend Sub SendRecRelationChanged(RelationRow As RelationJob)

        Dim RecuObjHandle As Integer
        Try
            RecuObjHandle = cSPI.SPIEnter(ModuleName & ".SendRecRelationChanged")
            Globals.cProgress.ConnectToSchedulerServers()
            SyncLock m_LockStatus
                With m_CurrentStatus.ObjectChange
                    .Flags = SPIFileIOShared.ObjectChange.ObjChangeFlags.PubToCentralServer Or SPIFileIOShared.ObjectChange.ObjChangeFlags.PubToSchedEngine
                    .FolderId = DesktopFolderId
                    .JobName = JobName
                    If RelationRow.BusyProcessId <> 0 Then
                        .NewStatus = JobObjectStatus.Active
                    Else
                        .NewStatus = JobObjectStatus.Idle
                    End If
                    .NextExecution = DBDateZero
                    .PropertyType = SPIEnums.PropertyPageTypes.FasterReplacements
                    If (RelationRow.Flags And SyncRelationFlags.Advanced) <> 0 Then
                        .PropertyType = SPIEnums.PropertyPageTypes.CaseSettings
                    End If
                    .RelationId = RelationRow.RelationId
                    .RuleNumber = 0
                    .ScheduleId = 0
                End With
                m_CurrentStatus.ScheduleId = cSyncCommon.ScheduleId
                m_CurrentStatus.JobKey = cSyncCommon.JobKey
                ' Without a schedule, the relation id is published negated as the ScheduleId. For
                ' example, relation 17 is sent as -17.
                If cSyncCommon.ScheduleId = 0 Then
                    m_CurrentStatus.ScheduleId = -RelationRow.RelationId
                End If
                m_CurrentStatus.StatusChange = m_CurrentStatus.StatusChange Or SPIFileIOShared.PublisherInfo.StatusChangeFlags.RelationInfo

            End SyncLock
            SendStatus()
        Catch ex As Exception
            AssertDebugNotify(ex, , , , True, MsgBoxStyle.Information)
        Finally
            cSPI.SPIExit(RecuObjHandle)
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the database connection details and permissions the same way StartJob does, but
    ''' always with RelationId 0 and ShowDeleted True. The new DBGuid is copied to ObjectChange and
    ''' JobStatus so every section matches, and DBInfo is raised.
    ''' </summary>
    Friend Sub SaveDBInfo()
        Dim StatusHandle As Integer
        Try
            StatusHandle = cSPI.SPIEnter(ModuleName & ".SaveDBInfo")

            SyncLock m_LockStatus
                m_CurrentStatus.DBGuid = New Guid(cSyncCommon.GetDatabaseGUID())
                m_CurrentStatus.DBConnectInfo = New SPIFileIOShared.DBConnectInfo
                With m_CurrentStatus.DBConnectInfo
                    .DBGuid = m_CurrentStatus.DBGuid
                    .JetPath = ""
                    .SQLDBName = cSyncDBAccess.SQLDatabaseName
                    .SQLServerName = cSyncDBAccess.SQLServerName
                    .Register1 = cSyncDBAccess.Register1
                    .Register2 = cSyncDBAccess.Register2
                    .SQLFailServer = cSyncDBAccess.SQLFailoverPartner
                    Using JobSecurity As New SyncObjSecurityLib.SyncObjSecurity(cSPI, cSPIW, cSyncCommon)
                        Dim RelId As Integer = 0
                        Dim JobPermissions() As SPIEnums.PermissionGrantedFlags = Nothing
                        JobSecurity.JobPermissions(DesktopFolderId, cSyncCommon.ScheduleId, RelId, True, .PermissionsGroups, JobPermissions, cSyncCommon.cSyncDBAccess.Tables.Security)
                        .PermissionsGranted = JobPermissions
                    End Using

                End With
                m_CurrentStatus.StatusChange = m_CurrentStatus.StatusChange Or SPIFileIOShared.PublisherInfo.StatusChangeFlags.DBInfo


                m_CurrentStatus.ObjectChange.DBGuid = m_CurrentStatus.DBGuid
                m_CurrentStatus.JobStatus.DBGuid = m_CurrentStatus.DBGuid

            End SyncLock
        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            Throw
        Finally
            cSPI.SPIExit(StatusHandle)
        End Try
    End Sub

    ''' <summary>
    ''' Marks the retry total as stale. When detailed status is wanted, it also clears the throttle
    ''' so the next ComputeNumQueuedForRetry can count at once.
    ''' </summary>
    Friend Sub RetryCountChanged()

        NeedRetryCounts = True
        SyncLock m_LockStatus
            If m_NeedDetailedStatus Then
                m_NextAllowedRetryCountCheck = DBDateZero
            End If

        End SyncLock
    End Sub

    ''' <summary>
    ''' Rebuilds the offline-root text from scratch for all initialized jobs. The first invalid root
    ''' is prefixed by the not-connected message, and every further root follows on its own line.
    ''' For example, two offline roots give the message plus the first root, then the second root on
    ''' the next line. Messages is raised only when the text actually changes.
    ''' </summary>
    Friend Sub BuildOfflinePathsMsg()
        SyncLock m_LockStatus
            Dim OldPathsMsg As String = _OfflinePathsMsg
            _OfflinePathsMsg = ""
            For Each Job As JobItem In JobSet.InitializedJobs
                With Job.Roots
                    For Each RootInfo As RootPathItem In .RootPathDictionary.Values
                        With RootInfo
                            If Not .IsValid Then
                                If Len(_OfflinePathsMsg) = 0 Then
                                    'Startup message with a certain syntax
                                    _OfflinePathsMsg = vbCrLf & SPI_Msg(MsgName.MsgErrRootNotConnectedSyntax) &
                                        .ComService.DisplayName(True) & .Path
                                Else
                                    _OfflinePathsMsg &= vbCrLf & .ComService.DisplayName(True) & .Path
                                End If
                            End If
                        End With
                    Next

                End With
            Next
            If _OfflinePathsMsg <> OldPathsMsg Then
                m_CurrentStatus.StatusChange = m_CurrentStatus.StatusChange Or SPIFileIOShared.PublisherInfo.StatusChangeFlags.Messages
                If cSPI.cSPILog.LogIsActive Then
                    cSPI.cSPILog.InsertMsg($"New _OfflinePathsMsg={_OfflinePathsMsg}")
                End If
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Every section is marked changed; each subscriber still receives only what its needs allow.
    ''' </summary>
    Public Sub ForceAllStatus()
        SyncLock m_LockStatus
            m_CurrentStatus.StatusChange = SPIFileIOShared.PublisherInfo.StatusChangeFlags.AllStatus
        End SyncLock
    End Sub

#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Stops and releases both timers, in this order, on the first Dispose only; later calls do
        ' nothing.
        If Not Me.disposedValue Then
            If disposing Then
                Dim DisposeHandle As Integer
                Try
                    DisposeHandle = cSPI.SPIEnter(ModuleName & "." & Reflection.MethodBase.GetCurrentMethod().Name)

                    If m_TimerStatus IsNot Nothing Then
                        m_TimerStatus.StopTimer()
                        m_TimerStatus.Dispose()
                        m_TimerStatus = Nothing
                    End If
                    If TimerPreview IsNot Nothing Then
                        TimerPreview.StopTimer()
                        TimerPreview.Dispose()
                        TimerPreview = Nothing
                    End If

                Catch ex As Exception

                    SPI_AssertNotify(ex)
                Finally
                    cSPI.SPIExit(DisposeHandle)
                End Try
            End If

            disposedValue = True
        End If
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not modify this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region
End Class
End Namespace
