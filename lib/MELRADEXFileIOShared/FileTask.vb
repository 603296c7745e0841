Imports DorleTra

' Requests of the file-IO service (016/017 FileIOService, FileTask) and the paths they act on.

''' <summary>A request to the file-IO service: one action (FileAction) over a set of paths.</summary>
<DataContract(), KnownType(GetType(FileBuffer))> Partial Public Class FileTaskRequest
    Implements IDisposable, IComparable(Of FileTaskRequest)

    Public Enum ActionRequests As Integer
        ActionResult
        Add
        AddItem
        AddItemWithAlt
        AddRootPath
        AddSQLImage
        AddSubfolder
        Append
        ArchiveCopy
        ArchiveCreate
        ArchiveMove
        BackupFile
        CREATE_ARCH_FOLDER
        CancelJob
        CancelJobTasks
        CancelRequest
        CloseCopyErrorFile
        Copy
        CopyBlock
        CopyBlockComplete
        CopyBlockError
        CopyCancel
        CopyClose
        CopyFileBlock
        CopyFileReplaceExisting
        CopyFiles
        CopyFilesReverse
        CopyToNetwork
        ' A folder that ThinBackups makes (its backup root) is the service's Create_File_Dest of a
        ' folder; the members after it keep their numbers.
        CreateFolder = Create_File_Dest
        CreateOrUpdate = CopyToNetwork + 2
        CreateUpdateFile
        Delete
        ' The worker's deletes of one file (ThinBackups, an archive root's versions) are the
        ' service's Delete_File; the members after them keep their own numbers.
        DeleteFile = Delete_File
        DeleteFiles = Delete + 2
        DeleteFolder
        Delete_Tempfiles
        DeltaBlock
        DeltaCopyRequest
        DeltaRequestError
        DestinationByteRequestError
        DestinationTaskRestarted
        DirectoryScan
        ExecuteEndingScript
        ExecuteScript
        ExecuteScriptEx
        FileBlockWrite
        FileCopy
        FileCopyDelta
        FileDeleteFinal
        FileForwardingRequest
        FileOperationDeleteOrphans
        FileRestoreDelete
        FileSetAttributes
        FileWriteBlock
        FolderCreate
        FolderSecurityChanged
        GetVolumeInfo
        IsFileAlreadyOnFile
        Journal
        JournalEvent
        JrnlWork
        ListDirectory
        ListFilesForDetails
        MapAccessName
        MkDir
        ModifyItem
        ModifyItemForceMirror
        MoveResult
        PassThrough
        PauseDestCopyBlockSend
        PauseMigration
        PostCopyBlockError
        QueuePowerMode
        ReSendFileBlock
        RemoveFolderSQL
        ' The worker's delete of an item (its completion case for a file or folder removed) is the
        ' service's Delete_File; the members after it keep their numbers.
        RemoveItem = Delete_File
        RemoveSubfolder = RemoveFolderSQL + 2
        RenameFile
        RenameFiles
        RenameFolder
        ReplOnDemand
        RequestBytesFromSource
        RequestForFileBlockResend
        Request_Script
        Request_StartScript
        ResumeDestCopyBlockSend
        ResumeMigration
        RouteRequest
        SPI_FileAction_Browse
        SPI_FileAction_Delete = Delete_File
        SQLBackup = SPI_FileAction_Browse + 2
        SQLDBackup
        SQLDBackupGetMedia
        SQLDBackupIsFinished
        SQLDBackupVerifyHeader
        SQLDDropDatabase
        SQLDGetDriveInfo
        SQLDRestore
        SQLDTransactionLogBackup
        SQLRestore
        SQLRestoreFile
        ScanRel
        SetAttr
        ShellDelete
        SyncFolderContent
        Synchronize
        TouchItem
        TrimTempFiles
        UnDelete
        UndoDeleteFolder
        Unload
        UpdateArchvSec
        WriteData
        actionCreateDir
        actionDeleteToArchive
        actionMove
        actionSkip
        actionSkipArchive
        eCancelTask
        eCopyWithHash
        eProcessSQLLog
        eScanFile
        eSqlCreateBackup
        eValidateDir
        eValidateRename
        eValidateRenameCopy
        file_Request_DestDeleteAtCopyError
        file_Request_DestTransfer
        ConnectPath
        DisconnectPath
        ' The file-IO service's actions (016/017).
        Alter_File_Dest
        ArchiveAlter
        ArchiveAppend
        ArchiveDelete
        ArchiveDeleteMFT
        CloseFiles
        Close_Files
        Compare_File_Dest
        CopyFile_Dest
        CopyFile_Request
        Copy_Request_Response
        Create_File_Dest
        Delete_File
        DeltaFile_Dest
        DeltaFile_PrepareToCopy
        DeltaFile_Seed
        FileExists
        FileUtility
        ' One request under two names: FileTask dispatches FindData, the service's queue logs in for
        ' it as ListDirectory (and for VolumeInfo as GetVolumeInfo); the members after each keep
        ' their numbers.
        FindData = ListDirectory
        FolderExists = FileUtility + 2
        OpenFiles
        PathInfo
        RefreshConfig
        Rename_File
        SendFolder
        ServerInfo
        VolumeInfo = GetVolumeInfo
        WriteBlockResponse = ServerInfo + 2
        WriteFileBlockInfo
        ' 009's names (the worker)
        GenericCopy = Copy
        ' The worker's validated deletes and archive requests (SyncFiles.QueueActions), numbered on;
        ' its delete of an item deleted from the source (a mirror's) is RemoveItem.
        eDeleteRequest = RemoveItem
        eDeleteDestinationRequest = WriteFileBlockInfo + 2
        eValidateArchive
        eValidateArchiveVer
        eValidateReplica
        ' One request under two names: the worker's SQL protection steps (JobItem.GetNextSQLEvent)
        ' send the database's backup and restore that FileTask dispatches as SqlBackup/SqlRestore.
        SQLBackupDb = SQLBackup
        SQLRestoreDb = SQLRestore
        ' The open of a copy's destinations on another computer, as FileTask.OpenFile names it (it
        ' makes that copy's CopyBlockTask); the copy sends it as OpenFiles.
        Transceive = OpenFiles
        ' The worker's requests under the names of the service's routines that carry them out: a
        ' folder's existence (DirExists' Select_) and a copy from the source path to the destinations
        ' to act on (QueueActions' eValidateCopy, and eValidateCopyDir when the rule's source copies),
        ' which the worker takes back as a completed CopyFile (ProcessCompletedFileTask).
        Select_ = FolderExists
        eValidateCopy = CopyFile_Dest
        eValidateCopyDir = CopyFile_Dest
        CopyFile = CopyFile_Dest
        ' A journal item the queue manager handed out (GetJrnlWork marks it JrnlWork), which the
        ' worker releases when its processing ends (SyncWatch.ProcessQueue).
        WaitForNotify = JrnlWork
        WaitForScanNotify = JrnlWork
        ' A preview's row keeps the request QueueActions made (WritePreviewRecord stores its
        ' FileAction), which the run from the preview reads back (QueueWorkFromPreview) and queues
        ' again: a copy, a delete, a rename.
        actionCopy = eValidateCopy
        actionDelete = eDeleteRequest
        actionRename = eValidateRename
    End Enum

    <Flags()> Public Enum FileActionsFlags As Long
        Actions = &H1L
        COLLISION_CHECK = &H2L
        DelayFolderCreate = &H4L
        DontScan = &H8L
        ForceMasterDirectory = &H40L
        HISTORY_USED = &H80L
        IGNORE_UNC_ROOTS = &H100L
        IsDeleted = &H200L
        Mismatch = &H400L
        PENDING = &H800L
        RULE_NO_DEST_ACT = &H1000L
        RuleParent = &H2000L
        SUCCESS = &H4000L
        SessionPathsExplicit = &H8000L
        TempAction = &H10000L
        UnNestDir = &H20000L
        VerifyBackupDelete = &H40000L
        eLooksLikeCopy = &H80000L
        scActnArchiveVersion = &H100000L
        scActnArchiveWithAttr = &H200000L
        scRequestActionNextLevel = &H400000L
        eOneFileOnly = &H800000L
        ' The worker's scan (RootPathItem.ReadItem) keeps the rule test's two answers for a folder
        ' under these names: a parent of a rule's folder, and a folder whose contents the rule
        ' takes (RuleSet.ProcessFile's IsParentDir and UnNestDir), which SyncFiles.ProcessFolderEntry
        ' reads back as RuleParent and UnNestDir.
        FAF_RecurseDelete = RuleParent
        FAF_RecursePurge = UnNestDir
    End Enum

    <Flags()> Public Enum FileTaskRequestFlags As Integer
        QueueImmediately = &H1
        TaskNeedsLock = &H2
    End Enum

    ' Flags take one bit each (bits 0-47 and 57-62); the scan reason (bits 48-51) and the queued
    ' event (bits 52-56) are numbers in their own fields, read through their masks. There are more
    ' flag names than bits: the names that no caller tests bitwise share the last bit (with
    ' ActionFlags.ForceFileCopyBlockServiceCallback), and LockHeld is FileLockHeld's shorter name.
    <Flags()> Public Enum RequestFlags As Long
        None = 0
        eNone = 0
        AlwaysCopyFromBeginning = &H1L
        ApplyBackupTimesToSource = &H2L
        Archived = &H4L
        Attributes = &H8L
        CheckPointGetRequests = &H10L
        ConsiderDeletedFiles = &H20L
        CopyBlockError = &H40L
        CopyWithPrompting = &H80L
        CreateHash1 = &H100L
        CreateHash2 = &H200L
        DeleteFiles = &H400L
        DisableExceptionLogging = &H800L
        DontSaveHistory = &H1000L
        eFirstUse = &H2000L
        eIncludeDirectories = &H4000L
        eMonitorDir = &H8000L
        eMustScanRel = &H10000L
        eSilencedConsole = &H20000L
        ExplicitActionType = &H40000L
        FileCopyActive = &H80000L
        FileLockHeld = &H100000L
        FromSnapshotCreate = &H200000L
        HasDelayedLocalAction = &H400000L
        HasFilesDelayedForCopyThrottle = &H800000L
        HasPendingLockClose = &H1000000L
        IncludeSharedFiles = &H2000000L
        IsAbortRequest = &H4000000L
        IsMultiVolume = &H8000000L
        ''' <summary>The trigger came from the journal's request monitor (the worker's; value ours, a free bit).</summary>
        FromRequestMonitor = &H10000000L
        LockHeld = FileLockHeld
        NoRequestAutoSplit = &H20000000L
        OpenReparsePoint = &H40000000L
        PathDroppedDuringProcessing = &H80000000L
        PrismProtection = &H100000000L
        ReadyForNextAction = &H200000000L
        ReceiveFileBlock_Paused = &H400000000L
        ReplaceExistingDestination = &H800000000L
        RequestForwarded = &H1000000000L
        RequestorCallback = &H2000000000L
        ReQueueAsFull = &H4000000000L
        ResponsePending = &H8000000000L
        ReverseActionOverride = &H10000000000L
        RootPathsOffline = &H20000000000L
        SnapshotCreate = &H40000000000L
        SourceFileIsLocked = &H80000000000L
        SourcePathIsPrimaryDest = &H100000000000L
        SplitItemRequest = &H200000000000L
        SQLAuthenticationCancel = &H400000000000L
        SuperOpenRequest = &H800000000000L
        Test_Locks = &H200000000000000L
        Tested_Open_File = &H400000000000000L
        WaitForSQLTransBackup = &H800000000000000L
        WriteDataByPassOpen = &H1000000000000000L
        AdvOpenFileRetry = &H2000000000000000L
        AnySourceTimerExpired = &H4000000000000000L
        ArchiveThinningRequest = &H4000000000000000L
        BackupRootThin = &H4000000000000000L
        ChangedDuringProcessing = &H4000000000000000L
        CheckpointTimerExpired = &H4000000000000000L
        DeleteHasNoFlagUpdate = &H4000000000000000L
        Encrypted = &H4000000000000000L
        ErrorRetry = &H4000000000000000L
        eScanForAnyChanges = &H4000000000000000L
        FileSizeRetryTimerExpired = &H4000000000000000L
        FilesNotReady = &H4000000000000000L
        FolderChangedDuringProcessing = &H4000000000000000L
        FolderDelete = &H4000000000000000L
        FolderModeChange = &H4000000000000000L
        FolderTruncateDelete = &H4000000000000000L
        FolderTruncateDeleteScan = &H4000000000000000L
        FullScanExpired = &H4000000000000000L
        JrnlScanForced = &H4000000000000000L
        LastEventTimerExpired = &H4000000000000000L
        ModeChangeScan = &H4000000000000000L
        MonitorExpired = &H4000000000000000L
        OpenFileRetryTimerExpired = &H4000000000000000L
        OverDue = &H4000000000000000L
        PickupPrevFailedTask = &H4000000000000000L
        Planner_Control = &H4000000000000000L
        RequestedScan = &H4000000000000000L
        ResumeTruncateDelete = &H4000000000000000L
        RetryPath = &H4000000000000000L
        RetryTimerExpired = &H4000000000000000L
        SourceChecksumTimer = &H4000000000000000L
        SourceTimerExpired = &H4000000000000000L
        VerifyHashDeleteBadToo = &H4000000000000000L
        ScanReasonChangeNoUSN = &H1000000000000L
        ScanReasonFirstUse = &H2000000000000L
        ScanReasonJournalDampRange = &H3000000000000L
        ScanReasonJournalTooDamp = &H4000000000000L
        ScanReasonMightHaveMissedEvents = &H5000000000000L
        ScanReasonNameChangeFolder = &H6000000000000L
        ScanReasonNoJournal = &H7000000000000L
        ScanReasonNormal = &H8000000000000L
        ScanReasonNotEnoughHistory = &H9000000000000L
        ScanReasonRuleType = &HA000000000000L
        ScanReasonScanEfficientSmallReads = &HB000000000000L
        ScanReasonScanFirstUseNewJournal = &HC000000000000L
        ScanReasonScanOutsideLocation = &HD000000000000L
        ScanReasonThinningArchive = &HE000000000000L
        ScanReasonTypeIsPreview = &HF000000000000L
        RequestScanReasonMask = &HF000000000000L
        AllScanReasons = RequestScanReasonMask
        Scan_Reason = RequestScanReasonMask
        EventQueued_ActiveWatchCycle = &H10000000000000L
        EventQueued_ArchiveVersionsChanged = &H20000000000000L
        EventQueued_BackupFailed = &H30000000000000L
        EventQueued_DependentAction = &H40000000000000L
        EventQueued_EventFilterLost = &H50000000000000L
        EventQueued_FolderMissing = &H60000000000000L
        EventQueued_FolderModified = &H70000000000000L
        EventQueued_FolderSkipped = &H80000000000000L
        EventQueued_JournalLost = &H90000000000000L
        EventQueued_JournalMissing = &HA0000000000000L
        EventQueued_JournalUnwanted = &HB0000000000000L
        EventQueued_JournalWrapped = &HC0000000000000L
        EventQueued_LockConflict = &HD0000000000000L
        EventQueued_MakeFullSyncCopy = &HE0000000000000L
        EventQueued_NewJob = &HF0000000000000L
        EventQueued_NewSourceRoot = &H100000000000000L
        EventQueued_RescanArchiveThin = &H110000000000000L
        EventQueued_RescanGroupArchiveVersion = &H120000000000000L
        EventQueued_RescanSourceFolder = &H130000000000000L
        EventQueued_RescanThinBackups = &H140000000000000L
        EventQueued_RootPathRecovered = &H150000000000000L
        EventQueued_ScheduledScan = &H160000000000000L
        EventQueued_SecurityChanged = &H170000000000000L
        EventQueued_UserRequest = &H180000000000000L
        AnyEventQueuedMask = &H1F0000000000000L
    End Enum

    ''' <summary>The queue manager's name for a bit of Flags.</summary>
    <Flags()> Public Enum Flagged As Long
        None = 0
        CollisionCopyOnFromside = &H2000000000000000L
    End Enum

    <Flags()> Public Enum MELRADEX_Action_Request_Flags As Long
        None = 0
        eMELRADEX_SourceDirPurgeEnabled = &H1000000000000L
        eMELRADEX_SourceDirPurgeIfOriginalEntry = &H2000000000000L
    End Enum

    ''' <summary>The file-IO service's name for a bit of Flags.</summary>
    <Flags()> Public Enum ActionFlags As Long
        None = 0
        ForceFileCopyBlockServiceCallback = &H4000000000000000L
        ForceConnection = &H10000000L
        ' the file-IO service's (016/017)
        PassThrough = &H2L
    End Enum

    <Flags()> Public Enum FTRFlags
        None = 0
        LockFile = &H1
    End Enum

    ''' <summary>Bytes a serialized request takes besides its buffers' data.</summary>
    Public Const SerializedOverheadSize As Integer = 4096

    <DataMember()> Public RequestId As Guid
    <DataMember()> Public ParentRequestId As Guid
    <DataMember()> Public RequestOrder As Integer
    <DataMember()> Public RelationId As Integer
    <DataMember()> Public JobId As Guid
    <DataMember()> Public JobDisplayId As String
    <DataMember()> Public SourceId As Guid
    <DataMember()> Public RootIndex As Integer
    <DataMember()> Public RootPath As String
    <DataMember()> Public Subfolder As String
    <DataMember()> Public PrimaryFileName As String
    <DataMember()> Public IsFolder As Boolean
    <DataMember()> Public Rules As MonitorRule()
    <DataMember()> Public StartUSN As Long
    <DataMember()> Public StopUSN As Long
    <DataMember()> Public StartJournalId As Long
    <DataMember()> Public FileAction As ActionRequests
    <DataMember()> Public ForwardedFileAction As ActionRequests
    <DataMember()> Public Flags As RequestFlags
    <DataMember()> Public FileActnFlags As FileActionsFlags
    <DataMember()> Public TaskFlags As FileTaskRequestFlags
    <DataMember()> Public ActionPaths() As ActionPath
    <DataMember()> Public SourcePathIdx As Integer
    ''' <summary>The path whose change triggered the request; a request that names none (the worker's
    ''' queued scans) has the first, which 028's QueueJrnlWork reads for every journal item.</summary>
    <DataMember()> Public TriggerPathIdx As Integer
    <DataMember()> Public Buffer As FileBuffer
    <DataMember()> Public FileBuffers As List(Of FileBuffer)
    <DataMember()> Public ComServerName As String
    <DataMember()> Public ComServiceAccessName As String
    <DataMember()> Public OriginComServerName As String
    <DataMember()> Public OriginFileTaskId As Guid
    <DataMember()> Public DestinationFileTaskId As Guid
    <DataMember()> Public AgentReg1 As String
    <DataMember()> Public AgentReg2 As String
    <DataMember()> Public AgentCompressLevel As Integer
    <DataMember()> Public MaxNetLoad As Integer
    <DataMember()> Public PeakBandwidth As Integer
    <DataMember()> Public MaxDataBlocksize As Integer
    <DataMember()> Public WhenCreated As DateTime = DateTime.UtcNow
    <DataMember()> Public WhenToProcess As DateTime
    <DataMember()> Public TaskQueueTime As DateTime
    <DataMember()> Public TaskStartTime As DateTime
    <DataMember()> Public TaskFinishTime As DateTime
    <DataMember()> Public ViaServiceBus As Boolean
    <DataMember()> Public UseUdpTransport As Boolean
    <DataMember()> Public OriginServiceAccessName As String
    <DataMember()> Public DeltaRequest As DeltaRequest
    <DataMember()> Public FindData As MELRADEXFindData
    <DataMember()> Public VolumeInfo As MELRADEXVolumeInfoData
    ''' <summary>A PathInfo request's path: what the file-IO service finds of it comes back in it.</summary>
    <DataMember()> Public PathInfo As MELRADEXPathInfo
    ''' <summary>A ServerInfo request's server (ServerName): the file-IO service fills in the rest.</summary>
    <DataMember()> Public ServerInfo As ServerInfo
    ''' <summary>The file-IO service's job and service objects of this request (stay on this side).</summary>
    <IgnoreDataMember()> Public JobState As Object
    <IgnoreDataMember()> Public ServiceItem As Object
    ''' <summary>The last RequestOrder handed out (the service numbers requests in arrival order).</summary>
    Public Shared s_RequestOrder As Integer
    ' The worker's queue (028, 009): where the request stands in the journal and scan queues.
    <DataMember()> Public IdxRel As Integer
    <DataMember()> Public QID As Guid
    <DataMember()> Public NodeItemId As String
    <DataMember()> Public JrnlItemNumber As Integer
    <DataMember()> Public JrnlStartTime As DateTime
    <DataMember()> Public MonReason As Integer
    <DataMember()> Public ChangeEvent As Integer
    <DataMember()> Public RetryReason As MELRADEXCommon.EventCategory
    <DataMember()> Public QueuePriority As Integer
    ''' <summary>A scan of a folder's contents (the worker's queued scans name their folder's entries
    ''' "*"; nothing sets this apart from that name).</summary>
    Public ReadOnly Property IsFolderScan As Boolean
        Get
            Return PrimaryFileName = "*"
        End Get
    End Property
    <DataMember()> Public FromQueuedScan As Boolean
    <DataMember()> Public InQueueTable As Boolean
    <DataMember()> Public HasFtpActionPath As Boolean
    <DataMember()> Public EventTime As DateTime
    <DataMember()> Public RuleNum As Integer
    <DataMember()> Public BytesCopied As Long
    <DataMember()> Public BytesTransmitted As Long
    <DataMember()> Public FileRetriesAllowed As Integer
    <DataMember()> Public FileRetryDelay As Integer
    <DataMember()> Public OpenRetryDelay As Integer
    <DataMember()> Public OpenRetriesAllowed As Integer
    <DataMember()> Public OpenRetriesAttempted As Integer
    <DataMember()> Public FileRetriesAttempted As Integer
    ''' <summary>The worker's database row of this action (stays on this side).</summary>
    <IgnoreDataMember()> Public FileActionsRow As Object
    ''' <summary>The error as it crosses the wire.</summary>
    <DataMember()> Public exData As MELRADEXExceptionData
    ''' <summary>The error on this side (not sent; exData carries it).</summary>
    <IgnoreDataMember()> Public ex As MELRADEXException

    Public ReadOnly Property ComServerNameUpper As String
        Get
            Return If(ComServerName, "").ToUpperInvariant()
        End Get
    End Property

    ''' <summary>The full path of one of the request's paths: its root, the request's subfolder, and its
    ''' file name (the request's primary file name where the path names none).</summary>
    Public Function FullPath(IdxPath As Integer) As String
        Return FullPath(IdxPath, False)
    End Function

    ''' <summary>The path's full name; an archive item (a SQL image the request adds) goes by the path's new file name where it has one.</summary>
    Public Function FullPath(IdxPath As Integer, IsArchiveItem As Boolean) As String
        Dim Path As ActionPath = ActionPaths(IdxPath)
        Dim Root As String = If(Path.RootPath, "").TrimEnd("\"c)
        Dim SubDir As String = If(Subfolder, "").Trim("\"c)
        Dim Name As String = If(String.IsNullOrEmpty(Path.FileName), If(PrimaryFileName, ""), Path.FileName)
        If IsArchiveItem AndAlso Not String.IsNullOrEmpty(Path.NewFileName) Then Name = Path.NewFileName
        ' A path without a root (the worker's DirExists names the whole path in FileName) is its name.
        Dim Result As String = If(Root.Length = 0, "", Root & "\")
        If SubDir.Length > 0 Then Result &= SubDir & "\"
        Return Result & Name
    End Function

    ''' <summary>True for the actions that copy a file (the queue manager limits how many run at once).</summary>
    Public ReadOnly Property IsCopyAction As Boolean
        Get
            Select Case FileAction
                Case ActionRequests.Copy, ActionRequests.CopyFile, ActionRequests.CopyFiles, ActionRequests.CopyFilesReverse,
                     ActionRequests.CopyFileReplaceExisting, ActionRequests.FileCopy, ActionRequests.FileCopyDelta,
                     ActionRequests.ArchiveCopy, ActionRequests.actionCopy, ActionRequests.eCopyWithHash, ActionRequests.CopyToNetwork,
                     ActionRequests.eValidateCopy
                    Return True
            End Select
            Return False
        End Get
    End Property

    ''' <summary>
    ''' A request that came back over the wire lacks what stays on this side (database rows, local
    ''' errors): take them from the request that was sent.
    ''' </summary>
    Public Sub MergeUnSerializedMembers(Original As FileTaskRequest)
        If Original Is Nothing Then Return
        If FileActionsRow Is Nothing Then FileActionsRow = Original.FileActionsRow
        If ex Is Nothing Then ex = Original.ex
        If ActionPaths IsNot Nothing AndAlso Original.ActionPaths IsNot Nothing Then
            For Idx As Integer = 0 To Math.Min(ActionPaths.Length, Original.ActionPaths.Length) - 1
                If ActionPaths(Idx) IsNot Nothing Then ActionPaths(Idx).MergeUnSerializedMembers(Original.ActionPaths(Idx))
            Next
        End If
    End Sub

    ''' <summary>An exact copy: same RequestId, paths and buffers.</summary>
    Public Function CloneExact() As FileTaskRequest
        Return DeepCopy(Me)
    End Function

    ''' <summary>
    ''' A copy made into a new request: a fresh RequestId and RequestOrder 1. Callers pass three
    ''' options whose meaning the callers do not show; the copy is the same for all of them.
    ''' </summary>
    Public Function Clone(Optional Option1 As Boolean = False, Optional Option2 As Boolean = False, Optional Option3 As Boolean = False) As FileTaskRequest
        Dim Copy As FileTaskRequest = DeepCopy(Me)
        Copy.RequestId = Guid.NewGuid()
        Copy.RequestOrder = 1
        Return Copy
    End Function

    ''' <summary>The service's queue takes requests in the order it numbered them.</summary>
    Public Function CompareTo(other As FileTaskRequest) As Integer Implements IComparable(Of FileTaskRequest).CompareTo
        Return RequestOrder.CompareTo(other.RequestOrder)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Buffer = Nothing
        FileBuffers = Nothing
    End Sub
End Class

''' <summary>The file-IO service's answer to a request sent with reply.</summary>
<DataContract()> Public Class FileTaskRequestReply
    <DataMember()> Public RequestId As Guid
    <DataMember()> Public exData As MELRADEXExceptionData
End Class

''' <summary>One path of a FileTaskRequest and the result of the action on it.</summary>
<DataContract()> Public Class ActionPath
    Public Enum ActionResults As Integer
        None = 0
        AR_Failed
        Accepted
        AccessDenied
        AttrOnly
        BTASKOFFLINE
        Blocked
        Busy
        Canceled
        CopyError
        CopyToDelayed
        DestinationIsSource
        EncryptOk
        Err_DirectConnect
        Err_Network
        ErrorActionAborted
        ErrorDetected
        Errored
        FAILED
        FATALERROR
        FailedAllRetries
        FailedAndStop
        FailedWarn
        Failure
        Failure_can_be_retried
        FileCopy
        FileInUse
        FileNotFound
        Found
        Ignored
        InvalidatePath
        MkDirOk
        MkDirPending
        MoveComplete
        NetworkFault
        NoActionYet
        NoLongerNeeded
        NotCopyRequired
        NotNeeded
        NotPerformed
        NotRemoved
        ' ThinBackups' paths to act on (its backup root to make, a kept file to delete) are the
        ' service's Busy; NotYetProcessed keeps its number.
        NotSet = Busy
        NotYetProcessed = NotRemoved + 2
        NotifySourceNotFound
        OpenReadError
        OpenReadSharingViolation
        PathIsActive
        PathIsError
        PathNotFound
        PathVerified
        PendingThread
        Requeued
        Required
        ResultsActive
        SOURCENEWER
        ' The worker's path to act on in its own requests (an archive root's version to delete) is
        ' the service's eNone (Busy); SUCCESS keeps its own number.
        SPI_ActionResult_None = eNone
        SUCCESS = SOURCENEWER + 2
        SharingViolation
        SkipAttr
        Skipped
        SkippedDueToError
        SkippedInUse
        SourceRuleChanged
        Success_Compare
        TargetOfflineRetryListed
        TaskCompleted
        TaskPending
        TimedOut
        Undefined
        UsnNotFound
        Warning
        actionBeforeRenameCreateDir
        ' A path whose hash CalculateFileHash has read is one that the compare then judges (it takes
        ' Success_Compare and Waiting paths); the members after it keep their numbers.
        eCompleted = Success_Compare
        eOpenerr = actionBeforeRenameCreateDir + 2
        eSkipped
        eSourceNotFound
        eTransferErr
        Failed_WillRetry
        Fatal
        Fatal_FTPError
        Timeout_WillRetry
        UserCancel
        ' 028's results (queue manager); PendingProcessing (028's name of Pending) is below
        NodeTypeNotFound
        NodeDisabled
        NodeAlreadyProcessed
        ActionWaiting
        ActionOffline
        ' One state under the names each routine gives it: the path is one that this request acts on
        ' and that has not reached its result yet (the worker sends its paths Pending, 028 names that
        ' PendingProcessing; ProcessRequest counts Busy before it dispatches; ProcessDelete takes
        ' Pending paths, ProcessRename/ProcessAlter and ConnectToPaths NotProcessed, ProcessCreateFolder
        ' and the service's requeue Initial; the copy keeps its source and destinations Queued,
        ' Unknown, ExistsProcessNow, InProcess, Executed, Started or Waiting as it goes, and closes the
        ' Started ones; MarkAllBusyPathsAction and the hash take eNone for "busy"). Values are ours.
        Pending = Busy
        PendingProcessing = Busy
        Queued = Busy
        Started = Busy
        Unknown = Busy
        ExistsProcessNow = Busy
        InProcess = Busy
        Executed = Busy
        Waiting = Busy
        eNone = Busy
        NotProcessed = Busy
        Initial = Busy
        ' The paths of a SQL protection step: the worker marks the database and its folder Found
        ' (JobItem.BuildSQLFileTaskRequest), FileTask's SQL backup takes the paths it finds PathIsBusy.
        PathIsBusy = Found
        ' The worker's paths to act on: it marks them ActionNeeded (CreateFileTaskRequest), splits the
        ' request by its Valid destinations (SplitAndQueueRequest) and checks a folder InProgress
        ' (DirExists); the service acts on the same paths as Busy.
        ActionNeeded = Busy
        Valid = Busy
        InProgress = Busy
        ' One state under the names each routine gives it: the path's action is done. The service
        ' sets it as its routine names it (Complete_True for an item that exists, Created, Removed,
        ' CopyComplete and FileCopied for the copy, Complete), the worker and the queue manager test
        ' it as Success/SUCCESS, Completed, Succeeded, OK, SPI_ActionResult_Success or eSuccess.
        ' Values are ours.
        Completed = SUCCESS
        Complete = SUCCESS
        Complete_True = SUCCESS
        Created = SUCCESS
        Removed = SUCCESS
        CopyComplete = SUCCESS
        FileCopied = SUCCESS
        Succeeded = SUCCESS
        OK = SUCCESS
        SPI_ActionResult_Success = SUCCESS
        eSuccess = SUCCESS
    End Enum

    <Flags()> Public Enum ActionPathFlags As Long
        ArchSrcFolderParam = &H1L
        ArchiveUseThisVerPath = &H2L
        ArchivedVersParam = &H4L
        BackupNeedsVerification = &H8L
        CheckDbExists = &H10L
        DoNotUseCurrentFileLocation = &H20L
        FtpDirExists = &H40L
        GetAllHashesOnScan = &H80L
        ' The worker marks a path to an archive root ArchivedVersParam; the file-IO service writes
        ' such a path as a new archive version (one bit).
        GetArchiveVersion = ArchivedVersParam
        IgnoreSecurityRestore = &H200L
        IsHSMRoot = &H400L
        IsNTFSVolumeFlag = &H800L
        NewFile = &H1000L
        OverwriteExistingSQLDB = &H2000L
        RestoreNeedsVerificationDbExists = &H4000L
        SKIP_ROOT_FILE_BACKUP = &H8000L
        SPI_FileAction_IsMultiInstance = &H10000L
        SPI_FileAction_UseChangeJournal = &H20000L
        SQLOverwriteDb = &H40000L
        SQLRemotePath = &H80000L
        SQLRestoreNoRecovery = &H100000L
        SQLRestoreToDateTime = &H200000L
        SQLRestoreToLsn = &H400000L
        SQLRestoreToMostRecentDbBkupSet = &H800000L
        SaveAuditing = &H1000000L
        SnapshotCapable = &H2000000L
        StreamsLogicalFlag = &H4000000L
        SupportsSuperOpen = &H8000000L
        USE_CHANGE_JOURNAL = &H10000000L
        UseChangeJournal = &H20000000L
        UseChangeJournal_GetFileInfo = &H40000000L
        UseEPSV = &H80000000L
        UseUSN = &H100000000L
        W2kJrnlSupported = &H200000000L
        WriteOnlyArchAttr = &H400000000L
        WrtSecurityAfter = &H800000000L
        WrtSecurityAttr = &H1000000000L
        eArchiveFileEntry = &H2000000000L
        truncateDel = &H4000000000L
        FILE_FLAG_BACKUP_SEMANTICS = &H8000000000L
        ' The file-IO service's path flags (016/017).
        DisableStreamSupport = &H10000000000L
        MaintainDestStateAfterCopy = &H20000000000L
        IgnoreDestStateAfterCopy = &H40000000000L
        eSkip = &H100000000000000L
    End Enum

    <Flags()> Public Enum FileHistoryFlags As Long
        None = 0
        FileAuditDestination = &H1L
        FileIOError = &H2L
        FileSecurityDestination = &H4L
        FileSecurityUnknDestination = &H8L
        FileSizeFiltered = &H10L
        Invalid = &H20L
        Migrated = &H40L
        Mismatch = &H80L
        NoOvrWrite = &H100L
        NoRule = &H200L
        OvrMultHist = &H400L
        Renamed = &H800L
        eCreatingSubDir = &H1000L
        eIndividualFile = &H2000L
        eTouchSubFiles = &H4000L
        eTouched = &H8000L
        NewestHist = &H10000L
        NoSrc = &H20000L
        eFileSizeDiffers = &H40000L
        ePathDifference = &H80000L
        fhfNone = 0
        HistoryItemRestrictChildItems = &H200000L
    End Enum

    <Flags()> Public Enum DestinationTypeFlags As Integer
        ArchiveFlag = &H1
        CompressFlag = &H2
        EncryptFlag = &H4
        Unknown = 1000
    End Enum

    ''' <summary>Bits of SuperOpenParams.Flags above MELRADEX_File_Request_Flags2's.</summary>
    ''' <summary>The worker's names for ActionPathFlags (same values where the names match).</summary>
    <Flags()> Public Enum PathFlags As Long
        None = 0
        ArchSrcFolderParam = ActionPathFlags.ArchSrcFolderParam
        ArchiveUseThisVerPath = ActionPathFlags.ArchiveUseThisVerPath
        ArchivedVersParam = ActionPathFlags.ArchivedVersParam
        DeleteRequested = &H10000000000L
        FILE_FLAG_BACKUP_SEMANTICS = ActionPathFlags.FILE_FLAG_BACKUP_SEMANTICS
        FileScanFinished = &H20000000000L
        Flags_PrimarySource = &H40000000000L
        FtpDirExists = ActionPathFlags.FtpDirExists
        GetAllHashesOnScan = ActionPathFlags.GetAllHashesOnScan
        IgnoreSecurityRestore = ActionPathFlags.IgnoreSecurityRestore
        IsDeleted = &H80000000000L
        IsHSMRoot = ActionPathFlags.IsHSMRoot
        IsLogFile = &H100000000000L
        IsNTFSVolumeFlag = ActionPathFlags.IsNTFSVolumeFlag
        MissingFolder = &H200000000000L
        ModifiedDateZeroed = &H400000000000L
        PathFirstUse = &H800000000000L
        RootPathFlagIsMultiInstance = &H1000000000000L
        SKIP_ROOT_FILE_BACKUP = ActionPathFlags.SKIP_ROOT_FILE_BACKUP
        SPI_FileAction_IsMultiInstance = ActionPathFlags.SPI_FileAction_IsMultiInstance
        SPI_FileAction_UseChangeJournal = ActionPathFlags.SPI_FileAction_UseChangeJournal
        SQLOverwriteDb = ActionPathFlags.SQLOverwriteDb
        SQLRemotePath = ActionPathFlags.SQLRemotePath
        SQLRestoreNoRecovery = ActionPathFlags.SQLRestoreNoRecovery
        SQLRestoreToDateTime = ActionPathFlags.SQLRestoreToDateTime
        SQLRestoreToLsn = ActionPathFlags.SQLRestoreToLsn
        SQLRestoreToMostRecentDbBkupSet = ActionPathFlags.SQLRestoreToMostRecentDbBkupSet
        SaveAuditing = ActionPathFlags.SaveAuditing
        ServerIsSnapshotCapable = &H2000000000000L
        SnapshotCapable = ActionPathFlags.SnapshotCapable
        SqlNoRecovery = &H4000000000000L
        SqlToDateTime = &H20000000000000L
        SqlToLsn = &H40000000000000L
        SqlToMostRecent = &H80000000000000L
        StreamsLogicalFlag = ActionPathFlags.StreamsLogicalFlag
        SupportsSuperOpen = ActionPathFlags.SupportsSuperOpen
        USE_CHANGE_JOURNAL = ActionPathFlags.USE_CHANGE_JOURNAL
        UseChangeJournal = ActionPathFlags.UseChangeJournal
        UseChangeJournal_GetFileInfo = ActionPathFlags.UseChangeJournal_GetFileInfo
        UseEPSV = ActionPathFlags.UseEPSV
        UseUSN = ActionPathFlags.UseUSN
        W2kJrnlSupported = ActionPathFlags.W2kJrnlSupported
        WrtSecurityAfter = ActionPathFlags.WrtSecurityAfter
        WrtSecurityAttr = ActionPathFlags.WrtSecurityAttr
        eArchiveFileEntry = ActionPathFlags.eArchiveFileEntry
        eSkip = ActionPathFlags.eSkip
        ptAbsoluteFtpPath = &H200000000000000L
        ptArchClean = &H400000000000000L
        ptArchive = &H800000000000000L
        ptCreateRoot = &H1000000000000000L
        ptDateCreated = &H2000000000000000L
        ptIgnoreCase = &H4000000000000000L
        ptMixedAuthentication = &H4000000000000000L
        ptNoDates = &H4000000000000000L
        ptPathFirstUse = &H4000000000000000L
        ptPermissions = &H4000000000000000L
        ptSQLProtect = &H4000000000000000L
        ptSuprsVolCheck = &H4000000000000000L
        ptWindowsAuthentication = &H4000000000000000L
        truncateDel = ActionPathFlags.truncateDel
    End Enum

    ''' <summary>Bits of SuperOpenParams.Flags above MELRADEX_File_Request_Flags2's.</summary>
    <Flags()> Public Enum ItemProperties As Long
        None = 0
        FileNotFound = &H10000000000L
        RecycleAttempted = &H20000000000L
    End Enum

    ''' <summary>The Windows file attribute bits, as SuperOpenParams carries them.</summary>
    <Flags()> Public Enum ItemAttributes
        None = 0
        [ReadOnly] = IO.FileAttributes.ReadOnly
        Hidden = IO.FileAttributes.Hidden
        System = IO.FileAttributes.System
        Directory = IO.FileAttributes.Directory
        Archive = IO.FileAttributes.Archive
    End Enum

    <Flags()> Public Enum SuperOpenParamFlags As Long
        None = 0
        WaitForExclusiveOnError = &H40000000000L
    End Enum

    ''' <summary>The names of more OpenFlags bits.</summary>
    <Flags()> Public Enum OpenFlagOptions As Long
        None = 0
        LockOpen = &H4000000000000000L
    End Enum

    <Flags()> Public Enum OpenFlagsEnum As Long
        None = 0
        ToDestEncrypt = &H2000000000000000L
        ToDestZip = &H1000000000000000L
    End Enum

    ''' <summary>Kinds of storage in StorageType (with eStorageType's values).</summary>
    Public Enum StorageTypes
        AzureBlobStorage = eStorageType.Azure_Blob
        UNC_AZ = eStorageType.UNC_AZ
        UNC_S3 = eStorageType.UNC_S3
        UNC_GS = eStorageType.UNC_GS
        ' FileTask.FileOpenCloseRead's names
        Azure = eStorageType.Azure_Blob
        S3 = eStorageType.Amazon_S3
    End Enum

    <Flags()> Public Enum eAction_Flags
        None = 0
        CopySecurity = &H1
        TruncateDelete = &H2
    End Enum

    Public Enum SQLBackupFileTypes
        Full_0 = 0
        Differential_1 = 1
        Log_2 = 2
    End Enum

    <DataMember()> Public IdxPath As Integer
    <DataMember()> Public IsSourcePath As Boolean
    <DataMember()> Public IsFTP As Boolean
    <DataMember()> Public IsSQLDb As Boolean
    <DataMember()> Public RootIndex As Integer
    <DataMember()> Public RootPath As String
    <DataMember()> Public FileName As String
    <DataMember()> Public NewFileName As String
    <DataMember()> Public ServerName As String
    <DataMember()> Public ComServerName As String
    <DataMember()> Public ComServiceAccessName As String
    <DataMember()> Public PathUserId As String
    <DataMember()> Public PathPassword As String
    <DataMember()> Public AgentReg1 As String
    <DataMember()> Public AgentReg2 As String
    <DataMember()> Public VolumeKey As String
    <DataMember()> Public ActionResult As ActionResults
    <DataMember()> Public Flags As ActionPathFlags
    <DataMember()> Public FileHistFlags As FileHistoryFlags
    <DataMember()> Public DestinationTypeFlag As DestinationTypeFlags
    <DataMember()> Public SQLBackupFileType As SQLBackupFileTypes
    <DataMember()> Public USN As Long
    <DataMember()> Public ArchiveVersion As Integer
    <DataMember()> Public ParentFolderId As Integer
    <DataMember()> Public BytesDeleted As Long
    <DataMember()> Public FileRecoverySize As Long
    <DataMember()> Public DestLimitBytesPerMS As Single
    <DataMember()> Public CopyStats As CopyStats
    <DataMember()> Public ResultExData As MELRADEXExceptionData
    <IgnoreDataMember()> Public ResultEx As MELRADEXException
    <DataMember()> Public FRN As FRN
    <DataMember()> Public FileIOGuid As Guid
    <DataMember()> Public AgentVersion As Integer
    <DataMember()> Public AgentTimeDiff As TimeSpan
    <DataMember()> Public AltRootPath As String
    <DataMember()> Public VolumeId As Integer
    <DataMember()> Public USNDate As DateTime
    <DataMember()> Public FileId As Long
    <DataMember()> Public InstanceId As Integer
    <DataMember()> Public StorageType As Integer
    <DataMember()> Public OpenFlags As MELRADEXFileRequest.MELRADEX_File_Request_Flags
    <DataMember()> Public RequiredPrivileges As Integer
    <DataMember()> Public FtpProperties As MELRADEXFtpProperties
    <DataMember()> Public AmazonRegionName As String
    <DataMember()> Public BackupFolder As String
    <DataMember()> Public ArchiveVersionPrior As Integer
    <DataMember()> Public FileRecoveryLastWriteTime As Long
    <DataMember()> Public MaxDiskBusyForVolume As Double
    <DataMember()> Public SQLAuthType As Integer
    <DataMember()> Public SQLSeedFileName As String
    <DataMember()> Public SQLRelocationFiles As SqlFileItem()
    <DataMember()> Public SuperOpenParams As MELRADEXFileRequest2
    ''' <summary>The worker's history row of this path (stays on this side).</summary>
    <IgnoreDataMember()> Public FileHistoryRow As Object

    ''' <summary>What stays on this side, taken from the path that was sent.</summary>
    Public Sub MergeUnSerializedMembers(Original As ActionPath)
        If Original Is Nothing Then Return
        If FileHistoryRow Is Nothing Then FileHistoryRow = Original.FileHistoryRow
        If ResultEx Is Nothing Then ResultEx = Original.ResultEx
    End Sub

    Public ReadOnly Property ComServerNameUpper As String
        Get
            Return If(ComServerName, "").ToUpperInvariant()
        End Get
    End Property

    ''' <summary>A copy on this side: with what does not serialize (the path's ResultEx, which FileTask.DestinationsOpenClose adds to before it stores the copy).</summary>
    Public Function Clone() As ActionPath
        Clone = DeepCopy(Me)
        Clone.MergeUnSerializedMembers(Me)
    End Function
End Class

''' <summary>Counters of the copy of one path.</summary>
<DataContract()> Public Class CopyStats
    <DataMember()> Public BytesCopied As Long
End Class


''' <summary>The state of one file action, as the status hub and the progress calls show it.</summary>
<DataContract()> Public Class FileActionStatus
    <DataMember()> Public LastActionActivityCheck As DateTime
    <Flags()> Public Enum FileActionFlags
        None = 0
        Folder = &H1
        ConnectionFailure = &H2
        DestinationPathIsBackupOnly = &H4
        DestinationPathIsSQLDBOnly = &H8
        FileSizeInitialized = &H10
        FileVSSEnabled = &H20
        NeedsLargeBufferCount = &H40
        NewerAtDest = &H80
        OlderAtDest = &H100
        PrepWithDeltas = &H200
        SizeDifferenceAtDest = &H400
    End Enum

    <DataMember()> Public FileAction As FileTaskRequest.ActionRequests
    <DataMember()> Public Flags As FileActionFlags
    <DataMember()> Public FileName As String
    <DataMember()> Public SubFolder As String
    <DataMember()> Public SourceRoot As String
    <DataMember()> Public DestRoots As String()
    <DataMember()> Public FileSize As Long
    <DataMember()> Public BytesCopied As Long
    <DataMember()> Public BytesTransmitted As Long
    <DataMember()> Public StartTime As DateTime

    Public Function Clone() As FileActionStatus
        Return DeepCopy(Me)
    End Function
End Class

''' <summary>Kinds of storage a path lies on (ActionPath.StorageType).</summary>
Public Enum eStorageType
    ' The numbers of MFTEnums.StorageTypes (the servers' StorageType), which FileTask.DeleteAndFind also
    ' writes as 2 (Azure blob) and 6 (Amazon S3).
    Azure_Blob = 2
    Azure_File = 5
    Amazon_S3 = 6
    UNC_AZ = 5
    UNC_S3 = 6
    UNC_GS = 7
End Enum

''' <summary>The retransmit bit of BlockType under the service's name.</summary>
<Flags()> Public Enum FileBlockTypes
    None = 0
    RetransmitRequest = BlockTypes.RetransmitRequest
End Enum

''' <summary>The kind of block in FileBuffer.BlockType's low byte (the ordinal) and its retransmit bit.</summary>
Public Enum BlockTypes
    DataBlock = 1
    IdentifyDataBlock = 2
    RetransmitRequest = &H80
    OrdinalMask = &H7F
End Enum

''' <summary>A block of file data on its way between file-IO services.</summary>
<DataContract()> Public Class FileBuffer
    ''' <summary>Bits of BlockType above the ordinal byte.</summary>
    <Flags()> Public Enum sectDescFlags
        None = 0
        EndOfFile = &H100
        LastBlock = &H200
        FileStream = &H400
        FinalStreamBlock = &H800
        BackupSemantics = &H1000
        Compressed = &H2000
        sectcompressed = Compressed
        Signatures = &H4000
        Retry = &H8000
        ResumeWriter = &H10000
        SourceWriterSuspended = &H20000
        HasRemoteOriginalData = &H40000
        AllSourceProcessed = &H80000
        hiPriority = &H100000
        SECTION33 = &H200000
        sectInflatedSegmentPaddedFlag = &H400000
        sectInflatedSourceEOS = &H800000
        ContainsData = &H1000000
        IsBackupStream = &H2000000
        SparsePreceeds = &H4000000
        Section1 = &H8000000
        Section2 = &H10000000
        LastBlockOrMarker = &H20000000
        LastDeltaBlock = &H40000000
        ACK = &H80000000
        ' The older files' name for the end-of-file mark (016/017).
        WriteEndOfData = EndOfFile
        ' The writer's name (016 FileIOItem.WriteBlock) for a block that carries backup stream
        ' headers, which the reader marks IsBackupStream: one bit.
        BackupSecurityData = IsBackupStream
    End Enum

    ''' <summary>The same field's bits under their stream names.</summary>
    <Flags()> Public Enum SectionFlags
        None = 0
        EndOfFile = sectDescFlags.EndOfFile
        CompressedData = sectDescFlags.Compressed
        EndOfStream = &H1000000
        Streaming = &H2000000
        ComponentSymKeyEncrypt = &H4000000
    End Enum

    <DataMember()> Public BlockType As Integer
    <DataMember()> Public SequenceNumber As Long
    <DataMember()> Public BlockOffset As Long
    <DataMember()> Public BufferOffset As Integer
    <DataMember()> Public DataInBuffer As Integer
    <DataMember()> Public HeaderBytesInBuffer As Integer
    <DataMember()> Public BytesProcessed As Long
    <DataMember()> Public SignatureRecursionLevel As Integer
    <DataMember()> Public StreamId As Integer
    <DataMember()> Public StreamName As String

    ''' <summary>The block's sequence number (what a resend asks for).</summary>
    Public ReadOnly Property CurSequenceNumber As Long
        Get
            Return SequenceNumber
        End Get
    End Property
    <DataMember()> Public Buffer As Byte()

    Public Function Clone() As FileBuffer
        Return DeepCopy(Me)
    End Function
End Class

''' <summary>A file's id on its NTFS volume (the 128-bit file reference, in two halves).</summary>
<DataContract()> Public Class FRN
    <DataMember()> Public FRN1 As Long
    <DataMember()> Public FRN2 As Long

    Public Overrides Function ToString() As String
        Return String.Format("{0:X16}{1:X16}", FRN2, FRN1)
    End Function
End Class


''' <summary>A step of a delta copy: the destination's signatures, the blocks it needs, the progress.</summary>
<DataContract()> Public Class DeltaRequest
    Implements IComparable(Of DeltaRequest)

    Public Enum RequestTypes
        None = 0
        Signatures
        Needs
        DeltaProgress
    End Enum

    <Flags()> Public Enum DeltaRequestFlags
        None = 0
        SignatureRequest = &H1
        NeedRequest = &H2
        NewBlob = &H4
        DataProcessingFinished = &H8
    End Enum

    <DataMember()> Public RequestType As RequestTypes
    <DataMember()> Public Flags As DeltaRequestFlags
    <DataMember()> Public ActivityCounter As Integer
    <DataMember()> Public SignatureLevel As Integer
    <DataMember()> Public NeedsCount As Integer
    <DataMember()> Public Needs As Byte()
    ' The delta progress that the file-IO service (016) sends: bytes copied so far, and the request that started the delta copy.
    <DataMember()> Public BytesCopied As Long
    <DataMember()> Public StartDeltaReqId As Guid

    ''' <summary>Outstanding requests are taken in the order of the copy's steps (ActivityCounter).</summary>
    Public Function CompareTo(other As DeltaRequest) As Integer Implements IComparable(Of DeltaRequest).CompareTo
        Return ActivityCounter.CompareTo(other.ActivityCounter)
    End Function
End Class
