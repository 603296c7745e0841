' The members of MELRADEXEnums that 018 ZennoRio (the
' journal service) and 021 ObleRen (the status monitor) name: the journal service's bits of
' ServiceConfigsFlags; the kinds of job rows of the status monitor and the names of their states.
' (The Win32 flag sets that 018 passes to CreateFile are AccessFlags, ShareFlags and CreationFlags
' in WinAPIs.FileIO.vb and WinAPIs.FileAttributes.)
Namespace Global.PelneVex
Partial Public Class MELRADEXEnums

  ''' <summary>
  ''' The journal service's names for bits of ComputerConfig.ServiceConfigsFlags
  ''' (MFTEnums.Server_ServiceConfigsFlags).
  ''' </summary>
  <Flags> Public Enum JrnlServiceConfig_Flags As Integer
    None = 0
    UseTraceWrap = MFTEnums.Server_ServiceConfigsFlags.TraceJournalWrap
    UseIndividualJobLogFiles = MFTEnums.Server_ServiceConfigsFlags.TraceJournalForAllRuleSets
    ReadLockedFilesWithoutFileShare = MFTEnums.Server_ServiceConfigsFlags.OpenHandlesOnLockedReplicaFiles
    ' Every bit of ServiceConfigsFlags has a meaning already; no configuration sets this one.
    EnhancedQA = 0
  End Enum

  ''' <summary>The kind of object a status row stands for (JobStatusItem.JobType).</summary>
  Public Enum SyncObjectTypes As Integer
    eNone = 0
    eSSConfig = 1
    eMFTConfig = 2
    eGroup = 3
    eRollupJob = 4
    eRestore = 5
    ' The worker's (009) names. The worker sets Relation (/R), Schedule (/S) and Monitor (/M) and
    ' tests the same three kinds under other names as well: a stand-alone relation (Job,
    ' Relationship, RTM_JobPackage, StandAlone), a schedule's package of jobs (eSyncJob) and a
    ' monitor with its intervals (SPYG_SCHEDULE).
    [None] = eNone
    [Null] = eNone
    Database = 6
    eChange = 7
    eSyncJob = Schedule
    FileMonitor = 9
    FileTransferSvc = 10
    FTPObjectName = 11
    GuiInterface = 12
    Job = Relation
    JobOfJobs = 14
    Machine = 15
    [Merge] = 16
    Monitor = 17
    Relation = 18
    Relationship = Relation
    ReplicationSet = 20
    RTM_JobPackage = Relation
    Schedule = 22
    Service = 23
    som_sureback = 24
    SOT_Archive = 25
    sOutlook = 26
    SPISyncObjType_CyreFX = 27
    SPYG_SCHEDULE = Monitor
    StandAlone = Relation
    SuiteScheduler = 30
    SyncFolder = 31
    ' The status window's (030) names, on the values the worker publishes (JobStatus.JobType): it
    ' names a schedule and a stand-alone job with the same messages (752, 4715) as the window
    ' names these, and a schedule is the job of several steps.
    Unknown = Schedule
    SyncRealTime = StandAlone
    FileSystem = Schedule
  End Enum

  ''' <summary>True for the states of a job that is under way (started and not yet ended).</summary>
  Public Shared Function JobObjectStatusIsBusy(Status As JobObjectStatus) As Boolean
    Select Case Status
      Case JobObjectStatus.Active, JobObjectStatus.Busy, JobObjectStatus.Delayed, JobObjectStatus.Paused,
           JobObjectStatus.Queued, JobObjectStatus.Running, JobObjectStatus.Stopping, JobObjectStatus.Waiting
        Return True
    End Select
    Return False
  End Function

  ''' <summary>
  ''' The names of a status row's icons: returns the status icon's name (the state's name) and
  ''' gives the job icon's name in JobIconType (the kind of job: SQL protection, endpoint, rule
  ''' set or the object type).
  ''' </summary>
  Public Shared Function StatusIconInfo(JobType As SyncObjectTypes, Status As JobObjectStatus, IsRuleSet As Boolean, IsSQLProtect As Boolean,
                                        IsSyncEndpoint As Boolean, ByRef JobIconType As String) As String
    If IsSQLProtect Then
      JobIconType = "SQLProtect"
    ElseIf IsSyncEndpoint Then
      JobIconType = "SyncEndpoint"
    ElseIf IsRuleSet Then
      JobIconType = "RuleSet"
    Else
      JobIconType = JobType.ToString.Substring(1)
    End If
    Return Status.ToString
  End Function
End Class
End Namespace
