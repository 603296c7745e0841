' Added by the journal helper (issue 10): the members of MELRADEXEnums that 018 ZennoRio (the
' journal service) and 021 ObleRen (the status monitor) name: the Win32 flag sets that 018 passes
' to CreateFile (beside AccessFlags), with Windows' values; the journal service's bits of ServiceConfigsFlags; the
' kinds of job rows of the status monitor.
Namespace Global.PelneVex
Partial Public Class MELRADEXEnums
  <Flags> Public Enum ShareFlags As Integer
    FILE_SHARE_READ = &H1
    FILE_SHARE_WRITE = &H2
    FILE_SHARE_DELETE = &H4
  End Enum
  Public Enum CreationFlags As Integer
    OPEN_EXISTING = 3
  End Enum
  <Flags> Public Enum FileAttributes As Integer
    BACKUP_SEMANTICS = &H2000000
    OVERLAPPED = &H40000000
  End Enum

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

  ''' <summary>Trace argument of MELRADEX_RoutinePush: -2 traces the routine as its caller is traced.</summary>
  Public Enum eFCNProtectionLevels As Integer
    Preserve_Err = -2
  End Enum

  ''' <summary>The kind of object a status row stands for (JobStatusItem.JobType).</summary>
  Public Enum SyncObjectTypes As Integer
    eNone = 0
    eSSConfig = 1
    eMFTConfig = 2
    eGroup = 3
    eRollupJob = 4
    eRestore = 5
  End Enum
End Class
End Namespace
