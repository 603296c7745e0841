' Processes one queued journal or scan request for a sync job. ProcessJournalWorkItem publishes
' the request in shared globals under g_LockCommandQueue, selects the job and its node, and drops
' events that an earlier folder scan already covered. It sends SQL requests to ProcessSQLJob and
' otherwise walks the node's files through ProcessAction and ProcessFolderEntry, handling archive
' thinning and cleanup after each file. Setting ReturnToQueue and its reason fields asks for the
' request to be re-queued. A cleanup phase flushes history, may queue a rename or an in-use retry,
' and clears the shared globals; ProcessRuleDoIf and ProcressMigrateProRoot are helpers for rule
' actions and root-level migration.
Imports MELRADEXStdBaseLib
Imports MELRADEXStdBaseLib.MELRADEXBase
Imports MELRADEXStdBaseLib.MELRADEXEvent
Imports MELRADEXStdEnumLib
Imports MELRADEXStdEnumLib.WinAPIs
Imports MELRADEXStdEnumLib.MELRADEXEnums
Imports MELRADEXStdEnumLib.SureSyncEnums
Imports MELRADEXStdEnumLib.MFTEnums
Imports SyncObjSecurityLib.RegistryOpenerIfc
Imports SyncObjSecurityLib
Imports MELRADEXCommonSource
Imports MELRADEXFileIOShared
Imports System.Math
Namespace SyncFilesRoot
Partial Module SyncFiles
    ''' <summary>
    ''' Sets FileAction on the source and destination root histories from a rule's DoIf condition
    ''' and its actions. It returns True only when a destination action was chosen; the default
    ''' result is False. A ModificationDate equal to DBDateZero is treated throughout as "item does
    ''' not exist on that root".
    ''' </summary>
    Private Function ProcessRuleDoIf(ByVal DoIfType As RuleDefinition.DoIfTypes, ByVal TODO As RuleActions,
                                     ByVal SourceRoot As RootPathItem, ByVal DestRoot As RootPathItem) As Boolean
        ' Mismatch marks every path eUnknown and returns False. MultiChange returns whether or not
        ' it logs. SizeDiff returns only when logging is on and the rule lacks RuleNoResume;
        ' otherwise it falls through to the action checks below.
        Select Case DoIfType
            Case RuleDefinition.DoIfTypes.ifMismatch
                SetFileActionAll(SyncActions.eUnknown, 0, False)
                Exit Function
            Case RuleDefinition.DoIfTypes.ifMultiChange
                If TODO.Log Then
                    SetFileActionAll(SyncActions.eMultiChange, ActionPath.FileHistoryFlags.ePathDifference, False)
                End If
                Exit Function
            Case RuleDefinition.DoIfTypes.ifSizeDiff
                If TODO.Log AndAlso (ActnRuleItem.Flags And RuleItem.RuleFlags.RuleNoResume) = 0 Then
                    SetFileActionAll(SyncActions.eMultiChange, ActionPath.FileHistoryFlags.eFileSizeDiffers, False)
                    Exit Function
                End If
        End Select

        ' Only the first matching action in this ElseIf chain is applied. For a copy, a missing
        ' destination gets eCopy and an existing file gets eReplace. An existing folder leaves
        ' both roots untouched and returns False.
        If TODO.CopyTo = RuleDefinition.DoToTypes.eDest Then
            If DestRoot.RootFileHist.ModificationDate = DBDateZero Then
                DestRoot.RootFileHist.FileAction = SyncActions.eCopy
            ElseIf (DestRoot.RootFileHist.Attr And FileAttributes.Directory) = 0 Then
                DestRoot.RootFileHist.FileAction = SyncActions.eReplace
            Else
                Exit Function
            End If
            SourceRoot.RootFileHist.FileAction = SyncActions.eDoNothing
            ProcessRuleDoIf = True
        ElseIf TODO.MoveTo = RuleDefinition.DoToTypes.eDest Then
            If DestRoot.RootFileHist.ModificationDate = DBDateZero Then
                DestRoot.RootFileHist.FileAction = SyncActions.eCopy
            ElseIf (DestRoot.RootFileHist.Attr And FileAttributes.Directory) <> 0 Then
                DestRoot.RootFileHist.FileAction = SyncActions.eAlter
            Else
                DestRoot.RootFileHist.FileAction = SyncActions.eReplace
            End If
            SourceRoot.RootFileHist.FileAction = SyncActions.eMoveToTrash
            ProcessRuleDoIf = True
        ElseIf TODO.DelFrom = RuleDefinition.DoToTypes.eDest Then
            ' eDeleteFolder is used only when the destination exists and is a directory; a missing
            ' destination still gets eDelete.
            If DestRoot.RootFileHist.ModificationDate <> DBDateZero AndAlso (DestRoot.RootFileHist.Attr And FileAttributes.Directory) <> 0 Then
                DestRoot.RootFileHist.FileAction = SyncActions.eDeleteFolder
            Else
                DestRoot.RootFileHist.FileAction = SyncActions.eDelete
            End If
            ProcessRuleDoIf = True
        ElseIf TODO.DelFrom = RuleDefinition.DoToTypes.eSrc Then
            ' The source gets an action here, but the result stays False because no destination
            ' action was set.
            SourceRoot.RootFileHist.FileAction = SyncActions.eMoveToTrash
        ElseIf TODO.StampAttr = RuleDefinition.DoToTypes.eDest AndAlso (DestRoot.RootFileHist.Differ And (FileDifferences.eAttr Or FileDifferences.eSecurity Or FileDifferences.eShare)) <> 0 Then
            DestRoot.RootFileHist.FileAction = SyncActions.eAlter
            ProcessRuleDoIf = True
        ElseIf TODO.StampCase = RuleDefinition.DoToTypes.eDest Then
            DestRoot.RootFileHist.FileAction = SyncActions.eAlter
            ProcessRuleDoIf = True
        ElseIf TODO.StampDate = RuleDefinition.DoToTypes.eDest AndAlso (DestRoot.RootFileHist.Attr And FileAttributes.Directory) <> 0 Then
            DestRoot.RootFileHist.FileAction = SyncActions.eAlter
            ProcessRuleDoIf = True
        ElseIf SourceRoot IsNot Nothing AndAlso Not ActnRuleItem.MultiWayRule AndAlso
            DestRoot.DateCreated AndAlso
            SourceRoot.RootFileHist.ModificationDate <> DBDateZero AndAlso DestRoot.RootFileHist.ModificationDate <> DBDateZero Then
            Dim SrcDate As Date = SourceRoot.RootFileHist.CreateDate
            Dim DestDate As Date = DestRoot.RootFileHist.CreateDate
            ' Example: source created 10:00:05 and destination 10:00:02 gives 3 seconds, so an
            ' eAlter is created. A difference of exactly 2 seconds is left alone, and archive
            ' roots never get this alter.
            Dim DateDiff As Double = Math.Abs((SrcDate - DestDate).TotalSeconds)
            If DateDiff > 2 AndAlso Not DestRoot.IsArchiveRoot Then
                If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("Creating alter because create dates differ. ", True, True)
                DestRoot.RootFileHist.FileAction = SyncActions.eAlter
                ProcessRuleDoIf = True
            End If
        End If

        Exit Function

    End Function

    ' g_TriggerRequest is set to nothing when this task terminates, so we don't have to clear this object here
    Friend Sub ProcessJournalWorkItem(ByVal TriggerRequest As FileTaskRequest)
        ' QuitNow stays False unless at least one file reaches ProcessAction. While it is False,
        ' the cleanup may queue a retry for a file that is in use.
        Dim EnterLogLevel As Integer
        Dim QuitNow As Boolean = False, DB As String
        Dim NextQueueTime As Date
        Dim ChangeFileName As String = ""
        Dim ScanWasPaused As Boolean
        ' These statics survive between calls and remember the last relation and upper-cased
        ' subfolder. Obsolete nodes are then purged only when the work moves to a different
        ' location.
        Static PriorIdxRel As Integer
        Static PriorSubfolder As String

        Try
            EnterLogLevel = cMELRADEX.MELRADEXEnter("SyncFiles.ProcessJournalWorkItem", MELRADEXBase.EnterExitTraceLevels.eAPITraceLevel)

            With TriggerRequest
                ' Other threads read g_TriggerRequest and the path flags under this same lock. The
                ' flags are reset so path loss or recovery is judged per work item.
                SyncLock g_LockCommandQueue
                    g_TriggerRequest = TriggerRequest
                    g_PathLostOnCurrentJournalItem = False
                    g_PathRecovered = False
                End SyncLock

                ' The flag is cleared so it reflects only path drops seen during this pass.
                .Flags = .Flags And Not FileTaskRequest.RequestFlags.PathDroppedDuringProcessing
                m_GeneratedRename = False

                CurJobItem = JobSet(.IdxRel, False)
                cRuleSet = CurJobItem.Rules
                CurJobItem.RootScanPending = False
                ' The thread-pool size follows the job's priority only for non-SyncJob objects,
                ' and only when the priority index changes. If the priority defines 0 threads and
                ' a removable drive exists, 2 threads are used.
                If SyncObjType <> MELRADEXEnums.SyncObjectTypes.eSyncJob AndAlso PriorityIdx <> CurJobItem.RelPriorityIdx Then
                    PriorityIdx = CurJobItem.RelPriorityIdx
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("Setting priority for Job" & ControlChars.CrLf &
                                                                  JobSet.PriorityDefs(PriorityIdx), True, True)
                    Dim NumThreads As Integer
                    NumThreads = JobSet.PriorityDefs.NumThreads(PriorityIdx)
                    If NumThreads = 0 AndAlso HasRemovableDrive(0) Then
                        NumThreads = 2
                    End If
                    cQueueMgr.MaxThreadPoolSize = NumThreads
                End If
                Dim UCaseSubDir As String = .Subfolder.ToUpperInvariant()

                ' Throwing here lands in the Catch below, which logs and then cancels or closes
                ' the relation depending on the object type.
                If CurJobItem.Roots Is Nothing Then
                    Throw New ApplicationException($"Roots=Nothing for RelationId={CurJobItem.RelationId}, {CurJobItem.Name}")
                ElseIf cMELRADEX.cMELRADEXLog.LogIsActive Then
                    Dim JrnlLogCount = cQueueMgr.JrnlWorkQueueCount(NextQueueTime)
                    cMELRADEX.cMELRADEXLog.InsertMsg("Processing TriggerRequest" & ControlChars.CrLf &
                                      TriggerRequest.ToString & ControlChars.CrLf & ControlChars.CrLf &
                        $"RequestQueueCount={cQueueMgr.RequestQueueCount:n0}, PendingLockCloses={cQueueMgr.PendingLockCloses:n0}, SelfGenChangeEventsCount={cQueueMgr.SelfGenChangeEventsCount:n0}, JrnlCount={JrnlLogCount:n0}, LowJrnlDate.ToLocalTime={NextQueueTime.ToLocalTime:yyyy-MM-dd HH:mm:ss}",
                                    True, True)
                End If
                ' The new name of a rename-journal event is saved so the cleanup can call
                ' GenerateRenameNewJrnl after the work is done.
                If .ChangeEvent = MELRADEXEnums.MonitorChangeEvents.eRenameNewJrnl AndAlso .TriggerPathIdx >= 0 Then
                    ChangeFileName = .ActionPaths(.TriggerPathIdx).NewFileName
                End If
                ' InitSubfolder must run before CurrentNodeItem is read, both for g_ActiveNode and
                ' for the scan-time check below.
                CurJobItem.InitSubfolder(.Subfolder, True)
                g_ActiveNode = CurJobItem.CurrentNodeItem
                If CurJobItem.RelIndex <> PriorIdxRel OrElse UCaseSubDir <> PriorSubfolder Then
                    CurJobItem.PurgeObsoleteNodes(False)
                    PriorIdxRel = CurJobItem.RelIndex
                    PriorSubfolder = UCaseSubDir
                End If
                ' A folder scan whose primary name ends in "*" resumes the paused scan for the
                ' job.
                If .IsFolderScan AndAlso .PrimaryFileName.EndsWith("*") Then CurJobItem.ScanResume()
                ' A plain file event that is older than the last root folder scan is already
                ' covered by that scan. Dates on or before 2010-01-01 are treated as unset. It is
                ' dropped only on its first attempt, when it has a nonzero USN. Example: an event
                ' at 10:00 with a scan started at 10:05 is ignored.
                If .EventTime < CurJobItem.CurrentNodeItem.RootFolderScanStartTime AndAlso .EventTime > #1/1/2010# Then
                    If Not .IsFolderScan AndAlso Not .IsFolder AndAlso .TriggerPathIdx >= 0 AndAlso
                        .ActionPaths(.TriggerPathIdx).USN <> 0 AndAlso .FileRetriesAttempted = 0 AndAlso .OpenRetriesAttempted = 0 Then
                        If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(
                            "Ignoring event made obsolete by an earlier folder scan. " & ControlChars.CrLf &
                            $"EventTime={.EventTime:yyyy-MM-dd HH:mm:ss}, LastCompletedFolderScanStarted={CurJobItem.CurrentNodeItem.RootFolderScanStartTime:yyyy-MM-dd HH:mm:ss}", True, True)
                        ' Exit Try skips straight to the second Try block. QuitNow is still False
                        ' here, so the cleanup can still queue an in-use retry.
                        Exit Try
                    End If
                End If
            End With

            ' Once passed this point the Request object will
            '   no longer be current since we will be using the Trigger variables in the Roots.Actions array. 
            ' The SQL steps' requests as JobItem.GetNextSQLEvent builds them: the database's restore
            ' (its logs applied) and its backup.
            If (TriggerRequest.FileAction = FileTaskRequest.ActionRequests.SQLRestoreDb OrElse
                TriggerRequest.FileAction = FileTaskRequest.ActionRequests.SQLBackupDb) Then
                ProcessSQLJob(TriggerRequest)
                Exit Try
            End If
            ' Each cancellation check exits to the cleanup so the shared globals are always
            ' cleared.
            If IsJobCanceling(SyncStsTypes.eCanceled) Then Exit Try

            ProcressMigrateProRoot(TriggerRequest)
            ' The rule number is reset after the migration step, which may set it. A value from
            ' migration or an earlier item must not reach the archive checks after ProcessAction.
            ActnRuleNum = 0
            If SyncObjType = MELRADEXEnums.SyncObjectTypes.eSyncJob Then cProgress.StartStep(CurJobItem.Name, CurJobItem.RelationId, False, False)
            ' If paths are waiting to be recovered, the folder scan is re-queued rather than run
            ' against an incomplete set of roots.
            If TriggerRequest.IsFolderScan AndAlso
                cSyncWatch.CheckForPathsToRecover() Then
                ReturnToQueue = True
                ReturnToQueueRetryReason = EventCategory.ePathsRecovered
                ReturnToQueueReason = "PathRecovered"
                Exit Try
            End If
            ' When StartNewDirectory returns False, the file loop is skipped and processing goes
            ' on to the path-count check and scan completion.
            If StartNewDirectory(TriggerRequest) Then
                ' Note that there is no need to call CurJobItem.ScanResume since CurJobItem is never 
                ' able to become current if a scan is pending for the root.
                If IsJobCanceling(SyncStsTypes.eCanceled) Then Exit Try
                If CurJobItem.RootScanPending Then
                    ReturnToQueue = True
                    ReturnToQueueRetryReason = EventCategory.eRootScanPending
                    ReturnToQueueReason = "RootScanPending"
                    Exit Try
                End If
                ' The scan start is recorded a minute early, and only when every root is valid.
                ' The rare-case branch after the loop copies it into RootFolderScanStartTime.
                If TriggerRequest.IsFolderScan AndAlso CurJobItem.Roots.RootPathDictionary.Count = CurJobItem.NumValidPaths Then
                    CurJobItem.CurrentNodeItem.LastFolderScanStarted = Date.UtcNow.AddMinutes(-1)
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg($"LastFolderScanStarted={CurJobItem.CurrentNodeItem.LastFolderScanStarted} for {CurJobItem.CurrentNodeItem.FullSubFolder}", True, True)
                End If
                ' Each pass handles one file of the current node. NextFile returning False ends
                ' the loop normally.
                Do
                    cProgress.StartFolder(TriggerRequest)
                    If ReturnToQueue Then
                        cMELRADEX.cMELRADEXLog.InsertMsg("ReturnToQueue=True. Aborting folder scan. ", True, True)
                        Exit Try
                    End If
                    CheckForInvalidPaths()
                    If IsJobCanceling(SyncStsTypes.eCanceled) Then Exit Try
                    ' A drop in valid paths is noted on the global and, only once, on the request
                    ' flags. The flag test keeps the log message from repeating on every file.
                    If CurJobItem.Roots.NumValidPaths <> CurJobItem.Roots.RootPathDictionary.Count Then
                        g_PathLostOnCurrentJournalItem = True
                        If (TriggerRequest.Flags And FileTaskRequest.RequestFlags.PathDroppedDuringProcessing) = 0 Then
                            TriggerRequest.Flags = TriggerRequest.Flags Or FileTaskRequest.RequestFlags.PathDroppedDuringProcessing
                            cMELRADEX.cMELRADEXLog.InsertMsg("Trigger marked with PathDroppedDuringProcessing", True, True)
                        End If
                    End If
                    ' A folder scan that lost a path during this item and then saw one recovered
                    ' is re-queued instead of being finished with missing roots.
                    If TriggerRequest.IsFolderScan AndAlso g_PathRecovered AndAlso g_PathLostOnCurrentJournalItem Then
                        If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg($"Exiting to re-schedule folder scan since a path has been restored. ", True, True)
                        ReturnToQueue = True
                        ReturnToQueueReason = MELRADEX_Msg(eMELRADEX_MsgID.eRequeueDueToRestartPaths)
                        ReturnToQueueRetryReason = EventCategory.eWaitForTimeout
                        Exit Try
                    Else
                        ProcessCompletedFileTasks(CurJobItem.CurrentNodeItem.NodeItemId)
                    End If
                    If Not CurJobItem.CurrentNodeItem.NextFile Then Exit Do

                    ' This static persists across calls and files, so the severe and warning error
                    ' counters reset at most once every 4 hours. For example, a reset at 08:00
                    ' blocks the next one until after 12:00.
                    Static DateNextPurgeCheck As Date = DBDateZero

                    If Date.UtcNow > DateNextPurgeCheck Then
                        DateNextPurgeCheck = Date.UtcNow.AddHours(4)
                        cSyncCommon.SevereErrors = 0
                        cSyncCommon.WarnErrors = 0
                    End If
                    Dim ActionDate As Date = ProcessAction(TriggerRequest)
                    If IsJobCanceling(SyncStsTypes.eCanceled) Then Exit Try

                    If DirFound Then ProcessFolderEntry(TriggerRequest)

                    ' Marks that a file was processed, which suppresses the in-use retry in the
                    ' cleanup.
                    QuitNow = True

                    ' Archive thinning runs only in real runs, when a rule matched with a method
                    ' that changes data. The actual ActionDate is passed to each archive
                    ' destination root of that rule.
                    If ActnRuleNum <> 0 AndAlso SyncRunMode <> SureSyncEnums.SyncRunModes.eReportOnly AndAlso SyncRunMode <> SureSyncEnums.SyncRunModes.eTest Then
                        Select Case ActnMethod
                            Case RuleMethods.eNone, RuleMethods.eEnumerateAllFiles, RuleMethods.eCreateElegibleReports
                            Case Else
                                For Each DestRoot As RootPathItem In ActnRuleItem.DestRootsForRule
                                    If DestRoot.IsArchiveRoot Then DestRoot.ArchiveThinFromCache(ActionDate)
                                Next
                        End Select
                    ElseIf ActnRuleNum = 0 OrElse ActnMethod = RuleMethods.eNotify Then
                        If CurJobItem.HasArchiveRoots AndAlso SyncRunMode <> SureSyncEnums.SyncRunModes.eReportOnly AndAlso SyncRunMode <> SureSyncEnums.SyncRunModes.eTest Then
                            MarkDeletesToCleanArchive()
                            If (ActnFlags And RuleItem.RuleFlags.SyncNoRules) <> 0 Then
                                ActnMethod = RuleMethods.eCleanArchive
                                For Each Root As RootPathItem In CurJobItem.Roots.RootPathDictionary.Values
                                    If Root.IsArchiveRoot Then Root.DeleteNoRuleArchiveFiles()
                                Next
                            End If
                        End If
                    End If
                    ' Exit Do leads to the same NotEnoughPaths check after the loop, which then
                    ' leaves the Try with the retry already set.
                    If CurJobItem.NotEnoughPaths(True) Then
                        cMELRADEX.cMELRADEXLog.InsertMsg("Discontinuing processing because there are not enough paths for a productive scan. ", True, True)
                        ReturnToQueue = True
                        ReturnToQueueRetryReason = EventCategory.eWaitForTimeout
                        ReturnToQueueReason = MELRADEX_Msg(eMELRADEX_MsgID.eRequeueInsuffientPathsRetryIs15Min)
                        Exit Do
                    End If
                Loop
            End If
            If IsJobCanceling(SyncStsTypes.eCanceled) Then Exit Try
            If CurJobItem.NotEnoughPaths(True) Then
                ReturnToQueue = True
                ReturnToQueueRetryReason = EventCategory.eWaitForTimeout
                ReturnToQueueReason = MELRADEX_Msg(eMELRADEX_MsgID.eRequeueInsuffientPathsRetryIs15Min)
                Exit Try
            End If
            ' Signals the queue manager to re-check its delayed requests now that this item is
            ' done.
            cQueueMgr.TestDelayedRequestQueue = True
            If TriggerRequest.IsFolderScan Then
                cProgress.IncrementFolderScans()
                If Not g_PathLostOnCurrentJournalItem AndAlso
                   CurJobItem.Roots.RootPathDictionary.Count <> CurJobItem.Roots.NumValidPaths AndAlso
                   CurJobItem.CurrentNodeItem.FolderName = "\" Then
                    ' Rare timing case where a root path was lost and then recovered during this scan. We can
                    '       no longer count on a USN journal trigger or process anything that was added prior to this scan.
                    CurJobItem.CurrentNodeItem.RootFolderScanStartTime = CurJobItem.CurrentNodeItem.LastFolderScanStarted
                End If
                ' Only folder scans that reach this point are reported as completed; an early exit
                ' leaves the scan incomplete.
                ScanManager.ProcessCompletedScan(TriggerRequest)
            End If
        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex, "", "")
            DB = cMELRADEX.MELRADEXErr_Description
            ' One specific error number is logged as a thread-abort warning, and every other error
            ' is logged as an exception.
            Select Case cMELRADEX.MELRADEXErr_Number
                Case &H80042AF9
                    cSyncCommon.LogEvent(EventSeverity.eWarning, EventCategory.eThreadAbort, "", Nothing, "", False, "", False, 0, 0, -1, False, True, Nothing, Nothing, 0, "", AlertFilter_FilterTypes.eDefault)
                Case Else
                    cSyncCommon.LogEvent(EventSeverity.eErrorException, EventCategory.eError, MELRADEX_Msg(eMELRADEX_MsgID.eExceptionRaised), Nothing, "", False, "", False, 0, 0, -1, False, True, Nothing, Nothing, 0, "", AlertFilter_FilterTypes.eDefault)
            End Select
            ' For sync jobs, an error whose description contains either subfolder error message
            ' re-checks the paths and keeps the status at success, unless the job is already
            ' aborting. Any other error cancels the job. Report-only runs always cancel, and other
            ' objects close only this relation.
            If SyncObjType = MELRADEXEnums.SyncObjectTypes.eSyncJob Then
                If cSyncCommon.SyncStatus <> SyncStsTypes.eAbort AndAlso
                    (InStr(DB, MELRADEX_Msg(eMELRADEX_MsgID.eErrorInSubfolderUnCatLo)) <> 0 OrElse InStr(DB, MELRADEX_Msg(eMELRADEX_MsgID.eErrorInSubfolderUnCatUp)) <> 0) Then
                    CheckForInvalidPaths()
                    cSyncCommon.SyncStatus = SyncStsTypes.eSuccess
                Else
                    cSyncWatch.CancelJob(SyncStsTypes.eAbort)
                End If
            ElseIf SyncRunMode = SureSyncEnums.SyncRunModes.eReportOnly Then
                cSyncWatch.CancelJob(SyncStsTypes.eAbort)
            Else
                JobSet.CloseRelation(CurJobItem.RelIndex)
            End If
        End Try

        ' This block runs after both a normal finish and any Exit Try or caught error above.
        Try
            If CurJobItem IsNot Nothing Then
                If TriggerRequest.IsFolderScan Then
                    With CurJobItem
                        If ScanWasPaused Then cProgress.NeedRetryCounts = True
                        ' Folder scans pause the job's scan state when they finish. SQL protection
                        ' jobs also record their task as completed.
                        .ScanPause()
                        If .IsSQLProtectionJob Then .SQLTaskCompleted(TriggerRequest)
                    End With
                End If
                If CurJobItem.Roots IsNot Nothing Then
                    For Each Root As RootPathItem In CurJobItem.Roots.RootPathDictionary.Values
                        ' NoScanSubDir is cleared on every root so an exclusion set during this
                        ' item does not affect the next one.
                        Root.NoScanSubDir = ""
                    Next
                End If
                ' A path recovered during this item lets every delayed scan be retried.
                If g_PathRecovered Then
                    ScanManager.RetryAllDelayedScans()
                End If
            End If
        Catch ex As Exception
            AssertDebugNotify(ex, "", "", "", True, MsgBoxStyle.OkOnly)
            cSyncWatch.CancelJob(SyncStsTypes.eAbort)
        Finally
            ' History is flushed before any follow-up request is created.
            FlushHistoryRecords()
            If Len(ChangeFileName) > 0 Then
                GenerateRenameNewJrnl(ChangeFileName, TriggerRequest, Not QuitNow)
            ElseIf Not QuitNow Then
                ' Only change or rename journal events are retried, and only when the queue
                ' manager still reports the file as in use for this node.
                If TriggerRequest.ChangeEvent = MELRADEXEnums.MonitorChangeEvents.eChangeJrnl OrElse TriggerRequest.ChangeEvent = MELRADEXEnums.MonitorChangeEvents.eRenameNewJrnl Then
                    If cQueueMgr.FileInUse(TriggerRequest.IdxRel.ToString() & "|" & TriggerRequest.Subfolder.ToUpperInvariant(), TriggerRequest.PrimaryFileName) Then
                        If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("File is in use and must be re-queued to retry. ", True, True)
                        ' The retry is a clone turned into a single-file scan 5 seconds later. Its
                        ' node id is built as relation index, "|", then the upper-cased subfolder.
                        ' For example, relation 3 and "\Docs" give "3|\DOCS", which matches the
                        ' key used by FileInUse above.
                        Dim RetryRequest As FileTaskRequest = TriggerRequest.Clone(False, False, False)
                        With RetryRequest
                            .WhenToProcess = Date.UtcNow.AddSeconds(5)
                            .FileAction = FileTaskRequest.ActionRequests.eScanFile
                            .ChangeEvent = MELRADEXEnums.MonitorChangeEvents.eRetryChange
                            .Subfolder = TriggerRequest.Subfolder
                            .PrimaryFileName = TriggerRequest.PrimaryFileName
                            .NodeItemId = .IdxRel.ToString() & "|" & .Subfolder.ToUpperInvariant()
                            .FromQueuedScan = True
                            .ParentRequestId = Guid.Empty
                        End With
                        ScanManager.CreateScanFromFileTaskRequest(RetryRequest, ScanReasons.eFileInUse, Nothing)
                    End If
                End If
            End If

            ' The node and the shared globals are cleared on every exit path, under the same lock
            ' used when they were published.
            CurJobItem.CurrentNodeItem = Nothing
            SyncLock g_LockCommandQueue
                g_TriggerRequest = Nothing
                g_ActiveNode = Nothing
            End SyncLock
            ' A zeroed purge time after folder work makes the next PurgeObsoleteNodes call do its
            ' purge immediately.
            If TriggerRequest.IsFolder OrElse TriggerRequest.IsFolderScan Then CurJobItem.NextNodePurgeTime = DBDateZero
            CurJobItem.PurgeObsoleteNodes(False)
            cMELRADEX.MELRADEXExit(EnterLogLevel)
        End Try
    End Sub
    ''' <summary>
    ''' Runs only for the professional product during a folder scan of the root folder "\". For each
    ''' migrate rule, it copies root-level security and optionally the share from the rule's source
    ''' root to every other root. A failed security copy throws to the caller's Catch.
    ''' </summary>
    Private Sub ProcressMigrateProRoot(ByVal TriggerRequest As FileTaskRequest)
        If cMELRADEX.ProductCategory = MELRADEXBase.ProductCategories.eSureSyncProfessional AndAlso TriggerRequest.IsFolderScan AndAlso TriggerRequest.Subfolder = "\" Then
            CurJobItem.MigrateRuleIdx = -1
            ActnFileName = ""
            For Each Rule As RuleItem In CurJobItem.Rules.RulesList
                If Rule.Method = RuleMethods.eMigrateToSureBackup OrElse Rule.Method = RuleMethods.eMigrateToSureSync Then
                    For Each DestRoot As RootPathItem In CurJobItem.Roots.RootPathDictionary.Values
                        With Rule
                            ' Continue For here continues the loop over destination roots, so
                            ' report-only runs skip every root.
                            If SyncRunMode = SureSyncEnums.SyncRunModes.eReportOnly Then Continue For
                            ActnRuleNum = .RuleNumber
                            ' The rule's own source root is skipped, so each rule acts only on the
                            ' other roots.
                            If (DestRoot Is .RuleSourceRoot) Then Continue For
                            Dim SourceRoot = .RuleSourceRoot
                            SourceRoot.RootFileHist.FileName = ""
                            DestRoot.RootFileHist.FileName = ""
                            If (.PermissionMask) <> 0 Then
                                ' The security flags are built from the rule's permission mask.
                                ' For example, auditing plus permissions gives SACL plus DACL,
                                ' while the owner is left out.
                                Dim LocalFlags As SECURITY_INFORMATION = 0
                                If (.PermissionMask And RuleItem.PermissionMaskEnum.RuleCopyAuditing) <> 0 Then LocalFlags = LocalFlags Or SECURITY_INFORMATION.SACL_SECURITY_INFORMATION
                                If (.PermissionMask And RuleItem.PermissionMaskEnum.RuleCopyOwner) <> 0 Then LocalFlags = LocalFlags Or SECURITY_INFORMATION.OWNER_SECURITY_INFORMATION
                                If (.PermissionMask And RuleItem.PermissionMaskEnum.RuleCopyPermissions) <> 0 Then LocalFlags = LocalFlags Or SECURITY_INFORMATION.DACL_SECURITY_INFORMATION
                                If Not FileCopySecurity(SourceRoot, DestRoot, DestRoot.Path, LocalFlags, False) Then Throw New ApplicationException($"Error migrating security for root path - Source={SourceRoot.Path}, Dest={DestRoot.Path}")
                            End If
                            ' AndAlso short-circuits, so a share is migrated only when
                            ' RuleCopyShare is set. MigrateRuleIdx is recorded only when that
                            ' migration succeeds and the reset flag is set, and the last such rule
                            ' and root wins.
                            If (.Flags2 And RuleItem.RuleFlags2.RuleCopyShare) <> 0 AndAlso MigratePro.MigrateShare(SourceRoot.Server, SourceRoot.ComService, DestRoot.Server, DestRoot.ComService, SourceRoot.Path, DestRoot.Path, Rule) AndAlso
                                    (Rule.Flags2 And RuleItem.RuleFlags2.RuleCopyShareReset) <> 0 Then
                                CurJobItem.MigrateRuleIdx = .RuleNumber
                            End If
                        End With
                    Next
                End If
            Next
        End If
    End Sub
End Module
End Namespace
