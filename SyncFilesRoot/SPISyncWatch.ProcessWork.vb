Imports SPILicenseLib.SPILicense
Imports SyncCommonLib.SyncCommon
Imports SPICommonLib.SPICommon
Imports SyncFileTaskLib
Imports Rebex.Net
Imports Rebex.IO
Imports Microsoft.VisualBasic.ControlChars ' Import for constants.
Imports System.Threading
Imports SyncQMgrLib
Imports SPICommonLib.cDGlbConv
Imports SPICommonLib.SPIMsgManager
Imports SyncAsyncMsgsLib.SyncAsyncMsgs
Imports SyncDBLib
Imports QuaroTo
Imports QuaroTo.SPIServerSet
Imports SPIEMailLib
Imports System.Net.Mail

Namespace SyncFilesRoot
    ' Partial class.
    Friend Partial Class SPISyncWatch

        ' Alarm times.

        Private Sub ProcessWork()
            ' Determine what to do next and then do it. This repeats until we are told to terminate.
            Dim RetVal As Integer
            Dim SomeChanges As Boolean
            Dim Rel As SPIRelationItem = Nothing

            Try
                Dim WaitTime, DelayedWaitTime, DbMgrWaitTime As TimeSpan
                Dim AllFlushed As Boolean
                Dim RootNo As Integer
                Dim nextEvent As FileTaskRequest
                Dim I As Integer

                RetVal = cSPI.SPI_RoutinePush("SPISyncWatch.ProcessWork", -2)

                ' Unthrottle
                cSyncCommon.SyncStatus = 0

                ' Monitor uses the relations collection to store monitor tasks
                If SyncObjType <> SyncObjectTypes.cSyncMonitor Then
                    ' Client is using this property to manipulate the current sync object.
                    ' Obviously we cannot use this for sync monitor
                    Rel = MSPIFileSync.Rel
                    cSPI.cSPILog.InsertMsg(String.Format("Starting Relation Index={0}, ID={1}, Name={2}",
                     MSPIFileSync.Rel.RelIndex, MSPIFileSync.Rel.Id, MSPIFileSync.Rel.Name), True, True)
                    MSPIFileSync.Progress.StartStep(MSPIFileSync.Rel.Name, MSPIFileSync.Rel.Id, True, True)
                End If

                ' Set the run mode according to the current run mode
                If SyncRunMode <> SyncRunModes.cSyncMonitorMode Then
                    PrepareMonitor()
                Else
                    ' Monitor alone.
                    ActiveInterval = -1
                    ' A pure monitor starts with ActiveInterval = -1 until ScanMonitorIntervals
                    ' sets it.
                    ScanMonitorIntervals(False)
                End If
                MSPIFileSync.Progress.NeedRetryCounts = True
                MSPIFileSync.Progress.ComputeNumQueuedForRetry()
                ' Setting the event makes the first pass read the journal without waiting.
                MSPIFileSync.cQueueMgr.JrnlWorkQueued.Set()

                While True
                    ' Start at the maximum wait time
                    WaitTime = New TimeSpan(0, 30, 0)

                    ' #1/1/1900# means no journal work is scheduled.
                    If m_TimeForNextJrnlWork <> #1/1/1900# Then
                        ' The 10 ms margin makes the wake land just after the target. Example:
                        ' target 12:00:00.000 and now 11:59:59.500 give a wait of 510 ms. If the
                        ' target has already passed, the event is set so the wait returns at once.
                        DelayedWaitTime = (m_TimeForNextJrnlWork.AddMilliseconds(10)) - System.DateTime.UtcNow
                        If DelayedWaitTime.TotalSeconds < 0 Then
                            MSPIFileSync.cQueueMgr.JrnlWorkQueued.Set()
                        ElseIf DelayedWaitTime < WaitTime Then
                            WaitTime = DelayedWaitTime
                        End If
                    End If

                    ' Set to wake up for flush min time
                    If System.DateTime.UtcNow < m_FlushMinTime Then
                        ' Waking at m_FlushMinTime lets the exit test run as soon as the flush
                        ' minimum time passes.
                        DbMgrWaitTime = m_FlushMinTime - System.DateTime.UtcNow
                        If DbMgrWaitTime < WaitTime Then
                            WaitTime = DbMgrWaitTime
                        End If
                    End If

                    ' While in this mode, make sure that we really process everything.
                    If MSPIFileSync.cSyncCommon.SyncStatus = SyncStsTypes.cEndingSoon AndAlso _
                    MSPIFileSync.RelSet.NumQueuedMustProcess = 0 Then
                        ' While ending soon with nothing queued, the loop polls every 3 s instead
                        ' of waiting up to 30 minutes. Waits of 5 s or less are left as they are.
                        If WaitTime.TotalSeconds > 5 Then
                            ' Check more frequently
                            WaitTime = System.TimeSpan.FromSeconds(3)
                        End If
                    End If

                    ' The return value is ignored. Every pass re-tests all conditions, whatever
                    ' woke it. The wait never lasts longer than WaitTime, which is at most 30
                    ' minutes.
                    System.Threading.WaitHandle.WaitAny(m_EventWaits, WaitTime, True)
                    ' Reset the work flag event so we can wait for more work.
                    WorkIsReadyEvent.Reset()

                    WriteQueueTableItems()

                    ' Pending Windows Forms messages are processed once per pass.
                    Application.DoEvents()

                    ' Cancellation is checked before and after collecting completed tasks. Either
                    ' check ends the relation through ProcessRelationComplete.
                    If IsJobCanceling(SyncStsTypes.cCanceled) Then
                        ProcessRelationComplete()
                        Exit While
                    End If

                    ' Look for completed tasks.
                    SyncFiles.ProcessCompletedFileTasks("")

                    If IsJobCanceling(SyncStsTypes.cTerminating) Then
                        ProcessRelationComplete()
                        Exit While
                    End If

                    If MSPIFileSync.cSyncCommon.SyncStatus = SyncStsTypes.cEndingSoon Then
                        If m_FlushingChangeJournal Then
                            MSPIFileSync.Progress.StartInitTask("Draining Change Journal", "", 0)
                        Else
                            MSPIFileSync.Progress.StartInitTask("Waiting for active tasks to complete", "", 0)
                        End If
                        ' While ending soon, delayed requests are queued now so they are handled
                        ' before the relation completes.
                        MSPIFileSync.cQueueMgr.QueueAllDelayedRequests()
                        MSPIFileSync.Progress.NeedRetryCounts = True
                        MSPIFileSync.Progress.ComputeNumQueuedForRetry()
                        If cSPI.cSPILog.LogIsActive Then
                            cSPI.cSPILog.InsertMsg(String.Format("RelSet.NumQueuedMustProcess={0}, m_TimeForNextJrnlWork.ToLocalTime={1}, m_FlushMinTime.ToLocalTime={2}",
                             MSPIFileSync.RelSet.NumQueuedMustProcess, m_TimeForNextJrnlWork.ToLocalTime, m_FlushMinTime.ToLocalTime), True, True)
                        End If

                        ' A Static local keeps its value between calls. It limits forced journal
                        ' reads to one every 10 seconds while work is queued.
                        Static m_ProcessRequestsTime As Date = #1/1/1900#
                        ' Throttle this down a bit so it is not processed too often
                        If RelSet.NumQueuedMustProcess > 0 AndAlso System.DateTime.UtcNow > m_ProcessRequestsTime Then
                            m_NeedReadJournal = True
                            m_ProcessRequestsTime = System.DateTime.UtcNow.AddSeconds(10)
                        End If

                        If RelSet.NumQueuedMustProcess = 0 OrElse SyncObjType <> SyncObjectTypes.cSyncMonitor Then
                            ' Only reset when we are actively waiting, otherwise
                            ' we may get caught in a loop.
                            If m_TimeForNextJrnlWork > System.DateTime.UtcNow AndAlso _
                             System.DateTime.UtcNow > m_FlushMinTime Then
                                MSPIFileSync.Progress.NeedRetryCounts = True
                                MSPIFileSync.Progress.ComputeNumQueuedForRetry()
                            End If
                        End If

                        If TerminateProg Then
                            SyncFiles.ProcessCompletedFileTasks("")
                        End If

                        ' Exit only when nothing must still be processed, the flush minimum time
                        ' has passed and the queue manager reports every request complete.
                        ' Otherwise jump to VeryBottom, unless TerminateProg forces completion
                        ' even with work pending.
                        If RelSet.NumQueuedMustProcess = 0 AndAlso _
                        System.DateTime.UtcNow > m_FlushMinTime AndAlso MSPIFileSync.cQueueMgr.AllRequestsComplete Then
                            ' Never exit until we do all the requests
                        ElseIf TerminateProg = False Then
                            ' keep going
                            GoTo VeryBottom
                        End If

                        ' Time to terminate or everything is complete.
                        AllFlushed = True
                        ' Drain the change journals in change journal modes only
                        If SyncRunMode <> SyncRunModes.cSyncIniPreview AndAlso SyncObjType <> SyncObjectTypes.cSyncMonitor AndAlso _
                        MSPIFileSync.Rel.UseChangeJournal AndAlso MSPIFileSync.cQueueMgr.SelfGenChangeEventsCount <> 0 Then
                            ' The flush takes two phases. The first pass starts it, sleeps 2 s and
                            ' pushes m_FlushMinTime 1 s ahead, so the exit test above cannot pass
                            ' right away. Later passes poll each root until every journal reports
                            ' flushed.
                            If m_FlushingChangeJournal = False Then
                                ' This job is done but we may have something left in the change journal.

                                ' Let the last Read Journal Task complete.
                                cSPI.SPI_Sleep(2000, False)
                                m_FlushingChangeJournal = True
                                AllFlushed = False
                                If cSPI.cSPILog.LogIsActive Then
                                    cSPI.cSPILog.InsertMsg("Calling ReadChangeJournals to begin Journal Flush.", True, True)
                                End If
                                m_NeedReadJournal = True
                                ReadChangeJournals(True)
                                m_FlushMinTime = System.DateTime.UtcNow.AddSeconds(1)
                            Else
                                ' This is next time around. Check if there are any changes to come in
                                For RootNo = 1 To MSPIFileSync.Rel.Roots.Count
                                    With MSPIFileSync.Rel.Roots.Item(RootNo)
                                        ' Only valid roots logged onto their monitor agent and
                                        ' using the change journal can hold up completion. Other
                                        ' roots never block the exit.
                                        If .IsValid AndAlso .MonitorAgent IsNot Nothing AndAlso _
                                        .MonitorAgent.LoggedOntoAgent AndAlso .UseChangeJournal AndAlso _
                                        Not .Volume.JournalFlushed Then
                                            ' If not all of them then try again
                                            AllFlushed = False
                                            Exit For
                                        End If
                                    End With
                                Next

                                If AllFlushed Then
                                    ' We have flushed them all for this root.
                                    If cSPI.cSPILog.LogIsActive Then
                                        cSPI.cSPILog.InsertMsg(String.Format("Journal Flush completed."), True, True)
                                    End If
                                Else
                                    ' keep working until the flush is complete.
                                    If cSPI.cSPILog.LogIsActive Then
                                        cSPI.cSPILog.InsertMsg(String.Format("Journal Flush continues. Filter contains {0} items.",
                                         MSPIFileSync.cQueueMgr.SelfGenChangeEventsCount), True, True)
                                    End If
                                    m_NeedReadJournal = True
                                    ReadChangeJournals(False)
                                End If
                            End If
                        End If

                        ' Checkpointing happens before monitoring stops so the journal positions
                        ' reached by the flush are kept.
                        If AllFlushed Then
                            CheckpointChangeJournals(False)
                            ' Relation is complete
                            StopMonitoringRelation(MSPIFileSync.Rel.RelIndex)
                            ProcessRelationComplete()
                            Exit While
                        End If
                        ' This skips the WriteQueueTableItems call at VeryBottom.
                        GoTo VeryBottom2

VeryBottom:
                        WriteQueueTableItems()
                    End If

VeryBottom2:
                    If ActiveInterval <> 0 Then
                        ' If we missed the time or are between intervals then
                        ' do not wait to do what we have to do there.
                        If m_AlarmTimes(2) <= System.DateTime.UtcNow OrElse BetweenIntervals Then
                            ' Parking the alarm at #1/1/2099# keeps it from firing again on every
                            ' pass until it is set again.
                            m_AlarmTimes(2) = #1/1/2099#
                            ScanMonitorIntervals(False)
                        End If
                    End If

                    If m_AlarmTimes(3) <= System.DateTime.UtcNow Then
                        RetryFailedMonitors()
                    End If

                    If m_AlarmTimes(4) <= System.DateTime.UtcNow Then
                        PingMonitors()
                    End If

                    If ActiveInterval = 0 Then
                        If m_AlarmTimes(1) <= System.DateTime.UtcNow Then
                            m_AlarmTimes(1) = #1/1/2099#
                            ' This clears scheduled journal work before the scan, so a stale time
                            ' does not re-trigger work.
                            m_TimeForNextJrnlWork = #1/1/1900#
                            ScanMonitorIntervals(False)
                        End If

                        ' This only changes in scan monitor intervals and only when we become idle.
                        If ActiveInterval = 0 Then
                            If cSyncCommon.SyncStatus <> SyncStsTypes.cWaitingForRetries Then
                                cSyncCommon.SyncStatus = SyncStsTypes.cWaitingForRetries
                                ' The countdown is the number of seconds until alarm 1. Example:
                                ' alarm at 12:05:00 and now 12:00:00 give 300.
                                MSPIFileSync.Progress.StartInitTask(SPI_Msg(620),
                                 "", CInt(New TimeSpan(m_AlarmTimes(1).Ticks - Date.UtcNow.Ticks).TotalSeconds))
                            End If
                            ' Scheduling journal work at alarm 1 makes the wait computation wake
                            ' the loop when that alarm is due. The event is reset so the next wait
                            ' does not return immediately.
                            m_TimeForNextJrnlWork = m_AlarmTimes(1)
                            MSPIFileSync.cQueueMgr.JrnlWorkQueued.Reset()
                        Else
                            ' Set things up so we wake up and read the journal right away.
                            m_NeedReadJournal = True
                            MSPIFileSync.cQueueMgr.JrnlWorkQueued.Set()
                        End If
                    End If

                    If IsJobCanceling(SyncStsTypes.cTerminating) Then
                        ProcessRelationComplete()
                        Exit While
                    End If

                    ' We wish to process queue requests even if our flush time has expired.
                    If MSPIFileSync.cQueueMgr.JrnlWorkQueued.WaitOne(0) OrElse _
                    (m_TimeForNextJrnlWork <> #1/1/1900# AndAlso Date.UtcNow > m_TimeForNextJrnlWork) OrElse _
                    m_NeedReadJournal Then
                        ' Between intervals, all triggers are consumed and the loop only goes
                        ' idle, at most once per idle period. VeryTop skips event processing. A
                        ' run-once job ends here.
                        If ActiveInterval = 0 Then
                            MSPIFileSync.cQueueMgr.JrnlWorkQueued.Reset()
                            m_NeedReadJournal = False
                            If cSyncCommon.SyncStatus <> SyncStsTypes.cIdle Then
                                ProcessIdle()
                                If SyncRunMode = SyncRunModes.cSyncRunOnce Then
                                    Exit While
                                End If
                            Else
                                If cSPI.cSPILog.LogIsActive Then
                                    cSPI.cSPILog.InsertMsg("Between intervals and already idle. ", True, True)
                                End If
                            End If
                            GoTo VeryTop
                        End If

                        ' Get next event and process it
                        nextEvent = Nothing
                        ' RelSet is 1-based. Once SomeChanges becomes True, it stays True for the
                        ' rest of this call.
                        For I = 1 To RelSet.Count
                            If RelSet(I, False) IsNot Nothing Then
                                ' Only when enough paths.
                                If RelSet(I, False).Roots.NumValidPaths > 1 OrElse Not RelSet(I, False).NotEnoughPaths(True) Then
                                    SomeChanges = True
                                    Exit For
                                End If
                            End If
                        Next
                        If SomeChanges OrElse SyncObjType <> SyncObjectTypes.cSyncMonitor Then
                            nextEvent = GetNextEvent()
                        Else
                            ' In a monitor with no usable relation, the triggers are cleared so
                            ' the loop waits instead of spinning.
                            MSPIFileSync.cQueueMgr.JrnlWorkQueued.Reset()
                            m_NeedReadJournal = False
                        End If

                        WriteQueueTableItems()

                        If Not (nextEvent Is Nothing) Then
                            ProcessQueue(nextEvent)
                            ' Restore this just in case it was set up to access something specific.
                            MSPIFileSync.Rel = Rel
                            ' Setting the event makes the next pass fetch the next event without
                            ' waiting.
                            MSPIFileSync.cQueueMgr.JrnlWorkQueued.Set()
                        Else
                            ProcessIdle()
                            If SyncRunMode = SyncRunModes.cSyncRunOnce Then
                                If cSyncCommon.SyncStatus = SyncStsTypes.cEndingSoon Then
                                    ProcessRelationComplete()
                                    Exit While
                                End If
                            End If
                        End If
                    Else
                        If cSPI.cSPILog.LogIsActive Then
                            cSPI.cSPILog.InsertMsg(String.Format("m_NeedReadJournal={0}, local m_TimeForNextJrnlWork={1}, SyncStatus={2}",
                             m_NeedReadJournal, m_TimeForNextJrnlWork.ToLocalTime, cSyncCommon.SyncStatus), True, True)
                        End If
                    End If

VeryTop:
                End While
                ' Every Exit While reaches this checkpoint. An exception skips it.
                CheckpointChangeJournals(False)
            Catch ex As Exception
                AssertDebugNotify(ex, "", MsgBoxStyle.OkOnly)
                ' Just to bomb out of this relation and go on to the next one
                MSPIFileSync.SyncWatch.CancelJob(SyncStsTypes.cCanceled)
            Finally
                ' This pop pairs with the push at entry and runs on every exit path.
                cSPI.SPI_RoutinePop(RetVal)
            End Try
        End Sub

    End Class
End Namespace
