Imports DorleTra
Imports DorleTra.MELRADEXCommon
Imports PelneVex

' Data of the status hub (020 MELRADEXStatus): subscriptions, publications, commands, object changes.

''' <summary>Which parts of a publication a subscriber wants; shares its bits with DetailsNeeded.</summary>
<Flags()> Public Enum PublishChangeFlags As Long
    None = 0
    Status = &H100000000L
    FileInfos = &H200000000L
    ScheduleDriven = &H400000000L
    DesktopFolderName = &H800000000L
    WhoAmI = &H1000000000L
    SubscriberTraceShutdown = &H2000000000L
End Enum

''' <summary>A subscriber's request to the status hub.</summary>
<DataContract()> Public Class SubscribeRequest
    <Flags()> Public Enum StatusDetailFlags As Long
        None = 0
        ' The status window (030) subscribes with the number 3334 (&HD06) and reads the parts that
        ' these five bits ask for: Summary, DatabaseInfo, AllActionStatus, AllJobStatistics and
        ' AllJobMonitoring.
        Summary = &H2
        JobList = &H1
        ' The endpoint's (024) name for the job summaries that the hub sends (Summary): its jobs'
        ' status.
        JobDetail = Summary
        ExecDetail = &H8
        ' The status monitor's (021) name for the job summaries that the hub sends (Summary).
        HistoryDetail = Summary
        ScheduleDetail = &H20
        AnyJobChange = &H40
        JobChangeOnlyOnStart = &H80
        JobListAllActionsStarted = &H1000
        AllJobList = &H200
        AllJobStatistics = &H400
        AllJobMonitoring = &H800
        AllActionStatus = &H100
        ChangeNotifyOnly = &H2000
        ComStatusOnly = &H4000
        DatabaseInfo = &H4
        MirrorPublishers = &H10000
        MinutesToDetail = &H20000
        ' The status monitor's name for the database information (permissions, connection).
        AttributesNeeded = DatabaseInfo
        BlockedUsers = &H80000
        DetailCommServices = &H100000
        DetailInstanceInfo = &H200000
        DetailMFTMon = &H400000
        DetailSchedulerInfo = &H800000
        DetailsAgents = &H1000000
        DetailsScheduler = &H2000000
        ' The worker's local service asks for its job's end with JobDone: the end's parts (JobInfo and
        ' Messages, Progress.JobCompleted) pass the worker's SendStatus, and its status timer runs, under
        ' bit 2 alone.
        JobDone = Summary
        StepDone = &H8000000
        LockAgentStatus = &H10000000
        LockStatus = &H20000000
        Locks = &H40000000
        ' The status monitor's name for asking the publishers for their status (PublishChangeFlags.Status).
        Requested = PublishChangeFlags.Status
        RetryQueue = &H4000000000L
        StatusClientDetails = &H8000000000L
        StatusServersDetails = &H10000000000L
        ' The bits of PublishChangeFlags, which travel in DetailsNeeded: members here so that
        ' a request carrying them can be serialized.
        Status = PublishChangeFlags.Status
        FileInfos = PublishChangeFlags.FileInfos
        ScheduleDriven = PublishChangeFlags.ScheduleDriven
        DesktopFolderName = PublishChangeFlags.DesktopFolderName
        WhoAmI = PublishChangeFlags.WhoAmI
        SubscriberTraceShutdown = PublishChangeFlags.SubscriberTraceShutdown
    End Enum

    <DataMember()> Public RequestId As Guid
    <DataMember()> Public JobId As Guid
    <DataMember()> Public RequestorJobId As Guid
    <DataMember()> Public RequestorMachine As String
    <DataMember()> Public RequestorSID As String
    <DataMember()> Public SubscriberType As MELRADEXProgramIds
    <DataMember()> Public DetailsNeeded As StatusDetailFlags
    <DataMember()> Public CommandText As String
    <DataMember()> Public ClientVersion As Integer
    <DataMember()> Public ViaServiceBus As Boolean
    <DataMember()> Public ComServiceId As Guid
    <DataMember()> Public DBGuid As Guid
    <DataMember()> Public RequestorUserId As String
    <DataMember()> Public RequestorGroups As String
    <DataMember()> Public ClientMachine As String

    ' The other spelling of RequestorMachine.
    Public Property RequesterMachine As String
        Get
            Return RequestorMachine
        End Get
        Set(value As String)
            RequestorMachine = value
        End Set
    End Property

    Public Function Clone() As SubscribeRequest
        Return DeepCopy(Me)
    End Function
End Class

''' <summary>The hub asks a publisher for another level of detail.</summary>
<DataContract()> Public Class PublisherRequest
    <DataMember()> Public RequestId As Guid
    <DataMember()> Public ComServiceId As Guid
    <DataMember()> Public RuleSetId As Guid
    <DataMember()> Public DetailsNeeded As SubscribeRequest.StatusDetailFlags

    Public Function Clone() As PublisherRequest
        Return DeepCopy(Me)
    End Function
End Class

''' <summary>A change to a configuration object, sent to subscribers.</summary>
<DataContract()> Public Class ObjectChange
    <Flags()> Public Enum ObjectChangeFlags
        None = 0
        Deleted = &H1
        Scheduler = &H2
        ' The worker's bits (ObjChangeFlags), members here too so that the field serializes.
        PubToCentralServer = ObjChangeFlags.PubToCentralServer
        PubToLogService = ObjChangeFlags.PubToLogService
        PubToSchedEngine = ObjChangeFlags.PubToSchedEngine
    End Enum

    ''' <summary>The worker's names for more bits of the same Flags field.</summary>
    <Flags()> Public Enum ObjChangeFlags
        None = 0
        PubToCentralServer = &H100
        PubToLogService = &H200
        PubToSchedEngine = &H400
    End Enum

    <DataMember()> Public JobId As Guid
    <DataMember()> Public JobKey As Guid
    <DataMember()> Public JobName As String
    <DataMember()> Public NextExecution As DateTime
    <DataMember()> Public RuleSetId As Guid
    <DataMember()> Public ScheduleId As Integer
    <DataMember()> Public DBGuid As Guid
    <DataMember()> Public Flags As ObjectChangeFlags
    <DataMember()> Public PropertyType As MELRADEXEnums.PropertyPageTypes
    <DataMember()> Public ChangeText As String
    <DataMember()> Public ClassSize As Integer
    <DataMember()> Public ActionId As Integer
    <DataMember()> Public RelationId As Integer
    <DataMember()> Public ServerId As Integer
    <DataMember()> Public FolderId As Integer
    <DataMember()> Public RuleNumber As Integer
    <DataMember()> Public JobGroup As JobGroupStatus
    <DataMember()> Public NewStatus As MELRADEXEnums.JobObjectStatus
    <DataMember()> Public PublisherType As MELRADEXProgramIds
    <DataMember()> Public EndpointClients As List(Of String)

    Public Function Clone() As ObjectChange
        Return DeepCopy(Me)
    End Function
End Class

''' <summary>Trace items a service can be asked for in RequestTrace.LogDetailLevel (bits above LogDetailLevels').</summary>
<Flags()> Public Enum LogTraceItems As Long
    None = 0
    eTrace = &H100000000000000L
    eJournalIO = &H200000000000000L
    eJournalJob = &H400000000000000L
    eLockDriver = &H800000000000000L
    eLogMemory = &H1000000000000000L
End Enum

''' <summary>A request to trace, sent to a service.</summary>
<DataContract()> Public Class RequestTrace
    Public Enum RequestTypes
        None = 0
        Start
        StartWrap
        [Stop]
        Detail
        Wrap
        Service
        ServiceWrap
        Enable
        Forced
        ForcedLight
        TraceStart
        TraceStartWrapping
        TraceStop
        TraceSplit
        TraceSplitNowOnly
        TraceDump
        TraceDumpPersist
        TraceDumpWrap
        TraceCloseWrap
        TraceEndDumps
        LogCollectStartFull
        LogCollectStartWrap
        LogCollectStop
        LogSplitFile
        traceTypeOn
        traceTypeOnWithContentDumps
        eStart
        eStop
        eStartIOThread
        eCheckpoint
    End Enum

    <DataMember()> Public RequestId As Guid
    <DataMember()> Public RequestType As RequestTypes
    <DataMember()> Public JobId As Guid
    <DataMember()> Public LogDetailLevel As MELRADEXEnums.LogDetailLevels
    <DataMember()> Public TraceFolder As String
    <DataMember()> Public RequestorMachine As String
    <DataMember()> Public RequestorUserId As String
    <DataMember()> Public JobDisplayId As String
    <DataMember()> Public JobKey As Guid
    <DataMember()> Public ComServiceId As Guid
    <DataMember()> Public TraceTitle As String

    ' The other spelling of RequestorMachine.
    Public Property RequesterMachine As String
        Get
            Return RequestorMachine
        End Get
        Set(value As String)
            RequestorMachine = value
        End Set
    End Property

    Public Function Clone() As RequestTrace
        Return DeepCopy(Me)
    End Function
End Class

''' <summary>
''' What the status hub sends its subscribers: the publisher's state, with StatusChange telling
''' which parts changed. A PublisherInfo is the same with what only the publisher sends.
''' </summary>
<DataContract(), KnownType(GetType(PublisherInfo))> Partial Public Class StatusPackage
    <Flags()> Public Enum StatusPkg_Flags
        None = 0
        Service = &H1
        AppHost = &H2
        MELRADEXSync = &H4
        EndpointMELRADEXSync = &H8
        EndpointClient = &H10
        LocalMachineOnly = &H20
        JobRunning = &H40
        JobPaused = &H80
        PromptBeforeRun = &H100
        PromptAfterRun = &H200
        PubHasActiveLocks = &H400
        PubToAgentServer = &H800
        PubToCentralServer = &H1000
        PubToLogService = &H2000
        HasFIPS140ModeInfo = &H4000
        StatusPkg_Flags_Locking = &H8000
        StatusPkg_Flags_MailStart = &H10000
        StatusPkg_Flags_MailStop = &H20000
        StatusPkg_Flags_Restore = &H40000
    End Enum

    ''' <summary>The monitor's names for bits of the same Flags field.</summary>
    <Flags()> Public Enum StatusPackageFlags
        None = 0
        PromptForStartComment = StatusPkg_Flags.PromptBeforeRun
        PromptForStopComment = StatusPkg_Flags.PromptAfterRun
        FinalStatus = &H80000
        IsGroup = &H100000
        IsSQLProtect = &H200000
        IsSyncEndpoint = &H400000
    End Enum

    ''' <summary>Which parts of the status changed (and which a Clone keeps).</summary>
    <Flags()> Public Enum StatusChangeFlags As Long
        None = 0
        JobStatus = &H1
        JobStatistics = &H2
        JobStatisticsL = &H4
        LockStatus = &H8
        FileActionStatuses = &H10
        PendingActions = &H20
        QueuedForRetry = &H40
        RelationStatistics = &H80
        Messages = &H100
        DBInfo = &H200
        Summary = &H400
        ServerStatus = &H800
        ClientMachines = &H1000
        ObjectChangeListChange = &H2000
        JobLastUpdateTime = &H4000
        DetailLevelChanged = &H8000
        StatusWithFIPSMode = &H10000
        StatusWithMFTExecId = &H20000
        SubscribersRefreshOfDetailLevel = &H40000
        WhoAmI = &H80000
        PermissionsChange = &H100000
        DBConnectionStatusChange = &H200000
        Activity = &H400000
        Performance = &H800000
        RelationPerformance = &H1000000
        FileActionStudies = &H2000000
        PendingDeletes = &H4000000
        RetryStatus = &H8000000
        ObjectCountChange = &H10000000
        JobStatusChange = JobStatus
        JobStatisticsLChange = JobStatisticsL
        LockStatusChange = LockStatus
        LockStatuses = LockStatus
        FileActionStatusChange = FileActionStatuses
        PendingActionsChange = PendingActions
        PendingRetriesChange = QueuedForRetry
        Retries = QueuedForRetry
        RelationChange = RelationStatistics
        RelationInfo = RelationStatistics
        DatabaseInfo = DBInfo
        JobInfo = JobStatus
        ''' <summary>Every part of the status, lock statuses aside (the hub keeps locks apart).</summary>
        AllStatus = JobStatus Or JobStatistics Or JobStatisticsL Or FileActionStatuses Or PendingActions Or QueuedForRetry Or
            RelationStatistics Or Messages Or DBInfo Or Summary Or ServerStatus Or ClientMachines
        All = &H7FFFFFFFFFFFFFFFL
        ' The status window's (030) names of the same changes (its StatusSendFlags).
        FileActions = FileActionStatuses
        LockFiles = LockStatus
    End Enum

    <DataMember()> Public RequestId As Guid
    <DataMember()> Public JobId As Guid
    <DataMember()> Public JobKey As Guid
    <DataMember()> Public RuleSetId As Guid
    <DataMember()> Public ScheduleId As Integer
    <DataMember()> Public DBGuid As Guid
    <DataMember()> Public PublisherType As MELRADEXProgramIds
    <DataMember()> Public PublisherMachine As String
    <DataMember()> Public PublisherDetailLevel As SubscribeRequest.StatusDetailFlags
    <DataMember()> Public Flags As StatusPkg_Flags
    <DataMember()> Public StatusChange As StatusChangeFlags
    <DataMember()> Public ChangesPending As Boolean
    <DataMember()> Public LastChangeDate As DateTime
    <DataMember()> Public ClientMachines As List(Of String)
    <DataMember()> Public Messages As String
    <DataMember()> Public ScanSubFolder As String
    <DataMember()> Public JobStatus As JobStatus
    <DataMember()> Public JobStatistics As JobStatistics
    <DataMember()> Public JobStatisticsL As JobStatisticsL
    <DataMember()> Public RelationStatistics As JobStatistics
    <DataMember()> Public FileActionStatuses() As FileActionStatus
    <DataMember()> Public PendingActions() As FileActionStatus
    <DataMember()> Public QueuedForRetry() As String
    <DataMember()> Public LockStatuses() As LockStatus
    <DataMember()> Public ObjectChangeList As List(Of ObjectChange)
    <DataMember()> Public DBConnectInfo As DBConnectInfo
    ''' <summary>All the locks, by LockId, as each side keeps them; they travel in parts through LockStatuses.</summary>
    <IgnoreDataMember()> Public LockStatusList As Dictionary(Of Guid, LockStatus)

    ''' <summary>One line for the log: who published what, and which parts changed.</summary>
    Public Function StatusPackageSummary() As String
        Return String.Format("{0} JobId={1} from {2} ({3}), Flags={4}, StatusChange={5}, Status={6}",
                             Me.GetType().Name, JobId, PublisherMachine, PublisherType, Flags, StatusChange,
                             If(JobStatus Is Nothing, "", JobStatus.JobStatus.ToString()))
    End Function
End Class

''' <summary>A publisher's report to the status hub.</summary>
<DataContract()> Public Class PublisherInfo
    Inherits StatusPackage

    <Flags()> Public Enum PublisherFlags
        None = 0
        Startup = &H1000000
        NotActive = &H2000000
        Cancelled = &H4000000
        HubWriter = &H8000000
        InconsistentDB = &H10000000
        SendDetailedJobData = &H20000000
    End Enum

    <Flags()> Public Enum StatusFlags
        None = 0
        IsEndpointStatusFlag = &H40000000
    End Enum

    <DataMember()> Public JobDisplayId As String
    <DataMember()> Public ComServiceId As Guid
    <DataMember()> Public PublisherUserId As String
    <DataMember()> Public ClientVersion As Integer
    <DataMember()> Public SendImmediately As Boolean
    <DataMember()> Public ViaServiceBus As Boolean
    <DataMember()> Public NumSystemUnresolvedAlerts As Integer
    <DataMember()> Public ObjectChange As ObjectChange
    <DataMember()> Public PermissionsDictionary As Dictionary(Of String, MELRADEXEnums.PermissionGrantedFlags)
    <DataMember()> Public RemoteToLocalScheduleId As Dictionary(Of Guid, Integer)
    <DataMember()> Public RemoteToLocalExecId As Dictionary(Of Guid, Integer)

    ''' <summary>A copy that keeps only the parts named in Which.</summary>
    Public Function Clone(Which As StatusChangeFlags) As PublisherInfo
        Dim Copy As PublisherInfo = DeepCopy(Me)
        With Copy
            If (Which And StatusChangeFlags.JobStatus) = 0 Then .JobStatus = Nothing
            If (Which And StatusChangeFlags.JobStatistics) = 0 Then .JobStatistics = Nothing
            If (Which And StatusChangeFlags.JobStatisticsL) = 0 Then .JobStatisticsL = Nothing
            If (Which And StatusChangeFlags.LockStatus) = 0 Then .LockStatuses = Nothing
            If (Which And StatusChangeFlags.FileActionStatuses) = 0 Then .FileActionStatuses = Nothing
            If (Which And StatusChangeFlags.PendingActions) = 0 Then .PendingActions = Nothing
            If (Which And StatusChangeFlags.QueuedForRetry) = 0 Then .QueuedForRetry = Nothing
            If (Which And StatusChangeFlags.RelationStatistics) = 0 Then .RelationStatistics = Nothing
            If (Which And StatusChangeFlags.Messages) = 0 Then .Messages = Nothing
            If (Which And StatusChangeFlags.DBInfo) = 0 Then .DBConnectInfo = Nothing
            If (Which And StatusChangeFlags.ClientMachines) = 0 Then .ClientMachines = Nothing
            If (Which And StatusChangeFlags.ObjectChangeListChange) = 0 Then .ObjectChangeList = Nothing
            .StatusChange = .StatusChange And Which
        End With
        Return Copy
    End Function

    Public Function Clone() As PublisherInfo
        Return DeepCopy(Me)
    End Function
End Class

''' <summary>A command to a program or service, passed on by the status hub; long ones travel in segments.</summary>
<DataContract()> Partial Public Class CommandRequest
    Public Enum CommandTypes
        None = 0
        Start
        [Stop]
        Cancel
        CancelJob
        CancelSchedule
        CompletionCallback
        Response
        GetAgentStatus
        GetSchedulerStatus
        LoadScheduleJobs
        ModifySchedule
        ScheduleJob
        PingPreview
        ReScan
        ReleaseLock
        RequestPublisherStart
        RequestPublisherStop
        RequestPublisherPause
        RequestPublisherContinue
        RequestPublisherJobComplete
        RequestPublisherReportStart
        RequestRescanRequests
        RequestRuleCountsModify
        TraceCommand
        UpdateAlertCounts
        EXEC_ARCHIVE_FOLDER_READ
        eAlterTrace
        eBrowseArchives
        eBrowseFolders
        ' The worker's name for the Cancel that the status window (030) and the endpoint (024) send
        ' a job's run: one command under two names (the members after it keep their numbers).
        eCancelPackage = Cancel
        eGetAlertStats = eBrowseFolders + 2
        eGetEffectiveRights
        eReScanBackup
        eReScanSubFolder
        eReleaseLock
        eStartSync
        eStatusRequest
        rsMonitorBldPrev
        ' The worker's browse commands are the folder reads that its roots answer (NodeItem and
        ' RootPathItem.BrowseFolderContents): folders list each name once, archives every version.
        scTaskGetMasterArchive = eBrowseFolders
        scTaskListArchVersion = eBrowseArchives
    End Enum

    <Flags()> Public Enum CommandFlags
        None = 0
        LastSegment = &H1
        MoreSegments = &H2
        CONTINUATION = &H4
        Forever = &H8
        IncludeAgentJobs = &H10
        eDispose = &H20
        ''' <summary>A cancel (eCancelPackage) that keeps the job's locks in place (value ours).</summary>
        KeepLocks = &H40
    End Enum

    <Flags()> Public Enum GetConfigurationOptions
        None = 0
        AllConfig = &H1
        SourceService = &H2
    End Enum

    <DataMember()> Public RequestId As Guid
    <DataMember()> Public ComServiceId As Guid
    <DataMember()> Public CommandType As CommandTypes
    <DataMember()> Public Flags As CommandFlags
    <DataMember()> Public CommandText As String
    <DataMember()> Public JobId As Guid
    <DataMember()> Public JobKey As Guid
    <DataMember()> Public DBGuid As Guid
    <DataMember()> Public ScheduleId As Integer
    <DataMember()> Public RelationId As Integer
    <DataMember()> Public ExData As MELRADEXExceptionData
    <DataMember()> Public RequestorJobId As Guid
    <DataMember()> Public RequestorMachine As String
    <DataMember()> Public RequestorUserId As String
    <DataMember()> Public ProgramType As MELRADEXProgramIds
    <DataMember()> Public SegmentNumber As Short
    <DataMember()> Public NumberOfSegments As Short
    <DataMember()> Public StatusAlerts As List(Of StatusAlert)
    <DataMember()> Public LogRecords() As LogRecord
    <DataMember()> Public FileName As String
    <DataMember()> Public FolderId As Integer
    <DataMember()> Public LockId As Guid
    <DataMember()> Public RequestorGroups As String
    <DataMember()> Public PermissionsGranted As MELRADEXEnums.PermissionGrantedFlags
    ''' <summary>The versions of a file that a browse of an archive folder found (the worker's spelling).</summary>
    <DataMember()> Public FileVerisons As FileVersion()

    ''' <summary>The other spelling of RequestorGroups.</summary>
    Public Property RequesterGroups As String
        Get
            Return RequestorGroups
        End Get
        Set(value As String)
            RequestorGroups = value
        End Set
    End Property
    <DataMember()> Public RequestTrace As RequestTrace
    <DataMember()> Public ViaServiceBus As Boolean

    Public Function Clone() As CommandRequest
        Return DeepCopy(Me)
    End Function
End Class

''' <summary>An alert carried by a command.</summary>
<DataContract()> Partial Public Class StatusAlert
End Class

''' <summary>A log record carried by a command.</summary>
<DataContract()> Partial Public Class LogRecord
End Class

''' <summary>A lock that a job holds on a file or folder.</summary>
<DataContract()> Partial Public Class LockStatus
    <Flags()> Public Enum LockStatus_Flags
        None = 0
        IsFolder = &H1
        Closed = &H2
        CreatedByAgent = &H4
        DoingRename = &H8
        ExcludeMove = &H10
        InstalledByDisk = &H20
        IsForceRelease = &H40
        NotifyJrnlServices = &H80
    End Enum

    ''' <summary>The status hub's name for another bit of the same Flags field.</summary>
    <Flags()> Public Enum LockStatusFlags
        None = 0
        CanStartCheckBlocker = &H100
    End Enum

    <DataMember()> Public LockId As Guid
    <DataMember()> Public JobKey As Guid
    <DataMember()> Public Folder As String
    <DataMember()> Public FileName As String
    <DataMember()> Public LockOwner As String
    <DataMember()> Public BlockedUsers As String()
    <DataMember()> Public Flags As LockStatus_Flags
    <DataMember()> Public NextLockTestTime As DateTime
    <DataMember()> Public LockStartTime As DateTime

    Public Function Clone() As LockStatus
        Return DeepCopy(Me)
    End Function
End Class

''' <summary>The state of a job run.</summary>
<DataContract()> Public Class JobStatus
    <DataMember()> Public JobStatus As MELRADEXEnums.JobObjectStatus
    <DataMember()> Public JobName As String
    <DataMember()> Public JobDisplayId As String
    <DataMember()> Public DesktopFolderName As String
    <DataMember()> Public ParentFolderIds As List(Of Integer)
    <DataMember()> Public ParentFolderNames As List(Of String)
    <DataMember()> Public ServerName As String
    <DataMember()> Public DBGuid As Guid
    <DataMember()> Public ScheduleId As Integer
    <DataMember()> Public ExecId As Integer
    <DataMember()> Public MFTExecId As Integer
    <DataMember()> Public RelationId As Integer
    <DataMember()> Public CurStep As Integer
    <DataMember()> Public NumSteps As Integer
    <DataMember()> Public JobType As Integer
    <DataMember()> Public FolderId As Integer
    <DataMember()> Public DesktopFolderId As Guid
    <DataMember()> Public RelationName As String
    <DataMember()> Public RuleSetSeq As Short
    <DataMember()> Public PreferredSchedulerName As String
    <DataMember()> Public JobStartTime As DateTime
    <DataMember()> Public RelationStartTime As DateTime
    <DataMember()> Public NextExecution As DateTime
    <DataMember()> Public JobCompletedTime As DateTime
    <DataMember()> Public PromptForStartMessage As String
    <DataMember()> Public PromptForStopMessage As String

    ''' <summary>
    ''' Takes the start and stop prompt messages out of a job's or folder's description: a line
    ''' beginning "Start:" gives the start message, one beginning "Stop:" the stop message. A
    ''' description with neither leaves both as they were.
    ''' </summary>
    Public Sub ParseStartStopMessages(Description As String)
        If String.IsNullOrEmpty(Description) Then Return
        For Each Line As String In Description.Split({vbCrLf, vbLf, vbCr}, StringSplitOptions.RemoveEmptyEntries)
            Dim Text As String = Line.Trim()
            If Text.StartsWith("Start:", StringComparison.OrdinalIgnoreCase) Then
                PromptForStartMessage = Text.Substring(6).Trim()
            ElseIf Text.StartsWith("Stop:", StringComparison.OrdinalIgnoreCase) Then
                PromptForStopMessage = Text.Substring(5).Trim()
            End If
        Next
    End Sub
End Class

''' <summary>Counters of a job run.</summary>
<DataContract()> Public Class JobStatistics
    <DataMember()> Public BytesCopied As Long
    <DataMember()> Public FilesScanned As Long
    <DataMember()> Public ActiveBytesCopied As Long
    <DataMember()> Public ActiveBytesTransmitted As Long
    <DataMember()> Public NumAlerts As Integer
    <DataMember()> Public NumResolvedAlerts As Integer
    <DataMember()> Public TotalAlerts As Integer
    <DataMember()> Public BytesTransmitted As Long
    <DataMember()> Public FilesAdded As Long
    <DataMember()> Public FilesAltered As Long
    <DataMember()> Public FilesDeleted As Long
    <DataMember()> Public FilesReplaced As Long
    <DataMember()> Public FolderAndSubScans As Long
    <DataMember()> Public FolderRootScans As Long
    <DataMember()> Public FolderSingleScans As Long
    <DataMember()> Public FoldersAdded As Long
    <DataMember()> Public FoldersAltered As Long
    <DataMember()> Public FoldersDeleted As Long
    <DataMember()> Public FoldersScanned As Long
    <DataMember()> Public JournalItemsProcessed As Long
    <DataMember()> Public JournalItemsSkipped As Long
    <DataMember()> Public NumActiveTasks As Long
    <DataMember()> Public NumExceptions As Long
    <DataMember()> Public NumLocks As Long
    <DataMember()> Public NumQueuedForRetry As Long
    <DataMember()> Public NumQueuedTasks As Long
    <DataMember()> Public NumWarnings As Long
    <DataMember()> Public QueuedFolderItems As Long
    <DataMember()> Public QueuedFolderScans As Long
    <DataMember()> Public QueuedJrnlEvents As Long

    Public Function Clone() As JobStatistics
        Return DeepCopy(Me)
    End Function
End Class

''' <summary>Counters of a job run, the wide set.</summary>
<DataContract()> Public Class JobStatisticsL
    <DataMember()> Public BytesCopied As Long
    <DataMember()> Public BytesTransmitted As Long
    <DataMember()> Public FileStateCompares As Long
    <DataMember()> Public FoldersScanned As Long
    <DataMember()> Public ItemsAdded As Long
    <DataMember()> Public ItemsAltered As Long
    <DataMember()> Public ItemsDeleted As Long
    <DataMember()> Public ItemsReplaced As Long
    <DataMember()> Public ItemsScanned As Long
    <DataMember()> Public JournalItemsProcessed As Long
    <DataMember()> Public JournalItemsSkipped As Long
    <DataMember()> Public NumActiveActions As Long
    <DataMember()> Public NumActiveFileStateScans As Long
    <DataMember()> Public NumActiveFolderScans As Long
    <DataMember()> Public NumDelayedStateScans As Long
    <DataMember()> Public NumExceptions As Long
    <DataMember()> Public NumFileStateFolderScans As Long
    <DataMember()> Public NumLocks As Long
    <DataMember()> Public NumPendingActions As Long
    <DataMember()> Public NumResolvedAlerts As Long
    <DataMember()> Public DataBytesCopied As Long
    <DataMember()> Public DeltaLocalBytes As Long
    <DataMember()> Public NumUnresolvedAlerts As Long
    <DataMember()> Public NumWarnings As Long
    <DataMember()> Public QueuedAlters As Long
    <DataMember()> Public QueuedCopies As Long
    <DataMember()> Public QueuedDeletes As Long
    <DataMember()> Public QueuedDestBytes As Long
    <DataMember()> Public QueuedFileStateScans As Long
    <DataMember()> Public QueuedFolderScans As Long
    <DataMember()> Public QueuedRetries As Long
    <DataMember()> Public TotalUnresolvedAlerts As Long
End Class

''' <summary>The database a publisher works on, and the permissions granted on it.</summary>
<DataContract()> Public Class DBConnectInfo
    <DataMember()> Public DBGuid As Guid
    <DataMember()> Public SQLServerName As String
    <DataMember()> Public SQLFailServer As String
    <DataMember()> Public SQLDBName As String
    <DataMember()> Public JetPath As String
    <DataMember()> Public Register1 As String
    <DataMember()> Public Register2 As String
    <DataMember()> Public PermissionsGroups As String()
    <DataMember()> Public PermissionsGranted As MELRADEXEnums.PermissionGrantedFlags()

    Public Function Clone() As DBConnectInfo
        Return DeepCopy(Me)
    End Function
End Class

''' <summary>Licences exchanged between a service and the hub.</summary>
<DataContract()> Public Class LicenseUpdate
End Class

''' <summary>The status hub's answer to GetServiceStatus.</summary>
<DataContract()> Partial Public Class StatusServiceStatus
End Class

''' <summary>The status windows' names for bits of StatusPackage.Flags.</summary>
<Flags()> Public Enum StatusFlags
    None = 0
    UsesLocking = StatusPackage.StatusPkg_Flags.StatusPkg_Flags_Locking
    Grouped = StatusPackage.StatusPackageFlags.IsGroup
    NoTerminateAllowed = &H800000
    ' The status window's (030) SyncPackageFlags: an endpoint monitor's status, the bit the hub
    ' serves by client machine (PublisherInfo.StatusFlags.IsEndpointStatusFlag).
    IsEndpointMonitor = PublisherInfo.StatusFlags.IsEndpointStatusFlag
End Enum

''' <summary>The group a job belongs to.</summary>
<DataContract()> Public Class JobGroupStatus
    <Flags()> Public Enum GroupObjectStatusFlags
        None = 0
        Deleted = &H1
        IsScheduled = &H2
    End Enum

    <DataMember()> Public DBGuid As Guid
    <DataMember()> Public GroupId As Integer
    <DataMember()> Public GroupIdGuid As Guid
    <DataMember()> Public GroupName As String
    <DataMember()> Public ParentGroupId As Integer
    <DataMember()> Public ParentGroupIdGuid As Guid
    <DataMember()> Public ObjectStatus As MELRADEXEnums.JobObjectStatus
    <DataMember()> Public Flags As GroupObjectStatusFlags
End Class
