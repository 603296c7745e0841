' Handles one file task request from the journal work queue and, through two DisplayScanReason
' overloads, turns scan reasons into log text. ProcessQueue first resets the per-request
' return-to-queue state and skips the request if a stop is requested. If every initialized job has
' all its root paths valid, it clears the pending-full-scan schedule flag. Folder truncate and
' rename deletes are rewritten, and a purge scan may be queued. It then logs the scan start and
' hands the request to ProcessJournalWorkItem. Afterwards it either requeues the request as a scan
' or logs completion with performance figures. The Finally block checkpoints and releases the
' journal work item.
Imports System.IO
Imports System.Net.Mail
Imports System.Threading

Imports SPIStdBaseLib.SPIBase
Imports SPIStdEnumLib
Imports SPIStdEnumLib.SPIEnums
Imports QuaroTo
Imports SPIFileIOShared
Imports SyncQMgrLib.QueueMgr
Imports SPIComConfigLib.CommonEnums
Imports SPIComConfigLib.InstallTypes
Imports SPICommonSource.cSPI

Imports SyncQMgrLib.Scanners
Imports SyncSQLDBLib
Imports SyncSQLDBLib.SyncSqlDB.Errors

Namespace SyncFilesRoot
    Partial Friend Class SyncWatch

        Private Const ONE_SECOND As Integer = 1000

        Private Sub ProcessQueue(ByVal ftRequest As FileTaskRequest)
            ' The id returned here is passed to SPIExit in the Finally block, so every exit path
            ' closes the trace, early Exit Sub included.
            Dim EnterId As Int32 = cSPI.SPIEnter("SyncWatch.ProcessQueue", EnterExitTraceLevels.ParentChildren)
            Dim CurJobItem As JobItem
            Dim cServerItem As SPIComServiceSetLib.ComServiceItem
            Try
                ' These class fields are read after ProcessJournalWorkItem returns to decide
                ' whether to requeue, so they are cleared first. That keeps one request's decision
                ' from carrying over to the next.
                ReturnToQueue = False
                ReturnToQueueReason = ""
                ReturnToQueueRetryReason = 0
                'Exit until later if we are in a lockdown state
                If cSyncCommon.SyncStatus >= SureSyncEnums.SyncStsTypes.StopRequested Then Exit Sub
                'Leave it as a wait for completion until now
                If cSyncCommon.SyncStatus <> SureSyncEnums.SyncStsTypes.WaitForCompletion Then
                    ' This line is reached only when the status is below StopRequested, because
                    ' the Exit Sub just above leaves on StopRequested or higher; the Finally block
                    ' still runs in that case. WaitForCompletion is kept, and any other lower
                    ' status drops to syncnone. The folder-scan completion block near the end
                    ' requires a status at or below syncnone.
                    cSyncCommon.SyncStatus = SureSyncEnums.SyncStsTypes.syncnone
                End If
                ' Reset per request, like the return-to-queue fields above.
                RetryJournalLockRequest = False
                'If we are past C & V in the event log, we can turn off the Pending Full Scan schedule flag for this item
                If (g_LockingController IsNot Nothing) AndAlso (JobSet.SchedFlags And SureSyncEnums.SchedulesFlags.PendingFullScan) <> 0 Then
                    ' If we are past C & V in the event log, we can turn off the Pending Full Scan schedule flag for this item
                    Dim AllScansFinished As Boolean = True
                    ' A job counts as finished only when its root path dictionary has as many
                    ' entries as it has valid paths. For example, three roots with two valid stops
                    ' the loop and leaves the flag set.
                    For Each curJob As JobItem In JobSet.InitializedJobs
                        If (curJob.Roots.RootPathDictionary.Count <> curJob.Roots.NumValidPaths) Then
                            AllScansFinished = False
                            Exit For
                        End If
                    Next
                    If AllScansFinished AndAlso (JobSet.SchedFlags And SureSyncEnums.SchedulesFlags.PendingFullScan) <> 0 Then
                        ' Only the PendingFullScan bit is cleared, and other schedule flags keep
                        ' their values. The whole Flags value is then written to the Schedules row
                        ' for this schedule id.
                        JobSet.SchedFlags = (JobSet.SchedFlags And Not SureSyncEnums.SchedulesFlags.PendingFullScan)
                        ' The context is opened with ReadCommitted isolation and disposed by the
                        ' Using block once the single update has run.
                        Using cSureSyncEntities As SureSyncEntities = cSyncDBAccess.CreateDBContext(IsolationLevel.ReadCommitted)
                            cSyncDBAccess.ExecuteSqlCommand(cSureSyncEntities, "Update Schedules Set Flags=@P0 Where ScheduleId=@P1 ", CInt(JobSet.SchedFlags), cSyncCommon.ScheduleId)
                        End Using
                    End If
                End If
                With ftRequest
                    ' IdxRel picks the job inside the job set. The same index is used again when
                    ' computing the reschedule time below.
                    CurJobItem = JobSet(.IdxRel)
                    If .IsFolder AndAlso Not .IsFolderScan Then
                        ' This applies only to folder events that are not folder scans: a truncate
                        ' delete, or a rename whose trigger path has an empty new file name. A
                        ' rename is checked only when a trigger path exists (index 0 or more).
                        If (.ChangeEvent = MonitorChangeEvents.moneventtruncatedelete) OrElse (.ChangeEvent = MonitorChangeEvents.moneventrename AndAlso (.TriggerPathIdx >= 0 AndAlso Len(.ActionPaths(.TriggerPathIdx).NewFileName) = 0)) Then
                            ' A rename with no new name becomes a plain delete. A truncate delete
                            ' becomes a folder delete and also queues a purge scan of that folder.
                            If .ChangeEvent = MonitorChangeEvents.moneventrename Then
                                .ChangeEvent = MonitorChangeEvents.moneventdelete
                            Else
                                .ChangeEvent = MonitorChangeEvents.moneventfolderdelete
                                ' if we get a truncate delete on the received event that means we need to scan that folder because...
                                ' the spec says duplicate actions should be eliminated, but this really isn't a duplicate.  We could have 2 separate truncate calls with entries in between those lines in the usnjrnl
                                Dim zrqPurge As FileTaskRequest = .Clone(False)
                                ' The purge targets the folder itself. For example, Subfolder
                                ' "\Data\" with PrimaryFileName "Old" gives "\Data\Old\".
                                zrqPurge.Subfolder = .Subfolder & .PrimaryFileName & "\"
                                With zrqPurge
                                    ' A name of "*" makes the purge a whole-folder scan, which the
                                    ' EndsWith("*") branch below treats as a subfolder scan.
                                    .PrimaryFileName = "*"
                                    .IsFolder = True
                                    .ChangeEvent = MonitorChangeEvents.moneventfolderdelete
                                    .MonReason = USN_ReasonCodes.USN_REASON_BASIC_INFO_CHANGE
                                    ' Inside this With, IdxRel and Subfolder are the clone's own
                                    ' values. Job 2 with the folder above gives the key
                                    ' "2|\DATA\OLD\".
                                    .NodeItemId = .IdxRel.ToString & "|" & .Subfolder.ToUpperInvariant
                                    ' All scan-reason bits are cleared and only FolderDelete is
                                    ' set, so the purge reports that single reason.
                                    .Flags = (.Flags And Not FileTaskRequest.RequestFlags.Scan_Reason) Or FileTaskRequest.RequestFlags.FolderDelete
                                    ' The purge is not processed until five seconds from now.
                                    .WhenToProcess = Date.UtcNow.AddSeconds(5)
                                    ' An empty parent id leaves the purge with no parent request.
                                    .ParentRequestId = Guid.Empty
                                End With
                                ' Each action path of the clone gets a fresh FRN and a USN of 0.
                                ' USN 0 is the value the not-enough-paths branch below tests when
                                ' deciding whether to queue a retry scan.
                                For Each ACPath As ActionPath In zrqPurge.ActionPaths
                                    With ACPath
                                        .FRN = New FRN
                                        .USN = 0
                                    End With
                                Next
                                ' The purge is queued with the Initialize reason rather than the
                                ' reason of the event that triggered it.
                                Call ScanManager.CreateScanFromFileTaskRequest(zrqPurge, SureSyncEnums.ScanReasons.Initialize)
                            End If
                        End If
                    End If

                    ' Both tests must hold: at most one valid root path, and the job reporting too
                    ' few paths. The request then does no work here.
                    If CurJobItem.Roots.NumValidPaths <= 1 AndAlso CurJobItem.NotEnoughPaths() Then
                        cSPILog.InsertMsg("Ignoring queue event because there are not enough paths for a productive scan. ", _
                                        True, True)
                        ' SQL protection jobs finish the task with a missing-target-paths
                        ' exception attached instead of rescanning.
                        If Globals.CurJobItem.IsSQLProtectionJob Then
                            ftRequest.ex = New SPIException(SPI_Msg(iSPI_SQL_Monitor_Disabled_MissingTargetPaths), New Exception())
                            Globals.CurJobItem.SQLTaskCompleted(ftRequest)
                        Else
                            ' A retry scan is queued only when the request did not come from a
                            ' queued scan, and it has no trigger path or its trigger path has USN
                            ' 0. Otherwise the event is dropped.
                            If Not .FromQueuedScan Then
                                'Trigger a rescan if we aren't in that type of scan now
                                If .TriggerPathIdx < 0 OrElse .ActionPaths(.TriggerPathIdx).USN = 0 Then
                                    Call ScanManager.CreateScanFromFileTaskRequest(ftRequest, SureSyncEnums.ScanReasons.RetryPath)
                                End If
                            End If
                        End If

                        ' Exit Sub still runs the Finally block, so the work item is checkpointed
                        ' and released as usual.
                        Exit Sub
                    End If

                    ' MonEvents stays empty when there is no trigger path or no service matches
                    ' its computer name. Otherwise it holds the service's display name, which is
                    ' passed to every LogEvent call below.
                    Dim MonEvents As String = ""
                    cServerItem = Nothing
                    If Not ftRequest.TriggerPathIdx < 0 Then
                        cServerItem = Globals.ServiceSet.FindServiceByComputerName(ftRequest.ActionPaths(ftRequest.TriggerPathIdx).ComServerName)
                        If Not cServerItem Is Nothing Then
                            MonEvents = cServerItem.DisplayName
                        End If
                    End If

                    ' A name ending in "*" marks a folder tree scan. It is a full scan when the
                    ' subfolder is the root "\" and a subfolder scan otherwise.
                    If .PrimaryFileName.EndsWith("*") Then
                        ' a zero for item count indicates a full scan to the GetDirectoryInfoSet API
                        'This is only for the folder scan that is a full scan
                        If .Subfolder = "\" Then
                            ' The per-root last-scan counters are zeroed so the completion code
                            ' below adds only this scan's totals into the all-scan totals.
                            For Each cPath As RootPathItem In CurJobItem.Roots.RootPathDictionary.Values
                                With cPath
                                    .NumItemsInLastScan = 0
                                    .DurationOfLastScan = TimeSpan.Zero
                                    .NumSubfoldersInLastScan = 0
                                End With
                            Next
                            ' The full-scan start time, file count and scan counters are set for
                            ' both the job and the job set.
                            CurJobItem.FullScanStartTime = Date.UtcNow
                            CurJobItem.FullScanNumFiles = 0
                            CurJobItem.NumFullScans += 1
                            JobSet.NumFullScans += 1
                            Dim AlertPath As String = .Subfolder & .PrimaryFileName
                            ' The logged path is the subfolder plus the file name, prefixed with
                            ' the trigger path's root when there is one.
                            If .TriggerPathIdx >= 0 Then AlertPath = .ActionPaths(.TriggerPathIdx).RootPath & AlertPath
                            ' The True argument here marks a full scan. The subfolder and
                            ' folder-only branches pass False, and completion logging passes True
                            ' only for the root "\".
                            cSyncCommon.LogEvent(EventSeverity.Info, EventCategory.FolderScan, _
                                SPI_Msg(2407) & DisplayScanReason(ftRequest.Flags), , AlertPath, True, MonEvents)
                        Else
                            CurJobItem.NumSubfolderScans += 1
                            JobSet.NumSubfolderScans += 1
                            Dim AlertPath As String = .Subfolder & .PrimaryFileName
                            If .TriggerPathIdx >= 0 Then AlertPath = .ActionPaths(.TriggerPathIdx).RootPath & AlertPath
                            cSyncCommon.LogEvent(EventSeverity.Info, EventCategory.FolderScan, _
                                SPI_Msg(2407) & DisplayScanReason(ftRequest.Flags), , AlertPath, False, MonEvents)
                        End If
                    ' A name of "." is a folder-only scan, counted and logged separately from tree
                    ' scans.
                    ElseIf .PrimaryFileName = "." Then
                        CurJobItem.NumFolderScans += 1
                        JobSet.NumFolderScans += 1
                        Dim AlertPath As String = .Subfolder & .PrimaryFileName
                        If .TriggerPathIdx >= 0 Then AlertPath = .ActionPaths(.TriggerPathIdx).RootPath & AlertPath
                        cSyncCommon.LogEvent(EventSeverity.Info, EventCategory.FolderOnlyScan, _
                            SPI_Msg(iSPI_Starting_Folder_Scan) & DisplayScanReason(ftRequest.Flags), , AlertPath, False, MonEvents)
                    End If

                    ' Send message to manager to start a scan/event timer
                    SendMonitorAlert(False)
                    ' The real work happens here. Afterwards, ReturnToQueue and
                    ' g_PathLostOnCurrentJournalItem are read to decide what follows.
                    Call ProcessJournalWorkItem(ftRequest)
                    'Check for a path being lost on the current item and return it to the queue
                    If g_PathLostOnCurrentJournalItem Then
                        ' Only queued scans and folder scans are requeued after a lost path. Other
                        ' requests go on to the completion logic.
                        If ftRequest.FromQueuedScan OrElse ftRequest.IsFolderScan Then
                            ReturnToQueue = True
                            ReturnToQueueReason = SPI_Msg(iSPI_Path_Lost_During_File_Task)
                            ' The retry reason combines event category bits. It is converted to a
                            ' scan reason when the rescan is created below.
                            ReturnToQueueRetryReason = EventCategory.PathFailure Or EventCategory.NeedToCheckSourceDest Or EventCategory.Retry
                        End If
                    End If

                    ' A request is also requeued if a stop was requested while it was being
                    ' processed.
                    If ReturnToQueue OrElse cSyncCommon.SyncStatus >= SureSyncEnums.SyncStsTypes.StopRequested Then
                        If ftRequest.IsFolderScan Then
                            Dim AlertPath As String = .Subfolder & .PrimaryFileName
                            If .TriggerPathIdx >= 0 Then AlertPath = .ActionPaths(.TriggerPathIdx).RootPath & AlertPath
                            cSyncCommon.LogEvent(EventSeverity.Info, EventCategory.FolderScan, _
                                  SPI_Msg(iSPI_Needs_Rescan) & ReturnToQueueReason, , AlertPath, True, MonEvents)
                        Else
                            cSPILog.InsertMsg("ReturnToQueue=True. " & ReturnToQueueReason, True, True)
                        End If
                        ' We need to reschedule this item.
                        Dim whenToProcess As Date = ftRequest.WhenToProcess
                        ' A process time already in the past is pushed to one minute from now.
                        If whenToProcess < Date.UtcNow Then
                            whenToProcess = Date.UtcNow.AddMinutes(1)
                        End If
                        ' don't let a high duration file keep an Timed out from having an appropriate rescan time
                        If JobSet(.IdxRel).Roots.NumValidPaths <> JobSet(.IdxRel).Roots.RootPathDictionary.Count Then
                            ' While any root path is invalid, for example two of three, the rescan
                            ' time is set to the largest safe database date. It does not keep the
                            ' earlier time.
                            whenToProcess = DBDateSafeMax
                        End If
                        Call ScanManager.CreateScanFromFileTaskRequest(ftRequest, ScanReasonFromEventCategory(ReturnToQueueRetryReason), whenToProcess)
                    ElseIf cSyncCommon.SyncStatus <= SureSyncEnums.SyncStsTypes.WaitForCompletion Then
                        Dim AlertSeverity As EventSeverity = EventSeverity.Info
                        Dim PerformanceMsg As String = ""
                        ' For tree and folder-only scans, each root's last-scan figures are added
                        ' to its all-scan totals and then zeroed.
                        If Right(.PrimaryFileName, 1) = "*" OrElse Right(.PrimaryFileName, 1) = "." Then
                            For Each cPath As RootPathItem In CurJobItem.Roots.RootPathDictionary.Values
                                With cPath
                                    .NumItemsInAllScans += .NumItemsInLastScan
                                    .NumSubfoldersInAllScans += .NumSubfoldersInLastScan
                                    .DurationOfAllScans += .DurationOfLastScan
                                    ' Invalid roots, and requests that are not folder scans, are
                                    ' rolled into the totals and zeroed without adding a
                                    ' performance line.
                                    If Not cPath.IsValid OrElse Not ftRequest.IsFolderScan Then
                                        .NumItemsInLastScan = 0
                                        .NumSubfoldersInLastScan = 0
                                        .DurationOfLastScan = TimeSpan.Zero
                                    Else
                                        ' One line per valid root is added to the completion
                                        ' message, with its item count, short duration and path.
                                        PerformanceMsg &= Environment.NewLine & String.Format("{0:n0} items scanned, duration={1}, for {2}", .NumItemsInLastScan, TimeSpanDisplayShort(.DurationOfLastScan), cPath.Item(False))
                                        ' A warning needs more than 1000 items, a run longer than 5
                                        ' minutes and under 500 items a minute. For example, 3,000
                                        ' items in 10 minutes is 300 a minute and warns. The
                                        ' division cannot be by zero because TotalMinutes is above
                                        ' 5.
                                        If (.NumItemsInLastScan + .NumSubfoldersInLastScan) > 1000 AndAlso .DurationOfLastScan.TotalMinutes > 5 AndAlso ((.NumItemsInLastScan + .NumSubfoldersInLastScan) / .DurationOfLastScan.TotalMinutes) < 500 Then
                                            PerformanceMsg &= Environment.NewLine & String.Format("Machine performance issue: {0:n0} items scanned/minute on {1}", (.NumItemsInLastScan + .NumSubfoldersInLastScan) / .DurationOfLastScan.TotalMinutes, cPath.Item(False))
                                            ' A single slow root raises the whole completion event
                                            ' to Warning.
                                            AlertSeverity = EventSeverity.Warning
                                        End If
                                        .NumItemsInLastScan = 0
                                        .NumSubfoldersInLastScan = 0
                                        .DurationOfLastScan = TimeSpan.Zero
                                    End If
                                End With
                            Next
                        End If
                        If Right(.PrimaryFileName, 1) = "*" Then
                            Dim AlertPath As String = .Subfolder & .PrimaryFileName
                            If .TriggerPathIdx >= 0 Then AlertPath = .ActionPaths(.TriggerPathIdx).RootPath & AlertPath
                            ' The full-scan flag is True only when the subfolder is the root "\",
                            ' matching the start event logged above.
                            cSyncCommon.LogEvent(AlertSeverity, EventCategory.FolderScan,
                                SPI_Msg(iSPI_Completed_Scan) & PerformanceMsg, , AlertPath, (.Subfolder = "\"), MonEvents)
                        ElseIf .PrimaryFileName = "." Then
                            Dim AlertPath As String = .Subfolder & .PrimaryFileName
                            If .TriggerPathIdx >= 0 Then AlertPath = .ActionPaths(.TriggerPathIdx).RootPath & AlertPath
                            cSyncCommon.LogEvent(AlertSeverity, EventCategory.FolderOnlyScan,
                                SPI_Msg(iSPI_Completed_The_Folder_Scan) & PerformanceMsg, , AlertPath, False, MonEvents)
                        End If
                    End If
                    ' This runs only for folder scans that finished without a requeue while the
                    ' status is at or below syncnone.
                    If .IsFolderScan AndAlso Not ReturnToQueue AndAlso cSyncCommon.SyncStatus <= SureSyncEnums.SyncStsTypes.syncnone Then
                        If .PrimaryFileName = "*" Then
                            'If the last one of the ones requested is a full scan, then all scans are complete.
                            If ScanManager.NumFolderScansQueued() = 0 AndAlso CurJobItem.Roots.NumValidPaths = CurJobItem.Roots.RootPathDictionary.Count Then
                                CurJobItem.SaveFullScanStats()
                            End If
                        End If
                        ' This is skipped for the sureback object type. Otherwise it needs no
                        ' pending scans, an empty request queue and an empty delayed request
                        ' queue.
                        If SyncObjType <> SPIEnums.SyncObjectTypes.som_sureback AndAlso (ScanManager.NumPendingScans(False) = 0 AndAlso cQueueMgr.RequestQueueCount = 0 AndAlso cQueueMgr.DelayedRequestQueueCount = 0) Then
                            ' WaitForCompletion is entered only once, and never over a stop
                            ' status. The delayed requests are queued at that moment.
                            If cSyncCommon.SyncStatus <> SureSyncEnums.SyncStsTypes.WaitForCompletion AndAlso cSyncCommon.SyncStatus < SureSyncEnums.SyncStsTypes.StopRequested Then
                                If cSPILog.LogIsActive Then cSPILog.InsertMsg("WaitForCompletion set in ProcessQueue", True, True)
                                cSyncCommon.SyncStatus = SureSyncEnums.SyncStsTypes.WaitForCompletion
                                cQueueMgr.QueueAllDelayedRequests()
                            End If
                            ' SignalWorkIsReady is called whenever the queues are drained, even if
                            ' the status was already WaitForCompletion.
                            Call SignalWorkIsReady()
                        End If
                    End If
                End With
            Catch ex As Exception
                ' Any exception cancels the job with Error status. The Finally block still
                ' checkpoints and releases the work item.
                AssertDebugNotify(ex)
                cSyncWatch.CancelJob(SureSyncEnums.SyncStsTypes.Error)
            Finally
                If Not ftRequest Is Nothing Then
                    ' Only WaitForNotify and WaitForScanNotify requests are checkpointed and
                    ' released here. Requests with other actions keep their work item.
                    If ftRequest.FileAction = FileTaskRequest.ActionRequests.WaitForNotify OrElse ftRequest.FileAction = FileTaskRequest.ActionRequests.WaitForScanNotify Then
                        ' The checkpoint is skipped when stopping, or when the queue manager
                        ' reports the request's queue id still in use.
                        If cSyncCommon.SyncStatus <= SureSyncEnums.SyncStsTypes.WaitForCompletion AndAlso Not cQueueMgr.QIDInUse(ftRequest) Then
                            Call CheckpointRequest(ftRequest, False)
                            If ftRequest.FromQueuedScan Then
                                ' A request that came from a queued scan also reports its
                                ' completion to the scan manager after the checkpoint.
                                ScanManager.ProcessCompletedScan(ftRequest)
                            End If
                        End If
                        If ftRequest.IsFolderScan Then
                            cProgress.IncrementFolderScans()
                        End If
                        ' The journal work item is released and the local reference cleared, so
                        ' the request is not used again in this method.
                        cQueueMgr.ReleaseJrnlWorkItem(ftRequest)
                        ftRequest = Nothing
                    End If
                End If
                ' This pairs with the SPIEnter call at the top of the method.
                cSPI.SPIExit(EnterId)
            End Try
        End Sub

        ' Convert scan/monitor timer expired reasons to string for log messages
        Friend Function DisplayScanReason(ByVal ScanReason As SureSyncEnums.ScanReasons) As String
            ' Each known scan reason maps to log text. Some come from the message table, and the
            ' others are fixed English ending in ". " so they read well when appended to a
            ' message.
            Select Case ScanReason
                Case SureSyncEnums.ScanReasons.MonitorExpired
                    Return SPI_Msg(iSPI_Monitor_Timer_Expired)
                Case SureSyncEnums.ScanReasons.SourceTimerExpired
                    Return SPI_Msg(iSPI_Source_Scan_Timer_Expired)
                Case SureSyncEnums.ScanReasons.AnyScanExpired
                    Return SPI_Msg(iSPI_Any_Scan_Timer_Expired)
                Case SureSyncEnums.ScanReasons.FullScanExpired
                    Return SPI_Msg(iSPI_Full_Scan_Timer_Expired)
                Case SureSyncEnums.ScanReasons.LogChanges
                    Return SPI_Msg(iSPI_Logging_Changes_Immediately)
                Case SureSyncEnums.ScanReasons.ChangedDuringProcessing
                    Return SPI_Msg(iSPI_Changed_During_Processing)
                Case SureSyncEnums.ScanReasons.CheckpointTimerExpired
                    Return SPI_Msg(iSPI_Checkpoint_Scheduled)
                Case SureSyncEnums.ScanReasons.LastEventTimerExpired
                    Return SPI_Msg(iSPI_LastEvent_Timer_Expired)
                Case SureSyncEnums.ScanReasons.Initialize
                    Return SPI_Msg(iSPI_First_Full_Scan_of_Monitor)
                Case SureSyncEnums.ScanReasons.NeedQueue
                    Return SPI_Msg(iSPI_No_Events_Found_in_Log)
                Case SureSyncEnums.ScanReasons.OverDue
                    Return SPI_Msg(iSPI_OverDue_Full_Scan)
                Case SureSyncEnums.ScanReasons.ErrorRetry
                    Return SPI_Msg(iSPI_Error_Retry)
                Case SureSyncEnums.ScanReasons.RequestedScan
                    Return SPI_Msg(4491)
                Case SureSyncEnums.ScanReasons.Planner_Control
                    Return SPI_Msg(iSPI_Full_Scan_Requested_By_SureVerify)
                Case SureSyncEnums.ScanReasons.SourceChecksumTimer
                    Return SPI_Msg(iSPI_Checksum_Timer_Expired)
                Case SureSyncEnums.ScanReasons.RetryTimerExpired
                    Return "File Retry. "
                Case SureSyncEnums.ScanReasons.OpenFileRetryTimerExpired
                    Return "Open File Retry. "
                Case SureSyncEnums.ScanReasons.FileSizeRetryTimerExpired
                    Return "File Size Retry. "
                Case SureSyncEnums.ScanReasons.ResumeTruncateDelete
                    Return "Resume Truncate Delete. "
                Case SureSyncEnums.ScanReasons.FileChangedDuringProcessing
                    Return "File changed during processing. "
                Case SureSyncEnums.ScanReasons.RetryPath
                    Return "Retry Path. "
                Case SureSyncEnums.ScanReasons.BackupThinning
                    Return "Thinning backup roots. "
                Case Else
                    ' Any reason without its own case still shows, as its enum name.
                    Return ScanReason.ToString
            End Select
        End Function

        ''' <summary>
        ''' This overload works from a request's flag bits rather than a single reason value.
        ''' ProcessQueue uses it for scan-start messages.
        ''' </summary>
        Friend Function DisplayScanReason(ByVal ScanFlags As FileTaskRequest.RequestFlags) As String
            ' Only the scan-reason bits are kept, and Select needs an exact match. If two reason
            ' bits are set, for example MonitorExpired plus ErrorRetry, no case matches and "" is
            ' returned.
            ScanFlags = ScanFlags And FileTaskRequest.RequestFlags.AllScanReasons
            Select Case ScanFlags
                Case FileTaskRequest.RequestFlags.AdvOpenFileRetry
                    Return "Advanced Open Retry. "
                Case FileTaskRequest.RequestFlags.MonitorExpired
                    Return SPI_Msg(iSPI_Monitor_Timer_Expired)
                Case FileTaskRequest.RequestFlags.SourceTimerExpired
                    Return SPI_Msg(iSPI_Source_Scan_Timer_Expired)
                Case FileTaskRequest.RequestFlags.FolderTruncateDelete
                    Return "Folder delete. "
                Case FileTaskRequest.RequestFlags.BackupRootThin
                    Return "Backup Root Thin. "
                Case FileTaskRequest.RequestFlags.OverDue
                    Return SPI_Msg(iSPI_OverDue_Full_Scan)
                Case FileTaskRequest.RequestFlags.ChangedDuringProcessing
                    Return "Changed during processing. "
                Case FileTaskRequest.RequestFlags.FileSizeRetryTimerExpired
                    Return "File size retry. "
                Case FileTaskRequest.RequestFlags.AnySourceTimerExpired
                    Return SPI_Msg(iSPI_Any_Scan_Timer_Expired)
                Case FileTaskRequest.RequestFlags.SourceChecksumTimer
                    Return SPI_Msg(iSPI_Checksum_Timer_Expired)
                Case FileTaskRequest.RequestFlags.FullScanExpired
                    Return SPI_Msg(iSPI_Full_Scan_Timer_Expired)
                Case FileTaskRequest.RequestFlags.ErrorRetry
                    Return SPI_Msg(iSPI_Error_Retry)
                Case FileTaskRequest.RequestFlags.RequestedScan
                    Return SPI_Msg(4491)
                Case FileTaskRequest.RequestFlags.ModeChangeScan
                    Return SPI_Msg(iSPI_Logging_Changes_Immediately)
                Case FileTaskRequest.RequestFlags.FolderChangedDuringProcessing
                    Return SPI_Msg(iSPI_Changed_During_Processing)
                Case FileTaskRequest.RequestFlags.OpenFileRetryTimerExpired
                    Return "Open File Retry. "
                Case FileTaskRequest.RequestFlags.LastEventTimerExpired
                    Return SPI_Msg(iSPI_LastEvent_Timer_Expired)
                Case FileTaskRequest.RequestFlags.FolderDelete
                    ' FolderDelete, the flag given to the purge request above, reports the
                    ' first-full-scan message.
                    Return SPI_Msg(iSPI_First_Full_Scan_of_Monitor)
                Case FileTaskRequest.RequestFlags.CheckpointTimerExpired
                    Return SPI_Msg(iSPI_Checkpoint_Scheduled)
                Case FileTaskRequest.RequestFlags.RetryTimerExpired
                    Return "Re-queue. "
                Case FileTaskRequest.RequestFlags.ResumeTruncateDelete
                    Return "Retry. "
                Case FileTaskRequest.RequestFlags.FilesNotReady
                    Return SPI_Msg(iSPI_No_Events_Found_in_Log)
                Case FileTaskRequest.RequestFlags.RetryPath
                    Return "Retry path. "
                Case FileTaskRequest.RequestFlags.FolderModeChange
                    Return SPI_Msg(iSPI_Initializing_Folder_Monitor)
                Case FileTaskRequest.RequestFlags.FolderTruncateDeleteScan
                    Return "Folder Truncate Delete. "
                Case FileTaskRequest.RequestFlags.Planner_Control
                    Return SPI_Msg(iSPI_Full_Scan_Requested_By_SureVerify)
                Case Else
                    ' An empty result means callers that concatenate it add nothing. The
                    ' scan-start message is then just the message-table text.
                    Return ""
            End Select
        End Function

    End Class
End Namespace
