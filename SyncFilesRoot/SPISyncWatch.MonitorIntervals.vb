' Handles a monitor's daily time-interval schedule and how folder watches and change journals are
' started and checkpointed. InitializeMonitorIntervals fills m_Intervals, either from the
' monitor's schedule or as one all-day interval, sets ActiveInterval to -1 and calls
' ScanMonitorIntervals. ScanMonitorIntervals uses TestIfInInterval to choose the active interval
' or the next start time, then changes status, runs scripts, sends alerts and sets alarms.
' StartMonitoring merges m_NewDirRecs into m_DirRecs under WriteQueueCollectionLock and always
' ends by calling StartChangeJournals. CheckpointChangeJournals saves queue items and checkpoints
' each relation/volume pair. ActiveInterval is shared state: -1 means not yet scanned, 0 means
' between intervals and a positive value is an index into m_Intervals.
Imports Microsoft.Win32
Imports Microsoft.VisualBasic.Compatibility.VB6
Imports Microsoft.VisualBasic
Imports System.Threading
Imports System.Security.AccessControl
Imports System.Security.Principal
Imports Microsoft.Win32.SafeHandles
Imports Rebex.Net.Sftp.SftpExtensionNames
Imports System.Runtime.InteropServices

Namespace SyncFilesRoot
Partial Class SPISyncWatch
    Implements IDisposable

    'Default 5 seconds


    Private Sub CheckpointChangeJournals(Optional ByVal IsIdle As Boolean = False)
        Dim iRoutine As Integer

        Try
            ' Every push returns a handle that the Finally block pops, so each exit path keeps the
            ' routine stack balanced.
            iRoutine = cSPI.SPI_RoutinePush("SPISyncWatch.CheckpointChangeJournals")

            ' Queue items are written before the run-mode test, so unattended runs still save them
            ' even though they skip checkpointing.
            SyncWatch.WriteQueueTableItems()
            If SyncRunMode = SyncCommonLib.SyncCommon.SyncRunModes.SyncRunModeUnattended Then
                Return
            End If

            ' Keys are "relation|VolumeKey", so each volume is checkpointed once per relation. For
            ' example, relation 2 with roots C:\a and C:\b on one volume gives the single key
            ' "2|<VolumeKey>", while a second relation on that volume adds its own key.
            Dim colVolumes As New Dictionary(Of String, SPIVolumeInfo)
            Dim iRelNum As Integer
            Dim iPathIdx As Integer
            Dim sKey As String

            For iRelNum = 1 To RelSet.Count
                ' A relation is skipped if its slot is empty, it lacks the
                ' MonitorChangeJournal_OLD flag, or UseChangeJournal is off; the same filter is
                ' used in StartChangeJournals.
                If RelSet.Item(iRelNum, False) Is Nothing Then
                ElseIf (RelSet.Item(iRelNum, False).Flags And SVBConstants.MonitorChangeJournal_OLD) = 0 Then
                    '   Nope, not monitored with change journals.
                ElseIf RelSet.Item(iRelNum, False).UseChangeJournal = False Then
                Else
                    For iPathIdx = 1 To RelSet.Item(iRelNum, False).Roots.Count
                        ' Invalid roots are skipped, so their volumes are not checkpointed.
                        If RelSet.Item(iRelNum, False).Roots.Item(iPathIdx).IsValid = False Then
                            'We should have already removed change journals from disconnected drives when this RootPathItem was invalidated.  
                        Else
                            With RelSet.Item(iRelNum, False).Roots.Item(iPathIdx).Volume
                                sKey = iRelNum.ToString & "|" & .VolumeKey
                                If colVolumes.ContainsKey(sKey) = False Then
                                    colVolumes.Add(sKey, RelSet.Item(iRelNum, False).Roots.Item(iPathIdx).Volume)
                                End If
                            End With
                        End If
                    Next
                End If
            Next

            Dim kvp As System.Collections.Generic.KeyValuePair(Of String, SPIVolumeInfo)
            Dim iDelim As Integer, lRelNum As Integer
            With colVolumes
                For Each kvp In colVolumes

                    With kvp.Value
                        ' When idle, the volume's checkpoints are updated first so
                        ' CkptChangeJournal saves those idle values.
                        If IsIdle Then
                            .UpdateCheckpointsForIdle()
                        End If
                        ' The relation number is read back from the key prefix, e.g. "12|X" gives
                        ' IndexOf 2 and Substring(0, 2) = "12".
                        iDelim = kvp.Key.IndexOf("|")
                        lRelNum = CInt(kvp.Key.Substring(0, iDelim))
                        .CkptChangeJournal(lRelNum)
                    End With
                Next
            End With


        Catch ex As Exception
            ' Errors are reported and swallowed, so a checkpoint failure never reaches the caller.
            AssertDebugNotify(ex)

        Finally
            cSPI.SPI_RoutinePop(iRoutine)

        End Try

    End Sub


    '   Send the monitor Alert email:
    '       Alert detected by MSPIFileSync or by service MSPIAgentSvc
    Private Sub SendMonitorAlert(ByVal ForceAlert As Boolean)
        ' A Static local keeps its value between calls on this instance; starting at 1900 means
        ' the first alert is never held back.
        Static dtNextAlert As New Date(1900, 1, 1)

        Dim sSubject As String = ""
        Dim bSent As Boolean

        ' Only Monitor objects send alerts; all others return at once.
        If SyncObjType <> SyncAsyncMsgsLib.SyncAsyncMsgs.SyncObjectTypes.Monitor Then
            Exit Sub

        ElseIf Len(cSyncCommon.AlertMsg) <= 0 _
                OrElse Len(RelSet.AlertUserId) <= 0 _
                OrElse cSyncCommon.MaxAlertErrorLevel < cSyncCommon.AlertThreshold Then
            '   Nope, Nothing to do..

        ElseIf DateTime.UtcNow < dtNextAlert AndAlso Not ForceAlert Then

        Else
            ' The next allowed time is set before sending, so unforced alerts are spaced at least
            ' 2 minutes apart even when sending fails.
            dtNextAlert = DateTime.UtcNow.AddMinutes(2)

            ' A header naming product, monitor, user, machine and version goes before the
            ' collected alert text.
            cSyncCommon.AlertMsg = String.Format("{0} Alert for Monitor='{1}', User={2}, Machine={3}, Ver={4}. ", _
                                            cSPI.ProductName, _
                                            RelSet.Name, _
                                            cSPI.SPI_GetLogonId(), _
                                            cSPI.SPI_GetComputerName(), _
                                            SPI_AssemblyVersion()) & vbNewLine & cSyncCommon.AlertMsg

            ' The subject is built from message 3484. The body is the alert text, a short local
            ' timestamp and message 3485.
            bSent = SendEmailAlertByAlertName(RelSet.AlertUserId, _
                                           String.Format(SPI_Msg(3484), cSPI.ProductName, cSPI.SPI_GetComputerName(), RelSet.Name), _
                                           cSyncCommon.AlertMsg & vbNewLine & vbNewLine & Now.ToString("g") & " " & String.Format(SPI_Msg(3485), cSPI.ProductName), "", "")
            ' When sending fails, the error is cleared and a statistic event of category 114 is
            ' logged and counted in Progress.
            If Not bSent Then
                cSPI.SPI_ErrClear()
                cSyncCommon.LogEvent(SVBConstants.sStatistic, CType(114, SPICommonLib.SPICommon.EventCategory), SPI_Msg(529, RelSet.AlertUserId, sSubject), "", False, "", False, 0L, 0.0, -1, False, False)
                Progress.UpdateCountersByEvent(SVBConstants.sStatistic, CType(114, SPICommonLib.SPICommon.EventCategory), False, MSPISyncProgress.ProgressTypes.estep)
            End If

            ' The level and text are reset whether or not the mail went out. In the skipped
            ' branches above they are kept, so text keeps collecting until an alert is sent.
            cSyncCommon.MaxAlertErrorLevel = SPICommonLib.SPICommon.EventSeverity.sSuccess
            cSyncCommon.AlertMsg = ""

        End If

    End Sub


    Private Sub InitializeMonitorIntervals()
        Dim iRoutine As Integer = cSPI.SPI_RoutinePush("SPISyncWatch.InitializeMonitorIntervals")

        If SyncObjType = SyncAsyncMsgsLib.SyncAsyncMsgs.SyncObjectTypes.Monitor Then
            ' Monitors load their intervals from the schedule that cSyncCommon.ScheduleId
            ' identifies.
            MSPISyncScheduling.LoadMonitorIntervals(cSyncCommon.ScheduleId, m_Intervals)

        Else
            '   Simulate the defaults:
            '   Default Interval for NON-scheduled monitors.
            Dim iDay As Integer
            ' Other objects get one interval at index 1; index 0 is unused because every loop over
            ' m_Intervals starts at 1. It runs from 0 to 86400 seconds, i.e. the whole day.
            ReDim m_Intervals(1)
            m_Intervals(1) = New MSPISyncScheduling.TInterval
            With m_Intervals(1)
                .FilterFileSize = RelSet.DefFilterFileSize
                .StartTime = 0
                .EndTime = 86400
                .Flags = 0
                .IntervalId = 1
                .PriorityID = 0
                .ScheduleId = cSyncCommon.ScheduleId 'Monitor id
                .Deleted = False
                ' Every Weekdays entry from 1 to 8 is set to 1, so TestIfInInterval matches on any
                ' day.
                For iDay = 1 To 8
                    .Weekdays(iDay) = 1
                Next
            End With
        End If

        ' -1 makes ScanMonitorIntervals rebuild the path list and treat the result as an interval
        ' change.
        ActiveInterval = -1
        ScanMonitorIntervals()

        cSPI.SPI_RoutinePop(iRoutine)
    End Sub


    '   Scan for next or current Interval
    Public Sub ScanMonitorIntervals(Optional ByRef ScanIsActive As Boolean = False)
        ' The Static flag stops a re-entrant call from running a second scan while one is in
        ' progress. It is cleared in Finally, and early in the active branch.
        Static bInLoop As Boolean

        Dim dtNextAlarm As Date
        Dim iRoutine As Integer

        If bInLoop Then
            Exit Sub
        End If
        bInLoop = True

        Try
            iRoutine = cSPI.SPI_RoutinePush("SPISyncWatch.ScanMonitorIntervals")
            ' Clearing this flag marks the pending interval check as done.
            NeedIntervalCheck = False
            If True Then
                BetweenIntervals = False
            End If
            cSPI.cSPILog.InsertMsg("Starting with ActiveInterval=" & ActiveInterval)
            ' Only the first scan after initialization rebuilds the monitored path list.
            If ActiveInterval < 0 Then
                UpdateMonitorPathList()
            End If

            ' These early exits are inside the Try, so the Finally still clears the guard, moves
            ' the ping alarm earlier and allows lock pings again.
            If IsJobCanceling(SVBConstants.FL_CANCELING_TASKQUEUED) Then
                Exit Sub

            ElseIf cSyncCommon.SyncStatus = SVBConstants.STS_Prompted_No_Files Then
                '   We were unattended and no files to process
                '   Stay that way..
                Exit Sub

            End If


            Dim dtNow As Date = Now
            Dim dtToday As Date = dtNow.Date
            ' Seconds since local midnight, e.g. 14:30 gives 52200; interval times use the same
            ' scale.
            Dim dRelTime As Double = dtNow.TimeOfDay.TotalSeconds
            ' Holds the interval in force before this scan; later tests compare it with the new
            ' ActiveInterval to detect a transition.
            Dim iNewInterval As Integer = ActiveInterval

            Dim dtCheckpt As Date
            Dim iDay As Integer
            Dim iWkDay As Integer
            Dim dtNextDay As DateTime
            Dim dblEndTime As Double
            Dim bStillActive As Boolean = False

            '   While checking Intervals, stop moving files. 
            Me.m_PreventLockPings = True

            ' An interval that still covers the current time is kept, and the search below is
            ' skipped.
            If ActiveInterval > 0 Then
                '   A currently active Interval is ending
                If TestIfInInterval(ActiveInterval, dtToday, dRelTime) Then
                    '   Still active
                    bStillActive = True

                Else
                    '   Between Intervals
                    ActiveInterval = 0
                    ' The end alarm of the finished interval is dropped.
                    CancelTimers(EnumTimerAlarms.AlarmIntervalEnds)
                End If
            End If

            If Not bStillActive Then
                'New interval is starting
                IntervalChanged = True

                ' Far-future sentinel; each inactive interval's next start can only move it
                ' earlier.
                dtNextAlarm = #1/1/2099#

                ' The first interval that covers the current time wins. Intervals before it also
                ' fold their next start into dtNextAlarm.
                For iDay = 1 To UBound(m_Intervals)
                    If TestIfInInterval(iDay, dtToday, dRelTime) Then
                        ActiveInterval = iDay
                        dblEndTime = m_Intervals(ActiveInterval).EndTime
                        ' An interval that crosses midnight has EndTime above 86400. Example:
                        ' 79200 to 93600 (22:00 to 02:00). At 01:00, dRelTime 3600 < 7200, so the
                        ' end becomes 7200, i.e. today 02:00. At 23:00 it stays 93600, i.e.
                        ' tomorrow 02:00.
                        If dblEndTime > 86400 AndAlso dRelTime < dblEndTime - 86400 Then
                            dblEndTime -= 86400 'Handle midnight + end times
                        End If
                        ' The end is stored as UTC, matching the other alarm times.
                        m_AlarmTimes(EnumTimerAlarms.AlarmIntervalEnds) = dtToday.AddSeconds(dblEndTime).ToUniversalTime()
                        Exit For
                    Else
                        '   The Interval is not active!
                        ActiveInterval = 0
                        ' ActiveInterval is set to 0 for each interval that does not match, so it
                        ' stays 0 unless a later interval matches.
                        CancelTimers(EnumTimerAlarms.AlarmIntervalEnds)
                        With m_Intervals(iDay)
                            ' Weekday with Sunday first gives 1 for Sunday up to 7 for Saturday,
                            ' the index range of Weekdays.
                            iWkDay = Weekday(dtToday, FirstDayOfWeek.Sunday)
                            dtNextDay = dtToday.AddSeconds(.StartTime)
                            ' If today's start time has passed, the search starts tomorrow,
                            ' wrapping Saturday (7) to Sunday (1).
                            If dtNow >= dtNextDay Then
                                iWkDay += 1
                                If iWkDay > 7 Then
                                    iWkDay = 1
                                End If
                                dtNextDay = dtNextDay.AddDays(1)
                            End If
                            ' The loop moves a day at a time to the next enabled weekday. Example:
                            ' a Monday–Friday 08:00 interval checked at Saturday 10:00 tries
                            ' Sunday 08:00, then settles on Monday 08:00.
                            While .Weekdays(iWkDay) <> 1
                                iWkDay += 1
                                If iWkDay > 7 Then
                                    iWkDay = 1
                                End If
                                dtNextDay = dtNextDay.AddDays(1)
                            End While
                            ' The earliest next start of all inactive intervals becomes the alarm
                            ' used when between intervals.
                            If dtNextDay.ToUniversalTime < dtNextAlarm Then
                                dtNextAlarm = dtNextDay.ToUniversalTime
                            End If
                        End With

                    End If
                Next iDay
            End If


            ' ActiveInterval can still be -1 here only if it was -1 and m_Intervals has no
            ' entries, so the loop never ran.
            If ActiveInterval < 0 Then
                '   No ActiveInterval was found, therefore there is NO active Interval now.
                ActiveInterval = 0
            End If

            BetweenIntervals = (ActiveInterval = 0)

            If BetweenIntervals Then
                cSPI.cSPILog.InsertMsg("Now between intervals.")
            End If
            ' When configured, copies in progress are cancelled as soon as the monitor is between
            ' intervals.
            If BetweenIntervals AndAlso CancelCopiesAtIntervalEnd Then
                '   Cancel file copying
                cQueueMgr.CancelJob(True)
            End If

            '   If this was the scheduled Interval check..
            If ScanIsActive AndAlso iNewInterval >= 0 AndAlso ActiveInterval = 0 Then
                '   We are BETWEEN Intervals again. 
                ActiveInterval = iNewInterval
                '   If we are currently waiting for queue processing to end ..
                ReturnToQueue = True
                ReturnToQueueReason = "The monitor is entering a period 'between intervals'. The folder scan will be re-processed at the next interval. "
                Exit Sub

            ElseIf SyncRunMode = SyncCommonLib.SyncCommon.SyncRunModes.SyncRunModeMigrate Then
                Exit Sub

            End If

            ' A missing NextCleanup value defaults to Now, so the purge also runs when none is
            ' stored.
            dtCheckpt = cAdoNet.ControlValueGet("NextCleanup", Now)
            If dtCheckpt <= Now Then
                PurgeObsoleteLogs()
                '   Log a Statistic Event to show the init
                Progress.StartInitTask(SPI_Msg(658))
            End If

            ' Transitions: from an interval to between runs the end script, logs and sends a
            ' forced alert, then sets status "M". From between (0) or unscanned (-1) into an
            ' interval runs the start script; status "B" is set only from 0. From one interval to
            ' another only logs and alerts.
            If iNewInterval = ActiveInterval Then
                '   No Interval changes
            Else
                If ActiveInterval = 0 Then
                    '   We Have just finished a real Interval.
                    If iNewInterval > 0 Then
                        If SyncObjType = SyncAsyncMsgsLib.SyncAsyncMsgs.SyncObjectTypes.Monitor Then
                            RelSet.RunScript(SPIRelationSet.ScriptTypes.EndJobScript)
                        End If
                        If RelSet.Count > 0 AndAlso Not RelSet.Item(1, False) Is Nothing Then
                            RelSet.Item(1, False).LogBetweenIntervals(True) 'False / True is for DoLog 
                            SendMonitorAlert(True)
                        End If
                    End If
                    RelSet.ChangeMonitorStatus("M")

                ElseIf iNewInterval <= 0 Then
                    '   We are starting a new Interval
                    If iNewInterval = 0 Then
                        RelSet.ChangeMonitorStatus("B")
                    End If
                    If SyncObjType = SyncAsyncMsgsLib.SyncAsyncMsgs.SyncObjectTypes.Monitor Then
                        RelSet.RunScript(SPIRelationSet.ScriptTypes.StartJobScript)
                    End If

                Else
                    'IntervalChange
                    If RelSet.Count > 0 AndAlso Not RelSet.Item(1, False) Is Nothing Then
                        RelSet.Item(1, False).LogBetweenIntervals(True) 'False / True is for DoLog 
                        SendMonitorAlert(True)
                    End If
                End If
            End If


            ' Between intervals: an alarm is set for the next start, and Progress shows the
            ' seconds until then, e.g. 07:30 UTC now and 08:00 UTC next start gives 1800.
            If ActiveInterval = 0 Then
                '   Add an alarm time for the next Interval
                AddAlarm(dtNextAlarm, EnumTimerAlarms.AlarmIntervalStarts)

                '       But we are NOT monitoring the folders..
                cSyncCommon.SyncStatus = MSPISyncLicense5.STS_Between
                Progress.StartInitTask(SPI_Msg(620), "", CInt(dtNextAlarm.Subtract(dtNow.ToUniversalTime).TotalSeconds))

            ElseIf ActiveInterval > 0 Then
                '   Set monitoring state:
                RelSet.DefFilterFileSize = m_Intervals(ActiveInterval).FilterFileSize
                PriorityIdx = RelSet.PriorityDefs.IdToIndex(m_Intervals(ActiveInterval).PriorityID)
                Dim iNumThreads As Integer = RelSet.PriorityDefs.NumThreads(PriorityIdx)
                If iNumThreads = 0 AndAlso SyncFiles.HasRemovableDrive(0) Then
                    iNumThreads = 1
                End If
                cQueueMgr.MaxThreadPoolSize = iNumThreads

                ' The end alarm computed in the search (or left from an earlier scan when still
                ' active) is registered.
                AddAlarm(m_AlarmTimes(EnumTimerAlarms.AlarmIntervalEnds), EnumTimerAlarms.AlarmIntervalEnds)
                bInLoop = False

                If ScanIsActive Then
                    '   Caller is scanning folders, so we just exit
                Else
                    ' Status becomes Started only while it is below gStatusCodeBase, so higher
                    ' status codes already set are kept.
                    If cSyncCommon.SyncStatus < MSPISyncLicense5.gStatusCodeBase Then
                        cSyncCommon.SyncStatus = MSPISyncLicense5.STS_Started
                    End If
                    Progress.StartInitTask("Waiting for file changes")
                End If
            Else
                cSPI.cSPILog.InsertMsg("We have not Initialized our active interval at the end of ScanMonitorIntervals.")
            End If
        Catch ex As Exception
            AssertDebugNotify(ex)

        Finally
            bInLoop = False
            ' The ping alarm is only ever moved earlier, to m_PingRetryWait seconds from now,
            ' never later.
            Dim dtRetry As Date = DateTime.UtcNow.AddSeconds(m_PingRetryWait)
            If m_AlarmTimes(EnumTimerAlarms.AlarmPingAgents) > dtRetry Then
                AddAlarm(dtRetry, EnumTimerAlarms.AlarmPingAgents)
            End If

            ' Undoes the lock-ping block set before the intervals were checked, on every exit
            ' path.
            m_PreventLockPings = False
            cSPI.SPI_RoutinePop(iRoutine)

        End Try

    End Sub

    ''' <summary>
    ''' Returns True when CurTime, in seconds after CurDate's midnight, lies in the interval on an
    ''' enabled weekday. Otherwise it reaches the end of the function and returns the default False.
    ''' </summary>
    Private Function TestIfInInterval(ByVal IntervalIdx As Integer, ByVal CurDate As Date, ByVal CurTime As Double) As Boolean
        Dim iRoutine As Integer

        Try
            iRoutine = cSPI.SPI_RoutinePush("SPISyncWatch.TestIfInInterval")
            '   Function key for active Interval changes
            With m_Intervals(IntervalIdx)
                Dim iWkDay As Integer = Weekday(CurDate, FirstDayOfWeek.Sunday)
                ' For an interval that crosses midnight, the early-morning part belongs to the day
                ' before. Example: Friday 22:00 to 02:00 checked at Saturday 01:00 has 3600 <
                ' 7200, so it moves from Saturday (7) to Friday (6) and tests Friday's flag;
                ' Sunday wraps to 7.
                If .EndTime > 86400 Then
                    If CurTime < .EndTime - 86400 Then
                        iWkDay -= 1
                        If iWkDay = 0 Then
                            iWkDay = 7
                        End If
                        If .Weekdays(iWkDay) = 1 Then
                            Return True
                        End If
                    ElseIf CurTime >= .StartTime Then
                        If .Weekdays(iWkDay) = 1 Then
                            Return True
                        End If
                    End If

                ElseIf CurTime < .StartTime Then
                ElseIf CurTime >= .EndTime Then
                Else
                    '   We are within a time Interval.
                    '   Is it for today?
                    If .Weekdays(iWkDay) = 1 Then
                        '   Yes.
                        Return True
                    End If
                End If

            End With

        Catch ex As Exception
            ' The error is annotated and rethrown, so callers' Catch blocks handle it; Finally
            ' still pops the routine.
            SPI_AssertErrAttach(ex)
            Throw

        Finally
            cSPI.SPI_RoutinePop(iRoutine)
        End Try

    End Function


    ''' <summary>
    ''' Should only be called internally from StartchangeJournals, and any other routine must call StartChangeJournals when finished
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub StartMonitoring()
        Dim iDirRec As Integer
        Dim iFolderNum As Integer
        Dim iRoutine As Integer
        Dim iNumChecked As Integer

        Try
            iRoutine = cSPI.SPI_RoutinePush("SPISyncWatch.StartMonitoring")

            ' The mutex is held through the merge and released in Finally before
            ' StartChangeJournals runs, so queue writers stay blocked only during the merge.
            WriteQueueCollectionLock.WaitOne()
            ' m_DirRecs is grown to at least the size of m_NewDirRecs.
            If UBound(m_NewDirRecs) > UBound(m_DirRecs) Then
                ReDim Preserve m_DirRecs(UBound(m_NewDirRecs))
            End If

            ' The lock-test thread is created only once, and only when file locking is on.
            If m_TestLocksThread Is Nothing AndAlso MonitorAgentSet.IsFileLocking = True Then
                m_TestLocksThread = New Thread(AddressOf TestLocksThread)
                m_TestLocksThread.Start()
            End If

            For iDirRec = 1 To UBound(m_DirRecs)
                With m_DirRecs(iDirRec)
                    If .IdxRel <= 0 Then
                        '   DELETED
                    Else
                        '   Try to locate it cheaply and update ProgressList
                        iFolderNum = FindNewDirRec(.IdxRel, .RootIndex, .Path, .DoSubs)
                        ' An existing record with no match in the new list is marked -1 so the
                        ' loop further down removes it.
                        If iFolderNum = 0 Then
                            .IdxRel = -1
                        End If
                    End If
                End With
            Next
            MonitorAgentSet.ClearMonitorIds()

            For iDirRec = 1 To UBound(m_NewDirRecs)
                With m_NewDirRecs(iDirRec)
                    If .IdxRel <= 0 Then
                    Else
                        iFolderNum = FindDirRec(.IdxRel, .RootIndex, .Path, .DoSubs, .NotifyFlags)
                        ' If no matching record is found, a second lookup with relation and root
                        ' index 0 is tried before a new slot is added.
                        If iFolderNum = 0 Then
                            '   First try to swap..
                            iFolderNum = FindDirRec(0, 0, .Path, .DoSubs, .NotifyFlags)
                            If iFolderNum <> 0 Then

                            Else
                                '   Add a NEW item
                                iFolderNum = UBound(m_DirRecs) + 1
                                ' The new record goes at UBound + 1 while the array grows by two,
                                ' e.g. UBound 5 gives index 6 and a new UBound of 7.
                                ReDim Preserve m_DirRecs(UBound(m_DirRecs) + 2)
                            End If

                            '   Update the folder items from the NewFolder Item
                            m_DirRecs(iFolderNum).DoSubs = .DoSubs
                            m_DirRecs(iFolderNum).NotifyFlags = .NotifyFlags
                            m_DirRecs(iFolderNum).Path = .Path
                            m_DirRecs(iFolderNum).RootPathLen = .RootPathLen
                            m_DirRecs(iFolderNum).ServerItem = .ServerItem
                            m_DirRecs(iFolderNum).MonitorAgent = .MonitorAgent
                            ' The volume comes from the relation's root path, not from the new
                            ' record.
                            m_DirRecs(iFolderNum).Volume = RelSet.Item(.IdxRel, False).Roots.Item(.RootIndex).Volume

                            m_DirRecs(iFolderNum).IdxRel = .IdxRel
                            m_DirRecs(iFolderNum).RootIndex = .RootIndex
                            m_DirRecs(iFolderNum).MonGUID = .MonGUID
                            m_DirRecs(iFolderNum).DirWatchIdx = .DirWatchIdx
                            m_DirRecs(iFolderNum).RetryTime = .RetryTime

                            ' For an invalid root, a retry is set PathRetryWait seconds ahead and
                            ' the retry alarm is moved earlier if needed.
                            If RelSet.Item(.IdxRel, False).Roots.Item(.RootIndex).IsValid = False Then
                                m_DirRecs(iFolderNum).RetryTime = DateTime.UtcNow.AddSeconds(PathRetryWait)
                                If m_AlarmTimes(EnumTimerAlarms.AlarmMonitorRetry) > m_DirRecs(iFolderNum).RetryTime Then
                                    AddAlarm(m_DirRecs(iFolderNum).RetryTime, EnumTimerAlarms.AlarmMonitorRetry)
                                End If
                            End If
                        End If
                    End If

                    '   Now that we have moved the volume item to the m_DirRecs() structure, we need to clear these fields.
                    .ServerItem = Nothing
                    ' References are cleared and each slot is reset to m_DirRecsX, including
                    ' skipped records, so m_NewDirRecs holds no old items afterwards.
                    .MonitorAgent = Nothing
                    .Volume = Nothing

                    m_NewDirRecs(iDirRec) = m_DirRecsX
                End With

            Next iDirRec

            ' Only records whose relation uses change journals are counted. Records with
            ' DirWatchIdx above 0 already count; negative ones and invalid roots are left alone.
            m_NumDirsMonitored = 0
            For iFolderNum = 1 To UBound(m_DirRecs)
                With m_DirRecs(iFolderNum)
                    If .IdxRel > 0 _
                            AndAlso RelSet.Item(.IdxRel, False).UseChangeJournal Then
                        iNumChecked += 1
                        If .DirWatchIdx > 0 Then
                            m_NumDirsMonitored += 1

                        ElseIf .DirWatchIdx <> 0 Then

                        ElseIf RelSet.Item(.IdxRel, False).Roots.Item(.RootIndex).IsValid = False Then

                        Else
                            .DirWatchIdx = StartMonitorPath(iFolderNum, .RootPathLen, .Path, .NotifyFlags, .DoSubs, .MonitorAgent, .ServerItem, .RootIndex)
                            ' This exit still runs Finally, which releases the mutex and starts
                            ' change journals.
                            If IsJobCanceling() Then
                                Exit Sub
                            End If
                            ' StartMonitorPath returning 0 means the watch failed: the event names
                            ' the agent if there is one, otherwise the server. A retry is set and
                            ' the root path is invalidated.
                            If .DirWatchIdx >= 0 Then
                                If .DirWatchIdx <> 0 Then
                                    m_NumDirsMonitored += 1

                                Else
                                    Dim sAgent As String = .ServerItem.ServerName
                                    If Not .MonitorAgent Is Nothing Then
                                        sAgent = .MonitorAgent.AgentName
                                    End If
                                    cSyncCommon.LogEvent(SVBConstants.sStatistic, SVBConstants.EVT_FileChange, SPI_Msg(630), .Path, False, sAgent, , , , , , True)
                                    .RetryTime = DateTime.UtcNow.AddSeconds(PathRetryWait)
                                    If m_AlarmTimes(EnumTimerAlarms.AlarmMonitorRetry) > .RetryTime Then
                                        AddAlarm(.RetryTime, EnumTimerAlarms.AlarmMonitorRetry)
                                    End If
                                    RelSet.Item(.IdxRel, False).InvalidatePath(.RootIndex)
                                End If
                            End If
                        End If
                    ElseIf .IdxRel < 0 Then
                        ' Records marked -1 by the first loop are removed here.
                        RemoveFolderItem(iFolderNum)
                    End If
                End With
            Next iFolderNum

            '   Any newly added items and the process list AFTER it will get ReAdded above in a subsequent iteration
            '   Do we have to call RequestRetry to get IdxVol() loaded.
            RequestRetryOfNonMonitoredPaths()

        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            ' The error is rethrown after annotation; Finally still releases the mutex and starts
            ' change journals.
            Throw

        Finally
            WriteQueueCollectionLock.ReleaseMutex()
            ' Per the summaries above, every path through StartMonitoring ends by starting change
            ' journals.
            StartChangeJournals()

            cSPI.SPI_RoutinePop(iRoutine)
        End Try
    End Sub

    ''' <summary>
    ''' Should only be called internally from StartchangeJournals, and any other routine must call StartChangeJournals when finished
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub SetChangeJournalUse()
        Dim iRel As Integer
        Dim iRoutine As Integer

        Try
            iRoutine = cSPI.SPI_RoutinePush("SPISyncWatch.SetChangeJournalUse")
            For iRel = 1 To RelSet.Count
                If RelSet.Item(iRel, False) Is Nothing Then
                Else
                    ' Each relation decides its own change-journal use; empty slots are skipped.
                    RelSet.Item(iRel, False).SetChangeJournalUse()
                End If
            Next

        Catch ex As Exception
            AssertDebugNotify(ex, , MsgBoxStyle.Exclamation)
            ' Any failure ends the job with a failed status instead of being thrown.
            CancelJob(MSPISyncLicense5.STS_Failed)
        Finally
            cSPI.SPI_RoutinePop(iRoutine)

        End Try
    End Sub

    ''' <summary>
    ''' Should only be called externally, and only if it is not currently underway.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub StartChangeJournals()
        Dim iRoutine As Integer

        Dim iRel As Integer
        Dim iRootPathIdx As Integer
        Dim lstVolumes As New List(Of SPIVolumeInfo)

        Try
            iRoutine = cSPI.SPI_RoutinePush("SPISyncWatch.StartChangeJournals")

            '   Start change journals
            For iRel = 1 To RelSet.Count
                If RelSet.Item(iRel, False) Is Nothing Then
                ElseIf (RelSet.Item(iRel, False).Flags And SVBConstants.MonitorChangeJournal_OLD) = 0 Then
                    '   Nope, not monitored with change journals.
                ElseIf RelSet.Item(iRel, False).UseChangeJournal = False Then
                Else
                    With RelSet.Item(iRel, False)
                        For iRootPathIdx = 1 To .Roots.Count
                            With .Roots.Item(iRootPathIdx)
                                ' Only roots that use change journals and have a monitor agent are
                                ' prepared. Each root prepares its volume for its relation, but
                                ' each volume is added to the list only once.
                                If .UseChangeJournal AndAlso Not .MonitorAgent Is Nothing Then
                                    'Agent volume info was retrieved already one way or another. Some failed scans would set .UseChangeJournal to False.
                                    .Volume.PrepChangeJournal(iRel, .MonitorAgent)
                                    If lstVolumes.Contains(.Volume) = False Then
                                        lstVolumes.Add(.Volume)
                                    End If
                                End If
                            End With
                        Next
                    End With
                End If
            Next

            For Each objVolume As SPIVolumeInfo In lstVolumes
                ' Each volume in the list is started once, even when several roots or relations
                ' share it.
                objVolume.StartChangeJournal()

                ' Each start moves the earliest queue-processing time to 5 seconds later, so the
                ' last volume started sets it.
                m_MinTimeForProcessQueue = DateTime.UtcNow.AddSeconds(5)
            Next

            For iRel = 1 To RelSet.Count
                ' Monitors request needed full scans for every relation; other object types do so
                ' only for Rel.
                If RelSet.Item(iRel, False) Is Nothing Then
                ElseIf SyncObjType <> SyncAsyncMsgsLib.SyncAsyncMsgs.SyncObjectTypes.Monitor _
                        AndAlso RelSet.Item(iRel, False) IsNot Rel Then
                    '   Nope..
                Else
                    GenerateNeededFullScan(RelSet.Item(iRel, False))
                End If
            Next iRel

            '   Do not start ProcessQueue until other relations have their change journals in place. 

        Catch ex As Exception
            AssertDebugNotify(ex, , MsgBoxStyle.Exclamation)
            ' A failure cancels the job with a failed status and is not thrown; the routine is
            ' popped after the Catch.
            CancelJob(MSPISyncLicense5.STS_Failed)
        End Try

        cSPI.SPI_RoutinePop(iRoutine)
    End Sub


End Class
End Namespace
