' Handles idle-time housekeeping, change-journal checkpoints and the timing of monitor intervals
' for the sync watcher. When work runs out, ProcessIdle records stop USNs for change-journal
' volumes, writes checkpoints and, once MoreJournalReadsReqd finds no root still short of its stop
' USN and no scans are pending, moves the global status to WaitForCompletion. CheckpointRequest
' records the USNs a finished request covered and limits full journal checkpoints, done by
' CheckpointChangeJournals, to once every two minutes. InitializeMonitorIntervals loads or builds
' the interval list, and ScanMonitorIntervals uses TestIfInInterval to pick the active interval,
' set the interval-end and next-start alarms, apply priority and thread limits, and cancel or
' requeue the job when an interval ends. The methods share ActiveInterval, m_AlarmTimes,
' m_TimeForNextJrnlWork, m_FlushingChangeJournal and cSyncCommon.SyncStatus.
Imports System.Text
Imports SPIStdBaseLib
Imports SPIStdBaseLib.SPIBase
Imports SPIStdEnumLib
Imports SPIStdEnumLib.SureSyncEnums
Imports SPIStdEnumLib.SPIEnums
Imports SPIStdEnumLib.MFTEnums
Imports SPIFileIOShared
Imports SPICommonSource

Namespace SyncFilesRoot
Partial Friend Class SyncWatch

    ''' <summary>
    ''' Does the idle housekeeping, then either returns early to stay in WaitForCompletion or, when
    ''' nothing is left outstanding, enters that state and releases delayed requests. Errors are
    ''' attached to the error context and rethrown, and the Finally block pairs SPIExit with
    ''' SPIEnter even on the early Return.
    ''' </summary>
    Private Sub ProcessIdle()
        Const cFunctionName As String = "ProcessIdle"
        Dim lIdx As Integer
        Dim CkptResetTime As Date
        Dim LowJrnlDate As Date
        Try
            lIdx = cSPI.SPIEnter("SyncWatch." & cFunctionName, EnterExitTraceLevels.Normal)
            ' Completed file tasks are processed before the per-job purge and the checkpoint
            ' below, so those steps see their results.
            SyncFiles.ProcessCompletedFileTasks("")
            ' Allow the jobs to issue requests to purge obsolete entries out of the database.
            For Each thisjob As JobItem In JobSet.InitializedJobs
                thisjob.PurgeObsoleteNodes(False)
                ' Only jobs flagged for the NTFS change journal that also have UseChangeJournal
                ' set get a stop USN. Each valid root's volume records one for that job's relation
                ' index, and MoreJournalReadsReqd later compares it with NextUSNtoRead.
                If (thisjob.Flags And JobObjFlags.NTFS_CHANGE_JOURNAL) <> 0 AndAlso thisjob.UseChangeJournal Then
                    For Each pathItem As RootPathItem In thisjob.Roots.RootPathDictionary.Values
                        If pathItem.IsValid Then
                            pathItem.Volume.SetStopJournalUSN(thisjob.RelIndex)
                        End If
                    Next
                End If
            Next
            ' CkptResetTime is one hour after now in UTC. The count returned by JrnlWorkQueueCount
            ' is discarded, and only LowJrnlDate, which is passed to it, is used. Example: at
            ' 10:00 UTC with a queued scan due at 10:30, the first test is False and a normal
            ' checkpoint is written.
            CkptResetTime = Date.UtcNow.AddHours(1)
            cQueueMgr.JrnlWorkQueueCount(LowJrnlDate)
            ' The idle checkpoint update runs only when the next queued scan and LowJrnlDate
            ' both fall more than an hour after now. Otherwise a normal checkpoint is written.
            CheckpointChangeJournals((ScanManager.NextQueuedScanDate() > CkptResetTime) AndAlso (LowJrnlDate > CkptResetTime))

            ' Mark a time in the log when we are going into an idle state 
            cSyncCommon.LogEvent(EventSeverity.SEV_INFO, EventCategory.CAT_NOTIFY, "", Nothing, "", False, "", False, 0, 0, -1, True, True, Nothing, Nothing, 0, "", AlertFilter_FilterTypes.Filter_None)
            ' While waiting for completion, the rest of the idle work runs only if journal
            ' requests are still outstanding and no journal-work time is due, or if a
            ' change-journal flush is in progress.
            If cSyncCommon.SyncStatus = SyncStsTypes.WaitForCompletion Then
                If cSPI.cSPILog.LogIsActive Then
                    cSPI.cSPILog.InsertMsg("ProcessIdle entered with WaitForCompletion set. ", True, True)
                End If
                PurgeSelfGenFilters(True)
                ' If all journal requests are complete or the time for the next journal work has come,
                ' stay in the wait state unless the change journal is being flushed.
                If cQueueMgr.AllJrnlRequestsComplete() OrElse (m_TimeForNextJrnlWork <> SPIBase.DBDateZero AndAlso m_TimeForNextJrnlWork <= DateTime.UtcNow) Then
                    If Not m_FlushingChangeJournal Then
                        Return
                    End If
                End If
            End If

            ' Only None is promoted to Idle, so any later status such as WaitForCompletion or a
            ' cancel state is kept.
            If cSyncCommon.SyncStatus = SyncStsTypes.None Then
                cSyncCommon.SyncStatus = SyncStsTypes.Idle
            End If
            TrimTempFiles()

            ' Ready for more requests.  
            If SyncObjType = SyncObjectTypes.SPYG_SCHEDULE Then cProgress.StartStep("", -1, False, False)
            ' The progress text is chosen in a fixed order: a flush in progress, then waiting,
            ' then an active interval with a throttled alert, then a pending interval-start alarm
            ' with a forced alert. If none of these applies, no init task is started.
            If m_FlushingChangeJournal Then
                cProgress.StartInitTask(SPI_Msg(4476), False, True)
            ElseIf cSyncCommon.SyncStatus = SyncStsTypes.WaitForCompletion Then
                cProgress.StartInitTask(SPI_Msg(4477), False, True)
            ElseIf ActiveInterval IsNot Nothing Then
                cProgress.StartInitTask(SPI_Msg(4493), False, True)
                SendMonitorAlert(False)
            ElseIf m_AlarmTimes(EnumTimerAlarms.AlarmIntervalStarts) <> SPIBase.DBDateSafeMax Then
                cProgress.StartInitTask(SPI_Msg(620), False, True)
                SendMonitorAlert(True)
            End If
            JobSet.PurgeObsoleteNodesForAllJobs(False)
            ' WaitForCompletion is entered only for non-schedule runs that are not already waiting
            ' and are below SendAlerts, with no journal reads outstanding and no pending scans.
            ' Because AndAlso short-circuits, MoreJournalReadsReqd runs, and may set volume flags
            ' and log, only when the earlier tests pass.
            If SyncObjType <> SyncObjectTypes.SPYG_SCHEDULE AndAlso _
               cSyncCommon.SyncStatus <> SyncStsTypes.WaitForCompletion AndAlso _
               cSyncCommon.SyncStatus < SyncStsTypes.SendAlerts AndAlso _
               Not MoreJournalReadsReqd() AndAlso _
               ScanManager.NumPendingScans(True) = 0 Then
                If cSPI.cSPILog.LogIsActive Then
                    cSPI.cSPILog.InsertMsg("Setting WaitForCompletion in ProcessIdle", True, True)
                End If
                cSyncCommon.SyncStatus = SyncStsTypes.WaitForCompletion
                ' After the delayed requests are queued, the next journal-work time is cleared to
                ' DBDateZero and set to the next queued scan date only if one exists below
                ' DBDateSafeMax. A zero value makes the due-time test at the top of this method
                ' False, so only AllJrnlRequestsComplete can end the wait.
                cQueueMgr.QueueAllDelayedRequests()
                m_TimeForNextJrnlWork = SPIBase.DBDateZero
                If ScanManager.NextQueuedScanDate() < SPIBase.DBDateSafeMax Then
                    m_TimeForNextJrnlWork = ScanManager.NextQueuedScanDate()
                End If
                ' Setting the event wakes whatever waits on JrnlWorkQueued, so the newly queued
                ' journal work is picked up.
                cQueueMgr.JrnlWorkQueued.Set()
            End If
        Catch ex As Exception
            SPI_AssertErrAttach(ex, "", "")
            Throw
        Finally
            cSPI.SPIExit(lIdx)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True when a valid root has a stop USN other than Long.MaxValue that has not been
    ''' reached. Long.MaxValue means no stop point is set. In flush mode, reaching NextUSNtoRead
    ''' &gt;= StopJournalUSN sets both the reached flag and the flushed flag, and pending is judged
    ''' by JournalFlushed. Otherwise it is judged by StopJrnlUSNReached. Example: during a flush
    ''' with stop 0x5000 and next 0x4FF0, the root stays pending and is logged as waiting for
    ''' 0x5000.
    ''' </summary>
    Private Function MoreJournalReadsReqd() As Boolean
        Dim IsPending As Boolean = False
        Dim sb As StringBuilder = Nothing
        ' If monitoring, then we don't have to determine if we're waiting for the stop journal USN since 
        ' that will already have been checked for each filter. If flushing the change journal, then we will 
        ' use the property JournalFlushed to determine when completion is expected. 
        For Each thisjob As JobItem In JobSet.InitializedJobs
            For Each pathItem As RootPathItem In thisjob.Roots.RootPathDictionary.Values
                ' Invalid roots are skipped without checking their volumes, so they never hold up
                ' completion.
                If Not pathItem.IsValid Then Continue For
                If pathItem.Volume.StopJournalUSN <> Long.MaxValue Then
                    If m_FlushingChangeJournal Then
                        If pathItem.Volume.NextUSNtoRead >= pathItem.Volume.StopJournalUSN Then
                            pathItem.Volume.StopJrnlUSNReached = True
                            pathItem.Volume.JournalFlushed = True
                        End If
                        If Not pathItem.Volume.JournalFlushed Then
                            IsPending = True
                            If cSPI.cSPILog.LogIsActive Then
                                If sb Is Nothing Then
                                    sb = New StringBuilder(1024)
                                Else
                                    sb.Append(vbCrLf)
                                End If
                                sb.AppendFormat("FlushingChangeJournal '[{0}]{1}' is waiting for StopJournalUSN=0x{2:x}", pathItem.Server.ServerName, pathItem.Path, pathItem.Volume.StopJournalUSN)
                            End If
                        End If
                    ElseIf Not pathItem.Volume.StopJrnlUSNReached Then
                        IsPending = True
                        If cSPI.cSPILog.LogIsActive Then
                            If sb Is Nothing Then
                                sb = New StringBuilder(1024)
                            Else
                                sb.Append(vbCrLf)
                            End If
                            sb.AppendFormat("'[{0}]{1}' is waiting for StopJournalUSN=0x{2:x}", pathItem.Server.ServerName, pathItem.Path, pathItem.Volume.StopJournalUSN)
                        End If
                    End If
                End If
            Next
            ' Every root of the first job that has a pending root is examined, so each one is
            ' logged, but later jobs are not scanned. Their flush flags are therefore not updated
            ' on this call.
            If IsPending Then Exit For
        Next
        ' sb is only created while the log is active, so this message is written only then.
        If sb IsNot Nothing Then
            cSPI.cSPILog.InsertMsg("MoreJournalReadsReqd found: " & vbCrLf & sb.ToString(), True, True)
        End If
        Return IsPending
    End Function

    ''' <summary>
    ''' Does nothing for preview, diff-report and filter-test runs. It first applies any requested
    ''' path invalidations on the request's job. If any root is then invalid, it returns before
    ''' recording USNs or checkpointing. Errors log the request text and are rethrown.
    ''' </summary>
    Public Sub CheckpointRequest(ByVal ftRequest As FileTaskRequest, ByVal PurgeFromQueueTable As Boolean)
        Dim lIdx As Integer
        ' The Static date keeps its value between calls and starts at DBDateZero, so the first
        ' qualifying call always checkpoints.
        Static CkptReset As Date = SPIBase.DBDateZero
        If SyncRunMode <> SureSyncEnums.SyncRunModes.PreviewRun AndAlso _
           SyncRunMode <> SureSyncEnums.SyncRunModes.DiffReportOnly AndAlso _
           SyncRunMode <> SureSyncEnums.SyncRunModes.TestFiltersOnly Then
            Try
                lIdx = cSPI.SPIEnter("SyncWatch.CheckpointRequest", EnterExitTraceLevels.Normal)

                Dim RelationItem As JobItem = JobSet(ftRequest.IdxRel, False)
                For Each pathItem As RootPathItem In RelationItem.Roots.RootPathDictionary.Values
                    If pathItem.InvalidateRequested Then
                        RelationItem.InvalidatePath(pathItem, True)
                    End If
                Next
                ' This Return is inside the Try, so the Finally block still calls SPIExit.
                If RelationItem.Roots.NumValidPaths <> RelationItem.Roots.RootPathDictionary.Count Then Return
                RelationItem = Nothing

                ' Checkpoint the current activity.
                For Each actionItem As ActionPath In ftRequest.ActionPaths
                    ' Force a journal checkpoint 
                    Dim rootItem As RootPathItem = RootPathItem.s_RootPathFromRootIndex(actionItem.RootIndex)
                    ' A USN of zero is treated as no USN, and the volume is told only about real
                    ' positions, tagged with this request's relation index.
                    If actionItem.USN <> 0 Then rootItem.Volume.USNProcessingComplete(ftRequest.IdxRel, actionItem.USN, actionItem.USNDate)
                Next
                ' Now process any change journals
                If Date.UtcNow > CkptReset Then
                    CheckpointChangeJournals(False)
                    CkptReset = Date.UtcNow.AddMinutes(2)
                End If
                ' A queued scan counts as completed only when the caller asks for the purge, the
                ' request came from a queued scan, and the run is not RunOnce.
                If PurgeFromQueueTable AndAlso ftRequest.FromQueuedScan AndAlso Not SyncRunMode = SureSyncEnums.SyncRunModes.RunOnce Then
                    ScanManager.ProcessCompletedScan(ftRequest)
                End If

            Catch ex As Exception
                SPI_AssertErrAttach(ex, "", "")
                cSPI.cSPILog.InsertMsg(ftRequest.ToString(), True, True)
                Throw
            Finally
                cSPI.SPIExit(lIdx)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Does nothing in preview runs or once the status has reached SendAlerts. Errors are reported
    ''' through AssertDebugNotify and not rethrown, so a failed checkpoint does not stop ProcessIdle
    ''' or CheckpointRequest.
    ''' </summary>
    Friend Sub CheckpointChangeJournals(Optional ByVal IsIdle As Boolean = False)
        Dim Index As Integer
        Dim ChangeJournals As Dictionary(Of String, VolumeInfo)
        Try
            Index = cSPI.SPIEnter("SyncWatch.CheckpointChangeJournals", EnterExitTraceLevels.Normal)
            If SyncRunMode = SureSyncEnums.SyncRunModes.PreviewRun OrElse cSyncCommon.SyncStatus >= SyncStsTypes.SendAlerts Then Return
            ' The key is "RelIndex|VolumeKey", compared case-insensitively. Two monitored roots on
            ' one volume in the same job give one checkpoint, while the same volume used by two
            ' jobs gets one per job.
            ChangeJournals = New Dictionary(Of String, VolumeInfo)(16, StringComparer.OrdinalIgnoreCase)
            For Each thisjob As JobItem In JobSet.InitializedJobs
                If (thisjob.Flags And JobObjFlags.NTFS_CHANGE_JOURNAL) <> 0 AndAlso thisjob.UseChangeJournal Then
                    For Each pathItem As RootPathItem In thisjob.Roots.RootPathDictionary.Values
                        If pathItem.IsValid AndAlso pathItem.MonitorDir Then
                            ' Collect each volume once per job so its checkpoint can be written. 
                            Dim JnlKey As String
                            Dim RelIdx As Integer = thisjob.RelIndex
                            JnlKey = RelIdx.ToString & "|" & pathItem.Volume.VolumeKey
                            If Not ChangeJournals.ContainsKey(JnlKey) Then
                                ChangeJournals.Add(JnlKey, pathItem.Volume)
                            End If
                        End If
                    Next
                End If
            Next
            For Each item As KeyValuePair(Of String, VolumeInfo) In ChangeJournals
                Dim volInfo As VolumeInfo = item.Value
                ' With IsIdle set, the idle checkpoint update runs before the normal checkpoint
                ' for that volume.
                If IsIdle Then volInfo.UpdateCheckpointsForIdle()
                ' The relation index is an integer string with no bar in it, so the first bar
                ' always ends it. Example: key "3|C:" gives Idx 1 and relation 3.
                Dim Idx As Integer = item.Key.IndexOf("|")
                volInfo.CkptChangeJournal(CInt(item.Key.Substring(0, Idx)))
            Next
        Catch ex As Exception
            AssertDebugNotify(ex, "", "", "", True, MsgBoxStyle.OkOnly)
        Finally
            cSPI.SPIExit(Index)
        End Try
    End Sub

    ''' <summary>
    ''' Alerts are sent at most once every three minutes unless ForceAlert is set. A forced send
    ''' also pushes the next unforced check three minutes out. Errors are reported and not rethrown.
    ''' </summary>
    Friend Sub SendMonitorAlert(ByVal ForceAlert As Boolean)
        ' If we are monitoring, send pending warnings and error alerts at this point. 
        Static LastAlertCheckTime As Date = SPIBase.DBDateZero
        Dim lIdx As Integer
        If Date.UtcNow >= LastAlertCheckTime OrElse ForceAlert Then
            Try
                lIdx = cSPI.SPIEnter("SyncWatch.SendMonitorAlert", EnterExitTraceLevels.Normal)
                ' Check every 3 minutes 
                LastAlertCheckTime = Date.UtcNow.AddMinutes(3)
                ' Only check for alerterrors 
                cSyncCommon.cAlertMessage.SendPendingAlerts(False, JobSet.Name, JobSet.RelationNames)
            Catch ex As Exception
                Globals.AssertDebugNotify(ex, "", "", "", True, MsgBoxStyle.OkOnly)
            Finally
                cSPI.SPIExit(lIdx)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Schedules load their intervals from storage. Other runs build a single interval covering the
    ''' whole day with every weekday flag set. Afterwards, m_IntervalsInitialized and ActiveInterval
    ''' are reset so that ScanMonitorIntervals calls StartMonitoring and picks the interval from
    ''' scratch.
    ''' </summary>
    Private Sub InitializeMonitorIntervals()
        Const cFunctionName As String = "InitializeMonitorIntervals"
        Dim lIdx, j As Integer

        lIdx = cSPI.SPIEnter("SyncWatch." & cFunctionName, EnterExitTraceLevels.Normal)
        If SyncObjType = SyncObjectTypes.SPYG_SCHEDULE Then
            SyncScheduling.LoadMonitorIntervals(cSyncCommon.ScheduleId, m_Intervals)
        Else
            Dim Huge As New SyncScheduling.TInterval
            With Huge
                .FilterFileSize = JobSet.DefFilterFileSize
                ' Set the start time to midnight which equates to 00:00
                .StartTime = 0
                ' Set the end time to midnight which equates to 24:00 or 86400 seconds. 
                .EndTime = SecondsPerDay
                ' If a daily termination time is set, then run from now until that time.
                If DailyTermTime <> SPIBase.DBDateSafeMax Then
                    ' With a daily termination time, the interval runs from now until that time,
                    ' both in seconds after local midnight. Example: at 14:00 with termination at
                    ' 18:00 today this gives 50400 to 64800. A termination at 02:00 tomorrow gives
                    ' 93600, above SecondsPerDay, which the interval tests treat as crossing
                    ' midnight.
                    .StartTime = (DateTime.Now - DateTime.Today).TotalSeconds
                    .EndTime = (DailyTermTime - DateTime.Today).TotalSeconds
                End If
                .Flags = 0
                .IntervalId = 1
                .PriorityID = 0
                .ScheduleId = cSyncCommon.ScheduleId
                .Deleted = False
                For j = 1 To 8
                    .Weekdays(j) = 1
                Next j
            End With
            m_Intervals.Add(Huge)
        End If

        m_IntervalsInitialized = False
        ActiveInterval = Nothing
        ScanMonitorIntervals(False)
        cSPI.SPIExit(lIdx)
    End Sub

    ''' <summary>
    ''' Picks the interval that matches the current local time, handles entering, leaving or
    ''' switching intervals, and sets the alarms. The Static ScanMonitorBusy flag makes a nested
    ''' call return at once. Every exit inside the Try, including Exit Sub, clears the flag in
    ''' Finally. Errors are reported and not rethrown.
    ''' </summary>
    Public Sub ScanMonitorIntervals(Optional ByVal ScanIsActive As Boolean = False)
        Static ScanMonitorBusy As Boolean
        If ScanMonitorBusy Then Return
        ScanMonitorBusy = True
        Dim sc As SyncScheduling.TInterval
        Dim Weekday As Integer
        Dim lIdx As Integer
        Dim TimeForNextInterval As Date
        Try
            lIdx = cSPI.SPIEnter("SyncWatch.ScanMonitorIntervals", EnterExitTraceLevels.Normal)

            NeedIntervalCheck = False
            BetweenIntervals = False
            If IsJobCanceling(SyncStsTypes.SendAlerts) Then Exit Sub
            If Not m_IntervalsInitialized Then
                StartMonitoring()
                m_IntervalsInitialized = True
            End If
            If IsJobCanceling(SyncStsTypes.SendAlerts) Then Exit Sub
            ' While waiting for completion, intervals are re-checked only when a daily termination
            ' time exists and an interval is active, so the end of that interval can still stop
            ' the run.
            If cSyncCommon.SyncStatus = SyncStsTypes.WaitForCompletion Then
                If DailyTermTime = SPIBase.DBDateSafeMax OrElse ActiveInterval Is Nothing Then
                    Exit Sub
                End If
            End If
            ' The interval held on entry is compared by reference later to detect a transition.
            Dim sgBeginningInterval As SyncScheduling.TInterval = ActiveInterval

            ' Interval matching uses local time, while the alarm times stored below are converted
            ' to UTC.
            Dim CurDateTime As Date = Now
            Dim CurDate As Date = CurDateTime.Date
            Dim CurTime As Double = CurDateTime.TimeOfDay.TotalSeconds

            Dim IntervalStillActive As Boolean = False
            If ActiveInterval IsNot Nothing Then
                If TestIfInInterval(ActiveInterval, CurDate, CurTime) Then
                    IntervalStillActive = True
                Else ' This item is not active, so deactivate it..
                    If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg(String.Format("IntervalId={0} is no longer active. ", ActiveInterval.IntervalId), True, True)
                    ActiveInterval = Nothing
                    CancelTimers(EnumTimerAlarms.AlarmIntervalEnds)
                End If
            End If
            ' The first matching interval in list order becomes active. For each non-matching
            ' interval before it, the next start is found and the earliest is kept. Example: on
            ' Wednesday at 10:00, an interval starting 08:00 with only Friday enabled moves past
            ' Wednesday 08:00 to Thursday, then on to Friday 08:00. Weekday indexes run 1 for
            ' Sunday to 7 for Saturday.
            If Not IntervalStillActive Then
                ' Signal that the interval changed.
                IntervalChanged = True
                ActiveInterval = Nothing
                TimeForNextInterval = SPIBase.DBDateSafeMax
                For Each sc In m_Intervals
                    If TestIfInInterval(sc, CurDate, CurTime) Then
                        ActiveInterval = sc
                        Dim endTime As Double = ActiveInterval.EndTime
                        ' An end past SecondsPerDay is reduced by a day only when the current time
                        ' falls before the wrapped end. Example: for 22:00 to 26:00 (93600), at
                        ' 01:00 the end becomes 7200, which is 02:00 today. At 23:00 the end stays
                        ' 93600, which is 02:00 tomorrow.
                        If endTime > SecondsPerDay AndAlso CurTime < (endTime - SecondsPerDay) Then
                            ' The term is in the next day and should expire just after midnight.
                            endTime -= SecondsPerDay
                        End If
                        m_AlarmTimes(EnumTimerAlarms.AlarmIntervalEnds) = CurDate.AddSeconds(endTime).ToUniversalTime
                        If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg(String.Format("Changing to Interval={0}, Ending={1} local time. ", ActiveInterval, m_AlarmTimes(EnumTimerAlarms.AlarmIntervalEnds).ToLocalTime), True, True)
                        Exit For
                    Else
                        ' Make sure there aren't any other pending alarms that are scheduled to go off now
                        CancelTimers(EnumTimerAlarms.AlarmIntervalEnds)
                        With sc
                            Weekday = DateAndTime.Weekday(CurDate, FirstDayOfWeek.Sunday)
                            Dim CanTime As Date
                            CanTime = CurDate.AddSeconds(.StartTime)
                            If CurDateTime >= CanTime Then
                                Weekday += 1
                                If Weekday > 7 Then Weekday = 1
                                CanTime = CanTime.AddDays(1)
                            End If
                            Do While .Weekdays(Weekday) <> 1
                                Weekday += 1
                                If Weekday > 7 Then Weekday = 1
                                CanTime = CanTime.AddDays(1)
                            Loop
                            If CanTime.ToUniversalTime < TimeForNextInterval Then TimeForNextInterval = CanTime.ToUniversalTime
                        End With
                    End If
                Next
            End If
            ' Between intervals, schedules cancel copies only if CancelCopiesAtIntervalEnd is set.
            ' Other runs log a not-run warning, cancel the queue and cancel the job.
            BetweenIntervals = ActiveInterval Is Nothing
            If BetweenIntervals Then
                cSPI.cSPILog.InsertMsg("Now between intervals.", True, True)
            End If
            If BetweenIntervals Then
                If SyncObjType = SyncObjectTypes.SPYG_SCHEDULE Then
                    ' If we are between intervals in a schedule and we running a sync for a schedule, then
                    ' only cancel copies if necessary. If not necessary, then the copies will be completed 
                    ' when the next interval begins. 
                    If CancelCopiesAtIntervalEnd Then
                        cQueueMgr.CancelJob(True, True)
                    End If
                Else
                    cSPI.SPI_ErrClear()
                    Dim cMsg As String = SPI_Msg(4813) & SPI_Msg(4814)
                    cSyncCommon.LogEvent(EventSeverity.SEV_WARNING, EventCategory.CAT_SYNC_NOT_RUN_WARNING, cMsg, Nothing, "", False, "", False, 0, 0, -1, False, True, Nothing, Nothing, 0, "", AlertFilter_FilterTypes.Filter_Sync_Not_Run_Warning)
                    cQueueMgr.CancelJob(False, CancelCopiesAtIntervalEnd)
                    CancelJob(SyncStsTypes.Cancelled)
                End If
            End If
            ' If a scan is running when its interval ends, the old interval is restored and the
            ' job is marked to go back to the queue with a reason. The method then returns before
            ' any status or alarm changes.
            If ScanIsActive AndAlso Not sgBeginningInterval Is Nothing AndAlso ActiveInterval Is Nothing Then
                ' Make sure that we terminate 
                ActiveInterval = sgBeginningInterval
                ReturnToQueue = True
                If SyncObjType = SyncObjectTypes.SPYG_SCHEDULE Then
                    ReturnToQueueRetryReason = EventCategory.CAT_TERMINATION_SCHEDULE_BEGINS_RETRY
                    ReturnToQueueReason = SPI_Msg(4815) & SPI_Msg(4496)
                Else
                    ReturnToQueueRetryReason = EventCategory.CAT_JOBRETRY
                    ReturnToQueueReason = SPI_Msg(6717)
                End If
                Return
            End If
            ' Don't change monitor status for a job.
            If SyncRunMode = SureSyncEnums.SyncRunModes.RunOnce Then
                Exit Sub
            End If
            ' The status changes only on a real transition, since two Nothing values compare as
            ' the same. Leaving an interval runs the end script for schedules and sets
            ' BetweenIntervals. Entering from none sets Busy and runs the start script. Moving
            ' between two intervals only logs and forces an alert.
            If sgBeginningInterval IsNot ActiveInterval Then
                If ActiveInterval Is Nothing Then
                    If sgBeginningInterval IsNot Nothing Then
                        If SyncObjType = SyncObjectTypes.SPYG_SCHEDULE Then
                            JobSet.RunEndScript()
                        End If
                        If JobSet.Count > 0 AndAlso JobSet(1, False) IsNot Nothing Then
                            JobSet.LogBetweenIntervals(True)
                            ' Open activity windows if required 
                            SendMonitorAlert(True)
                        End If
                    End If
                    JobSet.ChangeMonitorStatus(SureSyncEnums.ScheduleStatus_BetweenIntervals)
                Else ' Entering an interval.
                    If sgBeginningInterval Is Nothing Then
                        JobSet.ChangeMonitorStatus(SureSyncEnums.ScheduleStatus_Busy)
                        If SyncObjType = SyncObjectTypes.SPYG_SCHEDULE Then
                            JobSet.RunStartScript()
                        End If
                    ElseIf JobSet.Count > 0 AndAlso JobSet(1, False) IsNot Nothing Then
                        JobSet.LogBetweenIntervals(True)
                        ' Open activity windows if required 
                        SendMonitorAlert(True)
                    End If
                End If
            End If
            ' With no active interval, the start alarm is set to the earliest next start found.
            ' This stays DBDateSafeMax if no interval produced one, for example when the list is
            ' empty. The status becomes WaitForInterval only below SendAlerts.
            If ActiveInterval Is Nothing Then
                AddAlarm(TimeForNextInterval, EnumTimerAlarms.AlarmIntervalStarts)
                If cSyncCommon.SyncStatus < SyncStsTypes.SendAlerts Then
                    cSyncCommon.SyncStatus = SyncStsTypes.WaitForInterval
                End If
                cProgress.StartInitTask(SPI_Msg(620), False, True)
            Else
                ' The active interval sets the default filter size, the global priority and the
                ' thread-pool size.
                JobSet.DefFilterFileSize = ActiveInterval.FilterFileSize

                Dim priorityIdx As Integer = JobSet.PriorityDefs.IdToIndex(ActiveInterval.PriorityID)
                If priorityIdx <> Globals.PriorityIdx Then
                    Globals.PriorityIdx = priorityIdx
                    If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg("Setting priority for Interval" & vbCrLf & JobSet.PriorityDefs(Globals.PriorityIdx), True, True)
                End If

                Dim NumThreadsToAllow As Integer = JobSet.PriorityDefs.NumThreads(Globals.PriorityIdx)
                ' If the priority allows no threads but there is a removable drive, 
                ' allow a single thread so the job is not delayed indefinitely 
                If NumThreadsToAllow = 0 AndAlso SyncFiles.HasRemovableDrive(0) Then
                    NumThreadsToAllow = 1 ' Use at most one thread
                End If

                cQueueMgr.MaxThreadPoolSize = NumThreadsToAllow

                Dim endTime2 As Double = ActiveInterval.EndTime
                If endTime2 > SecondsPerDay AndAlso CurTime < (endTime2 - SecondsPerDay) Then
                    ' The term is in the next day and should expire just after midnight.
                    endTime2 -= SecondsPerDay
                End If
                m_AlarmTimes(EnumTimerAlarms.AlarmIntervalEnds) = CurDate.AddSeconds(endTime2).ToUniversalTime
                AddAlarm(m_AlarmTimes(EnumTimerAlarms.AlarmIntervalEnds), EnumTimerAlarms.AlarmIntervalEnds)
                ' The busy flag is cleared here as well as in Finally.
                ScanMonitorBusy = False
                If Not ScanIsActive Then
                    If cSyncCommon.SyncStatus < SyncStsTypes.SendAlerts Then
                        cSyncCommon.SyncStatus = SyncStsTypes.Idle
                    End If
                    cProgress.StartInitTask(SPI_Msg(4493), False, True)
                End If
                ' The scan cache is cleared only when entering an interval from none, not when
                ' switching between intervals.
                If sgBeginningInterval Is Nothing Then
                    ScanManager.ClearScanCache()
                End If
            End If
        Catch ex As Exception
            Globals.AssertDebugNotify(ex, "", "", "", True, MsgBoxStyle.OkOnly)
        Finally
            ScanMonitorBusy = False
            cSPI.SPIExit(lIdx)
        End Try
    End Sub

    ''' <summary>
    ''' Weekday flags are indexed 1 for Sunday to 7 for Saturday. Same-day intervals match when
    ''' start &lt;= time &lt; end on today's flag. For intervals past midnight, times before the
    ''' wrapped end use the previous day's flag, and times at or after the start use today's flag.
    ''' Example: for 22:00 to 26:00, Monday at 01:00 checks Sunday, and Sunday at 01:00 wraps index
    ''' 0 to 7 and checks Saturday. Times between the wrapped end and the start return False.
    ''' </summary>
    Private Function TestIfInInterval(ByVal IntervalItem As SyncScheduling.TInterval, ByVal CurDate As Date, ByVal CurTime As Double) As Boolean
        Dim CurDow As Integer
        Dim Idx As Integer
        Try
            Idx = cSPI.SPIEnter("SyncWatch.TestIfInInterval", EnterExitTraceLevels.Normal)
            With IntervalItem
                CurDow = DateAndTime.Weekday(CurDate, FirstDayOfWeek.Sunday)
                If .EndTime > SecondsPerDay Then
                    ' Schedules that end at or after midnight will be detected in the first if statement, 
                    ' the day of week will be one less than the created day of week
                    If CurTime < (.EndTime - SecondsPerDay) Then
                        CurDow -= 1
                        If CurDow = 0 Then CurDow = 7
                        If .Weekdays(CurDow) = 1 Then
                            Return True
                        End If
                    ElseIf CurTime >= .StartTime AndAlso .Weekdays(CurDow) = 1 Then ' Compare day of week using current 
                        Return True
                    End If
                ElseIf CurTime >= .StartTime AndAlso CurTime < .EndTime AndAlso .Weekdays(CurDow) = 1 Then    ' Ends later the same day,
                    Return True
                End If
            End With
        Catch ex As Exception
            SPI_AssertErrAttach(ex, "", "")
            Throw
        Finally
            cSPI.SPIExit(Idx)
        End Try
        Return False
    End Function

End Class
End Namespace
