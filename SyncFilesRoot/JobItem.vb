' Holds the runtime state of one synchronization job and drives its lifecycle. InitializeRelation
' loads the job row and its desktop folder, claims the job as busy, builds and connects the root
' paths and rules, and decides compression and change-journal use. Destructor runs through Dispose
' or after a failed initialization; it writes back busy, first-use and scan data and frees the
' roots and rules. While the job runs, InvalidatePath, RetryPath, RestorePath and NotEnoughPaths
' track which roots stay usable and cancel the job when the rules can no longer be served. A
' NodeItem tree under RootNode, indexed by FolderNodesByFolderId and aged through NodeAgingList,
' caches folders by path and by database folder id. For SQL protection jobs, GetNextSQLEvent and
' SQLTaskCompleted share m_SQLStepLock and step the job through backup, copying of backup files,
' restore and a final trim.
Imports System.Data.Entity
Imports System.IO
Imports SPIStdBaseLib.SPIBase
Imports SyncSQLDBLib
Imports SyncQMgrLib
Imports SPICommonSource.cSPI
Imports SyncFilesRoot
Imports SPIFileIOShared
Imports SyncLicenseLib
Imports SyncCommonLib
Imports SPIStdEnumLib
Imports SPIStdEnumLib.SureSyncEnums
Imports SPIStdEnumLib.MFTEnums
Imports SPIStdBaseLib
Imports WelreRix
Imports QuaroTo

Namespace SyncFilesRoot
''' <summary>
''' Dispose runs Destructor at most once per instance; InitializeRelation also calls Destructor
''' directly when initialization does not succeed, so cleanup has a single path in both cases.
''' </summary>
Friend Class JobItem : Implements IDisposable

    ' This module contains the class used to manage the data for a job.

    Private ModuleName As String = "JobItem"

#Region "Properties for this class."
    ''' <summary>
    ''' Index passed to InitializeRelation; it is the key used with the watcher, the queue manager,
    ''' volume checkpoints and the IdxRel field of SQL task requests.
    ''' </summary>
    Private m_RelIndex As Integer       ' Relation Index
    Private m_RelationId As Integer     ' Primary key of the relation in the Relations table
    Private m_RelationName As String    ' Name of this migration relation
    ''' <summary>
    ''' Number of passes RetryPath makes before giving up, and the FileRetriesAllowed value placed
    ''' in SQL task requests; read from the job row.
    ''' </summary>
    Private m_RetryFileCount As Integer
    ''' <summary>
    ''' Seconds to wait between retries; converted with CInt before use, which rounds half to even,
    ''' so 2.5 becomes 2 and 3.5 becomes 4.
    ''' </summary>
    Private m_RetryFileWait As Double
    Private m_MaxDelWarning As Integer  ' Warning threshold for the number of deletes allowed.
    Private m_MaxDelCancel As Integer   ' Maximum threshold for the number of deletes allowed.
    ''' <summary>
    ''' In-memory copy of the job row's flags that InitializeRelation and SetChangeJournalUse adjust
    ''' (GUI marker bit, BackupPathSpecified, FirstTimeUsed, UsesChangeJournal); this copy is never
    ''' saved, and ClearFirstUse masks the database row's own flags instead.
    ''' </summary>
    Private m_RelationFlags As RelationFlags   ' Relation flags

    ''' <summary>
    ''' Set in InitializeRelation only when a multi-way rule exists and KeepHistory is on;
    ''' SetChangeJournalUse resets it to HasMultiWayRule when the journal cannot be used.
    ''' GetFileActionFromPath finds or creates file rows only while this is True.
    ''' </summary>
    Private m_SavesHistory As Boolean   ' Job Saves History, i.e. uses a change journal
    Private m_HasMultiWayRule As Boolean    'Has a multi-way rule enabled
    Private m_HasRestoreRule As Boolean     'Has at least one rule that restores archive files
    ''' <summary>
    ''' Becomes True only at the very end of a successful InitializeRelation and False again at the
    ''' end of Destructor; while it is False when InitializeRelation leaves its Try block, the
    ''' Finally block runs Destructor.
    ''' </summary>
    Private m_Initialized As Boolean
    Private m_FileIdHigh As Long        ' Used by all rules as part of file data management.
    ''' <summary>
    ''' Destructor stores m_FileIdLast in the control value named FileId followed by the relation id
    ''' whenever it is above zero, then zeroes m_FileIdHigh.
    ''' </summary>
    Private m_FileIdLast As Long        ' End of Id Block
    ''' <summary>
    ''' Set right after the busy claim succeeds, or after it is skipped in preview and stand-alone
    ''' runs; Destructor clears busy columns, releases the lock file and writes statistics only when
    ''' this is True, so a job refused as already busy leaves the other holder's claim untouched.
    ''' </summary>
    Private m_JobMadeBusy As Boolean    ' True if job was successfully made busy on this scheduler.
    ''' <summary>
    ''' Created once in InitializeRelation, under the FolderNodesByFolderId lock, from the
    ''' relation's root FileActions row; every path walk in this class starts at this node.
    ''' </summary>
    Private m_RootNode As NodeItem
    ''' <summary>
    ''' Set by FindNodeItemForSubfolder only when SetFirstLevel is True; FirstLevelSubfolderExists
    ''' treats Nothing as an existing folder.
    ''' </summary>
    Private m_1stLevelNode As NodeItem      ' NodeItem of the job's first subfolder level.
    ''' <summary>
    ''' Node of the folder being processed; assigned through CurrentNodeItem, which also stamps its
    ''' LastAccess, and read by SubDir and SubfolderExists.
    ''' </summary>
    Private m_CurrentNodeItem As NodeItem

    ''' <summary>
    ''' Cache of folder nodes keyed by database folder id; the dictionary object is also the lock
    ''' taken when reading it and when creating m_RootNode. FindOrCreateNodeFromFolderId consults it
    ''' before querying the database.
    ''' </summary>
    Public Property FolderNodesByFolderId As Dictionary(Of Long, NodeItem) = New Dictionary(Of Long, NodeItem)

    ''' Purge Nodes at next available opportunity after this time.
    Public Property NextNodePurgeTime As Date = DBDateZero

    ''' Nodes are sorted in ascending order of last access. The last access time is specified
    ''' above for the last node to survive the next purge. 
    Friend Property NodeAgingList As New LinkedList(Of NodeItem)

    ' Backup/Restore related items
    Private m_Roots As RootPathSet

    ''' <summary>
    ''' Loaded from the job row at initialization and replaced by SaveFullScanStats after a full
    ''' scan has been saved.
    ''' </summary>
    Private m_LastFullScanDuration As Double   ' Duration of previous full scan, in seconds.
    Private m_LastFullScanFiles As Integer      ' Number of files in previous full scan.
    ''' <summary>
    ''' Index into the priority definitions; when the lookup yields 0, InitializeRelation
    ''' substitutes SchedPriorityIdx.
    ''' </summary>
    Private m_RelPriorityIdx As Integer     ' Job's priority index
    ''' <summary>
    ''' Starts True and can only be turned off; the UseChangeJournal setter logs and ignores any
    ''' attempt to set it back to True.
    ''' </summary>
    Private m_UseChangeJournal As Boolean = True    ' True if the Change Journal can be used.
    Private m_LastStarted As Date
    ''' <summary>
    ''' Initialized from the AdjustTime argument and forced to False in InitializeRelation when no
    ''' FTP path exists and every root volume is NTFS or ReFS.
    ''' </summary>
    Private m_OneHourIsEqual As Boolean    ' 1-hour FAT time difference is not significant
    ''' <summary>
    ''' Start of the currently running stretch of a full scan; DBDateZero means no full scan is
    ''' being timed. ScanPause and ScanResume move it forward so m_FullScanDuration only accumulates
    ''' running time.
    ''' </summary>
    Private m_FullScanStartTime As Date = DBDateZero    'UTC
    Private m_FullScanDuration As TimeSpan
    ''' <summary>
    ''' True between ScanPause and ScanResume; while it is set, FullScanNumFiles accepts only 0.
    ''' </summary>
    Private m_FullScanPaused As Boolean
    Private m_FullScanNumFiles As Integer

    ' SQL protection step handling
    Private m_SQLStepLock As Object = New Object
    ''' <summary>
    ''' Set in InitializeRelation when a root that is not the SQL protect source names a database,
    ''' and cleared when a copy fails; the copy and scan completions move on to the restore step
    ''' only while it is True.
    ''' </summary>
    Private m_SQLRestoreRequested As Boolean = False
    ''' <summary>
    ''' Backup file names accepted for restore by SQLTaskCompleted; GetNextSQLEvent sorts them and
    ''' restores from the last full backup onward.
    ''' </summary>
    Private m_SQLDbFilesToRestore As New List(Of String)
    ''' <summary>
    ''' These three error flags are only ever set by SQLTaskCompleted and are never cleared in this
    ''' class; while any of them is True the final trim of old backup sets is skipped.
    ''' </summary>
    Private m_SQLBackupInError As Boolean = False
    Private m_SQLRestoreInError As Boolean = False
    Private m_SQLCopyInError As Boolean = False
    ''' <summary>
    ''' Set when a directory scan or journal event completes during the SQL copy step; step
    ''' transitions after copy completions also wait for the queue manager to report every task
    ''' request complete.
    ''' </summary>
    Private m_SQLScanJrnlEntryComplete As Boolean = False

    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ' Begin public properties
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Public Rules As RuleSet     ' Rules for this migration
    ' Saves FirstUse from the DB
    Public FirstUse As Boolean
    Public LicServerFlags As Integer
    ''' <summary>
    ''' Either 0 or 6 once InitializeRelation is done: any nonzero stored level becomes 6, and the
    ''' agent-count and FTP checks can force it back to 0.
    ''' </summary>
    Public CompressLevel As Integer ' Compression 0 - 9 for this job
    ''' <summary>
    ''' Not assigned in this class; when True, InitializeRelation turns compression off and
    ''' SetChangeJournalUse turns the change journal off.
    ''' </summary>
    Public FTPPathPresent As Boolean    ' True if at least 1 path is an FTP path
    ''' <summary>
    ''' Read from the job row and marked UTC; on runs that are not canceled, Destructor writes the
    ''' row's LastExecuted into its ScanSecurDate column.
    ''' </summary>
    Public ScanSecurDate As Date
    Private _HasArchiveRoots As Boolean     ' True if job has archive roots
    Private _HasBackupRoots As Boolean      ' True if job has at least one backup root

    Public MigrateRuleIdx As Integer   ' Migration rule currently active.

    ' Scan related variables.
    Public UserScanRequested As Boolean     ' Scan forced by user.
    Public RootScanPending As Boolean       ' Scan to be triggered after initial scan completes.

    ''' <summary>
    ''' Deletion and byte counters are reset to 0 by each InitializeRelation call and handed to
    ''' JobSet.WriteStatistics by LogRelationStats; BytesDeleted and BytesTransmitted also appear in
    ''' the end-of-job statistics text.
    ''' </summary>
    Public NumFilesDeleted As Integer
    Public BytesDeleted As Long
    Public SourceBytes As Long          ' Total bytes copied so far by the job
    Public SourceBytesForDelta As Long       ' Source bytes for which delta processing would have gone.
    Public LocalDeltaBytes As Long           ' Bytes transmitted via local Delta (when data is local).
    Public DeltaModeBytes As Long       ' Bytes copied for which Delta Files was used.
    Public BytesTransmitted As Long     ' Number of bytes actually sent across the network.

    Public NumFullScans As Integer
    Public NumSubfolderScans As Integer
    Public NumFolderScans As Integer

    Public NumQueuedForRetry As Integer

    Public NumDateFilterRetries As Integer
    Public DateFilterWarningIssued As Boolean

    ''' <summary>
    ''' Filled from the job row's Encryption column for SQL protection jobs; for other jobs it stays
    ''' 0 and is only logged.
    ''' </summary>
    Private _SQLFileBkupSetsToKeep As Integer

    'SQL properties
    Public Property SQLFileBkupSetsToKeep As Integer
        Get
            SQLFileBkupSetsToKeep = _SQLFileBkupSetsToKeep
        End Get
        Set(value As Integer)
            _SQLFileBkupSetsToKeep = value
        End Set
    End Property

    Private _SQLSouceDataBase As String
    Public Property SQLSouceDataBase As String
        Get
            SQLSouceDataBase = _SQLSouceDataBase
        End Get
        Set(value As String)
            _SQLSouceDataBase = value
        End Set
    End Property


    ''' <summary>
    ''' Next SQL step GetNextSQLEvent will start; InitializeRelation sets it to Backup for SQL
    ''' protection jobs and SQLTaskCompleted advances or clears it.
    ''' </summary>
    Private _SQLNextJobStepToProcess As SQLJobStep = SQLJobStep.None
    Public Property SQLNextJobStepToProcess As SQLJobStep
        Get
            SQLNextJobStepToProcess = _SQLNextJobStepToProcess
        End Get
        Set(value As SQLJobStep)
            ' Logs only real changes, so assigning the same step again leaves no log entry; the
            ' step setters below follow the same rule.
            If value <> _SQLNextJobStepToProcess Then
                _SQLNextJobStepToProcess = value
                If cSPILog.LogIsActive Then
                    cSPILog.InsertMsg(String.Format("{0} SQLNextJobStepToProcess={1}",
                                                    ModuleName, _SQLNextJobStepToProcess))
                End If
            End If
        End Set
    End Property
    ''' <summary>
    ''' Step whose task request has been handed out and not yet reported complete; while it is not
    ''' None, GetNextSQLEvent returns no request, so at most one step runs at a time.
    ''' </summary>
    Private _SQLJobStepInProgress As SQLJobStep = SQLJobStep.None
    Public Property SQLJobStepInProgress As SQLJobStep
        Get
            SQLJobStepInProgress = _SQLJobStepInProgress
        End Get
        Set(value As SQLJobStep)
            If value <> _SQLJobStepInProgress Then
                _SQLJobStepInProgress = value
                If cSPILog.LogIsActive Then
                    cSPILog.InsertMsg(String.Format("{0} SQLJobStepInProgress={1}",
                                                    ModuleName, _SQLJobStepInProgress))
                End If
            End If
        End Set
    End Property

    Private _LastCompleted As Date = DBDateZero
    ''' <summary>
    ''' Loaded from the job row at initialization and only read afterwards.
    ''' </summary>
    Private _LastNumScanned As Integer

    ''' <summary>
    ''' Values are None 0, Backup 1, CopyFiles 2 and Restore 3; Trim and NotSet are aliases, so Trim
    ''' equals Restore and NotSet equals None, and any comparison with Restore also matches Trim.
    ''' </summary>
    Public Enum SQLJobStep As Integer
        None = 0
        Backup
        CopyFiles
        Restore
        Trim = Restore
        ' names its callers use
        NotSet = [None]
    End Enum


    Public ReadOnly Property RootNode As NodeItem
        Get
            RootNode = m_RootNode
        End Get
    End Property
    ''' <summary>
    ''' Reports whether every root volume is NTFS or ReFS, checking only once all roots are valid.
    ''' Static locals in an instance property are kept per instance, and a False found during the
    ''' check stays cached because bVolumesChecked is already True.
    ''' </summary>
    Public ReadOnly Property AllNTFSandReFSVolumes As Boolean
        Get
            Static bAllNTFSandReFS As Boolean
            Static bVolumesChecked As Boolean
            If Not bVolumesChecked Then
                ' While any root is invalid the check is deferred and False is returned without
                ' caching anything, so a later call can still succeed.
                If Roots.NumValidPaths = Roots.RootPathDictionary.Count Then
                    bVolumesChecked = True
                    For Each RootItem As RootPathItem In Roots.RootPathDictionary.Values
                        If RootItem.Volume.FileSystemType <> "NTFS" _
                                AndAlso RootItem.Volume.FileSystemType <> "ReFS" Then
                            ' Returns with bAllNTFSandReFS still False, so every later call also
                            ' returns False.
                            Return False
                        End If
                    Next

                    bAllNTFSandReFS = True
                End If
            End If
            Return bAllNTFSandReFS
        End Get
    End Property
    ''' <summary>
    ''' Assigning DBDateZero ends timing and clears duration, file count and pause state; assigning
    ''' a new nonzero start keeps the accumulated duration.
    ''' </summary>
    Public Property FullScanStartTime As Date
        Get
            FullScanStartTime = m_FullScanStartTime
        End Get
        Set(value As Date)
            If value <> m_FullScanStartTime Then
                m_FullScanStartTime = value
                If m_FullScanStartTime = DBDateZero Then
                    m_FullScanDuration = TimeSpan.Zero
                    m_FullScanNumFiles = 0
                    m_FullScanPaused = False
                End If
                If cSPILog.LogIsActive() Then
                    cSPILog.InsertMsg(String.Format("FullScanStartTime={0:yyyy-MM-dd HH:mm:ss}",
                                                            m_FullScanStartTime))
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Adds the running stretch to m_FullScanDuration and restarts the stretch at now. Example:
    ''' start 10:00 and pause 10:05 give 5 minutes; resume at 10:20 and pause at 10:30 bring the
    ''' total to 15 minutes. Fields are written directly, so the FullScanStartTime log entry is not
    ''' produced.
    ''' </summary>
    Public Sub ScanPause()
        If m_FullScanStartTime <> DBDateZero AndAlso Not m_FullScanPaused Then
            Try
                m_FullScanDuration += DateTime.UtcNow - m_FullScanStartTime
                m_FullScanStartTime = DateTime.UtcNow
                m_FullScanPaused = True
                If cSPILog.LogIsActive() Then
                    cSPILog.InsertMsg(String.Format("ScanPause So far m_FullScanDuration={0}",
                                                    m_FullScanDuration))
                End If
            Catch ex As Exception
                SPI_AssertErrAttach(ex, String.Format("FullScanStartTime.ToLocalTime={0::yyyy-MM-dd HH:mm:ss}",
                                                      FullScanStartTime.ToLocalTime))
                ' On failure timing is abandoned through the property, which also clears duration,
                ' file count and pause state.
                FullScanStartTime = DBDateZero
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Restarts the stretch at now, so the paused interval is never counted; does nothing when no
    ''' full scan is being timed.
    ''' </summary>
    Public Sub ScanResume()
        If m_FullScanStartTime <> DBDateZero Then
            m_FullScanStartTime = DateTime.UtcNow
            m_FullScanPaused = False
            If cSPILog.LogIsActive() Then
                cSPILog.InsertMsg("ScanResume")
            End If
        End If
    End Sub
    ''' <summary>
    ''' Ignored while no full scan is timed; while paused only 0 is accepted, so a count reported
    ''' during a pause leaves the value that SaveFullScanStats will save unchanged.
    ''' </summary>
    Public Property FullScanNumFiles As Integer
        Get
            FullScanNumFiles = m_FullScanNumFiles
        End Get
        Set(value As Integer)
            If m_FullScanStartTime <> DBDateZero Then
                If Not (m_FullScanPaused AndAlso value <> 0) Then
                    m_FullScanNumFiles = value
                End If
            End If
        End Set
    End Property

    ReadOnly Property OneHourIsEqual As Boolean
        Get
            OneHourIsEqual = m_OneHourIsEqual       ' 1-hour FAT time difference is not significant
        End Get
    End Property

    Friend ReadOnly Property LastStarted As Date
        Get
            LastStarted = m_LastStarted
        End Get
    End Property

    Friend ReadOnly Property LastCompleted As Date
        Get
            LastCompleted = _LastCompleted
        End Get
    End Property

    ''' <summary>
    ''' The setter is one-way: False is stored, True is logged and dropped, so once any check turns
    ''' the journal off it stays off for the life of this instance.
    ''' </summary>
    Public Property UseChangeJournal As Boolean
        Get
            UseChangeJournal = m_UseChangeJournal
        End Get
        Set(value As Boolean)
            If value Then
                cSPILog.InsertMsg($"Attempt to set UseChangeJournal=True for Job '{m_RelationName}' ignored. ")
            Else
                m_UseChangeJournal = value
            End If
        End Set
    End Property

    ReadOnly Property RelPriorityIdx As Integer
        Get
            RelPriorityIdx = m_RelPriorityIdx
        End Get
    End Property

    ReadOnly Property LastFullScanDuration As Double
        Get
            LastFullScanDuration = m_LastFullScanDuration
        End Get
    End Property

    ReadOnly Property LastFullScanFiles As Integer
        Get
            LastFullScanFiles = m_LastFullScanFiles
        End Get
    End Property

    ReadOnly Property LastNumScanned As Integer
        Get
            LastNumScanned = _LastNumScanned
        End Get
    End Property

    ReadOnly Property Roots As RootPathSet
        Get
            Roots = m_Roots
        End Get
    End Property

    ReadOnly Property RelationId As Integer
        Get
            RelationId = m_RelationId
        End Get
    End Property

#End Region

#Region "Properties for the Job"

    ReadOnly Property RelIndex As Integer
        Get
            RelIndex = m_RelIndex
        End Get
    End Property

    ReadOnly Property Name As String
        Get
            Name = m_RelationName
        End Get
    End Property

    ReadOnly Property RetryFileCount As Integer
        Get
            RetryFileCount = m_RetryFileCount
        End Get
    End Property

    ReadOnly Property RetryFileWait As Double
        Get
            RetryFileWait = m_RetryFileWait
        End Get
    End Property

    ReadOnly Property MaxDelWarning As Integer
        Get
            MaxDelWarning = m_MaxDelWarning
        End Get
    End Property

    ReadOnly Property MaxDelCancel As Integer
        Get
            MaxDelCancel = m_MaxDelCancel
        End Get
    End Property

    ReadOnly Property Flags As SureSyncEnums.RelationFlags
        Get
            Flags = m_RelationFlags
        End Get
    End Property

    ReadOnly Property NumValidPaths As Integer
        Get
            NumValidPaths = m_Roots.NumValidPaths
        End Get
    End Property

    ReadOnly Property SavesHistory As Boolean
        Get
            SavesHistory = m_SavesHistory       ' Saves History, i.e. uses a change journal
        End Get
    End Property

    ReadOnly Property HasMultiWayRule As Boolean
        Get
            HasMultiWayRule = m_HasMultiWayRule
        End Get
    End Property

    ReadOnly Property HasRestoreRule As Boolean
        Get
            HasRestoreRule = m_HasRestoreRule       ' Has at least one rule that restores archives
        End Get
    End Property

    ''' <summary>
    ''' Needs CurrentNodeItem to have been assigned first, for example by InitSubfolder.
    ''' </summary>
    ReadOnly Property SubDir As String
        Get
            SubDir = m_CurrentNodeItem.FullSubFolder
        End Get
    End Property

    ReadOnly Property Initialized As Boolean
        Get
            Initialized = m_Initialized
        End Get
    End Property
    ''' <summary>
    ''' Answers False before initialization even when the flag bit is present; the And result is
    ''' treated as True when nonzero.
    ''' </summary>
    ReadOnly Property IsSQLProtectionJob() As Boolean
        Get
            If Initialized AndAlso (m_RelationFlags And RelationFlags.SQLProtectionJob) Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property
#End Region

#Region "Public Types"

    Public Property HasArchiveRoots() As Boolean
        Get
            Return _HasArchiveRoots
        End Get
        Set(ByVal value As Boolean)
            _HasArchiveRoots = value
        End Set
    End Property

    Public Property HasBackupRoots() As Boolean
        Get
            Return _HasBackupRoots
        End Get
        Set(ByVal value As Boolean)
            _HasBackupRoots = value
        End Set
    End Property

#End Region

#Region "JobItem methods associated with this class"
    ' Return True if this migration relation is created.
    Friend Function InitializeRelation(parent As JobItemsSet, _
                    RelationId As Integer, _
                    Index As Integer, _
                    AdjustTime As Boolean) As Boolean
        ' Returns True only when the relation was loaded, claimed as busy, its roots connected
        ' and, outside preview mode, at least one rule built. Every Exit Try reaches the final
        ' Return False, and Finally then runs Destructor. Exceptions are logged, the job is
        ' canceled in GUI runs, and the exception is rethrown to the caller.
        Dim RelationJobsRow As RelationJob
        Dim TraceIdx As Integer     ' Trace log index
        Try
            ' Index and id are stored before anything else so ModuleName, trace entries and
            ' Destructor can rely on them even when a later step fails.
            m_RelIndex = Index
            m_RelationId = RelationId

            ModuleName = "JobItem[" & Index & "]"

            TraceIdx = cSPI.SPIEnter(ModuleName & ".InitializeRelation")

            m_OneHourIsEqual = AdjustTime       ' 1-hour FAT time difference is not significant
            ' Counters are reset on every call, including the early exit taken by an instance that
            ' is already initialized.
            NumFilesDeleted = 0
            BytesDeleted = 0
            SourceBytes = 0
            SourceBytesForDelta = 0
            LocalDeltaBytes = 0
            DeltaModeBytes = 0
            BytesTransmitted = 0

            ' CurJobItem points at this job before the initialized check; Destructor sets it back
            ' to Nothing.
            CurJobItem = Me

            ' A second call on an initialized instance stops here without reloading anything; its
            ' Finally does not run Destructor because m_Initialized is still True.
            If m_Initialized Then
                Exit Function
            End If

            Dim dbtDesktopFolder As DesktopFolder = Nothing

            ' Both rows are read with AsNoTracking in one short-lived context that is closed
            ' before roots are built, so no database context stays open during the slower setup
            ' that follows.
            Using SyncContext As SureSyncEntities = cSyncDBAccess.CreateDBContext(Data.IsolationLevel.ReadCommitted)

                ' Deleted jobs are excluded by testing the IsDeleted bit; a missing or deleted job
                ' throws, and the Catch block logs and rethrows it.
                RelationJobsRow = EntityHelper.ExecuteLinqQuery(Of RelationJob)(Function() (From r In SyncContext.RelationJobs.AsNoTracking Where r.RelationId = m_RelationId AndAlso
                                                        (r.Flags And RelationFlags.IsDeleted) = 0 Select r).FirstOrDefault, "RelationJobsRow")

                If RelationJobsRow Is Nothing Then
                    Throw New ApplicationException("Could not locate Job.")
                End If

                dbtDesktopFolder = EntityHelper.ExecuteLinqQuery(Of DesktopFolder)(
                    Function() (From r In SyncContext.DesktopFolders.AsNoTracking Where r.DesktopFolderId = RelationJobsRow.DesktopFolderId Select r).FirstOrDefault, "DesktopFolderInfo")

            End Using

            With RelationJobsRow
                m_RelationName = .RelationName
                cSPI.cSPILog.InsertMsg(String.Format("Initializing Job: {0}, Id={1}",
                                                        m_RelationName, m_RelationId))
                ' The desktop folder's PromptStart and PromptStop bits are copied into the
                ' progress status flags so the run prompts before or after it.
                DesktopFolderName = dbtDesktopFolder.FolderName

                If dbtDesktopFolder.Flags And FolderFlags.PromptStart Then
                    cProgress.CurrentStatusFlags = cProgress.CurrentStatusFlags Or StatusPackage.StatusPkg_Flags.PromptBeforeRun
                End If

                If dbtDesktopFolder.Flags And FolderFlags.PromptStop Then
                    cProgress.CurrentStatusFlags = cProgress.CurrentStatusFlags Or StatusPackage.StatusPkg_Flags.PromptAfterRun
                End If

                ' Start and stop messages come from the job description first; the desktop folder
                ' description is parsed only when neither message was found there.
                If Len(.RelationDesc) > 0 Then
                    cProgress.CurrentStatus.JobStatus.ParseStartStopMessages(.RelationDesc)
                End If

                If Len(cProgress.CurrentStatus.JobStatus.PromptForStartMessage) = 0 _
                            AndAlso Len(cProgress.CurrentStatus.JobStatus.PromptForStopMessage) = 0 Then
                    cProgress.CurrentStatus.JobStatus.ParseStartStopMessages(dbtDesktopFolder.FolderDescription)
                End If

                ' Both Boolean arguments are True for every sync object type except the GUI
                ' interface.
                cProgress.StartStep(m_RelationName, m_RelationId, SyncObjType <> SPIEnums.SyncObjectTypes.GuiInterface, SyncObjType <> SPIEnums.SyncObjectTypes.GuiInterface)
                m_RetryFileCount = .RetryFileCount
                m_RetryFileWait = .RetryFileWait
                m_MaxDelWarning = .MaxDeletesWarning
                m_MaxDelCancel = .MaxDeletesCancel
                ' PriorityId is mapped to an index in the parent's priority definitions; a result
                ' of 0 is replaced by SchedPriorityIdx further down.
                m_RelPriorityIdx = parent.PriorityDefs.IdToIndex(.PriorityId)
                CompressLevel = .Compression
                ' Any nonzero stored level is normalized to 6, e.g. a stored 9 becomes 6; a stored
                ' 0 may still be raised to 6 by a server flag below.
                If CompressLevel <> 0 Then
                    CompressLevel = 6
                End If
                ' For SQL protection jobs the Encryption column holds the number of backup sets to
                ' keep.
                If .Flags And RelationFlags.SQLProtectionJob Then
                    SQLFileBkupSetsToKeep = .Encryption
                End If
                m_LastFullScanDuration = .LastFullScanDuration
                m_LastFullScanFiles = .LastFullScanFiles
                _LastNumScanned = .LastNumScanned
                m_LastStarted = .LastExecuted
                _LastCompleted = .LastCompleted
                ' The stored value is marked as UTC so later comparisons with UtcNow values use
                ' the same kind.
                ScanSecurDate = Date.SpecifyKind(.ScanSecurDate, DateTimeKind.Utc)
                m_RelationFlags = .Flags
                ' A SQL protection job always starts its step sequence with a backup.
                If m_RelationFlags And RelationFlags.SQLProtectionJob Then
                    SQLNextJobStepToProcess = SQLJobStep.Backup
                End If

                If SyncObjType = SPIEnums.SyncObjectTypes.GuiInterface Then
                    ' Make all masked out events visible by allowing them to be
                    ' LogEvent Items.
                    m_RelationFlags = m_RelationFlags Or RelationFlags.Reserved_0x00001000   ' Used to indicate that scheduler is not running in GUI
                End If
                ' Any nonzero And result counts as first use; ClearFirstUse clears it once a clean
                ' run ends.
                FirstUse = (m_RelationFlags And RelationFlags.FirstTimeUsed) > 0

            End With

            If m_RelPriorityIdx = 0 Then
                ' Inherit anything specified
                m_RelPriorityIdx = SchedPriorityIdx
            End If
            ' PriorityIdx, which BuildSQLFileTaskRequest uses for bandwidth, block size and thread
            ' priority, follows the job's final index.
            PriorityIdx = m_RelPriorityIdx

            If optForceFullScan Then
                ' User wants to force a full scan of all files.
                UserScanRequested = True
            End If
            ' Outside preview mode and when no stand-alone relation id is set, the job must be
            ' claimed in the database for this schedule, server and job; a failed claim throws
            ' before m_JobMadeBusy is set, so Destructor leaves that claim alone.
            If SyncRunMode <> SureSyncEnums.SyncRunModes.PreviewMode AndAlso
                            StandAloneRelId = 0 AndAlso
                            Not (New SPISyncBusy(cSyncCommon)).JobMakeBusy(cSyncCommon.ScheduleId,
                            RelationJobsRow.RelationId,
                            ServerSet.LocalServer.ServerId,
                            ServiceSet.JobId) Then
                ' Relation is already in progress. Ignore it.
                Throw New SPIException(cSPI, Nothing, 0,
                                        String.Format(SPI_Msg(4728), Name),
                                        EventSeverity.Error_, EventCategory.JobStatus, "")
            End If
            m_JobMadeBusy = True
            cProgress.SendRecRelationChanged(RelationJobsRow)

            ' Define the key components of this relation.
            m_Roots = New RootPathSet
            ' BuildPathList receives this job while its fields are already filled; the roots it
            ' creates are not connected until ConnectRoots further down.
            m_Roots.BuildPathList(Me)

            ' The root NodeItem is built from the row returned by FindOrCreateFileActionsRow, and
            ' only if no root node exists yet, under the same lock that guards
            ' FolderNodesByFolderId.
            Dim FileActnRow As FileAction = FindOrCreateFileActionsRow("", Nothing, True, Me)
            SyncLock FolderNodesByFolderId
                If m_RootNode Is Nothing Then
                    m_RootNode = New NodeItem(Nothing, Me, FileActnRow)
                    m_1stLevelNode = Nothing
                End If
            End SyncLock
            ' A user cancel during setup ends initialization here through Return False and
            ' Destructor.
            If IsJobCanceling(SyncStsTypes.UserCancel) Then
                Exit Try
            End If

            ' A root that is not the SQL protect source but names a database is a restore target,
            ' so the job will restore after copying; one such root is enough to set the flag.
            If m_RelationFlags And RelationFlags.SQLProtectionJob Then
                '...Check whether a restore is requested
                For Each RP As RootPathItem In Roots.RootPathDictionary.Values
                    If RP.IsSQLProtectSource = False AndAlso Not String.IsNullOrEmpty(RP.SqlDbName) Then
                        'Individual files within folders may be specified for backup so we check if the path will result in restoring.
                        m_SQLRestoreRequested = True
                    End If
                Next
            End If

            ' With no valid path the job is canceled using the cancel type matching GUI or service
            ' runs and a severe event is logged; initialization then fails.
            If m_Roots.NumValidPaths = 0 Then
                If SyncObjType = SPIEnums.SyncObjectTypes.GuiInterface Then
                    ' GUI is running
                    cSyncWatch.CancelJob(SyncStsTypes.UserCancel)
                Else
                    cSyncWatch.CancelJob(SyncStsTypes.UserCancelService)
                End If
                cSPI.SPI_ErrClear()
                cSyncCommon.LogEvent(EventSeverity.Severe,
                                            EventCategory.GeneralError, String.Format(SPI_Msg(4729), Me.Name),
                                            relationId:=Me.RelationId, alertSearchFilter:=AlertFilter_FilterTypes.Critical)

                Exit Try
            End If

            ' Adds BackupPathSpecified in memory when any root has a backup root path, stopping at
            ' the first one found.
            If (m_RelationFlags And RelationFlags.BackupPathSpecified) = 0 _
                            Then
                For Each RT As RootPathItem In Roots.RootPathDictionary.Values
                    If Len(RT.BackupRootPath) > 0 Then
                        m_RelationFlags = m_RelationFlags Or RelationFlags.BackupPathSpecified
                        Exit For
                    End If
                Next
            End If

            ' ConnectRoots can move the sync status to Canceled or beyond, in which case
            ' initialization fails here.
            m_Roots.ConnectRoots()
            If cSyncCommon.SyncStatus >= SyncStsTypes.Canceled Then
                Exit Try
            End If
            ' A zero level is raised to 6 when any root's server carries the CompressTransmissions
            ' flag; the first such server is named in the log.
            If CompressLevel = 0 Then
                For Each RP As RootPathItem In Roots.RootPathDictionary.Values
                    If RP.Server.Flags And SPIServerItem.ServersFlags.CompressTransmissions Then
                        If cSPILog.LogIsActive() Then
                            cSPILog.InsertMsg(String.Format("Compression is being forced because {0} specified compression. ", RP.Server.ServerName))
                        End If
                        CompressLevel = 6
                        Exit For
                    End If
                Next
            End If

            ' if CompressLevel is still set then check the number of unique Agents used and 
            'force compression off if there is only one agent.
            If CompressLevel Then
                ' Compression is kept only if the roots use at least two different agent names;
                ' AgentName holds the first nonblank upper-case name. Example: roots on agents A,
                ' A, B set bMulti at the third root, while A, A, A set CompressLevel back to 0.
                Dim AgentName As String = ""
                Dim bMulti As Boolean
                For Each RP As RootPathItem In Roots.RootPathDictionary.Values
                    If Len(AgentName) = 0 Then
                        AgentName = RP.ComService.ComServerNameUpper
                    End If
                    If RP.ComService.ComServerNameUpper <> AgentName Then
                        bMulti = True
                        Exit For
                    End If
                Next
                If Not bMulti Then
                    CompressLevel = 0
                    cSPILog.InsertMsg("Compression suppressed because only one agent is used. ")
                End If
            End If
            ' Disable compression if FTP paths exist.
            If FTPPathPresent Then
                ' FTP paths turn compression off whatever the agent count, and the job set is told
                ' that an FTP path is present.
                CompressLevel = 0
                JobSet.FTPPathInJob = True
            End If

            '...Make sure the OneHourIsEqual is set to False if all the volumes are NTFS or ReFS.
            If Not FTPPathPresent Then
                ' Without FTP paths, the one-hour tolerance is dropped when every root has a
                ' volume on NTFS or ReFS; a root with no volume object counts as non-NTFS and
                ' keeps the tolerance.
                Dim bFoundNonNtfs As Boolean
                For Each RP As RootPathItem In Roots.RootPathDictionary.Values
                    If RP.Volume Is Nothing OrElse (RP.Volume.FileSystemType <> "NTFS" AndAlso RP.Volume.FileSystemType <> "ReFS") Then
                        bFoundNonNtfs = True
                        Exit For
                    End If
                Next
                If Not bFoundNonNtfs Then
                    m_OneHourIsEqual = False
                End If
            End If

            If SyncRunMode <> SureSyncEnums.SyncRunModes.PreviewMode Then
                ' Rules are built only outside preview mode, so in preview Rules stays Nothing and
                ' NotEnoughPaths returns False at its first check.
                Rules = New RuleSet
                Rules.Initialize(Me)
                '...Saves history if Sync method rule is set for SureSync v3
                m_SavesHistory = (Rules.HasMultiWayRule AndAlso ((m_RelationFlags And RelationFlags.KeepHistory) <> 0))
                m_HasMultiWayRule = Rules.HasMultiWayRule

                m_HasRestoreRule = Rules.HasRestoreRule

                ' Called after Rules exists because it reads MustScanRelation and HasMultiWayRule;
                ' it may override m_SavesHistory set just above.
                SetChangeJournalUse()
                If SyncObjType = SPIEnums.SyncObjectTypes.GuiInterface Then
                    Rules.AddRuleMap(SureSyncEnums.RuleMethods.GuiAssignRelativeFolders,
                                     SureSyncEnums.RuleMethods.CopyExactFile)
                End If

                Roots.CheckForVolumeChanges()
            Else
                ' This relation is in Preview Mode, so the NTFS Change Journal can not be used.
                m_RelationFlags = m_RelationFlags And Not RelationFlags.UsesChangeJournal
                ' In preview the flag bit is cleared and the journal turned off here directly,
                ' because SetChangeJournalUse is not called in this mode.
                UseChangeJournal = False
            End If

            If cSPILog.LogIsActive Then
                cSPILog.InsertMsg(String.Format("Job Id={0}, Name={1}, CompressLevel={2}, SQLFileBkupSetsToKeep={3}",
                                                    Me.RelationId, Name, CompressLevel, SQLFileBkupSetsToKeep) & vbCrLf & _
                                                    String.Format("Flags={0}", Flags.ToString) & vbCrLf &
                                                    String.Format("FTPPathPresent={0}, HasArchiveRoots={1}, " _
                                                    & "HasMultiWayRule={2}, HasRestoreRule={3}, " _
                                                    & "MaxDelCancel={4}, MaxDelWarning={5}",
                                                    FTPPathPresent, HasArchiveRoots,
                                                    HasMultiWayRule, HasRestoreRule,
                                                    MaxDelCancel, MaxDelWarning))
            End If

            ' Path coverage is checked once rules exist; a True result from NotEnoughPaths has
            ' already marked AnyRelationAborted.
            If NotEnoughPaths() Then
                If SyncObjType = SPIEnums.SyncObjectTypes.GuiInterface Then
                    ' GUI is running
                    cSyncWatch.CancelJob(SyncStsTypes.UserCancel)
                Else
                    cSyncWatch.CancelJob(SyncStsTypes.UserCancelService)
                End If
                cSPI.SPI_ErrClear()
                cSyncCommon.LogEvent(EventSeverity.Severe,
                                            EventCategory.GeneralError, String.Format(SPI_Msg(4729), Me.Name),
                                            relationId:=Me.RelationId, alertSearchFilter:=AlertFilter_FilterTypes.Critical)
                Exit Try
            End If


            cProgress.StartInitTask(SPI_Msg(658))

            ' Initialization needs at least one root and, outside preview mode, one rule;
            ' otherwise Finally runs Destructor.
            m_Initialized = (Roots.RootPathDictionary.Count > 0 AndAlso (Rules Is Nothing OrElse Rules.RulesList.Count > 0))

            Return m_Initialized

        Catch ex As Exception
            ' Errors are logged as severe, the GUI run is canceled, and the exception is rethrown;
            ' Finally still runs Destructor because m_Initialized is False.
            SPI_AssertErrAttach(ex)
            cSyncCommon.LogEvent(EventSeverity.Severe,
                                            EventCategory.GeneralError, "",
                                            relationId:=Me.RelationId, alertSearchFilter:=AlertFilter_FilterTypes.Critical)
            If SyncObjType = SPIEnums.SyncObjectTypes.GuiInterface Then
                ' GUI is running
                cSyncWatch.CancelJob(SyncStsTypes.UserCancel)
            End If
            Throw

        Finally
            ' Destructor is the single cleanup path for every failed attempt, releasing whatever
            ' busy claim, roots and rules were set up so far.
            If Not m_Initialized Then
                Destructor()
            End If
            cSPI.SPIExit(TraceIdx)
        End Try
        ' Reached after any Exit Try above.
        Return False
    End Function

    Private Sub Destructor()
        ' Releases the job: saves the end of the file-id block, decides whether first-use flags
        ' may be cleared, clears the busy columns and lock file, logs statistics and disposes
        ' roots and rules. Callers are Dispose and a failed InitializeRelation; all of this work
        ' is skipped for a job that was never made busy.
        Dim TraceIdx As Integer     ' Trace log index
        Dim ReleaseTablesMutex As Boolean
        Try
            TraceIdx = cSPI.SPIEnter(ModuleName & ".Destructor")
            ' Cleared first, so other code stops treating this instance as the current job while
            ' it is torn down.
            CurJobItem = Nothing

            cSyncLicense.SaveLicenseChanges()

            cSyncWatch.StopMonitoringRelation(RelIndex)
            ' LockJobList is taken before LockTables and released after it in Finally;
            ' ReleaseTablesMutex is set once both are held and gates their release.
            JobSet.LockJobList.WaitOne()
            cSyncCommon.LockTables.WaitOne()
            ReleaseTablesMutex = True

            ' Make sure we release any work and make job not busy
            If m_JobMadeBusy Then
                ' The last id of the reserved block is saved under a name built from the relation
                ' id, e.g. FileId42 for relation 42.
                If m_FileIdLast > 0 Then
                    cSyncDBAccess.ControlValueSet("FileId" & CStr(m_RelationId), m_FileIdLast)
                    m_FileIdHigh = 0
                End If

                Dim FirstUseSaved As Boolean = False
                ' Statistics and first-use decisions need initialized roots; a job made busy but
                ' not initialized goes straight to the database release.
                If m_Initialized AndAlso (Not Roots Is Nothing) Then


                    AnyRelationAborted = AnyRelationAborted Or _
                        JobSet.RelationAborted

                    ' Adds the number of roots that are no longer valid, e.g. 4 roots with 3 valid
                    ' add 1.
                    JobPathsInvalidated += (Roots.RootPathDictionary.Count - NumValidPaths)

                    Dim ActCounts As JobStatistics = cProgress.CurrentRelationStatistics

                    ' Outside settings-only backups, every aged node is purged regardless of the
                    ' purge timer because PurgeAll is True.
                    If SyncRunMode <> SureSyncEnums.SyncRunModes.SettingsOnlyBackup Then
                        'Here we purge obsolete nodes to clean up child node that may have been missed in the past. 
                        PurgeObsoleteNodes(True)
                    End If

                    ' First-use flags may be cleared only after a clean finish: no warnings, not
                    ' canceled by user or service, status not -1, not the GUI, and not a verify,
                    ' settings-only or source-only backup run.
                    If ActCounts.NumWarnings = 0 AndAlso
                       cSyncCommon.SyncStatus <> SyncStsTypes.UserCancelService AndAlso
                       cSyncCommon.SyncStatus <> SyncStsTypes.UserCancel AndAlso
                       cSyncCommon.SyncStatus <> -1 AndAlso
                       SyncObjType <> SPIEnums.SyncObjectTypes.GuiInterface AndAlso
                       SyncRunMode <> SureSyncEnums.SyncRunModes.VerifyMode AndAlso
                       SyncRunMode <> SureSyncEnums.SyncRunModes.SettingsOnlyBackup AndAlso
                       SyncRunMode <> SureSyncEnums.SyncRunModes.SourceOnlyBackup Then
                        ' FirstUseSaved becomes True when the job is in first use, scans
                        ' subfolders, or any root is still in first use.
                        If FirstUse OrElse (Flags And RelationFlags.ScanSubFolders) Then
                            ' Clear the FirstUse flag for All paths.
                            FirstUseSaved = True
                        End If
                        For Each RootPthItem As RootPathItem In Roots.RootPathDictionary.Values
                            If RootPthItem.PathFirstUse Then
                                FirstUseSaved = True
                            End If
                        Next
                    End If
                End If

                ' A tracked query is used here because the row is modified and saved.
                Using SyncContext As SureSyncEntities = cSyncDBAccess.CreateDBContext(System.Data.IsolationLevel.ReadCommitted)
                    Dim rel As RelationJob = EntityHelper.ExecuteLinqQuery(Of RelationJob)(
                        Function() (From r In SyncContext.RelationJobs Where
                                                        r.RelationId = RelationId AndAlso
                                                        (r.Flags And RelationFlags.IsDeleted) = 0 Select r).FirstOrDefault, "RelationJobsRow")
                    If Not rel Is Nothing Then
                        With rel
                            ' Busy columns are cleared on every release, whether the run finished
                            ' or was canceled.
                            .BusyScheduleId = Nothing   ' Don't indicate that the job is still busy
                            .BusyProcessId = Nothing   ' Don't indicate that the job is still busy

                            ' ScanSecurDate and LastScheduleId advance only for runs below
                            ' Canceled status or GUI runs; a ScheduleId of 0 or less leaves
                            ' LastScheduleId unchanged.
                            If cSyncCommon.SyncStatus < SyncStsTypes.Canceled _
                                            OrElse SyncObjType = SPIEnums.SyncObjectTypes.GuiInterface Then
                                ' don't do these updates if the job was aborted for time or other reason
                                .ScanSecurDate = .LastExecuted
                                If cSyncCommon.ScheduleId > 0 Then
                                    ' Don't save schedule id for SureSync Mode
                                    .LastScheduleId = cSyncCommon.ScheduleId
                                End If
                            End If
                        End With
                        cSyncDBAccess.SaveChanges(SyncContext)

                        cProgress.SendRecRelationChanged(rel)
                    End If
                End Using
                ' The job's lock file (taken by JobMakeBusy) is let go with its busy columns.
                Call (New SPISyncBusy(cSyncCommon)).JobReleaseLock(RelationId)

                ' Everything below needs initialized roots.
                If Not m_Initialized OrElse Roots Is Nothing Then
                    Exit Try
                End If

                If cSyncCommon.SyncStatus < SyncStsTypes.Canceled _
                            OrElse SyncObjType = SPIEnums.SyncObjectTypes.GuiInterface Then
                    ' don't do these updates if the job was aborted for time or other reason

                    If FirstUseSaved Then
                        ClearFirstUse()
                    End If
                End If

                ' In preview mode the journals are checkpointed only when the preview ended below
                ' Canceled status.
                If cSyncCommon.SyncStatus < SyncStsTypes.Canceled AndAlso
                                        SyncRunMode = SureSyncEnums.SyncRunModes.PreviewMode Then
                    CheckpointPreviewedJournals()
                End If

                If SyncObjType <> SPIEnums.SyncObjectTypes.GuiInterface Then
                    cProgress.SendStatus()
                End If

                ' Must run before the roots are disposed, because it reads each root's scan counts
                ' and durations.
                LogRelationStats()

                ' Roots and Rules are disposed and set to Nothing, so NotEnoughPaths afterwards
                ' returns False at its Rules check.
                m_Roots.Dispose()
                m_Roots = Nothing

                If Not Rules Is Nothing Then
                    Rules.Dispose()
                    Rules = Nothing
                End If
            End If

            GC.SuppressFinalize(Me)
            ' Cleared last, also for a job that was never made busy.
            m_Initialized = False

        Catch ex As Exception
            ' Failures are reported but not rethrown, so the mutexes are still released in
            ' Finally.
            AssertDebugNotify(ex)
        Finally
            cSPI.SPIExit(TraceIdx)
            If ReleaseTablesMutex Then
                cSyncCommon.LockTables.ReleaseMutex()
                JobSet.LockJobList.ReleaseMutex()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Each valid root's volume is told that the preview for this job index is complete; invalid
    ''' roots are skipped.
    ''' </summary>
    Private Sub CheckpointPreviewedJournals()
        For Each RootItem As RootPathItem In Roots.RootPathDictionary.Values
            If RootItem.IsValid Then
                RootItem.Volume.CheckpointFromPreviewComplete(RelIndex)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Clears first-use state in memory and in the database: the job row loses FirstTimeUsed and
    ''' ScanSubFolders, and each valid root still in first use loses PathFirstUse. It takes
    ''' LockTables itself; called from Destructor, which already owns that mutex, the same thread
    ''' re-enters it and each WaitOne is matched by one ReleaseMutex.
    ''' </summary>
    Friend Sub ClearFirstUse()
        ' Clear the FirstUse flag for All paths.
        Dim TraceIdx As Integer     ' Trace log index
        Try
            TraceIdx = cSPI.SPIEnter(ModuleName & ".ClearFirstUse")

            cSyncCommon.LockTables.WaitOne()

            FirstUse = False
            m_RelationFlags = m_RelationFlags And Not RelationFlags.FirstTimeUsed

            ' Don't rerun the initial scan of the entire migration job
            UserScanRequested = False

            Using SyncContext As SureSyncEntities = cSyncDBAccess.CreateDBContext(System.Data.IsolationLevel.ReadCommitted)
                ' Save some database fields.

                Dim relJob As RelationJob = EntityHelper.ExecuteLinqQuery(Of RelationJob)(
                    Function() (From r In SyncContext.RelationJobs Where r.RelationId = RelationId AndAlso
                                    (r.Flags And RelationFlags.IsDeleted) = 0 Select r).FirstOrDefault, "RelationJobsRow")
                If Not (relJob Is Nothing) Then
                    Dim MaskOut As Integer
                    ' Example: flags with both bits set lose both; when neither bit is set,
                    ' MaskOut equals Flags and the property is left untouched.
                    MaskOut = relJob.Flags And Not (RelationFlags.FirstTimeUsed Or RelationFlags.ScanSubFolders)
                    If MaskOut <> relJob.Flags Then
                        relJob.Flags = MaskOut
                    End If
                End If

                For Each RootItem As RootPathItem In Roots.RootPathDictionary.Values
                    ' Invalid roots keep PathFirstUse, so their first-use handling stays pending
                    ' for a later run.
                    If RootItem.PathFirstUse _
                                AndAlso RootItem.IsValid Then
                        RootItem.PathFirstUse = False
                        Dim RP As RootPath = EntityHelper.ExecuteLinqQuery(Of RootPath)(
                            Function() (From r In SyncContext.RootPaths Where r.RelationId = RelationId AndAlso r.RootPathId = RootItem.RootPathId AndAlso
                                            (r.Flags And SPIEnums.RootPathFlags.IsDeleted) = 0 Select r).FirstOrDefault, "RootPathsRow")
                        If Not (RP Is Nothing) Then
                            Dim MaskOut As Integer
                            MaskOut = RP.Flags And Not SPIEnums.RootPathFlags.PathFirstUse
                            If MaskOut <> RP.Flags Then
                                RP.Flags = MaskOut
                            End If
                        End If
                    End If
                Next
                ' One SaveChanges writes the job row and every changed root row together.
                cSyncDBAccess.SaveChanges(SyncContext)

            End Using
        Catch ex As Exception
            ' Errors are reported and not rethrown; LockTables is still released in Finally.
            cSyncCommon.DebugNotify(ex)
        Finally
            cSPI.SPIExit(TraceIdx)
            cSyncCommon.LockTables.ReleaseMutex()
        End Try
    End Sub

    ''' <summary>
    ''' Saves the timed full scan to the job row: timing is paused, runs of 24 hours or more are
    ''' discarded, and otherwise the date, the duration in seconds and the file count are stored.
    ''' Returns True only when the row was saved, and False at once when no full scan is timed.
    ''' </summary>
    Friend Function SaveFullScanStats() As Boolean
        Dim rv As Boolean
        Dim TraceIdx As Integer     ' Trace log index
        If m_FullScanStartTime <> DBDateZero Then
            Try
                TraceIdx = cSPI.SPIEnter(ModuleName & ".SaveFullScanStats")

                cSyncCommon.LockTables.WaitOne()
                ' Pausing first folds the running stretch into m_FullScanDuration so the saved
                ' duration is current.
                ScanPause()
                cSPI.cSPILog.InsertMsg(String.Format("ScanDuration={0}, NumFilesScanned={1}",
                                                     m_FullScanDuration.ToString, FullScanNumFiles))
                ' Example: 25 hours of accumulated time is discarded and timing reset; 23 hours is
                ' saved as 82800 seconds.
                If m_FullScanDuration.TotalHours >= 24 Then
                    cSPI.cSPILog.InsertMsg(String.Format("m_FullScanDuration={0} and is " &
                                                         "considered too long to be useful and is being discarded. ", m_FullScanDuration))
                    FullScanStartTime = DBDateZero
                    m_FullScanDuration = TimeSpan.Zero
                    Exit Try
                Else
                    Using SyncContext As SureSyncEntities = cSyncDBAccess.CreateDBContext(System.Data.IsolationLevel.ReadCommitted)

                        Dim rp As RelationJob = EntityHelper.ExecuteLinqQuery(Of RelationJob)(
                            Function() (From r In SyncContext.RelationJobs Where r.RelationId = RelationId AndAlso
                                            (r.Flags And RelationFlags.IsDeleted) = 0 Select r).FirstOrDefault,
                                                                                      "RelationJobsRow")
                        rp.LastFullScanDate = DateTime.UtcNow
                        rp.LastFullScanDuration = m_FullScanDuration.TotalSeconds
                        rp.LastFullScanFiles = FullScanNumFiles
                        If cSPILog.LogIsActive Then
                            cSPILog.InsertMsg($"LastFullScanDuration={TimeSpan.FromSeconds(rp.LastFullScanDuration)}, " _
                                              & $"LastFullScanFiles={rp.LastFullScanFiles:n0}")
                        End If
                        m_LastFullScanDuration = rp.LastFullScanDuration
                        m_LastFullScanFiles = rp.LastFullScanFiles
                        cSyncDBAccess.SaveChanges(SyncContext)
                        rv = True
                        ' Timing ends only when no scans are pending; otherwise it stays paused
                        ' with its accumulated duration for the next save.
                        If NumPendingScans(False) = 0 Then
                            FullScanStartTime = DBDateZero
                        End If
                    End Using
                End If
            Catch ex As Exception
                cSyncCommon.DebugNotify(ex)
                ' Any error stops timing, so a partial measurement is not saved on a later call.
                FullScanStartTime = DBDateZero
            Finally
                cSPI.SPIExit(TraceIdx)
                cSyncCommon.LockTables.ReleaseMutex()
            End Try
        End If

        Return rv

    End Function

#End Region

#Region "InitializeRelation"

    ''' <summary>
    ''' Writes per-root scan statistics, an optional cancel notice, job statistics and the
    ''' end-of-job alert text; Destructor calls it while roots still exist.
    ''' </summary>
    Private Sub LogRelationStats()
        Dim TraceIdx As Integer     ' Trace log index
        Try
            TraceIdx = cSPI.SPIEnter(ModuleName & ".LogRelationStats")

            ' Log number of objects scanned
            Dim msg As String = ""
            Dim eventSev As EventSeverity = EventSeverity.Info
            ' Roots with zero items are skipped; the item count is used as a Boolean.
            For Each R As RootPathItem In Roots.RootPathDictionary.Values
                If R.NumItemsInAllScans Then
                    If Len(msg) > 0 Then
                        msg &= Environment.NewLine
                    End If
                    msg &= $"{R.NumItemsInAllScans:n0} items scanned, " &
                                        $"duration={TimeSpanDisplayShort(R.DurationOfAllScans)}, " &
                                        $"for {R(False)}"
                    ' Slow scanning is flagged when items plus subfolders exceed 1000, total scan
                    ' time exceeds 5 minutes and the rate is under 500 per minute. Example: 3000
                    ' items and 200 subfolders over 10 minutes give 320 per minute and raise the
                    ' event to a warning.
                    If R.NumItemsInAllScans + R.NumSubfoldersInLastScan > 1000 Then
                        If R.DurationOfAllScans.TotalMinutes > 5 Then
                            If (R.NumItemsInAllScans + R.NumSubfoldersInLastScan) / R.DurationOfAllScans.TotalMinutes < 500 Then
                                msg &= Environment.NewLine &
                                       $"Machine performance issue: {(R.NumItemsInAllScans + R.NumSubfoldersInLastScan) / R.DurationOfAllScans.TotalMinutes:n0} items scanned/minute on {R(False)}"
                                eventSev = EventSeverity.Warning_
                            End If
                        End If
                    End If
                End If
            Next

            ' One event carries the lines of all roots, at warning level if any root was slow.
            If Len(msg) > 0 Then
                cSyncCommon.LogEvent(eventSev,
                                                    EventCategory.ScanStatistics, msg, relationId:=RelationId)
            End If

            ' A cancel event is logged only when the canceller is known, outside the GUI, and the
            ' canceller is not SYSTEM in any letter case.
            If cSyncCommon.SyncStatus = SyncStsTypes.UserCancelService OrElse
                   cSyncCommon.SyncStatus = SyncStsTypes.UserCancel Then
                If Len(CanceledBy) > 0 Then
                    If SyncObjType <> SPIEnums.SyncObjectTypes.GuiInterface AndAlso
                               CanceledBy.ToUpperInvariant <> "SYSTEM" Then
                        ' GUI already logs this event.
                        Dim ErrMsg As String = String.Format(
                            "Job Canceled: {0}, by {1} on {2}", m_RelationName,
                            CanceledBy, CanceledFrom)
                        If Len(CancelComment) > 0 Then
                            ErrMsg = ErrMsg & String.Format(", Cmt='{0}'",
                                                    CancelComment)
                        End If
                        cSPI.SPI_ErrClear()
                        cSyncCommon.LogEvent(EventSeverity.Info, EventCategory.UserAlertEvent,
                                                    ErrMsg, relationId:=RelationId)
                    End If
                End If
            End If

            ' Log event(s) for all the elements of the Relation:
            If SyncRunMode <> SureSyncEnums.SyncRunModes.SettingsOnlyBackup Then
                ' Statistics are written for every run mode except settings-only backups.
                JobSet.WriteStatistics(BytesDeleted,
                                       BytesTransmitted,
                                       SourceBytes, SourceBytesForDelta,
                                       LocalDeltaBytes, DeltaModeBytes, Me, False)
            End If
            ' Summary events are logged only after more than one progress step and when the sync
            ' object type is Null.
            If cProgress.StepCount > 1 AndAlso
                   SyncObjType = SPIEnums.SyncObjectTypes.Null Then
                cSyncCommon.LogEvent(EventSeverity.Info, SPIBase.EventCategory.Trace_,
                                                    String.Format(SPI_Msg(4736),
                                                m_RelationName), relationId:=RelationId)

                Dim ActCounts As JobStatistics = cProgress.CurrentRelationStatistics

                ' Settings-only backups log folder and file counts as backup statistics and add
                ' nothing to the end-of-job alert; other modes append each message to
                ' EOJAlertRecord and log it as a trace event.
                If SyncRunMode = SureSyncEnums.SyncRunModes.SettingsOnlyBackup Then
                    Msg = String.Format(
                        SPI_Msg(4737) &
                        SPI_Msg(4738),
                            ActCounts.FoldersAdded, ActCounts.FoldersAltered,
                            ActCounts.FoldersDeleted, ActCounts.FoldersScanned)
                    cSyncCommon.LogEvent(EventSeverity.Info, SPIBase.EventCategory.BackupStatistics, Msg, relationId:=RelationId)
                    Msg = String.Format(
                        SPI_Msg(4739),
                        cSPI.SPI_FormatByteCount(ActCounts.BytesCopied), cSPI.SPI_FormatByteCount(BytesDeleted),
                        ActCounts.FilesAdded, ActCounts.FilesReplaced, ActCounts.FilesAltered,
                        ActCounts.FilesDeleted, ActCounts.FilesScanned)
                    cSyncCommon.LogEvent(EventSeverity.Info, SPIBase.EventCategory.BackupStatistics, Msg, relationId:=RelationId)

                Else
                    ' A blank line separates this job's text from statistics already in the alert
                    ' record.
                    If Len(JobSet.EOJAlertRecord.Message) > 0 Then
                        JobSet.EOJAlertRecord.Message &= vbCrLf & vbCrLf
                    End If
                    JobSet.EOJAlertRecord.Message &= "Statistics for Job: " & m_RelationName
                    Msg = String.Format(
                        SPI_Msg(4740),
                            ActCounts.FoldersAdded, ActCounts.FoldersAltered,
                            ActCounts.FoldersDeleted, ActCounts.FoldersScanned)
                    JobSet.EOJAlertRecord.Message &= vbCrLf & Msg
                    cSyncCommon.LogEvent(EventSeverity.Info, SPIBase.EventCategory.Trace_, Msg, relationId:=RelationId)
                    Msg = String.Format(
                        SPI_Msg(4741),
                        cSPI.SPI_FormatByteCount(ActCounts.BytesCopied), cSPI.SPI_FormatByteCount(BytesDeleted),
                        ActCounts.FilesAdded, ActCounts.FilesReplaced, ActCounts.FilesAltered,
                        ActCounts.FilesDeleted, ActCounts.FilesScanned)
                    JobSet.EOJAlertRecord.Message &= vbCrLf & Msg
                    cSyncCommon.LogEvent(EventSeverity.Info, SPIBase.EventCategory.Trace_, Msg, relationId:=RelationId)
                End If

                Msg = String.Format(SPI_Msg(6672),
                                   ActCounts.NumWarnings, ActCounts.NumExceptions,
                                   cSPI.SPI_FormatByteCount(BytesTransmitted))

                If SyncRunMode <> SureSyncEnums.SyncRunModes.SettingsOnlyBackup Then
                    JobSet.EOJAlertRecord.Message &= vbCrLf & Msg
                End If
                cSyncCommon.LogEvent(EventSeverity.Info, SPIBase.EventCategory.Trace_, Msg, relationId:=RelationId)

                'now log the job statustime
                Dim JobTime As Double = cProgress.StepDuration.TotalSeconds
                ' The closing event carries the step duration in seconds and the bytes copied;
                ' canceled runs get a Canceled message, other endings the standard completion
                ' text.
                If cSyncCommon.SyncStatus = SyncStsTypes.UserCancelService OrElse
                  cSyncCommon.SyncStatus = SyncStsTypes.UserCancel Then
                    Msg = String.Format(String.Format("Job ""{0}"" Canceled. Duration {1}. ", m_RelationName,
                                                cSPI.SPI_FormatDuration(JobTime)))

                    If SyncRunMode <> SureSyncEnums.SyncRunModes.SettingsOnlyBackup Then
                        JobSet.EOJAlertRecord.Message &= vbCrLf & Msg
                    End If
                    cSyncCommon.LogEvent(EventSeverity.Info, EventCategory.JobEvent, Msg, relationId:=RelationId,
                                                        bytesTransferred:=ActCounts.BytesCopied, spentTime:=JobTime)
                Else
                    Msg = String.Format(SPI_Msg(4745) & SPI_Msg(4744), m_RelationName, cSPI.SPI_FormatDuration(JobTime))
                    If SyncRunMode <> SureSyncEnums.SyncRunModes.SettingsOnlyBackup Then
                        JobSet.EOJAlertRecord.Message &= vbCrLf & Msg
                    End If
                    cSyncCommon.LogEvent(EventSeverity.Info, EventCategory.JobEvent, Msg, relationId:=RelationId,
                                                        bytesTransferred:=ActCounts.BytesCopied, spentTime:=JobTime)
                End If

                ActCounts = Nothing
            End If

        Catch ex As Exception
            AssertDebugNotify(ex, "", "", "", True, MsgBoxStyle.Exclamation)
        Finally
            cSPI.SPIExit(TraceIdx)
        End Try
    End Sub

    Public Function InvalidatePath(RootItem As RootPathItem _
                                   , Optional LogError As Boolean = True _
                                   ) As Boolean
        ' This function is called when connection is lost to all the volumes within a path.
        ' It returns TRUE if the job should be aborted.
        ' At present volumes have no way of indicating that they should be dropped
        ' so dropping is not supported.
        Dim rv As Boolean

        Dim TraceIdx As Integer     ' Trace log index
        Try
            TraceIdx = cSPI.SPIEnter(ModuleName & ".InvalidatePath")

            cSPI.SPI_ErrClear()
            ' The request flag is read and then cleared, so agent connections are dropped below
            ' only when the flag was set on entry.
            Dim RequestedToInvalidate As Boolean = RootItem.InvalidateForConnectionLoss
            cSPI.cSPILog.InsertMsg("Request to invalidate Path=" & RootItem(False), True)
            RootItem.InvalidateForConnectionLoss = False  ' We got the message

            g_PathLostOnCurrentJournalItem = True
            ' Drop all the volumes for this root path.
            If Not RootItem.IsValid Then
                ' It is already invalid so don't invalidate it here.
                cSyncWatch.RootPathWasDropped(RootItem)
                ' Leaving through GoTo still runs Finally, which reports the agent drop for this
                ' invalid root; the result stays False.
                GoTo exit_Invalidate_Path
            End If

            ' Queued work for this job and root index is marked lost before the root is flagged
            ' invalid.
            cQueueMgr.MarkLostPaths(RelIndex, RootItem.RootIndex)

            ' Log the loss of connection.
            If LogError Then
                cSPI.SPI_ErrClear()
                cSyncCommon.LogEvent(EventSeverity.Error_,
                                                EventCategory.ValidationEvent, SPI_Msg(570), Nothing, RootItem.Path,,
                                                RootItem.ComServiceName,
                                                relationId:=RelationId,
                                                rootPathId:=RootItem.RootPathId, desc:=RootItem(False),
                                                alertSearchFilter:=AlertFilter_FilterTypes.LostPaths)
                ' ReportedAsOffline is set only when the loss was actually logged.
                RootItem.ReportedAsOffline = True
            End If

            RootItem.IsValid = False
            ' Mark the path as invalid but keep it in the database.
            RootItem.Validated = False
            RootItem.NoScanSubDir = ""
            RootItem.Server.PrivilegesEnabled = Nothing

            Dim AgentChanged As Boolean
            If RequestedToInvalidate Then
                RootItem.ComService.DropConnections(AgentChanged,
                                  True)
            End If
            ' Losing this root can leave a rule without enough paths; then the job is canceled and
            ' True tells the caller to abort.
            If NotEnoughPaths() Then
                rv = True
                CancelDueToTooFewPaths()
                GoTo exit_Invalidate_Path
            End If

            cSyncWatch.RootPathWasDropped(RootItem)

            ' A retry is scheduled only while file I/O is still connected and either the journal
            ' is connected or this root does not use the journal.
            If RootItem.ComService.FileIOConnected Then
                ' Wait for connection to restore
                If RootItem.ComService.JrnlConnected OrElse
                       Not RootItem.UseChangeJournal Then
                    cSyncWatch.TriggerPathRetry(RootItem)
                End If
            End If

        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            cSyncCommon.LogEvent(EventSeverity.Critical,
                                            EventCategory.InternalError, SPI_Msg(6673),
                                            Nothing, RootItem.Path, False,
                                            RootItem.ComServiceName,
                                            relationId:=RelationId, rootPathId:=RootItem.RootPathId, desc:=RootItem(False),
                                            alertSearchFilter:=AlertFilter_FilterTypes.Critical)
        Finally
            ' Runs on every exit, including both GoTo paths, so queued work for this root's agent
            ' is invalidated whenever the root ends invalid.
            If Not RootItem.IsValid Then
                ' Agent has dropped this volume and invalidated 
                '   at least one path.
                ' Invalidate work items queued up for it.
                cQueueMgr.AgentDropped(RootItem.ComService.ComServerGuid)
            End If

            cSPI.SPIExit(TraceIdx)
        End Try

exit_Invalidate_Path:
        ' Return True if the job should be aborted.
        Return rv
    End Function

    ''' <summary>
    ''' Acts only while the status is below Canceled: marks the job set and AnyRelationAborted,
    ''' raises a service cancel, sends status and logs a severe event.
    ''' </summary>
    Public Sub CancelDueToTooFewPaths()
        If cSyncCommon.SyncStatus < SyncStsTypes.Canceled Then
            ' Set the job as aborted.
            JobSet.RelationAborted = True
            AnyRelationAborted = True
            cSyncWatch.CancelJob(SyncStsTypes.UserCancelService)
            cProgress.SendStatus()
            cSPI.SPI_ErrClear()
            cSyncCommon.LogEvent(EventSeverity.Severe,
                                            EventCategory.JobStatus,
                                            String.Format(SPI_Msg(4729), Me.Name), Nothing, "", True,
                                            relationId:=RelationId, alertSearchFilter:=AlertFilter_FilterTypes.Critical)
        End If
    End Sub

    Public Function RetryPath(RootItem As RootPathItem) As Boolean
        ' This function is called when connection is lost to all the volumes within a path,
        ' or when the path does not exist.
        Dim Result As Boolean
        Dim TraceIdx As Integer     ' Trace log index
        ' The thread's current exception is cloned first so Finally can put it back when the retry
        ' fails, leaving the caller's original error in place.
        Dim SPIEx As SPIException = cSPI.MELRADEX_ThreadException.Clone
        Try
            TraceIdx = cSPI.SPIEnter(ModuleName & ".RetryPath")

            Dim TriesSoFar As Integer
            ' MELRADEXErr_Number is negated before matching, and only the listed values are retried.
            ' Any other error leaves at once with False; the GoTo out of Try still runs Finally,
            ' which restores the original error.
            Select Case 0 - cSPI.MELRADEXErr_Number
                ' Example: an error number of -64 becomes 64 and is retried; an error number of
                ' 1023 becomes -1023 and is retried as well.
                Case -1023, 15, 51, 53, 54, 55, 59, 64, 67, 70, 71, 72, 240,
                     12003, 12012, 12017, 12030, 12031, 12111
                    ' All of these errors are handled the same way

                Case Else
                    ' It is some other error we were not expecting.
                    GoTo exit_RetryPath
            End Select

            ' Check if we can connect.
            If cSPI.MELRADEXErr_Number = -64 AndAlso
                                Not RootItem.ConnectToPath() Then
                ' For -64, a failed direct connection sets TriesSoFar to RetryFileCount, so the
                ' loop runs zero times and False is returned; with RetryFileCount 3 the loop would
                ' be For 4 To 3.
                TriesSoFar = RetryFileCount
            End If

            ' Counts calls that reached the retry phase; only a successful validation resets it to
            ' 0.
            RootItem.PathRetries += 1

            cSPI.SPI_ErrClear()
            ' Each pass waits RetryFileWait seconds in 500 ms sleeps, leaving early on cancel,
            ' then revalidates; e.g. RetryFileCount 3 with a 10-second wait makes at most 3 checks
            ' over about 30 seconds.
            For TryCount As Integer = TriesSoFar + 1 To RetryFileCount
                'Now we wait for FileRetryDelay seconds before retrying
                Dim TimeOut As Date = DateTime.UtcNow.AddSeconds(CInt(m_RetryFileWait))
                cProgress.StartInitTask(SPI_Msg(571))
                While DateTime.UtcNow < TimeOut
                    Threading.Thread.Sleep(500)
                    ' If connection was restored, get out and move on.
                    If IsJobCanceling(SyncStsTypes.UserCancelService) Then
                        GoTo exit_RetryPath
                    End If
                End While

                ' If the job is already being canceled, the loop ends at once with False;
                ' otherwise a failed validation goes on to the next pass.
                If cSyncCommon.SyncStatus < SyncStsTypes.Canceled Then
                    ' Job has no reason to cancel yet.
                    If Not RootItem.ValidateRootPath(True) Then
                        Continue For
                    End If

                    ' Restored the path successfully so clear the retry count.
                    Result = True
                    RootItem.PathRetries = 0
                End If


                ' Exit the retry count loop.
                Exit For
            Next

        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            cSyncCommon.LogEvent(EventSeverity.Critical,
                                            EventCategory.RetryError, SPI_Msg(6674),
                                            Nothing, RootItem.Path, False,
                                            RootItem.ComServiceName,
                                            relationId:=RelationId, rootPathId:=RootItem.RootPathId, desc:=RootItem(False),
                                            alertSearchFilter:=AlertFilter_FilterTypes.Critical)
        Finally
            ' A failed retry restores the saved exception so the caller reports the original error
            ' rather than one raised during validation.
            If Not Result Then
                cSPI.MELRADEX_ThreadException = SPIEx       ' Return original message
            End If
            cSPI.SPIExit(TraceIdx)
        End Try
exit_RetryPath:
        Return Result
    End Function

    ''' <summary>
    ''' Returns True when the job can no longer run: the primary scheduler connection is lost, no
    ''' root is valid, or some rule lacks the paths it needs. GUI runs skip the path checks unless
    ''' ForceTest is True. Without ForceTest, a True result also marks AnyRelationAborted in
    ''' Finally.
    ''' </summary>
    Public Function NotEnoughPaths(Optional ForceTest As Boolean = False) As Boolean
        'Return True if Migration is incomplete
        Dim bNotEnough As Boolean
        Dim ErrMsg As String
        Dim TraceIdx As Integer     ' Trace log index
        Try
            TraceIdx = cSPI.SPIEnter(ModuleName & ".NotEnoughPaths")

            bNotEnough = False

            ' Returns False when Rules is Nothing, which covers preview mode and jobs already torn
            ' down by Destructor.
            If Rules Is Nothing Then
                ' This job has been partially deinitialized
                Exit Try
            End If

            ' Only in the SyncFiles product category, a disconnected server log agent ends the job
            ' whatever the paths.
            If cSPI.ProductCategory = SPIBase.ProductCategories.SyncFiles AndAlso
                Not cSyncCommon.ServerLogAgent Is Nothing AndAlso
                            Not cSyncCommon.ServerLogAgent.StatusConnected Then
                cSPILog.InsertMsg("Connection lost to primary Scheduler. ")
                bNotEnough = True
                Exit Try
            End If
            If SyncObjType = SPIEnums.SyncObjectTypes.GuiInterface AndAlso
                 Not ForceTest Then
                ' Managed from GUI
                Exit Try
            End If

            ' From here every Exit Try returns True until the loop completes and sets False.
            bNotEnough = True

            If m_Roots.NumValidPaths = 0 Then
                Exit Try
            End If

            For Each MR As RuleItem In Rules.RulesList

                ' Return true if source root is invalid.
                If MR.RuleSourceRoot IsNot Nothing AndAlso
                                Not MR.MultiWayRule AndAlso
                                Not MR.RuleSourceRoot.IsValid Then
                    ' Multi-way rules are exempt here because their roots are counted as
                    ' destinations below.
                    ErrMsg = "Source path required by Rule is not valid. " _
                                & "Rule #" & MR.RuleNumber
                    cSPILog.InsertMsg(ErrMsg)
                    Exit Try
                End If

                ' At the backup step of a SQL job the first rule decides alone: a valid source
                ' root returns False and an invalid one True.
                If (m_RelationFlags And RelationFlags.SQLProtectionJob) <> 0 AndAlso
                                SQLNextJobStepToProcess = SQLJobStep.Backup Then
                    ' The SQL backup only needs its source path.
                    If Not MR.RuleSourceRoot.IsValid Then
                        ' When differential or log backups are scheduled, an unreachable source
                        ' sets ForceFullSQLBackup on the job set.
                        If (JobSet.SchedFlags And (SPIEnums.ScheduleFlags.SqlDiffBkup Or SPIEnums.ScheduleFlags.SqlLogBkup)) <> 0 Then
                            JobSet.ForceFullSQLBackup = True
                        End If
                        If cSPILog.LogIsActive Then
                            cSPILog.InsertMsg("Source path is not valid for SQL backup.")
                        End If
                        Exit Try
                    End If
                    bNotEnough = False
                    Exit Try
                End If

                ' Counts valid destination roots; an error while reading a root returns True at
                ' once, and Finally still runs.
                Dim TargetCount As Integer = 0
                For Each TargetRootItem As RootPathItem In MR.DestRootsForRule
                    Try
                        If TargetRootItem.IsValid Then
                            TargetCount += 1
                        End If
                    Catch ex As Exception
                        SPI_AssertErrAttach(ex)
                        Return bNotEnough
                    End Try
                Next

                ' At the restore step one valid destination is enough, and again the first rule
                ' decides.
                If (m_RelationFlags And RelationFlags.SQLProtectionJob) <> 0 AndAlso
                                SQLNextJobStepToProcess = SQLJobStep.Restore Then
                    ' The SQL restore needs at least one valid destination path.
                    bNotEnough = (TargetCount = 0)
                    If bNotEnough AndAlso cSPILog.LogIsActive Then
                        cSPILog.InsertMsg("Destination path is not valid for SQL restore.")
                    End If
                    Exit Try
                End If

                ' Destination-only and copy rules need at least one valid destination, multi-way
                ' rules at least two. Example: a multi-way rule with three destinations of which
                ' one is offline counts 2 and passes; with two offline it counts 1 and the job
                ' stops.
                Select Case RuleDefs(MR.Method).Direction
                    Case RuleDefinition.SyncDirections.eDestOnly
                        ' Destination Only rule
                        If TargetCount = 0 Then
                            ' Target root path is not valid.
                            cSPILog.InsertMsg(
                                "Destination only Rule has no destination paths. " _
                                & "Rule #" & MR.RuleNumber)
                            Exit Try    ' End function
                        End If
                    Case RuleDefinition.SyncDirections.eSrcToDest
                        ' Copy rule
                        ' See if at least one of the target roots is invalid.
                        If TargetCount = 0 Then
                            ' Target root path is not valid.
                            cSPILog.InsertMsg(
                                "Copy Rule has no destination paths. " _
                                & "Rule #" & MR.RuleNumber)
                            Exit Try    ' End function
                        End If
                    Case RuleDefinition.SyncDirections.eMulti
                        ' At least one multi-way rule is active and 
                        ' has at least two paths turned ON.
                        If TargetCount < 2 Then
                            ' Only for MULTI-WAY
                            cSPILog.InsertMsg(
                                "Multi-way Rule has less than 2 destination paths. " _
                                & "Rule #" & MR.RuleNumber)
                            Exit Try    ' End function
                        End If
                End Select
            Next

            ' Every rule had the paths it needs.
            bNotEnough = False

        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            AnyRelationAborted = True   ' Should not occur, but better to abort than corrupt data.
        Finally
            If bNotEnough AndAlso Not ForceTest Then
                AnyRelationAborted = True
            End If

            cSPI.SPIExit(TraceIdx)
        End Try
        Return bNotEnough
    End Function

#End Region

    Public Function RestorePath(ByVal RootItem As RootPathItem) As Boolean

        ' This function is called when a path is restored.
        Dim TraceIdx As Integer     ' Trace log index
        ' Rebuilds an invalid root after its agent returns: reconnect file I/O, send configuration
        ' and credentials, reconnect status and journal services as needed, finish root setup,
        ' re-resolve server and volume, then validate. Each failed step exits with the default
        ' False; a root that is already valid returns True at once.
        Try
            TraceIdx = cSPI.SPIEnter(ModuleName & ".RestorePath")

            Dim ServerItem As SPIServerItem
            With RootItem
                If .AgentServer Is Nothing Then
                    Exit Try
                End If
                If .IsValid Then
                    Return True
                End If

                If Not .ComService.FileIOConnectToService Then
                    ' Could not restore connection to the server.
                    Exit Try
                End If

                SendConfigToAgent(.ComService, .AgentServer)

                Dim AgtCreds As New SPICredentials
                ' In the SyncFiles product category the local service uses the caller's
                ' permissions instead of separate credentials.
                If cSPI.ProductCategory = SPIBase.ProductCategories.SyncFiles AndAlso
                            .ComService Is ServiceSet.LocalServiceItem Then
                    AgtCreds.Flags = AgtCreds.Flags Or SPICredentials.CredentialsFlags.UseCallersPermissions
                End If

                .ComService.FileIOSetCredentials(AgtCreds)

                If .ComService Is ServiceSet.LocalServiceItem Then    ' Process status file through log service.
                    If Not .ComService.StatusConnectToService Then
                        ' Could not restore connection to the server for status.
                        Exit Try
                    End If
                End If

                If .MonitorDir Then
                    ' Also wait for server to restart if monitoring for changes.
                    If Not .ComService.JrnlConnectToService Then

                        ' Could not restore connection to the server for status.
                        Exit Try
                    End If

                End If

                ' The agent restarted and is connected and ready
                .FinishRootPathInit(Me, .AltRootPath, .BackupRootPath, .Server)
                ' Without a server on the root, the server is looked up by the name in the root
                ' path info; a void server item stops the restore.
                If .Server Is Nothing Then
                    ServerItem = ServerSet.FindServerByName(.RootPathInfo.ServerName(False))
                Else
                    ServerItem = .Server
                End If

                ' Make sure this item does not fail ifSuperceded is True or ServerItem is still nothing
                If ServerItem.ServerVoid Then       ' Open could not find or create item.
                    Exit Try        ' Error traps back to caller.
                End If
                .Server = ServerItem    ' will set rows for both agent and backup server.

                .ReparsePath()

                ' Source path is a new volume, so it must be added to
                ' the VolumeDict as well as m_VolumeItemsByAttachmentName
                If .Volume Is Nothing Then
                    ' A root with no volume gets one from its server's volume set, creating that
                    ' set first when the server has none.
                    If .Server.Volumes Is Nothing Then
                        .Server.Volumes = New VolumeSet
                        .DirExists(cSPI.SPI_BackslashAtEnd(.Path))
                    End If
                    .Volume = CType(.Server.Volumes, VolumeSet).Add(RootItem)
                Else
                    ' Must get the new volume label etc.
                    .Volume.HasVolumeInfo = False
                End If
                ' The root folder must exist before the volume is attached; Validated is set only
                ' after this check.
                If Not .DirExists(cSPI.SPI_BackslashAtEnd(.Path)) Then
                    Exit Try
                End If
                .Validated = True
                .Volume.Attach(RootItem)
                ' Attaching must leave volume information in place, otherwise the root stays
                ' invalid and False is returned.
                If Not .Volume.HasVolumeInfo Then
                    Exit Try
                End If

                If .ValidateRootPath(True) Then
                    ' Restored the path successfully.
                    RestorePath = True
                    .PathRetries = 0
                    .IsValid = True

                    ' Rename locks held for this root index are released once the root is valid
                    ' again.
                    If g_LockingController IsNot Nothing Then
                        g_LockingController.ReleaseAnyRenameLocks(.RootIndex)
                    End If

                End If

            End With

        Catch ex As Exception
            SPI_AssertErrAttach(ex)
        Finally
            cSPI.SPIExit(TraceIdx)
        End Try

    End Function

    Public Sub InitSubfolder(ByVal SubFolder As String, ByVal SetFirstLevel As Boolean)
        ' This function assigns NodeItem object for the current subfolder being processed.
        ' It also sets m_1stLevelNode to the node item for the 1st level of subfolders if not set 
        Dim TraceIdx As Integer     ' Trace log index
        Try
            TraceIdx = cSPI.SPIEnter(ModuleName & ".InitSubfolder " & SubFolder)
            ' Find the folder path for this subfolder if it already exists.
            CurrentNodeItem = FindNodeItemForSubfolder(SubFolder, False, SetFirstLevel)
        Catch ex As Exception
            ' Any failure finding the node cancels the job as a service cancel, since later
            ' processing depends on a current node.
            AssertDebugNotify(ex, "", "", "", True, MsgBoxStyle.Exclamation)
            ' Can't use this path.
            cSyncWatch.CancelJob(SyncStsTypes.UserCancelService)
            Exit Sub
        Finally
            cSPI.SPIExit(TraceIdx)
        End Try
    End Sub

    Public Function FindNodeItemForSubfolder(Subfolder As String,
                                             AllowCaseCorrection As Boolean,
                                             SetFirstLevel As Boolean) As NodeItem
        ' Nothing, an empty string or a single backslash returns the root node without any walk.
        If Subfolder = "\" OrElse Len(Subfolder) = 0 Then
            Return RootNode
        Else
            Dim ThisNode As NodeItem = RootNode
            ' Empty segments are dropped, so \A\\B and A\B both walk root, A, B; each step finds
            ' or creates the child through AddSubfolderFromName.
            For Each SFName As String In Subfolder.Split({"\"c},
                                                         System.StringSplitOptions.RemoveEmptyEntries)
                If Len(SFName) > 0 Then
                    ' Only the child directly under the root is recorded as first level; e.g. for
                    ' \A\B with SetFirstLevel, m_1stLevelNode becomes A.
                    Dim bFirstLevel As Boolean = ThisNode Is RootNode
                    ThisNode = ThisNode.AddSubfolderFromName(SFName, AllowCaseCorrection)
                    If SetFirstLevel Then
                        If bFirstLevel Then
                            m_1stLevelNode = ThisNode
                            If cSPILog.LogIsActive Then
                                cSPILog.InsertMsg(
                                    $"m_1stLevelNode={m_1stLevelNode.FullSubFolder}")
                            End If
                        End If
                    End If
                End If
            Next

            Return ThisNode
        End If
    End Function

    Public Property CurrentNodeItem As NodeItem
        Get
            CurrentNodeItem = m_CurrentNodeItem
        End Get
        Set(value As NodeItem)
            ' Assigning the same node does nothing; a new node is logged and gets LastAccess set
            ' to now, the value PurgeObsoleteNodes compares with its 30-minute cutoff.
            If value IsNot m_CurrentNodeItem Then
                If cSPILog.LogIsActive Then
                    If m_CurrentNodeItem Is Nothing Then
                        cSPILog.InsertMsg($"{Name} CurrentNodeItem.NodeItemId={value.NodeItemId} from Nothing")
                    ElseIf value Is Nothing Then
                        cSPILog.InsertMsg($"{Name} CurrentNodeItem=Nothing")
                    Else
                        cSPILog.InsertMsg($"{Name} CurrentNodeItem.NodeItemId={value.NodeItemId} from {m_CurrentNodeItem.NodeItemId}")
                    End If
                End If
                m_CurrentNodeItem = value
                If m_CurrentNodeItem IsNot Nothing Then
                    m_CurrentNodeItem.LastAccess = DateTime.UtcNow
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Returns True if the current node's folder exists for the path specified
    ''' </summary>
    ''' <param name="RootItem"></param>
    ''' <returns></returns>
    Default ReadOnly Property FirstLevelSubfolderExists(ByVal RootItem As RootPathItem) As Boolean
        Get
            If m_1stLevelNode Is Nothing Then
                ' treat subfolder node as existing so the files are scanned into the DB.
                FirstLevelSubfolderExists = True
                If cSPILog.LogIsActive Then
                    cSPILog.InsertMsg(String.Format(
                        "FolderInfoByPath m_1stLevelNode Is Nothing for {0}",
                        RootItem.DisplayName))
                End If
            Else
                ' With a first-level node, DirExists runs on the root path joined with that node's
                ' subfolder only when FolderTested is not yet set on the FolderInfo returned for
                ' this root.
                Dim FI As NodeItem.FolderInfo = m_1stLevelNode.FolderInfoByPath(RootItem.RootPathId)
                If Not FI.FolderTested Then
                    FI.FolderTested = True
                    FI.FolderExists = RootItem.DirExists(RootItem.Path & m_1stLevelNode.FullSubFolder)
                End If

                If cSPILog.LogIsActive Then
                    cSPILog.InsertMsg(String.Format(
                        "FolderInfoByPath FolderExists={0} for {1}{2}",
                        FI.FolderExists, RootItem.DisplayName, m_1stLevelNode.FullSubFolder))
                End If
                FirstLevelSubfolderExists = FI.FolderExists
            End If
        End Get
    End Property

    Public ReadOnly Property SubfolderExists(RootItem As RootPathItem) As Boolean
        Get
            ' Tests the current node's folder for this root only when its FolderInfo is not yet
            ' marked tested; errors are logged and rethrown to the caller.
            If Not CurrentNodeItem.FolderInfoByPath(RootItem.RootPathId).FolderTested Then
                Try
                    CurrentNodeItem.FolderInfoByPath(RootItem.RootPathId).FolderTested = True
                    CurrentNodeItem.FolderInfoByPath(RootItem.RootPathId).FolderExists =
                        RootItem.DirExists(RootItem.Path & CurrentNodeItem.FullSubFolder)

                Catch ex As Exception
                    SPI_AssertErrAttach(ex)
                    Throw
                End Try
            End If
            SubfolderExists = CurrentNodeItem.FolderInfoByPath(RootItem.RootPathId).FolderExists
        End Get
    End Property

    Public Sub SetChangeJournalUse()
        'This sub determines if the Change Journal is active. 
        Dim TraceIdx As Integer     ' Trace log index
        ' Each check below can only turn the journal off, because the UseChangeJournal setter
        ' ignores True. The order is: rules that must scan or FTP paths, preview mode, the job
        ' flag outside the GUI, then the per-root checks; finally the result is pushed to every
        ' root.
        Try
            TraceIdx = cSPI.SPIEnter(ModuleName & ".SetChangeJournalUse")

            If Rules.MustScanRelation OrElse FTPPathPresent Then
                If cSPILog.LogIsActive Then
                    cSPILog.InsertMsg(String.Format("Cannot use Change Journal. Rules.MustScanRelation={0}, FTPPathPresent={1}",
                                                    Rules.MustScanRelation, FTPPathPresent))
                End If

                UseChangeJournal = False
            End If

            If UseChangeJournal Then
                If SyncRunMode = SureSyncEnums.SyncRunModes.PreviewMode Then
                    If cSPILog.LogIsActive Then
                        cSPILog.InsertMsg(String.Format("Cannot use Change Journal. SyncRunMode={0}",
                                                        SyncRunMode.ToString))
                    End If
                    UseChangeJournal = False
                End If
            End If

            If UseChangeJournal Then
                ' Outside the GUI the job's UsesChangeJournal bit must be set; GUI runs skip this
                ' check.
                If Not ((m_RelationFlags And SureSyncEnums.RelationFlags.UsesChangeJournal) <> 0) AndAlso
                    SyncObjType <> SPIEnums.SyncObjectTypes.GuiInterface Then
                    If cSPILog.LogIsActive Then
                        cSPILog.InsertMsg(String.Format("Cannot use Change Journal. UseChangeJournals={0}, SyncObjType={1}",
                                                        (Flags And SureSyncEnums.RelationFlags.UsesChangeJournal) <> 0,
                                                        SyncObjType.ToString))
                    End If
                    UseChangeJournal = False
                End If
            End If


            ' Make sure at least one path is using change journal, otherwise
            '  it is pointless (except for preview mode).
            If UseChangeJournal Then
                ' Records whether at least one root will really be journal monitored; valid roots
                ' must pass the checks below, while invalid monitored roots count as found because
                ' they cannot be checked now.
                Dim FoundMonitorDir As Boolean
                For Each RootItem As RootPathItem In Roots.RootPathDictionary.Values
                    If RootItem.MonitorDir Then
                        If RootItem.IsValid Then
                            ' Only roots served by the agent running on their own server, and
                            ' neither UNC nor FTP, can be journal monitored.
                            If RootItem.ComService.ComServerNameUpper = RootItem.Server.ServerName.ToUpperInvariant AndAlso Not RootItem.RootPathInfo.IsUNC AndAlso Not RootItem.RootPathInfo.IsFTP Then
                                ' A local root on another file system stops being monitored; if it
                                ' was monitored from the start the whole job loses the journal,
                                ' and its stored checkpoint is reset by setting JournalId to 0.
                                If RootItem.Volume.FileSystemType <> "NTFS" AndAlso RootItem.Volume.FileSystemType <> "ReFS" Then
                                    RootItem.MonitorDir = False
                                    If RootItem.OriginalMonitorDir OrElse
                                       (Not RootItem.IsArchiveRoot AndAlso RootItem.RootPathInfo.IsUNC) Then
                                        UseChangeJournal = False
                                    End If
                                    cSPI.SPI_ErrClear()
                                    cSyncCommon.LogEvent(EventSeverity.Error_, EventCategory.ConfigurationChanged,
                                                         String.Format(SPI_Msg(6135) & SPI_Msg(4747), RootItem.Volume.FileSystemType, RootItem(False)) &
                                                         SPI_Msg(4748),
                                                         Nothing, RootItem.Path, False,
                                                         RootItem.ComService.DisplayName,
                                                         relationId:=RelationId, rootPathId:=RootItem.RootPathId,
                                                         desc:=RootItem(False), alertSearchFilter:=AlertFilter_FilterTypes.ConfigErrors)

                                    ' Reset the journal checkpoint of this path.
                                    Dim SyncContext As SureSyncEntities = cSyncDBAccess.CreateDBContext(System.Data.IsolationLevel.ReadCommitted)
                                    Using SyncContext
                                        ' The root path id is passed as parameter @P0 rather than
                                        ' joined into the SQL text.
                                        cSyncDBAccess.ExecuteSqlCommand(SyncContext, "Update rc Set JournalId=0 From RootCheckpoints as rc Where rc.RootPathId=@P0 ", RootItem.RootPathId)

                                    End Using

                                Else

                                    FoundMonitorDir = True
                                End If
                            Else
                                ' Ignore all path(s) specified as MonitorDir is not on the same server:port as the agent.
                                RootItem.MonitorDir = False
                                If RootItem.OriginalMonitorDir OrElse
                                   (Not RootItem.IsArchiveRoot AndAlso RootItem.RootPathInfo.IsUNC) Then
                                    UseChangeJournal = False
                                End If
                                ' In the GUI this becomes a critical alert at severe level; in
                                ' service runs no alert is raised and the event is verbose, or
                                ' notice for UNC roots.
                                Dim AlertType As AlertFilter_FilterTypes = AlertFilter_FilterTypes.Critical
                                Dim SevLevel As SPIBase.EventSeverity = SPIBase.EventSeverity.Severe
                                If SyncObjType <> SPIEnums.SyncObjectTypes.GuiInterface Then
                                    AlertType = AlertFilter_FilterTypes.NoAlert
                                    SevLevel = SPIBase.EventSeverity.Verbose
                                    If RootItem.RootPathInfo.IsUNC Then
                                        SevLevel = SPIBase.EventSeverity.Notice
                                    End If
                                End If
                                cSPI.SPI_ErrClear()
                                cSyncCommon.LogEvent(SevLevel, EventCategory.ConfigurationChanged,
                                                     String.Format(SPI_Msg(4749), RootItem(False)) &
                                                     SPI_Msg(4750) &
                                                     SPI_Msg(4751),
                                                        Nothing, RootItem.Path, False,
                                                        RootItem.ComServiceName,
                                                        relationId:=RelationId, rootPathId:=RootItem.RootPathId,
                                                        desc:=RootItem(False), alertSearchFilter:=AlertType)
                                If SyncObjType = SPIEnums.SyncObjectTypes.GuiInterface Then
                                    ' Make GUI rescan everything so all files are scanned into the database.
                                    cSyncCommon.SyncStatus = SyncStsTypes.UserCancel
                                End If

                            End If
                        Else
                            FoundMonitorDir = True
                        End If
                    Else
                        ' This path is not monitored. If it monitored at the beginning 
                        '   of processing, it can not be used.
                        If RootItem.OriginalMonitorDir Then
                            UseChangeJournal = False
                        End If
                    End If
                Next
                ' With no monitored root the journal has nothing to watch, so it is turned off.
                If Not FoundMonitorDir Then

                    If cSPILog.LogIsActive Then
                        cSPILog.InsertMsg("Cannot use Change Journal because no paths specified journal use. ")
                    End If
                    UseChangeJournal = False
                End If
            End If


            If Not UseChangeJournal Then
                ' Without the journal, history is kept whenever a multi-way rule exists,
                ' regardless of the KeepHistory bit.
                m_SavesHistory = Rules.HasMultiWayRule
                ' Clear out any bits used by any rule.
                m_RelationFlags = m_RelationFlags And Not RelationFlags.UsesChangeJournal 'AndNot, as it is a bit, not a boolean.

            End If

            ' Now tell each path the change journal is active.
            For Each RootItem As RootPathItem In Roots.RootPathDictionary.Values
                ' Roots get the per-root flag only when they are monitored and the job still uses
                ' the journal; every other root has it cleared.
                If RootItem.MonitorDir AndAlso UseChangeJournal Then
                    RootItem.UseChangeJournal = True

                    cSPI.cSPILog.InsertMsg(RootItem(False) &
                                        " marked to use change journal.", True)
                    If RootItem.IsValid Then
                        Dim SPIEx As SPIException = Nothing
                        ' A failed journal connection marks the root for invalidation rather than
                        ' invalidating it here; InvalidatePath later reads and clears that mark.
                        If Not RootItem.ComService.JrnlConnectToService(SPIEx) Then
                            ' This path can no longer fully participate in the relation, so invalidate it.
                            RootItem.InvalidateForConnectionLoss = True
                            ' Events are logged only above Notice severity: Warning maps to
                            ' server-event alerts, values below Warning to no alert, and values
                            ' above Warning to configuration-error alerts.
                            If SPIEx IsNot Nothing AndAlso
                                    SPIEx.EventSeverity > SPIBase.EventSeverity.Notice Then
                                Dim Flgs As AlertFilter_FilterTypes = AlertFilter_FilterTypes.ConfigErrors
                                If SPIEx.EventSeverity = SPIBase.EventSeverity.Warning_ Then
                                    Flgs = AlertFilter_FilterTypes.ServerEvents
                                ElseIf SPIEx.EventSeverity < SPIBase.EventSeverity.Warning_ Then
                                    Flgs = AlertFilter_FilterTypes.NoAlert
                                End If
                                cSPI.SPI_ErrClear()
                                cSyncCommon.LogEvent(SPIEx.EventSeverity, SPIEx.EventCategory,
                                                    SPIException.SPI_ExceptionMessage(SPIEx),
                                        Nothing, RootItem.Path, False, RootItem.ComService.DisplayName,
                                        relationId:=RelationId, rootPathId:=RootItem.RootPathId, desc:=RootItem(False),
                                        alertSearchFilter:=Flgs)
                            End If
                        End If
                    End If
                Else
                    If UseChangeJournal AndAlso Not RootItem.MonitorDir Then
                        cSPI.cSPILog.InsertMsg(
                            String.Format("Cannot use Change Journal on path={0}, MonitorDir={1}",
                                          RootItem(False), RootItem.MonitorDir), True)
                    End If
                    RootItem.UseChangeJournal = False
                End If
            Next
        Catch ex As Exception
            AssertDebugNotify(ex)
        Finally
            cSPI.SPIExit(TraceIdx)
        End Try

    End Sub

    Public Function GetNextSQLEvent() As FileTaskRequest
        ' This function returns an event for processing the next SQL step in the 
        ' SQLProtectionJob step. 
        Dim TraceIdx As Integer     ' Trace log index
        Dim rv As FileTaskRequest = Nothing
        Try
            TraceIdx = cSPI.SPIEnter(ModuleName & ".GetNextSQLEvent")

            ' The step lock is shared with SQLTaskCompleted, so starting a step and recording its
            ' completion never interleave. Nothing is returned while a step is in progress or when
            ' no step remains.
            SyncLock m_SQLStepLock
                If SQLJobStepInProgress <> SQLJobStep.None Then
                    ' A step is in progress.
                ElseIf SQLNextJobStepToProcess = SQLJobStep.None Then
                    ' No Step in progress and no more steps to process.

                Else
                    ' A step is needed to process the next step.
                    Dim msg As String = ""
                    ' The Info event announcing the step is logged before the request is built,
                    ' also for a restore that then finds no files.
                    Select Case _SQLNextJobStepToProcess
                        Case SQLJobStep.Backup
                            msg = "Backup Database"
                        Case SQLJobStep.CopyFiles
                            msg = "Copy Backup Files"
                        Case SQLJobStep.Restore
                            msg = "Restore Backup"
                    End Select

                    If Len(msg) > 0 Then
                        cSyncCommon.LogEvent(SPIBase.EventSeverity.Info, SPIBase.EventCategory.SQLProtect,
                        $"Starting SQL Protect Action: {msg}")
                    End If

                    If SQLNextJobStepToProcess = SQLJobStep.Backup Then
                        If cSPILog.LogIsActive Then
                            cSPILog.InsertMsg("Returning event for SQLBackupDb")
                        End If
                        ' The backup request is returned and the step marked in progress, so later
                        ' calls return Nothing until SQLTaskCompleted reports the result.
                        rv = BuildSQLFileTaskRequest(True, Nothing)

                        ' Indicate that we are processing the backup step so this step 
                        ' will not restart until it is completed.
                        SQLJobStepInProgress = SQLJobStep.Backup

                    ElseIf SQLNextJobStepToProcess = SQLJobStep.CopyFiles Then
                        '...Scan in backup files. 
                        If cSPILog.LogIsActive Then
                            cSPILog.InsertMsg("Returning scan to copy files from source SQL staging path")
                        End If
                        Dim NumScansLoaded As Integer
                        Dim NextScanTime As Date = DBDateSafeMax
                        ' The copy step loads queued scans and returns the next journal work item
                        ' taken from the queue manager.
                        LoadScansIntoQueueManager(NumScansLoaded, NextScanTime)

                        Dim NextJrnlEvtWorkReqTime As Date = DBDateSafeMax
                        rv = cQueueMgr.GetJrnlWork(NextJrnlEvtWorkReqTime, False)
                        ' If the paths no longer cover the rules, the sequence is abandoned: no
                        ' request, no next step, and a configuration-error event.
                        If NotEnoughPaths() Then
                            rv = Nothing
                            SQLNextJobStepToProcess = SQLJobStep.None
                            SQLJobStepInProgress = SQLJobStep.None
                            cSyncCommon.LogEvent(SPIBase.EventSeverity.Error_, SPIBase.EventCategory.General,
                                                SPI_Msg(6675), relationId:=RelationId, alertSearchFilter:=AlertFilter_FilterTypes.ConfigErrors)
                        Else
                            SQLJobStepInProgress = SQLJobStep.CopyFiles
                            ' Otherwise a full scan with reason SqlBackupCopy_2 is generated for
                            ' the staged backup files.
                            GenerateNeededFullScan(Me, SureSyncEnums.ScanReasons.SqlBackupCopy_2)
                        End If

                    ElseIf SQLNextJobStepToProcess = SQLJobStep.Restore Then
                        '...Restore the most recent backup set
                        If cSPILog.LogIsActive Then
                            cSPILog.InsertMsg("Returning event for SqlRestoreDb")
                        End If

                        ' Get the list of backup files/transaction logs to restore to arrive at the point in time indicated.

                        ' If there are no backup files to restore, 
                        If m_SQLDbFilesToRestore.Count = 0 Then
                            ' With no accepted backup file the sequence ends here with an error
                            ' event.
                            cSyncCommon.LogEvent(SPIBase.EventSeverity.Error_, SPIBase.EventCategory.General,
                                                  SPI_Msg(6676) & SPI_Msg(6677),
                                                  relationId:=RelationId, alertSearchFilter:=AlertFilter_FilterTypes.ConfigErrors)

                            SQLJobStepInProgress = SQLJobStep.None
                            SQLNextJobStepToProcess = SQLJobStep.None

                        Else
                            '...Sort in ascending order by file name
                            m_SQLDbFilesToRestore.Sort()
                            ' Backup names begin with a UTC timestamp in year-month-day order, so
                            ' sorting puts them in creation order.
                            Dim FilesToRestore As New List(Of String)
                            '...Begin with most recent FULL backup in list
                            '   and restore all files prior to, including it.
                            Dim StartIdx As Integer = -1
                            ' StartIdx ends at the last name containing UTC-FULL. Example: sorted
                            ' names F1, L1, F2, L2, where F marks full backups, give StartIdx 2,
                            ' so F2 and L2 are restored; with no full backup every file is
                            ' restored.
                            For Idx As Integer = 0 To m_SQLDbFilesToRestore.Count - 1
                                If m_SQLDbFilesToRestore(Idx).Contains("UTC-FULL") Then
                                    StartIdx = Idx
                                End If
                            Next

                            If StartIdx <> -1 Then
                                For Idx As Integer = StartIdx To m_SQLDbFilesToRestore.Count - 1
                                    FilesToRestore.Add(m_SQLDbFilesToRestore(Idx))
                                Next
                            Else
                                FilesToRestore.AddRange(m_SQLDbFilesToRestore)
                            End If

                            rv = BuildSQLFileTaskRequest(False, FilesToRestore)

                            ' Indicate that we are processing the restore step so this step 
                            ' will not restart until it is completed.
                            SQLJobStepInProgress = SQLJobStep.Restore
                        End If
                    End If
                End If
            End SyncLock


        Catch ex As Exception
            AssertDebugNotify(ex)
        Finally
            cSPI.SPIExit(TraceIdx)
        End Try
        Return rv
    End Function

    Private Function BuildSQLFileTaskRequest(ForBackup As Boolean, _
                FilesToRestore As List(Of String) _
                ) As FileTaskRequest
        ' Builds the task request for a SQL backup or restore. Action path 0 always describes the
        ' database and the others describe the folder root. The constructor argument is 2 for a
        ' backup and the file count plus 1 for a restore; the loop below indexes FilesToRestore
        ' with ActnIdx - 1 from index 1 on.
        Dim gfqReq As FileTaskRequest = Nothing
        Try

            ' Only the first rule is used for SQL requests. Outside preview mode, InitializeRelation
            ' marks the job initialized only with at least one rule, so First has an element once
            ' initialization succeeded.
            Dim SourceRule As RuleItem = Rules.RulesList.First
            ' ActnRuleNum and ActnMethod are set from the first rule as a side effect; ActnRuleNum
            ' is read again below for the retry settings.
            ActnRuleNum = SourceRule.RuleNumber
            ActnMethod = SourceRule.Method

            Dim SourceRoot As RootPathItem = SourceRule.RuleSourceRoot

            If ForBackup Then
                ' Create a request to backup the SQL database
                gfqReq = New FileTaskRequest(2)
            Else
                ' Example: restoring three files passes 4, for action paths 0 to 3.
                gfqReq = New FileTaskRequest(FilesToRestore.Count + 1)
            End If

            With gfqReq
                .RequestId = Guid.NewGuid
                .AgentCompressLevel = CompressLevel
                .ex = Nothing
                .EventTime = DateTime.UtcNow
                If ForBackup Then
                    .FileAction = FileTaskRequest.ActionRequests.SQLBackupDb
                Else
                    .FileAction = FileTaskRequest.ActionRequests.SQLRestoreDb

                End If

                .FileActnFlags = 0
                .FileRetriesAllowed = Me.RetryFileCount
                .FileRetriesAttempted = 0
                .FileRetryDelay = CInt(Me.RetryFileWait)
                .IdxRel = Me.RelIndex
                .FromQueuedScan = False
                .IsFolder = DirFound
                .HasFtpActionPath = False
                .NodeItemId = ""    'This is not a scheduled event.
                .OpenRetriesAllowed = 0
                .OpenRetriesAttempted = 0
                .OpenRetryDelay = 0
                .PrimaryFileName = SourceRoot.SqlDbName
                .QID = Guid.NewGuid
                .RuleNum = ActnRuleNum
                .Subfolder = "\"
                .TaskFinishTime = DBDateZero
                .TriggerPathIdx = 1

                .WhenToProcess = DateTime.UtcNow
                ' Network limits and thread priority come from the priority definitions at
                ' PriorityIdx.
                .MaxNetLoad = JobSet.PriorityDefs.MaxNetLoad(PriorityIdx)
                .PeakBandwidth = JobSet.PriorityDefs.PeakBandwidth(PriorityIdx)
                .MaxDataBlocksize = JobSet.PriorityDefs.PriorityMaxBlockSize(PriorityIdx)
                .ThreadPriority = JobSet.PriorityDefs.TaskPriority(PriorityIdx)
                ' Reduce datablock size for medium/low priority items.
                If .PeakBandwidth <> 0 AndAlso
                        .PeakBandwidth <= 1024 AndAlso
                        .MaxDataBlocksize > &H8000 Then
                    ' Example: PeakBandwidth 512 with a 65536-byte block gives 32768 (&H8000);
                    ' PeakBandwidth 100 gives 16384 (&H4000); PeakBandwidth 0 leaves the block
                    ' size unchanged.
                    .MaxDataBlocksize = &H8000  'Can not have more than 32kB per second
                    If .PeakBandwidth <= 128 Then
                        .MaxDataBlocksize = &H4000
                    End If
                End If


                ' Set request flags
                .Flags = 0

                ' Set retry flags
                If ActnRuleNum <> 0 Then
                    ' Busy-retry settings come from the first rule, with the delay raised to at
                    ' least 30, e.g. a rule wait of 5 becomes 30.
                    .OpenRetriesAllowed = SourceRule.RetryBusyCount
                    .OpenRetryDelay = CInt(SourceRule.RetryBusyWait)
                    If .OpenRetryDelay < 30 Then
                        .OpenRetryDelay = 30
                    End If
                End If

            End With

            'Create empty Action Path list
            'There is 1 action path per root path in the relation
            'Fill the actions path. 

            'Find the SQL server path
            Dim SQLRoot As RootPathItem = Nothing
            ' A backup uses the first root flagged as SQL protect source; a restore uses the first
            ' root without that flag, in dictionary order.
            For Each RT As RootPathItem In Roots.RootPathDictionary.Values
                If RT.IsSQLProtectSource Then
                    If ForBackup Then
                        SQLRoot = RT
                        Exit For
                    End If
                End If
                If Not ForBackup AndAlso Not RT.IsSQLProtectSource Then
                    SQLRoot = RT
                    Exit For
                End If
            Next

            Dim BackupFileName As String = ""

            ' Every action path is filled from SQLRoot; only the database and folder fields below
            ' differ by index.
            For ActnIdx As Integer = 0 To gfqReq.ActionPaths.Count - 1
                Dim AP As ActionPath = gfqReq.ActionPaths(ActnIdx)
                AP.ActionResult = ActionPath.ActionResults.Unknown
                AP.AgentTimeDiff = SQLRoot.ComService.ServerTimeDiff
                AP.ArchiveVersion = 0
                AP.ArchiveVersionPrior = 0
                If Not SQLRoot.ComService Is Nothing Then
                    AP.ComServiceAccessName = SQLRoot.ComService.AccessName
                    AP.ComServerName = SQLRoot.ComService.ComServerName
                End If
                AP.CopyStats = New CopyStats
                AP.BytesDeleted = 0
                AP.FileHistFlags = SQLRoot.RootFileHist.Flags

                AP.FRN = New SPIFileIOShared.FRN() With {.FRN1 = 0, .FRN2 = 0}

                AP.Flags = 0
                AP.FtpProperties = SQLRoot.FTPInfo
                AP.IdxPath = ActnIdx
                AP.IsFTP = SQLRoot.IsFtp
                ' Since SQLRoot is the same for every index, when it is the rule's source root
                ' SourcePathIdx ends at the last index; IsSourcePath itself is reassigned per
                ' index below.
                AP.IsSourcePath = (SQLRoot Is SourceRoot)
                If AP.IsSourcePath Then
                    gfqReq.SourcePathIdx = ActnIdx
                End If
                If AP.IsSourcePath AndAlso ActnIdx = 0 Then
                    gfqReq.SourcePathIdx = ActnIdx
                End If
                AP.NewFileName = ""
                AP.RootIndex = SQLRoot.RootIndex
                AP.SuperOpenParams = Nothing
                AP.USN = 0
                AP.USNDate = DBDateZero
                ' Invalid roots get an empty volume key; valid roots get the upper-case key of
                ' their volume.
                If SQLRoot.IsValid Then
                    AP.VolumeKey = SQLRoot.Volume.VolumeKey.ToUpperInvariant
                Else
                    AP.VolumeKey = ""
                End If
                AP.USN = 0
                AP.USNDate = DBDateZero
                AP.FRN = New SPIFileIOShared.FRN() With {.FRN1 = 0, .FRN2 = 0}
                AP.Flags = 0
                AP.OpenFlags = 0
                AP.RequiredPrivileges = SQLRoot.Server.PrivilegesNeeded
                AP.AgentReg1 = SQLRoot.AgentServer.AgentReg1S
                AP.AgentReg2 = SQLRoot.AgentServer.AgentReg2S

                If String.IsNullOrEmpty(gfqReq.AgentReg1) AndAlso
                    AP.ActionResult = ActionPath.ActionResults.Found AndAlso
                    AP.ComServerNameUpper = gfqReq.ComServerNameUpper Then
                    gfqReq.AgentReg1 = AP.AgentReg1
                    gfqReq.AgentReg2 = AP.AgentReg2
                End If

                ' Path 0 carries the server name as RootPath and the database name as FileName; it
                ' is the source for a backup and the target for a restore.
                If ActnIdx = 0 Then
                    'Specify the details about the SQL DB itself.
                    'This should be the same for both folders.
                    AP.IsSQLDb = True
                    If ForBackup Then
                        AP.IsSourcePath = True
                    Else
                        AP.IsSourcePath = False

                    End If
                    AP.SQLAuthType = SQLRoot.SqlAuthorizationType
                    AP.RootPath = SQLRoot.SqlServerName
                    AP.FileName = SQLRoot.SqlDbName
                    ' Path 0 is marked Found only when a server name is configured.
                    If Not String.IsNullOrEmpty(SQLRoot.SqlServerName) Then
                        AP.ActionResult = ActionPath.ActionResults.Found
                    End If
                    If AP.SQLAuthType = 2 Then
                        AP.PathUserId = SQLRoot.PathUserId
                        AP.PathPassword = SQLRoot.PathPassword
                    End If

                    If AP.IsSourcePath Then
                        ' Backup type order: an OverrideSQLBkupType other than -1 wins, then the
                        ' schedule's differential flag, then its log flag, otherwise a full
                        ' backup.
                        If ForBackup Then
                            Dim BkupType As String = "FULL"
                            AP.SQLBackupFileType = ActionPath.SQLBackupFileTypes.Full_0
                            If OverrideSQLBkupType <> -1 Then
                                If OverrideSQLBkupType = ActionPath.SQLBackupFileTypes.Differential_1 Then
                                    AP.SQLBackupFileType = ActionPath.SQLBackupFileTypes.Differential_1
                                    BkupType = "DIFF"
                                ElseIf OverrideSQLBkupType = ActionPath.SQLBackupFileTypes.Log_2 Then
                                    AP.SQLBackupFileType = ActionPath.SQLBackupFileTypes.Log_2
                                    BkupType = "LOG"
                                End If
                            ElseIf JobSet.SchedFlags And SPIEnums.ScheduleFlags.SqlDiffBkup Then
                                AP.SQLBackupFileType = ActionPath.SQLBackupFileTypes.Differential_1
                                BkupType = "DIFF"
                            ElseIf JobSet.SchedFlags And SPIEnums.ScheduleFlags.SqlLogBkup Then
                                AP.SQLBackupFileType = ActionPath.SQLBackupFileTypes.Log_2
                                BkupType = "LOG"
                            End If
                            ' The name is the UTC time in the u format with colons turned into
                            ' dashes, then UTC-FULL, UTC-DIFF or UTC-LOG, then the database name,
                            ' e.g. yyyy-MM-dd HH-mm-ssZ UTC-DIFF Db1.bak.
                            Dim DateTimeString = DateTime.UtcNow.ToString("u")
                            DateTimeString = DateTimeString.Replace(":"c, "-"c)
                            BackupFileName = $"{DateTimeString} UTC-{BkupType} {SQLRoot.SqlDbName}.bak"
                        End If ' The restore action path has no file name
                    End If

                    ' For a restore, the root's Sql flags are mapped one by one onto action-path
                    ' flags, and the database's relocation files are attached.
                    If Not AP.IsSourcePath Then
                        If SQLRoot.Flags And SPIEnums.RootPathFlags.SqlNoRecovery Then
                            AP.Flags = AP.Flags Or ActionPath.ActionPathFlags.SQLRestoreNoRecovery
                        End If
                        If SQLRoot.Flags And SPIEnums.RootPathFlags.SqlRemotePath Then
                            AP.Flags = AP.Flags Or ActionPath.ActionPathFlags.SQLRemotePath
                        End If
                        If SQLRoot.Flags And SPIEnums.RootPathFlags.SqlOverWriteDb Then
                            AP.Flags = AP.Flags Or ActionPath.ActionPathFlags.SQLOverwriteDb
                        End If
                        If SQLRoot.Flags And SPIEnums.RootPathFlags.SqlToMostRecent Then
                            AP.Flags = AP.Flags Or ActionPath.ActionPathFlags.SQLRestoreToMostRecentDbBkupSet
                        End If
                        If SQLRoot.Flags And SPIEnums.RootPathFlags.SqlToLsn Then
                            AP.Flags = AP.Flags Or ActionPath.ActionPathFlags.SQLRestoreToLsn
                        End If
                        If SQLRoot.Flags And SPIEnums.RootPathFlags.SqlToDateTime Then
                            AP.Flags = AP.Flags Or ActionPath.ActionPathFlags.SQLRestoreToDateTime
                        End If
                        AP.SQLRelocationFiles = SQLRoot.GetSqlDbFiles()
                    End If
                Else
                    'This is the folder
                    AP.RootPath = SQLRoot.Path
                    ' Folder paths are marked Found; for a backup the folder path receives the new
                    ' file name, for a restore path i takes FilesToRestore(i - 1).
                    AP.ActionResult = ActionPath.ActionResults.Found
                    If ForBackup Then
                        AP.IsSourcePath = False
                        AP.FileName = BackupFileName
                    Else
                        AP.IsSourcePath = True
                        AP.FileName = FilesToRestore(ActnIdx - 1)
                    End If

                End If

            Next

        Catch ex As Exception
            ' Errors go back unchanged to GetNextSQLEvent, which reports them and returns Nothing.
            Throw
        End Try

        Return gfqReq

    End Function

    Public Sub SQLTaskCompleted(Request As FileTaskRequest)
        Dim TraceIdx As Integer     ' Trace log index
        Try
            TraceIdx = cSPI.SPIEnter(ModuleName & ".SQLTaskCompleted")
            'Enter a lock so that this function (called from callbacl threads) can 
            'be executed in its entirety by a single thread. 
            SyncLock m_SQLStepLock
                Select Case Request.FileAction
                    Case FileTaskRequest.ActionRequests.SQLBackupDb
                        cSPI.cSPILog.InsertMsg($"SQLBackupDb request. AllFileTasksComplete={cQueueMgr.AllTaskRequestsComplete()}, " _
                                               & $"SQLScanJrnlEntryComplete={m_SQLScanJrnlEntryComplete}", True)
                        ' Backup success is judged by action path 1, the backup file; failure ends
                        ' the sequence and sets the backup error flag, success moves on to the
                        ' copy step.
                        If Request.ActionPaths(1).ActionResult <> ActionPath.ActionResults.Succeeded Then
                            'Backup was not successful.
                            SQLNextJobStepToProcess = SQLJobStep.None
                            SQLJobStepInProgress = SQLJobStep.None
                            m_SQLBackupInError = True
                        Else
                            SQLNextJobStepToProcess = SQLJobStep.CopyFiles
                            SQLJobStepInProgress = SQLJobStep.None
                        End If

                    Case FileTaskRequest.ActionRequests.SQLRestoreDb
                        cSPI.cSPILog.InsertMsg($"SQLRestoreDb request. AllFileTasksComplete={cQueueMgr.AllTaskRequestsComplete()}, " _
                                               & $"SQLScanJrnlEntryComplete={m_SQLScanJrnlEntryComplete}", True)
                        ' The restore step ends either way; a failed restore sets its error flag,
                        ' which blocks the trim below.
                        If Request.ActionPaths(1).ActionResult <> ActionPath.ActionResults.Succeeded Then
                            'Restore was not successful. Don't remove the backup sets. 
                            m_SQLRestoreInError = True
                        End If
                        SQLNextJobStepToProcess = SQLJobStep.None
                        SQLJobStepInProgress = SQLJobStep.None

                    Case FileTaskRequest.ActionRequests.Copy
                        'Get the file names from any action paths with Actn <> Null and populate 
                        'the list of backup files to restore
                        If m_SQLRestoreRequested Then
                            'Assign the backup file(s) to restore if not a backup request
                            For Each AP As ActionPath In Request.ActionPaths
                                ' Only destination paths of the copy are examined; each successful
                                ' one may add its file name to the restore list.
                                If AP.IsSourcePath = False Then
                                    Dim BackupFileName As String = Request.ActionPaths(AP.IdxPath).FileName
                                    If AP.ActionResult = ActionPath.ActionResults.Succeeded Then
                                        Dim RootItem As RootPathItem = RootPathItem.s_RootPathFromRootIndex(AP.RootIndex)

                                        Dim rp As SPISqlDatabase = RootItem.SqlDatabase
                                        Dim SkipFile As Boolean = False
                                        Dim MatchingBkupFiles As New List(Of SPISqlBackupFile)
                                        ' Collect the backup files of this database that end with the same
                                        '   backup type and database name as this file.
                                        If rp IsNot Nothing AndAlso rp.BackupFileList IsNot Nothing Then
                                            ' The suffix starts at the first dash after the first
                                            ' Z, which closes the timestamp. Example: a name
                                            ' ending ssZ UTC-DIFF Db1.bak yields -DIFF DB1.BAK, so
                                            ' only files of the same type and database match,
                                            ' ignoring case.
                                            Dim Idx As Integer = BackupFileName.IndexOf("Z"c)
                                            If Idx > 0 Then
                                                Idx = BackupFileName.IndexOf("-"c, Idx)
                                                If Idx > 0 Then
                                                    Dim FileSuffix As String = BackupFileName.Substring(Idx).ToUpperInvariant
                                                    For Each BkupFile As SPISqlBackupFile In rp.BackupFileList
                                                        If Len(BkupFile.BkupFileName) > 0 AndAlso
                                                                BkupFile.BkupFileName.ToUpperInvariant.EndsWith(FileSuffix) Then
                                                            MatchingBkupFiles.Add(BkupFile)
                                                        ElseIf cSPILog.LogIsActive Then
                                                            cSPILog.InsertMsg($"Ignoring BackupFileName={BkupFile.BkupFileName}")
                                                        End If
                                                    Next
                                                End If
                                            End If
                                        End If

                                        ' Skip the file if it is older than the most recent full backup.
                                        If RootItem.MostRecentFullSQLBackup IsNot Nothing AndAlso
                                                RootItem.MostRecentFullSQLBackup.FileName > BackupFileName Then
                                            ' Names compare in time order because they start with
                                            ' the timestamp; a file older than the root's most
                                            ' recent full backup is skipped.
                                            If cSPILog.LogIsActive Then
                                                cSPILog.InsertMsg(
                                                    $"Skipping MostRecentFullSQLBackup={RootItem.MostRecentFullSQLBackup}, which is after {BackupFileName}")
                                            End If
                                            SkipFile = True
                                        End If

                                        If MatchingBkupFiles.Count <> 0 AndAlso Not SkipFile Then
                                            If cSPILog.LogIsActive Then
                                                Dim sb As New System.Text.StringBuilder(8000)
                                                sb.AppendFormat("Root={0}", RootItem(False))
                                                sb.Append(Environment.NewLine)
                                                sb.Append(rp.ToString)
                                                For Each BkupFile As SPISqlBackupFile In MatchingBkupFiles
                                                    sb.Append(Environment.NewLine)
                                                    sb.Append(BkupFile.ToString)
                                                Next
                                                cSPILog.InsertMsg(sb.ToString)
                                                sb = Nothing
                                            End If
                                            ' If the newest matching file sorts before this one,
                                            ' the file is accepted unless a matching entry has the
                                            ' same name, meaning it was already restored;
                                            ' otherwise it is older than the newest match and
                                            ' skipped, e.g. newest match T2 and incoming T1.
                                            If MatchingBkupFiles.Last.BkupFileName < BackupFileName Then
                                                For Each BkupFile As SPISqlBackupFile In MatchingBkupFiles
                                                    If String.Compare(BkupFile.BkupFileName, BackupFileName, StringComparison.InvariantCultureIgnoreCase) = 0 Then
                                                        cSyncCommon.LogEvent(SPIBase.EventSeverity.Error_, SPIBase.EventCategory.General,
                                                                  String.Format("Backup file {0} will not be processed as it appears it has already been restored. ",
                                                                                BackupFileName, MatchingBkupFiles.Last.BkupFileName),
                                                                  relationId:=RelationId, alertSearchFilter:=AlertFilter_FilterTypes.ConfigErrors)
                                                        SkipFile = True
                                                    End If
                                                Next
                                            Else
                                                cSyncCommon.LogEvent(SPIBase.EventSeverity.Error_, SPIBase.EventCategory.General,
                                                          String.Format("Backup file {0} will not be restored as it was created before the latest restored backup file {1}. ",
                                                                        BackupFileName, MatchingBkupFiles.Last.BkupFileName),
                                                          relationId:=RelationId, alertSearchFilter:=AlertFilter_FilterTypes.ConfigErrors)
                                                SkipFile = True
                                            End If
                                        End If

                                        If Not SkipFile Then
                                            m_SQLDbFilesToRestore.Add(Request.ActionPaths(AP.IdxPath).FileName)
                                        End If
                                    Else
                                        cSyncCommon.LogEvent(SPIBase.EventSeverity.Error_, SPIBase.EventCategory.General,
                                                  $"Error during file copy for {AP.FileName}. " &
                                                  "Restore will not be processed. ", relationId:=RelationId, alertSearchFilter:=AlertFilter_FilterTypes.ConfigErrors)
                                        ' A failed copy disables the restore for the rest of this
                                        ' sequence.
                                        m_SQLCopyInError = True
                                        'Don't restore 
                                        m_SQLRestoreRequested = False
                                    End If
                                End If
                            Next
                        End If

                        cSPI.cSPILog.InsertMsg(
                            $"Copy request. AllFileTasksComplete={cQueueMgr.AllTaskRequestsComplete()}, " _
                            & $"SQLScanJrnlEntryComplete={m_SQLScanJrnlEntryComplete}", True)

                        ' The copy step finishes only when the scan or journal entry and every
                        ' queued task are complete; then a restore follows if requested and no
                        ' copy failed, else the sequence ends.
                        If m_SQLScanJrnlEntryComplete AndAlso cQueueMgr.AllTaskRequestsComplete() Then
                            'Next step is restore if any files were copied (currently we allow the 
                            'user to delete the most recent full backup before a restore. 
                            'We can force another full backup instead or prevent the deletion of the 
                            'backup files being restored if necessary. 
                            'All other cases we need to process backup tasks before doing a restore even
                            'if a restore is pending. 
                            If m_SQLRestoreRequested AndAlso Not m_SQLCopyInError Then
                                If cSPILog.LogIsActive Then
                                    cSPILog.InsertMsg("Setting SQLNextJobStepToProcess to Restore")
                                End If
                                SQLNextJobStepToProcess = SQLJobStep.Restore
                            Else
                                If cSPILog.LogIsActive Then
                                    cSPILog.InsertMsg("Setting SQLNextJobStepToProcess to None")
                                End If
                                SQLNextJobStepToProcess = SQLJobStep.None
                            End If
                            SQLJobStepInProgress = SQLJobStep.None
                        End If
                    Case FileTaskRequest.ActionRequests.DirectoryScan,
                                                FileTaskRequest.ActionRequests.JournalEvent
                        ' Marks the scan side of the copy step as finished; copy completions check
                        ' this flag.
                        m_SQLScanJrnlEntryComplete = True

                        cSPI.cSPILog.InsertMsg($"JournalEvent request. AllFileTasksComplete={cQueueMgr.AllTaskRequestsComplete()}, " _
                                               & $"SQLScanJrnlEntryComplete={m_SQLScanJrnlEntryComplete}", True)
                        ' A scan error ends the sequence and sets the copy error flag, which also
                        ' prevents trimming; Exit Sub releases the SyncLock, runs Finally and
                        ' skips the watcher signal.
                        If Request.ex IsNot Nothing Then
                            cSyncCommon.LogEvent(SPIBase.EventSeverity.Error_, SPIBase.EventCategory.General,
                                      $"{Request.ex.Message}", relationId:=RelationId, alertSearchFilter:=AlertFilter_FilterTypes.ConfigErrors)
                            SQLJobStepInProgress = SQLJobStep.None
                            SQLNextJobStepToProcess = SQLJobStep.None
                            m_SQLCopyInError = True
                            Exit Sub
                        End If
                        ' Here the restore also needs at least one accepted file; the list count
                        ' is used as a Boolean, so any nonzero count qualifies.
                        If m_SQLScanJrnlEntryComplete AndAlso cQueueMgr.AllTaskRequestsComplete Then
                            'Next step is restore if any files were copied. 
                            'Unlike backup tasks/BkupSql command, the restore will process any backup files 
                            'that appear in the folder. Therefore the assignment of the restore step is 
                            'done in the copy command above. Also the assignment of the restore step is 
                            'done here because there may have been no files copied. Since backup files 
                            'will not be copied while a restore is processing, if the restore step returns 
                            'an error, no backup files will have been affected. 
                            If m_SQLRestoreRequested AndAlso Not m_SQLCopyInError AndAlso m_SQLDbFilesToRestore.Count Then
                                If cSPILog.LogIsActive Then
                                    cSPILog.InsertMsg("Setting SQLNextJobStepToProcess to Restore")
                                End If
                                SQLNextJobStepToProcess = SQLJobStep.Restore
                            Else
                                If cSPILog.LogIsActive Then
                                    cSPILog.InsertMsg("Setting SQLNextJobStepToProcess to None")
                                End If
                                SQLNextJobStepToProcess = SQLJobStep.None
                            End If
                            SQLJobStepInProgress = SQLJobStep.None
                        End If
                End Select
                ' When the sequence ends with no error flag, old backup sets are trimmed; during
                ' TrimSQLBackupFiles the in-progress step holds Restore, the same value as Trim.
                If SQLJobStepInProgress = SQLJobStep.None AndAlso
                   SQLNextJobStepToProcess = SQLJobStep.None AndAlso
                   Not m_SQLRestoreInError AndAlso Not m_SQLCopyInError AndAlso
                   Not m_SQLBackupInError Then
                    SQLJobStepInProgress = SQLJobStep.Restore
                    CurJobItem.Roots.SQLProtectSourceRoot.TrimSQLBackupFiles(Request.Subfolder)
                    SQLJobStepInProgress = SQLJobStep.None
                End If
                ' The watcher is signaled after each completion handled here so the next step can
                ' be picked up.
                cSyncWatch.SignalWorkIsReady()

            End SyncLock
        Catch ex As Exception
            AssertDebugNotify(ex)
        Finally
            cSPI.SPIExit(TraceIdx)
        End Try

    End Sub

    Friend Function GetFolderPath(FolderId As Long) As String
        ' Returns the node's full subfolder, or Nothing when no FileActions row exists for the id.
        Dim FNode As NodeItem = FindOrCreateNodeFromFolderId(FolderId)
        If FNode IsNot Nothing Then
            GetFolderPath = FNode.FullSubFolder
        Else
            GetFolderPath = Nothing
        End If
    End Function

    Friend Function FindOrCreateNodeFromFolderId(FolderId As Long, Optional PassedContext As SureSyncEntities = Nothing) As NodeItem
        ' Find or create a nodeItem from FolderId
        Dim TraceIdx As Integer     ' Trace log index

        ' Try a quick lookup on Node from the table. No DB context needed,
        SyncLock FolderNodesByFolderId
            Dim Nd As NodeItem = Nothing
            ' The cache is checked under its own lock; a hit returns without touching the
            ' database.
            If FolderNodesByFolderId.TryGetValue(FolderId, Nd) Then
                Return Nd
            End If
        End SyncLock

        ' Recursive calls pass their context down, so only the outermost call takes
        ' g_LockFileTables, creates a context and, in Finally, disposes it and releases the mutex.
        Dim SyncContext As SureSyncEntities = PassedContext
        Try
            TraceIdx = cSPI.SPIEnter(ModuleName & "." & System.Reflection.MethodBase.GetCurrentMethod.Name)

            If cSPILog.LogIsActive Then
                cSPILog.InsertMsg($"Searching for NodeItem for FolderId={FolderId:n0}")
            End If

            If SyncContext Is Nothing Then
                g_LockFileTables.WaitOne()
                SyncContext = cSyncDBAccess.CreateDBContext(System.Data.IsolationLevel.ReadCommitted)
            End If
            Dim FileActnRow As FileAction = EntityHelper.ExecuteLinqQuery(Of FileAction)(Function() (From r In SyncContext.FileActions.AsNoTracking
                                                                               Where r.RelationId = Me.RelationId AndAlso r.FileId = FolderId Select r).FirstOrDefault, "FileActionForNewNode")
            ' A missing row returns Nothing without adding anything to the cache.
            If FileActnRow Is Nothing Then
                If cSPILog.LogIsActive Then
                    cSPILog.InsertMsg($"FileActions record missing for RelationId={RelationId:n0}, FileId={FolderId:n0} ")
                End If
                Return Nothing

            Else
                Dim Nd As NodeItem = Nothing

                ' Parents are resolved first: a row whose parent is the root folder attaches to
                ' RootNode, otherwise the parent chain is built recursively. Example: folder 30
                ' under 20 under the root creates node 20 and then node 30.
                If FileActnRow.ParentFileId = RootNode.FolderId Then
                    Nd = RootNode
                Else
                    Nd = FindOrCreateNodeFromFolderId(FileActnRow.ParentFileId.Value, SyncContext)
                End If
                Return Nd.AddSubfolderFromFileAction(FileActnRow)
            End If
        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            Throw
        Finally
            cSPI.SPIExit(TraceIdx)
            If PassedContext Is Nothing AndAlso Not SyncContext Is Nothing Then
                SyncContext.Dispose()
                g_LockFileTables.ReleaseMutex()
            End If
        End Try

    End Function

    Friend Function GetFileActionFromPath(FolderPath As String, IsFolder As Boolean, ByRef FolderNode As NodeItem) As FileAction
        FolderNode = Nothing
        ' Trailing backslashes are removed first; a path that becomes empty returns Nothing with
        ' FolderNode left Nothing.
        FolderPath = FolderPath.TrimEnd("\"c)
        If Len(FolderPath) = 0 Then
            Return Nothing
        Else
            Dim FileName As String
            Dim FolderNames() As String
            ' Folders split the whole path; files split only the directory part, and If turns a
            ' Nothing directory name into no folders. Example: A\B\f.txt walks A then B with file
            ' name f.txt.
            If IsFolder Then
                FileName = ""
                FolderNames = FolderPath.Split({"\"c},
                                                    System.StringSplitOptions.RemoveEmptyEntries)
            Else
                FileName = System.IO.Path.GetFileName(FolderPath)
                FolderNames = If(System.IO.Path.GetDirectoryName(FolderPath), "").
                                                        Split({"\"c}, System.StringSplitOptions.RemoveEmptyEntries)
            End If

            FolderNode = RootNode
            For Each SFName As String In FolderNames
                ' Nodes are found or created without case correction.
                FolderNode = FolderNode.AddSubfolderFromName(SFName, False)
            Next

            ' Folders return the node's own row; files get a found or created row only when the
            ' job saves history, otherwise Nothing while FolderNode is still set.
            If IsFolder Then
                Return FolderNode.NodeFileActionsRow
            ElseIf SavesHistory Then
                Return FindOrCreateFileActionsRow(FileName, FolderNode.FolderId, False, Me)
            Else
                Return Nothing
            End If
        End If
    End Function

    Public Sub PurgeObsoleteNodes(PurgeAll As Boolean)
        Dim TraceIdx As Integer     ' Trace log index
        ' Static locals in an instance method are kept per instance; this one remembers the last
        ' logged head of the aging list.
        Static LastNodeAgingMsg As String = ""
        Try
            TraceIdx = cSPI.SPIEnter(ModuleName & ".PurgeObsoleteNodes PurgeAll=" & PurgeAll)

            SyncLock g_NodeIdsForBackupThin
                If g_NodeIdsForBackupThin.Count > 0 Then
                    ' When in backup setup mode, don't dispose of nodes that
                    ' have folders backed up in backup-thin mode as the 
                    ' extra rules created for these are not saved to the DB
                    If cSPILog.LogIsActive Then
                        cSPILog.InsertMsg("g_NodeIdsForBackupThin.Count > 0")
                    End If
                    Exit Sub
                End If
            End SyncLock

            ' Timed purges run only once NextNodePurgeTime has passed; PurgeAll ignores the timer.
            If Not PurgeAll AndAlso NextNodePurgeTime > Date.UtcNow Then
                Exit Sub
            End If

            Do
                ' Set the next time an auto purge is expected.
                NextNodePurgeTime = Date.UtcNow.AddSeconds(30)
                ' Nodes not accessed for 30 minutes are candidates. Example: at 12:00 the cutoff
                ' is 11:30; a node last used at 11:20 is collected, and one used at 11:40 stops
                ' the walk.
                Dim OldestAllowedLastAccess As Date = Date.UtcNow.AddMinutes(-30)
                Dim NodesToProcess As New List(Of NodeItem)

                Dim NextLastAccess As Date = DBDateSafeMax
                ' The walk stops at the first node newer than the cutoff, relying on the list's
                ' ascending LastAccess order; candidates are copied out so disposal runs after the
                ' list lock is released.
                SyncLock NodeAgingList
                    Dim nd As LinkedListNode(Of NodeItem) = NodeAgingList.First
                    Do While nd IsNot Nothing
                        If nd.Value.LastAccess > OldestAllowedLastAccess Then
                            NextLastAccess = nd.Value.LastAccess
                            ' All the rest of the nodes have been accessed since the OldestAllowedLastAccess
                            Exit Do
                        End If
                        NodesToProcess.Add(nd.Value)
                        nd = nd.Next
                    Loop
                End SyncLock
                ' The next purge time moves back to that node's LastAccess when it is earlier than
                ' the 30-second mark.
                If NextLastAccess < NextNodePurgeTime Then
                    ' There is a node that needs to be deleted sooner.
                    NextNodePurgeTime = NextLastAccess
                End If
                If cSPILog.LogIsActive Then
                    cSPILog.InsertMsg(
                        $"NodesToProcess={NodesToProcess.Count:n0}, NodeAgingList.Count={NodeAgingList.Count:n0}")
                End If

                For Each Nd As NodeItem In NodesToProcess
                    ' A full purge disposes every candidate except the root node; a timed purge
                    ' asks each node to dispose only if it is not in use.
                    If PurgeAll Then
                        If Nd.ParentNodeItem IsNot Nothing Then
                            ' Root node is handled along with its collection hierarchy.
                            Nd.Dispose()
                        End If
                    Else
                        Nd.DisposeIfNotInUse()
                    End If
                Next
            Loop While NextNodePurgeTime = DBDateZero

        Catch ex As Exception
            SPI_AssertNotify(ex)
        Finally
            If cSPILog.LogIsActive Then
                ' The detailed line is logged only when the head of the list changed since the
                ' last log.
                If (NodeAgingList.Count = 0) OrElse (NodeAgingList.First.Value.FullSubFolder = LastNodeAgingMsg) Then
                    cSPILog.InsertMsg($"NodeAgingList.Count={NodeAgingList.Count:n0} ")
                Else
                    LastNodeAgingMsg = NodeAgingList.First.Value.FullSubFolder
                    cSPILog.InsertMsg(String.Format("NodeAgingList.Count={0:n0}, NextNodePurgeTime.ToLocalTime={1:yyyy-MM-dd HH:mm:ss}" &
                                  Environment.NewLine & "    {2}", NodeAgingList.Count, NextNodePurgeTime.ToLocalTime, LastNodeAgingMsg))
                End If
            End If
            cSPI.SPIExit(TraceIdx)

        End Try
    End Sub

    ''' Remove all nodes with the same folderId as well as their children
    Friend Sub RemoveFolderNodeAndSubnodes(FolderId As Long)
        Dim Nd As NodeItem = Nothing
        SyncLock FolderNodesByFolderId
            ' Unknown ids return quietly; the found node and its children are disposed outside the
            ' cache lock.
            If Not FolderNodesByFolderId.TryGetValue(FolderId, Nd) Then
                Exit Sub
            End If
        End SyncLock

        ' Dispose the node and all its child nodes.
        Nd.Dispose()
    End Sub


#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        Dim TraceIdx As Integer     ' Trace log index
        ' disposedValue makes Destructor run at most once through Dispose, and only on explicit
        ' disposal.
        If Not Me.disposedValue Then
            If disposing Then
                Try
                    TraceIdx = cSPI.SPIEnter(ModuleName & "." & System.Reflection.MethodBase.GetCurrentMethod.Name)

                    Destructor()

                Catch ex As Exception
                    SPI_AssertNotify(ex)
                Finally
                    cSPI.SPIExit(TraceIdx)
                End Try
            End If

            Me.disposedValue = True
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region

End Class
End Namespace
