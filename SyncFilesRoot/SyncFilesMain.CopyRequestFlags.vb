' Builds the per-file open and copy flags for a synchronize request, and reloads and reconciles
' each root's file history from the node cache. SetCopyRequestFlags first tunes the source action
' path (the entry at SourcePathIdx), then tunes the destination action path for the given root.
' The destination's decisions depend on what was just set on the source. Last, it lets
' ShouldReadSecurityStreams decide whether the source opens security streams, which reads the
' write-security flags placed on the destination. All of these methods work on shared module
' state: CurJobItem, ActnRuleItem, SourceRootPathForFile and the Actn* fields.
' LoadHistFromNodeCache fills those fields and each root's RootFileHist from the cache, and
' SetParentAction reconciles cached actions with that history.
Imports SPIFileIOShared
Imports SPIStdBaseLib
Imports SPIStdEnumLib
Imports SPIStdEnumLib.SureSyncEnums
Imports SyncCommonLib
Imports SPIComConfigLib
Imports SyncObjSecurityLib

Namespace SyncFilesRoot

    Partial Module SyncFiles

        ''' <summary>
        ''' Sets up file actions for synchronize operations
        ''' </summary>
        ''' <param name="Request">The file request to evaluate</param>
        ''' <param name="DestRoot">The root path for the destination file</param>
        Friend Sub SetCopyRequestFlags(ByVal Request As FileTaskRequest, ByVal DestRoot As RootPathItem)
            ' Any exception is attached to the error context by SPI_AssertErrAttach and then
            ' rethrown, so the caller still sees the failure.
            Try
                Dim OpenPathInfo As ActionPath = Nothing

                ' The query runs only when FirstOrDefault is called below. It picks the first
                ' non-source action path that belongs to the destination root; everything from the
                ' later With block on writes to that path.
                Dim SourceFileActions =
                    From a As ActionPath In Request.ActionPaths
                    Where a.RootIndex = DestRoot.RootIndex AndAlso Not a.IsSourcePath
                Dim SourceFileActn As ActionPath = SourceFileActions.Select(Function(a) a).FirstOrDefault()

                ' A negative SourcePathIdx means the request has no source path. OpenPathInfo then
                ' stays Nothing, and every later branch guarded by "Not OpenPathInfo Is Nothing"
                ' is skipped.
                If Request.SourcePathIdx >= 0 Then
                    OpenPathInfo = Request.ActionPaths(Request.SourcePathIdx)
                    With OpenPathInfo
                        ' A restore rule opens the source from the archive at the version selected
                        ' in the source root's history.
                        If CurJobItem.HasRestoreRule Then
                            .ArchiveVersion = SourceRootPathForFile.RootFileHist.ArchiveSelVer
                            .OpenFlags = .OpenFlags Or SPIFileRequest.SPI_File_Request_Flags.SPI_Open_Archive
                        End If

                        ' Any non-zero archive version, whether from the restore rule or already
                        ' on the path, marks the path as carrying a version parameter.
                        If .ArchiveVersion <> 0 Then
                            .Flags = .Flags Or ActionPath.ActionPathFlags.ArchivedVersParam
                        End If

                        ' An encrypted source gets the encrypted-open flag only when its volume
                        ' reports encryption support and the agent reports IsWin2K. Otherwise the
                        ' error state is cleared and an error event naming the file is logged, and
                        ' the flag stays unset.
                        If CBool(SourceRootPathForFile.RootFileHist.Attr And WinAPIs.FileAttributes.FILE_ATTRIBUTE_ENCRYPTED) Then
                            If SourceRootPathForFile.Volume.Encryption AndAlso SourceRootPathForFile.AgentServer.IsWin2K Then
                                .OpenFlags = .OpenFlags Or SPIFileRequest.SPI_File_Request_Flags.SPI_Open_Encrypted
                            Else
                                cSPI.SPI_ErrClear()
                                cSyncCommon.LogEvent(SPIBase.EventSeverity.ErrorMsg, SPIBase.EventCategory.Processing,
                                                     SPI_Msg(ResStrId.srNoEncrypted) & SPI_Msg(ResStrId.srSkipped) & SPI_Msg(ResStrId.srNotSupp), Nothing,
                                                     SourceRootPathForFile.PathFromRoot(True, True, False, True, 0, Nothing), False, SourceRootPathForFile.ComServiceName,
                                                     False, Nothing, Nothing, CurJobItem.RelationId, False, True, Nothing,
                                                     SourceRootPathForFile.RootPathId,
                                                     CurJobItem.CurrentNodeItem.FolderId,
                                                     String.Concat("[", SourceRootPathForFile.ComService.DisplayName(False), "]",
                                                     SourceRootPathForFile.PathFromRoot(True, True, False, True, 0, Nothing)), MFTEnums.AlertFilter_FilterTypes.MFTAlert_AlertFilters)
                            End If
                        End If

                        ' Backup-semantics reads apply only to unencrypted, non-FTP sources, when
                        ' the rule does not set NoBackupPriv and the volume allows backup reads.
                        If Not CBool(SourceRootPathForFile.RootFileHist.Attr And WinAPIs.FileAttributes.FILE_ATTRIBUTE_ENCRYPTED) AndAlso Not .IsFTP Then
                            If Not CBool(ActnRuleItem.Flags2 And RuleItem.Flags2Enum.NoBackupPriv) Then
                                If SourceRootPathForFile.Volume.AllowBackupRead Then
                                    .OpenFlags = .OpenFlags Or SPIFileRequest.SPI_File_Request_Flags.SPI_Bkup_operation
                                End If
                            End If
                        End If
                    End With

                    With OpenPathInfo.SuperOpenParams
                        ' Wait-forever opens are skipped for encrypted opens. For Outlook objects
                        ' the retry delay is raised to at least 30: a delay of 10 becomes 30,
                        ' while 45 is kept.
                        If CBool(ActnRuleItem.Flags And RuleItem.RuleFlags.APIWaitForever) AndAlso Not CBool(OpenPathInfo.OpenFlags And SPIFileRequest.SPI_File_Request_Flags.SPI_Open_Encrypted) Then
                            If SyncObjType = SPIEnums.SyncObjectTypes.sOutlook AndAlso Request.OpenRetryDelay < 30 Then
                                Request.OpenRetryDelay = 30
                            End If

                            .Flags = .Flags Or SPIFileRequest2.SPI_File_Request_Flags2.File_Request2_TimeoutBlock
                            ' Share-deny-read adds a matching timeout flag. With AllowPartialCopy
                            ' the source may also be opened even though reading is denied.
                            If CBool(ActnRuleItem.Flags And RuleItem.RuleFlags.SharedDenyRead) Then
                                .Flags = .Flags Or SPIFileRequest2.SPI_File_Request_Flags2.File_Request2_TimeoutShareDenyRead
                                If CBool(ActnRuleItem.Flags And RuleItem.RuleFlags.AllowPartialCopy) Then
                                    OpenPathInfo.OpenFlags = OpenPathInfo.OpenFlags Or SPIFileRequest.SPI_File_Request_Flags.SPI_Open_ReadDenied_AWO
                                End If
                            End If
                        End If

                        If CBool(ActnRuleItem.Flags And RuleItem.RuleFlags.MirrorRuleFlag) Then
                            .Flags = .Flags Or SPIFileRequest2.SPI_File_Request_Flags2.File_Request2_KeepCreateDate
                        End If
                        ' The source creation date is always passed on. When the source root
                        ' tracks creation dates, all three timestamps are sent and SetTimes asks
                        ' the open to apply them.
                        .NewCreateDate = SourceRootPathForFile.RootFileHist.CreateDate
                        If SourceRootPathForFile.DateCreated Then
                            .Flags = .Flags Or SPIFileRequest2.SPI_File_Request_Flags2.File_Request2_SetTimes
                            .NewLastAccessDate = SourceRootPathForFile.RootFileHist.AccessDate
                            .NewModificationDate = SourceRootPathForFile.RootFileHist.ModificationDate
                            .NewCreateDate = SourceRootPathForFile.RootFileHist.CreateDate
                        End If

                    End With

                End If

                ' From here on the unqualified members refer to the destination action path chosen
                ' above.
                With SourceFileActn
                    ' An archive destination records both the selected version and the prior
                    ' version number. With RestoreFromRoot it opens the archive, and a diff
                    ' restore takes precedence over a prior-version restore.
                    If DestRoot.IsArchiveRoot Then
                        .ArchiveVersion = DestRoot.RootFileHist.ArchiveSelVer
                        If Not .IsSourcePath Then .ArchiveVersionPrior = DestRoot.ArchiveFileVersionNum
                        .Flags = .Flags Or ActionPath.ActionPathFlags.ArchivedVersParam
                        If CBool(ActnRuleItem.Flags And RuleItem.RuleFlags.RestoreFromRoot) Then
                            .OpenFlags = .OpenFlags Or SPIFileRequest.SPI_File_Request_Flags.SPI_Open_Archive
                            If CBool(ActnRuleItem.Flags And RuleItem.RuleFlags.RestoreFromDiff) Then
                                .OpenFlags = .OpenFlags Or SPIFileRequest.SPI_File_Request_Flags.SPI_Open_SuperDiff
                            ElseIf CBool(ActnRuleItem.Flags And RuleItem.RuleFlags.RestoreFromPrior) Then
                                .OpenFlags = .OpenFlags Or SPIFileRequest.SPI_File_Request_Flags.SPI_Open_PriorArch
                            End If
                        End If
                    End If

                    ' Encryption on the source is mirrored to the destination only if the
                    ' destination volume supports it. Otherwise the destination's flag is cleared
                    ' and a destination-specific error is logged.
                    If Not OpenPathInfo Is Nothing Then
                        If CBool(OpenPathInfo.OpenFlags And SPIFileRequest.SPI_File_Request_Flags.SPI_Open_Encrypted) Then
                            If DestRoot.Volume.Encryption AndAlso DestRoot.AgentServer.IsWin2K Then
                                .OpenFlags = .OpenFlags Or SPIFileRequest.SPI_File_Request_Flags.SPI_Open_Encrypted
                            Else
                                .OpenFlags = .OpenFlags And Not SPIFileRequest.SPI_File_Request_Flags.SPI_Open_Encrypted
                                cSPI.SPI_ErrClear()
                                cSyncCommon.LogEvent(SPIBase.EventSeverity.ErrorMsg, SPIBase.EventCategory.Processing,
                                                     SPI_Msg(ResStrId.srNoEncryptDest) & SPI_Msg(ResStrId.srSkipped) & SPI_Msg(ResStrId.srNotSupp), Nothing,
                                                     DestRoot.PathFromRoot(True, True, False, False, 0, Nothing), False, DestRoot.ComServiceName,
                                                     False, Nothing, Nothing, CurJobItem.RelationId, False, True, Nothing,
                                                     DestRoot.RootPathId,
                                                     CurJobItem.CurrentNodeItem.FolderId,
                                                     String.Concat("[", DestRoot.ComService.DisplayName(False), "]",
                                                     DestRoot.PathFromRoot(True, True, False, False, 0, Nothing)), MFTEnums.AlertFilter_FilterTypes.MFTAlert_AlertFilters)
                            End If
                        End If
                    End If

                    ' Delta handling is considered only when a source exists, the destination is
                    ' not encrypted, the action is not an FTP destination transfer, neither end is
                    ' FTP, and DeltaOption is not "N".
                    If (Not OpenPathInfo Is Nothing) AndAlso (Not CBool(.OpenFlags And SPIFileRequest.SPI_File_Request_Flags.SPI_Open_Encrypted)) AndAlso
                       Request.FileAction <> FileTaskRequest.ActionRequests.file_Request_DestTransfer AndAlso
                       (Not .IsFTP) AndAlso (Not OpenPathInfo.IsFTP) AndAlso
                       DeltaOption <> "N" Then
                        ' The rule that turns deltas off clears the SPI_Open_NoDelta and hardlink
                        ' bits. ForceDelta sets both bits for every file.
                        If CBool(ActnRuleItem.Flags And RuleItem.RuleFlags.NoDelta) Then
                            If SPICommonSource.cSPI.cSPILog.LogIsActive Then SPICommonSource.cSPI.cSPILog.InsertMsg(String.Format("Delta processing has been forced off by rule. RootPath=[{0}]{1}", .ComServerName, .RootPath), True, True)
                            .OpenFlags = .OpenFlags And Not (SPIFileRequest.SPI_File_Request_Flags.SPI_Open_NoDelta Or SPIFileRequest.SPI_File_Request_Flags.File_Action_Create_Hardlink)
                        ElseIf CBool(ActnRuleItem.Flags And RuleItem.RuleFlags.ForceDelta) Then
                            If SPICommonSource.cSPI.cSPILog.LogIsActive Then SPICommonSource.cSPI.cSPILog.InsertMsg(String.Format("Delta processing has been forced on for all files by rule. RootPath=[{0}]{1}", .ComServerName, .RootPath), True, True)
                            .OpenFlags = .OpenFlags Or SPIFileRequest.SPI_File_Request_Flags.SPI_Open_NoDelta Or SPIFileRequest.SPI_File_Request_Flags.File_Action_Create_Hardlink
                        Else
                            ' Without a rule override, both file sizes must reach
                            ' MinFileSizeForDelta. The destination must also be below
                            ' DeleteFileSize, or that limit must be 0 or less. For example, with a
                            ' minimum of 1 MB, files of 5 MB and 4 MB and a limit of 0 pass these
                            ' size tests.
                            If (.SuperOpenParams.CurFileSize >= MinFileSizeForDelta AndAlso OpenPathInfo.SuperOpenParams.CurFileSize >= MinFileSizeForDelta) Then
                                If (.SuperOpenParams.CurFileSize < ActnRuleItem.DeleteFileSize OrElse ActnRuleItem.DeleteFileSize <= 0) Then
                                    ' Further, either the job enables deltas for streams, or the
                                    ' destination root's server is its own com server while the
                                    ' source is on a different com server. The bit is set only on
                                    ' the first attempt, so retries run without it.
                                    If CBool(CurJobItem.Flags And JobItem.JobStatusFlags.DeltaForStrm) OrElse
                                       (DestRoot.Server.ServerName.ToUpperInvariant() = DestRoot.ComService.ComServerNameUpper AndAlso .ComServerNameUpper <> OpenPathInfo.ComServerNameUpper) Then
                                        If Request.FileRetriesAttempted = 0 Then
                                            .OpenFlags = .OpenFlags Or SPIFileRequest.SPI_File_Request_Flags.SPI_Open_NoDelta
                                        End If
                                    End If
                                End If
                            End If
                        End If

                        ' When both ends share a com server, the delta and hardlink bits are
                        ' removed, even if ForceDelta set them above.
                        If CBool(.OpenFlags And SPIFileRequest.SPI_File_Request_Flags.SPI_Open_NoDelta) AndAlso (.ComServerNameUpper = OpenPathInfo.ComServerNameUpper) Then
                            If SPICommonSource.cSPI.cSPILog.LogIsActive Then SPICommonSource.cSPI.cSPILog.InsertMsg(String.Format("Suppressing deltas for ineligible path for RootPath=[{0}]{1}", .ComServerName, .RootPath), True, True)
                            .OpenFlags = .OpenFlags And Not (SPIFileRequest.SPI_File_Request_Flags.SPI_Open_NoDelta Or SPIFileRequest.SPI_File_Request_Flags.File_Action_Create_Hardlink)
                        End If
                    End If

                    .OpenFlags = .OpenFlags Or SPIFileRequest.SPI_File_Request_Flags.SPI_Open_DestRead_AWO ' Request read-access for destination, even if not needed

                    ' A sparse source marks the destination open as sparse.
                    If (Not OpenPathInfo Is Nothing) AndAlso (CBool(OpenPathInfo.SuperOpenParams.CurAttributes And WinAPIs.FileAttributes.FILE_ATTRIBUTE_SPARSE_FILE)) Then
                        .OpenFlags = .OpenFlags Or SPIFileRequest.MELRADEX_File_Request_Flags.SparseFile
                    End If
                    ' The check sees the source's archive flag as it is now, before
                    ' ShouldReadSecurityStreams rewrites it at the end. The branch applies only to
                    ' NTFS or ReFS destinations.
                    If (Not OpenPathInfo Is Nothing) AndAlso CBool(OpenPathInfo.OpenFlags And SPIFileRequest.SPI_File_Request_Flags.SPI_Open_Archive) Then
                        If DestRoot.Volume.FileSystemType = "NTFS" OrElse DestRoot.Volume.FileSystemType = "ReFS" Then
                            If DestRoot.IsArchiveRoot Then
                                If Request.FileAction <> FileTaskRequest.ActionRequests.file_Request_DestDeleteAtCopyError Then
                                    .OpenFlags = .OpenFlags Or SPIFileRequest.SPI_File_Request_Flags.SPI_Open_Archive
                                End If
                            Else
                                ' Copying from an archive root to a normal root changes the
                                ' destination modification date. Since the source archive bit is
                                ' known set here, security is written afterwards exactly when the
                                ' destination volume lacks persistent ACLs.
                                If SourceRootPathForFile.IsArchiveRoot Then
                                    .OpenFlags = .OpenFlags Or SPIFileRequest.SPI_File_Request_Flags.SPI_Open_DestChgModFileDate

                                    If Not (CBool(OpenPathInfo.OpenFlags And SPIFileRequest.SPI_File_Request_Flags.SPI_Open_Archive) And
                                        DestRoot.Volume.PersistentACLs) Then
                                        .Flags = .Flags Or ActionPath.ActionPathFlags.WrtSecurityAfter
                                    End If
                                End If
                            End If
                        End If
                    End If

                    ' These history flags become the destination's WrtSecurityAttr and
                    ' WrtSecurityAfter bits. ShouldReadSecurityStreams later reads them from the
                    ' other action paths.
                    If DestRoot.RootFileHist.WriteSecurity Then
                        .Flags = .Flags Or ActionPath.ActionPathFlags.WrtSecurityAttr
                    End If
                    If DestRoot.RootFileHist.WriteSecurityAfter Then
                        .Flags = .Flags Or ActionPath.ActionPathFlags.WrtSecurityAfter
                    End If
                    ' Archive destinations that take deltas also open destination attributes,
                    ' except when the destination is being deleted after a copy error.
                    If DestRoot.IsArchiveRoot AndAlso CBool(.OpenFlags And SPIFileRequest.SPI_File_Request_Flags.SPI_Open_NoDelta) Then
                        If Request.FileAction <> FileTaskRequest.ActionRequests.file_Request_DestDeleteAtCopyError Then .OpenFlags = .OpenFlags Or SPIFileRequest.SPI_File_Request_Flags.SPI_Open_DestAttr
                    End If

                    ' For backup-mode sources, a destination with stream support receives
                    ' metadata. Without stream support, streams are flagged for logical handling
                    ' only when the job keeps streams or the destination is FTP.
                    If (Not OpenPathInfo Is Nothing) AndAlso (DestRoot.Volume.Streams) AndAlso CBool(OpenPathInfo.OpenFlags And SPIFileRequest.SPI_File_Request_Flags.SPI_Bkup_operation) Then
                        .OpenFlags = .OpenFlags Or SPIFileRequest.SPI_File_Request_Flags.SPI_Open_MetaData
                    End If

                    If (Not OpenPathInfo Is Nothing) AndAlso (Not DestRoot.Volume.Streams) AndAlso
                       CBool(OpenPathInfo.OpenFlags And SPIFileRequest.SPI_File_Request_Flags.SPI_Bkup_operation) Then
                        If (CurJobItem.Flags And JobItem.JobStatusFlags.OptionKeepStreams) <> JobItem.JobStatusFlags.NoFlagsSet OrElse DestRoot.IsFtp Then
                            .Flags = .Flags Or ActionPath.ActionPathFlags.StreamsLogicalFlag
                        End If
                    End If

                    If Request.FileAction = FileTaskRequest.ActionRequests.file_Request_DestTransfer Then
                        .OpenFlags = .OpenFlags Or SPIFileRequest.SPI_File_Request_Flags.SPI_Open_XferOverFtp
                    End If

                    ' Exactly one archive-temp mode is chosen. LeaveArchTempSrcFolder forces the
                    ' compressed attribute on. LeaveArchTempDestFolder copies the source's
                    ' compressed bit. Delete mode clears the folder parameter. The default
                    ' set-temp mode clears the compressed bit.
                    If CBool(ActnRuleItem.Flags2 And RuleItem.Flags2Enum.LeaveArchTempSrcFolder) Then
                        .Flags = .Flags Or ActionPath.ActionPathFlags.ArchSrcFolderParam
                        .SuperOpenParams.Flags = .SuperOpenParams.Flags Or SPIFileRequest2.SPI_File_Request_Flags2.File_Request2_LeaveArchTemp
                        .SuperOpenParams.NewAttributes = .SuperOpenParams.NewAttributes Or (WinAPIs.FileAttributes.FILE_ATTRIBUTE_COMPRESSED)
                    ElseIf CBool(ActnRuleItem.Flags2 And RuleItem.Flags2Enum.LeaveArchTempDestFolder) Then
                        .Flags = .Flags Or ActionPath.ActionPathFlags.ArchSrcFolderParam
                        .SuperOpenParams.Flags = .SuperOpenParams.Flags Or SPIFileRequest2.SPI_File_Request_Flags2.File_Request2_LeaveArchTempDest
                        If Not (OpenPathInfo Is Nothing) Then
                            .SuperOpenParams.NewAttributes = (.SuperOpenParams.NewAttributes And Not WinAPIs.FileAttributes.FILE_ATTRIBUTE_COMPRESSED) Or
                                                             (OpenPathInfo.SuperOpenParams.CurAttributes And WinAPIs.FileAttributes.FILE_ATTRIBUTE_COMPRESSED)
                        End If
                    ElseIf CBool(ActnRuleItem.Flags2 And RuleItem.Flags2Enum.DeleteArchTempFolder) OrElse
                           ActnRuleItem.Method <> RuleMethods.ArchiveSynchColl AndAlso ActnRuleItem.Method <> RuleMethods.ArchiveSynchDesc Then
                        .Flags = .Flags And Not ActionPath.ActionPathFlags.ArchSrcFolderParam
                        .SuperOpenParams.Flags = .SuperOpenParams.Flags Or SPIFileRequest2.SPI_File_Request_Flags2.File_Request2_DeleteArchTemp
                    Else
                        .Flags = .Flags Or ActionPath.ActionPathFlags.ArchSrcFolderParam
                        .SuperOpenParams.Flags = .SuperOpenParams.Flags Or SPIFileRequest2.SPI_File_Request_Flags2.File_Request2_SetArchTemp
                        .SuperOpenParams.NewAttributes = (.SuperOpenParams.NewAttributes And Not WinAPIs.FileAttributes.FILE_ATTRIBUTE_COMPRESSED)
                    End If

                    ' If the compressed bit would not change, no folder parameter is needed. For
                    ' example, a file that is already compressed, under the source-folder mode,
                    ' has the flag dropped.
                    If (.SuperOpenParams.CurAttributes And WinAPIs.FileAttributes.FILE_ATTRIBUTE_COMPRESSED) =
                        (.SuperOpenParams.NewAttributes And WinAPIs.FileAttributes.FILE_ATTRIBUTE_COMPRESSED) Then
                        .Flags = .Flags And Not ActionPath.ActionPathFlags.ArchSrcFolderParam
                    End If

                    With .SuperOpenParams
                        ' Owner, DACL and SACL are requested according to the rule's permission
                        ' mask, and always for archive destinations. DACL and SACL are also
                        ' requested whenever a source exists on an archive root.
                        If CBool(ActnRuleItem.PermissionMask And RuleItem.PermissionMaskEnum.RuleCopyOwner) OrElse DestRoot.IsArchiveRoot OrElse
                           (OpenPathInfo IsNot Nothing AndAlso DestRoot.IsArchiveRoot) Then
                            .SecInfo = .SecInfo Or WinAPIs.SECURITY_INFORMATION.OWNER_SECURITY_INFORMATION
                        End If

                        If CBool(ActnRuleItem.PermissionMask And RuleItem.PermissionMaskEnum.RuleCopyPermissions) OrElse DestRoot.IsArchiveRoot OrElse
                           (OpenPathInfo IsNot Nothing AndAlso SourceRootPathForFile.IsArchiveRoot) Then
                            .SecInfo = .SecInfo Or WinAPIs.SECURITY_INFORMATION.DACL_SECURITY_INFORMATION
                        End If

                        If CBool(ActnRuleItem.PermissionMask And RuleItem.PermissionMaskEnum.RuleCopyAuditing) OrElse DestRoot.IsArchiveRoot OrElse
                           (OpenPathInfo IsNot Nothing AndAlso SourceRootPathForFile.IsArchiveRoot) Then
                            .SecInfo = .SecInfo Or WinAPIs.SECURITY_INFORMATION.SACL_SECURITY_INFORMATION
                        End If

                        ' A file is large only when its size is strictly above a positive
                        ' DeleteFileSize and the method is neither SynchMirror nor
                        ' ArchiveSynchBase. For example, 200 against a limit of 100 is large, and
                        ' any size against 0 is not.
                        If .CurFileSize > ActnRuleItem.DeleteFileSize AndAlso ActnRuleItem.DeleteFileSize > 0 AndAlso ActnRuleItem.Method <> RuleMethods.SynchMirror AndAlso ActnRuleItem.Method <> RuleMethods.ArchiveSynchBase Then
                            .Flags = .Flags Or SPIFileRequest2.SPI_File_Request_Flags2.File_Request2_IsLargeFile
                        End If

                        If Not DestRoot.IsArchiveRoot AndAlso CDate(.CurModificationDate) = SPIBase.DBDateZero Then ' If the modification date is not known, query it from the file system
                            .Flags = .Flags Or SPIFileRequest2.SPI_File_Request_Flags2.File_Request2_QueryModificationTime
                        End If

                        If CBool(ActnRuleItem.Flags And RuleItem.RuleFlags.PreserveNewerDest) Then
                            .Flags = .Flags Or SPIFileRequest2.SPI_File_Request_Flags2.File_Request2_SetTimeAfterAttributes
                        End If

                        ' Attributes are written without security only if none of these hold:
                        ' times are set after attributes, the destination is encrypted or FTP, or
                        ' the file is large. Names ending in .MDB or .ACCDB, compared
                        ' case-insensitively, are also excluded.
                        If Not CBool(.Flags And SPIFileRequest2.SPI_File_Request_Flags2.File_Request2_SetTimeAfterAttributes) AndAlso Not _
                           CBool(SourceFileActn.OpenFlags And SPIFileRequest.SPI_File_Request_Flags.SPI_Open_Encrypted) AndAlso Not _
                           SourceFileActn.IsFTP AndAlso Not CBool(.Flags And SPIFileRequest2.SPI_File_Request_Flags2.File_Request2_IsLargeFile) AndAlso
                        Right(Request.PrimaryFileName, 4).ToUpperInvariant() <> ".MDB" AndAlso
                        Right(Request.PrimaryFileName, 6).ToUpperInvariant() <> ".ACCDB" Then
                            .Flags = .Flags Or SPIFileRequest2.SPI_File_Request_Flags2.File_Request2_AttribsNoSecurity
                        End If

                        ' Because Not binds tighter than And, the final test holds when at least
                        ' one of the permission mask's three lowest bits is clear. ACLs are copied
                        ' only between two non-archive roots that CanCopySecurity accepts.
                        If Not (OpenPathInfo Is Nothing) AndAlso CanCopySecurity(DestRoot, SourceRootPathForFile, True, False) AndAlso Not SourceRootPathForFile.IsArchiveRoot AndAlso Not DestRoot.IsArchiveRoot AndAlso
                           CBool(ActnRuleItem.Flags And RuleItem.RuleFlags.CopyPermissions) AndAlso (Not CInt(ActnRuleItem.PermissionMask) And 7) <> 0 Then
                            .Flags = .Flags Or SPIFileRequest2.SPI_File_Request_Flags2.File_Request2_CopyACL
                        End If

                        If DestRoot.DateCreated Then .Flags = .Flags Or SPIFileRequest2.SPI_File_Request_Flags2.File_Request2_CreateTime

                        ' For archive destinations the source creation date is used when it is not
                        ' older than the destination's. Otherwise, including when there is no
                        ' source, the destination's creation date plus 2 seconds is used.
                        If DestRoot.IsArchiveRoot Then
                            If Not OpenPathInfo Is Nothing AndAlso SourceRootPathForFile.RootFileHist.CreateDate >= DestRoot.RootFileHist.CreateDate Then
                                .NewCreateDate = SourceRootPathForFile.RootFileHist.CreateDate
                            Else
                                .NewCreateDate = CDate(DestRoot.RootFileHist.CreateDate.AddSeconds(2)) ' Set create time to be greater by 2 seconds
                            End If
                        Else
                            If Not OpenPathInfo Is Nothing AndAlso DestRoot.DateCreated Then
                                .NewCreateDate = SourceRootPathForFile.RootFileHist.CreateDate
                            End If
                        End If

                        ' Restoring from an archive version other than the last index clears the
                        ' creation date. For example, with 5 versions, index 4 keeps it and index
                        ' 2 clears it.
                        If Not OpenPathInfo Is Nothing AndAlso SourceRootPathForFile.IsArchiveRoot Then
                            Dim iNumVersions = CurJobItem.CurrentNodeItem.NumArchiveVersions(SourceRootPathForFile)
                            If SourceRootPathForFile.ArchiveSelVerIdx <> iNumVersions - 1 Then
                                .NewCreateDate = SPIBase.DBDateZero
                            End If
                        End If

                        If DestRoot.IsArchiveRoot Then
                            ' The date is also cleared when the source was modified after creation
                            ' and the previous archive version has a creation date later than its
                            ' modification date. Any cleared date then falls back to the current
                            ' UTC time.
                            If Not OpenPathInfo Is Nothing AndAlso SourceRootPathForFile.RootFileHist.ModificationDate > SourceRootPathForFile.RootFileHist.CreateDate AndAlso
                               DestRoot.ArchiveSelVerIdx > 0 AndAlso
                               DestRoot.ArchiveVersionInfo(DestRoot.ArchiveSelVerIdx - 1).CreateDate > DestRoot.ArchiveVersionInfo(DestRoot.ArchiveSelVerIdx - 1).ModificationDate Then
                                .NewCreateDate = SPIBase.DBDateZero
                            End If
                            If .NewCreateDate = SPIBase.DBDateZero Then
                                .NewCreateDate = Date.UtcNow
                            End If

                            ' originDate is the later of the destination's modification and
                            ' creation dates.
                            Dim originDate As Date = DestRoot.RootFileHist.ModificationDate

                            If DestRoot.RootFileHist.CreateDate > originDate Then
                                originDate = DestRoot.RootFileHist.CreateDate
                            End If

                            Dim SourceDate As Date
                            If Not OpenPathInfo Is Nothing Then
                                SourceDate = SourceRootPathForFile.RootFileHist.ModificationDate
                                If DestRoot.RootFileHist.CreateDate > SourceDate Then
                                    SourceDate = DestRoot.RootFileHist.CreateDate
                                End If
                            Else
                                ' in case of restore both dates should match
                                ' otherwise there is a risk that the file is never updated
                                SourceDate = DestRoot.RootFileHist.CreateDate
                            End If

                            ' The new creation date must come after originDate. For example, with
                            ' dest modified at 10:00, created at 10:05 and source modified at
                            ' 09:00, SourceDate becomes 10:05, which is not after originDate.
                            ' NewCreateDate is then UtcNow, or 10:05:02 if UtcNow is not later
                            ' than 10:05.
                            If SourceDate <= originDate Then
                                .NewCreateDate = Date.UtcNow
                                If .NewCreateDate <= originDate Then
                                    .NewCreateDate = CDate(originDate.AddSeconds(2))
                                End If
                            End If
                        End If

                    End With

                End With

                ' This step must run after the destination's write-security flags are set, because
                ' ShouldReadSecurityStreams reads them. It replaces whatever archive flag the
                ' restore rule placed on the source.
                If Not OpenPathInfo Is Nothing Then
                    With OpenPathInfo
                        If ShouldReadSecurityStreams(Request) Then
                            .OpenFlags = .OpenFlags Or SPIFileRequest.SPI_File_Request_Flags.SPI_Open_Archive
                        Else
                            .OpenFlags = .OpenFlags And (Not SPIFileRequest.SPI_File_Request_Flags.SPI_Open_Archive)
                        End If

                    End With
                End If

            Catch ex As Exception
                SPI_AssertErrAttach(ex, "", "")
                Throw
            End Try
        End Sub

        ''' <summary>
        ''' Returns True only when the source is opened with backup semantics, its root is not an
        ''' archive root, and the method is not FileListMethod. Also, another active action path
        ''' must want security attributes written without deferring them.
        ''' </summary>
        Private Function ShouldReadSecurityStreams(Request As FileTaskRequest) As Boolean
            Dim answer As Boolean
            ' SourcePathIdx must index a real action path; the caller only gets here when a source
            ' path was found.
            Dim Pathinfo = Request.ActionPaths(Request.SourcePathIdx)
            If CBool(Pathinfo.OpenFlags And SPIFileRequest.SPI_File_Request_Flags.SPI_Bkup_operation) Then
                Dim PRoot = CurJobItem.Roots.RootPathsByRootIndex(Pathinfo.RootIndex)
                If Not PRoot.IsArchiveRoot AndAlso ActnRuleItem.Method <> RuleMethods.FileListMethod Then
                    For Each OtherFile In Request.ActionPaths

                        With OtherFile
                            ' The source path itself and inactive paths are ignored. The first
                            ' qualifying path ends the search.
                            If .ActionResult = ActionPath.ActionResults.ResultsActive _
                                                            AndAlso (OtherFile IsNot Pathinfo) Then
                                If CBool(.Flags And ActionPath.ActionPathFlags.WrtSecurityAttr) Then
                                    If Not CBool(.Flags And ActionPath.ActionPathFlags.WrtSecurityAfter) OrElse
                                        PRoot.IsArchiveRoot Then
                                        answer = True
                                        Exit For
                                    End If
                                End If
                            End If
                        End With

                    Next
                End If

            End If


            Return answer
        End Function

        Private Sub SetParentAction()

            Try
                ' Top-level nodes have no parent, so nothing is reconciled.
                If CurJobItem.CurrentNodeItem.ParentNodeItem Is Nothing Then Exit Sub

                For Each PRoot In CurJobItem.Roots.RootPathDictionary.Values
                    Dim ofh = PRoot.RootFileHist
                    ' A skipped history action is downgraded to do-nothing before it is compared.
                    If ofh.FileAction = SyncActions.FileActionSkip Then ofh.FileAction = SyncActions.FileActionDoNothing
                    ' Only roots whose history has a real modification date, or that recorded a
                    ' directory error, are reconciled against their cache entry.
                    If ofh.ModificationDate <> SPIBase.DBDateZero OrElse ofh.FileAction = SyncActions.FileActionDirError Then
                        If PRoot.RootCacheEntry.FileCacheEntry IsNot Nothing Then
                            With PRoot.RootCacheEntry.FileCacheEntry
                                If .FileAction = SyncActions.FileActionSkip Then
                                    ' A skipped cache entry takes the history action only when it
                                    ' is ordered at or before FileActionDestDirDelete. Any
                                    ' remaining mismatch marks the entry as delete-excluded.
                                    If ofh.FileAction <= SyncActions.FileActionDestDirDelete Then .FileAction = ofh.FileAction
                                End If
                                If .FileAction <> ofh.FileAction Then .FileAction = SyncActions.FileActionDelExcluded
                            End With
                        End If
                    End If
                Next PRoot

            Catch ex As Exception
                ' Errors here are not rethrown: they are reported and the whole job is cancelled
                ' as a fatal error.
                Globals.AssertDebugNotify(ex, "", "", "", True, MsgBoxStyle.Exclamation)
                cSyncWatch.CancelJob(SyncStsTypes.SyncFatalError)
            End Try
        End Sub

        Private Sub LoadHistFromNodeCache(ByVal ParentNode As NodeItem)
            Dim Lvl As Integer,
                FileCache As FileCacheEntry

            Try
                ' SPIEnter's level is released by SPIExit in the Finally block, so the trace stays
                ' balanced even when an exception is rethrown.
                Lvl = cSPI.SPIEnter("SyncFiles.LoadHistFromNodeCache", SPIBase.EnterExitTraceLevels.TraceLevel1)
                ' The Actn* module fields are reset before the loop. Afterwards they hold the
                ' values from the last root that has a FileActionsRow.
                ActnFileActionsRow = Nothing
                ActnRuleNum = 0
                ActnSaveHistory = False
                ActnArchiveVersion = 0
                ActnMethod = RuleMethods.None
                ActnFlags = 0

                For Each PRoot In CurJobItem.Roots.RootPathDictionary.Values
                    Dim ofh = PRoot.RootFileHist
                    ActnFileActionsRow = PRoot.RootCacheEntry.FileActionsRow
                    FileCache = PRoot.RootCacheEntry.FileCacheEntry
                    ' ActnFlags gathers cache flags from each root by OR. A root with a
                    ' FileActionsRow then replaces the whole value with that row's flags.
                    ActnFlags = ActnFlags Or FileCache.ActnFlags

                    If ActnFileActionsRow IsNot Nothing Then
                        ActnRuleNum = ActnFileActionsRow.RuleNumber
                        ActnSaveHistory = ActnFileActionsRow.SaveHistory
                        ActnArchiveVersion = ActnFileActionsRow.ArchiveVersion
                        ActnMethod = CType(ActnFileActionsRow.Method, RuleMethods)
                        ActnFlags = CType(ActnFileActionsRow.Flags, FileTaskRequest.FileActionsFlags)
                    End If

                    ' Each root's history is rebuilt from its cache entry. Differ, the error count
                    ' and both write-security flags start fresh, so later flag setup does not
                    ' inherit them from a previous file.
                    With ofh
                        .AccessDate = FileCache.AccessDate
                        .ModificationDate = FileCache.ModificationDate
                        .ArchiveSelVer = FileCache.ArchVersion
                        .ArchiveType = FileCache.ArchiveType
                        .Attr = FileCache.Attr
                        .CreateDate = FileCache.CreateDate
                        .Differ = Nothing
                        .DirAction = FileCache.DirAction
                        .EntryCreateTime = FileCache.EntryCreateTime
                        .ErrorCount = 0
                        .FileAction = FileCache.FileAction
                        .FileHistoryRow = FileCache.FileHistoryRow
                        .FileName = FileCache.FileName
                        .FileSize = FileCache.FileSize
                        .Flags = FileCache.HistFlags
                        .OrigAttr = FileCache.OrigAttr
                        .OrigModDate = FileCache.OrigModDate
                        .OrigDirAction = FileCache.OrigDirAction
                        .OrigFileAction = FileCache.OrigFileAction
                        .WriteSecurity = False
                        .WriteSecurityAfter = False
                        With PRoot
                            ' A NoScanSubDir prefix is dropped once the current subdirectory no
                            ' longer starts with it.
                            If Len(.NoScanSubDir) > 0 AndAlso Left(CurJobItem.SubDir, Len(.NoScanSubDir)) <> .NoScanSubDir Then .NoScanSubDir = ""
                        End With
                    End With
                Next PRoot

            Catch ex As Exception
                SPI_AssertErrAttach(ex, "", "")
                Throw
            Finally
                cSPI.SPIExit(Lvl)
            End Try
        End Sub

    End Module

End Namespace
