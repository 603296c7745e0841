' Tracks one volume (a server plus a drive or share path) used by sync roots. It holds the
' volume's file system properties and drives its change journal for every relation whose roots
' live on it. Attach and Refresh fill in the volume data and the privileges the server needs.
' PrepChangeJournal then runs once per relation to load its saved checkpoint and decide whether
' full scans must replace journal reading, after which StartChangeJournal picks the lowest start
' USN and ReadChangeJournal sends the monitor request. As queued work finishes,
' USNProcessingComplete and ProcessCompletedUSNs advance each relation's checkpoint in USN order,
' and the checkpoint methods write it to RootCheckpoints, with per-relation state kept in
' m_USNstatusList under cQueueMgr.LockJrnlQueues.
Imports SPIStdBaseLib
Imports SPIStdBaseLib.SPIBase

Imports SyncCommonLib.SureSyncGlobals
Imports SPIFileIOShared
Imports SPIFileIOShared.FileIOSharedEnums
Imports SPICommonSource.SPIBaseGlobals
Imports SPIStdEnumLib
Imports SPIStdEnumLib.SureSyncEnums
Imports SPIStdEnumLib.MFTEnums
Imports PelneVex.WinAPIs
Imports SPIStdBaseLib.SPIExternalComBase
Imports QuaroTo
Imports SyncSQLDBLib
Imports WelreRix

Namespace SyncFilesRoot
''' <summary>
''' One instance serves every root on the same volume. Attach must succeed before any property that
''' calls Validate is read, because Validate raises error 1010 until Initialized is set.
''' </summary>
Friend Class VolumeInfo
  Implements IDisposable

#Region "Module Variables"

  ''' <summary>
  ''' Attach replaces this with a name that includes the server and drive, so the SPIEnter trace
  ''' names built from it identify the volume.
  ''' </summary>
  Private ModuleName As String = "VolumeInfo"


  ''' <summary>
  ''' Journal progress for one relation on this volume, stored in m_USNstatusList under the relation
  ''' index. StartUSN is where reading should begin and USNtoCheckpoint is the highest completed USN
  ''' ready to save. The Checkpointed pair mirrors what was last written, so unchanged checkpoints
  ''' can be skipped. CompletedUSNs holds finished USNs that must wait until older queued work
  ''' drains.
  ''' </summary>
  Private Class USNStatus
    Public Property VolumeName As String
    Public RelIdx As Integer
    Public JournalId As Long
    Private _USNtoCheckpoint As Long
    Public CheckpointedJournalId As Long
    Public CheckpointedUSN As Long

    Public StartUSN As Long
    Public MaxJrnlScanBytes As Long
    Public USNEventTime As DateTime
    Public LastAltered As DateTime
    ''' <summary>
    ''' Sorted ascending by USN, so ProcessCompletedUSNs can always take the oldest waiting USN with
    ''' First and drop it with RemoveAt(0).
    ''' </summary>
    Public CompletedUSNs As SortedList(Of Long, DateTime)

    ''' <summary>
    ''' The setter logs only when the value really changes, so assigning the same USN again leaves
    ''' no trace line.
    ''' </summary>
    Public Property USNtoCheckpoint As Long
      Get
        Return _USNtoCheckpoint
      End Get
      Set
        If Value <> _USNtoCheckpoint Then
          _USNtoCheckpoint = Value
          If cSPI.cSPILog.LogIsActive Then _
            cSPI.cSPILog.InsertMsg(String.Format("VolumeName={0}, USNtoCheckpoint=0x{1:x}", VolumeName, USNtoCheckpoint), True, True)
        End If
      End Set
    End Property
  End Class

  ''' <summary>
  ''' 128 * 1024 * 1024 = 134,217,728 bytes. It is used both as the maximum size below which the
  ''' journal may be grown and as the fixed amount added to the maximum size when growing.
  ''' </summary>
  Private Shared m_JournalExpandLimit As Long = 128 * 1024 * 1024

  ''' <summary>
  ''' Refresh sets both backup flags from the named-streams volume flag, and clears them when volume
  ''' data is a placeholder or could not be read.
  ''' </summary>
  Public AllowBackupRead As Boolean
  Public AllowBackupWrite As Boolean
  ''' <summary>
  ''' True when volume data was read, or when FTP or NFS makes it unavailable by design. Refresh
  ''' sets server privileges only when this is True.
  ''' </summary>
  Public HasVolumeInfo As Boolean

  ''' <summary>
  ''' Held in seconds, as the TimeSpan.FromSeconds log in PrepChangeJournal shows. A value of 1 or
  ''' less counts as no usable timing when MaxJrnlScanBytes is sized.
  ''' </summary>
  Public Property LastFullScanDuration() As Double
  ''' <summary>
  ''' Compared with the current FileActions row count in PrepChangeJournal. A count more than 1.2
  ''' times this value disables size-based scan decisions.
  ''' </summary>
  Public Property LastFullScanFiles() As Long


  Private m_DrivePath As String
  Private m_IsFTP As Boolean
  Private m_DrvInfo As SPIVolumeInfoData
  Private Initialized As Boolean

  Private m_Server As SPIServerItem

  ''' <summary>
  ''' Set in Attach for NFS servers, so Refresh stores placeholder volume data instead of querying
  ''' the volume.
  ''' </summary>
  Private m_SkipVolumeInfo As Boolean
  ''' <summary>
  ''' One-shot permission to grow the journal. PrepChangeJournal and AttemptedToReadOldUSN clear it
  ''' after expanding. StartChangeJournal clears it when the chosen relation's LastAltered is more
  ''' than eight days old.
  ''' </summary>
  Private m_AllowExpand As Boolean = True

  ''' <summary>
  ''' While True, USNProcessingComplete discards each completion and clears every pending list. It
  ''' starts True, and the methods here only clear it, in PrepChangeJournal and ReadChangeJournal.
  ''' </summary>
  Private m_PreparingJournal As Boolean = True
  Private m_JournalId As Long
  ''' <summary>
  ''' Long.MaxValue means no stop point. SetStopJournalUSN sets a stop only while it still holds
  ''' that value.
  ''' </summary>
  Private m_StopJournalUSN As Long = Long.MaxValue
  Private m_StopJournalUSNReached As Boolean
  Private m_JournalFlushed As Boolean = False
  ''' <summary>
  ''' The root whose ComService and path are used for journal queries, monitor requests and event
  ''' logging. It is chosen in Attach, PrepChangeJournal and StartChangeJournal.
  ''' </summary>
  Private m_JrnlRoot As RootPathItem
  ''' <summary>
  ''' The latest journal query response. StartChangeJournal reuses it for the sizes in its started
  ''' event message.
  ''' </summary>
  Private m_LastJrnlQuery As ResponseQueryJournal
  ''' <summary>
  ''' Keyed by relation index. Every lookup and change of this dictionary is done inside
  ''' cQueueMgr.LockJrnlQueues.
  ''' </summary>
  Private m_USNstatusList As New Dictionary(Of Integer, USNStatus)

#End Region

#Region "Propeties"

  ''' <summary>
  ''' Casts the error code stored by the last volume query. A value of 0 means Refresh read the data
  ''' without error.
  ''' </summary>
  Friend ReadOnly Property VolumeInfoErrorCode As APIErrors
    Get
      Return CType(m_DrvInfo.ErrorCode, APIErrors)
    End Get
  End Property

  Friend ReadOnly Property JournalId As Long
    Get
      Return m_JournalId
    End Get
  End Property

  Public Property NeedJournalRead As Boolean

  ''' <summary>
  ''' StartChangeJournal sets this to the lowest start USN. ReadChangeJournal sends it only when
  ''' UseNextUSNtoRead is set, and SetStopJournalUSN compares it with the new stop point.
  ''' </summary>
  Public Property NextUSNtoRead As Long

  Public ReadOnly Property StopJournalUSN As Long
    Get
      Return m_StopJournalUSN
    End Get
  End Property

  Public Property LastJournalEventTime() As Date = DBDateZero

  Public Property JournalFlushed As Boolean
    Get
      Return m_JournalFlushed
    End Get
    Set(value As Boolean)
      m_JournalFlushed = value
    End Set
  End Property

  ''' <summary>
  ''' Setting this True in a non-service run that has not yet reached WaitForCompletion can end the
  ''' journal phase. That happens only when no scans are pending and every journaled root of every
  ''' initialized job has reached its stop USN. The sync then moves to WaitForCompletion, all
  ''' delayed requests are queued, and the journal and watch workers are woken. Setting False only
  ''' clears the flag.
  ''' </summary>
  Public Property StopJrnlUSNReached As Boolean
    Get
      Return m_StopJournalUSNReached
    End Get
    Set(value As Boolean)
      m_StopJournalUSNReached = value
      If m_StopJournalUSNReached AndAlso SyncObjType <> SPIEnums.SyncObjectTypes.Service AndAlso cSyncCommon.SyncStatus < SyncStsTypes.WaitForCompletion Then
        ' CanStop becomes True as soon as one journaled root on any job is still short of its stop
        ' USN, and a True value blocks the transition below.
        If ScanManager.NumPendingScans(False) = 0 Then
          Dim CanStop As Boolean = False
          For Each JobItem As JobItem In JobSet.InitializedJobs
            For Each r As RootPathItem In JobItem.Roots.RootPathDictionary.Values
              If r.UseChangeJournal AndAlso Not r.Volume.StopJrnlUSNReached Then
                CanStop = True
                Exit For
              End If
            Next
            If CanStop Then Exit For
          Next

          ' Status and pending scans are checked again just before the switch, so a scan queued or
          ' a status change made during the loop still blocks it.
          If Not CanStop AndAlso cSyncCommon.SyncStatus < SyncStsTypes.WaitForCompletion AndAlso ScanManager.NumPendingScans(False) = 0 Then
            If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg("Setting WaitForCompletion in StopJrnlUSNReached", True, True)
            cSyncCommon.SyncStatus = SyncStsTypes.WaitForCompletion
            cQueueMgr.QueueAllDelayedRequests()
            cQueueMgr.JrnlWorkQueued.Set()
            cSyncWatch.SignalWorkIsReady()
          End If
        End If
      End If
    End Set
  End Property
#End Region

  Public ReadOnly Property Server() As SPIServerItem
    Get
      Server = m_Server
    End Get
  End Property

#Region "Attach, Copy and Init Volume"

  ''' <summary>
  ''' Loads the saved checkpoint for one relation on this volume and sizes how much journal may be
  ''' read instead of rescanning. It may grow the journal and then chooses whether to request full
  ''' scans. Returns True on success and False when no valid root is on this volume. Any exception
  ''' is reported and every root on the volume is flagged for invalidation.
  ''' </summary>
  Public Function PrepChangeJournal(RelIdx As Integer) As Boolean

    Dim bOK As Boolean = False
    Dim PrepEnterExitLevel As Integer

    Try
      Dim JobItem As JobItem
      PrepEnterExitLevel = cSPI.SPIEnter(ModuleName & ".PrepChangeJournal")

      If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg($"Preparing journal for {JobSet(RelIdx).Name}", True, True)

      ' Clearing the preparing flag lets USNProcessingComplete accept completions again. The stop
      ' point is reset so a new one can be captured for this run.
      m_PreparingJournal = False
      m_StopJournalUSN = Long.MaxValue
      m_StopJournalUSNReached = False

      Dim US As USNStatus = Nothing
      ' An existing status entry is reused, but its waiting completions are emptied so USNs
      ' finished before this preparation are not applied to the new checkpoint.
      Using New SPIMutexWait(cQueueMgr.LockJrnlQueues)
        If Not m_USNstatusList.TryGetValue(RelIdx, US) Then
          US = New USNStatus()
          US.VolumeName = VolumeName
          US.RelIdx = RelIdx

          US.CompletedUSNs = New SortedList(Of Long, DateTime)
          m_USNstatusList.Add(RelIdx, US)
        Else
          US.CompletedUSNs.Clear()
        End If
      End Using

      JobItem = JobSet(RelIdx)

      ' Get checkpoints
      Dim JrnlId As Long = 0
      Dim StartUSN As Long = 0
      Using db = cSyncDBAccess.CreateDBContext(IsolationLevel.ReadCommitted, 0, False)
        ' Returns checkpoint rows for all roots in the relation, lowest USN first. The loop takes
        ' the first row whose root is on this volume, valid and monitored, so the relation starts
        ' from its oldest qualifying checkpoint.
        Dim lstRC As List(Of RootCheckpoint) = EntityHelper.ExecuteLinqQuery(Of List(Of RootCheckpoint))(
            Function() (From r In db.RootCheckpoints.AsNoTracking
                        From rp In db.RootPaths
                        Where r.RootPathId = rp.RootPathId AndAlso
                              rp.RelationId = JobItem.RelationId
                        Order By r.USNCheckpoint
                        Select r).ToList, "CheckpointRows")

        For Each ChkPtRow In lstRC
          Dim rp As RootPathItem = JobItem.Roots.RootPathDictionary(ChkPtRow.RootPathId)
          If rp.Volume Is Me AndAlso rp.IsValid AndAlso rp.MonitorDir Then
            JrnlId = ChkPtRow.JournalId
            StartUSN = ChkPtRow.USNCheckpoint
            Exit For
          End If
        Next

      End Using

      With US
        .JournalId = JrnlId
        .CheckpointedJournalId = .JournalId
        ' A journal id of 0 means there is no checkpoint. StartUSN then stays 0 and a branch below
        ' requests a first scan.
        If .JournalId = 0 Then
          .StartUSN = 0
        Else
          .StartUSN = StartUSN
          ' An odd saved USN is treated as invalid and forced to 0, which leads to the
          ' JournallingFirstCheckPoint full scan further down.
          If .StartUSN Mod 2 <> 0 Then
            If cSPI.cSPILog.LogIsActive Then _
              cSPI.cSPILog.InsertMsg($"StartUSN forced to zero as saved value 0x{.StartUSN:x} is invalid", True, True)

            .StartUSN = 0
          End If
        End If

        ' Setting both the to-checkpoint and checkpointed USN to the start value makes
        ' CkptChangeJournal skip writing until a later USN completes.
        .USNtoCheckpoint = .StartUSN
        .CheckpointedUSN = .StartUSN
        .MaxJrnlScanBytes = Long.MaxValue
        ' The default limit is unlimited. With no usable last scan time (1 second or less) it
        ' becomes 100,000,000 bytes. The computed limit below applies only when a checkpoint
        ' exists.
        If LastFullScanDuration <= 1D Then
          .MaxJrnlScanBytes = 100 * 1000 * 1000
        End If

        If .StartUSN <> 0 AndAlso .JournalId <> 0 Then

          ' Compute MaxJrnlScanBytes
          Dim tmpRelItem As JobItem = JobSet(RelIdx)
          ' Journal bytes treated as equal to one second of full scanning. The limit below is this
          ' rate times the last full scan duration.
          Dim JrnlBytesPerSecond As Double = 476190

          ' With a multi-way rule and no saved history, the journal is always read rather than
          ' replaced by a size-triggered scan.
          If tmpRelItem.HasMultiWayRule AndAlso Not tmpRelItem.SavesHistory Then
            cSPI.cSPILog.InsertMsg("MaxJrnlScanBytes set to max because multi-way rule is present without saving history. ", True, True)
            US.MaxJrnlScanBytes = Long.MaxValue

          ElseIf LastFullScanDuration > 1D Then
            ' Example: a 60 second last scan gives 60 * 476190 = 28,571,400. Reading more than
            ' that many bytes of journal then triggers a scan instead.
            Dim ScanSecPerChangedFile As Double = LastFullScanDuration * JrnlBytesPerSecond

            Dim FileCnt As Long = 0
            Using db = cSyncDBAccess.CreateDBContext(IsolationLevel.ReadCommitted, 0, False)
              FileCnt = EntityHelper.ExecuteLinqQuery(Function() (From r In db.FileActions
                                                                Where JobSet.RelationIdList.Contains(r.RelationId)
                                                                Select r).LongCount, "NumFiles")

              ' If the relations' FileActions rows grew by more than 20% since the last full scan,
              ' the limit is set to the maximum, so the byte-count test can no longer trigger a
              ' scan.
              If FileCnt > LastFullScanFiles * 1.2 Then
                If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg(
                  "No scan triggered because too many new files. " &
                  String.Format("NumFiles={0:n0}, LastFullScanFiles={1:n0}", FileCnt, LastFullScanFiles), True, True)

                ScanSecPerChangedFile = Long.MaxValue
              End If
            End Using

            ' The upper clamp keeps the value at the top of the Long range so the CType below
            ' cannot overflow. The lower clamp raises small results to 10,485,760 bytes: a 10
            ' second scan gives 4,761,900, which becomes 10,485,760.
            If ScanSecPerChangedFile > 9.223372036854775E+18 Then ScanSecPerChangedFile = 9.223372036854775E+18
            If ScanSecPerChangedFile < 1024 * 1024 * 10 Then ScanSecPerChangedFile = 1024 * 1024 * 10


            US.MaxJrnlScanBytes = CType(ScanSecPerChangedFile, Long)
          End If

          cSPI.cSPILog.InsertMsg($"Relation='{tmpRelItem.Name}', RelIdx={RelIdx:n0}, LastFullScanDuration={TimeSpan.FromSeconds(LastFullScanDuration)}, JrnlBytesPerSecond={JrnlBytesPerSecond:n0}, MaxJrnlScanBytes={US.MaxJrnlScanBytes:n0}", True, True)
        End If
      End With

      ' The journal root becomes the last valid root on this volume in dictionary order. Without
      ' one, the function returns False without querying the journal.
      m_JrnlRoot = Nothing
      For Each r In JobSet(RelIdx).Roots.RootPathDictionary.Values
        If r.Volume Is Me AndAlso r.IsValid Then _
          m_JrnlRoot = r
      Next

      If m_JrnlRoot Is Nothing Then Exit Function

      ' The journal is queried with the oldest-entry age, which the growth estimate below needs.
      m_LastJrnlQuery = JrnlQueryJournal(m_JrnlRoot.ComService, m_DrivePath, True)

      If m_LastJrnlQuery.ExData IsNot Nothing Then _
        Throw m_LastJrnlQuery.ExData.CreateSPIException(cSPI)

      Dim qj As ResponseQueryJournal = m_LastJrnlQuery
      ' Free space left in the journal, floored at 0; it is only logged.
      Dim UnusedSize As Long = qj.MaximumSize - qj.JournalSize
      If UnusedSize < 0 Then UnusedSize = 0
      cSPI.cSPILog.InsertMsg($"MaxJrnlScanBytes={US.MaxJrnlScanBytes:n0}, BytesToRead={qj.USNCurrentEnd - US.StartUSN:n0}, UnusedSize={UnusedSize:n0}", True, True)

      ' Growth is tried only while allowed, on the same journal, and while its maximum size is
      ' under 128 MiB. Example: a maximum of 33,554,432 plus 134,217,728 gives 167,772,160. With
      ' 30,000,000 bytes in use and the oldest entry 2 days old, 15,000,000 is added for one day
      ' of growth, giving 182,772,160. The result is capped at 1,000,000,000.
      If US.JournalId = qj.JournalId AndAlso m_AllowExpand AndAlso
          qj.MaximumSize < m_JournalExpandLimit Then

        ' determine max rate of growth
        Dim JrnlSizeNeeded As Long = qj.MaximumSize + m_JournalExpandLimit
        If qj.AgeOldest.TotalDays > 0.25 Then
          JrnlSizeNeeded += CType(qj.JournalSize / qj.AgeOldest.TotalDays, Long)
          If JrnlSizeNeeded > 1000 * 1000 * 1000 Then JrnlSizeNeeded = 1000 * 1000 * 1000
        End If
        ExpandJournal(JrnlSizeNeeded, m_LastJrnlQuery)
        m_AllowExpand = False 'only allow one expand
        ' generate full scan because record size has changed
        GenerateScanForAllJobsOnVolume(qj.USNCurrentEnd, ScanReasons.JournalLastCheckPointOlderThanCurrentOldestJournalRecord)
      End If

      ' The first relation prepared sets the volume journal id, and the branches below overwrite
      ' it whenever the journal must be treated as new.
      If m_JournalId = 0 Then m_JournalId = qj.JournalId

      ' Branches are tested in order and at most one runs: no checkpoint, recreated root folder,
      ' zeroed start USN, changed journal id, start beyond the journal end, start at or before the
      ' oldest record, or too many bytes to read. Every case except the oldest-record one requests
      ' full scans from the current journal end. That case goes through AttemptedToReadOldUSN,
      ' which may grow the journal before scanning.
      If US.JournalId = 0 Then
        ' generate a full scan because we are starting a change
        ' journal for this root path
        m_JournalId = qj.JournalId

        Dim ScanReason As ScanReasons = ScanReasons.JournalFirstStarted
        ' Relations with the contents-check flag get a separate reason for their first scan.
        If (m_JrnlRoot.RelItem.Flags And RelationFlags.CheckContents) <> 0 Then ScanReason = ScanReasons.JournalFirstStartedForContentsCheck

        GenerateScanForAllJobsOnVolume(qj.USNCurrentEnd, ScanReason)

      ElseIf (m_JrnlRoot.RelItem.Flags And RelationFlags.RootPathRecreated) <> 0 Then
        ' The root folder was deleted and recreated, so start a new journal
        m_JournalId = qj.JournalId

        GenerateScanForAllJobsOnVolume(qj.USNCurrentEnd, ScanReasons.JournalFirstStarted)

      ElseIf US.StartUSN = 0 Then
        ' The journal was just started shortly after starting service
        ' In this case, we must do a full scan and then click the USN
        ' to now for the start file
        m_JournalId = qj.JournalId

        GenerateScanForAllJobsOnVolume(qj.USNCurrentEnd, ScanReasons.JournallingFirstCheckPoint)

      ElseIf US.JournalId <> qj.JournalId Then
        ' Journal for this volume was recreated
        m_JournalId = qj.JournalId

        GenerateScanForAllJobsOnVolume(qj.USNCurrentEnd, ScanReasons.JournalRestartedCheckpointLocationNoLongerValid)

      ElseIf US.StartUSN > qj.USNCurrentEnd Then
        ' Starting USN for job is greater that current end of journal
        ' This can only happen if a journal was restarted between shutting down
        ' the service and restarting the service and for some reason, we
        ' missed the restart of shutdown, but the journal ID was the same
        ' By rescanning, we make sure that we did not miss anything

        GenerateScanForAllJobsOnVolume(qj.USNCurrentEnd, ScanReasons.JournalRestartedAndSJournalIDWasTheSinceUsingCheckpoint)

      ElseIf US.StartUSN <= qj.FirstUSN Then
        ' Attempting to read USN older than the oldest values
        ' in the journal.
        AttemptedToReadOldUSN(US.StartUSN)

      ElseIf qj.USNCurrentEnd - US.StartUSN > US.MaxJrnlScanBytes Then
        ' A full scan will take less time than reading the jouranl
        If cSPI.cSPILog.LogIsActive Then _
          cSPI.cSPILog.InsertMsg($"{qj.USNCurrentEnd - US.StartUSN:n0} bytes of journal to read. MaxJrnlScanBytes={US.MaxJrnlScanBytes:n0}, trigging scan.", True, True)

        ' Going from last saved location to EOJ is longer than expected
        GenerateScanForAllJobsOnVolume(qj.USNCurrentEnd, ScanReasons.JournalReadSlowerThanFullScan)
      End If


      ' While any root scan is pending or active, every relation on the volume starts reading at
      ' the current journal end, so journal reading skips records older than that scan.
      If ScanManager.RootScanPendingOrActive() Then
        If cSPI.cSPILog.LogIsActive Then _
          cSPI.cSPILog.InsertMsg("Will read from the current journal location since a root scan is pending. ", True, True)

        Using New SPIMutexWait(cQueueMgr.LockJrnlQueues)
          For Each USNDict In m_USNstatusList.Values
            USNDict.JournalId = m_JournalId
            USNDict.StartUSN = qj.USNCurrentEnd
          Next
        End Using
      End If

      bOK = True

    Catch ex As Exception
      AssertDebugNotify(ex, SPI_Msg(ServiceSpiMsgNums.eFileIOErr_UnrecoverableVolumeInfoError), m_JrnlRoot.ComService.DisplayName(False), m_JrnlRoot.Path, True, MsgBoxStyle.Exclamation)
      Call InvalidateAllRootsOnVolume()

    Finally
      cSPI.SPIExit(PrepEnterExitLevel)
    End Try

    Return bOK
  End Function

  ''' <summary>
  ''' Flags every root on this volume, in every relation that has a status entry, as needing
  ''' invalidation. It then has cSyncWatch check all relations for invalid paths.
  ''' </summary>
  Private Sub InvalidateAllRootsOnVolume()

    Using New SPIMutexWait(cQueueMgr.LockJrnlQueues)
      For Each USNList In m_USNstatusList.Values
        Dim ji As JobItem = JobSet(USNList.RelIdx)

        If ji IsNot Nothing AndAlso ji.Roots IsNot Nothing Then
          For Each rt In ji.Roots.RootPathDictionary.Values
            If rt.Volume Is Me Then
              rt.InvalidateRequested = True
            End If
          Next
        End If
      Next
    End Using

    cSyncWatch.CheckAllRelationsForInvalidPaths()
  End Sub

  ''' <summary>
  ''' Default property returning a relation's start USN. The dictionary indexer throws
  ''' KeyNotFoundException if PrepChangeJournal has not yet created the entry.
  ''' </summary>
  Default Friend ReadOnly Property StartUSNforRelation(RelIdx As Integer) As Long
    Get
      Using New SPIMutexWait(cQueueMgr.LockJrnlQueues)
        StartUSNforRelation = m_USNstatusList(RelIdx).StartUSN
      End Using
    End Get
  End Property

  ''' <summary>
  ''' Begins journal reading for the volume after its relations have been prepared. The first pass
  ''' takes the highest journal id across relations and looks for a valid journaled root. The second
  ''' pass sets NextUSNtoRead to the lowest start USN among relations on that journal, then issues
  ''' the first read and logs a started event.
  ''' </summary>
  Public Sub StartChangeJournal()
    Dim StartChgEnterExitLevel As Integer
    Dim FoundEnabledRootPath As Boolean

    Try
      StartChgEnterExitLevel = cSPI.SPIEnter(ModuleName & ".StartChangeJournal")

      Using New SPIMutexWait(cQueueMgr.LockJrnlQueues)

        For Each VolumeUSN In m_USNstatusList
          With VolumeUSN.Value
            Dim JobItem As JobItem = JobSet(.RelIdx)
            If JobItem IsNot Nothing AndAlso JobItem.Roots IsNot Nothing Then

              If .JournalId > m_JournalId Then m_JournalId = .JournalId
              With JobItem
                ' In the service, every relation's roots are considered; in other run types, only
                ' the current job's roots are.
                If SyncObjType = SPIEnums.SyncObjectTypes.Service OrElse JobSet(VolumeUSN.Value.RelIdx) Is CurJobItem Then
                  For Each RootPath As RootPathItem In .Roots.RootPathDictionary.Values
                    If RootPath.Volume Is Me AndAlso
                                    (RootPath.UseChangeJournal) Then
                      If RootPath.IsValid Then
                        FoundEnabledRootPath = True
                        m_JrnlRoot = RootPath
                      Else
                        cSPI.cSPILog.InsertMsg($"Unable to start Change Journal because the root path is offline. Path={RootPath(False)}", True, True)
                      End If
                    End If
                  Next
                End If
              End With

            End If
          End With
        Next

        If Not FoundEnabledRootPath Then
          cSPI.cSPILog.InsertMsg("No valid root path was found on volume. ", True, True)
          Exit Sub
        End If

        ' Zero doubles as not set yet, so a relation with StartUSN 0 is replaced by the next one.
        ' Example: start USNs 0x500 and 0x300 give NextUSNtoRead 0x300.
        NextUSNtoRead = 0
        For Each VolumeUSN In m_USNstatusList
          With VolumeUSN.Value
            Dim JobItem As JobItem = JobSet(.RelIdx)
            If JobItem IsNot Nothing AndAlso JobItem.Roots IsNot Nothing Then
              If .JournalId = m_JournalId Then
                If .StartUSN < NextUSNtoRead OrElse NextUSNtoRead = 0 Then
                  NextUSNtoRead = .StartUSN
                  If (DateTime.UtcNow - .LastAltered).TotalDays > 8 Then
                    m_AllowExpand = False
                  End If
                End If
              End If
            End If
          End With
        Next
      End Using

      cSPI.cSPILog.InsertMsg($"Starting JournalId=0x{m_JournalId:x}, NextUSNtoRead=0x{NextUSNtoRead:x}", True, True)

      ' Forcing NeedJournalRead makes ReadChangeJournal send the request, and the second argument
      ' makes it start from NextUSNtoRead rather than 0.
      NeedJournalRead = True
      ReadChangeJournal(False, True)

      If m_LastJrnlQuery IsNot Nothing AndAlso m_LastJrnlQuery.JournalSize > 0 Then
        ' Substring(0, 1) takes the drive letter, so "C:\" appears as "C:" in the message.
        Dim msg As String = $"Change Journal Started on [{m_JrnlRoot.ComService.DisplayName(False)}]{m_DrivePath.Substring(0, 1)}:, " &
                $"Journal Area Size={cSPI.SPI_ByteCountToString(m_LastJrnlQuery.JournalSize)}, " &
                $"Bytes to Read={cSPI.SPI_ByteCountToString(m_LastJrnlQuery.USNCurrentEnd - NextUSNtoRead)}, " &
                $"Maximum Size={cSPI.SPI_ByteCountToString(m_LastJrnlQuery.MaximumSize)} "

        If m_LastJrnlQuery.AgeOldest.TotalSeconds > 0 Then
          msg &= $", Age of oldest entry={TimeSpanDisplay(m_LastJrnlQuery.AgeOldest, False, False)}"
        End If

        cSyncCommon.LogEvent(EventSeverity.Information, EventCategory.File_MonitorService, msg, , m_DrivePath, True,
                             m_JrnlRoot.ComService.DisplayName(False), False, 0, 0, m_JrnlRoot.RelItem.RelationId, False, True,
                             Nothing, m_JrnlRoot.RootPathId, 0,
                             String.Format("{0}{1}", m_JrnlRoot.ComService.DisplayName(True), m_DrivePath))
      End If


    Catch ex As Exception
      AssertDebugNotify(ex, SPI_Msg(ServiceSpiMsgNums.eFileIOErr_UnrecoverableVolumeInfoError), m_JrnlRoot.ComService.DisplayName(False), m_JrnlRoot.Path, True, MsgBoxStyle.Exclamation)
      Call InvalidateAllRootsOnVolume()

    Finally
      cSPI.SPIExit(StartChgEnterExitLevel)
    End Try
  End Sub

  ''' <summary>
  ''' Example: ServerId 7 and path "C:\" give "7.C:\". It is passed with the relation index when
  ''' asking the queue manager about older queued journal work.
  ''' </summary>
  Public ReadOnly Property VolumeKey As String
    Get
      Dim sServerID As String = CStr(m_Server.ServerId)
      Return sServerID & "." & m_DrivePath
    End Get
  End Property

  ''' <summary>
  ''' Sends a GetJournalMonitor request when a read is needed or when the stop point is being reset.
  ''' ResetStopAtCurLocation moves the stop USN to the current journal end. UseNextUSNtoRead starts
  ''' from NextUSNtoRead instead of 0. NeedJournalRead becomes False on success and stays True after
  ''' an old-USN or journal-category error, so a later call retries.
  ''' </summary>
  Public Sub ReadChangeJournal(Optional ResetStopAtCurLocation As Boolean = False, Optional UseNextUSNtoRead As Boolean = False)

    If NeedJournalRead OrElse ResetStopAtCurLocation Then
      Dim ReadChgJrnlEnterExitLevel As Integer

      Try
        ReadChgJrnlEnterExitLevel = cSPI.SPIEnter(ModuleName & ".ReadChangeJournal")

        If ResetStopAtCurLocation Then
          m_LastJrnlQuery = JrnlQueryJournal(m_JrnlRoot.ComService, m_DrivePath, ReturnAgeOldest:=False)

          If m_LastJrnlQuery.ExData IsNot Nothing Then _
            Throw m_LastJrnlQuery.ExData.CreateSPIException(cSPI)

          If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg(
            $"StopJournalUSN is being updated from 0x{m_StopJournalUSN:x} to 0x{m_LastJrnlQuery.USNCurrentEnd:x}.", True, True)

          ' If the previous stop point was already reached, reading resumes at that old stop, so
          ' only records between the old and new stop points are requested.
          If StopJrnlUSNReached AndAlso m_StopJournalUSN <> Long.MaxValue Then
            NextUSNtoRead = m_StopJournalUSN
            UseNextUSNtoRead = True
          End If

          m_StopJournalUSN = m_LastJrnlQuery.USNCurrentEnd
          m_StopJournalUSNReached = False
        End If

        If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg(
          $"NextUSNtoRead=0x{NextUSNtoRead:x}, StopJournalUSN=0x{m_StopJournalUSN:x}", True, True)

        Dim Request As New RequestMonitor
        With Request
          .RequestId = Guid.NewGuid()
          .Flags = 0
          .JobDisplayId = ServiceSet.JobDisplayId
          .JobId = ServiceSet.JobId
          .RelationId = m_JrnlRoot.RelItem.RelationId
          .RequestType = RequestMonitor.RequestTypes.GetJournalMonitor
          .RootIndex = m_JrnlRoot.RootIndex
          .RootPath = m_DrivePath
          .Rules = Nothing
          .StartJournalId = m_JournalId
          ' StartUSN 0 is sent unless the caller asked for NextUSNtoRead.
          .StartUSN = If(UseNextUSNtoRead, NextUSNtoRead, 0)
          .StopUSN = StopJournalUSN

          ' Large jobs ask for a reduced USN queue. That applies above 1,000,000 files scanned now
          ' or last time, or when the last full scan took more than 3 * 3600 = 10,800 seconds.
          If cProgress.CurrentJobStatistics.FilesScanned > 1000000 OrElse m_JrnlRoot.RelItem.LastNumScanned > 1000000 OrElse
                        m_JrnlRoot.RelItem.LastFullScanDuration > 3 * 3600 Then .Flags = .Flags Or RequestMonitor.RequestFlags.UseReducedUSNQueueSize
        End With

        m_PreparingJournal = False
        Dim EmptyFailResp As ResponseToRequest = JrnlMonRequest(m_JrnlRoot.ComService, Request)
        ' A Nothing response ends the call without changing NeedJournalRead.
        If EmptyFailResp Is Nothing Then Exit Sub

        If EmptyFailResp.ExData IsNot Nothing Then
          Dim spiEx As SPIException = EmptyFailResp.ExData.CreateSPIException(cSPI)
          ' The old-USN error and any journal-category setup error both go through
          ' AttemptedToReadOldUSN, which requests full scans, and both leave the read pending. Any
          ' other error is rethrown into the catch below, which invalidates the volume's roots.
          If Math.Abs(spiEx.ErrNumber) = 1181 Then ' attempt to read a USN older than oldest in system
            AttemptedToReadOldUSN(If(UseNextUSNtoRead, NextUSNtoRead, 0))
            NeedJournalRead = True
          ElseIf spiEx.EventCategory = EventCategory.File_Journal Then
            ' An error occured setting up the monitor, recreate the database to be safe.
            AttemptedToReadOldUSN(If(UseNextUSNtoRead, NextUSNtoRead, 0))
            NeedJournalRead = True
          Else
            Throw spiEx
          End If
        Else
          NeedJournalRead = False
        End If

      Catch ex As Exception
        AssertDebugNotify(ex, SPI_Msg(ServiceSpiMsgNums.eFileIOErr_UnrecoverableJournalError), m_JrnlRoot.ComService.DisplayName(False), m_JrnlRoot.Path, True, MsgBoxStyle.Exclamation)
        Call InvalidateAllRootsOnVolume()

      Finally
        m_PreparingJournal = False
        cSPI.SPIExit(ReadChgJrnlEnterExitLevel)
      End Try
    End If
  End Sub

  ''' <summary>
  ''' Handles a start USN older than the journal's oldest record. It may grow the journal once so
  ''' later reads fit, then requests full scans for every relation from the current end. A failure
  ''' of the query or of the scan requests marks the journal root for invalidation as a connection
  ''' loss.
  ''' </summary>
  Private Sub AttemptedToReadOldUSN(AttemptedUSN As Long)
    Dim OldUsnEnterExitLevel As Integer

    Try
      OldUsnEnterExitLevel = cSPI.SPIEnter(ModuleName & ".AttemptedToReadOldUSN")

      Dim qj As ResponseQueryJournal = JrnlQueryJournal(m_JrnlRoot.ComService, m_DrivePath, ReturnAgeOldest:=True)

      If qj.ExData IsNot Nothing Then _
        Throw qj.ExData.CreateSPIException(cSPI)

      ' Growth happens only for a real USN, while still allowed, when the oldest record is under 8
      ' days old and less than 128 MiB of room is left. The target is the distance still to read,
      ' capped at maximum + 128 MiB + three days of growth, and it is applied only if it exceeds
      ' the current maximum. Example: maximum 67,108,864, 60,000,000 used, age 1 day gives a cap
      ' of 381,326,592, so a 300,000,000 byte distance grows the journal to 300,000,000.
      If AttemptedUSN > 0 AndAlso m_AllowExpand Then
        If qj.AgeOldest.TotalDays < 8 AndAlso qj.MaximumSize - qj.JournalSize < m_JournalExpandLimit Then
          Dim JrnlBytesToRead As Long = qj.USNCurrentEnd - AttemptedUSN
          Dim JrnlSizeNeeded As Long = qj.MaximumSize + m_JournalExpandLimit
          If qj.AgeOldest.TotalDays > 0.25 Then
            JrnlSizeNeeded += CType(qj.JournalSize / qj.AgeOldest.TotalDays, Long) * 3
          End If
          If JrnlBytesToRead > JrnlSizeNeeded Then JrnlBytesToRead = JrnlSizeNeeded
          If JrnlBytesToRead > qj.MaximumSize Then
            ExpandJournal(JrnlBytesToRead, qj)
            m_AllowExpand = False
          End If
        End If
      End If
      GenerateScanForAllJobsOnVolume(qj.USNCurrentEnd, ScanReasons.JournalLastCheckPointOlderThanCurrentOldestJournalRecord)

    Catch ex As Exception
      cSyncCommon.DebugNotify(ex, String.Format(SPI_Msg(ServiceSpiMsgNums.eServiceFileIOError), m_JrnlRoot.ComService.DisplayName(False), m_JrnlRoot.Path), MsgBoxStyle.Critical)
      m_JrnlRoot.InvalidateForConnectionLoss = True

    Finally
      cSPI.SPIExit(OldUsnEnterExitLevel)
    End Try
  End Sub

  ''' <summary>
  ''' Asks the journal monitor to resize the journal to the rounded size. Failures of the request
  ''' itself are logged as events and not rethrown. Only failures outside that inner block
  ''' propagate.
  ''' </summary>
  Private Sub ExpandJournal(JrnlSizeNeeded As Long, QueryJournal As ResponseQueryJournal)
    Dim EnterExitLevel As Integer

    Try
      ' The rounding below always adds one 2 MiB block before truncating. So 3,000,000 becomes
      ' 4,194,304, and an exact 2,097,152 also becomes 4,194,304.
      EnterExitLevel = cSPI.SPIEnter(ModuleName & ".ExpandJournal")

      ' grow journal in block of 2 megabytes
      JrnlSizeNeeded = ((JrnlSizeNeeded + 2097152) \ 2097152) * 2097152

      If cSPI.cSPILog.LogIsActive Then _
        cSPI.cSPILog.InsertMsg($"Journal size is being increased from {QueryJournal.MaximumSize:n0} to {JrnlSizeNeeded:n0}, UnusedSize={QueryJournal.MaximumSize - QueryJournal.JournalSize:n0}. ", True, True)

      Try
        Dim Request As New RequestMonitor
        With Request
          .RequestId = Guid.NewGuid()
          .Flags = 0
          .JobDisplayId = ServiceSet.JobDisplayId
          .JobId = ServiceSet.JobId
          ' The request is not tied to a relation or a read range, so RelationId, StartUSN and
          ' StopUSN are 0 and only MaxJournalSize matters.
          .RelationId = 0
          .RequestType = RequestMonitor.RequestTypes.JournalResize
          .RootIndex = m_JrnlRoot.RootIndex
          .RootPath = m_JrnlRoot.Path
          .Rules = Nothing
          .StartJournalId = m_JournalId
          .StartUSN = 0
          .StopUSN = 0
          .MaxJournalSize = JrnlSizeNeeded
        End With
        Dim JrnlResp As ResponseToRequest = JrnlMonRequest(m_JrnlRoot.ComService, Request)
        If JrnlResp Is Nothing Then Exit Sub

        ' Exception data in the response becomes a resize-category error event. With no exception
        ' data the resize is logged with the old maximum and the requested size.
        If JrnlResp.ExData IsNot Nothing Then
          Dim ex As SPIException = JrnlResp.ExData.CreateSPIException(cSPI)
          ex.EventSeverity = EventSeverity.Error
          ex.EventCategory = EventCategory.File_JournalResize
          ex.SetMessage(SPI_Msg(ServiceSpiMsgNums.eFileIOError_MonRequestFailed) & SPIException.SPI_ExceptionMessage(ex))
          cSyncCommon.LogEvent(ex, m_JrnlRoot.ComServiceName, m_JrnlRoot.Path, False, 0, 0, m_JrnlRoot.RelItem.RelationId,
                     Guid.Empty, m_JrnlRoot.RootPathId, 0,
                     String.Format("{0}{1}", m_JrnlRoot.ComService.DisplayName(True), m_JrnlRoot.Path),
                     AlertFilter_FilterTypes.VolumeError)
        Else
          cSPI.SPI_ErrClear()
          cSyncCommon.LogEvent(EventSeverity.Error, EventCategory.File_Journal,
                     String.Format(SPI_Msg(ServiceSpiMsgNums.eFileIOError_JournalResized),
                                   cSPI.SPI_FormatByteCount(QueryJournal.MaximumSize, False, False, False),
                                   cSPI.SPI_FormatByteCount(Request.MaxJournalSize, False, False, False)),
                     , m_JrnlRoot.Path, False, m_JrnlRoot.ComServiceName, False, 0, 0, m_JrnlRoot.RelItem.RelationId, False, True,
                     Nothing, m_JrnlRoot.RootPathId, 0,
                     String.Format("{0}{1}", m_JrnlRoot.ComService.DisplayName(True), m_JrnlRoot.Path),
                     AlertFilter_FilterTypes.VolumeError)
        End If
      Catch ex As Exception
        ' Exceptions from sending the request are attached and logged as a fatal monitor-request
        ' event instead of propagating.
        cSPI.SPI_ErrAttach(0, "", False, DLLErrorCode:=-1, AddToSaved:=False, Exception:=ex, Suffix:="")
        cSyncCommon.LogEvent(EventSeverity.Fatal, EventCategory.File_JournalResize,
                   SPI_Msg(ServiceSpiMsgNums.eFileIOError_MonRequestFailed), , m_JrnlRoot.Path, False, m_JrnlRoot.ComServiceName,
                   False, 0, 0, m_JrnlRoot.RelItem.RelationId, False, True, Nothing, m_JrnlRoot.RootPathId, 0,
                   String.Format("{0}{1}", m_JrnlRoot.ComService.DisplayName(True), m_JrnlRoot.Path),
                   AlertFilter_FilterTypes.MonitorError)
      End Try

    Catch ex As Exception
      SPI_AssertErrAttach(ex)
      Throw

    Finally
      cSPI.SPIExit(EnterExitLevel)
    End Try
  End Sub

  ''' <summary>
  ''' Runs only with two or more relations on the volume. It drains each relation's waiting
  ''' completions, then lifts any start USN below the highest start USN up to it, unless the queue
  ''' still holds older journal work for that relation. Example: start USNs 0x1000 and 0x4000, with
  ''' no older work queued, both become 0x4000.
  ''' </summary>
  Public Sub UpdateCheckpointsForIdle()

    Dim UpdateEnterExitLevel As Integer
    Try
      UpdateEnterExitLevel = cSPI.SPIEnter(ModuleName & ".UpdateCheckpointsForIdle")

      Dim MaxUSN As Long

      Using New SPIMutexWait(cQueueMgr.LockJrnlQueues)
        If m_USNstatusList.Count <= 1 Then Exit Sub

        For Each US In m_USNstatusList
          With US.Value
            Dim ji As JobItem = JobSet(.RelIdx)
            If ji IsNot Nothing AndAlso ji.Roots IsNot Nothing Then
              ProcessCompletedUSNs(.RelIdx)

              If .StartUSN > MaxUSN Then MaxUSN = .StartUSN
            End If
          End With
        Next

        For Each US In m_USNstatusList
          With US.Value
            Dim ji As JobItem = JobSet(.RelIdx)
            If ji IsNot Nothing AndAlso ji.Roots IsNot Nothing AndAlso
                            .StartUSN < MaxUSN AndAlso Not cQueueMgr.JrnlWorkHasOlderUSN(.RelIdx, Me.VolumeKey, MaxUSN) Then
              .StartUSN = MaxUSN
            End If
          End With
        Next

      End Using
    Catch ex As Exception
      SPI_AssertErrAttach(ex)
      Throw
    Finally
      cSPI.SPIExit(UpdateEnterExitLevel)
    End Try
  End Sub
#End Region

  ''' <summary>
  ''' Writes a relation's to-checkpoint USN to RootCheckpoints for each valid monitored root on this
  ''' volume. It does nothing in ViewDiff, Preview, PreviewFilter or Synchronize modes, or once the
  ''' sync is stopping. It also skips relations with no journal id or with an offline root, and does
  ''' nothing when the journal id and USN match what was last written.
  ''' </summary>
  Public Sub CkptChangeJournal(RelIdx As Integer)

    Dim CkptEnterExitLevel As Integer

    If SyncRunMode <> SyncRunModes.ViewDiff AndAlso cSyncCommon.SyncStatus < SyncStsTypes.Stopping Then

      Try
        CkptEnterExitLevel = cSPI.SPIEnter(ModuleName & ".CkptChangeJournal")

        If SyncRunMode = SyncRunModes.Preview OrElse
         SyncRunMode = SyncRunModes.PreviewFilter OrElse
         SyncRunMode = SyncRunModes.ViewDiff OrElse
         SyncRunMode = SyncRunModes.Synchronize Then

          If cSPI.cSPILog.LogIsActive Then _
            cSPI.cSPILog.InsertMsg(
              $"Cannot checkpoint SyncRunMode={SyncRunMode}", True, True)

          Exit Sub
        End If

        Dim US As USNStatus = Nothing
        Using New SPIMutexWait(cQueueMgr.LockJrnlQueues)
          If Not m_USNstatusList.TryGetValue(RelIdx, US) Then
            cSPI.cSPILog.InsertMsg(
              $"Failed to find USNStatus for RelIdx={RelIdx}. ", True, True)

            Exit Sub
          End If
        End Using

        With US
          Dim JobItem As JobItem = JobSet(.RelIdx)

          If JobItem Is Nothing OrElse JobItem.Roots Is Nothing Then Exit Sub

          If .JournalId <= 0 Then
            cSPI.cSPILog.InsertMsg(String.Format("Skipping checkpoint for RelIdx={0} because JournalId=0. ", RelIdx), True, True)

            Exit Sub
          End If

          ' start any path checkpoints on this volume that were delayed
          ProcessCompletedUSNs(RelIdx)

          ' A valid-path count below the dictionary count means some root is offline. Skipping
          ' keeps the saved point unchanged until all roots are valid.
          If JobSet(RelIdx).Roots.RootPathDictionary.Count <> JobSet(RelIdx).Roots.NumValidPaths Then
            cSPI.cSPILog.InsertMsg(String.Format("Skipping checkpoint for RelIdx={0} because a root path is offline. ", RelIdx), True, True)

            Exit Sub
          End If

          ' Event times earlier than DBDateZero are raised to it before being stored.
          If US.USNEventTime < DBDateZero Then US.USNEventTime = DBDateZero
          If .JournalId = .CheckpointedJournalId AndAlso .USNtoCheckpoint = .CheckpointedUSN Then Exit Sub

          Dim RootPaths = From r As RootPathItem In JobItem.Roots.RootPathDictionary.Values
                          Where r.Volume Is Me AndAlso r.IsValid AndAlso r.MonitorDir

          Dim lstRootPaths As List(Of RootPathItem) = RootPaths.Select(Function(r) r).ToList
          If lstRootPaths.Count = 0 Then Exit Sub

          ' Every monitored root on the volume gets the same journal id, event time and USN. Rows
          ' are inserted or updated in one context and saved together by the single SaveChanges
          ' after the loop.
          Using db = cSyncDBAccess.CreateDBContext(IsolationLevel.ReadCommitted, 0, False)
            For Each RootPath As RootPathItem In lstRootPaths
              Dim RootChkPt As RootCheckpoint = EntityHelper.ExecuteLinqQuery(Of RootCheckpoint)(
                Function() db.RootCheckpoints.Where(Function(r) r.RootPathId = RootPath.RootPathId).Select(Function(r) r).
                  FirstOrDefault, "CheckpointRow")

              If RootChkPt Is Nothing Then
                RootChkPt = New RootCheckpoint() With
                        {
                          .Flags = 0,
                          .JournalId = US.JournalId,
                          .LastJournalEventTime = US.USNEventTime,
                          .RootPathId = RootPath.RootPathId,
                          .USNCheckpoint = US.USNtoCheckpoint
                        }

                If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg("Adding: " & RootChkPt.ToString, True, True)
                db.RootCheckpoints.Add(RootChkPt)
              Else
                RootChkPt.JournalId = .JournalId
                RootChkPt.LastJournalEventTime = US.USNEventTime
                RootChkPt.USNCheckpoint = .USNtoCheckpoint
                If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg("Updating: " & RootChkPt.ToString, True, True)
              End If
              .CheckpointedJournalId = RootChkPt.JournalId
              .CheckpointedUSN = RootChkPt.USNCheckpoint
            Next

            cSyncDBAccess.SaveChanges(db)
          End Using
        End With

      Catch ex As Exception
        SPI_AssertErrAttach(ex)
        Throw

      Finally
        cSPI.SPIExit(CkptEnterExitLevel)
      End Try
    End If
  End Sub

  ''' <summary>
  ''' Writes the relation's to-checkpoint USN to every valid monitored root on this volume after a
  ''' preview completes. Unlike CkptChangeJournal, it has no run-mode, offline-root or
  ''' unchanged-value checks. It skips relations with no status entry, no roots, a to-checkpoint USN
  ''' of 0, or a journal id of 0 or less.
  ''' </summary>
  Public Sub CheckpointFromPreviewComplete(RelIdx As Integer)

    Dim CkptEnterExitLevel As Integer
    Try
      CkptEnterExitLevel = cSPI.SPIEnter(ModuleName & ".CheckpointFromPreviewComplete")

      Dim US As USNStatus = Nothing
      Using New SPIMutexWait(cQueueMgr.LockJrnlQueues)
        If Not m_USNstatusList.TryGetValue(RelIdx, US) Then
          cSPI.cSPILog.InsertMsg(
            $"Failed to find USNStatus for RelIdx={RelIdx}. ", True, True)

          Exit Sub
        End If
      End Using

      With US

        Dim JobItem As JobItem = JobSet(.RelIdx)
        If JobItem Is Nothing OrElse JobItem.Roots Is Nothing Then
          Exit Sub
        End If

        If .USNtoCheckpoint = 0 Then
          cSPI.cSPILog.InsertMsg($"No saved journal USN for RelIdx={RelIdx}. ", True, True)
          Exit Sub
        End If

        If .JournalId <= 0 Then
          cSPI.cSPILog.InsertMsg($"Skipping checkpoint for RelIdx={RelIdx} because JournalId=0. ", True, True)
          Exit Sub
        End If

        Using db = cSyncDBAccess.CreateDBContext(IsolationLevel.ReadCommitted, 0, False)
          For Each RootPath As RootPathItem In JobItem.Roots.RootPathDictionary.Values
            If RootPath.Volume Is Me AndAlso
               RootPath.IsValid AndAlso
               RootPath.MonitorDir Then

              Dim RootChkPt As RootCheckpoint = EntityHelper.ExecuteLinqQuery(Of RootCheckpoint)(
                 Function() db.RootCheckpoints.Where(Function(r) r.RootPathId = RootPath.RootPathId).Select(Function(r) r).
                 FirstOrDefault, "CheckpointRow")

              If RootChkPt Is Nothing Then
                RootChkPt = New RootCheckpoint() With
                 {
                   .Flags = 0,
                   .JournalId = US.JournalId,
                   .LastJournalEventTime = US.USNEventTime,
                   .RootPathId = RootPath.RootPathId,
                   .USNCheckpoint = US.USNtoCheckpoint
                 }

                If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg("Adding: " & RootChkPt.ToString, True, True)
                db.RootCheckpoints.Add(RootChkPt)
              Else
                RootChkPt.JournalId = .JournalId
                RootChkPt.LastJournalEventTime = .USNEventTime
                RootChkPt.USNCheckpoint = .USNtoCheckpoint
                If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg("Updating: " & RootChkPt.ToString, True, True)
              End If
              .CheckpointedJournalId = RootChkPt.JournalId
              .CheckpointedUSN = RootChkPt.USNCheckpoint
            End If
          Next

          cSyncDBAccess.SaveChanges(db)
        End Using
      End With

    Catch ex As Exception
      SPI_AssertErrAttach(ex)
      Throw

    Finally
      cSPI.SPIExit(CkptEnterExitLevel)
    End Try
  End Sub

#Region "Attach, Copy and Init Volume"

  ''' <summary>
  ''' Binds the volume to a root path: builds the volume data and module name, then calls Refresh.
  ''' FTP roots get fixed "INET"/"FTP" data and skip Refresh. On failure, the volume data is reset
  ''' to a bare record for the path and Initialized stays False. Unless CanRecover is True, an
  ''' invalid-volume error is then raised.
  ''' </summary>
  Public Function Attach(ByRef clsRootPath As RootPathItem, Optional ByRef CanRecover As Boolean = False) As Boolean
    Dim AttachEnterExitLevel As Integer
    Dim OK As Boolean = False

    Try
      ' Initialized is set True just before Refresh, because Refresh calls Validate. The Finally
      ' then sets it to the final result.
      Initialized = False
      m_JrnlRoot = clsRootPath

      ' Do not copy all of the properties - THIS CAUSES AN ERROR IN COM+
      ' use the properties
      m_DrvInfo = New SPIVolumeInfoData
      ' The drive or share is upper-cased, so the same drive named in different case gives the
      ' same path and VolumeKey.
      m_DrivePath = cSPI.SPI_BackslashAtEnd(clsRootPath.RootPathInfo.DriveOrShare.ToUpperInvariant(), "\")
      m_DrvInfo.Path = m_DrivePath
      m_IsFTP = clsRootPath.RootPathInfo.IsFTP
      m_Server = clsRootPath.Server
      m_DrvInfo.RequiredPrivileges = m_Server.PrivilegesNeeded
      m_DrvInfo.ServerName = m_Server.ServerName
      m_DrvInfo.AgentReg1 = clsRootPath.PathUserId
      m_DrvInfo.AgentReg2 = clsRootPath.PathPassword

      ' Example: server "SRV1" on "C:\" gives "VolumeInfo{SRV1 C:\}". The bracketed ComService
      ' display name is inserted only when the service's server name differs from the root's
      ' server.
      ModuleName = "VolumeInfo{"
      If clsRootPath.ComService IsNot Nothing AndAlso clsRootPath.ComService.ComServerNameUpper <> m_Server.ServerName.ToUpperInvariant() Then
        ModuleName &= "[" & clsRootPath.ComService.DisplayName(False) & "]"
      End If
      ModuleName &= m_Server.ServerName & " " & m_DrivePath & "}"

      AttachEnterExitLevel = cSPI.SPIEnter(ModuleName & ".Attach")

      If clsRootPath.IsFtp Then
        m_DrvInfo.VolumeName = "INET"
        m_DrvInfo.FileSystemType = "FTP"
        OK = True
        HasVolumeInfo = True
        ' Exit Try still runs the Finally, which sets Initialized from OK.
        Exit Try
      End If

      If m_Server.IsNFSServer Then m_SkipVolumeInfo = True

      Initialized = True
      Refresh(clsRootPath.Validated, clsRootPath)

      cSPI.SPI_ErrClear()
      OK = True
    Catch ex As Exception
      SPI_AssertErrAttach(ex)
    Finally
      Initialized = OK
      If Not OK Then
        m_DrvInfo = New SPIVolumeInfoData
        m_DrvInfo.Path = m_DrivePath
        m_DrvInfo.AgentReg1 = clsRootPath.PathUserId
        m_DrvInfo.AgentReg2 = clsRootPath.PathPassword
        If m_Server IsNot Nothing Then
          m_DrvInfo.RequiredPrivileges = m_Server.PrivilegesNeeded
          m_DrvInfo.ServerName = m_Server.ServerName
        End If
        If Not CanRecover Then
          SPI_ApiRaise(cSPI.MELRADEXErr_Number, SPI_Msg(ServiceSpiMsgNums.eFileIO_InvalidVolumeInfo, clsRootPath.RootPathInfo.DriveOrShare(False)), "", True)
        End If
      End If
      cSPI.SPIExit(AttachEnterExitLevel)
    End Try

    Return OK
  End Function

#End Region

#Region "Disk Properties"

  ReadOnly Property VolumeName() As String
    Get
      Validate()
      VolumeName = m_DrvInfo.VolumeName
    End Get
  End Property

  ''' <summary>
  ''' DriveType is the one volume property here read without Validate, so it returns the stored
  ''' value even before Attach succeeds.
  ''' </summary>
  ReadOnly Property DriveType() As SPIEnums.DriveTypes
    Get
      DriveType = m_DrvInfo.DriveType
    End Get
  End Property

  ReadOnly Property FileSystemType() As String
    Get
      Validate()
      FileSystemType = m_DrvInfo.FileSystemType
    End Get
  End Property

  ReadOnly Property SerialNumber() As Integer
    Get
      Validate()
      SerialNumber = m_DrvInfo.SerialNumber
    End Get
  End Property

  ReadOnly Property MaxNameLength() As Short
    Get
      Validate()
      MaxNameLength = CType(m_DrvInfo.MaxNameLength, Short)
    End Get
  End Property

  ''' <summary>
  ''' The bit values match the Windows file system flags returned with volume information. The
  ''' properties below test them against m_DrvInfo.Flags.
  ''' </summary>
  Private Enum VolumeFlags
    FILE_CASE_SENSITIVE_SEARCH = &H1&
    FILE_CASE_PRESERVED_NAMES = &H2
    FILE_UNICODE_ON_DISK = &H4
    FILE_PERSISTENT_ACLS = &H8

    FILE_FILE_COMPRESSION = &H10
    FILE_VOLUME_QUOTAS = &H20
    FILE_SUPPORTS_SPARSE_FILES = &H40
    FILE_SUPPORTS_REPARSE_POINTS = &H80
    FILE_SUPPORTS_REMOTE_STORAGE = &H100


    FILE_VOLUME_IS_COMPRESSED = &H8000&

    FILE_SUPPORTS_OBJECT_IDS = &H10000
    FILE_SUPPORTS_ENCRYPTION = &H20000
    FILE_NAMED_STREAMS = &H40000
  End Enum

  ReadOnly Property CasePreserved() As Boolean
    Get
      Validate()
      CasePreserved = (m_DrvInfo.Flags And VolumeFlags.FILE_CASE_PRESERVED_NAMES) <> 0
    End Get
  End Property

  ReadOnly Property CaseSensitive() As Boolean
    Get
      Validate()
      CaseSensitive = (m_DrvInfo.Flags And VolumeFlags.FILE_CASE_SENSITIVE_SEARCH) <> 0
    End Get
  End Property

  ReadOnly Property UnicodeOnDisk() As Boolean
    Get
      Validate()
      UnicodeOnDisk = (m_DrvInfo.Flags And VolumeFlags.FILE_UNICODE_ON_DISK) <> 0
    End Get
  End Property

  ReadOnly Property PersistentACLs() As Boolean
    Get
      Validate()
      PersistentACLs = (m_DrvInfo.Flags And VolumeFlags.FILE_PERSISTENT_ACLS) <> 0
    End Get
  End Property

  ReadOnly Property Compression() As Boolean
    Get
      Validate()
      Compression = (m_DrvInfo.Flags And VolumeFlags.FILE_FILE_COMPRESSION) <> 0
    End Get
  End Property

  ReadOnly Property IsCompressed() As Boolean
    Get
      Validate()
      IsCompressed = (m_DrvInfo.Flags And VolumeFlags.FILE_VOLUME_IS_COMPRESSED) <> 0
    End Get
  End Property

  ReadOnly Property Streams() As Boolean
    Get
      Validate()
      Streams = (m_DrvInfo.Flags And VolumeFlags.FILE_NAMED_STREAMS) <> 0
    End Get
  End Property

  ReadOnly Property Encryption() As Boolean
    Get
      Validate()
      Encryption = (m_DrvInfo.Flags And VolumeFlags.FILE_SUPPORTS_ENCRYPTION) <> 0
    End Get
  End Property

#End Region


  ReadOnly Property DrivePath() As String
    Get
      Validate()
      DrivePath = m_DrivePath
    End Get
  End Property

  ''' <summary>
  ''' Refresh stores Long.MaxValue when free space is 0 or unavailable, so unknown space reads as
  ''' unlimited.
  ''' </summary>
  ReadOnly Property SpaceAvail() As Decimal
    Get
      Validate()
      SpaceAvail = m_DrvInfo.FreeBytesAvailable
    End Get
  End Property

  ''' <summary>
  ''' Reloads volume data for a root and recomputes backup permissions and server privileges. FTP,
  ''' unvalidated paths and NFS servers get placeholder data; otherwise the root's ComService is
  ''' queried. Any failure is logged as a volume-error event, the data is reset to placeholder
  ''' values and backup access is turned off, without rethrowing.
  ''' </summary>
  Public Sub Refresh(PathValidated As Boolean, clsRootPath As RootPathItem)

    Dim RefreshEnterExitLevel As Integer

    Try
      RefreshEnterExitLevel = cSPI.SPIEnter(ModuleName & ".Refresh")

      Validate()
      If m_IsFTP OrElse Not PathValidated OrElse m_SkipVolumeInfo Then
        ' FTP does not have volume information
        m_DrvInfo = New SPIVolumeInfoData
        m_DrvInfo.Path = m_DrivePath
        m_DrvInfo.FreeBytesAvailable = Long.MaxValue
        m_DrvInfo.TotalNumberOfFreeBytes = Long.MaxValue

        m_DrvInfo.AgentReg1 = clsRootPath.PathUserId
        m_DrvInfo.AgentReg2 = clsRootPath.PathPassword
        m_DrvInfo.MaxNameLength = 260

        AllowBackupRead = False
        AllowBackupWrite = False

        ' Only FTP and NFS count as having volume data here, so an unvalidated path leaves
        ' HasVolumeInfo False.
        HasVolumeInfo = m_IsFTP Or m_SkipVolumeInfo
      Else
        Dim VolGetError As SPIException = Nothing
        m_DrvInfo = m_JrnlRoot.ComService.GetVolumeInfo(m_DrvInfo, clsRootPath.AgentServer.AgentReg1S,
          clsRootPath.AgentServer.AgentReg2S, VolGetError)

        If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg(m_DrvInfo.ToString, True, True)
        If VolGetError IsNot Nothing Then Throw VolGetError

        ' A free-space reading of 0 is treated as unknown and stored as Long.MaxValue.
        If m_DrvInfo.FreeBytesAvailable = 0 Then
          m_DrvInfo.FreeBytesAvailable = Long.MaxValue
          m_DrvInfo.TotalNumberOfFreeBytes = Long.MaxValue
        End If

        Select Case m_DrvInfo.ErrorCode
          Case 0
            HasVolumeInfo = True
          Case Else
            HasVolumeInfo = False
            ' Access denied or a sharing violation still counts as having volume data. The volume
            ' is then assumed to be NTFS with named streams, which turns backup read and write on
            ' below. Any other nonzero code is raised into the catch.
            If m_DrvInfo.ErrorCode = APIErrors.ERROR_ACCESS_DENIED OrElse
                           m_DrvInfo.ErrorCode = APIErrors.ERROR_SHARING_VIOLATION Then
              HasVolumeInfo = True
              cSyncCommon.LogEvent(EventSeverity.Information, EventCategory.None,
                       SPI_Msg(ServiceSpiMsgNums.eFile_VolumeInfoFailedNoBackupPrivilige) &
                       SPI_Msg(MsgNums.eFileNotAvailable), , m_DrivePath, True, m_JrnlRoot.ComService.DisplayName(False),
                       False, 0, 0, m_JrnlRoot.RelItem.RelationId, False, True, Nothing, m_JrnlRoot.RootPathId, 0, "")
              m_DrvInfo.FileSystemType = "NTFS"
              m_DrvInfo.Flags = m_DrvInfo.Flags Or VolumeFlags.FILE_NAMED_STREAMS
            Else
              cSPI.SPI_ErrAttach(0, "", False, m_DrvInfo.ErrorCode)
              cSPI.SPI_ErrRaise()
            End If
        End Select

        ' On Windows NT 4.0, NTFS or ReFS volumes that report neither case flag are given the
        ' named-streams flag.
        If m_Server.IsWinNT AndAlso m_Server.VersionMajor = 4 AndAlso m_Server.VersionMinor = 0 Then
          ' A bug was identified with this version on some servers. It would not always
          ' report file systems NTFS 5.0 as NTFS
          If FileSystemType = "NTFS" OrElse FileSystemType = "ReFS" Then
            If (m_DrvInfo.Flags And (VolumeFlags.FILE_CASE_SENSITIVE_SEARCH Or VolumeFlags.FILE_CASE_PRESERVED_NAMES)) = 0 Then
              m_DrvInfo.Flags = m_DrvInfo.Flags Or VolumeFlags.FILE_NAMED_STREAMS
            End If

          End If
        End If

        ' Backup access follows the named-streams flag.
        AllowBackupRead = Streams
        AllowBackupWrite = Streams

      End If

      ' Sets the backup privilege, plus ACL change and stream open when the volume reports those
      ' abilities. This replaces whatever privileges the server held before.
      If HasVolumeInfo Then
        m_Server.PrivilegesNeeded = SPIEnums.TokenPrivileges.Backup
        If PersistentACLs Then m_Server.PrivilegesNeeded = m_Server.PrivilegesNeeded Or SPIEnums.TokenPrivileges.ACLChange
        If Streams Then m_Server.PrivilegesNeeded = m_Server.PrivilegesNeeded Or SPIEnums.TokenPrivileges.OpenStream
      End If

    Catch ex As Exception
      cSyncCommon.LogEvent(EventSeverity.Error, EventCategory.File_VolumeInfo,
                 String.Concat(SPI_Msg(ServiceSpiMsgNums.eFileIOError_GetVolumeInfoFailed), ControlChars.CrLf, SPIException.SPI_ExceptionMessage(ex)),
                 , m_DrivePath, True, m_JrnlRoot.ComService.DisplayName(False), False, 0, 0, m_JrnlRoot.RelItem.RelationId, False, True,
                 Nothing, m_JrnlRoot.RootPathId, 0,
                 String.Format("{0}{1}", m_JrnlRoot.ComService.DisplayName(True), m_DrivePath),
                 AlertFilter_FilterTypes.VolumeError)
      If m_DrvInfo Is Nothing Then m_DrvInfo = New SPIVolumeInfoData()
      m_DrvInfo.Path = m_DrivePath
      m_DrvInfo.FreeBytesAvailable = Long.MaxValue
      m_DrvInfo.TotalNumberOfFreeBytes = Long.MaxValue
      m_DrvInfo.MaxNameLength = 260
      m_DrvInfo.AgentReg1 = clsRootPath.PathUserId
      m_DrvInfo.AgentReg2 = clsRootPath.PathPassword
      If m_Server IsNot Nothing Then
        m_DrvInfo.RequiredPrivileges = m_Server.PrivilegesNeeded
        m_DrvInfo.ServerName = m_Server.ServerName
      End If
      AllowBackupRead = False
      AllowBackupWrite = False

    Finally
      cSPI.SPIExit(RefreshEnterExitLevel)
    End Try
  End Sub

  ''' <summary>
  ''' Raises error 1010 with an internal-logic message until Attach has succeeded.
  ''' </summary>
  Private Sub Validate()
    If Not Initialized Then Err.Raise(1010, ModuleName & ".Validate", SPI_Msg(ServiceSpiMsgNums.eFileIOError_InternalLogic))
  End Sub

#Region "Destructor"

  ''' <summary>
  ''' Drops the references to the journal root and the server; it is called from Dispose(True).
  ''' </summary>
  Private Sub Destructor()

    m_JrnlRoot = Nothing
    m_Server = Nothing

    GC.SuppressFinalize(Me)
  End Sub

#End Region

#Region "Journal Change Processing"

  ' Called from SyncQueue when CheckPointThread is done with a QRT_Monitor request
  ' For the particular item specified by USNKey
  Friend Sub USNProcessingComplete(RelIdx As Integer, CompletedUSN As Long, CompletedUSNDate As Date)

    Dim ProcEnterExitLevel As Integer

    ' Called for each finished journal request. Completions are ignored in ViewDiff, once
    ' stopping, and for a Long.MaxValue USN. A relation index of 0 throws.
    If SyncRunMode = SyncRunModes.ViewDiff OrElse
        cSyncCommon.SyncStatus >= SyncStsTypes.Stopping OrElse CompletedUSN = Long.MaxValue Then _
      Exit Sub

    Try
      ProcEnterExitLevel = cSPI.SPIEnter(ModuleName & ".USNProcessingComplete")
      If RelIdx = 0 Then Throw New ApplicationException("RelIdx = 0 in USNProcessingComplete")

      Using New SPIMutexWait(cQueueMgr.LockJrnlQueues)
        ' Before the journal has been prepared or read, every relation's waiting list is cleared
        ' and this completion is dropped.
        If m_PreparingJournal Then
          If cSPI.cSPILog.LogIsActive Then _
            cSPI.cSPILog.InsertMsg(String.Format("Discarding checkpoint request because journal appears to be restarting. USN=0x{0:x}", CompletedUSN), True, True)

          For Each USItem In m_USNstatusList.Values
            USItem.CompletedUSNs.Clear()
          Next

          Exit Sub
        End If

        Dim US As USNStatus = Nothing
        If Not m_USNstatusList.TryGetValue(RelIdx, US) Then Exit Sub

        With US
          Dim JobItem As JobItem = JobSet(.RelIdx)
          If JobItem Is Nothing OrElse JobItem.Roots Is Nothing Then Exit Sub

          ' A USN below the current checkpoint would move it backwards, so it is ignored; an equal
          ' USN passes and is assigned again.
          If CompletedUSN < .USNtoCheckpoint Then Exit Sub

          ' If the queue still has older journal work for the relation, the USN waits in
          ' CompletedUSNs, with duplicates ignored. Otherwise it becomes the checkpoint at once.
          ' ProcessCompletedUSNs then releases any waiting USNs that are now clear.
          If cQueueMgr.JrnlWorkHasOlderUSN(RelIdx, VolumeKey, CompletedUSN) Then
            If Not .CompletedUSNs.ContainsKey(CompletedUSN) Then
              .CompletedUSNs.Add(CompletedUSN, CompletedUSNDate)
              If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg(
                $"RelIdx={RelIdx}, USN=0x{CompletedUSN:x} saved for DELAYED checkpointing on {Server.ServerName}, Volume={DrivePath}. ", True, True)
            End If
          Else
            .USNtoCheckpoint = CompletedUSN
            .USNEventTime = CompletedUSNDate
            If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg(
              $"RelIdx={RelIdx}, USN=0x{CompletedUSN:x} saved for checkpointing on {Server.ServerName}, Volume={DrivePath}. ", True, True)
          End If
        End With
      End Using

      ProcessCompletedUSNs(RelIdx)

    Catch ex As Exception
      SPI_AssertErrAttach(ex)
      Throw

    Finally
      ' Runs even when an exception escaped. Reaching the stop USN sets StopJrnlUSNReached, whose
      ' setter may switch the sync to WaitForCompletion.
      If CompletedUSN >= m_StopJournalUSN Then
        StopJrnlUSNReached = True
        If cSPI.cSPILog.LogIsActive Then
          cSPI.cSPILog.InsertMsg(String.Format("CompletedUSN=0x{0:x} has reached the StopJournalUSN", CompletedUSN), True, True)
        End If
      End If
      cSPI.SPIExit(ProcEnterExitLevel)
    End Try
  End Sub

  ''' <summary>
  ''' Moves waiting completions into the relation's checkpoint in ascending USN order, stopping at
  ''' the first one that still has older queued work. Example: checkpoint 0x100 with 0x80, 0x200 and
  ''' 0x300 waiting and nothing older queued. 0x80 is dropped, then the checkpoint becomes 0x200 and
  ''' then 0x300.
  ''' </summary>
  Private Sub ProcessCompletedUSNs(RelIdx As Integer)
    Dim ProcEnterExitLevel As Integer
    Try
      ProcEnterExitLevel = cSPI.SPIEnter(ModuleName & ".ProcessCompletedUSNs", 0)
      If RelIdx = 0 Then Throw New ApplicationException("RelIdx=0 for ProcessCompletedUSNs")

      ' Work runs in slices of about 5 seconds. Leaving the Using releases the lock between slices
      ' so the queue manager can run. The outer Do repeats until the list is empty or blocked.
      Do
        Dim NextTime = DateTime.UtcNow.AddSeconds(5)
        Using New SPIMutexWait(cQueueMgr.LockJrnlQueues)
          Dim US As USNStatus = Nothing
          If Not m_USNstatusList.TryGetValue(RelIdx, US) Then Exit Sub

          With US
            Dim JobItem As JobItem = JobSet(.RelIdx)
            If JobItem Is Nothing OrElse JobItem.Roots Is Nothing Then Exit Sub

            If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg($"{ModuleName}.ProcessCompletedUSNs, CompletedUSNs.Count={.CompletedUSNs.Count:n0}", True, True)

            While True
              If .CompletedUSNs.Count <= 0 Then Exit Sub
              If DateTime.UtcNow > NextTime Then Exit While ' Give queue manager thread chance to queue more checkpoints
              Dim k = .CompletedUSNs.First
              If cQueueMgr.JrnlWorkHasOlderUSN(.RelIdx, VolumeKey, k.Key) Then Exit Sub
              If k.Key > .USNtoCheckpoint Then
                .USNtoCheckpoint = k.Key
                .USNEventTime = k.Value
                .CompletedUSNs.RemoveAt(0)
                If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg(
                  $"RelIdx={.RelIdx:n0}, USN=0x{.USNtoCheckpoint:x} saved for checkpointing on {Server.ServerName}, Volume={DrivePath}, USNDate={.USNEventTime:yyyy-MM-dd HH:mm:ss}. ", True, True)
              Else
                .CompletedUSNs.RemoveAt(0)
              End If
            End While
          End With
        End Using
      Loop

    Catch ex As Exception
      SPI_AssertErrAttach(ex)
      Throw
    Finally
      cSPI.SPIExit(ProcEnterExitLevel)
    End Try
  End Sub

#End Region

#Region "Relation Change"

  ''' <summary>
  ''' Forgets every relation's journal state and the volume journal id. PrepChangeJournal must run
  ''' again for a relation before the indexer or checkpoint methods can find it.
  ''' </summary>
  Public Sub DropRelationsFromVolume()

    Dim DropRelEnterExitLevel As Integer

    Try
      DropRelEnterExitLevel = cSPI.SPIEnter(ModuleName & ".DropRelationsFromVolume")
      Using New SPIMutexWait(cQueueMgr.LockJrnlQueues)
        m_USNstatusList.Clear()
        m_JournalId = 0
      End Using

    Catch ex As Exception
      SPI_AssertErrAttach(ex)
      Throw

    Finally
      cSPI.SPIExit(DropRelEnterExitLevel)
    End Try
  End Sub
#End Region


  ''' <summary>
  ''' Moves a relation's to-checkpoint and start USN to the current journal end. It writes that
  ''' point for every root on this volume, valid or not, with a zero event time, then clears the
  ''' stop point. Failures mark the journal root for invalidation as a connection loss instead of
  ''' propagating.
  ''' </summary>
  Public Sub SaveUSNForFullScan(RelIdx As Integer)

    Dim SaveForFullEnterExitLevel As Integer

    Try
      SaveForFullEnterExitLevel = cSPI.SPIEnter(ModuleName & ".SaveUSNForFullScan")
      Dim US As USNStatus = Nothing
      Using New SPIMutexWait(cQueueMgr.LockJrnlQueues)
        If Not m_USNstatusList.TryGetValue(RelIdx, US) Then Exit Sub
      End Using

      With US
        Dim JobItem As JobItem = JobSet(.RelIdx)
        If JobItem Is Nothing OrElse JobItem.Roots Is Nothing Then Exit Sub

        m_LastJrnlQuery = JrnlQueryJournal(m_JrnlRoot.ComService, m_DrivePath, False)

        If m_LastJrnlQuery.ExData IsNot Nothing Then
          Throw m_LastJrnlQuery.ExData.CreateSPIException(cSPI)
        End If

        cSPI.cSPILog.InsertMsg(
          $"Updating checkpoint USN from 0x{.USNtoCheckpoint:x} to 0x{m_LastJrnlQuery.USNCurrentEnd:x}. ", True, True)

        .USNtoCheckpoint = m_LastJrnlQuery.USNCurrentEnd
        .StartUSN = .USNtoCheckpoint

        Using db = cSyncDBAccess.CreateDBContext(IsolationLevel.ReadCommitted, 0, False)
          Dim JobItem1 As JobItem = JobSet(RelIdx)
          For Each RootPath As RootPathItem In JobItem1.Roots.RootPathDictionary.Values
            If RootPath.Volume Is Me Then

              Dim RootChkPt As RootCheckpoint = EntityHelper.ExecuteLinqQuery(Of RootCheckpoint)(
                 Function() db.RootCheckpoints.Where(Function(r) r.RootPathId = RootPath.RootPathId).
                 Select(Function(r) r).FirstOrDefault, "CheckpointRow")

              If RootChkPt Is Nothing Then
                RootChkPt = New RootCheckpoint() With
                 {
                   .Flags = 0,
                   .JournalId = m_LastJrnlQuery.JournalId,
                   .LastJournalEventTime = DBDateZero,
                   .RootPathId = RootPath.RootPathId,
                   .USNCheckpoint = m_LastJrnlQuery.USNCurrentEnd
                 }

                If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg("Adding: " & RootChkPt.ToString, True, True)
                db.RootCheckpoints.Add(RootChkPt)
              Else
                RootChkPt.JournalId = m_LastJrnlQuery.JournalId
                RootChkPt.LastJournalEventTime = DBDateZero
                RootChkPt.USNCheckpoint = m_LastJrnlQuery.USNCurrentEnd
                If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg("Updating: " & RootChkPt.ToString, True, True)
              End If
            End If
          Next

          cSyncDBAccess.SaveChanges(db)
        End Using
      End With
      m_StopJournalUSN = Long.MaxValue
      Me.StopJrnlUSNReached = False

    Catch ex As Exception
      cSyncCommon.DebugNotify(ex,
          String.Format(SPI_Msg(ServiceSpiMsgNums.eServiceFileIOError), m_JrnlRoot.ComService.DisplayName(False), m_JrnlRoot.Path), MsgBoxStyle.Critical)
      m_JrnlRoot.InvalidateForConnectionLoss = True

    Finally
      cSPI.SPIExit(SaveForFullEnterExitLevel)
    End Try
  End Sub

  ''' <summary>
  ''' For non-service runs, captures the journal end as the stop USN while no stop point is set. If
  ''' reading has already passed it, the stop is marked reached at once. Failures mark the journal
  ''' root for invalidation as a connection loss.
  ''' </summary>
  Public Sub SetStopJournalUSN(RelIdx As Integer)

    Dim StopJournalUSNEnterExitLevel As Integer

    If SyncObjType <> SPIEnums.SyncObjectTypes.Service AndAlso m_StopJournalUSN = Long.MaxValue Then
      Try
        StopJournalUSNEnterExitLevel = cSPI.SPIEnter(ModuleName & ".SetStopJournalUSN")

        Dim US As USNStatus = Nothing
        Using New SPIMutexWait(cQueueMgr.LockJrnlQueues)
          If Not m_USNstatusList.TryGetValue(RelIdx, US) Then Exit Sub
        End Using

        With US
          Dim JobItem As JobItem = JobSet(.RelIdx)
          If JobItem Is Nothing OrElse JobItem.Roots Is Nothing Then Exit Sub

          m_LastJrnlQuery = JrnlQueryJournal(m_JrnlRoot.ComService, m_DrivePath, False)

          If m_LastJrnlQuery.ExData IsNot Nothing Then
            Throw m_LastJrnlQuery.ExData.CreateSPIException(cSPI)
          End If

          m_StopJournalUSN = m_LastJrnlQuery.USNCurrentEnd

          If cSPI.cSPILog.LogIsActive Then
            cSPI.cSPILog.InsertMsg(String.Format("StopJournalUSN set to 0x{0:x}", m_StopJournalUSN), True, True)
          End If

          If NextUSNtoRead >= m_StopJournalUSN Then
            StopJrnlUSNReached = True
            If cSPI.cSPILog.LogIsActive Then
              cSPI.cSPILog.InsertMsg(String.Format("NextUSNtoRead=0x{0:x} has reached the StopJournalUSN", NextUSNtoRead), True, True)
            End If
          End If
        End With

      Catch ex As Exception
        cSyncCommon.DebugNotify(ex,
                      String.Format(SPI_Msg(ServiceSpiMsgNums.eServiceFileIOError), m_JrnlRoot.ComService.DisplayName(False), m_JrnlRoot.Path), MsgBoxStyle.Critical)
        m_JrnlRoot.InvalidateForConnectionLoss = True

      Finally
        cSPI.SPIExit(StopJournalUSNEnterExitLevel)
      End Try
    End If
  End Sub

  Public Function CanProcessUSN(RelIdx As Integer, JournalId As Long, USN As Long) As Boolean

    ' This is called from BuildWork in SyncWatch to determine if a scan result
    ' for a particular file should be processed.

    ' This is called before we have checkpointed anything in the journal
    ' may need to tweek service to check for no checkpoint yet. Should not happen
    ' but it is possible for really large journals to accumulate a lot of time
    ' between the time they are first read and the time we actually check it in 
    ' to checkpoint

    Dim US As USNStatus = Nothing
    Using New SPIMutexWait(cQueueMgr.LockJrnlQueues)

      ' A relation with no status entry always processes. With an entry, a record is processed
      ' when it comes from a different journal or is at or after the to-checkpoint USN. It is
      ' rejected when the job or its roots are gone. Example: checkpoint 0x2000 on the same
      ' journal rejects USN 0x1FF8 and accepts 0x2000.
      If m_USNstatusList.TryGetValue(RelIdx, US) Then
        CanProcessUSN = False

        With US
          Dim JobItem As JobItem = JobSet(.RelIdx)
          If JobItem Is Nothing OrElse JobItem.Roots Is Nothing Then Exit Function

          If JournalId <> .JournalId OrElse
            USN >= .USNtoCheckpoint Then _
            CanProcessUSN = True
        End With

      Else
        CanProcessUSN = True
      End If
    End Using
  End Function

  ''' <summary>
  ''' For every relation with a live job, resets its journal id and start USN to the volume journal
  ''' and the current end. It then asks ScanManager for a full scan with the given reason and calls
  ''' CkptChangeJournal, which writes the relation's to-checkpoint USN if its own checks allow.
  ''' </summary>
  Private Sub GenerateScanForAllJobsOnVolume(USNCurrentEnd As Long, ScanReason As ScanReasons)
    Dim JournalEnterExitLevel As Integer

    Try
      JournalEnterExitLevel = cSPI.SPIEnter(ModuleName & ".GenerateScanForAllJobsOnVolume")
      Using New SPIMutexWait(cQueueMgr.LockJrnlQueues)

        For Each US In m_USNstatusList.Values
          Dim JobItem As JobItem = JobSet(US.RelIdx)
          If JobItem IsNot Nothing AndAlso JobItem.Roots IsNot Nothing Then
            US.JournalId = m_JournalId
            US.StartUSN = USNCurrentEnd
            ScanManager.GenerateNeededFullScan(JobSet(US.RelIdx), ScanReason)
            CkptChangeJournal(US.RelIdx)
          End If
        Next
      End Using

    Catch ex As Exception
      SPI_AssertErrAttach(ex)
      Throw

    Finally
      cSPI.SPIExit(JournalEnterExitLevel)
    End Try
  End Sub

#Region "Dispose"


  ''' <summary>
  ''' disposedValue stops Destructor from running twice. Exceptions from it are reported rather than
  ''' thrown.
  ''' </summary>
  Protected Overridable Sub Dispose(disposing As Boolean)
    Dim DisposeEnterExitLevel As Integer

    If Not Me.disposedValue Then

      If disposing Then
        Try
          DisposeEnterExitLevel = cSPI.SPIEnter(ModuleName & "." & System.Reflection.MethodBase.GetCurrentMethod.Name)

          Destructor()

          Exit Try
        Catch ex As Exception
          SPI_AssertNotify(ex)
        Finally
          cSPI.SPIExit(DisposeEnterExitLevel)
        End Try
      End If

      Me.disposedValue = True
    End If
  End Sub

#Region " IDisposable Support "
  ' Do not change or add Overridable to these methods.
  ' Put cleanup code in Dispose(disposing As Boolean).
  Public Sub Dispose() Implements IDisposable.Dispose
    Dispose(True)
    GC.SuppressFinalize(Me)
  End Sub
#End Region

#End Region

  ''' <summary>
  ''' Set by Dispose(Boolean) after its first call.
  ''' </summary>
  Private disposedValue As Boolean ' To detect redundant calls
End Class
End Namespace
