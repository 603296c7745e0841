Option Strict Off
Option Explicit On

Imports System.IO
Imports System.Threading
Imports SPIRootPath = SyncFilesRoot.SPIRootPathItem
Imports SPIRelationSet = SyncFilesRoot.SPIRelationSet
Imports SPIRelationItem = SyncFilesRoot.SPIRelationItem
Imports SPINodeItem = SyncFilesRoot.SPINodeItem
Imports SPINodeSet = SyncFilesRoot.SPINodeSet

Namespace SyncFilesRoot
Partial Friend Class SPISyncWatch
	Implements IDisposable
	
	''' <summary>
	''' Runs one queued request. It turns moved folders into deletes or subfolder scans, counts and
	''' logs folder scans, and runs the work item. It then re-queues the item if interrupted, or
	''' updates first-use and completion state. For journal requests, the Finally block checkpoints,
	''' purges the finished queue row, and releases or re-queues the work item.
	''' </summary>
	Private Sub ProcessQueue(ByVal ftRequest As SyncFileTaskLib.FileTaskRequest)
		
		Dim FuncIdx As Integer
		Dim DefRoot As SPIRelationItem
		Dim lSubFileTask As SyncFileTaskLib.FileTaskRequest
		
		Try 
			FuncIdx = SPIMsgManager.cSPI.SPI_RoutinePush("SPISyncWatch.ProcessQueue", -2)
			
			MSPIFileSync.ReturnToQueue = False
			MSPIFileSync.ReturnToQueueReason = ""
			If MSPIFileSync.cSyncCommon.SyncStatus <> SyncCommonLib.SyncCommon.SyncStsTypes.WaitForCompletion Then MSPIFileSync.cSyncCommon.SyncStatus = SyncCommonLib.SyncCommon.SyncStsTypes.Active
			
			RetryJournalLockRequest = False
			
			With ftRequest
				DefRoot = MSPIFileSync.RelSet.Item(.IdxRel, False)
				
				If .IsFolder And Not .IsFolderScan Then 
					' AndAlso binds tighter than OrElse, so the empty NewFileName test applies
					' only to MOVED_FROM, and every MOVED_TO folder event enters this block.
					If .ChangeEvent = SPIAgentSetLib.SPIAgentItem.MonitorChangeEvents.RSA_CHANGE_MOVED_TO OrElse .ChangeEvent = SPIAgentSetLib.SPIAgentItem.MonitorChangeEvents.RSA_CHANGE_MOVED_FROM AndAlso Len(.ActionPaths(.TriggerPathIdx).NewFileName) = 0 Then 
						If .ChangeEvent = SPIAgentSetLib.SPIAgentItem.MonitorChangeEvents.RSA_CHANGE_MOVED_FROM Then 
							.ChangeEvent = SPIAgentSetLib.SPIAgentItem.MonitorChangeEvents.RSA_CHANGE_DELETED
						Else
							.ChangeEvent = SPIAgentSetLib.SPIAgentItem.MonitorChangeEvents.RSA_CHANGE_MODIFIED
							lSubFileTask = .Clone(False, False)
							' This is the subfolder of the moved folder itself. For example,
							' Subfolder "\Docs\" and PrimaryFileName "Reports" give
							' "\Docs\Reports\".
							lSubFileTask.Subfolder = .Subfolder & .PrimaryFileName & "\"
							' A trailing "*" with a Subfolder other than "\" is handled below as a
							' subfolder scan.
							lSubFileTask.PrimaryFileName = "*"
							lSubFileTask.IsFolder = True
							lSubFileTask.ChangeEvent = SPIAgentSetLib.SPIAgentItem.MonitorChangeEvents.RSA_CHANGE_MODIFIED
							lSubFileTask.MonReason = SPIAgentSetLib.SPIAgentItem.USN_ReasonCodes.USN_REASON_BASIC_INFO_CHANGE
							' The key is upper-cased. For example, IdxRel 3 gives
							' "3|\DOCS\REPORTS\".
							lSubFileTask.NodeItemId = lSubFileTask.IdxRel & "|" & lSubFileTask.Subfolder.ToUpper
							' This clears any earlier scan-reason bits, so DisplayScanReason
							' reports only the renamed-from-or-to-unmonitored reason.
							lSubFileTask.Flags = (lSubFileTask.Flags And (Not SyncFileTaskLib.FileTaskRequest.RequestFlags.RequestScanReasonMask)) Or SyncFileTaskLib.FileTaskRequest.RequestFlags.ScanReasonScanOutsideLocation
							lSubFileTask.WhenToProcess = Date.UtcNow.AddSeconds(5)
							
							Dim ActPath As SyncFileTaskLib.FileTaskRequest.ActionPath
							' CheckpointRequest records a USN only when it is nonzero.
							For Each ActPath In lSubFileTask.ActionPaths
								ActPath.FRN = 0
								ActPath.USN = 0
							Next ActPath
							'if we are not holding the change journal records, then delete the request when it is complete
							'this request therefore NEVER gets written to the binary file because we call it DoNotWriteToMasterFile
							QueueRequestToDBQueue(lSubFileTask, True, #1/1/1900#, True, SPICommonLib.SPICommon.EventCategory.None)
						End If
					End If
				End If
				
				'ignore the request when there are not enough valid paths for a productive scan
				If DefRoot.Roots.NumValidPaths <= 1 Then
					If DefRoot.NotEnoughPaths(True) Then
						SPIMsgManager.cSPI.cSPILog.InsertMsg("Ignoring queue event because there are not enough paths for a productive scan. ", True, True)
						' Exit Sub inside Try still runs the Finally block, so an ignored journal
						' request is still checkpointed and released there.
						Exit Sub
					End If
				End If
				
				If Right(.PrimaryFileName, 1) = "*" Then 
					If .Subfolder = "\" Then 
						'Setting this value here forces a scan, even if there is a process outstanding, and even if we are in the middle of the job init
						DefRoot.FullScanStartTime = Date.UtcNow
						DefRoot.FullScanNumFiles = 0
						DefRoot.NumFullScans += 1
						MSPIFileSync.RelSet.NumFullScans += 1
						
						'when we do a full scan, we don't need to look at the messages in the monitor queue
						PurgeQueueForFolderAndSubfolderScan(ftRequest)
						If DefRoot.Roots.NumValidPaths = DefRoot.Roots.Count Then 
							If (MSPIFileSync.SyncRunMode <> SyncCommonLib.SyncCommon.SyncRunModes.Preview) OrElse (MSPIFileSync.SyncRunMode = SyncCommonLib.SyncCommon.SyncRunModes.FileAdd) Then 
								If DefRoot.UseChangeJournal Then 
									'save the latest USN for the current journal for this relationship
									For lRootIdx As Integer = 1 To DefRoot.Roots.Count
										If DefRoot.Roots.Item(lRootIdx).IsValid Then 
											If DefRoot.Roots.Item(lRootIdx).Volume IsNot Nothing Then 
												' The USN is saved before ProcessJournalWorkItem
												' runs the scan below.
												DefRoot.Roots.Item(lRootIdx).Volume.SaveUSNForFullScan(ftRequest.IdxRel)
											End If
										End If
									Next lRootIdx

									CheckpointChangeJournals(False)
								End If
							End If
						End If
						
						' The fifth argument is True only for a full scan at the root. Subfolder
						' and folder scans pass False, and the completion message below does the
						' same through its Subfolder test.
						MSPIFileSync.cSyncCommon.LogEvent(SPICommonLib.SPICommon.EventSeverity.Information, SPICommonLib.SPICommon.EventCategory.ChangeJournal, SPIMsgManager.SPI_Msg(2407) & DisplayScanReason(.Flags), .ActionPaths(.TriggerPathIdx).RootPath & .Subfolder & .PrimaryFileName, True, MSPIFileSync.AgentSet.Item(.ActionPaths(.TriggerPathIdx).AgentIdx).DisplayName(False), False, 0, 0, -1, False, True)
					Else
						PurgeQueueForFolderAndSubfolderScan(ftRequest)
						DefRoot.NumSubfolderScans += 1
						MSPIFileSync.RelSet.NumSubfolderScans += 1
						MSPIFileSync.cSyncCommon.LogEvent(SPICommonLib.SPICommon.EventSeverity.Information, SPICommonLib.SPICommon.EventCategory.ChangeJournal, SPIMsgManager.SPI_Msg(2407) & DisplayScanReason(.Flags), .ActionPaths(.TriggerPathIdx).RootPath & .Subfolder & .PrimaryFileName, False, MSPIFileSync.AgentSet.Item(.ActionPaths(.TriggerPathIdx).AgentIdx).DisplayName(False), False, 0, 0, -1, False, True)
					End If
				ElseIf .PrimaryFileName = "." Then 
					PurgeQueueForSingleFolder(ftRequest)
					DefRoot.NumFolderScans += 1
					MSPIFileSync.RelSet.NumFolderScans += 1
					MSPIFileSync.cSyncCommon.LogEvent(SPICommonLib.SPICommon.EventSeverity.Information, SPICommonLib.SPICommon.EventCategory.FolderScan, SPIMsgManager.SPI_Msg(3535) & DisplayScanReason(.Flags), .ActionPaths(.TriggerPathIdx).RootPath & .Subfolder & .PrimaryFileName, False, MSPIFileSync.AgentSet.Item(.ActionPaths(.TriggerPathIdx).AgentIdx).DisplayName(False), False, 0, 0, -1, False, True)
				End If
				
				'this will be set by the journal processing routine, so we can set it before or after the monitor process
				SendMonitorAlert(False)

				SyncFiles.ProcessJournalWorkItem(ftRequest)
				
				If MSPIFileSync.ReturnToQueue Then 
					If .IsFolderScan Then 
						MSPIFileSync.cSyncCommon.LogEvent(SPICommonLib.SPICommon.EventSeverity.Information, SPICommonLib.SPICommon.EventCategory.ChangeJournal, "Scan was interrupted. " & MSPIFileSync.ReturnToQueueReason, .ActionPaths(.TriggerPathIdx).RootPath & .Subfolder & .PrimaryFileName, True, MSPIFileSync.AgentSet.Item(.ActionPaths(.TriggerPathIdx).AgentIdx).DisplayName(False), False, 0, 0, -1, False, True)
					Else
						SPIMsgManager.cSPI.cSPILog.InsertMsg("ReturnToQueue=True. " & MSPIFileSync.ReturnToQueueReason, True, True)
					End If
					Dim WhenToRun As Date = ftRequest.WhenToProcess
					' A time already in the past is pushed one minute out. For example, a
					' WhenToProcess of 10:00 seen at 10:05 becomes 10:06.
					If WhenToRun < Date.UtcNow Then WhenToRun = Date.UtcNow.AddMinutes(1)
					If MSPIFileSync.RelSet.Item(.IdxRel, False).Roots.NumValidPaths <> MSPIFileSync.RelSet.Item(.IdxRel, False).Roots.Count Then 
						' While any root path is invalid, the request is parked with a far-future
						' date instead of a retry time.
						WhenToRun = #1/1/2100#
					End If
					
					QueueRequestToDBQueue(ftRequest, True, WhenToRun, False, SPICommonLib.SPICommon.EventCategory.None)
					WriteQueueCollection()
					' The Finally block still runs after this and releases or re-queues the
					' journal work item for this request.
					Exit Sub
				End If
				
				' Statuses ordered after WaitForCompletion skip the completion messages.
				If MSPIFileSync.cSyncCommon.SyncStatus <= SyncCommonLib.SyncCommon.SyncStsTypes.WaitForCompletion Then 
					If Right(.PrimaryFileName, 1) = "*" Then 
						MSPIFileSync.cSyncCommon.LogEvent(SPICommonLib.SPICommon.EventSeverity.Information, SPICommonLib.SPICommon.EventCategory.ChangeJournal, SPIMsgManager.SPI_Msg(4371), .ActionPaths(.TriggerPathIdx).RootPath & .Subfolder & .PrimaryFileName, .Subfolder = "\", MSPIFileSync.AgentSet.Item(.ActionPaths(.TriggerPathIdx).AgentIdx).DisplayName(False), False, 0, 0, -1, False, True)
					ElseIf .PrimaryFileName = "." Then 
						MSPIFileSync.cSyncCommon.LogEvent(SPICommonLib.SPICommon.EventSeverity.Information, SPICommonLib.SPICommon.EventCategory.FolderScan, SPIMsgManager.SPI_Msg(4372), .ActionPaths(.TriggerPathIdx).RootPath & .Subfolder & .PrimaryFileName, False, MSPIFileSync.AgentSet.Item(.ActionPaths(.TriggerPathIdx).AgentIdx).DisplayName(False), False, 0, 0, -1, False, True)
					End If
				End If
				
				If .IsFolderScan Then 
					'mark the relationship as fully scanned
					If MSPIFileSync.cSyncCommon.SyncStatus <= SyncCommonLib.SyncCommon.SyncStsTypes.Active Then 
						'mark the complete job if one of the primary files is a complete scan
						If .PrimaryFileName = "*" AndAlso .Subfolder = "\" AndAlso DefRoot.Roots.NumValidPaths = DefRoot.Roots.Count Then 
							Dim DeclareInitComplete As Boolean
							If DefRoot.FirstUse Then 
								DeclareInitComplete = True
							Else
								'if a specific root has first use, then we declare init complete
								For lIdx As Integer = 1 To DefRoot.Roots.Count
									If DefRoot.Roots.Item(lIdx).PathFirstUse Then 
										DeclareInitComplete = True
										Exit For
									End If
								Next lIdx
							End If

							' First-use flags are cleared only after a full root scan with every
							' root valid.
							If DeclareInitComplete Then 
								DefRoot.ClearFirstUse()
								DeclareInitComplete = False
							End If
						End If
						' This runs for every folder scan that reaches here, not only the full
						' scan gated above.
						Dim SaveStatistics As Boolean = False 'if someone aborted the job before the scan was done, don't write the statistics
						If DefRoot.Roots.NumValidPaths = DefRoot.Roots.Count Then SaveStatistics = DefRoot.SaveFullScanStats()
						
						If MSPIFileSync.SyncObjType <> SyncAsyncMsgsLib.SyncAsyncMsgs.SyncObjectTypes.SyncShell Then 
							' An invalid root also moves the job into WaitForCompletion, even
							' though no statistics were saved.
							If SaveStatistics OrElse DefRoot.Roots.NumValidPaths <> DefRoot.Roots.Count Then 
								If MSPIFileSync.cSyncCommon.SyncStatus <> SyncCommonLib.SyncCommon.SyncStsTypes.WaitForCompletion Then 
									If SPIMsgManager.cSPI.cSPILog.LogIsActive Then SPIMsgManager.cSPI.cSPILog.InsertMsg("WaitForCompletion set in ProcessQueue", True, True)
									MSPIFileSync.cSyncCommon.SyncStatus = SyncCommonLib.SyncCommon.SyncStsTypes.WaitForCompletion
									MSPIFileSync.cQueueMgr.QueueAllDelayedRequests()
									If DefRoot.UseChangeJournal Then 
										For lIdx As Integer = 1 To DefRoot.Roots.Count
											Dim lRootPath As SPIRootPath = DefRoot.Roots.Item(lIdx)
											If lRootPath.Volume IsNot Nothing Then 
												' ProcessIdle treats a volume with
												' StopJrnlUSNReached set as having no journal work
												' left.
												If Not lRootPath.Volume.StopJrnlUSNReached Then lRootPath.Volume.StopJrnlUSNReached = True
											End If
										Next lIdx
									End If
								End If
								'it is possible that the last items were at the top, so don't sleep without checking
								'(note that an active queue file does not need to be empty, because ReadDB could have put something on for cleanup later)
								WorkIsReadyEvent.Set()
							End If
						End If
					End If
				End If
			End With
			Exit Sub
		Catch ex As Exception
			MSPIFileSync.AssertDebugNotify(ex, "", MsgBoxStyle.OkOnly)
			' Any failure cancels the whole job, and the Finally block still releases the request.
			MSPIFileSync.SyncWatch.CancelJob(SyncCommonLib.SyncCommon.SyncStsTypes.Cancelled)
		Finally
			'remove our current request from the queuemanager
			'write the QID to the journal if it changed (it should)
			'only queue again at this time if we are terminating somehow.
			'Do this in the finally to make sure that it happens
			'it is possible that we have already disposed the request
			If ftRequest IsNot Nothing Then 
				If ftRequest.FileAction = SyncAsyncMsgsLib.SyncAsyncMsgs.ActionRequests.ProcessJournalExtendFilesRequest OrElse ftRequest.FileAction = SyncAsyncMsgsLib.SyncAsyncMsgs.ActionRequests.ProcessJournalDecrementFilesRequest Then 
					'If we are still a live, write the QID to the journal.
					'Otherwise, the FileTaskRequest class knows not to write it back.
					If MSPIFileSync.cSyncCommon.SyncStatus <= SyncCommonLib.SyncCommon.SyncStsTypes.WaitForCompletion Then 
						' While another queued item shares this QID, the checkpoint and purge are
						' skipped.
						If Not MSPIFileSync.cQueueMgr.QIDInUse(ftRequest) Then 
							' False is passed so CheckpointRequest does not purge. The purge
							' follows here with the same rules.
							CheckpointRequest(ftRequest, False)
							If ftRequest.InQueueTable Then 
								'we have to be careful not to count on this record being inserted from the queue into the database
								'so, if it hasn't been inserted directly from the memory queue, then don't add one here
								Dim PurgeBefore As Date = Date.UtcNow.AddSeconds(20)
								Dim Row As SyncDBLib.DBTables.QueueRow = MSPIFileSync.cSyncDBAccess.Tables.Queue.FindByQID(ftRequest.QID.ToString)
								' A row in the loaded Queue table is deleted through the adapter.
								' Otherwise the row is deleted directly in the database with the
								' same time limit.
								If Row IsNot Nothing AndAlso Row.QRunTime < PurgeBefore Then 
									SPIMsgManager.cSPI.cSPILog.InsertMsg(String.Format("Deleting completed journal record from database, QID={0}.", Row.QID.ToString), True, True)
									Row.Delete()
									MSPIFileSync.cSyncDBAccess.DataAdapterUpdate(MSPIFileSync.cSyncDBAccess.Tables.Queue)
								Else 
									' Jet needs the "Delete * from" form, while other providers
									' take "Delete Queue Where".
									If MSPIFileSync.cAdoNet.IsJet Then 
										MSPIFileSync.cAdoNet.ExecuteCmd(String.Format("Delete * from Queue Where QID='{0}' and QRunTime < {1}", ftRequest.QID.ToString, MSPIFileSync.cAdoNet.SQLDateTime(PurgeBefore, False)), CommandType.Text, 600, Nothing, Nothing, Nothing, False)
									Else 
										MSPIFileSync.cAdoNet.ExecuteCmd(String.Format("Delete Queue Where QID='{0}' and QRunTime < {1}", ftRequest.QID.ToString, MSPIFileSync.cAdoNet.SQLDateTime(PurgeBefore, False)), CommandType.Text, 600, Nothing, Nothing, Nothing, False)
									End If
								End If
								
								MSPIFileSync.Progress.NeedRetryCounts = True
							End If
						End If
					End If
					
					'set this record to be read again when there are resources available
					Dim FileNameToCheck As String = ftRequest.NodeItemId & ftRequest.PrimaryFileName.ToUpper
					Dim RelId As Integer = MSPIFileSync.RelSet.Item(ftRequest.IdxRel, False).Id
					PreserveLockRequest(ftRequest)
					
					'last of the active transactions here, so set WhenToProcess
					If RetryJournalLockRequest Then 
						ftRequest.WhenToProcess = Date.UtcNow.AddSeconds(10) 'tktid 86 - in case of a lock error, give some time in case it's really stuck
						MSPIFileSync.cQueueMgr.ReQueueJrnlWork(ftRequest)
					Else 
						MSPIFileSync.cQueueMgr.ReleaseJrnlWorkItem(ftRequest)
					End If
					RetryQueuedEvents(RelId, FileNameToCheck)
					' ftRequest is passed ByVal, so this clears only the local reference. The
					' caller's variable still points to the request.
					ftRequest = Nothing
				End If
			End If
			
			SPIMsgManager.cSPI.SPI_RoutinePop(FuncIdx)
		End Try
	End Sub
	
	''' <summary>
	''' Returns the sentence naming why a scan ran, which is appended after the scan message in the
	''' event log.
	''' </summary>
	Friend Function DisplayScanReason(ByVal ScanFlags As SyncFileTaskLib.FileTaskRequest.RequestFlags) As String
		' Only the scan-reason bits are compared. A masked value that matches no listed reason
		' returns an empty string.
		ScanFlags = ScanFlags And SyncFileTaskLib.FileTaskRequest.RequestFlags.RequestScanReasonMask
		DisplayScanReason = ""
		Select Case ScanFlags
			Case SyncFileTaskLib.FileTaskRequest.RequestFlags.ScanReasonJournalDampRange
				DisplayScanReason = "Generated to optimize performance. "
			Case SyncFileTaskLib.FileTaskRequest.RequestFlags.ScanReasonThinningArchive
				DisplayScanReason = "Thinning Archive. "
			Case SyncFileTaskLib.FileTaskRequest.RequestFlags.ScanReasonFirstUse
				DisplayScanReason = "First use of Relation. "
			Case SyncFileTaskLib.FileTaskRequest.RequestFlags.ScanReasonChangeNoUSN
				DisplayScanReason = "Change to job characteristics required a new scan. "
			Case SyncFileTaskLib.FileTaskRequest.RequestFlags.ScanReasonNoJournal
				DisplayScanReason = "No Change Journal is available. "
            Case SyncFileTaskLib.FileTaskRequest.RequestFlags.ScanReasonJournalTooDamp
                DisplayScanReason = "Insufficient history was present in the Change Journal. "
            Case SyncFileTaskLib.FileTaskRequest.RequestFlags.ScanReasonNormal
                DisplayScanReason = "A re-scan was requested by the user or the job was altered. "
			Case SyncFileTaskLib.FileTaskRequest.RequestFlags.ScanReasonTypeIsPreview
				DisplayScanReason = "Previews require full scans. "
			Case SyncFileTaskLib.FileTaskRequest.RequestFlags.ScanReasonNameChangeFolder
				DisplayScanReason = "A folder rename requires a re-scan. "
			Case SyncFileTaskLib.FileTaskRequest.RequestFlags.ScanReasonScanOutsideLocation
				DisplayScanReason = "A folder was renamed from or to an un-monitored location. "
			Case SyncFileTaskLib.FileTaskRequest.RequestFlags.ScanReasonRuleType
				DisplayScanReason = "A rule type being used requires a full scan. "
			Case SyncFileTaskLib.FileTaskRequest.RequestFlags.ScanReasonMightHaveMissedEvents
				DisplayScanReason = "Too long since last journal use. "
			Case SyncFileTaskLib.FileTaskRequest.RequestFlags.ScanReasonScanEfficientSmallReads
				DisplayScanReason = "Scanning is more efficient than reading large pending journal entries. "
			Case SyncFileTaskLib.FileTaskRequest.RequestFlags.ScanReasonScanFirstUseNewJournal
				DisplayScanReason = "A new Change Journal was created. "
			Case SyncFileTaskLib.FileTaskRequest.RequestFlags.ScanReasonNotEnoughHistory
				DisplayScanReason = "The Change Journal does not hold enough history. "
			Case Else
				'scan reason not identified, do nothing
		End Select
	End Function
	
	''' <summary>
	''' Runs between work items. It checkpoints journals, moves the job to Idle or
	''' WaitForCompletion, and runs timed resets and cleanup. Exceptions are rethrown to the caller.
	''' </summary>
	Private Sub ProcessIdle()
		Dim NextJrnlWork As Date
		Dim SafeNextJrnlWork As Date
		Dim NumPendingJrnlWorkItems As Integer
		Dim FuncIdx As Integer
		Dim lJournalIsValid As Boolean
		
		Try 
			
			FuncIdx = SPIMsgManager.cSPI.SPI_RoutinePush("SPISyncWatch.ProcessIdle", -2)

            SyncFiles.ProcessCompletedFileTasks("")

			SafeNextJrnlWork = Date.UtcNow.AddHours(1)
			
			'Next check the earliest requested requeue time.
            NumPendingJrnlWorkItems = MSPIFileSync.cQueueMgr.JrnlWorkQueueCount(NextJrnlWork)

			' The argument is True only when both DBQueueLowDate and NextJrnlWork lie more than an
			' hour ahead. For example, at 10:00 with the next work due at 10:30 it is False.
			CheckpointChangeJournals(Not (DBQueueLowDate <= SafeNextJrnlWork OrElse NextJrnlWork <= SafeNextJrnlWork))
			
			If MSPIFileSync.cSyncCommon.SyncStatus = SyncCommonLib.SyncCommon.SyncStsTypes.WaitForCompletion Then
				' This exits before the save, cleanup and progress steps below, and the Finally
				' block still pops the routine.
				If MSPIFileSync.cQueueMgr.AllRequestsComplete() AndAlso Not m_FlushingChangeJournal Then 
					SPIMsgManager.cSPI.cSPILog.InsertMsg("setting JrnlWorkQueued event", True, True)
					MSPIFileSync.cQueueMgr.JrnlWorkQueued.Set()
					Exit Sub
				Else 
					If SPIMsgManager.cSPI.cSPILog.LogIsActive Then SPIMsgManager.cSPI.cSPILog.InsertMsg("ProcessIdle entered with WaitForCompletion set. ", True, True)
				End If
			End If
			
			If MSPIFileSync.cSyncCommon.SyncStatus = SyncCommonLib.SyncCommon.SyncStsTypes.Active Then MSPIFileSync.cSyncCommon.SyncStatus = SyncCommonLib.SyncCommon.SyncStsTypes.Idle
			
			MSPIFileSync.SaveDBTables()
			SendMonitorAlert(True)
			
			'reset the error counters every two hours
			Static NextErrorReset As Date = #1/1/1900#
			If Date.UtcNow > NextErrorReset Then 
				NextErrorReset = Date.UtcNow.AddHours(2)
				MSPIFileSync.cSyncCommon.SevereErrors = 0
				MSPIFileSync.cSyncCommon.WarnErrors = 0
			End If
			
			'loading vars for cleanup and log mgmt
			Static NextCleanup As Date = #1/1/1900#
            ' This check uses local time, unlike the UTC times elsewhere in this class.
            If Now() > NextCleanup OrElse MSPIFileSync.g_ForceHistoryCleanup Then
                ' When no NextCleanup value is stored, the default is tomorrow's local midnight,
                ' so an unforced cleanup does not run on that pass.
                NextCleanup = MSPIFileSync.cAdoNet.ControlValueGet("NextCleanup", Today.AddDays(1))
                If Now > NextCleanup OrElse MSPIFileSync.g_ForceHistoryCleanup Then
                    ' The flag is cleared first, so a failure during cleanup does not repeat the
                    ' forced run on the next pass.
                    MSPIFileSync.g_ForceHistoryCleanup = False
                    MSPIFileSync.PurgeObsoleteLogs()

                    'each time we run this task, scan all the obsolete jobs and remove them
                    'use a pattern that allows the count of relations to change
                    MSPIFileSync.Progress.StartInitTask(SPIMsgManager.SPI_Msg(3527), "", 0)
                    ' The To bound is read once when the loop starts, so relations added during
                    ' cleanup are not visited. The Nothing test skips slots that return no
                    ' relation.
                    For lIdx As Integer = 1 To MSPIFileSync.RelSet.Count
                        If MSPIFileSync.RelSet.Item(lIdx, False) IsNot Nothing Then
                            Dim lRelId As Integer = MSPIFileSync.RelSet.Item(lIdx, False).Id
                            MSPIFileSync.DeleteObsoleteNodes(lRelId)
                        End If
                    Next lIdx
                End If
            End If
			
			If MSPIFileSync.SyncObjType = SyncAsyncMsgsLib.SyncAsyncMsgs.SyncObjectTypes.SyncShell Then MSPIFileSync.Progress.StartStep("", -1, False, False)
			
			If m_FlushingChangeJournal Then 
				MSPIFileSync.Progress.StartInitTask("Draining Change Journal", "", 0)
			ElseIf MSPIFileSync.cSyncCommon.SyncStatus = SyncCommonLib.SyncCommon.SyncStsTypes.WaitForCompletion Then 
				MSPIFileSync.Progress.StartInitTask("Waiting for active tasks to complete", "", 0)
			ElseIf ActiveInterval > 0 Then 
				MSPIFileSync.Progress.StartInitTask("Waiting for file changes", "", 0)
			ElseIf m_AlarmTimes(1) <> #1/1/2099# Then 
				MSPIFileSync.Progress.StartInitTask(SPIMsgManager.SPI_Msg(620), "", CInt(m_AlarmTimes(1).Subtract(Date.UtcNow).TotalSeconds))
			End If
			
			SPINodeItem.PurgeObsoleteNodes(False)
			
			MSPIFileSync.cAdoNet.CloseDB(False)
			
			'if we have completely emptied the queue, then the idle watch won't stuff a new request into the queue'
			
			If MSPIFileSync.SyncObjType <> SyncAsyncMsgsLib.SyncAsyncMsgs.SyncObjectTypes.SyncShell Then 
				'don't leave if we still have a few jobs that haven't done their last currency check
				lJournalIsValid = False
				' Volumes with StopJrnlUSN 0 are ignored. An empty m_DirRecs leaves
				' lJournalIsValid False and moves the job to WaitForCompletion.
				For lIdx As Integer = 0 To m_DirRecs.Length - 1
					If m_DirRecs(lIdx).Volume IsNot Nothing AndAlso m_DirRecs(lIdx).Volume.StopJrnlUSN <> 0 Then 
						If m_FlushingChangeJournal Then 
							If Not m_DirRecs(lIdx).Volume.JournalFlushed Then 
								lJournalIsValid = True
								Exit For
							End If
						Else 
							If Not m_DirRecs(lIdx).Volume.StopJrnlUSNReached Then 
								lJournalIsValid = True
								Exit For
							End If
						End If
					End If
					
				Next lIdx
				
				If Not lJournalIsValid Then 
					If MSPIFileSync.cSyncCommon.SyncStatus <> SyncCommonLib.SyncCommon.SyncStsTypes.WaitForCompletion Then 
						If SPIMsgManager.cSPI.cSPILog.LogIsActive Then SPIMsgManager.cSPI.cSPILog.InsertMsg("Setting WaitForCompletion in ProcessIdle", True, True)
						MSPIFileSync.cSyncCommon.SyncStatus = SyncCommonLib.SyncCommon.SyncStsTypes.WaitForCompletion
						MSPIFileSync.cQueueMgr.QueueAllDelayedRequests()
						'WaitForCompletion if like rebooting the computer.  All journal data is now stored in the RawFiles, so we don't have to worry about being `right next to the edge'
						m_TimeForNextJrnlWork = #1/1/1900#
						MSPIFileSync.cQueueMgr.JrnlWorkQueued.Set()
					End If
				End If
			
			End If
			
			
			Exit Sub
		Catch ex As Exception
			SPIMsgManager.SPI_AssertErrAttach(ex, "", "")
			' The error is rethrown after attaching, unlike ProcessQueue, which cancels the job
			' instead.
			Throw
		Finally
			SPIMsgManager.cSPI.SPI_RoutinePop(FuncIdx)
		End Try
	End Sub
	
	''' <summary>
	''' Records the USNs of a finished request, checkpoints the change journals at most every two
	''' minutes, and optionally deletes the finished queue row. It does nothing in CreateOnly mode
	''' or when any root path is invalid.
	''' </summary>
	Public Sub CheckpointRequest(ByVal ftRequest As SyncFileTaskLib.FileTaskRequest, ByVal PurgeFromQueueTable As Boolean)
		Dim RootPathIdx As Integer
		Dim FuncIdx As Integer
		
		' Kept across calls so the two-minute spacing below holds. The 1900 start makes the first
		' call checkpoint.
		Static NextCheckpointTime As Date = #1/1/1900#
		
		' This returns before the routine push, so no pop is needed.
		If MSPIFileSync.SyncRunMode = SyncCommonLib.SyncCommon.SyncRunModes.CreateOnly Then Exit Sub
		
		
		Try 
			FuncIdx = SPIMsgManager.cSPI.SPI_RoutinePush("SPISyncWatch.CheckpointRequest", -2)
			With MSPIFileSync.RelSet.Item(ftRequest.IdxRel, False)
				'look to make sure that the path isn't gone now
				For RootPathIdx = 1 To .Roots.Count
					' Pending invalidations are applied first, so the check below sees the current
					' valid count.
					If .Roots.Item(RootPathIdx).InvalidateRequested Then .InvalidatePath(RootPathIdx, True)
				Next 
				If .Roots.NumValidPaths <> .Roots.Count Then Exit Sub
			End With
			
            'save the USN related to the files in this request
            Dim ActionPath As SyncFileTaskLib.FileTaskRequest.ActionPath
            For Each ActionPath In ftRequest.ActionPaths
                With ActionPath
                    If .USN <> 0 Then MSPIFileSync.RelSet.Item(ftRequest.IdxRel, False).Roots.Item(.RootIndex).Volume.USNProcessingComplete(ftRequest.IdxRel, .USN, .USNDate)
                End With
            Next ActionPath

			'every two minutes perform a checkpoint of the change journal so that windows doesn't try to 'help us' by removing the USN records.'
			If Date.UtcNow > NextCheckpointTime Then 
				CheckpointChangeJournals(False)
				NextCheckpointTime = Date.UtcNow.AddMinutes(2)
			End If
			
			If PurgeFromQueueTable Then
				If ftRequest.InQueueTable AndAlso Not MSPIFileSync.cQueueMgr.QIDInUse(ftRequest) Then
                    'remove change journal records from the database if they are completed,
                    Dim Row As SyncDBLib.DBTables.QueueRow = MSPIFileSync.cSyncDBAccess.Tables.Queue.FindByQID(ftRequest.QID.ToString)
                    Dim PurgeBefore As Date = Date.UtcNow.AddSeconds(20)
                    If Row IsNot Nothing AndAlso Row.QRunTime < PurgeBefore Then
                        SPIMsgManager.cSPI.cSPILog.InsertMsg(String.Format("Deleting completed journal record from database, QID={0}.", Row.QID.ToString), True, True)
                        Row.Delete()
                        MSPIFileSync.cSyncDBAccess.DataAdapterUpdate(MSPIFileSync.cSyncDBAccess.Tables.Queue)
                    Else
                        If MSPIFileSync.cAdoNet.IsJet Then
                            MSPIFileSync.cAdoNet.ExecuteCmd(String.Format("Delete * from Queue Where QID='{0}' and QRunTime < {1}", ftRequest.QID.ToString, MSPIFileSync.cAdoNet.SQLDateTime(PurgeBefore, False)), CommandType.Text, 600, Nothing, Nothing, Nothing, False)
                        Else
                            MSPIFileSync.cAdoNet.ExecuteCmd(String.Format("Delete Queue Where QID='{0}' and QRunTime < {1}", ftRequest.QID.ToString, MSPIFileSync.cAdoNet.SQLDateTime(PurgeBefore, False)), CommandType.Text, 600, Nothing, Nothing, Nothing, False)
                        End If
                    End If
					
					MSPIFileSync.Progress.NeedRetryCounts = True
				End If
			End If
			
			Exit Sub
		Catch ex As Exception
			SPIMsgManager.SPI_AssertErrAttach(ex, "", "")
			' The request text is logged before rethrowing so the failing request can be
			' identified.
			SPIMsgManager.cSPI.cSPILog.InsertMsg(ftRequest.ToString, True, True)
			Throw 
		Finally
			SPIMsgManager.cSPI.SPI_RoutinePop(FuncIdx)
		End Try
	End Sub
	
End Class
End Namespace
