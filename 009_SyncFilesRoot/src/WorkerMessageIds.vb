' Added by the worker helper: the names of the worker's messages (SPI_Msg numbers) as its callers
' give them. The message texts are hidden and not in the repo, so the numbers are those of the
' declaration order (SPI_Msg gives "Undefined Msg: N" for each).
Friend Enum SyncFilesMsgId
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

Friend Enum MsgIds
    ActivationRequired
    NoAgentPro
    NoServerPro
    NotActivated
    NotActivatedProduct
    NotActivatedProtect
    NotProtect
End Enum

Friend Enum eMELRADEX_MsgID
    eErrorInSubfolderUnCatLo
    eErrorInSubfolderUnCatUp
    eExceptionRaised
    eRequeueDueToRestartPaths
    eRequeueInsuffientPathsRetryIs15Min
End Enum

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

Friend Enum SyncWErrorMsgs
    SyncW_ScheduleNoLongerExists
End Enum

Friend Enum ResStrId
    srNoEncryptDest
    srNoEncrypted
    srNotSupp
    srSkipped
End Enum

Friend Enum SyncQMgrMsgId
    MonitorMarkedAsOnHoldStatus
    NoMonitoredFolders
End Enum

Friend Enum StatusMsg
    ISYSRecoverJournalWork
    MOAdminComStart
End Enum
