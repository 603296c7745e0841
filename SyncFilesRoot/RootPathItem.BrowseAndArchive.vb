Imports SPIStdBaseLib
Imports SPIStdBaseLib.SPIBase
Imports SPIStdEnumLib
Imports SPIStdEnumLib.SureSyncEnums
Imports SPIFileIOShared

Namespace SyncFilesRoot
    Partial Friend Class RootPathItem
        Implements IDisposable

        Private lastVersion As String                                                           'Checks for duplicate paths before returning

        'Added from CFolderItem
        '----------------------------------------------------------------------------------------
        Public Sub BrowseFolderContents(Command As CommandRequest, FolderContents As System.Collections.Concurrent.ConcurrentQueue(Of FileVersion))
            Dim iStack As Integer
            Dim tFileFound As SPIFindDataMember = New SPIFindDataMember
            Dim SearchFile As String
            Dim FolderPathToScan As String

            Try

                'Display buffering of up to 20 items in call stack before dumping to Default.log
                cSPI.cSPILog.BufferedLinesMax = 20
                iStack = cSPI.SPIEnter(ModuleName & ".BrowseFolderContents")
                ReadFolderException = Nothing

                cSPI.cSPILog.InsertMsg(String.Format("Loading folder entries from: [{0}] Path={1}, FileName={2}", ComServiceName, PathWithSubstitutions, Command.FileName))

                'If the rootPath is previously invalid and we reauthenticated in CFolderItem.FolderCreateSubs, re-evaluated if path is valid
                If Not Me.IsFolderValid Then
                    cSPI.cSPILog.InsertMsg("Cannot read folder because IsFolderValid=False")
                    Exit Sub
                End If


                ' This loop runs once unless RetryPath reconnects, and then the whole search setup
                ' is rebuilt.
                Do       'Retry loop until all errors are trapped or logged
                    SearchFile = "*"
                    FolderPathToScan = PathWithSubstitutions & Command.FileName

                    If Not Command.FileName.EndsWith("\") Then
                        ' The appended empty string turns a Nothing result into "", so the checks
                        ' below never see Nothing.
                        SearchFile = cSPI.SPI_GetFileFromPath(Command.FileName) & ""          'Save for post processing
                        FolderPathToScan = PathWithSubstitutions & "\" & cSPI.SPI_GetDirFromPath(Command.FileName, False)
                    End If

                    If cSPI.cSPILog.LogIsActive Then
                        cSPI.cSPILog.InsertMsg("Path=" & PathWithSubstitutions)
                        cSPI.cSPILog.InsertMsg("SearchFile=" & SearchFile)
                        cSPI.cSPILog.InsertMsg("FolderPathToScan=" & FolderPathToScan)
                        cSPI.cSPILog.InsertMsg("cSPI.SPI_GetDirFromPath=" & cSPI.SPI_GetDirFromPath(Command.FileName, False))
                    End If
                    If Me.IsArchiveRoot Then                                               'Using this to enable GetFiles extensions since we know filespecs are valid.
                        ' The mask is added only when the name does not already end in a wildcard,
                        ' which leaves "*" and "name*" unchanged.
                        If Right(SearchFile, 1) <> "*" Then          'If last char is an asterisk, don't add extension
                            SearchFile = SearchFile & "~?????.~~A"                          'J13-1670 Specify ext up front in mask used for FindFirstFile API
                        End If
                    End If

                    Dim bIsSearchFileWild As Boolean = SearchFile = "*"

                    ' A next-level request continues the enumeration without resetting lastVersion
                    ' or _EndOfBrowsedFolder, so duplicate suppression spans calls. Exit Sub still
                    ' runs the Finally block.
                    If (Command.Flags And FileTaskRequest.FileActionsFlags.scRequestActionNextLevel) Then
                        If _EndOfBrowsedFolder Then Exit Sub
                        tFileFound = Me.NextFile(True)
                        Exit Do
                    End If

                    'Init search structures
                    lastVersion = ""
                    _EndOfBrowsedFolder = False


                    Try
                        ' For a named file in an archive root, the masked name is searched
                        ' directly in the root path, not in the derived subfolder.
                        If Me.IsArchiveRoot AndAlso Not bIsSearchFileWild Then
                            tFileFound = Me.FirstFile(PathWithSubstitutions & "\", SearchFile, bIsSearchFileWild, True)
                        Else
                            tFileFound = Me.FirstFile(FolderPathToScan, SearchFile, bIsSearchFileWild, True)
                        End If


                        Exit Do
                    Catch ex As Exception
                        SPI_AssertErrAttach(ex, "", "")
                        'Trap Access denied and just return - if folder is restricted, there is no need to browse
                        Dim tException As SPIException = cSPI.MELRADEX_ThreadException.Clone()
                        If tException.ErrNumber = -5 OrElse tException.ErrNumber = -32 Then          'Access denied error
                            ' On an NFS server the denied folder reads as empty and no exception
                            ' is restored. Elsewhere the cloned exception is put back as the
                            ' thread exception.
                            If Me.Server.IsNFSServer Then
                                cSPI.cSPILog.InsertMsg("Access Denied on Unix/Linux system treated as an empty folder. ")
                            Else
                                cSPI.MELRADEX_ThreadException = tException
                            End If
                        Else
                            ' Only when the root itself is missing is a root-path event logged,
                            ' the path invalidated and a reconnect tried. Otherwise the error is
                            ' kept and the loop ends.
                            If Not DirExists(Me.PathWithSubstitutions) Then
                                cSPI.MELRADEX_ThreadException = tException
                                'Create a Root Path not found event
                                If Me.IsValid Then
                                    Call Globals.cSyncCommon.LogEvent(EventSeverity.Error, EventCategory.RootPathNotAccessable, "", Nothing, PathFromRoot(False, True, False, False, 0, SPIEnums.ArchInternalTypes.atIdent), False, Me.ComServiceName, False, 0L, 0.0, Me.RelItem.RelationId, False, True, Nothing, Me.RootPathId, Globals.CurJobItem.CurrentNodeItem.FolderId, "[" & ComService.DisplayName(False) & "]" & Me.PathFromRoot(False, True, False, False, 0, SPIEnums.ArchInternalTypes.atIdent), MFTEnums.AlertFilter_FilterTypes.Backup)
                                    Globals.CurJobItem.InvalidatePath(Me, True)
                                End If
                                'Try to reconnect if appropriate
                                If Globals.CurJobItem.RetryPath(Me) Then
                                    ' The error is cleared before retrying so a successful second
                                    ' pass does not report the stale failure.
                                    cSPI.SPI_ErrClear()
                                    Continue Do
                                End If
                            Else
                                cSPI.MELRADEX_ThreadException = tException
                                Exit Do
                            End If
                        End If
                    End Try
                    Exit Do
                Loop

                ' Enumeration ends on Nothing or on an entry with an empty name.
                Do While Not (tFileFound Is Nothing OrElse Len(tFileFound.FileName) = 0)
                    Globals.cProgress.IncrementItemsRead()

                    If Globals.IsJobCanceling(SyncStsTypes.scSyncStsReadFolderTaskRequested) Then Exit Do
                    Dim localArchiveType As SPIEnums.ArchInternalTypes = 0
                    Dim localArchiveVersion As Integer = 0
                    If Me.IsArchiveRoot Then
                        ' In an archive root, only non-directory entries recognised as archive
                        ' files go further.
                        If (tFileFound.dwFileAttributes And SPIEnums.FileAttributesAPI.scIsDirectory) = 0 Then
                            If (Globals.IsArchiveFile(tFileFound.FileName)) Then
                                localArchiveVersion = Globals.ArchiveExtractVersion(tFileFound.FileName)
                                localArchiveType = Globals.ArchiveExtractType(tFileFound.FileName)
                            Else
                                If cSPI.cSPILog.LogIsActive Then
                                    cSPI.cSPILog.InsertMsg("Skipping non-archive file in Archive root. " & tFileFound.FileName & ", Attr=" & tFileFound.dwFileAttributes.ToString)
                                End If
                                GoTo NextFileEntry
                            End If
                        Else
                            If cSPI.cSPILog.LogIsActive Then
                                cSPI.cSPILog.InsertMsg(String.Format("Skipping real folder entry={0}", tFileFound.FileName))
                            End If
                            GoTo NextFileEntry
                        End If
                    End If

                    If Command.CommandType = CommandRequest.CommandTypes.scTaskListArchVersion OrElse Command.CommandType = CommandRequest.CommandTypes.scTaskGetMasterArchive Then

                        If localArchiveType = SPIEnums.ArchInternalTypes.atFile OrElse _
                            localArchiveType = SPIEnums.ArchInternalTypes.atPreview Then
                            Dim tFileVersn As FileVersion
                            tFileVersn = New FileVersion
                            With tFileVersn
                                .ArchiveType = localArchiveType
                                .CreateDate = tFileFound.Created.ToLocalTime
                                .FileAttributes = tFileFound.dwFileAttributes
                                .FileSize = tFileFound.FileSize
                                .ModDate = tFileFound.Modified.ToLocalTime
                                .RootPathId = RootPathId
                                .VersionNumber = localArchiveVersion

                                If Me.IsArchiveRoot Then
                                    .FileName = Globals.ArchiveExtractName(tFileFound.FileName)
                                Else
                                    .FileName = tFileFound.FileName
                                End If

                                ' For a master archive request, only the first entry of each name
                                ' is enqueued. Only adjacent duplicates are caught, because the
                                ' check compares against the previous name alone.
                                If Command.CommandType = CommandRequest.CommandTypes.scTaskListArchVersion OrElse .FileName <> Me.lastVersion Then
                                    Me.lastVersion = .FileName         'Used temporarily to get next master archive
                                    FolderContents.Enqueue(tFileVersn)
                                Else
                                    tFileVersn = Nothing
                                End If
                            End With
                        End If

                    End If
NextFileEntry:
                    ' Stops reading as soon as the folder is marked invalid during enumeration.
                    If Not IsFolderValid Then
                        Exit Do
                    End If

                    tFileFound = Nothing
                    tFileFound = Me.NextFile(False)
                Loop

            Catch ex As Exception
                SPI_AssertErrAttach(ex, "", "")
                ' The failure is stored, not rethrown. Callers read ReadFolderException to detect
                ' it.
                ReadFolderException = ex
            Finally
                tFileFound = Nothing
                ' The find handle is closed on every exit, including the early Exit Sub paths.
                CloseFindHandle()
                cSPI.SPIExit(iStack)
                cSPI.cSPILog.FlushBufferedLines()
                cSPI.ThreadRelease()
            End Try

        End Sub

        Friend ReadOnly Property EndOfBrowsedFolder As Boolean
            Get
                Return _EndOfBrowsedFolder
            End Get
        End Property

        Public Sub ArchiveBuildAVInfo()
            Dim iStack As Integer

            Try
                iStack = cSPI.SPIEnter(ModuleName & ".ArchiveBuildAVInfo")

RestartVersionScan:
                Do
                    m_ArchVersion = New ArchiveNativeVersion
                    Dim localBackupFlags As FileTaskRequest.FileActionsFlags = 0
                    Dim localRequestedArchiveVersion As Integer = 0
                    Dim selVersionArchiveNum As Integer = 0
                    Dim selDateCreated As DateTime = DBDateZero

                    ' In restore mode, the requested version comes from the source root's selected
                    ' version. An identity entry in the cache can override it below.
                    If Globals.SyncRunMode = SureSyncEnums.SyncRunModes.sySyncRestore AndAlso Not Globals.SourceRootPathForFile Is Nothing AndAlso Globals.SourceRootPathForFile.IsArchiveRoot Then
                        localRequestedArchiveVersion = Globals.SourceRootPathForFile.RootFileHist.ArchiveSelVer
                    End If

                    ' With no cached versions, m_ArchVersion stays freshly constructed.
                    If RelItem.CurrentNodeItem.NumArchiveVersions(Me) <= 0 Then Exit Do

                    ArchiveCacheIdx = -1
                    Do
                        ArchiveCacheIdx += 1
                        If ArchiveCacheIdx >= RelItem.CurrentNodeItem.NumArchiveVersions(Me) Then GoTo ArchiveCounted
                        Dim ArchiveCacheDate As DateTime = CacheEventDate(ArchiveCacheIdx)

                        'Check for identity entry
                        If (ArchiveVersionInfo(ArchiveCacheIdx).Attr And SPIEnums.FileAttributesAPI.scIsDirectory) AndAlso ArchiveVersionInfo(ArchiveCacheIdx).ArchiveType = SPIEnums.ArchInternalTypes.atIdent Then
                            ' Only the first identity directory is recorded, and only while no
                            ' version is selected.
                            If m_ArchVersion.SelVerIdx < 0 Then
                                m_ArchVersion.SelAttr = ArchiveVersionInfo(ArchiveCacheIdx).Attr
                                m_ArchVersion.SelVerIdx = ArchiveCacheIdx
                            End If
                            Continue Do
                        End If

                        If ArchiveVersionInfo(ArchiveCacheIdx).ArchiveType = SPIEnums.ArchInternalTypes.atIdent Then
                            If Globals.SyncRunMode = SureSyncEnums.SyncRunModes.sySyncRestore Then
                                'Get cached restore version number
                                localRequestedArchiveVersion = ArchiveVersionInfo(ArchiveCacheIdx).ArchVersion
                            End If
                            ' J13-2243 Move or copy from master archive root is adding extra versions.
                            ArchiveVersionInfo(ArchiveCacheIdx).ArchVersion = 0
                        End If

                        If ArchiveVersionInfo(ArchiveCacheIdx).ArchVersion Then
                            m_ArchVersion.VersionCount += 1

                            'Accumulate flags from all active versions
                            localBackupFlags = localBackupFlags Or (ArchiveVersionInfo(ArchiveCacheIdx).ActnFlags And (FileTaskRequest.FileActionsFlags.scActnArchiveVersion Or FileTaskRequest.FileActionsFlags.scActnArchiveWithAttr))

                            'Save Backup Flags in cache Actn Flags so we can sort later
                            ArchiveVersionInfo(ArchiveCacheIdx).ActnFlags = ArchiveVersionInfo(ArchiveCacheIdx).ActnFlags Or localBackupFlags

                            Dim localArchiveType As SPIEnums.ArchInternalTypes = ArchiveVersionInfo(ArchiveCacheIdx).ArchiveType
                            Dim localArchiveVersion As Integer = ArchiveVersionInfo(ArchiveCacheIdx).ArchVersion

                            Dim includeVersion As Boolean = False

                            Globals.ActnRuleNum = ArchiveVersionInfo(ArchiveCacheIdx).RuleNumber

                            ' With a requested version, every active version is included until the
                            ' exact number is found. If it is never found, the last included
                            ' version stays selected.
                            If (localRequestedArchiveVersion > 0) Then
                                ' J13-2595 Verify the exact value is found.  
                                includeVersion = True
                                ' J13-2350 A restore with no rule is selecting the wrong version.
                            ElseIf (Globals.ActnRuleNum = 0) Then
                                includeVersion = True
                            Else

                                Select Case Globals.ActnRuleItem.Method
                                    Case RuleMethods.scSpecEventDate, RuleMethods.scRestoreFileAsOfDate, RuleMethods.scRestoreFileAsOfDateHighest

                                        If (Globals.ActnRuleItem.RestoreDate <= DBDateZero) Then
                                            includeVersion = True
                                            ' J13-1956 Maintain backward compatibilty with version history restore.
                                        Else
                                            ' Date rules include only versions whose event date is
                                            ' on or before RestoreDate.
                                            includeVersion = ArchiveCacheDate <= Globals.ActnRuleItem.RestoreDate
                                            ' J13-1956 Version history restore trumps date restore. 
                                        End If
                                    Case Else
                                        includeVersion = True
                                End Select


                            End If
                            If includeVersion Then
                                'Save newest version of each
                                Select Case localArchiveType
                                    ' Later entries overwrite earlier ones, so the last included
                                    ' file version in cache order wins.
                                    Case SPIEnums.ArchInternalTypes.atRFile, SPIEnums.ArchInternalTypes.atIFile, SPIEnums.ArchInternalTypes.atDFFile, SPIEnums.ArchInternalTypes.atPrvRFile
                                        m_ArchVersion.FileCacheIdx = ArchiveCacheIdx
                                        m_ArchVersion.FileVersionNum = localArchiveVersion
                                    Case SPIEnums.ArchInternalTypes.atPrvFolder
                                    Case Else
                                        'Add to Deleted Archives folder 
                                        If m_ArchVersion.FileCacheIdx < 0 AndAlso Globals.ActnRuleNum <> 0 Then
                                            Dim ArchivePath As String = PathFromRoot(False, True, False, False, 0, SPIEnums.ArchInternalTypes.atIdent) & Globals.ArchiveBuildName(ArchiveVersionInfo(ArchiveCacheIdx).FileName, localArchiveVersion, localArchiveType)
                                            If localArchiveType <> SPIEnums.ArchInternalTypes.atPrvFolder Then
                                                cSPI.SPI_ErrClear()             'Skip event notification
                                                '##Keep this event for now so we know when this condition occurs (does it?)
                                                Dim tModified As DateTime = ArchiveVersionInfo(ArchiveCacheIdx).ModificationDate
                                                Dim tCreated As DateTime = ArchiveVersionInfo(ArchiveCacheIdx).CreateDate
                                                Me.DisplayCache()
                                                Call Globals.cSyncCommon.LogEvent(EventSeverity.Warning, EventCategory.RecycleBinWarning, SPI_Msg(3520) & SPI_Msg(3521) & SPI_Msg(3522) & tModified & SPI_Msg(3523) & tCreated, _
                                                    Nothing, ArchivePath, False, Me.ComServiceName, False, 0L, 0.0, Me.RelItem.RelationId, False, True, Nothing, Me.RootPathId, Globals.CurJobItem.CurrentNodeItem.FolderId, _
                                                    "[" & ComService.DisplayName(False) & "]" & ArchivePath, MFTEnums.AlertFilter_FilterTypes.RecycleBin)
                                            End If
                                            ArchiveFileDelete(ArchiveCacheIdx, False)          'Zero the version number, since we don't know how to restore it (delete file)
                                            ' The scan restarts with fresh counters and selection.
                                            ' This relies on ArchiveFileDelete zeroing the entry's
                                            ' version, as its comment states, so the restarted
                                            ' scan skips it.
                                            GoTo RestartVersionScan
                                        End If

                                End Select
                                m_ArchVersion.SelVersionNum = localArchiveVersion
                                m_ArchVersion.SelArchiveType = localArchiveType
                                m_ArchVersion.SelVerIdx = ArchiveCacheIdx
                                m_ArchVersion.SelAttr = ArchiveVersionInfo(ArchiveCacheIdx).Attr

                                If localRequestedArchiveVersion > 0 Then
                                    If localArchiveVersion = localRequestedArchiveVersion Then
                                        Exit Do             'Stop processing if we found the archive version number
                                    End If
                                End If
                            End If
                        End If
                    Loop

                    ' After an early exit on the requested version, the remaining active entries
                    ' are still counted. A scan that reaches the end jumps past this to
                    ' ArchiveCounted.
                    ArchiveCacheIdx += 1                      'Start checking with item immediately after selected one
                    While ArchiveCacheIdx < RelItem.CurrentNodeItem.NumArchiveVersions(Me)
                        If ArchiveVersionInfo(ArchiveCacheIdx).ArchVersion Then
                            If Not ((ArchiveVersionInfo(ArchiveCacheIdx).Attr And SPIEnums.FileAttributesAPI.scIsDirectory) AndAlso ArchiveVersionInfo(ArchiveCacheIdx).ArchiveType = SPIEnums.ArchInternalTypes.atIdent) Then
                                ' J13-2016 Do not count the backup root folders.
                                m_ArchVersion.VersionCount += 1
                            End If
                        End If
                        ArchiveCacheIdx += 1
                    End While
ArchiveCounted:
                    Exit Do

                Loop


            Catch ex As Exception
                Globals.AssertDebugNotify(ex, "", Me.ComService.DisplayName(False), Me.PathWithSubstitutions, True, MsgBoxStyle.OkOnly)
            Finally
                cSPI.SPIExit(iStack)
            End Try

        End Sub


        Public Sub ArchiveThinFromCache(NewEventDate As DateTime)
            'This does a firt pass to delete old files
            'It then does a second pass to find the next interval that could be thinned and returns that time
            '***** This Function assumes that CacheAllVersionInfo has been called already (which lists all archives and deleted archives) *****

            '##SC only thin the appropraite folders in an Archive List - this will be called if we are moving and thinning the folder.   We can pass a parameter of the moved folder name and just process the root folders

            Dim iStack As Integer
            Dim archiveInterval As ArchiveRuleInterval
            Dim intervalIdx As Integer
            Dim aveCount As Integer
            Dim aveLastKeptIdx As Integer
            Dim subIntervalFileCount As Integer
            Dim [iF] As Integer

            Try

                iStack = cSPI.SPIEnter(ModuleName & ".ArchiveThinFromCache")

                If cSPI.cSPILog.LogIsActive Then
                    cSPI.cSPILog.InsertMsg(String.Format("Thinning {0}", RelItem.CurrentNodeItem.FullSubFolder & Globals.ActnFileName))
                End If

                If RelItem.CurrentNodeItem.NumArchiveVersions(Me) = 0 Then
                    If cSPI.cSPILog.LogIsActive Then
                        cSPI.cSPILog.InsertMsg("No Archive versions present. ")
                    End If
                    GoTo ExitThin
                End If


                If Globals.ActnRuleNum = 0 Then
                    If cSPI.cSPILog.LogIsActive Then
                        cSPI.cSPILog.InsertMsg("No rule apples. ")
                    End If
                    GoTo ExitThin
                End If


                If Globals.ActnRuleItem.Method = SureSyncEnums.RuleMethods.scCompare Then
                    If cSPI.cSPILog.LogIsActive Then
                        cSPI.cSPILog.InsertMsg("Skipping Compare rule. ")
                    End If
                    GoTo ExitThin
                End If

                If Globals.ActnRuleItem.ArchiveRuleId = Guid.Empty Then
                    If cSPI.cSPILog.LogIsActive Then
                        cSPI.cSPILog.InsertMsg("No Archive Rule specified. ")
                    End If
                    GoTo ExitThin
                End If

                ' A missing rule throws, and the Catch turns that into an archive error event
                ' instead of passing it to the caller.
                Dim ar As ArchiveRuleItem = Globals.cArchiveRuleSet(Globals.ActnRuleItem.ArchiveRuleId)
                If ar Is Nothing Then
                    Throw New SPIException(cSPI, Nothing, 0, SPI_Msg(6694), EventSeverity.Internal, EventCategory.Database, "")
                End If


                If ar.Intervals.Count = 0 Then GoTo ExitThin

                If cSPI.cSPILog.LogIsActive Then
                    cSPI.cSPILog.InsertMsg(ar.ToString)
                End If

                Dim UtcNow As DateTime
                Dim NextEventTime As DateTime
                Dim archivedFileVersions As Integer                                   'Number of archive versions in one interval
                Dim bSavePrimaryVersion As Boolean


                UtcNow = DateTime.UtcNow
                ' Assigning the "g" string back to the DateTime drops the seconds, since the
                ' general short pattern has no seconds field. For example, 10:15:42 becomes
                ' 10:15:00, so NextEventTime is 10:16:00. Every age below is measured from that
                ' whole minute.
                UtcNow = UtcNow.ToString("g")                                    'Display with reduced precision to remove seconds
                NextEventTime = UtcNow.AddMinutes(1)                             'Don't delete the file to be archived
                intervalIdx = 0
                aveLastKeptIdx = -1
                [iF] = 0
                archiveInterval = ar.Intervals.First

                '1)  Find all the subIntervals inside.  If it's
                'PRIMARY Version	Intervals.MaxVersions()
                Dim primaryIdx As Integer = RelItem.CurrentNodeItem.NumArchiveVersions(Me) - 1

                'If we have a retention date in the past, make sure the version is properly marked
                bSavePrimaryVersion = (NextEventTime.Subtract(CacheEventDate(primaryIdx)).TotalSeconds >= ar.ArchiveRetention) AndAlso
                   (ArchiveVersionInfo(primaryIdx).ArchiveType = SPIEnums.ArchInternalTypes.atRootDir OrElse ArchiveVersionInfo(primaryIdx).ArchiveType = SPIEnums.ArchInternalTypes.atPrvFolder)

                [iF] = primaryIdx
                While [iF] >= 0
                    ' Entries with version 0 have already been removed and are skipped in both
                    ' passes.
                    If ArchiveVersionInfo([iF]).ArchVersion = 0 Then GoTo NextItem
                    Select Case ArchiveVersionInfo([iF]).ArchiveType
                        Case SPIEnums.ArchInternalTypes.atRFile, SPIEnums.ArchInternalTypes.atIFile, SPIEnums.ArchInternalTypes.atDFFile, SPIEnums.ArchInternalTypes.atPrvRFile
                        Case Else
                            GoTo NextItem
                    End Select

                    Dim prevFileEventDate As DateTime = CacheEventDate([iF])
                    Dim DeltaSeconds As Double = NextEventTime.Subtract(prevFileEventDate).TotalSeconds
                    subIntervalFileCount += 1

                    ' Once the intervals run out, archiveInterval stays Nothing, so every
                    ' remaining older file version is deleted.
                    If archiveInterval Is Nothing Then                                         'If archiveInterval is nothing then we are past the last interval - kill the previous root path
                        ArchiveFileDelete([iF], True)
                        GoTo NextItem
                    End If

                    ' Intervals only move forward as the cache is walked from the last index down
                    ' to 0. This relies on lower indexes never having a smaller age than higher
                    ' ones. Each interval passed flushes its pending thinning first.
                    While DeltaSeconds > archiveInterval.IntervalEnd
                        If aveCount > 0 Then
                            'Only call this if we have a subset of the archives to thin
                            ArchiveThinSubIntervals(aveLastKeptIdx, [iF] + 1, aveCount, False)
                        End If
                        archiveInterval = Nothing
                        intervalIdx += 1

                        'Initialize for next interval check
                        archivedFileVersions = 0
                        aveLastKeptIdx = -1
                        aveCount = 0

                        If intervalIdx >= ar.Intervals.Count Then
                            'Only delete if past last interval (because we exceed the max # of versions in an interval)
                            If subIntervalFileCount = 1 And Not bSavePrimaryVersion Then
                                bSavePrimaryVersion = True                          'Try to add one master file at beginning of thinning
                                GoTo NextItem
                            End If
                            ArchiveFileDelete([iF], True)
                            GoTo NextItem
                        End If

                        archiveInterval = ar.Intervals(intervalIdx)
                    End While

                    archivedFileVersions += 1
                    bSavePrimaryVersion = True
                    ' Versions beyond RecentVersions in the first interval, and every version in
                    ' later intervals, become candidates. aveLastKeptIdx records the highest index
                    ' of the candidate run.
                    If archivedFileVersions >= ar.RecentVersions OrElse intervalIdx <> 0 Then      'Delete if number of versions exceeded or if past first interval and first version in interval
                        If aveLastKeptIdx < 0 Then aveLastKeptIdx = [iF]

                        'Delete all  Older files in the subInterval
                        If archivedFileVersions > archiveInterval.MaxVersions Then
                            aveCount += 1
                        End If
                    End If

NextItem:
                    [iF] -= 1
                End While

                'Do final cut of remaining sub intervals
                If aveCount > 0 Then
                    ' The flush ends at index 0, and its flag tells the helper whether the walk
                    ' ended past the last interval.
                    ArchiveThinSubIntervals(aveLastKeptIdx, 0, aveCount, intervalIdx >= ar.Intervals.Count)
                End If


                'Now find next interval that needs to be thinned
                subIntervalFileCount = 0
                intervalIdx = 0

                '1)  Find all the subIntervals inside.  If it's
                archiveInterval = ar.Intervals(intervalIdx)

                'PRIMARY Version	Intervals.MaxVersions()
                Dim primaryFileEventDate As DateTime = CacheEventDate(primaryIdx)

                Dim minNextEventTime As Double = 0
                Dim minDeleteEventTime As Double
                Dim tNext As Double

                bSavePrimaryVersion = (NextEventTime.Subtract(primaryFileEventDate).TotalSeconds >= ar.ArchiveRetention) AndAlso
                   (ArchiveVersionInfo(primaryIdx).ArchiveType = SPIEnums.ArchInternalTypes.atRootDir OrElse ArchiveVersionInfo(primaryIdx).ArchiveType = SPIEnums.ArchInternalTypes.atPrvFolder)

                'PRIMARY Version	Intervals.MaxVersions()

                If bSavePrimaryVersion Then
                    minDeleteEventTime = 0
                Else
                    ' This is the number of seconds until the primary reaches retention. For
                    ' example, retention 2592000 s with a primary 864000 s old gives 1728000. A
                    ' negative result is clamped to 0.
                    minDeleteEventTime = ar.ArchiveRetention - NextEventTime.Subtract(primaryFileEventDate).TotalSeconds
                    If minDeleteEventTime < 0 Then minDeleteEventTime = 0
                End If
                [iF] = primaryIdx
                While [iF] >= 0
                    Select Case ArchiveVersionInfo([iF]).ArchiveType
                        Case SPIEnums.ArchInternalTypes.atRFile, SPIEnums.ArchInternalTypes.atIFile, SPIEnums.ArchInternalTypes.atDFFile, SPIEnums.ArchInternalTypes.atPrvRFile
                        Case Else
                            GoTo NextItemSearch
                    End Select
                    If ArchiveVersionInfo([iF]).ArchVersion = 0 Then GoTo NextItemSearch

                    ' This pass measures age from each entry's own date.
                    Dim DeltaSeconds As Double = NextEventTime.Subtract(CacheEventDate([iF])).TotalSeconds
                    subIntervalFileCount += 1

                    If archiveInterval Is Nothing Then               'If archiveInterval is nothing then we are past the last interval - kill the previous root path
                        'Use this to get the first rootpath
                        Exit While
                    End If


                    While DeltaSeconds > archiveInterval.IntervalEnd
                        archiveInterval = Nothing
                        intervalIdx += 1

                        'Start searching for first file previous to start of interval
                        If intervalIdx >= ar.Intervals.Count Then
                            GoTo SearchDone                               ' ## This is when we are done processing
                        End If

                        archiveInterval = ar.Intervals(intervalIdx)

                    End While
                    ' An interval ending at or beyond the DBDateZero to DBDateSafeMax span never
                    ' expires, so no later thin can come from it.
                    If archiveInterval.IntervalEnd >= (DBDateSafeMax.Subtract(DBDateZero)).TotalSeconds Then               'If Interval is DBDateMax, No more files can be deleted
                        Exit While
                    End If

                    'When we have already kept the primary, it's not safe to count on the interval stats.
                    If subIntervalFileCount <> 1 Then

                        minDeleteEventTime = 0
                        ' This is the number of seconds until the file leaves its interval. For
                        ' example, IntervalEnd 86400 and age 3600 give 82800.
                        tNext = archiveInterval.IntervalEnd - DeltaSeconds
                        If tNext < minNextEventTime OrElse minNextEventTime = 0 Then
                            minNextEventTime = tNext
                            If cSPI.cSPILog.LogIsActive Then
                                cSPI.cSPILog.InsertMsg(String.Format("Next thin found for Archive Rule {0} {1}, Retention={2}" & vbNewLine & _
                                 "IntervalEndTime={3:yyyy-MM-dd HH:mm:ss}, MaxVersions={4}, RecentVersions={5}, Flags={6}, TimeToFileThin={7}", _
                                        ar.ArchiveRuleId, ar.ArchiveRuleName, TimeSpan.FromSeconds(ar.ArchiveRetention),
                                        NextEventTime.AddSeconds(archiveInterval.IntervalEnd), archiveInterval.MaxVersions, ar.RecentVersions, archiveInterval.Flags.ToString, NextEventTime.AddSeconds(minNextEventTime)))
                            End If
                        End If
                    End If
NextItemSearch:

                    [iF] -= 1
                End While
SearchDone:

                'Evaluate when the next thin based on archive Retention Time (will loop around one).
                'Note that this is different than other code that sets minDeleteEventTime for cases where no archive files present.
                ArchiveDeleteAttrFiles()
                ' The next thin is never earlier than the retention deadline computed above.
                If minNextEventTime < minDeleteEventTime Then minNextEventTime = minDeleteEventTime

                'Check the effectivity of the time
                If NewEventDate <> DBDateZero Then
                    ' The first interval that still holds the new event can pull the next thin
                    ' earlier. For example, an event 7200 s old in an interval ending at 86400
                    ' gives 79200 s.
                    Dim NewEventAge As Double = NextEventTime.Subtract(NewEventDate).TotalSeconds
                    For Each interval As ArchiveRuleInterval In ar.Intervals
                        If NewEventAge <= interval.IntervalEnd Then
                            Dim tNextInterval As Double = interval.IntervalEnd - NewEventAge
                            If tNextInterval < minNextEventTime Then
                                minNextEventTime = tNextInterval
                            End If
                            Exit For
                        End If
                    Next
                End If
                Dim NextThin As DateTime = DBDateSafeMax
                ' Zero means neither pass found a time, so NextThin stays DBDateSafeMax and no
                ' further thinning is scheduled.
                If minNextEventTime Then
                    ' A gap under 12 hours is raised to 43200 s. For example, 300 s gives a next
                    ' thin 12 hours after NextEventTime.
                    If minNextEventTime < 12 * 60 * 60 Then                                 'Thin no more than once a day per file
                        minNextEventTime = 12 * 60 * 60
                    Else
                        ' Rounds up to the next whole minute, and an exact multiple still gains a
                        ' minute. For example, 50000.4 s becomes 50000 \ 60 = 833, then 834 * 60 =
                        ' 50040. 86400 becomes 86460.
                        minNextEventTime = (CLng(minNextEventTime) \ 60 + 1) * 60          'Thin no more than once a minute
                    End If
                    NextThin = NextEventTime.AddSeconds(minNextEventTime)
                End If

                ' The node value is written only when it changes.
                If NextThin <> Globals.CurJobItem.CurrentNodeItem.NextArchiveThin Then
                    Dim ParentFolderId As Long = Globals.CurJobItem.CurrentNodeItem.FolderId
                    Globals.CurJobItem.CurrentNodeItem.NextArchiveThin = NextThin
                End If


            Catch ex As Exception
                SPI_AssertErrAttach(ex, "", "")
                Globals.cSyncCommon.LogEvent(EventSeverity.Error, EventCategory.Archive, SPI_Msg(3525), Nothing, PathFromRoot(True, True, False, False, 0, SPIEnums.ArchInternalTypes.atIdent), False, Me.ComServiceName, False, 0L, 0.0, Me.RelItem.RelationId, False, True, Nothing, Me.RootPathId, Globals.CurJobItem.CurrentNodeItem.FolderId, "[" & ComService.DisplayName(False) & "]" & Me.PathFromRoot(True, True, False, False, 0, SPIEnums.ArchInternalTypes.atIdent), MFTEnums.AlertFilter_FilterTypes.Backup)
            End Try

' Reached by every early exit and after the Try, whether it completed or was caught, so SPIExit
' runs once on every path.
ExitThin:
            cSPI.SPIExit(iStack)

        End Sub


    End Class
End Namespace
