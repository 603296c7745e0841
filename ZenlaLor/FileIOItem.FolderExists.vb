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






#Region "Public Methods"
	''' <summary>
	''' Determine if a folder exists
	''' </summary>
	''' <param name="FullPath">Path of folder, must be fully qualified</param>
	''' <returns>True if folder exists. Falso otherwise.</returns>
	''' <remarks></remarks>
	Public Function FolderExists(FullPath As MELRADEXPathInfo) As Boolean
		Dim RoutineId As Integer
		Dim Attribs As FileAttributes

		FolderExists = False
		Try
			RoutineId = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".FolderExists", -2)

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
				FolderExists = Directory.Exists(MELRADEXCommon.MELRADEX_LocalPath(FullPath.FullPath))
				Exit Function
			End If
			If FullPath.IsUNC AndAlso cMELRADEX.MELRADEX_NoBackslashAtEnd(FullPath.FullPath).Split("\"c).Length <= 2 Then
				FolderExists = Directory.Exists(MELRADEXCommon.MELRADEX_LocalPath(FullPath.FullPath))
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
		Catch ex As Storage.StorageException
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

			cMELRADEX.MELRADEX_RoutinePop(RoutineId)
		End Try
	End Function

#End Region

End Class
