' Deletes archive version files and duplicate archive attribute files for the current folder's
' cached version list, reads a folder listing in batches with name filtering, thins SQL backup
' files on source and destination, and drops references on dispose. The archive deletes work on
' ArchiveVersionInfo by cache index: ArchiveFileDelete removes one entry and then calls
' ArchiveFileDeleteDependents for the entries after it. Each removal zeroes the slot's ArchVersion
' and lowers m_ArchVersion.VersionCount. Paths are built from PathWithSubstitutions,
' Globals.CurJobItem.SubDir and Globals.ArchiveBuildName, and files are removed through
' DeleteFile. FindNextElement drains a queue refilled from ComService.FindDataRequest, and
' TrimSQLBackupFiles uses m_SQLBackupFilesCache and then empties it.
Imports System.IO
Imports System.Data.SqlClient
Imports Microsoft.VisualBasic.FileIO

Imports SPIStdBaseLib
Imports SPIStdBaseLib.SPIBase
Imports SPIStdEnumLib

Imports SPIFileIOShared
Imports SPIFileIOShared.SPIFileIOShared
Imports SPIFileIOShared.SPIFindData


Imports SyncObjSecurityLib
Imports SyncCommonLib
Imports SyncSQLDBLib
Imports SPIComServiceSetLib
Imports QuaroTo

Imports SPILicenseLib

Namespace SyncFilesRoot
    Partial Friend Class RootPathItem
        Implements IDisposable

#Region " Archive file delete Functions "

#Region " The archive delete functions handle a variety of archive scenarios "
        '   ArchiveFileDelete() deletes the file and reduces the # of versions by 1.
        '   
        'Delete all copies except most recent copy of all members of each folder selected
        '		and delete those older version attribute files
        'For all folders (except associated destination folders)
        '   Where delete>versions,or version limit>0  -- and not (delete>links)
        '       for each delete file: if not most recently deleted file
        '   		delete disk file and archive attribute file
        '           reduce version count by 1
        '   Where last selected mod directory -- no deleted archive attr files -- option to delete archive files

        'Delete all copies except most recent copy of all members of each folder selected (except default and associated destination folders)
        '   Where delete>links
        '       if disk files are deleted, delete associated archive file
        '       reduce version count by 1
#End Region

#Region "Maintain structures"

        ''' <summary>
        ''' Removes the archive file at CacheIdx, then the later cached entries through
        ''' ArchiveFileDeleteDependents. The caller must pass an index inside the current
        ''' ArchiveVersionInfo range. Exceptions are attached with SPI_AssertErrAttach and rethrown.
        ''' LogMsg only controls the closing information event, not the failure warning.
        ''' </summary>
        Private Sub ArchiveFileDelete(CacheIdx As Integer, _
                   Optional LogMsg As Boolean = True)

            Dim FuncName As String = ModuleName & ".ArchiveFileDelete"
            Dim SrcPath As String
            Dim DstName As String
            Dim EnterLevel As Integer

            Try
                EnterLevel = cSPI.SPIEnter(FuncName)

                ' The file name is rebuilt from the cached name, version and archive type, so it
                ' must be read before ArchVersion is zeroed below.
                DstName = Globals.ArchiveBuildName(ArchiveVersionInfo(CacheIdx).FileName, ArchiveVersionInfo(CacheIdx).ArchVersion, ArchiveVersionInfo(CacheIdx).ArchiveType)

                SrcPath = PathWithSubstitutions & Globals.CurJobItem.SubDir & DstName
                'Set unused archive file version to 0
                Dim ArchVersionToDelete As Integer = Me.ArchiveVersionInfo(CacheIdx).ArchVersion
                ' The slot is zeroed and the version count lowered before the delete is tried, so
                ' both stay changed even when DeleteFile fails and the method exits early.
                ArchiveVersionInfo(CacheIdx).ArchVersion = 0
                Me.m_ArchVersion.VersionCount -= 1

                ' The cached attributes go with the request so DeleteFile receives the file's
                ' current attributes.
                Dim CurFileRequest As New SPIFileRequest2
                CurFileRequest.CurAttributes = Me.ArchiveVersionInfo(CacheIdx).Attr
                If Not (DeleteFile(Globals.CurJobItem.SubDir, DstName, CurFileRequest)) Then
                    ' A failed delete only stops the method when the error is not one of the two
                    ' directory codes. With those codes it falls through to the information log
                    ' and still deletes the dependents, but without counting a deletion.
                    If cSPI.MELRADEX_ThreadException.ErrNumber <> SPIFileIOShared.FileIOErrorCodes.SPI_File_DeletePartialDirectory AndAlso cSPI.MELRADEX_ThreadException.ErrNumber <> SPIFileIOShared.FileIOErrorCodes.SPI_File_NotEmptyDirectory Then
                        Globals.cSyncCommon.LogEvent(EventSeverity.Warning, MFTEnums.EventCategories.ArchiveOp, SPI_Msg(2469),
                                        FileName:=SrcPath, ComServiceName:=ComServiceName, NoAlert:=True,
                                        RelationId:=Globals.CurJobItem.RelationId, RootPathId:=RootPathId, NodeId:=Globals.CurJobItem.CurrentNodeItem.FolderId,
                                        DisplayPath:="[" & ComServiceName & "]" & SrcPath)
                        Exit Sub
                    End If
                Else
                    ' Progress counts a deletion only when DeleteFile reported success.
                    Globals.cProgress.IncrementDeleted(False, 1)
                End If
                ' ArchVersionToDelete holds the version from before it was zeroed, so the message
                ' shows the real number, not 0.
                If LogMsg Then Globals.cSyncCommon.LogEvent(EventSeverity.Information, MFTEnums.EventCategories.ArchiveOp, String.Format(SPI_Msg(4466), ArchVersionToDelete), _
                             FileName:=SrcPath, ComServiceName:=ComServiceName, NoAlert:=True, _
                             RelationId:=Globals.CurJobItem.RelationId, RootPathId:=RootPathId)

                'Delete all archive files for newer (previously deleted) versions
                ArchiveFileDeleteDependents(CacheIdx)

            Catch ex As Exception
                SPI_AssertErrAttach(ex)
                Throw

            Finally
                cSPI.SPIExit(EnterLevel)
            End Try

        End Sub

        ''' <summary>
        ''' Walks the cache from the entry after DelCacheIdx to the end and deletes each live
        ''' archive file. For example, with DelCacheIdx 2 and five versions, indices 3 and 4 are
        ''' checked. A hard failure logs an error and stops the walk, leaving later entries
        ''' untouched.
        ''' </summary>
        Private Sub ArchiveFileDeleteDependents(DelCacheIdx As Integer)
            'Delete all archive files for newer (previously deleted) versions

            Dim FuncName As String = ModuleName & ".ArchiveFileDeleteDependents"
            Dim SrcPath As String
            Dim DstName As String

            Dim count As Integer
            Dim EnterLevel As Integer

            Try
                EnterLevel = cSPI.SPIEnter(FuncName)

                ' The upper bound comes from RelItem.CurrentNodeItem.NumArchiveVersions(Me), so it
                ' must agree with the size of ArchiveVersionInfo. If DelCacheIdx is the last
                ' index, the loop body never runs.
                For count = DelCacheIdx + 1 To Me.RelItem.CurrentNodeItem.NumArchiveVersions(Me) - 1
                    Dim CurFileRequest As SPIFileRequest2
                    ' Entries already zeroed are skipped, as are the three link types. Only real
                    ' archive files are deleted and counted against VersionCount.
                    If Not ArchiveVersionInfo(count).ArchVersion = 0 AndAlso Not ArchiveVersionInfo(count).ArchiveType = SPIEnums.ArchInternalTypes.LinkToDeletedFile _
                            AndAlso Not ArchiveVersionInfo(count).ArchiveType = SPIEnums.ArchInternalTypes.LinkToMostRecent _
                            AndAlso Not ArchiveVersionInfo(count).ArchiveType = SPIEnums.ArchInternalTypes.LinkToCollapseVerion Then
                        DstName = Globals.ArchiveBuildName(ArchiveVersionInfo(count).FileName, ArchiveVersionInfo(count).ArchVersion, ArchiveVersionInfo(count).ArchiveType)
                        SrcPath = PathWithSubstitutions & Globals.CurJobItem.SubDir & DstName

                        'Set unused archive file version to 0
                        ArchiveVersionInfo(count).ArchVersion = 0
                        ' As in ArchiveFileDelete, the slot and count are updated before the
                        ' delete, whatever its result.
                        Me.m_ArchVersion.VersionCount -= 1
                        CurFileRequest = New SPIFileRequest2
                        CurFileRequest.CurAttributes = Me.ArchiveVersionInfo(count).Attr

                        If Not (DeleteFile(Globals.CurJobItem.SubDir, DstName, CurFileRequest)) Then
                            ' The two directory error codes are not treated as failures. The loop
                            ' goes on to the next entry with no log and no progress increment.
                            If cSPI.MELRADEX_ThreadException.ErrNumber <> SPIFileIOShared.FileIOErrorCodes.SPI_File_DeletePartialDirectory AndAlso _
                                cSPI.MELRADEX_ThreadException.ErrNumber <> SPIFileIOShared.FileIOErrorCodes.SPI_File_NotEmptyDirectory Then
                                Globals.cSyncCommon.LogEvent(EventSeverity.Error, MFTEnums.EventCategories.ArchiveOp, SPI_Msg(2471),
                                    FileName:=SrcPath, ComServiceName:=ComServiceName, NoAlert:=True,
                                    RelationId:=Globals.CurJobItem.RelationId, RootPathId:=RootPathId, NodeId:=Globals.CurJobItem.CurrentNodeItem.FolderId,
                                    DisplayPath:="[" & ComServiceName & "]" & SrcPath)
                                ' Exit Sub ends the whole loop, so entries after a failed one are
                                ' neither zeroed nor deleted.
                                Exit Sub
                            End If
                        Else
                            ' A success is counted in progress and logged per file, unlike
                            ' ArchiveFileDelete, where logging is optional.
                            Globals.cProgress.IncrementDeleted(False, 1)
                            Globals.cSyncCommon.LogEvent(EventSeverity.Information, MFTEnums.EventCategories.ArchiveOp, SPI_Msg(2472), _
                             FileName:=SrcPath, ComServiceName:=ComServiceName, NoAlert:=True, _
                             RelationId:=Globals.CurJobItem.RelationId, RootPathId:=RootPathId)
                        End If
                    End If
                Next

            Catch ex As Exception
                SPI_AssertErrAttach(ex)
                Throw

            Finally
                cSPI.SPIExit(EnterLevel)
            End Try

        End Sub

        ''' <summary>
        ''' Scans the cache from last to first and deletes attribute-type entries whose modification
        ''' date equals that of the attribute entry just before them in the scan. Only the first
        ''' entry of each run survives. Exceptions are passed to SPI_AssertNotify and not rethrown,
        ''' so callers go on after a failure here.
        ''' </summary>
        Private Sub ArchiveDeleteAttrFiles()
            'For archive items matching a deleted file, delete archive attribute files (other than most recent version)
            '   Stop when a different file has been encountered
            Dim EnterLevel As Integer

            Try
                EnterLevel = cSPI.SPIEnter(ModuleName & "." & System.Reflection.MethodBase.GetCurrentMethod().Name)

                ' PrevTime holds the date of the last attribute entry seen in the current run.
                ' DBDateZero marks that no run is open.
                Dim PrevTime As Date = DBDateZero
                ' Because of the reverse order, the higher index in a run is kept. For example,
                ' attribute entries at 4, 3 and 2 with the same date keep 4 and delete 3 and 2.
                For count As Integer = RelItem.CurrentNodeItem.NumArchiveVersions(Me) - 1 To 0 Step -1
                    If ArchiveVersionInfo(count).ArchVersion <> 0 Then
                        ' Any live entry that is not one of the three attribute or deleted-link
                        ' types ends the run. Zeroed entries are skipped without resetting
                        ' PrevTime, so they do not break a run.
                        If ArchiveVersionInfo(count).ArchiveType <> SPIEnums.ArchInternalTypes.ArchAttrFile AndAlso _
                        ArchiveVersionInfo(count).ArchiveType <> SPIEnums.ArchInternalTypes.LinkToDeletedFile AndAlso _
                        ArchiveVersionInfo(count).ArchiveType <> SPIEnums.ArchInternalTypes.ArchAttrFileLinkDeleted Then
                            PrevTime = DBDateZero
                        Else

                            ' The date is read through RelItem.CurrentNodeItem with this item
                            ' passed in, while the other fields come from Me.ArchiveVersionInfo.
                            Dim ArchModDate As Date = RelItem.CurrentNodeItem.ArchiveVersionInfo(Me, count).ModificationDate

                            ' A different date starts a new run and keeps this entry. An equal
                            ' date means the entry repeats the one kept just before.
                            If ArchModDate <> PrevTime Then
                                PrevTime = ArchModDate ' ** Set the prev time to this time
                            Else     'This is a version to delete
                                ' Unlike the other delete paths, this one does not change
                                ' VersionCount or progress, and it writes only to the trace log.
                                Dim DstName As String
                                Dim SrcPath As String
                                DstName = Globals.ArchiveBuildName(ArchiveVersionInfo(count).FileName, ArchiveVersionInfo(count).ArchVersion, ArchiveVersionInfo(count).ArchiveType)
                                SrcPath = PathWithSubstitutions & Globals.CurJobItem.SubDir & DstName

                                'Set unused archive file version to 0
                                ArchiveVersionInfo(count).ArchVersion = 0
                                Dim CurFileRequest As New SPIFileRequest2
                                CurFileRequest.CurAttributes = Me.ArchiveVersionInfo(count).Attr
                                ' The outcome is only traced when the log is active. A failed
                                ' delete still leaves the slot zeroed.
                                If DeleteFile(Globals.CurJobItem.SubDir, DstName, CurFileRequest) Then
                                    If cSPI.cSPILog.LogIsActive Then
                                        cSPI.cSPILog.InsertMsg("Deleted duplicate archive attribute file: " & SrcPath)
                                    End If
                                Else
                                    If cSPI.cSPILog.LogIsActive Then
                                        cSPI.cSPILog.InsertMsg("Failed to deleted duplicate archive attribute file: " & SrcPath)
                                    End If
                                End If
                            End If
                        End If
                    End If
                Next
                Return

            Catch ex As Exception
                ' Errors are reported and swallowed, and Finally still runs SPIExit.
                SPI_AssertNotify(ex)
                Return

            Finally
                cSPI.SPIExit(EnterLevel)
            End Try

        End Sub

        ''' <summary>
        ''' Holds a severity, category and message text for an event. The property name
        ''' EventCategrory is used as spelled.
        ''' </summary>
        Friend Class PendingMessage
            Property EventSeverity As SPIBase.EventSeverity
            Property EventCategrory As SPIBase.EventCategory
            Property MsgText As String
        End Class
#End Region

#End Region

        ''' <summary>
        ''' Returns the next listing entry that passes the name filter, or Nothing when the listing
        ''' is exhausted or no new batch may be fetched. Entries come from a local queue. When the
        ''' queue is empty, the next batch is requested with the same m_SPIFindData, and rejected
        ''' entries are skipped by looping until one is accepted.
        ''' </summary>
        Private Function FindNextElement(AllowNewFindData As Boolean) As SPIFindDataMember
            Dim Result As SPIFindDataMember = Nothing
            Try
                'Note that the FindDataMembers array will be a relative path array, but will be null terminated (not count terminated)
                Dim IsValidEntry As Boolean = True
                Do
                    IsValidEntry = True
                    ' The queue is refilled only when it is empty, so a batch is always fully
                    ' consumed before another request is made.
                    If m_FindDataMembers.Count = 0 Then
                        ' An empty FileIOGuid means there is no open listing, so the end-of-folder
                        ' flag is set.
                        If m_SPIFindData.FileIOGuid = Guid.Empty Then
                            Me._EndOfBrowsedFolder = True
                            Return Nothing
                        Else
                            ' With AllowNewFindData False, an empty queue returns Nothing without
                            ' setting _EndOfBrowsedFolder, so a later call can still fetch more.
                            If Not AllowNewFindData Then Return Nothing
                            m_SPIFindData.RequestType = SPIFindData.SPIFindData_Requests.GetNextFindDataMember
                            m_SPIFindData.FindDataMembers = Nothing
                            Dim StartTime As DateTime = DateTime.UtcNow
                            Dim ex As SPIException = Nothing
                            ' The returned object replaces m_SPIFindData, carrying forward
                            ' whatever state the service sets for the next request. Request time
                            ' is added to DurationOfLastScan even when an exception comes back.
                            m_SPIFindData = ComService.FindDataRequest(m_SPIFindData, AgentServer.AgentReg1S, AgentServer.AgentReg2S, ex)
                            Me.DurationOfLastScan += DateTime.UtcNow - StartTime
                            ' The service reports errors through the ByRef argument, which is
                            ' rethrown here so the outer Catch attaches and rethrows it.
                            If ex IsNot Nothing Then Throw ex
                            ' A null or empty batch is the end of the listing.
                            If m_SPIFindData.FindDataMembers Is Nothing OrElse m_SPIFindData.FindDataMembers.Length = 0 Then
                                Me._EndOfBrowsedFolder = True
                                Return Nothing
                            End If
                            ' Copying the array into a queue lets Dequeue hand out entries in
                            ' listing order.
                            m_FindDataMembers = New Queue(Of SPIFindDataMember)(m_SPIFindData.FindDataMembers)
                        End If
                    End If

                    ' Filtering applies only when the first mask does not end with "*" and the
                    ' root is not a SQL protection path. Otherwise every entry is returned as is,
                    ' and an empty FileName is always accepted.
                    Result = m_FindDataMembers.Dequeue()
                    ' A rejected entry sets IsValidEntry to False, so Loop Until repeats and
                    ' dequeues or fetches the next entry.
                    If Right(m_FirstFileMask, 1) <> "*" AndAlso Not Me.IsSQLProtectionPath Then
                        'This is not externally a function, so if anyone besides recursively call this, it will work correctly
                        If Len(Result.FileName) > 0 Then
                            '7/19/2010 Added lot of checks for possible partial names
                            If Len(Result.FileName) <> Len(m_FirstFileMask) Then
                                cSPI.cSPILog.InsertMsg("Folder entry ignored.")
                                IsValidEntry = False
                                Continue Do
                            End If
                            ' For a mask ending in this 10-character pattern, the part before the
                            ' last 10 characters is compared without case, and the last 10
                            ' characters are matched with Like, where each ? matches any one
                            ' character. Both checks run, and either can reject.
                            If Right$(m_FirstFileMask, 10) = "~?????.~~A" Then
                                'The name string compare does not need escaping the incoming string but named pipe file transfer requires it.
                                If StrComp(Left$(Result.FileName, Len(Result.FileName) - 10), Left$(m_FirstFileMask, Len(m_FirstFileMask) - 10), CompareMethod.Text) <> 0 Then
                                    cSPI.cSPILog.InsertMsg("Folder entry ignored.")
                                    IsValidEntry = False
                                End If
                                ' Like works here only because the length test above made both
                                ' strings the same length, so the two suffixes line up.
                                If Not (Right(Result.FileName, 10) Like Right(m_FirstFileMask, 10)) Then
                                    cSPI.cSPILog.InsertMsg("Folder entry ignored.")
                                    IsValidEntry = False
                                End If
                            Else
                                'The name string compare does not need escaping the incoming string but named pipe file transfer requires it.
                                If StrComp(Result.FileName, m_FirstFileMask, CompareMethod.Text) <> 0 Then
                                    cSPI.cSPILog.InsertMsg("Folder entry ignored.")
                                    IsValidEntry = False
                                End If
                            End If
                        End If
                    End If
                Loop Until IsValidEntry
                ' Reached only once an entry has passed the filter or filtering did not apply.
                Return Result
            Catch ex As Exception
                SPI_AssertErrAttach(ex)
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Thins SQL backups in m_SQLBackupFilesCache down to SQLFileBkupSetsToKeep full sets and
        ''' deletes every cached file created before the oldest kept full backup, on this root and
        ''' on SQLProtectDestRoot. The cache is cleared in Finally on every path, including the
        ''' early return and errors.
        ''' </summary>
        Public Sub TrimSQLBackupFiles(ByVal SubfolderPath As String)
            Dim EnterLevel As Integer

            Try
                EnterLevel = cSPI.SPIEnter(ModuleName & ".TrimSQLBackupFiles", SPIBase.EnterExitTraceLevels.Params_Only)
                '' Order files on m_SQLBackupFilesCache
                '' Find index of file to begin deletion

                m_SQLBackupFilesCache = (From c In m_SQLBackupFilesCache
                                         Order By c.ModificationDate
                                         Select c).ToList()

                ' Full backups are counted by the substring "UTC-FULL" in the file name. All other
                ' cached files count only for the date cutoff.
                Dim NumFiles = m_SQLBackupFilesCache.Where(Function(cep) cep.FileName.Contains("UTC-FULL")).Count
                cSPI.cSPILog.InsertMsg(String.Format("There are {0} Full backup files. SQLFileBkupSetsToKeep={1:n0}", NumFiles, Globals.CurJobItem.SQLFileBkupSetsToKeep), True)
                ' A setting of 0 turns thinning off. A setting at or above the count of full
                ' backups leaves nothing to remove.
                If Globals.CurJobItem.SQLFileBkupSetsToKeep = 0 OrElse Globals.CurJobItem.SQLFileBkupSetsToKeep >= NumFiles Then
                    cSPI.cSPILog.InsertMsg("No backup files to thin.", True)
                    Return
                End If

                Dim strb As System.Text.StringBuilder
                If cSPI.cSPILog.LogIsActive Then
                    strb = New System.Text.StringBuilder(4096)
                    strb.Append("m_SQLBackupFilesCache entries:")
                    For Each FileCache In Me.m_SQLBackupFilesCache
                        strb.Append(Environment.NewLine)
                        strb.AppendFormat("    FileName={0}, ModificationDate.ToLocalTime={1:yyyy-MM-dd HH:mm:ss}", FileCache.FileName, FileCache.ModificationDate.ToLocalTime)
                    Next
                    cSPI.cSPILog.InsertMsg(strb.ToString, True)
                End If

                ' The index NumFiles minus SetsToKeep picks the oldest full backup to keep,
                ' ordered by CreateDate. For example, with 5 full backups and 2 to keep, the
                ' element at index 3 (the fourth oldest) is chosen. Everything created before it,
                ' including three full backups, is deleted. The early return above keeps this
                ' index in range.
                Dim DeleteBeforeDate = (From c In m_SQLBackupFilesCache
                                        Where c.FileName.Contains("UTC-FULL")
                                        Order By c.CreateDate
                                        Select c
                                        ).ElementAt(NumFiles - Globals.CurJobItem.SQLFileBkupSetsToKeep).CreateDate

                If cSPI.cSPILog.LogIsActive Then
                    cSPI.cSPILog.InsertMsg(String.Format("DeleteBeforeDate.ToLocalTime={0:yyyy-MM-dd HH.mm.ss}", DeleteBeforeDate.ToLocalTime))
                End If

                ' The filter uses CreateDate, while the cache order and log listing use
                ' ModificationDate, so files are processed in modification order.
                For Each CEP In m_SQLBackupFilesCache.Where(Function(c) c.CreateDate < DeleteBeforeDate)
                    cSPI.cSPILog.InsertMsg(String.Format("Will delete file {0}", CEP.FileName))
                    If DeleteFile(SubfolderPath, CEP.FileName) Then
                        Globals.cSyncCommon.LogEvent(EventSeverity.Information, MFTEnums.EventCategories.SQLBackupFiles, _
                                "Deleted backup file on source during thinning. ", Nothing, _
                                PathWithSubstitutions & SubfolderPath & CEP.FileName, False, ComServiceName, _
                                False, 0, 0.0, RelItem.RelationId, False, True, Nothing, RootPathId, 0, "")
                    Else
                        Globals.cSyncCommon.LogEvent(EventSeverity.Error, MFTEnums.EventCategories.SQLBackupFiles, _
                                "Error while attempting to delete backup file on source during thinning. ", Nothing, _
                                PathWithSubstitutions & SubfolderPath & CEP.FileName, False, ComServiceName, _
                                False, 0, 0.0, RelItem.RelationId, False, True, Nothing, RootPathId, Globals.CurJobItem.CurrentNodeItem.FolderId, _
                                            Me.FilePathItemSimple(False) & SubfolderPath & CEP.FileName, MFTEnums.AlertFilter_FilterTypes.File_Delete_Failed)
                    End If

                    ' The destination copy is deleted whether or not the source delete succeeded,
                    ' and each side is logged on its own.
                    If Globals.CurJobItem.Roots.SQLProtectDestRoot.DeleteFile(SubfolderPath, CEP.FileName) Then
                        Globals.cSyncCommon.LogEvent(EventSeverity.Information, MFTEnums.EventCategories.SQLBackupFiles, _
                                "Deleted backup file on destination during thinning. ", Nothing, _
                                Globals.CurJobItem.Roots.SQLProtectDestRoot.PathWithSubstitutions & SubfolderPath & CEP.FileName, False,
                                Globals.CurJobItem.Roots.SQLProtectDestRoot.ComServiceName,
                                False, 0, 0.0, RelItem.RelationId, False, True, Nothing, Globals.CurJobItem.Roots.SQLProtectDestRoot.RootPathId, 0, "")

                    Else
                        Globals.cSyncCommon.LogEvent(EventSeverity.Error, MFTEnums.EventCategories.SQLBackupFiles, _
                                "Error while attempting to delete backup file on destination during thinning. ", Nothing, _
                                Globals.CurJobItem.Roots.SQLProtectDestRoot.PathWithSubstitutions & SubfolderPath & CEP.FileName, False,
                                Globals.CurJobItem.Roots.SQLProtectDestRoot.ComServiceName,
                                False, 0, 0.0, RelItem.RelationId, False, True, Nothing, Globals.CurJobItem.Roots.SQLProtectDestRoot.RootPathId, Globals.CurJobItem.CurrentNodeItem.FolderId, _
                                            Globals.CurJobItem.Roots.SQLProtectDestRoot.FilePathItemSimple(False) & SubfolderPath & CEP.FileName, MFTEnums.AlertFilter_FilterTypes.File_Delete_Failed)
                    End If
                Next

            Catch ex As Exception
                SPI_AssertNotify(ex)
            Finally
                ' The cache is emptied even after a failure, so it must be refilled before the
                ' next call.
                m_SQLBackupFilesCache.Clear()
                cSPI.SPIExit(EnterLevel)
            End Try
        End Sub

#Region "Dispose patterns"

        ' To detect redundant calls
        Private disposedValue As Boolean

        ' IDisposable
        Protected Overridable Sub Dispose(disposing As Boolean)
            Dim EnterLevel As Integer
            ' disposedValue makes repeat calls do nothing. With disposing False, no references are
            ' released and only the flag is set.
            If Not Me.disposedValue Then
                If disposing Then
                    Try
                        ' Break circular references so Garbage cleanup will delete these references
                        EnterLevel = cSPI.SPIEnter(ModuleName & "." & System.Reflection.MethodBase.GetCurrentMethod().Name)
                        Me.RelItem = Nothing
                        ' The find handle is closed before m_SPIFindData is cleared.
                        Me.CloseFindHandle()
                        Me.m_SPIFindData = Nothing
                        Me.AgentServer = Nothing
                        Me.Volume = Nothing
                        Me.Server = Nothing
                        Me.ComService = Nothing
                        Me.FTPInfo = Nothing
                    Catch ex As Exception
                        SPI_AssertNotify(ex)
                    Finally
                        cSPI.SPIExit(EnterLevel)
                    End Try
                End If

                ' The flag is set even if cleanup threw, since SPI_AssertNotify handles the
                ' exception without rethrowing it.
                Me.disposedValue = True
            End If
        End Sub

        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
            Dispose(True)
            ' The finalizer is suppressed because all cleanup has already run in Dispose(True).
            GC.SuppressFinalize(Me)
        End Sub

#End Region
    End Class
End Namespace
