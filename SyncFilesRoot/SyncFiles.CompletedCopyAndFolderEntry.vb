Imports System.IO
Imports SPIFileIOShared
Imports SPIFileIOShared.ActionPath
Imports SPIFileIOShared.FileTaskRequest
Imports SPIStdBaseLib
Imports SPIStdEnumLib
Imports SyncSQLDBLib.SureSyncEntitiesExtensions
Imports SyncSQLDBLib
Imports System.Data.Entity
Imports GalbeTec
Imports WelreRix
Imports SyncSQLDBLib.SureSyncEntities
Imports System.Linq.Expressions

Namespace SyncFilesRoot
Partial Module SyncFiles

	Friend Function TotalNumberOfVolumes(ByVal RelId As Integer) As Integer
		Static PriorRelId As Integer
		Static PriorResult As Integer
		Static PriorData As Boolean

		' The cache resets only when the object type is not a job and the relation id changes. For
		' jobs, the first total computed is returned on every later call, whatever RelId is
		' passed.
		If SyncObjType <> SPIEnums.SyncObjectTypes.Job AndAlso RelId <> PriorRelId Then
			'.  reset the static variables.
			PriorRelId = RelId
			PriorData = False
		End If
		'.  Cache the supoort result for performance.
		If Not PriorData Then
			PriorData = True
			PriorResult = 0
			For Each Server As SPIServerItem In ServerSet.Servers
				If Server.Volumes IsNot Nothing Then
					' Servers with no volume set add nothing. For example, servers with 3 volumes,
					' 2 volumes and none give 5.
					PriorResult += CInt(CType(Server.Volumes, VolumeSet).Count)
				End If
			Next
		End If
		Return PriorResult
	End Function

	Friend Function HasRemovableDrive(ByVal RelId As Integer) As Boolean
		Static PriorRelId As Integer
		Static PriorResult As Boolean
		Static PriorData As Boolean

		' Same reset rule as TotalNumberOfVolumes. Each function keeps its own static cache, so
		' one can be stale while the other is fresh.
		If SyncObjType <> SPIEnums.SyncObjectTypes.Job AndAlso RelId <> PriorRelId Then
			'.  reset the static variables.
			PriorRelId = RelId
			PriorData = False
		End If
		'.  Cache the supoort result for performance.
		If Not PriorData Then
			PriorData = True
			PriorResult = False
			For Each Server As SPIServerItem In ServerSet.Servers
				If Server.Volumes IsNot Nothing Then
					' True if any server reports a removable drive. The loop does not stop at the
					' first match.
					If CType(Server.Volumes, VolumeSet).HasRemovableDrive Then
						PriorResult = True
					End If
				End If
			Next
		End If
		Return PriorResult
	End Function

	Private Sub ProcessCompletedFileCopy(ByVal ftRequest As FileTaskRequest, ByVal ActionPath As SPIFileIOShared.ActionPath)
		If cSPI.ProductCategory = SPIBase.ProductCategories.License Then
			Static Limit1StartValue As Double
			Static Limit2StartValue As Double
			Dim DoSave As Boolean
			Dim LicSumm As SPILicenseLib.SPILicense.SPI_LicenseSummary
			LicSumm = cSyncLicense.cSPILicense.LicenseSummary(cSPI.MELRADEX_ProductId)
			' Limit 3 only enables this block. No limit 3 counter is updated here.
			If LicSumm.Limit1Each > 0 OrElse LicSumm.Limit1Total > 0 _
			OrElse LicSumm.Limit2Each > 0 OrElse LicSumm.Limit2Total > 0 _
			OrElse LicSumm.Limit3Each > 0 OrElse LicSumm.Limit3Total > 0 Then
				' Start values are captured only when no update is pending, so the thresholds
				' below measure growth since the last save rather than growth within this call.
				If Not LicSumm.UpdatePending Then
					Limit1StartValue = CDbl(LicSumm.Limit1TotalCurrent)
					Limit2StartValue = CDbl(LicSumm.Limit2TotalCurrent)
				End If
				If LicSumm.Limit1Total > 0 Then
					'.  Type 1 licensing with total megabytes equivalent to be transferred.
					'.  This will by definition be a SureSync License type.
					If ActionPath.CopyStats IsNot Nothing Then
						' If CopyStats is missing, no bytes are counted, but the update is still
						' marked pending.
						LicSumm.Limit1TotalCurrent += ActionPath.CopyStats.BytesCopied
					End If
					LicSumm.UpdatePending = True
					' A save happens once more than 10,000,000 bytes have accumulated since the
					' start value. For example, start 40,000,000 and current 50,000,001 triggers a
					' save.
					If LicSumm.Limit1TotalCurrent - Limit1StartValue > 10000000 Then
						DoSave = True
					End If
				End If
				If LicSumm.Limit2Total > 0 Then
					'.  Type 2 licensing with number of events transferred.
					'.  This will by definition be a SureSync License type.
					LicSumm.Limit2TotalCurrent += 1
					LicSumm.UpdatePending = True
					' A save happens after more than 100 counted events since the start value.
					If LicSumm.Limit2TotalCurrent - Limit2StartValue > 100 Then
						DoSave = True
					End If
				End If

				If DoSave Then
					cSyncLicense.SaveLicenseChanges()
					' Rebase the start values so the next threshold is measured from this save.
					Limit1StartValue = CDbl(LicSumm.Limit1TotalCurrent)
					Limit2StartValue = CDbl(LicSumm.Limit2TotalCurrent)
				End If
			End If

			LicSumm = Nothing
		End If

	End Sub

	Private Function SplitItemStillQueued(ByVal ftRequest As FileTaskRequest) As Boolean
		Dim bFound As Boolean
		Dim SPI_Trace As Integer


		Try
			SPI_Trace = cSPI.SPIEnter("SyncFiles.SplitItemStillQueued", SPIBase.EnterExitTraceLevels.Flow)

			Dim QueuedSubfolder As String
			Dim NodeId As Long
			'.  Check for a pending file events for active priority.
			NodeId = ftRequest.NodeItemId
			' A file still in use on the queue for this node counts as queued, without checking
			' retries.
			If cQueueMgr.FileInUse(NodeId, ftRequest.PrimaryFileName) Then
				Return True
			End If
			' The retry key is a plain concatenation of subfolder and file name, with no separator
			' added.
			QueuedSubfolder = ftRequest.Subfolder & ftRequest.PrimaryFileName

			bFound = ScanManager.IsRetryPresent(JobSet(ftRequest.IdxRel, False).RelationId, QueuedSubfolder)
			Return bFound

		Catch ex As Exception
			SPI_AssertErrAttach(ex)
			Throw
		Finally
			cSPI.SPIExit(SPI_Trace)
		End Try


	End Function

	Private Sub DeleteCompletedDBHistory(ByVal ftRequest As FileTaskRequest)
		Dim SPI_Trace As Integer

		Try
			SPI_Trace = cSPI.SPIEnter("SyncFiles.DeleteCompletedDBHistory", SPIBase.EnterExitTraceLevels.Flow)

			If ftRequest.FileActionsRow Is Nothing Then Exit Sub

			Dim JI As JobItem

			JI = JobSet(ftRequest.IdxRel, False)
			' History is deleted only when every root path is valid. Otherwise a message is logged
			' and nothing is deleted.
			If JI.Roots.NumValidPaths <> JI.Roots.RootPathDictionary.Count Then
				cSPI.cSPILog.InsertMsg("Cannot delete history for file because not all root paths are active. ", True, True)
				Exit Sub
			End If

			'.  Need to flush the database prior to delete.
			'.  The history insert routine will flush the buffers when the
			'.  buffer is full.  Thus, this may no longer be needed.
			FlushHistoryRecords()
			'  This will mark the file history record as deleted.
			DeleteDBHistoryRecords(ftRequest.FileActionsRow, False, JI)


		Catch ex As Exception
			' Errors are reported and not rethrown, so a failed delete does not stop the caller.
			AssertDebugNotify(ex)
		Finally
			cSPI.SPIExit(SPI_Trace)
		End Try
	End Sub

	Private Function CompareDates(ByVal Date1 As Date, ByVal Date2 As Date) As Integer
		Dim result As Integer
		Dim SecsDiff As Double

		' Returns the CompareTo sign unless the difference falls within a tolerance, in which case
		' it returns 0.
		result = Date1.CompareTo(Date2)
		If result <> 0 Then
			'.  Before assuming the dates are no equal, 
			'.  get the number of seconds different.
			SecsDiff = System.Math.Abs((Date1 - Date2).TotalSeconds)
			' On all NTFS and ReFS volumes, the tolerance is 1 second and the one-hour window is
			' strictly between 3599 and 3601 seconds. Otherwise the tolerance is 2 seconds and the
			' window is 3598 to 3602 inclusive. For example, 3600.5 seconds apart with
			' OneHourIsEqual compares equal in both cases.
			If CurJobItem.AllNTFSandReFSVolumes= True Then
				'.  Subsecond Date and Time Resolution.
				'.  There are occassionally inexplained small differences
				'.  in the number of seconds when the item is actually the
				'.  same.  To avoid false copy operations on subsequent sync
				'.  don't detect as different if 1 second or less.
				If SecsDiff <= CDbl(1) Then
					'.  Equal.
					result = 0
				ElseIf CurJobItem.OneHourIsEqual AndAlso SecsDiff > CDbl(3599) AndAlso SecsDiff < CDbl(3601) Then
					result = 0
				End If
			Else
				'.  Second Date and Time Resolution.
				If SecsDiff <= CDbl(2) Then
					'.  Equal.
					result = 0
				ElseIf CurJobItem.OneHourIsEqual AndAlso SecsDiff >= CDbl(3598) AndAlso SecsDiff <= CDbl(3602) Then
					result = 0
				End If
			End If
		End If
		Return result
	End Function

	Private Sub ProcessFolderEntry(ByVal TriggerRequest As FileTaskRequest)
		'.  This sub is called to unnest a single or multiple level directory event
		'.  to smart file scans so that an event that could spawn many scan events
		'.  combines the scans into a single scan.


		Dim SPI_Trace As Integer
		Dim RP As RootPathItem
		Dim PathsToProcess As Integer


		Try
			SPI_Trace = cSPI.SPIEnter("SyncFiles." & System.Reflection.MethodBase.GetCurrentMethod.Name, SPIBase.EnterExitTraceLevels.Flow)

			FlushHistoryRecords()

			If cSPI.cSPILog.LogIsActive Then
				cSPI.cSPILog.InsertMsg("FileActionsFlags.Actions=" & CStr((ActnFlags And SPIFileIOShared.FileTaskRequest.FileActionsFlags.Actions) <> 0) &
				   ", FileActionsFlags.RuleParent=" & CStr((ActnFlags And SPIFileIOShared.FileTaskRequest.FileActionsFlags.RuleParent) <> 0) &
				   vbCrLf & "ActnRuleNum=" & CStr(ActnRuleNum) & ", SyncRunMode<>FromPreview=" & CStr(SyncRunMode <> SureSyncEnums.SyncRunModes.FromPreview) &
				   ", ChangeEvent=" & TriggerRequest.ChangeEvent.ToString &
				   vbCrLf & "TriggerRequest.IsFolder=" & TriggerRequest.IsFolder & ", IsFolderScan=" & TriggerRequest.IsFolderScan &
				   ", PrimaryFileName=" & TriggerRequest.PrimaryFileName & ", ActnMethod=" & ActnMethod.ToString &
				   vbCrLf & "Path=" & CurJobItem.SubDir & ActnFileName, True, True)
			End If

			If TriggerRequest.IsFolder Then
				' A generated folder rename skips un-nesting entirely.
				If m_GeneratedRename Then
					cSPI.cSPILog.InsertMsg("Skipping folder un-nest due to folder rename.", True, True)
					Exit Sub
				End If
				If TriggerRequest.ChangeEvent = SPIEnums.MonitorChangeEvents.Deleted _
				OrElse TriggerRequest.ChangeEvent = SPIEnums.MonitorChangeEvents.Renamed _
				OrElse TriggerRequest.ChangeEvent = SPIEnums.MonitorChangeEvents.Moved Then
					' A delete, rename or move under a multi-way rule bypasses the
					' single-folder-event check below.
					If ActnRuleNum > 0 AndAlso ActnRuleItem.MultiWayRule = True Then
						cSPI.cSPILog.InsertMsg("Will un-nest for single folder event of multi-way folder delete.", True, True)
						GoTo UnnestDir
					End If
				End If
				' Direct monitor events for a folder stop here when the reason has none of name
				' change, last write, added or deleted. They also stop when it has both added and
				' deleted.
				If TriggerRequest.IsFolderScan = False AndAlso TriggerRequest.FromQueuedScan = False Then
					If (TriggerRequest.MonReason And (SPIEnums.MonitorReasons.ChangedFileName Or SPIEnums.MonitorReasons.ChangedLastWrite Or SPIEnums.MonitorReasons.Added Or SPIEnums.MonitorReasons.Deleted)) = 0 _
					 OrElse (TriggerRequest.MonReason And (SPIEnums.MonitorReasons.Added Or SPIEnums.MonitorReasons.Deleted)) = (SPIEnums.MonitorReasons.Added Or SPIEnums.MonitorReasons.Deleted) Then
						'.  Not for an add, rename, move, and like events for a single folder event.
						'.  Folder metadata changes or adds do not trigger a scan of the folder
						'.  contents unless specified by the user in advanced settings.
						cSPI.cSPILog.InsertMsg("No folder un-nesting because of single folder event.", True, True)
						Exit Sub
					End If
				End If
			End If

UnnestDir:
			' With no action flag, no rule-parent flag and no rule number, nothing is queued.
			If (ActnFlags And SPIFileIOShared.FileTaskRequest.FileActionsFlags.Actions) <> 0 OrElse
			   (ActnFlags And SPIFileIOShared.FileTaskRequest.FileActionsFlags.RuleParent) <> 0 OrElse
			   ActnRuleNum > 0 Then
				'.  Processing directory event.
				'.  Scan unless set to not scan just smart scan.
				If ActnFlags And FileTaskRequest.FileActionsFlags.DontScan Then
					cSPI.cSPILog.InsertMsg("FileActionsFlags.DontScan triggering folder skip. ", True, True)
					Exit Sub
				End If
				If ActnRuleNum = 0 OrElse ActnMethod = SureSyncEnums.RuleMethods.ReplaceData Then
					If CurJobItem.HasArchiveRoots AndAlso SyncRunMode <> SureSyncEnums.SyncRunModes.Preview AndAlso SyncRunMode <> SureSyncEnums.SyncRunModes.FromMetaDataScan Then
						MarkDeletesToCleanArchive()
						' This must run before the UnNestDir check below, because
						' ForceMasterDirectory turns UnNestDir on and switches the method to
						' forced master.
						If ActnFlags And FileTaskRequest.FileActionsFlags.ForceMasterDirectory Then
							ActnFlags = ActnFlags Or FileTaskRequest.FileActionsFlags.UnNestDir
							ActnMethod = SureSyncEnums.RuleMethods.ForceSynchMst
						End If
					End If
				End If

				If (ActnFlags And FileTaskRequest.FileActionsFlags.UnNestDir) = 0 Then
					cSPI.cSPILog.InsertMsg("FileActionsFlags.UnNestDir=0 triggering folder skip. ", True, True)
					Exit Sub
				End If

				'.  Skip for rule parent entries for files already synchronized.
				If ActnMethod = SureSyncEnums.RuleMethods.ReplaceData _
				AndAlso (ActnFlags And FileTaskRequest.FileActionsFlags.RuleParent) = 0 Then
					'.  If a rules replace file (single file modes), then you do not want
					'.  to skip processing of a non-modified folder because the file you
					'.  are replacing may be in the folder.
					CurJobItem.CurrentNodeItem.SkipProcessingFolder = True
				Else
					CurJobItem.CurrentNodeItem.SkipProcessingFolder = False
				End If
				' SkipProcessingFolder is written on both branches above, so no value from an
				' earlier event on this node carries over.
				If CurJobItem.CurrentNodeItem.SkipProcessingFolder Then
					If cSPI.cSPILog.LogIsActive Then
						cSPI.cSPILog.InsertMsg("SkipProcessingFolder=" & CurJobItem.CurrentNodeItem.SkipProcessingFolder & ", Folder skipped. ", True, True)
					End If
					Exit Sub
				End If

				Dim QueueFlags As SureSyncEnums.QueuedScan_Flags
				Dim ScanReason As SureSyncEnums.ScanReasons
				Dim GenRenamedFolder As NodeItem

				'.  If the rule parent, then assume this was a rename and
				'.  that we need to scan the renamed parent to detect the
				'.  renames.
				QueueFlags = SureSyncEnums.QueuedScan_Flags.None
				ScanReason = ScanReasonFromRequestFlags(TriggerRequest.Flags)

				'.  Check to see if we have a folder delete.
				For Each Rp In CurJobItem.Roots.RootPathDictionary.Values
					' Only the first root with a deleted folder is handled. FolderDeletePending
					' stops a second recursive scan being queued for the same folder.
					If Rp.RootFileHist.DirAction = SureSyncEnums.SyncActions.Deleted Then
						GenRenamedFolder = CurJobItem.CurrentNodeItem.AddSubfolderFromName(ActnFileName, True)
						' When a delete is already pending, the flags and scan reason keep their
						' defaults.
						If GenRenamedFolder.FolderDeletePending Then
							'.  Scan already queued for deleted folder.
							Exit For
						End If

						'.  Flag the new subfolder NodeItem as having a pending
						'.  folder delete.
						GenRenamedFolder.FolderDeletePending = True
						If cSPI.cSPILog.LogIsActive Then
							cSPI.cSPILog.InsertMsg($"FolderDeletePending=True for Path={GenRenamedFolder.FullSubFolder}", True, True)
						End If


						'.   Queue the rescan because when the evaluated destination folder
						'.   event is processed we will not be able to match the renamed
						'.   item unless we actually perform a delta scan.
						ScanManager.QueueScanRequest(CurJobItem.RelationId, GenRenamedFolder.FullSubFolder.TrimEnd("\"c),
													GenRenamedFolder.FolderId, SPIBase.DBDateSafeMax, SureSyncEnums.ScanReasons.DeltaScanRecursive_FolderRename, Guid.Empty, QueueFlags)
						' The recursive rename scan above was queued with no flags. Only the later
						' parent scan carries FromGenRenamedFolder and the descendant reason.
						QueueFlags = QueueFlags Or SureSyncEnums.QueuedScan_Flags.FromGenRenamedFolder
						ScanReason = SureSyncEnums.ScanReasons.DeltaScanFolder_DescendantScan
						Exit For
					End If
				Next Rp

				' Names ending in a wildcard and rename or delete events skip this block and go
				' straight to the root checks.
				If Not TriggerRequest.PrimaryFileName.EndsWith("*") _
				AndAlso TriggerRequest.ChangeEvent <> SPIEnums.MonitorChangeEvents.Renamed _
				AndAlso TriggerRequest.ChangeEvent <> SPIEnums.MonitorChangeEvents.Deleted Then
					'.  Will queue subfolder scan for delete action.
					For Each Rp In CurJobItem.Roots.RootPathDictionary.Values
						If Rp.RootFileHist.DirAction = SureSyncEnums.SyncActions.Deleted Then
							cSPI.cSPILog.InsertMsg("Folder delete triggering subfolder scan. ", True, True)
							GoTo NeedsScan
						End If
						If Rp.RootFileHist.DirAction = SureSyncEnums.SyncActions.Renamed Then
							cSPI.cSPILog.InsertMsg("Folder delete triggering subfolder scan. ", True, True)
							GoTo NeedsScan
						End If
					Next Rp

					If TriggerRequest.ChangeEvent <> SPIEnums.MonitorChangeEvents.Deleted Then
						' Otherwise a folder event, or ".", with no deleted or renamed root needs
						' no scan.
						If TriggerRequest.IsFolder OrElse TriggerRequest.PrimaryFileName = "." Then
							cSPI.cSPILog.InsertMsg("Folder event does not require unnesting. ", True, True)
							Exit Sub
						End If
					End If
				End If


				Dim MissingFolder As Boolean
				PathsToProcess = 0
				MissingFolder = False
				For Each RP In CurJobItem.Roots.RootPathDictionary.Values
					' Roots flagged MissingFolder are not counted. They only set MissingFolder.
					If (RP.RootFileHist.Flags And SPIFileIOShared.ActionPath.PathFlags.MissingFolder) = 0 Then
						' For rule parents, any rule using this root as a destination with Delete,
						' ForceSynchMst or Compare forces a scan, regardless of the counts below.
						If (ActnFlags And FileTaskRequest.FileActionsFlags.RuleParent) <> 0 Then
							'.  Rule parents will always be processed.
							'.  This avoids problems with Compare operations where the
							'.  the file path is registered as existing in another folder
							'.  other than its default storage location
							'.  (Compared to location to untie the file).
							'.  Or typically for path changes.
							For Each RuleItem As RuleItem In CurJobItem.Rules.RulesList
								For Each DestRP As RootPathItem In RuleItem.DestRootsForRule
									If RP Is DestRP Then
										Select Case RuleItem.Method
											Case SureSyncEnums.RuleMethods.Delete, SureSyncEnums.RuleMethods.ForceSynchMst, SureSyncEnums.RuleMethods.Compare
												cSPI.cSPILog.InsertMsg("Delete, Forced Master, or Compare triggered folder scan. ", True, True)
												GoTo NeedsScan
										End Select
									End If
								Next DestRP
							Next RuleItem
						End If
						' Without an active rule, roots add nothing to PathsToProcess.
						If ActnRuleNum = 0 Then
							'.  Rule parents don't queue a scan for the subfolder.
							Continue For
						End If
						For Each DestRP As RootPathItem In ActnRuleItem.DestRootsForRule
							If RP Is DestRP Then
								PathsToProcess += 1
								Exit For
							End If
						Next
					Else
						MissingFolder = True
					End If
				Next

				If MissingFolder AndAlso PathsToProcess = 0 Then
					cSPI.cSPILog.InsertMsg("MissingFolder And PathsToProcess = 0 triggered folder skip. ", True, True)
					Exit Sub
				End If

				' A rule parent therefore reaches the scan even with no paths to process, unless
				' some root folder is missing.
				If PathsToProcess = 0 AndAlso (ActnFlags And SPIFileIOShared.FileTaskRequest.FileActionsFlags.RuleParent) = 0 Then
					cSPI.cSPILog.InsertMsg("PathsToProcess = 0 And FileActionsFlags.RuleParent = 0 triggered folder skip. ", True, True)
					Exit Sub
				End If

				'.  Shouldn't need to check __FileActionsFlags.RuleParent because if the
				'.  rule has been disabled then should still detect if a prior file no
				'.  longer present. (Not sure what I meant by this, but returning to this code
				'.  causing the same problem but will relook at this later.  Important to
				'.  respond to rule parent events.
				'.  If it does pose a problem then I'll figure it out.
				'.  This change previously stopped single folder delete from working.
NeedsScan:
				Dim ParentFolder As NodeItem = Nothing

				' ParentFolder is filled by reference here and is the folder the scan is queued
				' for.
				CurJobItem.GetFileActionFromPath(CurJobItem.SubDir & ActnFileName, True, ParentFolder)
				' Wildcard folder scans are flagged FromGenRenamedFolder unless the reason is
				' already search-pattern recursive or manual filtering.
				If TriggerRequest.IsFolderScan _
				AndAlso TriggerRequest.PrimaryFileName.StartsWith("*") _
				AndAlso ScanReason <> SureSyncEnums.ScanReasons.DeltaScan_SearchPatternRecursive _
				AndAlso ScanReason <> SureSyncEnums.ScanReasons.ManualFolderFiltering Then
					QueueFlags = QueueFlags Or SureSyncEnums.QueuedScan_Flags.FromGenRenamedFolder
					'.  Set it to search pattern so that the scan can be separated on the delta scan queue
					'.  of SureSync.
				End If
				ScanManager.QueueScanRequest(CurJobItem.RelationId, ParentFolder.FullSubFolder, ParentFolder.FolderId,
											 Date.UtcNow, ScanReason, Guid.Empty, QueueFlags)

			End If
			Exit Sub

		Catch ex As Exception
			SPI_AssertErrAttach(ex)
			Throw
		Finally
			cSPI.SPIExit(SPI_Trace)
		End Try

	End Sub


End Module
End Namespace
