' Represents one synchronization relation for the length of a job run. InitializeRelation reads
' the relation's settings from its RelationRoots row, marks the relation busy through a lock
' stream, and builds and connects its root paths and rules. It also decides whether change
' journals can be used, repairs damaged node history and reports whether the relation is ready;
' any failure tears the relation down through Destructor. During scanning, StartNewSubfolder,
' StartParentSubfolder and InitSubfolder move a current node through a cached folder tree, and
' GetNewNodeId and GetNewFileId hand out ids from reserved blocks that Destructor writes back.
' InvalidatePath, RetryPath, RestorePath and NotEnoughPaths handle root paths that fail mid-run,
' while Destructor releases busy markers and the lock, rolls the scan date forward on success and
' logs statistics.
Imports VB6 = Microsoft.VisualBasic.Compatibility.VB6
Imports SPICommonLib
Imports SPICommonLib.SPICommon
Imports SyncCommonLib
Imports SyncCommonLib.SyncCommon
Imports SyncAsyncMsgsLib.SyncAsyncMsgs
Imports SyncDBLib

Namespace SyncFilesRoot
Friend Class SPIRelationItem
    Implements IDisposable

  ''' <summary>
  ''' Label pushed onto the routine stack by every method here. InitializeRelation rewrites it to
  ''' include the relation index, so stack entries from several relation instances in one job can be
  ''' told apart.
  ''' </summary>
  Dim ModuleName As String = "SPIRelationItem"

#Region " Relation Properties "
  ''' <summary>
  ''' Position of this relation in the parent relation collection. The watcher, the queue manager
  ''' and the node cache key use it, while m_RelationId is the database key used in SQL and in
  ''' control value names.
  ''' </summary>
  Private m_RelIndex As Integer

  Private m_RelationId As Integer
  Private m_RelationName As String

  ''' <summary>
  ''' Read from the RelationRoots row. RetryPath assigns this count to its loop counter after a
  ''' failed reconnect, so any value of 1 or more stops the validation attempt.
  ''' </summary>
  Private m_RetryFileCount As Integer
  Private m_RetryFileWait As Double

  ''' <summary>
  ''' Delete thresholds loaded from the row. In this class they are only exposed through properties
  ''' and written to the log.
  ''' </summary>
  Private m_MaxDelWarning As Integer
  Private m_MaxDelCancel As Integer
  Private m_RelationFlags As RelationFlags

  Private m_SavesHistory As Boolean
  Private m_HasMultiWayRule As Boolean
  Private m_HasRestoreRule As Boolean

  Private m_Initialized As Boolean

  ''' <summary>
  ''' Current reserved block of node ids. m_NodeIdLast is the id handed out last and m_NodeIdHigh is
  ''' the last id of the block. Both start at zero, which makes the first GetNewNodeId call reserve
  ''' a block; the file id pair below follows the same scheme.
  ''' </summary>
  Private m_NodeIdHigh As Integer
  Private m_NodeIdLast As Integer
  Private m_FileIdHigh As Integer
  Private m_FileIdLast As Integer

  ''' <summary>
  ''' m_RootNode is the relation's top folder node and m_CurrentNode is the folder now being
  ''' processed. m_1stLevelNode is the direct child of the root on the current path, and is Nothing
  ''' while the current node is the root; the subfolder methods keep the three consistent.
  ''' </summary>
  Private m_RootNode As SPINodeItem
  Private m_1stLevelNode As SPINodeItem
  Private m_CurrentNode As SPINodeItem
  Private m_Roots As SPIRootPathSet
  ''' <summary>
  ''' Figures from the last saved full scan. They are loaded at init and replaced by
  ''' SaveFullScanStats; the duration is in seconds because it is stored from TimeSpan.TotalSeconds.
  ''' </summary>
  Private m_LastFullScanDuration As Double
  Private m_LastFullScanFiles As Integer

  ''' <summary>
  ''' Index into the parent's priority definitions. If the row has no priority, InitializeRelation
  ''' falls back to the schedule's index.
  ''' </summary>
  Private m_RelPriorityIdx As Integer

  Private m_UseChangeJournal As Boolean = True  'This flag controls whether to monitor changes with FileSystemWatcher or USN Journal

  ''' <summary>
  ''' Taken from the row's LastExecuted value when the relation is initialized.
  ''' </summary>
  Private m_LastStarted As Date
#End Region
#Region " Public Properties "

  ''' <summary>
  ''' Static locals in an instance property are kept per instance, so the answer is worked out once
  ''' and then reused. The test waits until every root is valid, and returns False each time before
  ''' then. When a non-NTFS root is found, Tested is already True and AllNtfs stays False, so later
  ''' calls keep returning False without looking at the roots again.
  ''' </summary>
  Public ReadOnly Property AllNTFSVolumes() As Boolean
    Get
      Static Tested As Boolean
      Static AllNtfs As Boolean

      If Not Tested AndAlso Me.Roots.NumValidPaths = Me.Roots.Count Then
        Tested = True

        For idx As Integer = 1 To Me.Roots.Count
          If Me.Roots.Item(idx).Volume.FileSystemType <> "NTFS" Then
            Return False
          End If
        Next

        AllNtfs = True
      End If
      Return AllNtfs
    End Get
  End Property

  ''' <summary>
  ''' Copied from AdjustTime in InitializeRelation, then forced to False when there is no FTP path
  ''' and every root reports NTFS.
  ''' </summary>
  Private m_OneHourIsEqual As Boolean

  ''' <summary>
  ''' #1/1/1900# marks that no full scan is being timed. Assigning that value through the setter
  ''' also clears the accumulated duration, the file count and the paused flag, which is how every
  ''' method here discards or finishes a timing run.
  ''' </summary>
  Public Property FullScanStartTime() As Date
    Get
      Return m_FullScanStartTime
    End Get
    Set(ByVal value As Date)
      m_FullScanStartTime = value
      If m_FullScanStartTime = #1/1/1900# Then
        m_FullScanDuration = TimeSpan.Zero
        m_FullScanNumFiles = 0
        m_FullScanPaused = False
      End If
    End Set
  End Property

  ''' <summary>
  ''' Holds the UTC start of the current timing segment, not the start of the whole scan. Finished
  ''' segments are added into m_FullScanDuration by ScanPause.
  ''' </summary>
  Private m_FullScanStartTime As Date = #1/1/1900#
  Private m_FullScanDuration As TimeSpan
  Private m_FullScanPaused As Boolean

  ''' <summary>
  ''' Adds the time since the segment start to the duration, restarts the segment at now and marks
  ''' the scan paused. The timing is dropped instead when the segment reached 12 hours or the total
  ''' reached 24. For example, starting at 10:00 and pausing at 10:30 gives 30 minutes; resuming at
  ''' 11:00 and pausing at 11:15 gives 45 minutes, and the paused half hour is not counted.
  ''' </summary>
  Public Sub ScanPause()
    If m_FullScanStartTime <> #1/1/1900# AndAlso m_FullScanPaused = False Then
      Try
        If (Date.UtcNow - m_FullScanStartTime).TotalHours < 12 AndAlso m_FullScanDuration.TotalHours < 24 Then
          m_FullScanDuration += Date.UtcNow - m_FullScanStartTime
          m_FullScanStartTime = Date.UtcNow
          m_FullScanPaused = True
        Else
          FullScanStartTime = #1/1/1900#
        End If
      Catch ex As Exception
        ' If the date arithmetic or logging throws, the timing run is discarded rather than left
        ' half-updated.
        SPIMsgManager.SPI_AssertErrAttach(ex, "FullScanStartTime.ToLocalTime=" & FullScanStartTime.ToLocalTime)
        FullScanStartTime = #1/1/1900#
      End Try
    End If
  End Sub

  ''' <summary>
  ''' Starts a new segment at the current UTC time and clears the paused flag. The accumulated
  ''' duration is left as it is, and nothing happens when no scan is being timed.
  ''' </summary>
  Public Sub ScanResume()
    If m_FullScanStartTime <> #1/1/1900# Then
      m_FullScanStartTime = Date.UtcNow
      m_FullScanPaused = False
    End If
  End Sub

  ''' <summary>
  ''' Writes are ignored when no scan is being timed. While the scan is paused, only a reset to 0 is
  ''' accepted, so counts reported during a pause do not change the saved total.
  ''' </summary>
  Public Property FullScanNumFiles() As Integer
    Get
      Return m_FullScanNumFiles
    End Get
    Set(ByVal value As Integer)
      If m_FullScanStartTime <> #1/1/1900# Then
        If m_FullScanPaused = False OrElse value = 0 Then
          m_FullScanNumFiles = value
        End If
      End If
    End Set
  End Property
  Private m_FullScanNumFiles As Integer

  Public ReadOnly Property OneHourIsEqual() As Boolean
    Get
      Return m_OneHourIsEqual
    End Get
  End Property

  Friend ReadOnly Property LastStarted() As Date
    Get
      Return m_LastStarted
    End Get
  End Property

  ''' <summary>
  ''' One-way switch: setting True only logs a message and is ignored. Once any check in
  ''' SetChangeJournalUse or InitializeRelation turns journal use off, it stays off for this
  ''' instance.
  ''' </summary>
  Public Property UseChangeJournal() As Boolean
    Get
      Return m_UseChangeJournal
    End Get
    Set(ByVal value As Boolean)
      If value Then
        SPIMsgManager.cSPI.cSPILog.InsertMsg(String.Format("Attempt to set UseChangeJournal=True for Relation '{0}' ignored. ", m_RelationName))
      Else
        m_UseChangeJournal = value
      End If
    End Set
  End Property

  Public ReadOnly Property RelPriorityIdx() As Integer
    Get
      Return m_RelPriorityIdx
    End Get
  End Property

  Public ReadOnly Property LastFullScanDuration() As Double
    Get
      Return m_LastFullScanDuration
    End Get
  End Property

  Public ReadOnly Property LastFullScanFiles() As Integer
    Get
      Return m_LastFullScanFiles
    End Get
  End Property

  Public ReadOnly Property Roots() As SPIRootPathSet
    Get
      Roots = m_Roots
    End Get
  End Property

  Public ReadOnly Property Id() As Integer
    Get
      Id = m_RelationId
    End Get
  End Property

  ''' <summary>
  ''' This is the index into the Relation Collection = RelationSet.ContainerList object
  ''' </summary>
  Public ReadOnly Property RelIndex() As Integer
    Get
      RelIndex = m_RelIndex
    End Get
  End Property
  Public ReadOnly Property Name() As String
    Get
      Name = m_RelationName
    End Get
  End Property

  Public ReadOnly Property RetryFileCount() As Integer
    Get
      RetryFileCount = m_RetryFileCount
    End Get
  End Property

  Public ReadOnly Property RetryFileWait() As Double
    Get
      RetryFileWait = m_RetryFileWait
    End Get
  End Property

  Public ReadOnly Property MaxDelWarning() As Integer
    Get
      MaxDelWarning = m_MaxDelWarning
    End Get
  End Property

  Public ReadOnly Property MaxDelCancel() As Integer
    Get
      MaxDelCancel = m_MaxDelCancel
    End Get
  End Property

  Public ReadOnly Property Flags() As RelationFlags
    Get
      Flags = m_RelationFlags
    End Get
  End Property

  ''' <summary>
  ''' Passes through to the root path set, so it needs InitializeRelation to have built m_Roots and
  ''' Destructor not yet to have cleared it.
  ''' </summary>
  Public ReadOnly Property NumValidPaths() As Integer
    Get
      NumValidPaths = m_Roots.NumValidPaths
    End Get
  End Property

  Public ReadOnly Property SavesHistory() As Boolean
    Get
      SavesHistory = m_SavesHistory
    End Get
  End Property
  Public ReadOnly Property HasMultiWayRule() As Boolean
    Get
      HasMultiWayRule = m_HasMultiWayRule
    End Get
  End Property
  Public ReadOnly Property HasRestoreRule() As Boolean
    Get
      HasRestoreRule = m_HasRestoreRule
    End Get
  End Property

  ''' <summary>
  ''' Reads the current node, so it needs one of the subfolder methods to have set m_CurrentNode
  ''' first.
  ''' </summary>
  Public ReadOnly Property SubDir() As String
    Get
      SubDir = m_CurrentNode.FullSubFolder
    End Get
  End Property

  Public ReadOnly Property Initialized() As Boolean
    Get
      Initialized = m_Initialized
    End Get
  End Property

#End Region
#Region " Public Variables "

  ''' <summary>
  ''' Opened by RelationMakeBusy during initialization. Destructor does its database teardown only
  ''' while this is not Nothing, then closes it and releases the lock file.
  ''' </summary>
  Public LockStream As IO.FileStream
  Public Rules As SPIRuleSet
  Public FirstUse As Boolean

  ''' <summary>
  ''' After initialization CompressLevel is either 0 or 6, and it is forced to 0 when any root is an
  ''' FTP path.
  ''' </summary>
  Public LicServerFlags As Integer
  Public CompressLevel As Integer
  Public EncryptData As Boolean
  Public FTPPathPresent As Boolean

  ''' ************************************************************************************************
  ''' Save value of the SecurDate (ScanSecurDate) that was retrieved at start of the current scan.
  ''' This will be used at the end of the scan to determine if the SecurDate has been changed
  ''' by other processes, and therefore cannot be updated.
  ''' NOTE: This value is expressed in OS Ticks. One tick is 1/10,000,000 of a second.
  ''' Internally the SecurDate is stored in the Database component as UTC DateTime Kind.
  ''' ************************************************************************************************
  Public ScanSecurDate As Long

  Public HasArchiveRoots As Boolean
  Public OldHistPurged As Boolean                         'Used to force the ScanSecurDate to be roll forward
  Public AllHistoryLoaded As Boolean                      'Default=False. When scanning a folder, history already loaded is used. When true, this is not checked
  Public AllHistoryTry As Boolean = True                  'Default=True. Retry to load all history unless this is set false.
  Public MigrateRuleIdx As Integer                        'Index to the Migrate Rule. After scanning source paths for a relation, this rule requires that the 
  'history nodes for this relation are loaded. If there is no Migrate, this will be 0. This is important
  'because the entire relation history is loaded when the first Nodes scan is invoked
  Public UserScanRequested As Boolean                     'Set True if user requests the relation to be scanned with the ScanNow button

#End Region
#Region " Here are the relation statistics variables "
  ''' <summary>
  ''' Byte and count totals for the relation. They are zeroed at initialization and by
  ''' LogBetweenIntervals, and handed to RelSet.WriteStatistics.
  ''' </summary>
  Public NumFilesDeleted As Integer                       ' Local number of deleted files
  Public BytesDeleted As Long                             ' Local Total bytes deleted files
  Public SourceBytes As Long                              ' File Copy byte count
  Public SourceBytesForDelta As Long                      ' *Source* bytes count for Data Deltas
  Public LocalDeltaBytes As Long                          ' *Destination* bytes read to generate Deltas
  Public DeltaModeBytes As Long                           ' *Destination* bytes replaced by Deltas
  Public BytesTransmitted As Long                         ' Actual physical Bytes
  Public NumFullScans As Integer                          ' Number of times a full volume folders scan was done
  Public NumSubfolderScans As Integer                     ' Number of times a full subfolder scan was done
  Public NumFolderScans As Integer

  Public NumQueuedForRetry As Integer

  Public NumDateFilterRetries As Integer                  ' Number of files that didn't way a full time period
  Public DateFilterWarningIssued As Boolean                      ' Issue the date filter warning only once
#End Region
#Region " InitializeRelation "

  ''' <summary>
  ''' Make sure that we have the required objects for this relation
  ''' </summary>
  Friend Function InitializeRelation(ByVal parent As SPIRelationSet, ByVal RelationId As Integer, ByVal Index As Integer, ByVal AdjustTime As Boolean) As Boolean
    ' Returns True only when roots exist and, outside image-only mode, at least one rule was
    ' loaded. Every path that returns False or throws ends in Destructor through the Finally
    ' block, so a relation that failed to start gives up its busy lock.
    Dim IdxRoot As Integer
    Dim LocalBusy As SPISyncBusy
    Dim iRoutineIndex As Integer

    Try
      ' Index, id, module name and byte counters are set before the m_Initialized check, so they
      ' are refreshed even on a repeat call that does no further work.
      m_RelIndex = Index
      m_RelationId = RelationId

      ModuleName = "SPIRelationItem[" & CStr(Index) & "]"
      iRoutineIndex = SPIMsgManager.cSPI.SPI_RoutinePush(ModuleName & ".InitializeRelation")
      m_OneHourIsEqual = AdjustTime

      NumFilesDeleted = 0
      BytesDeleted = 0&
      SourceBytes = 0&
      SourceBytesForDelta = 0&
      LocalDeltaBytes = 0&
      DeltaModeBytes = 0&
      BytesTransmitted = 0&

      ' Registers this instance as the module-level current relation before any other setup step
      ' runs.
      MSPIFileSync.Rel = Me

      ' On a repeat call the function returns False (Return Nothing in a Boolean function) and
      ' skips setup. m_Initialized stays True, so the Finally block does not destroy the relation.
      If m_Initialized Then Return Nothing

      ' Without the RelationRoots table nothing can be loaded, so the function returns False. With
      ' no LockStream yet, the Destructor call in Finally does little beyond stopping monitoring.
      If cSyncDBAccess.Tables Is Nothing OrElse cSyncDBAccess.Tables.RelationRoots Is Nothing Then
        SPIMsgManager.cSPI.cSPILog.InsertMsg("RelationRoots table does not exist")
        Return Nothing
      End If

      Dim RelationRootsRow As DBTables.RelationRootsRow = cSyncDBAccess.Tables.RelationRoots.FindByRelationId(m_RelationId)
      ' A missing row is raised as an error, which Catch attaches and rethrows to the caller.
      If RelationRootsRow Is Nothing Then Throw New ApplicationException(SPI_Msg(558))
      With RelationRootsRow
        m_RelationName = .RelationName
        SPIMsgManager.cSPI.cSPILog.InsertMsg(String.Format("Initializing Relation: {0}, Id={1}", m_RelationName, m_RelationId))

        Progress.StartStep(m_RelationName, m_RelationId, SyncObjType <> SyncObjectTypes.PreviewOnly)
        m_RetryFileCount = .RetryFileCount
        m_RetryFileWait = .RetryFileWait
        m_MaxDelWarning = .MaxDeletesWarning
        m_MaxDelCancel = .MaxDeletesCancel
        m_RelPriorityIdx = parent.PriorityDefs.IdToIndex(.PriorityId)
        CompressLevel = .Compression
        ' Any nonzero Compression value becomes level 6 because VB treats a nonzero Integer as
        ' True. For example, 1 or 9 both give 6, and 0 stays 0.
        If CompressLevel Then CompressLevel = 6
        EncryptData = .Encryption > 0
        m_LastFullScanDuration = .LastFullScanDuration
        m_LastFullScanFiles = .LastFullScanFiles
        m_LastStarted = .LastExecuted

        ' The stored date is marked UTC before conversion, so ToFileTimeUtc applies no local
        ' offset. The result is a tick count comparable with the database value at scan end.
        ScanSecurDate = DateTime.SpecifyKind(.ScanSecurDate, DateTimeKind.Utc).ToFileTimeUtc

        m_RelationFlags = CType(.Flags, RelationFlags)
        ' In preview object mode the journal flag is forced on. SetChangeJournalUse also skips its
        ' flag check in that mode, so preview runs can reach the per-root journal tests.
        If SyncObjType = SyncObjectTypes.PreviewOnly Then m_RelationFlags = m_RelationFlags Or RelationFlags.UseChangeJournal

        FirstUse = (m_RelationFlags And RelationFlags.FirstUseDetected) > 0
      End With

      ' A relation without its own priority takes the schedule's index, and the result is then
      ' published to the shared PriorityIdx.
      If m_RelPriorityIdx = 0 Then m_RelPriorityIdx = SchedPriorityIdx

      PriorityIdx = m_RelPriorityIdx

      If MSPIFileSync.optForceFullScan Then UserScanRequested = True

      ' Busy marking is skipped in image-only mode and for a standalone relation run. When
      ' RelationMakeBusy fails, for example because another process holds the relation, the raised
      ' error aborts initialization through Catch.
      If SyncRunMode <> SyncRunModes.ImageOnly AndAlso StandAloneRelId = 0 Then
        LocalBusy = New SPISyncBusy(cSyncCommon)
        If Not LocalBusy.RelationMakeBusy(RelationRootsRow, cSyncCommon.ScheduleId, cSyncCommon.ExecId, LockStream) Then
          Err.Raise(-2147210503, Nothing, SPI_Msg(560, Name))
        End If

        ' The updated row is sent out once the busy marking has succeeded.
        SendRecRelationChanged(RelationRootsRow)

      End If

      'This Creates the Root paths object
      m_Roots = New SPIRootPathSet
      m_Roots.BuildPathList(Me)
      ' With no usable root the job is canceled in preview mode and aborted otherwise. The pending
      ' error is cleared so the logged stop event stands alone, and the function returns False.
      If m_Roots.NumValidPaths = 0 Then
        If SyncObjType = SyncObjectTypes.PreviewOnly Then
          SyncWatch.CancelJob(SyncStsTypes.Canceled)
        Else
          SyncWatch.CancelJob(SyncStsTypes.Aborted)
        End If
        SPIMsgManager.cSPI.SPI_ErrClear()
        cSyncCommon.LogEvent(EventSeverity.StopError, EventCategory.SetupError, SPI_Msg(561, Name))
        Return Nothing
      End If
      m_Roots.ConnectRoots()
      ' FTP roots turn compression off and flag the whole job as containing FTP.
      If FTPPathPresent Then
        CompressLevel = 0
        RelSet.FTPPathInJob = True
      End If

      ' Only runs without FTP. The loop exits early at the first non-NTFS root, so IdxRoot passes
      ' Count only when all roots are NTFS. For example, with C: and D: both NTFS the loop ends at
      ' 3 > 2 and one-hour equality is turned off; if D: were FAT, IdxRoot stays 2 and AdjustTime
      ' stands. Roots that are Nothing are passed over as if they were NTFS.
      If FTPPathPresent = False Then
        'Only do this on a Full volume scan if ALL the roots are NTFS
        For IdxRoot = 1 To m_Roots.Count
          If m_Roots.Item(IdxRoot) IsNot Nothing AndAlso m_Roots.Item(IdxRoot).Volume.FileSystemType <> "NTFS" Then Exit For
        Next
        If IdxRoot > m_Roots.Count Then m_OneHourIsEqual = False
      End If

      ' History is saved only when there is a multi-way rule and the UseHistory flag is set.
      ' SetChangeJournalUse must run after Rules exists because it reads Rules.MustScanRelation
      ' and may overwrite m_SavesHistory.
      If SyncRunMode <> SyncRunModes.ImageOnly Then
        'This creates and initializes the Rules object - Loads the Iterations and Rule Set
        Rules = New SPIRuleSet
        Rules.Initialize(Me)
        m_SavesHistory = Rules.HasMultiWayRule AndAlso (m_RelationFlags And RelationFlags.UseHistory) <> 0
        m_HasMultiWayRule = Rules.HasMultiWayRule
        m_HasRestoreRule = Rules.HasRestoreRule

        SetChangeJournalUse()

        If SyncObjType = SyncObjectTypes.PreviewOnly Then
          ' In preview object mode a rule map from CopyIfNewer to Conduit is added after the rule
          ' set loads.
          Rules.AddRuleMap(RuleMethods.CopyIfNewer, RuleMethods.Conduit)
        End If
      Else
        ' Image-only runs drop the journal flag and journal use without loading any rules, so
        ' Rules stays Nothing for them.
        m_RelationFlags = m_RelationFlags And Not RelationFlags.UseChangeJournal
        UseChangeJournal = False
      End If

      If SPIMsgManager.cSPI.cSPILog.LogIsActive Then
        SPIMsgManager.cSPI.cSPILog.InsertMsg( _
            String.Format("Relation Id={0}, Name={1}, CompressLevel={2}, EncryptData={3}", Id, Name, CompressLevel, EncryptData) & vbCrLf & _
            String.Format("Flags={0}", Flags.ToString) & vbCrLf & _
            String.Format("FTPPathPresent={0}, HasArchiveRoots={1}, HasMultiWayRule={2}, HasRestoreRule={3}, MaxDelCancel={4}, MaxDelWarning={5}", FTPPathPresent, HasArchiveRoots, HasMultiWayRule, HasRestoreRule, MaxDelCancel, MaxDelWarning))
      End If

      ' This check runs after the rules load because NotEnoughPaths returns False while Rules is
      ' Nothing. In preview object mode it also returns False unless forced, so this gate only
      ' stops non-preview relations.
      If NotEnoughPaths() Then
        If SyncObjType = SyncObjectTypes.PreviewOnly Then
          SyncWatch.CancelJob(SyncStsTypes.Canceled)
        Else
          SyncWatch.CancelJob(SyncStsTypes.Aborted)
        End If
        SPIMsgManager.cSPI.SPI_ErrClear()
        cSyncCommon.LogEvent(EventSeverity.StopError, EventCategory.SetupError, SPI_Msg(561, Name))
        Return Nothing
      End If

      ' History repair runs before obsolete nodes are deleted, so duplicates and orphans are gone
      ' when DeleteObsoleteNodes works on the node table.
      CleanupBadHistory(RelationRootsRow)

      'Note: If we get a failure in this method, the Relation object does remain. 
      'AllRelationsInitialized method will invoke and remove all partial relations
      DeleteObsoleteNodes(m_RelationId)

      Progress.StartInitTask(SPI_Msg(658))
      If ArchiveRuleSet IsNot Nothing Then ArchiveRuleSet.UpdateDatabase()

      ' For example, three roots with two rules gives True. Three roots in image-only mode with no
      ' rules also gives True, while zero roots always gives False.
      InitializeRelation = (m_Roots.Count > 0 AndAlso (SyncRunMode = SyncRunModes.ImageOnly OrElse Rules.Count > 0))
      m_Initialized = InitializeRelation
    Catch ex As Exception
      ' On error the job is canceled in preview mode and the exception is rethrown. Finally still
      ' runs Destructor because m_Initialized is False.
      SPIMsgManager.SPI_AssertErrAttach(ex)

      If SyncObjType = SyncObjectTypes.PreviewOnly Then SyncWatch.CancelJob(SyncStsTypes.Canceled)
      Throw
    Finally
      ' The busy helper is dropped here; the lock itself stays in LockStream until Destructor
      ' closes it.
      LocalBusy = Nothing
      If m_Initialized = False Then Destructor()
      SPIMsgManager.cSPI.SPI_RoutinePop(iRoutineIndex)
    End Try
  End Function

  ''' <summary>
  ''' Repairs the Nodes, FileHistory and FileActions rows of this relation, then clears the
  ''' NeedNodeFix2R control flag. The flag is only cleared when every statement succeeds, so a
  ''' failed repair is attempted again on a later run.
  ''' </summary>
  Private Sub CleanupBadHistory(ByVal RelationRootsRow As DBTables.RelationRootsRow)
    Dim RowsCount As Integer
    Dim ControlVal As Boolean
    Dim iRoutineIndex As Integer
    Try
      iRoutineIndex = SPIMsgManager.cSPI.SPI_RoutinePush(ModuleName & ".CleanupBadHistory")
      ' Source-only runs always repair. Other modes only repair when the persisted control value
      ' for this relation is set, and it defaults to False.
      If SyncRunMode = SyncRunModes.SourceOnly Then
        ControlVal = True
      Else
        ControlVal = cSyncCommon.SyncControlValueGet("NeedNodeFix2R" & RelationRootsRow.RelationId, False)
      End If

      If Not ControlVal Then Exit Sub

      ' A relation that keeps no history and completed within the last 24 hours is skipped, for
      ' example one that finished 6 hours ago. The flag stays set, so the repair happens on a
      ' later run.
      If SyncRunMode <> SyncRunModes.SourceOnly Then
        If Not m_SavesHistory Then
          If RelationRootsRow.LastCompleted >= Date.UtcNow.AddDays(-1) Then Exit Sub
        End If
      End If

      Progress.StartInitTask(SPI_Msg(4353))

      ' The SQL Server 2005 branch deletes in batches of at most 5000 rows and repeats each
      ' statement until it removes nothing. Every statement has a 1200-second timeout.
      If cAdoNet.IsSqlServer Then
        If cAdoNet.IsSqlServer2005 Then
          'Repair any duplicate folder nodes
          While True
            ' Among nodes sharing relation, parent and name, only the lowest NodeId survives. For
            ' example, nodes 10, 14 and 22 all named Docs under parent 3 leave node 10 and delete
            ' 14 and 22.
            RowsCount = cAdoNet.ExecuteCmd("Delete top (5000) N from Nodes as N " & _
                           "inner join Nodes as N2 on N2.ParentNodeId = N.ParentNodeId and N2.RelationId = N.RelationId and N2.NodeName = N.NodeName " & _
                           "WHERE N.RelationId = " & m_RelationId & " and N2.NodeId <> N.NodeId and " & _
                           "N.NodeId not in (Select LowNodeId = Min(N.NodeId) from Nodes as N " & _
                           "inner join Nodes as N2 on N2.ParentNodeId = N.ParentNodeId and N2.RelationId = N.RelationId and N2.NodeName = N.NodeName " & _
                           "WHERE N.RelationId = " & m_RelationId & " and N2.NodeId <> N.NodeId group by N.RelationId, N.ParentNodeId, N.NodeName) ", _
                           CommandType.Text, 1200, Nothing, Nothing, Nothing, False)
            If RowsCount > 0 Then cSyncCommon.LogEvent(EventSeverity.Information, EventCategory.TaskStarted, String.Format(SPI_Msg(4354), RowsCount, Name), "", True)
            If RowsCount <= 0 Then Exit While
          End While

          'Remove apparent orphan nodes
          While True
            ' A node whose parent id is missing in this relation is removed, and top-level nodes
            ' with ParentNodeId 0 are exempt. The loop also repeats because deleting an orphan
            ' orphans its own children, so a chain three folders deep needs three passes.
            RowsCount = cAdoNet.ExecuteCmd("Delete top (5000) N from Nodes as N " & _
                           "Left Join Nodes as NP on NP.NodeId = N.ParentNodeId and N.RelationId = NP.RelationId " & _
                           "WHERE N.RelationId = " & m_RelationId & " and NP.NodeId is null and N.ParentNodeId <> 0", _
                           CommandType.Text, 1200, Nothing, Nothing, Nothing, False)
            If RowsCount > 0 Then cSyncCommon.LogEvent(EventSeverity.Information, EventCategory.TaskStarted, String.Format(SPI_Msg(4355), RowsCount, Name), "", True)
            If RowsCount <= 0 Then Exit While
          End While

          'Remove apparent orphan FileHistory
          While True
            ' History and actions are cleaned after the nodes, so rows that belonged to nodes
            ' removed just above are caught as orphans too.
            RowsCount = cAdoNet.ExecuteCmd("Delete top (5000) FileHistory from FileHistory as H " & _
                           "Left Join Nodes as N on N.NodeId = H.NodeId and N.RelationId = H.RelationId " & _
                           "WHERE H.RelationId = " & m_RelationId & " and N.NodeId is null", _
                           CommandType.Text, 1200, Nothing, Nothing, Nothing, False)
            If RowsCount > 0 Then cSyncCommon.LogEvent(EventSeverity.Information, EventCategory.TaskStarted, String.Format(SPI_Msg(4356), RowsCount, Name), "", True)
            If RowsCount <= 0 Then Exit While
          End While

          'Remove apparent orphan FileActions
          While True
            RowsCount = cAdoNet.ExecuteCmd("Delete top (5000) FileActions from FileActions as F " & _
                           "Left Join Nodes as N on N.NodeId = F.NodeId and N.RelationId = F.RelationId " & _
                           "WHERE F.RelationId = " & m_RelationId & " and N.NodeId is null", _
                           CommandType.Text, 1200, Nothing, Nothing, Nothing, False)
            If RowsCount > 0 Then cSyncCommon.LogEvent(EventSeverity.Information, EventCategory.TaskStarted, String.Format(SPI_Msg(4357), RowsCount, Name), "", True)
            If RowsCount <= 0 Then Exit While
          End While

        Else
          'SQL Server 2000
          'Repair any duplicate folder nodes
          RowsCount = cAdoNet.ExecuteCmd("Delete N from Nodes as N " & _
                         "inner join Nodes as N2 on N2.ParentNodeId = N.ParentNodeId and N2.RelationId = N.RelationId and N2.NodeName = N.NodeName " & _
                         "WHERE N.RelationId = " & m_RelationId & " and N2.NodeId <> N.NodeId and " & _
                         "N.NodeId not in (Select LowNodeId = Min(N.NodeId) from Nodes as N " & _
                         "inner join Nodes as N2 on N2.ParentNodeId = N.ParentNodeId and N2.RelationId = N.RelationId and N2.NodeName = N.NodeName " & _
                         "WHERE N.RelationId = " & m_RelationId & " and N2.NodeId <> N.NodeId group by N.RelationId, N.ParentNodeId, N.NodeName) ", _
                         CommandType.Text, 1200, Nothing, Nothing, Nothing, False)
          If RowsCount > 0 Then cSyncCommon.LogEvent(EventSeverity.Information, EventCategory.TaskStarted, String.Format(SPI_Msg(4354), RowsCount, Name), "", True)

          'Remove apparent orphan nodes
          While True
            ' On the older server branch, duplicates, history and actions are each removed by one
            ' unbatched statement. Only the orphan-node delete loops, since each pass can expose
            ' new orphans.
            RowsCount = cAdoNet.ExecuteCmd("Delete N from Nodes as N " & _
                           "Left Join Nodes as NP on NP.NodeId = N.ParentNodeId and N.RelationId = NP.RelationId " & _
                           "WHERE N.RelationId = " & m_RelationId & " and NP.NodeId is null and N.ParentNodeId <> 0", _
                           CommandType.Text, 1200, Nothing, Nothing, Nothing, False)
            If RowsCount > 0 Then cSyncCommon.LogEvent(EventSeverity.Information, EventCategory.TaskStarted, String.Format(SPI_Msg(4355), RowsCount, Name), "", True)
            If RowsCount <= 0 Then Exit While
          End While

          'Remove apparent orphan FileHistory
          RowsCount = cAdoNet.ExecuteCmd("Delete FileHistory from FileHistory as H " & _
                         "Left Join Nodes as N on N.NodeId = H.NodeId and N.RelationId = H.RelationId " & _
                         "WHERE H.RelationId = " & m_RelationId & " and N.NodeId is null", _
                         CommandType.Text, 1200, Nothing, Nothing, Nothing, False)
          If RowsCount > 0 Then cSyncCommon.LogEvent(EventSeverity.Information, EventCategory.TaskStarted, String.Format(SPI_Msg(4356), RowsCount, Name), "", True)

          'Remove apparent orphan FileActions
          RowsCount = cAdoNet.ExecuteCmd("Delete FileActions from FileActions as F " & _
                         "Left Join Nodes as N on N.NodeId = F.NodeId and N.RelationId = F.RelationId " & _
                         "WHERE F.RelationId = " & m_RelationId & " and N.NodeId is null", _
                         CommandType.Text, 1200, Nothing, Nothing, Nothing, False)
          If RowsCount > 0 Then cSyncCommon.LogEvent(EventSeverity.Information, EventCategory.TaskStarted, String.Format(SPI_Msg(4357), RowsCount, Name), "", True)
        End If
      Else
        'Access DB
        'Repair any duplicate folder nodes
        RowsCount = cAdoNet.ExecuteCmd("Delete N.* from Nodes as N " & _
                       "inner join Nodes as N2 on N2.ParentNodeId = N.ParentNodeId and N2.RelationId = N.RelationId and N2.NodeName = N.NodeName " & _
                       "WHERE N.RelationId = " & m_RelationId & " and N2.NodeId <> N.NodeId and " & _
                       "N.NodeId not in (Select Min(N.NodeId) from Nodes as N " & _
                       "inner join Nodes as N2 on N2.ParentNodeId = N.ParentNodeId and N2.RelationId = N.RelationId and N2.NodeName = N.NodeName " & _
                       "WHERE N.RelationId = " & m_RelationId & " and N2.NodeId <> N.NodeId group by N.RelationId, N.ParentNodeId, N.NodeName) ", _
                       CommandType.Text, 1200, Nothing, Nothing, Nothing, False)
        If RowsCount > 0 Then cSyncCommon.LogEvent(EventSeverity.Information, EventCategory.TaskStarted, String.Format(SPI_Msg(4354), RowsCount, Name), "", True)

        'Remove apparent orphan nodes
        While True
          RowsCount = cAdoNet.ExecuteCmd("Delete N.* from Nodes as N " & _
                         "Left Join Nodes as NP on NP.NodeId = N.ParentNodeId and N.RelationId = NP.RelationId " & _
                         "WHERE N.RelationId = " & m_RelationId & " and NP.NodeId is null and N.ParentNodeId <> 0", _
                         CommandType.Text, 1200, Nothing, Nothing, Nothing, False)
          If RowsCount > 0 Then cSyncCommon.LogEvent(EventSeverity.Information, EventCategory.TaskStarted, String.Format(SPI_Msg(4355), RowsCount, Name), "", True)
          If RowsCount <= 0 Then Exit While
        End While

        'Remove apparent orphan FileHistory
        RowsCount = cAdoNet.ExecuteCmd("Delete FileHistory.* from FileHistory " & _
                       "Left Join Nodes as N on N.NodeId = FileHistory.NodeId and N.RelationId = FileHistory.RelationId " & _
                       "WHERE FileHistory.RelationId = " & m_RelationId & " and N.NodeId is null", _
                       CommandType.Text, 1200, Nothing, Nothing, Nothing, False)
        If RowsCount > 0 Then cSyncCommon.LogEvent(EventSeverity.Information, EventCategory.TaskStarted, String.Format(SPI_Msg(4356), RowsCount, Name), "", True)

        'Remove apparent orphan FileActions
        RowsCount = cAdoNet.ExecuteCmd("Delete FileActions.* from FileActions " & _
                       "Left Join Nodes as N on N.NodeId = FileActions.NodeId and N.RelationId = FileActions.RelationId " & _
                       "WHERE FileActions.RelationId = " & m_RelationId & " and N.NodeId is null", _
                       CommandType.Text, 1200, Nothing, Nothing, Nothing, False)
        If RowsCount > 0 Then cSyncCommon.LogEvent(EventSeverity.Information, EventCategory.TaskStarted, String.Format(SPI_Msg(4357), RowsCount, Name), "", True)
      End If

      'We have completed the cleanup
      cSyncCommon.SyncControlValueSetObj("NeedNodeFix2R" & m_RelationId, False, Nothing)

    Catch ex As Exception
      ' The exception is rethrown to InitializeRelation, and the control flag remains set because
      ' the clearing call was not reached.
      SPIMsgManager.SPI_AssertErrAttach(ex)
      Throw
    Finally
      SPIMsgManager.cSPI.SPI_RoutinePop(iRoutineIndex)
    End Try
  End Sub

#End Region

#Region " Destructor "
  ''' <summary>
  ''' Passes False, which takes the Destructor branch of the overload, then suppresses finalization.
  ''' </summary>
  Public Overloads Sub Dispose() Implements IDisposable.Dispose
    Dispose(False)
    GC.SuppressFinalize(Me)
  End Sub

  Protected Overridable Overloads Sub Dispose(ByVal FromFinalize As Boolean)
    Try
      ' When the call comes from finalization, only a log line is written and no database or lock
      ' work is done.
      If FromFinalize Then
        SPIMsgManager.cSPI.cSPILog.InsertMsg(ModuleName & ".Finalize called")
      Else
        Dim iRoutineIndex As Integer = SPIMsgManager.cSPI.SPI_RoutinePush(ModuleName & ".Dispose")
        Destructor()
        SPIMsgManager.cSPI.SPI_RoutinePop(iRoutineIndex)
      End If
    Catch ex As Exception
      SPIMsgManager.SPI_AssertErrAttach(ex)
      SPIMsgManager.cSPI.SPI_DebugNotify("", MsgBoxStyle.Critical, False)
    End Try
  End Sub

  ''' <summary>
  ''' Reserves node ids 200 at a time through a persisted control counter. For example, if
  ''' GetNewControlNum returns 401, this call returns 401 and sets the high mark to 600. The next
  ''' calls return 402 up to 600, and the call after that reserves a new block. Destructor stores
  ''' m_NodeIdLast back into the counter.
  ''' </summary>
  Friend Function GetNewNodeId() As Integer
    If m_NodeIdLast >= m_NodeIdHigh Then
      m_NodeIdLast = GetNewControlNum("NodeId" & m_RelationId, 200)
      m_NodeIdHigh = m_NodeIdLast + 200 - 1
    Else
      m_NodeIdLast += 1
    End If
    GetNewNodeId = m_NodeIdLast
  End Function

  ''' <summary>
  ''' Works like GetNewNodeId with blocks of 1000. Before the first block is reserved, it raises the
  ''' persisted FileId counter when the FileActions or FileHistory tables already hold a higher id.
  ''' </summary>
  Friend Function GetNewFileId() As Integer
    Dim ValueMax As Object
    Dim cFileId As Integer

    ' m_FileIdLast is zero only before this instance has handed out any file id, so the table scan
    ' happens at most once per block sequence.
    If m_FileIdLast = 0 Then
      cFileId = cAdoNet.ControlValueGet("FileId" & m_RelationId, m_FileIdLast)
      ValueMax = Nothing
      cAdoNet.ExecuteCmd("Select max(FileId) from FileActions Where RelationId=" & m_RelationId, CommandType.Text, 600, Nothing, Nothing, ValueMax, True)
      ' Example: the counter holds 5000 and FileActions holds FileId 5200, so the event is logged
      ' and the counter becomes 5200. FileHistory is then compared against 5200 rather than 5000.
      If ValueMax IsNot Nothing AndAlso ValueMax IsNot DBNull.Value AndAlso CInt(ValueMax) > cFileId Then
        cSyncCommon.LogEvent(EventSeverity.Information, EventCategory.TaskStarted, String.Format(SPI_Msg(4358), cFileId) & String.Format(SPI_Msg(4359), CInt(ValueMax)) & SPI_Msg(4360))
        cAdoNet.ControlValueSet("FileId" & m_RelationId, CInt(ValueMax), cFileId)
        cFileId = CInt(ValueMax)
      End If

      ValueMax = Nothing
      cAdoNet.ExecuteCmd("Select max(FileId) from FileHistory Where RelationId=" & m_RelationId, CommandType.Text, 600, Nothing, Nothing, ValueMax, True)
      If ValueMax IsNot Nothing AndAlso ValueMax IsNot DBNull.Value AndAlso CInt(ValueMax) > cFileId Then
        cSyncCommon.LogEvent(EventSeverity.Information, EventCategory.TaskStarted, String.Format(SPI_Msg(4358), cFileId) & String.Format(SPI_Msg(4359), CInt(ValueMax)) & SPI_Msg(4360))
        cAdoNet.ControlValueSet("FileId" & m_RelationId, CInt(ValueMax), cFileId)
      End If
    End If

    ' The first reservation follows the check above, so a raised counter is seen by
    ' GetNewControlNum.
    If m_FileIdLast >= m_FileIdHigh Then
      m_FileIdLast = GetNewControlNum("FileId" & m_RelationId, 1000)
      m_FileIdHigh = m_FileIdLast + 1000 - 1
    Else
      m_FileIdLast += 1
    End If
    Return m_FileIdLast
  End Function

  ''' <summary>
  ''' Tears the relation down. It always saves license changes and stops monitoring, but does the
  ''' database work only when LockStream exists, that is when InitializeRelation made the relation
  ''' busy. It ends with m_Initialized False, and with roots and rules disposed when the lock was
  ''' held.
  ''' </summary>
  Friend Sub Destructor()
    Dim ClearFirst As Boolean
    Dim iRoutineIndex As Integer
    Dim IdxRoot As Integer
    Dim ControlNum As Integer
    Dim ControlLimit As Integer

    Try
      iRoutineIndex = SPIMsgManager.cSPI.SPI_RoutinePush(ModuleName & ".Destructor")
      Dim RootPathItem As SPIRootPathItem

      cSyncLicense.SaveLicenseChanges(ControlNum, ControlLimit, False)

      SyncWatch.StopMonitoringRelation(RelIndex)

      If LockStream IsNot Nothing Then
        'Call this to initialize the cSyncDBAccess.daSQLSPI_Control, in case it fails due to timeout
        If cSyncDBAccess.daSQLSPI_Control Is Nothing AndAlso cSyncDBAccess.daSQLSPI_Control Is Nothing Then cSyncDBAccess.DataAdapterInit(cSyncDBAccess.Tables.SPI_Control, True)
        Dim CurrentRows As Integer
        ' SPI_Control is reloaded before the id counters are written so that the writes go into
        ' current rows.
        cSyncDBAccess.DataAdapterFill(cSyncDBAccess.Tables.SPI_Control, , CurrentRows)

        ' Writing the last id back lets the next run continue after it. Setting the high mark to 0
        ' makes any later call in this instance reserve a fresh block.
        If m_NodeIdLast > 0 Then
          cSyncCommon.SyncControlValueSetObj("NodeId" & m_RelationId, m_NodeIdLast, Nothing)
          m_NodeIdHigh = 0
        End If
        If m_FileIdLast > 0 Then
          cSyncCommon.SyncControlValueSetObj("FileId" & m_RelationId, m_FileIdLast, Nothing)
          m_FileIdHigh = 0
        End If

        ' Adds this relation's abort state and count of invalid roots to the job-wide totals.
        AnyRelationAborted = AnyRelationAborted Or RelSet.RelationAborted
        JobPathsInvalidated += (m_Roots.Count - NumValidPaths)

        ' After a failed initialization, remote-access connections are hung up only for roots that
        ' opened their own connection, not for ones that were already connected.
        If m_Initialized = False Then
          For IdxRoot = 1 To m_Roots.Count
            RootPathItem = m_Roots.Item(IdxRoot)

            If RootPathItem IsNot Nothing AndAlso _
              (SPIMsgManager.cSPI.SPI_ValidHandle(RootPathItem.hRAS, False) And _
              Not RootPathItem.RasAlreadyConnected) Then
              MSPIRas.SPI_RasHangUp(RootPathItem.hRAS)
              RootPathItem.hRAS = IntPtr.Zero
            End If
          Next
        Else
          If RelSet.NumRASConnections > 0 Then RelSet.RasConnectionsClose(m_RelIndex)

          ' The condition holds when the step completed no tasks, the job was not aborted,
          ' canceled or stopped by a program error, and this is not a preview object. In that case
          ' obsolete nodes are deleted (except in preview run mode) and OldHistPurged is set so
          ' the scan date still rolls forward. Outside source-only and preview modes, first-use
          ' flags are also marked for clearing.
          If Progress.Counts(ProgressTypes.estep, AgentMsg_CounterIndexes.amc_oTaskComplete) = 0 AndAlso _
              cSyncCommon.SyncStatus <> SyncStsTypes.Aborted AndAlso _
              cSyncCommon.SyncStatus <> SyncStsTypes.Canceled AndAlso _
              cSyncCommon.SyncStatus <> SyncStsTypes.ProgramError AndAlso _
              SyncObjType <> SyncObjectTypes.PreviewOnly Then
            If SyncRunMode <> SyncRunModes.PreviewOnly Then
              Progress.StartInitTask(SPI_Msg(3527))
              OldHistPurged = True  'This forces an update to the Secur Date to be rolled forward
              DeleteObsoleteNodes(Id)
            End If

            If SyncRunMode <> SyncRunModes.SourceOnly AndAlso SyncRunMode <> SyncRunModes.PreviewOnly Then
              If FirstUse Then ClearFirst = True
              For IdxRoot = 1 To m_Roots.Count
                If m_Roots.Item(IdxRoot).PathFirstUse Then ClearFirst = True
              Next
            End If

            Progress.StartInitTask(SPI_Msg(3528))
          End If
        End If

        Dim cRows As Integer
        cSyncDBAccess.DataAdapterFill(cSyncDBAccess.Tables.RelationRoots, , cRows)
        Dim RelationRootsRow As DBTables.RelationRootsRow = cSyncDBAccess.Tables.RelationRoots.FindByRelationId(Id)
        ' Busy markers are cleared whatever the outcome, so the relation is free for the next job.
        If RelationRootsRow IsNot Nothing Then
          With RelationRootsRow
            .BusyScheduleId = 0
            .BusyProcessId = 0

            ' The comparison depends on statuses ordered below Aborted meaning the run did not
            ' fail. In that case, or when history was purged, ScanSecurDate becomes LastExecuted
            ' and a positive schedule id is recorded.
            If cSyncCommon.SyncStatus < SyncStsTypes.Aborted OrElse OldHistPurged Then
              .ScanSecurDate = .LastExecuted
              If cSyncCommon.ScheduleId > 0 Then .LastScheduleId = cSyncCommon.ScheduleId
            End If
          End With
          cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.RelationRoots)
          SendRecRelationChanged(RelationRootsRow)
        End If

        ' First-use flags are cleared only under the same success condition that rolls the scan
        ' date forward.
        If cSyncCommon.SyncStatus < SyncStsTypes.Aborted OrElse OldHistPurged Then
          If ClearFirst Then ClearFirstUse()
        End If

        ' A failure to close the lock is attached as an error without stopping the rest of the
        ' teardown.
        Try
          LockStream.Close()
          LockStream.Dispose()
          LockStream = Nothing
          SPIMsgManager.cSPI.cSPILog.InsertMsg("Lock file released=" & cSyncCommon.LockPathBasePath(False) & "_R" & CStr(Id) & ".tmp")
        Catch ex As Exception
          SPIMsgManager.cSPI.SPI_ErrAttach(0, , True, False, -1, False, Nothing, Nothing, ex)
        End Try

        If SyncObjType <> SyncObjectTypes.PreviewOnly Then Progress.StepCompleted(False, True)
        LogRelationStats()

        ' After this, m_Roots is Nothing, so any path or subfolder method called later would fail
        ' until the relation is initialized again.
        m_Roots.Dispose()
        m_Roots = Nothing

        If Rules IsNot Nothing Then
          Rules.Dispose()
          Rules = Nothing
        End If
      End If
      ' m_Initialized is reset on every path, so another Dispose or failed initialization that
      ' reaches here will not redo the initialized-relation branch.
      GC.SuppressFinalize(Me)

      m_Initialized = False
    Catch ex As Exception
      AssertDebugNotify(ex, "", MsgBoxStyle.OkOnly)
    Finally
      SPIMsgManager.cSPI.SPI_RoutinePop(iRoutineIndex)
    End Try
  End Sub

#End Region
#Region " ClearFirstUse "
  ''' <summary>
  ''' Clears the first-use marks in memory and in the RelationRoots and RootPaths rows, and drops
  ''' any pending user scan request. Errors are reported and not rethrown.
  ''' </summary>
  Friend Sub ClearFirstUse()
    Dim IdxRoot As Integer
    Dim RelationRootsRow As DBTables.RelationRootsRow
    Dim RootPathsRow As DBTables.RootPathsRow
    Dim iRoutineIndex As Integer
    Try
      iRoutineIndex = SPIMsgManager.cSPI.SPI_RoutinePush(ModuleName & ".ClearFirstUse")
      Dim Flags As Integer

      FirstUse = False
      m_RelationFlags = m_RelationFlags And Not RelationFlags.FirstUseDetected

      UserScanRequested = False
      cSyncDBAccess.DataAdapterFill(cSyncDBAccess.Tables.RelationRoots)
      RelationRootsRow = cSyncDBAccess.Tables.RelationRoots.FindByRelationId(Id)
      If RelationRootsRow IsNot Nothing Then
        ' The row is only written when the bit was set, so DataAdapterUpdate has nothing to send
        ' when the flag is already clear.
        Flags = RelationRootsRow.Flags And Not RelationFlags.FirstUseDetected
        If Flags <> RelationRootsRow.Flags Then RelationRootsRow.Flags = Flags
      End If
      cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.RelationRoots)

      cSyncDBAccess.DataAdapterFill(cSyncDBAccess.Tables.RootPaths)
      For IdxRoot = 1 To m_Roots.Count
        ' Only valid roots lose their first-use mark. An invalid root keeps it, so its first use
        ' is handled when it is next reachable.
        If m_Roots.Item(IdxRoot).PathFirstUse AndAlso m_Roots.Item(IdxRoot).IsValid Then
          m_Roots.Item(IdxRoot).PathFirstUse = False

          RootPathsRow = cSyncDBAccess.Tables.RootPaths.FindByRelationIdRootNumber(Id, CShort(m_Roots.Item(IdxRoot).PathNum))
          If RootPathsRow IsNot Nothing Then
            Flags = RootPathsRow.Flags And Not RootPathItem.FirstUseDetected
            If Flags <> RootPathsRow.Flags Then RootPathsRow.Flags = Flags
          End If
        End If
      Next
      cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.RootPaths)
    Catch ex As Exception
      cSyncCommon.DebugNotify(ex)
    Finally
      SPIMsgManager.cSPI.SPI_RoutinePop(iRoutineIndex)
    End Try
  End Sub
#End Region
#Region " Use FullScanStartTime and FullScanDuration to determine if this scan can be saved "
  ''' <summary>
  ''' Returns True only when a timed full scan finished within 24 hours and no newer full-scan
  ''' request is waiting. Whether the stats are saved or not, the timing is reset afterwards, except
  ''' on the early exit for a newer request.
  ''' </summary>
  Friend Function SaveFullScanStats() As Boolean
    Dim iRoutineIndex As Integer
    Dim ValueMax As Object
    Dim CommandText As String
    Dim RelationRootsRow As DBTables.RelationRootsRow

    SaveFullScanStats = False

    If (m_FullScanStartTime = #1/1/1900#) Then Exit Function

    Try
      iRoutineIndex = SPIMsgManager.cSPI.SPI_RoutinePush(ModuleName & ".SaveFullScanStats")
      ValueMax = Nothing
      ' Counts this relation's queue entries whose joined subpath ends in an asterisk, which the
      ' code treats as full-scan requests.
      CommandText = _
          "Select count(*) from Queue Where RelationId=" & m_RelationId & _
          " AND Right((QItemSubPath + QItemSubPath2 + QItemSubPath3 + QItemSubPath4), 1) = '*'"
      cAdoNet.ExecuteCmd(CommandText, CommandType.Text, 600, Nothing, Nothing, ValueMax, True)

      ' Example: 3 such entries and 1 completed journal scan gives 2 > 1, so the function returns
      ' False. Exit Function here skips the reset below, so the timing run continues.
      If Not ValueMax Is Nothing AndAlso CInt(ValueMax) - (cQueueMgr.NumCompletedJrnlScans(RelIndex)) > 1 Then
        'We have a new full scan request. This scan was not a good one.
        Exit Function
      End If

      ' Pausing folds the last segment into the duration. The pause may itself discard the timing
      ' when its limits are exceeded, which the test below then catches.
      ScanPause()
      SPIMsgManager.cSPI.cSPILog.InsertMsg(String.Format("ScanDuration={0}, NumFilesScanned={1}", m_FullScanDuration.ToString, FullScanNumFiles))

      If m_FullScanStartTime <> #1/1/1900# AndAlso m_FullScanDuration.TotalHours < 24 Then
        'Save the scan statistics in the notes, so we don't do it again in the near future
        cSyncDBAccess.DataAdapterFill(cSyncDBAccess.Tables.RelationRoots)
        RelationRootsRow = cSyncDBAccess.Tables.RelationRoots.FindByRelationId(Id)
        With RelationRootsRow
          .LastFullScanDate = Date.UtcNow
          .LastFullScanDuration = m_FullScanDuration.TotalSeconds
          .LastFullScanFiles = FullScanNumFiles
          m_LastFullScanDuration = .LastFullScanDuration
          m_LastFullScanFiles = .LastFullScanFiles
        End With
        cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.RelationRoots)
        SaveFullScanStats = True
      End If

      ' Resetting the start time also clears the duration, the file count and the paused flag
      ' through the property setter.
      FullScanStartTime = #1/1/1900#
    Catch ex As Exception
      cSyncCommon.DebugNotify(ex)
      FullScanStartTime = #1/1/1900#
    Finally
      SPIMsgManager.cSPI.SPI_RoutinePop(iRoutineIndex)
    End Try
  End Function
#End Region
#Region " LogRelationStats "
  ''' <summary>
  ''' Writes the end-of-relation events and statistics. Detailed counts are logged only for normal
  ''' syncs when the progress step count is above 1, and errors are reported without being rethrown.
  ''' </summary>
  Private Sub LogRelationStats()
    Dim iRoutineIndex As Integer
    Dim DoneTime As Double
    Dim Msg As String

    Try
      iRoutineIndex = SPIMsgManager.cSPI.SPI_RoutinePush(ModuleName & ".LogRelationStats")
      If cSyncCommon.SyncStatus = SyncStsTypes.Aborted OrElse cSyncCommon.SyncStatus = SyncStsTypes.Canceled Then
        ' A cancellation is logged as a user cancel only when a canceller is recorded that is not
        ' the system.
        If Len(MSPIFileSync.CanceledBy) > 0 AndAlso SyncObjType <> SyncObjectTypes.PreviewOnly AndAlso MSPIFileSync.CanceledBy.ToLower <> "system" Then
          SPIMsgManager.cSPI.SPI_ErrClear()
          cSyncCommon.LogEvent(EventSeverity.Warning, EventCategory.UserCanceled, SPI_Msg(562, Name, MSPIFileSync.CanceledBy, MSPIFileSync.CanceledFrom))
        End If
      End If

      ' Statistics are not written in preview run mode, which only reports the actions that would
      ' be taken.
      If SyncRunMode <> SyncRunModes.PreviewOnly Then
        Call RelSet.WriteStatistics(ProgressTypes.estep, BytesDeleted, BytesTransmitted, SourceBytes, SourceBytesForDelta, LocalDeltaBytes, DeltaModeBytes, Me)
      End If
      If Progress.StepCount > 1 AndAlso SyncObjType = SyncObjectTypes.NormalSync Then
        cSyncCommon.LogEvent(EventSeverity.Conclusion, EventCategory.FilesProcessed, SPI_Msg(3529) & Me.m_RelationName)

        ' Preview runs log fixed English summaries of the needed folder and file actions. Normal
        ' runs use message templates filled with the same progress counters.
        If SyncRunMode = SyncRunModes.PreviewOnly Then
          Msg = "Trial Run Relation actions needed for folders: {0} Adds, {1} Alters, {2} Deletes. {3} Folders Scanned. "
          Msg = String.Format(Msg, _
                              Progress.DirCounts(ProgressTypes.estep, AgentMsg_CounterIndexes.amc_oDirAdded).ToString("#,##0"),
                              Progress.DirCounts(ProgressTypes.estep, AgentMsg_CounterIndexes.amc_oDirUpdated).ToString("#,##0"),
                              Progress.DirCounts(ProgressTypes.estep, AgentMsg_CounterIndexes.amc_oDirDeleted).ToString("#,##0"),
                              Progress.DirCounts(ProgressTypes.estep, AgentMsg_CounterIndexes.amc_oDirScanned).ToString("#,##0"))

          cSyncCommon.LogEvent(EventSeverity.Conclusion, EventCategory.PreviewResults, Msg, "", False)

          Msg = "Trial Run Relation actions needed for files: {0} to copy, {1} to delete, {2} Adds, {3} Replaces, {4} Alters, {5} Deletes, {6} Scanned. "
          Msg = String.Format(Msg, _
                              SPIMsgManager.cSPI.SPI_FormatByteCount(Progress.BytesCopied(ProgressTypes.estep), False, False),
                              SPIMsgManager.cSPI.SPI_FormatByteCount(BytesDeleted, False, False),
                              Progress.FileCounts(ProgressTypes.estep, AgentMsg_CounterIndexes.amc_oFileAdded).ToString("#,##0"),
                              Progress.FileCounts(ProgressTypes.estep, AgentMsg_CounterIndexes.amc_oFileReplaced).ToString("#,##0"),
                              Progress.FileCounts(ProgressTypes.estep, AgentMsg_CounterIndexes.amc_oFileUpdated).ToString("#,##0"),
                              Progress.FileCounts(ProgressTypes.estep, AgentMsg_CounterIndexes.amc_oFileDeleted).ToString("#,##0"),
                              Progress.FileCounts(ProgressTypes.estep, AgentMsg_CounterIndexes.amc_oFileScanned).ToString("#,##0"))

          cSyncCommon.LogEvent(EventSeverity.Conclusion, EventCategory.PreviewResults, Msg, "", False)

        Else

          cSyncCommon.LogEvent(EventSeverity.Conclusion, EventCategory.FilesProcessed, SPI_Msg(565, VB6.Format(Progress.DirCounts(ProgressTypes.estep, AgentMsg_CounterIndexes.amc_oDirAdded), "#,##0"), _
                                                                                                    VB6.Format(Progress.DirCounts(ProgressTypes.estep, AgentMsg_CounterIndexes.amc_oDirUpdated), "#,##0"), _
                                                                                                    VB6.Format(Progress.DirCounts(ProgressTypes.estep, AgentMsg_CounterIndexes.amc_oDirDeleted), "#,##0"), _
                                                                                                    VB6.Format(Progress.DirCounts(ProgressTypes.estep, AgentMsg_CounterIndexes.amc_oDirScanned), "#,##0")), "", False)

          cSyncCommon.LogEvent(EventSeverity.Conclusion, EventCategory.FilesProcessed, SPI_Msg(566, SPIMsgManager.cSPI.SPI_FormatByteCount(Progress.BytesCopied(ProgressTypes.estep), False, False), _
                                                                                                         SPIMsgManager.cSPI.SPI_FormatByteCount(BytesDeleted, False, False), _
                                                                                                         VB6.Format(Progress.FileCounts(ProgressTypes.estep, AgentMsg_CounterIndexes.amc_oFileAdded), "#,##0"), _
                                                                                                         VB6.Format(Progress.Counts(ProgressTypes.estep, AgentMsg_CounterIndexes.amc_oFileReplaced), "#,##0"), _
                                                                                                         VB6.Format(Progress.FileCounts(ProgressTypes.estep, AgentMsg_CounterIndexes.amc_oFileUpdated), "#,##0"), _
                                                                                                         VB6.Format(Progress.FileCounts(ProgressTypes.estep, AgentMsg_CounterIndexes.amc_oFileDeleted), "#,##0"), _
                                                                                                         VB6.Format(Progress.FileCounts(ProgressTypes.estep, AgentMsg_CounterIndexes.amc_oFileScanned), "#,##0")), "", False)
        End If

        cSyncCommon.LogEvent(EventSeverity.Conclusion, EventCategory.FilesProcessed, SPI_Msg(567, VB6.Format(Progress.Counts(ProgressTypes.estep, AgentMsg_CounterIndexes.amc_oTaskComplete), "#,##0"), VB6.Format(Progress.Counts(ProgressTypes.estep, AgentMsg_CounterIndexes.amc_oTaskSkip), "#,##0")), "", False)

        If SyncObjType = SyncObjectTypes.NormalSync Then
          ' The elapsed step time and copied bytes go with the final event. The message chosen
          ' depends on whether the job ended aborted or canceled.
          DoneTime = Progress.Elapsed(ProgressTypes.estep)
          If cSyncCommon.SyncStatus = SyncStsTypes.Aborted OrElse cSyncCommon.SyncStatus = SyncStsTypes.Canceled Then
            cSyncCommon.LogEvent(EventSeverity.Conclusion, EventCategory.TaskCompleted, SPI_Msg(568, m_RelationName, SPIMsgManager.cSPI.SPI_FormatDuration(DoneTime, False, True)), "", False, "", False, Progress.BytesCopied(ProgressTypes.estep), DoneTime)
          Else
            cSyncCommon.LogEvent(EventSeverity.Conclusion, EventCategory.TaskCompleted, SPI_Msg(569, m_RelationName, SPIMsgManager.cSPI.SPI_FormatDuration(DoneTime, False, True)), "", False, "", False, Progress.BytesCopied(ProgressTypes.estep), DoneTime)
          End If
        End If
      End If
    Catch ex As Exception
      AssertDebugNotify(ex, "", MsgBoxStyle.Exclamation)
    Finally
      SPIMsgManager.cSPI.SPI_RoutinePop(iRoutineIndex)
    End Try
  End Sub

  ''' <summary>
  ''' Writes the statistics collected since the last interval and logs them. With ClearStats (the
  ''' default), it zeroes the byte counters and the step progress, so the next interval counts from
  ''' zero.
  ''' </summary>
  Sub LogBetweenIntervals(Optional ByRef ClearStats As Boolean = True)
    Dim iRoutineIndex As Integer

    Try
      iRoutineIndex = SPIMsgManager.cSPI.SPI_RoutinePush(ModuleName & ".LogBetweenIntervals")
      Call RelSet.WriteStatistics(ProgressTypes.estep, BytesDeleted, BytesTransmitted, SourceBytes, SourceBytesForDelta, LocalDeltaBytes, DeltaModeBytes, Me)

      cSyncCommon.LogEvent(EventSeverity.Conclusion, EventCategory.IntervalStatistics, String.Format(SPI_Msg(3530), VB6.Format(Progress.DirCounts(ProgressTypes.estep, AgentMsg_CounterIndexes.amc_oDirAdded), "#,##0"), VB6.Format(Progress.DirCounts(ProgressTypes.estep, AgentMsg_CounterIndexes.amc_oDirUpdated), "#,##0"), VB6.Format(Progress.DirCounts(ProgressTypes.estep, AgentMsg_CounterIndexes.amc_oDirDeleted), "#,##0"), VB6.Format(Progress.DirCounts(ProgressTypes.estep, AgentMsg_CounterIndexes.amc_oDirScanned), "#,##0")), "", False)

      cSyncCommon.LogEvent(EventSeverity.Conclusion, EventCategory.IntervalStatistics, String.Format(SPI_Msg(3531), SPIMsgManager.cSPI.SPI_FormatByteCount(Progress.BytesCopied(ProgressTypes.estep), False, False), SPIMsgManager.cSPI.SPI_FormatByteCount(BytesDeleted, False, False), VB6.Format(Progress.FileCounts(ProgressTypes.estep, AgentMsg_CounterIndexes.amc_oFileAdded), "#,##0"), VB6.Format(Progress.Counts(ProgressTypes.estep, AgentMsg_CounterIndexes.amc_oFileReplaced), "#,##0"), VB6.Format(Progress.FileCounts(ProgressTypes.estep, AgentMsg_CounterIndexes.amc_oFileUpdated), "#,##0"), VB6.Format(Progress.FileCounts(ProgressTypes.estep, AgentMsg_CounterIndexes.amc_oFileDeleted), "#,##0"), VB6.Format(Progress.FileCounts(ProgressTypes.estep, AgentMsg_CounterIndexes.amc_oFileScanned), "#,##0")), "", False)

      cSyncCommon.LogEvent(EventSeverity.Conclusion, EventCategory.IntervalStatistics, String.Format(SPI_Msg(3532), VB6.Format(Progress.Counts(ProgressTypes.estep, AgentMsg_CounterIndexes.amc_oTaskComplete), "#,##0"), VB6.Format(Progress.Counts(ProgressTypes.estep, AgentMsg_CounterIndexes.amc_oTaskSkip), "#,##0")), "", False)

      If ClearStats Then

        BytesDeleted = 0
        BytesTransmitted = 0
        SourceBytes = 0&
        SourceBytesForDelta = 0&
        LocalDeltaBytes = 0&
        DeltaModeBytes = 0&
        Progress.ClearValues(ProgressTypes.estep)
      End If
    Catch ex As Exception
      AssertDebugNotify(ex, "", MsgBoxStyle.Exclamation)
    Finally
      SPIMsgManager.cSPI.SPI_RoutinePop(iRoutineIndex)
    End Try
  End Sub

#End Region

#Region " Utilities and folder scans "
#Region " InvalidatePath ... Called when error occurs and retries have been maxed "
  ''' <summary>
  ''' Takes a failed root out of use. Returns False when the root was already invalid or enough
  ''' paths remain for the rules. Returns True when the relation must stop, and also aborts it
  ''' unless the job is already aborted. An Index of 0 skips the per-root work and goes straight to
  ''' the abort.
  ''' </summary>
  Function InvalidatePath(ByVal Index As Integer, _
            Optional ByVal LogError As Boolean = True) As Boolean
    Dim iRoutineIndex As Integer

    Try
      iRoutineIndex = SPIMsgManager.cSPI.SPI_RoutinePush(ModuleName & ".InvalidatePath")
      SPIMsgManager.cSPI.SPI_ErrClear()
      If (Index > 0) Then
        SPIMsgManager.cSPI.cSPILog.InsertMsg("Request to invalidate Path=" & m_Roots.Item(Index)(False))
        ' The pending request is cleared even for an already invalid root. Exiting here still runs
        ' Finally, which reports the root's agent as dropped.
        m_Roots.Item(Index).InvalidateRequested = False
        If Not m_Roots.Item(Index).IsValid Then Exit Function

        ' Queue items for this root are marked lost before the root is flagged invalid.
        cQueueMgr.MarkLostPaths(RelIndex, Index)
        If LogError Then
          SPIMsgManager.cSPI.SPI_ErrClear()
          cSyncCommon.LogEvent(EventSeverity.Error, EventCategory.PathError, SPI_Msg(570), m_Roots.Item(Index).Path, , m_Roots.Item(Index).AgentName)
        End If
        m_Roots.Item(Index).IsValid = False
        m_Roots.Item(Index).Validated = False
        m_Roots.Item(Index).NoScanSubDir = "" 'This breaks the FullRootPath method
        m_Roots.Item(Index).Server.PrivilegesEnabled = 0

        ' When the remaining roots still satisfy every rule, the relation carries on. A preview
        ' object also tells the watcher that the root was dropped, and shows agent statistics when
        ' the root's agent is not logged on.
        If NotEnoughPaths() = False Then
          If SyncObjType = SyncObjectTypes.PreviewOnly Then
            If Not m_Roots.Item(Index).Agent Is Nothing AndAlso Not m_Roots.Item(Index).MonitorAgent Is Nothing AndAlso Not m_Roots.Item(Index).Agent.LoggedOntoAgent Then
              SPIMsgManager.cSPI.cSPILog.InsertMsg("Agent=" & m_Roots.Item(Index).MonitorAgent.AgentName & ", LoggedOn=" & m_Roots.Item(Index).MonitorAgent.LoggedOntoAgent)
              MonitorAgentSet.LocalAgent.SPIAgent_ShowStats()
            End If
            SyncWatch.RootPathWasDropped(m_RelIndex, Index)
          End If
          Exit Function
        End If
      End If

      InvalidatePath = True
      ' The function already returns True at this point, but the abort steps run only once.
      If cSyncCommon.SyncStatus >= SyncStsTypes.Aborted Then Exit Function

      RelSet.RelationAborted = True
      AnyRelationAborted = True
      SyncWatch.CancelJob(SyncStsTypes.Aborted)
      Progress.StepCompleted(True, False)

      SPIMsgManager.cSPI.SPI_ErrClear()
      cSyncCommon.LogEvent(EventSeverity.StopError, EventCategory.RelationAborted, SPI_Msg(561, Name), "", True, "", False, 0, 0, -1, False, False)
      Progress.UpdateCountersByEvent(EventSeverity.StopError, EventCategory.RelationAborted, False)
    Catch ex As Exception
      SPIMsgManager.SPI_AssertErrAttach(ex)
      cSyncCommon.LogEvent(EventSeverity.UnExpectedError, EventCategory.ProgramError, "", m_Roots.Item(Index).Path, , m_Roots.Item(Index).AgentName)
    Finally
      ' Any root left invalid reports its agent as dropped to the queue manager, including roots
      ' that were invalid before this call.
      If Index > 0 AndAlso Not m_Roots.Item(Index).IsValid Then cQueueMgr.AgentDropped(m_Roots.Item(Index).Agent.AgentIndex)
      SPIMsgManager.cSPI.SPI_RoutinePop(iRoutineIndex)
    End Try
  End Function

#End Region

#Region " RetryPath - See if the current path or agent can be reconnected "
  ''' <summary>
  ''' Attempts one reconnect of a root after an error. Only error numbers in the listed set are
  ''' retried, and any other error returns False at once. The thread's original exception is kept
  ''' and put back when the retry fails, so the caller still sees the first error.
  ''' </summary>
  Function RetryPath(ByRef Index As Integer) As Boolean
    Dim iRoutineIndex As Integer
    Dim iCounter As Integer
    Dim iErr As Integer
    Dim MuddyWaters As SPIException

    MuddyWaters = SPIMsgManager.cSPI.SPI_ThreadException.Clone

    Try
      iRoutineIndex = SPIMsgManager.cSPI.SPI_RoutinePush(ModuleName & ".RetryPath")
      ' The stored error number is negated before matching, so the case list holds positive values
      ' and one negative one.
      iErr = -SPIMsgManager.cSPI.SPIErr_Number
      Select Case iErr
        Case 15, 51, 53, 54, 55, 59, 64, 67, 70, 71, 72, 240, _
             12012, 12017, 12030, 12031, 12111, 12003, -1023

          'Meaning that the connection to the agent/volume or path was lost and might be retried
        Case Else
          Exit Function           'This error is not recoverable
      End Select

      ' For this error the path connection is rebuilt first. When that fails, the counter is set
      ' to RetryFileCount, so with a count of 1 or more the loop below exits without validating.
      If SPIMsgManager.cSPI.SPIErr_Number = -64 Then
        'Must repair the connection to the path
        If m_Roots.Item(Index).ConnectToPath = False Then iCounter = RetryFileCount
      End If

      m_Roots.Item(Index).PathRetries += 1
      SPIMsgManager.cSPI.SPI_ErrClear()
      ' With the counter starting at 0, the root is validated once: the counter becomes 1 and
      ' validation runs, then becomes 2 and the loop ends. Success resets the root's retry count,
      ' and an aborted job skips validation altogether.
      While True
        iCounter += 1
        If iCounter > 1 OrElse cSyncCommon.SyncStatus >= SyncStsTypes.Aborted Then Exit While
        If m_Roots.Item(Index).ValidateRootPath() = True Then
          RetryPath = True
          m_Roots.Item(Index).PathRetries = 0
          Exit While
        End If
      End While

    Catch ex As Exception
      SPIMsgManager.SPI_AssertErrAttach(ex)
      cSyncCommon.LogEvent(EventSeverity.UnExpectedError, EventCategory.WorkFileAccessError, "", m_Roots.Item(Index).Path, , m_Roots.Item(Index).AgentName)
    Finally
      'End the sub-task showing the path and state
      If Progress.Status(ProgressTypes.eTask) = AgentMsg_ProgressTypes.amp_oTaskOpened Then Progress.CompletedTask()
      ' Any open sub-task is closed first. The saved exception is restored only when the retry did
      ' not succeed.
      If RetryPath = False Then SPIMsgManager.cSPI.SPI_ThreadException = MuddyWaters
      SPIMsgManager.cSPI.SPI_RoutinePop(iRoutineIndex)
    End Try
  End Function
#End Region

#Region " NotEnoughPaths -- Are there enough connected Source & Destinations to fire the rules "
  ''' <summary>
  ''' Returns True when the valid roots cannot satisfy every rule. It returns False without checking
  ''' when there are no rules, or for a preview object unless ForceTest is passed. Unforced True
  ''' results, and any exception, also set the job-wide abort flag.
  ''' </summary>
  Function NotEnoughPaths(Optional ByVal ForceTest As Boolean = False) As Boolean
    Dim InDestIdx As Integer
    Dim IdxRoot As Integer
    Dim iRoutineIndex As Integer
    Dim IdxRule As Integer

    Try
      iRoutineIndex = SPIMsgManager.cSPI.SPI_RoutinePush(ModuleName & ".NotEnoughPaths")
      Dim ValidPaths As Integer
      Dim RuleDef As SPISyncRuleDefinition

      NotEnoughPaths = False

      If Rules Is Nothing OrElse (SyncObjType = SyncObjectTypes.PreviewOnly AndAlso ForceTest = False) Then Exit Function

      NotEnoughPaths = True

      If m_Roots.NumValidPaths = 0 Then Exit Function

      For IdxRule = 1 To Rules.Count
        ' A rule's source root must be valid, except for the two resolve methods, which do not
        ' need a separate source.
        If Rules.Item(IdxRule).iSourceRoot > 0 AndAlso _
           Rules.Item(IdxRule).Method <> RuleMethods.ResolveToNewest AndAlso _
           Rules.Item(IdxRule).Method <> RuleMethods.ResolveToOldest AndAlso _
           Not m_Roots.Item(Rules.Item(IdxRule).iSourceRoot).IsValid Then
          SPIMsgManager.cSPI.cSPILog.InsertMsg("Source path required by Rule is not valid. Rule #" & IdxRule)
          Exit Function
        End If

        ValidPaths = 0
        For InDestIdx = 1 To Rules.Item(IdxRule).NumDestRoots
          IdxRoot = Rules.Item(IdxRule)(InDestIdx)
          ' An error while reading a destination root leaves the result True and exits.
          Try
            If m_Roots.Item(IdxRoot).IsValid Then ValidPaths += 1
          Catch ex As Exception
            SPIMsgManager.SPI_AssertErrAttach(ex)
            Exit Function
          End Try
        Next

        RuleDef = RuleDefs.Item(CShort(Rules.Item(IdxRule).Method))
        Select Case RuleDef.Direction
          Case SPISyncRuleDefinition.SyncDirections.eDestOnly
            If ValidPaths <= 0 Then
              SPIMsgManager.cSPI.cSPILog.InsertMsg("Destination only Rule has no destination paths. Rule #" & IdxRule)
              Exit Function
            End If
          Case SPISyncRuleDefinition.SyncDirections.eSrcToDest
            If ValidPaths <= 0 Then
              SPIMsgManager.cSPI.cSPILog.InsertMsg("Copy Rule has no destination paths. Rule #" & IdxRule)
              Exit Function
            End If
          ' Multi-way rules need at least two valid destinations. For example, with roots 1, 2 and
          ' 3 and root 2 invalid, the count is 2 and the rule passes; with 2 and 3 both invalid,
          ' the count is 1 and the function returns True.
          Case SPISyncRuleDefinition.SyncDirections.eMulti
            If ValidPaths < 2 Then
              SPIMsgManager.cSPI.cSPILog.InsertMsg("Multi-way Rule has less than 2 destination paths. Rule #" & IdxRule)
              Exit Function
            End If
        End Select
      Next
      'There were enough paths to process all the rules..... so
      NotEnoughPaths = False
    Catch ex As Exception
      SPIMsgManager.SPI_AssertErrAttach(ex)
      AnyRelationAborted = True
    Finally
      If NotEnoughPaths AndAlso ForceTest = False Then AnyRelationAborted = True
      SPIMsgManager.cSPI.SPI_RoutinePop(iRoutineIndex)
    End Try
  End Function
#End Region
#Region " RestorePath "
  ''' <summary>
  ''' Rebuilds a dropped root from its agent server. It attaches or reuses agents, logs them onto
  ''' the session, then rebinds the server and volume and validates the path. Every Exit Try leaves
  ''' the result False, and True is set only by the final validation.
  ''' </summary>
  Public Function RestorePath(ByVal Index As Integer) As Boolean
    Dim Server As QuaroTo.SPIServerItem
    Dim iRoutineIndex As Integer

    Try
      iRoutineIndex = SPIMsgManager.cSPI.SPI_RoutinePush(ModuleName & ".RestorePath")
      With m_Roots.Item(Index)

        If .AgentServer Is Nothing Then Exit Try

        Dim PrivilegesEnabled As Boolean
        Dim ValidateAgent As Guid
        Dim ValidateMonitorAgent As Guid

        Dim LocalAgent As SPIAgentSetLib.SPIAgentItem = .MonitorAgent
        Dim MonitorAgent As SPIAgentSetLib.SPIAgentItem
        ' When the root has no agent, one is attached from the saved server details; failing that,
        ' the root cannot be restored.
        If .Agent Is Nothing Then
          MonitorAgent = AgentSet.AttachAgent(.AgentServer.ServerName, .AgentServer.AgentAccessName,
                                              .AgentServer.PortNumber, .AgentServer.ServerId,
                                              Guid.Empty, ValidateAgent, .CanSendToAllDests,
                                              .AgentServer.AgentReg1, .AgentServer.AgentReg2)
          If MonitorAgent Is Nothing Then Exit Try
        Else
          MonitorAgent = .Agent
        End If

        If .MonitorAgent Is Nothing Then
          LocalAgent = MonitorAgentSet.AttachAgent(.AgentServer.ServerName, .AgentServer.AgentAccessName,
                                                   .AgentServer.PortNumber, .AgentServer.ServerId,
                                                   Guid.Empty, ValidateMonitorAgent, True,
                                                   .AgentServer.AgentReg1, .AgentServer.AgentReg2)
        End If

        ' The session connects only when the agent is not already logged on, and the monitor agent
        ' connects only after the agent succeeds.
        If MonitorAgent.LoggedOntoAgent = False Then
          AgentSet.ConnectAgentToSession(MonitorAgent, PrivilegesEnabled, False, True, "")
          If MonitorAgent.LoggedOntoAgent Then
            If PrivilegesEnabled Then .AgentServer.PrivilegesEnabled = 0
            MonitorAgentSet.ConnectAgentToSession(LocalAgent, PrivilegesEnabled, False, False, "")
          Else
            Exit Try
          End If
        End If

        .Attach(Index, Me, .Path, True, .Server, MonitorAgent, LocalAgent)

        If MonitorAgent.LoggedOntoAgent = False Then Exit Try

        ' UNC and FTP roots add the server without an agent access name, while local paths use the
        ' agent's access name.
        If .Server Is Nothing Then
          If .RootPathParts.IsUNC OrElse .RootPathParts.IsFTP Then
            Server = ServerSet.AddServer(.RootPathParts.ServerName, , , Nothing, MonitorAgent, .RootPathParts.IsFTP())
          Else
            Server = ServerSet.AddServer(.RootPathParts.ServerName, MonitorAgent.AgentAccessName, , Nothing, MonitorAgent, .RootPathParts.IsFTP())
          End If
          If Server Is Nothing Then Exit Try
        Else
          Server = .Server
        End If

        If Server.ServerVoid Then Exit Try

        'Bind the new server object to this root path object.
        .Server = Server

        'For local or UNC path - reading agent information
        .ReparsePath()

        ' The volume set is created when the server has none, and is attached only when the root
        ' folder exists. A volume the root already has is marked unvalidated so that Attach checks
        ' it again.
        If .Volume Is Nothing Then
          If .Server.Volumes Is Nothing Then
            .Server.Volumes = New SPIVolumeSet
            Dim DirExists As Boolean = .DirExists(SPIMsgManager.cSPI.SPI_BackslashAtEnd(.Path, "\"))
            If DirExists Then CType(.Server.Volumes, SPIVolumeSet).Attach(.Server)
          End If

          .Volume = CType(.Server.Volumes, SPIVolumeSet).Add(m_Roots.Item(Index))
        Else
          .Volume.Validated = False
        End If

        Dim DirCheck As Boolean = .DirExists(SPIMsgManager.cSPI.SPI_BackslashAtEnd(.Path, "\"))
        If Not DirCheck Then Exit Try

        .Validated = True
        .Volume.Attach(m_Roots.Item(Index))
        If Not .Volume.Validated Then Exit Try

        ' Validating the root is the last step; success clears the retry count and marks the root
        ' valid.
        If .ValidateRootPath Then
          RestorePath = True
          .PathRetries = 0
          .IsValid = True
        End If
      End With
    Catch ex As Exception
      SPIMsgManager.SPI_AssertErrAttach(ex)
    Finally
      Server = Nothing
      SPIMsgManager.cSPI.SPI_RoutinePop(iRoutineIndex)
    End Try
  End Function
#End Region

#Region " StartNewSubfolder, StartParentSubfolder, InitSubfolder, structure LOCKFILEINFO "
  ''' <summary>
  ''' Moves the current node one level down to FolderName, or back to the root for "\". The first
  ''' call sets the root node, looked up in the node cache by relation index and upper-case name, or
  ''' newly created. A child of the root becomes the first-level node. LastAccess is stamped in
  ''' Finally.
  ''' </summary>
  Sub StartNewSubfolder(ByVal FolderName As String, _
                        Optional ByVal TestExists As Boolean = False)
    Dim iRoutineIndex As Integer
    Dim ChildFolder As Boolean

    Try
      iRoutineIndex = SPIMsgManager.cSPI.SPI_RoutinePush(ModuleName & ".StartNewSubfolder = " & FolderName)
      If FolderName.EndsWith("\") = False Then FolderName &= "\"
      If m_RootNode Is Nothing Then
        m_RootNode = SPINodeItem.FindNodeByNodeItemId(RelIndex.ToString & "|" & FolderName.ToUpper)
        If m_RootNode Is Nothing Then m_RootNode = New SPINodeItem(Me, Nothing, FolderName)

        m_CurrentNode = m_RootNode
        m_1stLevelNode = Nothing
      Else
        If FolderName = "\" Then
          m_CurrentNode = m_RootNode
          m_1stLevelNode = Nothing
        Else
          ' The test is made before moving, so m_1stLevelNode changes only when stepping down from
          ' the root itself.
          ChildFolder = (m_CurrentNode.ParentNodeItem Is Nothing)
          m_CurrentNode = m_CurrentNode.AddSubfolder(FolderName)
          If ChildFolder Then m_1stLevelNode = m_CurrentNode
        End If
      End If
    Catch ex As Exception
      AssertDebugNotify(ex, "", MsgBoxStyle.Exclamation)
      ' Any failure while moving aborts the whole job.
      SyncWatch.CancelJob(SyncStsTypes.Aborted)
    Finally
      m_CurrentNode.LastAccess = Date.UtcNow
      SPIMsgManager.cSPI.SPI_RoutinePop(iRoutineIndex)
    End Try
  End Sub

  ''' <summary>
  ''' Moves one level up. Arriving at the root clears the first-level node, and a deeper parent
  ''' keeps the current one.
  ''' </summary>
  Sub StartParentSubfolder()
    Dim iRoutineIndex As Integer

    Try
      iRoutineIndex = SPIMsgManager.cSPI.SPI_RoutinePush(ModuleName & ".StartParentSubfolder")
      m_CurrentNode = m_CurrentNode.ParentNodeItem
      m_CurrentNode.LastAccess = Date.UtcNow
      If m_CurrentNode.ParentNodeItem Is Nothing Then m_1stLevelNode = Nothing
    Catch ex As Exception
      AssertDebugNotify(ex, "", MsgBoxStyle.Exclamation)
      SyncWatch.CancelJob(SyncStsTypes.Aborted)
    Finally
      SPIMsgManager.cSPI.SPI_RoutinePop(iRoutineIndex)
    End Try
  End Sub

  ''' <summary>
  ''' Positions the current node on a full subfolder path. It uses the cache when possible;
  ''' otherwise it walks down from the root one segment at a time. For example, "\A\B\" becomes
  ''' "A\B\" after the first character, splits into "A", "B" and an empty part, and the empty part
  ''' is skipped.
  ''' </summary>
  Sub InitSubfolder(ByVal SubFolder As String)
    Dim arSubfolder() As String
    Dim iRoutineIndex As Integer

    Dim iFolder As Integer

    Try
      iRoutineIndex = SPIMsgManager.cSPI.SPI_RoutinePush(ModuleName & ".InitSubfolder " & SubFolder)
      'Subfolder will be "\" or "\Parent\Child\<ThisSubfolder>
      If SubFolder = "\" Then
        StartNewSubfolder("\")
        Exit Sub
      End If

      ' This cache key uses RelIndex, as StartNewSubfolder does.
      m_CurrentNode = SPINodeItem.FindNodeByNodeItemId(RelIndex.ToString & "|" & SubFolder.ToUpper)
      If m_CurrentNode IsNot Nothing Then
        m_CurrentNode.LastAccess = Date.UtcNow
        Exit Sub
      End If

      ' Walking from the root through StartNewSubfolder also sets the first-level node, which a
      ' direct cache hit does not update.
      StartNewSubfolder("\")
      arSubfolder = Split(SubFolder.Substring(1), "\")
      For iFolder = 0 To UBound(arSubfolder)
        If Len(arSubfolder(iFolder)) > 0 Then StartNewSubfolder(arSubfolder(iFolder))
      Next iFolder
    Catch ex As Exception
      AssertDebugNotify(ex, "", MsgBoxStyle.Exclamation)
      SyncWatch.CancelJob(SyncStsTypes.Aborted)
    Finally
      SPIMsgManager.cSPI.SPI_RoutinePop(iRoutineIndex)
    End Try
  End Sub

  ''' <summary>
  ''' Setting this stamps LastAccess on the new node, so it must not be given Nothing.
  ''' </summary>
  Public Property CurrentNodeItem() As SPINodeItem
    Get
      Return m_CurrentNode
    End Get
    Set(ByVal value As SPINodeItem)
      m_CurrentNode = value
      m_CurrentNode.LastAccess = Date.UtcNow
    End Set
  End Property

  ''' <summary>
  ''' Default property. It returns True while at the root, because there is no first-level folder to
  ''' check. Otherwise the existence of that folder under the given root is tested once and stored
  ''' in the node's per-root folder info.
  ''' </summary>
  Default ReadOnly Property FirstLevelSubfolderExists(ByVal IdxRoot As Integer) As Boolean
    Get
      If m_1stLevelNode Is Nothing Then
        Return True
      End If
      With m_1stLevelNode.FolderInfoByPath(IdxRoot)
        If Not .FolderTested Then
          .FolderTested = True
          .FolderExists = m_Roots.Item(IdxRoot).DirExists(m_Roots.Item(IdxRoot).Path & m_1stLevelNode.FullSubFolder)
        End If
        Return .FolderExists
      End With
    End Get
  End Property

  ''' <summary>
  ''' Same caching as the default property, but applied to the current node's full subfolder under
  ''' the given root.
  ''' </summary>
  Public ReadOnly Property SubfolderExists(ByVal IdxRoot As Integer) As Boolean
    Get
      With CurrentNodeItem.FolderInfoByPath(IdxRoot)
        If Not .FolderTested Then
          .FolderTested = True
          .FolderExists = m_Roots.Item(IdxRoot).DirExists(m_Roots.Item(IdxRoot).Path & CurrentNodeItem.FullSubFolder)
        End If
        Return .FolderExists
      End With
    End Get
  End Property

#End Region
#End Region
#Region " SetChangeJournalUse "

  ''' <summary>
  ''' Decides whether this relation and each of its roots use the change journal. Each check can
  ''' only switch use off, since the property ignores True. When use ends up off, history saving
  ''' follows the multi-way rule alone and the relation flag is cleared. Roots are then marked
  ''' individually.
  ''' </summary>
  Public Sub SetChangeJournalUse()
    Dim IdxRoot As Integer
    Dim FoundOne As Boolean
    Dim iRoutineIndex As Integer

    Try
      iRoutineIndex = SPIMsgManager.cSPI.SPI_RoutinePush(ModuleName & ".SetChangeJournalUse")

      If SPIMsgManager.cSPI.SPI_ProductId = SPICommonLib.SPICommon.ProductIds.MigratePro Then
        'MigratePRO does not use Change Journals
        If SPIMsgManager.cSPI.cSPILog.LogIsActive Then SPIMsgManager.cSPI.cSPILog.InsertMsg("MigratePro does not use Change Journals.")
        UseChangeJournal = False
      End If

      ' A rule set that must scan the whole relation, or any FTP root, rules out the journal.
      If Rules.MustScanRelation OrElse FTPPathPresent Then
        'May not use change journal for this relation
        If SPIMsgManager.cSPI.cSPILog.LogIsActive Then SPIMsgManager.cSPI.cSPILog.InsertMsg(String.Format("Cannot use Change Journal. Rules.MustScanRelation={0}, FTPPathPresent={1}", Rules.MustScanRelation, FTPPathPresent))
        UseChangeJournal = False
      End If

      If UseChangeJournal Then
        If SyncRunMode = SyncRunModes.SourceOnly OrElse SyncRunMode = SyncRunModes.ImageOnly Then
          If SPIMsgManager.cSPI.cSPILog.LogIsActive Then SPIMsgManager.cSPI.cSPILog.InsertMsg(String.Format("Cannot use Change Journal. SyncRunMode={0}", SyncRunMode.ToString))
          UseChangeJournal = False
        End If
      End If

      ' Preview run mode may use the journal only when the relation has the preview-only actions
      ' flag.
      If UseChangeJournal AndAlso SyncRunMode = SyncRunModes.PreviewOnly AndAlso (Flags And RelationFlags.PreviewOnlyActions) = 0 Then
        If SPIMsgManager.cSPI.cSPILog.LogIsActive Then SPIMsgManager.cSPI.cSPILog.InsertMsg(String.Format("Cannot use Change Journal. SyncRunMode={0}, PreviewOnlyActions={1}", SyncRunMode.ToString, Flags And RelationFlags.PreviewOnlyActions))
        UseChangeJournal = False
      End If

      ' Outside preview object mode, the relation itself must carry the journal flag.
      If UseChangeJournal AndAlso (m_RelationFlags And RelationFlags.UseChangeJournal) = 0 AndAlso SyncObjType <> SyncObjectTypes.PreviewOnly Then
        'May not use change journal for this relation
        If SPIMsgManager.cSPI.cSPILog.LogIsActive Then SPIMsgManager.cSPI.cSPILog.InsertMsg(String.Format("Cannot use Change Journal. UseChangeJournals={0}, SyncObjType={1}", (Flags And RelationFlags.UseChangeJournal) <> 0, SyncObjType.ToString))
        UseChangeJournal = False
      End If

      If UseChangeJournal Then
        For IdxRoot = 1 To Me.Roots.Count
          Dim aPath As SPIRootPathItem = Me.Roots.Item(IdxRoot)

          ' A monitored, valid root is local when its agent runs on the path's own server and the
          ' path is not UNC. A local root must be on NTFS. Monitored roots that are invalid still
          ' count as found.
          If aPath.MonitorDir Then
            If aPath.IsValid Then
              If aPath.Agent.ServerId = aPath.Server.ServerId AndAlso Not aPath.RootPathParts.IsUNC Then
                If aPath.Volume.FileSystemType <> "NTFS" Then
                  aPath.MonitorDir = False
                  SPIMsgManager.cSPI.SPI_ErrClear()
                  cSyncCommon.LogEvent(EventSeverity.Error, EventCategory.ConfigurationError, String.Format("Cannot use Change Journal because this is not an NTFS volume. FileSystemType={0}, Path={1}", aPath.Volume.FileSystemType, aPath(False)) & "Remove the Change Journal option from the Relation or Root Path to prevent full scan. ", aPath.Path, , aPath.AgentName)
                  ' A non-NTFS volume loses any saved journal position for this relation, so a
                  ' stale value is not used later.
                  If cSyncCommon.SyncControlValueGet("Jrnl." & Id.ToString & "." & aPath.Volume.VolumeKey, 0&) <> 0 Then
                    cSyncCommon.SyncControlValueSetObj("Jrnl." & Id.ToString & "." & aPath.Volume.VolumeKey, 0&, Nothing)
                  End If

                  Continue For
                Else
                  FoundOne = True
                End If
              Else
                ' A non-local monitored root stops monitoring. The whole relation stops using the
                ' journal when that root was originally set to monitor, or when it is a UNC path
                ' that is not an archive root.
                aPath.MonitorDir = False
                If aPath.OriginalMonitorDir OrElse (Not aPath.IsArchiveRoot AndAlso aPath.RootPathParts.IsUNC) Then
                  'May not use change journal for this relation
                  UseChangeJournal = False
                End If

                Dim EventType As EventSeverity = EventSeverity.Warning
                ' The non-local message is a warning for preview objects and informational
                ' otherwise.
                If SyncObjType <> SyncObjectTypes.PreviewOnly Then EventType = EventSeverity.Information

                SPIMsgManager.cSPI.SPI_ErrClear()
                cSyncCommon.LogEvent(EventType, EventCategory.ConfigurationError, String.Format("Cannot use the Change Journal on non-local path={0}. ", aPath(False)) & "A full scan will be triggered. Remove the Change Journal option from the Relation or Root Path to prevent this message. ", aPath.Path, , aPath.AgentName)

                Continue For
              End If
            Else
              FoundOne = True
            End If
          ElseIf aPath.OriginalMonitorDir OrElse (Not aPath.IsArchiveRoot AndAlso aPath.RootPathParts.IsUNC) Then
            'May not use change journal for this relation
            UseChangeJournal = False
          End If
        Next
        ' At least one root must remain able to use the journal; otherwise the relation falls back
        ' to scanning.
        If FoundOne = False Then
          If SPIMsgManager.cSPI.cSPILog.LogIsActive Then SPIMsgManager.cSPI.cSPILog.InsertMsg("Cannot use Change Journal because no paths specified journal use. ")
          UseChangeJournal = False
        End If
      End If

      If UseChangeJournal = False Then
        ' History saving then depends only on the multi-way rule, even when the UseHistory flag is
        ' not set.
        m_SavesHistory = Rules.HasMultiWayRule
        m_RelationFlags = m_RelationFlags And Not RelationFlags.UseChangeJournal
      End If

      ' Roots use the journal only when the relation does and the root still monitors. Every other
      ' root is set to False, with a log line for monitored-off roots when the relation does use
      ' it.
      For IdxRoot = 1 To Me.Roots.Count
        If Me.Roots.Item(IdxRoot).MonitorDir AndAlso UseChangeJournal Then

          Me.Roots.Item(IdxRoot).UseChangeJournal = True
          SPIMsgManager.cSPI.cSPILog.InsertMsg(Me.Roots.Item(IdxRoot)(False) & " marked to use change journal.")
        Else
          If UseChangeJournal AndAlso Me.Roots.Item(IdxRoot).MonitorDir = False Then
            SPIMsgManager.cSPI.cSPILog.InsertMsg(String.Format("Cannot use Change Journal on path={0}, MonitorDir={1}", Me.Roots.Item(IdxRoot)(False), Me.Roots.Item(IdxRoot).MonitorDir))
          End If
          Me.Roots.Item(IdxRoot).UseChangeJournal = False
        End If
      Next
    Catch ex As Exception
      AssertDebugNotify(ex, "", MsgBoxStyle.OkOnly)
    Finally
      SPIMsgManager.cSPI.SPI_RoutinePop(iRoutineIndex)
    End Try
  End Sub
#End Region

End Class
End Namespace
