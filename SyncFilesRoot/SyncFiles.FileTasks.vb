' Builds the per-file task request that sync jobs queue for each file or folder event, filling in
' one action path for every root path of the current job. The single function reads module-level
' state set up before the call: the current job item and node, the active rule and its number, the
' source root path for the file, the folder flag and the job priority definitions. A request is
' either created here or an existing one is updated for one more root path. Every root path in the
' job gets a slot in the request's action paths, in the order the root path dictionary yields
' them.
Imports SPIComConfigLib
Imports SPIComServiceSetLib
Imports SPIFileIOShared
Imports QuaroTo
Imports SPIStdBaseLib
Imports SPIStdEnumLib.SPIEnums
Imports SPIStdEnumLib
Imports SPIStdEnumLib.WinAPIs
Namespace SyncFilesRoot
    Partial Module SyncFiles

        ''' <summary>
        ''' Creates Request when it is Nothing, or adds one root path to an existing Request whose
        ''' action matches NewAction. Returns True once every root path has been visited, and False
        ''' without touching Request when an existing request has a different action. TriggerRequest
        ''' is the request that caused this one; its event time, retry counts, queue id, trigger
        ''' path index and change-journal data are carried over. NewFileName, when given, is copied
        ''' to every non-source path. Exceptions are attached to the error report and rethrown.
        ''' </summary>
        Friend Function CreateFileTaskRequest( _
            ByRef Request As FileTaskRequest, _
            ByVal TriggerRequest As FileTaskRequest, _
            ByVal NewAction As FileTaskRequest.ActionRequests, _
            ByVal RootPathId As Guid, _
            ByVal FileName As String, _
            ByVal FileActnFlags As FileTaskRequest.FileActionsFlags, _
            Optional ByVal NewFileName As String = "") As Boolean

            Dim NewRequest As Boolean
            Dim RootPathIdx As Integer
            Dim SourceRootPath As RootPathItem

            ' The level returned by SPIEnter is handed back to SPIExit in the Finally block, so
            ' the trace exit runs on every path out of the function, including the early Exit Try.
            Dim EnterLevel As Integer
            Try
                EnterLevel = cSPI.SPIEnter("SyncFiles.CreateFileTaskRequest", CType(1, SPIBase.EnterExitTraceLevels))
                ' A request already built for another action cannot be reused. Leaving the Try
                ' here skips the final Return True, so the caller gets False from the last line
                ' and Request is left unchanged.
                If Request IsNot Nothing AndAlso Request.FileAction <> NewAction Then
                    Exit Try
                End If

                ' Action paths are matched against this root by reference identity, so it must be
                ' the same object held in the job's root path dictionary.
                SourceRootPath = SourceRootPathForFile
                ' Folder creation and restore-delete requests have no source path. With
                ' SourceRootPath set to Nothing, no action path is marked as source, SourcePathIdx
                ' stays -1 and new attributes are not taken from a source history.
                If NewAction = FileTaskRequest.ActionRequests.FolderCreate OrElse NewAction = FileTaskRequest.ActionRequests.FileRestoreDelete Then
                    SourceRootPath = Nothing
                End If

                'Update the new request
                If Request Is Nothing Then
                    NewRequest = True
                    ' Only checked when a request is created. The test ignores case: with SubDir
                    ' "Docs\" and FileName "a.txt", a NewFileName of "DOCS\A.TXT" leaves
                    ' m_GeneratedRename alone, while "Docs\b.txt" sets it. This function never
                    ' sets it back to False.
                    If Len(NewFileName) > 0 Then
                        If String.Concat(CurJobItem.SubDir, FileName).ToUpperInvariant <> NewFileName.ToUpperInvariant Then
                            m_GeneratedRename = True
                        End If
                    End If
                    ' The action path array is sized from the root path count, and the loop below
                    ' fills it by position. A later call for the same request reaches the same
                    ' slots only while the dictionary holds the same entries in the same order.
                    Request = New FileTaskRequest(CurJobItem.Roots.RootPathDictionary.Count)
                    With Request
                        .RequestId = System.Guid.NewGuid
                        .AgentCompressLevel = CurJobItem.CompressLevel
                        .ex = Nothing
                        .EventTime = TriggerRequest.EventTime
                        .FileAction = NewAction
                        .FileActionsRow = ActnFileActionsRow
                        .FileActnFlags = FileActnFlags
                        ' A job that deletes on the destination only marks each of its new
                        ' requests so the delete is checked against a backup.
                        If (CurJobItem.Flags And SJFlagsEnum.JobSyncDeleteDestOnly) <> 0 Then
                            .FileActnFlags = .FileActnFlags Or FileTaskRequest.FileActionsFlags.VerifyBackupDelete
                        End If

                        If CBool(CurJobItem.Flags And SJFlagsEnum.JobCopyNoCreateFolderUntilNeeded) Then
                            .FileActnFlags = .FileActnFlags Or FileTaskRequest.FileActionsFlags.DelayFolderCreate
                        End If
                        .FileRetriesAllowed = CurJobItem.RetryFileCount
                        .FileRetriesAttempted = TriggerRequest.FileRetriesAttempted
                        .FileRetryDelay = CInt(CurJobItem.RetryFileWait)
                        .IdxRel = CurJobItem.RelIndex
                        ' A request triggered by a folder scan always starts with FromQueuedScan
                        ' False. Any other trigger passes its own value through.
                        If TriggerRequest.IsFolderScan Then
                            .FromQueuedScan = False
                        Else
                            .FromQueuedScan = TriggerRequest.FromQueuedScan
                        End If
                        ' DirFound is module state describing the current item, so it has to be
                        ' set for this file before the call.
                        .IsFolder = DirFound
                        .HasFtpActionPath = False
                        .NodeItemId = CurJobItem.CurrentNodeItem.NodeItemId
                        .OpenRetriesAllowed = 0
                        .OpenRetriesAttempted = TriggerRequest.OpenRetriesAttempted
                        .OpenRetryDelay = 0
                        .PrimaryFileName = FileName
                        .QID = TriggerRequest.QID
                        .RuleNum = ActnRuleNum
                        ' It stays -1 unless the loop below meets the source root path.
                        .SourcePathIdx = -1
                        .Subfolder = CurJobItem.SubDir
                        .TaskFinishTime = SPIBase.DBDateZero
                        .TriggerPathIdx = TriggerRequest.TriggerPathIdx
                        .WhenToProcess = Date.UtcNow
                        .MaxNetLoad = CInt(JobSet.PriorityDefs.MaxNetLoad(PriorityIdx))
                        .PeakBandwidth = JobSet.PriorityDefs.PeakBandwidth(PriorityIdx)
                        .MaxDataBlocksize = JobSet.PriorityDefs.PriorityMaxBlockSize(PriorityIdx)
                        .ThreadPriority = JobSet.PriorityDefs.TaskPriority(PriorityIdx)

                        'if 128kb or less bandwidth use 16kb blocks
                        'if 1024kb or less bandwidth use 32kb blocks
                        If .PeakBandwidth <> 0 AndAlso .PeakBandwidth <= 1024 AndAlso .MaxDataBlocksize > 32768 Then
                            ' Block size is only capped when a nonzero peak bandwidth is at most
                            ' 1024 and the priority block size is above 32768. Example: bandwidth
                            ' 100 with a 65536 block gives 32768, then 16384 because 100 is at
                            ' most 128. Bandwidth 100 with a 24576 block is left at 24576, since
                            ' the outer test fails.
                            .MaxDataBlocksize = 32768
                            If .PeakBandwidth <= 128 Then
                                .MaxDataBlocksize = 16384
                            End If
                        End If

                        .Flags = CType(0, FileTaskRequest.RequestFlags)
                        ' Fewer valid paths than configured paths means at least one root is
                        ' unusable, and the request records that.
                        If CurJobItem.Roots.RootPathDictionary.Count <> CurJobItem.Roots.NumValidPaths Then
                            .Flags = .Flags Or FileTaskRequest.RequestFlags.RootPathsOffline
                        End If
                        If ActnRuleNum <> 0 Then
                            .OpenRetriesAllowed = ActnRuleItem.RetryBusyCount
                            .OpenRetryDelay = CInt(ActnRuleItem.RetryBusyWait)
                            ' Rule busy-wait delays under 30 are raised to 30.
                            If .OpenRetryDelay < 30 Then
                                .OpenRetryDelay = 30
                            End If
                            ' This default is applied after the 30 floor, so a SQL protection job
                            ' whose rule allows no busy retries ends up with 3 retries and a delay
                            ' of 12.
                            If CurJobItem.IsSQLProtectionJob AndAlso .OpenRetriesAllowed = 0 Then
                                .OpenRetriesAllowed = 3
                                .OpenRetryDelay = 12
                            End If
                            If (ActnRuleItem.Flags And RuleItem.RuleFlagsEnum.RuleCopyErrPrompt) <> 0 Then
                                .Flags = .Flags Or FileTaskRequest.RequestFlags.CopyWithPrompting
                            End If
                            If (ActnRuleItem.Flags And RuleItem.RuleFlagsEnum.RuleCopyDeletedFiles) <> 0 Then
                                .Flags = .Flags Or FileTaskRequest.RequestFlags.ConsiderDeletedFiles
                            End If
                            If CBool(ActnRuleItem.Flags2 And RuleItem.RuleFlags2Enum.RuleCopyShareDeletable) Then
                                .Flags = .Flags Or FileTaskRequest.RequestFlags.IncludeSharedFiles
                            End If
                        End If
                        If (TriggerRequest.Flags And FileTaskRequest.RequestFlags.SnapshotCreate) <> 0 Then
                            .Flags = .Flags Or FileTaskRequest.RequestFlags.FromSnapshotCreate
                            ' Requests that come from creating a snapshot get a fixed past process
                            ' time rather than the current time.
                            .WhenToProcess = #6/1/2001#
                        End If
                    End With
                End If

                'Update the ActionPaths
                RootPathIdx = -1

                ' RootPathIdx counts from 0 in step with the dictionary's enumeration, and it is
                ' the index used for ActionPaths, IdxPath, SourcePathIdx and the comparison with
                ' TriggerPathIdx.
                For Each tRootPath In CurJobItem.Roots.RootPathDictionary.Values
                    With tRootPath
                        RootPathIdx = RootPathIdx + 1
                        With Request.ActionPaths(RootPathIdx)
                            'Default the action to be done on the RootPath
                            'Typically that would be to make a Folder or set attributes
                            If RootPathId = tRootPath.RootPathId OrElse tRootPath Is SourceRootPath Then
                                ' Only the requested root or the source root can be marked as
                                ' needing work, and only when it is valid. An invalid match is
                                ' handled as if it had not matched.
                                If tRootPath.IsValid Then
                                    .ActionResult = ActionPath.ActionResults.ActionNeeded
                                    .AgentTimeDiff = tRootPath.ComService.ServerTimeDiff
                                    .ParentFolderId = CurJobItem.CurrentNodeItem.FolderId
                                Else
                                    ' The jump reuses the not-needed handling, so on an update an
                                    ' invalid target root keeps its existing action path
                                    ' untouched.
                                    GoTo SetBasicInitialRootPathResult
                                End If
                            Else
SetBasicInitialRootPathResult:
                                ' A new request marks every other root as not needed but still
                                ' fills in its details below. An update leaves other roots exactly
                                ' as earlier calls set them.
                                If NewRequest Then
                                    .ActionResult = ActionPath.ActionResults.NotNeeded
                                Else
                                    Continue For
                                End If
                            End If

                            .ArchiveVersion = 0
                            .ArchiveVersionPrior = 0
                            .BackupFolder = tRootPath.BackupRootPath
                            .AltRootPath = tRootPath.AltRootPath
                            .ComServiceAccessName = tRootPath.ComService.AccessName
                            .ComServerName = tRootPath.ComService.ComServerName
                            ' Copy statistics are only allocated for copy actions; other actions
                            ' leave this field as it was.
                            If Request.IsCopyAction Then
                                .CopyStats = New CopyStats
                            End If
                            .BytesDeleted = 0
                            .FileHistFlags = tRootPath.RootFileHist.Flags
                            .FileHistoryRow = CType(tRootPath.RootFileHist.FileHistoryRow(), Object)
                            .FRN = New FRN With {.FRN1 = 0, .FRN2 = 0}
                            .Flags = 0
                            .FtpProperties = tRootPath.FTPInfo
                            ' Seeing this kind of FTP server drops the queue manager's thread pool
                            ' size to 1. That change is made on shared state, not on the request,
                            ' so it affects more than this request.
                            If .FtpProperties IsNot Nothing AndAlso .FtpProperties.IsFileCatalystServer Then
                                cQueueMgr.MaxThreadPoolSize = 1
                            End If
                            .IdxPath = RootPathIdx
                            .IsFTP = tRootPath.IsFtp
                            ' At most one path can be the source, since the test is by reference.
                            ' Its index is stored on the request.
                            .IsSourcePath = tRootPath Is SourceRootPath
                            If .IsSourcePath Then
                                Request.SourcePathIdx = RootPathIdx
                            End If
                            ' Once any FTP path needs action the flag stays True; paths that are
                            ' not needed never set it.
                            Request.HasFtpActionPath = Request.HasFtpActionPath OrElse (.IsFTP AndAlso .ActionResult = ActionPath.ActionResults.ActionNeeded)
                            .RootPath = tRootPath.Path
                            If tRootPath.IsValid Then
                                .ServerName = tRootPath.Server.ServerName
                                ' For an archive root that is not the source, the name taken from
                                ' the archive path is replaced by the request's primary file name.
                                ' Invalid roots get no file name here.
                                .FileName = cSPI.SPI_GetFileFromPath(tRootPath.PathFromRoot(True, True, False, .IsSourcePath, tRootPath.RootFileHist.ArchiveFileVer, tRootPath.RootFileHist.ArchiveType))
                                If tRootPath.IsArchiveRoot AndAlso Not .IsSourcePath Then
                                    If .FileName <> Request.PrimaryFileName Then
                                        .FileName = Request.PrimaryFileName
                                    End If
                                End If
                            End If
                            'Set the NewFileName for each destination path
                            If Len(NewFileName) > 0 AndAlso tRootPath IsNot SourceRootPath Then
                                ' The source keeps an empty new name, so a rename only ever
                                ' applies to destination paths.
                                .NewFileName = NewFileName
                            Else
                                .NewFileName = ""
                            End If
                            .RootIndex = tRootPath.RootIndex
                            .SuperOpenParams = New SPIFileRequest2
                            .USN = 0
                            .USNDate = SPIBase.DBDateZero
                            .VolumeId = tRootPath.RelItem.RelationId
                            If tRootPath.IsValid Then
                                .VolumeKey = tRootPath.Volume.VolumeKey.ToUpperInvariant
                            Else
                                .VolumeKey = ""
                            End If

                            'If we're processing a specific trigger path, get the USN associated with that trigger path
                            If RootPathIdx = TriggerRequest.TriggerPathIdx Then
                                ' Only the slot whose index equals the trigger's path index
                                ' inherits its journal number, date and file reference. A trigger
                                ' index of -1 matches no slot.
                                .USN = TriggerRequest.ActionPaths(TriggerRequest.TriggerPathIdx).USN
                                .USNDate = TriggerRequest.ActionPaths(TriggerRequest.TriggerPathIdx).USNDate
                                .FRN = TriggerRequest.ActionPaths(TriggerRequest.TriggerPathIdx).FRN
                            End If

                            'Look up the FileHistory table and fill in CreateDfs CurModificationDate, 
                            'CurAttributes, and file CurFileSize
                            With .SuperOpenParams
                                ' Every field that the later steps test is reset first, so values
                                ' from a previous SuperOpenParams cannot leak in.
                                .CurAttributes = CType(0, FileAttributes)
                                .CurFileSize = 0
                                .BackupCreateDate = SPIBase.DBDateZero
                                .NewCreateDate = SPIBase.DBDateZero
                                .NewEventDate = SPIBase.DBDateZero
                                .NewLastAccessDate = SPIBase.DBDateZero
                                .NewModificationDate = SPIBase.DBDateZero
                                .CurModificationDate = tRootPath.RootFileHist.ModificationDate
                                ' DBDateZero means no history is recorded, so the current
                                ' attributes, size and last write time stay 0 (the service takes
                                ' a time of 0 as no item there: a copy adds, else it replaces).
                                If .CurModificationDate <> SPIBase.DBDateZero Then 'IsNull
                                    .CurAttributes = tRootPath.RootFileHist.Attr
                                    .CurFileSize = tRootPath.RootFileHist.FileSize
                                    .CurLastWriteTime = .CurModificationDate.ToFileTimeUtc
                                End If
                                'Set the NetType
                                If tRootPath.IsValid Then
                                    .NetType = tRootPath.Server.NetType
                                End If
                                'Set the new attributes and ModificationDate
                                If SourceRootPath IsNot Nothing Then
                                    ' Attributes are taken from the source history for every path,
                                    ' the source itself included. Folder force masks apply only
                                    ' when the rule includes the directory attribute; otherwise a
                                    ' folder keeps the source attributes unchanged.
                                    If CBool(SourceRootPath.RootFileHist.Attr And FileAttributes.Directory) Then
                                        If CBool(ActnRuleItem.IncludeAttr And FileAttributes.Directory) Then
                                            ' This is (Attr Or FolderForceAttrOn) And Not
                                            ' FolderForceAttrOff. The off mask clears bits from
                                            ' both the on mask and Attr. Example: Attr = 1,
                                            ' FolderForceAttrOn = 0, FolderForceAttrOff = 1 gives
                                            ' 0.
                                            .NewAttributes = (SourceRootPath.RootFileHist.Attr Or ActnRuleItem.FolderForceAttrOn) And Not ActnRuleItem.FolderForceAttrOff
                                        Else
                                            .NewAttributes = SourceRootPath.RootFileHist.Attr
                                        End If
                                    Else
                                        ' Same grouping as the folder case: ForceAttrOff
                                        ' removes bits from both ForceAttrOn and the source
                                        ' attributes.
                                        .NewAttributes = (SourceRootPath.RootFileHist.Attr Or ActnRuleItem.ForceAttrOn) And Not ActnRuleItem.ForceAttrOff
                                    End If
                                    .NewCreateDate = SPIBase.DBDateZero

                                    'Do not set the file size for files that we are going to set attributes with - 
                                    'ActionFileSetAttributes; the OS does not allow it
                                    If Request.FileAction <> FileTaskRequest.ActionRequests.FileSetAttributes Then
                                        .NewFileSize = SourceRootPath.RootFileHist.FileSize
                                    End If
                                    .NewLastAccessDate = SPIBase.DBDateZero
                                    .NewModificationDate = SourceRootPath.RootFileHist.ModificationDate

                                    'If we are performing the final stage of a delayed delete, 
                                    'set NewAttributes and NewModificationDate to the original source file data that 
                                    'we saved in the original action to delete the source file
                                    If NewAction = FileTaskRequest.ActionRequests.FileDeleteFinal AndAlso tRootPath Is SourceRootPath Then
                                        ' For the final step of a delayed delete, only the source
                                        ' path gets the attributes and modification date saved
                                        ' when the delete began.
                                        .NewAttributes = SourceRootPath.RootFileHist.OrigAttr
                                        .NewModificationDate = SourceRootPath.RootFileHist.OrigModDate
                                    End If

                                ElseIf ActnRuleNum <> 0 AndAlso _
                                        (Request.FileAction <> FileTaskRequest.ActionRequests.FolderCreate AndAlso Request.FileAction <> FileTaskRequest.ActionRequests.FileRestoreDelete) Then

                                    'If this is not the source path and a copy has not been specified  
                                    'and this is not a Folder update and we are not performing a restore
                                    'Extended Attributes do not apply to the restore functionality
                                    '(extended attributes are not restored)- then this is a file 
                                    'setattributes - update the attributes its ModificationDate
                                    If CBool(.CurAttributes And FileAttributes.Directory) Then
                                        ' This branch runs only when there is no source path and a
                                        ' rule is active. It applies the rule's masks to each
                                        ' path's own recorded attributes. A path with no history
                                        ' has CurAttributes 0, so it is treated as a file.
                                        If CBool(ActnRuleItem.IncludeAttr And FileAttributes.Directory) Then
                                            .NewAttributes = (.CurAttributes Or ActnRuleItem.FolderForceAttrOn) And Not ActnRuleItem.FolderForceAttrOff
                                        Else
                                            .NewAttributes = .CurAttributes
                                        End If
                                    Else
                                        ' As above, ForceAttrOff removes bits from both
                                        ' CurAttributes and ForceAttrOn.
                                        .NewAttributes = (.CurAttributes Or ActnRuleItem.ForceAttrOn) And Not ActnRuleItem.ForceAttrOff
                                    End If
                                    .NewCreateDate = SPIBase.DBDateZero
                                    .NewLastAccessDate = SPIBase.DBDateZero
                                    .NewModificationDate = .CurModificationDate
                                End If

                                'Determine the SecurityDescriptor flags to use when attaching or reading it.
                                .SecFlags = 0
                                ' The same auditing test sets a matching flag on the action path
                                ' further down.
                                If (CType(cSPI.cSPILog.DetailLevel, DetailLevels) And DetailLevels.DetailSecurityInAudit) <> DetailLevels.DetailNone Then
                                    .SecFlags = .SecFlags Or SPISecurityDescriptor.SPI_SecurityDescriptor_Flags.SaveAuditing
                                End If

                                'If this is an archive root then use the archive specific locations for the SD paths
                                If tRootPath.IsValid AndAlso tRootPath.IsArchiveRoot Then

                                    'If the create date is not set and the source file exists then use its create 
                                    'date as the create date of the destination since it is an archive
                                    If .NewCreateDate = SPIBase.DBDateZero Then
                                        ' NewCreateDate was set to DBDateZero in every branch
                                        ' above, so a valid archive root always gets the source
                                        ' creation date, or the current UTC time when there is no
                                        ' source.
                                        If SourceRootPath IsNot Nothing Then
                                            .NewCreateDate = SourceRootPath.RootFileHist.CreateDate
                                        Else
                                            .NewCreateDate = Date.UtcNow
                                        End If
                                    End If
                                    ' Of the archive types, only the two named here use the
                                    ' directory-permission exclusion; every other type uses the
                                    ' file-permission one.
                                    Select Case tRootPath.RootFileHist.ArchiveType
                                        Case ArchInternalTypes.BARCTDCopy, ArchInternalTypes.BARCTDVault
                                            .SecFlags = .SecFlags Or SPISecurityDescriptor.SPI_SecurityDescriptor_Flags.ExcludeStandardDirectoryPermissions
                                        Case Else
                                            .SecFlags = .SecFlags Or SPISecurityDescriptor.SPI_SecurityDescriptor_Flags.ExcludeStandardFilePermissions
                                    End Select
                                    ' When a delayed delete is finished on an archive root, the
                                    ' source check is skipped.
                                    If Request.FileAction = FileTaskRequest.ActionRequests.FileDeleteFinal Then
                                        .Flags = .Flags Or SPIFileRequest2.SPI_File_Request_Flags2.SkipSourceVerify
                                    End If
                                End If
                                ' This flag is added for every path, whatever the action.
                                .Flags = .Flags Or SPIFileRequest2.SPI_File_Request_Flags2.PathRelativeToOpenedFolder
                                If .CurLastWriteTime <> 0 Then 'Not IsNull
                                    'If the file lastwrite time to modify is before 1980 then we need to get the archive bit 
                                    'for the file so we can restore the file without the archive bit set as we need to 
                                    'manually set the lastwritetime after the file has been closed due to a Windows bug.
                                    If NewAction = FileTaskRequest.ActionRequests.FileCopy OrElse NewAction = FileTaskRequest.ActionRequests.FileCopyDelta Then
                                        ' The archive bit is only fetched for plain or delta
                                        ' copies onto a non-archive root that already has recorded
                                        ' history.
                                        If Not tRootPath.IsArchiveRoot Then
                                            .Flags = .Flags Or SPIFileRequest2.SPI_File_Request_Flags2.GetCurrentArchiveBit
                                        End If
                                    End If
                                End If

                                .SecInfo = CType(0, SECURITY_INFORMATION) 'Just read the DACL 
                                If ActnRuleNum <> 0 Then
                                    'When the Windows version is greater than or equal to 6.2 and we are performing a file action
                                    'we should request the shadow copy if one exists the first chance to speed up the copy for various
                                    'reasons such as the file being open, being on a NAS device with slow Windows performance, etc.
                                    If (ActnRuleItem.Flags2 And RuleItem.RuleFlags2Enum.RuleFileOpenOnSourceDestOnly) = 0 Then
                                        ' The shadow-copy flag is added only when the rule is not
                                        ' limited to opening files on the source and destination
                                        ' alone.
                                        .Flags = .Flags Or SPIFileRequest2.SPI_File_Request_Flags2.PerformSourceAndDestinationShadowFileListCFOnly
                                    End If
                                    If (ActnRuleItem.PermissionMask And RuleItem.PermissionMaskEnum.RuleCopyAuditing) <> RuleItem.PermissionMaskEnum.RuleCopyNone Then
                                        .SecInfo = .SecInfo Or SECURITY_INFORMATION.SACL_SECURITY_INFORMATION
                                    End If
                                    If (ActnRuleItem.PermissionMask And RuleItem.PermissionMaskEnum.RuleCopyOwner) <> RuleItem.PermissionMaskEnum.RuleCopyNone Then
                                        .SecInfo = .SecInfo Or SECURITY_INFORMATION.OWNER_SECURITY_INFORMATION
                                    End If
                                    If (ActnRuleItem.PermissionMask And RuleItem.PermissionMaskEnum.RuleCopyPermissions) <> RuleItem.PermissionMaskEnum.RuleCopyNone Then
                                        .SecInfo = .SecInfo Or SECURITY_INFORMATION.DACL_SECURITY_INFORMATION
                                    End If

                                End If

                                'If we are reading or setting an archive path, then we need to 
                                'set owner and permissions
                                If tRootPath.IsArchiveRoot OrElse (SourceRootPath IsNot Nothing AndAlso SourceRootPath.IsArchiveRoot) Then
                                    ' An archive on either side replaces whatever the rule chose,
                                    ' and DACL, SACL and owner are all requested, even when no
                                    ' rule is active.
                                    .SecInfo = SECURITY_INFORMATION.DACL_SECURITY_INFORMATION Or SECURITY_INFORMATION.SACL_SECURITY_INFORMATION Or SECURITY_INFORMATION.OWNER_SECURITY_INFORMATION
                                End If

                                'Set the SecurityDescriptor on the SourceRootPath
                                If .SecInfo <> CType(0, SECURITY_INFORMATION) AndAlso SourceRootPath IsNot Nothing Then
                                    ' When no security information is requested, or there is no
                                    ' source, the descriptor is left as the new SuperOpenParams
                                    ' created it.
                                    .SecurityDescriptor = Nothing
                                    If SourceRootPath.RootFileHist.SecurityDescriptor IsNot Nothing AndAlso tRootPath IsNot SourceRootPath Then
                                        ' Only destinations get a copy of the source descriptor.
                                        ' VB array bounds give BinaryLength + 1 bytes, and
                                        ' GetBinaryForm writes from offset 0.
                                        .SecurityDescriptor = New Byte(SourceRootPath.RootFileHist.SecurityDescriptor.BinaryLength) {}
                                        SourceRootPath.RootFileHist.SecurityDescriptor.GetBinaryForm(.SecurityDescriptor, 0)
                                    End If
                                End If
                            End With

                            ' The action path flags are rebuilt from scratch, so an update never
                            ' keeps flags from an earlier call.
                            .Flags = 0
                            .OpenFlags = 0
                            If tRootPath.UseChangeJournal Then
                                .Flags = .Flags Or ActionPath.ActionPathFlags.UseUSN
                            End If
                            If (CType(cSPI.cSPILog.DetailLevel, DetailLevels) And DetailLevels.DetailSecurityInAudit) <> DetailLevels.DetailNone Then
                                .Flags = .Flags Or ActionPath.ActionPathFlags.SaveAuditing
                            End If
                            If (tRootPath.Flags And RootPathItem.STSRootFlags.STSTreatAsHSMRoot) <> 0 Then
                                .Flags = .Flags Or ActionPath.ActionPathFlags.IsHSMRoot
                            End If
                            If tRootPath.IsValid Then
                                'Is this an NTFS volume filesystem
                                If tRootPath.Volume.FileSystemType = "NTFS" OrElse tRootPath.Volume.FileSystemType = "ReFS" Then
                                    ' ReFS volumes get the same flag as NTFS.
                                    .Flags = .Flags Or ActionPath.ActionPathFlags.IsNTFSVolumeFlag
                                End If
                            End If

                            If .IsFTP Then
                                If Request.FileAction = FileTaskRequest.ActionRequests.FileCopy OrElse Request.FileAction = FileTaskRequest.ActionRequests.FileCopyDelta Then
                                    If DirFound Then
                                        ' For FTP copies of a folder, the check is whether the
                                        ' folder was found on this root. For a file, it is whether
                                        ' the parent folder exists on this root.
                                        If CurJobItem.CurrentNodeItem.DirFoundOnRoot(tRootPath) Then
                                            .Flags = .Flags Or ActionPath.ActionPathFlags.FtpDirExists
                                        End If
                                    ElseIf CurJobItem.CurrentNodeItem.FolderInfoByPath(tRootPath.RootPathId).FolderExists Then
                                        .Flags = .Flags Or ActionPath.ActionPathFlags.FtpDirExists
                                    End If
                                End If
                            End If

                            .RequiredPrivileges = tRootPath.Server.PrivilegesNeeded
                            .AgentReg1 = tRootPath.AgentServer.AgentReg1S
                            .AgentReg2 = tRootPath.AgentServer.AgentReg2S

                            'Backwards compatibility as set by first source root path
                            If String.IsNullOrEmpty(Request.AgentReg1) Then
                                ' Only the first path that needs action and shares the request's
                                ' server name fills the request-level registration values. After
                                ' that the request value is no longer empty, so later paths do not
                                ' change it.
                                If .ActionResult = ActionPath.ActionResults.ActionNeeded AndAlso .ComServerNameUpper = Request.ComServerNameUpper Then
                                    Request.AgentReg1 = .AgentReg1
                                    Request.AgentReg2 = .AgentReg2
                                End If
                            End If

                            .PathUserId = tRootPath.PathUserId
                            .PathPassword = tRootPath.PathPassword

                        End With
                    End With
                Next
                ' Reached only after every root path has been visited.
                Return True
            Catch ex As Exception
                ' The exception is attached to the error report and rethrown unchanged, so callers
                ' still see the failure.
                SPI_AssertErrAttach(ex, "", "")
                Throw
            Finally
                cSPI.SPIExit(EnterLevel)
            End Try

            ' Reached only through the Exit Try taken when the existing request's action differs.
            Return False
        End Function

    End Module
End Namespace
