' Resolves, revalidates and watches a sync job's root path. FinishRootPathInit must run first: it
' binds the JobItem, expands placeholders and fills RootPathInfo, from which PathWithSubstitutions
' and IsFtp are taken. ReparsePath later refreshes that info from the file-IO service.
' ValidateRootPath checks the server, the volume and the directory, may create the root, waits for
' history purges, and either sets _HadValidConnection or hands the path to
' CurJobItem.InvalidatePath. CheckForVolumeChange compares the volume serial with the last one
' stored and, when it changes, clears file history and queues a full scan.
Option Explicit On
Option Infer On
Imports System.Reflection
Imports System.ComponentModel
Imports System.IO
Imports SPIComConfigLib
Imports SPIComServiceSetLib
Imports WelreRix
Imports SPIFileIOShared
Imports QuaroTo
Imports SPIStdBaseLib
Imports SPIStdBaseWLib
Imports SPIStdEnumLib
Imports SyncCommonLib
Imports SyncLicenseLib
Imports SyncObjSecurityLib
Imports SyncQMgrLib
Imports SyncSQLDBLib

Namespace SyncFilesRoot
Partial Friend Class RootPathItem
	Implements IDisposable



	''' <summary>
	''' The server argument may be Nothing for a local path. AltRootPath and BackupRootPath get the
	''' same placeholder expansion as the main path, and an empty value stays empty.
	''' </summary>
	Public Sub FinishRootPathInit(ByVal RelationItem As JobItem, ByVal AltRootPath As String, ByVal BackupRootPath As String, ByVal Server As SPIServerItem)
		Dim EnterLevel As Integer
		Try

			EnterLevel = cSPI.SPIEnter(ModuleName & ".FinishRootPathInit")
			' RelItem is set first because every later LogEvent call reads RelItem.RelationId.
			RelItem = RelationItem		'use our JobItem setter method

			' Expansion runs before any lookup, so the drive and percent-sign tests below see the
			' expanded text.
			_PathWithSubstitutions = ReplaceVariablesInPath(m_RootPathRow.Path)

			'Get the root path info and set it in our RootPathInfo object
			If Server IsNot Nothing Then
				RootPathInfo.NetType = Server.NetType
				RootPathInfo.SetServerName(Server.ServerName)
			End If
			' With no server, the lookup uses NetUnknown and the local computer name.
			Dim sNetType As Integer = SPIEnums.SPIPathNetTypes.NetUnknown
			Dim sServerName As String = MachineName.LocalMachine.ComputerName
			If Not Server Is Nothing Then
				sNetType = Server.NetType
				sServerName = Server.ServerName
			End If


			' The file-IO service is asked for path info when the expanded path has a drive letter
			' (for example "C:\Data" has ':' as its second character), still holds a '%' that
			' could not be expanded, or has no server. A UNC path with a known server takes the
			' Else branch and gets its info built locally, with no network call.
			If Mid(PathWithSubstitutions, 2, 1) = ":" OrElse InStr(_PathWithSubstitutions, "%") <> 0 OrElse Server Is Nothing Then

				If Validated Then
					Dim PrivilegesNeeded As SPIEnums.TokenPrivileges = 0
					Dim AgentReg1S As String = ""
					Dim AgentReg2S As String = ""

					If Server IsNot Nothing Then PrivilegesNeeded = Server.PrivilegesNeeded
					If AgentServer IsNot Nothing Then
						AgentReg1S = AgentServer.AgentReg1S
						AgentReg2S = AgentServer.AgentReg2S
					End If

					Dim ex As SPIException = Nothing
					' A failed lookup still returns here; the error comes back through ex, is
					' logged, and execution goes on to the empty-path fallback below.
					RootPathInfo = ComService.GetFilePathInfo(PathWithSubstitutions, True, True, False, 0,
												   sNetType, sServerName, PrivilegesNeeded, AgentReg1S, AgentReg2S, ex)
					If ex IsNot Nothing Then
						cSyncCommon.LogEvent(ex, ComService.DisplayName(), PathWithSubstitutions, False, 0, 0R, RelItem.RelationId, Nothing, RootPathId, 0, Me(False))
					End If

				End If
			Else ' If the computer is offline or any other issue, when was ok before ...
				If Validated Then
					RootPathInfo = New SPIPathInfo(PathWithSubstitutions, False, False, 0, False,
												   sNetType, "")
					If Not Server Is Nothing Then
						' For a DFS path, the server name read from the path itself is kept.
						If RootPathInfo.IsDFS = False Then
							RootPathInfo.SetServerName(Server.ServerName)
						End If
					End If
				End If
			End If

			' Reached when Validated is False or a lookup gave no result. The raw expanded path is
			' then used, so RootPathInfo is never left Nothing.
			If RootPathInfo Is Nothing OrElse Len(RootPathInfo.FullPath) = 0 Then
				'If the root path has a variable then we cannot do anything with it until
				'  we get the User account here, so we will set the PathInfo as the full path
				RootPathInfo = New SPIPathInfo(PathWithSubstitutions, False, False, 0, False,
											   sNetType, "")

			End If
			If cSPI.cSPILog.LogIsActive() Then cSPI.cSPILog.InsertMsg("RootPathInfo: " & RootPathInfo.ToString(), True)

			' From here on the working path is the resolved FullPath, not the text that was typed
			' in.
			_PathWithSubstitutions = RootPathInfo.FullPath
			IsFtp = RootPathInfo.IsFTP

			If Len(AltRootPath) = 0 Then
				_AltRootPath = ""
			Else
				_AltRootPath = ReplaceVariablesInPath(AltRootPath)
			End If
			If Len(BackupRootPath) = 0 Then
				_BackupRootPath = ""
			Else
				_BackupRootPath = ReplaceVariablesInPath(BackupRootPath)
			End If

			If IsFtp Then
				RootPathInfo.SetServerName(Mid(RootPathInfo.DriveOrShare(), 7)) 'Remove the \\FTP\ from the server name
			End If

			'Save our debug module name
			ModuleName = "RootPathItem{" & Me(False) & "}"

		Catch Ex As Exception
			SPI_AssertErrAttach(Ex)
		Finally
			cSPI.SPIExit(EnterLevel)
		End Try
	End Sub

	''' <summary>
	''' Strips any trailing backslash, then replaces the three built-in placeholders. %AgentName%
	''' uses the default case-sensitive compare, while %ClientComputer% and %ClientUser% match in
	''' any case. Environment variables are expanded last, and unknown %names% are left as they are.
	''' For example, "%clientuser%\Docs\" run as account U gives "U\Docs".
	''' </summary>
	Private Function ReplaceVariablesInPath(ByVal Path As String) As String

		Dim s As String

		s = cSPI.SPI_NoBackslashAtEnd(Path)
		s = Replace(s, "%AgentName%", ComService.ComServerName)
		s = Replace(s, "%ClientComputer%", MachineName.LocalMachine.ComputerName, compare:=CompareMethod.Text)
		s = Replace(s, "%ClientUser%", System.Environment.UserName, compare:=CompareMethod.Text)
		s = Environment.ExpandEnvironmentVariables(s)

		Return s

	End Function

	''' <summary>
	''' Refreshes RootPathInfo for a path that is already resolved. It does nothing when the file-IO
	''' link is down or the path is not validated.
	''' </summary>
	Public Sub ReparsePath()

		Dim EnterLevel As Integer
		Try
			EnterLevel = cSPI.SPIEnter(ModuleName & ".ReparsePath")

			If ComService.FileIOConnected = False Then Exit Sub
			If Validated = False Then Exit Sub

			Dim NetType As Integer = SPIEnums.SPIPathNetTypes.NetUnknown
			Dim ServerName As String = MachineName.LocalMachine.ComputerName
			If Not Server Is Nothing Then
				NetType = Server.NetType
				ServerName = Server.ServerName
			End If

			Dim PrivilegesNeeded As SPIEnums.TokenPrivileges = 0
			Dim AgentReg1S As String = ""
			Dim AgentReg2S As String = ""

			If Server IsNot Nothing Then PrivilegesNeeded = Server.PrivilegesNeeded
			If AgentServer IsNot Nothing Then
				AgentReg1S = AgentServer.AgentReg1S
				AgentReg2S = AgentServer.AgentReg2S
			End If

			Dim ex As SPIException = Nothing
			Dim NewRootInfo As SPIPathInfo = ComService.GetFilePathInfo(PathWithSubstitutions, True, True, False, 0,
														 NetType, ServerName, PrivilegesNeeded, AgentReg1S, AgentReg2S, ex)
			If ex IsNot Nothing Then
				cSyncCommon.LogEvent(ex, ComService.DisplayName(), PathWithSubstitutions, False, 0, 0R, RelItem.RelationId, Nothing, RootPathId, 0, Me(False))
			End If
			' A lookup failure keeps the previous RootPathInfo. On success, the working path
			' becomes the UNC form, whereas FinishRootPathInit uses FullPath.
			If Not NewRootInfo Is Nothing Then
				If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg("NewRootInfo: " & NewRootInfo.ToString, True)
				RootPathInfo = NewRootInfo
				_PathWithSubstitutions = RootPathInfo.UNCPath
				IsFtp = RootPathInfo.IsFTP
			End If

			'Save our debug module name
			ModuleName = "RootPathItem{" & Me(False) & "}"

		Catch Ex As Exception
			SPI_AssertErrAttach(Ex)
		Finally
			cSPI.SPIExit(EnterLevel)
		End Try
	End Sub

	''' <summary>
	''' Returns True only when every check passes. Any exception is logged as offline, and the
	''' Finally block invalidates the path in the job whenever Success is still False.
	''' </summary>
	Public Function ValidateRootPath(Optional ByVal IsReConnect As Boolean = False) As Boolean

		Dim EnterLevel As Integer
		Dim RetryCount As Integer
		Dim Success As Boolean = False

		Try
			EnterLevel = cSPI.SPIEnter(ModuleName & ".ValidateRootPath")
			InvalidateForConnectionLoss = False

			' For a void server, the event is logged only while file IO is connected. The GoTo
			' then leaves with Success False, so the Finally block still runs and invalidates the
			' path.
			If Server.ServerVoid = True Then
				'This path's server is void on our computer
				If ComService.FileIOConnected = True Then
					ReportedAsOffline = True
					cSPI.SPI_ErrClear()

					cSyncCommon.LogEvent(SPICommonEventSeverity.Info, SPICommonEventCategory.Timeout,
								 SPI_Msg(SM_RootPathObjects2438_AccessIsVoidedOnThisComputer), Nothing,
								 PathWithSubstitutions, False, ComServiceName, False, 0, 0, RelItem.RelationId, False, True, Nothing, RootPathId, 0, Me(False),
								 MFTEnums.AlertFilter_FilterTypes.ServerAccessNotAllowed)
				End If
				GoTo ExitFunction
			End If

			If ComService.FileIOConnected = False Then
				Throw New SPIException(cSPI, Nothing, 0, SPI_Msg(SM_RootPathObjects6686_CannotValidatePath), SPICommonEventSeverity.Information, SPICommonEventCategory.NetworkFile, "")
			End If
			' A path that was never validated, or missing volume info with error code 0, is
			' reported as path-not-found. Missing volume info with a nonzero code rethrows that
			' Win32 code, so the catch logs the path as not accessible.
			If Validated = False OrElse (Volume.HasVolumeInfo = False AndAlso Volume.VolumeInfoErrorCode = 0) Then
				'We will handle this error like we got the path not found error
				Throw New Win32Exception(ERROR_PATH_NOT_FOUND)
			ElseIf Volume.HasVolumeInfo = False Then
				'We were not able to get volume info for this path, this can mean server not connected
				Throw New Win32Exception(Volume.VolumeInfoErrorCode)
			End If

			' The volume is refreshed only when reconnecting, after the checks above have used the
			' cached volume info.
			If IsReConnect Then Volume.Refresh(True, Me)

			cSPI.cSPILog.InsertMsg("Root Path=" & Me(False) &
					   ", Volume=" & Volume.VolumeName &
					   ", FileSystemType=" & Volume.FileSystemType &
					   ", Server=" & Server.ServerName &
					   ", PlatformId=" & Server.PlatformId &
					   ", Provider=" & Server.Provider &
					   ", NetType=" & Server.NetType.ToString, True, True)

			'Validate that the root path is pointing to a real, physical path
			RetryCount = 0
			' The root is created only when CreateRoot is set and the volume's drive path exists.
			' Otherwise a missing root throws DirectoryNotFoundException.
			If DirExists(cSPI.SPI_BackslashAtEnd(PathWithSubstitutions)) = False Then
				'Path does not exist.  See if we need to build it
				If CreateRoot AndAlso DirExists(Volume.DrivePath) = True Then
					Dim CrFldrTask As New FileTaskRequest(ActionItemCodes.CodeRetrieveFileInfos)
					CrFldrTask.RequestId = Guid.NewGuid
					CrFldrTask.FileAction = FileTaskRequest.ActionRequests.MkDir
					CrFldrTask.ComServiceAccessName = ComService.AccessName
					CrFldrTask.ComServerName = ComService.ComServerName
					CrFldrTask.Subfolder = ""
					CrFldrTask.IsFolder = True
					With CrFldrTask.ActionPaths(0)
						.ActionResult = ActionPath.ActionResults.MkDirPending
						.ComServiceAccessName = ComService.AccessName
						.ComServerName = ComService.ComServerName
						.IsFTP = IsFtp
						If UseChangeJournal Then .Flags = .Flags Or ActionPath.ActionPathFlags.UseChangeJournal_GetFileInfo
						If Flags And FTPFlags.UseEPSV Then .Flags = .Flags Or ActionPath.ActionPathFlags.UseEPSV
						.FtpProperties = FTPInfo
						.FileName = PathWithSubstitutions
						.SuperOpenParams = Nothing
						.RequiredPrivileges = Server.PrivilegesNeeded
						.ServerName = Server.ServerName
						If AgentServer IsNot Nothing Then
							.AgentReg1 = AgentServer.AgentReg1S
							.AgentReg2 = AgentServer.AgentReg2S
						End If
						.PathUserId = PathUserId
						.PathPassword = PathPassword
					End With

					' The MkDir request goes through the file-IO service with Integer.MaxValue as
					' its last argument. Errors come back either as ex or as exData, and both are
					' rethrown before the result code is checked.
					CrFldrTask = ComService.FileIOFileTaskRequest(CrFldrTask, True, Integer.MaxValue)
					If Not CrFldrTask.ex Is Nothing Then Throw CrFldrTask.ex
					If Not CrFldrTask.exData Is Nothing Then Throw CrFldrTask.exData.CreateSPIException(cSPI)

					' Any result other than MkDirOk counts as failure, including a result still
					' left as MkDirPending.
					If CrFldrTask.ActionPaths(0).ActionResult <> ActionPath.ActionResults.MkDirOk Then
						Throw New ApplicationException(SPI_Msg(SM_RootPathObject4461_CannotCreateRootPath), cSPI.SPIErr_LastException)
					End If

					cSyncCommon.LogEvent(SPICommonEventSeverity.Trace, SPICommonEventCategory.InitialInfo,
							 SPI_Msg(SM_RootPathObject524_CreateNewRootPath), Nothing,
							 PathWithSubstitutions, False, ComService.DisplayName(), False, 0, 0, RelItem.RelationId, False, True, Nothing, RootPathId, 0, "", MFTEnums.AlertFilter_FilterTypes.Unknown)

					' A new root has no files yet, so OrigModDate is zeroed across the whole
					' relation's file history. The ModifiedDateZeroed flag is set only on the
					' in-memory row here.
					Using TableLock As New SPIMutexWait(g_LockFileTables)
						Using dbContext As SureSyncEntities = cSyncDBAccess.CreateDBContext()
							cSyncDBAccess.ExecuteSqlCommand(dbContext, "UPDATE FileHistories SET OrigModDate = @P0, OrigAttr = 0 WHERE RelationId=@P1 ", DBDateZero, CurJobItem.RelationId)
							m_RootPathRow.Flags = m_RootPathRow.Flags Or RootPathFlags.ModifiedDateZeroed
						End Using
					End Using
				Else
					Throw New DirectoryNotFoundException(SPI_Msg(SM_RootPathObjects4462_RootPathDoesNotExist))
				End If
			End If

			'See if we can get the licenses needed for this path
			If VerifyLicenses() = False Then GoTo ExitFunction

			'The root path must be local to this server!
			If StrComp(Server.ServerName, MachineName.LocalMachine.ComputerName, CompareMethod.Text) = 0 Then
				RelItem.LicServerFlags = RelationServerLicFlags.LocalServerLicOK
			End If

			' Waits until no HistPurgeNeeded row for this root remains. Each pass starts the
			' background deletes and sleeps 5 seconds. A job cancel also ends the wait, and
			' validation still goes on afterward.
			While Not IsJobCanceling(SureSyncEnums.SyncStsTypes.SyncFilesCanceling)

				Using dbContext As SureSyncEntities = cSyncDBAccess.CreateDBContext(IsolationLevel.ReadCommitted)
					If WelreRix.EntityHelper.ExecuteLinqQuery(Of Boolean)(
						Function() dbContext.HistPurgeNeeded(g_ProgId).Any(Function(hp) hp.RootPathId = RootPathId), "HistPurgeNeeded") = True Then
						cSyncDBAccess.StartBackgroundDeletes()
						System.Threading.Thread.Sleep(5000)
					Else
						If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg("HistPurgeNeeded=False", True)
						Exit While
					End If
				End Using
			End While

			If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg($"cSyncCommon.SyncStatus={cSyncCommon.SyncStatus}", True)
			RetryCount = 0
			Success = True
			'------------------------------------------------------------------------------------------------------
			'Root path is now validated, so if any error alerts exists for this root path then remove it now
			'------------------------------------------------------------------------------------------------------
			' Alerts name a root by its number in the relation (the model's Integer root ids).
			cSyncCommon.cAlertMessage.VerifiedRootOnline(RelItem.RelationId, RootNumber)

		Catch Ex As Exception
			' Both branches mark the path offline; a reconnect attempt differs only in its message
			' and its alert filter.
			SPI_AssertErrAttach(Ex)

			RetryCount += 1
			If IsReConnect = True Then
				ReportedAsOffline = True
				cSyncCommon.LogEvent(SPICommonEventSeverity.Info, SPICommonEventCategory.ReconnectFailed,
							 SPI_Msg(SM_RootPathObj1618_ReconnectFailedKeepTrying), Nothing,
							 PathWithSubstitutions, False, ComServiceName, False, 0, 0, RelItem.RelationId, False, True, Nothing, RootPathId, 0, Me(False),
							 MFTEnums.AlertFilter_FilterTypes.ReconnectFailed)
			Else
				ReportedAsOffline = True
				cSyncCommon.LogEvent(SPICommonEventSeverity.Info, SPICommonEventCategory.Timeout,
							 SPI_Msg(SM_RootPathObj6154_NotAccessibleSkipping), Nothing,
							 PathWithSubstitutions, False, ComServiceName, False, 0, 0, RelItem.RelationId, False, True, Nothing, RootPathId, 0, Me(False),
							 MFTEnums.AlertFilter_FilterTypes.ServerNotOnline)
			End If

		Finally
			' Success is set only at the end of the Try, so early GoTo exits and exceptions both
			' reach InvalidatePath.
			If Success = True Then
				_HadValidConnection = True
			Else
				CurJobItem.InvalidatePath(Me)
			End If

			cSPI.SPIExit(EnterLevel)

		End Try
ExitFunction:
		Return Success

	End Function

	''' <summary>
	''' Unlike the other methods here, errors are rethrown after being attached, so the caller sees
	''' the failure.
	''' </summary>
	Friend Sub CheckForVolumeChange()

		Dim EnterLevel As Integer

		Try
			EnterLevel = cSPI.SPIEnter(ModuleName & "." & MethodBase.GetCurrentMethod().Name)

			' A serial of 0 is treated as unknown. For example, stored 0x1234 and current 0x5678
			' trigger handling, but stored 0 only records the new serial below.
			If LastVolumeSerial <> 0 AndAlso Volume.SerialNumber <> 0 AndAlso
			   Volume.SerialNumber <> LastVolumeSerial Then

				If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg($"Replaced volume ""{LastVolumeName}"", serial 0x{LastVolumeSerial:x}, with ""{Volume.VolumeName}"", serial 0x{Volume.SerialNumber:x}. ", True)

				' With a multi-way rule, the relation's history is zeroed, the flag is saved to
				' the RootPaths row, a warning is logged and a full scan is queued. Otherwise a
				' scan is queued unless this root uses the change journal and the relation does
				' not.
				If RelItem.HasMultiWayRule Then
					Using TableLock As New SPIMutexWait(g_LockFileTables)
						Using dbContext As SureSyncEntities = cSyncDBAccess.CreateDBContext()

							'Purge all files from the sync history that are currently in this Root Paths history
							cSyncDBAccess.ExecuteSqlCommand(dbContext, "UPDATE FileHistories SET OrigModDate = @P0, OrigAttr = 0 WHERE RelationId=@P1 ",
							   DBDateZero, CurJobItem.RelationId)

							m_RootPathRow.Flags = m_RootPathRow.Flags Or RootPathFlags.ModifiedDateZeroed
							cSyncDBAccess.ExecuteSqlCommand(dbContext, "UPDATE RootPaths Set Flags=@P0 WHERE (RootPaths.RelationId = @P1 AND RootPathId = @P2)",
														CInt(Flags), RelItem.RelationId, RootPathId)
						End Using
					End Using
					cSPI.SPI_ErrClear()
					cSyncCommon.LogEvent(SPICommonEventSeverity.Warning, SPICommonEventCategory.OfflineMode,
									 $"You have replaced volume ""{LastVolumeName}"", serial 0x{LastVolumeSerial:x}, with ""{Volume.VolumeName}"", serial 0x{Volume.SerialNumber:x}. " + vbCrLf & vbCrLf &
									 $"The Root Path '{PathWithSubstitutions}' must be treated as a new root path. " &
									 "All file history has been purged and a full has been triggered. ",
									 Nothing, PathWithSubstitutions, False, ComServiceName, False, 0, 0, RelItem.RelationId, False, True, Nothing, RootPathId, 0, Me(False),
									 MFTEnums.AlertFilter_FilterTypes.DiffVolNeedResolve)

					ScanManager.GenerateNeededFullScan(RelItem, ScanReasons.ChangeOnCloudAccess)
				ElseIf RelItem.UseChangeJournal OrElse UseChangeJournal = False Then
					ScanManager.GenerateNeededFullScan(RelItem, ScanReasons.ChangeOnCloudAccess)
				End If
			End If

			' Runs on any serial or name difference, including the first sighting, so the stored
			' values track the current volume even when no scan was triggered.
			If LastVolumeSerial <> Volume.SerialNumber OrElse LastVolumeName <> Volume.VolumeName Then
				LastVolumeSerial = Volume.SerialNumber
				LastVolumeName = Volume.VolumeName
				Using TableLock As New SPIMutexWait(cSyncCommon.LockTables)
					Using dbContext As SureSyncEntities = cSyncDBAccess.CreateDBContext()
						cSyncDBAccess.ExecuteSqlCommand(dbContext, "UPDATE RootPaths Set LastVolumeSerial=@P0, LastVolumeName=@P1 WHERE (RootPaths.RelationId = @P2 AND RootPathId = @P3)",
														LastVolumeSerial, LastVolumeName, RelItem.RelationId, RootPathId)
					End Using
				End Using
			End If

		Catch Ex As Exception
			SPI_AssertErrAttach(Ex)
			Throw

		Finally
			cSPI.SPIExit(EnterLevel)

		End Try

	End Sub


End Class	'RootPathItem
End Namespace
