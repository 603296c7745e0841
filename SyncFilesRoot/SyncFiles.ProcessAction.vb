' ProcessAction takes one FileTaskRequest for the file or folder already loaded into Globals
' (ActnFileName, ActnRuleNum, ActnFileActionsRow, CurJobItem) and decides whether to queue its
' action now, re-queue it for later, or only log it in trial mode. It first checks for a cancel,
' purges self-generated filters, fills in missing history rows and captures any rename carried by
' the trigger. For rule-bearing items it then runs ScanFileChanges and ProcessRule, syncs renamed
' FileActions rows to the database, and re-queues items that are in use, date-filtered into the
' future or edit-locked. Otherwise it hands off to QueueActions. Errors mark every non-source root
' as a Conflict with FileIOError. The Finally block always sets the parent action and generates a
' rename journal entry when one is needed.
Imports SPIStdBaseLib.SPIBase
Imports SPIStdEnumLib
Imports SPIFileIOShared
Imports SyncQMgrLib
Imports QuaroTo.SPIServerSet
Imports SyncSQLDBLib
Imports System.Data.Entity

Namespace SyncFilesRoot
Partial Module SyncFiles
#Region "Fields"

#End Region

#Region "Purpose - Process File Relationship Action,excluding file task queuing (spinning off the work)"
    ''' <summary>
    ''' Returns DBDateZero on every early exit, on every caught error and in trial runs; only the
    ''' QueueActions call assigns another value. The Globals fields it reads are used without being
    ''' set here, so the caller must prepare them first.
    ''' </summary>
    Private Function ProcessAction(ByVal TriggerRequest As FileTaskRequest) As DateTime
        Dim cEntry As Integer
        Const sFN As String = "SyncFiles.ProcessAction"

        ' Captures the trigger's new name before it can be cleared below. It is kept even when the
        ' action file is not the trigger file, and Finally uses it to generate the rename journal
        ' entry.
        Dim sNewTriggerFileName As String = ""
        ProcessAction = DBDateZero
        ' Stays False unless QueueActions changes it through its argument. Finally reads it to
        ' skip generating a second rename journal entry.
        Dim bRenameInProgress As Boolean
        ' Static, so it keeps its value across all calls for the life of the module. It holds the
        ' JournalItemsProcessed count at the last purge.
        Static s_lSelfGenPurge As Long

        Try
            ' Finally passes cEntry to SPIExit, so every Exit Function inside the Try still
            ' balances this enter.
            cEntry = cSPI.SPIEnter(sFN)
            'if a cancel comes in the middle of processing an action make sure we don't start a new action
            If Globals.SyncRunMode <> SureSyncEnums.SyncRunModes.Scheduled AndAlso
                    Globals.SyncRunMode <> SureSyncEnums.SyncRunModes.TrialRun AndAlso
                    Globals.IsJobCanceling(SureSyncEnums.SyncStsTypes.JobCanceled) Then
                ' At this point sNewTriggerFileName is still empty, so Finally cannot generate a
                ' rename entry for a cancelled item. SetParentAction may still run if ActnRuleNum
                ' is nonzero.
                Exit Function
            End If
            ' Reset for each item so a security error from a previous file does not carry over.
            m_SourceSecurityError = False
            ' A real folder scan keeps its own IsFolder value. Any other request is marked as a
            ' folder when the item was found to be a directory.
            If Not TriggerRequest.IsFolderScan AndAlso Globals.DirFound Then
                TriggerRequest.IsFolder = True
            End If

            ' Applies only to name-change events with a valid trigger path index. A negative index
            ' means there is no trigger path to read.
            If TriggerRequest.ChangeEvent = SPIEnums.MonitorChangeEvents.FileNameMod AndAlso
                    TriggerRequest.TriggerPathIdx >= 0 Then
                sNewTriggerFileName = TriggerRequest.ActionPaths(TriggerRequest.TriggerPathIdx).NewFileName
            End If
            'purge selfgen filters if there are more than 1000 selfgen items in queue and at least 100 events have been processed since the last purge
            Dim iSelfGenEventsAdded As Integer = Globals.cQueueMgr.SelfGenChangeEventsCount
            ' Example: if the last purge happened at 500 journal items and 650 are now processed,
            ' lDelta is 150.
            Dim lDelta As Long = Globals.cProgress.CurrentJobStatistics.JournalItemsProcessed - s_lSelfGenPurge

            ' With 1200 self-generated events and lDelta 150, both limits pass, so the purge runs
            ' and the baseline moves to the current count. With lDelta 80, no purge runs even if
            ' the event count is high.
            If iSelfGenEventsAdded > 1000 AndAlso lDelta > 100 Then
                s_lSelfGenPurge = Globals.cProgress.CurrentJobStatistics.JournalItemsProcessed
                Globals.PurgeSelfGenFilters(False)

            End If
            ' Any root missing its FileHistoryRow is loaded by RelationId, FileId and RootPathId,
            ' so the rule steps below see stored history for every root.
            If Globals.ActnFileActionsRow IsNot Nothing Then
                For Each rootPath In Globals.CurJobItem.Roots.RootPathDictionary.Values
                    If rootPath.RootFileHist.FileHistoryRow Is Nothing Then
                        rootPath.RootFileHist.FileHistoryRow = NodeItem.GetHistoryRow(Globals.CurJobItem.RelationId, Globals.ActnFileActionsRow.FileId, rootPath.RootPathId)
                    End If
                Next
            End If
            ' Filled only when the action file is the trigger's primary file, matched
            ' case-insensitively.
            Dim sTriggerNewFileName As String = "" 'see if the trigger file name has been renamed
            If TriggerRequest.ChangeEvent = SPIEnums.MonitorChangeEvents.FileNameMod AndAlso
                    TriggerRequest.TriggerPathIdx >= 0 AndAlso Globals.ActnFileName.Equals(TriggerRequest.PrimaryFileName, StringComparison.InvariantCultureIgnoreCase) Then
                sTriggerNewFileName = TriggerRequest.ActionPaths(TriggerRequest.TriggerPathIdx).NewFileName
                ' Clearing NewFileName on the trigger path means the rename now travels only in
                ' sTriggerNewFileName, which is passed to ScanFileChanges, ProcessRule and
                ' QueueActions.
                TriggerRequest.ActionPaths(TriggerRequest.TriggerPathIdx).NewFileName = ""
            End If

            If cSPI.cSPILog.LogIsActive Then
                Dim sMsg As String
                sMsg = "Processing " & Globals.CurJobItem.SubDir & Globals.ActnFileName & ", ActnRuleNum=" & Globals.ActnRuleNum
                If Len(sTriggerNewFileName) > 0 Then sMsg &= vbCrLf & "NewFileName=" & sTriggerNewFileName
                cSPI.cSPILog.InsertMsg(sMsg)
            End If

            ' No rule applies. This branch only keeps folder rows and names consistent; the action
            ' itself is still passed to QueueActions or trial-run logging at the end.
            If Globals.ActnRuleNum = 0 Then 'action => no rules apply  
                If Globals.ActnFileActionsRow Is Nothing Then ' see if this is a folder being shared through root path but not at higher level
                    'make sure it exists
                    Globals.DirFound = Globals.CurJobItem.Roots.RootPathDictionary.Values.
                                Where(Function(r) ((r.RootFileHist.Attr And WinAPIs.FileAttributes.Directory) <> 0)).
                                Select(Function(r) True).FirstOrDefault
                    ' The query above returns True when any root's history has the Directory
                    ' attribute, and otherwise False, the FirstOrDefault default. Only then is a
                    ' subfolder node created and its FileActions row adopted.
                    If Globals.DirFound Then
                        Globals.ActnFileActionsRow = Globals.CurJobItem.CurrentNodeItem.AddSubfolderFromName(Globals.ActnFileName, True).NodeFileActionsRow
                    End If
                End If
                ' A folder row whose stored name differs from ActnFileName, for example after a
                ' case-only rename, is updated in memory and in the database inside a
                ' ReadCommitted context.
                If Globals.ActnFileActionsRow IsNot Nothing AndAlso Globals.ActnFileActionsRow.IsFolder AndAlso Not Globals.ActnFileName = Globals.ActnFileActionsRow.FileName Then
                    Using ctx = Globals.cSyncDBAccess.CreateDBContext(IsolationLevel.ReadCommitted, 0, False)
                        Globals.ActnFileActionsRow.FileName = Globals.ActnFileName
                        Globals.cSyncDBAccess.ExecuteSqlCommand(ctx, "Update FileActions Set FileName=@P0 Where RelationId=@P1 and FileId=@P2 ", Globals.ActnFileActionsRow.FileName, Globals.ActnFileActionsRow.RelationId, Globals.ActnFileActionsRow.FileId)
                    End Using
                    ' Destination roots whose history has ModificationDate DBDateZero take the new
                    ' name. Roots that carry a stored date keep theirs.
                    For Each destRoot In Globals.DestinationRootsForFile
                        If destRoot.RootFileHist.ModificationDate = DBDateZero Then
                            destRoot.RootFileHist.FileName = Globals.ActnFileName
                        End If
                    Next
                    ' Adds the subfolder again under the corrected name so the current node
                    ' matches the renamed row.
                    Globals.CurJobItem.CurrentNodeItem.AddSubfolderFromName(Globals.ActnFileActionsRow.FileName, True)
                End If
            End If
            If Globals.ActnRuleNum <> 0 Then 'action is file
                ' The queue key is "IdxRel|SUBDIR" with the subfolder in invariant upper case; for
                ' example, IdxRel 3 and subfolder "Docs\" give "3|DOCS\". A file in use is
                ' re-queued as a scan in 5 seconds. ActnRuleNum is reset so Finally skips
                ' SetParentAction.
                If Globals.cQueueMgr.FileInUse(TriggerRequest.IdxRel.ToString & "|" & Globals.CurJobItem.SubDir.ToUpperInvariant, Globals.ActnFileName) Then
                    If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg("File is in use and must be re-queued to retry the rule. ")
                    Dim taskReq As FileTaskRequest = TriggerRequest.Clone(False, False, False)
                    With taskReq
                        .WhenToProcess = Date.UtcNow.AddSeconds(5)
                        .FileAction = FileTaskRequest.ActionRequests.ScanRel
                        .ChangeEvent = SPIEnums.MonitorChangeEvents.TimeDelayedScanRelationship
                        .Subfolder = Globals.CurJobItem.SubDir
                        .PrimaryFileName = Globals.ActnFileName
                        .NodeItemId = .IdxRel.ToString & "|" & .Subfolder.ToUpperInvariant
                        ' Only this in-use retry sets FromQueuedScan. The date-filter and lock
                        ' retries below leave it as cloned.
                        .FromQueuedScan = True
                        .ParentRequestId = Guid.Empty
                    End With
                    ScanManager.CreateScanFromFileTaskRequest(taskReq, SureSyncEnums.ScanReasons.DateFilterRetry, Nothing)
                    Globals.ActnRuleNum = 0
                    Exit Function
                End If
                'make sure we run through rules logic before returning for folder scan
                Globals.SourceRootPathForFile = Nothing
                ' In FinalScan mode rule evaluation is skipped, and the retry and lock checks
                ' below run on whatever state is already present.
                If Globals.SyncRunMode <> SureSyncEnums.SyncRunModes.FinalScan Then
                    ' SourceRootPathForFile was cleared just above, so any value checked after
                    ' these two calls comes from them. ScanFileChanges runs before ProcessRule.
                    ScanFileChanges(TriggerRequest, sTriggerNewFileName)
                    ProcessRule(sTriggerNewFileName, TriggerRequest)
                    ' A directory with a source root but no FileActions row gets a subfolder node,
                    ' and that node's row becomes the action row.
                    If Globals.ActnFileActionsRow Is Nothing AndAlso Globals.DirFound AndAlso Globals.SourceRootPathForFile IsNot Nothing Then 'there is no file actions row but this is a supporting folder => add pseudo folder
                        Globals.ActnFileActionsRow = Globals.CurJobItem.CurrentNodeItem.AddSubfolderFromName(Globals.ActnFileName, True).NodeFileActionsRow
                    End If
                    'reset file action name to new name if roots were renamed in this side
                    If Globals.SourceRootPathForFile IsNot Nothing AndAlso Globals.ActnFileActionsRow IsNot Nothing AndAlso Not Globals.SourceRootPathForFile.RootFileHist.FileName = Globals.ActnFileActionsRow.FileName Then
                        Using ctx = Globals.cSyncDBAccess.CreateDBContext(IsolationLevel.ReadCommitted, 0, False)
                            Globals.ActnFileActionsRow.FileName = Globals.SourceRootPathForFile.RootFileHist.FileName
                            Globals.ActnFileName = Globals.ActnFileActionsRow.FileName
                            Globals.cSyncDBAccess.ExecuteSqlCommand(ctx, "Update FileActions Set FileName=@P0 Where RelationId=@P1 and FileId=@P2 ", Globals.ActnFileActionsRow.FileName, Globals.ActnFileActionsRow.RelationId, Globals.ActnFileActionsRow.FileId)
                        End Using
                        For Each destRoot In Globals.DestinationRootsForFile
                            If destRoot.RootFileHist.ModificationDate = DBDateZero Then
                                destRoot.RootFileHist.FileName = Globals.ActnFileName
                            End If
                        Next
                        If Globals.ActnFileActionsRow.IsFolder Then
                            Globals.CurJobItem.CurrentNodeItem.AddSubfolderFromName(Globals.ActnFileActionsRow.FileName, True)
                        End If
                    End If
                    ' For directories, the trigger path's updated file info is saved. This needs a
                    ' valid trigger index.
                    If Globals.DirFound Then
                        If Not TriggerRequest.IsFolderScan Then
                            TriggerRequest.IsFolder = True
                        End If
                        If TriggerRequest.TriggerPathIdx >= 0 Then Globals.CurJobItem.CurrentNodeItem.SaveUpdatedFileInfo(TriggerRequest.TriggerPathIdx)
                    End If
                End If
                'Schedule this file for retry if any roots have a relative date in the future
                Dim LastWriteDtFuture As Date = DBDateSafeMax
                ' Finds the earliest positive NextRelDate, limited to the source root once one is
                ' known. Example: with no source root and root dates of 10:00 and 08:00, the
                ' result is 08:00. With a known source root, another root's date is ignored.
                For Each rtPath In Globals.CurJobItem.Roots.RootPathDictionary.Values
                    If rtPath.RootFileHist.NextRelDate > DBDateZero AndAlso (Globals.SourceRootPathForFile Is Nothing OrElse Globals.SourceRootPathForFile Is rtPath) AndAlso rtPath.RootFileHist.NextRelDate < LastWriteDtFuture Then
                        LastWriteDtFuture = rtPath.RootFileHist.NextRelDate
                    End If
                Next
                ' A value below DBDateSafeMax means some root is excluded by a relative date until
                ' that time.
                If LastWriteDtFuture < DBDateSafeMax Then 'schedule for retry
                    ' Without the change journal, no retry request is created, but the item is
                    ' still counted as scanned and the function exits.
                    If Globals.CurJobItem.UseChangeJournal Then
                        If cSPI.cSPILog.LogIsActive Then
                            cSPI.cSPILog.InsertMsg(String.Format("Scheduling retry of file because it was excluded based on a relative date range. " &
                                                                        "Retry date.ToLocalTime={0:yyyy-MM-dd HH:mm:ss}", LastWriteDtFuture.ToLocalTime))
                        End If
                        Dim FileRequest As FileTaskRequest = TriggerRequest.Clone(False, False, False)
                        With FileRequest
                            .WhenToProcess = LastWriteDtFuture
                            .FileAction = FileTaskRequest.ActionRequests.ScanRel
                            .ChangeEvent = SPIEnums.MonitorChangeEvents.TimeDelayedScanRelationship
                            .Subfolder = Globals.CurJobItem.SubDir
                            .PrimaryFileName = Globals.ActnFileName
                            .NodeItemId = .IdxRel.ToString & "|" & .Subfolder.ToUpperInvariant
                            .ParentRequestId = Guid.Empty
                        End With
                        ScanManager.CreateScanFromFileTaskRequest(FileRequest, SureSyncEnums.ScanReasons.DateFilterRetry, Nothing)
                        'for full scans make sure that this file is counted as scanned and note that another scan is queued for this item
                        If Globals.CurJobItem.NumDateFilterRetries = 0 Then 'the initial retry should wait until we have finished the full scan process
                            Globals.CurJobItem.NumDateFilterRetries = Globals.CurJobItem.NumQueuedForRetry
                        End If
                        Globals.CurJobItem.NumDateFilterRetries += 1
                        ' Warns once per job item. Example: 1200 retries over 10000 files scanned
                        ' gives 0.12, which is above 0.1, so the warning is logged and
                        ' DateFilterWarningIssued blocks any repeat.
                        If Globals.CurJobItem.NumDateFilterRetries > 1000 AndAlso Not Globals.CurJobItem.DateFilterWarningIssued AndAlso
                                            Globals.CurJobItem.NumDateFilterRetries / Globals.cProgress.CurrentRelationStatistics.FilesScanned > 0.1 Then
                            Globals.CurJobItem.DateFilterWarningIssued = True
                            cSPI.SPI_ErrClear()
                            Globals.cSyncCommon.LogEvent(EventSeverity.Warning, EventCategory.Some_Files_Skipped,
                                                            String.Format(SPI_Msg(4794), Globals.CurJobItem.Name) & SPI_Msg(4795),
                                                            Nothing, "", False, "", False, 0, 0, Globals.CurJobItem.RelationId, False, True,
                                                            Nothing, Nothing, 0, "", MFTEnums.AlertFilter_FilterTypes.Warning)
                        End If
                    End If
                    ' Clearing ActnRuleNum makes Finally skip SetParentAction for a postponed
                    ' item. A pending rename entry is still generated.
                    Globals.ActnRuleNum = 0
                    Globals.cProgress.IncrementScanned(Globals.DirFound)
                    Exit Function 'don't queue any action quite yet because we might just need to schedule a retry
                End If
                ' When logging is active, records the chosen rule and each root's file action,
                ' directory action and flags.
                If cSPI.cSPILog.LogIsActive Then
                    If Globals.ActnRuleNum = 0 Then
                        cSPI.cSPILog.InsertMsg("No Rule applies to file. ")
                    Else
                        With Globals.ActnRuleItem
                            cSPI.cSPILog.InsertMsg(String.Format("Rule={0}, DifferMask={1}, SourceRootPathId={2}" & vbCrLf & "    FileMasks={3}, Subfolders={4}",
                               .Method.ToString, Globals.DifferMask.ToString, If(Globals.SourceRootPathForFile Is Nothing, Guid.Empty, Globals.SourceRootPathForFile.RootPathId),
                               .FileMasks.AllFileMasks, .FileMasks.AllDirMasks))
                        End With
                        For Each root In Globals.CurJobItem.Roots.RootPathDictionary.Values
                            cSPI.cSPILog.InsertMsg(String.Format("Root={0}, FileAction={1}, DirAction={2}, Flags={3}",
                              root.DisplayName, root.RootFileHist.FileAction.ToString, root.RootFileHist.DirAction.ToString, root.RootFileHist.Flags.ToString))
                        Next
                    End If
                End If
                ' A renamed file in Event mode with a lock controller. If every root's FileAction
                ' is NoAction, Protect or Prop, no content change follows, so the lock on the old
                ' name is released. Any other action keeps it.
                If Len(sTriggerNewFileName) > 0 AndAlso Globals.g_LockingController IsNot Nothing AndAlso Globals.ActnRuleNum <> 0 AndAlso Globals.SyncRunMode = SureSyncEnums.SyncRunModes.Event Then
                    Dim bKeepLock As Boolean
                    'instead of releasing the old filename lock, update it to the new filename (assuming the file still exists)
                    For Each rootPathItem In Globals.CurJobItem.Roots.RootPathDictionary.Values
                        If rootPathItem.RootFileHist.FileAction <> SureSyncEnums.SyncActions.NoAction AndAlso
                            rootPathItem.RootFileHist.FileAction <> SureSyncEnums.SyncActions.Protect AndAlso
                            rootPathItem.RootFileHist.FileAction <> SureSyncEnums.SyncActions.Prop Then
                            bKeepLock = True
                            Exit For 'a change to the file would be triggered if it's still there and we need to maintain the lock
                        End If
                    Next
                    ' The lock is checked under SubDir plus ActnFileName but released under SubDir
                    ' plus the trigger's PrimaryFileName, using the RelationId found through
                    ' TriggerRequest.IdxRel.
                    If Not bKeepLock AndAlso Globals.g_LockingController.IsFileLocked(Globals.CurJobItem.RelationId,
                                            Globals.CurJobItem.SubDir & Globals.ActnFileName) Then
                        'rename, not a prop difference, so the old lock is stale. Just release it.
                        cSPI.cSPILog.InsertMsg("Releasing lock on the old file name so rename can proceed. ")
                        Globals.g_LockingController.LockRelease(Globals.JobSet(TriggerRequest.IdxRel, False).RelationId,
                                                     Globals.CurJobItem.SubDir & TriggerRequest.PrimaryFileName,
                                                     True)
                    End If
                End If
                ' A locked file under a rule without the NoEditLock flag is held back from
                ' queuing. This happens only in Event mode with a lock controller.
                If Globals.g_LockingController IsNot Nothing AndAlso Globals.ActnRuleNum <> 0 AndAlso Globals.SyncRunMode = SureSyncEnums.SyncRunModes.Event AndAlso
                           ((Globals.ActnRuleItem.Flags And SureSyncEnums.RuleFlags.NoEditLock) = 0) AndAlso
                           Globals.g_LockingController.IsFileLocked(Globals.CurJobItem.RelationId, Globals.CurJobItem.SubDir & Globals.ActnFileName) Then
                    'file is locked, queue it up for a scan after a wait interval
                    'check to see that there is at least one root with a pending action
                    Dim AtLeastOnePending As Boolean
                    ' Re-queues only if some root has a pending file or directory action.
                    ' Otherwise execution falls through to normal queuing.
                    For Each rootPathItem In Globals.CurJobItem.Roots.RootPathDictionary.Values
                        If rootPathItem.RootFileHist.FileAction <> SureSyncEnums.SyncActions.NoAction OrElse
                            rootPathItem.RootFileHist.DirAction <> SureSyncEnums.SyncActions.NoAction Then
                            AtLeastOnePending = True
                            Exit For
                        End If
                    Next
                    If AtLeastOnePending Then
                        If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg("Queuing retry to database because file is locked.")
                        Dim FileRequest As FileTaskRequest = TriggerRequest.Clone(False, False, False)
                        With FileRequest
                            ' No concrete retry time is set. DBDateSafeMax is the same value used
                            ' above to mean no date-filter retry.
                            .WhenToProcess = DBDateSafeMax
                            .FileAction = FileTaskRequest.ActionRequests.ScanRel
                            .ChangeEvent = SPIEnums.MonitorChangeEvents.TimeDelayedScanRelationship
                            .Subfolder = Globals.CurJobItem.SubDir
                            .PrimaryFileName = Globals.ActnFileName
                            .NodeItemId = .IdxRel.ToString & "|" & .Subfolder.ToUpperInvariant
                            .ParentRequestId = Guid.Empty
                        End With
                        'queue it up for retry when the lock period is over
                        ScanManager.CreateScanFromFileTaskRequest(FileRequest, SureSyncEnums.ScanReasons.FileLocked, Nothing)
                        ' Reset with the scanned count for the same reason as the date-filter
                        ' path: Finally skips SetParentAction.
                        Globals.ActnRuleNum = 0
                        Globals.cProgress.IncrementScanned(Globals.DirFound)
                        Exit Function 'important to exit without queuing the action so that this file will not be queued up directly before the edit
                    End If
                End If
            End If
            ' Trial runs only log the planned action, so ProcessAction stays DBDateZero. Items
            ' with no rule also reach this point.
            If Globals.SyncRunMode = SureSyncEnums.SyncRunModes.TrialRun Then
                'this is trial run
                cTrialRun.LogTrialRunAction(TriggerRequest)
            Else
                ' QueueActions receives the rename name captured above and may set
                ' bRenameInProgress, which Finally checks.
                ProcessAction = QueueActions(TriggerRequest, sTriggerNewFileName, bRenameInProgress)
            End If
        Catch exspi As SPIException
            ' Every root other than the source is marked as a Conflict with FileIOError. DestError
            ' ends as the last such root in dictionary order.
            SPI_AssertErrAttach(exspi)
            Dim DestError As RootPathItem = Nothing
            For Each DestPath In Globals.CurJobItem.Roots.RootPathDictionary.Values
                If DestPath IsNot Globals.SourceRootPathForFile Then
                    DestError = DestPath
                    With DestPath.RootFileHist
                        .FileAction = SureSyncEnums.SyncActions.Conflict
                        .Flags = (.Flags Or ActionPath.FileHistoryFlags.FileIOError)
                    End With
                End If
            Next
            ' The event is logged against the source root when one exists, otherwise against the
            ' last marked destination, and otherwise with no location.
            If Globals.SourceRootPathForFile IsNot Nothing Then
                Globals.cSyncCommon.LogEvent(exspi, Globals.SourceRootPathForFile.ComServiceName, Globals.SourceRootPathForFile.PathFromRoot(True, True, False),
                False, 0, 0,
               Globals.CurJobItem.RelationId, Nothing, Globals.SourceRootPathForFile.RootPathId, Globals.CurJobItem.CurrentNodeItem.FolderId, "[" & Globals.SourceRootPathForFile.ComService.DisplayName(False) & "]" &
               Globals.SourceRootPathForFile.PathFromRoot(True, True, False))
            Else
                If DestError IsNot Nothing Then
                    Globals.cSyncCommon.LogEvent(exspi, DestError.ComServiceName, DestError.PathFromRoot(True, True, False), False, 0, 0,
                Globals.CurJobItem.RelationId, Nothing, DestError.RootPathId, Globals.CurJobItem.CurrentNodeItem.FolderId, "[" & DestError.ComService.DisplayName(False) & "]" &
                DestError.PathFromRoot(True, True, False))
                Else
                    Globals.cSyncCommon.LogEvent(exspi, "", "", False, 0, 0,
               Globals.CurJobItem.RelationId, Nothing, Nothing, Globals.CurJobItem.CurrentNodeItem.FolderId, "")

                End If
            End If
        Catch ex As Exception
            ' Unlike the SPIException handler, this one logs first with a fixed severe message and
            ' then marks the non-source roots.
            SPI_AssertErrAttach(ex)
            If Globals.SourceRootPathForFile IsNot Nothing Then
                Globals.cSyncCommon.LogEvent(EventSeverity.Severe, EventCategory.File_Archive_Comm_Error, SPI_Msg(431),
                                Location:=Globals.SourceRootPathForFile.PathFromRoot(True, True, False),
                                ComServiceName:=Globals.SourceRootPathForFile.ComServiceName,
                                JobScheduleID:=Globals.CurJobItem.RelationId, RootPathID:=Globals.SourceRootPathForFile.RootPathId, NodeId:=Globals.CurJobItem.CurrentNodeItem.FolderId,
                                DisplayPath:="[" & Globals.SourceRootPathForFile.ComService.DisplayName(False) & "]" &
                                    Globals.SourceRootPathForFile.PathFromRoot(True, True, False))
            Else
                Globals.cSyncCommon.LogEvent(EventSeverity.Severe, EventCategory.File_Archive_Comm_Error, SPI_Msg(431),
                                JobScheduleID:=Globals.CurJobItem.RelationId)

            End If
            For Each rootPath In Globals.CurJobItem.Roots.RootPathDictionary.Values
                If rootPath IsNot Globals.SourceRootPathForFile Then
                    With rootPath.RootFileHist
                        .FileAction = SureSyncEnums.SyncActions.Conflict
                        .Flags = .Flags Or ActionPath.FileHistoryFlags.FileIOError
                    End With
                End If
            Next
            ' Finally still runs after this exit.
            Exit Function
        Finally
            ' Runs after every path, including cancel and errors. SetParentAction is skipped in
            ' FinalScan mode, when ActnRuleNum was reset by a retry or there was no rule, and for
            ' directory requests whose PrimaryFileName is "*".
            If Globals.SyncRunMode <> SureSyncEnums.SyncRunModes.FinalScan AndAlso Globals.ActnRuleNum <> 0 Then
                If Not Globals.DirFound OrElse TriggerRequest.PrimaryFileName <> "*" Then
                    SetParentAction()
                End If
            End If
            ' A name-change trigger produces a rename journal entry unless QueueActions reported a
            ' rename in progress. The third argument is True only for a folder with no rule.
            If Len(sNewTriggerFileName) > 0 AndAlso Not bRenameInProgress Then 'queue an event to process a name change
                GenerateRenameNewJrnl(sNewTriggerFileName, TriggerRequest, (TriggerRequest.IsFolder AndAlso Globals.ActnRuleNum = 0))
            End If
            ' Balances SPIEnter on every exit from the Try.
            cSPI.SPIExit(cEntry)
        End Try
    End Function

#End Region

End Module
End Namespace
