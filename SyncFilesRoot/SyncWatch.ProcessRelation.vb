Imports System
Imports System.Collections.Generic
Imports System.DirectoryServices.AccountManagement
Imports System.IO
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Runtime.InteropServices.ComTypes
Imports System.Security
Imports System.Threading
Imports SPIFileIOShared
Imports SPIStdBaseLib
Imports SPIStdEnumLib
Imports SyncCommonLib
Imports SyncSQLDBLib

Namespace SyncFilesRoot
Friend Partial Class SyncWatch

	'Responsible for monitoring and processing events for a Relation job.
	Private Sub ProcessRelationOrMonitor()
		Dim lEnterId As Integer
		Try
			lEnterId = cSPI.SPIEnter("SyncWatch.ProcessRelationOrMonitor", SPIBase.EnterExitTraceLevels.Normal)

			cSyncCommon.SyncStatus = SureSyncEnums.SyncStsTypes.NotSet
			If SyncObjType <> SPIEnums.SyncObjectTypes.Machine Then cSPI.cSPILog.InsertMsg($"Starting Job Index={CurJobItem.RelIndex}, ID={CurJobItem.RelationId}, Name={CurJobItem.Name}", True, True)

			RetryAllDelayedScans()
			ClearScanCache()

			If SyncRunMode <> SureSyncEnums.SyncRunModes.RmPreview Then
				PrepareMonitor()
			Else
				'The Instant Restore Preview runs only once so no need to monitor folder or files.
				LoadQueuedRetriesForJobSet()
				m_IntervalsInitialized = False
				ScanMonitorIntervals(False)
			End If
			If TerminateProg OrElse IsJobCanceling(SureSyncEnums.SyncStsTypes.Canceled) Then Exit Sub

			cProgress.NeedRetryCounts = True
			cProgress.ComputeNumQueuedForRetry()

			Dim NumChangeEvents As Integer = 0
			Dim WaitTimeout As TimeSpan
			Dim WaitTimeFromNow As TimeSpan
			If SyncRunMode = SureSyncEnums.SyncRunModes.RmPreview Then
				' DBDateZero turns off both the journal-time wait and the overdue-journal test
				' below for preview.
				m_TimeForNextJrnlWork = SPIBase.DBDateZero
				cProgress.StartInitTask(SPI_Msg(4808), False, True)   'Queue tasks from preview.
				QueueWorkFromPreview()     'Queue any work identified by a preview. 
				cProgress.StartInitTask(SPI_Msg(4477), False, True)
			Else   'If active job, immediately process all pending change journals.
				' Setting this makes the first pass read the change journals.
				cQueueMgr.JrnlWorkQueued.Set()
			End If
			SignalWorkIsReady()

			Do
				' The wait starts at 30 minutes and is cut to the earliest of the next queued
				' scan, the next journal work time and FlushMinTime.
				WaitTimeout = New TimeSpan(0, 30, 0)

				Dim NextScanQueuedDate As Date = NextQueuedScanDate()
				If NextScanQueuedDate < SPIBase.DBDateSafeMax Then
					' The extra 15 ms lets the directory scan finish first. A time already past
					' still waits 15 ms instead of zero.
					WaitTimeFromNow = NextScanQueuedDate.AddMilliseconds(15) - Date.UtcNow   'Schedule processing of files after directory scan has sufficient time to complete.
					If WaitTimeFromNow.TotalSeconds <= 0 Then
						WaitTimeout = TimeSpan.FromMilliseconds(15)
					ElseIf WaitTimeFromNow < WaitTimeout Then
						WaitTimeout = WaitTimeFromNow
					End If
				End If

				If m_TimeForNextJrnlWork <> SPIBase.DBDateZero Then
					Dim JrnlFreqTime As Date = m_TimeForNextJrnlWork.AddMilliseconds(15)
					WaitTimeFromNow = JrnlFreqTime - Date.UtcNow
					If WaitTimeFromNow.TotalSeconds < 0 Then
						' Overdue journal work is signalled unless its time is the same as the
						' queued scan date.
						If m_TimeForNextJrnlWork <> NextScanQueuedDate Then cQueueMgr.JrnlWorkQueued.Set()
					ElseIf WaitTimeFromNow < WaitTimeout Then
						WaitTimeout = WaitTimeFromNow
					End If
				End If

				If Date.UtcNow < FlushMinTime Then
					WaitTimeFromNow = FlushMinTime - Date.UtcNow
					If WaitTimeFromNow < WaitTimeout Then WaitTimeout = WaitTimeFromNow
				End If

				' Preview rechecks completion at least every 2 seconds.
				If SyncRunMode = SureSyncEnums.SyncRunModes.RmPreview AndAlso WaitTimeout.TotalSeconds > 3 Then
					WaitTimeout = TimeSpan.FromSeconds(2)
				End If

				' Initializing with nothing pending rechecks at least every 3 seconds, so
				' completion is not held up by a long timeout.
				If cSyncCommon.SyncStatus = SureSyncEnums.SyncStsTypes.Initializing AndAlso NumPendingScans(False) = 0 AndAlso NumFolderScansQueued = 0 AndAlso CurJobItem.SQLJobStepInProgress = JobItem.SQLJobStep.NotSet AndAlso CurJobItem.SQLNextJobStepToProcess = JobItem.SQLJobStep.NotSet AndAlso WaitTimeout.TotalSeconds > 5 Then
					WaitTimeout = TimeSpan.FromSeconds(3)
				End If

				' The return value is ignored, so a signal and a timeout both run the whole loop
				' body.
				WaitHandle.WaitAny(m_EventWaits, WaitTimeout, True)

				If cSPI.cSPILog.LogIsActive Then
					' WaitOne(0) on the manual-reset event only tests it and leaves it set, so
					' this logging does not consume the signal.
					Dim blnWorkIsReadySignaled As Boolean = m_WorkIsReadyEvent.WaitOne(0)
					Dim blnCompletedReqReadySignaled As Boolean = cQueueMgr.CompletedRequestReady.WaitOne(0)
					Dim blnJrnlWorkQueuedSignaled As Boolean = cQueueMgr.JrnlWorkQueued.WaitOne(0)
					cSPI.cSPILog.InsertMsg($"WorkIsReadyEventSignaled={blnWorkIsReadySignaled}, CompletedRequestReadySignaled={blnCompletedReqReadySignaled}, JrnlWorkQueuedSignaled={blnJrnlWorkQueuedSignaled}, WaitTimeout={WaitTimeout}", True, True)
				End If
				' This is reset right after waking, so a Set made later in this pass makes the
				' next WaitAny return at once.
				m_WorkIsReadyEvent.Reset()

				PurgeSelfGenFilters(False)

				If SyncRunMode = SureSyncEnums.SyncRunModes.RmPreview Then
					'Preview is complete when the file task queue is empty 
					'and all journal reads have been processed.
					'We use the journal requests queue here to determine when journal work has completed  
					'instead of JrnlWorkQueuedSignaled and JrnlInProgress because they usually
					'signal inactive too soon. 
					ProcessCompletedFileTasks("")
					If TerminateProg OrElse IsJobCanceling(SureSyncEnums.SyncStsTypes.Canceled) Then Exit Sub
					If cQueueMgr.AllTaskRequestsComplete() AndAlso cQueueMgr.AllJrnlRequestsComplete() Then
						ProcessRelationComplete()
						Exit Do
					End If
					Continue Do
				End If

				If IsJobCanceling(SureSyncEnums.SyncStsTypes.Completed) Then
					ProcessRelationComplete()
					Exit Do
				End If

				If cSyncCommon.SyncStatus = SureSyncEnums.SyncStsTypes.Initializing Then
					If m_FlushingChangeJournal Then
						cProgress.StartInitTask(SPI_Msg(4476), False, True)
					Else
						cProgress.StartInitTask(SPI_Msg(4477), False, True)
					End If
				End If

				'After handling files in the process task queue which may have occurred during a folder scan,  
				'Check to see if we can exit now if Initializing is complete and we have not begun processing a SureSync SQL backup. 
				If cSyncCommon.SyncStatus = SureSyncEnums.SyncStsTypes.Initializing AndAlso NumPendingScans(False) = 0 Then
					ProcessCompletedFileTasks("")
					cQueueMgr.QueueAllDelayedRequests()
					cProgress.NeedRetryCounts = True
					cProgress.ComputeNumQueuedForRetry()

					If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg($"NumFolderScansQueued={NumFolderScansQueued:n0}, m_TimeForNextJrnlWork.ToLocalTime={m_TimeForNextJrnlWork.ToLocalTime:yyyy-MM-dd HH:mm:ss}, FlushMinTime.ToLocalTime={FlushMinTime.ToLocalTime:yyyy-MM-dd HH:mm:ss}, NumPendingScans={NumPendingScans(False):n0}", True, True)

					If TerminateProg OrElse cSPI.MELRADEX_TerminateProgram Then ProcessCompletedFileTasks("")

					' AndAlso binds tighter than OrElse, so TerminateProg or MELRADEX_TerminateProgram
					' alone is enough to enter this branch, whatever the time, scan, SQL step and
					' queue conditions are.
					If Date.UtcNow > FlushMinTime AndAlso
						   NumPendingScans(False) = 0 AndAlso
						   CurJobItem.SQLJobStepInProgress = JobItem.SQLJobStep.NotSet AndAlso
						   CurJobItem.SQLNextJobStepToProcess = JobItem.SQLJobStep.NotSet AndAlso
						   cQueueMgr.AllTaskRequestsComplete() AndAlso
						   NumFolderScansQueued = 0 OrElse TerminateProg OrElse cSPI.MELRADEX_TerminateProgram Then

						Dim AllJournalsFlushed As Boolean = True

						'If we've bypassed normal completion because Active Sync has been turned off for this job, 
						'   inactivated the job schedule, or inactivated the monitor/relation, then exit now. We may be batch mode. 
						'Flush and stop active change journals (need to do here instead of attempting to do this upon alarm or canceling the monitor alarm due to a possible race condition
						' as JrnlWorkQueued event is set/signaled)
						If SyncRunMode <> SureSyncEnums.SyncRunModes.RmFileMonitor AndAlso SyncObjType <> SPIEnums.SyncObjectTypes.Machine AndAlso CurJobItem.UseChangeJournal AndAlso cQueueMgr.SelfGenChangeEventsCount <> 0 Then

							PurgeSelfGenFilters(True)

							' The first flush pass only starts the flush. It pauses, reads the
							' journals once, and moves FlushMinTime 2 seconds ahead, so later
							' passes do the flushed-volume check.
							If Not m_FlushingChangeJournal Then
								Thread.Sleep(2000)
								m_FlushingChangeJournal = True
								AllJournalsFlushed = False
								'We must stop the journal monitor so that we don't continue processing events from self generated queue from Initialize after the journal flush!
								If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg("Calling ReadChangeJournals to begin Journal Flush.", True, True)
								ReadChangeJournals(True)    'Read Change Journals one last time to empty it or get close to emptying it.
								FlushMinTime = Date.UtcNow.AddSeconds(2)
							Else
								AllJournalsFlushed = True
								For Each objJob As JobItem In JobSet.InitializedJobs
									For Each objRoot As RootPathItem In objJob.Roots.RootPathDictionary.Values
										If objRoot.IsValid AndAlso objRoot.UseChangeJournal Then
											' A volume counts as flushed once reading has reached
											' its stop USN. Exit For leaves only this job's roots,
											' but a single unflushed volume keeps
											' AllJournalsFlushed False.
											If objRoot.Volume.NextUSNtoRead >= objRoot.Volume.StopJournalUSN Then
												objRoot.Volume.StopJrnlUSNReached = True
												objRoot.Volume.JournalFlushed = True
											End If
											If Not objRoot.Volume.JournalFlushed Then
												AllJournalsFlushed = False
												Exit For
											End If
										End If
										objRoot = Nothing
									Next
									objJob = Nothing
								Next
								If AllJournalsFlushed Then
									' The flush ends only when the self-generated event count
									' stops falling between passes. Example: counts 10, then 6,
									' then 6. The first pass records 10 and waits 2 more seconds,
									' the second records 6 and waits again, and the third sees no
									' drop and completes.
									If cQueueMgr.SelfGenChangeEventsCount < NumChangeEvents OrElse NumChangeEvents = 0 Then
										NumChangeEvents = cQueueMgr.SelfGenChangeEventsCount
										FlushMinTime = Date.UtcNow.AddSeconds(2)
										AllJournalsFlushed = False     '-- Chg 7.07.6775 2020.04.13 continue waiting another 2 seconds in case new changes are stacking up??
									End If
								End If
								If AllJournalsFlushed Then
									If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg($"Journal Flush completed.", True, True)
								Else
									If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg($"Journal Flush continues. Filter contains {cQueueMgr.SelfGenChangeEventsCount:n0} items.", True, True)
									ReadChangeJournals(False)
								End If
							End If
						End If

						If AllJournalsFlushed Then
							'Need to checkpoint the change journal prior to completion so that the next run reads fresh events from this point forward.
							CheckpointChangeJournals(False)
							StopMonitoringRelation(CurJobItem.RelIndex)
							ProcessRelationComplete()
							Exit Do
						End If
					End If
				End If

				ProcessCompletedFileTasks("")

				'Polls for Monitor Intervals
				If ActiveInterval IsNot Nothing AndAlso (m_AlarmTimes(2) <= Date.UtcNow OrElse BetweenIntervals) Then
					' The alarm is disarmed before the scan, so it fires again only if it is
					' re-armed.
					m_AlarmTimes(2) = SPIBase.DBDateSafeMax
					ScanMonitorIntervals(False)
				End If

				'Each time we complete a scan, paths with missing folders or files will be monitored. 
				'Retry failed monitor attempts after a fixed interval.
				If m_AlarmTimes(3) <= Date.UtcNow Then RetryFailedMonitors()

				If ActiveInterval Is Nothing Then
					'Rescan at regular intervals.
					If m_AlarmTimes(1) <= Date.UtcNow Then
						m_AlarmTimes(1) = SPIBase.DBDateSafeMax
						m_TimeForNextJrnlWork = SPIBase.DBDateZero
						ProcessCompletedFileTasks("")
						ScanMonitorIntervals(False)
					End If

					If ActiveInterval Is Nothing Then
						If cSyncCommon.SyncStatus <> SureSyncEnums.SyncStsTypes.Idle Then
							cSyncCommon.SyncStatus = SureSyncEnums.SyncStsTypes.Idle
							cProgress.StartInitTask(SPI_Msg(620), False, True)
						End If

						' While idle, the next journal work is due at the rescan alarm time.
						m_TimeForNextJrnlWork = m_AlarmTimes(1)
						cQueueMgr.JrnlWorkQueued.Reset()	'-- Chg 7.07.6775 2020.04.13 move this out of alarm check above so we reset it even if no rescan freq specified.
					Else
						cQueueMgr.JrnlWorkQueued.Set()
					End If
				End If

				If IsJobCanceling(SureSyncEnums.SyncStsTypes.Canceled) Then
					ProcessRelationComplete()
					Exit Do
				End If

				If cQueueMgr.JrnlWorkQueued.WaitOne(0) OrElse
					   (m_TimeForNextJrnlWork <> SPIBase.DBDateZero AndAlso Date.UtcNow > m_TimeForNextJrnlWork) OrElse
					   NumPendingScans(False) > 0 OrElse
					   CurJobItem.SQLJobStepInProgress = JobItem.SQLJobStep.NotSet OrElse
					   (SyncObjType <> SPIEnums.SyncObjectTypes.Machine AndAlso (cSyncCommon.SyncStatus = SureSyncEnums.SyncStsTypes.Monitoring OrElse cSyncCommon.SyncStatus = SureSyncEnums.SyncStsTypes.Initializing) AndAlso MoreJournalReadsReqd()) Then

					If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg($"JrnlWorkQueued={cQueueMgr.JrnlWorkQueued.WaitOne(0)}, m_TimeForNextJrnlWork.ToLocalTime={m_TimeForNextJrnlWork.ToLocalTime:yyyy-MM-dd HH:mm:ss}, NumPendingScans={NumPendingScans(False):n0}", True, True)
					cQueueMgr.JrnlWorkQueued.Reset()
					' Even without a signal, journal work is retried after 2 minutes.
					m_TimeForNextJrnlWork = Date.UtcNow.AddMinutes(2)

					If ActiveInterval Is Nothing Then
						If cSyncCommon.SyncStatus <> SureSyncEnums.SyncStsTypes.Monitoring AndAlso cSyncCommon.SyncStatus <> SureSyncEnums.SyncStsTypes.Idle Then
							ProcessIdle()
							cSyncCommon.SyncStatus = SureSyncEnums.SyncStsTypes.Idle
							Continue Do
						End If
						If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg("Between intervals and already idle. ", True, True)
						Continue Do
					End If

					Dim objEvent As FileTaskRequest = Nothing
					Dim blnSQLBackupInProgress As Boolean = False
					Dim blnHasValidPaths As Boolean
					For Each objInitJob As JobItem In JobSet.InitializedJobs
						If objInitJob.Roots.NumValidPaths > 1 OrElse Not objInitJob.NotEnoughPaths(True) Then blnHasValidPaths = True
						If objInitJob.IsSQLProtectionJob AndAlso objInitJob.SQLJobStepInProgress = JobItem.SQLJobStep.Backup Then blnSQLBackupInProgress = True
					Next

					If blnHasValidPaths OrElse SyncObjType <> SPIEnums.SyncObjectTypes.Machine Then
						' No event is taken while any initialized SQL protection job is in its
						' Backup step.
						If Not blnSQLBackupInProgress Then objEvent = GetNextEvent()
					ElseIf Not blnHasValidPaths Then
						cQueueMgr.JrnlWorkQueued.Reset()
						m_TimeForNextJrnlWork = Date.UtcNow.AddMinutes(2)
					End If

					If objEvent IsNot Nothing Then
						' ProcessQueue can change CurJobItem. Restoring it keeps the later checks
						' on this job, and the Set lets the next pass take another event without
						' waiting.
						Dim objSavedJob As JobItem = CurJobItem
						ProcessQueue(objEvent)
						CurJobItem = objSavedJob
						cQueueMgr.JrnlWorkQueued.Set()
						Continue Do
					End If

					ProcessIdle()
					' A synchronize run still initializing ends once no event is left and all
					' journal requests are complete.
					If SyncRunMode = SureSyncEnums.SyncRunModes.RmSynchronize AndAlso cSyncCommon.SyncStatus = SureSyncEnums.SyncStsTypes.Initializing AndAlso cQueueMgr.AllJrnlRequestsComplete() Then
						ProcessRelationComplete()
						Exit Do
					End If
					Continue Do
				End If

				ProcessCompletedFileTasks("")
				If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg($"local m_TimeForNextJrnlWork={m_TimeForNextJrnlWork.ToLocalTime}, SyncStatus={cSyncCommon.SyncStatus}", True, True)
			Loop

			' Every Exit Do above comes here, so the journals are checkpointed on each loop exit.
			CheckpointChangeJournals(False)

		Catch ex As Exception
			AssertDebugNotify(ex, "", "", "", True, MsgBoxStyle.OkOnly)
			' Any unhandled error ends the job with Completed status.
			cSyncWatch.CancelJob(SureSyncEnums.SyncStsTypes.Completed)
		Finally
			' This runs even after an error or cancel, so pending previews are still written. The
			' list is cleared only after the save returns.
			If g_PreviewsToWrite.Count > 0 Then
				Using dbEntities As SureSyncEntities = cSyncDBAccess.CreateDBContext(IsolationLevel.ReadCommitted, 0, False)
					dbEntities.Previews.AddRange(g_PreviewsToWrite)
					cSyncDBAccess.SaveChanges(dbEntities)
					g_PreviewsToWrite.Clear()
				End Using
			End If

			Try
				' For every mode except Synchronize this runs again, including runs that already
				' completed in the loop. Its errors are discarded so SPIExit always runs.
				If CurJobItem IsNot Nothing AndAlso SyncRunMode <> SureSyncEnums.SyncRunModes.RmSynchronize Then ProcessRelationComplete()
			Catch
			End Try

			cSPI.SPIExit(lEnterId)
		End Try
	End Sub
End Class
End Namespace
