Option Compare Text

Imports DorleTra
Imports System.IO
Imports MELRADEXFileIOShared
Imports PelneVex
Imports RalveTec
Imports Microsoft.WindowsAzure

Partial Friend Class FileIOItem
	Implements IDisposable

	Private m_VSSSnapshotPath As String
	Private m_UseVSS As Boolean
	Private m_UseBackupRead As Boolean

	' FileIOService usage statistics
	''' <summary>
	''' Zero means no I/O is being timed.
	''' </summary>
	Private m_IOStartTime As Double ' The time the last I/O began (set to 0 when completed )
	Private m_TotalReads As Long ' Cumulative total of number of bytes read from disk.
	Private m_TotalRepositions As Integer ' Count of how many times we had to change file position.
	Private m_TotalIOMilliSeconds As Double ' Total number of milliseconds spent in read/writes.

	Private m_FtpClass As MELRADEXFtp ' Only instantiated if this is a FTP transfer.
	Private m_IsFtp As Boolean

	Private _SnapshotExpireSeconds As Integer


	''' <summary>
	''' Returns a snapshot path for the directory the passed file is in.
	''' </summary>
	''' <param name="FileRequest"></param>
	''' <returns>True if open request was handled internally.  False means original request should be processed by code in OpenSourceFile.</returns>
	''' <remarks></remarks>
	Private Function GetVssSnapshot(FileRequest As MELRADEXFileRequest) As Boolean
		' Every path that finishes returns True, whether or not a snapshot is used. False is
		' returned only when an exception arrives after this object was disposed. Callers tell the
		' two outcomes apart by the Use_VSS_Snapshot flag and m_UseVSS.
		Dim FirstRoutineLine As Integer
		Dim SaveMax As Integer

		Dim DoNewSnapshot As Boolean
		Dim SourceFilePathFromSnapshot As String

		Dim JustCreatedSnapshot As Boolean
		Dim FileSize As Int64
		Dim LastWriteTime As Int64

		SaveMax = cMELRADEX.cMELRADEXLog.BufferedLinesMax
		GetVssSnapshot = False
		Try
			' The buffered log size is changed only for this routine. The Finally block restores
			' the saved value on every exit, including exceptions.
			cMELRADEX.cMELRADEXLog.BufferedLinesMax = ServiceBus.DefaultBufferedLinesMax
			FirstRoutineLine = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".GetVssSnapshot", -2)
			If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(FileRequest.ToString, True)

			DoNewSnapshot = False
			Do ' Loop will be executed again only if a new snapshot is needed
				Dim FilePath As String = FileRequest.FileName.FullPath
				Dim SnapshotFilePath As MELRADEXPathInfo
				SnapshotFilePath = New MELRADEXPathInfo(FilePath, False, False, 0, False)
				' Make sure the file is a local file
				If SnapshotFilePath.ServerName <> cMELRADEX.MELRADEX_GetComputerName Then
					If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("Path is not local to this agent. Advanced Open File request ignored.", True)
					m_UseVSS = False
					' Clearing both VSS flags and restoring the requested share mode sends the
					' open down the normal, non-snapshot path. Every fallback branch below repeats
					' these same steps.
					FileRequest.Flags = CType(FileRequest.Flags And (Not MELRADEXFileRequest.MELRADEX_File_Request_Flags.Use_VSS_Snapshot), MELRADEXFileRequest.MELRADEX_File_Request_Flags)
					If m_FileRequest2 IsNot Nothing Then m_FileRequest2.Flags = m_FileRequest2.Flags And (Not MELRADEXFileRequest2.MELRADEX_File_Request_Flags2.Use_VS_Snapshot_Optional)
					m_OpenShareMode = FileRequest.FileShareMode
					Return True
				End If
				' Make sure the drive is a physical disk.
				Dim dosPath As String = SnapshotFilePath.LocalPath
				SnapshotFilePath.FullPath = dosPath
				' Only a two-character drive form such as "C:" can be mapped to a snapshot volume.
				' Shares are rejected here.
				If SnapshotFilePath.DriveOrShare.Length <> 2 Then
					If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Path cannot be converted to a drive letter. Drive={0} Advanced Open File request ignored.", SnapshotFilePath.DriveOrShare), True)
					m_UseVSS = False
					FileRequest.Flags = CType(FileRequest.Flags And (Not MELRADEXFileRequest.MELRADEX_File_Request_Flags.Use_VSS_Snapshot), MELRADEXFileRequest.MELRADEX_File_Request_Flags)
					If m_FileRequest2 IsNot Nothing Then m_FileRequest2.Flags = m_FileRequest2.Flags And (Not MELRADEXFileRequest2.MELRADEX_File_Request_Flags2.Use_VS_Snapshot_Optional)
					m_OpenShareMode = FileRequest.FileShareMode
					Return True
				End If

				Dim SourceDriveLetter As String = ""
				' JustCreatedSnapshot stays set for the rest of the call. It blocks a second
				' forced snapshot for a file that is still missing.
				If DoNewSnapshot Then ' A new snapshot is requested; remember it so it is not forced again.
					JustCreatedSnapshot = True
				End If
				Dim SnapshotDateTaken As Date = #1/1/1900#
				If FileIOService.cVssFunctions.DoVssSnapshot(SnapshotFilePath.DriveOrShare, DoNewSnapshot, SourceDriveLetter, SnapshotDateTaken) = False Then
					If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("VSS open failed. Retrying with normal open file processing. ", True)
					m_UseVSS = False
					FileRequest.Flags = CType(FileRequest.Flags And (Not MELRADEXFileRequest.MELRADEX_File_Request_Flags.Use_VSS_Snapshot), MELRADEXFileRequest.MELRADEX_File_Request_Flags)
					If m_FileRequest2 IsNot Nothing Then m_FileRequest2.Flags = m_FileRequest2.Flags And (Not MELRADEXFileRequest2.MELRADEX_File_Request_Flags2.Use_VS_Snapshot_Optional)
					m_OpenShareMode = FileRequest.FileShareMode
					Return True
				End If
				' Snapshots are reused for 8 minutes. SnapshotDateTaken must be UTC because it is
				' compared with DateTime.UtcNow. Taken at 10:00:00, it expires at 10:08:00.
				Dim SnapshotExpire As Date = SnapshotDateTaken.AddMinutes(8)
				' Snapshot has been taken and started.  Verify file again.
				SourceFilePathFromSnapshot = SourceDriveLetter
				' The returned snapshot drive replaces the original drive. The directory and file
				' name are kept unchanged.
				SourceFilePathFromSnapshot &= SnapshotFilePath.Directory & SnapshotFilePath.FileNameAndExt
				SnapshotFilePath.FullPath = SourceFilePathFromSnapshot
				If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("SnapshotDateTaken={0}, StaticPath={1}", SnapshotDateTaken, SourceFilePathFromSnapshot), True)
				If VerifyFile(Nothing, SnapshotFilePath.InternalPath, 4, 500000, FileAttributes.Hidden Or FileAttributes.ReadOnly, FileSize, LastWriteTime) Then
					m_FileRequest2.CurFileSize = FileSize
					m_FileRequest2.CurLastWriteTime = LastWriteTime
					' Set new snapshot info into agent level variables
					_SnapshotExpireSeconds = CInt(((SnapshotExpire - DateTime.UtcNow).TotalSeconds)) + 5
					If _SnapshotExpireSeconds <= 0 Then
						_SnapshotExpireSeconds = 60
					End If
					m_VSSSnapshotPath = SourceDriveLetter
					m_DestinationPathInfo.FullPath = SourceFilePathFromSnapshot
					Exit Do
				Else
					' A file missing from the snapshot may have been created after the snapshot
					' was taken. A fresh snapshot is forced once. JustCreatedSnapshot stops a
					' second forced retry, so the loop cannot repeat forever on a missing file.
					If m_LastError = WinAPIs.APIErrors.ERROR_FILE_NOT_FOUND OrElse m_LastError = WinAPIs.APIErrors.ERROR_PATH_NOT_FOUND Then
						If JustCreatedSnapshot = False Then
							DoNewSnapshot = True
							If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("Forcing a new VSS Snapshot because the source file was not found in the snapshot. ", True)
							Continue Do
						End If
					End If

					' ERROR_INVALID_DATA from VerifyFile leads to the stale-snapshot handling
					' below, which logs that the source no longer matches. Any other verify error
					' drops VSS for this open.
					If m_LastError <> WinAPIs.APIErrors.ERROR_INVALID_DATA Then
						If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("Suppressing VSS usage for this file open due to a verify failure. " & Environment.NewLine & String.Format("SnapshotDateTaken={0}, m_LastError={1} {2}", SnapshotDateTaken, m_LastError, DorleTra.MELRADEXCommon.DecodeAPIError(m_LastError)), True)
						m_UseVSS = False
						FileRequest.Flags = CType(FileRequest.Flags And (Not MELRADEXFileRequest.MELRADEX_File_Request_Flags.Use_VSS_Snapshot), MELRADEXFileRequest.MELRADEX_File_Request_Flags)
						If m_FileRequest2 IsNot Nothing Then m_FileRequest2.Flags = m_FileRequest2.Flags And (Not MELRADEXFileRequest2.MELRADEX_File_Request_Flags2.Use_VS_Snapshot_Optional)
						m_OpenShareMode = FileRequest.FileShareMode
						Exit Do
					End If

					' Check to see if the snapshot is 8 minutes old. If it is, get a new snapshot otherwise do not create a new one yet.
					If SnapshotExpire < DateTime.UtcNow Then
						DoNewSnapshot = True
						If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("Forcing new VSS Snapshot.", True)
					Else
						If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("Using recent VSS snapshot even though source no longer matches.", True)
						If cMELRADEX.cMELRADEXLog.LogIsActive Then
							' These changes or not expected.
							If m_FileRequest2.CurFileSize <> FileSize Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Source CurFileSize updated from {0:n0} to {1:n0}", m_FileRequest2.CurFileSize, FileSize), True)
							If m_FileRequest2.CurLastWriteTime <> LastWriteTime Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Source CurLastWriteTime updated from {0} to {1}", Date.FromFileTime(m_FileRequest2.CurLastWriteTime), Date.FromFileTime(LastWriteTime)), True)
						End If
						' The size and write time recorded are those of the snapshot copy, because
						' that is the data that will actually be read.
						m_FileRequest2.CurFileSize = FileSize
						m_FileRequest2.CurLastWriteTime = LastWriteTime
						_SnapshotExpireSeconds = CInt(((SnapshotExpire - DateTime.UtcNow).TotalSeconds)) + 5
						If _SnapshotExpireSeconds <= 0 Then _SnapshotExpireSeconds = 60
						FileRequest.Flags = CType(FileRequest.Flags Or MELRADEXFileRequest.MELRADEX_File_Request_Flags.Use_VSS_Snapshot_One_Time, MELRADEXFileRequest.MELRADEX_File_Request_Flags)
						m_VSSSnapshotPath = SourceDriveLetter
						m_DestinationPathInfo.FullPath = SourceFilePathFromSnapshot
						Exit Do
					End If
				End If
			Loop While DoNewSnapshot = True
			Return True
		Catch ex As Exception
			If disposedValue Then
				Return False
			Else
				MELRADEX_AssertErrAttach(ex)
				Throw
			End If
		Finally
			cMELRADEX.MELRADEX_RoutinePop(FirstRoutineLine)
			cMELRADEX.cMELRADEXLog.BufferedLinesMax = SaveMax
		End Try
	End Function

	Private Sub IOStart()
		m_IOStartTime = MELRADEXCommon.HighResTimer()
	End Sub

	''' <summary>
	''' Record time spent in the I/O and inform Delay Disk I/O processing.
	''' </summary>
	''' <param name="DataBytes"></param>
	''' <remarks></remarks>
	Private Sub IOComplete(DataBytes As Integer)
		Dim Elapsed As Double
		' A start time of 0 means no I/O is being timed. A repeated completion call is ignored and
		' does not count twice.
		If m_IOStartTime = 0 Then Return
		Elapsed = MELRADEXCommon.HighResTimer() - m_IOStartTime
		m_TotalIOMilliSeconds += Elapsed
		' Timing is still totalled when no path is known. Only the per-drive throttling report is
		' skipped.
		If m_FilePathInfo IsNot Nothing Then FileIOService.cFileIOService.DelayDiskIO(m_FilePathInfo.DriveOrShare, Elapsed, DataBytes)
		' Resetting to 0 makes the next IOComplete wait for a new IOStart.
		m_IOStartTime = 0
	End Sub

	Private Function CreateTempFileName() As String
		' A Static local in an instance method keeps one counter per FileIOItem, not one per
		' process.
		Static TempCounter As Short
		Dim Ticks As String
		' The name is "~~", the last 4 hex digits of the UTC ticks, and the counter. Ticks ending
		' "a3f2" with counter 7 give "~~a3f27.tmp".
		Ticks = Date.UtcNow.Ticks.ToString("x")
		TempCounter += 1S
		Return $"~~{Ticks.Substring(Ticks.Length - 4)}{TempCounter}.tmp"
	End Function

#Region "Public Methods"
	''' <summary>
	''' Determines if a file exists
	''' </summary>
	''' <param name="FilePath">Name of file, must be fully qualified.</param>
	''' <returns>True if file exists. Falso otherwise.</returns>
	''' <remarks>May throw MELRADEXException.</remarks>
	Public Function FileExists(FilePath As MELRADEXPathInfo) As Boolean
		Dim FirstRoutineLine As Integer
		Dim Attribs As FileAttributes

		FileExists = False
		Try
			FirstRoutineLine = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".FileExists", -2)
			m_LastError = 0
			m_LastException = Nothing

			' An empty path returns False without setting LastError.
			If String.IsNullOrEmpty(FilePath.FullPath) Then
				If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("Invalid path passed.  Must not be empty or null.", True)
				Exit Function
			End If

			If m_IsFtp Then
				FileExists = m_FtpClass.FileExists(FilePath.FullPath, JobState)
				Exit Function
			End If

			' GetFileAttributes returns all bits set (-1 as Integer) on failure. The Win32 error
			' is then kept in LastError.
			Attribs = CType(WinAPIs.GetFileAttributes(FilePath.InternalPath), FileAttributes)
			If CInt(Attribs) = (-1) Then
				m_LastError = CType(Runtime.InteropServices.Marshal.GetLastWin32Error, PelneVex.WinAPIs.APIErrors)
			Else
				' A directory at the path makes this False with no error code, so callers cannot
				' mistake it for a missing file.
				If (Attribs And FileAttributes.Directory) = 0 Then FileExists = True
			End If
		Catch ex As Azure.Storage.StorageException
			' After disposal, errors are swallowed and the default False is returned.
			If disposedValue Then
				Exit Function ' If the class is no longer valid then there is no need to process this error.
			Else
				MELRADEX_AssertErrAttach(ex)
				Dim CurException As MELRADEXException = cMELRADEX.MELRADEXErr_LastException
				' When Azure details were added, the enriched exception is thrown in place of the
				' original.
				If AddAzureStorageExceptionData(ex, CurException) Then Throw CurException
				Throw
			End If
		Catch ex As Exception
			If disposedValue Then
				Exit Function ' If the class is no longer valid then there is no need to process this error.
			Else
				MELRADEX_AssertErrAttach(ex)
				Throw
			End If
		Finally
			If cMELRADEX.cMELRADEXLog.LogIsActive Then
				If m_LastError = 0 Then
					cMELRADEX.cMELRADEXLog.InsertMsg($"FileExists={FileExists}, Path={FilePath.InternalPath}", True)
				Else
					cMELRADEX.cMELRADEXLog.InsertMsg($"FileExists={FileExists}, Path={FilePath.InternalPath}, m_LastError={m_LastError} {MELRADEXCommon.DecodeAPIError(m_LastError)}", True)
				End If
			End If
			cMELRADEX.MELRADEX_RoutinePop(FirstRoutineLine)
		End Try
	End Function
	''' <summary>
	''' Determine if a folder exists
	''' </summary>
	''' <param name="FullPath">Path of folder, must be fully qualified</param>
	''' <returns>True if folder exists. Falso otherwise.</returns>
	''' <remarks></remarks>
	Public Function FolderExists(FullPath As MELRADEXPathInfo) As Boolean
		Dim FirstRoutineLine As Integer
		Dim Attribs As FileAttributes

		FolderExists = False
		Try
			FirstRoutineLine = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".FolderExists", -2)

			m_LastError = 0 ' Clear Last Error.

			If FullPath Is Nothing Then
				If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("Invalid path passed.  Must not be empty or null.", True)
				' A null path is reported as not found, so LastError always explains a False
				' result.
				m_LastError = WinAPIs.APIErrors.ERROR_FILE_NOT_FOUND
				Exit Function
			End If

			' We don't want to use GetFileAttributes() for up to the first 3 characters of the path. 
			' GetFileAttributes("c:") returns 0x10 which looks like a valid directory even if the user enters it erroneously.
			' For a UNC path GetFileAttributes requires the path to be more than "\\SERVER" in order to return a directory.

			' Use built-in .NET functions if path is to root of drive or to a UNC server share
			If Len(cMELRADEX.MELRADEX_BackslashAtEnd(FullPath.FullPath, "\")) <= 3 Then
				FolderExists = Directory.Exists(FullPath.FullPath)
				Exit Function
			End If
			If FullPath.IsUNC AndAlso cMELRADEX.MELRADEX_NoBackslashAtEnd(FullPath.FullPath).Split("\"c).Length <= 2 Then
				FolderExists = Directory.Exists(FullPath.FullPath)
				Exit Function
			End If
			Attribs = CType(WinAPIs.GetFileAttributes(FullPath.InternalPath), FileAttributes)
			If CInt(Attribs) = (-1) Then
				m_LastError = CType(Runtime.InteropServices.Marshal.GetLastWin32Error, WinAPIs.APIErrors)
				If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg($"Error in GetFileAttributes for {FullPath}. ErrorCode={m_LastError} {MELRADEXCommon.DecodeAPIError(m_LastError)}", True)
			Else
				' An existing file at this path returns False and logs its attributes, but leaves
				' LastError at 0.
				If (Attribs And FileAttributes.Directory) <> 0 Then
					FolderExists = True
				Else
					If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg($"Passed path {FullPath} is not a folder. Returned attributes={Attribs.ToString}", True)
				End If
			End If
		Catch ex As Azure.Storage.StorageException
			If disposedValue Then
				Exit Function ' If the class is no longer valid then there is no need to process this error.
			Else
				MELRADEX_AssertErrAttach(ex)
				Dim CurException As MELRADEXException = cMELRADEX.MELRADEXErr_LastException
				If AddAzureStorageExceptionData(ex, CurException) Then Throw CurException
				Throw
			End If
		Catch ex As Exception
			If disposedValue Then
				Exit Function ' If the class is no longer valid then there is no need to process this error.
			Else
				MELRADEX_AssertErrAttach(ex)
				Throw
			End If
		Finally
			If cMELRADEX.cMELRADEXLog.LogIsActive Then
				If m_LastError = 0 Then
					cMELRADEX.cMELRADEXLog.InsertMsg($"FolderExists={FolderExists}, Path={FullPath?.InternalPath}", True)
				Else
					cMELRADEX.cMELRADEXLog.InsertMsg($"FolderExists={FolderExists}, Path={FullPath?.InternalPath}, m_LastError={m_LastError} {MELRADEXCommon.DecodeAPIError(m_LastError)}", True)
				End If
			End If

			cMELRADEX.MELRADEX_RoutinePop(FirstRoutineLine)
		End Try
	End Function
	Friend Function ReadBlock(Buffer() As Byte, BufferOffset As Integer, NumberOfBytesToRead As Integer, ByRef NumberOfBytesRead As Integer, Optional ByRef BlockOffset As Int64 = 0, Optional ByRef BlockType As FileBuffer.sectDescFlags = 0) As Boolean
		'       Buffer to fill with data read.
		' No Exceptions are thrown.
		' Does not handle delta support.
		Dim FirstRoutineLine As Integer
		Dim StreamState As StreamState

		ReadBlock = False
		Try
			FirstRoutineLine = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".ReadBlock", -2)
			m_LastError = 0
			m_LastException = Nothing

			NumberOfBytesRead = 0
			m_NumIOs += 1
			m_TotalReads += 1
			' FileStream is always set and Retry is always cleared on each call. BackupSemantics
			' is added only when backup reads are in use.
			BlockType = BlockType Or MELRADEXFileIOShared.FileBuffer.sectDescFlags.FileStream
			BlockType = CType(BlockType And (Not FileBuffer.sectDescFlags.Retry), FileBuffer.sectDescFlags)
			If m_UseBackupRead Then BlockType = BlockType Or FileBuffer.sectDescFlags.BackupSemantics


			' A read past the end returns True with NumberOfBytesRead = 0 and leaves BlockOffset
			' unchanged.
			If EOF Then ' Extra Read at end of file.
				ReadBlock = True
			Else
				If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("m_DeltaSupport={0}, CurrentFilePosition={1:n0}, BlockType={2}", m_DeltaSupport, CurrentFilePosition, BlockType), True)
				' BlockOffset is the position before the read, so the caller knows where this
				' block belongs in the file.
				BlockOffset = CurrentFilePosition

				IOStart()
				' Each read made through a snapshot path is reported to the VSS functions.
				If String.IsNullOrEmpty(m_VSSSnapshotPath) = False Then FileIOService.cVssFunctions.SnapshotInUse(m_VSSSnapshotPath)

				StreamState = New StreamState
				StreamState.Buffer = Buffer
				StreamState.BytesToProcess = NumberOfBytesToRead
				StreamState.Offset = BufferOffset

				' The byte count from the stream is passed to WaitOnIo together with the stream
				' state.
				NumberOfBytesRead = m_FileStream.Read(Buffer, BufferOffset, NumberOfBytesToRead)
				If WaitOnIo(True, StreamState, NumberOfBytesRead) = False Then
					' The error code is forced to be zero or negative. A LastError of 5 becomes
					' -5, and -5 stays -5.
					If m_LastException Is Nothing Then m_LastException = New MELRADEXException(cMELRADEX, Nothing, If(LastError < 0, LastError, -LastError), MELRADEX_Msg(4939), MELRADEXCommon.EventSeverity.Error, MELRADEXCommon.EventCategory.File_IO)
					Exit Function
				End If
				ReadBlock = True
			End If
		Catch ex As MELRADEXException
			m_LastException = ex
		Catch ex As Azure.Storage.StorageException
			If disposedValue Then
				Exit Function ' If the class is no longer valid then there is no need to process this error.
			Else
				m_LastException = New MELRADEXException("Unexpected error.", ex)
				AddAzureStorageExceptionData(ex, m_LastException)
			End If
		Catch ex As Exception
			m_LastException = New MELRADEXException("Unexpected error.", ex)
		Finally
			If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Error code={0}, DeltaSupport={1}", m_LastError, m_DeltaSupport), True)
			cMELRADEX.MELRADEX_RoutinePop(FirstRoutineLine)
		End Try
	End Function

	''' <summary>
	''' Writes specified block to disk.  Does not move file pointer.
	'''	Does not throw errors.  Failures are identified by LastError property.
	''' </summary>
	''' <param name="Buffer"></param>
	''' <param name="Offset"></param>
	''' <param name="NumBytesToWrite"></param>
	''' <param name="LastBlockForFile">Used to tell the write routine we do not expect more writes and to verify the file is fully written.</param>
	''' <returns>False if the disk is full and no more writes should be attempted. Caller must issue its own error if needed. True if no problems occured.</returns>
	''' <remarks>Does not throw exceptions.</remarks>
	Private Function WriteBlockInternal(Buffer() As Byte, Offset As Integer, NumBytesToWrite As Integer, LastBlockForFile As Boolean, FlushStream As Boolean) As Boolean
		Dim FirstRoutineLine As Integer
		Dim StreamState As StreamState

		WriteBlockInternal = False
		Try
			FirstRoutineLine = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".WriteBlockInternal", -2)
			m_LastError = 0

			IOStart()
			StreamState = New StreamState
			StreamState.Buffer = Buffer
			StreamState.Offset = Offset
			StreamState.BytesToProcess = NumBytesToWrite
			StreamState.LastBlock = LastBlockForFile

			m_FileStream.Write(Buffer, Offset, NumBytesToWrite)
			If FlushStream AndAlso m_FileStream IsNot Nothing Then
				If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("Starting flush of stream.", True)
				' The flush must follow the write so the written block is included.
				Dim NeedsDiskFlush As Single = FileIOService.cFileIOService.NeedDiskFlush(m_FilePathInfo.DriveOrShare)
				If TypeOf (m_FileStream) Is FileStream Then
					' The flush reaches the disk only when the service reports a positive need for
					' it. Otherwise only the .NET buffers are flushed.
					DirectCast(m_FileStream, FileStream).Flush(NeedsDiskFlush > 0)
				ElseIf TypeOf (m_FileStream) Is MELRADEXBackupStream Then
					' A backup stream is not flushed. It waits in proportion instead, so a value
					' of 0.5 gives SleepHighRes(1500).
					MELRADEXCommon.SleepHighRes(NeedsDiskFlush * 3000.0)
				Else
					m_FileStream.Flush()
				End If
			End If

			' A False result from WaitOnIo ends with a False return. WaitOnIo has already logged
			' the failure.
			If WaitOnIo(False, StreamState, 0) = False Then Exit Function ' Error already logged.
			WriteBlockInternal = True
		Catch ex As Azure.Storage.StorageException
			If disposedValue Then
				Exit Function ' If the class is no longer valid then there is no need to process this error.
			Else
				MELRADEX_AssertErrAttach(ex)
				m_LastException = cMELRADEX.MELRADEXErr_LastException
				If AddAzureStorageExceptionData(ex, m_LastException) Then Throw m_LastException
				Throw
			End If
		Catch ex As Exception
			If disposedValue Then
				Exit Function ' If the class is no longer valid then there is no need to process this error.
			Else
				MELRADEX_AssertErrAttach(ex)
				m_LastException = cMELRADEX.MELRADEXErr_LastException
				Throw
			End If
		Finally
			cMELRADEX.MELRADEX_RoutinePop(FirstRoutineLine)
		End Try
	End Function
	Public Sub PrepareFtpForCopy(ResumeOffset As Int64, EmptySourceStream As Boolean)
		' This will convert the FTP client stream into a regular .net stream so that Robocopy services can treat it as a normal stream.
		' EmptySourceStream flag causes a zero byte stream to be pushed into the Robocopy services if the ftp client returned false during m_FileRequest.FileOpenSrc call earlier in the process.
		Dim FirstRoutineLine As Integer
		Try
			FirstRoutineLine = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".PrepareFtpForCopy", -2)

			' Valid only for FTP transfers. Any other transfer throws.
			If m_IsFtp = False Then Throw New Exception(MELRADEX_Msg(4940))

			' The empty MemoryStream with EOF set lets the copy run and end at once with zero
			' bytes.
			If EmptySourceStream Then
				m_FileStream = New IO.MemoryStream
				EOF = True
			Else
				m_FileStream = m_FtpClass.PrepareForCopy(ResumeOffset)
			End If
			cMELRADEX.cMELRADEXLog.InsertMsg($"Stream Type={m_FileStream.GetType.ToString}", True)
		Catch ex As Exception
			Throw
		Finally
			cMELRADEX.MELRADEX_RoutinePop(FirstRoutineLine)
		End Try
	End Sub
	''' <summary>
	''' Moves the read pointer to a new location.
	''' FileStarOrCurrentOrEnd
	''' </summary>
	''' <param name="FileOffset"></param>
	''' <param name="MoveMethod">Absolute to start of file, relative to current file position, absolute to end of file.</param>
	''' <returns>Returns True if successfull. On error returns False and action also recorded in LastError property.</returns>
	''' <remarks>Does not throw exceptions. Failures are recorded in LastError property.</remarks>
	Public Function SetFilePosition(FileOffset As Int64, MoveMethod As IO.SeekOrigin) As Boolean
		Dim FirstRoutineLine As Integer
		' This check runs before any logging or routine push, so a no-op move leaves no trace.
		If FileOffset = CurrentFilePosition Then Return True
		SetFilePosition = False

		Try
			If String.IsNullOrEmpty(TraceLogId) = False Then cMELRADEX.LogTaskId = TraceLogId ' Allow calling routine to override what TaskId messages are logged to.
			FirstRoutineLine = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".SetFilePosition", -2)

			If m_FileStream Is Nothing Then
				m_LastError = WinAPIs.APIErrors.ERROR_INVALID_FUNCTION
				Exit Function
			Else
				' When already at the requested absolute position, nothing is moved or counted.
				If MoveMethod = SeekOrigin.Begin AndAlso FileOffset = m_FileStream.Position Then Return True
			End If

			If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Changing FileOffset from {0:n0} to {1:n0}, MoveMethod={2}", CurrentFilePosition, FileOffset, MoveMethod.ToString), True)
			' Counted before CanSeek is checked, so failed attempts on non-seekable streams are
			' included.
			m_TotalRepositions += 1
			If m_FileStream.CanSeek Then
				' EOF is cleared before seeking elsewhere. Otherwise ReadBlock would keep taking
				' its end-of-file shortcut and return no data.
				If EOF AndAlso FileOffset <> m_FileStream.Position Then EOF = False
				m_FileStream.Seek(FileOffset, MoveMethod)
			Else
				' Non-seekable streams cannot be repositioned. This is reported through LastError
				' and LastException rather than thrown.
				m_LastError = WinAPIs.APIErrors.ERROR_INVALID_FUNCTION
				m_LastException = New MELRADEXException(cMELRADEX, Nothing, 0, "Stream does not support repositioning.", MELRADEXCommon.EventSeverity.Warning, MELRADEXCommon.EventCategory.File_IO)
				Exit Function
			End If
			Return True
		Catch ex As MELRADEXException
			m_LastException = ex
		Catch ex As Azure.Storage.StorageException
			If disposedValue Then
				Exit Function ' If the class is no longer valid then there is no need to process this error.
			Else
				MELRADEX_AssertErrAttach(ex)
				m_LastException = New MELRADEXException("Unexpected error. ", ex)
				AddAzureStorageExceptionData(ex, m_LastException)
			End If
		Catch ex As Exception
			MELRADEX_AssertErrAttach(ex)
			m_LastException = New MELRADEXException("Unexpected error.", ex)
		Finally
			cMELRADEX.MELRADEX_RoutinePop(FirstRoutineLine)
		End Try
	End Function
#End Region

End Class
