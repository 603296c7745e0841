#Region " Imports "

Imports System.Threading
Imports SPIStdBaseLib
Imports SPIStdEnumLib

Imports System.IO

#End Region ' Imports

Namespace SyncFilesRoot

    Partial Friend Class SyncWatch

#Region " Data "

        'WriteToJrnl only has one thread per volume, so we can give SQL a chance to catch up
        'Before starting the next thread. 

#End Region ' Data

#Region " Private Methods "

        '* Start monitoring file changes with FileWatcher objects
        '*   or Change Journal events
        Private Sub StartMonitoring()

            Const ThisMethod As String = "SyncWatch.StartMonitoring"
            Dim iEnter As Integer

            Try
                iEnter = cSPI.SPIEnter(ThisMethod)

                ' Held while every relation starts monitoring. It is released in Finally before
                ' StartChangeJournals.
                WriteQueueCollectionLock.WaitOne()

                If Not (g_LockingController Is Nothing) Then

                    If CBool(JobSet.SchedFlags And &H80000) Then
                        cSPI.SPI_ErrClear()

                        cSyncCommon.LogEvent(SPIBase.EventSeverity.Warning, SPIBase.EventCategory.Misc, SPI_Msg(6175), AlertFilterType:=MFTEnums.AlertFilter_FilterTypes.SyncJobStartedWhileLocked)

                    End If
                End If


                ' Totals are added, not assigned. A volume shared by several roots or jobs sums
                ' their figures, for example 100 files and 50 files on one volume give 150.
                For Each curJob In JobSet.InitializedJobs

                    Dim jobItem = curJob

                    If Not (jobItem Is Nothing) Then

                        For Each CurRootPath In jobItem.Roots.RootPathDictionary.Values

                            Dim RootPath = CurRootPath
                            If RootPath.UseChangeJournal AndAlso RootPath.IsValid Then
                                With RootPath.Volume
                                    .LastFullScanDuration += jobItem.LastFullScanDuration
                                    .LastFullScanFiles += jobItem.LastFullScanFiles
                                End With
                            End If

                        Next
                    End If
                Next

                For Each curJob In JobSet.InitializedJobs

                    Dim jobItem = curJob

                    StartMonitoringRelation(jobItem.RelIndex)

                    ' Exit Sub skips RequestRetryOfNonMonitoredPaths, but Finally still releases
                    ' the mutex and starts the journals.
                    If IsJobCanceling(SureSyncEnums.SyncStsTypes.Error) Then Exit Sub
                Next

                RequestRetryOfNonMonitoredPaths()

            Catch ex As Exception
                SPI_AssertErrAttach(ex)
                Throw
            Finally
                WriteQueueCollectionLock.ReleaseMutex()

                ' Runs in Finally, so journals still start after an early Exit Sub on cancel or a
                ' rethrown exception. Passing 0 selects every relation, and it runs after the
                ' mutex is released, so volume threads start outside the lock.
                StartChangeJournals(0) ' This will start up threads to watch any volumes.

                cSPI.SPIExit(iEnter)

            End Try

        End Sub

        Private Sub SetChangeJournalUse()

            Const ThisMethod As String = "SyncWatch.SetChangeJournalUse"
            Dim iEnter As Integer

            Try
                iEnter = cSPI.SPIEnter(ThisMethod)

                For Each curJob In JobSet.InitializedJobs
                    curJob.SetChangeJournalUse()
                Next

            Catch ex As Exception
                Globals.AssertDebugNotify(ex, "", "", "", True, MsgBoxStyle.Exclamation)
                ' Failures cancel the job with Error instead of propagating to the caller.
                CancelJob(SureSyncEnums.SyncStsTypes.Error)
            Finally
                cSPI.SPIExit(iEnter)
            End Try

        End Sub

        Private Sub StartChangeJournals(ByVal SelectRelIdx As Integer)

            Const ThisMethod As String = "SyncWatch.StartChangeJournals"
            Dim iEnter As Integer

            Try
                iEnter = cSPI.SPIEnter(ThisMethod)

                Dim VolumeList As New List(Of VolumeInfo)
                For Each curJob In JobSet.InitializedJobs
                    If SelectRelIdx = 0 OrElse curJob.RelIndex = SelectRelIdx Then
                        If curJob.UseChangeJournal Then
                            For Each CurRootPath In curJob.Roots.RootPathDictionary.Values
                                Dim RootPath = CurRootPath
                                If RootPath.UseChangeJournal AndAlso RootPath.IsValid Then

                                    ' Several roots can share one volume. Each volume's journal
                                    ' must be started only once.
                                    If Not VolumeList.Contains(RootPath.Volume) Then
                                        VolumeList.Add(RootPath.Volume)
                                    End If
                                End If
                            Next
                        End If
                    End If
                Next

                For Each Volume In VolumeList
                    Volume.StartChangeJournal()
                    'WriteToJrnl only has one thread per volume, so we can give SQL a chance to catch up
                    'Before starting the next thread. 
                    m_MinTimeForProcessQueue =
                           DateTime.UtcNow.AddSeconds(5)
                Next

                'Possible but don't do it if there should be no processing.
                If Not SyncRunMode = SureSyncEnums.SyncRunModes.Simulated Then
                    For Each curJob In JobSet.InitializedJobs
                        If SelectRelIdx = 0 OrElse curJob.RelIndex = SelectRelIdx Then
                            ' For file sync only the current job item gets a full scan. Database
                            ' sync scans every selected job.
                            If (SyncObjType = SPIEnums.SyncObjectTypes.Database) OrElse curJob Is CurJobItem Then
                                'Since j.UseChangeJournal
                                '  may now be true that wasn't true. Also, now KnownFileXfer items
                                '  have been updated, so IdenticalDateTime is available for
                                '  an ubdated scan. 

                                ScanManager.GenerateNeededFullScan(curJob, ScanReasons.JournalFirstStarted)

                            End If
                        End If
                    Next
                End If


            Catch ex As Exception
                Globals.AssertDebugNotify(ex, "", "", "", True, MsgBoxStyle.Exclamation)
                CancelJob(SureSyncEnums.SyncStsTypes.Error)
            End Try

            ' This is reached after an exception only because the Catch swallows it and cancels
            ' the job.
            cSPI.SPIExit(iEnter)

        End Sub

        '* When flush is needed, then set StartJournalFlush = True
        Private Function ReadChangeJournals(
                    Optional ByVal StartJournalFlush As Boolean = False
                ) As Boolean

            Dim ChangeFound As Boolean = False
            Const ThisMethod As String = "SyncWatch.ReadChangeJournals"
            Dim iEnter As Integer

            Try

                iEnter = cSPI.SPIEnter(ThisMethod)

                Dim VolumeList As New List(Of VolumeInfo)

                Dim ActivePath As Boolean
                For Each curJob In JobSet.InitializedJobs
                    Dim j = curJob

                    ' One job with enough paths is enough to mark the pass as productive. The flag
                    ' is never reset inside the loop.
                    If Not j.NotEnoughPaths(True) Then ActivePath = True

                    For Each CurRootPath In j.Roots.RootPathDictionary.Values
                        Dim RootPath = CurRootPath
                        If RootPath.IsValid AndAlso RootPath.UseChangeJournal Then

                            ' A flush forces a read on every valid change journal volume, even one
                            ' that did not ask for it.
                            If StartJournalFlush Then RootPath.Volume.NeedJournalRead = True

                            If RootPath.Volume.NeedJournalRead Then
                                If ActiveInterval Is Nothing Then
                                    ' With no active interval the volume is skipped, and its
                                    ' request flag is dropped instead of kept for later.
                                    RootPath.Volume.NeedJournalRead = False 'Time window is closed, don't hang onto the bit.
                                Else
                                    If Not VolumeList.Contains(RootPath.Volume) Then
                                        VolumeList.Add(RootPath.Volume)
                                    End If
                                End If
                            End If
                        End If
                    Next
                Next
                '*
                '* When we have reached this point, all paths had a full scan available with all
                '*   of the changes as of DBNow
                '*
                If Not ActivePath Then
                    cSPI.cSPILog.InsertMsg("Not enough paths active to be productive. ", True)
                    Exit Function
                End If

                ' With no volume needing a read this returns False before the WaitForCompletion
                ' check below, so the switch to WaitForCompletion can only happen on a call where
                ' at least one volume was read or examined.
                If VolumeList.Count = 0 Then Exit Function

                '* While answering the question of what the change was, create a list of
                '*   change journal events to process, first getting the last event 
                '*   for a file, then if the net result in FromPath to ToPath is not 
                '*   "no change", queue that result. Threading is per volume.
                For Each Volume In VolumeList
                    ' Database sync always reads and always reports a change, so this function
                    ' never sets WaitForCompletion for it.
                    If SyncObjType = SPIEnums.SyncObjectTypes.Database Then
                        'With database sync, it always make sense to read the journal as soon as possible
                        '  so the events don't get bumped off. It is flushed when needed. 
                        Volume.ReadChangeJournal()
                        ChangeFound = True

                    ElseIf StartJournalFlush Then
                        'This is read early, just to mark the place where
                        'we stop listening
                        '* Even for the first call that file synchronization expects
                        '*  the stop bits. This does not have to be a reiteration every
                        '*  time the tick comes around to do the last read.
                        Volume.ReadChangeJournal(True)

                        ChangeFound = True

                    ElseIf m_FlushingChangeJournal Then

                        If Not Volume.JournalFlushed Then
                            'Flush all records, but not more than once a second, as the code goes through the critical
                            '  section and is disrupitve to processing.
                            Volume.ReadChangeJournal()
                            ChangeFound = True
                        End If
                    Else

                        If Not Volume.StopJrnlUSNReached Then
                            ' Once NextUSNtoRead reaches StopJournalUSN the volume is latched as
                            ' done and is not read again on this branch. For example, with
                            ' NextUSNtoRead=1000 and StopJournalUSN=1000 no read happens.
                            If Volume.NextUSNtoRead >= Volume.StopJournalUSN Then
                                Volume.StopJrnlUSNReached = True

                                If cSPI.cSPILog.LogIsActive Then
                                    cSPI.cSPILog.InsertMsg(
                                     String.Format("NextUSNtoRead={0} is the stop point, Change Journal will not be read.",
                                     Volume.NextUSNtoRead), True)
                                End If

                            Else
                                Volume.ReadChangeJournal()

                                ' A read that stays below the stop point reports a change, so the
                                ' caller keeps calling. A read that reaches it latches the volume.
                                If Volume.NextUSNtoRead < Volume.StopJournalUSN Then
                                    'Haven't read all the changes yet. 
                                    ChangeFound = True

                                Else
                                    Volume.StopJrnlUSNReached = True
                                    'All available data processed.
                                End If
                            End If
                        End If
                    End If

                Next

                ' This depends on the SyncStsTypes ordering, where values below Error are
                ' non-failed states. All journal work, queued journal items and pending scans must
                ' be empty before the job may wait for completion.
                If SyncObjType <> SPIEnums.SyncObjectTypes.Database AndAlso
                                cSyncCommon.SyncStatus <> SureSyncEnums.SyncStsTypes.WaitForCompletion AndAlso
                                cSyncCommon.SyncStatus < SureSyncEnums.SyncStsTypes.Error AndAlso
                                Not ChangeFound AndAlso
                                Not MoreJournalReadsReqd() AndAlso
                                cQueueMgr.JrnlWorkQueueCount() = 0 AndAlso
                                ScanManager.NumPendingScans() = 0 Then
                    If Not IsJobCanceling(SureSyncEnums.SyncStsTypes.ComparingFiles) Then

                        cSyncCommon.SyncStatus = SureSyncEnums.SyncStsTypes.WaitForCompletion

                        ' Delayed requests are queued only after the status has switched, and only
                        ' once, because the status check above stops this block from running
                        ' again.
                        cQueueMgr.QueueAllDelayedRequests()

                        If cSPI.cSPILog.LogIsActive Then
                            cSPI.cSPILog.InsertMsg("WaitForCompletion set in ReadChangeJournals", True)
                        End If

                    End If
                End If

            Catch ex As Exception
                Globals.AssertDebugNotify(ex, "", "", "", True, MsgBoxStyle.Exclamation)
                CancelJob(SureSyncEnums.SyncStsTypes.Error)
            Finally
                cSPI.SPIExit(iEnter)
            End Try

            ' When an exception has cancelled the job, this returns whatever ChangeFound had
            ' reached before the failure.
            Return ChangeFound

        End Function

        Private Sub StopMonitoring()

        End Sub

#End Region ' Private Methods

#Region " Internal "

        '* If for some reason the attached state was lost, it is important to
        '*   get into a retry state quickly. Queued files are waiting.
        Friend Sub TriggerPathRetry(ByVal RootPath As RootPathItem)

            With RootPath
                If cSPI.cSPILog.LogIsActive Then
                    cSPI.cSPILog.InsertMsg(String.Format("TriggerPathRetry for {0}{1}", .ComService.DisplayName(True), .Path))
                End If

                ' This can only move the retry alarm earlier and never postpones one already due
                ' sooner.
                If m_AlarmTimes(EnumTimerAlarms.AlarmMonitorRetry) > .NextPathRetryTime Then AddAlarm(.NextPathRetryTime, EnumTimerAlarms.AlarmMonitorRetry)

            End With

        End Sub

        '*
        '* Retries the monitoring of root paths that are not valid, and restarts
        '*   monitoring for the relations when any path was restored.
        '* 
        Private Function RetryFailedMonitors() As Boolean

            Dim ReturnState As Boolean = False
            Const ThisMethod As String = "SyncWatch.RetryFailedMonitors"
            Dim iEnter As Integer

            ' The second loop below repoints CurJobItem at each relation it restores, so the
            ' original is put back in Finally whether or not an exception occurs.
            Dim KeepCurJob As JobItem = CurJobItem

            Try
                iEnter = cSPI.SPIEnter(ThisMethod)
                Dim StartTime As DateTime
                Dim TimeLimit As DateTime

                StartTime = DateTime.UtcNow
                ' Each pass gets a 20 second budget. When it runs out, an alarm is set 8 seconds
                ' later and the loop stops, leaving the remaining paths for the next alarm.
                TimeLimit = StartTime.AddSeconds(20)
                ' The alarm is reset to the far maximum first, because every AddAlarm below only
                ' fires when the stored time is later, so the earliest retry time seen in this
                ' pass becomes the new alarm.
                m_AlarmTimes(EnumTimerAlarms.AlarmMonitorRetry) = SPIBase.DBDateSafeMax ' Clear the alarm, now that all (or at least some) will be processed. 

                Dim AnySuccesses As Boolean
                Dim StartTick As DateTime = DateTime.UtcNow

                '*
                '* Check Change Journals first
                '*
                For Each curJob In JobSet.InitializedJobs
                    Dim RelItem = curJob

                    'Relations get all the files on the first call, subsequent calls just get
                    '  paths that are bad when processing is re-enabled. 

                    If DateTime.UtcNow > TimeLimit Then
                        StartTime = DateTime.UtcNow
                        AddAlarm(StartTime.AddSeconds(8), EnumTimerAlarms.AlarmMonitorRetry)
                        Exit For
                    End If


                    For Each CurRootPath In RelItem.Roots.RootPathDictionary.Values
                        Dim RootPath = CurRootPath

                        If DateTime.UtcNow > TimeLimit Then
                            StartTime = DateTime.UtcNow
                            AddAlarm(StartTime.AddSeconds(8), EnumTimerAlarms.AlarmMonitorRetry)
                            ' This leaves only the root path loop. The check at the top of the
                            ' next relation's loop then ends the outer loop and adds the alarm
                            ' again.
                            Exit For
                        End If


                        With RootPath
                            If Not .IsValid Then
                                If .MonitorDir AndAlso
                                    .UseChangeJournal Then

                                    'Have we tried recently? 
                                    If DateTime.UtcNow < .NextPathRetryTime Then
                                        If m_AlarmTimes(EnumTimerAlarms.AlarmMonitorRetry) > .NextPathRetryTime Then
                                            AddAlarm(.NextPathRetryTime, EnumTimerAlarms.AlarmMonitorRetry) ' Guarantee that we turn off monitoring and then back on when the path is available
                                        End If

                                    Else
                                        ' A restored change journal path re-evaluates journal use
                                        ' for all jobs before checking volumes, because the
                                        ' restore may change which volume a root maps to.
                                        If RelItem.RestorePath(RootPath) Then
                                            AnySuccesses = True
                                            SetChangeJournalUse()

                                            '* This may change file system resources, which messes up the list of files when a sibling 
                                            '*   root path is available while the other one goes off line. 
                                            .RelItem.Roots.CheckForVolumeChanges()

                                            Dim EVentSeverity As SPIBase.EventSeverity = SPIBase.EventSeverity.ConnectionBroken
                                            ' Information is logged when the path was never
                                            ' reported offline. Otherwise the event is
                                            ' ConnectionBroken.
                                            If .ReportedAsOffline = False Then EVentSeverity = SPIBase.EventSeverity.Information


                                            cSyncCommon.LogEvent(EVentSeverity, SPIBase.EventCategory.Filematch,
                                               SPI_Msg(625), Path:=.Path,
                                               IsLocal:=True, ComServiceName:=.ComServiceName,
                                               RelID:=.RelItem.RelationId,
                                                                                           RootPathID:=.RootPathId, IsRoot:=.IsRoot,
                                                                                           AlertFilterType:=MFTEnums.AlertFilter_FilterTypes.ChangeJournalROP)
                                            'This will want to go into the next interval.
                                            'The first and retry time for CJs are very different. 

                                            '* Make messages less intrusive when the PC goes to sleep. Get the alert onto the response
                                            '*   entry user, but now the log message.
                                            .ReportedAsOffline = False
                                            ReturnState = True
                                        Else
                                            ' A failed restore is retried no sooner than
                                            ' PathRetryWait seconds from now.
                                            .NextPathRetryTime = DateTime.UtcNow.AddSeconds(PathRetryWait)
                                            If m_AlarmTimes(EnumTimerAlarms.AlarmMonitorRetry) > .NextPathRetryTime Then
                                                AddAlarm(.NextPathRetryTime, EnumTimerAlarms.AlarmMonitorRetry) ' Guarantee that we turn off monitoring and then back on when the path is available
                                            End If
                                        End If
                                    End If

                                    Continue For
                                End If
                            End If
                        End With
                    Next
                Next

                '* Now check the other paths

                For Each curJob In JobSet.InitializedJobs
                    Dim RelItem = curJob

                    If DateTime.UtcNow > TimeLimit Then
                        StartTime = DateTime.UtcNow
                        AddAlarm(StartTime.AddSeconds(8), EnumTimerAlarms.AlarmMonitorRetry)
                        Exit For
                    End If

                    For Each CurRootPath In RelItem.Roots.RootPathDictionary.Values
                        Dim RootPath = CurRootPath

                        If DateTime.UtcNow > TimeLimit Then
                            StartTime = DateTime.UtcNow
                            AddAlarm(StartTime.AddSeconds(8), EnumTimerAlarms.AlarmMonitorRetry)
                            Exit For
                        End If


                        With RootPath
                            If Not .IsValid Then
                                ' This second loop handles only invalid paths that are not both
                                ' directory monitored and using the change journal. Those paths
                                ' were handled above.
                                If Not (.MonitorDir AndAlso .UseChangeJournal) Then

                                    CurJobItem = RelItem

                                    If CurJobItem.RestorePath(RootPath) Then
                                        ReturnState = True
                                        AnySuccesses = True
                                        cSPI.SPI_ErrClear()

                                        Dim EventSeverity As SPIBase.EventSeverity = SPIBase.EventSeverity.ConnectionBroken
                                        If .ReportedAsOffline = False Then EventSeverity = SPIBase.EventSeverity.Information

                                        cSyncCommon.LogEvent(EventSeverity, SPIBase.EventCategory.Filematch,
                                           SPI_Msg(625), Path:=.Path,
                                           IsLocal:=True, ComServiceName:=.ComServiceName,
                                           RelID:=.RelItem.RelationId,
                                                                                       RootPathID:=.RootPathId, IsRoot:=.IsRoot,
                                                                                       AlertFilterType:=MFTEnums.AlertFilter_FilterTypes.ChangeJournalROP)
                                        'This will want to go into the next interval.
                                        'The first and retry time for CJs are very different. 

                                        '* Make messages less intrusive when the PC goes to sleep. Get the alert onto the response
                                        '*   entry user, but now the log message.
                                        .ReportedAsOffline = False

                                        ' The rescan from the root "\" is only queued for
                                        ' relations without the change journal.
                                        If Not RelItem.UseChangeJournal Then ' This falls under the the closed window section when CJ is in use.
                                            'The restart scan is only useful when trees are being monitored. 
                                            ScanManager.QueueScanRequest(RelItem.RelationId, "\", 0, DateTime.UtcNow, SureSyncEnums.ScanReasons.RestartJournal, Guid.Empty, QueuedScan_Flags.None)
                                        End If

                                    Else
                                        .NextPathRetryTime = DateTime.UtcNow.AddSeconds(PathRetryWait)
                                        If m_AlarmTimes(EnumTimerAlarms.AlarmMonitorRetry) > .NextPathRetryTime Then
                                            AddAlarm(.NextPathRetryTime, EnumTimerAlarms.AlarmMonitorRetry) ' Guarantee that we turn off monitoring and then back on when the path is available
                                        End If

                                    End If

                                End If
                            End If
                        End With
                    Next
                Next

                Dim RelsStarted As New List(Of Integer)

                If AnySuccesses Then
                    ' One restored path restarts monitoring for every initialized relation, not
                    ' only the one that was restored.
                    cQueueMgr.ClearEventFilter()
                    'this resumes queuing of files that are newly updated and pertain to the blocked relation(s)

                    For Each curJob In JobSet.InitializedJobs
                        Dim RelSchedule = curJob

                        'This just queued all the retries for all relations. 
                        ScanManager.RetryAllDelayedScans()

                        StartMonitoringRelation(RelSchedule.RelIndex)
                        RelsStarted.Add(RelSchedule.RelIndex)

                        'This just queued it again now that monitoring is active. 
                        ScanManager.RetryAllDelayedScans()
                    Next

                    ' Queue restoration and journal start run per relation only after every
                    ' relation has resumed monitoring.
                    For Each RelNum In RelsStarted
                        cQueueMgr.PathRestored(RelNum)

                        StartChangeJournals(RelNum)
                    Next

                    cProgress.NeedRetryCounts = True

                    If AnySuccesses OrElse ReturnState Then
                        ' Clearing the wait lets journal work run at once instead of waiting for
                        ' its next scheduled time.
                        m_TimeForNextJrnlWork = DateTime.UtcNow
                    End If

                    SignalWorkIsReady()
                End If

            Catch ex As Exception
                ' Exceptions are swallowed here, and the caller gets whatever ReturnState had
                ' reached.
                Globals.AssertDebugNotify(ex, "", "", "", True, MsgBoxStyle.OkOnly)
            Finally
                CurJobItem = KeepCurJob

                ' The monitor alert is sent on every call, including when nothing was restored or
                ' an exception occurred.
                SendMonitorAlert(True)

                cSPI.SPIExit(iEnter)
            End Try

            Return ReturnState

        End Function

        Public Sub RootPathWasDropped(ByVal RootPath As RootPathItem)
            Const ThisMethod As String = "SyncWatch.RootPathWasDropped"
            Dim iEnter As Integer
            iEnter = cSPI.SPIEnter(ThisMethod)

            With RootPath
                ' A local, non-FTP, non-UNC path that had connected before and whose service is no
                ' longer connected gets no alarm. It is not retried again during this sync.
                If .HadValidConnection AndAlso
               Not .IsFtp AndAlso
                Not .RootPathInfo.IsUNC AndAlso
                Not .ComService.FileIOConnected Then
                    'No alarm, dropped permanently, not until the next sync

                    .NextPathRetryTime = SPIBase.DBDateMax
                Else

                    ' Every other dropped path is retried after PathRetryWait seconds.
                    .NextPathRetryTime = DateTime.UtcNow.AddSeconds(PathRetryWait)
                    If m_AlarmTimes(EnumTimerAlarms.AlarmMonitorRetry) > .NextPathRetryTime Then AddAlarm(.NextPathRetryTime, EnumTimerAlarms.AlarmMonitorRetry)

                End If
            End With

            cSPI.SPIExit(iEnter)

        End Sub

        Private Sub RequestRetryOfNonMonitoredPaths()

            Dim TimeNow As DateTime
            Dim ScheduledScanTime As DateTime

            Try
                TimeNow = DateTime.UtcNow
                ' One retry time is shared by all paths found in this call.
                ScheduledScanTime = TimeNow.AddSeconds(PathRetryWait)

                For Each curJob In JobSet.InitializedJobs
                    Dim RelItem = curJob
                    For Each CurRootPath In RelItem.Roots.RootPathDictionary.Values
                        Dim MonitorRoot = CurRootPath
                        If Not MonitorRoot.IsValid Then
                            If Not MonitorRoot.MonitorDir Then
                                If m_AlarmTimes(EnumTimerAlarms.AlarmMonitorRetry) > ScheduledScanTime Then AddAlarm(ScheduledScanTime, EnumTimerAlarms.AlarmMonitorRetry) ' Needs to be done only once

                                ' The first matching root ends the scan of this relation's roots.
                                ' The alarm is only ever moved earlier, so matches in later
                                ' relations change nothing.
                                Exit For
                            End If
                        End If
                    Next 'For, Monitor Rooots
                Next 'For, Relations

            Catch ex As Exception
                ' Failures are swallowed, so StartMonitoring continues even if no retry was
                ' scheduled.
                Globals.AssertDebugNotify(ex, "", "", "", True, MsgBoxStyle.OkOnly)
            End Try

        End Sub

        Public Sub TerminateSyncWatch()

            Const ThisMethod As String = "SyncWatch.TerminateSyncWatch"
            Dim iEnter As Integer

            Try
                iEnter = cSPI.SPIEnter(ThisMethod)

                ' The retry timer serves as the sign that timers were created. If it is Nothing,
                ' nothing is stopped and the queue manager is not cancelled.
                If Not (m_Timers(EnumTimerAlarms.AlarmMonitorRetry) Is Nothing) Then

                    StopMonitoring()

                    For Each ThisTimer In m_Timers
                        If Not (ThisTimer Is Nothing) Then
                            ThisTimer.StopTimer()
                            ThisTimer.Dispose()
                            ThisTimer = Nothing
                        End If
                    Next

                    ' This runs after every timer is stopped, so no timer callback starts new
                    ' queue work during the cancel.
                    cQueueMgr.CancelJob(False, True) ' Pass along the cancel many times to all the data structures. 
                End If
            Catch ex As Exception
                SPI_AssertErrAttach(ex)
                Throw
            Finally
                cSPI.SPIExit(iEnter)
            End Try

        End Sub

        Friend Sub CheckAllRelationsForInvalidPaths()

            For Each curJob In JobSet.InitializedJobs

                Dim jobItem = curJob

                For Each CurRootPath In jobItem.Roots.RootPathDictionary.Values

                    Dim Path = CurRootPath
                    ' Only paths flagged with InvalidateRequested are invalidated. Others are left
                    ' as they are.
                    If Path.InvalidateRequested Then
                        jobItem.InvalidatePath(Path, True)
                    End If
                Next
            Next

        End Sub

#End Region ' Internal

    End Class ' SyncWatch

End Namespace ' SyncFilesRoot
