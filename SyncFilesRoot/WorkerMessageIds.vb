' The names of the worker's messages (SPI_Msg numbers) as its callers give them. The message
' texts are hidden and not in the repo, so the numbers are those of the declaration order
' (SPI_Msg gives "Undefined Msg: N" for each).
Friend Enum SyncFilesMsgId
    ''' <summary>
    ''' Members take no explicit values, so BackupCanceled is 0 and each later member is one more,
    ''' ending with StartInitTask_JobTerminated at 35. Inserting, removing or reordering a member
    ''' shifts the number of every member after it.
    ''' </summary>
    BackupCanceled
    BackupCanceledByCmt2
    BackupCancelManual
    BackupComplete
    BackupDuration
    BackupFailure
    BackupStatsBetweenErrors
    BackupStatsBetweenFiles
    BackupStatsBetweenFolders
    BackupStatsFiles
    BackupStatsFolders
    BackupStatsFolders2
    BackupStatsFullScan
    BackupStatsWarnings
    DeleteOldPreviews
    JobInitError
    JobNoLongerExists
    JobRetryScheduled
    JobStatsFiles
    JobStatsFolders
    JobStatsWarnings
    LoadRelations
    LoadRemoteExecuteScriptError
    LoadRemoteExecuteScriptError2
    LoadRemoteExecuteScripts
    LoadScript
    LoadScriptFailure
    PreviewCompleted
    ScheduleNoLongerExists
    ScriptDescriptionMonEnd
    ScriptDescriptionMonStart
    ScriptExecutionFailure
    SqlSchedNoPrimarySched
    StartInitTask_Job
    StartInitTask_JobCompleted
    StartInitTask_JobTerminated
End Enum

''' <summary>
''' These are numbered from 0 in declaration order as well, so
''' eFile_VolumeInfoFailedNoBackupPrivilige is 0 and eServiceFileIOError is 8.
''' </summary>
Friend Enum ServiceSpiMsgNums
    eFile_VolumeInfoFailedNoBackupPrivilige
    eFileIO_InvalidVolumeInfo
    eFileIOErr_UnrecoverableJournalError
    eFileIOErr_UnrecoverableVolumeInfoError
    eFileIOError_GetVolumeInfoFailed
    eFileIOError_InternalLogic
    eFileIOError_JournalResized
    eFileIOError_MonRequestFailed
    eServiceFileIOError
End Enum

''' <summary>
''' ActivationRequired is 0 and NotProtect is 6. A new member keeps the existing numbers only if it
''' is added at the end.
''' </summary>
Friend Enum MsgIds
    ActivationRequired
    NoAgentPro
    NoServerPro
    NotActivated
    NotActivatedProduct
    NotActivatedProtect
    NotProtect
End Enum

''' <summary>
''' The five members run from 0 for eErrorInSubfolderUnCatLo to 4 for
''' eRequeueInsuffientPathsRetryIs15Min.
''' </summary>
Friend Enum eMELRADEX_MsgID
    eErrorInSubfolderUnCatLo
    eErrorInSubfolderUnCatUp
    eExceptionRaised
    eRequeueDueToRestartPaths
    eRequeueInsuffientPathsRetryIs15Min
End Enum

''' <summary>
''' Msg_ErrFailedConnectToScheduler is 0 and MsgSyncBeginStep is 15, the sixteenth member.
''' </summary>
Friend Enum MsgName
    Msg_ErrFailedConnectToScheduler
    Msg_For
    Msg_In_timespan
    Msg_InOver24Hours
    Msg_Legacy_CommandLine
    Msg_n0_OpenRetries
    Msg_nr0_CopyRetries
    Msg_OneCopyRetry
    Msg_OneOpenRetry
    MsgErrFailedSendStatus
    MsgErrRootNotConnectedSyntax
    MsgJobCanceled
    MsgJobSyncCompleted
    MsgScanFolderItemsLoaded
    MsgStallPreview
    MsgSyncBeginStep
End Enum

''' <summary>
''' The single member is 0.
''' </summary>
Friend Enum SyncWErrorMsgs
    SyncW_ScheduleNoLongerExists
End Enum

''' <summary>
''' srNoEncryptDest is 0 and srSkipped is 3.
''' </summary>
Friend Enum ResStrId
    srNoEncryptDest
    srNoEncrypted
    srNotSupp
    srSkipped
End Enum

''' <summary>
''' MonitorMarkedAsOnHoldStatus is 0 and NoMonitoredFolders is 1.
''' </summary>
Friend Enum SyncQMgrMsgId
    MonitorMarkedAsOnHoldStatus
    NoMonitoredFolders
End Enum

''' <summary>
''' ISYSRecoverJournalWork is 0 and MOAdminComStart is 1.
''' </summary>
Friend Enum StatusMsg
    ISYSRecoverJournalWork
    MOAdminComStart
End Enum

' The scan and queue messages the worker names by constant (numbered in declaration order too).
Friend Module SyncWatchMsgIds
    ''' <summary>
    ''' Unlike the enums, these numbers are written out by hand and run from 0 to 20 without gaps.
    ''' Adding a constant in the middle means renumbering every later one yourself, or two names
    ''' will share a number.
    ''' </summary>
    Friend Const iSPI_Any_Scan_Timer_Expired As Integer = 0
    Friend Const iSPI_Changed_During_Processing As Integer = 1
    Friend Const iSPI_Checkpoint_Scheduled As Integer = 2
    Friend Const iSPI_Checksum_Timer_Expired As Integer = 3
    Friend Const iSPI_Completed_Scan As Integer = 4
    Friend Const iSPI_Completed_The_Folder_Scan As Integer = 5
    Friend Const iSPI_Error_Retry As Integer = 6
    Friend Const iSPI_First_Full_Scan_of_Monitor As Integer = 7
    Friend Const iSPI_Full_Scan_Requested_By_SureVerify As Integer = 8
    Friend Const iSPI_Full_Scan_Timer_Expired As Integer = 9
    Friend Const iSPI_Initializing_Folder_Monitor As Integer = 10
    Friend Const iSPI_LastEvent_Timer_Expired As Integer = 11
    Friend Const iSPI_Logging_Changes_Immediately As Integer = 12
    Friend Const iSPI_Monitor_Timer_Expired As Integer = 13
    Friend Const iSPI_Needs_Rescan As Integer = 14
    Friend Const iSPI_No_Events_Found_in_Log As Integer = 15
    Friend Const iSPI_OverDue_Full_Scan As Integer = 16
    Friend Const iSPI_Path_Lost_During_File_Task As Integer = 17
    Friend Const iSPI_Source_Scan_Timer_Expired As Integer = 18
    Friend Const iSPI_SQL_Monitor_Disabled_MissingTargetPaths As Integer = 19
    Friend Const iSPI_Starting_Folder_Scan As Integer = 20
End Module

' The root path's messages: each name carries its SPI_Msg number.
Friend Module RootPathMsgIds
    ''' <summary>
    ''' The values have gaps and are not in sequence, and each name repeats its own number. A
    ''' changed value must therefore be changed in its name too, or the two will disagree.
    ''' </summary>
    Friend Const SM_RootPathObject524_CreateNewRootPath As Integer = 524
    Friend Const SM_RootPathObj1618_ReconnectFailedKeepTrying As Integer = 1618
    Friend Const SM_RootPathObjects2438_AccessIsVoidedOnThisComputer As Integer = 2438
    Friend Const SM_RootPathObject4461_CannotCreateRootPath As Integer = 4461
    Friend Const SM_RootPathObjects4462_RootPathDoesNotExist As Integer = 4462
    Friend Const SM_RootPathObj6154_NotAccessibleSkipping As Integer = 6154
    Friend Const SM_RootPathObjects6686_CannotValidatePath As Integer = 6686
End Module

''' <summary>
''' LockReleaseErr is 0, MigrateErrShareClear is 1 and SureSyncErrCont is 2.
''' </summary>
Friend Enum SPIE
    LockReleaseErr
    MigrateErrShareClear
    SureSyncErrCont
End Enum
