' The names the worker (009, newer engine) uses from the enum
' library it imports as SPIStdEnumLib. Where MFTEnums already holds the
' same database flag under another name, the member takes that value; the rest are numbered in
' turn. WinAPIs members carry the Windows SDK's values and layouts.
Imports System.Runtime.InteropServices

Namespace Global.PelneVex
Partial Public Class WinAPIs
  <Flags()> Public Enum FileAttributes As Integer
    FILE_ATTRIBUTE_READONLY = &H1
    FILE_ATTRIBUTE_HIDDEN = &H2
    FILE_ATTRIBUTE_SYSTEM = &H4
    System = FILE_ATTRIBUTE_SYSTEM
    FILE_ATTRIBUTE_DIRECTORY = &H10
    Directory = FILE_ATTRIBUTE_DIRECTORY
    Archive = &H20
    FILE_ATTRIBUTE_NORMAL = &H80
    FILE_ATTRIBUTE_TEMPORARY = &H100
    FILE_ATTRIBUTE_SPARSE_FILE = &H200
    FILE_ATTRIBUTE_REPARSE_POINT = &H400
    ReparsePoint = FILE_ATTRIBUTE_REPARSE_POINT
    FILE_ATTRIBUTE_COMPRESSED = &H800
    Compressed = FILE_ATTRIBUTE_COMPRESSED
    FILE_ATTRIBUTE_OFFLINE = &H1000
    FILE_ATTRIBUTE_NOT_CONTENT_INDEXED = &H2000
    FILE_ATTRIBUTE_ENCRYPTED = &H4000
    Encrypted = FILE_ATTRIBUTE_ENCRYPTED
    ' CreateFile's flags in the same argument (018)
    BACKUP_SEMANTICS = &H2000000
    OVERLAPPED = &H40000000
    ' the file-IO service's names (017)
    [ReadOnly] = FILE_ATTRIBUTE_READONLY
    Hidden = FILE_ATTRIBUTE_HIDDEN
    NotContentIndexed = FILE_ATTRIBUTE_NOT_CONTENT_INDEXED
  End Enum

  <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)> Public Structure SHARE_INFO_502
    <MarshalAs(UnmanagedType.LPWStr)> Public shi502_netname As String
    Public shi502_type As Integer
    <MarshalAs(UnmanagedType.LPWStr)> Public shi502_remark As String
    Public shi502_permissions As Integer
    Public shi502_max_uses As Integer
    Public shi502_current_uses As Integer
    <MarshalAs(UnmanagedType.LPWStr)> Public shi502_path As String
    <MarshalAs(UnmanagedType.LPWStr)> Public shi502_passwd As String
    Public shi502_reserved As Integer
    Public shi502_security_descriptor As IntPtr
  End Structure

  <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)> Public Structure LOCALGROUP_INFO_1
    <MarshalAs(UnmanagedType.LPWStr)> Public lgrpi1_name As String
    <MarshalAs(UnmanagedType.LPWStr)> Public lgrpi1_comment As String
  End Structure

  <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)> Public Structure LOCALGROUP_MEMBERS_INFO_1
    Public lgrmi1_sid As IntPtr
    Public lgrmi1_sidusage As Integer
    <MarshalAs(UnmanagedType.LPWStr)> Public lgrmi1_name As String
  End Structure
End Class

' The worker names SureSyncEnums' sets under MELRADEXEnums too (SPIEnums.RootPathFlags beside
' SureSyncEnums.RootPathFlags): MELRADEXEnums takes them from SureSyncEnums.
Partial Public Class MELRADEXEnums
  Inherits SureSyncEnums
  <Flags> Public Enum SIDTransform_Flags As Integer
    AllowCrossDomain = &H1
    Dest_Verify_Failed = &H2
    Return_Errors = &H4
    SIDTranFlag_CompareFails = &H8
    SIDTranFlag_TransFolders = &H10
    SIDTranFlag_TransOPFiles = &H20
    Transform_Security = &H40
    TranslateGroups = &H80
    TranslateUsers = &H100
    Verify_Security = &H200
  End Enum
  Public Enum DriveTypes As Integer
    Removable = 2 ' DRIVE_REMOVABLE
  End Enum
End Class

Public Class SureSyncEnums
  ' Schedules.Status: B busy, M a monitor between its intervals, W waiting, H on hold, D done,
  ' R ready (the letters 022's busy marks and 024 read and write).
  Public Const ScheduleStatus_Busy As String = "B"
  Public Const ScheduleStatus_BetweenIntervals As String = "M"
  Public Const ScheduleStatus_Waiting As String = "W"
  Public Const ScheduleStatus_Hold As String = "H"
  Public Const ScheduleStatus_Done As String = "D"
  Public Const ScheduleStatus_Ready As String = "R"

  Public Enum SyncStsTypes As Integer
    syncnone = 0
    [None] = 0
    NotSet = 0
    Idle = 0
    eIdle = 0
    ' The wait for a pass's work to complete: ProcessIdle sets WaitForCompletion, the job loop
    ' (ProcessRelationOrMonitor) tests it as Initializing; both show message 4477.
    Initializing = WaitForCompletion
    Starting = 3
    ' SyncUsingPreview's state for the run from the preview, which Mainline runs only from Starting.
    Sync_Completed = Starting
    eActive = 4
    Monitoring = 5
    ComparingFiles = 6
    EXEC_ROOTPATH = 7
    scSyncStsReadFolderTaskRequested = 8
    RuleChanged = 9
    SyncStsReady = 10
    WaitForInterval = 11
    WaitForCompletion = 12
    SendAlerts = 13
    SS_Endscan = 14
    Holding = 15
    eSuspending = 16
    SyncStsPausing = 16
    SyncCompleted = 20
    Completed = 20
    Complete = 20
    eOK = 20
    eSuccess = 20
    stsFinished = 20
    eiPauseImmediate = 30
    StopRequested = 31
    Canceling = 32
    SyncFilesCanceling = 32
    Canceled = 33
    Cancelled = 33
    eCanceled = 33
    stsCanceled = 33
    SyncCanceled = 33
    Sync_Cancelled = 33
    JobCanceled = 33
    ' A job cancelled whole (eixTerminate: by a command, or by the program) stays cancelled to its
    ' end (Mainline keeps CanceledE, else completes it) and is logged as cancelled by its operator
    ' (or "System"): one status under three names.
    CanceledE = eixTerminate
    CanceledByOperator = 35
    stsCanceled_Operator = eixTerminate
    UserCancel = 36
    UserCancelService = 37
    eCancelAll = 38
    Stopping = 39
    SyncStsQuiting = 40
    eixTerminate = 50
    ShuttingDown = 51
    eixTerminated = 52
    [Error] = 60
    eError = 60
    eAbort = 61
    eFailed = 62
    Sync_Failed = 62
    SyncSts_JobFailed = 62
    SyncStsErrorAbortInit = 63
    missingDataError = 64
    ' SyncCommon's (022) names: the states below WaitForCompletion are the running ones.
    Active = eActive
    JOB_IN_PROGRESS = eActive
    WAITING_PREVIEW_STARTUP = Initializing
    WaitingForCompletion = WaitForCompletion
    WaitCanceling = Canceling
    ON_JOB_CANCEL = Canceling
    JobHasFailed = eFailed
    SYSTEM_ERROR = [Error]
    SyncFatalError = 65
    UserLicenseFileAlert = 66
  End Enum
  Public Enum ScanReasons As Integer
    srNone = 0
    ActionQueued = 1
    ActiveWatchCycle = 2
    AdminChangeJournal = 3
    AnyScanExpired = 4
    ArchiveThin = 5
    ArchiveVersionsChanged = 6
    BackupFailed = 7
    BackupThin = 8
    BackupThinning = 9
    ChangedDuringProcessing = 10
    ChangeOnCloudAccess = 11
    CheckpointTimerExpired = 12
    DateFilterRetry = 13
    DeltaScan_SearchPatternRecursive = 14
    DeltaScanFolder_DescendantScan = 15
    DeltaScanRecursive_FolderRename = 16
    eFileInUse = 17
    eFileSize = 18
    eNewFolder = 19
    eQueueRetry = 20
    eRecreateFolder = 21
    ErrorRetry = 22
    EventFilterLost = 23
    FileAddedForComplete = 24
    FileChangedDuringProcessing = 25
    FileLocked = 26
    FileSizeRetryTimerExpired = 27
    FOLDER_DELETED = 28
    FolderEvent = 29
    FolderMissing = 30
    FolderModified = 31
    FolderSkippedDueToError = 32
    FullScanExpired = 33
    IncompletePath = 34
    Initialize = 35
    JournalEventMissing = 36
    JournalFirstStarted = 37
    JournalFirstStartedForContentsCheck = 38
    JournalLastCheckPointOlderThanCurrentOldestJournalRecord = 39
    JournallingFirstCheckPoint = 40
    JournalLost = 41
    JournalReadSlowerThanFullScan = 42
    JournalRestartedAndSJournalIDWasTheSinceUsingCheckpoint = 43
    JournalRestartedCheckpointLocationNoLongerValid = 44
    JournalUnwanted = 45
    JournalWrapped = 46
    LastEventTimerExpired = 47
    LockConflict = 48
    LogChanges = 49
    MakeFullSyncCopy = 50
    ManualFolderFiltering = 51
    MonitorExpired = 52
    NeedQueue = 53
    NewJob = 54
    NewSourceRoot = 55
    OpenFileRetryTimerExpired = 56
    OverDue = 57
    Planner_Control = 58
    RequestedScan = 59
    RestartJournal = 60
    ResumeTruncateDelete = 61
    RetryPath = 62
    RetryTimerExpired = 63
    RootPathRecovered = 64
    ScanForCopies = 65
    ScheduledScan = 66
    SecurityChanged = 67
    SIR_UnsyncedLock = 68
    SourceChecksumTimer = 69
    SourceTimerExpired = 70
    SqlBackupCopy_2 = 71
    srCreatePairFromFolderFile = 72
    srFirstUse = 73
    srMustScanFolder = 74
    srMustScanFolderOnly = 75
    srMustScanFolderSub = 76
    srMustScanRelation = 77
    srMustScanRoot = 78
    srReconnectedSubScan = 79
    srRecursiveScanError = 80
    srUserScanRequested = 81
    Startup = 82
    UserRequest = 83
    VersionsDeleted = 84
  End Enum
  Public Enum SyncActions As Integer
    eNone = 0
    [None] = 0
    SyncAction_None = 0
    Action_Skipped_Error = 1
    actnArchiveDelete = 2
    actnArchivedUnchged = 3
    actnCopy = 4
    actnCopyNew = 5
    actnCreateDestDir = 6
    actnDelete = 7
    actnMove = 8
    actnReplace = 9
    actnSkipArchive = 10
    actnSkipped = 11
    Conflict = 12
    COPY_TO_DEST = 13
    ' A folder's version in an archive root (ProcessRule's CreateDirVer) is the copy that creates the
    ' folder there: QueueActions' copy case gives a folder on an archive root eArchiveVersion.
    CreateDirVer = DoToCopy
    DATE_SIZE_TO_DEST = 15
    DATE_TO_DEST = 16
    DELETE_FROM_DEST = 17
    DELETE_FROM_SOURCE = 18
    Deleted = 19
    DeleteVer = 20
    DoFromCopy = 21
    DoFromDelete = 22
    DoToCopy = 23
    DoToCreate = 24
    DoToDelete = 25
    DoToMoveDirs = 26
    DoToOverwrite = 27
    DoToStamp = 28
    DoToStampAttr = 29
    ' The actions ProcessRuleDoIf gives when the source and a destination both exist are those of
    ' ProcessRule's own branches, which its final pass and QueueActions read: a new destination to
    ' copy to, an existing one to overwrite, one to stamp (attributes, case, dates), one to delete,
    ' the source to copy from, the source of a move.
    eAlter = DoToStamp
    ' The requests that QueueActions turns into file tasks are the actions that ProcessRule gives
    ' the roots: a destination to copy to or overwrite, one to delete from, the source to copy from.
    eApplyChangeFileRequest = DoToOverwrite
    eArchiveRequest = 32
    eCannotChangeArchiveFileName = 33
    eCopy = DoToCopy
    eCopyDestinationCreateRequest = DoToCopy
    eCopyToArchiveRequest = 36
    eDelete = DoToDelete
    eDeleteDestinationRequest = 38
    eDeleteFolder = DoToDelete
    eDeleteRequest = DoToDelete
    eDiveToArchiveRequest = 41
    eDoesNotExist = 42
    eDoNothing = DoFromCopy
    eFolderNotFound = 44
    eMarkedAsNew = 45
    eMoveToTrash = DoFromDelete
    eMsgNoActionAffected = 47
    eMultiChange = 48
    eRenameRequest = 49
    eReplace = DoToOverwrite
    eReplicaArchiveRequest = 51
    eRuleActionCancelled = 52
    eRuleActionCopyRequest = DoFromCopy
    eRuleActionIncludeExcludeError = 54
    ' A root the rules leave alone: no action (ProcessRule leaves an unchanged file's roots at None).
    eRuleActionNone = [None]
    eRuleError = 56
    eUnknown = 57
    FileActionDelExcluded = 58
    FileActionDestDirDelete = 59
    FileActionDirError = 60
    FileActionDoNothing = 61
    FileActionSkip = 62
    InvalidatePath = 63
    Mismatch = 64
    MOVE_TO_DEST = 65
    MOVE_TO_SOURCE = 66
    ' No action for the root: NodeItem marks a root it found nothing to do on NO_ACTION, the lock
    ' checks read NoAction, QueueActions takes eRuleActionNone.
    NO_ACTION = eRuleActionNone
    NoAction = eRuleActionNone
    NoDirAction = 69
    OverwriteNewestHist = 70
    Prop = 71
    [Protect] = 72
    RemoveDirVer = 73
    Renamed = 74
    [Skip] = 75
    SyncAction_Alt = 76
    UNDEFINED = 77
    ' A root's action before any rule gives it one (FileHist's default): no action, as QueueActions
    ' takes it for an entry that no rule covers (a parent folder).
    Unknown = [None]
  End Enum
  Public Enum RuleMethods As Integer
    eNone = 0
    [None] = 0
    ' Ours, clear of the rule definitions' numbers (1 is the mirror rule's).
    ARCHIVE_B2M = 64
    ARCHIVE_REVERSE_D2B = 2
    ARCHIVE_THICK = 3
    ArchiveSynchBase = 4
    ArchiveSynchColl = 5
    ArchiveSynchDesc = 6
    Backup = 7
    BackupCatchup = 8
    BackupToArchive = 9
    [Compare] = 10
    CompareSize = 11
    [Copy] = 12
    CopyExactFile = 13
    DefaultMethod = 14
    [Delete] = 15
    DirArchive = 16
    DirCopy = 17
    DirDeleteFiles = 18
    DirDelSrcFiles = 19
    DirMigrateToNTFS = 20
    ' A rule's Method indexes the rule definitions (RuleDefinitions, RuleItem.MultiWayRule): the
    ' mirror rule's names take its number, MFTEnums.Rule_DefTypes.Mirror.
    DirMirror = MFTEnums.Rule_DefTypes.Mirror
    DirRestoreDeletedFiles = 22
    DirRestoreModFiles = 23
    DirRestoreMovedFiles = 24
    eBackupChanged = 25
    eCleanArchive = 26
    eCloneBackup = 27
    eCreateElegibleReports = 28
    eDeleteOlder = 29
    eEnumerateAllFiles = 30
    eMigrateToSureBackup = 31
    eMigrateToSureSync = 32
    eMirror = MFTEnums.Rule_DefTypes.Mirror
    eNotify = 34
    eSynchronize = 35
    FileListMethod = 36
    FileSize = 37
    ForceSynchMst = 38
    GuiAssignRelativeFolders = 39
    [Ignore] = 40
    Migrate = 41
    MigratePro = 42
    [Mirror] = MFTEnums.Rule_DefTypes.Mirror
    NoSync = 44
    ReplaceData = 45
    ReportOnly = 46
    [Restore] = 47
    RestoreFromArchive = 48
    RM_ArchiveClean = 49
    rmMigrateShadowToShadow = 50
    rmMigrateToCIFS = 51
    rmOneWayMirror = MFTEnums.Rule_DefTypes.Mirror
    scCompare = 53
    scRestoreFileAsOfDate = 54
    scRestoreFileAsOfDateHighest = 55
    scSpecEventDate = 56
    SQLCommand = 57
    [Sync] = 58
    SynchMirror = 59
    SyncMirrorAll = 60
    SyncMirrorSrc = 61
    [Update] = 62
    VerifyCopy = 63
  End Enum
  Public Enum SyncRunModes As Integer
    [None] = 0
    ' /XP: the preview pass (Mainline's Preview), which writes its Previews rows (QueueActions'
    ' eArchivePreview) and then waits for eStartSync before it runs (cProgress.WaitingForPreview).
    AutoPreview = [Preview]
    CommandLineEdit = 2
    CommandLineImmediate = 3
    CreateFrom = 4
    DiffReportOnly = 5
    eArchivePreview = [Preview]
    eFileComparison = 7
    eReportOnly = 8
    eRunSchedule = 9
    eSchedSync = 10
    eSynchronize = 11
    eTest = 12
    [Event] = 13
    EXEC_BACKUP_THIN = 14
    FinalScan = 15
    FromMetaDataScan = 16
    FromPreview = 17
    InitialScan = 18
    [Preview] = 19
    PreviewFilter = 20
    PreviewMode = 21
    PreviewOnly = 22
    PreviewRun = 23
    PreviewThenRun = 24
    [Restore] = 25
    RestoreFile = 26
    RmFileMonitor = 27
    RmPreview = 28
    RmSynchronize = 29
    ' Mainline's wait for the preview's go-ahead, in which eStartSync ends the wait (ServiceSet_StatusCommand
    ' tests PreviewThenRun).
    [Run] = PreviewThenRun
    RunAsync = 31
    RunOnce = 32
    Scheduled = 33
    SettingsOnlyBackup = 34
    Simulated = 35
    SourceOnlyBackup = 36
    ' The run from a preview (SyncUsingPreview), which ProcessRelationOrMonitor takes as RmPreview:
    ' it queues the work the Previews rows list (QueueWorkFromPreview).
    Sync_Preview = RmPreview
    Synchronize = 38
    SyncRosetta = 39
    SyncRunAuto = 40
    sySyncRestore = 41
    TestAndTrace = 42
    TestFiltersOnly = 43
    [Trace] = 44
    TrialRun = 45
    VerifyMode = 46
    ViewDiff = 47
  End Enum
  Public Enum MirroringTypes As Integer
    Both = 1
    BothDeleting = 2
    ' A rule path's Action: RuleSet takes the rule's source root from Action 4 (or 17).
    Source = 4
  End Enum
  <Flags> Public Enum RootPathFlags As Long
    ptArchive = MFTEnums.RootPath_Flags.Archive
    ptCreateRoot = MFTEnums.RootPath_Flags.CreateRoot
    ptDateCreated = MFTEnums.RootPath_Flags.DateCreated
    ptIgnoreCase = MFTEnums.RootPath_Flags.IgnoreCase
    ptNoDates = MFTEnums.RootPath_Flags.NoDates
    ptPermissions = MFTEnums.RootPath_Flags.Permissions
    ptSuprsVolCheck = MFTEnums.RootPath_Flags.SuprsVolCheck
    ' RootPaths.Flags is a 32-bit column: the names that MFTEnums.RootPath_Flags holds
    ' take its bits; the rest are ours (those past bit 31 never match a row's flags).
    DeleteRequested = MFTEnums.RootPath_Flags.RootIsBeingDeleted
    FileScanFinished = &H1000000L
    Flags_PrimarySource = &H2000000L
    IsDeleted = &H4000000L
    IsLogFile = &H8000000L
    ModifiedDateZeroed = &H10000000L
    PathFirstUse = MFTEnums.RootPath_Flags.FirstUse
    ptAbsoluteFtpPath = MFTEnums.RootPath_Flags.FtpPathAbsolute
    ptArchClean = MFTEnums.RootPath_Flags.ArchiveClean
    ptMixedAuthentication = &H100000000L
    ptPathFirstUse = MFTEnums.RootPath_Flags.FirstUse
    ptSQLProtect = &H400000000L
    ptWindowsAuthentication = &H800000000L
    RootPathFlagIsMultiInstance = &H1000000000L
    ServerIsSnapshotCapable = &H2000000000L
    SqlNoRecovery = &H4000000000L
    SqlOverWriteDb = &H8000000000L
    SqlRemotePath = &H10000000000L
    SqlToDateTime = &H20000000000L
    SqlToLsn = &H40000000000L
    SqlToMostRecent = &H80000000000L
  End Enum
  <Flags> Public Enum SchedulesFlags As Long
    Flags_None = 0
    Flags_TraceJob = MFTEnums.Schedule_Flags.TraceJob
    Flags_WriteFileStatistics = MFTEnums.Schedule_Flags.WriteFileStatistics
    ' Schedules.Flags is a 32-bit column: the names that MFTEnums.Schedule_Flags holds
    ' take its bits (and Flags_EnterpriseEdition the bit MakeJobBusy tests as 16777216); the SQL
    ' backup bits and the custom SQL backup take bits that MFTEnums.Schedule_Flags leaves free; the rest
    ' are ours past bit 31 (only ever cleared or never set by the worker).
    Flags_AtlantaProEdition = &H100000000L
    Flags_CancelAtIntervalEnd = MFTEnums.Schedule_Flags.CancelCopiesAtIntervalEnd
    Flags_CustomSQLBackup = &H40000000L
    Flags_EnterpriseEdition = 16777216L
    Flags_Locking = MFTEnums.Schedule_Flags.LockFiles
    Flags_LoggingDaemons = &H20000000L
    Flags_LoggingDetail = MFTEnums.Schedule_Flags.TraceDetails
    Flags_LoggingMemory = MFTEnums.Schedule_Flags.TraceMemory
    Flags_LoggingQManager = &H200000000L
    Flags_RemoteExecuteEndScript = MFTEnums.Schedule_Flags.RemoteEndScript
    Flags_RemoteExecuteStartScript = MFTEnums.Schedule_Flags.RemoteStartScript
    Flags_RunOnceAtInit = MFTEnums.Schedule_Flags.WasHeld
    Flags_RunOnceAtInitDone = &H400000000L
    Flags_SchedLogic = MFTEnums.Schedule_Flags.DailyTerm
    Flags_SQLDiffBkupType = &H400000L
    Flags_SQLFullDiffRecord = &H2000000L
    Flags_SQLLogRecord = &H4000000L
    Flags_SQLTransactionLogBkupType = &H800000L
    Flags_SureSyncIsBusy = &H800000000L
    Flags_SureSyncIsRestore = &H1000000000L
    Flags_TraceIOJob = MFTEnums.Schedule_Flags.TraceIO
    Flags_TraceLockDriver = MFTEnums.Schedule_Flags.TraceDriver
    Flags_TraceRTJ = MFTEnums.Schedule_Flags.TraceJrnl
    Flags_TraceRTLwContent = MFTEnums.Schedule_Flags.TraceTransHeaders
    PendingFullScan = &H1000000000000L
  End Enum
  <Flags> Public Enum RulesFlags As Long
    RulesFlagCopyAuditing = MFTEnums.Rule_Flags.Auditing
    RulesFlagCopyPermissions = MFTEnums.Rule_Flags.Permissions
    RulesFlagCopyOwner = &H2L
    RulesFlagCopyToSubfolder = &H20000L
    RulesFlagDestinationFilter = &H100000L
  End Enum
  <Flags> Public Enum RulesFlags2 As Long
    RulesFlagMigratePrefixGroup = &H1L
    RulesFlagMigratePrefixShare = &H2L
    RulesFlagMigratePrefixUser = &H4L
    RulesFlagMigrateSuffixGroup = &H8L
    RulesFlagMigrateSuffixShare = &H10L
    RulesFlagMigrateSuffixUser = &H20L
  End Enum
  ' Rule, job and relation flag sets that the worker names under RuleItem, RuleDefinition and
  ' JobItem (which take SureSyncEnums' sets), on bits above the 32-bit flag words.
  <Flags> Public Enum RuleFlags2 As Long
    eIgnoreClnAttrOn = &H100000000L
    eIncRemArchive = &H200000000L
    eOverrideReadOnly = &H400000000L
    ' The share and account migration's bits (MigratePro, SyncFiles' root migration): values ours,
    ' free bits of the rule's 32-bit Flags2 column beside RulesFlags2's, so a rule row can ask for them.
    RuleCopyShare = &H40L
    RuleCopyShareReset = &H80L
    CheckNewUserMustChangePwd = &H100L
    DoApplyDescription = &H200L
    DoApplyPermissions = &H400L
    DoApplyShareName = &H800L
  End Enum
  ''' <summary>The migration's bits of a rule's Flags2 (the worker names them ArchJobEntity.ArchJobFlags2).
  ''' Values ours, free bits of the 32-bit Flags2 column (see RuleFlags2).</summary>
  <Flags> Public Enum ArchJobFlags2 As Long
    DeleteSource = &H1000L
    MigrateAttributes = &H2000L
    MigrateInprodManagementSecurity = &H4000L
    MigrateShares = &H8000L
    NoMigrateSecurity = &H10000L
  End Enum
  <Flags> Public Enum RuleFlagsEnum As Long
    RuleCopyDeletedFiles = &H100000000L
    RuleCopyErrPrompt = &H200000000L
  End Enum
  <Flags> Public Enum RuleFlags2Enum As Long
    RuleCopyShareDeletable = &H100000000L
    RuleFileOpenOnSourceDestOnly = &H200000000L
  End Enum
  <Flags> Public Enum Flags2Enum As Long
    DeleteArchTempFolder = &H100000000L
    LeaveArchTempDestFolder = &H200000000L
    LeaveArchTempSrcFolder = &H400000000L
    NoBackupPriv = &H800000000L
  End Enum
  <Flags> Public Enum SyncFlagHists As Long
    eCreatedAfterLastChecked = &H100000000L
    eDoSrcDirDelete = &H200000000L
    eNoOvrWrite = &H400000000L
    eQuickCopyDirAttr = &H800000000L
    eQuickCopyFileAttr = &H1000000000L
    eSkipMult = &H2000000000L
    eThoroughCopyDirAttr = &H4000000000L
    eThoroughCopyFileAttr = &H8000000000L
  End Enum
  <Flags> Public Enum RelationItemFlags As Long
    RelationItemFlagCopyToSubfolder = &H100000000L
    RelationItemFlagCreateDirOnDest = &H200000000L
    RelationItemFlagScanMostRecent = &H400000000L
  End Enum
  <Flags> Public Enum JobFlags As Long
    MirrorFlag = &H100000000L
    OneDirOnly = &H200000000L
  End Enum
  <Flags> Public Enum JobStatusFlags As Long
    DeltaForStrm = &H100000000L
    NoFlagsSet = 0
    OptionKeepStreams = &H400000000L
  End Enum
  <Flags> Public Enum RuleFlags As Long
    AllowPartialCopy = &H2L
    APIWaitForever = &H20000L
    ArchiveSecurity = &H100000L
    CopyPermissions = &H100000000L
    eCreateFolders = &H200000000L
    eIgnoreAttrOn = &H400000000L
    eUseLargeFile = &H800000000L
    eUseSmallFile = &H1000000000L
    FoldersOnlySecurity = &H2000000000L
    ForceDelta = &H4000000000L
    IgnoreSecurityRestore = &H8000000000L
    MirrorRuleFlag = &H10000000000L
    NoDelta = &H20000000000L
    NoEditLock = &H40000000000L
    PreserveNewerDest = &H80000000000L
    RestoreFromDiff = &H100000000000L
    RestoreFromPrior = &H200000000000L
    RestoreFromRoot = &H400000000000L
    RuleChange = &H800000000000L
    RuleChgAllPaths = &H1000000000000L
    RuleNoResume = &H2000000000000L
    Security = &H4000000000000L
    SharedDenyRead = &H8000000000000L
    SyncNoRules = &H10000000000000L
  End Enum
  <Flags> Public Enum QueuedScan_Flags As Long
    [None] = 0
    qsf_None = 0
    FromGenRenamedFolder = &H2L
    qsf_ClosedTaskPending = &H20L
    qsf_FullSub = &H40L
    TreatAsWildcard = &H80L
  End Enum
  <Flags> Public Enum ProductFlags As Long
    ArchiveServers = &H40L
    ArchiveWorkstations = &H1000L
    CloudBackupMachines = &H2000L
    JobOnWorkstation = &H4000L
    Servers = &H8000L
    Workstations = &H10000L
  End Enum
  <Flags> Public Enum ServersFlags As Long
    FTPServer = &H40000L
  End Enum
  <Flags> Public Enum RelationFlags As Long
    BackupPathSpecified = &H1L
    CheckContents = &H2L
    FirstTimeUsed = &H4L
    IsDeleted = &H8L
    KeepHistory = &H10L
    Reserved_0x00001000 = &H20L
    RootPathRecreated = &H40L
    ScanSubFolders = &H80L
    SQLProtectionJob = &H100L
    UsesChangeJournal = &H200L
  End Enum
  <Flags> Public Enum FolderRuleFlags As Long
    AllDirLocal = &H1L
  End Enum
End Class
End Namespace

' From the worker's callers: more of the sets it names under
' MELRADEXEnums (SPIEnums), MFTEnums and WinAPIs.
Namespace Global.PelneVex
Partial Public Class MELRADEXEnums
  ''' <summary>The kind of change a queued request stands for (FileTaskRequest.ChangeEvent). The
  ''' queue manager (028) keeps a queued request's ChangeEvent 4, the low grade event of the change
  ''' logs: a write.</summary>
  Public Enum MonitorChangeEvents As Integer
    mceNone = 0
    CreateEvent = 1
    DeleteEvent = 2
    RenameOldEvent = 3
    WriteEvent = 4
    RenameNewEvent = 5
    eDirCreate = 6
    eDirModified = 7
    mceDeletedFolder = 8
    mceJustScan = 9
    ContainedInFolderCreated = 10
    eChangeJrnl = 11
    eMonitorCreated = 12
    eRetryChange = 13
    FolderScanChanged = 14
    moneventtruncatedelete = 15
    TimeDelayedScanRelationship = 16
    ' the same events under other names
    Deleted = DeleteEvent
    FileDelete = DeleteEvent
    moneventdelete = DeleteEvent
    RSA_CHANGE_DELETED = DeleteEvent
    Modified = WriteEvent
    RSA_CHANGE_MODIFIED = WriteEvent
    Renamed = RenameNewEvent
    Moved = RenameNewEvent
    FileNameMod = RenameNewEvent
    moneventrename = RenameNewEvent
    RSA_CHANGE_MOVED_TO = RenameNewEvent
    eRenameNewJrnl = RenameNewEvent
    RSA_CHANGE_MOVED_FROM = RenameOldEvent
    DirWrite = eDirModified
    ModifyFolder_ChangeEvent = eDirModified
    DeleteFolder_ChangeEvent = mceDeletedFolder
    moneventfolderdelete = mceDeletedFolder
  End Enum

  ''' <summary>Groups of a journal record's reasons (FileTaskRequest.MonReason holds the USN reason
  ''' bits), with the Windows SDK's values.</summary>
  <Flags> Public Enum MonitorReasons As Integer
    ChangedLastWrite = &H1 Or &H2 Or &H4   ' USN_REASON_DATA_OVERWRITE, _EXTEND, _TRUNCATION
    Added = &H100                          ' USN_REASON_FILE_CREATE
    Deleted = &H200                        ' USN_REASON_FILE_DELETE
    ChangedFileName = &H1000 Or &H2000     ' USN_REASON_RENAME_OLD_NAME, _NEW_NAME
  End Enum

  ''' <summary>The worker's categories of its sync events, on the common categories.</summary>
  Public Enum SyncEventCategory As Integer
    SPISyncEventCat_Delete_file = DorleTra.MELRADEXCommon.EventCategory.DeleteCategory
    SPISyncEventCat_SourceData_Delete = DorleTra.MELRADEXCommon.EventCategory.DeleteCategory
    SPISyncEventCat_SourceData_file = DorleTra.MELRADEXCommon.EventCategory.File
    SPISyncEventCat_SourceData_Folder = DorleTra.MELRADEXCommon.EventCategory.Directory
  End Enum

  ''' <summary>The SQL backup kinds of a job's schedule flags (SureSyncEnums.SchedulesFlags).</summary>
  <Flags> Public Enum ScheduleFlags As Long
    SqlDiffBkup = SchedulesFlags.Flags_SQLDiffBkupType
    SqlLogBkup = SchedulesFlags.Flags_SQLTransactionLogBkupType
    ''' <summary>The schedule's journal monitor runs without the lock controller (value ours).</summary>
    LockDisabled = &H2000000000000L
  End Enum

  ''' <summary>Bits of an action path's FileHistFlags beside ActionPath.FileHistoryFlags' (on bits that set leaves free).</summary>
  <Flags> Public Enum FileHistFlags As Long
    stsFileHist_FolderSecProb = &H100000L
    stsFileHist_FolderModifyTimeSet = &H400000L
    ''' <summary>The history's name is a tape's file name, not the file's (value ours).</summary>
    TapeIsFileName = &H4000000L
  End Enum

  Public Enum FileAttributesAPI As Integer
    scIsDirectory = &H10   ' FILE_ATTRIBUTE_DIRECTORY
  End Enum

  Public Enum SPIPathNetTypes As Integer
    NetUnknown = 0
  End Enum

  Public Enum OSTypes As Integer
    Windows = 1
  End Enum

  <Flags> Public Enum SPILog_DetailLevel As Long
    TraceSecurity = LogDetailLevels.SecurityDescriptors
  End Enum

  ''' <summary>Kinds of SQL backup file (as ActionPath.SQLBackupFileTypes numbers them).</summary>
  Public Enum SQLServerTypes As Integer
    LogBackup = 2
  End Enum
End Class

Partial Public Class MFTEnums
  ''' <summary>MFT names of event categories, on the common categories.</summary>
  Public Enum EventCategories As Integer
    ArchiveOp = DorleTra.MELRADEXCommon.EventCategory.Archive
    SQLBackupFiles = DorleTra.MELRADEXCommon.EventCategory.SQLProtect
  End Enum
End Class

Partial Public Class WinAPIs
  ''' <summary>The worker's name of APIErrors.</summary>
  Public Enum ErrorCodes As Integer
    ERROR_SUCCESS = APIErrors.ERROR_SUCCESS
    ERROR_NO_MORE_FILES = APIErrors.ERROR_NO_MORE_FILES
    ERROR_SHARING_VIOLATION = APIErrors.ERROR_SHARING_VIOLATION
    ERROR_NETNAME_DELETED = APIErrors.ERROR_NETNAME_DELETED
    ERROR_BAD_NET_NAME = APIErrors.BadNetName
  End Enum
End Class
End Namespace

' The Win32 network-management, account and process calls that
' the worker's share and group migration (MigratePro) and its start make, as Windows declares them.
Namespace Global.PelneVex
Partial Public Class WinAPIs
  <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)> Public Structure LOCALGROUP_USERS_INFO_0
    <MarshalAs(UnmanagedType.LPWStr)> Public lgrui0_name As String
  End Structure

  <StructLayout(LayoutKind.Sequential)> Public Structure LOCALGROUP_MEMBERS_INFO_0
    Public lgrmi0_sid As IntPtr
  End Structure

  <StructLayout(LayoutKind.Sequential)> Public Structure SHARE_INFO_1501
    Public shi1501_reserved As Integer
    Public shi1501_security_descriptor As IntPtr
    ''' <summary>An empty share information: no security descriptor yet.</summary>
    Public Sub Init()
      shi1501_reserved = 0
      shi1501_security_descriptor = IntPtr.Zero
    End Sub
  End Structure

  ''' <summary>USN reason bits the worker tests (Windows SDK values).</summary>
  <Flags()> Public Enum EnumMonitorReasons As Integer
    USN_REASON_FILE_CREATE = &H100
    USN_REASON_SECURITY_CHANGE = &H800
  End Enum

  ''' <summary>A file's attributes by name, for the worker's traces.</summary>
  Public Shared Function SPI_FormatFileAttr(ByVal Attr As Integer) As String
    Return CType(Attr, IO.FileAttributes).ToString
  End Function

  <DllImport("kernel32.dll")> Public Shared Function GetCurrentProcessId() As Integer
  End Function
  <DllImport("advapi32.dll", CharSet:=CharSet.Unicode, SetLastError:=True)>
  Public Shared Function LookupAccountName(ByVal lpSystemName As String, ByVal lpAccountName As String, ByVal Sid As IntPtr, ByRef cbSid As Integer,
                                           ByVal ReferencedDomainName As System.Text.StringBuilder, ByRef cchReferencedDomainName As Integer, ByRef peUse As SID_NAME_USE) As Boolean
  End Function
  <DllImport("advapi32.dll")> Public Shared Function IsValidSid(ByVal pSid As IntPtr) As Boolean
  End Function
  <DllImport("netapi32.dll", CharSet:=CharSet.Unicode)>
  Public Shared Function NetUserGetLocalGroups(ByVal servername As String, ByVal username As String, ByVal level As Integer, ByVal flags As Integer, ByRef bufptr As IntPtr,
                                               ByVal prefmaxlen As Integer, ByRef entriesread As Integer, ByRef totalentries As Integer) As Integer
  End Function
  <DllImport("netapi32.dll", CharSet:=CharSet.Unicode)>
  Public Shared Function NetUserGetGroups(ByVal servername As String, ByVal username As String, ByVal level As Integer, ByRef bufptr As IntPtr,
                                          ByVal prefmaxlen As Integer, ByRef entriesread As Integer, ByRef totalentries As Integer) As Integer
  End Function
  <DllImport("netapi32.dll", CharSet:=CharSet.Unicode)>
  Public Shared Function NetUserSetGroups(ByVal servername As String, ByVal username As String, ByVal level As Integer, ByVal buf As IntPtr, ByVal num_entries As Integer) As Integer
  End Function
  <DllImport("netapi32.dll", CharSet:=CharSet.Unicode)>
  Public Shared Function NetUserGetInfo(ByVal servername As String, ByVal username As String, ByVal level As Integer, ByRef bufptr As IntPtr) As Integer
  End Function
  <DllImport("netapi32.dll", CharSet:=CharSet.Unicode)>
  Public Shared Function NetLocalGroupGetInfo(ByVal servername As String, ByVal groupname As String, ByVal level As Integer, ByRef bufptr As IntPtr) As Integer
  End Function
  <DllImport("netapi32.dll", CharSet:=CharSet.Unicode)>
  Public Shared Function NetLocalGroupAddMembers(ByVal servername As String, ByVal groupname As String, ByVal level As Integer, ByVal buf As IntPtr, ByVal totalentries As Integer) As Integer
  End Function
  <DllImport("netapi32.dll", CharSet:=CharSet.Unicode)>
  Public Shared Function NetLocalGroupDelMembers(ByVal servername As String, ByVal groupname As String, ByVal level As Integer, ByRef buf As LOCALGROUP_MEMBERS_INFO_0, ByVal totalentries As Integer) As Integer
  End Function
  <DllImport("netapi32.dll", CharSet:=CharSet.Unicode)>
  Public Shared Function NetLocalGroupGetMembers(ByVal servername As String, ByVal localgroupname As String, ByVal level As Integer, ByRef bufptr As IntPtr,
                                                 ByVal prefmaxlen As Integer, ByRef entriesread As Integer, ByRef totalentries As Integer, ByRef resumehandle As IntPtr) As Integer
  End Function
  <DllImport("netapi32.dll", CharSet:=CharSet.Unicode)>
  Public Shared Function NetLocalGroupSetMembers(ByVal servername As String, ByVal groupname As String, ByVal level As Integer, ByVal buf As IntPtr, ByVal totalentries As Integer) As Integer
  End Function
  <DllImport("netapi32.dll", CharSet:=CharSet.Unicode)>
  Public Shared Function NetShareAdd(ByVal servername As String, ByVal level As Integer, ByRef buf As SHARE_INFO_502, ByRef parm_err As Integer) As Integer
  End Function
  <DllImport("netapi32.dll", CharSet:=CharSet.Unicode)>
  Public Shared Function NetShareDel(ByVal servername As String, ByVal netname As String, ByVal reserved As Integer) As Integer
  End Function
  <DllImport("netapi32.dll", CharSet:=CharSet.Unicode)>
  Public Shared Function NetShareGetInfo(ByVal servername As String, ByVal netname As String, ByVal level As Integer, ByRef bufptr As IntPtr) As Integer
  End Function
  <DllImport("netapi32.dll", CharSet:=CharSet.Unicode)>
  Public Shared Function NetShareSetInfo(ByVal servername As String, ByVal netname As String, ByVal level As Integer, ByVal buf As IntPtr, ByRef parm_err As Integer) As Integer
  End Function
  <DllImport("netapi32.dll", CharSet:=CharSet.Unicode)>
  Public Shared Function NetShareEnum(ByVal servername As String, ByVal level As Integer, ByRef bufptr As IntPtr, ByVal prefmaxlen As Integer,
                                      ByRef entriesread As Integer, ByRef totalentries As Integer, ByRef resume_handle As Integer) As Integer
  End Function
End Class
End Namespace
