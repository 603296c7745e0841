' Tracks one drive on one server for the sync engine. It caches that volume's attributes, fetched
' through an agent, and runs the volume's change journal for every relation that uses it. Attach
' must run first, because it sets Initialized and calls Refresh, and most attribute properties
' raise an error through Validate until then. The journal flow is PrepChangeJournal once per
' relation to load saved checkpoints, then StartChangeJournal to choose a shared start and a stop
' point, then repeated ReadChangeJournal calls. As queued work finishes, USNProcessingComplete and
' ProcessCompletedUSNs advance each relation's USN, and CkptChangeJournal persists it; all of
' these share m_USNstatus under m_CompletedUSNsLock.
Imports SPIVol = SPIAgentSetLib.SPIAgentItem.SPI_VOLUME_INFO
Imports SPIDriveTypes = SPIAgentSetLib.SPIAgentItem.DriveTypes
Imports SPICommon = SPICommonLib.SPICommon
Imports SyncCommon = SyncCommonLib.SyncCommon

Namespace SyncFilesRoot
Friend Class SPIVolumeInfo
    Implements IDisposable

    ''' <summary>
    ''' Prefix for routine-trace names. Attach rebuilds it to include the server, the drive and,
    ''' when the agent sits on another server, the agent name.
    ''' </summary>
    Private ModuleName As String = "SPIVolumeInfo"

    ''' <summary>
    ''' Set by Refresh from the Streams flag. Both stay False whenever default volume information is
    ''' used.
    ''' </summary>
    Public AllowBackupRead As Boolean
    Public AllowBackupWrite As Boolean
    ''' <summary>
    ''' True once volume information was read without error, or accepted after error code 5 or 32,
    ''' or when the volume is FTP or its info is skipped.
    ''' </summary>
    Public Validated As Boolean

    Private m_DrivePath As String
    Private m_IsFTP As Boolean
    ''' <summary>
    ''' m_DrvInfo holds the current volume data. Every reset copies m_DrvInfoX over it to restore
    ''' the starting values before defaults are filled in.
    ''' </summary>
    Private m_DrvInfo As SPIVol
    Private m_DrvInfoX As SPIVol
    Private Initialized As Boolean

    Private m_Agent As SPIAgentSetLib.SPIAgentItem
    Private m_Server As QuaroTo.SPIServerItem
    ''' <summary>
    ''' Set for NFS and NetWare servers so that Refresh never asks the agent for volume info.
    ''' </summary>
    Private m_SkipVolumeInfo As Boolean

    ''' <summary>
    ''' Agent that runs the change journal, which can differ from m_Agent. ReadChangeJournal does
    ''' nothing while it is Nothing.
    ''' </summary>
    Private m_MonAgent As SPIAgentSetLib.SPIAgentItem
    ''' <summary>
    ''' Highest JournalId across relations, chosen in StartChangeJournal. Reads are skipped when it
    ''' is -1.
    ''' </summary>
    Private m_JournalId As Int64
    ''' <summary>
    ''' Stop point for a non-diff sync. Once reading reaches m_StopJournalUSN, the job can move
    ''' toward completion.
    ''' </summary>
    Private m_StopJournalId As Int64
    Private m_StopJournalUSN As Int64
    ''' <summary>
    ''' StartChangeJournal and ReadChangeJournal set this field directly. Only the
    ''' StopJrnlUSNReached property setter runs the cross-volume completion check.
    ''' </summary>
    Private m_StopJournalUSNReached As Boolean
    Private m_LastJournalEventTime As Int64 = 0
    Private m_JournalFlushed As Boolean = False
    ''' <summary>
    ''' Journal end as last reported by the agent. SaveUSNForFullScan and ReadChangeJournal use it
    ''' as the next position.
    ''' </summary>
    Private m_CurJrnlEnd As Int64
    Private m_LastUSNRead As Int64
    ''' <summary>
    ''' Volume-wide scan limit passed to the agent. PrepChangeJournal only ever raises it, so it
    ''' ends as the largest per-relation limit computed.
    ''' </summary>
    Private m_MaxJrnlScanBytes As Integer

    ''' <summary>
    ''' One USNStatus per relation index. SortedList keeps iteration in ascending RelIdx order.
    ''' </summary>
    Private m_USNstatus As New SortedList(Of Integer, USNStatus)
    ''' <summary>
    ''' USN is the position a relation has reached, and the Checkpointed fields mirror what was last
    ''' persisted so that only changes get written. StartUSN is a pending read start, and
    ''' CompletedUSNs holds ascending USNs that finished out of order.
    ''' </summary>
    Private Class USNStatus
        Public RelIdx As Integer
        Public JournalId As Int64
        Public USN As Int64
        Public CheckpointedJournalId As Int64
        Public CheckpointedUSN As Int64
        Public StartUSN As Int64
        Public MaxJrnlScanBytes As Integer
        Public USNEventTime As Date
        Public LastAltered As Date
        Public CompletedUSNs As SortedList(Of Int64, Date)
    End Class
    ''' <summary>
    ''' Guards m_USNstatus and every CompletedUSNs list. Monitor locks are reentrant, so
    ''' ProcessCompletedUSNs can take it again while a caller already holds it.
    ''' </summary>
    Private m_CompletedUSNsLock As Object = New Object

    ''' <summary>
    ''' Seeded with the starting USN in StartChangeJournal and handed to each agent read.
    ''' </summary>
    Public ReadOnly Property LastUSNRead() As Int64
        Get
            Return m_LastUSNRead
        End Get
    End Property

    Public ReadOnly Property CurJrnlEnd() As Int64
        Get
            Return m_CurJrnlEnd
        End Get
    End Property

    Public ReadOnly Property StopJrnlId() As Int64
        Get
            Return m_StopJournalId
        End Get
    End Property

    Public ReadOnly Property StopJrnlUSN() As Int64
        Get
            Return m_StopJournalUSN
        End Get
    End Property

    Public Property LastJournalEventTime() As Int64
        Get
            Return m_LastJournalEventTime
        End Get
        Set(ByVal Value As Int64)
            m_LastJournalEventTime = Value
        End Set
    End Property

    Public Property JournalFlushed() As Boolean
        Get
            Return m_JournalFlushed
        End Get
        Set(ByVal Value As Boolean)
            m_JournalFlushed = Value
        End Set
    End Property

    Public Property StopJrnlUSNReached() As Boolean
        Get
            Return m_StopJournalUSNReached
        End Get
        Set(ByVal Value As Boolean)
            m_StopJournalUSNReached = Value
            ' Only a True value triggers the completion check, and only for non-diff syncs whose
            ' status is still below WaitingForCompletion.
            If m_StopJournalUSNReached Then
                If SyncObjType <> SyncAsyncMsgsLib.SyncAsyncMsgs.SyncObjectTypes.SyncDiffs Then
                    If cSyncCommon.SyncStatus < SyncCommon.SyncStsTypes.WaitingForCompletion Then
                        ' Check to see if all roots with relations in this object have reached the 
                        ' stop USN... 
                        Dim ScanIsRequired As Boolean = False
                        ' RelSet is indexed from 1 and empty slots are skipped. The inner Exit For
                        ' leaves only the root loop, so the flag is tested again to leave the
                        ' relation loop.
                        For RelIdx As Integer = 1 To RelSet.Count
                            If RelSet.Item(RelIdx, False) Is Nothing = False Then
                                With RelSet.Item(RelIdx, False)
                                    For RootIdx As Integer = 1 To .Roots.Count
                                        With .Roots.Item(RootIdx)
                                            ' A root counts only if it uses the change journal.
                                            ' Its Volume may be another SPIVolumeInfo, so this
                                            ' volume waits until every journal volume in these
                                            ' relations has reached its stop.
                                            If .UseChangeJournal AndAlso .Volume.StopJrnlUSNReached = False Then
                                                ScanIsRequired = True
                                                Exit For
                                            End If
                                        End With
                                    Next
                                End With

                                If ScanIsRequired Then Exit For
                            End If
                        Next

                        If ScanIsRequired = False Then
                            ' Status is rechecked just before the switch. Afterwards the delayed
                            ' requests are released and both wait handles are set so that workers
                            ' see the new state.
                            If cSyncCommon.SyncStatus < SyncCommon.SyncStsTypes.WaitingForCompletion Then
                                If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg("Setting WaitForCompletion in StopJrnlUSNReached", True, True)
                                cSyncCommon.SyncStatus = SyncCommon.SyncStsTypes.WaitingForCompletion
                                cQueueMgr.QueueAllDelayedRequests()
                                cQueueMgr.JrnlWorkQueued.Set()
                                SyncWatch.WorkIsReadyEvent.Set()
                            End If
                        End If
                    End If
                End If
            End If
        End Set
    End Property

    Public ReadOnly Property Server() As QuaroTo.SPIServerItem
        Get
            Return m_Server
        End Get
    End Property

    ''' <summary>
    ''' Loads the saved journal position for one relation and sets its scan limit; it must run for
    ''' each relation before StartChangeJournal. Calling it again for the same RelIdx keeps the
    ''' entry but empties its parked USNs.
    ''' </summary>
    Public Sub PrepChangeJournal(ByVal RelIdx As Integer, ByVal MonAgent As SPIAgentSetLib.SPIAgentItem)
        Dim Routine As Integer

        Try
            Routine = cSPI.SPI_RoutinePush(ModuleName & ".PrepChangeJournal", -2)

            m_MonAgent = MonAgent

            Dim USNState As USNStatus = Nothing
            SyncLock m_CompletedUSNsLock
                ' The entry is created or reset under the lock because USNProcessingComplete may
                ' be iterating m_USNstatus at the same time.
                If m_USNstatus.TryGetValue(RelIdx, USNState) = False Then
                    USNState = New USNStatus
                    USNState.RelIdx = RelIdx
                    USNState.CompletedUSNs = New SortedList(Of Int64, Date)
                    m_USNstatus.Add(RelIdx, USNState)
                Else
                    USNState.CompletedUSNs.Clear()
                End If
            End SyncLock


            With USNState
                Dim RelId As Integer = RelSet.Item(RelIdx, False).Id
                ' Saved keys have the form "Jrnl.<relation Id>.<VolumeKey>" and "USN.<relation
                ' Id>.<VolumeKey>". A JournalId of 0 means nothing was saved, so the USN is not
                ' read.
                .JournalId = cSyncCommon.SyncControlValueGet("Jrnl." & RelId.ToString & "." & VolumeKey)
                .CheckpointedJournalId = .JournalId
                If .JournalId = 0 Then
                    .USN = 0
                Else
                    .USN = cSyncCommon.SyncControlValueGet("USN." & RelId.ToString & "." & VolumeKey, .USNEventTime, , .LastAltered)
                    ' An odd saved USN is rejected. For example, 0x1001 leaves .USN at 0, which
                    ' later makes StartChangeJournal request a user scan for this relation.
                    If .USN Mod 2 Then
                        If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg(String.Format("USN forced to zero as saved USN {0} is invalid", .USN), True, True)
                        .USN = 0
                    End If
                End If

                .StartUSN = 0
                ' The checkpointed values start equal to the loaded ones, so CkptChangeJournal
                ' writes nothing until they move.
                .CheckpointedUSN = .USN

                ' Default per-relation limit. It is kept unless a saved position exists and one of
                ' the cases below applies.
                .MaxJrnlScanBytes = 62914560

                If .USN <> 0 AndAlso .JournalId <> 0 Then

                    With RelSet.Item(RelIdx, False)
                        ' A multi-way rule without saved history removes the limit, for this
                        ' relation and for the whole volume.
                        If .HasMultiWayRule AndAlso Not .SavesHistory Then
                            cSPI.cSPILog.InsertMsg("MaxJrnlScanBytes set to max because multi-way rule is present without saving history. ")
                            m_MaxJrnlScanBytes = Integer.MaxValue
                            USNState.MaxJrnlScanBytes = Integer.MaxValue
                        ElseIf .LastFullScanDuration > 1 AndAlso .LastFullScanDuration < 86400 Then
                            ' The rate is integer-divided: 250 * 1048576 \ 105 = 2496609 bytes per
                            ' second. A last full scan of 600 seconds gives 1497965400 bytes,
                            ' while 1000 seconds gives 2496609000, which is clamped to
                            ' Integer.MaxValue. Durations of 1 second or less, or of a day or
                            ' more, keep the default.
                            Dim JrnlBytesPerSecond As Double = 250 * 1024 ^ 2 \ 105
                            Dim MaxJrnlScanBytes As Double = .LastFullScanDuration * JrnlBytesPerSecond
                            If MaxJrnlScanBytes > Integer.MaxValue Then MaxJrnlScanBytes = Integer.MaxValue
                            If MaxJrnlScanBytes < 1048576 Then MaxJrnlScanBytes = 1048576

                            USNState.MaxJrnlScanBytes = CInt(MaxJrnlScanBytes)
                            ' The volume limit only grows, so the relation with the longest full
                            ' scan sets it.
                            If USNState.MaxJrnlScanBytes > m_MaxJrnlScanBytes Then m_MaxJrnlScanBytes = USNState.MaxJrnlScanBytes
                            cSPI.cSPILog.InsertMsg(String.Format("LastFullScanDuration={0}, JrnlBytesPerSecond={1}, MaxJrnlScanBytes={2}", _
                                                                 .LastFullScanDuration, JrnlBytesPerSecond, USNState.MaxJrnlScanBytes), , True)
                        End If
                    End With

                End If
            End With

        Catch ex As Exception

            ' The error is attached for logging and then rethrown to the caller.
            SPI_AssertErrAttach(ex)
            Throw

        Finally
            cSPI.SPI_RoutinePop(Routine)
        End Try

    End Sub

    ''' <summary>
    ''' Picks one journal and USN to start from for all relations on this volume, asks the monitor
    ''' agent to start, and records the stop point. Failures are not rethrown; instead, every root
    ''' on this volume is marked invalid.
    ''' </summary>
    Public Sub StartChangeJournal()
        Dim Routine As Integer
        Try
            Routine = cSPI.SPI_RoutinePush(ModuleName & ".StartChangeJournal", -2)

            Dim FullScanIsRequired As Boolean
            Dim StartUSN As Int64

            For Each USN As KeyValuePair(Of Integer, USNStatus) In m_USNstatus
                With USN.Value
                    ' The volume follows the newest journal any relation saved. Relations on an
                    ' older journal are moved onto it further down.
                    If .JournalId > m_JournalId Then m_JournalId = .JournalId

                    With RelSet.Item(.RelIdx, False)
                        For RootIdx As Integer = 1 To .Roots.Count
                            With .Roots.Item(RootIdx)
                                If .Volume Is Me Then
                                    ' Any offline root on this volume aborts the start. Return
                                    ' still runs the Finally block.
                                    If .IsValid = False Then
                                        cSPI.cSPILog.InsertMsg( _
                                            String.Format("Unable to start Change Journal because root path is offline. Path={0}", .PathName(False)), True, True)
                                        Return
                                    End If
                                End If
                            End With
                        Next
                    End With
                End With
            Next

            ' Now that we have verified that we can process the change Journal,
            ' determine the USN to start from.
            For Each USNState As KeyValuePair(Of Integer, USNStatus) In m_USNstatus
                With USNState.Value
                    If .JournalId = m_JournalId Then
                        ' StartUSN becomes the lowest saved USN on the chosen journal, with 0
                        ' meaning not yet set; for example, 0x800 and 0x400 give 0x400.
                        ' FullScanIsRequired follows the LastAltered of the relation that supplied
                        ' it and is True when that time is under three days old.
                        If .USN < StartUSN OrElse StartUSN = 0 Then
                            StartUSN = .USN
                            FullScanIsRequired = (Date.UtcNow - .LastAltered).TotalDays < 3
                        End If
                    End If

                    ' This branch also covers relations whose saved JournalId differs from the
                    ' chosen one, not only those with no USN.
                    If .JournalId <> m_JournalId OrElse .USN = 0 Then
                        ' There is no stored USN for this JournalId.  This can be the case
                        ' when a sync was performed following a non-interactive update to the
                        ' indexes for another object.  See the InitializeSourcesForTargetSync 
                        ' subroutine Then InitializeAnyRootsForTargetSync functions.
                        RelSet.Item(.RelIdx, False).UserScanRequested = True
                    End If
                End With
            Next

            cSPI.cSPILog.InsertMsg( _
                "Starting with JournalId=" & m_JournalId & String.Format(", USN=0x{0:x}", StartUSN), True, True)
            Dim JrnlBytesUsed As Int64
            Dim StartJrnlUSN As Int64
            Dim JournalFirstEventTime As Date
            Dim CurJrnlFirstUSN As Int64
            ' The final two arguments are whether this is a non-diff sync and the volume-wide scan
            ' limit. JrnlBytesUsed, StartJrnlUSN and JournalFirstEventTime are read after this
            ' call and assigned nowhere else here.
            m_MonAgent.SPIAgent_StartChangeJournal(m_JournalId, StartUSN, m_DrivePath, FullScanIsRequired, JrnlBytesUsed, StartJrnlUSN, _
                                                   JournalFirstEventTime, CurJrnlFirstUSN, (SyncObjType <> SyncAsyncMsgsLib.SyncAsyncMsgs.SyncObjectTypes.SyncDiffs), m_MaxJrnlScanBytes)

            ' Typically we start at the very first Journal entry.  If the last USN was
            ' saved in a paused sync schedule, we will leave the Journal at that point.
            m_LastUSNRead = StartUSN

            ' Initialize the current USN status to the first entry.
            For Each USN As KeyValuePair(Of Integer, USNStatus) In m_USNstatus
                With USN.Value
                    ' StartUSN is the minimum, so this only moves relations with USN 0 or on
                    ' another journal onto the chosen JournalId and StartUSN. The others keep
                    ' their own position.
                    If .JournalId <> m_JournalId OrElse StartUSN > .USN Then
                        .JournalId = m_JournalId
                        .USN = StartUSN
                    End If
                End With
            Next

            ' Notify the user...
            If JrnlBytesUsed Then
                Dim CurTime As Date = Date.UtcNow
                Dim CurJrnlAge As TimeSpan = CurTime.Subtract(JournalFirstEventTime)
                ' An unset or future first-event time would give a meaningless age, so the age is
                ' shown as zero instead.
                If JournalFirstEventTime = Nothing OrElse CurJrnlAge.Ticks < 0 Then
                    CurJrnlAge = TimeSpan.Zero
                End If

                ' StartJrnlUSN becomes the current journal end and, for non-diff syncs, the stop
                ' point the job must read up to.
                m_CurJrnlEnd = StartJrnlUSN
                If SyncObjType <> SyncAsyncMsgsLib.SyncAsyncMsgs.SyncObjectTypes.SyncDiffs Then
                    m_StopJournalId = m_JournalId
                    m_StopJournalUSN = StartJrnlUSN
                    cSPI.cSPILog.InsertMsg(String.Format("Job Stop JournalId={0}, StopJrnlUSN=0x{1:x}", _
                                                         m_JournalId, m_StopJournalUSN), , True)

                    ' A saved start at or past the stop means nothing needs reading; for example,
                    ' a start of 0x2000 against a stop of 0x1F00. The fields are set directly, so
                    ' the setter's completion check does not run here.
                    If StartUSN >= StartJrnlUSN AndAlso StartUSN <> 0 Then
                        cSPI.cSPILog.InsertMsg(String.Format("No Journal entries to read for JournalId={0}", m_JournalId), True, True)
                        m_StopJournalUSNReached = True
                        m_JournalFlushed = True
                    End If
                End If

                Dim TmpString As String = SPI_Msg(3871) & _
                                      SPI_Msg(3872)
                ' Only the first character of the drive path appears in the event text.
                Dim EventMsg As String = String.Format(TmpString, m_MonAgent.AgentName, m_DrivePath.Substring(0, 1), _
                                                       cSPI.SPI_ByteCountToString(JrnlBytesUsed), cSPI.SPI_ByteCountToString(StartJrnlUSN), _
                                                       CurJrnlAge.Days, CurJrnlAge.Hours, CurJrnlAge.Minutes)

                cSyncCommon.LogEvent(SPICommon.EventSeverity.Info, SPICommon.EventCategory.SpiProgressInfo, _
                               EventMsg, m_DrivePath, True, _
                               m_MonAgent.AgentName, False, 0, 0, -1, False, True)

            End If

        Catch ex As Exception
            ' The exception is swallowed. Callers learn of the failure only through the roots'
            ' IsValid flags.
            AssertDebugNotify(ex)

            ' Initiate a full scan on all Relations which use this volume.
            ' This will weed out all of the deleted directories.
            For Each USN As KeyValuePair(Of Integer, USNStatus) In m_USNstatus
                With USN.Value
                    With RelSet.Item(.RelIdx, False)
                        For RootIdx As Integer = 1 To .Roots.Count
                            With .Roots.Item(RootIdx)
                                If .Volume Is Me Then
                                    .IsValid = False
                                End If
                            End With
                        Next
                    End With
                End With
            Next

        Finally
            cSPI.SPI_RoutinePop(Routine)
        End Try
    End Sub

    ''' <summary>
    ''' Combines the server id and the drive path. It keys both the saved control values and the
    ''' queue lookups, so changing it orphans saved checkpoints.
    ''' </summary>
    Public ReadOnly Property VolumeKey As String
        Get
            Return m_Server.ServerId & "." & m_DrivePath
        End Get
    End Property

    ''' <summary>
    ''' Reads the next chunk of journal through the monitor agent unless the stop point is already
    ''' reached. When every relation has a pending StartUSN, the read restarts from the lowest one,
    ''' and afterwards the stop point moves to the new journal end. Errors are logged and not
    ''' rethrown.
    ''' </summary>
    Public Sub ReadChangeJournal(Optional ByVal ResetStopAtCurLocation As Boolean = False)
        Dim Routine As Integer
        Try
            Routine = cSPI.SPI_RoutinePush(ModuleName & ".ReadChangeJournal", -2)

            If m_MonAgent Is Nothing Then Exit Sub

            Dim JrnlEndUSN As Int64
            Dim NextUSN As Int64
            Dim JrnlBytesUsed As Integer
            Dim CurJrnlSkipped As Integer

            Dim NextIsStart As Boolean = False
            ' A reset starts from the current stop USN. A nonzero StartUSN found below overrides
            ' it.
            If ResetStopAtCurLocation Then
                JrnlEndUSN = m_StopJournalUSN
                NextIsStart = True
            End If

            For Each USN As KeyValuePair(Of Integer, USNStatus) In m_USNstatus
                With USN.Value
                    Dim CurUSN As Int64 = .StartUSN
                    ' Any relation with no pending StartUSN cancels the restart and leaves NextUSN
                    ' at 0. Otherwise the lowest value is taken; for example, 0x900 and 0x700 give
                    ' 0x700.
                    If CurUSN = 0 Then
                        NextUSN = 0
                        Exit For
                    Else
                        If CurUSN < NextUSN OrElse NextUSN = 0 Then
                            NextUSN = CurUSN
                        End If
                    End If
                End With
            Next

            If NextUSN Then
                JrnlEndUSN = NextUSN
                NextIsStart = True
            End If

            If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg( _
                String.Format("ResetStopAtCurLocation={0}, NextUSN=0x{1:x}, NextIsStart={2}, StopJournalUSN=0x{3:x}", _
                              ResetStopAtCurLocation, JrnlEndUSN, NextIsStart, m_StopJournalUSN))

            ' For a non-diff sync, a nonzero start at or beyond the stop means the journal is not
            ' read at all. A start of 0 is never treated as the stop.
            If ResetStopAtCurLocation = False AndAlso _
                    SyncObjType <> SyncAsyncMsgsLib.SyncAsyncMsgs.SyncObjectTypes.SyncDiffs AndAlso _
                  JrnlEndUSN AndAlso JrnlEndUSN >= m_StopJournalUSN Then
                m_StopJournalUSNReached = True
                If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg( _
                    String.Format("NextUSN=0x{0:x} is the stop point, Change Journal will not be read.", JrnlEndUSN), True, True)
            Else
                If m_JournalId <> -1 Then
                    m_MonAgent.SPIAgent_ReadChangeJournal(m_JournalId, m_DrivePath, JrnlEndUSN, m_LastUSNRead, JrnlBytesUsed, _
                                                          CurJrnlSkipped, ResetStopAtCurLocation, NextIsStart, m_CurJrnlEnd, _
                                                          m_MaxJrnlScanBytes)


                    ' The same test is repeated after the read. When it holds, the counter update
                    ' and the restart bookkeeping below are skipped.
                    If ResetStopAtCurLocation = False AndAlso _
                        SyncObjType <> SyncAsyncMsgsLib.SyncAsyncMsgs.SyncObjectTypes.SyncDiffs AndAlso _
                    JrnlEndUSN AndAlso JrnlEndUSN >= m_StopJournalUSN Then
                        m_StopJournalUSNReached = True
                        If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg( _
                        String.Format("NextUSN=0x{0:x} is the stop point.", JrnlEndUSN), True, True)
                        Return
                    End If

                    IncrementJournalCounts(CurJrnlSkipped, JrnlBytesUsed)

                    ' After a restart, the stop point moves to the journal end the agent now
                    ' reports. StartUSN is cleared so that the next call reads on instead of
                    ' restarting.
                    If NextIsStart Then
                        m_StopJournalUSN = m_CurJrnlEnd
                        m_StopJournalUSNReached = False

                        For Each USN As KeyValuePair(Of Integer, USNStatus) In m_USNstatus
                            With USN.Value
                                .StartUSN = 0
                            End With
                        Next
                    End If
                End If
            End If


        Catch ex As Exception
            AssertDebugNotify(ex)

        Finally
            cSPI.SPI_RoutinePop(Routine)
        End Try
    End Sub

    ''' <summary>
    ''' Turns the agent's running totals into increments on RelSet's totals. Going from 100
    ''' processed to 150 adds 50, while a drop to 30 is taken as a new journal and adds 30. Static
    ''' locals in an instance method are kept per instance, so each volume keeps its own last
    ''' values.
    ''' </summary>
    Public Sub IncrementJournalCounts(ByVal CurJrnlSkipped As Integer, ByVal CurJrnlProcessed As Integer)
        Static LockObject As New Object
        Static LastCurJrnlSkipped As Integer
        Static LastCurJrnlProcessed As Integer

        Dim Routine As Integer

        Try
            Routine = cSPI.SPI_RoutinePush(ModuleName & ".IncrementJournalCounts", -2)

            SyncLock LockObject
                If CurJrnlSkipped < LastCurJrnlSkipped OrElse _
                        CurJrnlProcessed < LastCurJrnlProcessed Then
                    ' The Journal must have been flushed.  Since we need to 
                    ' return to a maximum counter value, assume that the 
                    ' current values belong to a new Journal...
                    RelSet.NumJrnlProcessed += CurJrnlProcessed
                    RelSet.NumJrnlSkipped += CurJrnlSkipped
                Else
                    RelSet.NumJrnlProcessed += (CurJrnlProcessed - LastCurJrnlProcessed)
                    RelSet.NumJrnlSkipped += (CurJrnlSkipped - LastCurJrnlSkipped)
                End If

                LastCurJrnlSkipped = CurJrnlSkipped
                LastCurJrnlProcessed = CurJrnlProcessed
            End SyncLock
        Catch ex As Exception
            ' On any failure, the totals are overwritten with the current values instead of being
            ' incremented.
            SPI_AssertErrAttach(ex)
            RelSet.NumJrnlProcessed = CurJrnlProcessed
            RelSet.NumJrnlSkipped = CurJrnlSkipped
            LastCurJrnlSkipped = CurJrnlSkipped
            LastCurJrnlProcessed = CurJrnlProcessed

        Finally
            cSPI.SPI_RoutinePop(Routine)
        End Try
    End Sub

    ''' <summary>
    ''' With two or more relations, lifts lagging relations to the highest USN any of them reached,
    ''' provided the queue holds no older journal work for them. For example, relation 1 at 0x500
    ''' and relation 2 at 0x300, with nothing older queued for relation 2, leaves both at 0x500.
    ''' </summary>
    Public Sub UpdateCheckpointsForIdle()
        Dim Routine As Integer
        Try
            Routine = cSPI.SPI_RoutinePush(ModuleName & ".UpdateCheckpointsForIdle", -2)

            If m_USNstatus.Count <= 1 Then Exit Sub

            ' Determine the highest USN value that we can safely checkpoint.
            Dim CheckpointedUSN As Int64

            SyncLock m_CompletedUSNsLock

                For Each USN As KeyValuePair(Of Integer, USNStatus) In m_USNstatus
                    With USN.Value
                        ' Parked USNs are applied first so that the maximum reflects all completed
                        ' work.
                        ProcessCompletedUSNs(.RelIdx)
                        If .USN > CheckpointedUSN Then
                            CheckpointedUSN = .USN
                        End If
                    End With
                Next

                For Each USN As KeyValuePair(Of Integer, USNStatus) In m_USNstatus
                    With USN.Value
                        If .USN < CheckpointedUSN Then
                            If cQueueMgr.JrnlWorkHasOlderUSN(.RelIdx, VolumeKey, CheckpointedUSN) = False Then
                                .USN = CheckpointedUSN
                            End If
                        End If
                    End With
                Next
            End SyncLock


        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            Throw
        Finally
            cSPI.SPI_RoutinePop(Routine)
        End Try
    End Sub

    ''' <summary>
    ''' Persists one relation's journal id and USN when they differ from what was last written.
    ''' Nothing is saved in CollectChanges mode, for an unknown relation, for a JournalId of 0 or
    ''' less, or while any of the relation's roots is offline.
    ''' </summary>
    Public Sub CkptChangeJournal(ByVal RelIdx As Integer)
        If SyncRunMode = SyncCommon.SyncRunModes.CollectChanges Then Return

        Dim Routine As Integer
        Try
            Routine = cSPI.SPI_RoutinePush(ModuleName & ".CkptChangeJournal", -2)

            Dim USNState As USNStatus = Nothing
            If m_USNstatus.TryGetValue(RelIdx, USNState) = False Then
                cSPI.cSPILog.InsertMsg(String.Format("Failed to find USNStatus for RelIdx={0}. ", RelIdx))
                Exit Sub
            End If

            With USNState
                If .JournalId <= 0 Then
                    cSPI.cSPILog.InsertMsg(String.Format("Skipping checkpoint for RelIdx={0} because JournalId=0. ", RelIdx))
                    Exit Sub
                End If

                ' Parked USNs are applied first so that the newest position that is ready gets
                ' written.
                ProcessCompletedUSNs(RelIdx)

                If RelSet.Item(RelIdx, False).Roots.Count <> RelSet.Item(RelIdx, False).Roots.NumValidPaths Then
                    cSPI.cSPILog.InsertMsg(String.Format("Skipping checkpoint for RelIdx={0} because a root path is offline. ", RelIdx))
                    Exit Sub
                End If

                Dim RelId As Integer = RelSet.Item(RelIdx, False).Id
                ' A new journal id makes the old position meaningless. CheckpointedUSN is zeroed
                ' so the USN write below happens unless .USN is itself 0.
                If .JournalId <> .CheckpointedJournalId Then
                    cSyncCommon.SyncControlValueSetObj("Jrnl." & RelId.ToString & "." & VolumeKey, .JournalId, , "")
                    .CheckpointedJournalId = .JournalId
                    .CheckpointedUSN = 0
                End If

                If .USN <> .CheckpointedUSN Then
                    cSyncCommon.SyncControlValueSetObj("USN." & RelId.ToString & "." & VolumeKey, .USN, .USNEventTime, , "")
                    .CheckpointedUSN = .USN
                    cSPI.cSPILog.InsertMsg("Checkpointed JournalId=" & .JournalId & String.Format(", USN=0x{0:x}", .USN))
                End If

            End With

        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            Throw
        Finally
            cSPI.SPI_RoutinePop(Routine)
        End Try
    End Sub

    ''' <summary>
    ''' Binds this object to a root path's drive, agent and server, then loads the volume info. It
    ''' returns True on success; on failure the defaults are restored and an error is raised unless
    ''' CanRecover is True. FTP roots get fixed placeholder info without contacting the agent.
    ''' </summary>
    Public Function Attach(ByRef clsRootPath As SPIRootPathItem, Optional ByRef CanRecover As Boolean = False) As Boolean
        Dim Routine As Integer
        Dim retVal As Boolean = False
        Try
            Routine = cSPI.SPI_RoutinePush(ModuleName & ".Attach", -2)
            Initialized = False
            ' Recover the defaults.
            m_DrvInfo = m_DrvInfoX

            ' The drive is upper-cased so that differently cased drive letters give the same
            ' VolumeKey.
            m_DrivePath = clsRootPath.RootPathParts.Drive.ToUpper
            m_IsFTP = clsRootPath.RootPathParts.IsFTP
            m_Agent = clsRootPath.Agent
            m_Server = clsRootPath.Server

            ModuleName = "SPIVolumeInfo{"
            If m_Agent.ServerId <> m_Server.ServerId Then
                ModuleName &= "[" & m_Agent.AgentName & "]"
            End If

            ModuleName &= m_Server.ServerName & " " & m_DrivePath & "}"

            If clsRootPath.IsFtp Then
                ' Fill-in some defaults...
                m_DrvInfo.VolumeName = "INET"
                m_DrvInfo.FileSystemType = "FTP"
                retVal = True
                Validated = True
                ' Exit Try still runs Finally, which sets Initialized from retVal, so FTP volumes
                ' end up initialized.
                Exit Try
            End If

            If m_Server.IsNFSServer Then
                ' There aren't any NFS API's to find... skip it.
                m_SkipVolumeInfo = True
            End If

            If m_Server.IsNetwareNet Then
                ' There aren't any NWFS API's to find... skip it.
                m_SkipVolumeInfo = True
            End If

            ' Initialized must be True before Refresh runs, because Refresh calls Validate first.
            Initialized = True
            Refresh(clsRootPath.Validated, clsRootPath)
            cSPI.SPI_ErrClear()
            retVal = True

        Catch ex As Exception
            SPI_AssertErrAttach(ex)

        Finally
            ' Refresh either sets this already or throws an error to take us here.
            ' Either way, it's now set properly.
            Initialized = retVal

            If retVal = False Then
                ' Recover the defaults.
                m_DrvInfo = m_DrvInfoX

                ' A raise inside Finally replaces the normal return with the error.
                If CanRecover = False Then
                    cSPI.SPI_ApiRaise(cSPI.SPIErr_Number, SPI_Msg(634, clsRootPath.RootPathParts.Drive))
                End If
            End If

            cSPI.SPI_RoutinePop(Routine)
        End Try

        Return retVal
    End Function

    ''' <summary>
    ''' Each attribute property below calls Validate, which raises error 1010 until Attach has
    ''' initialized the object.
    ''' </summary>
    Public ReadOnly Property VolumeName() As String
        Get
            Validate()
            VolumeName = m_DrvInfo.VolumeName
        End Get
    End Property

    ''' <summary>
    ''' DriveType is the only one that skips Validate, so it returns whatever m_DrvInfo holds, even
    ''' before Attach.
    ''' </summary>
    Public ReadOnly Property DriveType() As SPIDriveTypes
        Get
            DriveType = m_DrvInfo.DriveType
        End Get
    End Property

    Public ReadOnly Property FileSystemType() As String
        Get
            Validate()
            FileSystemType = m_DrvInfo.FileSystemType
        End Get
    End Property

    Public ReadOnly Property SerialNumber() As Integer
        Get
            Validate()
            SerialNumber = m_DrvInfo.SerialNumber
        End Get
    End Property

    Public ReadOnly Property MaxNameLength() As Short
        Get
            Validate()
            MaxNameLength = m_DrvInfo.MaxNameLength
        End Get
    End Property

    ''' <summary>
    ''' Bit values of the file system flags reported with Windows volume information. The properties
    ''' below each test single bits of m_DrvInfo.Flags.
    ''' </summary>
    Private Enum VolumeFlags
        FILE_CASE_SENSITIVE_SEARCH = &H1
        FILE_CASE_PRESERVED_NAMES = &H2
        FILE_UNICODE_ON_DISK = &H4
        FILE_PERSISTENT_ACLS = &H8
        FILE_FILE_COMPRESSION = &H10
        FILE_VOLUME_QUOTAS = &H20
        FILE_SUPPORTS_SPARSE_FILES = &H40
        FILE_SUPPORTS_REPARSE_POINTS = &H80
        FILE_SUPPORTS_REMOTE_STORAGE = &H100
        ''' <summary>
        ''' The trailing &amp; makes this a Long literal. A plain &amp;H8000 would be the Short
        ''' -32768, which sign-extends and sets the high bits too.
        ''' </summary>
        FILE_VOLUME_IS_COMPRESSED = &H8000&
        FILE_SUPPORTS_OBJECT_IDS = &H10000
        FILE_SUPPORTS_ENCRYPTION = &H20000
        FILE_NAMED_STREAMS = &H40000
    End Enum

    Public ReadOnly Property CasePreserved() As Boolean
        Get
            Validate()
            CasePreserved = CBool(m_DrvInfo.Flags And VolumeFlags.FILE_CASE_PRESERVED_NAMES)
        End Get
    End Property

    Public ReadOnly Property CaseSensitive() As Boolean
        Get
            Validate()
            CaseSensitive = CBool(m_DrvInfo.Flags And VolumeFlags.FILE_CASE_SENSITIVE_SEARCH)
        End Get
    End Property

    Public ReadOnly Property UnicodeOnDisk() As Boolean
        Get
            Validate()
            UnicodeOnDisk = CBool(m_DrvInfo.Flags And VolumeFlags.FILE_UNICODE_ON_DISK)
        End Get
    End Property

    Public ReadOnly Property PersistentACLs() As Boolean
        Get
            Validate()
            PersistentACLs = CBool(m_DrvInfo.Flags And VolumeFlags.FILE_PERSISTENT_ACLS)
        End Get
    End Property

    Public ReadOnly Property Compression() As Boolean
        Get
            Validate()
            Compression = CBool(m_DrvInfo.Flags And VolumeFlags.FILE_FILE_COMPRESSION)
        End Get
    End Property

    Public ReadOnly Property IsCompressed() As Boolean
        Get
            Validate()
            IsCompressed = CBool(m_DrvInfo.Flags And VolumeFlags.FILE_VOLUME_IS_COMPRESSED)
        End Get
    End Property

    Public ReadOnly Property Streams() As Boolean
        Get
            Validate()
            Streams = CBool(m_DrvInfo.Flags And VolumeFlags.FILE_NAMED_STREAMS)
        End Get
    End Property

    Public ReadOnly Property Encryption() As Boolean
        Get
            Validate()
            Encryption = CBool(m_DrvInfo.Flags And VolumeFlags.FILE_SUPPORTS_ENCRYPTION)
        End Get
    End Property

    Public ReadOnly Property DrivePath() As String
        Get
            Validate()
            DrivePath = m_DrivePath
        End Get
    End Property

    Public ReadOnly Property SpaceAvail() As Decimal
        Get
            Validate()
            ' The value is converted to Decimal. It is Int64.MaxValue when the total size was
            ' reported as 0 or when defaults are in use.
            SpaceAvail = New Decimal(m_DrvInfo.FreeBytesAvailable)
        End Get
    End Property

    ''' <summary>
    ''' Loads volume info from the agent or falls back to defaults, sets Validated and the backup
    ''' flags, then asks the server for the matching privileges. Errors are logged as a warning and
    ''' end with defaults. They are not rethrown, so Attach still succeeds.
    ''' </summary>
    Public Sub Refresh(ByRef PathValidated As Boolean, ByRef clsRootPath As SPIRootPathItem)
        Dim Routine As Integer

        Try
            Routine = cSPI.SPI_RoutinePush(ModuleName & ".Refresh", -2)

            Validate()

            If m_IsFTP OrElse PathValidated = False OrElse m_SkipVolumeInfo Then
                ' We may be here because the root path has been accessed
                ' via a relation or a user path.  If we haven't been able to
                ' validate it, we don't want to perform some API that could 
                ' prompt for a missing network path.  In this case, we fake
                ' the volume information.
                GoTo UseDefaultVolumeInformation
            End If

            ' Fills m_DrvInfo in place, and each field is then logged.
            m_Agent.SPIAgent_GetVolumeInfo(m_DrvInfo, m_DrivePath)

            cSPI.cSPILog.InsertMsg( _
                "GetVolumeInfo for [" & m_Agent.AgentName & "]" & m_DrivePath, , True)
            cSPI.cSPILog.InsertMsg( _
                "m_DrvInfo.ErrorCode=" & m_DrvInfo.ErrorCode, , True)
            cSPI.cSPILog.InsertMsg( _
                "m_DrvInfo.FileSystem=" & m_DrvInfo.FileSystemType, , True)
            cSPI.cSPILog.InsertMsg( _
                "m_DrvInfo.Flags=" & m_DrvInfo.Flags, , True)
            cSPI.cSPILog.InsertMsg( _
                "m_DrvInfo.FreeBytesAvailable=" & m_DrvInfo.FreeBytesAvailable, , True)
            cSPI.cSPILog.InsertMsg( _
                "m_DrvInfo.MaxNameLength=" & m_DrvInfo.MaxNameLength, , True)
            cSPI.cSPILog.InsertMsg( _
                "m_DrvInfo.SerialNumber=" & m_DrvInfo.SerialNumber, , True)
            cSPI.cSPILog.InsertMsg( _
                "m_DrvInfo.StructVersion=" & m_DrvInfo.StructVersion, , True)
            cSPI.cSPILog.InsertMsg( _
                "m_DrvInfo.TotalNumberOfBytes=" & m_DrvInfo.TotalNumberOfBytes, , True)
            cSPI.cSPILog.InsertMsg( _
                "m_DrvInfo.TotalNumberOfFreeBytes=" & m_DrvInfo.TotalNumberOfFreeBytes, , True)

            ' A total size of 0 is taken as no size reported, so free space is set to read as
            ' unlimited.
            If m_DrvInfo.TotalNumberOfBytes = 0 Then
                m_DrvInfo.FreeBytesAvailable = Int64.MaxValue
                m_DrvInfo.TotalNumberOfFreeBytes = Int64.MaxValue
            End If

            If m_DrvInfo.ErrorCode = 0 Then
                Validated = True
            Else
                Validated = False
                ' Usually this only occurs on a Win95/98 system, but
                ' to date we have never seen the problem outside of a
                ' domained environment.  Threfore regardless of the OS,
                ' if this happens, we'll default to treating it like
                ' a Win95/98 machine.  This may need to be revisited.
                If m_DrvInfo.ErrorCode = 5 OrElse _
                   m_DrvInfo.ErrorCode = 32 Then
                    Validated = True
                    cSyncCommon.LogEvent(SPICommon.EventSeverity.Info, _
                        SPICommon.EventCategory.General, _
                        SPI_Msg(3731) & SPI_Msg(3732), m_DrivePath, True, _
                        m_Agent.AgentName, False, 0, 0, -1, False, True)

                    m_DrvInfo.FileSystemType = "NTFS"
                    m_DrvInfo.Flags = m_DrvInfo.Flags Or VolumeFlags.FILE_NAMED_STREAMS
                Else
                    ' Any other code is raised and lands in this method's Catch, leaving Validated
                    ' False and the default info in place.
                    cSPI.SPI_ErrAttach(0, "", True, False, m_DrvInfo.ErrorCode)
                    cSPI.SPI_ErrRaise()
                End If
            End If

            ' NT 4.0 NTFS reporting neither case flag is treated as supporting streams.
            ' FileSystemType here is the property, which calls Validate.
            If m_Server.IsWinNT AndAlso m_Server.VersionMajor = 4 AndAlso m_Server.VersionMinor = 0 AndAlso _
                  FileSystemType = "NTFS" AndAlso ((m_DrvInfo.Flags And VolumeFlags.FILE_CASE_SENSITIVE_SEARCH) = 0) AndAlso _
                  ((m_DrvInfo.Flags And VolumeFlags.FILE_CASE_PRESERVED_NAMES) = 0) Then
                m_DrvInfo.Flags = m_DrvInfo.Flags Or VolumeFlags.FILE_NAMED_STREAMS
            End If

            ' Backup-style access is allowed exactly when the volume supports named streams.
            AllowBackupRead = Streams
            AllowBackupWrite = Streams
            GoTo SetVolumePrivileges

UseDefaultVolumeInformation:
            m_DrvInfo = m_DrvInfoX
            m_DrvInfo.FreeBytesAvailable = Int64.MaxValue
            m_DrvInfo.TotalNumberOfFreeBytes = Int64.MaxValue
            m_DrvInfo.MaxNameLength = 260
            AllowBackupRead = False
            AllowBackupWrite = False
            ' Default info counts as validated only for FTP or skipped-info volumes. An
            ' unvalidated root path stays unvalidated.
            Validated = m_IsFTP Or m_SkipVolumeInfo

SetVolumePrivileges:
            ' If we were able to get the volume information, see if we can
            ' add the volume specific rights to the server item.
            If Validated Then
                ' The mask is rebuilt from scratch: quota always, ownership and security for
                ' persistent ACLs, and backup and restore for streams. The privileges are then
                ' enabled on the agent using the root path's user id after TranslateFrom.
                m_Server.PrivilegesNeeded = SPIAgentSetLib.SPIAgentItem.TokenPrivileges.SE_INCREASE_QUOTA_NAME
                If PersistentACLs Then m_Server.PrivilegesNeeded = m_Server.PrivilegesNeeded Or (SPIAgentSetLib.SPIAgentItem.TokenPrivileges.SE_TAKE_OWNERSHIP_NAME Or _
                                                                                                 SPIAgentSetLib.SPIAgentItem.TokenPrivileges.SE_SECURITY_NAME)
                If Streams Then m_Server.PrivilegesNeeded = m_Server.PrivilegesNeeded Or (SPIAgentSetLib.SPIAgentItem.TokenPrivileges.SE_BACKUP_NAME Or _
                                                                                          SPIAgentSetLib.SPIAgentItem.TokenPrivileges.SE_RESTORE_NAME)
                m_Server.EnablePrivileges(m_Agent, SPILicenseLib.SPICrypto.Symmetric.TranslateFrom(clsRootPath.PathUserId, 1))
            End If

        Catch ex As Exception

            cSyncCommon.LogEvent(SPICommon.EventSeverity.Warning, SPICommon.EventCategory.SpiInternalError2, _
                                 SPI_Msg(2485), _
                                 m_DrivePath, True, _
                                 m_Agent.AgentName, False, 0, 0, -1, False, True)

            ' These are the same defaults as UseDefaultVolumeInformation, but Validated keeps
            ' whatever value it already had.
            m_DrvInfo = m_DrvInfoX
            m_DrvInfo.FreeBytesAvailable = Int64.MaxValue
            m_DrvInfo.TotalNumberOfFreeBytes = Int64.MaxValue
            m_DrvInfo.MaxNameLength = 260
            AllowBackupRead = False
            AllowBackupWrite = False

        Finally
            cSPI.SPI_RoutinePop(Routine)
        End Try
    End Sub

    ''' <summary>
    ''' Raises error 1010 until Attach sets Initialized.
    ''' </summary>
    Private Sub Validate()
        If Initialized = False Then
            Err.Raise(1010, ModuleName & ".Validate", SPI_Msg(635))
        End If
    End Sub

    ''' <summary>
    ''' Drops the agent and server references. Members that use them, such as VolumeKey, cannot run
    ''' afterwards.
    ''' </summary>
    Private Sub Destructor()
        m_Agent = Nothing
        m_Server = Nothing

        GC.SuppressFinalize(Me)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(False)
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Only the non-finalizer path releases references; the finalizer path just logs. Exceptions
    ''' are logged and swallowed.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal FromFinalize As Boolean)
        Try
            If FromFinalize = True Then
                cSPI.cSPILog.InsertMsg(ModuleName & ".Finalize called", , True)
            Else
                Dim Routine As Integer = cSPI.SPI_RoutinePush(ModuleName & ".Dispose", -2)
                Destructor()
                cSPI.SPI_RoutinePop(Routine)
            End If

        Catch Ex As Exception
            SPI_AssertErrAttach(Ex)
            ' This is normal in the case where a thread is forced to exit.
            cSPI.SPI_DebugNotify()
        End Try

    End Sub

    ''' <summary>
    ''' Records that queued work for a USN has finished, for one relation or for all when RelIdx is
    ''' 0. If the queue still holds older journal work, the USN is parked in CompletedUSNs.
    ''' Otherwise the position jumps to it and the parked entries are drained.
    ''' </summary>
    Friend Sub USNProcessingComplete(ByVal RelIdx As Integer, ByVal CompletedUSN As Int64, ByVal CompletedUSNDate As Date)
        Dim Routine As Integer

        Try
            Routine = cSPI.SPI_RoutinePush(ModuleName & ".USNProcessingComplete", -2)

            SyncLock m_CompletedUSNsLock


                For Each USN As KeyValuePair(Of Integer, USNStatus) In m_USNstatus
                    With USN.Value
                        If RelIdx = 0 OrElse .RelIdx = RelIdx Then
                            If CompletedUSN >= .USN Then
                                ' For example, with position 0x500 and 0x600 still queued, a
                                ' completed 0x700 is parked, and ProcessCompletedUSNs applies it
                                ' once 0x600 is done.
                                If cQueueMgr.JrnlWorkHasOlderUSN(USN.Key, VolumeKey, CompletedUSN) Then
                                    ' A duplicate USN is ignored, because SortedList.Add throws on
                                    ' a repeated key.
                                    If .CompletedUSNs.ContainsKey(CompletedUSN) = False Then
                                        .CompletedUSNs.Add(CompletedUSN, CompletedUSNDate)
                                        If cSPI.cSPILog.LogIsActive Then
                                            cSPI.cSPILog.InsertMsg( _
                                               String.Format("RelIdx={0}, USN=0x{1:x} saved for DELAYED checkpointing on {2}, Volume={3}. ", _
                                                             USN.Key, CompletedUSN, Server.ServerName, DrivePath), , True)
                                        End If
                                    End If
                                Else
                                    .USN = CompletedUSN
                                    .USNEventTime = CompletedUSNDate
                                    If cSPI.cSPILog.LogIsActive Then
                                        cSPI.cSPILog.InsertMsg( _
                                           String.Format("RelIdx={0}, USN=0x{1:x} saved for checkpointing on {2}, Volume={3}. ", _
                                                         USN.Key, CompletedUSN, Server.ServerName, DrivePath), , True)
                                    End If

                                    ProcessCompletedUSNs(USN.Key)
                                End If
                            End If
                        End If
                    End With
                Next
            End SyncLock


        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            Throw
        Finally
            cSPI.SPI_RoutinePop(Routine)
        End Try
    End Sub

    ''' <summary>
    ''' Applies parked USNs in ascending order, for one relation or for all when RelIdx is 0, and
    ''' stops at the first one that still has older queued work. Entries at or below the current
    ''' position are dropped. For example, with position 0x500 and 0x600 and 0x700 parked, where
    ''' only 0x700 has older work pending, the position becomes 0x600 and 0x700 stays parked.
    ''' </summary>
    Private Sub ProcessCompletedUSNs(ByVal RelIdx As Integer)
        Dim Routine As Integer

        Try
            Routine = cSPI.SPI_RoutinePush(ModuleName & ".ProcessCompletedUSNs", 0)

            ' Have we completed all of the changed files for
            ' the highest USN within the completed list?
            SyncLock m_CompletedUSNsLock

                For Each USN As KeyValuePair(Of Integer, USNStatus) In m_USNstatus
                    With USN.Value
                        If RelIdx <> 0 AndAlso .RelIdx <> RelIdx Then Continue For

                        Do While .CompletedUSNs.Count
                            ' SortedList.First is the smallest key, so positions only ever move
                            ' forward, in order.
                            Dim CompletedUSNs As KeyValuePair(Of Int64, Date) = .CompletedUSNs.First

                            If cQueueMgr.JrnlWorkHasOlderUSN(.RelIdx, VolumeKey, CompletedUSNs.Key) Then
                                Exit Do
                            End If

                            If CompletedUSNs.Key > .USN Then
                                .USN = CompletedUSNs.Key
                                .USNEventTime = CompletedUSNs.Value
                                .CompletedUSNs.RemoveAt(0)
                                If cSPI.cSPILog.LogIsActive Then
                                    cSPI.cSPILog.InsertMsg( _
                                    String.Format("USN=0x{0:x} saved for checkpointing on {1}, Volume={2}, USNDate={3}. ", _
                                                    .USN, Server.ServerName, DrivePath, CompletedUSNs.Value.ToString), , True)
                                End If
                            Else
                                .CompletedUSNs.RemoveAt(0)
                            End If
                        Loop
                    End With
                Next
            End SyncLock

        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            Throw
        Finally
            cSPI.SPI_RoutinePop(Routine)
        End Try
    End Sub

    ''' <summary>
    ''' Forgets every relation's journal state and the volume-wide journal id and limit.
    ''' PrepChangeJournal must run again before StartChangeJournal.
    ''' </summary>
    Public Sub DropRelationsFromVolume()
        Dim Routine As Integer

        Try
            Routine = cSPI.SPI_RoutinePush(ModuleName & ".DropRelationsFromVolume", -2)

            m_USNstatus.Clear()
            m_JournalId = 0
            m_MaxJrnlScanBytes = 0

        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            Throw
        Finally
            cSPI.SPI_RoutinePop(Routine)
        End Try
    End Sub

    ''' <summary>
    ''' After a full scan, moves a relation's position and pending start to the current journal end
    ''' so that earlier changes are not replayed. It does nothing while CurJrnlEnd is 0 or the
    ''' relation is unknown. The nonzero StartUSN can make the next ReadChangeJournal restart there.
    ''' </summary>
    Public Sub SaveUSNForFullScan(ByVal RelIdx As Integer)
        Dim Routine As Integer

        Try
            Routine = cSPI.SPI_RoutinePush(ModuleName & ".SaveUSNForFullScan", -2)

            Dim USNstate As USNStatus = Nothing
            If m_USNstatus.TryGetValue(RelIdx, USNstate) Then
                With USNstate
                    If CurJrnlEnd Then
                        cSPI.cSPILog.InsertMsg(String.Format("Updating checkpoint USN from {0} to {1}. ", .USN, m_CurJrnlEnd))
                        .USN = m_CurJrnlEnd
                        .StartUSN = m_CurJrnlEnd
                    End If
                End With
            End If

        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            Throw
        Finally
            cSPI.SPI_RoutinePop(Routine)

        End Try
    End Sub

    ''' <summary>
    ''' Returns True when a journal entry is at or past the relation's position: for an unknown
    ''' relation, a different JournalId, or a USN at or above .USN. For example, a position of 0x500
    ''' rejects 0x4F0 and accepts 0x500.
    ''' </summary>
    Public Function CanProcessUSN(ByVal RelIdx As Integer, ByVal JournalId As Int64, ByVal USN As Int64) As Boolean
        Dim State As USNStatus = Nothing

        If m_USNstatus.TryGetValue(RelIdx, State) Then
            CanProcessUSN = False

            With State
                If JournalId <> .JournalId OrElse USN >= .USN Then
                    CanProcessUSN = True
                End If
            End With
        Else
            CanProcessUSN = True
        End If
    End Function
End Class
End Namespace
