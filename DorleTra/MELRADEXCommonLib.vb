Imports System.Security
Imports System.IO
Imports System.Security.Cryptography
Imports System.Globalization
Imports System.Timers
Imports System.Threading
Imports System.Runtime.InteropServices.Marshal
Imports System.Runtime.InteropServices
Imports System.Reflection
Imports System.Security.Permissions
Imports System.Net.Sockets
Imports System.Text.RegularExpressions
Imports System.Security.Principal
Imports PelneVex
Imports System.ServiceModel


Partial Public Class MELRADEXCommon
    Implements IDisposable

#Region "Enumerations"
    ''' <summary>
    ''' Numbers are explicit and 8 is unassigned. An Integer converts to this enum by value, so
    ''' new members need unused numbers rather than renumbering.
    ''' </summary>
    Public Enum ProductCategories
        None = 0
        NotInitialized = None
        MFTServer = 1
        MFTClient = 2
        SureSync = 3
        SyncLockStatus = 4
        MELRADEXComService = 5
        MigratePro = 6
        SQLProtect = 7
        SyncEndpoint = 9
        MFTHub = 10
        MELRADEXSyncWeb = 11
        ' Names that the status hub (020) reads; numbers ours.
        Maestro = 12
        SyncScheduler = 13
        SyncSchedulerJobServiceBusOffline = 14
        ' Names that the licence library (025) uses: two older spellings, then numbers ours.
        Sync = SureSync
        MigPro = MigratePro
        ServeredPlus = 15
        ServeredNetworkPlus = 16
        ServeredLocalPlus = 17
        CloudPlus = 18
        ' The database utility's (031) name for MigratePro.
        Migration = MigratePro
        ' Names that the journal service (018) and the status monitor (021) read.
        AccessMFT = 19
        NDS_Professional = 20
        MirrorService = 21
        SureSyncMFT = MFTServer
        ' The log viewer's (026) names.
        Migrate = MigratePro
        Endpoint = SyncEndpoint
        ' 009's names (the worker)
        CloudBackup = 22
        eSPIFile = 23
        eSureSyncProCombo = SureSync
        Immediate = 24
        License = 25
        pcConsole = 26
        prcat_AtlantaPro = 27
        prcat_MFT = MFTServer
        SureSyncAgent = SureSync
        SureSyncCentral = SureSync
        SureSyncDMB = SureSync
        SyncFiles = SureSync
        Workhorse = 28
        eSureSyncProfessional = SureSync
        ' 016's names (the file-IO service): the hub is the MFT hub; numbers beyond the others.
        Hub = MFTHub
        MELRADEXCopySwarm = 29
        FileRelay = 30
        ' The status window's (030) names; values are ours.
        SPIReport = 31
        scFolderCompare = 32
    End Enum

    ''' <summary>
    ''' Numbers 13, 25, 34, 45 and 48 are unassigned. Existing numbers must keep their meaning,
    ''' since conversion from an Integer goes by value.
    ''' </summary>
    Public Enum ProductIds
        None = 0
        NotInitialized = None
        SureSync = 1
        SyncRT3 = 2
        SureSync3 = 3
        SureSync4 = 4
        Archive = 5
        MELRADEXAgent4 = 6
        SureSyncOnLine = 7
        BootBack = 8
        Archive4 = 9
        AdvOpenFile = 10
        SureSync5 = 11
        MELRADEXAgent5 = 12
        ArchiveOnLine = 14
        Archive5 = 15
        SysWideLock = 16
        MigratePro = 17
        SureSync6 = 18
        MELRADEXAgent6 = 19
        Archive6 = 20
        ICM = 21
        SysWideLock6 = 22
        SyncLockStatus6 = 23
        SureSync7 = 24
        Archive7 = 26
        SysWideLock7 = 27
        SyncLockStatus7 = 28
        MigratePro2 = 29
        MELRADEXComService6 = 30
        MELRADEXComService7 = 31
        MigratePro7 = 32
        SQLProtect7 = 33
        SyncEndpoint7 = 35
        MFTServer = 36
        MFTClient = 37
        SureSync8 = 38
        Archive8 = 39
        SysWideLock8 = 40
        SyncLockStatus8 = 41
        MELRADEXComService8 = 42
        MigratePro8 = 43
        SQLProtect8 = 44
        SyncEndpoint8 = 46
        MFTHub = 47
        MELRADEXSyncWeb = 49
        SureSync9 = 50
        Archive9 = 51
        SysWideLock9 = 52
        SyncLockStatus9 = 53
        MELRADEXComService9 = 54
        SQLProtect9 = 55
        SyncEndpoint9 = 56
        ' Names that the service base (002) and the status hub (020) read; numbers ours.
        FileMover = 60
        FileMoverPlus = 61
        FileMoverStandard = 62
        FileMoverEnterprise = 63
        FileMoverExpress = 64
        ClientService_SureSync = 65
        ClientStandAlone_SureSync = 66
        ClientService_SureSync_v8 = 67
        ClientStandAlone_SureSync_v8 = 68
        ' The endpoint agent's (007) and endpoint window's (024) names: the newest endpoint
        ' product, and no product.
        SyncEndpoint = SyncEndpoint9
        Unknown = None
        ' Names that the licence library (025) uses: older spellings, then the licensed products
        ' and add-ons; numbers ours.
        NoProduct = None
        NoSet = None
        MIGPRO = MigratePro
        SyncPlus = 200
        ArchiveSourcePlus = 201
        ComAgentPlus = 202
        LockingPlus = 203
        MigratePlus = 204
        SyncSQLDriver = 205
        SQLServerProtect = 206
        SQLProtectSuite = 207
        SQLProtectMigrate = 208
        SQLProtectMonitor = 209
        SQLProtectSourceControl = 210
        SQLProtectSync = 211
        SQLProtectSecureCopy = 212
        SureSyncDesktop = 213
        SureSyncEndpointSource = 214
        SureSyncEndpointTarget = 215
        EndPoint = 216
        WorkstationUpdate = 217
        ActivationServers = 218
        ServerSaver = 219
        PerformanceMonitor = 220
        AutoAlert = 221
        SPIShield = 222
        ICMFully = 223
        SUREMIG = 224
        MIGPROSERVER = 225
        MIGPROWORKSTATION = 226
        ADMCEnhacedExtenderQB = 227
        DistributionEnhacedExtenderQB = 228
        FileSysEnhacedExtenderQB = 229
        ProdIntelEnhacedExtenderQB = 230
        ' The database utility's (031) product name; 13 was unassigned.
        BNGSync = 13
        ' The configurations that the status monitor (021) reads in the MFT category.
        SchedulingService = 69
        MFTHubService = 70
        ' The log viewer's (026) name: the current sync product, as the worker's (SyncFiles below).
        Sync = SureSync9
        ' The status window's (030) names: the current sync and migration products (the migration
        ' product has no 9).
        ProdSureSync = SureSync9
        ProdMigratePro = MigratePro8
        ' 009's names (the worker)
        FileEnterprise = 100
        FileShortcut = 101
        piSureSyncLP = 102
        ProductId_AtlantaPro_Ent = 103
        ProductId_SureSync_Ent = 104
        SureArchive = 105
        SureArchive2GO = 106
        SyncDLL = 107
        ' The worker's own product (AppInit's common object): the current SureSync, which
        ' ProductCategoryFromId and the trace prefix know (the first SureSync id is known to neither).
        SyncFiles = SureSync9
        SyncToGo = 108
        ' 016's names (the file-IO service): the products of its clients; numbers ours.
        MELRADEXFileIOAPI = 109
        FTPService = 110
        SecureFTP = 111
        MELRADEXRemoteCloud = 112
    End Enum

    ''' <summary>
    ''' Values combine with Or, for example VerifyDrive Or VerifyFile = 5. DontVerify is zero,
    ''' so HasFlag(DontVerify) is true for every value; test it by equality instead.
    ''' </summary>
    <Flags> _
     Public Enum PathPartFlags
        DontVerify = 0   'default
        VerifyDrive = 1
        VerifyDir = 2
        VerifyFile = 4
        ' 009's default for ParsePath; SplitPath tests only the Verify bits.
        PathFlag_Parent_Name = 8
        ' 009's names (the worker)
        PathFlag_File = VerifyFile
    End Enum

    Public Enum MELRADEXPathTypes
        PathIsDrive = 1
        PathIsShare = 2
        PathIsURL = 3
        PathIsDir = 4
        PathIsFile = 5
    End Enum

    ''' <summary>
    ''' 16 is unassigned. Existing numbers must stay as they are.
    ''' </summary>
    Public Enum MELRADEXProgramIds
        Unknown = 0
        Miscellaneous = 1
        SyncFiles = 2   'same as SureSync & SureMerge
        SyncDeskTop = 3
        SyncScheduler = 4   'same as SureSync Enterprise
        SyncStatus = 5
        SyncPreview = 6   'same as SureTrieve
        SyncCmd = 7   'same as SureSyncC
        MELRADEXAlert = 8   'obsolete
        SyncStatusD = 9
        ComService = 10
        SyncLockStatus = 11
        SyncSchedMgr = 12
        SyncEndpoint = 13
        MELRADEXComConfig = 14
        MELRADEXServiceUpdate = 15
        SyncLog = 17
        MELRADEXRemoteCmd = 18
        SyncEndpointAgent = 19
        MFTStatus = 20
        Website = 21
        Communications = 22
        ClientAgentConfig = 23
        ' Programs that the status hub (020) names as subscribers and publishers; numbers ours.
        AppHost = 100
        AutoIngestWizard = 101
        AutomateStateService = 102
        CPMAdmin = 103
        CPMObserver = 104
        CalendarFinishedTrigger = 105
        ClientGUI = 106
        EventLogViewer = 107
        EyeOnFiles = 108
        FileProcessor_ActiveSyncServer = 109
        ' The worker (009), which runs a job and publishes its whole status: the hub takes a job
        ' agent's JobStatus whole (its completion time with it).
        JobAgent = SyncFiles
        MELRADEXCalendar = 111
        MELRADEXCallback_Bus = 112
        MELRADEXComFinishedTrigger = 113
        ' The job manager is the worker (009), which publishes its job's status under its own
        ' program id: the hub keeps a job's publisher for its subscribers only for this type.
        MELRADEXJobMgr_Bus = SyncFiles
        MELRADEXLaunchAgent = 115
        MELRADEXProgramDetailReview = 116
        MELRADEXScheduler_Bus = 117
        MELRADEXSysObjMgr_Bus = 118
        MELRADEXVerify_Bus = 119
        MediaFilesWizard = 120
        Replicator = 121
        ReplicatorService = 122
        SOAPAnalyzer = 123
        SPIUIAdmin_Bus = 124
        SSEndpoint = 125
        ScheduleWizard = 126
        Scheduler = 127
        ServiceGUI = 128
        ServicePublisherMFT = 129
        StatusMonitor = 130
        SureSyncAdministrator = 131
        SureSyncEndpoint = 132
        SureSyncEndpointClient = 133
        SureSyncLive = 134
        SureSyncStatus = 135
        SureSyncWizard = 136
        SyncDriverStatus = 137
        SyncDriverWizard = 138
        SyncSchedulerEnterprise = 139
        SyncSchedulerHub = 140
        WebApp = 141
        WebConsole = 142
        ' 022's names: the unattended log clean-up program and the agent (the service host).
        AutoLogDBCleanup = 143
        GE_Agent = ComService
        ' 027's name of the mover program
        SyncMover4 = 144
        ' The licence library's (025) names: the agent is the com service; no program of the repo
        ' is the migration program.
        Agent = ComService
        Migrate = 145
        ' The status monitor's (021) names: the worker that runs a job, the scheduler, the
        ' configuration window and the desktop GUI.
        MELRADEX_PROGID_SSA = SyncFiles
        MELRADEX_PROGID_SSS = SyncScheduler
        MELRADEX_PROGID_CFG = MELRADEXComConfig
        MELRADEX_PROGID_SSG = SyncDeskTop
        ' 009's names (the worker)
        SureSyncFiles = SyncFiles
        ' 016's names (the file-IO service): programs that connect to it; numbers ours.
        MELRADEXProgramIdCopySwarm = 146
        MELRADEXProgramIdCloudCopy = 147
        MELRADEXBackup = 148
        MELRADEXBackupService = 149
        ' The status window's (030) names: the worker publishes its job's status as SyncFiles; the
        ' comparison program is not in the repo (value is ours).
        SyncMirror = SyncFiles
        SyncComparison = 150
    End Enum

    Public Enum MELRADEXAppOption
        None = 0
        Turbo = 1
        ' The endpoint agent's (007) /MT switch.
        RunAsBackGroundService = 2
    End Enum

    ''' <summary>
    ''' Codes start at 1001 and 1035 is unassigned.
    ''' </summary>
    Public Enum MELRADEXErrCodes
        UserCancel = 1001
        FileNotFound = 1002
        UnableToCreate = 1003
        NewFile = 1004
        APIError = 1005
        WrongClass = 1006
        WorkspaceOpenFail = 1007
        DBOpenFail = 1008
        NotFound = 1009
        Fail = 1010
        NoTemp = 1011
        OpenFail = 1012
        FileAttrFail = 1013
        NoFileHandle = 1014
        FileAttrChanged = 1015
        RenameFail = 1016
        DeleteFail = 1017
        DateStampFail = 1018
        WrongStatus = 1019
        Unlicensed = 1020
        LicMalfunction = 1021
        MsgInitFailed = 1022
        NoAgent = 1023
        ExObj = 1024
        NullReference = 1025
        AppDomainUnloaded = 1026
        Application = 1027
        Argument = 1028
        ArgumentNull = 1029
        ArgumentOutOfRange = 1030
        Arithmetic = 1031
        ArrayTypeMismatch = 1032
        BadImageFormat = 1033
        CannotUnloadAppDomain = 1034
        DivideByZero = 1036
        DllNotFound = 1037
        DuplicateWaitObject = 1038
        Format = 1039
        IndexOutOfRange = 1040
        InvalidCast = 1041
        InvalidOperation = 1042
        NotFiniteNumber = 1043
        ObjectDisposed = 1044
        Overflow = 1045
        MELRADEXException = 1046
        DataConstraint = 1047
        DataException = 1048
        DBConcurrency = 1049
        DeletedRowInaccessible = 1050
        DuplicateName = 1051
        DataEvaluate = 1052
        InRowChangingEvent = 1053
        InvalidConstraint = 1054
        DataInvalidExpression = 1055
        MissingPrimaryKey = 1056
        NoNullAllowed = 1057
        DataOperationAborted = 1058
        RowNotInTable = 1059
        DataStrongTyping = 1060
        DataSyntaxError = 1061
        TypedDataSetGenerator = 1062
        DataVersionNotFound = 1063
        InvalidUser = 1064
        InvalidPswd = 1065
        NotAuthorized = 1066
    End Enum

    ''' <summary>
    ''' These are the Win32 WNNC_NET_* network provider types. The type sits in the high word,
    ''' so the low 16 bits are zero in every member.
    ''' </summary>
    Public Enum NetworkTypes
        Unknown = 0
        WNNC_NET_MSNET = &H10000     ' Microsoft Networking
        WNNC_NET_LANMAN = &H20000    '  LAN Manager
        WNNC_NET_NETWARE = &H30000   '  NetWare
        WNNC_NET_VINES = &H40000     '  Banyan
        WNNC_NET_10NET = &H50000     '  10Net
        WNNC_NET_LOCUS = &H60000     '  Locus
        WNNC_NET_SUN_PC_NFS = &H70000    ' Sun PC-NFS
        WNNC_NET_LANSTEP = &H80000       ' LanStep
        WNNC_NET_9TILES = &H90000    '  9 tiles
        WNNC_NET_LANTASTIC = &HA0000     ' LanTastic
        WNNC_NET_AS400 = &HB0000     '  AS400
        WNNC_NET_FTP_NFS = &HC0000   '  FTP-NFS
        WNNC_NET_PATHWORKS = &HD0000     ' PathWorks
        WNNC_NET_LIFENET = &HE0000   '  LifeNet
        WNNC_NET_POWERLAN = &HF0000      ' PowerLan
        WNNC_NET_BWNFS = &H100000        '  BWNFS
        WNNC_NET_COGENT = &H110000   '  Cogent
        WNNC_NET_FARALLON = &H120000     ' Farallon
        WNNC_NET_APPLETALK = &H130000    '  AppleTalk
        WNNC_NET_INTERGRAPH = &H140000   ' Intergraph
        WNNC_NET_SYMFONET = &H150000     ' Symfonet
        WNNC_NET_CLEARCASE = &H160000    '  ClearCase
        WNNC_NET_FRONTIER = &H170000     ' Frontier
        WNNC_NET_BMC = &H180000      '  BMC
        WNNC_NET_DCE = &H190000      '  DCE
        WNNC_NET_AVID = &H1A0000         ' AVID
        WNNC_NET_DOCUSPACE = &H1B0000    ' DocuSpace
        WNNC_NET_MANGOSOFT = &H1C0000    ' MangoSoft
        WNNC_NET_SERNET = &H1D0000    ' SerNet
        WNNC_NET_DECORB = &H200000   '   DECorb
        WNNC_NET_PROTSTOR = &H210000 '  ProtoStor
        WNNC_NET_FJ_REDIR = &H220000     ' FJ_REDIR
        WNNC_NET_DISTINCT = &H230000     ' Distinct
        WNNC_NET_TWINS = &H240000        '  Twins
        WNNC_NET_RDR2SAMPLE = &H250000    'Rdr2Sample
        WNNC_NET_CSC = &H260000     '       Microsoft Offline Files via CSC
        WNNC_NET_3IN1 = &H270000    '       3-in-1
        WNNC_NET_EXTENDNET = &H290000   ' ExtendNet
        WNNC_NET_OBJECT_DIRE = &H300000 'Object Dire
        WNNC_NET_MASFAX = &H310000       '   MasFax
        WNNC_NET_HOB_NFS = &H320000      '   Hob NFS
        WNNC_NET_SHIVA = &H330000        '   Shiva
        WNNC_NET_IBMAL = &H340000        '   IBMAL
        ' 019: servers mounted through NFS (Unix, Mac OS X, a Unix shell)
        net_NFSxxx = &H1000000
        net_MacOSX_xx = &H1010000
        net_UnixShell_xx = &H1020000
    End Enum

    ''' <summary>
    ''' Values rise with seriousness, so a threshold such as &gt;= Event_Warning picks Warning,
    ''' JobFail and AppFail. The spacing leaves room between levels.
    ''' </summary>
    Public Enum EventSeverity
        Event_None = 0
        Event_Trace = 6
        Event_Detail = 10
        Event_JobSum = 20
        Event_Exception = 30
        Event_Warning = 50
        Event_JobFail = 70
        Event_AppFail = 90
        ''' <summary>The WPF theme's name for Event_Warning.</summary>
        ErrorWarning = Event_Warning
        ' Names that the services (002, 020) use: None, the plain error, a refusal that is fatal
        ' to the caller only (FatalSubordinate), a notice not to be taken as an error
        ' (NonFatalOverride), and Critical.
        None = Event_None
        [Error] = Event_Exception
        NonFatalOverride = Event_Warning
        FatalSubordinate = Event_JobFail
        Critical = Event_AppFail
        ' 010's spelling
        [Exception] = Event_Exception
        ' 028's spelling
        Information = Event_Detail
        ' 025: an unlicensed agent, whose jobs do not run
        Caution = Event_JobFail
        ' Names that the journal service (018) uses.
        Error_ = Event_Exception
        ' The log viewer's (026) names. Its filters keep rows at or above a level, and file
        ' actions (eAction) are the detail rows; Severity7 and Severity9 are the 70 and 90 levels.
        Debug = Event_Trace
        eNotApply = Event_Trace
        Info = Event_Detail
        eAction = Event_Detail
        General = Event_Detail
        ActionReceived = Event_Detail
        Success = Event_JobSum
        ActionExecuted = Event_Exception
        Warning = Event_Warning
        ExtWarning = Event_Warning
        ExtError = Event_JobFail
        Severity7 = Event_JobFail
        ExtFatal = Event_AppFail
        FatalFailure = Event_AppFail
        Severity9 = Event_AppFail
        ' The status window's (030) names.
        Errmsg = Event_Exception
        Trivial = Event_Trace
        ' 009's names (the worker)
        Alert = Event_Warning
        Attention = Event_Warning
        ConnectionBroken = Event_Exception
        CriticalError = Event_AppFail
        eAudit = Event_Detail
        eCritical = Event_AppFail
        eErrorException = Event_Exception
        Error_Major = Event_JobFail
        ErrorMsg = Event_Exception
        ErrorNoContinue = Event_JobFail
        ErrorSevere = Event_JobFail
        esError = Event_Exception
        esInfo3 = Event_Detail
        esWarn = Event_Warning
        Event_Committed = Event_Detail
        evsInfo = Event_Detail
        EVT_Error = Event_Exception
        EVT_Warning = Event_Warning
        eWarning = Event_Warning
        Failure = Event_JobFail
        Fatal_Error = Event_JobFail
        InfoNoAlert = Event_Warning
        Internal = Event_Exception
        MisConfigured = Event_Warning
        Normal = Event_Detail
        Notification = Event_Detail
        SES_FatalError = Event_JobFail
        SES_None = Event_None
        SES_Security_Error_Action = Event_Exception
        SES_Warning = Event_Warning
        sev_Critical = Event_AppFail
        sev_Error = Event_Exception
        sev_Exception = Event_Exception
        sev_Info = Event_Detail
        sev_None = Event_None
        sev_Warning = Event_Warning
        Severe = Event_JobFail
        SpiEvent_Error = Event_Exception
        SpiEvent_Information = Event_Detail
        SPIInformation = Event_Detail
        Verbose = Event_Trace
        Warning_ = Event_Warning
        Warning_Major = Event_JobFail
        Warnings = Event_Warning
        ' 009's names (the worker)
        SES_Audit_Detail = Event_Detail
        Trace = Event_Trace
        ' ends the job or request (Aborted and above end an attempt), a failure of the program.
        Unknown = Event_None
        NoChange = Event_None
        Disabled = Event_None
        ESInformational = Event_Detail
        InitialInfo = Event_Detail
        Notice = Event_Detail
        eError = Event_Exception
        Errors = Event_Exception
        ErrorsImmediate = Event_Exception
        HandledErr = Event_Exception
        ErrorAssert = Event_Exception
        ErrDataLoss = Event_Exception
        ErrSuspect = Event_Exception
        Error_Action_failed = Event_Exception
        Warning_File_not_found = Event_Warning
        Warning_setting_value_to_default = Event_Warning
        Aborted = Event_JobFail
        ErrorWithTermination = Event_JobFail
        ConfigError = Event_JobFail
        ServiceRejectRequests = Event_JobFail
        Fatal = Event_AppFail
        Emergency = Event_AppFail
        MELRADEXFault = Event_AppFail
        ServiceFault = Event_AppFail
        ' 009's names (the worker)
        SPIEventSeverityInfo = Event_Detail
        ' 016's names (the file-IO service's FileCatalyst hook)
        SevError = Event_Exception
        SevDetails = Event_Detail
        Abort = Event_JobFail
        SystemError = Event_AppFail
        Err_Fatal = Event_AppFail
        ' The status window's (030) bit of the log's DetailLevel for high detail, beside Trivial's
        ' bits for debug detail (MELRADEXLog.DetailLevels); value is ours.
        ServiceComm = 8
    End Enum

    ''' <summary>
    ''' Stored as Short, so every value must stay within 32767. Numbers 74 to 76, 79 to 101,
    ''' 103, 105, 110, 112 and 113 are unassigned; new members should use free numbers rather
    ''' than shift existing ones.
    ''' </summary>
    Public Enum EventCategory As Short
        None = 0
        JobStart = 1
        Rep = 2
        Del = 3
        Stamp = 4
        Add = 5
        ArchAdd = 6
        ArchDel = 7
        ArchAttr = 8
        UserRescan = 9
        FileLocked = 10
        NoStart = 11
        Abort = 12
        RelationSkip = 13
        PathSkip = 14
        NoFRN = 15
        RenameNew = 16
        ActionBusy = 17
        RelDateRetry = 18
        FileSizeRetry = 19
        FlushingJrnl = 20
        Mismatch = 21
        MultChanges = 22
        ProcessFault = 23
        CannotStamp = 24
        CannotDelete = 25
        DirReadError = 26
        NoSecCopy = 27
        RenameNonMonitored = 28
        ReturnToQueue = 29
        BadState = 30
        AccessDenied = 31
        StreamsErr = 32
        DiskFull = 33
        NoJournal = 34
        USNTooOld = 35
        SchedMissed = 36
        License = 37
        FileSize = 38
        CannotCreate = 39
        CannotDate = 40
        Changed = 41
        FileBusy = 42
        NoDate = 43
        Resolved = 44
        NewFolder = 45
        FileCancel = 46
        JobCancel = 47
        Timeout = 48
        RetryPath = 49
        VolumeChanged = 50
        RenameFail = 51
        DailyTerm = 52
        NotFound = 53
        InvalidSyntax = 54
        OpenFile = 55
        RetriesFailed = 56
        HashMismatch = 57
        DeltaHash = 58
        AlreadyExists = 59
        DroppedPath = 60
        AdvOpenFileRetry = 61
        RelStart = 62
        RelEnd = 63
        JobEnd = 64
        ScheduleTerm = 65
        ReSchedule = 66
        JobCounts = 67
        RelCounts = 68
        IntCounts = 69
        StoreAndForward = 70
        WaitingOnTrigger = 71
        CanceledByUser = 72
        Trace = 73
        Path = 74
        Monitor = 77
        StreamSkip = 78
        Compare = 102
        NameTooLong = 104
        DBError = 106
        AgentRestored = 107
        AgentNoResp = 108
        StatusChanged = 109
        EncryNoSup = 111
        AlertFail = 114
        AgentLogon = 115
        CompareUnEq = 116
        NoVolInfo = 117
        RuleRemapped = 118
        NoServerInfo = 119
        DestinationLocked = 120
        ArchiveBase = 121
        AgentNotConn = 122
        PathLogonFail = 123
        LongNameSup = 124
        MonRestored = 125
        MonFail = 126
        NoResponse = 127
        ArchSeq = 128
        NumDelWarning = 129
        ReQueue = 130
        FullFolderScan = 131
        FolderScan = 132
        Exception = 133
        JournalStats = 134
        ClearedBusy = 135
        Info = 136
        DBConcurrency = 137
        UnexpectedValue = 138
        AgentConnecting = 139
        AlreadyCanceled = 140
        BetweenIntervals = 141
        PreserveSecurityFailed = 142
        AuditFolderDelete = 143
        TruncateDelete = 144
        AccountAuthentication = 145
        DeadlineMissed = 146
        MachineAuthentication = 147
        Completion = 148
        CommFailure = 149
        Bug = 150
        ' Categories that the services (002, 020) use.
        Undefined = None
        Service = 151
        ServiceConnect = 152
        ServiceValidation = 153
        ' 028's categories (queue manager)
        ConnectionAttempt = 154
        WaitingForTwinPath = 155
        FileSystem = 156
        FileIsOpen = 157
        AgentsCom = 158
        ' The database utility's (031) category of connection set-up failures.
        Initialization = 159
        ' 010's spellings
        ' 009's names (the worker)
        AgentCommunication = 294
        Archive = 378
        AttemptFailed = 161
        BackupStatistics = 162
        CAT_App_Logic = 163
        CAT_JOBRETRY = 164
        CAT_NOTIFY = 165
        CAT_SYNC_NOT_RUN_WARNING = 166
        CAT_TERMINATION_SCHEDULE_BEGINS_RETRY = 167
        CategorySPIAccessOrCopyError = 168
        CategorySPIArgument = 169
        CategorySPIBackupFailure = 170
        CategorySPIChangeJournalAborted = 171
        CategorySPICommunicationError = 172
        CategorySPIFileCleanup = 173
        CategorySPIFolderError = 174
        CategorySPIFolderMissing = 175
        CategorySPIInternalError = 176
        CategorySPIJobNotActive = 177
        CategorySPIJobNotReady = 178
        CategorySPIJournalEventMissing = 179
        CategorySPILockError = 180
        CategorySPINewJob = 181
        CategorySPIPermissionDenied = 182
        CategorySPIReScanScheduled = 183
        CategorySPIReScanStarted = 184
        CategorySPIRootPathRecovered = 185
        CategorySPIScanNeeded = 186
        CategorySPISecurityError = 187
        CategorySPISyncError = 188
        ChangeDetection = 189
        [Close] = 190
        ComError = 191
        ComServerConnection = 192
        Configuration = 193
        ConfigurationChanged = 194
        CopyError = 195
        CopySecurity = 196
        CreateFolder = 197
        [Database] = 198
        DST = 199
        eAnalyze = 200
        eArchiveAction = 201
        eArchiveNaming = 202
        EC_ChangeJournal = 203
        EC_GroupTermination = 204
        EC_ModificationDate = 205
        EC_None = None
        EC_NoSecurityInfo = 206
        EC_NotConfiguredData = 207
        EC_Obsolete_Temp_File_Deleted = 208
        EC_ScanWarn = 209
        ecCreateFolder = CreateFolder
        ecDeleteShare = 210
        ecGeneral = 211
        ecShare = 212
        eError = 213
        eFileAccess = 214
        eLicensing = 215
        ePathsRecovered = 216
        eProcess = 217
        eRootScanPending = 218
        eRuleOperation = 219
        eRuleValidation = 220
        eThreadAbort = 221
        evc_BackupCancel = 222
        evc_BackupOK = 223
        evc_Folder = 224
        evc_Internal = 225
        evc_IntervalStats = 226
        evc_JobRetry = CAT_JOBRETRY
        evc_JobStart = JobStart
        evc_Queue = 227
        evc_RTMLackingMonitoredFolders = 228
        evc_ScriptFailure = 229
        evc_Statistics = 230
        evcSyncFiles = 231
        EventCategory_CompVersUpdateError = 232
        eVerifyCopy = 233
        eWaitForTimeout = 234
        File_Archive_Comm_Error = 235
        File_Journal = 236
        File_JournalResize = 237
        File_MonitorService = 238
        File_VolumeInfo = 239
        Filematch = 240
        FileRetry = 241
        FolderOnlyScan = 242
        GeneralError = 243
        InterProcessComm = 244
        JobCancelRequest = 245
        JobEvent = 246
        JobInfo = 247
        JobStatus = 248
        Logic = 249
        MaxDeletesAbort = 250
        MinimumPathReached = 251
        Misc = 252
        MissingStream = 253
        MoveFolderInFolder = 254
        NeedToCheckSourceDest = 255
        NoAccessToPath = 256
        NoCategory = 257
        NtfsEfsError = 258
        OpenFileError = 259
        Operation_Warning = 260
        PathFailure = 261
        [Preview] = 262
        ReadFailure = 264
        RecycleBinWarning = 265
        RescanAllFilesMissing = 266
        Retry = 267
        RetryError = 268
        RootFolderPathNotFound = 269
        RootPathNotAccessable = 270
        RuleChangeParms = 271
        ScanStatistics = 272
        SecurityGroup = 273
        Some_Files_Skipped = 274
        SPIPermissionNeeded = 275
        SQLProtect = 276
        SqlRetryDelay = 277
        StreamError = 278
        SyncCancelRequest = 279
        SyncWatchComError = 280
        SyncWatchPathInvalid = 281
        TaskAssignment = 282
        Trace_ = Trace
        TransactStream = 283
        UnselectParentFolder = 284
        UserAlertEvent = 285
        UserInputCorrectableProgramError = 286
        UserRequestErr = 287
        ValidationEvent = 288
        ' 009's names (the worker)
        InitialInfo = 290
        NetworkFile = 291
        OfflineMode = 292
        ReconnectFailed = 293
        ' 010's spellings
        Informational = Info
        SystemFailure = ProcessFault
        ' Categories that the journal service (018) uses.
        General_Health = 160
        Connecting = AgentConnecting
        ' The log viewer's (026) names of the file actions and job lines.
        Replace = Rep
        Delete = Del
        Alter = Stamp
        ArchiveAdd = ArchAdd
        ArchiveDelete = ArchDel
        ArchiveAlter = ArchAttr
        CopyFile = Add
        CopyDir = NewFolder
        AlterFile = Stamp
        AlterAttrExtFile = Stamp
        DelFile = Del
        DelDir = AuditFolderDelete
        ReplaceFile = Rep
        fileCopy = Add
        fileReplace = Rep
        fileDelete = Del
        fileMirrorDelete = TruncateDelete
        fileRename = RenameNew
        fileSync = Stamp
        StartJob = JobStart
        JobSummary = JobCounts
        ' The file-IO service's categories (016/017), from 300 on.
        Unknown = None
        FileNotFound = NotFound
        Cancel = CanceledByUser
        UserAbort = CanceledByUser
        PrevFileExists = AlreadyExists
        ArchiveExtract = 300
        Arguments = 301
        BadConnection = 302
        CantOpenParent = 303
        ComPublicInterface = 304
        ComServer_DestinationFailure = 305
        ComServer_DirectConnectFailure = 306
        CommErrorGen = 307
        ConnectionLost = 308
        Connectivity = 309
        Copy = 310
        Data = 311
        DeadObject = 312
        DeltaCopy = 313
        Diagnostics = 314
        Disabled = 315
        ECStates = 316
        ExecutionStatus = 317
        ExecutionWarning = 318
        FTP = 319
        File = 320
        FileCannotBeOpened = 321
        FileChangeDuringCreate = 322
        FileCopySubsystem = 323
        FileDestRequestTimedOut = 324
        FileIO = 325
        FileIODataDetail = 326
        FileIO_Access = 327
        FileNewerThanFileBeingCopied = 328
        FileProcessingSubsystemError = 329
        Filedata = 330
        General = 331
        IO = 332
        InformationOnly = 333
        InformationOnlyDetail = 334
        InternalError = 335
        Internal_Error = 336
        InvalidOperation = 337
        Login = 338
        NetWorkBasic = 339
        NetWorkData = 340
        Network = 341
        NoEAStreamSupport = 342
        ObjectMissing = 343
        Processing = 344
        Receiving = 345
        Relaunch = 346
        RemoteCmdError = 347
        Security = 348
        SecurityCredentials = 349
        SecurityIdentityCheck = 350
        SendRequestToRemote = 351
        ServiceConnectionFailure = 352
        Service_Port_File = 353
        SharingViolationOnByPassRetry = 354
        TaskException = 355
        TransmitDeltas = 356
        WinAPI = 357
        eConsistency = 358
        eEndpoint = 359
        eTask = 360
        CopyCategory = 361
        CopyingCleaningDestFiles = 362
        CopyingNotAllDestinationFilesClosed = 363
        Create = 364
        DeleteCategory = 365
        DeltaFile = 366
        DestinationInUseDuringCleanup = 367
        Directory = 368
        DirectoryDelete = 369
        ErrMsgCategory = 370
        FileCannotBeAccessed = 371
        FileFolderDelete = 372
        GeneralFailure = 373
        RecoveryArchiveFailed = 374
        TargetFileAccess = 375
        TruncateCategory = 376
        VerifyCopyErrors = 377
        ' The file-IO service's FileCatalyst hook (016): its transfer categories.
        NE_CAT_Transfer = 379
        NE_CAT_Canceled = CanceledByUser
        NE_CAT_Archive = ArchAdd
        NE_CAT_CopyNew = Add
        NE_CAT_CopyUpdate = Rep
        ' More of the file-IO service's categories (016/017); numbers beyond the others.
        Sending = 380
        CustomMessage = 381
        Source_File_IO_Failure = 382
        Destination_File_IO_Failure = 383
        Security_Copy_Failure = 384
        Security_Set_Failure = 385
        Destination_Date_Set_Failure = 386
        FieldEscalation = 387
        MFT_RuntimeError = 388
    End Enum


    '*****************************************************************************
    'This is a list of Win32 API error return codes
    '*****************************************************************************
    Friend Enum APIErrors
        ''' <summary>
        ''' INVALID_HANDLE_VALUE is a handle sentinel compared against returned handles, not an
        ''' error code read from GetLastError.
        ''' </summary>
        INVALID_HANDLE_VALUE = -1           'Handled Exception (gets converted to the managed equivalent)
        ERROR_SUCCESS = &H0
        ''' <summary>
        ''' ERROR_SUCCESS and NO_ERROR share 0, so turning 0 into text may give either name.
        ''' </summary>
        NO_ERROR = &H0
        ERROR_FILE_NOT_FOUND = &H2  '2
        ERROR_PATH_NOT_FOUND = &H3  '3
        ERROR_ACCESS_DENIED = &H5   '5
        ERROR_INVALID_DATA = &HD    '13
        ERROR_INVALID_DRIVE = &HF   '15
        ERROR_HANDLE_EOF = &H26     '38
        ERROR_INVALID_NAME = &H7B                   '123
        ERROR_EXTENDED_ERROR = &H4B8  '1208
    End Enum


#End Region

#Region "Structures"

    Private Class ThreadStatus
        Public Property LogTaskId As String            'assigned when the thread is started, this id goes a long way with properly setting up thread/task logging
        Public Property ProgFlow As List(Of ProgFlowStackEntry)
        Public Property ThreadException As MELRADEXException   'set by the thread if an exception occurs
        Public Property cMELRADEXLog As MELRADEXLog   'set by the thread when it starts
        Public Property SessionId As String
    End Class

    Private Class TaskLogStatus
        Public cMELRADEXLog As MELRADEXLog
        Public LogTaskId_LastAccess As Date
    End Class

    ''' <summary>the sub-routine call sequence</summary>
    Private Class ProgFlowStackEntry
        ''' <summary>
        ''' Kept in milliseconds as a Double; a routine's duration is the difference of two such
        ''' values.
        ''' </summary>
        Public Property RoutineStartTime As Double         'require for duration calculation (in milliseconds)
        Public Property RoutineName As String
        Public Property TraceStack As Boolean
    End Class

    ''' <summary>
    ''' Eight 16-bit fields, 16 bytes, in the Win32 SYSTEMTIME order. Visual Basic structures
    ''' lay fields out sequentially by default, so declaration order is the native order.
    ''' </summary>
    Private Structure SYSTEMTIME
        Dim wYear As Short
        Dim wMonth As Short
        Dim wDayOfWeek As Short
        Dim wDay As Short
        Dim wHour As Short
        Dim wMinute As Short
        Dim wSecond As Short
        Dim wMilliseconds As Short
    End Structure

    Private Structure TIME_ZONE_INFORMATION
        Dim Bias As Integer
        ''' <summary>
        ''' ByValArray embeds 32 UTF-16 units, 64 bytes, inline in the structure. The array must
        ''' exist before marshaling, which Initialize takes care of.
        ''' </summary>
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=32)> Dim StandardName() As Short
        Dim StandardDate As SYSTEMTIME
        Dim StandardBias As Integer
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=32)> Dim DaylightName() As Short
        Dim DaylightDate As SYSTEMTIME
        Dim DaylightBias As Integer

        ''' <summary>
        ''' ReDim x(n - 1) gives n elements. Each array needs at least SizeConst elements; a
        ''' shorter one fails to marshal.
        ''' </summary>
        Public Sub Initialize()
            ReDim StandardName(32 - 1)
            ReDim DaylightName(32 - 1)
        End Sub
    End Structure

    ''' <summary>
    ''' Matches the two UINT values filled by timeGetDevCaps, both in milliseconds.
    ''' </summary>
    Private Structure TIMECAPS
        Dim PeriodMin As Integer
        Dim PeriodMax As Integer
    End Structure

    Private Enum LocaleTypes
        LOCALE_FONTSIGNATURE = &H58  '(Read/Payload)
        LOCALE_ICENTURY = &H24 '(Read/Payload) Returns the century.
        LOCALE_ICOUNTRY = &H5 '(Read/Payload) Returns the country code.
        LOCALE_ICURRDIGITS = &H19  '(Read/Payload) Returns the number of fractional digits for the local monetary format.
        LOCALE_ICURRENCY = &H1B '(Read/Payload) Returns the format of the positive currency symbol (0). You must translate the integer number to a multicharacter string.

        LOCALE_IDATE = &H21 '(Read/Payload) Returns the short date format ordering. This value is overridden by LOCALE_SSHORTDATE.

                            '0 - month-day-year.
                            '1 - day-month-year.
                            '2 - year-month-day.

        LOCALE_IDAYLZERO = &H26    '(Read/Payload) Returns the day format. This value is overridden by LOCALE_SSHORTDATE.
                                                   '0 - no leading zero for single-digit days.
                                                   '1 - leading zero for single-digit days.

        LOCALE_IDEFAULTCODEPAGE = &HB  ' (Read/Payload) Returns the Windows code page used to create a string based on the current user's Windows installation language.
        LOCALE_IDEFAULTCOUNTRY = &HA   '(Read/Payload) Returns the default country code based on the current user's Windows installation language.
        LOCALE_IDEFAULTLANGUAGE = &H9  ' (Read/Payload) Returns the language based on the current user's Windows installation language.
        LOCALE_IDIGITS = &H11 '(Read/Payload) Returns the number of digits after the decimal separator.

        LOCALE_IINTLCURRDIGITS = &H1A  '(Read/Payload) Returns the number of fractional digits for the local monetary format.
        LOCALE_ILANGUAGE = &H1  '(Read/Payload) Returns the language. This value is deprecated; applications should use Language Resource Identifiers instead.
        LOCALE_ILDATE = &H22   '(Read/Payload) Returns the long date format ordering.
        '0 - month-day-year. 
        '1 - day-month-year. 
        '2 - year-month-day. 
        LOCALE_ILZERO = &H12   '(Read/Payload) Returns the leading zero format for decimals. This value is overridden by the user local.cpl value.
        LOCALE_IMEASURE = &HD  '(Read/Payload) Returns the system of measurement used.

        ' 0 - metric system. 
        ' 1 - US system.

        LOCALE_IMONLZERO = &H27  '(Read/Payload) Returns the leading zero format for month values in month-year formats.
        LOCALE_INEGCURR = &H1C  ' (Read/Payload) Returns the negative currency format.
        LOCALE_INEGNUMBER = &H1010 '(Read/Payload) Returns an index into the NegativeNumberFormat values that determines the display of a negative number in national format. The NegativeNumberFormat values are defined in Winnls.h. This value is overridden by LOCALE_SNEGATIVESIGN.
        LOCALE_INEGSEPBYSPACE = &H57  '(Read/Payload) Returns whether a character space separates the currency symbol from a negative monetary value.

        ' True if the character space separates the currency symbol from a negative monetary value. 
        ' False otherwise.



        LOCALE_INEGSIGNPOSN = &H53  '(Read/Payload) Returns an index into the ArrayPositiveNegativeCurr values that determines the position of the currency symbol for a negative monetary value. See THE ARRAYPOSITIVENEGATIVECURR ENUMERATION  in this specification.
        LOCALE_INEGSYMPRECEDES = &H56  '(Read/Payload) Returns whether a currency symbol string precedes the negative monetary value.

        ' True if a currency symbol string precedes the negative monetary value. 
        ' False otherwise.


        LOCALE_IPOSSEPBYSPACE = &H55  '(Read/Payload) Returns whether a character space separates the currency symbol from a positive monetary value.

        '               True if the character space separates the currency symbol from a positive monetary value. 
        '               False otherwise.


        LOCALE_IPOSSIGNPOSN = &H52 '(Read/Payload) Returns an index into the ArrayPositiveNegativeCurr values that determines the position of the currency symbol for a positive monetary value. See THE ARRAYPOSITIVENEGATIVECURR ENUMERATION in this specification.
        LOCALE_IPOSSYMPRECEDES = &H54  '(Read/Payload) Returns whether a currency symbol string precedes the positive monetary value.

        '                   True if a currency symbol string precedes the positive monetary value. 
        '                   False otherwise.


        LOCALE_ITIME = &H23   '(Read/Payload) Returns the time format. This value is overridden by LOCALE_STIMEFORMAT.

        ' 0 - 12 hour format. 
        ' 1 - 24 hour format.

        LOCALE_ITLZERO = &H25    '(Read/Payload) Returns the leading zero format for time values in hour and minute formats.

        ''' <summary>
        ''' In Visual Basic, &amp;H80000000 is an Integer literal equal to -2147483648, so this
        ''' member is negative. It is a flag combined with Or onto another LCTYPE rather than a
        ''' value on its own.
        ''' </summary>
        LOCALE_NOUSEROVERRIDE = &H80000000 'The system default value. Used with LOCALE_SYSTEM_DEFAULT.

        LOCALE_S1159 = &H28  '(Read/Payload) Returns the string used to represent time before noon (a.m.).
        LOCALE_S2359 = &H29  '(Read/Payload) Returns the string used to represent time after noon (p.m.).
        LOCALE_SABBREVCTRYNAME = &H7  '(Read/Payload) Returns the abbreviated country name based on the current user's Windows installation language.
        LOCALE_IFIRSTDAYOFWEEK = &H100C  '(R-_/Payload) Returns the weight the day of the week. Sunday is 0.
        LOCALE_SABBREVDAYNAME1 = &H31   '(Read/Payload) Returns the abbreviated name for the first day of the week. This value is overridden by CalID.

        ' For the Gregorian Calendar, the day of the week begins with Sunday and ends with Saturday.
        LOCALE_SABBREVDAYNAME2 = &H32  '(Read/Payload) Returns the abbreviated name for the second day of the week. This value is overridden by CalID.

        ' For the Gregorian Calendar, the day of the week begins with Sunday and ends with Saturday.
        LOCALE_SABBREVDAYNAME3 = &H33  '(Read/Payload) Returns the abbreviated name for the third day of the week. This value is overridden by CalID.

        ' For the Gregorian Calendar, the day of the week begins with Sunday and ends with Saturday.
        LOCALE_SABBREVDAYNAME4 = &H34   '(Read/Payload) Returns the abbreviated name for the fourth day of the week. This value is overridden by CalID.

        ' For the Gregorian Calendar, the day of the week begins with Sunday and ends with Saturday.
        LOCALE_SABBREVDAYNAME5 = &H35  '(Read/Payload) Returns the abbreviated name for the fifth day of the week. This value is overridden by CalID.

        ' For the Gregorian Calendar, the day of the week begins with Sunday and ends with Saturday.
        LOCALE_SABBREVDAYNAME6 = &H36  '(Read/Payload) Returns the abbreviated name for the sixth day of the week. This value is overridden by CalID.

        ' For the Gregorian Calendar, the day of the week begins with Sunday and ends with Saturday.
        LOCALE_SABBREVDAYNAME7 = &H37  '(Read/Payload) Returns the abbreviated name for the seventh day of the week. This value is overridden by CalID.

        ' For the Gregorian Calendar, the day of the week begins with Sunday and ends with Saturday.
        LOCALE_SABBREVLANGNAME = &H3 '(Read/Payload) Returns the three-letter abbreviated language name based on the current user's Windows installation language.

        LOCALE_SABBREVMONTHNAME1 = &H44  '(Read/Payload) Returns the abbreviated name for the first month of the year. This value is overridden by CalID.

        ' For the Gregorian Calendar, the months start with January and end with December.
        LOCALE_SABBREVMONTHNAME10 = &H4D  '(Read/Payload) Returns the abbreviated name for the tenth month of the year. This value is overridden by CalID.

        ' For the Gregorian Calendar, the months start with January and end with December.
        LOCALE_SABBREVMONTHNAME11 = &H4E    '(Read/Payload) Returns the abbreviated name for the eleventh month of the year. This value is overridden by CalID.

        ' For the Gregorian Calendar, the months start with January and end with December.
        LOCALE_SABBREVMONTHNAME12 = &H4F    '(Read/Payload) Returns the abbreviated name for the twelfth month of the year. This value is overridden by CalID.

        ' For the Gregorian Calendar, the months start with January and end with December.
        LOCALE_SABBREVMONTHNAME13 = &H100F  '(Read/Payload) Returns the abbreviated name for the 13th month of the year, if any.
        LOCALE_SABBREVMONTHNAME2 = &H45  '(Read/Payload) Returns the abbreviated name for the second month of the year. This value is overridden by CalID.

        ' For the Gregorian Calendar, the months start with January and end with December.
        LOCALE_SABBREVMONTHNAME3 = &H46  '(Read/Payload) Returns the abbreviated name for the third month of the year. This value is overridden by CalID.

        ' For the Gregorian Calendar, the months start with January and end with December.
        LOCALE_SABBREVMONTHNAME4 = &H47  '(Read/Payload) Returns the abbreviated name for the fourth month of the year. This value is overridden by CalID.

        ' For the Gregorian Calendar, the months start with January and end with December.
        LOCALE_SABBREVMONTHNAME5 = &H48  '(Read/Payload) Returns the abbreviated name for the fifth month of the year. This value is overridden by CalID.

        ' For the Gregorian Calendar, the months start with January and end with December.
        LOCALE_SABBREVMONTHNAME6 = &H49  '(Read/Payload) Returns the abbreviated name for the sixth month of the year. This value is overridden by CalID.

        ' For the Gregorian Calendar, the months start with January and end with December.
        LOCALE_SABBREVMONTHNAME7 = &H4A   '(Read/Payload) Returns the abbreviated name for the seventh month of the year. This value is overridden by CalID.

        ' For the Gregorian Calendar, the months start with January and end with December.
        LOCALE_SABBREVMONTHNAME8 = &H4B   '(Read/Payload) Returns the abbreviated name for the eighth month of the year. This value is overridden by CalID.

        ' For the Gregorian Calendar, the months start with January and end with December.
        LOCALE_SABBREVMONTHNAME9 = &H4C    '(Read/Payload) Returns the abbreviated name for the ninth month of the year. This value is overridden by CalID.

        ' For the Gregorian Calendar, the months start with January and end with December.
        LOCALE_SCOUNTRY = &H6 '(Read/Payload) Returns the full localized country name.
        LOCALE_SCURRENCY = &H14  '(Read/Payload) Returns the string used as the local monetary symbol.
        LOCALE_SDATE = &H1D    '(Read/Payload) Returns the character(s) used as the date separator. This value is overridden by LOCALE_SSHORTDATE.
        LOCALE_SDAYNAME1 = &H2A    '(Read/Payload) Returns the full name for the first day of the week. This value is overridden by CalID.

        ' For the Gregorian Calendar, the day of the week begins with Sunday and ends with Saturday.
        LOCALE_SDAYNAME2 = &H2B    '(Read/Payload) Returns the full name for the second day of the week. This value is overridden by CalID.

        ' For the Gregorian Calendar, the day of the week begins with Sunday and ends with Saturday.
        LOCALE_SDAYNAME3 = &H2C   '(Read/Payload) Returns the full name for the third day of the week. This value is overridden by CalID.

        ' For the Gregorian Calendar, the day of the week begins with Sunday and ends with Saturday.
        LOCALE_SDAYNAME4 = &H2D    '(Read/Payload) Returns the full name for the fourth day of the week. This value is overridden by CalID.

        ' For the Gregorian Calendar, the day of the week begins with Sunday and ends with Saturday.
        LOCALE_SDAYNAME5 = &H2E   '(Read/Payload) Returns the full name for the fifth day of the week. This value is overridden by CalID.

        ' For the Gregorian Calendar, the day of the week begins with Sunday and ends with Saturday.
        LOCALE_SDAYNAME6 = &H2F   '(Read/Payload) Returns the full name for the sixth day of the week. This value is overridden by CalID.

        ' For the Gregorian Calendar, the day of the week begins with Sunday and ends with Saturday.
        LOCALE_SDAYNAME7 = &H30   '(Read/Payload) Returns the full name for the seventh day of the week. This value is overridden by CalID.

        ' For the Gregorian Calendar, the day of the week begins with Sunday and ends with Saturday.
        LOCALE_SDECIMAL = &HE  '(Read/Payload) Returns the character(s) used as the decimal separator.
        LOCALE_SENGCOUNTRY = &H1002  '(Read/Payload) Returns the full localized country name in English.
        LOCALE_SENGLANGUAGE = &H1001  '(Read/Payload) Returns the native full localized language name in English.
        LOCALE_SGROUPING = &H10 '(Read/Payload) Returns the sizes of the groupings of digits to the left of the decimal in the format "X;Y". X specifies the size of the least significant group of digits just to the left of the decimal point, and Y specifies the size of each group of more significant digits going left away from the decimal point. If Y is 0, the same size group (X digits) is repeated throughout the string. No separator characters are implied or included in the string.
        LOCALE_SINTLSYMBOL = &H15 '(Read/Payload) Returns the three-character string used as the international monetary symbol. The fourth character is the character used as the monetary separator.

        ' For a currency symbol of USD, the symbol returned is "USD."
        LOCALE_SLANGUAGE = &H2   '(Read/Payload) Returns the full localized language name based on the current user's Windows installation language.
        LOCALE_SLIST = &HC  '(Read/Payload) Returns the character(s) used as the list separator.
        LOCALE_SLONGDATE = &H20  '(Read/Payload) Returns the long date format. This value is overridden by LOCALE_IDATE.
        LOCALE_SMONDECIMALSEP = &H16  '(Read/Payload) Returns the character used as the decimal separator.
        LOCALE_SMONGROUPING = &H18  '(Read/Payload) Returns the sizes of the groupings of digits to the left of the decimal in monetary strings. For more information, see LOCALE_SGROUPING.
        LOCALE_SMONTHNAME1 = &H38   '(Read/Payload) Returns the full name for the first month of the year. This value is overridden by CalID.

        ' For the Gregorian Calendar, the months start with January and end with December.
        LOCALE_SMONTHNAME10 = &H41   '(Read/Payload) Returns the full name for the tenth month of the year. This value is overridden by CalID.

        ' For the Gregorian Calendar, the months start with January and end with December.
        LOCALE_SMONTHNAME11 = &H42  '(Read/Payload) Returns the full name for the eleventh month of the year. This value is overridden by CalID.

        ' For the Gregorian Calendar, the months start with January and end with December.
        LOCALE_SMONTHNAME12 = &H43  '(Read/Payload) Returns the full name for the twelfth month of the year. This value is overridden by CalID.

        ' For the Gregorian Calendar, the months start with January and end with December.
        LOCALE_SMONTHNAME2 = &H39    '(Read/Payload) Returns the full name for the second month of the year. This value is overridden by CalID.

        ' For the Gregorian Calendar, the months start with January and end with December.
        LOCALE_SMONTHNAME3 = &H3A  '(Read/Payload) Returns the full name for the third month of the year. This value is overridden by CalID.

        ' For the Gregorian Calendar, the months start with January and end with December.
        LOCALE_SMONTHNAME4 = &H3B  '(Read/Payload) Returns the full name for the fourth month of the year. This value is overridden by CalID.

        ' For the Gregorian Calendar, the months start with January and end with December.
        LOCALE_SMONTHNAME5 = &H3C   '(Read/Payload) Returns the full name for the fifth month of the year. This value is overridden by CalID.

        ' For the Gregorian Calendar, the months start with January and end with December.
        LOCALE_SMONTHNAME6 = &H3D  '(Read/Payload) Returns the full name for the sixth month of the year. This value is overridden by CalID.

        ' For the Gregorian Calendar, the months start with January and end with December.
        LOCALE_SMONTHNAME7 = &H3E  '(Read/Payload) Returns the full name for the seventh month of the year. This value is overridden by CalID.

        ' For the Gregorian Calendar, the months start with January and end with December.
        LOCALE_SMONTHNAME8 = &H3F  '(Read/Payload) Returns the full name for the eighth month of the year. This value is overridden by CalID.

        ' For the Gregorian Calendar, the months start with January and end with December.
        LOCALE_SMONTHNAME9 = &H40  '(Read/Payload) Returns the full name for the ninth month of the year. This value is overridden by CalID.

        ' For the Gregorian Calendar, the months start with January and end with December.
        LOCALE_SMONTHOUSANDSEP = &H17   '(Read/Payload) Returns the character used as the thousands separator in monetary values.

        ' Other - The character used as the thousands separator in monetary values.
        LOCALE_SNATIVECTRYNAME = &H8    '(Read/Payload) Returns the native abbreviated country name based on the current user's Windows installation language.

        ' Other - The native abbreviated country name.
        LOCALE_SNATIVEDIGITS = &H13   '(Read/Payload) Returns the ten native characters that make up a string used to represent the values 0 through 9.
        LOCALE_SNATIVELANGNAME = &H4 '(Read/Payload) Returns the native full localized language name based on the current user's Windows installation language.
        LOCALE_SNEGATIVESIGN = &H51   '(Read/Payload) Returns the string value for the negative sign.
        LOCALE_SPOSITIVESIGN = &H50   '(Read/Payload) Returns the string value for the positive sign.
        LOCALE_SSHORTDATE = &H1F  '(Read/Payload) Returns the short date format. This value is overridden by LOCALE_IDATE, LOCALE_IDAYLZERO, and LOCALE_IMONLZERO.
        LOCALE_STHOUSAND = &HF  '(Read/Payload) Returns the character(s) used as the thousands separator.
        LOCALE_STIME = &H1E  '(Read/Payload) Returns the character(s) used as the time separator. This value is overridden by LOCALE_STIMEFORMAT.
        LOCALE_STIMEFORMAT = &H1003 '(Read/Payload) Returns the time format.
    End Enum


    ''' <summary>
    ''' These are locale identifiers for the locale argument: 2048 is &amp;H800 and 1024 is
    ''' &amp;H400.
    ''' </summary>
    Private Enum LocaleDefaultType
        LOCALE_SYSTEM_DEFAULT = 2048
        LOCALE_USER_DEFAULT = 1024
    End Enum


    ''' <summary>
    ''' The levels the WPF theme passes to MELRADEX_RoutinePush; both leave the trace flag as the
    ''' system default (-2) sets it.
    ''' </summary>
    Public Enum TraceLevel
        TraceLevelProcedure = -2
        TraceLevelMethodArgs = -2
        ' 025's name
        Verbose = -2
    End Enum

    Public Enum EnterExitTraceLevels
        NoTracing = 0
        Normal = 1
        ForceTracing = 2
        ' 009's names (the worker)
        Brief = Normal
        cSillyTrace = Normal
        EETL_Normal = Normal
        eNormal = Normal
        Exec = Normal
        Flow = Normal
        FrameworkFunctions = Normal
        Init = Normal
        Level_1 = Normal
        LogOnly = Normal
        Low = Normal
        MethodDefault = Normal
        Params_Only = Normal
        ParentChildren = Normal
        PUBLIC_INTERFACE = Normal
        SPI_EnterAndExitAtTraceLevel_Low = Normal
        TraceLevel1 = Normal
        TrcLevLight = Normal
        ' 009's names (the worker)
        eAPITraceLevel = Normal
    End Enum


    Private Structure MemoryTraceEntry
        Dim ptrRelease As IntPtr                ' pointer assigned to this particular allocation
        Dim ptrUserMemory As IntPtr             ' pointer to the starting location code should write to
        Dim TimeAllocated As DateTime           ' the time of allocation
        Dim UserBuffSize As Int32               ' size allocated
        Dim ManagedThreadId As Int32
        Dim cMELRADEXLog As MELRADEXLog
        Dim Creator As String             ' Identifier for the procedure that allocated the memory
    End Structure

    ''' <summary>
    ''' Explicit offsets fix a 64-byte layout: Guid at 0 to 15, pointer at 16 to 23, two Int32
    ''' values at 24 and 28, string at 32 to 63. On 32-bit, IntPtr is 4 bytes and bytes 20 to 23
    ''' stay unused, so the size is the same on both.
    ''' </summary>
    <StructLayout(LayoutKind.Explicit, CharSet:=CharSet.Unicode)> _
    Private Structure MemoryMarker
        <FieldOffset(0)> Dim MemoryGUID As Guid
        <FieldOffset(16)> Dim ptrUserMemory As IntPtr    ' 8 bytes (x64)
        <FieldOffset(24)> Dim UserBuffSize As Int32      ' 4 bytes
        <FieldOffset(28)> Dim MarkerInt As Int32    ' 4 bytes
        ''' <summary>
        ''' ByValTStr with SizeConst 16 reserves 16 UTF-16 characters including the terminator,
        ''' so at most 15 characters survive marshaling and longer strings are cut.
        ''' </summary>
        <FieldOffset(32), MarshalAs(UnmanagedType.ByValTStr, SizeConst:=16)> Dim MarkerString As String  ' 32 bytes
    End Structure

    ''' <summary>
    ''' Declared As Byte so it fills the one-byte wProductType field without shifting wReserved.
    ''' </summary>
    Private Enum OSProductTypes As Byte
        VER_NT_WORKSTATION = 1
        VER_NT_DOMAIN_CONTROLLER = 2
        VER_NT_SERVER = 3
    End Enum

    ''' <summary>
    ''' The Unicode character set makes szCSDVersion take 256 bytes for its 128 characters.
    ''' dwOSVersionInfoSize must be set to Marshal.SizeOf of this structure before it is passed
    ''' to native code.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)> _
    Private Structure OSVERSIONINFOEX
        Dim dwOSVersionInfoSize As Integer
        Dim dwMajorVersion As Integer
        Dim dwMinorVersion As Integer
        Dim dwBuildNumber As Integer
        Dim dwPlatformId As Integer
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=128)> Dim szCSDVersion As String
        Dim wServicePackMajor As UInt16
        Dim wServicePackMinor As UInt16
        Dim wSuiteMask As UInt16
        Dim wProductType As OSProductTypes
        Dim wReserved As Byte
    End Structure

#End Region

#Region "Public Structures"

    Public Structure MELRADEXPathParts
        Dim Path As String
        Dim ServerName As String
        Dim ShareName As String
        Dim NDSTree As String
        Dim Drive As String
        Dim Directory As String
        Dim RawFile As String
        Dim File As String
        Dim Ext As String
        Dim DriveExists As Boolean
        Dim DirectoryExists As Boolean
        Dim FileExists As Boolean
        Dim PathType As MELRADEXPathTypes
        Dim NetType As NetworkTypes
        Dim ProtocolStr As String        'FTP or UNC
        Dim IsUNC As Boolean
        Dim IsFTP As Boolean
    End Structure

#End Region

#Region "Private Methods & Functions"

    ''' <summary>
    ''' m_Random must be assigned before this is called, because SyncLock on a Nothing reference
    ''' throws.
    ''' </summary>
    Public Function GetRandomNumber(MinValue As Integer, MaxValue As Integer) As Integer
        'Restricting access makes it thread-safe.  See MSDN remarks in System.Random
        SyncLock (m_Random)
            ' Next returns a value from MinValue up to but not including MaxValue; for (1, 7)
            ' that is 1 to 6. Equal bounds return MinValue, and a MinValue greater than
            ' MaxValue throws ArgumentOutOfRangeException.
            Return m_Random.Next(MinValue, MaxValue)
        End SyncLock
    End Function

    Public Shared Function TimeSpanDisplayShort(Interval As TimeSpan) As String
        ' Adding half a second before the fraction is cut off rounds to the nearest whole
        ' second. Example: 1:02:03.6 becomes 1:02:04.1 and displays as "1:02:04". The "g"
        ' format leaves out days when they are zero. The addition throws OverflowException
        ' when Interval is within half a second of TimeSpan.MaxValue.
        Dim sResult As String = (Interval + TimeSpan.FromSeconds(0.5)).ToString("g")
        'Get rid of the 100s of nanoseconds
        Dim sSeparator As String = CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator
        ' The "g" format writes the fraction after the current culture's decimal separator, so
        ' the split uses that same culture. When the sum has no fraction, for example exactly
        ' 0:00:02, nothing is found and nothing is cut.
        Dim intDS As Integer = sResult.LastIndexOf(sSeparator)
        If intDS >= 0 Then
            sResult = sResult.Substring(0, intDS)
        End If
        Return sResult
    End Function

#End Region

#Region "Public Methods & Functions"

    ''' <summary>
    ''' Categories without a case of their own fall through to the enum member name, so renaming
    ''' a member changes the text shown for it. A number not defined in EventCategory comes back
    ''' as its digits.
    ''' </summary>
    Public Function EventCategoryText(ByVal EventCategory As EventCategory) As String
        Select Case EventCategory
            Case EventCategory.AccessDenied
                Return MELRADEX_Msg(6971)
            Case EventCategory.AccountAuthentication
                Return MELRADEX_Msg(6972)
            Case EventCategory.ActionBusy
                Return MELRADEX_Msg(6973)
            Case EventCategory.AgentNoResp
                Return MELRADEX_Msg(6974)
            Case EventCategory.AgentNotConn
                Return MELRADEX_Msg(4401)
            Case EventCategory.AgentRestored
                Return MELRADEX_Msg(6975)
            Case EventCategory.AlreadyCanceled
                Return MELRADEX_Msg(6976)
            Case EventCategory.AlreadyExists
                Return MELRADEX_Msg(6977)
            Case EventCategory.BetweenIntervals
                Return MELRADEX_Msg(6977)
            Case EventCategory.DestinationLocked
                Return MELRADEX_Msg(6978)
            Case EventCategory.FileLocked
                Return MELRADEX_Msg(6979)
            Case EventCategory.FileSizeRetry
                Return MELRADEX_Msg(6980)
            Case EventCategory.OpenFile
                Return MELRADEX_Msg(6981)
            ' All three rename categories share one message.
            Case EventCategory.RenameNew, EventCategory.RenameNonMonitored, EventCategory.RenameFail
                Return MELRADEX_Msg(5425)
            Case EventCategory.ReSchedule
                Return MELRADEX_Msg(6982)
            Case EventCategory.TruncateDelete
                Return MELRADEX_Msg(6983)
            Case EventCategory.WaitingOnTrigger
                Return MELRADEX_Msg(6984)
            Case Else
                Return EventCategory.ToString
        End Select
    End Function


    ''' <summary>
    ''' Writes the entry executable name, the calling DLL name and its file version to the log.
    ''' Nothing is read or written while the log is inactive.
    ''' </summary>
    Public Sub TraceDLLVersion()
        'kludge since SureSync for windows is now dll based and we need to know the version at the time the problem occurs
        If cMELRADEX.cMELRADEXLog.LogIsActive Then
            ' GetEntryAssembly returns Nothing when the process was not started from a managed
            ' executable; the executable name is then left out of the message.
            Dim CallingAssembly As Assembly = Assembly.GetEntryAssembly
            Dim CallingExeName As String = ""
            If Not CallingAssembly Is Nothing Then
                CallingExeName = Path.GetFileName(CallingAssembly.Location) + ", "
            End If
            ' GetCallingAssembly names the assembly whose code called TraceDLLVersion, so the
            ' version logged is the caller's DLL. The message reads like "Host.exe,
            ' Caller.dll, MELRADEX_AssemblyFileVersion=" followed by that file version.
            cMELRADEX.cMELRADEXLog.InsertMsg(
                String.Format("{0}{1}, MELRADEX_AssemblyFileVersion={2}",
                              CallingExeName,
                              Path.GetFileName(Assembly.GetCallingAssembly.Location),
                              FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetCallingAssembly.Location).
                              FileVersion),
                True,
                True)
        End If
    End Sub

    ''' <summary>the caller should also test for a non-zero result.  If non-zero then the process is now being monitored.</summary>
    Public Function TraceCPUUsageForProcess() As Double
        ' Static locals in an instance method belong to each MELRADEXCommon instance, not to
        ' the class, so every instance keeps its own baseline, cached result and lock. The
        ' sentinel value only marks that no sample has been taken yet.
        Static LastAccessMoment2 As DateTime = #1/1/1900#    'impossible time
        Static ElapsedUserProcessorTimeAtLastAccess2 As TimeSpan
        Static PreviousCPUUse2 As Double
        Static syncObj As New Object
        ' The lock keeps the read, compute and store of the Static values together when
        ' several threads call at once.
        SyncLock (syncObj)
            ' A Process object caches its processor times until Refresh is called, so a new
            ' one is fetched on every call to read current figures.
            Using CurrentProcess As System.Diagnostics.Process = System.Diagnostics.Process.GetCurrentProcess    'don't use Static because we want to make sure we have an update
            With CurrentProcess
                ' UTC keeps daylight-saving shifts out of the measured interval.
                Dim AccessMoment2 As DateTime = DateTime.UtcNow
                If LastAccessMoment2 = #1/1/1900# Then
                    'first time through
                    ElapsedUserProcessorTimeAtLastAccess2 = .TotalProcessorTime
                    LastAccessMoment2 = AccessMoment2
                    ' The first call only records a baseline and returns 0. A later interval
                    ' with no processor time used also returns 0, so zero by itself does not
                    ' mean the first call.
                    Return 0
                Else
                    Dim ElapsedRunTimeSecs As Double = (AccessMoment2 - LastAccessMoment2).TotalSeconds
                    ' Samples less than 10 seconds apart are not taken; the last computed
                    ' value is returned instead, so frequent calls cost little and cannot
                    ' shrink the interval. If the system clock moves back, the difference goes
                    ' negative and the cached value is returned until the clock passes the
                    ' last sample by 10 seconds.
                    If ElapsedRunTimeSecs < 10 Then
                        Return PreviousCPUUse2
                    Else
                        Dim CurrentTotalProcessorTime As TimeSpan = .TotalProcessorTime
                        Dim ElapsedProcessorTimeSecs As Double = (CurrentTotalProcessorTime - ElapsedUserProcessorTimeAtLastAccess2).TotalSeconds
                        ' The baseline moves only when a new value is computed, so each result
                        ' covers the whole span since the previous computed sample, not since
                        ' the last call.
                        LastAccessMoment2 = AccessMoment2
                        ElapsedUserProcessorTimeAtLastAccess2 = CurrentTotalProcessorTime
                        ' Usage is averaged across all cores, so one fully busy thread on a
                        ' 4-core machine reads about 25%. Example: 5 s of processor time over
                        ' a 20 s interval on 4 cores gives 5 * 100 / 20 / 4 = 6.25.
                        PreviousCPUUse2 = (ElapsedProcessorTimeSecs * 100) / ElapsedRunTimeSecs / Environment.ProcessorCount
                        If cMELRADEX.cMELRADEXLog.LogIsActive Then
                            ' The percentage is based on TotalProcessorTime, which includes
                            ' privileged time; UserProcessorTime is logged alongside for
                            ' comparison only.
                            cMELRADEX.cMELRADEXLog.InsertMsg(
                                String.Format("Process CPU Usage={0:n1}%, TotalProcessorTime={1}, UserProcessorTime={2}, ProcessorCount={3:n0}, Interval Duration={4:n1} secs",
                                               PreviousCPUUse2,
                                               CurrentTotalProcessorTime,
                                               .UserProcessorTime,
                                               Environment.ProcessorCount,
                                               ElapsedRunTimeSecs),
                                       True,
                                       True)
                        End If
                    End If
                End If
                Return PreviousCPUUse2
            End With
            End Using
        End SyncLock
    End Function

#End Region


End Class
