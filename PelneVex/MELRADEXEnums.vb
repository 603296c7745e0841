' The members of MELRADEXEnums that the contracts
' library's data carry, as their callers name them; the rest of MELRADEXEnums is the base's.
Namespace Global.PelneVex
Partial Public Class MELRADEXEnums
  Public Enum PropertyPageTypes As Integer
    Uninitialized = 0
    CaseSettings
    ComService
    Continuous
    eFolderStatus
    eJobGroupStatus
    eJobStatus
    eMonitorInterval
    eSchedule
    eTaskStatus
    Execute
    FasterReplacements
    RelationDefn
    Schedule
    Server
  End Enum
  ' The bits that the agent's /TA switch sets (TraceIOSvc, TraceJournal) lie below bit 31: the
  ' file-IO service converts its trace flags with CInt.
  <Flags> Public Enum LogDetailLevels As Long
    None = 0
    ClientIrp = &H1L
    ClientServer = &H2L
    DateAttrib = &H4L
    DebugTrace = &H8L
    Driver = &H40000000000L
    Errors = &H80000000000L
    Full = &H40L
    InternalStatus = &H80L
    IODetail = &H100L
    ItemStatus = &H200L
    JobLogDetail = &H400L
    JournalDetail = &H800L
    JournalSkips = &H1000L
    ldConnStatus = &H2000L
    ldTraceFunctionCalls = &H4000L
    ldTraceMemoryStats = &H8000L
    ldTraceReqRsp = &H10000L
    LockDetail = &H20000L
    LockFiles = &H40000L
    logDeamon = &H80000L
    logDetail = &H100000L
    logMemory = &H200000L
    logQMgr = &H400000L
    logService = &H800000L
    logWriteMsgs = &H1000000L
    Memory = &H2000000L
    MemoryStats = &H4000000L
    MetadataStats = &H8000000L
    Minutia = &H10000000L
    NetworkTraffic = &H20000000L
    ReceiveHeadersDetail = &H40000000L
    Records = &H80000000L
    SecurityDescriptors = &H100000000L
    SendHeadersDetail = &H200000000L
    Service = &H400000000L
    ServiceLogging = &H800000000L
    SizesSerializedIO = &H1000000000L
    SnapDirs = &H2000000000L
    System = &H4000000000L
    TextLog = &H8000000000L
    TextLog31 = &H10000000000L
    Timing = &H20000000000L
    TraceIOSvc = &H10L
    TraceJournal = &H20L
    TraceMemory = &H100000000000L
    TraceServiceIO = &H200000000000L
    TraceTransStarts = &H400000000000L
    TraceTransStopped = &H800000000000L
    TraceULMFS = &H1000000000000L
    UseIndividualJobLogFiles = &H2000000000000L
  End Enum
  <Flags> Public Enum PermissionGrantedFlags As Integer
    None = 0
    Administer = &H1
    AllowAdministerCancel = &H2
    AllowAdministerDelete = &H4
    AllowAdministerHold = &H8
    AllowAdministerResume = &H10
    AllowAdministerSuspend = &H20
    ' The status hub's names of the same grants: viewing a job (View), its status details
    ' (ViewDetails) and administering it (Administer); JobPermissions grants View and
    ' ViewDetails where no permission table applies, and the hub sends status on CanStatusObject.
    CanAdminObject = Administer
    CanCreateObject = &H80
    CanRunObject = &H100
    CanStatusObject = ViewDetails
    CanViewObject = View
    DenyAdminister = &H800
    DenyAdministerCancel = &H1000
    DenyAdministerHold = &H2000
    DenyAdministerSuspend = &H4000
    DenyView = &H8000
    DenyViewDetails = &H10000
    DisplayJobs = &H20000
    eCanBrowseFolders = &H40000
    eCanCancelSyncsB = &H80000
    Enable = &H100000
    eRequestTimedOut = &H200000
    FullControl = &H400000
    OverrideAdd = &H800000
    OverrideDelete = &H1000000
    Read = &H2000000
    View = &H4000000
    ViewDetails = &H8000000
    Write = &H10000000
  End Enum
  ''' <summary>
  ''' Security.Permissions (027): the allow bits are those of PermissionGrantedFlags, so one
  ''' value serves a security row and a granted set; the deny bits lie below them.
  ''' </summary>
  <Flags> Public Enum Permissions_ As Integer
    DenyEnable = &H1
    DenyRead = &H2
    DenyWrite = &H4
    DenyFullControl = &H8
    DenyOverrideAdd = &H10
    DenyOverrideDelete = &H20
    Enable = PermissionGrantedFlags.Enable
    Read = PermissionGrantedFlags.Read
    Write = PermissionGrantedFlags.Write
    FullControl = PermissionGrantedFlags.FullControl
    OverrideAdd = PermissionGrantedFlags.OverrideAdd
    OverrideDelete = PermissionGrantedFlags.OverrideDelete
  End Enum
  Public Enum JobObjectStatus As Integer
    Unknown = 0
    Active
    Busy
    Canceled
    CancelledByClient
    CancelledByScheduler
    Delayed
    eActivated
    eDeactivated
    eNotSet
    [Error]
    Idle
    Manual
    OnHold
    Paused
    Qualified
    Queued
    Ready
    Running
    Stopping
    Waiting
    Warning
  End Enum
End Class
End Namespace
