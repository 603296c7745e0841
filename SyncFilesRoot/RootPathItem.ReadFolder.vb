Imports MELRADEXStdEnumLib
Imports MELRADEXStdEnumLib.MELRADEXEnums
Imports MELRADEXStdEnumLib.SureSyncEnums
Imports MELRADEXStdEnumLib.WinAPIs
Imports MELRADEXStdBaseLib
Imports MELRADEXStdBaseLib.MELRADEXBase
Imports MELRADEXCommonSource
Imports SyncSQLDBLib
Imports MELRADEXFileIOShared
Imports QuaroTo
Imports System.Security.AccessControl


Namespace SyncFilesRoot
    Partial Friend Class RootPathItem
        Implements IDisposable

        ''' <summary>
        ''' Scans the current subfolder of the job with FileSpec and posts each entry that the rules
        ''' accept to the current node's list. It may also delete aged temp files and queue rescans
        ''' for locked items. Failures are stored in ReadFolderException, not thrown.
        ''' </summary>
        Sub ReadFolderContents( _
            ByVal FileSpec As String, _
            ByVal TriggerRequest As FileTaskRequest)
            ' Read the contents of the folder into ListLinkItem objects that
            '  are linked into the NodeItem object.

            Dim ModName = ModuleName & ".ReadFolderContents"
            Dim EnterId As Integer
            Dim FindObj As MELRADEXFindDataMember

            Try
                ' Up to 20 log lines are buffered during the scan and flushed in Finally.
                cMELRADEX.cMELRADEXLog.BufferedLinesMax = 20
                EnterId = cMELRADEX.MELRADEXEnter(ModName, EnterExitTraceLevels.EETL_Normal)

                Dim DoAdd As Boolean
                Dim DoDelete As Boolean
                Dim DoPurge As Boolean
                Dim RuleNo As Integer
                Dim fileitem As FileCacheEntry
                Dim ArchivePath As String
                Dim ArchiveType As MELRADEXEnums.ArchInternalTypes
                Dim ArchVersion As Integer
                Dim NextRelDate As Date

                ' Starting this function resets the exception returned via the read folder item
                ReadFolderException = Nothing

                ' Log the start of the method
                cMELRADEX.cMELRADEXLog.InsertMsg( _
                    "Loading folder entries from: " _
                    & "[" & ComServiceName & "]" _
                    & PathWithSubstitutions & CurJobItem.SubDir & FileSpec _
                    , True, True _
                    )

                ' If the folder isn't present, don't try to read it
                If IsFolderValid = False Then
                    ' Leaving here keeps ReadFolderException as Nothing, so a missing folder is
                    ' not reported as a read failure.
                    cMELRADEX.cMELRADEXLog.InsertMsg("Cannot read folder because IsFolderValid=False", True, True)
                    Exit Sub
                End If

                ' Clear the SQL protection folder list of cached files
                If IsSQLProtectionPath = True _
                    AndAlso FileSpec.StartsWith("*") = True Then
                    ' The cache is rebuilt only on a full scan. Scans for a single name keep the
                    ' entries gathered earlier.
                    Me.m_SQLBackupFilesCache.Clear()
                End If

                ' Connect to the profile path
                If ConnectToPath() = False Then
                    ' A failed connect throws only when the path is invalid or invalidation is
                    ' pending. Otherwise the scan goes on and any failure surfaces from FirstFile.
                    If IsValid = False OrElse InvalidateRequested = True Then
                        ' Connect failed, log the error
                        Throw New MELRADEXException( _
                            cMELRADEX, _
                            MELRADEX_Msg(6693) _
                                & "Path=" & PathWithSubstitutions _
                            , 0 _
                            )
                    End If
                End If

                ' Scan all files in the folder
                Dim Spec As String = FileSpec
                ' "." and "*" both mean a full scan, and only a full scan counts toward
                ' NumSubfoldersInLastScan and NumItemsInLastScan.
                If Spec = "." Then Spec = "*"
                If Spec = "*" Then
                    NumSubfoldersInLastScan += 1
                End If
                ' A specific name in an archive root is widened to match its archive versions. A
                ' spec already ending in * matches them without this.
                If IsArchiveRoot = True _
                    AndAlso Right(Spec, 1) <> "*" Then
                    Spec = Spec & "~?????.~~A"
                End If
                ' The SQL Backup Protection folder only protects the most recent backup file
                If IsSQLProtectionPath = True Then
                    ' For a SQL protection path this replaces any spec built above, including the
                    ' archive suffix and the caller's FileSpec. Only backup files of the job's
                    ' source database are listed.
                    Spec = String.Format("*{0}.bak", CurJobItem.SQLSouceDataBase)
                End If

                Dim starttime As Date = Date.UtcNow
                Dim PathFromRootTerminated As String = _
                    PathFromRoot( _
                    False, True, False, False, 0, ArchInternalTypes.ArchNone _
                    )

                Try
                    FindObj = Me.FirstFile( _
                        PathFromRootTerminated _
                        , Spec _
                        , TriggerRequest.IsFolderScan _
                        , False _
                        )
                Catch ex As Exception
                    ' Identify the key MELRADEXExceptions returned from FirstFile
                    '  that indicate the folder could not be read.
                    MELRADEX_AssertErrAttach(ex, "", "")
                    ' A clone is taken so the exception stored in ReadFolderException or the
                    ' thread slot stays the same when later calls replace the thread exception.
                    Dim spiex As MELRADEXException = cMELRADEX.MELRADEX_ThreadException.Clone()
                    ' For these error numbers the folder itself could not be opened. NFS servers
                    ' report them for an empty or denied folder, so the exception is recorded but
                    ' scanning of the level stays enabled.
                    If spiex.ErrNumber = -5 _
                        OrElse spiex.ErrNumber = -32 Then
                        If Me.Server.IsNFSServer = True Then
                            ' Don't disable folder scan for NFS
                            cMELRADEX.cMELRADEXLog.InsertMsg( _
                                "Access Denied on Unix/Linux system treated as an empty folder. " _
                                , True, True)
                            Me.ReadFolderException = spiex
                            Exit Sub
                        Else
                            cMELRADEX.MELRADEX_ThreadException = spiex
                            ' The first argument is True for every sync object type except
                            ' archives.
                            DisableDirectoryScanThisLevel( _
                                (Globals.SyncObjType <> SyncObjectTypes.SOT_Archive) _
                                , FileSpec _
                                , TriggerRequest _
                                )
                            Exit Sub
                        End If
                    ElseIf Me.ComService.FileIOConnected = False _
                        OrElse DirExists(Me.PathWithSubstitutions) = False Then
                        ' The folder connect may have been lost (not merely disconnected)
                        '  Mark the folder as invalid
                        cMELRADEX.MELRADEX_ThreadException = spiex
                        Me.InvalidateRequested = True
                        If Me.ComService.FileIOConnected = False Then
                            Me.InvalidateForConnectionLoss = True
                        End If
                        Me.ReadFolderException = spiex
                        Exit Sub
                    Else
                        cMELRADEX.MELRADEX_ThreadException = spiex
                        ' The first argument is False only for error number -3.
                        DisableDirectoryScanThisLevel( _
                            (spiex.ErrNumber <> -3) _
                            , FileSpec _
                            , TriggerRequest _
                            )
                        Exit Sub
                    End If
                End Try
                ' When all entries are scanned, include the time to read the
                '  first entry in the scan duration.
                If Spec = "*" _
                    AndAlso (FindObj IsNot Nothing) _
                    AndAlso (Len(FindObj.FileName) > 0) _
                    Then
                    Me.DurationOfLastScan += (Date.UtcNow - starttime)
                End If

                ' Calculate a datetime 7 days older than UTCNow.  This is used
                '  to prevent the delete of temporary SureSync files that have
                '  been written within the last 7 days.  This is necessary to
                '  accommodate concurrent running of multiple SureSync jobs
                '  that don't immediately delete their temp files after processing.
                Dim DeleteOlderThan As Date = Date.UtcNow
                ' Both values are FILETIME ticks (100 ns since 1601 UTC), so the temp-file test
                ' compares them directly without converting dates.
                DeleteOlderThan = DeleteOlderThan.AddDays(-7)
                Dim deleteOlderThanFT As Long = DeleteOlderThan.ToFileTimeUtc()

                ' An entry with an empty FileName marks the end of the listing, the same as
                ' Nothing.
                Do While FindObj IsNot Nothing AndAlso Len(FindObj.FileName) <> 0
                    If Spec = "*" Then Me.NumItemsInLastScan += 1
                    cProgress.IncrementItemsRead()

                    ' Canceling ends the loop without an exception, and the entries read so far
                    ' stay in the node's list.
                    If IsJobCanceling(SyncStsTypes.SS_Endscan) = True Then
                        ' Halt processing if the sync is canceling.  There are a
                        ' large number of cancel points in this driver method
                        ' (and others) in order to trigger the recursive cancel
                        ' exceptions from deep within the call stack.
                        Exit Do
                    End If

                    ' The event is logged as fatal, but the entry is still processed. All later
                    ' steps, including the path stored in the list, use the trimmed name.
                    If FindObj.FileName.EndsWith(" ") = True Then
                        cSyncCommon.LogEvent( _
                            EventSeverity.SES_FatalError, _
                            EventCategory.EC_ScanWarn, _
                            String.Format("The file name '{0}' ends with a blank that is not allowed by Windows and has been stripped off for processing. ", FindObj.FileName), Nothing, _
                            PathWithSubstitutions & CurJobItem.SubDir & FindObj.FileName, False, _
                            ComService.ComServerName, _
                            False, 0, 0, RelItem.RelationId, False, True, Nothing, Nothing, _
                            CurJobItem.CurrentNodeItem.FolderId, _
                            ComService.DisplayName(False) & PathWithSubstitutions & CurJobItem.SubDir & FindObj.FileName _
                            , MFTEnums.AlertFilter_FilterTypes.AlrtFT_None _
                            )
                        FindObj.FileName = RTrim(FindObj.FileName)
                    End If

                    ' Catch temporary SureSync working files for deletion
                    If FindObj.FileName.StartsWith("~~") = True _
                        AndAlso FindObj.FileName.EndsWith(".tmp") = True _
                        AndAlso (FindObj.dwFileAttributes And FileAttributes.Directory) = 0 _
                        AndAlso FindObj.ftLastAccessTime < deleteOlderThanFT _
                        Then
                        If Me.DeleteFile(CurJobItem.SubDir, FindObj.FileName, Nothing) = True Then
                            cSyncCommon.LogEvent(MELRADEXBase.EventSeverity.SES_Audit_Detail _
                                , EventCategory.EC_Obsolete_Temp_File_Deleted _
                                , "Deleted obsolete temporary file. " _
                                , Nothing, PathWithSubstitutions & CurJobItem.SubDir & FindObj.FileName, False, ComServiceName _
                                , False, 0, 0, RelItem.RelationId, False, True, Nothing, Nothing _
                                , 0, "" _
                                , MFTEnums.AlertFilter_FilterTypes.AlrtFT_None _
                                )
                        Else
                            cSyncCommon.LogEvent( _
                                MELRADEXBase.EventSeverity.SES_Warning _
                                , MELRADEXBase.EventCategory.EC_Obsolete_Temp_File_Deleted _
                                , "Error while attempting to delete an obsolete temporary file. " _
                                , Nothing, PathWithSubstitutions & CurJobItem.SubDir & FindObj.FileName, False, ComServiceName _
                                , False, 0, 0, RelItem.RelationId, False, True, Nothing _
                                , Me.RootPathId _
                                , CurJobItem.CurrentNodeItem.FolderId _
                                , Me.DisplayName(False) & CurJobItem.SubDir & FindObj.FileName _
                                , MFTEnums.AlertFilter_FilterTypes.AlrtFT_Error_FileOp _
                                )
                        End If
                        ' A temp file is never added to the list, whether or not the delete
                        ' succeeded; a failed delete only raises a warning.
                        GoTo line_ReadItem_10
                    End If

                    ' Skip system files to avoid unexpected system file deletion
                    ' (User is not warned about this because they can't see
                    ' system files in Windows Explorer by default.)
                    If CurJobItem.SubDir = "\" _
                        AndAlso (FindObj.dwFileAttributes And FileAttributes.System) <> 0 Then
                        Dim UCaseFilename = FindObj.FileName.ToUpperInvariant()
                        If UCaseFilename = "$EXTEND" _
                        OrElse UCaseFilename = "SYSTEM VOLUME INFORMATION" _
                        OrElse UCaseFilename = "$RECYCLE.BIN" _
                        OrElse UCaseFilename.EndsWith(".SYS") = True Then
                            ' Message and skip
                            If cMELRADEX.cMELRADEXLog.LogIsActive = True Then
                                cMELRADEX.cMELRADEXLog.InsertMsg("Skipping system file or folder: " & UCaseFilename, True, True)
                            End If
                            GoTo line_ReadItem_10
                        End If
                    End If

                    ' Skip recursive folder reparse redirects for folder junctions 
                    '  with the same name.
                    If (FindObj.dwFileAttributes And FileAttributes.ReparsePoint) <> 0 _
                            AndAlso (FindObj.dwFileAttributes And FileAttributes.Directory) <> 0 _
                            AndAlso RelItem.CurrentNodeItem.MatchesNodeName(FindObj) = True _
                            Then
                        If MELRADEXCommonSource.cMELRADEX.cMELRADEXLog.LogIsActive = True Then
                            MELRADEXCommonSource.cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Skipping recursive folder reparse point for '{0}'", FindObj.FileName), True, True)
                        End If
                        GoTo line_ReadItem_10
                    End If

                    ' If the modification date is blank, then set it to the 1601 date
                    '  and post a warning message
                    If FindObj.ftLastWriteTime = 0 Then
                        cMELRADEX.MELRADEX_ErrClear()
                        cSyncCommon.LogEvent( _
                                EventSeverity.SES_Warning, EventCategory.EC_ModificationDate, MELRADEX_Msg(541) _
                                , Nothing, PathWithSubstitutions + CurJobItem.SubDir + FindObj.FileName, False, ComServiceName, False, 0, 0, RelItem.RelationId _
                                , False, True, Nothing _
                                , Me.RootPathId _
                                , CurJobItem.CurrentNodeItem.FolderId _
                                , Me.DisplayName(False) & CurJobItem.SubDir & FindObj.FileName _
                                , MFTEnums.AlertFilter_FilterTypes.AlrtFT_ScanWarning _
                                )
                        ' 1 is one tick after the FILETIME epoch. It keeps later steps from seeing
                        ' a zero write time while the date still reads as 1601.
                        FindObj.ftLastWriteTime = 1
                    End If

                    ' These are declared outside the loop, so they are reset for every entry.
                    ' Otherwise a plain file would inherit the previous archive's type and
                    ' version.
                    ArchiveType = ArchInternalTypes.ArchNone
                    ArchVersion = 0
                    Dim FileMatchesArchive As Boolean = False

                    ' IsArchiveRoot tagged files are reported with their extracted 
                    '  archive name and the ArchiveItemType value.  Other files are 
                    '  reported as full file names.
                    If IsArchiveRoot = True Then
                        If IsArchiveFile(FindObj.FileName) _
                            AndAlso (FindObj.dwFileAttributes And FileAttributes.Directory) = 0 Then
                            ' An archive file has been read.
                            ArchivePath = ArchiveExtractName(FindObj.FileName)
                            ArchVersion = ArchiveExtractVersion(FindObj.FileName)
                            ArchiveType = ArchiveExtractType(FindObj.FileName)
                        ElseIf (FindObj.dwFileAttributes And FileAttributes.Directory) <> 0 Then
                            ' A sub-folder has been read.
                            ArchivePath = RTrim(FindObj.FileName)
                        ElseIf ArchiveClean = True Then
                            ' Non-archive file - ArchiveClean=True
                            ArchivePath = RTrim(FindObj.FileName)
                            ' This forces RuleNo to 0 after ProcessFile, whatever rule it
                            ' reported.
                            FileMatchesArchive = True
                        Else
                            ' Non-archive file - ArchiveClean=False
                            ' This isn't a directory and not an archive, so this isn't really an archive
                            If cMELRADEX.cMELRADEXLog.LogIsActive = True Then
                                cMELRADEX.cMELRADEXLog.InsertMsg( _
                                    "Skipping non-archive file in Archive root. " _
                                    & FindObj.FileName _
                                    & ", Attr=" & FindObj.dwFileAttributes.ToString _
                                    , True, True _
                                    )
                            End If
                            GoTo line_ReadItem_10
                        End If
                    Else
                        ArchivePath = RTrim(FindObj.FileName)
                    End If

                    ' ProcessFile determines whether the file participates in the sync
                    Dim VersionFilter As RuleItem = Nothing
                    ' The name and subfolder are passed in invariant upper case. DoDelete,
                    ' DoPurge, RuleNo, VersionFilter and NextRelDate are read back after the call.
                    DoAdd = cRuleSet.ProcessFile( _
                        FindObj, ArchivePath.ToUpperInvariant _
                        , DoDelete, DoPurge, RuleNo, VersionFilter _
                        , ArchiveType _
                        , CurJobItem.SubDir.ToUpperInvariant _
                        , NextRelDate _
                        , False _
                        )

                    ' Special-case handle the Archive clean rule previously set
                    If DoAdd = False _
                        AndAlso IsArchiveRoot = True _
                        AndAlso ArchiveClean = True Then
                        ' VersionFilter is read only when RuleNo is nonzero, which relies on
                        ' ProcessFile setting it whenever a rule number is returned.
                        If cRuleSet.HasSubfolderReferences = False _
                            OrElse (RuleNo <> 0 _
                            AndAlso VersionFilter.Method = RuleMethods.RM_ArchiveClean) Then
                            DoAdd = True
                        End If
                    End If

                    ' In this case, a RuleNo=0 really should mean use Rule=0
                    If FileMatchesArchive = True Then
                        RuleNo = 0
                    End If

                    ' Don't allow configured SureSync temporary folder to be added
                    '  if the SureSync temporary folder really is within the scan
                    '  root and the SureSync temporary files won't be treated as
                    '  temporary files to be deleted.
                    If (FindObj.dwFileAttributes And FileAttributes.Directory) <> 0 _
                        AndAlso FindObj.FileName.StartsWith("~~SureSync") _
                        Then
                        If CurJobItem.CurrentNodeItem.FullSubFolder = "\" _
                            OrElse (RuleNo <> 0 _
                            AndAlso Not VersionFilter.FileMasks.AllFileMasks.ToUpperInvariant.StartsWith("~~SURESYNC")) Then
                            DoAdd = False
                            GoTo line_ReadItem_10
                        End If
                    End If

                    ' If a Rule says to include the file in the sync, then add it to 
                    '  the list
                    If DoAdd = True Then
                        fileitem = New FileCacheEntry

                        ' Add the file to the file list
                        With fileitem
                            .AccessDate = FindObj.Accessed
                            .ActnFlags = 0 ' Initialize the actions flags to none
                            .ModificationDate = FindObj.Modified
                            .ArchiveType = ArchiveType
                            .ArchVersion = ArchVersion
                            .Attr = FindObj.dwFileAttributes
                            .CreateDate = FindObj.Created
                            .FileName = ArchivePath
                            ' The size stays 0 for folders and is set from the find data only for
                            ' files further down.
                            .FileSize = 0
                            .HistFlags = 0
                            .RootPathId = m_RootPathRow.RootPathId
                            .OrigAttr = 0
                            .OrigModDate = DBDateZero
                            .RuleNumber = RuleNo
                            .NextRelDate = NextRelDate

                            ' The descriptor stays Nothing when the find data holds no security
                            ' bytes, as for encrypted files or security read errors.
                            .SecurityDescriptor = Nothing

                            If Len(FindObj.ReparsePath) > 0 _
                                AndAlso (.Attr And FileAttributes.ReparsePoint) <> 0 _
                                Then
                                ' Don't allow the action to process a reparse
                                '  point that points to a different object
                                '  within a folder that is already being
                                '  processed. This will cause unnecessary
                                '  deletes and overwrites when the target
                                '  folder is processed in it's entirety.
                                If cMELRADEX.cMELRADEXLog.LogIsActive = True Then
                                    cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Testing ReparsePath={0}", FindObj.ReparsePath), True, True)
                                End If
                                Dim ReparsePath = FindObj.ReparsePath.ToUpperInvariant
                                Dim ReparseFolder As String
                                If (.Attr And FileAttributes.Directory) <> 0 Then
                                    ' Directory reparse point
                                    ReparseFolder = cMELRADEX.MELRADEX_BackslashAtEnd(ReparsePath, "\")
                                Else
                                    ' File reparse point
                                    ReparseFolder = cMELRADEX.MELRADEX_GetDirFromPath(ReparsePath, True)
                                End If
                                For Each job As JobItem In Globals.JobSet.InitializedJobs
                                    For Each RootItem As RootPathItem In job.Roots.RootPathDictionary.Values
                                        If ReparseFolder.StartsWith( _
                                                cMELRADEX.MELRADEX_BackslashAtEnd( _
                                                    RootItem.PathWithSubstitutions.ToUpperInvariant _
                                                    , "\") _
                                                ) = True Then
                                            ' When the redirect target is an entire root that a
                                            ' job already scans, the reparse flag is dropped so
                                            ' the entry is handled as an ordinary item. Clearing
                                            ' the bit on fileitem also ends both loops through the
                                            ' check after the inner loop.
                                            If ReparseFolder.Length = cMELRADEX.MELRADEX_BackslashAtEnd(RootItem.PathWithSubstitutions, "\").Length Then
                                                ' Already processing this root in it's entirety
                                                fileitem.Attr = fileitem.Attr And Not FileAttributes.ReparsePoint
                                                Exit For
                                            Else
                                                ' The reparse point is a folder or file beneath the root
                                                Dim Path As String = ReparsePath.Substring(RootItem.PathWithSubstitutions.Length).TrimEnd()
                                                Dim FileOnly As String
                                                If Path.Contains("\") = True Then
                                                    FileOnly = cMELRADEX.MELRADEX_GetFileFromPath(Path)
                                                    Path = cMELRADEX.MELRADEX_GetDirFromPath(Path, True)
                                                Else
                                                    ' The reparse point is just a file beneath the root
                                                    FileOnly = Path
                                                    Path = "\"
                                                End If
                                                Dim internalRuleNumber As Integer
                                                Dim ruleHasSubfolderReferences As Boolean
                                                Dim archiveInternalType As ArchInternalTypes
                                                Dim RuleIgnoresFolders As Boolean
                                                Dim subfolderNextRelDate As Date
                                                ' Only the Boolean result matters here. If any rule
                                                ' of this job would take the target, the reparse
                                                ' flag is dropped so the same object isn't also
                                                ' processed through the link.
                                                If cRuleSet.ProcessFile( _
                                                    FindObj, FileOnly, ruleHasSubfolderReferences, RuleIgnoresFolders _
                                                    , internalRuleNumber, Nothing, archiveInternalType, Path, subfolderNextRelDate _
                                                    , False _
                                                    ) = True Then
                                                    ' File is managed by the job
                                                    fileitem.Attr = fileitem.Attr And Not FileAttributes.ReparsePoint
                                                    Exit For
                                                End If
                                            End If
                                        End If
                                    Next
                                    If (.Attr And FileAttributes.ReparsePoint) = 0 Then
                                        ' Already processed
                                        Exit For
                                    End If
                                Next
                            End If

                            ' If we are scanning all files, then test for profile change journal file changes
                            '  that haven't linked to a profile target node yet
                            If .RuleNumber <> 0 _
                                AndAlso Me.UseChangeJournal = True _
                                AndAlso (.Attr And FileAttributes.ReparsePoint) <> 0 _
                                AndAlso Len(FindObj.ReparsePath) > 0 _
                                Then
                                ' Reparse points linked to files or folders that don't
                                '  exist as profile target nodes will not detect all changes
                                '  when the Change Journal is used.  Add this condition as
                                '  a subject for an alert.
                                Dim changeJournalMsg As String
                                If (.Attr And FileAttributes.Directory) <> 0 Then
                                    ' Directory reparse point
                                    changeJournalMsg = "Your job monitors a Reparse Point for a folder junction, mount point, or another type of folder redirection. " _
                                        & "File changes in the folder may not be detected if the folder is redirected. " _
                                        & "You must use a Schedule without using a Change Journal to ensure that file changes are processed. " _
                                        & "You may also exclude this folder from this job and separately reference the true folder location. "
                                Else
                                    ' File reparse point
                                    changeJournalMsg = "Your job monitors a Symbolic Link for a file. " _
                                        & "File changes for this file may not be detected if the file is redirected. " _
                                        & "You must use a Schedule without using a Change Journal to ensure that file changes are processed. " _
                                        & "You may also exclude this file or its folder from this job and separately reference the true file location. "
                                End If
                                If Len(FindObj.ReparsePath) > 0 Then
                                    changeJournalMsg &= vbCrLf & "Redirected path=" & FindObj.ReparsePath
                                End If
                                cSyncCommon.LogEvent( _
                                    EventSeverity.SES_Warning, EventCategory.EC_ChangeJournal, changeJournalMsg, _
                                    Nothing, PathWithSubstitutions & RelItem.SubDir & .FileName, False, AgentServer.ServerName, False, 0, 0, RelItem.RelationId _
                                    , False, True, Nothing _
                                    , Me.RootPathId _
                                    , RelItem.CurrentNodeItem.FolderId _
                                    , Me.DisplayName(False) & RelItem.SubDir & .FileName _
                                    , MFTEnums.AlertFilter_FilterTypes.AlrtFT_ScanWarning _
                                    )
                            End If

                            ' Read the file security descriptor
                            ' Attempt to retrieve the security object
                            If FindObj.Security IsNot Nothing Then
                                ' The binary descriptor is parsed from offset 0. It is treated as
                                ' a container only when the entry is a directory.
                                .SecurityDescriptor = New CommonSecurityDescriptor( _
                                    (FindObj.dwFileAttributes And FileAttributes.Directory) <> 0 _
                                    , False _
                                    , FindObj.Security _
                                    , 0 _
                                    )
                            ElseIf CType(FindObj.dwFileAttributes, FileAttributes).HasFlag(FileAttributes.Encrypted) = True Then
                                ' Unsupported for encrypted files
                                cMELRADEX.MELRADEX_ErrAttach(-FindObj.SecurityError, "Security values cannot be compared on encrypted files. " _
                                    , False, -1, False, EventSeverity.SES_None, EventCategory.EC_None, Nothing, "")
                                cSyncCommon.LogEvent( _
                                    EventSeverity.SES_FatalError, EventCategory.EC_NotConfiguredData, "", _
                                    Nothing, PathFromRootTerminated & FindObj.FileName, False, ComServiceName, False, 0, 0, RelItem.RelationId _
                                    , False, True, Nothing _
                                    , Me.RootPathId _
                                    , CurJobItem.CurrentNodeItem.FolderId _
                                    , "[" & Me.ComService.DisplayName(False) & "]" & PathFromRootTerminated & FindObj.FileName _
                                    , MFTEnums.AlertFilter_FilterTypes.AlrtFT_None _
                                    )
                            ElseIf FindObj.SecurityError <> 0 Then
                                ' For these error numbers the item is queued for a rescan 10
                                ' seconds later instead of logging a security event. In both
                                ' branches the item is still added.
                                If FindObj.SecurityError = 32 OrElse FindObj.SecurityError = 67 OrElse FindObj.SecurityError = 53 _
                                    OrElse FindObj.SecurityError = 2 OrElse FindObj.SecurityError = 3 Then
                                    ' Error accessing file (DROP THROUGH)
                                    cMELRADEX.MELRADEX_ErrAttach(-FindObj.SecurityError, MELRADEX_Msg(6155) & MELRADEX_Msg(6156) _
                                        , False, -1, False, EventSeverity.SES_None, EventCategory.EC_None, Nothing, "")
                                    Dim zParentNodeItem As NodeItem = Nothing
                                    ' The parent node comes from this lookup, and its FolderId is
                                    ' read without a null check, so the lookup must find the
                                    ' current SubDir.
                                    CurJobItem.GetFileActionFromPath(CurJobItem.SubDir, True, zParentNodeItem)
                                    Call ScanManager.QueueScanRequest( _
                                        CurJobItem.RelationId, CurJobItem.SubDir & FindObj.FileName _
                                        , zParentNodeItem.FolderId _
                                        , Date.UtcNow.AddSeconds(10) _
                                        , ScanReasons.SIR_UnsyncedLock _
                                        , Guid.Empty _
                                        , QueuedScan_Flags.QSF_None _
                                        , 0, 0 _
                                        )
                                Else
                                    ' Error accessing file (DROP THROUGH)
                                    cMELRADEX.MELRADEX_ErrAttach(-FindObj.SecurityError, MELRADEX_Msg(6155) & MELRADEX_Msg(6157) _
                                        , False, -1, False, EventSeverity.SES_None, EventCategory.EC_None, Nothing, "")
                                    cSyncCommon.LogEvent( _
                                        EventSeverity.SES_Security_Error_Action, EventCategory.EC_NoSecurityInfo, "", _
                                        Nothing, PathFromRootTerminated & FindObj.FileName, False, ComServiceName, False, 0, 0, RelItem.RelationId _
                                        , False, True, Nothing _
                                        , Me.RootPathId _
                                        , CurJobItem.CurrentNodeItem.FolderId _
                                        , "[" & Me.ComService.DisplayName(False) & "]" & PathFromRootTerminated & FindObj.FileName _
                                        , MFTEnums.AlertFilter_FilterTypes.AlrtFT_ScanWarning _
                                        )
                                End If
                            End If

                            ' If this is a folder, then don't store length info
                            If CBool(.Attr And FileAttributes.Directory) = True Then
                                If DoDelete = True Then
                                    .ActnFlags = .ActnFlags Or FileTaskRequest.FileActionsFlags.FAF_RecurseDelete
                                End If
                                If DoPurge = True Then
                                    .ActnFlags = .ActnFlags Or FileTaskRequest.FileActionsFlags.FAF_RecursePurge
                                End If
                            Else
                                .FileSize = FindObj.FileSize
                            End If

                            ' Post a record to the Node's Directory list
                            Me.RelItem.CurrentNodeItem.AddListItem(fileitem, Nothing, False)
                        End With

                        ' For SQL Backup protection paths, track the most recently dated backup file
                        If Me.IsSQLProtectionPath = True _
                            AndAlso FileSpec.StartsWith("*") = True Then
                            If fileitem.FileName.Contains("UTC-FULL") = True Then
                                ' Select the latest created .bak file
                                If Me.m_LatestSQLCacheEntry Is Nothing Then
                                    Me.m_LatestSQLCacheEntry = fileitem
                                ElseIf Date.Compare(fileitem.CreateDate, Me.m_LatestSQLCacheEntry.CreateDate) > 0 Then
                                    Me.m_LatestSQLCacheEntry = fileitem
                                End If
                            End If

                            ' Add the .BAK file to the cache of files to be deleted
                            Me.m_SQLBackupFilesCache.Add(fileitem)
                        End If
                    Else
                        ' Post a skip message - regular sync won't post every file
                        If cMELRADEX.cMELRADEXLog.LogIsActive = True Then
                            cMELRADEX.cMELRADEXLog.InsertMsg( _
                                "Skipping file based on Rules. " _
                                & FindObj.FileName _
                                & ", Attr=" & FindObj.dwFileAttributes.ToString _
                                , True, True _
                                )
                        End If
                    End If

line_ReadItem_10:
                    ' An invalid folder ends the loop quietly, with no exception recorded. A job
                    ' cancel throws instead and is caught below.
                    If Me.IsFolderValid = False Then
                        ' Recursive end of job cancel processing can take a long time
                        ' and this might trigger a thread filter that resets the folder to
                        ' unread on the UI.
                        Exit Do
                    ElseIf cSyncCommon.SyncStatus >= MELRADEXBase.SyncRunTypes.SRT_Cancel_Job_Processing Then
                        Throw New MELRADEXException( _
                            cMELRADEX, Nothing, 0, _
                            MELRADEX_Msg(6158), EventSeverity.SES_FatalError, EventCategory.EC_GroupTermination, "" _
                            )
                    Else
                        FindObj = Me.NextFile(True)
                    End If

                Loop

            Catch ex As Exception
                MELRADEX_AssertErrAttach(ex, "", "")
                Me.ReadFolderException = ex
            Finally
                FindObj = Nothing
                CloseFindHandle()
                cMELRADEX.MELRADEXExit(EnterId)
                cMELRADEX.cMELRADEXLog.FlushBufferedLines()
                cMELRADEX.ThreadRelease()
            End Try

        End Sub


    End Class
End Namespace
