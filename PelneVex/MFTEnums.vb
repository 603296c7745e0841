Imports DorleTra
Imports DorleTra.MELRADEXExtensions
Namespace Global.PelneVex
''' <summary>
''' Holds only Shared members and nested enums, so callers use MFTEnums.X without creating an
''' instance. Flags enums combine single-bit members with Or and test them with And. Renumbering any
''' member changes what a previously saved number means.
''' </summary>
Public Class MFTEnums
  ''' <summary>
  ''' Stores the given instance in the shared MELRADEXCommonSource.cMELRADEX field. The field is
  ''' process-wide, so a later call replaces the instance for every reader of that field.
  ''' </summary>
  Public Shared Sub SetMELRADEXCommon(ByVal clsMELRADEX As MELRADEXCommon)
    MELRADEXCommonSource.cMELRADEX = clsMELRADEX
  End Sub

  'the characters used to queue file sync actions are set here so that they are all maintained in one place
  'when they are changed all queued actions need to get processed or deleted
  Private Shared _ArchFT_File As String = "F"
  ''' <summary>
  ''' Each queue code is one character, and no two shown codes are equal. A new code must also
  ''' differ from all of them, or two kinds of queued action become the same string. The backing
  ''' fields are not ReadOnly, but only code inside MFTEnums can assign them, and the shown code
  ''' never does.
  ''' </summary>
  Public Shared ReadOnly Property ArchFT_File() As String
    Get
      Return _ArchFT_File
    End Get
  End Property
  Private Shared _ArchFT_FileCr As String = "G"
  Public Shared ReadOnly Property ArchFT_FileCr() As String
    Get
      Return _ArchFT_FileCr
    End Get
  End Property
  Private Shared _ArchFT_Delete As String = "D"
  Public Shared ReadOnly Property ArchFT_Delete() As String
    Get
      Return _ArchFT_Delete
    End Get
  End Property
  Private Shared _ArchFT_DirAdd As String = "B"
  Public Shared ReadOnly Property ArchFT_DirAdd() As String
    Get
      Return _ArchFT_DirAdd
    End Get
  End Property
  Private Shared _ArchFT_DirAddCr As String = "C"
  Public Shared ReadOnly Property ArchFT_DirAddCr() As String
    Get
      Return _ArchFT_DirAddCr
    End Get
  End Property
  Private Shared _ArchFT_DirDel As String = "R"
  Public Shared ReadOnly Property ArchFT_DirDel() As String
    Get
      Return _ArchFT_DirDel
    End Get
  End Property
  Private Shared _ArchFT_Attr As String = "A"
  Public Shared ReadOnly Property ArchFT_Attr() As String
    Get
      Return _ArchFT_Attr
    End Get
  End Property
  Private Shared _ArchFT_AttrCr As String = "K"
  Public Shared ReadOnly Property ArchFT_AttrCr() As String
    Get
      Return _ArchFT_AttrCr
    End Get
  End Property
  ''' <summary>
  ''' The Guid constructor accepts this unbraced form and the braced form used for the server folder
  ''' ids alike. Every read returns this same Guid, so changing the text gives a new id that no
  ''' longer equals any value saved under the old one.
  ''' </summary>
  Private Shared _AlwaysOnIntervalId As Guid = New Guid("B7999BC2-0E25-44A8-B43A-187434282271")
  Public Shared ReadOnly Property AlwaysOnIntervalId() As Guid
    Get
      Return _AlwaysOnIntervalId
    End Get
  End Property
  Private Shared _ManualStartScheduleId As Guid = New Guid("18B95A17-18F0-4FFE-9F18-7946A17235CE")
  Public Shared ReadOnly Property ManualStartScheduleId() As Guid
    Get
      Return _ManualStartScheduleId
    End Get
  End Property
  ''' <summary>
  ''' With 1024-based megabytes this is 768 * 1024 * 1024 = 805,306,368 bytes. Three such folders
  ''' (2,415,919,104) already exceed Integer.MaxValue (2,147,483,647), so compute byte totals as
  ''' Long.
  ''' </summary>
  Private Shared _AzureMaxFolderSize As Integer = 768 'max size in MegaBytes
  Public Shared ReadOnly Property AzureMaxFolderSize() As Integer
    Get
      Return _AzureMaxFolderSize
    End Get
  End Property
  ''' <summary>
  ''' Maps each alert filter type to its display text by a fixed MELRADEX_Msg message number. Select
  ''' Case matches by value, so the order of the Case lines does not matter. A newly added filter
  ''' type needs its own Case here, or it is shown with the Unknown text.
  ''' </summary>
  Public Shared Function AlertFilter_FilterTypeName(ByVal FilterType As AlertFilter_FilterTypes) As String
    Select Case FilterType
      Case AlertFilter_FilterTypes.JobFail : Return MELRADEX_Msg(6527) 'Job Fail
      Case AlertFilter_FilterTypes.Offline : Return MELRADEX_Msg(6528)  'Offline
      Case AlertFilter_FilterTypes.DeadlineMissed : Return MELRADEX_Msg(6529) 'Deadline Missed
      Case AlertFilter_FilterTypes.MultiChanges : Return MELRADEX_Msg(6530)   'Multiple Changes
      Case AlertFilter_FilterTypes.Unlicensed : Return MELRADEX_Msg(6531)  'Unlicensed
      Case AlertFilter_FilterTypes.MachineAuthentication : Return MELRADEX_Msg(6532) 'Machine Authentication
      Case AlertFilter_FilterTypes.AccountAuthentication : Return MELRADEX_Msg(6533)  'Account Authentication
      Case AlertFilter_FilterTypes.Warning : Return MELRADEX_Msg(6534)   'Warning
      Case AlertFilter_FilterTypes.Exception : Return MELRADEX_Msg(6535)  'Exception
      Case AlertFilter_FilterTypes.Completion : Return MELRADEX_Msg(6985)  'Job Completes
      Case AlertFilter_FilterTypes.RuleSetDisabled : Return MELRADEX_Msg(6986) 'RuleSet Disabled
      Case AlertFilter_FilterTypes.RuleSetEnabled : Return MELRADEX_Msg(6987) 'RuleSet Enabled
      Case AlertFilter_FilterTypes.RootPathDisabled : Return MELRADEX_Msg(6988) 'Root Path Disabled
      Case AlertFilter_FilterTypes.RootPathEnabled : Return MELRADEX_Msg(6989) 'Root Path Enabled
      Case AlertFilter_FilterTypes.ScheduleForRootStarted : Return MELRADEX_Msg(6990) 'Schedule Started
      Case AlertFilter_FilterTypes.RuleSetAlters : Return MELRADEX_Msg(6991) 'RuleSet Alters
      Case AlertFilter_FilterTypes.RuleSetDeletes : Return MELRADEX_Msg(6992) 'RuleSet Deletes
      Case AlertFilter_FilterTypes.RestoreActions : Return MELRADEX_Msg(6993) 'Restore Actions
      ' Also reached for NotSet (0) and for any Short cast to this type that has no member, e.g.
      ' CType(25S, AlertFilter_FilterTypes), since VB does not range-check enum conversions.
      Case Else : Return MELRADEX_Msg(1851)    'Unknown
    End Select
  End Function

  ''' <summary>
  ''' Each ServerFolderId_ Guid pairs by name with a ServerFolder_Types member. These are fixed
  ''' values, so any change breaks equality with ids already saved.
  ''' </summary>
  Private Shared _ServerFolderId_Hubs As Guid = New Guid("{F4AA7D87-1A86-4F98-95CC-8BE1B6D7D05F}")
  Public Shared ReadOnly Property ServerFolderId_Hubs() As Guid
    Get
      Return _ServerFolderId_Hubs
    End Get
  End Property
  Private Shared _ServerFolderId_Servers As Guid = New Guid("{17FC5A06-22B7-4B41-998D-29F36F9BB411}")
  Public Shared ReadOnly Property ServerFolderId_Servers() As Guid
    Get
      Return _ServerFolderId_Servers
    End Get
  End Property
  Private Shared _ServerFolderId_Workstations As Guid = New Guid("{32D96F10-A29D-46B8-8DBD-90506E50084A}")
  Public Shared ReadOnly Property ServerFolderId_Workstations() As Guid
    Get
      Return _ServerFolderId_Workstations
    End Get
  End Property
  Private Shared _ServerFolderId_StorageAccounts As Guid = New Guid("{19C844D4-0A2A-4EAB-A6E0-4EF6B9D680D5}") 'used by Cloud Service Accounts and by On-Prem FTP Servers to put them in its own block location than Workstations
  Public Shared ReadOnly Property ServerFolderId_StorageAccounts() As Guid
    Get
      Return _ServerFolderId_StorageAccounts
    End Get
  End Property
  Private Shared _ServerFolderId_AmazonAccounts As Guid = New Guid("{EB774E54-FA91-45CF-9BD8-1B2CAD74F9C8}")
  Public Shared ReadOnly Property ServerFolderId_AmazonAccounts() As Guid
    Get
      Return _ServerFolderId_AmazonAccounts
    End Get
  End Property
  Private Shared _ServerFolderId_AzureAccounts As Guid = New Guid("{0E8D8AB1-1430-4DEE-84E7-6B9A744D5F3B}")
  Public Shared ReadOnly Property ServerFolderId_AzureAccounts() As Guid
    Get
      Return _ServerFolderId_AzureAccounts
    End Get
  End Property
  Private Shared _ServerFolderId_GoogleAccounts As Guid = New Guid("{1777DAE2-9637-47E4-AA7F-1AFD22BC88F1}")
  Public Shared ReadOnly Property ServerFolderId_GoogleAccounts() As Guid
    Get
      Return _ServerFolderId_GoogleAccounts
    End Get
  End Property
  Private Shared _ServerFolderId_FTPServers As Guid = New Guid("{9194241D-464C-4254-85E9-9576D6EC5EF8}")
  Public Shared ReadOnly Property ServerFolderId_FTPServers() As Guid
    Get
      Return _ServerFolderId_FTPServers
    End Get
  End Property
  Private Shared _ServerFolderId_FileCatalystServers As Guid = New Guid("{803C7D33-A3E0-4ABF-A7E5-697356E44A42}")
  Public Shared ReadOnly Property ServerFolderId_FileCatalystServers As Guid
    Get
      Return _ServerFolderId_FileCatalystServers
    End Get
  End Property
  <Flags> Public Enum AgentConfig_Flags
    None = 0
    AnnounceToDiscovery = 1  'if set then the client machine's agent config will announce its existence to the Discovery service
    DiscoveryProxy = 4    'If set then the Discovery service is proxying for this machine's agent configuration
    Discovered = 8      'if set then this agent config was discovered via UDP broadcast
    LocalDefinition = 16
    Defaulted = 32      'Set if this is the default client machine config
    UseForConfiguration = 64    'Set if this is the config that the agent will use to connect to the Hub
    OmitAsDefaultConnection = 128 'Set if this connection is not to be used in the DefaultConnection Collection
    ' 019: the agent scans its files when it starts; the configuration serves FTP
    ScanFilesAtStart = 256
    SupportsFTP = 512
    ' The status monitor's (021) names: a computer that runs a scheduler (a ServiceConfigs row's
    ' Flags), and ServiceConfigsFlags' Scheduler bit (Server_ServiceConfigsFlags.Scheduler).
    ' One bit with the scheduler bit that 024's LoadServersList reads from a configuration's Flags
    ' (128, Server_ServiceConfigsFlags.Scheduler).
    HasScheduler = 128
    HasAgentScheduler = 128
    ' 009's names (the worker)
    AgentFlags_Com = &H2
    ' 016's names (the file-IO service): flags of the computer entries that it finds or creates
    ' (ComServiceSet.FindOrCreateServiceItem) and the system hub it tests; numbers ours, clear
    ' of the bits of ComConfigLib's ServerFlags and AgentConfigFlags.
    UseDefault = None
    FileIO = &H4000
    CloudServiceDisabled = &H8000
    SystemHub = &H10000
    IsCopyDest = &H20000
    Service = &H40000
    UsePublicIp = &H80000
    ' The status window's (030) configuration of a computer it reaches as a client; value is ours.
    Client = 2048
  End Enum

  <Flags> Public Enum AgentConnnection_Flags
    None = 0
    Defaulted = 1
  End Enum

  <Flags> Public Enum AlertDefn_Flags
    None = 0
    WriteToEventLog = 1
    SuppressEMail = 2
  End Enum

  Public Enum AlertFilter_FilterTypes As Short
    NotSet = 0        'Must match NOT_SET error value in common source
    JobFail = 1
    Offline = 2
    DeadlineMissed = 3
    MultiChanges = 4
    Unlicensed = 5
    MachineAuthentication = 6
    AccountAuthentication = 7
    Warning = 8
    Exception = 9
    Completion = 10
    RuleSetEnabled = 11
    RuleSetDisabled = 12
    RootPathEnabled = 13
    RootPathDisabled = 14
    ScheduleForRootStarted = 15
    RuleSetDeletes = 16
    RuleSetAlters = 17
    RestoreActions = 18
    ''' <summary>
    ''' LastEnumValue shares 18 with RestoreActions, so the two cannot be told apart at run time.
    ''' AlertFilter_FilterTypeName(LastEnumValue) returns the Restore Actions text, and ToString or
    ''' Enum.GetName on 18 may return either name.
    ''' </summary>
    LastEnumValue = 18   'add new enum values as needed but do not change LastEnumValue 
    ' 022's names of the types an alert can be sent at once
    RootOffline = Offline
    JobCompletes = Completion
    JobWarnings = Warning
    JobErrors = Exception
    ' 009's names (the worker)
    All = 19
    AlrtFT_Error_FileOp = 20
    AlrtFT_None = NotSet
    AlrtFT_ScanWarning = 21
    Backup = 22
    CATCH_READ_FOLDER = 23
    ChangeJournalROP = 24
    ConfigErrors = 25
    Connections = 26
    Critical = 27
    DiffVolNeedResolve = 28
    eDefault = NotSet
    eLicense = Unlicensed
    eMissingArchive = 29
    eNone = NotSet
    Errors = Exception
    eRuleError = 30
    eRuleValidate = 31
    eSync = 32
    EVENTVIEWER = 33
    FatalErrors = JobFail
    File_Delete_Failed = 34
    Filter_None = NotSet
    Filter_ShareConfigure = 35
    Filter_ShareUnique = 36
    Filter_Sync_Not_Run_Warning = 37
    FilterType_Job = 38
    ftRepeated = 39
    JobAbort = JobFail
    JobWarning = Warning
    LicenseExceededLimit = 40
    LookupTable = 41
    LostPaths = 42
    MFTAlert_AlertFilters = 43
    MonitorError = 44
    NoAlert = NotSet
    None = NotSet
    Path = 45
    ReconnectFailed = 46
    RecycleBin = 47
    RootPath = 48
    Rules_Rules_IncompatOptions = 49
    ScanErrs = 50
    ServerAccessNotAllowed = 51
    ServerEvents = 52
    ServerNotOnline = Offline
    SkipLogging = 53
    SPIAlertFilter_AlertType_ProblemFiles = 54
    SyncJobStartedWhileLocked = 55
    SyncWatch = 56
    Thinning = 57
    Unknown = NotSet
    VolumeError = 58
  End Enum

  <Flags> Public Enum AlertFilter_Flags
    None = 0
    BlockAlert = 1       'it True this rule overrides an allow and blocks the alert
    SuppressMostSpecific = 2 ' 022: the most specific filter of a definition sends nothing
  End Enum

  ''' <summary>AlertDefns.Flags (022).</summary>
  <Flags> Public Enum AlertDefns_Flags
    None = 0
    WriteEventLogEntry = 1
    SuppressMessage = 2
  End Enum

  ''' <summary>SmtpProfiles.Flags (022).</summary>
  <Flags> Public Enum SmtpProfiles_Flags
    None = 0
    EnableSsl = 1
  End Enum

  Public Enum AlertFilter_States
    Inherited = 1
    Alert = 2
    Block = 3
  End Enum

  <Flags> Public Enum Alert_Flags
    None = 0
    FromCompletedAction = 1
    AlertNeedsToBeSent = 2   'set when alert is queued and cleared when sent
  End Enum

  <Flags> Public Enum ArchiveRuleInterval_Flags
    None = 0
    Days = 1
    Weeks = 2
    Months = 4
    Years = 8
    ' 009's names (the worker)
    IG_Days = Days
    IG_Months = Months
    IG_Weeks = Weeks
    IG_Years = Years
  End Enum

  Public Enum BindingTypes as Integer
    NetNamedPipe = 1
    NetTcp = 2
    BasicHttp = 3
    BasicHttps = 4
    WSHttp = 5
    WSHttps = 6
    WSDualHttp = 7
    MSMQ = 8
    NetPeerTcp = 9
    NetTcpContext = 10
    WSFederationHttp = 11
    WS2007Http = 12
    WS2007FederationHttp = 13
    NetTcpMTOM = 14
    UDP = 15
    ' 016's name of the named-pipe binding.
    NamedPipes = NetNamedPipe
    ' 024's name: the UDP broadcast connection (discovery)
    Broadcast = UDP
  End Enum

  <Flags> Public Enum CompletedActions_Flags
    None = 0
    IsFolder = 1       'set of the completion status is for a folder
    IsInfo = 2         'Set if this completion action is an info status only
  End Enum

  <Flags> Public Enum DesktopFolders_Flags
    None = 0
    InheritSecurity = 1         'if set then the desktop folder will inherit permissions from its parent
    PromptForEnableComment = 2  'if set then when anyone enables a ruleset or root path within the folder they will be prompted for a comment
    PromptForDisableComment = 4  'if set then when anyone disables a ruleset or root path within the folder they will be prompted for a comment
    IsEndpointGroup = 8        'if set then the folder is used to hold Collect and Protect Servers and Client Machines
    UsesSchedule = 16
    Disabled = 32
    HoldSchedule = 64
    IsRestoreGroup = 128
    UseOnlyPreferredHub = 256
  End Enum

  Public Enum DesktopRootNodeTypes
    Computers = 1     'Column0 - Servers, Column1 - Client Machines
    RuleSets = 2      'Column0 - RuleSets
    Schedules = 3      'Column0 - Schedules
    IntervalSets = 4    'Column0 - IntervalSets
    EndpointClients = 5    'Column0 - EndpointClienst
    Restores = 6      'Column0 - Restores (Migration, DB Recovery, etc.)
    Triggers = 7         'Column0 - triggers
    TriggerEventGroups = 8 'Column0 - trigger event groups
  End Enum

  Public Enum EncryptionTypes
    UseDefault = 0
    Basic256 = 1
    Basic256Rsa15 = 2
    Basic256Sha256 = 3
    Basic256Sha256Rsa15 = 4
    TripleDes = 10
    TripleDesRsa15 = 11
    TripleDesSha256 = 12
    TripleDesSha256Rsa15 = 13
    Transport = 100
    TransportWithCredential = 101
    None = 255
  End Enum

  <Flags> Public Enum EndpointRootPath_Flags
    None = 0
    ArchiveDestination = 1   'if set then the rootpath is an archive destination and it may be thinned
  End Enum

  ''' <summary>
  ''' Each member is one distinct bit from 1 to 65536, so any mix fits in the Integer. A new member
  ''' must take 131072 or higher to avoid sharing a bit.
  ''' </summary>
  <Flags> Public Enum FileState_Flags as Integer
    None = 0            'Must match ZERO_BIT value in common source
    MayNotExist = 1
    SHA512Crypto = 2     'if set then there is a SHA512 hash for the file in the database currently
    SHA256Crypto = 4
    ArchiveAttrsOnly = 8   'if set then this is just an archive attribute history 
    ForBackupFile = 16    'if set then this file represents data in a different file on the LAN
    FromJournal = 32    'Must match warning levels in Queued_Warning
    FromMFTAction = 64   'if true then a queuedaction is active for this file
    FromScan = 128      'if set then the file state is a result of a normal scan rather than a warning from file processing
    FromRenameNew = 256  'if set then this row is for the new version of the file name in the database
    FromRenameOld = 512   'if set then this row is for the old version of the file name in the database
    ArchiveFolder = 1024   'if set then a folder state has been archived, even though there may be archived children
    ArchiveDelete = 2048
    ArchiveFile = 4096
    SkipChangeCompare = 8192  'if set then there was no entry in the delta signatures database when last copied
    ArchiveDateStream = 16384  'if set then the last archive was to a datestream file
    ParentIdInPath = 32768  'if set then to arrive at full path will need to retrieve parent's PathFromRoot before appending this names filename
    CreateJournalEvent = 65536  'if set then a JournalEvent was queued for this FileState
  End Enum

  <Flags> Public Enum HubControl_Flags
    None = 0
  End Enum

  <Flags> Public Enum IntervalSizeFilter_Flags
    None = 0
    LessThan = 1
    GreaterThan = 2
    GreaterThanZero = 4
    OnlyZeroBytes = 8
  End Enum

  <Flags> Public Enum ProductFlags
    none = 0
    SureSync = 1       'version of EnterpriseManager or A2A license allows access to SureSync features 
    MigratePro = 2       'Version of EnterpriseManager or A2A license allows access to MigratePro features 
    ComAgent = 4       'Version of FolderTree or A2A license includes com interface to FolderTree
    ArchiveSource = 8      'Version of EnterpriseManager or A2A license includes support for being archived and thin archiving enabled
    Locking = 16      'Version of EnterpriseManager or A2A license does not support file locking rules and locking is not enalbed
    SQLProtect = 32      'Version of EnterpriseManager or SQL Protect License installed
    SyncEndpoint = 128      'Version of EnterpriseManager or A2A license is a SureSync Sync Endpoint license
    ComAgentLicenseRequired = 256   'Version of EnterpriseManager or A2A license requires COM Agent licenses instead of Server FT Licenses
    MFTHub = 512      'Version of EnterpriseManager or A2A license includes MFT Hub capability
    MFTServer = 1024      'Version of EnterpriseManager or A2A license includes MFT Collect and Protect Server capability
    MFTClient = 2048      'Version of EnterpriseManager or A2A license Inlcudes MFT Client Machine capability
  End Enum

  ''' <summary>
  ''' As Byte keeps every code in 0 to 255. Converting a larger number with CByte or CType throws
  ''' OverflowException when integer overflow checks are on.
  ''' </summary>
  Public Enum QueuedAction_ActionCodes As Byte 'these ActionCodes may also be used by File State warnings and so there must be no conflicts
    None = 0     'if no action queued then this code is used
    Copy = 1
    Move = 2
    Delete = 3
    Alter = 4
    Rename = 5
    ArchiveAdd = 6    'Add or Create an archive file
    ArchiveDelete = 7   'Delete a file because it is no longer protected 
    ArchiveAlter = 8   'If a file gets thinned archived and the thin archive must be performed before archiving
    Compare = 9
    Create = 10

    FileExists = 11
    FolderExists = 12
    OpenFile = 13
    CloseFile = 14
    CloseFileSuccess = 15
    ReadFileBlock = 16
    WriteFileBlock = 17
    StartDeltaCopy = 18
    DeltaRequest = 19
    ReturningDeltas = 20
    JournalEvent = 21
    JournalEventBusy = 22
    FindData = 30
    ServerInfo = 31
    PathInfo = 32
    VolumeInfo = 33
    PrepareForCopy = 34
    ConnectToPath = 35
    FileUtility = 36
    PauseCopyBlockSends = 37
    ResumeCopyBlockSends = 38
    CopyBlockError = 39
    CancelFileActions = 40
    SQLBackupDb = 41
    ForwardRequest = 42
    RefreshConfig = 43
    SQLRestoreDb = 44
    CancelJobTasks = 45
    ExecuteStartScript = 46
    ExecuteEndScript = 47
    DeleteTempFiles = 49
    ArchiveDeleteDir = 51
    ArchiveAlterDir = 52
  End Enum

  ''' <summary>
  ''' There is no None member, so ToString on a value of 0 returns "0" instead of a name. The same
  ''' holds for ServerFolder_Flags.
  ''' </summary>
  <Flags> Public Enum QueuedAction_Flags
    ForBackupFile = 1      'if set then the file history has no data related to the file other than its file State, and all data is in the other file
    ForAchiveThin = 2      'if set then the queued action is used to thin a file archive even though it appears to be the same file as the master
    AllowCheckpoint = 4     'if set then the queued action allows a checkpoint (copy still in progress) to be set to the Hub
    Folder = 8        'if set then the rule set processing is to a folder
    HasStateScanTrigger = 16    'Set if rule alters or deletes are present in the rule set causing a scim scan
    SkipChangeCompare = 32    'Set if there isn't a change compare file because the file was created since the last job ran
    UseSourceInstance = 64     'if set then the source file should be opened with these permissions (Otherwise, the destination file should use the permissions)
    CreateDestAsArchive = 128  'Set if the destination should be copied as an archive file
    ''' <summary>
    ''' The top byte is taken by the retry reason, the same layout as RetryReasonMask in
    ''' QueuedFolderScan_Flags. A new single-bit flag here must stay below &amp;H1000000, or masking
    ''' would read it as part of the reason.
    ''' </summary>
    RetryReasonMask = &HFF000000  'this mask is used if the retry is for a canceled task to get the reason of lower XX bits 
  End Enum

  <Flags> Public Enum QueuedArchiveThin_Flags
    None = 0
    ForStateClean = 2     'if set then the scim scan will also clean all File States not found
  End Enum

  <Flags> Public Enum QueuedFolderScan_Flags
    None = 0
    ScanSubfolders = 1
    Scheduled = 4       'if set then this scan is the result of a scheduled invocation of a root path or by a client machine commands
    FromSubfolder = 8      'if set then the scan resulted from a FRN not in the db and we are scanning from the parent to try to get back to the FRN
    RescanFolder = 16      'if set then all folder children need to be rescanned, the folder itself does not need to be rescanned
    ''' <summary>
    ''' The scan reason is a single number in bits 16 to 23, not a set of separate bits. Read it as
    ''' (flags And ScanReasonMask) and compare the result for equality. For example, ScanSubfolders
    ''' Or ScanReason_Rules is &amp;H70001, and masking it gives &amp;H70000. HasFlag gives wrong
    ''' answers here: a value holding ScanReason_RetryPathTooLong (&amp;H30000) also passes
    ''' HasFlag(ScanReason_NoJournal) and HasFlag(ScanReason_ArchiveThin), because 3 contains the
    ''' bits of both 2 and 1.
    ''' </summary>
    ScanReasonMask = &HFF0000       'mask to extract scan reason from flags
    ScanReason_ArchiveThin = &H10000
    ScanReason_NoJournal = &H20000
    ScanReason_RetryPathTooLong = &H30000
    ScanReason_AgentOptimize = &H40000
    ScanReason_RenameUnMon = &H50000
    ScanReason_RenameFail = &H60000
    ScanReason_Rules = &H70000
    ScanReason_Requested = &H80000
    ScanReason_FirstUse = &H90000
    ScanReason_JobChanged = &HA0000
    ScanReason_NotEnoughHistory = &HB0000
    ScanReason_FRNNotFound = &HC0000
    ScanReason_VolChanged = &HD0000
    ScanReason_Retry = &HE0000
    ''' <summary>
    ''' These three reasons use the upper half of the reason byte (&amp;HD0, &amp;HE0, &amp;HF0),
    ''' while the ones above use the lower half (1 to &amp;HE). Only one reason fits at a time:
    ''' &amp;HD00000 Or &amp;H10000 gives &amp;HD10000, which matches no member.
    ''' </summary>
    ScanReason_LargeJrnl = &HD00000
    ScanReason_BadUSN = &HE00000
    ScanReason_NewJournalId = &HF00000
    ''' <summary>
    ''' Bits 24 to 31 hold the retry reason. In VB &amp;HFF000000 is a negative Integer (-16777216),
    ''' so any flags value with a retry reason in it is negative. Test bits with And, not with &lt;
    ''' or &gt;. Shifting right by 24 keeps the sign, so a reason of &amp;H80 or more comes out
    ''' negative unless it is masked with &amp;HFF afterwards.
    ''' </summary>
    RetryReasonMask = &HFF000000
  End Enum

  <Flags> Public Enum QueuedStateScan_Flags
    None = 0
    ScanSubfolders = 1
    RescanFolder = 16        'if set then all folder children and parent folder need to be compared to input data
    ForRelativeDateRule = 32      'if set the compare is only for the relative date rules
    ''' <summary>
    ''' This mask covers the same byte as QueuedFolderScan_Flags.ScanReasonMask. No reason values
    ''' are named in this enum, so a ScanReason_ value from the folder scan flags lands in these
    ''' same bits after conversion.
    ''' </summary>
    ScanReasonMask = &HFF0000       'mask to extract scan reason from flags
    RetryReasonMask = &HFF000000
  End Enum


  <Flags> Public Enum RootPath_Flags
    None = 0
    ConvertUNC = 1       'If set then convert the path to UNC
    CreateRoot = 2       'if set then create the path if it doesn't exist
    NoDates = 4        'If set then do not replicate directory dates
    IgnoreCase = 8       'If set then ignore case when comparing filenames
    Permissions = 16      'If set then replicate Windows permissions within the path
    RasAutoClose = 32      'if set then don't issue a connection message if connecting via RAS. (let the caller be responsible for closing it)
    SuprsVolCheck = 64     'if set then ignore volume serial # and label when processing path
    DateCreated = 128      'If set then replicate directory created date
    FirstUse = 256       'set when the scanning is first done for the path. Thereafter any scan is only done for modified directories
    Archive = 512       'if set then the destination path has its state archived and extra files are not removed
    ArchiveClean = 1024     'if set then the destination path will be both archived and the extra files and folders are cleaned up
    Delete = 2048      'if set then files and folders on specific path will not be generated as queued deletes
    FtpPathAbsolute = 4096     'if true then the FTP path is absolute.  If the flag is cleared then the path is relative to the ftproot of the user logged in to the server
    RuleSetChanged = 8192      'when the path is scanned the first time acknowlegde the changed ruleset, but don't set the flag for all subsequent operations
    DisableMonitoring = 16384     'if set then monitoring code doesn't act on file changes and no folder state checks are done.  This flag is ignored before every job run and then repopulated based on the monitoring data across the hubs
    BlockFileActions = 32768      'if set then block all file actions to this path
    InheritSecurity = 65536      'if set the path will inherit permissions from the parent path and when parent permissions are updated the path's permissions will be automatically updated
    FirstLevelFolders = 131072     'if set all the top level folders under the path will have unique guids matching this path's guid in PathFromRoot
    ScanNotNeededOnScheduleStart = 262144  'if set then the ckeckTask will not set the ScanNeeded flag when a new schedule runs for this path
    ClientMachineVariableSubstituted = 524288  'if set the root path has had %ClientMachine% substituted with the actual machine name and the default value in RootPath is not correct!
    HoldSchedule = 1048576     'If set the root path will not execute any scheduled jobs - Normal only
    RemoveDuplicateArchiveAttributes = 2097152  'archive only - remove archive attributes from files where the destination path is the source.
    RootIsBeingDeleted = 4194304  'set when a root path is marked for delete
  End Enum

  <Flags> Public Enum RuleSet_Flags
    None = 0
    UseLocking = 1        'if set then file locking is enabled for this ruleset
    CopyEvenIfStreams = 2   'if set then copy files even if they have alternate streams attached
    UseChangeJournals = 4
    NoFolderTruncate = 8
    FirstLevelFolders = 16
    InheritSecurity = 32
    BlockFileActions = 64
    SkipTemporaryFiles = 128
    SkipHiddenSystemFiles = 256
    IsRestoreRuleSet = 512
    AllowStoreAndForward = 1024
    AdHoc = 2048
    DeleteFilesOutsideRules = 4096 'if set then files outside the rule set files will be deleted when detected
    UsesSchedule = 8192
    HoldSchedule = 16384
    UseOnlyPreferredHub = 32768
    DeltaLAN = 65536
    CompressTransmissions = 131072
  End Enum

  <Flags> Public Enum RuleSet_Flags2
    None = 0
    TraceWrap = 1
    TraceHubActions = 2
    TraceHubScanning = 8
    TraceFileIO = 64
    TraceJournal = 128
    TraceMemory = 256
    TraceSecurityDescriptors = 512
    TraceSkippedEvents = 1024
    TraceTransmissionBuffers = 2048 'if set then trace the transmssion buffers all the way to the destination (done only when Trace IO is enabled)
    TraceTransmissionHeader = 4096 'if set then trace the transmission header (done only whenTrace Journal is enabled)
    TraceTransmissionSizes = 8192
  End Enum

  Public Enum Rule_DefTypes
    Unknown = 0 'must match UNKNOWN_RULE in MMProcessRules.cls
    Mirror = 1
    MultiMirror = 2
    Exchanging = 3   'A MultiMirror with Changes to Multiple Locations = Error
    RecentMaster = 4
    DifferingMaster = 5
    ForcedMaster = 6
    Skip = 7
    Delete = 8
    Move = 9
    Compare = 10
    RestoreAll = 11
    RestoreDiff = 12
    RestoreLatest = 13
    'MaxIdx must match the last Idx in the list
    MaxIdx = 13
  End Enum 'Rule_DefTypes

  <Flags> Public Enum Rule_Flags
    None = 0
    CopyLatest = 1   ' OBSOLETE
    AttrOnCopies = 4    'OBSOLETE
    Permissions = 8
    Auditing = 16
    CopyOwner = 32
    ClearSourceArchive = 64
    CopyOpen = 128              'OBSOLETE
    ForceDestClosed = 256
    FileMustExist = 512
    FolderMustExist = 1024
    KeepOrigSecurity = 2048
    CopyFolderSecurity = 4096
    CopyFileSecurity = 8192
    SizeDiffDateSame = 16384
    SizeDiffDateSameOpts = 32768
    AllDestinations = 65536
    CompareBytes = 262144
    CompareOneCRC = 524288
    RestorePermissions = 2097152
    ArchivingSecurity = 4194304
    ArchiveAccessInherit = 8388608
    ArchiveAccessCopied = 16777216
    ArchiveAccessCustom = 33554432
    ScanAllSecurity = 67108864
    OnlyUserAlters = 134217728  'OBSOLETE
    AdvCopyOpen = 268435456
    AdvCopyOpenForce = 536870912
    ForceDeltasOff = 1073741824
    ''' <summary>
    ''' This is the sign bit, so every Rule_Flags value that includes ForceDeltasOn is negative.
    ''' Check it with (flags And ForceDeltasOn) &lt;&gt; 0, never with a numeric comparison such as
    ''' flags &gt; 0.
    ''' </summary>
    ForceDeltasOn = &H80000000 ' System.Int32.MinValue
  End Enum 'Rule_Flags

  <Flags> Public Enum Rule_Flags2
    None = 0
    AlwaysCompress = 16384      'if set then files that can be compressed will pass compression parameter when copied
    MatchSourceCompression = 32768    'if set then the destination rule determines if the destination is to be compressed
    InheritCompression = 65536   'if set then the source compression state will be replicated to all non-archive files and folders
    DoNotCopyStreams = 131072  'if set then make sure no data streams are copied for any files as part of this rule (Obsolete)
    CopyReparseStream = 524288  'if set Symbolic Links will be copied (if false then the symbolic link data is skipped and files or folders that are SL's may not follow that particular path)
    CopyIndexAttr = 2097152   'if set then either Archive or System Attributes would be copied.  This may cause a problem on Win2003 servers when copying over a DFSRoot Link
    UseMirrorMethod = 4194304
    UseDifferingMethod = 8388608
    UseRecentMethod = 16777216
    UseForcedMethod = 33554432
    UseMultiWayMethod = 67108864
    UseExchangingMethod = 134217728
    DoNotMoveFolders = 268435456  'if set then the rule means that folders with this rule will be created on dest and moves will create 2 files and a delete action
  End Enum 'Rule_Flags2

  ''' <summary>
  ''' Skip through RestoreLatest (7 to 13) carry the same numbers as in Rule_DefTypes, so a direct
  ''' integer conversion between the two enums keeps their meaning. Mirror (1) converts to Copy, and
  ''' Rule_DefTypes 2 to 6 have no member here.
  ''' </summary>
  Public Enum Rule_Methods As Int16 'must match METHOD_UNKNOWN through METHOD_ROOT_RESTOREAVAIL in MMEnums.vb and instr(Success,)
    Unknown = 0
    Copy = 1
    Skip = 7
    Delete = 8
    Move = 9
    Compare = 10
    RestoreAll = 11
    RestoreDiff = 12
    RestoreLatest = 13
    'MaxIdx must match the last Idx in the list
    MaxIdx = 13
  End Enum 'Rule_Methods

  <Flags> Public Enum Rule_PermissionMaskEnum
    RuleCopyNoSecurity = 0
    RuleCopyPermissions = 1 'These must appear in the same left to right order as the security bits as socket packets are sent in this order
    RuleCopyAuditing = 2
    RuleCopyOwner = 4
    ''' <summary>
    ''' 7 is RuleCopyPermissions Or RuleCopyAuditing Or RuleCopyOwner, i.e. all three security parts
    ''' at once.
    ''' </summary>
    RuleCopyAllSecurityObj = &H7
  End Enum 'Rule_PermissionMaskEnum


  <Flags> Public Enum Schedule_Flags
    None = 0
    WasHeld = 1
    WasDone = 2
    Retry = 4
    InheritSecurity = 8
    AlertMissed = 16
    DailyTerm = 32       'if set then the schedule is terminated after each days run
    AnyServer = 64             'May be run on any server
    TraceJob = 128      'If set then trace the schedule actions 
    TraceWrap = 256      'if set then keep a cyclic trace log
    TraceIO = 512
    TraceJrnl = 1024
    TraceJrnlSkipped = 2048
    BlockLevel = 4096
    LockFiles = 8192
    TraceDriver = 16384
    WriteFileStatistics = 32768
    CancelCopiesAtIntervalEnd = 65536  'if a copy doesn't finish in the interval when it started then cancel it
    TraceDetails = 131072
    Held = 262144
    ClearLocks = 524288
    TraceTransHeaders = 1048576  'If set then trace the transaction headers for IO events (Trace Journal event info in combination with Trace IO Verbose logging)
    TraceMemory = 2097152
    RemoteStartScript = 134217728   'If set then there a start script that will run when the schedule starts, these remote scripts are triggered by the agent
    RemoteEndScript = 268435456    'If set then there an end script that will run when the schedule is complete, these remote scripts are triggered by the agent
    AutoSyncCluster = &H80000000    'value ours (the worker's, a bit the others leave free): the schedule keeps a cluster of roots in step, so its roots are monitored
  End Enum 'Schedule flags

  ''' <summary>
  ''' This is a plain enum, not Flags. FromStart Or FromEnd gives 3, which has no name here.
  ''' </summary>
  Public Enum Schedule_RepeatValues As Byte
    None = 0
    FromStart = 1      'if set then the repeated task starts from the schedule start
    FromEnd = 2      'if set then the repeated task starts from the schedule end
  End Enum 'Schedule_RepeatValues

  <Flags> Public Enum ServerFolder_Flags as Integer
    InheritSecurity = 1         'if set then the folders in the tree inherit security from the parent in the tree
    IsStatic = 2        'if set then the server folder tree is created by the user's desire
  End Enum

  ''' <summary>
  ''' Hubs through FileCatalystServers each have a matching ServerFolderId_ Guid above. UserDefined
  ''' (4) has none. As Byte limits values to 0 to 255.
  ''' </summary>
  Public Enum ServerFolder_Types As Byte
    Hubs = 1
    Servers = 2
    Workstations = 3
    UserDefined = 4
    StorageAccounts = 5
    AmazonAccounts = 6
    AzureAccounts = 7
    GoogleAccounts = 8
    FTPServers = 9
    FileCatalystServers = 10
  End Enum

  <Flags> Public Enum Server_Flags
    None = 0
    HubCanInitiateConnection = 1
    Workstation = 2        'If set then this server is a workstation
    CheckLicense = 4
    TraceAllJobsHub = 8    'Trace all jobs initiated by the local hub software to run on this client
    TraceAllJobsWrap = 16    'If Set, Copy Service Trace Logs will wrap when they switch logs
    DFS_Root = 32        'Let the Collect and Protect Server Service know we automatically found this DFS Root during the scan Process
    FTP = 64          'if set then this server's config allows FTP sessions from client machine jobs
    TraceAllJobsIO = 128    'If Set, only trace file level details if Trace All Jobs is true
    InheritSecurity = 256    'If Set, server will inherit its parents security.  Not used with Collect and Protect servers.
    LockingDriverInstalled = 512
    EndpointClient = 1024
    EndpointClientEnabled = 2048
    UseSQLWindowsAuth = 4096
    UseSQLAuth = 8192
    CompressTransmissions = 16384   'If set compress all data transmissions from this endpoint
    ForceUDPProtocol = 32768     'If set then when a client service connects to the Collect and Protect Server disable TCP protocol and basicHttpBinding handshaking and only accept UDP connections.
    BlockFileActions = 65536    'If true THEN ALL file modifying actions will be blocked regardless of client scheduling, rulesets, and rootpath flags
    TraceAllJobsJournal = 131072  'if set then trace the USN records returned in the record stream as well as the IO Events
    RequiresActivation = 8388608  'used to flag that a remote system must activate on startup
  End Enum 'Server_Flags

  <Flags> Public Enum Server_ServiceConfigsFlags As Integer
    None = 0
    TraceIO = 1
    TraceIOWrap = 2
    TraceJournal = 4
    TraceJournalWrap = 8
    TraceStatus = 16
    TraceStatusWrap = 32
    DiscoverOtherServices = 64  'Set if agent service should look for other services on other machines.  Cleared if only the local machine should find other services.
    Scheduler = 128
    TraceDriver = 256
    ImportedConfig = 512
    ManualAdd = 1024
    IsWorkstation = 2048
    TraceClientJob = 4096
    TraceClientIO = 8192
    TraceClientJournal = 16384
    TraceClientWrap = 32768
    TraceTrayApp = 65536
    TraceHubService = 131072       'This is used on the Hub Configuration Dialog to instruct the hub to trace the application level communication with the server
    TraceHubServiceWrap = 262144   'This is used on the Hub Configuration Dialog to instruct the hub to wrap when the USN create time has changed
    DisplayUACPrompt = 524288
    TraceIOForAllRuleSets = 1048576   'set if the IO tracing should be done on all rulesets
    TraceJournalForAllRuleSets = 2097152  'set if the USN tracing should be done on all rulesets
    ImportedConfigFile = 4194304  'set if the SureSync config.ini file was imported
    IncludeStandAloneJobs = 8388608  'set if the Job Control Service should query the client machine for direct MFT jobs
    ClientCreatesConnection = 16777216
    OpenHandlesOnLockedReplicaFiles = 33554432
    TraceTransmissionHeaders = 67108864
    ' The same flags under the names that the services' callers use.
    TraceIOService = TraceIO
    TraceIOServiceWrap = TraceIOWrap
    TraceJrnlService = TraceJournal
    TraceJrnlServiceWrap = TraceJournalWrap
    TraceStatusService = TraceStatus
    TraceStatusServiceWrap = TraceStatusWrap
    TraceServiceDriver = TraceDriver
    RunsScheduler = Scheduler
    TraceIOServiceForAllRuleSets = TraceIOForAllRuleSets
    TraceJournalServiceForAllRuleSets = TraceJournalForAllRuleSets
    ServiceFlag_AlwaysPromptUserForElevation = DisplayUACPrompt
    ' 024's name: the scheduler bit it sets in a configuration's Flags (LoadServersList reads 128)
    Flg_ScheduleSync = Scheduler
  End Enum 'Server_ServiceConfigsFlags

  <Flags> Public Enum SmtpProfile_Flags
    None = 0
    UseTLSEncryption = 1
  End Enum

  ''' <summary>
  ''' The numbers are not contiguous, since 3 has no member. CType(3S, StorageTypes) still succeeds
  ''' but yields an unnamed value.
  ''' </summary>
  Public Enum StorageTypes As Short
    WindowsFileSystem = 0   'Cannot be used in new applications (Obsolete)
    FTP = 1                 'Cannot be used in new applications (Obsolete)
    AzureBlob = 2           'Storage Type used in new applications for unstructured files and large, large files (up to 4.75TB of data)
    AzureTable = 4          'Storage Type used in new applications for structured, string based low volume data
    AzureFile = 5           'Storage Type used in new applications for smalling files less than 2GB and directoriesless than 8TB
    Amazon = 6              'Storage Type used in new applications for storing files in binary, base64 encoded format
    Google = 7               'Storage Type used in new applications for storing files in binary, base64 encoded format
    FileCatalyst = 8
  End Enum

  <Flags> Public Enum TestConnection_Options As Integer
    None = 0
    CreateDefaultIfNeeded = 1  'if set then create a default rootpath or bucket if needed
    ' 016's TestOutboundConnection: flag 1 of its Options, as its comment gives it (check only
    ' that the configuration is present).
    TestConfigurationOnly = 1
  End Enum

  Public Enum Tombstone_DeleteTypes as integer
    None = 0
    RootPath = 1
    Volume = 2
    RuleSet = 3
    Server = 4
  End Enum

  <Flags> Public Enum Tombstone_Flags as integer
    None = 0
  End Enum


  <Flags> Public Enum TriggerAction_Flags
    None = 0
    OnlyOnSuccess = 1    'If set then if the TriggerAction fails to execute successfully it terminates the triggers activities.
  End Enum

  <Flags> Public Enum TriggerAction_Flags2
    None = 0
  End Enum

  Public Enum TriggerAction_Types As Int16
    RunSchedule = 1
    RunScript = 2
  End Enum

  <Flags> Public Enum TriggerEventGroup_Flags
    None = 0
    ''' <summary>
    ''' These are two separate bits, so both can be set at once to give 3. This enum names no
    ''' meaning for that combination.
    ''' </summary>
    LogicalOR = 1             'If Set then LogicalOR the child events, if set then LogicalAND the child status, If neither is set then Sequential is assumed meaning that the previous event status is the input to the current event
    LogicalAND = 2
    InheritSecurity = 4
  End Enum

  <Flags> Public Enum TriggerEvent_Flags
    None = 0
    OnlyOnSuccess = 1
    LogicalNOT = 2
  End Enum

  Public Enum TriggerEvent_TriggerEventTypes As Int16
    ScheduleComplete = 1
    RootFullySyncd = 2
    TriggerSatisfied = 3
    TriggerActionCompleted = 4
    FileChanged = 5
    EventGroup = 6
  End Enum

  <Flags> Public Enum Trigger_Flags
    None = 0
    InheritSecurity = 1
  End Enum

  Public Enum Trigger_Types As Int16
    None = 0
  End Enum

  <Flags> Public Enum Volume_Flags
    None = 0
    NTFS = 1
    ReFS = 2
    UnexpectedVolumeChange = 8  'Set when the USN created date changes but the VolumeSerialNumber and label do not
    SupportsStreams = 16       'If set then volume supports named data streams
    SupportsEncryption = 32   'If set then data files can be Encrypted on volume
    UsesLocalTimeZones = 64   'If set then file COPIES are based on local time zone
    SupportsPersistantACLs = 128
    VolumeIsBeingDeleted = 256
  End Enum

End Class
End Namespace
