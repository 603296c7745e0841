' Finishes a file copy or move item and tracks its streamed I/O. When an item is closed,
' CloseSuccess closes the handle, or closes through CloseAzureBlob or CloseAmazon. On the read
' side it then restores attributes and access times. On the write side it renames the written file
' over the target, copies or restores security, and sets archive dates, compression, file times
' and finally attributes. WaitOnIo is the completion step for each read or write: it updates the
' byte counters and EOF, calls IOComplete to start the next request, and feeds the block to the
' hash that GetStatistics later copies into the request. All of these share the item's fields,
' chiefly m_LastError, m_FileRequest2 and the two path infos.
Imports System.Runtime.InteropServices
Imports System.Security
Imports System.Security.AccessControl
Imports DorleTra.MELRADEXCommon
Imports PelneVex.WinAPIs
Imports PelneVex.MELRADEXEnums
Imports MELRADEXFileIOShared.MELRADEXFileUtility
Imports MELRADEXFileIOShared.MELRADEXFileRequest
Imports MELRADEXFileIOShared.MELRADEXFileRequest2
Imports MELRADEXFileIOShared.MELRADEXPathInfoCollectionClass
Imports MELRADEXFileIOShared.MELRADEXPathInfo
Imports MELRADEXFileIOShared.MELRADEXSecurityDescriptor
Imports MELRADEXFileIOShared.MELRADEXNetworkDrive
Imports MELRADEXFileIOShared.ActionPath
Imports MELRADEXFileIOShared.MELRADEXFileExtensionTypes
Imports DorleTra.MELRADEXException
Imports MELRADEXFileIOShared.MELRADEXForceClose
Imports System.Threading
Imports System.ComponentModel
Imports Microsoft.Win32.SafeHandles
Imports AltaNix.UNCImpersonator
Imports MELRADEXFileIOShared.MELRADEXTransactionFile
Imports MELRADEXFileIOShared.FileLinkBase
Imports MELRADEXFileIOShared.SPINTFSFullEAInformation
Imports MELRADEXFileIOShared.CopyStats
Imports MELRADEXFileIOShared.CopyStream.StreamsNTFSInfoClass
Imports AltaNix.MELRADEXComServiceBase
Imports System.Runtime.InteropServices.ComTypes
Imports MELRADEXFileIOShared.MELRADEXFileExtensionTypes_Archive.MELRADEXArchiveOptions
Imports PelneVex.FileIOEnums
Imports PelneVex.ServiceEnums
Imports RalveTec
Imports ValnoVel
Imports FenraLia.SPIsqlClass
Imports Rebex
Imports FenraLia

#Region "Class FileIOItem"
Partial Class FileIOItem
    Implements IDisposable

    ''' <summary>
    ''' The result reflects m_LastError being ERROR_SUCCESS when the Finally block runs, and every
    ''' exit, including early returns and the GoTo labels, passes through that block. Many failing
    ''' steps only set RequestInfo.EventCategory and let the remaining steps run, so callers should
    ''' read RequestInfo.ErrorCode and EventCategory for the reason of a failure.
    ''' </summary>
    Private Function CloseSuccess(ByVal RequestInfo As MELRADEXFileUtility, _
                                  ByVal CopyStats As CopyStats, _
                                  ByVal BackupFolderPath As MELRADEXPathInfo, _
                                  ByVal ActnPath As ActionPath, _
                                  ByVal FileTask As FileTaskRequest) As Boolean
        Dim RoutineId As Integer
        Dim RenameSuccess As Boolean
        Dim CimSetNTFSCompression As Boolean = False
        Dim FileIsNotOpen As Boolean
        Dim SaveMaxBufferedLines As Integer
        ' Filled by RenameFile; when True, the action path is marked with NO_VSS_WAIT after a
        ' successful rename.
        Dim CreatedFileIsDeleted As Boolean
        ' Filled by RenameFile; on MFT a True value zeroes the recorded current write time of the
        ' action path.
        Dim ResetLastWriteTime As Boolean
        Dim TempDeleted As Boolean

        CloseSuccess = False
        ' The log's buffered-line limit is switched to the service default for the whole method
        ' and restored from this saved value in Finally, so an exception cannot leave the default
        ' in place.
        SaveMaxBufferedLines = cMELRADEX.cMELRADEXLog.BufferedLinesMax
        Try
            cMELRADEX.cMELRADEXLog.BufferedLinesMax = ServiceBus.DefaultBufferedLinesMax
            RoutineId = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".CloseSuccess", DebugLevel.DebugAll)
            If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(RequestInfo.ToString & Environment.NewLine & ActnPath.ToString)
            ' True when the handle was opened without GENERIC_WRITE, that is, for reading; such an
            ' item takes the short read-side branch after CloseFile, and the compression choice
            ' below is made only when it is False.
            FileIsNotOpen = ((m_OpenDesiredAccess And FileStreamAccessFlags.GENERIC_WRITE) = 0)

            ' The delta object is released before any early return, so it is not left alive when
            ' there is no handle to close.
            If m_MELRADEXDelta IsNot Nothing Then
                m_MELRADEXDelta.Dispose()
                m_MELRADEXDelta = Nothing
            End If
            ' There is nothing to close for an EFS item without a stream, or for a local item
            ' without a valid handle, so these return at once. UNC_AZ and UNC_S3 items have no
            ' local handle and continue to their own close routines.
            If m_IsEFSFileFormat Then
                If m_FileStream Is Nothing Then
                    Return True
                End If
            ElseIf m_FileHandle Is Nothing OrElse m_FileHandle.IsInvalid Then
                If ActnPath.StorageType <> StorageTypes.UNC_AZ AndAlso ActnPath.StorageType <> StorageTypes.UNC_S3 Then
                    Return True
                End If
            End If

            If FileIsNotOpen = False Then
                ' Only the first matching flag in this chain counts. SET keeps NewIOAttributes as
                ' requested, DISABLE_BACKUP adds the Compressed bit, DISABLE_COPY_SPARSE turns the
                ' compression step off, and RESET_TIMES clears the Compressed bit but still asks
                ' for the compression step, which then applies the uncompressed state. The actual
                ' change is made near the end, after the rename.
                If (m_FileRequest2.Flags And MELRADEX_File_Request_Flags2.MELRADEX_COMPRESSED_SET) <> 0 Then
                    CimSetNTFSCompression = True
                ElseIf (m_FileRequest2.Flags And MELRADEX_File_Request_Flags2.MELRADEX_COMPRESSED_DISABLE_BACKUP) <> 0 Then
                    m_FileRequest2.NewIOAttributes = m_FileRequest2.NewIOAttributes Or FileAttributes.Compressed
                    CimSetNTFSCompression = True
                ElseIf (m_FileRequest2.Flags And MELRADEX_File_Request_Flags2.MELRADEX_DISABLE_COPY_SPARSE) <> 0 Then
                    CimSetNTFSCompression = False
                ElseIf (m_FileRequest2.Flags And MELRADEX_File_Request_Flags2.MELRADEX_COMPRESSED_RESET_TIMES) <> 0 Then
                    m_FileRequest2.NewIOAttributes = m_FileRequest2.NewIOAttributes And Not FileAttributes.Compressed
                    CimSetNTFSCompression = True
                End If
            End If

            'Last Access Time is set back to what it was on source file when open of source file was successful. Doing here as well in case
            'GetTargetCreateFlags() was not called. This is withing some other operation like synthetic backup.
            If (m_FileRequest2.Flags And MELRADEX_File_Request_Flags2.MELRADEX_READ_ONLY_LAST_ACCESS) <> 0 Then
                If FileIsNotOpen AndAlso m_IsEFSFileFormat = False AndAlso m_UseVSS = False AndAlso (m_OpenDesiredAccess And &H100) <> 0 Then
                    'This is to reset the last access time if the source file was opened with MELRADEX_READ_ONLY_LAST_ACCESS flag
                    Dim lpLastAccessTime As New System.Runtime.InteropServices.ComTypes.FILETIME
                    ' Under SetFileTime, a FILETIME with both halves set to 0xFFFFFFFF stops the
                    ' system from updating the last access time through this handle, so closing a
                    ' file that was only read leaves its access time as it was.
                    lpLastAccessTime.dwHighDateTime = &HFFFFFFFF
                    lpLastAccessTime.dwLowDateTime = &HFFFFFFFF
                    If SetFileTime(m_FileHandle, Nothing, lpLastAccessTime, Nothing) Then
                        If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("SetFileTime success on source file to preserve Last Access Time")
                    Else
                        If cMELRADEX.cMELRADEXLog.LogIsActive Then
                            Dim lngRetVal As Int32 = Marshal.GetLastWin32Error
                            cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("SetFileTime failed to preserve Last Access Time. Error=0x{0:x} {1}", _
                                                                 lngRetVal, DecodeAPIError(lngRetVal)))
                        End If
                    End If
                End If
            End If

            ' Cleared here so that the checks after CloseFile see only errors raised by the close
            ' and later steps.
            m_LastError = 0
            ' Both cloud close calls receive False as their last argument. After either of them,
            ' control goes straight to NoErrorExit, skipping every rename, security, time and
            ' attribute step.
            If ActnPath.StorageType = StorageTypes.UNC_AZ Then
                CloseAzureBlob(m_IsArchiveSource, RequestInfo, CopyStats, FileTask, ActnPath, False)
            ElseIf ActnPath.StorageType = StorageTypes.UNC_S3 Then
                CloseAmazon(m_IsArchiveSource, RequestInfo, CopyStats, FileTask, ActnPath, False)
            Else
                ' The second argument is True when the request asks to delete the target on
                ' failure.
                CloseFile(CopyStats, (RequestInfo.Flags And MELRADEX_File_Flags.MELRADEX_DELETETARGETONFAILURE) <> 0, Nothing)
                ' With the delete-on-failure flag set, the method also stops here after a clean
                ' close, so in that mode no attributes, times or rename are applied.
                If m_LastError <> 0 OrElse (RequestInfo.Flags And MELRADEX_File_Flags.MELRADEX_DELETETARGETONFAILURE) <> 0 Then Exit Function 'Do not process anything else if there was an error.
                'Verify that destination file exist so that we do not set attributes on the wrong file.
                If FileIsNotOpen Then
                    ' On the read side, when attributes are preserved and the file still has
                    ' Archive set, that bit is cleared using the current attributes. Example:
                    ' CurIOAttributes Archive|ReadOnly (0x21) is written back as ReadOnly (0x01).
                    If (m_FileRequest2.Flags And MELRADEX_File_Request_Flags2.MELRADEX_PRESERVE_ATTRIBUTES) <> 0 AndAlso (m_FileRequest2.CurIOAttributes And FileAttributes.Archive) <> 0 Then
                        If Not WinAPIs.SetFileAttributes(m_FilePathInfo.InternalPath, m_FileRequest2.CurIOAttributes And Not FileAttributes.Archive) Then
                            m_LastError = Marshal.GetLastWin32Error
                            RequestInfo.EventCategory = MELRADEXCommon.EventCategory.Source_File_IO_Failure
                            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                                cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("SetFileAttributes failed. Error={0} {1}", m_LastError, DecodeAPIError(m_LastError)))
                            End If
                        Else
                            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                                cMELRADEX.cMELRADEXLog.InsertMsg("SetFileAttributes cleared Archive attribute on source")
                            End If
                        End If
                    End If

                    ' Times are set from the request only when the access-time flag is set, the
                    ' access mask lacks the &H100 bit tested earlier, and a last access time was
                    ' recorded; otherwise the file's times are left alone.
                    If (m_OpenDesiredAccess And &H100) = 0 AndAlso ((m_FileRequest2.Flags And MELRADEX_File_Request_Flags2.MELRADEX_READ_ONLY_LAST_ACCESS) <> 0) AndAlso m_FileRequest2.NewLastAccessTime <> 0 Then
                        SetFileTimes(m_FilePathInfo, m_FileRequest2)
                    End If

                    ' The read-side branch ends here with success; everything after it handles the
                    ' destination file.
                    GoTo NoErrorExit
                End If

                ' Copies only the NotContentIndexed bit from the parent folder into the attributes
                ' to apply, leaving the other bits as requested; skipped when the file sits at the
                ' root. Example: NewIOAttributes 0x2020 (Archive, NotContentIndexed) with a folder
                ' of 0x10 gives 0x20.
                If (m_FileRequest2.Flags And MELRADEX_File_Request_Flags2.MELRADEX_COPY_FILE_ATTRIB_SOURCE_FOLDER) <> 0 AndAlso m_FilePathInfo.Directory <> "\" Then
                    Dim dirAttribs As FileAttributes
                    dirAttribs = WinAPIs.GetFileAttributes(cMELRADEX.MELRADEX_GetDirFromPath(m_FilePathInfo.InternalPath))
                    m_FileRequest2.NewIOAttributes = (m_FileRequest2.NewIOAttributes And Not FileAttributes.NotContentIndexed) Or (dirAttribs And FileAttributes.NotContentIndexed)
                End If

                ' In rename mode, the data was written to the file at m_FilePathInfo, which is
                ' then moved onto m_DestinationPathInfo, replacing it. The steps before the move
                ' release the lock on the target, check it, copy its security and clear ReadOnly
                ' so the replace can succeed.
                If (m_FileRequest2.Flags And MELRADEX_File_Request_Flags2.MELRADEX_RENAME) <> 0 AndAlso
                   ActnPath.StorageType <> StorageTypes.UNC_AZ AndAlso
                   ActnPath.StorageType <> StorageTypes.UNC_S3 Then
                    Dim FileSize As Long
                    Dim LastWriteTime As Long = 0
                    Dim DestSecDesc As MELRADEXSecurityDescriptor
                    Dim bUseBackupPrivilege As Boolean
                    Dim ArchExtract As MELRADEXEnums.ArchInternalTypes
                    Dim FileCurAttributes As FileAttributes
                    Dim lngRetVal As Int32

                    ' When more than 5000 HighResTimer units have passed since the open, the
                    ' same-volume flag is dropped, which forces the VerifyFile check below to run.
                    If DorleTra.MELRADEXCommon.HighResTimer() - m_TimeOfOpen > 5000 Then
                        m_FileRequest2.Flags = m_FileRequest2.Flags And Not MELRADEX_File_Request_Flags2.MELRADEX_GEN_SAME_VOLUME_NAME
                    End If

                    ' The lock this item holds on the target is closed first, so the replacing
                    ' move does not meet this item's own handle.
                    If m_DestLock IsNot Nothing AndAlso Not m_DestLock.IsInvalid Then
                        m_DestLock.Close()
                        m_DestLock = Nothing
                        If cMELRADEX.cMELRADEXLog.LogIsActive Then
                            cMELRADEX.cMELRADEXLog.InsertMsg("Closed lock on file to replace")
                        End If
                    Else
                        ' Without a lock, m_DestinationPathInfo is verified unless the same-volume
                        ' flag is set. On MFT, a not-found result is forgiven and m_LastError
                        ' reset, while any other error ends the method, with invalid data
                        ' escalated. Elsewhere any failure ends the method, and both not-found and
                        ' invalid data are escalated.
                        If (m_FileRequest2.Flags And MELRADEX_File_Request_Flags2.MELRADEX_GEN_SAME_VOLUME_NAME) = 0 Then
                            'This check is to verify that temp file exist
                            If Not VerifyFile(Nothing, m_DestinationPathInfo.InternalPath, VFI_CRC.None, 500000, FileAttributes.ReadOnly Or FileAttributes.Hidden, FileSize, LastWriteTime) Then
                                'Generally we would not have sent the temp name to the pool if it did not exist, but under rare situations
                                'deadlocks with the file system. We should repair though.
                                If cMELRADEX.IsMFT Then
                                    'Since File System Deadlock files would be named the same as the main destination file with a .001 extension, if a task deleted the destination file with an error 32,
                                    'the disk optimizer running at the same time we could get the repaired file created, but when we do the check to see if the
                                    'temp file exist the file created by the defrag would no longer exist.
                                    If m_LastError <> DefaultAPIErrors.ERROR_FILE_NOT_FOUND Then
                                        If m_LastError = DefaultAPIErrors.ERROR_INVALID_DATA Then RequestInfo.EventCategory = MELRADEXCommon.EventCategory.FieldEscalation
                                        GoTo ErrorExit
                                    Else : m_LastError = DefaultAPIErrors.ERROR_SUCCESS 'Defrag for exchange and SQL use the MELRADEX_QUIET_MODE so that no error is logged if file does not exist.
                                    End If
                                Else
                                    If m_LastError = DefaultAPIErrors.ERROR_FILE_NOT_FOUND OrElse m_LastError = DefaultAPIErrors.ERROR_INVALID_DATA Then RequestInfo.EventCategory = MELRADEXCommon.EventCategory.FieldEscalation
                                    GoTo ErrorExit
                                End If
                            End If
                        End If
                    End If

                    ' Owner, DACL and SACL are read from m_DestinationPathInfo, minus any parts
                    ' already named in m_FileRequest2.SecInfo, and written onto the file at
                    ' m_FilePathInfo, so the file that replaces the target keeps the target's
                    ' security. Either failure only sets Security_Copy_Failure, and the move still
                    ' proceeds.
                    If (m_FileRequest2.Flags And MELRADEX_File_Request_Flags2.MELRADEX_COPYFILE_COPY_SEC_ALL) <> 0 Then
                        DestSecDesc = New MELRADEXSecurityDescriptor
                        DestSecDesc.Flags = m_FileRequest2.SecFlags
                        DestSecDesc.NetType = m_FileRequest2.NetType
                        DestSecDesc.SecInfo = (SECURITY_INFORMATION.OWNER_SECURITY_INFORMATION Or SECURITY_INFORMATION.DACL_SECURITY_INFORMATION Or SECURITY_INFORMATION.SACL_SECURITY_INFORMATION) And Not m_FileRequest2.SecInfo
                        DestSecDesc.FilePath = m_DestinationPathInfo
                        bUseBackupPrivilege = False
                        ' Archive extracts to LocalCDWrite or LocalDVDWrite targets use the backup
                        ' privilege for both reading and writing the descriptor.
                        If (RequestInfo.Flags And MELRADEX_File_Flags.MELRADEX_ARCHIVE_EXTRACT) <> 0 Then
                            ArchExtract = ArchiveExtractType(m_DestinationPathInfo.FileNameAndExt)
                            If ArchExtract = ArchInternalTypes.LocalCDWrite OrElse ArchExtract = ArchInternalTypes.LocalDVDWrite Then
                                bUseBackupPrivilege = True
                            End If
                        End If
                        If GetSecurityDescriptor(DestSecDesc, bUseBackupPrivilege, False) = True Then
                            If SetSecurityDescriptor(DestSecDesc, bUseBackupPrivilege, False, m_FilePathInfo) = False Then
                                RequestInfo.EventCategory = MELRADEXCommon.EventCategory.Security_Copy_Failure
                            End If
                        Else
                            RequestInfo.EventCategory = MELRADEXCommon.EventCategory.Security_Copy_Failure
                        End If
                    End If

                    ' The cleared value is stored back into CurIOAttributes only when the call
                    ' succeeds; otherwise the forced-close retry below still sees ReadOnly and
                    ' tries again.
                    If (m_FileRequest2.CurIOAttributes And FileAttributes.ReadOnly) <> 0 Then
                        'Set ReadOnly attribute off so that rename will succeed
                        FileCurAttributes = m_FileRequest2.CurIOAttributes And Not FileAttributes.ReadOnly
                        If WinAPIs.SetFileAttributes(m_DestinationPathInfo.InternalPath, FileCurAttributes) Then
                            m_FileRequest2.CurIOAttributes = FileCurAttributes
                            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                                cMELRADEX.cMELRADEXLog.InsertMsg("SetFileAttributes successfully reset Read-Only on destination.")
                            End If
                        Else
                            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                                lngRetVal = Marshal.GetLastWin32Error
                                cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("SetFileAttributes failed on Read-Only reset. Error=0x{0:x} {1}", _
                                                        lngRetVal, DecodeAPIError(lngRetVal)))
                            End If
                        End If
                    End If
                End If

                ' Zero requests a plain move; REPLACE_EXISTING is added only in rename mode, which
                ' lets the move overwrite the target.
                Dim MoveFileOptions As MoveFileOptions = 0

                If (m_FileRequest2.Flags And MELRADEX_File_Request_Flags2.MELRADEX_RENAME) <> 0 Then
                    MoveFileOptions = WinAPIs.MoveFileOptions.REPLACE_EXISTING
                End If

                'Now make the change in the file system directly and not with the IOmgr
                RenameSuccess = RenameFile(m_FilePathInfo, m_DestinationPathInfo, MoveFileOptions, False, False, CopyStats, BackupFolderPath, _
                    ActnPath.FRN, CreatedFileIsDeleted, ActnPath.SuperOpenParams.BkupFileCreateDate, ResetLastWriteTime)

                ' RenameFile also fills CreatedFileIsDeleted and ResetLastWriteTime, which the
                ' success paths below read.
                If RenameSuccess = False Then
                    ' With IGNORE_OPEN, an access-denied or sharing-violation failure triggers a
                    ' forced close of open handles on the target on the local machine, a second
                    ' ReadOnly clear and one retry of the same move; no further retries follow.
                    If (m_FileRequest2.Flags And MELRADEX_File_Request_Flags2.MELRADEX_IGNORE_OPEN) <> 0 Then
                        If m_LastError = DefaultAPIErrors.ERROR_ACCESS_DENIED OrElse m_LastError = DefaultAPIErrors.ERROR_SHARING_VIOLATION Then
                            Dim oForceClose As New MELRADEXServerInfo
                            Dim CloseInfo As MELRADEXForceClose
                            oForceClose.ServerName = "" 'set name to blank to indicate local machine
                            CloseInfo = New MELRADEXForceClose
                            CloseInfo.ErrorCode = 0
                            CloseInfo.FilesClosed = 0
                            CloseInfo.Flags = 0
                            CloseInfo.Version = 0
                            CloseInfo.FilePath = m_DestinationPathInfo.InternalPath
                            m_LastError = 0
                            ' When the forced close fails, CloseInfo.ErrorCode carries the reason
                            ' and becomes m_LastError.
                            If oForceClose.CloseOpenFile(CloseInfo) = False Then
                                m_LastError = CloseInfo.ErrorCode
                                GoTo ErrorExit
                            Else 'OK go ahead and restart rename
                                ' This is the same ReadOnly clear as before the first attempt; if
                                ' it fails, the retry runs anyway.
                                If (m_FileRequest2.CurIOAttributes And FileAttributes.ReadOnly) <> 0 Then
                                    'Set ReadOnly attribute off so that rename will succeed
                                    Dim FileCurAttributes As FileAttributes
                                    FileCurAttributes = m_FileRequest2.CurIOAttributes And Not FileAttributes.ReadOnly
                                    If WinAPIs.SetFileAttributes(m_DestinationPathInfo.InternalPath, FileCurAttributes) Then
                                        m_FileRequest2.CurIOAttributes = FileCurAttributes
                                    End If
                                End If
                                RenameSuccess = RenameFile(m_FilePathInfo, m_DestinationPathInfo, MoveFileOptions, False, False, CopyStats, BackupFolderPath, _
                                                           ActnPath.FRN, CreatedFileIsDeleted, ActnPath.SuperOpenParams.BkupFileCreateDate, ResetLastWriteTime)
                                If RenameSuccess AndAlso ActnPath IsNot Nothing Then
                                    If CreatedFileIsDeleted Then
                                        ActnPath.OpenFlags = ActnPath.OpenFlags Or MELRADEX_File_Request_Flags.MELRADEX_NO_VSS_WAIT
                                    End If
                                End If
                            End If
                        End If
                    End If
                    ' If m_LastError is zero after a failed first move, control continues as if
                    ' the move had succeeded; the forced-close path resets it to zero before
                    ' retrying.
                    If m_LastError = DefaultAPIErrors.ERROR_SUCCESS Then
                        GoTo No_Rename_Error
                    End If
                    RequestInfo.EventCategory = MELRADEXCommon.EventCategory.Destination_File_IO_Failure
                    'Always delete temp file if it still exist.
                    Dim SaveError As APIErrors = m_LastError
                    DeleteFile(m_FilePathInfo, CopyStats, TempDeleted)
                    m_LastError = SaveError
                    GoTo ErrorExit
                Else
                    If ActnPath IsNot Nothing Then
                        ' This is the same NO_VSS_WAIT marking that the successful retry path
                        ' applies.
                        If CreatedFileIsDeleted Then
                            ActnPath.OpenFlags = ActnPath.OpenFlags Or MELRADEX_File_Request_Flags.MELRADEX_NO_VSS_WAIT
                        End If
                    End If
                    If cMELRADEX.IsMFT Then
                        If ResetLastWriteTime Then
                            ActnPath.SuperOpenParams.CurLastWriteTime = 0
                        End If
                    End If
                End If
No_Rename_Error:
                If (RequestInfo.Flags And MELRADEX_File_Flags.MELRADEX_ARCHIVE_EXTRACT) <> 0 Then
                    Dim ArchType As MELRADEXEnums.ArchInternalTypes = ArchiveExtractType(m_DestinationPathInfo.FileNameAndExt)
                    If ArchType = ArchInternalTypes.ZIP OrElse
                       ArchType = ArchInternalTypes.LocalDVDWrite OrElse _
                       ArchType = ArchInternalTypes.LocalArchive Then
                        ' A NewEventDate at or before the code's cutoff literal counts as unset.
                        ' It then takes the modification date, raised to the create date when that
                        ' is later, and for ZIP and LocalDVDWrite targets it is then replaced by
                        ' the current UTC time, so only LocalArchive keeps the file-based date.
                        If m_FileRequest2.NewEventDate <= #1/1/1900# Then
                            m_FileRequest2.NewEventDate = m_FileRequest2.NewModificationDate
                            If (m_FileRequest2.NewEventDate < m_FileRequest2.NewCreateDate) Then m_FileRequest2.NewEventDate = m_FileRequest2.NewCreateDate
                            'New Rules, Set the dateArchived on the archive to the current time. This will represent when the archive was created
                            If ArchType <> ArchInternalTypes.LocalArchive Then m_FileRequest2.NewEventDate = Date.UtcNow
                        End If
                        ' UNC_S3, UNC_AZ and UNC_GS storage types count as remote for
                        ' SetArchiveDates; a failure there is only logged.
                        Dim isRemote As Boolean = (ActnPath.StorageType = StorageTypes.UNC_S3 OrElse ActnPath.StorageType = StorageTypes.UNC_AZ OrElse ActnPath.StorageType = StorageTypes.UNC_GS)
                        If SetArchiveDates(m_DestinationPathInfo, isRemote, m_FileRequest2.NewCreateDate, m_FileRequest2.NewEventDate) = False Then
                            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                                If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("SetArchiveDates for archive failed with error={0}", m_LastError))
                            End If
                        End If
                    End If
                End If
                'This is the same thing we did above.
                If ((ActnPath.Flags And MELRADEX_File_Request_Flags.MELRADEX_DESTINATION_FILE) = 0 AndAlso _
                   ActnPath.IsSourcePath = False AndAlso
                   m_FileRequest2.SecInfo <> 0 AndAlso
                   m_FileRequest2.SecurityDescriptor IsNot Nothing AndAlso
                   m_FileRequest2.SecurityDescriptor.Length <> 0) OrElse
                   m_RestoreSecurityDescriptor IsNot Nothing Then
                    ' This block runs for a restore: either a non-destination, non-source action
                    ' path that carries a non-empty descriptor and SecInfo, or a descriptor kept
                    ' earlier in m_RestoreSecurityDescriptor. On EFS items, a descriptor flagged
                    ' with either the DACL or the SACL bit is refused with INVALID_PARAMETER.
                    If IsEFS AndAlso (m_FileRequest2.SecFlags And (MELRADEX_File_Request_Flags2.MELRADEX_SECURITY_DESC_IS_DACL Or MELRADEX_File_Request_Flags2.MELRADEX_SECURITY_DESC_IS_SACL)) <> 0 Then
                        m_LastError = DefaultAPIErrors.INVALID_PARAMETER
                        RequestInfo.EventCategory = MELRADEXCommon.EventCategory.Security_Set_Failure
                    Else
                        Dim DestSecDesc As MELRADEXSecurityDescriptor
                        Dim bUseBackupPrivilege As Boolean
                        Dim ArchExtract As MELRADEXEnums.ArchInternalTypes
                        bUseBackupPrivilege = False
                        If (RequestInfo.Flags And MELRADEX_File_Flags.MELRADEX_ARCHIVE_EXTRACT) <> 0 Then
                            ArchExtract = ArchiveExtractType(m_DestinationPathInfo.FileNameAndExt)
                            If ArchExtract = ArchInternalTypes.LocalCDWrite OrElse ArchExtract = ArchInternalTypes.LocalDVDWrite Then
                                bUseBackupPrivilege = True
                            End If
                        End If
                        ' When the request carries raw descriptor bytes, they replace any kept
                        ' descriptor; otherwise the kept m_RestoreSecurityDescriptor is applied as
                        ' is. The first two constructor arguments both take the backup-privilege
                        ' value.
                        If m_FileRequest2.SecurityDescriptor IsNot Nothing Then
                            m_RestoreSecurityDescriptor = New CommonSecurityDescriptor(bUseBackupPrivilege, bUseBackupPrivilege, m_FileRequest2.SecurityDescriptor, 0)
                        End If
                        DestSecDesc = New MELRADEXSecurityDescriptor
                        DestSecDesc.Flags = m_FileRequest2.SecFlags
                        DestSecDesc.NetType = m_FileRequest2.NetType
                        DestSecDesc.SecInfo = m_FileRequest2.SecInfo
                        DestSecDesc.SecurityDescriptor = m_RestoreSecurityDescriptor
                        ' If the security stream was already written during the copy, applying it
                        ' again is skipped; either way the kept descriptor is cleared afterward,
                        ' so a later close cannot apply it again.
                        If m_SecurityStreamWritten Then
                            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                                cMELRADEX.cMELRADEXLog.InsertMsg("The security stream has already been written. ")
                            End If
                        Else
                            ' The third argument is True for UNC_S3, UNC_AZ and UNC_GS
                            ' destinations. A failure only sets Security_Set_Failure; times and
                            ' attributes are still applied.
                            If SetSecurityDescriptor(DestSecDesc, bUseBackupPrivilege, ActnPath.StorageType = StorageTypes.UNC_S3 OrElse ActnPath.StorageType = StorageTypes.UNC_AZ OrElse ActnPath.StorageType = StorageTypes.UNC_GS, m_DestinationPathInfo) = False Then
                                RequestInfo.EventCategory = MELRADEXCommon.EventCategory.Security_Set_Failure
                            End If
                        End If
                        m_RestoreSecurityDescriptor = Nothing
                    End If
                End If
                ' Applies only on MFT, for a non-source action whose file name ends in ".~~A". The
                ' byte array is sized from BinaryLength so that GetBinaryForm fills it exactly; on
                ' failure only a log line is written and the close can still succeed.
                If m_FileRequest2 IsNot Nothing AndAlso cMELRADEX.IsMFT AndAlso
                   ActnPath IsNot Nothing AndAlso ActnPath.IsSourcePath = False AndAlso
                   ActnPath.FileName.EndsWith(".~~A") Then
                    'Need to save off destination security descriptor so it can be recorded on source with file close.
                    Dim DestSecDesc As New MELRADEXSecurityDescriptor
                    DestSecDesc.NetType = m_FileRequest2.NetType
                    DestSecDesc.SecInfo = 13
                    DestSecDesc.FilePath = m_DestinationPathInfo
                    If GetSecurityDescriptor(DestSecDesc, False, True) Then
                        ActnPath.SuperOpenParams.SecurityDescriptor = New Byte(DestSecDesc.SecurityDescriptor.BinaryLength - 1) {}
                        DestSecDesc.SecurityDescriptor.GetBinaryForm(ActnPath.SuperOpenParams.SecurityDescriptor, 0)
                    Else
                        If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("GetSecurityDescriptor for archive security failed with error={0}", DestSecDesc.ErrorCode))
                    End If
                End If
                ' A new handle with read and write access and backup semantics is opened only for
                ' this step. It is closed and cleared right after, so m_FileHandle is Nothing
                ' afterward. If the open fails, m_LastError is set but the time and attribute
                ' steps still run.
                If CimSetNTFSCompression Then
                    'Apply compession here because the file could be opened at WRITE_DAC and not have an open of FILE_WRITE_DATA permissions
                    m_FileHandle = CreateFile(m_DestinationPathInfo.InternalPath, _
                        FileStreamAccessFlags.GENERIC_READ Or FileStreamAccessFlags.GENERIC_WRITE, _
                        ShareFlags.FILE_SHARE_READ Or ShareFlags.FILE_SHARE_WRITE, Nothing, _
                        CreationFlags.OPEN_EXISTING, MELRADEX_File_Request_Flags.MELRADEX_BACKUP_SEMANTICS, IntPtr.Zero)
                    If m_FileHandle.IsInvalid Then
                        m_LastError = Marshal.GetLastWin32Error
                        If cMELRADEX.cMELRADEXLog.LogIsActive Then
                            cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("MELRADEXFileIO::SetFileAttributes Unable to open file to set Compression. error={0} {1}", _
                            m_LastError, DecodeAPIError(m_LastError)))
                        End If
                    Else
                        SetNTFSCompression(m_FileRequest2.NewIOAttributes)
                        'Since we did not use the filehandle as the base of the copy, if we do not create the file handle here
                        'on some systems the subsequent calls do not write the time changes to the file.
                        m_FileHandle.Close()
                        m_FileHandle = Nothing
                    End If
                End If
                ' SetFileTimes returns zero or a Win32 error code. A nonzero result is kept in
                ' m_LastError, which makes the whole close report failure even though the
                ' attributes are still set next.
                Dim setFileTimesResult As Integer = SetFileTimes(m_DestinationPathInfo, m_FileRequest2)
                If setFileTimesResult <> 0 Then
                    m_LastError = setFileTimesResult
                    RequestInfo.EventCategory = MELRADEXCommon.EventCategory.Destination_Date_Set_Failure
                End If
                'This has to be done AFTER security set because if file was set to Read Only at creation the security won't let owner to write to it.
                If Not WinAPIs.SetFileAttributes(m_DestinationPathInfo.InternalPath, m_FileRequest2.NewIOAttributes) Then
                    ' An attribute error overwrites any earlier m_LastError from the time or
                    ' compression step.
                    m_LastError = Marshal.GetLastWin32Error
                    RequestInfo.EventCategory = MELRADEXCommon.EventCategory.Source_File_IO_Failure
                Else
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then
                        cMELRADEX.cMELRADEXLog.InsertMsg("SetFileAttributes successful on destination file.")
                    End If
                End If
            End If
NoErrorExit:
            Return True
ErrorExit:
            Return False
        Catch ex As Exception
            ' Any exception marks the item ERROR_CANCELLED. It is rethrown only while the object
            ' is not disposed; after disposal it is swallowed, and the Finally block reports the
            ' cancel through RequestInfo.ErrorCode.
            m_LastError = DefaultAPIErrors.ERROR_CANCELLED
            If disposedValue = False Then
                MELRADEX_AssertErrAttach(ex)
                Throw
            End If
        Finally
            ' Runs on every exit, including early returns and exceptions, so RequestInfo.ErrorCode
            ' mirrors m_LastError.
            RequestInfo.ErrorCode = m_LastError
            CloseSuccess = (m_LastError = DefaultAPIErrors.ERROR_SUCCESS)
            cMELRADEX.MELRADEX_RoutinePop(RoutineId)
            cMELRADEX.cMELRADEXLog.BufferedLinesMax = SaveMaxBufferedLines
        End Try
    End Function

    ''' <summary>
    ''' Copies the hash and the byte totals built up by WaitOnIo into RequestInfo; call it after the
    ''' last completion so the totals are final. Returns True when no exception occurs; an exception
    ''' after disposal is swallowed and False is returned.
    ''' </summary>
    Private Function GetStatistics(ByVal RequestInfo As MELRADEXFileUtility) As Boolean
        Dim RoutineId As Integer

        GetStatistics = False
        Try
            cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".GetStatistics")
            RequestInfo.HashValue = HashValue
            ' cbDataStream counts only primary-stream bytes, while cbAllStreams counts every
            ' stream written.
            RequestInfo.cbDataStream = m_DataStreamBytesWritten
            RequestInfo.cbAllStreams = m_AllStreamsBytesWritten
            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("HashValue={0}, DataStreamSum={1:n0}, AllStreamSum={2:n0}", HashValueString, _
                                                     m_DataStreamBytesWritten, m_AllStreamsBytesWritten))
            End If

            GetStatistics = True
            Exit Function
        Catch ex As Exception
            If disposedValue = False Then
                MELRADEX_AssertErrAttach(ex)
                Throw
            End If
        Finally
            cMELRADEX.MELRADEX_RoutinePop(RoutineId)
        End Try
    End Function

    ''' <summary>
    ''' Handles the completion of one read or write. For writes, StreamState.BytesToProcess is the
    ''' amount finished; for reads, NumBytesRead is. It updates the counters and EOF, passes the
    ''' count to IOComplete, and then hashes the same block. An exception is stored in
    ''' m_LastException and False is returned instead of rethrowing.
    ''' </summary>
    Private Function WaitOnIo(ByVal IsRead As Boolean, _
                            ByVal StreamState As StreamState, _
                          Optional ByVal NumBytesRead As Integer = 0) As Boolean
        Dim RoutineId As Integer

        WaitOnIo = False
        Try
            RoutineId = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".WaitOnIo")
            m_LastError = DefaultAPIErrors.ERROR_SUCCESS

            If EOF Then                                 'If EOF is true then error already occurred before this single instance call, don't want to double process
                Return True
            End If

            Dim ByteCount As Integer
            If IsRead = False Then              '''' Most processing here is for write completion
                ByteCount = StreamState.BytesToProcess
                ' Example: a 65,536-byte primary-stream write followed by a 1,000-byte
                ' alternate-stream write leaves m_AllStreamsBytesWritten at 66,536 and
                ' m_DataStreamBytesWritten at 65,536.
                m_AllStreamsBytesWritten += StreamState.BytesToProcess
                If m_PrimaryStream Then m_DataStreamBytesWritten += StreamState.BytesToProcess
                If m_FilePathInfo IsNot Nothing Then
                    ' The logged offsets subtract the block size because the positions already
                    ' point past the block just written.
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Write File Offset={0:n0}, Stream Offset={1:n0}, Bytes={2:n0}, m_AllStreamsBytesWritten={3:n0}", _
                                   CurrentFilePosition - StreamState.BytesToProcess, _
                                   CurrentStreamPosition - StreamState.BytesToProcess, _
                                   StreamState.BytesToProcess, m_AllStreamsBytesWritten) & Environment.NewLine & _
                                   "Path=" & m_FilePathInfo.FullPath)
                End If
            Else                                '''' Most processing here is for read completion.
                ByteCount = NumBytesRead
                If m_FilePathInfo IsNot Nothing Then
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then
                        ' m_TotalReadBytes is advanced only while logging is active, so it serves
                        ' the log line and is not updated otherwise.
                        m_TotalReadBytes += NumBytesRead
                        cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Read  File Offset={0:n0}, Stream Offset={1:n0}, Bytes={2:n0}, m_TotalReadBytes={3:n0}", _
                                                      CurrentFilePosition - NumBytesRead, _
                                                      CurrentStreamPosition - NumBytesRead, _
                                                      NumBytesRead, m_TotalReadBytes) & Environment.NewLine & _
                                                      "Path=" & m_FilePathInfo.FullPath)
                        End If ' the end of file is found whether or not logging is active
                        ' EOF is only evaluated for reads that are not backup reads, once the
                        ' stream position has moved. EFS streams report their own EOF; other files
                        ' are at EOF once the position reaches the current size, for example
                        ' position 8,192 in an 8,192-byte file.
                        If EOF = False AndAlso
                            m_UseBackupRead = False AndAlso
                            CurrentStreamPosition > 0 Then                        ' 20111121 Assume if current StreamPosition is not 0 then a Backup Write stream has occured including a EndOfStream,
                            If IsEFS Then
                                EOF = DirectCast(m_FileStream, SPIEFSStream).EOF
                            Else                                            '      therefore the EOF=CurrentFileSize. 20121214 moved outside of previous if
                                EOF = (CurrentFilePosition >= CurrentFileSize)
                            End If
                        End If
                End If
            End If
            If IsRead = False Then
                ' For backup-format writes, or while a backup-read buffer is being processed, the
                ' bytes remaining in the current stream shrink by the block just written.
                If m_UseBackupWrite OrElse m_ProcessingBkupReadBuf Then
                    m_BytesLeftInStream -= StreamState.BytesToProcess
                End If
            End If

            'Note IOComplete does the subsequent read or write request which signals another call to WaitOnIO()
            If m_FilePathInfo IsNot Nothing Then
                IOComplete(ByteCount)
            End If

            ' EFS-format items are not hashed. Both directions hash from StreamState.Buffer at the
            ' block's offset.
            If CalculateCRC AndAlso m_IsEFSFileFormat = False Then
                Dim ReadBlock2() As Byte = Nothing

                ReadBlock2 = StreamState.Buffer
                If IsRead Then
                    Dim NumOfBytesRead As Int64 = NumBytesRead
                    Dim Offset As Integer = StreamState.Offset
                    ' A backup-read buffer begins with stream header bytes, which are left out of
                    ' the hash. Example: Offset 0 and 4,096 bytes read with 20 header bytes hashes
                    ' 4,076 bytes starting at offset 20.
                    If m_UseBackupRead Then
                        With DirectCast(m_FileStream, MELRADEXBackupStream)
                            Offset += .HeaderBytesInLastBuffer
                            NumOfBytesRead -= .HeaderBytesInLastBuffer
                        End With
                    End If

                    ' The final hash block is taken when the read returned nothing, the stream
                    ' ended, or EOF was just detected, so the digest closes even for short or
                    ' empty files.
                    If NumBytesRead = 0 OrElse EndOfStream OrElse EOF Then
                        'This is calculations required for this issue.
                        '1-	Small File returned as a streamed file (in this instance VMSS)
                        '2-	Arbitrary length (tested up to 500kb)
                        'I have not seen this yet but I presume the same occurs if a 0 byte file is copied.
                        'When calculating the MD5 value on the client if file uses FileStream then a short loop never occurs until a 0, this means that len(data) value is not 12*.
                        '*12 is what I am seeing as the size of "empty" data
                        m_clsHash.CalculateFinalBlock(ReadBlock2, Offset, NumOfBytesRead)
                    Else
                        m_clsHash.CalculateBlock(ReadBlock2, Offset, NumOfBytesRead)
                    End If
                Else
                    ' Writes close the hash on the block that StreamState marks as last.
                    If StreamState.LastBlock Then
                        m_clsHash.CalculateFinalBlock(ReadBlock2, StreamState.Offset, StreamState.BytesToProcess)
                    Else
                        m_clsHash.CalculateBlock(ReadBlock2, StreamState.Offset, StreamState.BytesToProcess)
                    End If
                End If
            End If
            Return True
        Catch ex As Exception
            Dim Msg As String
            If IsRead Then
                Msg = MELRADEX_Msg(5788)                                                 'Log Read Exception
            Else
                Msg = MELRADEX_Msg(5789)                                                 'Log Write Exception
            End If
            ' The message number chosen above selects a read or a write text. The exception is
            ' kept for the caller rather than rethrown, and WaitOnIo stays False.
            m_LastException = New MELRADEXException(cMELRADEX, True, ex, 0, Msg, MELRADEXCommon.EventSeverity.Err_Fatal, MELRADEXCommon.EventCategory.MFT_RuntimeError, "")
        Finally
            ' Only a successful read of zero bytes sets EOF here; the EOF guard at the top then
            ' makes later calls return True at once.
            If WaitOnIo Then
                If IsRead Then
                    If NumBytesRead = 0 Then
                        EOF = True
                    End If
                End If
            End If
            cMELRADEX.MELRADEX_RoutinePop(RoutineId)
        End Try
    End Function

    ''' <summary>
    ''' Calls ReadBlock repeatedly until toOffset bytes have been read, in chunks of at most
    ''' NumberOfBytesToRead, reusing the caller's Buffer from index 0 on each pass. Example:
    ''' toOffset 10,000 with 4,096-byte chunks reads 4,096, 4,096 and 1,808 bytes. Returns False as
    ''' soon as ReadBlock fails, and always rethrows exceptions.
    ''' </summary>
    Private Function CRCCalcToPosition(ByVal Buffer() As Byte, _
                                       ByVal NumberOfBytesToRead As Integer, _
                                       ByVal toOffset As Long) As Boolean
        Dim RoutineId As Integer
        Dim BytesRead As Integer                         'Use to read already CRC'd data in work file
        Dim ReadLoopCount As Integer
        Dim BytesLeft As Long
        Dim BytesThisLoop As Integer

        CRCCalcToPosition = False
        Try
            RoutineId = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".CRCCalcToPosition")
            BytesLeft = toOffset
            BytesThisLoop = NumberOfBytesToRead
            Do
                ReadLoopCount += 1
                ' The last pass shrinks to the remainder, so no pass asks for more than what is
                ' left. With toOffset 0 the loop still makes one pass, asking for zero bytes.
                If BytesLeft < NumberOfBytesToRead Then 'Will Always be less on last loop row.
                    BytesThisLoop = BytesLeft
                End If
                If ReadBlock(Buffer, 0, BytesThisLoop, BytesRead, 0, 0) = False Then
                    Exit Function
                End If
                ' Progress is counted by the bytes actually read, so a short read simply adds
                ' another pass.
                BytesLeft -= BytesRead
            Loop Until BytesLeft <= 0
            Return True
        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex)
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(RoutineId)
        End Try
    End Function
End Class
#End Region
