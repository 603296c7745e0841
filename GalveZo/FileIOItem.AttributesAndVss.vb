' Part of FileIOItem that handles file-level queries and changes. It checks whether a file exists
' (over FTP or through Win32 attributes), reads and sets attributes (including NTFS compression
' through a file handle), and times disk IO so elapsed time and bytes can be reported per drive or
' share. It also picks a VSS snapshot for a local source file and points m_DestinationPathInfo at
' the snapshot copy, and it deletes a folder's contents recursively through
' FindFirstFile/FindNextFile and RemoveDirectory. The methods share m_LastError, which each one
' sets and later logic or callers read. The larger methods push a routine id on entry and pop it
' in Finally, and they rethrow exceptions unless the object is already disposed.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Threading
Imports Rebex.Net
Imports PelneVex
Imports PelneVex.MELRADEXEnums
Imports PelneVex.MELRADEXEnums.NamedFTPCodes
Imports PelneVex.WinAPIs
Imports DorleTra
Imports DorleTra.TrustEnums
Imports AltaNix
Imports AltaNix.cMessageRouter
Imports AltaNix.MELRADEXComObjects
Imports MELRADEXComServiceSetLib
Imports MELRADEXComConfigLib
Imports MELRADEXBrowseLib
Imports FenraLia
Imports MELRADEXLicenseLib4
Imports MELRADEXFileIOShared
Imports MELRADEXFileIOShared.MELRADEXFileRequest.MELRADEX_File_Request_Flags
Imports MELRADEXFileIOShared.MELRADEXFileRequest.MELRADEX_File_Request_LinkType
Imports MELRADEXFileIOShared.MELRADEXFileRequest2
Imports MELRADEXFileIOShared.MELRADEXPathInfo
Imports MELRADEX_DMC = MELRADEXFileIOShared.MELRADEXFileRequest.MELRADEX_File_Request_Flags
Imports DallaTix
Imports RalveTec
Imports MELRADEXThrottleLib.Throttle

Partial Friend Class FileIOItem
    Implements IDisposable

#Region "Private Data Members"
#End Region

#Region "Public Function FileExists"
    ''' <summary>
    ''' Returns True only for an existing path that is not a directory. An empty path is logged and
    ''' returns False with m_LastError left at success. FTP items go through m_FtpClass with the
    ''' current JobState. Local items use GetFileAttributes on the internal path.
    ''' </summary>
    Public Function FileExists(ByVal FilePath As MELRADEXPathInfo) As Boolean
        Dim RoutineId As Integer
        Dim Success As Boolean = False

        Try
            RoutineId = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".FileExists")

            ' Clears the error state first so the Finally log and any caller that reads
            ' m_LastError see only this call's outcome.
            m_LastError = APIErrors.ERROR_SUCCESS
            m_LastException = Nothing

            ' Verify the file name before we do anything else. 
            If String.IsNullOrEmpty(FilePath.FullPath) Then
                If cMELRADEX.cMELRADEXLog.LogIsActive Then
                    cMELRADEX.cMELRADEXLog.InsertMsg("Invalid path passed.  Must not be empty or null.", True, True)
                End If
            Else
                If m_IsFtp Then
                    Success = m_FtpClass.FileExists(FilePath.FullPath, JobState)
                Else
                    ' A failed lookup comes back as -1 (all bits set), and the Win32 error is then
                    ' captured. A path that exists but is a directory leaves Success False while
                    ' m_LastError stays at success, so callers can tell "is a folder" from "not
                    ' found".
                    Dim Attributes As IO.FileAttributes = CType(WinAPIs.GetFileAttributes(FilePath.InternalPath(False)), IO.FileAttributes)
                    If Attributes = CType(-1, IO.FileAttributes) Then
                        m_LastError = CType(Marshal.GetLastWin32Error(), APIErrors)
                    ElseIf (Attributes And IO.FileAttributes.Directory) = 0 Then
                        Success = True
                    End If
                End If
            End If

        Catch ex As Exception
            ' After disposal the exception is swallowed: the Finally block still logs and pops,
            ' and the method returns False.
            If Not disposedValue Then
                MELRADEX_AssertErrAttach(ex)
                Throw
            End If
        Finally
            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                If m_LastError = APIErrors.ERROR_SUCCESS Then
                    cMELRADEX.cMELRADEXLog.InsertMsg($"FileExists={Success}, Path={FilePath.InternalPath(False)}", True, True)
                Else
                    cMELRADEX.cMELRADEXLog.InsertMsg($"FileExists={Success}, Path={FilePath.InternalPath(False)}, m_LastError={m_LastError} {MELRADEXCommon.DecodeAPIError(CInt(m_LastError))}", True, True)
                End If
            End If
            ' Popping in Finally keeps the routine stack balanced even when the exception is
            ' rethrown.
            cMELRADEX.MELRADEX_RoutinePop(RoutineId)
        End Try

        Return Success
    End Function
#End Region

#Region "Public Function FolderExists"
#End Region

#Region "Private Sub IOStart -- Track the start of a disk IO operation"
    ''' <summary>
    ''' Paired with IOComplete. Only one start time is held, so IO timings must not overlap on one
    ''' instance.
    ''' </summary>
    Private Sub IOStart()
        m_IOStartTime = MELRADEXCommon.HighResTimer()
    End Sub
#End Region

#Region "Private Sub IOComplete -- track the completion of a disk IO operation"
    Private Sub IOComplete(ByVal DataBytes As Integer)
        Dim IoDeltaMilliseconds As Double

        ' A start time of 0 means no IO is being timed, so IOComplete without a matching IOStart,
        ' or a second IOComplete, does nothing. The elapsed HighResTimer delta is added to
        ' m_TotalIOMilliSeconds. It is also passed with the byte count to the service for the
        ' item's drive or share, but only when m_FilePathInfo is set.
        If m_IOStartTime <> 0 Then
            IoDeltaMilliseconds = MELRADEXCommon.HighResTimer() - m_IOStartTime
            m_TotalIOMilliSeconds += IoDeltaMilliseconds
            If m_FilePathInfo IsNot Nothing Then
                FileIOService.cFileIOService.DelayDiskIO(m_FilePathInfo.DriveOrShare, IoDeltaMilliseconds, DataBytes)
            End If
            ' Resetting to 0 stops the same interval from being counted twice.
            m_IOStartTime = 0
        End If
    End Sub
#End Region

#Region "Private Function CreateTempFileName"
    ''' <summary>
    ''' Builds "~~" plus the last four hex digits of the current UTC tick count, the call counter,
    ''' and ".tmp". For example, ticks ending in hex "3f2a" on the seventh call give "~~3f2a7.tmp".
    ''' A Static local in an instance method is kept per instance, so the counter separates names
    ''' made by one item within the same tick window.
    ''' </summary>
    Private Function CreateTempFileName() As String
        Static Counter As Short = 0
        Dim TickString As String

        TickString = Date.UtcNow.Ticks.ToString("x")
        Counter += 1S
        Return String.Format("~~{0}{1}.tmp", TickString.Substring(TickString.Length - 4), Counter)
    End Function
#End Region

#Region "Public Function GetFileAttributes"
    ''' <summary>
    ''' Returns the raw attributes, or -1 cast to FileAttributes when the lookup fails, with
    ''' m_LastError set from Win32. The thread's last error is cleared first so a stale code cannot
    ''' leak into m_LastError.
    ''' </summary>
    Public Function GetFileAttributes(ByVal PathInfo As MELRADEXPathInfo) As IO.FileAttributes
        Dim RoutineId As Integer
        Dim Attributes As IO.FileAttributes = CType(-1, IO.FileAttributes)

        Try
            RoutineId = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".GetFileAttributes")
            SetLastError(0)
            m_LastError = APIErrors.ERROR_SUCCESS

            ' Note: GetFileAttributes does not work for checking paths to ShadowCopyVolumes.
            ' This logic applies to the VSS path logic that works to find the snapshot volume 
            ' directly rather than using the VSS interface copy file logic.
            Attributes = CType(WinAPIs.GetFileAttributes(PathInfo.InternalPath(False)), IO.FileAttributes)
            ' Only the all-bits-set result marks failure. Any other value, including 0, is treated
            ' as valid attributes.
            If Attributes = CType(-1, IO.FileAttributes) Then
                m_LastError = CType(Marshal.GetLastWin32Error(), APIErrors)
            End If
            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                cMELRADEX.cMELRADEXLog.InsertMsg($"GetFileAttributes LastError={m_LastError}, Attr={Attributes}, Path={PathInfo.InternalPath(False)}, {MELRADEXCommon.DecodeAPIError(CInt(m_LastError))}", True, True)
            End If
        Catch ex As Exception
            If Not disposedValue Then
                MELRADEX_AssertErrAttach(ex)
                Throw
            End If
            ' This is reached only when the object is already disposed. ERROR_CANCELLED marks the
            ' call as abandoned rather than failed by the file system, and -1 is returned.
            m_LastError = APIErrors.ERROR_CANCELLED
        Finally
            cMELRADEX.MELRADEX_RoutinePop(RoutineId)
        End Try

        Return Attributes
    End Function
#End Region

#Region "Public Function SetFileAttributes"
    ''' <summary>
    ''' Bit 2 of the flags asks for a compression change, which needs a file handle. If no valid
    ''' handle is open, one is opened with read/write access and backup semantics, which also allows
    ''' directories. The plain attributes are then set through the private overload, and its
    ''' m_LastError is copied into AttributeBlock.ErrorCode. Success means that code is 0.
    ''' </summary>
    Public Function SetFileAttributes(ByVal AttributeBlock As MELRADEXAttributes) As Boolean
        Dim RoutineId As Integer
        Dim Success As Boolean
        Dim HandleWasOpen As Boolean = False

        Success = False

        Try
            RoutineId = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".SetFileAttributes")

            ' Compression change requested
            If (CInt(AttributeBlock.Flags) And 2) <> 0 Then
                ' A handle opened here only for compression is closed and cleared after use. A
                ' handle that was already open belongs to the ongoing file operation and is left
                ' open.
                If m_FileHandle Is Nothing OrElse m_FileHandle.IsInvalid Then
                    m_FileHandle = CreateFile(AttributeBlock.FilePath.FullPath, AccessFlags.GENERIC_READ Or AccessFlags.GENERIC_WRITE, ShareFlags.FILE_SHARE_READ Or ShareFlags.FILE_SHARE_WRITE, IntPtr.Zero, CreationFlags.OPEN_EXISTING, &H2000000, IntPtr.Zero)      ' FILE_FLAG_BACKUP_SEMANTICS
                    If m_FileHandle.IsInvalid Then
                        m_LastError = CType(Marshal.GetLastWin32Error(), APIErrors)
                        If cMELRADEX.cMELRADEXLog.LogIsActive Then
                            cMELRADEX.cMELRADEXLog.InsertMsg($"MELRADEXFileIO::SetFileAttributes Unable to open file to set Compression. Error={m_LastError} {MELRADEXCommon.DecodeAPIError(CInt(m_LastError))}", True, True)
                        End If
                        ' Exit Try skips both the compression change and the plain attribute
                        ' change, so AttributeBlock.ErrorCode is not updated and the method
                        ' returns False with the open error in m_LastError.
                        Exit Try
                    End If
                Else
                    HandleWasOpen = True
                End If

                SetNTFSCompression(AttributeBlock.IOAttributes)
                If Not HandleWasOpen Then
                    m_FileHandle.Close()
                    m_FileHandle = Nothing
                End If
            End If

            ' Runs whether or not compression was requested. The overload strips Compressed
            ' itself, so compression is changed only through the handle path above.
            SetFileAttributes(AttributeBlock.FilePath, AttributeBlock.IOAttributes)
            AttributeBlock.ErrorCode = CInt(m_LastError)
            Success = (AttributeBlock.ErrorCode = 0)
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

    ''' <summary>
    ''' Removes attributes that SetFileAttributes cannot apply, then calls Win32. If nothing is
    ''' left, Normal is used, because Windows accepts Normal only on its own. For example,
    ''' Directory|Hidden becomes Hidden, and Directory alone becomes Normal. Returns True on
    ''' success, otherwise False with m_LastError set.
    ''' </summary>
    Private Function SetFileAttributes(ByVal PathInfo As MELRADEXPathInfo, ByVal FileAttributes As IO.FileAttributes) As Boolean
        Dim RoutineId As Integer
        Dim Success As Boolean = False

        ' Reset before the Try so the caller's copy into ErrorCode reflects this call only.
        m_LastError = APIErrors.ERROR_SUCCESS

        Try
            RoutineId = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".SetFileAttributes")

            ' Strip the attributes that cannot be set this way.
            FileAttributes = FileAttributes And Not (IO.FileAttributes.Directory Or IO.FileAttributes.Device Or IO.FileAttributes.SparseFile Or IO.FileAttributes.ReparsePoint Or IO.FileAttributes.Compressed Or IO.FileAttributes.Encrypted)
            If CInt(FileAttributes) = 0 Then
                FileAttributes = IO.FileAttributes.Normal
            End If

            If Not WinAPIs.SetFileAttributes(PathInfo.InternalPath(False), FileAttributes) Then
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
            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                cMELRADEX.cMELRADEXLog.InsertMsg($"m_LastError={m_LastError}, FileAttributes={FileAttributes.ToString}, Path={PathInfo.InternalPath(False)}", True, True)
            End If
            cMELRADEX.MELRADEX_RoutinePop(RoutineId)
        End Try

        Return Success
    End Function
#End Region

#Region "Private Function GetVssSnapshot"
    ''' <summary>
    ''' Points the open at a VSS snapshot copy of the source file, or turns VSS off for this open.
    ''' On every path that does not throw, it returns True, even when VSS is dropped. False comes
    ''' only from an exception swallowed after disposal. Callers must check m_UseVSS and the request
    ''' flags to learn which path was chosen.
    ''' </summary>
    Private Function GetVssSnapshot(ByVal FileRequest As MELRADEXFileRequest) As Boolean
        Dim RoutineId As Integer
        Dim AcceptSnapshot As Boolean
        Dim ForceNewSnapshot As Boolean
        Dim Success As Boolean
        Dim StaticPath As String
        Dim SaveBufferedLinesMax As Integer
        Dim SnapshotDateTaken As DateTime
        Dim SnapshotExpires As DateTime
        Dim CurFileSize As Long
        Dim CurLastWriteTime As Long
        Dim SnapshotPath As String

        ' The code in this function is not accurate and has created retry conditions
        ' that we created work-arounds to solve without trying to rectify the problems
        ' in this function. Retry codes 13 or seek errors before byte 100,000 and directory
        ' update errors will occur until rewriting this function. 

        SaveBufferedLinesMax = cMELRADEX.cMELRADEXLog.BufferedLinesMax
        Success = False

        Try
            ' The log buffer limit is lowered to the default for this routine, and the caller's
            ' value is restored in Finally even on error.
            cMELRADEX.cMELRADEXLog.BufferedLinesMax = ServiceBus.DefaultBufferedLinesMax                   ' Set max to default size.
            RoutineId = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".GetVssSnapshot")
            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                cMELRADEX.cMELRADEXLog.InsertMsg(FileRequest.ToString)
            End If

            ForceNewSnapshot = False
            ' The loop runs again only while ForceNewSnapshot is True. Continue Do in a Do...Loop
            ' While goes to that test, so setting the flag and continuing asks for a fresh
            ' snapshot on the next pass.
            Do
                Dim TempVssSnapshotPath As String = FileRequest.FileName.FullPath
                Dim PathInfo As New MELRADEXPathInfo(TempVssSnapshotPath)

                ' A server name that differs from this computer's (case-insensitive) means the
                ' file is remote. A shadow copy of this machine's volumes cannot cover it, so VSS
                ' is dropped.
                If String.Compare(PathInfo.ServerName(), cMELRADEX.MELRADEX_GetComputerName, True) <> 0 Then       ' No need to use shadow copy, copying from remote server.
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then
                        cMELRADEX.cMELRADEXLog.InsertMsg("Path is not local to this agent. Advanced Open File request ignored.", True, True)
                    End If
                    m_UseVSS = False
                    ' Each give-up branch does the same four things: clears the snapshot request,
                    ' clears the VSS network path flag, restores the request's share mode for a
                    ' normal open, and clears m_UseVSS.
                    FileRequest.Flags = FileRequest.Flags And (Not MELRADEXFileRequest.MELRADEX_File_Request_Flags.Melradex_File_Request_Snapshot_requested)

                    If m_FileRequest2 IsNot Nothing Then
                        m_FileRequest2.Flags = m_FileRequest2.Flags And (Not MELRADEX_File_Request_Flags2.Melradex_File_Request2_Use_VSSNetworkPath)
                    End If
                    m_OpenShareMode = FileRequest.FileShareMode
                    Success = True
                    Exit Do
                End If

                TempVssSnapshotPath = PathInfo.LocalPath
                PathInfo.FullPath = TempVssSnapshotPath
                ' Only a two-character drive such as "C:" can be snapshotted. A UNC share that
                ' maps to no local drive letter is opened normally.
                If PathInfo.DriveOrShare.Length <> 2 Then
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then
                        cMELRADEX.cMELRADEXLog.InsertMsg($"Path cannot be converted to a drive letter. Drive={PathInfo.DriveOrShare} Advanced Open File request ignored.", True, True)
                    End If
                    m_UseVSS = False
                    FileRequest.Flags = FileRequest.Flags And (Not MELRADEXFileRequest.MELRADEX_File_Request_Flags.Melradex_File_Request_Snapshot_requested)
                    If m_FileRequest2 IsNot Nothing Then
                        m_FileRequest2.Flags = m_FileRequest2.Flags And (Not MELRADEX_File_Request_Flags2.Melradex_File_Request2_Use_VSSNetworkPath)
                    End If
                    m_OpenShareMode = FileRequest.FileShareMode
                    Success = True
                    Exit Do
                End If

                SnapshotPath = String.Empty

                ' --- Do not force new snapshot continuously. If a new snapshot was forced assume that the 
                ' --- files are up to date in the latest snapshot, even that the snapshot is not the best choice.
                If ForceNewSnapshot Then AcceptSnapshot = True

                ' If DoVssSnapshot leaves this value untouched, the 8-minute expiry computed from
                ' it is long past, so an ERROR_INVALID_DATA verify would force a new snapshot.
                SnapshotDateTaken = #1/1/1900#
                If FileIOService.cVssFunctions.DoVssSnapshot(PathInfo.DriveOrShare, ForceNewSnapshot, SnapshotPath, SnapshotDateTaken) = False Then
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("VSS open failed. Retrying with normal open file processing. ")
                    m_UseVSS = False
                    FileRequest.Flags = FileRequest.Flags And (Not MELRADEXFileRequest.MELRADEX_File_Request_Flags.Melradex_File_Request_Snapshot_requested)
                    If m_FileRequest2 IsNot Nothing Then
                        m_FileRequest2.Flags = m_FileRequest2.Flags And (Not MELRADEX_File_Request_Flags2.Melradex_File_Request2_Use_VSSNetworkPath)
                    End If
                    m_OpenShareMode = FileRequest.FileShareMode
                    Success = True
                    Exit Do
                End If

                ' A snapshot is treated as fresh for 8 minutes after it was taken.
                SnapshotExpires = SnapshotDateTaken.AddMinutes(8)

                ' --- Remap the path to match the snapshot. That is, the volume name changes.
                StaticPath = SnapshotPath
                ' Plain concatenation: the snapshot volume prefix replaces the drive letter, while
                ' the directory and file name carry over unchanged.
                StaticPath &= PathInfo.Directory & PathInfo.FileNameAndExt
                PathInfo.FullPath = StaticPath
                If cMELRADEX.cMELRADEXLog.LogIsActive Then
                    cMELRADEX.cMELRADEXLog.InsertMsg($"SnapshotDateTaken={SnapshotDateTaken}, StaticPath={StaticPath}")
                End If

                ' --- Check for existence of the copy source file in the snapshot.
                If VerifyFile(Nothing, PathInfo.InternalPath(False), 4, 500000, IO.FileAttributes.ReadOnly Or IO.FileAttributes.Hidden, CurFileSize, CurLastWriteTime) Then
                    ' --- get setup to calculate the snapshot expiration
                    If m_FileRequest2 IsNot Nothing Then
                        ' The size and write time read from the snapshot copy are stored on the
                        ' second request when it exists.
                        m_FileRequest2.CurFileSize = CurFileSize
                        m_FileRequest2.CurLastWriteTime = CurLastWriteTime
                    End If
                    ' The seconds left until expiry plus 5. For example, a snapshot taken 3
                    ' minutes ago has 300 s left, giving 305. A result of 0 or less, such as -20 +
                    ' 5 = -15, falls back to 60.
                    _SnapshotExpireSeconds = CInt((SnapshotExpires - DateTime.UtcNow).TotalSeconds) + 5
                    If _SnapshotExpireSeconds <= 0 Then _SnapshotExpireSeconds = 60
                    m_VSSSnapshotPath = SnapshotPath
                    m_DestinationPathInfo.FullPath = StaticPath
                    Exit Do
                Else
                    ' If the file or path is not found in the snapshot, force a new snapshot.
                    If m_LastError = APIErrors.ERROR_FILE_NOT_FOUND OrElse m_LastError = APIErrors.ERROR_PATH_NOT_FOUND Then
                        If AcceptSnapshot = False Then
                            ForceNewSnapshot = True
                            If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg($"Forcing a new VSS Snapshot because the source file was not found in the snapshot. ")
                            Continue Do
                        End If
                    End If

                    ' Any error other than invalid data: suppress use of the VSS snapshot path.
                    If m_LastError <> APIErrors.ERROR_INVALID_DATA Then
                        If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg($"Suppressing VSS usage for this file open due to a verify failure. {Environment.NewLine}SnapshotDateTaken={SnapshotDateTaken}, m_LastError={m_LastError} {MELRADEXCommon.DecodeAPIError(CInt(m_LastError))}", True, True)
                        m_UseVSS = False
                        FileRequest.Flags = FileRequest.Flags And (Not MELRADEXFileRequest.MELRADEX_File_Request_Flags.Melradex_File_Request_Snapshot_requested)
                        If m_FileRequest2 IsNot Nothing Then
                            m_FileRequest2.Flags = m_FileRequest2.Flags And (Not MELRADEX_File_Request_Flags2.Melradex_File_Request2_Use_VSSNetworkPath)
                        End If
                        m_OpenShareMode = FileRequest.FileShareMode
                        Exit Do
                    End If

                    ' --- If we're this far down the line, the verify of the source file
                    ' --- in the VSS snapshot failed with ERROR_INVALID_DATA.
                    If SnapshotExpires < DateTime.UtcNow Then
                        ForceNewSnapshot = True
                        If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("Forcing new VSS Snapshot.", True, True)
                    Else
                        If cMELRADEX.cMELRADEXLog.LogIsActive Then
                            cMELRADEX.cMELRADEXLog.InsertMsg("Using recent VSS snapshot even though source no longer matches.", True, True)
                        End If
                        ' A snapshot still within its 8 minutes is used even though the verify
                        ' reported a mismatch. The size and write-time changes are logged first,
                        ' and only when logging is on.
                        If cMELRADEX.cMELRADEXLog.LogIsActive AndAlso m_FileRequest2 IsNot Nothing Then
                            If m_FileRequest2.CurFileSize <> CurFileSize Then cMELRADEX.cMELRADEXLog.InsertMsg($"Source CurFileSize updated from {m_FileRequest2.CurFileSize:n0} to {CurFileSize:n0}", True, True)
                            If m_FileRequest2.CurLastWriteTime <> CurLastWriteTime Then cMELRADEX.cMELRADEXLog.InsertMsg($"Source CurLastWriteTime updated from {DateTime.FromFileTime(m_FileRequest2.CurLastWriteTime)} to {DateTime.FromFileTime(CurLastWriteTime)}", True, True)
                        End If

                        If m_FileRequest2 IsNot Nothing Then
                            m_FileRequest2.CurFileSize = CurFileSize
                            m_FileRequest2.CurLastWriteTime = CurLastWriteTime
                        End If
                        _SnapshotExpireSeconds = CInt((SnapshotExpires - DateTime.UtcNow).TotalSeconds) + 5
                        If _SnapshotExpireSeconds <= 0 Then _SnapshotExpireSeconds = 60
                        ' Marks the request so later processing knows a snapshot that no longer
                        ' matches the source was used.
                        FileRequest.Flags = FileRequest.Flags Or MELRADEXFileRequest.MELRADEX_File_Request_Flags.Melradex_File_Request_Expired_Snapshot_On_Success
                        m_VSSSnapshotPath = SnapshotPath
                        m_DestinationPathInfo.FullPath = StaticPath
                        Exit Do
                    End If
                End If
            Loop While ForceNewSnapshot
            Success = True
        Catch ex As Exception
            If Not disposedValue Then
                MELRADEX_AssertErrAttach(ex)
                Throw
            End If
        Finally
            cMELRADEX.MELRADEX_RoutinePop(RoutineId)
            cMELRADEX.cMELRADEXLog.BufferedLinesMax = SaveBufferedLinesMax
        End Try

        Return Success
    End Function
#End Region

#Region "Method: DeleteFolderContents"

    ''' <summary>
    ''' Deletes the entries under DirPath, recursing into subfolders through RemoveDirectory. With
    ''' OnlyTempFolder, only the temp folder name is searched. True means the enumeration ran to its
    ''' end, or stopped at MaxTruncTime with NeedRetry set. It does not mean every entry was
    ''' removed, because skipped files and failed deletes do not change it. False means a find
    ''' error, with m_LastError set.
    ''' </summary>
    Private Function DeleteFolderContents(ByVal DirPath As MELRADEXPathInfo, ByVal CopyStats As CopyStats, ByVal OnlyTempFolder As Boolean, ByRef NeedRetry As Boolean, ByVal MaxTruncTime As Date, ByVal SkipTemporaryFiles As Boolean, ByVal SkipHiddenSystemFiles As Boolean, ByVal RetryingFolderNotEmpty As Boolean) As Boolean
        Dim RoutineId As Integer
        Dim FindFileHandle As MELRADEXSafeFindHandle = Nothing
        Dim FindFileData As WIN32_FIND_DATA
        Dim SearchPath As String
        Dim SearchFor As String
        Dim FileSpec As String
        Dim CompletelyEmpty As Boolean
        Dim SkipDelete As Boolean

        CompletelyEmpty = False

        Try
            RoutineId = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".DeleteFolderContents")

            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                cMELRADEX.cMELRADEXLog.InsertMsg($"DirPath={DirPath.InternalPath(False)}{Environment.NewLine}    OnlyTempFolder={OnlyTempFolder}, NeedRetry={NeedRetry}, SkipTemporaryFiles={SkipTemporaryFiles}, SkipHiddenSystemFiles={SkipHiddenSystemFiles}, RetryingFolderNotEmpty={RetryingFolderNotEmpty}, MaxTruncTime={MaxTruncTime.ToLocalTime():yyyy-MM-dd HH:mm:ss}")
            End If

            FindFileData = New WIN32_FIND_DATA
            SearchPath = DirPath.InternalPath(False)
            If Not SearchPath.EndsWith("\") Then SearchPath &= "\"
            SearchFor = SearchPath & "*"
            ' In temp-only mode the search pattern is the temp folder's name, so FindFirstFile
            ' returns that entry at most.
            If OnlyTempFolder Then SearchFor = SearchPath & FileIOService.SureSyncTempFolder
            If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg($"SearchPath={SearchFor}")

            ' The deadline for retrying FindFirstFile. The timer is treated as milliseconds
            ' elsewhere in this class, so this allows about 30 s, or roughly six 5-second retries.
            Dim RetryUntil As Double = MELRADEXCommon.HighResTimer() + 30000
            Dim RetryFindFirstFile As Boolean                                      ' Set when FindFirstFile must be retried.
            Do
                RetryFindFirstFile = False

                '; Each loop iteration will re-execute FindFirstFile.
                FindFileHandle = WinAPIs.FindFirstFile(SearchFor, FindFileData)
                If FindFileHandle.IsInvalid Then
                    m_LastError = CType(Marshal.GetLastWin32Error(), APIErrors)
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then
                        cMELRADEX.cMELRADEXLog.InsertMsg($"Error={CInt(m_LastError)} {m_LastError.ToString} from FindFirstFile, {MELRADEXCommon.DecodeAPIError(CInt(m_LastError))}")
                    End If

                    ' The deadline is checked before the error is classified. Once it has passed,
                    ' even not-found ends the call with False.
                    If MELRADEXCommon.HighResTimer() >= RetryUntil Then Exit Try

                    Select Case m_LastError
                        ' Nothing matched, so the folder counts as empty and the call returns True
                        ' with m_LastError cleared.
                        Case APIErrors.ERROR_FILE_NOT_FOUND, APIErrors.ERROR_NO_MORE_FILES
                            m_LastError = APIErrors.ERROR_SUCCESS
                            FindFileData.cFileName = String.Empty
                            CompletelyEmpty = True
                            Exit Try
                        ' A dropped network name is retried after 5 s. Any other error, such as
                        ' network down, returns False.
                        Case APIErrors.ERROR_NETNAME_DELETED
                            Thread.Sleep(5000)
                            If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("Retrying IO operation after ERROR_NETNAME_DELETED")
                            RetryFindFirstFile = True
                            Continue Do             ' Retry the FindFirstFile
                        Case Else
                            ' Other error such as network down. Exit
                            Exit Try
                    End Select
                End If
            Loop While RetryFindFirstFile

            Dim ProcessNextFile As Boolean = True

            Do While ProcessNextFile
                ' An entry with no name is treated as an already empty folder.
                If String.IsNullOrEmpty(FindFileData.cFileName) Then 'fix for bug-fix - CopyWorker sometimes try's to delete even though folder is already empty
                    CompletelyEmpty = True
                    Exit Try
                End If

                ' ---- ignore the parent and current directories
                If FindFileData.cFileName <> "." AndAlso FindFileData.cFileName <> ".." Then

                    ' ----- If we are at the truncated time, quit for this attempt
                    If Date.UtcNow >= MaxTruncTime Then
                        NeedRetry = True
                        CompletelyEmpty = True
                        Exit Try
                    End If

                    ' *****Skip all files if temp mode else ignore only certain files when dir not empty is blocker

                    If RetryingFolderNotEmpty AndAlso Not CBool(FindFileData.dwFileAttributes And IO.FileAttributes.Directory) AndAlso Not OnlyTempFolder Then
                        If Not (SkipHiddenSystemFiles AndAlso CBool(FindFileData.dwFileAttributes And IO.FileAttributes.Hidden)) Then
                            If Not SkipTemporaryFiles Then GoTo NextFile

                            Dim IsTempFileMatch As Boolean = False
                            Dim dirFilename As String = FindFileData.cFileName.ToLowerInvariant()

                            For Each DirEnumMask As String In MELRADEXEnums.TemporaryFileMasks
                                If dirFilename Like DirEnumMask Then IsTempFileMatch = True : Exit For
                            Next
                            If Not IsTempFileMatch Then GoTo NextFile
                        End If
                    End If

                    FileSpec = SearchPath & FindFileData.cFileName

                    If CBool(FindFileData.dwFileAttributes And IO.FileAttributes.Directory) = False Then         ' Does the current file/directory have a directory attribute?
                        If CBool(FindFileData.dwFileAttributes And IO.FileAttributes.ReadOnly) Then              ' Does the current file have a ReadOnly attribute?
                            ' Read-only files are cleared to no attributes first so DeleteFile can
                            ' remove them.
                            WinAPIs.SetFileAttributes(FileSpec, CType(0, WinAPIs.FileAttributes))              '  Change the Readonly attribute so the file can be deleted
                        End If

                        DeleteFile(New MELRADEXPathInfo(FileSpec, False, False, 0, False, 0, ""), CopyStats, SkipDelete)
                    Else
                        ' Subfolders are handed to RemoveDirectory, which receives the same limits
                        ' and flags and the shared NeedRetry. Its second argument is True for
                        ' every subfolder in normal mode. In temp-only mode it is True only for
                        ' the entry named like the temp folder.
                        RemoveDirectory(New MELRADEXPathInfo(FileSpec, False, False, 0, False, 0, ""), ((Not OnlyTempFolder) OrElse (FindFileData.cFileName = FileIOService.SureSyncTempFolder)), CopyStats, NeedRetry, MaxTruncTime, SkipTemporaryFiles, SkipHiddenSystemFiles, RetryingFolderNotEmpty)
                    End If
                End If
' Skipped entries jump here, so they are neither deleted nor descended into.
NextFile:
                If WinAPIs.FindNextFile(FindFileHandle, FindFileData) = False Then
                    m_LastError = CType(Marshal.GetLastWin32Error(), APIErrors)
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then
                        cMELRADEX.cMELRADEXLog.InsertMsg($"Error={CInt(m_LastError)} {m_LastError.ToString} from FindNextFile, {MELRADEXCommon.DecodeAPIError(CInt(m_LastError))}")
                    End If

                    ' ----- ERROR_NO_MORE_FILES is a successful failure.
                    If (m_LastError = APIErrors.ERROR_NO_MORE_FILES) OrElse
                       (m_LastError = APIErrors.ERROR_FILE_NOT_FOUND) Then
                        m_LastError = APIErrors.ERROR_SUCCESS
                        FindFileData.cFileName = String.Empty
                        ProcessNextFile = False
                        CompletelyEmpty = True
                    Else
                        ' ----- Some other error was encountered. Exit with false.
                        Exit Try
                    End If
                End If
                ' ----- Run through the loop again.
            Loop

        Catch ex As Exception
            If Not disposedValue Then
                MELRADEX_AssertErrAttach(ex)
                Throw
            End If
        Finally
            ' The find handle is closed on every exit. A close that does not take is only logged,
            ' so it never changes the result.
            If FindFileHandle IsNot Nothing AndAlso FindFileHandle.IsInvalid = False Then
                FindFileHandle.Close()
                If FindFileHandle.IsClosed = False Then
                    Dim err As Integer = Marshal.GetLastWin32Error
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg($"FindClose Failure. Handle=0x{FindFileHandle.HandlePtr:x}, Error=0x{err:x} {MELRADEXCommon.DecodeAPIError(err)}")
                End If
            End If
            cMELRADEX.MELRADEX_RoutinePop(RoutineId)
        End Try

        Return CompletelyEmpty
    End Function

#End Region

End Class
