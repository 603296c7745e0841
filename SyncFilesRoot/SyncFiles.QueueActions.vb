' Turns the per-root action codes left in each root's file history by rule validation into queued
' file task requests for one changed file or folder. QueueActions first handles the cases that end
' early: verify-copy logging, a missing archive copy, size-filter rescheduling and a folder create
' that has not finished. It then loops. Each pass walks the root paths not yet handled, passes the
' shared Request to CreateFileTaskRequest for each root that qualifies, and gives the result to
' SplitAndQueueRequest or WritePreviewRecord, until a pass builds no request. The Finally block
' checkpoints the trigger when nothing was queued, may delete stored history, and schedules a
' follow-up scan of a newly created folder. Most of the state it reads and changes lives in
' SyncFiles module fields such as CurJobItem, DirFound, SourceRootPathForFile and the Actn values.
Imports SPIFileIOShared.FileTaskRequest
Imports SPIStdBaseLib.SPIBase
Imports SPIStdEnumLib.SureSyncEnums
Imports SPIStdEnumLib.SPIEnums
Imports SPILicenseLib.SPILicense
Imports SPIFileIOShared.FileTaskRequest.ActionRequests
Imports SPIFileIOShared.ActionPath
Imports SPIFileIOShared.ActionPath.ActionPathFlags
Imports SPIFileIOShared.ActionPath.ActionResults
Imports SPIFileIOShared
Imports SPIStdBaseLib
Imports SPIStdEnumLib
Imports System.IO
Imports SPIFileIOShared.FileTaskRequest.RequestFlags
Namespace SyncFilesRoot
Partial Module SyncFiles

    ''' <summary>Enqueues the necessary call-outs to respond to a change to a file or folder.</summary>
    ''' <param name="TriggerRequest">FileTaskRequest object used for request monitor</param>
    ''' <param name="NewFileName">last element of an absolute path if different from current filename</param>
    ''' <param name="RenameQueued">Reports whether or not an action request to rename the file was sent.</param>
    Private Function QueueActions(ByVal TriggerRequest As SPIFileIOShared.FileTaskRequest, ByVal NewFileName As String, ByRef RenameQueued As Boolean) As Date
        ' Holds a clone of the trigger and is used only by the two paths that reschedule the event
        ' instead of queueing actions.
        Dim NewRequest As SPIFileIOShared.FileTaskRequest = Nothing
        ' Token returned by SPIEnter, which must be handed back to SPIExit in the Finally block on
        ' every exit path.
        Dim EnterId As Int32
        Dim aSyncAction As SureSyncEnums.SyncActions
        ' Starts True and can only be cleared, by the delete case; the Finally block's pass over
        ' the root histories runs only while it is still True.
        Dim DeletesToQueue As Boolean
        ' Set True only after a request reaches SplitAndQueueRequest. While False, the
        ' duplicate-request check runs, and the Finally block may checkpoint the trigger and
        ' delete stored history.
        Dim WriteCompleted As Boolean
        ' Receives the NodeItemId of the first folder copy that reports a successful path with a
        ' zero last-write time; a non-empty value enables the wait for the folder create and the
        ' follow-up folder scan.
        Dim FolderFirstLine As String = ""
        Dim MoveToHistoryFileName As String = ""

        DeletesToQueue = True
        ' The return value stays DBDateZero unless a copy request is queued, in which case it
        ' becomes the source's latest date.
        QueueActions = DBDateZero
        ' RenameQueued is ByRef, so it is reset here; callers see True only when a caller-supplied
        ' NewFileName produced an eValidateRename request.
        RenameQueued = False

        Try
            EnterId = cSPI.SPIEnter("SyncFiles.QueueActions")

            ' Counted before any early exit, so items that end up with no action are still
            ' reported as scanned.
            cProgress.IncrementScanned(DirFound)

            ' Even without a rule, archive roots still need their stale entries cleaned up.
            If ActnRuleNum = 0 OrElse ActnMethod = RuleMethods.None Then   'no Rule

                ' Cleanup is skipped in archive-preview and file-comparison runs, which do not
                ' change archive contents.
                If CurJobItem.HasArchiveRoots AndAlso SyncRunMode <> SyncRunModes.eArchivePreview AndAlso SyncRunMode <> SyncRunModes.eFileComparison Then
                    Call MarkDeletesToCleanArchive()

                    ' The NR_HistoryDelete option additionally has each archive root delete its
                    ' no-rule archive files.
                    If (ActnFlags And FileActionObject.FileActionOption.NR_HistoryDelete) Then
                        For Each aRootPath As RootPathItem In CurJobItem.Roots.RootPathDictionary.Values
                            If aRootPath.IsArchiveRoot Then aRootPath.DeleteNoRuleArchiveFiles()
                        Next
                    End If
                End If
            End If

            cProgress.ConnectToSchedulerServers(False)

            ' A verify-copy rule without the broken-link option only reports. It logs a warning
            ' when a file's dates or sizes differ, sets every root's DirAction to eRuleActionNone
            ' and returns without queueing anything.
            If ActnRuleNum > 0 AndAlso ActnRuleItem.Method = RuleMethods.VerifyCopy AndAlso (ActnRuleItem.Flags And FileActionObject.FileActionOption.VC_UseBrokenLinkSSFlag) = 0 Then
                Dim msg As String = ""

                If Not DirFound Then
                    ' A date difference takes priority over a size difference, so a file that
                    ' differs in both gets the dates message. Folders never get a message here.
                    If (DifferMask And (FileDifferences.eNewer Or FileDifferences.eOlder Or FileDifferences.eDate)) <> 0 Then
                        msg = "Dates are different between files."
                    ElseIf (DifferMask And FileDifferences.eSize) <> 0 Then
                        msg = "Dates are the same, but the file sizes differ."
                    End If
                End If
                If Len(msg) > 0 Then
                    cSPI.SPI_ErrClear()

                    Call cSyncCommon.LogEvent(SPIBase.EventSeverity.eWarning, SPIBase.EventCategory.eVerifyCopy, msg, Nothing, SourceRootPathForFile.PathFromRoot(True, True), False, SourceRootPathForFile.ComServiceName, , , , CurJobItem.RelationId, , True, Nothing, SourceRootPathForFile.RootPathId, CurJobItem.CurrentNodeItem.FolderId, "[" & SourceRootPathForFile.ComService.DisplayName(False) & "]" & SourceRootPathForFile.PathFromRoot(True, True), MFTEnums.AlertFilter_FilterTypes.eRuleValidate)
                End If

                For Each aRootPath As RootPathItem In CurJobItem.Roots.RootPathDictionary.Values
                    aRootPath.RootFileHist.DirAction = SyncActions.eRuleActionNone
                Next
                ' Exit Function still runs the Finally block, and with WriteCompleted False the
                ' trigger checkpoint and history deletion rules apply.
                Exit Function
            End If

            If DirFound AndAlso SourceRootPathForFile IsNot Nothing Then
                If ActnRuleNum > 0 Then 'Update shares on root if necessary
                    ' Mirror and Update rules bring the shares on the roots up to date for this
                    ' folder before any action is queued.
                    If ActnRuleItem.Method = RuleMethods.Mirror OrElse ActnRuleItem.Method = RuleMethods.Update Then
                        Call MigrateNeededShares()
                    End If
                End If
                ' A folder on an archive source root with version number 0 and an eFolderNotFound
                ' DirAction produces a missing-archive warning. Every root is then set to no
                ' action and the routine returns.
                If SourceRootPathForFile.IsArchiveRoot AndAlso SourceRootPathForFile.ArchiveFileVersionNum = 0 AndAlso SourceRootPathForFile.RootFileHist.DirAction = SyncActions.eFolderNotFound Then
                    cSPI.SPI_ErrClear()
                    Call cSyncCommon.LogEvent(SPIBase.EventSeverity.eWarning, SPIBase.EventCategory.eArchiveAction, SPI_Msg(4504) & SPI_Msg(4505), , SourceRootPathForFile.PathFromRoot(True, True), False, SourceRootPathForFile.ComServiceName, , , , CurJobItem.RelationId, , True, Nothing, SourceRootPathForFile.RootPathId, CurJobItem.CurrentNodeItem.FolderId, "[" & SourceRootPathForFile.ComService.DisplayName(False) & "]" & SourceRootPathForFile.PathFromRoot(True, True), MFTEnums.AlertFilter_FilterTypes.eMissingArchive)
                    ' The loop variable is assigned to SourceRootPathForFile on each pass, so
                    ' SourceRootPathForFile is left pointing at the last root in the dictionary
                    ' when the function returns.
                    For Each mSourceRootPathForFile As RootPathItem In CurJobItem.Roots.RootPathDictionary.Values
                        SourceRootPathForFile = mSourceRootPathForFile
                        SourceRootPathForFile.RootFileHist.DirAction = SyncActions.eRuleActionNone
                    Next
                    Exit Function
                End If
            End If

            'Check for exceed file size non-queued requests--already queued if watching by timestamp
            If ActnFileSizeFiltered AndAlso (SyncRunMode = SyncRunModes.eRunSchedule OrElse SyncRunMode = SyncRunModes.eFileComparison) AndAlso SyncObjType = SPIEnums.SyncObjectTypes.eChange Then
                'Watch by Size filter--schedule another check
                Dim FileSize As Long = 0
                ' Under a size filter, change events in schedule or file-comparison runs are not
                ' acted on now but are rescheduled for another check.
                Dim ChkFileDate As Date
                Dim aFileHist As FileHist

                ' Uses the largest size found across all roots. For example, a 10 MB source with a
                ' 12 MB destination passes 12 MB to NextIntervalForSizeFilter.
                For Each aRootPath As RootPathItem In CurJobItem.Roots.RootPathDictionary.Values
                    aFileHist = aRootPath.RootFileHist
                    If aFileHist.FileSize > FileSize Then FileSize = aFileHist.FileSize
                    aFileHist = Nothing
                Next

                ChkFileDate = cSyncWatch.NextIntervalForSizeFilter(FileSize)
                ' A DBDateZero interval means no further check can be scheduled, so a warning is
                ' logged and nothing is queued.
                If ChkFileDate = DBDateZero Then
                    Call cSyncCommon.LogEvent(SPIBase.EventSeverity.eWarning, SPIBase.EventCategory.eFileAccess, SPI_Msg(5672), , CurJobItem.SubDir & ActnFileName, False, SourceRootPathForFile.ComServiceName, , , , CurJobItem.RelationId, , True, Nothing, SourceRootPathForFile.RootPathId, CurJobItem.CurrentNodeItem.FolderId, SourceRootPathForFile(False) & CurJobItem.SubDir & ActnFileName, MFTEnums.AlertFilter_FilterTypes.eMissingArchive)
                    Exit Function
                Else
                    ' The clone becomes a folder validation of the current subfolder, due at
                    ' ChkFileDate, and goes to the scan manager in place of any actions.
                    NewRequest = TriggerRequest.Clone(False, False, False)
                    With NewRequest
                        .WhenToProcess = ChkFileDate
                        .FileAction = eValidateDir
                        .ChangeEvent = SPIEnums.MonitorChangeEvents.eMonitorCreated
                        .Subfolder = CurJobItem.SubDir
                        .PrimaryFileName = ActnFileName
                        ' NodeItemId is IdxRel, a pipe and the upper-cased subfolder. For example,
                        ' IdxRel 3 with subfolder \docs\ gives 3|\DOCS\.
                        .NodeItemId = .IdxRel.ToString & "|" & .Subfolder.ToUpperInvariant
                        .ParentRequestId = Guid.Empty
                    End With
                    Call ScanManager.CreateScanFromFileTaskRequest(NewRequest, SureSyncEnums.ScanReasons.eFileSize)
                    Exit Function
                End If
            End If

            ' The same re-targeted clone is used as in the size-filter path, but it is due 2
            ' seconds from now and is filed under the new-folder scan reason.
            If Not WriteFileHistory(TriggerRequest) Then
                'The Create of a blank folder was detected before the folder creation was completed.  
                'Throw out the event, then queue a new change after a couple seconds delay
                NewRequest = TriggerRequest.Clone(False, False, False)
                With NewRequest
                    .WhenToProcess = Date.UtcNow.AddSeconds(2)
                    .FileAction = eValidateDir
                    .ChangeEvent = SPIEnums.MonitorChangeEvents.eMonitorCreated
                    .Subfolder = CurJobItem.SubDir
                    .PrimaryFileName = ActnFileName
                    .NodeItemId = .IdxRel.ToString & "|" & .Subfolder.ToUpperInvariant
                    .ParentRequestId = Guid.Empty
                End With
                Call ScanManager.CreateScanFromFileTaskRequest(NewRequest, SureSyncEnums.ScanReasons.eNewFolder)
                Exit Function
            End If

            ' Reset at the start of every pass. CreateFileTaskRequest receives it for each
            ' qualifying root, so one pass can attach work for several roots to it.
            Dim Request As SPIFileIOShared.FileTaskRequest = Nothing
            ' Kept across passes, so a root that received an action, or was invalid or
            ' disconnected, is skipped in later passes. Roots that only log or take no action are
            ' not added.
            Dim ActionProcessedRootIds As New Generic.List(Of Guid)

            ' Each pass looks only at roots not yet handled. The loop ends when a pass leaves
            ' Request as Nothing, or when a pending duplicate write causes a reschedule.
            Do
                Request = Nothing

                For Each aRootPath As RootPathItem In CurJobItem.Roots.RootPathDictionary.Values
                    Dim RootPath As RootPathItem = aRootPath

                    If ActionProcessedRootIds.Contains(RootPath.RootPathId) Then Continue For

                    ' A root flagged for invalidation is invalidated but not marked processed, so
                    ' a later pass looks at it again.
                    If RootPath.InvalidateRequested Then
                        CurJobItem.InvalidatePath(RootPath)
                    ElseIf Not RootPath.IsFolderValid Then
                        ActionProcessedRootIds.Add(RootPath.RootPathId)
                    ElseIf Not RootPath.ComService.FileIOConnected Then
                        'Connection to remote agent was lost
                        If CurJobItem.InvalidatePath(RootPath) Then Exit Function
                        ActionProcessedRootIds.Add(RootPath.RootPathId)
                    Else
                        ' In synchronize runs, each destination's permission level on the current
                        ' folder is checked against the source before its action is read.
                        If SyncRunMode = SyncRunModes.eSynchronize AndAlso SourceRootPathForFile IsNot Nothing AndAlso aRootPath IsNot SourceRootPathForFile Then
                            'Check permission level of root path on current folder
                            Call CanCopySecurity(SourceRootPathForFile, RootPath, False)
                        End If

                        With RootPath.RootFileHist
                            ' Leftover marker states are folded into eRuleActionNone so that they
                            ' fall into the no-action case below.
                            If .DirAction = SyncActions.eMarkedAsNew OrElse .DirAction = SyncActions.eNone Then .DirAction = SyncActions.eRuleActionNone
                            If .FileAction = SyncActions.eMarkedAsNew Then .FileAction = SyncActions.eRuleActionNone
                            ' For folders the DirAction decides, unless FileAction holds an
                            ' include/exclude error, a rule error, or a dive-to-archive or
                            ' copy-to-archive request, which override it. For files the FileAction
                            ' always decides.
                            If DirFound AndAlso .FileAction <> SyncActions.eRuleActionIncludeExcludeError AndAlso .FileAction <> SyncActions.eRuleError AndAlso .FileAction <> SyncActions.eDiveToArchiveRequest AndAlso .FileAction <> SyncActions.eCopyToArchiveRequest Then
                                aSyncAction = .DirAction
                            Else
                                aSyncAction = .FileAction
                            End If
                        End With

                        Select Case aSyncAction

                            ' None of the first five cases builds a request or marks the root
                            ' processed.
                            Case SyncActions.eRuleActionNone
                                'No copy action requested

                            Case SyncActions.eRuleActionCancelled

                            Case SyncActions.eRuleActionCopyRequest

                            Case SyncActions.eMsgNoActionAffected
                                'Rule validation returned status in file histories, but path did not qualify for ANY action methods

                            Case SyncActions.eFolderNotFound  'this was detected at the rule level
                                'nothing to do in this case

                            Case SyncActions.eDeleteRequest
                                ' DeletesToQueue is cleared for files, for jobs with archive roots
                                ' and for mirror jobs; otherwise it follows the rule's
                                ' AllowTruncateDelete. Once False it stays False for the remaining
                                ' roots and passes.
                                If Not DirFound OrElse CurJobItem.HasArchiveRoots OrElse (CurJobItem.Flags And JobItem.JobFlags.MirrorFlag) Then
                                    DeletesToQueue = False
                                End If

                                If DeletesToQueue Then
                                    DeletesToQueue = ActnRuleItem.AllowTruncateDelete
                                End If

                                ' A delete request is built for any file, for a folder while
                                ' DeletesToQueue holds, or when the masked trigger flags equal the
                                ' value compared here.
                                If Not DirFound OrElse DeletesToQueue OrElse (TriggerRequest.Flags And 16711680) = 983040 Then
                                    If CreateFileTaskRequest(Request, TriggerRequest, eDeleteRequest, RootPath.RootPathId, ActnFileName, ActnFlags) Then
                                        ' Folder deletes are held back 2 seconds before
                                        ' processing.
                                        If DirFound Then Request.WhenToProcess = Date.UtcNow.AddSeconds(2)

                                        If DeletesToQueue Then
                                            ' Only the first action path whose RootIndex matches
                                            ' this root is flagged eSkip.
                                            For ActionIdx As Int32 = 0 To Request.ActionPaths.Length - 1
                                                Dim aActionPath As ActionPath = Request.ActionPaths(ActionIdx)
                                                If aActionPath.RootIndex = RootPath.RootIndex Then
                                                    aActionPath.Flags = aActionPath.Flags Or ActionPathFlags.eSkip
                                                    Exit For
                                                End If
                                            Next
                                        End If
                                        ActionProcessedRootIds.Add(RootPath.RootPathId)
                                        ' An FTP root ends this pass after its delete; the
                                        ' remaining roots are handled in the next pass with a
                                        ' fresh Request.
                                        If RootPath.IsFtp Then Exit For
                                    End If
                                End If

                            Case SyncActions.eCopyDestinationCreateRequest, _
                                    SyncActions.eApplyChangeFileRequest, _
                                    SyncActions.DoToStamp, _
                                    SyncActions.eRenameRequest, _
                                    SyncActions.eDeleteDestinationRequest

                                ' Archive roots reserve 10 characters within 260, so a
                                ' 251-character name gives 261 and is rejected. No request is
                                ' created, but the root is marked processed.
                                If RootPath.IsArchiveRoot AndAlso Len(ActnFileName) + 10 > 260 Then
                                    RootPath.RootFileHist.FileAction = SyncActions.eCannotChangeArchiveFileName
                                    ActionProcessedRootIds.Add(RootPath.RootPathId)
                                    Call cSyncCommon.LogEvent(SPIBase.EventSeverity.eError, SPIBase.EventCategory.eArchiveNaming, SPI_Msg(2434), Nothing, RootPath.PathFromRoot(True, True), False,
                                                       RootPath.ComServiceName, , , , CurJobItem.RelationId, , True, Nothing, RootPath.RootPathId, CurJobItem.CurrentNodeItem.FolderId,
                                                       "[" & RootPath.ComService.DisplayName(False) & "]" & RootPath.PathFromRoot(True, True), MFTEnums.AlertFilter_FilterTypes.eMissingArchive)
                                Else
                                    ' The name fits within the archive limit, or the root is not
                                    ' an archive root, so the specific request is chosen here.
                                    Select Case aSyncAction

                                        ' A stamp (the destination's attributes, case or dates differ) copies the
                                        ' source again, which gives the destination all three.
                                        Case SyncActions.eCopyDestinationCreateRequest, SyncActions.eApplyChangeFileRequest, SyncActions.DoToStamp
                                            Dim FileTaskAction As SPIFileIOShared.FileTaskRequest.ActionRequests

                                            'Only update license information when we have confirmed the actual file action on the current destination
                                            If cSPI.ProductCategory = SPIBase.ProductCategories.eSPIFile Then
                                                ' License limits are checked only for the eSPIFile
                                                ' product category, and only when at least one of
                                                ' the six limits is set.
                                                Dim LicenseStatus As SPI_LicenseSummary = cSyncLicense.cSPILicense.LicenseSummary(cSPI.MELRADEX_ProductId)

                                                If LicenseStatus.Limit1Each > 0 OrElse LicenseStatus.Limit1Total > 0 OrElse LicenseStatus.Limit2Each > 0 OrElse LicenseStatus.Limit2Total > 0 OrElse LicenseStatus.Limit3Each > 0 OrElse LicenseStatus.Limit3Total > 0 Then
                                                    ' Limit 1 is tested before limit 2, so only one
                                                    ' critical event is logged even when both totals are
                                                    ' exceeded. Either case cancels the job as failed
                                                    ' and returns with nothing queued for this item.
                                                    If LicenseStatus.Limit1TotalCurrent > LicenseStatus.Limit1Total Then
                                                        cSPI.SPI_ErrClear()
                                                        ' The message is filled with the product name, the
                                                        ' limit formatted as a byte count, and
                                                        ' SyncObjTypeName.
                                                        cSyncCommon.LogEvent(SPIBase.EventSeverity.eCritical, SPIBase.EventCategory.eLicensing, String.Format(SPI_Msg(4377) & SPI_Msg(4798), cSPI.ProductName, cSPI.SPI_ByteCountToString(LicenseStatus.Limit1Total), SyncObjTypeName), , , , , , , , CurJobItem.RelationId, , True, , , , , MFTEnums.AlertFilter_FilterTypes.eLicense)
                                                        cSyncWatch.CancelJob(SyncStsTypes.eFailed)
                                                        Exit Function
                                                    ElseIf LicenseStatus.Limit2TotalCurrent > LicenseStatus.Limit2Total Then
                                                        cSPI.SPI_ErrClear()
                                                        cSyncCommon.LogEvent(SPIBase.EventSeverity.eCritical, SPIBase.EventCategory.eLicensing, String.Format(SPI_Msg(4379) & SPI_Msg(4798), cSPI.ProductName, cSPI.SPI_ByteCountToString(LicenseStatus.Limit2Total), SyncObjTypeName), , , , , , , , CurJobItem.RelationId, , True, , , , , MFTEnums.AlertFilter_FilterTypes.eLicense)
                                                        cSyncWatch.CancelJob(SyncStsTypes.eFailed)
                                                        Exit Function
                                                    End If
                                                End If
                                            End If

                                            ' A copy request on the source's file history (for a
                                            ' file) or on its folder history chooses the
                                            ' directory-copy validation; any other create, apply
                                            ' or stamp action uses plain eValidateCopy.
                                            If (SourceRootPathForFile.RootFileHist.FileAction = SyncActions.eRuleActionCopyRequest AndAlso Not DirFound) OrElse (SourceRootPathForFile.RootFileHist.DirAction = SyncActions.eRuleActionCopyRequest) Then
                                                FileTaskAction = SPIFileIOShared.FileTaskRequest.ActionRequests.eValidateCopyDir
                                            Else
                                                FileTaskAction = SPIFileIOShared.FileTaskRequest.ActionRequests.eValidateCopy
                                            End If
                                            ' On archive roots the ArchiveType records a file as
                                            ' archived-deleted and a folder as an archive version.
                                            If RootPath.IsArchiveRoot Then
                                                If Not DirFound Then
                                                    RootPath.RootFileHist.ArchiveType = SPIEnums.ArchInternalTypes.eArchiveDeleted
                                                Else
                                                    RootPath.RootFileHist.ArchiveType = SPIEnums.ArchInternalTypes.eArchiveVersion
                                                End If
                                            End If
                                            If CreateFileTaskRequest(Request, TriggerRequest, FileTaskAction, RootPath.RootPathId, ActnFileName, ActnFlags) Then
                                                ActionProcessedRootIds.Add(RootPath.RootPathId)

                                                ' Copy flags are set per destination root, and
                                                ' requests triggered from the request monitor also
                                                ' include directories.
                                                Call SetCopyRequestFlags(Request, RootPath)
                                                If (TriggerRequest.Flags And FromRequestMonitor) Then
                                                    Request.Flags = Request.Flags Or FileTaskRequest.RequestFlags.eIncludeDirectories
                                                End If
                                            End If

                                        Case SyncActions.eRenameRequest
                                            ' Defaults to a rename-copy. A caller-supplied
                                            ' NewFileName chooses a true rename and sets
                                            ' RenameQueued.
                                            Dim RenameAction As SPIFileIOShared.FileTaskRequest.ActionRequests = SPIFileIOShared.FileTaskRequest.ActionRequests.eValidateRenameCopy
                                            If Len(NewFileName) > 0 Then
                                                RenameAction = SPIFileIOShared.FileTaskRequest.ActionRequests.eValidateRename
                                                RenameQueued = True
                                            ElseIf SourceRootPathForFile IsNot Nothing AndAlso aRootPath IsNot SourceRootPathForFile AndAlso RootPath.RootFileHist.FileName <> SourceRootPathForFile.RootFileHist.FileName Then
                                                'Destination rename should be used here--really updates the corresponding endpoint
                                                NewFileName = CurJobItem.SubDir & SourceRootPathForFile.RootFileHist.FileName
                                                RenameAction = SPIFileIOShared.FileTaskRequest.ActionRequests.eValidateRename
                                            End If

                                            If CreateFileTaskRequest(Request, TriggerRequest, RenameAction, RootPath.RootPathId, ActnFileName, ActnFlags, NewFileName) Then
                                                ' Only the rename-copy form needs copy flags,
                                                ' because it copies the source as well.
                                                If RenameAction = SPIFileIOShared.FileTaskRequest.ActionRequests.eValidateRenameCopy Then Call SetCopyRequestFlags(Request, RootPath)
                                                ActionProcessedRootIds.Add(RootPath.RootPathId)
                                            End If

                                        Case SyncActions.eDeleteDestinationRequest
                                            ' The delete-destination request also gets copy flags
                                            ' for this root once it is built.
                                            If CreateFileTaskRequest(Request, TriggerRequest, eDeleteDestinationRequest, RootPath.RootPathId, ActnFileName, ActnFlags) Then
                                                ActionProcessedRootIds.Add(RootPath.RootPathId)

                                                Call SetCopyRequestFlags(Request, RootPath)
                                            End If

                                    End Select
                                End If

                            ' Logs one event chosen by flag priority: include, then exclude, then
                            ' dive, and otherwise an audit that lists the flags. The root is not
                            ' marked processed.
                            Case SyncActions.eRuleActionIncludeExcludeError
                                'Item was not authorized to be copied, rename, or delete
                                cSPI.SPI_ErrClear()
                                With RootPath.RootFileHist
                                    If (.Flags And FileHist.FileFlags.eIncludeRepError) Then
                                        Call cSyncCommon.LogEvent(SPIBase.EventSeverity.eError, SPIBase.EventCategory.eRuleOperation, SPI_Msg(424), Nothing, RootPath.PathFromRoot(True, True), False,
                                            RootPath.ComServiceName, , , , CurJobItem.RelationId, , True, Nothing, RootPath.RootPathId, CurJobItem.CurrentNodeItem.FolderId,
                                            "[" & RootPath.ComService.DisplayName(False) & "]" & RootPath.PathFromRoot(True, True), MFTEnums.AlertFilter_FilterTypes.eRuleError)
                                    ElseIf (.Flags And FileHist.FileFlags.eExcludeRepError) Then
                                        Call cSyncCommon.LogEvent(SPIBase.EventSeverity.eError, SPIBase.EventCategory.eRuleOperation, SPI_Msg(6162) & SPI_Msg(6164), Nothing, RootPath.PathFromRoot(True, True), False,
                                            RootPath.ComServiceName, , , , CurJobItem.RelationId, , True, Nothing, RootPath.RootPathId, CurJobItem.CurrentNodeItem.FolderId,
                                            "[" & RootPath.ComService.DisplayName(False) & "]" & RootPath.PathFromRoot(True, True), MFTEnums.AlertFilter_FilterTypes.eRuleError)
                                    ElseIf (.Flags And FileHist.FileFlags.eDiveRepError) Then
                                        Call cSyncCommon.LogEvent(SPIBase.EventSeverity.eError, SPIBase.EventCategory.eArchiveAction, SPI_Msg(425), Nothing, RootPath.PathFromRoot(True, True), False,
                                            RootPath.ComServiceName, , , , CurJobItem.RelationId, , True, Nothing, RootPath.RootPathId, CurJobItem.CurrentNodeItem.FolderId,
                                            "[" & RootPath.ComService.DisplayName(False) & "]" & RootPath.PathFromRoot(True, True), MFTEnums.AlertFilter_FilterTypes.eMissingArchive)
                                    Else
                                        Call cSyncCommon.LogEvent(SPIBase.EventSeverity.eAudit, SPIBase.EventCategory.eArchiveAction, SPI_Msg(4796) & String.Format(SPI_Msg(4797), .Flags.ToString), Nothing, RootPath.PathFromRoot(True, True), False,
                                            RootPath.ComServiceName, , , , CurJobItem.RelationId, , True, Nothing, RootPath.RootPathId, CurJobItem.CurrentNodeItem.FolderId,
                                            "[" & RootPath.ComService.DisplayName(False) & "]" & RootPath.PathFromRoot(True, True), MFTEnums.AlertFilter_FilterTypes.eNone)
                                    End If
                                End With
                                ' Ends the root loop for this pass, so the remaining roots are
                                ' looked at only if a request was already built and another pass
                                ' follows.
                                Exit For

                            Case SyncActions.eRuleError
                                ' The error is logged only when a rule is in effect.
                                If ActnRuleNum <> 0 Then
                                    cSPI.SPI_ErrClear()
                                    Call cSyncCommon.LogEvent(SPIBase.EventSeverity.eError, SPIBase.EventCategory.eRuleValidation, SPI_Msg(426), Nothing, RootPath.PathFromRoot(True, True), False, RootPath.ComServiceName, , , , CurJobItem.RelationId, , True, Nothing, RootPath.RootPathId, CurJobItem.CurrentNodeItem.FolderId, "[" & RootPath.ComService.DisplayName(False) & "]" & RootPath.PathFromRoot(True, True), MFTEnums.AlertFilter_FilterTypes.eMissingArchive)
                                End If
                                'SourceRootPathForFile should not exist in this condition
                                SourceRootPathForFile = Nothing
                                Exit For

                            ' eArchiveRequest records the object as deleted (alternate type), and
                            ' eCopyToArchiveRequest records it as a copy. Both use the same
                            ' archive validation request.
                            Case SyncActions.eArchiveRequest, SyncActions.eCopyToArchiveRequest
                                If aSyncAction = SyncActions.eArchiveRequest Then
                                    RootPath.RootFileHist.ArchiveType = SPIEnums.ArchInternalTypes.eArchiveObjectDeletedAlt
                                Else
                                    RootPath.RootFileHist.ArchiveType = SPIEnums.ArchInternalTypes.eArchiveObjectCopy
                                End If
                                If CreateFileTaskRequest(Request, TriggerRequest, eValidateArchive, RootPath.RootPathId, ActnFileName, ActnFlags) Then
                                    Dim aActionPath As ActionPath
                                    Dim aRootPathItem As RootPathItem
                                    ' Each action path is mapped back to its root by RootIndex.
                                    ' Every archive root's path receives that root's selected
                                    ' archive version and the eArchiveFileEntry flag, not just the
                                    ' current root's path.
                                    For Each aActionPath In Request.ActionPaths
                                        aRootPathItem = CurJobItem.Roots.RootPathsByRootIndex(aActionPath.RootIndex)
                                        If aRootPathItem.IsArchiveRoot Then
                                            aActionPath.ArchiveVersion = aRootPathItem.RootFileHist.ArchiveSelVer
                                            aActionPath.Flags = aActionPath.Flags Or SPIFileIOShared.ActionPath.ActionPathFlags.eArchiveFileEntry
                                        End If
                                    Next
                                    ActionProcessedRootIds.Add(RootPath.RootPathId)
                                End If

                            ' Follows the archive pattern above, but records a version, applies
                            ' copy flags, and uses the archive-version validation.
                            Case SyncActions.eDiveToArchiveRequest
                                RootPath.RootFileHist.ArchiveType = SPIEnums.ArchInternalTypes.eArchiveVersion
                                If CreateFileTaskRequest(Request, TriggerRequest, eValidateArchiveVer, RootPath.RootPathId, ActnFileName, ActnFlags) Then
                                    Call SetCopyRequestFlags(Request, RootPath)
                                    Dim aActionPath As ActionPath
                                    Dim aRootPathItem As RootPathItem
                                    For Each aActionPath In Request.ActionPaths
                                        aRootPathItem = CurJobItem.Roots.RootPathsByRootIndex(aActionPath.RootIndex)
                                        If aRootPathItem.IsArchiveRoot Then
                                            aActionPath.ArchiveVersion = aRootPathItem.RootFileHist.ArchiveSelVer
                                            aActionPath.Flags = aActionPath.Flags Or SPIFileIOShared.ActionPath.ActionPathFlags.eArchiveFileEntry
                                        End If
                                    Next
                                    ActionProcessedRootIds.Add(RootPath.RootPathId)
                                End If

                            Case SyncActions.eReplicaArchiveRequest
                                ' Replica archiving records the replica type and sets copy flags
                                ' once the request exists.
                                RootPath.RootFileHist.ArchiveType = SPIEnums.ArchInternalTypes.eArchiveReplica
                                If CreateFileTaskRequest(Request, TriggerRequest, eValidateReplica, RootPath.RootPathId, ActnFileName, ActnFlags) Then
                                    ActionProcessedRootIds.Add(RootPath.RootPathId)
                                    Call SetCopyRequestFlags(Request, RootPath)
                                End If

                            Case Else
                                ' Any action code not listed here throws. The Catch block attaches
                                ' the error and rethrows, and the Finally block still runs.
                                Throw New ApplicationException("Unrecognized SyncAction code")

                        End Select
                    End If
                Next

                If Request IsNot Nothing Then
                    ' For rename, rename-copy, archive-version and replica requests, the source's
                    ' action path is marked eSourceNotFound and SourcePathIdx is set to -1, so
                    ' these requests carry no source path index.
                    If Request.FileAction = eValidateRename OrElse Request.FileAction = eValidateRenameCopy OrElse Request.FileAction = eValidateArchiveVer OrElse Request.FileAction = eValidateReplica Then
                        Request.ActionPaths(Request.SourcePathIdx).ActionResult = SPIFileIOShared.ActionPath.ActionResults.eSourceNotFound
                        Request.SourcePathIdx = -1
                    End If

                    ' Preview runs write a record instead of queueing, and WriteCompleted stays
                    ' False, so the Finally block's checkpoint and history rules still follow
                    ' their preview exclusions.
                    If SyncRunMode = SyncRunModes.eArchivePreview Then
                        Dim ArchiveVersionNum As Int32 = 0
                        If SourceRootPathForFile IsNot Nothing AndAlso SourceRootPathForFile.IsArchiveRoot Then
                            ' A version count is looked up only when the source is an archive
                            ' root; otherwise 0 is written.
                            ArchiveVersionNum = CurJobItem.CurrentNodeItem.NumArchiveVersions(SourceRootPathForFile)
                        End If

                        WritePreviewRecord(Request, ArchiveVersionNum)
                    Else
                        ' Checked only before the first write of this call and only for files. A
                        ' matching pending request makes this one retry 10 seconds later with one
                        ' more attempt counted, and ends the loop.
                        If Not WriteCompleted AndAlso Not Request.IsFolder AndAlso cQueueMgr.RequestAlreadyExists(Request) Then
                            'If a file system write is already pending for this file do not duplicate the request
                            Request.WhenToProcess = Date.UtcNow.AddSeconds(10)
                            Request.FileRetriesAttempted += 1
                            Call ScanManager.CreateScanFromFileTaskRequest(Request, SureSyncEnums.ScanReasons.eQueueRetry)
                            Exit Do
                        End If

                        ' Only the first folder copy of the call is recorded, and only if one of
                        ' its action paths succeeded with a zero last-write time.
                        If Request.IsFolder AndAlso Request.FileAction = eValidateCopy AndAlso Len(FolderFirstLine) = 0 Then
                            For Each aActionPath As ActionPath In Request.ActionPaths
                                If aActionPath.ActionResult = ActionResults.eSuccess AndAlso aActionPath.SuperOpenParams.CurLastWriteTime = 0 Then
                                    FolderFirstLine = Request.NodeItemId
                                    MoveToHistoryFileName = Request.PrimaryFileName
                                    Exit For
                                End If
                            Next
                        End If

                        ' Returns the later of the source's current modification date and its new
                        ' create date. For example, a modification at 10:00 with a create at 10:05
                        ' returns 10:05.
                        If Request.IsCopyAction Then
                            With Request.ActionPaths(Request.SourcePathIdx)
                                QueueActions = .SuperOpenParams.CurModificationDate
                                If .SuperOpenParams.NewCreateDate > .SuperOpenParams.CurModificationDate Then QueueActions = .SuperOpenParams.NewCreateDate
                            End With
                        End If

                        Call SplitAndQueueRequest(Request)
                        ' Marks that at least one request was queued. This disables the duplicate
                        ' check for later passes and the Finally block's checkpoint and history
                        ' deletion.
                        WriteCompleted = True
                    End If
                Else
                    Exit Do
                End If
            Loop

            ' After a new folder was queued for copy in a job with archive roots, the routine
            ' waits for the folder create to finish before returning.
            If Len(FolderFirstLine) > 0 AndAlso SyncRunMode <> SyncRunModes.eArchivePreview AndAlso CurJobItem.HasArchiveRoots Then
                'check whether folder create has finished
                If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg("Waiting for folder create to finish. ", True, True)

                ' Polls every 60 ms, processing completed tasks for the current node, and gives up
                ' after 30 seconds or as soon as any root stops being valid.
                Dim WaitTo As Date = Date.UtcNow.AddSeconds(30)
                While cQueueMgr.FileInUse(FolderFirstLine, MoveToHistoryFileName)
                    Call ProcessCompletedFileTasks(CurJobItem.CurrentNodeItem.NodeItemId)
                    If Date.UtcNow > WaitTo OrElse CurJobItem.Roots.NumValidPaths <> CurJobItem.Roots.RootPathDictionary.Count Then Exit While
                    System.Threading.Thread.Sleep(60)
                End While
            End If

        Catch ex As Exception
            ' The error is attached to the module's error state and rethrown unchanged.
            Call SPI_AssertErrAttach(ex)
            Throw

        Finally
            'Initial file creation can be replied to internally.  Checkpoint the request now if actions were not created for it.
            If Not WriteCompleted AndAlso SyncRunMode <> SyncRunModes.eArchivePreview AndAlso Not (TriggerRequest.IsFolder OrElse TriggerRequest.IsFolderScan) Then
                ' Only file triggers are checkpointed here. Folder and folder-scan triggers, and
                ' preview runs, are skipped when nothing was queued.
                Call cSyncWatch.CheckpointRequest(TriggerRequest, False)
            End If

            If Not WriteCompleted AndAlso SyncRunMode <> SyncRunModes.eArchivePreview AndAlso SyncRunMode <> SyncRunModes.eFileComparison Then
                ' History is removed only when nothing was queued outside preview and comparison
                ' runs, and only when history is not being saved or no rule applies.
                If Not ActnSaveHistory OrElse ActnRuleNum = 0 Then
                    If ActnFileActionsRow IsNot Nothing Then
                        ' A folder whose trigger names the wildcard "*" keeps its history; files
                        ' and named folders have theirs deleted.
                        If Not DirFound OrElse TriggerRequest.PrimaryFileName <> "*" Then
                            Call DeleteDBHistory(True)
                        End If
                    End If
                End If
            End If

            If DirFound AndAlso SyncRunMode <> SyncRunModes.eArchivePreview Then
                If DeletesToQueue Then
                    Dim RootPath As RootPathItem
                    Dim FileHist As FileHist

                    For Each RootPath In CurJobItem.Roots.RootPathDictionary.Values
                        FileHist = RootPath.RootFileHist

                        If RootPath.IsValid AndAlso FileHist.ModificationDate <> DBDateZero Then
                            If FileHist.DirAction <> SyncActions.eDeleteRequest Then
                                Exit For
                            Else
                                If (CurJobItem.Flags And JobItem.JobFlags.MirrorFlag) Then
                                    Exit For
                                End If
                            End If
                        End If
                        FileHist = Nothing
                    Next RootPath
                End If
            End If

            ' A newly created folder found by a queued scan, by a directory-including request, or
            ' by a recreate-folder reason gets a follow-up scan of its contents.
            If Len(FolderFirstLine) > 0 AndAlso TriggerRequest.IsFolder AndAlso Not TriggerRequest.IsFolderScan Then
                If TriggerRequest.FromQueuedScan OrElse (TriggerRequest.Flags And eIncludeDirectories) OrElse (TriggerRequest.MonReason And SureSyncEnums.ScanReasons.eRecreateFolder) Then
                    cSPI.cSPILog.InsertMsg("Generating scan of new folder.", True, True)
                    Dim FolderScanRequest As SPIFileIOShared.FileTaskRequest = TriggerRequest.Clone(False, False, False)
                    With FolderScanRequest
                        ' Due 4 seconds from now. The subfolder is the trigger's subfolder plus
                        ' the folder name plus a backslash, so \Docs\ and New give \Docs\New\,
                        ' scanned with the wildcard "*".
                        .WhenToProcess = Date.UtcNow.AddSeconds(4)
                        .FileAction = SPIFileIOShared.FileTaskRequest.ActionRequests.eValidateDir
                        .Flags = .Flags Or SPIFileIOShared.FileTaskRequest.RequestFlags.eMonitorDir
                        .ChangeEvent = SPIEnums.MonitorChangeEvents.eMonitorCreated
                        .Subfolder = TriggerRequest.Subfolder + TriggerRequest.PrimaryFileName + "\"
                        .PrimaryFileName = "*"
                        .NodeItemId = .IdxRel.ToString & "|" & .Subfolder.ToUpperInvariant
                        .FileRetriesAttempted = 1

                        ' The file reference number and USN copied from the trigger are cleared on
                        ' every action path of the scan request.
                        For Each aAction As SPIFileIOShared.ActionPath In .ActionPaths
                            aAction.FRN = New SPIFileIOShared.FRN With {.FRN1 = 0, .FRN2 = 0}
                            aAction.USN = 0
                        Next

                        .QueuePriority = 100
                    End With

                    Call ScanManager.CreateScanFromFileTaskRequest(FolderScanRequest, SureSyncEnums.ScanReasons.eNewFolder)

                    ' Triggers from the request monitor also queue the scan as journal work. A
                    ' duplicate is logged and dropped, and a scan of the root subfolder "\" marks
                    ' the job's root scan as pending.
                    If (TriggerRequest.Flags And FromRequestMonitor) Then
                        If Not cQueueMgr.QueueJrnlWork(FolderScanRequest) Then
                            cSPI.cSPILog.InsertMsg("Duplicate journal request ignored. ", True, True)
                            FolderScanRequest = Nothing
                        Else
                            If FolderScanRequest.IsFolderScan AndAlso FolderScanRequest.Subfolder = "\" Then
                                JobSet(FolderScanRequest.IdxRel).RootScanPending = True
                            End If
                        End If
                    End If
                End If
            End If

            ' Always runs, pairing with the SPIEnter call at the top, whichever path ended the
            ' function.
            Call cSPI.SPIExit(EnterId)
        End Try

    End Function

End Module
End Namespace
