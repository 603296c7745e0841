Imports System.IO
Imports System.Runtime.InteropServices
Imports Microsoft.Win32.SafeHandles
Imports PelneVex
Imports PelneVex.WinAPIs
Imports MELRADEXFileIOShared

' The file operations of FileIOItem that FileIOItem, FileTask and MELRADEXDelta call: close,
' delete, rename, remove a folder, file
' times, archive dates, NTFS compression, the unchanged-file check, the destination folder and the
' backup folder. They keep the class's way: Win32 calls on the item's paths, the Win32 error in
' m_LastError, exceptions attached and rethrown unless the item is disposed.
Partial Friend Class FileIOItem

  ''' <summary>What VerifyFile compares besides the file's existence and attributes (the values are ours).</summary>
  <Flags()> Friend Enum VFI_CRC As Integer
    None = 0
    ''' <summary>The size and last write time, against the request's CurFileSize and CurLastWriteTime.</summary>
    SizeAndTime = 4
  End Enum

  ''' <summary>FILE_WRITE_ATTRIBUTES: what SetFileTime needs of a handle.</summary>
  Private Const FILE_WRITE_ATTRIBUTES As Integer = &H100
  Private Const COMPRESSION_FORMAT_NONE As Short = 0
  Private Const COMPRESSION_FORMAT_DEFAULT As Short = 1
  ''' <summary>The first date that counts as set (the request's "no date" is 1/1/1900).</summary>
  Private Shared ReadOnly NoDate As Date = #1/1/1900#

#Region "CloseFile"

  ''' <summary>
  ''' Flushes and closes what the item has open (its stream, handle, destination lock, delta copy
  ''' and FTP connection), deletes the written file when asked, and puts the item's counts and
  ''' hash in CopyStats. Returns True when nothing failed; m_LastError tells what did.
  ''' </summary>
  Public Function CloseFile(ByVal CopyStats As CopyStats, Optional ByVal DeleteFile As Boolean = False, Optional ByVal RequestInfo As MELRADEXFileUtility = Nothing) As Boolean
    Dim RoutineId As Integer
    Dim WasOpen As Boolean = (m_FileStream IsNot Nothing OrElse m_FileHandle IsNot Nothing)
    Dim WasWrite As Boolean = ((m_OpenDesiredAccess And MELRADEXEnums.AccessFlags.GENERIC_WRITE) <> 0)

    Try
      RoutineId = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".CloseFile")
      m_LastError = APIErrors.ERROR_SUCCESS

      If m_MELRADEXDelta IsNot Nothing Then
        m_MELRADEXDelta.Dispose()
        m_MELRADEXDelta = Nothing
      End If

      If m_FileStream IsNot Nothing Then
        Try
          If m_FileStream.CanWrite AndAlso Not DeleteFile Then
            If TypeOf m_FileStream Is FileStream Then
              DirectCast(m_FileStream, FileStream).Flush(True)
            Else
              m_FileStream.Flush()
            End If
          End If
          m_FileStream.Close()
        Catch ex As IOException
          m_LastError = CType(Marshal.GetHRForException(ex) And &HFFFF, APIErrors)
          If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg($"Closing the stream failed. Error={m_LastError} {ex.Message}", True, True)
        End Try
        m_FileStream = Nothing
      End If

      If m_FileHandle IsNot Nothing Then
        m_FileHandle.Dispose()
        m_FileHandle = Nothing
      End If
      If m_DestLock IsNot Nothing Then
        m_DestLock.Dispose()
        m_DestLock = Nothing
      End If

      ' The file this item wrote (the temp file where one was used) goes when the copy failed.
      If DeleteFile AndAlso WasWrite AndAlso m_FilePathInfo IsNot Nothing Then
        Dim SaveError As APIErrors = m_LastError
        Dim Deleted As Boolean
        If Not Me.DeleteFile(m_FilePathInfo, CopyStats, Deleted) AndAlso m_LastError <> APIErrors.ERROR_FILE_NOT_FOUND Then
          SaveError = m_LastError
        End If
        m_LastError = SaveError
      End If

      If m_FtpClass IsNot Nothing Then
        MELRADEXFtp.ReleaseFTPConnection(m_FtpClass)
        m_FtpClass = Nothing
      End If

      If WasOpen AndAlso CopyStats IsNot Nothing Then
        CopyStats.BytesProcessedAllStreams = m_AllStreamsBytesWritten
        CopyStats.BytesProcessedDataStream = m_DataStreamBytesWritten
        If CalculateCRC AndAlso HashValue() IsNot Nothing Then
          CopyStats.HashValue = HashValue()
          CopyStats.HashProvider = m_HashProvider
        End If
      End If

      ' A re-used item starts its write sequence again at block 1.
      m_lastWriteBlockSequenceNumber = 0
      m_UseBackupRead = False
      m_UseBackupWrite = False

    Catch ex As Exception
      If Not disposedValue Then
        MELRADEX_AssertErrAttach(ex)
        m_LastException = cMELRADEX.MELRADEXErr_LastException
        Throw
      End If
    Finally
      If RequestInfo IsNot Nothing Then RequestInfo.ErrorCode = m_LastError
      If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg($"WasOpen={WasOpen}, DeleteFile={DeleteFile}, m_LastError={m_LastError}, Path={m_FilePathInfo?.FullPath}", True, True)
      cMELRADEX.MELRADEX_RoutinePop(RoutineId)
    End Try

    Return m_LastError = APIErrors.ERROR_SUCCESS
  End Function

#End Region

#Region "DeleteFile, RemoveDirectory"

  ''' <summary>Deletes a file (a read-only one too). Deleted tells whether a file was removed; m_LastError why not.</summary>
  Public Function DeleteFile(ByVal PathInfo As MELRADEXPathInfo, ByVal CopyStats As CopyStats, ByRef Deleted As Boolean) As Boolean
    Dim RoutineId As Integer
    Dim Success As Boolean = False
    Deleted = False

    Try
      RoutineId = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".DeleteFile")
      m_LastError = APIErrors.ERROR_SUCCESS

      If m_IsFtp AndAlso m_FtpClass IsNot Nothing Then
        ' The server's refusal (thrown, and logged by the FTP class) is this item's access denied.
        Try
          Deleted = m_FtpClass.DeleteFile(PathInfo.FullPath, CopyStats, JobState)
        Catch ex As Exception When TypeOf ex Is FluentFTP.Exceptions.FtpException OrElse TypeOf ex Is Renci.SshNet.Common.SshException
        End Try
        If Not Deleted Then m_LastError = APIErrors.ERROR_ACCESS_DENIED
        Success = Deleted
        Exit Try
      End If

      Dim Path As String = PathInfo.InternalPath(False)
      Dim Attributes As Integer = WinAPIs.GetFileAttributes(Path)
      If Attributes = -1 Then
        m_LastError = CType(Marshal.GetLastWin32Error(), APIErrors)
        Exit Try
      End If
      ' A read-only file is refused by DeleteFile, so the attribute goes first.
      If (Attributes And IO.FileAttributes.ReadOnly) <> 0 Then
        WinAPIs.SetFileAttributes(Path, CType(Attributes And Not IO.FileAttributes.ReadOnly, IO.FileAttributes))
      End If
      If Not WinAPIs.DeleteFile(Path) Then
        m_LastError = CType(Marshal.GetLastWin32Error(), APIErrors)
        Exit Try
      End If

      Deleted = True
      If CopyStats IsNot Nothing Then CopyStats.NumFiles += 1
      Success = True

    Catch ex As Exception
      If Not disposedValue Then
        MELRADEX_AssertErrAttach(ex)
        Throw
      End If
    Finally
      If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg($"Deleted={Deleted}, m_LastError={m_LastError} {MELRADEXCommon.DecodeAPIError(CInt(m_LastError))}, Path={PathInfo?.FullPath}", True, True)
      cMELRADEX.MELRADEX_RoutinePop(RoutineId)
    End Try

    Return Success
  End Function

  ''' <summary>
  ''' Removes a folder. DeleteContents (a truncating delete) empties it first. A folder that is
  ''' not empty otherwise loses this service's temp folder, and, when the request allows, the
  ''' temporary and hidden files that keep it (RetryingFolderNotEmpty), before a second try.
  ''' Deletes stop at MaxTruncTime with NeedRetry set.
  ''' </summary>
  Public Function RemoveDirectory(ByVal DirPath As MELRADEXPathInfo, ByVal DeleteContents As Boolean, ByVal CopyStats As CopyStats, ByRef NeedRetry As Boolean,
                                  ByVal MaxTruncTime As Date, ByVal SkipTemporaryFiles As Boolean, ByVal SkipHiddenSystemFiles As Boolean,
                                  ByVal RetryingFolderNotEmpty As Boolean) As Boolean
    Dim RoutineId As Integer
    Dim Success As Boolean = False

    Try
      RoutineId = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".RemoveDirectory")
      m_LastError = APIErrors.ERROR_SUCCESS

      If m_IsFtp AndAlso m_FtpClass IsNot Nothing Then
        Success = m_FtpClass.RemoveDirectory(DirPath.FullPath, DeleteContents, CopyStats, JobState)
        If Not Success Then m_LastError = APIErrors.ERROR_ACCESS_DENIED
        Exit Try
      End If

      If DeleteContents Then
        If Not DeleteFolderContents(DirPath, CopyStats, False, NeedRetry, MaxTruncTime, SkipTemporaryFiles, SkipHiddenSystemFiles, RetryingFolderNotEmpty) Then Exit Try
        ' The time ran out: what is left stays for the next try.
        If NeedRetry Then
          Success = True
          Exit Try
        End If
      End If

      Dim Path As String = DirPath.InternalPath(False)
      Dim Attempt As Integer = 0
      Do
        Attempt += 1
        If WinAPIs.RemoveDirectory(Path) Then
          If CopyStats IsNot Nothing Then CopyStats.NumFolders += 1
          Success = True
          Exit Do
        End If
        m_LastError = CType(Marshal.GetLastWin32Error(), APIErrors)
        If m_LastError <> APIErrors.ERROR_DIR_NOT_EMPTY OrElse DeleteContents OrElse RetryingFolderNotEmpty Then Exit Do

        If Attempt = 1 Then
          ' Only this service's temp folder may be what is left.
          If Not DeleteFolderContents(DirPath, CopyStats, True, NeedRetry, MaxTruncTime, SkipTemporaryFiles, SkipHiddenSystemFiles, False) Then Exit Do
        ElseIf Attempt = 2 AndAlso (SkipTemporaryFiles OrElse SkipHiddenSystemFiles) Then
          If Not DeleteFolderContents(DirPath, CopyStats, False, NeedRetry, MaxTruncTime, SkipTemporaryFiles, SkipHiddenSystemFiles, True) Then Exit Do
        Else
          Exit Do
        End If
        If NeedRetry Then Exit Do
        m_LastError = APIErrors.ERROR_SUCCESS
      Loop

    Catch ex As Exception
      If Not disposedValue Then
        MELRADEX_AssertErrAttach(ex)
        Throw
      End If
    Finally
      If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg($"RemoveDirectory={Success}, NeedRetry={NeedRetry}, m_LastError={m_LastError} {MELRADEXCommon.DecodeAPIError(CInt(m_LastError))}, Path={DirPath?.FullPath}", True, True)
      cMELRADEX.MELRADEX_RoutinePop(RoutineId)
    End Try

    Return Success
  End Function

#End Region

#Region "RenameFile, MoveToBackupFolder"

  ''' <summary>
  ''' Renames (moves) a file or folder. With a backup folder, a file at the new name is first
  ''' moved there (and given BackupCreateDate as its creation time); TargetReplaced then tells
  ''' that the file at the new name is gone, and ResetLastWriteTime that the recorded times of the
  ''' new name no longer describe it. RetrySharingViolation retries a file held open by others
  ''' for up to three seconds.
  ''' </summary>
  Public Function RenameFile(ByVal ExistingName As MELRADEXPathInfo, ByVal NewName As MELRADEXPathInfo, ByVal Options As MoveFileOptions,
                             ByVal IsDirectory As Boolean, ByVal RetrySharingViolation As Boolean, ByVal CopyStats As CopyStats,
                             ByVal BackupFolderPath As MELRADEXPathInfo, ByVal FileReference As FRN, ByRef TargetReplaced As Boolean,
                             ByVal BackupCreateDate As Date, ByRef ResetLastWriteTime As Boolean) As Boolean
    Dim RoutineId As Integer
    Dim Success As Boolean = False
    TargetReplaced = False
    ResetLastWriteTime = False

    Try
      RoutineId = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".RenameFile")
      m_LastError = APIErrors.ERROR_SUCCESS
      If cMELRADEX.cMELRADEXLog.LogIsActive Then
        cMELRADEX.cMELRADEXLog.InsertMsg($"ExistingName={ExistingName.FullPath}{Environment.NewLine}NewName={NewName.FullPath}{Environment.NewLine}Options={Options}, IsDirectory={IsDirectory}, BackupFolder={BackupFolderPath?.FullPath}, FRN={FileReference}", True, True)
      End If

      If m_IsFtp AndAlso m_FtpClass IsNot Nothing Then
        Success = m_FtpClass.RenameFile(ExistingName.FullPath, NewName.FullPath, JobState)
        If Not Success Then m_LastError = APIErrors.ERROR_ACCESS_DENIED
        Exit Try
      End If

      Dim FromPath As String = ExistingName.InternalPath(False)
      Dim ToPath As String = NewName.InternalPath(False)
      ' A folder cannot replace another; MoveFileEx refuses the flag for folders.
      If IsDirectory Then Options = Options And Not MoveFileOptions.ReplaceExisting
      Dim TargetExists As Boolean = (WinAPIs.GetFileAttributes(ToPath) <> -1) AndAlso
                                    String.Compare(FromPath, ToPath, StringComparison.OrdinalIgnoreCase) <> 0

      If TargetExists AndAlso BackupFolderPath IsNot Nothing AndAlso Not String.IsNullOrEmpty(BackupFolderPath.FullPath) Then
        If Not MoveIntoFolder(NewName, BackupFolderPath, CopyStats) Then Exit Try
        If BackupCreateDate > NoDate Then SetCreationTime(New MELRADEXPathInfo(BackupFolderPath.FullPath.TrimEnd("\"c) & "\" & NewName.FileNameAndExt), BackupCreateDate)
        TargetReplaced = True
        ResetLastWriteTime = True
      End If

      Dim Attempt As Integer = 0
      Do
        Attempt += 1
        If WinAPIs.MoveFileEx(FromPath, ToPath, Options) Then
          Success = True
          Exit Do
        End If
        m_LastError = CType(Marshal.GetLastWin32Error(), APIErrors)
        If Not RetrySharingViolation OrElse Attempt >= 3 OrElse
           (m_LastError <> APIErrors.ERROR_SHARING_VIOLATION AndAlso m_LastError <> APIErrors.ERROR_ACCESS_DENIED) Then Exit Do
        cMELRADEX.MELRADEX_Sleep(1000, False)
      Loop

      If Success Then
        m_LastError = APIErrors.ERROR_SUCCESS
        If TargetExists Then TargetReplaced = True
        If CopyStats IsNot Nothing Then
          If IsDirectory Then CopyStats.NumFolders += 1 Else CopyStats.NumFiles += 1
        End If
      End If

    Catch ex As Exception
      If Not disposedValue Then
        MELRADEX_AssertErrAttach(ex)
        Throw
      End If
    Finally
      If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg($"RenameFile={Success}, TargetReplaced={TargetReplaced}, m_LastError={m_LastError} {MELRADEXCommon.DecodeAPIError(CInt(m_LastError))}", True, True)
      cMELRADEX.MELRADEX_RoutinePop(RoutineId)
    End Try

    Return Success
  End Function

  ''' <summary>
  ''' Keeps a file that is about to be deleted: it moves into the path's backup folder (under
  ''' the path's root when the folder is not a full path), in the request's subfolder.
  ''' </summary>
  Public Function MoveToBackupFolder(ByVal ActnPath As ActionPath, ByVal TaskRequest As FileTaskRequest) As Boolean
    Dim RoutineId As Integer
    Dim Success As Boolean = False

    Try
      RoutineId = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".MoveToBackupFolder")
      m_LastError = APIErrors.ERROR_SUCCESS

      Success = MoveIntoFolder(New MELRADEXPathInfo(TaskRequest.FullPath(ActnPath.IdxPath)), BackupFolderOf(ActnPath, TaskRequest), ActnPath.CopyStats)

    Catch ex As Exception
      If Not disposedValue Then
        MELRADEX_AssertErrAttach(ex)
        Throw
      End If
    Finally
      cMELRADEX.MELRADEX_RoutinePop(RoutineId)
    End Try

    Return Success
  End Function

  ''' <summary>Moves a file into a folder (made when missing), replacing a file of the same name there.</summary>
  Private Function MoveIntoFolder(ByVal FilePath As MELRADEXPathInfo, ByVal FolderPath As MELRADEXPathInfo, ByVal CopyStats As CopyStats) As Boolean
    If Not CreateFolders(FolderPath.FullPath, CopyStats) Then Return False
    Dim Target As New MELRADEXPathInfo(FolderPath.FullPath.TrimEnd("\"c) & "\" & FilePath.FileNameAndExt)
    If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg($"Moving {FilePath.FullPath} to {Target.FullPath}", True, True)
    If Not WinAPIs.MoveFileEx(FilePath.InternalPath(False), Target.InternalPath(False), MoveFileOptions.ReplaceExisting Or MoveFileOptions.CopyAllowed) Then
      m_LastError = CType(Marshal.GetLastWin32Error(), APIErrors)
      Return False
    End If
    Return True
  End Function

  ''' <summary>Makes a folder and the folders above it that are missing; counts the ones made.</summary>
  Private Function CreateFolders(ByVal FolderPath As String, ByVal CopyStats As CopyStats) As Boolean
    Dim Folder As New MELRADEXPathInfo(FolderPath.TrimEnd("\"c))
    If Folder.FullPath.Length <= Folder.DriveOrShare.Length Then Return True
    Dim Attributes As Integer = WinAPIs.GetFileAttributes(Folder.InternalPath(False))
    If Attributes <> -1 Then Return (Attributes And IO.FileAttributes.Directory) <> 0 OrElse SetLastErrorAndFail(APIErrors.ERROR_ALREADY_EXISTS)

    Dim Parent As String = Folder.DriveOrShare & Folder.Directory
    If Parent.TrimEnd("\"c).Length > Folder.DriveOrShare.Length AndAlso Not CreateFolders(Parent, CopyStats) Then Return False

    If Not WinAPIs.CreateDirectory(Folder.InternalPath(False), IntPtr.Zero) Then
      m_LastError = CType(Marshal.GetLastWin32Error(), APIErrors)
      If m_LastError <> APIErrors.ERROR_ALREADY_EXISTS Then Return False
      m_LastError = APIErrors.ERROR_SUCCESS
    ElseIf CopyStats IsNot Nothing Then
      CopyStats.NumFolders += 1
    End If
    Return True
  End Function

  Private Function SetLastErrorAndFail(ByVal ErrorCode As APIErrors) As Boolean
    m_LastError = ErrorCode
    Return False
  End Function

#End Region

#Region "VerifyDestinationFolder"

  ''' <summary>
  ''' Before a write open: makes the folder of the file to be written (the temp file's folder when
  ''' there is one) where it is missing. Reads and FTP paths have nothing to make.
  ''' </summary>
  Private Function VerifyDestinationFolder(ByVal FileRequest As MELRADEXFileRequest, ByVal CopyStats As CopyStats) As Boolean
    Dim RoutineId As Integer
    Dim Success As Boolean = False

    Try
      RoutineId = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".VerifyDestinationFolder")
      If (m_OpenDesiredAccess And MELRADEXEnums.AccessFlags.GENERIC_WRITE) = 0 OrElse m_IsFtp OrElse m_FilePathInfo Is Nothing Then
        Success = True
        Exit Try
      End If

      Dim Folder As String = m_FilePathInfo.DriveOrShare & m_FilePathInfo.Directory
      Success = CreateFolders(Folder, CopyStats)
      If Not Success Then
        FileRequest.ErrorCode = CInt(m_LastError)
        If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg($"Unable to make folder {Folder}. Error={m_LastError} {MELRADEXCommon.DecodeAPIError(CInt(m_LastError))}", True, True)
      End If

    Catch ex As Exception
      If Not disposedValue Then
        MELRADEX_AssertErrAttach(ex)
        Throw
      End If
    Finally
      cMELRADEX.MELRADEX_RoutinePop(RoutineId)
    End Try

    Return Success
  End Function

#End Region

#Region "VerifyFile"

  ''' <summary>
  ''' Checks that a file is still the one the request describes: it exists, the attributes in
  ''' AttributeMask match CurIOAttributes and, with SizeAndTime, its size and last write time match
  ''' CurFileSize and CurLastWriteTime (the time within 2 seconds, as FileTask.CompareFileTimes
  ''' compares: the worker's time comes from its history, which the database keeps less precisely
  ''' than the file system). A given handle is asked rather than the path. FileSize and
  ''' LastWriteTime return what was found. A changed file gives ERROR_INVALID_DATA in m_LastError.
  ''' MaxCRCBytes is the part of the file a checksum would cover; the request carries no checksum
  ''' to compare with, so no option reads the file's data.
  ''' </summary>
  Private Function VerifyFile(ByVal FileHandle As SafeFileHandle, ByVal Path As String, ByVal Options As VFI_CRC, ByVal MaxCRCBytes As Integer,
                              ByVal AttributeMask As IO.FileAttributes, ByRef FileSize As Long, ByRef LastWriteTime As Long) As Boolean
    Dim RoutineId As Integer
    Dim Success As Boolean = False
    Dim Attributes As IO.FileAttributes

    Try
      RoutineId = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".VerifyFile")
      m_LastError = APIErrors.ERROR_SUCCESS

      If FileHandle IsNot Nothing AndAlso Not FileHandle.IsInvalid AndAlso Not FileHandle.IsClosed Then
        Dim Info As BY_HANDLE_FILE_INFORMATION
        If Not GetFileInformationByHandle(FileHandle, Info) Then
          m_LastError = CType(Marshal.GetLastWin32Error(), APIErrors)
          Exit Try
        End If
        Attributes = Info.dwFileAttributes
        FileSize = (CLng(Info.nFileSizeHigh) << 32) Or Info.nFileSizeLow
        LastWriteTime = FileTimeToLong(Info.ftLastWriteTime)
      Else
        Dim Data As WIN32_FILE_ATTRIBUTE_DATA
        If Not GetFileAttributesEx(Path, GET_FILEEX_INFO_LEVELS.GetFileExInfoStandard, Data) Then
          m_LastError = CType(Marshal.GetLastWin32Error(), APIErrors)
          Exit Try
        End If
        Attributes = Data.dwFileAttributes
        FileSize = (CLng(Data.nFileSizeHigh) << 32) Or Data.nFileSizeLow
        LastWriteTime = FileTimeToLong(Data.ftLastWriteTime)
      End If

      ' What the request does not know (zero) is not compared.
      If m_FileRequest2 IsNot Nothing Then
        If m_FileRequest2.CurIOAttributes <> 0 AndAlso (Attributes And AttributeMask) <> (m_FileRequest2.CurIOAttributes And AttributeMask) Then
          m_LastError = APIErrors.ERROR_INVALID_DATA
          If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg($"Attributes changed from {m_FileRequest2.CurIOAttributes} to {Attributes}", True, True)
          Exit Try
        End If
        If (Options And VFI_CRC.SizeAndTime) <> 0 AndAlso m_FileRequest2.CurLastWriteTime <> 0 AndAlso
           (FileSize <> m_FileRequest2.CurFileSize OrElse Math.Abs(LastWriteTime - m_FileRequest2.CurLastWriteTime) > TimeSpan.TicksPerSecond * 2) Then
          m_LastError = APIErrors.ERROR_INVALID_DATA
          If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg($"File changed: size {m_FileRequest2.CurFileSize:n0} to {FileSize:n0}, last write time {m_FileRequest2.CurLastWriteTime} to {LastWriteTime}", True, True)
          Exit Try
        End If
      End If

      Success = True

    Catch ex As Exception
      If Not disposedValue Then
        MELRADEX_AssertErrAttach(ex)
        Throw
      End If
    Finally
      If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg($"VerifyFile={Success}, Options={Options}, MaxCRCBytes={MaxCRCBytes:n0}, m_LastError={m_LastError}, Path={Path}", True, True)
      cMELRADEX.MELRADEX_RoutinePop(RoutineId)
    End Try

    Return Success
  End Function

  Private Shared Function FileTimeToLong(ByVal Time As ComTypes.FILETIME) As Long
    Return MELRADEXCommon.MELRADEX_IntegersToLong(Time.dwHighDateTime, Time.dwLowDateTime)
  End Function

#End Region

#Region "Times, archive dates, compression"

  ''' <summary>
  ''' Sets the times the request asks for (creation, last write, last access; a date on or before
  ''' 1/1/1900 or a zero time leaves that time as it is). Returns the Win32 error, 0 on success.
  ''' </summary>
  Public Function SetFileTimes(ByVal PathInfo As MELRADEXPathInfo, ByVal Request2 As MELRADEXFileRequest2) As Integer
    Dim RoutineId As Integer
    Dim Handle As SafeFileHandle = Nothing

    Try
      RoutineId = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".SetFileTimes")
      m_LastError = APIErrors.ERROR_SUCCESS

      Dim Creation As Long() = Nothing, LastWrite As Long() = Nothing, LastAccess As Long() = Nothing
      If Request2.NewCreateDate > NoDate Then
        Creation = {Request2.NewCreateDate.ToFileTimeUtc()}
      ElseIf Request2.NewCreationTime <> 0 Then
        Creation = {Request2.NewCreationTime}
      End If
      If Request2.NewModificationDate > NoDate Then
        LastWrite = {Request2.NewModificationDate.ToFileTimeUtc()}
      ElseIf Request2.NewLastWriteTime <> 0 Then
        LastWrite = {Request2.NewLastWriteTime}
      End If
      If Request2.NewLastAccessTime <> 0 Then
        LastAccess = {Request2.NewLastAccessTime}
      ElseIf Request2.NewLastAccessDate > NoDate Then
        LastAccess = {Request2.NewLastAccessDate.ToFileTimeUtc()}
      End If
      If Creation Is Nothing AndAlso LastWrite Is Nothing AndAlso LastAccess Is Nothing Then Exit Try

      ' An FTP server keeps only the last write time.
      If m_IsFtp AndAlso m_FtpClass IsNot Nothing Then
        If LastWrite IsNot Nothing Then m_FtpClass.SetLastWriteTime(PathInfo.FullPath, Date.FromFileTimeUtc(LastWrite(0)))
        Exit Try
      End If

      Handle = OpenForAttributes(PathInfo)
      If Handle Is Nothing Then Exit Try
      If Not SetFileTime(Handle, Creation, LastAccess, LastWrite) Then
        m_LastError = CType(Marshal.GetLastWin32Error(), APIErrors)
      End If

    Catch ex As Exception
      If Not disposedValue Then
        MELRADEX_AssertErrAttach(ex)
        Throw
      End If
    Finally
      If Handle IsNot Nothing Then Handle.Dispose()
      If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg($"SetFileTimes m_LastError={m_LastError}, Path={PathInfo?.FullPath}", True, True)
      cMELRADEX.MELRADEX_RoutinePop(RoutineId)
    End Try

    Return CInt(m_LastError)
  End Function

  Private Sub SetCreationTime(ByVal PathInfo As MELRADEXPathInfo, ByVal CreateDate As Date)
    Dim Handle As SafeFileHandle = OpenForAttributes(PathInfo)
    If Handle Is Nothing Then Return
    Using Handle
      If Not SetFileTime(Handle, {CreateDate.ToFileTimeUtc()}, Nothing, Nothing) Then m_LastError = CType(Marshal.GetLastWin32Error(), APIErrors)
    End Using
  End Sub

  ''' <summary>A handle to set a file's or folder's times by (Nothing, with m_LastError set, when it cannot be opened).</summary>
  Private Function OpenForAttributes(ByVal PathInfo As MELRADEXPathInfo) As SafeFileHandle
    Dim Handle As SafeFileHandle = WinAPIs.CreateFile(PathInfo.InternalPath(False), CType(FILE_WRITE_ATTRIBUTES, MELRADEXEnums.AccessFlags),
                                                      MELRADEXEnums.ShareFlags.FILE_SHARE_READWRITE Or MELRADEXEnums.ShareFlags.FILE_SHARE_DELETE,
                                                      IntPtr.Zero, MELRADEXEnums.CreationFlags.OPEN_EXISTING, FILE_FLAG_BACKUP_SEMANTICS, IntPtr.Zero)
    If Handle.IsInvalid Then
      m_LastError = CType(Marshal.GetLastWin32Error(), APIErrors)
      Handle.Dispose()
      Return Nothing
    End If
    Return Handle
  End Function

  ''' <summary>
  ''' Records an archive file's dates (its original's creation and when it was archived) beside it:
  ''' in its ":~MELRADEXCr" stream, or, where streams cannot be had (IsRemote), as a
  ''' MELRADEX_ArchiveDates record appended to the file's data.
  ''' </summary>
  Private Function SetArchiveDates(ByVal PathInfo As MELRADEXPathInfo, ByVal IsRemote As Boolean, ByVal CreateDate As Date, ByVal ArchiveDate As Date) As Boolean
    Dim RoutineId As Integer
    Dim Success As Boolean = False
    Dim Handle As SafeFileHandle = Nothing

    Try
      RoutineId = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".SetArchiveDates")
      m_LastError = APIErrors.ERROR_SUCCESS

      Dim Dates As New MELRADEX_ArchiveDates With {.CreateDate = CreateDate.ToFileTimeUtc(), .ArchiveDate = ArchiveDate.ToFileTimeUtc()}
      Dim Record As New List(Of Byte)
      If IsRemote Then
        Dim Header As New MELRADEX_SimStream With {.Type = MELRADEXEnums.MELRADEX_SimStreamTypes.MELRADEX_ArchiveDates, .Flags = 0, .NameLength = 0,
                                                   .DataLength = Marshal.SizeOf(GetType(MELRADEX_ArchiveDates))}
        Record.AddRange(StructureBytes(Header))
      End If
      Record.AddRange(StructureBytes(Dates))

      Dim Path As String = PathInfo.InternalPath(False)
      If IsRemote Then
        Handle = WinAPIs.CreateFile(Path, MELRADEXEnums.AccessFlags.GENERIC_WRITE, MELRADEXEnums.ShareFlags.FILE_SHARE_NONE, IntPtr.Zero,
                                    MELRADEXEnums.CreationFlags.OPEN_EXISTING, FILE_FLAG_BACKUP_SEMANTICS, IntPtr.Zero)
      Else
        Handle = WinAPIs.CreateFile(Path & ":~MELRADEXCr", MELRADEXEnums.AccessFlags.GENERIC_WRITE, MELRADEXEnums.ShareFlags.FILE_SHARE_NONE, IntPtr.Zero,
                                    MELRADEXEnums.CreationFlags.CREATE_ALWAYS, FILE_FLAG_BACKUP_SEMANTICS, IntPtr.Zero)
      End If
      If Handle.IsInvalid Then
        m_LastError = CType(Marshal.GetLastWin32Error(), APIErrors)
        Exit Try
      End If
      Dim NewPosition As Long
      If IsRemote AndAlso Not SetFilePointerEx(Handle, 0, NewPosition, SeekOrigin.End) Then
        m_LastError = CType(Marshal.GetLastWin32Error(), APIErrors)
        Exit Try
      End If
      Dim BytesWritten As Integer
      If Not WinAPIs.WriteFile(Handle, Record.ToArray(), Record.Count, BytesWritten, IntPtr.Zero) Then
        m_LastError = CType(Marshal.GetLastWin32Error(), APIErrors)
        Exit Try
      End If
      Success = True

    Catch ex As Exception
      If Not disposedValue Then
        MELRADEX_AssertErrAttach(ex)
        Throw
      End If
    Finally
      If Handle IsNot Nothing Then Handle.Dispose()
      If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg($"SetArchiveDates={Success}, IsRemote={IsRemote}, CreateDate={CreateDate:u}, ArchiveDate={ArchiveDate:u}, m_LastError={m_LastError}, Path={PathInfo?.FullPath}", True, True)
      cMELRADEX.MELRADEX_RoutinePop(RoutineId)
    End Try

    Return Success
  End Function

  Private Shared Function StructureBytes(Of T As Structure)(ByVal Value As T) As Byte()
    Dim Size As Integer = Marshal.SizeOf(GetType(T))
    Dim Bytes(Size - 1) As Byte
    Dim Pointer As IntPtr = Marshal.AllocHGlobal(Size)
    Try
      Marshal.StructureToPtr(Value, Pointer, False)
      Marshal.Copy(Pointer, Bytes, 0, Size)
    Finally
      Marshal.FreeHGlobal(Pointer)
    End Try
    Return Bytes
  End Function

  ''' <summary>Turns NTFS compression of the open file on or off, as the Compressed bit of Attributes says.</summary>
  Private Function SetNTFSCompression(ByVal Attributes As IO.FileAttributes) As Boolean
    Dim RoutineId As Integer
    Dim Success As Boolean = False
    Dim Format As IntPtr = IntPtr.Zero

    Try
      RoutineId = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".SetNTFSCompression")
      If m_FileHandle Is Nothing OrElse m_FileHandle.IsInvalid Then
        m_LastError = APIErrors.ERROR_INVALID_FUNCTION
        Exit Try
      End If
      Format = Marshal.AllocHGlobal(2)
      Marshal.WriteInt16(Format, If((Attributes And IO.FileAttributes.Compressed) <> 0, COMPRESSION_FORMAT_DEFAULT, COMPRESSION_FORMAT_NONE))
      Dim BytesReturned As Integer
      If Not DeviceIoControl(m_FileHandle, EIOControlCode.FsctlSetCompression, Format, 2, IntPtr.Zero, 0, BytesReturned, IntPtr.Zero) Then
        m_LastError = CType(Marshal.GetLastWin32Error(), APIErrors)
        Exit Try
      End If
      Success = True

    Catch ex As Exception
      If Not disposedValue Then
        MELRADEX_AssertErrAttach(ex)
        Throw
      End If
    Finally
      If Format <> IntPtr.Zero Then Marshal.FreeHGlobal(Format)
      If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg($"SetNTFSCompression={Success}, Compressed={(Attributes And IO.FileAttributes.Compressed) <> 0}, m_LastError={m_LastError}", True, True)
      cMELRADEX.MELRADEX_RoutinePop(RoutineId)
    End Try

    Return Success
  End Function

#End Region

End Class
