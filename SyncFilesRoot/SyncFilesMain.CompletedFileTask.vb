' Finishes a file task request once its per-path work has run. It fills in missing timestamps,
' reconciles each action path's result with its own exception and with the other paths, and adds
' bytes and item counts to the job, the job set and cProgress. It then settles on one retry time
' for the whole request. ProcessCompletedFileTask makes several passes over ftRequest.ActionPaths:
' first it normalises results, then a main loop tallies statistics, picks retry delays and may
' write JobStatistic rows, and last it logs per-path events and either requeues or rescans the
' request. In ttlRetryTime, SPIBase.DBDateZero means no retry and DBDateSafeMax parks the request.
' Any exception cancels the job through the Catch block.
Option Explicit On
Imports System.Threading
Imports SPIStdBaseLib
Imports SPIStdBaseWLib
Imports SPIStdEnumLib
Imports SPIFileIOShared
Imports SyncCommonLib
Imports SyncSQLDBLib

Namespace SyncFilesRoot
Partial Module SyncFiles

#Region "File Task processing"
    ''' <summary>
    ''' ftRequest is changed in place: its flags, FileAction, retry counters and every path's
    ''' ActionResult and ResultEx can be rewritten before it is rescheduled or closed out.
    ''' CurNodeItemId is read only near the end. It decides whether the request's node item may be
    ''' disposed, and an empty value allows it.
    ''' </summary>
    Friend Sub ProcessCompletedFileTask(ByVal ftRequest As FileTaskRequest, ByVal CurNodeItemId As String)
        Dim MthdRtn As Integer
        ' Becomes True as soon as any path is NoLongerNeeded. It then stays set, so the statistics
        ' rows for later paths record no errors or warnings.
        Dim oneFileToProcess As Boolean
        ' True only for a folder RemoveItem whose invalidated path still reports files in
        ' CopyStats. It makes the retry immediate and exempts the request from the 30-second
        ' minimum applied to protection jobs.
        Dim AllPathsInvalid As Boolean
        Dim OpenFailPathFound As Boolean
        ' Set when the request-level exception has been copied onto paths, so the request
        ' exception can be dropped and the same failure is not logged twice.
        Dim InvPathInPath As Boolean
        Dim ttlBytesRead As Long
        Dim ttlSourceBytesForDelta As Long
        Dim ttlEfficiency As Single
        Dim iErr As Integer
        Dim iWarn As Integer
        ' Records that a failed ModifyItem was turned into CopyFile for this pass. If a retry is
        ' scheduled, FileAction is switched back to ModifyItem before the request is rescanned.
        Dim CopyFileQueued As Boolean = False
        ' OpenRetries and FileRetries start at 1 and are zeroed the first time they are added to
        ' the request's counters. Each counter therefore rises by at most one per completion,
        ' however many paths fail.
        Dim OpenRetries As Integer = 1
        Dim FileRetries As Integer = 1
        ' Set when a path fails with ReadFailure. It makes the request be requeued at once as a
        ' clone that reads without backup-read or delta flags, instead of being rescanned.
        Dim CopyFromReadFail As Boolean = False
        ' Zero means no category has been chosen yet. The final value picks the scan reason passed
        ' to ScanManager.CreateScanFromFileTaskRequest when a retry is scheduled.
        Dim LogEventCat As SPIBase.EventCategory = 0
        Try
            '---------------------------------------------------------------------------------------------------------
            MthdRtn = cSPI.SPIEnter("SyncFiles.ProcessCompletedFileTask", SPIBase.EnterExitTraceLevels.Low)
            '---------------------------------------------------------------------------------------------------------

            Dim ThisJob As JobItem = JobSet(ftRequest.IdxRel, False)
            ' Missing timestamps are filled in a chain: finish falls back to now, start to finish,
            ' queue to start, and journal start to queue. If both finish and start are unset, both
            ' become the current time and ttlSecs comes out as 0.
            If ftRequest.TaskFinishTime < SPIBase.DBDateZero Then
                'Add retry for failed task when Job Complete Dialog was active.  Job was being canceled.  
                ftRequest.TaskFinishTime = Date.UtcNow
            End If
            If ftRequest.TaskStartTime < SPIBase.DBDateZero Then
                ftRequest.TaskStartTime = ftRequest.TaskFinishTime
            End If
            If ftRequest.TaskQueueTime < SPIBase.DBDateZero Then
                ftRequest.TaskQueueTime = ftRequest.TaskStartTime
            End If
            If ftRequest.JrnlStartTime < SPIBase.DBDateZero Then
                ftRequest.JrnlStartTime = ftRequest.TaskQueueTime
            End If

            ' The full request text is logged before any result is rewritten, so the log shows the
            ' results exactly as the workers reported them.
            If cSPI.cSPILog.LogIsActive Then
                cSPI.cSPILog.InsertMsg(ftRequest.ToString, True, True)
            End If
            ' PickupPrevFailedTask is cleared on every completion, so the flag never carries over
            ' into a retry of this request.
            ftRequest.Flags = ftRequest.Flags And Not FileTaskRequest.RequestFlags.PickupPrevFailedTask

            ' ttlSecs stays 0 unless both times are after DBDateZero. For example, a start of
            ' 10:00:00 and a finish of 10:00:12.5 give 12.5, which is passed to event logging and
            ' the statistics rows.
            Dim ttlSecs As Double = 0
            If ftRequest.TaskFinishTime > SPIBase.DBDateZero AndAlso
                    ftRequest.TaskStartTime > SPIBase.DBDateZero Then
                ttlSecs = (ftRequest.TaskFinishTime - ftRequest.TaskStartTime).TotalSeconds
            End If

            If ftRequest.ex IsNot Nothing Then
                ' A lost connection to the communication server marks every path on that same
                ' server that has a defined result. Remote roots get SourceRuleChanged, which
                ' later sets InvalidateForConnectionLoss on the root. Local roots get
                ' SkippedDueToError. Paths on other servers that are still Pending become
                ' SkippedDueToError.
                If ftRequest.ex.EventCategory = SPIBase.EventCategory.ComServerConnection Then

                    'Mark all paths on the same server as invalid so other requests will not fail.  Some of the paths may have less result details.  
                    '  This is handled in SpecialConnectionHandling but we need to run that only for the first path failure to prevent 
                    ' unneeded connection attempts to other downed servers. 
                    'This code will do for other servers what SpecialConnectionHandling didn't do for other failures in the first run. 

                    If cSPI.cSPILog.LogIsActive Then
                        cSPI.cSPILog.InsertMsg("Marking dropped paths for exception: " & vbCrLf & ftRequest.ex.ToString, True, True)
                    End If

                    For Each CP As ActionPath In ftRequest.ActionPaths
                        If CP.ComServerNameUpper = ftRequest.ComServerNameUpper AndAlso CP.ActionResult <> ActionPath.ActionResults.Undefined Then
                            ' Local and remote are told apart by reference identity: the root's
                            ' ComService object is compared with ServiceSet.LocalServiceItem.
                            If ThisJob.Roots.RootPathsByRootIndex(CP.RootIndex).ComService IsNot ServiceSet.LocalServiceItem Then
                                CP.ActionResult = ActionPath.ActionResults.SourceRuleChanged
                            Else
                                CP.ActionResult = ActionPath.ActionResults.SkippedDueToError
                            End If
                            CP.ResultEx = ftRequest.ex.Clone
                            InvPathInPath = True
                        ElseIf CP.ActionResult = ActionPath.ActionResults.Pending Then
                            CP.ActionResult = ActionPath.ActionResults.SkippedDueToError
                        End If
                    Next

                End If
                ' A SyncWatchPathInvalid request exception invalidates every defined path that is
                ' not already InvalidatePath, and gives each path the request exception as its
                ' ResultEx.
                If ftRequest.ex.EventCategory = SPIBase.EventCategory.SyncWatchPathInvalid Then
                    For Each fCP As ActionPath In ftRequest.ActionPaths
                        If fCP.ActionResult <> ActionPath.ActionResults.InvalidatePath AndAlso fCP.ActionResult <> ActionPath.ActionResults.Undefined Then
                            fCP.ActionResult = ActionPath.ActionResults.InvalidatePath
                            fCP.ResultEx = ftRequest.ex.Clone
                            InvPathInPath = True
                        End If
                    Next
                End If
                ' Once the failure lives on the paths, the request exception is cleared. This
                ' skips the request-level event log below and leaves only the per-path events.
                If InvPathInPath Then
                    ftRequest.ex = Nothing
                End If
            End If

            ' If any path is InvalidatePath, all FailedAllRetries paths are promoted to
            ' InvalidatePath as well, so they take the retry branch in the main loop instead of
            ' being treated as final. The Select(True).FirstOrDefault pattern gives False when no
            ' path matches.
            If ftRequest.ActionPaths.Where(Function(a) a IsNot Nothing AndAlso a.ActionResult = ActionPath.ActionResults.InvalidatePath).Select(Function(a) True).FirstOrDefault Then
                For Each rCP As ActionPath In ftRequest.ActionPaths
                    If rCP.ActionResult = ActionPath.ActionResults.FailedAllRetries Then
                        rCP.ActionResult = ActionPath.ActionResults.InvalidatePath
                    End If
                Next
            End If

            ' Both flags are computed once over all paths before the loop. Results rewritten
            ' inside the loop therefore do not change them.
            Dim NoLongerNeededInPath As Boolean = ftRequest.ActionPaths.Where(Function(a) a IsNot Nothing AndAlso a.ActionResult = ActionPath.ActionResults.NoLongerNeeded).Select(Function(a) True).FirstOrDefault
            Dim ResultExInPath As Boolean = ftRequest.ActionPaths.Where(Function(a) a IsNot Nothing AndAlso a.ResultEx IsNot Nothing).Select(Function(a) True).FirstOrDefault

            ' A FailedAllRetries path without an exception gets something to report. If another
            ' path is NoLongerNeeded it follows that path. Otherwise, only when no path in the
            ' request has any exception, a generic error-severity read or write failure is
            ' created, depending on whether it is the source. If some other path already has an
            ' exception, this path is left without one.
            For Each ap As ActionPath In ftRequest.ActionPaths
                If ap.ActionResult = ActionPath.ActionResults.FailedAllRetries AndAlso ap.ResultEx Is Nothing Then
                    If ap.IsSourcePath Then
                        If NoLongerNeededInPath Then
                            ap.ActionResult = ActionPath.ActionResults.NoLongerNeeded
                        ElseIf Not ResultExInPath Then
                            ap.ResultEx = New SPIException _
                                (cSPI, Nothing, 0, "Read failure on source path. ", SPIBase.EventSeverity.Error, SPIBase.EventCategory.General, "")
                        End If
                    Else
                        If NoLongerNeededInPath Then
                            ap.ActionResult = ActionPath.ActionResults.NoLongerNeeded
                        ElseIf Not ResultExInPath Then
                            ap.ResultEx = New SPIException _
                                (cSPI, Nothing, 0, "Write failure on destination path. ", SPIBase.EventSeverity.Error, SPIBase.EventCategory.General, "")
                        End If
                    End If
                End If

                ' A path with a warning or worse but no parent folder id gets the folder id of the
                ' node for the request's subfolder, so its event can be tied to a folder. If no
                ' node is found, the id stays unset.
                If ap.ResultEx IsNot Nothing AndAlso ap.ResultEx.EventSeverity >= SPIBase.EventSeverity.Warning AndAlso ap.ParentFolderId <= 0 Then
                    Dim ProcessNI As NodeItem = ThisJob.FindNodeItemForSubfolder(ftRequest.Subfolder, False, False)
                    If ProcessNI IsNot Nothing Then
                        ap.ParentFolderId = ProcessNI.FolderId
                    End If
                End If

                ' The same local and remote split as for request-level connection failures, now
                ' applied to each path's own ResultEx whatever its current result.
                If ap.ResultEx IsNot Nothing AndAlso ap.ResultEx.EventCategory = SPIBase.EventCategory.ComServerConnection Then
                    If ThisJob.Roots.RootPathsByRootIndex(ap.RootIndex).ComService IsNot ServiceSet.LocalServiceItem Then
                        ap.ActionResult = ActionPath.ActionResults.SourceRuleChanged
                    Else
                        'Local File System Failure errors typically are due to a file name 0r path component being too long
                        'Local paths can be a destination but not as a source
                        'For now, just reporting these as a failure and not invalidating the path.  Will want to generate an alert when 
                        'we set those up.
                        ap.ActionResult = ActionPath.ActionResults.SkippedDueToError
                    End If
                End If
                ' A SourceRuleChanged result caused by a connection error on the local service is
                ' turned into SkippedDueToError, so a local root is never marked for
                ' connection-loss invalidation.
                If ap.ActionResult = ActionPath.ActionResults.SourceRuleChanged AndAlso ap.ResultEx IsNot Nothing AndAlso
                        ap.ResultEx.EventCategory = SPIBase.EventCategory.ComServerConnection AndAlso
                        ThisJob.Roots.RootPathsByRootIndex(ap.RootIndex).ComService Is ServiceSet.LocalServiceItem Then
                    ap.ActionResult = ActionPath.ActionResults.SkippedDueToError
                End If
                ' A path that was no longer needed because its open failed makes all
                ' NoLongerNeeded paths be treated as sharing violations later in the loop. A
                ' protection job with no open retries allowed is granted one, so that retry can
                ' happen.
                If ap.ActionResult = ActionPath.ActionResults.NoLongerNeeded AndAlso ap.ResultEx IsNot Nothing AndAlso ap.ResultEx.EventCategory = SPIBase.EventCategory.OpenFileError Then
                    OpenFailPathFound = True
                    If SyncObjType <> SPIEnums.SyncObjectTypes.SyncFolder AndAlso ftRequest.OpenRetriesAllowed = 0 Then
                        ftRequest.OpenRetriesAllowed = 1
                    End If
                End If

            Next

            ' The request exception is logged once, against the file's relative path. It is
            ' downgraded to InfoNoAlert when the request keeps no history or carries
            ' PrismProtection, so it raises no alert.
            If ftRequest.ex IsNot Nothing Then
                If (ftRequest.Flags And FileTaskRequest.RequestFlags.DontSaveHistory) <> 0 _
                        OrElse (ftRequest.Flags And FileTaskRequest.RequestFlags.PrismProtection) <> 0 Then
                    ftRequest.ex.EventSeverity = SPIBase.EventSeverity.InfoNoAlert
                End If
                cSyncCommon.LogEvent _
                    (ftRequest.ex, "", "", False, 0, ttlSecs, JobSet(ftRequest.IdxRel, False).RelationId, Nothing, Nothing, 0,
                     ftRequest.Subfolder & ftRequest.PrimaryFileName, Nothing)
            End If

            ' Transmitted bytes are added once per request, not once per path, to both the job and
            ' the job set, and then persisted through cProgress.
            ThisJob.BytesTransmitted += ftRequest.BytesTransmitted
            JobSet.BytesTransmitted += ftRequest.BytesTransmitted
            cProgress.SaveBytesTransmitted(JobSet(ftRequest.IdxRel, False))


            ' Retry time shared by all paths. Most branches set it only while it is still
            ' DBDateZero, so the first path to choose a delay usually wins. Parking at
            ' DBDateSafeMax and the NoLongerNeeded open-failure delay overwrite it
            ' unconditionally.
            Dim ttlRetryTime As Date = SPIBase.DBDateZero

            For Each fActionPath As ActionPath In ftRequest.ActionPaths
                ' These per-path counters are reset for every path and feed only that path's
                ' JobStatistic row. The ttlBytesRead, ttlSourceBytesForDelta and ttlEfficiency
                ' values are declared outside the loop and carry over to later paths unless
                ' reassigned.
                Dim curTotalDeletesFiles As Integer = 0
                Dim curAlteredFiles As Integer = 0
                Dim curAddedFiles As Integer = 0
                Dim curReplaceFiles As Integer = 0
                Dim curTotalDeletesFolders As Integer = 0
                Dim curAlteredFolders As Integer = 0
                Dim curAddedFolders As Integer = 0
                Dim curPrevSrcFileSize As Long = 0
                Dim curBytesCopied As Long = 0

                Dim currPath As ActionPath = fActionPath
                Dim RP As RootPathItem = ThisJob.Roots.RootPathsByRootIndex(currPath.RootIndex)


                ' For error-severity failures on a root that is still valid, the code checks
                ' whether the root directory itself has gone. If it has, InvalidateRequested is
                ' set, and later branches then treat the root as invalid. ErrNumber holds a
                ' negated Windows error code, so it is negated back before comparing with
                ' WinAPIs.APIErrors.
                If currPath.ResultEx IsNot Nothing AndAlso currPath.ResultEx.EventSeverity >= SPIBase.EventSeverity.Error Then
                    With RP
                        If .IsValid AndAlso Not .InvalidateRequested Then
                            Select Case CType(-fActionPath.ResultEx.ErrNumber, WinAPIs.APIErrors)
                                Case WinAPIs.APIErrors.FileNotFound, WinAPIs.APIErrors.PathNotFound
                                    ' File or path not found points at the root only for actions
                                    ' that write or add items. For removes, touches and renames a
                                    ' missing file is expected, and the root is left alone.
                                    Select Case ftRequest.FileAction
                                        Case FileTaskRequest.ActionRequests.CopyFile, FileTaskRequest.ActionRequests.ModifyItem,
                                                FileTaskRequest.ActionRequests.AddItemWithAlt, FileTaskRequest.ActionRequests.AddItem,
                                                FileTaskRequest.ActionRequests.AddRootPath, FileTaskRequest.ActionRequests.AddSQLImage,
                                                FileTaskRequest.ActionRequests.SQLRestoreFile
                                            If Not .DirExists(cSPI.SPI_BackslashAtEnd(.Path, "\")) Then
                                                .InvalidateRequested = True
                                            End If
                                    End Select
                                ' Drive, device and network errors trigger the root directory
                                ' check for every file action.
                                Case WinAPIs.APIErrors.InvalidDrive, WinAPIs.APIErrors.NotReady _
                                            , WinAPIs.APIErrors.BadNetPath, WinAPIs.APIErrors.DeviceDoesNotExist _
                                            , WinAPIs.APIErrors.NetNameDeleted, WinAPIs.APIErrors.BadNetName _
                                            , WinAPIs.APIErrors.BadDevice, WinAPIs.APIErrors.ConnectionUnavailable _
                                            , WinAPIs.APIErrors.NoNetOrBadPath, WinAPIs.APIErrors.NoNetwork _
                                            , WinAPIs.APIErrors.NetworkUnreachable
                                    If Not .DirExists(cSPI.SPI_BackslashAtEnd(.Path, "\")) Then
                                        .InvalidateRequested = True
                                    End If
                                Case Else
                                    ' For any other error code, only an IOException message that
                                    ' mentions an I/O device error leads to the directory check.
                                    If currPath.ResultEx.Message.Contains("IOException") _
                                            AndAlso currPath.ResultEx.Message.Contains("I/O device error") Then
                                        If Not .DirExists(cSPI.SPI_BackslashAtEnd(.Path, "\")) Then
                                            .InvalidateRequested = True
                                        End If
                                    End If
                            End Select
                        End If
                    End With
                End If

                ' For SQL protection jobs that add or restore SQL images, every result that would
                ' normally lead to a per-path retry or invalidation is collapsed into
                ' FailedAllRetries. Any exception is downgraded to a warning.
                If CurJobItem IsNot Nothing AndAlso CurJobItem.IsSQLProtectionJob Then
                    If ftRequest.FileAction = FileTaskRequest.ActionRequests.AddSQLImage _
                            OrElse ftRequest.FileAction = FileTaskRequest.ActionRequests.SQLRestoreFile Then
                        If currPath.ActionResult = ActionPath.ActionResults.SharingViolation _
                                OrElse currPath.ActionResult = ActionPath.ActionResults.InvalidatePath _
                                OrElse currPath.ActionResult = ActionPath.ActionResults.NoLongerNeeded _
                                OrElse currPath.ActionResult = ActionPath.ActionResults.SourceRuleChanged _
                                OrElse currPath.ActionResult = ActionPath.ActionResults.SkippedDueToError Then
                            currPath.ActionResult = ActionPath.ActionResults.FailedAllRetries
                            If currPath.ResultEx IsNot Nothing Then
                                currPath.ResultEx.EventSeverity = SPIBase.EventSeverity.Warning
                            End If
                        End If
                    End If
                End If

                ' When any path's open failed, NoLongerNeeded paths are handled as sharing
                ' violations, so they go through open-retry counting instead of the NoLongerNeeded
                ' shortcut.
                If currPath.ActionResult = ActionPath.ActionResults.NoLongerNeeded Then
                    If OpenFailPathFound Then
                        currPath.ActionResult = ActionPath.ActionResults.SharingViolation
                    End If
                End If

                ' Any path opened with backup semantics turns off AllowBackupRead on its root's
                ' volume, whatever the path's result was.
                If (currPath.OpenFlags And SPIFileRequest.SPI_File_Request_Flags.dwFlagsAndAttributes_FILE_FLAG_BACKUP_SEMANTICS) _
                        <> 0 Then
                    RP.Volume.AllowBackupRead = False
                End If

                ' A result message that contains message 6165 makes the path a final failure and
                ' sets the overall sync status to Error.
                If currPath.ResultEx IsNot Nothing Then
                    If currPath.ResultEx.Message.Contains(SPI_Msg(6165)) Then
                        currPath.ActionResult = ActionPath.ActionResults.FailedAllRetries
                        cSyncCommon.SyncStatus = SureSyncEnums.SyncStsTypes.Error
                    End If
                End If

                ' For copies whose source ended in SourceRuleChanged, destination failures are not
                ' reported on their own. Their exceptions are cleared and every defined
                ' destination is marked FailedAllRetries, so the failure is attributed to the
                ' source.
                If (ftRequest.IsCopyAction AndAlso ftRequest.ActionPaths(ftRequest.SourcePathIdx).ActionResult =
                        ActionPath.ActionResults.SourceRuleChanged AndAlso Not currPath.IsSourcePath) Then
                    currPath.ResultEx = Nothing
                    If currPath.ActionResult <> ActionPath.ActionResults.Undefined Then
                        currPath.ActionResult = ActionPath.ActionResults.FailedAllRetries
                    End If
                End If

                If currPath.ActionResult = ActionPath.ActionResults.SourceRuleChanged Then
                    RP.InvalidateForConnectionLoss = True 'Will cause files with this path to be retried by ResetActionForRetry
                End If


                If currPath.ResultEx IsNot Nothing Then 'Post completion task for paths that require it
                    ' Because AndAlso binds tighter than OrElse, this test passes for any
                    ' FailedAllRetries path, or for an InvalidatePath path whose category is
                    ' MissingStream.
                    If (currPath.ActionResult = ActionPath.ActionResults.FailedAllRetries) _
                            OrElse (currPath.ActionResult = ActionPath.ActionResults.InvalidatePath) _
                            AndAlso currPath.ResultEx.EventCategory = SPIBase.EventCategory.MissingStream Then
                        ' Stream errors turn both this path and the source path into sharing
                        ' violations, so the request takes the open-retry route. Negated codes -5
                        ' and -32 do the same only for destination paths outside the DST category;
                        ' the existing note explains the DST exception.
                        If currPath.ResultEx.EventCategory = SPIBase.EventCategory.MissingStream _
                                OrElse (currPath.ResultEx.EventCategory = SPIBase.EventCategory.StreamError AndAlso
                                        currPath.ResultEx.ErrNumber = -32) _
                                Then
                            currPath.ActionResult = ActionPath.ActionResults.SharingViolation
                            If ftRequest.SourcePathIdx >= 0 Then
                                ftRequest.ActionPaths(ftRequest.SourcePathIdx).ActionResult =
                                    ActionPath.ActionResults.SharingViolation
                            End If
                        ElseIf currPath.ResultEx.ErrNumber = -5 _
                            OrElse currPath.ResultEx.ErrNumber = -32 Then
                            ' For DST Storage change we don't want to invalidate the path as we are going to request an item add after
                            '   change and it never needs the source file to setup the archive.  
                            If currPath.ResultEx.EventCategory <> SPIBase.EventCategory.DST _
                                    AndAlso Not currPath.IsSourcePath Then
                                currPath.ActionResult = ActionPath.ActionResults.SharingViolation
                                If ftRequest.SourcePathIdx >= 0 Then
                                    ftRequest.ActionPaths(ftRequest.SourcePathIdx).ActionResult =
                                        ActionPath.ActionResults.SharingViolation
                                End If
                            End If
                        End If
                    End If
                End If

                ' Item counts, delete limits and byte statistics are tallied only when the request
                ' keeps history. Every other FileAction must appear here, because Case Else throws
                ' and the outer Catch then cancels the job.
                If (ftRequest.Flags And FileTaskRequest.RequestFlags.DontSaveHistory) = 0 Then
                    Select Case ftRequest.FileAction
                        ' RemoveFolderSQL and SQLRestoreFile tally nothing here. The empty cases
                        ' only keep them away from Case Else.
                        Case FileTaskRequest.ActionRequests.RemoveFolderSQL
                        Case FileTaskRequest.ActionRequests.SQLRestoreFile

                        ' A folder remove with CopyStats counts its folders and files even when
                        ' the path did not succeed. Any other successful remove counts one item
                        ' and is the only case that increments ThisJob.NumFilesDeleted, which the
                        ' delete limits test.
                        Case FileTaskRequest.ActionRequests.RemoveItem
                            If currPath.ActionResult = ActionPath.ActionResults.Success _
                                    OrElse (Not currPath.CopyStats Is Nothing AndAlso ftRequest.IsFolder) Then
                                If Not currPath.CopyStats Is Nothing AndAlso ftRequest.IsFolder Then
                                    curTotalDeletesFolders += currPath.CopyStats.NumFolders
                                    cProgress.IncrementDeleted(True, currPath.CopyStats.NumFolders)

                                    curTotalDeletesFiles += currPath.CopyStats.NumFiles
                                    cProgress.IncrementDeleted(False, currPath.CopyStats.NumFiles)
                                Else
                                    ThisJob.NumFilesDeleted += 1
                                    cProgress.IncrementDeleted(ftRequest.IsFolder, 1)
                                    If ftRequest.IsFolder Then
                                        curTotalDeletesFolders = 1
                                    Else
                                        curTotalDeletesFiles = 1
                                    End If
                                End If
                                ' Deleted bytes come from the file size recorded when the item was
                                ' opened. They are added to this path, the job and the job set.
                                currPath.BytesDeleted = currPath.SuperOpenParams.CurFileSize
                                JobSet.BytesDeleted += currPath.BytesDeleted
                                ThisJob.BytesDeleted += currPath.BytesDeleted
                                ' Once the job's deletes reach MaxDelCancel, a severe event is
                                ' logged, the job is cancelled and the method returns at once.
                                ' Remaining paths, history and rescheduling are skipped, although
                                ' the Finally still runs. For example, with a limit of 100 the
                                ' 100th counted delete cancels the job.
                                If ThisJob.MaxDelCancel > 0 AndAlso ThisJob.NumFilesDeleted >= ThisJob.MaxDelCancel Then
                                    cSyncCommon.LogEvent _
                                        (SPIBase.EventSeverity.ErrorSevere, SPIBase.EventCategory.MaxDeletesAbort,
                                         SPI_Msg(3474), Nothing, ftRequest.FullPath(currPath.IdxPath, False),
                                         False, RP.ComService.DisplayName(False), False, 0,
                                         ttlSecs, ThisJob.RelationId, False, True,
                                         Nothing, RP.RootPathId, currPath.ParentFolderId,
                                         ftRequest.FullPath(currPath.IdxPath, False), MFTEnums.AlertFilter_FilterTypes.JobAbort)
                                    cSyncWatch.CancelJob(SureSyncEnums.SyncStsTypes.Error)

                                    Return
                                Else
                                    ' Because the test is >= rather than =, a warning is logged on
                                    ' every counted delete from MaxDelWarning onward. With a
                                    ' warning limit of 50, deletes 50, 51, 52 and so on each log
                                    ' one.
                                    If ThisJob.MaxDelWarning > 0 AndAlso ThisJob.NumFilesDeleted >= ThisJob.MaxDelWarning Then
                                        cSyncCommon.LogEvent _
                                            (SPIBase.EventSeverity.Error, SPIBase.EventCategory.MaxDeletesAbort,
                                             String.Format(SPI_Msg(4802), ThisJob.NumFilesDeleted) _
                                             & SPI_Msg(4803), Nothing, ftRequest.FullPath(currPath.IdxPath, False),
                                             False, RP.ComService.DisplayName(False), False, 0,
                                             ttlSecs, ThisJob.RelationId, False, True,
                                             Nothing, RP.RootPathId, currPath.ParentFolderId,
                                             ftRequest.FullPath(currPath.IdxPath, False), MFTEnums.AlertFilter_FilterTypes.JobWarning)
                                    End If
                                End If

                            End If
                        ' Touches and renames count as altered only on successful destination
                        ' paths. An existing exception gets an explanatory message appended: a
                        ' folder security problem first, otherwise a folder modify-time note. That
                        ' note is plain on a job's first use and raised to a warning later.
                        Case FileTaskRequest.ActionRequests.TouchItem, FileTaskRequest.ActionRequests.RenameFile
                            If (currPath.ActionResult = ActionPath.ActionResults.Success) AndAlso Not currPath.IsSourcePath Then
                                cProgress.IncrementAltered(ftRequest.IsFolder)
                                If ftRequest.IsFolder Then
                                    curAlteredFolders = 1
                                Else
                                    curAlteredFiles = 1
                                End If
                                If currPath.ResultEx IsNot Nothing Then
                                    If (currPath.FileHistFlags And SPIEnums.FileHistFlags.stsFileHist_FolderSecProb) <> 0 Then
                                        currPath.ResultEx.AddMessage(SPI_Msg(6166))
                                    ElseIf (currPath.FileHistFlags And SPIEnums.FileHistFlags.stsFileHist_FolderModifyTimeSet) _
                                            <> 0 AndAlso Not ftRequest.IsFolder Then
                                        If ThisJob.FirstUse Then
                                            currPath.ResultEx.AddMessage(SPI_Msg(6167))
                                        Else
                                            currPath.ResultEx.AddMessage(SPI_Msg(6168))
                                            currPath.ResultEx.EventSeverity = SPIBase.EventSeverity.Warning
                                        End If
                                    End If
                                End If
                            ElseIf ftRequest.FileAction = FileTaskRequest.ActionRequests.RenameFile AndAlso
                                currPath.ActionResult <> ActionPath.ActionResults.Success AndAlso
                                currPath.ActionResult <> ActionPath.ActionResults.SharingViolation AndAlso
                                currPath.ResultEx IsNot Nothing Then
                                cSPI.cSPILog.InsertMsg(
                                    "Clearing rename error since it will be retried on each path as a modify event. ", True, True)
                                currPath.ResultEx = Nothing
                            End If
                        ' Copy-type actions first run ProcessCompletedFileCopy for this path. The
                        ' source path then adds its CopyStats.BytesCopied to the job and job-set
                        ' source byte totals.
                        Case FileTaskRequest.ActionRequests.CopyFile, FileTaskRequest.ActionRequests.ModifyItem _
                                , FileTaskRequest.ActionRequests.AddItemWithAlt
                            ProcessCompletedFileCopy(ftRequest, fActionPath)
                            If currPath.IsSourcePath Then
                                If Not currPath.CopyStats Is Nothing Then
                                    curPrevSrcFileSize = currPath.CopyStats.BytesCopied
                                    ThisJob.SourceBytes += currPath.CopyStats.BytesCopied
                                    JobSet.SourceBytes += currPath.CopyStats.BytesCopied
                                End If
                            Else
                                ' On a successful destination, folders reported by CopyStats are
                                ' counted as added. A folder request with no such count counts
                                ' itself once. A file counts as replaced when the destination had
                                ' a last write time and the root is not an archive root, and as
                                ' added otherwise.
                                If currPath.ActionResult = ActionPath.ActionResults.Success Then
                                    If Not currPath.CopyStats Is Nothing AndAlso currPath.CopyStats.NumFolders > 0 Then
                                        curAddedFolders += currPath.CopyStats.NumFolders
                                        cProgress.IncrementAdded(True, currPath.CopyStats.NumFolders)
                                    End If
                                    If ftRequest.IsFolder Then
                                        ' The empty branch is taken when CopyStats already counted
                                        ' the folders above, so the folder is not counted a second
                                        ' time.
                                        If Not currPath.CopyStats Is Nothing AndAlso currPath.CopyStats.NumFolders <> 0 Then
                                        Else
                                            curAddedFolders += 1
                                            cProgress.IncrementAdded(ftRequest.IsFolder, 1)
                                        End If
                                    Else
                                        If currPath.SuperOpenParams.CurLastWriteTime <> 0 _
                                                AndAlso Not RP.IsArchiveRoot Then
                                            curReplaceFiles = 1
                                            cProgress.IncrementReplaced()
                                        Else
                                            curAddedFiles = 1
                                            cProgress.IncrementAdded(ftRequest.IsFolder, 1)
                                        End If
                                    End If

                                    If currPath.ResultEx IsNot Nothing Then
                                        If (currPath.FileHistFlags And SPIEnums.FileHistFlags.stsFileHist_FolderSecProb) _
                                                <> 0 Then
                                            currPath.ResultEx.AddMessage(SPI_Msg(6166))
                                        ElseIf (currPath.FileHistFlags And
                                                SPIEnums.FileHistFlags.stsFileHist_FolderModifyTimeSet) _
                                                <> 0 Then
                                            If ThisJob.FirstUse Then
                                                currPath.ResultEx.AddMessage(SPI_Msg(6167))
                                            Else
                                                currPath.ResultEx.AddMessage(SPI_Msg(6168))
                                                currPath.ResultEx.EventSeverity = SPIBase.EventSeverity.Warning
                                            End If
                                        End If
                                    End If
                                End If
                                ' The statistics row's SourceBytes prefers the source path's
                                ' copied byte count and falls back to this destination's own
                                ' count.
                                If ftRequest.SourcePathIdx >= 0 AndAlso ftRequest.ActionPaths(ftRequest.SourcePathIdx).CopyStats IsNot Nothing Then
                                    curPrevSrcFileSize = ftRequest.ActionPaths(ftRequest.SourcePathIdx).CopyStats.BytesCopied
                                ElseIf Not currPath.CopyStats Is Nothing Then
                                    curPrevSrcFileSize = currPath.CopyStats.BytesCopied
                                End If
                                ' Copied bytes go to step progress. Delta and local-delta bytes go
                                ' to both the job and the job set. DeltaModeBytes grows only when
                                ' the path was opened with the delta flag.
                                If Not currPath.CopyStats Is Nothing Then
                                    curBytesCopied = currPath.CopyStats.BytesCopied
                                    cProgress.IncrementStepBytesCopied(curBytesCopied, ThisJob)
                                    ThisJob.SourceBytesForDelta += currPath.CopyStats.DeltaBytes
                                    ThisJob.LocalDeltaBytes += currPath.CopyStats.BytesFromLocal
                                    JobSet.SourceBytesForDelta += currPath.CopyStats.DeltaBytes
                                    JobSet.LocalDeltaBytes += currPath.CopyStats.BytesFromLocal
                                    If (currPath.OpenFlags And SPIFileRequest.SPI_File_Request_Flags.SPIWin32_dwFlagsAndAttributes_SPIFileFlagUseDeltas) _
                                        <> 0 Then
                                        ThisJob.DeltaModeBytes += currPath.CopyStats.BytesCopied
                                        JobSet.DeltaModeBytes += currPath.CopyStats.BytesCopied
                                    End If
                                End If
                            End If

                            ' A failed ModifyItem becomes CopyFile, with CopyFileQueued set.
                            ' FileAction changes while the loop is still running, but later paths
                            ' land in this same Case either way.
                            If currPath.ActionResult = ActionPath.ActionResults.FailedAllRetries OrElse currPath.ActionResult =
                                ActionPath.ActionResults.SourceRuleChanged OrElse currPath.ActionResult =
                                ActionPath.ActionResults.SkippedDueToError Then
                                If ftRequest.FileAction = FileTaskRequest.ActionRequests.ModifyItem Then
                                    ftRequest.FileAction = FileTaskRequest.ActionRequests.CopyFile
                                    CopyFileQueued = True
                                End If
                            End If

                        ' Removing a subfolder counts one deleted item per successful destination.
                        ' It is not checked against the delete limits.
                        Case FileTaskRequest.ActionRequests.RemoveSubfolder
                            If currPath.ActionResult = ActionPath.ActionResults.Success AndAlso Not currPath.IsSourcePath Then
                                currPath.BytesDeleted = currPath.SuperOpenParams.CurFileSize
                                ThisJob.NumFilesDeleted += 1
                                JobSet.BytesDeleted += currPath.BytesDeleted
                                ThisJob.BytesDeleted += currPath.BytesDeleted
                                cProgress.IncrementDeleted(ftRequest.IsFolder, 1)
                                If ftRequest.IsFolder Then
                                    curTotalDeletesFolders = 1
                                Else
                                    curTotalDeletesFiles = 1
                                End If
                            End If
                        Case FileTaskRequest.ActionRequests.ModifyItemForceMirror
                            If currPath.ActionResult = ActionPath.ActionResults.Success AndAlso Not currPath.IsSourcePath Then
                                cProgress.IncrementAltered(ftRequest.IsFolder)
                                If ftRequest.IsFolder Then
                                    curAlteredFolders = 1
                                Else
                                    curAlteredFiles = 1
                                End If
                            End If
                        ' Successful SQL image paths count as added when they are a non-database
                        ' source, or a destination that is not a SQL database. A failed log backup
                        ' sets ForceFullSQLBackup on the job set; the existing note describes its
                        ' effect.
                        Case FileTaskRequest.ActionRequests.AddSQLImage
                            Dim ActionSucceeded As Boolean = (currPath.ActionResult = ActionPath.ActionResults.Success)
                            If ActionSucceeded Then
                                If currPath.IsSourcePath AndAlso Not currPath.IsSQLDb Then
                                    cProgress.IncrementAdded(False, 1)
                                    curAddedFiles += 1
                                ElseIf (currPath.IsSourcePath OrElse Not currPath.IsSQLDb) AndAlso Not currPath.IsSourcePath Then
                                    cProgress.IncrementAdded(False, 1)
                                    curAddedFiles += 1
                                End If
                            Else
                                If currPath.SQLBackupFileType = SPIEnums.SQLServerTypes.LogBackup Then
                                    'full db backup, complete all frozen transactions 
                                    'insert full backup complete event for each transaction in the job. It will force a full backup on the first run after 
                                    'the current transaction is complete. 
                                    JobSet.ForceFullSQLBackup = True
                                End If
                            End If
                        Case Else
                            ' The throw is caught by the outer Catch, which cancels the job with
                            ' missingDataError.
                            Throw New ApplicationException("Unexpected FileAction")
                    End Select
                End If
                ' Retry handling for invalidated paths is decided only while no retry time has
                ' been chosen yet in this completion.
                If currPath.ActionResult = ActionPath.ActionResults.InvalidatePath Then
                    If ttlRetryTime = SPIBase.DBDateZero Then
                        AllPathsInvalid = ftRequest.IsFolder AndAlso ftRequest.FileAction = FileTaskRequest.ActionRequests.RemoveItem _
                            AndAlso Not currPath.CopyStats Is Nothing AndAlso currPath.CopyStats.NumFiles <> 0
                        ' Transactional-stream errors on folders keep retrying by opening while
                        ' the job is a SyncFolder job, fewer than 3 attempts have been made, or
                        ' the node, keyed by node id plus the upper-case name and a backslash, is
                        ' still in use.
                        Dim pathOpenRetryNeeded = (Not currPath.ResultEx Is Nothing) AndAlso
                           currPath.ResultEx.EventCategory = SPIBase.EventCategory.TransactStream AndAlso ftRequest.IsFolder AndAlso
                            (SyncObjType = SPIEnums.SyncObjectTypes.SyncFolder OrElse ftRequest.FileRetriesAttempted < 3 OrElse
                             cQueueMgr.NodeInUse(ftRequest.NodeItemId & ftRequest.PrimaryFileName.ToUpperInvariant & "\", True))
                        Dim PathRetriesExceeded As Boolean = False
                        ' When the file retry budget is spent and no stream retry is pending, the
                        ' path becomes a final error-severity failure prefixed with message 4304.
                        ' An exception is created if it had none. Path-invalid request failures
                        ' and the folder-remove AllPathsInvalid case are exempt.
                        If Not AllPathsInvalid AndAlso
                               (currPath.ResultEx Is Nothing OrElse
                               currPath.ResultEx.EventCategory <> SPIBase.EventCategory.SyncWatchPathInvalid) _
                               AndAlso ftRequest.FileRetriesAttempted >= ftRequest.FileRetriesAllowed AndAlso Not pathOpenRetryNeeded Then
                            If currPath.ResultEx Is Nothing OrElse
                                currPath.ResultEx.EventCategory <> SPIBase.EventCategory.NtfsEfsError OrElse
                               ftRequest.FileRetriesAttempted >= 20 OrElse SyncObjType <> SPIEnums.SyncObjectTypes.SyncFolder Then
                                'keep retrying on encrypt errors until cleared up so path is invalidated when the file is 
                                ' successfully encrypted.  
                                currPath.ActionResult = ActionPath.ActionResults.FailedAllRetries
                                If currPath.ResultEx Is Nothing Then
                                    currPath.ResultEx = New SPIException(cSPI, "", 0)
                                    currPath.ResultEx.EventSeverity = SPIBase.EventSeverity.Error
                                ElseIf currPath.ResultEx.EventSeverity < SPIBase.EventSeverity.Error Then
                                    currPath.ResultEx.EventSeverity = SPIBase.EventSeverity.Error
                                End If
                                currPath.ResultEx.AddMessagePrefix(SPI_Msg(4304))
                                PathRetriesExceeded = True
                            End If
                        End If

                        If Not PathRetriesExceeded Then
                            ' Once AttemptFailed is chosen it is kept. Otherwise each retried path
                            ' overwrites the category with its own, and SyncWatchComError is the
                            ' default.
                            If Not currPath.ResultEx Is Nothing AndAlso LogEventCat <> SPIBase.EventCategory.AttemptFailed Then
                                LogEventCat = currPath.ResultEx.EventCategory
                            End If
                            If LogEventCat = 0 Then
                                LogEventCat = SPIBase.EventCategory.SyncWatchComError
                            End If

                            ' On a valid root, AllPathsInvalid retries immediately under
                            ' MinimumPathReached. Otherwise one file retry is counted and the
                            ' retry is set FileRetryDelay seconds ahead; for example, a delay of
                            ' 60 gives now plus one minute.
                            If RP.IsValid Then
                                If ttlRetryTime = SPIBase.DBDateZero Then
                                    If AllPathsInvalid Then
                                        ttlRetryTime = Date.UtcNow
                                        LogEventCat = SPIBase.EventCategory.MinimumPathReached
                                    Else
                                        'this retry will occur when the current path is invalid but other paths completed successfully 
                                        'OR At least one path is invalid and at least one is open and deferred timeout (open issue other than sharing or path not found)
                                        ftRequest.FileRetriesAttempted += FileRetries
                                        FileRetries = 0
                                        ttlRetryTime = Date.UtcNow.AddSeconds(ftRequest.FileRetryDelay)
                                        If currPath.ResultEx IsNot Nothing AndAlso currPath.ResultEx.EventCategory = SPIBase.EventCategory.ReadFailure Then
                                            CopyFromReadFail = True
                                            'this will copy the source from the destinations when possible
                                        End If
                                        ' Persistent transactional-stream retries back off: from
                                        ' 20 through 44 attempts the wait is 30 minutes, and
                                        ' beyond 44 it is two hours. Exactly at the 20th attempt a
                                        ' SyncWatch warning event is logged.
                                        If pathOpenRetryNeeded AndAlso ftRequest.FileRetriesAttempted >= 20 Then
                                            If ftRequest.FileRetriesAttempted > 44 Then
                                                ttlRetryTime = Date.UtcNow.AddHours(2)
                                            Else
                                                ttlRetryTime = Date.UtcNow.AddMinutes(30)
                                            End If
                                            'log an alert on the 20th retry.  
                                            If ftRequest.FileRetriesAttempted = 20 Then
                                                cSPI.SPI_ErrAttach _
                                                    (0, "", False, -1, False, 0, SPIBase.EventCategory.Undefined,
                                                     currPath.ResultEx, "")
                                                cSyncCommon.LogEvent(
                                                    SPIBase.EventSeverity.Warning,
                                                    SPIBase.EventCategory.TransactStream, SPI_Msg(6709),
                                                    Nothing, ftRequest.FullPath(currPath.IdxPath, False), False, currPath.ComServerName, False, 0,
                                                    ttlSecs, JobSet(ftRequest.IdxRel, False).RelationId, False, True,
                                                    Nothing, RP.RootPathId, currPath.ParentFolderId,
                                                    "[" & currPath.ComServerName & "]" & ftRequest.FullPath(currPath.IdxPath, False),
                                                    MFTEnums.AlertFilter_FilterTypes.SyncWatch)
                                            End If
                                        End If
                                    End If
                                End If
                            Else
                                ' An invalid root parks the request at DBDateSafeMax. Scans parked
                                ' there are moved to the current time by the NodeInUseConflicts
                                ' release at the end of this method.
                                ttlRetryTime = SPIBase.DBDateSafeMax
                            End If
                        End If
                    End If
                ElseIf currPath.ActionResult = ActionPath.ActionResults.SharingViolation AndAlso currPath.IsSourcePath AndAlso
                     Not currPath.ResultEx Is Nothing Then
                    ' Source sharing violations count one open retry per completion. Outside
                    ' SyncFolder jobs, going past OpenRetriesAllowed ends the path as a parked
                    ' warning-level failure with messages 4305 and 6710 prefixed.
                    If RP.IsValid Then
                        LogEventCat = SPIBase.EventCategory.StreamError
                        ftRequest.OpenRetriesAttempted += OpenRetries
                        OpenRetries = 0

                        If ftRequest.OpenRetriesAttempted > ftRequest.OpenRetriesAllowed AndAlso SyncObjType <> SPIEnums.SyncObjectTypes.SyncFolder Then
                            currPath.ActionResult = ActionPath.ActionResults.FailedAllRetries
                            currPath.ResultEx.AddMessagePrefix(SPI_Msg(4305) & SPI_Msg(6710))
                            currPath.ResultEx.EventSeverity = SPIBase.EventSeverity.Warning
                            ttlRetryTime = SPIBase.DBDateSafeMax
                        Else
                            ' In SyncFolder jobs whose rule has the RuleChange flag, the path's
                            ' open flags get the rule-change override bit, plus the all-files bit
                            ' when RuleChgAllPaths is set. This happens only if neither override
                            ' bit was present, so it occurs once. The warning is logged only when
                            ' the sync status is already RuleChanged or the job is cancelling with
                            ' an error.
                            Dim rProc As RuleItem = ThisJob.Rules.FindRuleForRuleNumber(ftRequest.RuleNum)
                            'If rulenumber is not saved this rule could now be Nothing but still fire a roleChanged condition 
                            If rProc IsNot Nothing AndAlso (rProc.Flags And SPIEnums.RuleFlags.RuleChange) _
                                            <> 0 AndAlso SyncObjType = SPIEnums.SyncObjectTypes.SyncFolder AndAlso
                                            (currPath.SuperOpenParams.Flags And SPIFileRequest2.SPI_File_Request_Flags2.SPIWin_Req2_dwFlags3_AllowRuleChangeOverRide) = 0 AndAlso
                                            (currPath.OpenFlags And SPIFileRequest.SPI_File_Request_Flags.SPIWin32_dwCreationDisposition_AllowRuleChangeOverride) = 0 Then
                                ' Set the override option if this flag is set and set the path back to processing when started again. 
                                currPath.SuperOpenParams.Flags = currPath.SuperOpenParams.Flags Or SPIFileRequest2.SPI_File_Request_Flags2.SPIWin_Req2_dwFlags3_AllowRuleChangeOverRide
                                If (rProc.Flags And SPIEnums.RuleFlags.RuleChgAllPaths) <> 0 Then
                                    currPath.SuperOpenParams.Flags = currPath.SuperOpenParams.Flags Or SPIFileRequest2.SPI_File_Request_Flags2.SPIWin_Req2_dwFlags3_AllowChangeForAllFiles
                                End If

                                If cSyncCommon.SyncStatus = SureSyncEnums.SyncStsTypes.RuleChanged OrElse IsJobCanceling(SureSyncEnums.SyncStsTypes.[Error]) Then
                                    cSyncCommon.LogEvent _
                                                (SPIBase.EventSeverity.Warning, SPIBase.EventCategory.StreamError,
                                                 SPI_Msg(4509) _
                                                 & String.Format(SPI_Msg(4804), SyncObjTypeName),
                                                 Nothing, ftRequest.FullPath(currPath.IdxPath, False),
                                                 False, RP.ComService.DisplayName(False), False, 0,
                                                 ttlSecs, JobSet(ftRequest.IdxRel, False).RelationId, False, True,
                                                 RP.RootPathId, Nothing, currPath.ParentFolderId,
                                                 "[" & currPath.ComServerName & "]" & ftRequest.FullPath(currPath.IdxPath, False),
                                                 MFTEnums.AlertFilter_FilterTypes.SyncWatch)
                                End If
                            ElseIf (ftRequest.OpenRetriesAllowed > 0 AndAlso ftRequest.OpenRetriesAttempted =
                                    ftRequest.OpenRetriesAllowed) _
                                    OrElse (ftRequest.OpenRetriesAllowed = 0 AndAlso ftRequest.OpenRetriesAttempted =
                                            10) Then
                                ' The event stays a warning for protection jobs. SyncFolder jobs
                                ' and PrismProtection requests log it as InfoNoAlert.
                                Dim rSev As SPIBase.EventSeverity = SPIBase.EventSeverity.Warning
                                If SyncObjType = SPIEnums.SyncObjectTypes.SyncFolder OrElse
                                        (ftRequest.Flags And FileTaskRequest.RequestFlags.PrismProtection) _
                                        <> 0 Then
                                    rSev = SPIBase.EventSeverity.InfoNoAlert
                                End If
                                cSyncCommon.LogEvent _
                                    (rSev,
                                     SPIBase.EventCategory.StreamError,
                                     String.Format(SPI_Msg(4511),
                                                   ftRequest.OpenRetriesAttempted) _
                                                   & SPI_Msg(4512), Nothing, ftRequest.FullPath(currPath.IdxPath, False),
                                     False, RP.ComService.DisplayName(False), False, 0,
                                     ttlSecs, JobSet(ftRequest.IdxRel, False).RelationId, False, True,
                                     RP.RootPathId, Nothing, currPath.ParentFolderId,
                                     "[" & currPath.ComServerName & "]" & ftRequest.FullPath(currPath.IdxPath, False),
                                     MFTEnums.AlertFilter_FilterTypes.SyncWatch)
                            End If
                        End If
                        ' The default open retry is OpenRetryDelay seconds ahead. A SyncFolder job
                        ' that has used its allowance with a delay under 300 seconds waits 3
                        ' minutes instead; for example, 5 of 5 attempts with a 20-second delay
                        ' gives now plus 3 minutes.
                        If ttlRetryTime = SPIBase.DBDateZero Then
                            ttlRetryTime = Date.UtcNow.AddSeconds(ftRequest.OpenRetryDelay)
                            If SyncObjType = SPIEnums.SyncObjectTypes.SyncFolder Then
                                If ftRequest.OpenRetriesAttempted >= ftRequest.OpenRetriesAllowed _
                                    AndAlso ftRequest.OpenRetriesAttempted > 0 AndAlso ftRequest.OpenRetryDelay < 300 Then
                                    ttlRetryTime = Date.UtcNow.AddMinutes(3)
                                End If
                            End If
                        End If
                    Else
                        ttlRetryTime = SPIBase.DBDateSafeMax
                    End If
                ElseIf currPath.ActionResult = ActionPath.ActionResults.SharingViolation AndAlso Not currPath.IsSourcePath AndAlso
                        currPath.ResultEx IsNot Nothing Then
                    ' Destination sharing violations follow the same counting as the source
                    ' branch. The parked failure applies only outside SyncFolder jobs, and the
                    ' SyncFolder fallback wait here is 5 minutes.
                    If RP.IsValid Then
                        ftRequest.OpenRetriesAttempted += OpenRetries
                        OpenRetries = 0
                        LogEventCat = SPIBase.EventCategory.StreamError

                        If ftRequest.OpenRetriesAttempted > ftRequest.OpenRetriesAllowed AndAlso
                            SyncObjType <> SPIEnums.SyncObjectTypes.SyncFolder Then
                            currPath.ActionResult = ActionPath.ActionResults.FailedAllRetries
                            currPath.ResultEx.AddMessagePrefix(SPI_Msg(4305) & SPI_Msg(6710))
                            currPath.ResultEx.EventSeverity = SPIBase.EventSeverity.Warning
                            ttlRetryTime = SPIBase.DBDateSafeMax
                        ElseIf ttlRetryTime = SPIBase.DBDateZero Then

                            ' Only the first open retry of a SyncFolder copy logs an informational
                            ' event about the destination being in use. Later attempts retry
                            ' silently.
                            If ftRequest.OpenRetriesAttempted = 1 AndAlso ftRequest.IsCopyAction AndAlso
                                            SyncObjType = SPIEnums.SyncObjectTypes.SyncFolder Then
                                Dim rSev As SPIBase.EventSeverity = SPIBase.EventSeverity.Warning
                                If SyncObjType = SPIEnums.SyncObjectTypes.SyncFolder OrElse
                                        (ftRequest.Flags And FileTaskRequest.RequestFlags.PrismProtection) _
                                        <> 0 Then
                                    rSev = SPIBase.EventSeverity.InfoNoAlert
                                End If
                                cSPI.SPI_ErrClear()
                                cSyncCommon.LogEvent _
                                    (rSev,
                                     SPIBase.EventCategory.StreamError,
                                     SPI_Msg(4513) & SPI_Msg(4514),
                                     Nothing, ftRequest.FullPath(currPath.IdxPath, False),
                                     False, RP.ComService.DisplayName(False), False, 0,
                                     ttlSecs, JobSet(ftRequest.IdxRel, False).RelationId, False, True,
                                     RP.RootPathId, Nothing, currPath.ParentFolderId,
                                     "[" & currPath.ComServerName & "]" & ftRequest.FullPath(currPath.IdxPath, False),
                                     MFTEnums.AlertFilter_FilterTypes.SyncWatch)
                            End If
                            ttlRetryTime = Date.UtcNow.AddSeconds(ftRequest.OpenRetryDelay)
                            If SyncObjType = SPIEnums.SyncObjectTypes.SyncFolder Then
                                If ftRequest.OpenRetriesAttempted >= ftRequest.OpenRetriesAllowed _
                                    AndAlso ftRequest.OpenRetriesAttempted > 0 AndAlso ftRequest.OpenRetryDelay < 300 Then
                                    ttlRetryTime = Date.UtcNow.AddMinutes(5)
                                End If
                            End If
                        End If
                    Else
                        ttlRetryTime = SPIBase.DBDateSafeMax
                    End If
                Else
                    ' A NoLongerNeeded path forces a retry. After an open failure it always resets
                    ' the time to OpenRetryDelay ahead; otherwise it sets an immediate retry if
                    ' none was chosen. Its exception is dropped, and Continue For skips severity
                    ' changes and statistics for this path.
                    If currPath.ActionResult = ActionPath.ActionResults.NoLongerNeeded Then
                        oneFileToProcess = True
                        If currPath.ResultEx IsNot Nothing AndAlso currPath.ResultEx.EventCategory = SPIBase.EventCategory.OpenFileError Then
                            ttlRetryTime = Date.UtcNow.AddSeconds(ftRequest.OpenRetryDelay)
                            LogEventCat = currPath.ResultEx.EventCategory
                        ElseIf ttlRetryTime = SPIBase.DBDateZero Then
                            ttlRetryTime = Date.UtcNow
                            LogEventCat = SPIBase.EventCategory.OpenFileError
                        End If
                        currPath.ResultEx = Nothing

                        Continue For
                    End If

                    ' Because AndAlso binds tighter than OrElse, this covers every
                    ' SkippedDueToError or SourceRuleChanged path, but FailedAllRetries only when
                    ' the root is invalid or awaiting invalidation.
                    If (currPath.ActionResult = ActionPath.ActionResults.SkippedDueToError) OrElse
                            currPath.ActionResult = ActionPath.ActionResults.SourceRuleChanged OrElse
                            currPath.ActionResult = ActionPath.ActionResults.FailedAllRetries AndAlso
                            (Not RP.IsValid OrElse RP.InvalidateRequested) Then
                        ' A usable root retries FileRetryDelay plus 15 seconds ahead. An unusable
                        ' root parks the request at DBDateSafeMax.
                        If RP.IsValid AndAlso Not RP.InvalidateRequested Then
                            If ttlRetryTime = SPIBase.DBDateZero Then
                                ttlRetryTime = Date.UtcNow.AddSeconds(ftRequest.FileRetryDelay + 15)
                            End If
                        Else
                            ttlRetryTime = SPIBase.DBDateSafeMax
                        End If
                        ' Connection, unselect-parent and rule-change categories never become the
                        ' scan reason. AttemptFailed is the default and is kept once chosen.
                        If currPath.ResultEx IsNot Nothing AndAlso
                                currPath.ResultEx.EventCategory <> SPIBase.EventCategory.ComServerConnection AndAlso
                                currPath.ResultEx.EventCategory <> SPIBase.EventCategory.UnselectParentFolder AndAlso
                                currPath.ResultEx.EventCategory <> SPIBase.EventCategory.RuleChangeParms AndAlso
                                LogEventCat <> SPIBase.EventCategory.AttemptFailed Then
                            LogEventCat = currPath.ResultEx.EventCategory
                        End If
                        If LogEventCat = 0 Then
                            LogEventCat = SPIBase.EventCategory.AttemptFailed
                        End If

                    End If
                End If

                ' When any retry is pending, skipped and connection-lost path exceptions drop to
                ' InfoNoAlert, so a failure that will be retried raises no alert.
                If ttlRetryTime <> SPIBase.DBDateZero AndAlso currPath.ResultEx IsNot Nothing Then

                    If currPath.ActionResult = ActionPath.ActionResults.SourceRuleChanged OrElse
                            currPath.ActionResult = ActionPath.ActionResults.SkippedDueToError Then
                        currPath.ResultEx.EventSeverity = SPIBase.EventSeverity.InfoNoAlert
                    End If
                End If

                ' Statistics are produced only for paths whose result is final, either success or
                ' a failure that is not waiting on an open or path retry.
                Select Case currPath.ActionResult
                    Case ActionPath.ActionResults.Success, ActionPath.ActionResults.FailedAllRetries _
                        , ActionPath.ActionResults.SourceRuleChanged, ActionPath.ActionResults.SkippedDueToError
                        ' Deletes, touches, renames, mirror-forced modifies and SQL folder
                        ' removals produce no byte or delta statistics here.
                        If (ftRequest.FileAction <> FileTaskRequest.ActionRequests.TouchItem) _
                                AndAlso ftRequest.FileAction <> FileTaskRequest.ActionRequests.ModifyItemForceMirror _
                                AndAlso ftRequest.FileAction <> FileTaskRequest.ActionRequests.RemoveFolderSQL _
                                AndAlso ftRequest.FileAction <> FileTaskRequest.ActionRequests.RemoveItem _
                                AndAlso ftRequest.FileAction <> FileTaskRequest.ActionRequests.RemoveSubfolder _
                                AndAlso ftRequest.FileAction <> FileTaskRequest.ActionRequests.RenameFile Then
                            ' ttlBytesRead is set only on the source path. Later paths in
                            ' ActionPaths reuse that value in their own rows.
                            If currPath.IsSourcePath Then
                                ttlBytesRead = ftRequest.BytesTransmitted
                            End If

                            If Not currPath.CopyStats Is Nothing AndAlso
                                    (ftRequest.Flags And FileTaskRequest.RequestFlags.DontSaveHistory) = 0 AndAlso
                                    currPath.CopyStats.DeltaBytes > 0 Then

                                ttlSourceBytesForDelta = currPath.CopyStats.BytesCopied
                                ttlEfficiency = 0
                                If currPath.CopyStats.BytesFromLocal > 0 AndAlso
                                    currPath.CopyStats.BytesCopied > 0 Then
                                    ' Delta efficiency is the share of copied bytes that came from
                                    ' local data beyond the delta bytes. For example, 800 bytes
                                    ' from local, 200 delta bytes and 1000 bytes copied give (800
                                    ' - 200) / 1000 = 0.6.
                                    ttlEfficiency =
                                        (currPath.CopyStats.BytesFromLocal - currPath.CopyStats.DeltaBytes) _
                                        / currPath.CopyStats.BytesCopied
                                End If
                                If currPath.ResultEx IsNot Nothing Then
                                    currPath.ResultEx.AddMessage(
                                        String.Format(SPI_Msg(6169), ttlEfficiency))
                                End If
                            End If

                            If JobSet.WriteFileStatistics AndAlso (ftRequest.Flags And FileTaskRequest.RequestFlags.DontSaveHistory) = 0 Then
                                iErr = 0
                                iWarn = 0
                                ' Severity above Warning counts as an error and exactly Warning
                                ' counts as an exception. Neither is counted once any
                                ' NoLongerNeeded path has been seen.
                                If Not currPath.ResultEx Is Nothing AndAlso Not oneFileToProcess Then
                                    If currPath.ResultEx.EventSeverity > SPIBase.EventSeverity.Warning Then
                                        iErr = 1
                                    ElseIf currPath.ResultEx.EventSeverity = SPIBase.EventSeverity.Warning Then
                                        iWarn = 1
                                    End If
                                End If

                                Dim lngBytesXFD As Long = 0

                                If Not currPath.CopyStats Is Nothing Then
                                    lngBytesXFD = currPath.CopyStats.BytesFromLocal
                                End If
                                ' The context is disposed in Finally even when SaveChanges throws.
                                ' The exception still reaches the outer Catch, which cancels the
                                ' job.
                                Dim db As SureSyncEntities = cSyncDBAccess.CreateDBContext(IsolationLevel.ReadCommitted, 0, False)
                                Try
                                    Dim CurJS As New JobStatistic
                                    With CurJS
                                        .ExecId = cSyncCommon.ExecId
                                        .BytesCopied = curBytesCopied
                                        .BytesDeleted = currPath.BytesDeleted
                                        .BytesTransmitted = ttlBytesRead
                                        .CompletionTime = ftRequest.TaskFinishTime
                                        .DeltaEfficiency = ttlEfficiency
                                        .Duration = ttlSecs
                                        .EventNum = JobSet.NextJobStatisticsEventId
                                        .FileAction = CInt(ftRequest.FileAction)
                                        .FileName = currPath.FileName
                                        .FilesAdded = curAddedFiles
                                        .FilesAltered = curAlteredFiles
                                        .FilesRemoved = curTotalDeletesFiles
                                        .FilesReplaced = curReplaceFiles
                                        .FilesScanned = 0
                                        .Flags = 0
                                        .FoldersAdded = curAddedFolders
                                        .FoldersAltered = curAlteredFolders
                                        .FoldersRemoved = curTotalDeletesFolders
                                        .FoldersScanned = 0
                                        .IsSource = currPath.IsSourcePath
                                        .LocalDeltaBytes = lngBytesXFD
                                        .NumErrors = iErr
                                        .NumExceptions = iWarn
                                        .RelationId = ThisJob.RelationId
                                        .RootNum = RP.RootNumber
                                        .ScheduleId = cSyncCommon.ScheduleId
                                        .Server = MachineName.LocalMachine.ComputerName
                                        .SourceBytes = curPrevSrcFileSize
                                        .SourceBytesForDelta = ttlSourceBytesForDelta
                                        .StartTime = ftRequest.TaskStartTime
                                        .Subfolder = ftRequest.Subfolder
                                        .UsedDeltas =
                                            (currPath.OpenFlags And SPIFileRequest.SPI_File_Request_Flags.SPIWin32_dwFlagsAndAttributes_SPIFileFlagUseDeltas) _
                                            <> 0
                                        .UserId = UserIdStartingJob
                                        db.JobStatistics.Add(CurJS)
                                        cSyncDBAccess.SaveChanges(db)
                                    End With
                                Finally
                                    db?.Dispose()
                                End Try

                                ' A large, fast transfer, over 5,000,000 bytes read at over 50,000
                                ' bytes per second, caps the thread pool at one less than the
                                ' job's volume count, with a minimum of 1. For example, 3 volumes
                                ' and a pool of 8 give 2, and a single volume gives 1.
                                If ttlBytesRead > 5000000 AndAlso ttlBytesRead / ttlSecs > 50000 _
                                    AndAlso cQueueMgr.MaxThreadPoolSize > TotalNumberOfVolumes(ThisJob.RelationId) - 1 Then
                                    If TotalNumberOfVolumes(ThisJob.RelationId) = 1 Then
                                        If cQueueMgr.MaxThreadPoolSize <> 1 Then
                                            cSPI.cSPILog.InsertMsg(String.Format _
                                                ("Restricting Max Threads to {0} based on volume count of {1} and Bytes/Sec={2}. ", 1, TotalNumberOfVolumes(ThisJob.RelationId), ttlBytesRead / ttlSecs), True, True)
                                            cQueueMgr.MaxThreadPoolSize = 1
                                        End If
                                    Else
                                        If cQueueMgr.MaxThreadPoolSize <> TotalNumberOfVolumes(ThisJob.RelationId) - 1 Then
                                            cSPI.cSPILog.InsertMsg(String.Format _
                                                ("Restricting Max Threads to {0} based on volume count of {1} and Bytes/Sec={2}. ", TotalNumberOfVolumes(ThisJob.RelationId) - 1, TotalNumberOfVolumes(ThisJob.RelationId), ttlBytesRead / ttlSecs), True, True)
                                            cQueueMgr.MaxThreadPoolSize = TotalNumberOfVolumes(ThisJob.RelationId) - 1
                                        End If
                                    End If
                                End If

                            End If
                        End If

                End Select


            Next

            ' Requests that keep no history never schedule a retry, whatever the paths reported.
            If (ftRequest.Flags And FileTaskRequest.RequestFlags.DontSaveHistory) <> 0 Then
                ttlRetryTime = SPIBase.DBDateZero
            End If
            ' A request waiting on a SQL transaction-log backup, whose source was opened with the
            ' backup-wait flag, is delayed even though it finished. The default 30-second delay
            ' becomes 8 minutes (480 seconds), and the wait flag is cleared so this happens only
            ' once.
            If ttlRetryTime = SPIBase.DBDateZero _
                    AndAlso (ftRequest.Flags And FileTaskRequest.RequestFlags.WaitForSQLTransBackup) <> 0 _
                    AndAlso ftRequest.SourcePathIdx >= 0 _
                    AndAlso (ftRequest.ActionPaths(ftRequest.SourcePathIdx).OpenFlags And
                             SPIFileRequest.SPI_File_Request_Flags.dwFlagsAndAttributes_SPI_FILE_FLAG_SQL_BACKUP_WAIT) <> 0 Then
                LogEventCat = SPIBase.EventCategory.SqlRetryDelay
                ftRequest.OpenRetriesAttempted += 1
                If ftRequest.OpenRetryDelay = 30 Then
                    'Only produce errors to protection file system or when we wait for the backup time. 
                    If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg("Forcing 8 minute delay for retry. ", True, True)
                    ftRequest.OpenRetryDelay = 8 * SecondsPerMinute
                End If
                ttlRetryTime = Date.UtcNow.AddSeconds(ftRequest.OpenRetryDelay)
                ftRequest.Flags = ftRequest.Flags And Not FileTaskRequest.RequestFlags.WaitForSQLTransBackup

            End If

            ' The request counts as fully complete only if no retry is pending and every defined
            ' path succeeded. Each failing path is logged. Split requests also need no remaining
            ' queued part.
            Dim AllPathsCompleted = ttlRetryTime = SPIBase.DBDateZero

            If AllPathsCompleted Then
                For Each cP As ActionPath In ftRequest.ActionPaths
                    If cP.ActionResult <> ActionPath.ActionResults.Success AndAlso
                            cP.ActionResult <> ActionPath.ActionResults.Undefined Then
                        AllPathsCompleted = False
                        Dim rootPP As RootPathItem = RootPathItem.s_RootPathFromRootIndex(cP.RootIndex)
                        cSPI.cSPILog.InsertMsg("An action failed. Root=" & rootPP.DisplayName & "; ActionResult = " &
                            cP.ActionResult.ToString & "; FileAction = " & ftRequest.FileAction.ToString, True, True)
                    End If
                Next
                If AllPathsCompleted AndAlso (ftRequest.Flags And FileTaskRequest.RequestFlags.SplitItemRequest) <> 0 Then
                    AllPathsCompleted = Not SplitItemStillQueued(ftRequest)
                End If
            End If

            ' Protection jobs wait at least 30 seconds before any retry, apart from the
            ' folder-remove AllPathsInvalid case. For example, now plus 5 seconds becomes now plus
            ' 30, while parked times are unaffected.
            If ttlRetryTime <> SPIBase.DBDateZero AndAlso SyncObjType <> SPIEnums.SyncObjectTypes.SyncFolder AndAlso Not AllPathsInvalid Then
                'Minimum retry time between open and item failure tasks for protection jobs is 30 seconds.  Item failures except open failure 
                '   will go wait for until next scan event to be retried.  
                Dim tmpTime As Date = Date.UtcNow.AddSeconds(30)
                If ttlRetryTime < tmpTime Then
                    ttlRetryTime = tmpTime
                End If
            End If

            ' The SQL protection job is told the task is done only when nothing will be retried.
            If CurJobItem.IsSQLProtectionJob AndAlso ttlRetryTime = SPIBase.DBDateZero Then
                CurJobItem.SQLTaskCompleted(ftRequest)
            End If

            If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg(String.Format("AllDestPathsCompleted={0}, RetryTime.ToLocalTime={1:yyyy-MM-dd HH:mm:ss}", AllPathsCompleted, ttlRetryTime.ToLocalTime), True, True)

            ' A ModifyItem becomes CopyFile when any path failed or the source was opened without
            ' an oplock. CopyFileQueued restores ModifyItem if the request is rescheduled.
            If ftRequest.FileAction = FileTaskRequest.ActionRequests.ModifyItem Then
                For Each CP As ActionPath In ftRequest.ActionPaths
                    If CP.ActionResult = ActionPath.ActionResults.FailedAllRetries OrElse
                           CP.ActionResult = ActionPath.ActionResults.SourceRuleChanged OrElse
                           CP.ActionResult = ActionPath.ActionResults.SkippedDueToError OrElse
                        (CP.IsSourcePath AndAlso (CP.OpenFlags And SPIFileRequest.SPI_File_Request_Flags.dwFlagsAndAttributes_SPI_FILE_FLAG_NO_OPLOCK) <> 0) Then
                        ftRequest.FileAction = FileTaskRequest.ActionRequests.CopyFile
                        CopyFileQueued = True
                        Exit For
                    End If
                Next

                ' A ModifyItem that fully completes spawns a follow-up request. It is a clone
                ' whose source path becomes a pending destination and which has no source index,
                ' so every root is treated as a destination. Files are queued as RemoveItem;
                ' folders become an AddSubfolder scan.
                If ftRequest.FileAction = FileTaskRequest.ActionRequests.ModifyItem AndAlso
                       ttlRetryTime = SPIBase.DBDateZero Then
                    If AllPathsCompleted Then
                        Dim NewftRequest As FileTaskRequest = ftRequest.Clone(False, False, False)
                        With NewftRequest
                            .FileAction = FileTaskRequest.ActionRequests.RemoveItem
                            .ChangeEvent = SPIEnums.MonitorChangeEvents.Modified
                            .SourcePathIdx = -1
                            .ParentRequestId = Guid.Empty
                            .WhenToProcess = Date.UtcNow

                            Dim CP As ActionPath = .ActionPaths(ftRequest.SourcePathIdx)
                            CP.ActionResult = ActionPath.ActionResults.Pending
                            CP.IsSourcePath = False
                            If .IsFolder Then
                                .FileAction = FileTaskRequest.ActionRequests.AddSubfolder
                                .ChangeEvent = SPIEnums.MonitorChangeEvents.Modified
                                ScanManager.CreateScanFromFileTaskRequest(NewftRequest, SureSyncEnums.ScanReasons.FileAddedForComplete, Nothing)
                            Else
                                QueueFileTaskRequest(NewftRequest, True)
                            End If
                        End With

                    End If
                End If

            End If

            'This node item could be nothing if found by SplitQueItem 
            ' and the subtask being completed here is still running with no subfolder scan created and with no source path completed
            Dim ftNodeItem As NodeItem = ThisJob.FindNodeItemForSubfolder(ftRequest.Subfolder, False, False)
            ' CheckPointGetRequests survives only on requests being rescheduled, where it decides
            ' whether the journal entry is requeued.
            If ttlRetryTime = SPIBase.DBDateZero Then
                ftRequest.Flags = ftRequest.Flags And Not FileTaskRequest.RequestFlags.CheckPointGetRequests
            End If
            ' History and subfolder scan cleanup need the node item. A successful folder remove,
            ' except for the temp folder, drops scans for subfolders under the removed path.
            If ftNodeItem IsNot Nothing Then

                WriteCompletedHistory(ftRequest, AllPathsCompleted)
                If ftRequest.IsFolder AndAlso AllPathsCompleted AndAlso ftRequest.FileAction = FileTaskRequest.ActionRequests.RemoveItem _
                    AndAlso ftRequest.PrimaryFileName <> cQueueMgr.SureSyncTempFolder Then
                    'When parent remove folder action completes successfully, remove scans for subfolders that reside under it. 
                    ScanManager.DeleteSubfolderScans(ftRequest.Subfolder & ftRequest.PrimaryFileName, CurJobItem.RelationId)
                End If

            End If

            If (ftRequest.Flags And FileTaskRequest.RequestFlags.DontSaveHistory) = 0 Then

                For Each CP As ActionPath In ftRequest.ActionPaths
                    ' A successful replace that saved the prior version notes this on its
                    ' exception and schedules backup thinning on the folder node. A retention of 0
                    ' pushes thinning to DBDateSafeMax; otherwise the earlier of the current thin
                    ' time and now plus the retention days wins. For example, a 7-day retention
                    ' beats a thin time 10 days away.
                    If CP.ActionResult = ActionPath.ActionResults.Success AndAlso
                            (CP.OpenFlags And SPIFileRequest.SPI_File_Request_Flags.FF_dwCreationDisposition_RenameFile_ReplaceIfExists) _
                        <> 0 AndAlso Not CP.ResultEx Is Nothing Then
                        CP.ResultEx.AddMessage("Prior version was saved to the Backup Folder. ")
                        Dim tmpNI As NodeItem
                        If CP.ParentFolderId <= 0 Then
                            tmpNI = ThisJob.FindNodeItemForSubfolder(ftRequest.Subfolder, False, False)
                            If tmpNI IsNot Nothing Then CP.ParentFolderId = tmpNI.FolderId
                        Else
                            tmpNI = ThisJob.FindOrCreateNodeFromFolderId(CP.ParentFolderId, Nothing)
                        End If
                        Dim RP As RootPathItem = RootPathItem.s_RootPathFromRootIndex(CP.RootIndex)
                        If tmpNI Is Nothing Then
                        ElseIf RP.BackupRetention = 0 Then
                            tmpNI.NextBackupThin = SPIBase.DBDateSafeMax
                        Else
                            Dim tmpThinTime As Date = Date.UtcNow.AddDays(RP.BackupRetention)
                            If tmpThinTime < tmpNI.NextBackupThin Then
                                tmpNI.NextBackupThin = tmpThinTime
                            End If
                        End If
                    End If

                    ' Per-path exceptions are logged unless the path is waiting on a path, sharing
                    ' or open retry. Final errors with no retry get message 6170. Events are
                    ' downgraded to InfoNoAlert when the already-logged request exception is at
                    ' least as severe, or for PrismProtection.
                    If CP.ResultEx IsNot Nothing AndAlso
                        Not CP.ActionResult = ActionPath.ActionResults.InvalidatePath _
                        AndAlso Not CP.ActionResult = ActionPath.ActionResults.SharingViolation _
                        AndAlso Not CP.ActionResult = ActionPath.ActionResults.NoLongerNeeded Then
                        If CP.ResultEx.EventSeverity >= SPIBase.EventSeverity.Error _
                                AndAlso CP.ActionResult = ActionPath.ActionResults.FailedAllRetries _
                                AndAlso ttlRetryTime = SPIBase.DBDateZero Then
                            CP.ResultEx.AddMessage(SPI_Msg(6170))
                        End If
                        If ((Not ftRequest.ex Is Nothing AndAlso ftRequest.ex.EventSeverity >= CP.ResultEx.EventSeverity) OrElse
                             (ftRequest.Flags And FileTaskRequest.RequestFlags.PrismProtection) <> 0) Then
                            CP.ResultEx.EventSeverity = SPIBase.EventSeverity.InfoNoAlert
                        End If

                        Dim IsArchiveItem As Boolean =
                            ftRequest.FileAction = FileTaskRequest.ActionRequests.AddSQLImage

                        Dim CPRP As RootPathItem = RootPathItem.s_RootPathFromRootIndex(CP.RootIndex)

                        ' The logged size is the copied bytes, else the new file size, else 0. The
                        ' root path id goes in the source slot for source paths and in the
                        ' destination slot otherwise.
                        cSyncCommon.LogEvent(CP.ResultEx, CPRP.ComService.DisplayName(False),
                                                 ftRequest.FullPath(CP.IdxPath, IsArchiveItem),
                                                 False,
                                                 If(CP.CopyStats Is Nothing,
                                                    If(CP.SuperOpenParams Is Nothing, 0, CP.SuperOpenParams.NewFileSize),
                                                    CP.CopyStats.BytesCopied), ttlSecs,
                                                 JobSet(ftRequest.IdxRel, False).RelationId,
                                                 If(CP.IsSourcePath, CPRP.RootPathId, Guid.Empty),
                                                 If(CP.IsSourcePath, Guid.Empty, CPRP.RootPathId),
                                                 CP.ParentFolderId,
                                                 "[" & CP.ComServerName & "]" & ftRequest.FullPath(CP.IdxPath, IsArchiveItem),
                                                 Nothing)
                    ElseIf CP.ActionResult = ActionPath.ActionResults.Success AndAlso
                            CP.IsSourcePath Then
                        ' A source opened without an oplock that succeeded, while the modify was
                        ' turned into a copy, gets a transactional-stream warning explaining the
                        ' fallback.
                        If CopyFileQueued AndAlso (CP.OpenFlags And
                                SPIFileRequest.SPI_File_Request_Flags.dwFlagsAndAttributes_SPI_FILE_FLAG_NO_OPLOCK) <> 0 Then
                            Dim CPRP As RootPathItem = RootPathItem.s_RootPathFromRootIndex(CP.RootIndex)
                            cSyncCommon.LogEvent _
                                       (SPIBase.EventSeverity.Warning, SPIBase.EventCategory.TransactStream,
                                        SPI_Msg(6711) & SPI_Msg(6712) & SPI_Msg(6713),
                                        Nothing, ftRequest.FullPath(CP.IdxPath, False), False, CPRP.ComService.DisplayName(False),
                                        False, 0, 0, JobSet(ftRequest.IdxRel, False).RelationId, False, True,
                                        CPRP.RootPathId, Nothing, CP.ParentFolderId,
                                        "[" & CP.ComServerName & "]" & ftRequest.FullPath(CP.IdxPath, False),
                                        MFTEnums.AlertFilter_FilterTypes.SyncWatch)
                        End If
                    End If
                Next
            End If

            ' For renames, the NewFileName of the last failed path that has one drives a new
            ' rename journal entry, matching the cleared rename errors above.
            If ftRequest.FileAction = FileTaskRequest.ActionRequests.RenameFile Then
                Dim newTry As String = ""
                For Each CP As ActionPath In ftRequest.ActionPaths
                    If CP.ActionResult <> ActionPath.ActionResults.Success AndAlso
                            CP.ActionResult <> ActionPath.ActionResults.Undefined AndAlso
                            Len(CP.NewFileName) > 0 Then newTry = CP.NewFileName
                Next
                If Len(newTry) > 0 Then

                    GenerateRenameNewJrnl(newTry, ftRequest, False)

                End If

            End If

            ' This second backup-wait check can fire only when the earlier one did not, because
            ' that block clears the flag. It does not require the source path's backup-wait open
            ' flag.
            If ttlRetryTime = SPIBase.DBDateZero AndAlso
                (ftRequest.Flags And FileTaskRequest.RequestFlags.WaitForSQLTransBackup) <> 0 Then
                LogEventCat = SPIBase.EventCategory.SqlRetryDelay
                ftRequest.OpenRetriesAttempted += 1
                If ftRequest.OpenRetryDelay = 30 Then
                    'Only produce errors to protection file system or when we wait for the backup time. 
                    If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg("Forcing 8 minute delay for retry. ", True, True)
                    ftRequest.OpenRetryDelay = 8 * SecondsPerMinute
                End If
                ttlRetryTime = Date.UtcNow.AddSeconds(ftRequest.OpenRetryDelay)
            End If

            ftRequest.Flags = ftRequest.Flags And
                Not FileTaskRequest.RequestFlags.WaitForSQLTransBackup


            ' Any pending retry, unless the request carries PrismProtection, sends the request
            ' back, either as an immediate clone after a read failure or as a scan at
            ' ttlRetryTime.
            If ttlRetryTime <> SPIBase.DBDateZero AndAlso (ftRequest.Flags And FileTaskRequest.RequestFlags.PrismProtection) = 0 Then

                If CopyFileQueued Then
                    ftRequest.FileAction = FileTaskRequest.ActionRequests.ModifyItem
                End If

                ' After a read failure the request is cloned and requeued at once, sharing the
                ' original FileActionsRow and FileHistoryRow entries. Its source opens without
                ' backup-read or delta flags, with a 3-second open delay. Return then skips the
                ' scan, checkpoint, node disposal and NodeInUseConflicts release.
                If CopyFromReadFail Then
                    Dim cftRequest As FileTaskRequest = ftRequest.Clone(True, False, False)
                    With cftRequest
                        .FileActionsRow = ftRequest.FileActionsRow 'Protects the original request which manages adding the cloned request to the filetaskdb.  
                        .WhenToProcess = Date.UtcNow
                        .ActionPaths(.SourcePathIdx).OpenFlags = .ActionPaths(.SourcePathIdx).OpenFlags _
                            And Not (SPIFileRequest.SPI_File_Request_Flags.dwFlagsAndAttributes_SPI_FILE_FLAG_BACKUP_READ Or
                                     SPIFileRequest.SPI_File_Request_Flags.SPIWin32_dwFlagsAndAttributes_SPIFileFlagUseDeltas)
                        .OpenRetryDelay = 3
                        .ParentRequestId = Guid.Empty
                        For CI As Integer = 0 To UBound(.ActionPaths)
                            .ActionPaths(CI).FileHistoryRow = ftRequest.ActionPaths(CI).FileHistoryRow
                        Next
                    End With
                    QueueFileTaskRequest(cftRequest, True)

                    Return
                End If

                ' The scan reason comes from the category chosen while retry times were set, and
                ' the scan runs at ttlRetryTime.
                ScanManager.CreateScanFromFileTaskRequest _
                    (ftRequest, ScanReasonFromEventCategory(LogEventCat), ttlRetryTime)

                ' Checkpointed journal entries are requeued for the retry time. If that fails, a
                ' journal lock retry is requested from cSyncWatch.
                If (ftRequest.Flags And FileTaskRequest.RequestFlags.CheckPointGetRequests) <> 0 AndAlso
                        Not cQueueMgr.ReQueueCompeletedJrnl(ftRequest.QID, ttlRetryTime) Then
                    cSPI.cSPILog.InsertMsg("Requesting RetryJournalLockRequest", True, True)
                    cSyncWatch.RetryJournalLockRequest = True
                End If

                cSyncWatch.CheckpointRequest(ftRequest, False)

                ' The node item is disposed to save memory unless it lies on the same branch as
                ' CurNodeItemId, in either direction of prefix. For example, "A1" and "A1B2" keep
                ' it, while "C3" allows disposal.
                If (ftRequest.Flags And FileTaskRequest.RequestFlags.PrismProtection) = 0 _
                     AndAlso ftNodeItem IsNot Nothing AndAlso (Len(CurNodeItemId) = 0 OrElse
                (Not CurNodeItemId.StartsWith(ftNodeItem.NodeItemId) AndAlso Not ftNodeItem.NodeItemId.StartsWith(CurNodeItemId))) Then
                    ftNodeItem.DisposeIfNotInUse() 'Reduces memory overhead. 
                End If
            End If

            ' Scans parked at DBDateSafeMax for conflicting nodes that are no longer in use are
            ' released to the current time under s_LockQueuedScans. Each key has the form relation
            ' index, "|", path; for example "2|\Data\Sub\" gives index 2 and that path, truncated
            ' to s_MaxScanKeyLength for the key column.
            If ftRequest.NodeInUseConflicts IsNot Nothing Then
                Using MLck As New SPIMutexWait(ScanManager.s_LockQueuedScans)
                    Dim updCnt As Integer = 0
                    For Each skVal As String In ftRequest.NodeInUseConflicts
                        If Not cQueueMgr.NodeInUse(skVal, False) Then
                            Using db As SureSyncEntities = cSyncDBAccess.CreateDBContext(IsolationLevel.ReadCommitted, 0, False)
                                Dim tmpSplit() As String = skVal.Split("|"c)
                                Dim tmpRelIdx As Integer = CInt(tmpSplit(0))
                                Dim skPath As String = tmpSplit(1)
                                Dim tmpPathKey As String = Left(skPath, ScanManager.s_MaxScanKeyLength)

                                updCnt += cSyncDBAccess.ExecuteSqlCommand(db, "Update QueuedScans Set WhenToScan=GetUTCDate() Where RelationId=@P0 and WhenToScan=@P1 and RelativeScanPathKey = @P2 and RelativeScanPath = @P3 ",
                                                                              JobSet(tmpRelIdx, False).RelationId, SPIBase.DBDateSafeMax, tmpPathKey, skPath)
                            End Using
                        End If
                    Next
                    ' The scan cache is cleared only if some queued scan row was actually updated.
                    If updCnt > 0 Then
                        ScanManager.ClearScanCache()
                    End If

                End Using
            End If

        Catch ex As System.Exception
            ' Any unexpected failure, including the Case Else throw and database save errors,
            ' cancels the job with missingDataError after the debug notification.
            AssertDebugNotify(ex, "", "", "", True, MsgBoxStyle.OkOnly)
            cSyncWatch.CancelJob(SureSyncEnums.SyncStsTypes.missingDataError)
        Finally
            ' SPIExit pairs with SPIEnter and also runs on the early Return paths.
            cSPI.SPIExit(MthdRtn)
        End Try

    End Sub

#End Region




End Module
End Namespace
