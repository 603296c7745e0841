' Chooses the next unit of monitoring work for a sync job and schedules wakeups for the loop that
' waits for that work. AddAlarm arms one SPITimer for each alarm kind. SPIAlarm_Alarm, given an
' alarm id, sets the manual-reset work-ready event, and SignalWorkIsReady sets it too. The
' constructor places that event first in a wait-handle array, ahead of two queue-manager handles.
' PrepareMonitor must run under the LockTables mutex: it clears retry counters and then loads
' retries and intervals. GetNextEvent loads queued scans and reads change journals only while
' queue-size thresholds allow, and it drops requests that duplicate the retry queue.
' StopMonitoringRelation sends EndRelation requests to each monitored root unless locks are being
' kept.
Imports System.Collections.Generic
Imports System.IO
Imports System.Linq
Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.Threading.Tasks
Imports System.Windows.Forms
Imports SPIComConfigLib.SPIComConfig
Imports SPIComConfigLib.SPIComConfigSettings
Imports SPIComServiceSetLib.SPIComServiceSet
Imports WelreRix
Imports SPIFileIOShared
Imports SPIStdBaseLib
Imports SPIStdBaseLib.SPIBase
Imports SPIStdBaseLib.SPIStdBase
Imports SPIStdBaseLib.SPIStrings
Imports SPIStdBaseWLib
Imports SPIStdEnumLib
Imports SyncCommonLib
Imports SyncCommonLib.SyncCommon
Imports SyncCommonLib.SyncCommonConst
Imports SyncCommonLib.SyncCommonEnums
Imports SyncCommonLib.SyncCommonTypes
Imports SyncCommonLib.SyncCommonUtils
Imports SyncObjSecurityLib
Imports SyncQMgrLib
Imports SyncSQLDBLib
Imports SyncSQLDBLib.SureSyncEntities
Imports System.Data.Entity
Imports GalbeTec.SPICustomWindow
Imports SyncScheduling
Imports SPIComServiceSetLib

Namespace SyncFilesRoot
Partial Friend Class SyncWatch

    Const ModuleName As String = "SyncWatch"

    ''' <summary>
    ''' Backing field for ActiveInterval. Nothing means no interval is active, and
    ''' MayLoadQueuedScans and GetNextEvent then refuse to load queued scans.
    ''' </summary>
    Dim _ActiveInterval As TInterval
    ''' <summary>
    ''' Cleared by the constructor. Nothing shown here sets it again.
    ''' </summary>
    Private m_IntervalsInitialized As Boolean
    ' --------------------------------------------------------------------
    ' Timer Scheduling support
    ' --------------------------------------------------------------------
    Const ONE_MINUTE As Long = 60& * ONE_SECOND
    ''' <summary>
    ''' Each constant is built from ONE_SECOND, so all of them share its unit. ONE_DAY is 24 * 60 *
    ''' 60 = 86,400 ONE_SECOND units. The &amp; suffix keeps the multiplication in Long.
    ''' </summary>
    Const ONE_HOUR As Long = 60& * ONE_MINUTE
    Const ONE_DAY As Long = 24& * ONE_HOUR
    ' --------------------------------------------------------------------
    Private m_Timers(EnumTimerAlarms.AlarmEnumCount) As SPITimer
    ''' <summary>
    ''' Holds the target UTC time of each armed alarm, indexed by EnumTimerAlarms. DBDateSafeMax
    ''' means no alarm is pending. AddAlarm compares against it so that an armed alarm is only ever
    ''' moved earlier.
    ''' </summary>
    Private m_AlarmTimes(EnumTimerAlarms.AlarmEnumCount) As Date
    Private m_Intervals As List(Of TInterval) = New List(Of TInterval)
    Private m_MinTimeForProcessQueue As Date = DBDateZero
    '  Variables related to SyncWatch Event handling Design
    Private m_EventWaits() As System.Threading.WaitHandle
    ''' <summary>
    ''' Exposed read-only through FlushingChangeJournal. Nothing shown here changes it from False.
    ''' </summary>
    Private m_FlushingChangeJournal As Boolean = False

    Private m_MonitorLocks As Boolean
    Friend RetryJournalLockRequest As Boolean
    Public WriteQueueCollectionLock As SPIMutexTraced = New SPIMutexTraced("WriteQueueCollectionLock")

    Public Property ActiveInterval() As TInterval
        Get
            Return _ActiveInterval
        End Get
        Set(ByVal value As TInterval)
            ' Transitions are logged only once. Setting Nothing twice logs a single "Between
            ' Intervals". Setting an interval whose IntervalId equals the current one keeps the
            ' existing object rather than the new instance.
            If value Is Nothing Then
                If Not _ActiveInterval Is Nothing Then
                    _ActiveInterval = Nothing
                    If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg("Between Intervals. ", True, True)
                End If
            ElseIf _ActiveInterval Is Nothing OrElse value.IntervalId <> _ActiveInterval.IntervalId Then
                _ActiveInterval = value
                If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg($"{NameOf(ActiveInterval)}.{NameOf(_ActiveInterval.IntervalId)}={_ActiveInterval.IntervalId:n0}", True, True)
            End If
        End Set
    End Property

    Private _BetweenIntervals As Boolean

    Public Property BetweenIntervals As Boolean
        Get
            Return _BetweenIntervals
        End Get
        Set(ByVal value As Boolean)
            _BetweenIntervals = value
        End Set
    End Property
    ''' <summary>
    ''' Deadline that GetNextEvent passes to GetJrnlWork and then moves forward. DBDateZero means no
    ''' deadline has been set. The value is kept in UTC and converted to local time only for the
    ''' log.
    ''' </summary>
    Private Property m_TimeForNextJrnlWork As Date
        Get
            Return _TimeForNextJrnlWork
        End Get
        Set(ByVal value As Date)
            If value <> _TimeForNextJrnlWork Then
                _TimeForNextJrnlWork = value
                If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg($"{NameOf(m_TimeForNextJrnlWork)}.ToLocalTime={_TimeForNextJrnlWork.ToLocalTime:yyyy-MM-dd HH:mm:ss}", True, True)
            End If
        End Set
    End Property
    ''' <summary>
    ''' Sets the event in slot 0 of m_EventWaits. Because it is a ManualResetEvent, it stays
    ''' signaled until something resets it.
    ''' </summary>
    Friend Sub SignalWorkIsReady()
        If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg("Signal WorkIsReadyEvent", True, True)
        m_WorkIsReadyEvent.Set()
    End Sub
    Private _TimeForNextJrnlWork As Date = DBDateZero

    ''' <summary>
    ''' Created already signaled, so the first wait on it returns at once and the first pass looks
    ''' for work without waiting for an alarm.
    ''' </summary>
    Private m_WorkIsReadyEvent As New ManualResetEvent(True)
    Public ReadOnly Property FlushingChangeJournal As Boolean
        Get
            Return m_FlushingChangeJournal
        End Get
    End Property
    Friend Property FlushMinTime As Date = DBDateZero

    ''' <summary>
    ''' DateTime is treated as UTC, because it is subtracted from Date.UtcNow. An alarm that is
    ''' already running is only restarted when the new time is earlier than the stored one.
    ''' </summary>
    Friend Sub AddAlarm(ByVal DateTime As Date, ByVal ItemData As EnumTimerAlarms)

        Dim EnterExitLvl As Integer

        Try
            EnterExitLvl = cSPI.SPIEnter("SyncWatch.AddAlarm", 1)

            Dim Timer As SPITimer
            Dim NewInterval As Double

            ' If the Timer is already enabled and the Timer would not be changed,
            ' don't start the timer over again

            Timer = m_Timers(ItemData)

            ' Example: if the alarm is armed for 10:00, a request for 10:05 returns here and
            ' leaves it alone. A request for 09:55 falls through and re-arms the timer.
            If Timer.Enabled AndAlso DateTime >= m_AlarmTimes(ItemData) Then
                Exit Sub
            End If

            NewInterval = DateTime.Subtract(Date.UtcNow).TotalMilliseconds
            ' The extra 15 ms makes the timer fire just after the target time rather than a moment
            ' before it.
            NewInterval += 15

            ' Past-due or nearly due targets get a 10 ms delay. Example: a target 20 ms in the
            ' past gives -20 + 15 = -5 ms, which becomes 10 ms.
            If NewInterval <= 2 Then

                NewInterval = 10

            ElseIf NewInterval > Int32.MaxValue Then

                ' 
                ' Max interval on timer control is a 32-bit integer,
                ' a little over 24 days in milliseconds.
                ' If we really need a longer interval,
                ' we'll have to construct our own timer.
                ' 
                NewInterval = Int32.MaxValue

            End If

            ' The target is recorded before the timer starts, so a later AddAlarm call compares
            ' against the new time.
            m_AlarmTimes(ItemData) = DateTime
            Timer.Interval = NewInterval
            Timer.StartTimer(0)

        Catch ex As Exception
            ' The error is attached and then rethrown, so callers still see the failure.
            SPI_AssertErrAttach(ex)
            Throw

        Finally
            cSPI.SPIExit(EnterExitLvl)
        End Try

    End Sub

    ''' <summary>
    ''' ItemData 0 stops every timer from index 1 upward, because slot 0 is never created, and
    ''' leaves m_AlarmTimes unchanged. A specific alarm also has its stored time reset to
    ''' DBDateSafeMax.
    ''' </summary>
    Public Sub CancelTimers(ByVal ItemData As EnumTimerAlarms)
        If ItemData = 0 Then
            Dim i As Integer, n As Integer

            n = UBound(m_Timers)

            For i = 1 To n
                m_Timers(i).StopTimer()
            Next
        Else
            m_AlarmTimes(ItemData) = DBDateSafeMax
            m_Timers(ItemData).StopTimer()
        End If

    End Sub

    ''' <summary>
    ''' Does nothing when the relation is missing or does not use the change journal. Errors are
    ''' recorded rather than rethrown, so callers continue.
    ''' </summary>
    Public Sub StopMonitoringRelation(ByVal RelationIndex As Integer)
        Dim EnterExitLvl As Integer
        Try
            EnterExitLvl = cSPI.SPIEnter("SyncWatch.StopMonitoringRelation", 1)

            If JobSet(RelationIndex, False) Is Nothing OrElse Not JobSet(RelationIndex, False).UseChangeJournal Then Exit Sub

            For Each RootPath As RootPathItem In JobSet(RelationIndex, False).Roots.RootPathDictionary.Values
                ' 
                ' Loop through root directories
                ' 
                With RootPath
                    ' Only roots that are valid, still monitored and journal-connected are
                    ' handled. MonitorDir is cleared first, so a root is stopped at most once even
                    ' when no EndRelation request is sent.
                    If .IsValid AndAlso .MonitorDir AndAlso .ComService.JrnlConnected Then
                        .MonitorDir = False

                        ' Bitwise test: any nonzero result of CancelFlags And KeepLocks counts as
                        ' True. In that case locks are preserved and no EndRelation request is
                        ' sent.
                        If (CancelFlags And SPIFileIOShared.CommandRequest.CommandFlags.KeepLocks) Then
                            cSPI.cSPILog.InsertMsg("Preserving Locks - No EndRelation will be sent. ", True, True)
                        Else
                            Dim FileTaskRequest As RequestMonitor = New RequestMonitor

                            ' Each request gets a fresh Guid. It carries no rules, and its journal
                            ' id and USN fields are zero.
                            FileTaskRequest.RequestId = Guid.NewGuid
                            FileTaskRequest.Flags = 0
                            FileTaskRequest.JobDisplayId = ServiceSet.JobDisplayId
                            FileTaskRequest.JobId = ServiceSet.JobId
                            FileTaskRequest.RelationId = JobSet(RelationIndex, False).RelationId

                            FileTaskRequest.RequestType = RequestMonitor.RequestTypes.EndRelation
                            FileTaskRequest.RootIndex = .RootIndex
                            FileTaskRequest.RootPath = .Path
                            FileTaskRequest.Rules = Nothing
                            FileTaskRequest.StartJournalId = 0
                            FileTaskRequest.StartUSN = 0
                            FileTaskRequest.StopUSN = 0
                            Try
                                Dim Response As ResponseToRequest

                                ' A non-null response that carries ExData is turned into an
                                ' exception and thrown into the catch below. There, message 4475
                                ' is recorded without AddToSaved, and the loop moves on to the
                                ' next root.
                                Response = JrnlMonRequest(.ComService, FileTaskRequest)
                                If Not Response Is Nothing Then
                                    If Not Response.ExData Is Nothing Then
                                        Throw Response.ExData.CreateSPIException(cSPI)
                                    End If
                                End If

                            Catch ex As Exception
                                cSPI.SPI_ErrAttach(0, SPI_Msg(4475), False, DLLErrorCode:=-1, AddToSaved:=False, Exception:=ex)

                            End Try

                        End If
                    End If
                End With
            Next

        Catch ex As Exception
            SPI_AssertErrAttach(ex)

        Finally
            cSPI.SPIExit(EnterExitLvl)
        End Try

    End Sub
    ''' <summary>
    ''' The order of m_EventWaits fixes each handle's index: 0 is work ready, 1 is completed
    ''' request, 2 is journal work queued.
    ''' </summary>
    Public Sub New()
        Dim EnterExitLvl As Integer
        Try
            EnterExitLvl = cSPI.SPIEnter("SyncWatch.New", 1)

            ReDim m_EventWaits(2)
            m_EventWaits(0) = m_WorkIsReadyEvent
            m_EventWaits(1) = cQueueMgr.CompletedRequestReady
            m_EventWaits(2) = cQueueMgr.JrnlWorkQueued
            m_IntervalsInitialized = False
            Me.ActiveInterval = Nothing

            Dim etaType As EnumTimerAlarms
            ' Only the alarms from AlarmIntervalStarts to AlarmIntervalEnds start at
            ' DBDateSafeMax. Other slots keep the default Date value.
            For etaType = EnumTimerAlarms.AlarmIntervalStarts To EnumTimerAlarms.AlarmIntervalEnds
                m_AlarmTimes(etaType) = DBDateSafeMax
            Next

            ' Timers are created from index 1 upward. AlarmType = i ties each timer to its
            ' EnumTimerAlarms value, which is the id that comes back as AlarmId.
            For i As Integer = 1 To UBound(m_Timers)
                m_Timers(i) = New SPITimer(0, SPITimer.TimerTypes.SyncWatchAlarm)
                m_Timers(i).EventType = Progress.EnumTimers.SyncWatch
                m_Timers(i).AlarmType = i
            Next

        Catch ex As Exception
            ' A construction failure is not rethrown. It is reported through SyncStatus as an init
            ' abort.
            AssertDebugNotify(ex)
            cSyncCommon.SyncStatus = SyncStsTypes.SyncStsErrorAbortInit      ' Report this error
        Finally
            cSPI.SPIExit(EnterExitLvl)
        End Try
    End Sub
    Dim m_EndMonitoringPendingFlags As Integer

    '  ------------------------------------------------------------------------------------------
    '	PrepareMonitor ()
    ' 
    '	Call this routine to initialize the monitoring of open files.
    '  ------------------------------------------------------------------------------------------
    '  ------------------------------------------------------------------------------------------
    Private Sub PrepareMonitor()
        '  ------------------------------------------------------------------------------------------
        Dim EnterExitLvl As Integer

        ' LockTables is released in Finally, so the mutex is freed even on the early Exit Sub for
        ' quitting and when a later step throws.
        Try
            EnterExitLvl = cSPI.SPIEnter("SyncWatch.PrepareMonitor", 1)

            '**********************************************************************
            '*  Wait for Completion of Backup Process and Prior Run
            '*  before starting to set up for a new Monitor
            '**********************************************************************

            cSyncCommon.LockTables.WaitOne()

            ' A status at or above SyncStsQuiting means shutdown is under way, so nothing is reset
            ' or loaded.
            If cSyncCommon.SyncStatus >= SyncStsTypes.SyncStsQuiting Then Exit Sub
            cSyncCommon.SyncStatus = SyncStsTypes.SyncStsReady

            ' One context is used for every initialized job. The Where clause skips rows whose
            ' counters are already zero, so only rows that need it are written.
            Using DB = cSyncDBAccess.CreateDBContext(IsolationLevel.ReadCommitted, 0, False)
                For Each JobItem As JobItem In JobSet.InitializedJobs
                    cSyncDBAccess.ExecuteSqlCommand(DB, "Update QueuedScans Set RetryCount=0, OpenRetryCount=0 " +
                                                        " Where RelationId=@P0 " +
                                                        " and (RetryCount<>0 or OpenRetryCount<>0)",
                                                        JobItem.RelationId)
                Next
            End Using

            ' Retries are loaded after the counters are zeroed, so the loaded items start with
            ' fresh counts. Intervals are set up last.
            LoadQueuedRetriesForJobSet()

            InitializeMonitorIntervals()
        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            Throw

        Finally
            cSPI.SPIExit(EnterExitLvl)
            cSyncCommon.LockTables.ReleaseMutex()
        End Try
    End Sub

    Public Sub SPIAlarm_Alarm(ByVal Timer As SPITimer, ByVal AlarmId As EnumTimerAlarms)
        Dim EnterExitLvl As Integer

        Try
            EnterExitLvl = cSPI.SPIEnter("SyncWatch.SPIAlarm_Alarm AlarmId=" + AlarmId.ToString, 1)
            Select Case AlarmId

                ' NeedIntervalCheck is set before the event is signaled, so the woken loop already
                ' sees the flag.
                Case EnumTimerAlarms.AlarmIntervalEnds
                    NeedIntervalCheck = True
                    SignalWorkIsReady()

                Case Else
                    SignalWorkIsReady()

            End Select

        Catch ex As Exception
            SPI_AssertErrAttach(ex)

        Finally
            cSPI.SPIExit(EnterExitLvl)
        End Try

    End Sub


    ''' <summary>
    ''' New scans are loaded only when the next queued scan is due before EarliestPending, the
    ''' queues are under their limits (if enough queued backups are available, no new ones are
    ''' loaded), the scan is due within 15 minutes and an interval is active.
    ''' </summary>
    Private Function MayLoadQueuedScans(SelfGenChanges As Integer, NumJrnlEvents As Integer, EarliestPending As Date) As Boolean
        ' All conditions must hold. Example: SelfGenChanges 250 with NumJrnlEvents 12 fails the
        ' second test. So does a RequestQueueCount of 40, or a next scan due 20 minutes from now.
        Return NextQueuedScanDate < EarliestPending AndAlso (SelfGenChanges < 200 OrElse NumJrnlEvents < 10) AndAlso
               cQueueMgr.RequestQueueCount < 40 AndAlso cQueueMgr.DelayedRequestCountForNonTemp < 40 AndAlso
               NextQueuedScanDate <= Date.UtcNow.AddMinutes(15) AndAlso
               Not ActiveInterval Is Nothing
    End Function

    ' ----------------------------------------------------------------------------
    ' ----------------------------------------------------------------------------
    Private Function GetNextEvent() As FileTaskRequest

        Dim EnterExitLvl As Integer
        Dim JrnlWork As FileTaskRequest = Nothing
        Dim SelfGenChanges As Integer
        Dim NumJrnlEvents As Integer
        Dim EarliestPending As Date

        Try
            EnterExitLvl = cSPI.SPIEnter("SyncWatch.GetNextEvent", 1)
            ' 
            ' Don't bother removing events from the queue if we are not monitoring.
            '   This will allow us to preserve old events after monitoring is stopped.
            ' 
            If Not CurJobItem.UseChangeJournal Then cQueueMgr.ClearEventFilter()
            ' 
            ' If we have a large number of 'pending' self generated changes and large number of queued
            '   scans pending, don't load more. This keeps down the amount of memory taken for SelfGen changes.
            ' 
            With cQueueMgr
                SelfGenChanges = .SelfGenChangeEventsCount

                cSPI.TraceCPUUsageForProcess()  ' Save the current CPU usage with the log

                If cSPI.cSPILog.LogIsActive Then
                    cSPI.cSPILog.InsertMsg($"NextQueuedScanDate.ToLocalTime={NextQueuedScanDate.ToLocalTime:yyyy-MM-dd HH:mm:ss}, SelfGenChangeEventsCount={SelfGenChanges:n0}" & vbCrLf &
                                           $"NumPendingScans={NumPendingScans(False):n0}", True, True)
                End If

                ' The journal queue count is read once per call. The thresholds below, including
                ' those reused after each GoTo, work from this value and from SelfGenChanges.
                NumJrnlEvents = .JrnlWorkQueueCount(EarliestPending)
                If MayLoadQueuedScans(SelfGenChanges, NumJrnlEvents, EarliestPending) Then
                    LoadScansIntoQueueManager(NumJrnlEvents, EarliestPending)
                End If
                If JobSet.HasArchiveRoots OrElse JobSet.HasBackupRoots Then
                    If SyncRunMode = SyncRunModes.SyncRunAuto Then
                        ' Static keeps its value across calls. Starting at DBDateZero, the first
                        ' auto-mode call launches thinning, and later calls launch it again at
                        ' most once every 12 hours. The task is started and not awaited.
                        Static ThinScansTime As Date = DBDateZero

                        If Date.UtcNow >= ThinScansTime Then
                            ThinScansTime = Date.UtcNow.AddHours(12)
                            Task.Factory.StartNew(Sub() GenerateThiningScans(ThinScansTime))
                        End If
                    End If
                End If
' Loop point. CheckRetryDuplicate jumps back here after discarding a duplicate request.
GetNextJournalItem:
                JrnlWork = Nothing
                ' 
                ' 12/17/2009 Change to pull SQL protection work
                '   first in a separate queue that does not affect other relations. 
                ' 
                If CurJobItem.IsSQLProtectionJob Then
                    ' SQL protection jobs take work from their own queue first. Journal work is
                    ' only considered when that queue yields nothing.
                    JrnlWork = CurJobItem.GetNextSQLEvent()
                End If
                ' 
                ' If we didn't get any SQL work and there are scans queued for the current job, add them here
                ' 
                If JrnlWork Is Nothing Then
                    If MayLoadQueuedScans(SelfGenChanges, NumJrnlEvents, EarliestPending) Then
                        LoadScansIntoQueueManager(NumJrnlEvents, EarliestPending)
                    End If
                    ' Journal work is requested with the current m_TimeForNextJrnlWork deadline.
                    JrnlWork = .GetJrnlWork(m_TimeForNextJrnlWork, False)
                    If JrnlWork Is Nothing Then
                        ' 
                        ' Nothing else to do. Were we called to look for more work? If we don't already have work in the current queue
                        '   Let's add more to the global journal queue
                        ' 
                        If (m_TimeForNextJrnlWork = DBDateZero) OrElse NextQueuedScanDate < m_TimeForNextJrnlWork Then
                            If NextQueuedScanDate <> DBDateSafeMax Then
                                If SelfGenChanges < 200 OrElse NumJrnlEvents < 10 Then
                                    ' 
                                    ' If queued queued scans where ready date is eariler that the current time
                                    '  Don't add new scans. This paces the rate of scans and prevents excessive locking on common files
                                    ' 
                                    If .RequestQueueCount < 40 AndAlso .DelayedRequestCountForNonTemp < 40 AndAlso
                                                    Not ActiveInterval Is Nothing Then
                                        ' 
                                        ' If all queued scans are after now, move them all into the journal queue
                                        ' 
                                        m_TimeForNextJrnlWork = NextQueuedScanDate
                                        ' JrnlWork is Nothing here, so the duplicate check is
                                        ' skipped and the method continues with the journal read.
                                        GoTo CheckRetryDuplicate
                                    End If
                                End If
                                m_TimeForNextJrnlWork = Date.UtcNow.AddSeconds(30)
                            End If
                        End If
                    End If
                End If
                ' 
                ' If a request comes in before it should be processed
                '   it means this request is probably repeating a request that already exists in our retry queue
                '   and was left from the last run (not recovered earlier in this run). Discard this request to
                '   avoid duplicate processing.
                ' 
CheckRetryDuplicate:
                ' Only journal-driven requests that are not yet due are checked. Queued scans are
                ' exempt. The lookup key is Subfolder and PrimaryFileName joined together.
                If Not JrnlWork Is Nothing AndAlso Not JrnlWork.FromQueuedScan AndAlso JrnlWork.WhenToProcess > Date.UtcNow Then
                    Dim SubPathPlusFile As String = JrnlWork.Subfolder & JrnlWork.PrimaryFileName

                    If IsRetryPresent(JobSet(JrnlWork.IdxRel, False).RelationId, SubPathPlusFile) Then
                        If cSPI.cSPILog.LogIsActive Then
                            cSPI.cSPILog.InsertMsg("Discarding request that duplicates an item in our retry queue. " &
                                         $"RelationId={JobSet(JrnlWork.IdxRel, False).RelationId}, Subpath={SubPathPlusFile}", True, True)
                        End If
                        ' The request is checkpointed and released back to the queue manager
                        ' before being dropped, and then another item is fetched.
                        CheckpointRequest(JrnlWork, False)
                        .ReleaseJrnlWorkItem(JrnlWork)
                        JrnlWork = Nothing
                        GoTo GetNextJournalItem
                    End If
                End If
            End With

            ' AndAlso binds tighter than OrElse, so journals are read in either of two cases. The
            ' first is when the queues are small: 10 or fewer events and both request counts under
            ' 40. The second is when there are many self-generated changes: 200 or more, with
            ' events and both request counts under 200. Example: 150 events, 300 self-generated
            ' changes and 100/100 requests meet the second case.
            If NumJrnlEvents <= 10 AndAlso
                cQueueMgr.RequestQueueCount < 40 AndAlso cQueueMgr.DelayedRequestCountForNonTemp < 40 _
                OrElse
                SelfGenChanges >= 200 AndAlso NumJrnlEvents < 200 AndAlso
                cQueueMgr.RequestQueueCount < 200 AndAlso cQueueMgr.DelayedRequestCountForNonTemp < 200 _
            Then
                ReadChangeJournals(False)
            End If

            If JrnlWork Is Nothing Then
                ' When there is no work, the retry count shown in progress is recomputed instead.
                cProgress.ComputeNumQueuedForRetry()
            Else

                With JrnlWork
                    ' 
                    ' 2022-03-15 - Insert an event log entry when a folder is renamed or timestamp changed
                    ' 
                    If .IsFolder AndAlso Not .FromQueuedScan AndAlso CBool(.MonReason And (EnumMonReasons.JrnlEventRenole Or EnumMonReasons.JrnlEventRetime)) Then
                        Dim msg As String = ""

                        ' Retime takes precedence, so an event that has both bits is logged as a
                        ' retime.
                        If CBool(.MonReason And EnumMonReasons.JrnlEventRetime) Then
                            msg = SPI_Msg(6171)

                        ElseIf .TriggerPathIdx >= 0 AndAlso Len(.ActionPaths(.TriggerPathIdx).NewFileName) > 0 Then
                            ' 
                            ' Display rename if subpath has changed, otherwise wait for file
                            ' 
                            If Not cSPI.SPI_GetDirFromPath(.ActionPaths(.TriggerPathIdx).NewFileName, True).Equals(.Subfolder, StringComparison.InvariantCultureIgnoreCase) Then
                                msg = String.Format(SPI_Msg(6172),
                                                    JobSet(.IdxRel, False).Roots.RootPathsByRootIndex(.ActionPaths(.TriggerPathIdx).RootIndex).Path &
                                                    .ActionPaths(.TriggerPathIdx).NewFileName)
                            End If

                        Else
                            msg = SPI_Msg(6173)
                        End If

                        If Len(msg) > 0 Then
                            msg &= $"Journal Event Time={.EventTime.ToLocalTime:yyyy-MM-dd HH:mm:ss} "
                            ' A negative TriggerPathIdx falls back to the first action path for
                            ' the root lookup.
                            Dim DirsIdx As Integer = .TriggerPathIdx
                            If DirsIdx < 0 Then DirsIdx = 0
                            Dim RootInfo As RootPathItem = JobSet(.IdxRel, False).Roots.RootPathsByRootIndex(.ActionPaths(DirsIdx).RootIndex)
                            cSyncCommon.LogEvent(EventSeverity.SPIInformation,
                                                EventCategory.Monitor,
                                                msg, .EventTime,
                                                RootInfo.Path & .Subfolder & .PrimaryFileName, , RootInfo.ComServiceName, , , , JobSet(.IdxRel, False).RelationId,
                                                , True, , RootInfo.RootPathId, 0, "[" & .ComServerName & "]" & RootInfo.Path & .Subfolder & .PrimaryFileName)
                        End If
                    End If
                End With
            End If
        Catch ex As Exception
            ' Exceptions are not rethrown. The method returns whatever JrnlWork holds at that
            ' point, which may be Nothing.
            AssertDebugNotify(ex)

        Finally
            cSPI.SPIExit(EnterExitLvl)
        End Try
        Return JrnlWork

    End Function
End Class
End Namespace
