' Partial RootPathItem members that run file work for one root path: finding the next entry,
' deleting and probing files, loading FTP settings, resolving a SQL database, disabling a folder's
' scan, logging and thinning archive versions. File actions are built as one-path FileTaskRequests
' and sent through ComService.FileIOFileTaskRequest. Errors mostly travel through the per-thread
' cSPI.MELRADEX_ThreadException rather than exceptions, so DeleteFile returns False and callers
' then read ErrNumber. The archive methods share ArchiveVersionInfo, CacheEventDate and
' CurJobItem.SubDir with the rest of the class. Most methods bracket their work with a
' SPIEnter/SPIExit trace pair.
Imports System.Reflection

Imports SPIStdEnumLib

Imports Microsoft.Win32
Imports System.Runtime.InteropServices


Imports System.IO


Namespace SyncFilesRoot
Partial Friend Class RootPathItem
	Implements IDisposable
	
#Region "Data members"
#End Region
#Region "Methods"
	''' <summary>
	''' Returns the next enumerated element from FindNextElement, or Nothing when a recoverable
	''' error ends the enumeration. AllowNewFindData is passed through unchanged.
	''' </summary>
	Private Function NextFile(ByVal AllowNewFindData As Boolean) As SPIFindDataMember
		Dim EnterId As Integer
		Dim NextElement As SPIFindDataMember = Nothing
		
		Try
			EnterId = cSPI.SPIEnter(ModuleName & ".NextFile", 0)
			NextElement = FindNextElement(AllowNewFindData)
		Catch ex As Exception
			' Attaches the caught exception to the thread's error state, so the Select below can
			' branch on MELRADEXErr_Number.
			cSPI.SPI_ErrAttach(0, "", False, -1, False, 0, 0, ex, "")
			' Keeps a copy of the error so that CloseFindHandle, which runs next, cannot replace
			' the error that is tested below.
			Dim PrimaryException As SPIException = cSPI.MELRADEX_ThreadException.Clone()
			CloseFindHandle()
			' Every branch leaves on its first pass: Exit Try, Throw, or the loop condition
			' failing for -12003. The loop therefore never runs a second time.
			Do
				'* Handle all recoverable errors
				cSPI.MELRADEX_ThreadException = PrimaryException
				' Code -12003 falls through the loop and reaches SPI_ErrRaise. Code -18 clears the
				' error and returns Nothing. Codes -21, -3 and -2 return Nothing with the error
				' still set. Any other code rethrows the original exception.
				Select Case cSPI.MELRADEXErr_Number
					Case -12003
						'* File not found 
					Case -18
						'* Access denied
						cSPI.SPI_ErrClear()
						Exit Try
					Case -21
						'* Path not unique
						SPI_ApiRaise(-cSPI.MELRADEXErr_Number, "", SPI_Msg(391, m_CurSearchDrive), True)
						Exit Try
					Case -3, -2
						'* Floppy disk not in drive; bad sector, General network error
						Exit Try
					Case Else
						'* Unrecoverable error
						Throw
				End Select
			Loop While cSPI.MELRADEXErr_Number <> -12003
			' Only code -12003 gets here, so the file-not-found error is raised again to the
			' caller.
			cSPI.SPI_ErrRaise()
		Finally
			cSPI.SPIExit(EnterId)
		End Try
		
		Return NextElement
	End Function
	
	''' <summary>
	''' Deletes one file under PathWithSubstitutions plus SubFolderPath, using a remote file task.
	''' It returns True only when the single action path reports success. On a False result, the
	''' reason stays in cSPI's thread error, which DeleteNoRuleArchiveFiles inspects.
	''' </summary>
	Private Function DeleteFile(ByVal SubFolderPath As String, ByVal FileName As String, Optional ByVal SuperOpenParms As SPIFileRequest2 = Nothing) As Boolean
		Dim EnterId As Integer
		Try
			EnterId = cSPI.SPIEnter(ModuleName & "." & MethodInfo.GetCurrentMethod.Name, SPIBase.EnterExitTraceLevels.SPI_EnterAndExitAtTraceLevel_Low)
			
			Dim DeleteReq As SPIFileIOShared.FileTaskRequest = Nothing
			
			' One action path, so ActionPaths(0) below is the only slot that gets filled and read.
			DeleteReq = New SPIFileIOShared.FileTaskRequest(1)
			
			DeleteReq.RequestId = Guid.NewGuid
			DeleteReq.FileAction = SPIFileIOShared.FileTaskRequest.ActionRequests.SPI_FileAction_Delete
			DeleteReq.ComServiceAccessName = ComService.AccessName
			DeleteReq.ComServerName = ComService.ComServerName
			DeleteReq.Subfolder = SubFolderPath
			
			With DeleteReq.ActionPaths(0)
				.ActionResult = SPIFileIOShared.ActionPath.ActionResults.SPI_ActionResult_None
				.ComServiceAccessName = ComService.AccessName
				.ComServerName = ComService.ComServerName
				.RootPath = PathWithSubstitutions
				.FileName = FileName
				If UseChangeJournal Then
					.Flags = .Flags Or SPIFileIOShared.ActionPath.ActionPathFlags.SPI_FileAction_UseChangeJournal
				End If
				.IsFTP = IsFtp
				.FtpProperties = FTPInfo
				.RequiredPrivileges = Server.PrivilegesNeeded
				.ServerName = Server.ServerName
				.AgentReg1 = AgentServer.AgentReg1S
				.AgentReg2 = AgentServer.AgentReg2S
				.PathUserId = PathUserId
				.PathPassword = PathPassword
				.SuperOpenParams = SuperOpenParms
			End With
			' Sends the request with the True flag and the Integer.MaxValue argument. The returned
			' object replaces the local request, so the result fields below come from the reply.
			DeleteReq = ComService.FileIOFileTaskRequest(DeleteReq, True, Integer.MaxValue)
			
			' Failures of the request as a whole are thrown into the Catch, which notifies and
			' leaves the result False.
			If Not DeleteReq.ex Is Nothing Then
				Throw DeleteReq.ex
			ElseIf DeleteReq.exData IsNot Nothing Then 
				Throw DeleteReq.exData.CreateSPIException(cSPI)
			End If
			
			With DeleteReq.ActionPaths(0)
				' A per-path failure is not thrown. Its exception is rebuilt from ResultExData
				' when only serialized data came back. When there is neither, the thread error is
				' cleared so that no stale error gets attached.
				If .ActionResult <> SPIFileIOShared.ActionPath.ActionResults.SPI_ActionResult_Success Then
					If .ResultEx Is Nothing AndAlso .ResultExData IsNot Nothing Then
						.ResultEx = .ResultExData.CreateSPIException(cSPI)
					ElseIf .ResultEx Is Nothing Then
						cSPI.SPI_ErrClear()
					End If
					cSPI.SPI_ErrAttach(0, "Unable to delete file. ", False, -1, False, SPIBase.EventSeverity.SpiEvent_Error, SPIEnums.SyncEventCategory.SPISyncEventCat_Delete_file, .ResultEx, "")
					' Leaves with the function still False and the delete error attached, so
					' callers can check ErrNumber.
					Exit Try
				End If
			End With
			
			DeleteFile = True
		Catch ex As Exception
			SPI_AssertNotify(ex, "", "")
		Finally
			cSPI.SPIExit(EnterId)
		End Try
	End Function
	
	''' <summary>
	''' Checks whether SubDirAndFileName exists under this root by sending a Browse task for one
	''' path. A successful action result means the file exists. For example, "Dir\a.txt" is split
	''' into Subfolder "Dir\" and FileName "a.txt" by the two cSPI path helpers.
	''' </summary>
	Public Function FileExists(ByVal SubDirAndFileName As String) As Boolean
		Dim EnterId As Integer
		Dim FileFindRequest As SPIFileIOShared.FileTaskRequest
		
		Try
			EnterId = cSPI.SPIEnter(ModuleName & ".FileExists", SPIBase.EnterExitTraceLevels.SPI_EnterAndExitAtTraceLevel_Low)
			
			FileFindRequest = New SPIFileIOShared.FileTaskRequest(1)
			FileFindRequest.RequestId = Guid.NewGuid
			FileFindRequest.FileAction = SPIFileIOShared.FileTaskRequest.ActionRequests.SPI_FileAction_Browse
			FileFindRequest.ComServiceAccessName = ComService.AccessName
			FileFindRequest.ComServerName = ComService.ComServerName
			FileFindRequest.Subfolder = cSPI.SPI_GetDirFromPath(SubDirAndFileName, True)
			
			With FileFindRequest.ActionPaths(0)
				.ActionResult = SPIFileIOShared.ActionPath.ActionResults.SPI_ActionResult_None
				.ComServiceAccessName = ComService.AccessName
				.ComServerName = ComService.ComServerName
				.RootPath = PathWithSubstitutions
				.FileName = cSPI.SPI_GetFileFromPath(SubDirAndFileName)
				If UseChangeJournal Then .Flags = .Flags Or SPIFileIOShared.ActionPath.ActionPathFlags.SPI_FileAction_UseChangeJournal
				' Adds the multi-instance action flag only when the root path's own flags carry
				' RootPathFlagIsMultiInstance.
				If Flags And SureSyncEnums.RootPathFlags.RootPathFlagIsMultiInstance Then .Flags = .Flags Or SPIFileIOShared.ActionPath.ActionPathFlags.SPI_FileAction_IsMultiInstance
				.IsFTP = IsFtp
				.FtpProperties = FTPInfo
				.RequiredPrivileges = Server.PrivilegesNeeded
				.ServerName = Server.ServerName
				.AgentReg1 = AgentServer.AgentReg1S
				.AgentReg2 = AgentServer.AgentReg2S
				.PathUserId = PathUserId
				.PathPassword = PathPassword
			End With
			
			
			FileFindRequest = ComService.FileIOFileTaskRequest(FileFindRequest, True, Integer.MaxValue)
			
			If Not (FileFindRequest.ex Is Nothing) Then
				Throw FileFindRequest.ex
			ElseIf FileFindRequest.exData IsNot Nothing Then 
				Throw FileFindRequest.exData.CreateSPIException(cSPI)
			End If
			
			
			If cSPI.cSPILog.LogIsActive Then
				cSPI.cSPILog.InsertMsg(FileFindRequest.ActionPaths(0).ToString, True, True)
			End If
			
			' Any result other than success, including a missing file, leaves the function False
			' without logging an event.
			If FileFindRequest.ActionPaths(0).ActionResult = SPIFileIOShared.ActionPath.ActionResults.SPI_ActionResult_Success Then
				FileExists = True
				If cSPI.cSPILog.LogIsActive Then
					cSPI.cSPILog.InsertMsg("FileExists=" & FileExists & ", Path=" & ComService.DisplayName(True) & SubDirAndFileName, True, True)
				End If
			End If
		Catch ex As Exception
			' A transport or service failure is logged as a problem-file event, and the whole path
			' is invalidated through RelItem. The function still returns False, so callers cannot
			' tell this case from a missing file.
			SPI_AssertErrAttach(ex, "", "")
			cSyncCommon.LogEvent(SPIBase.EventSeverity.SpiEvent_Error, SPIEnums.SyncEventCategory.SPISyncEventCat_SourceData_file, SPI_Msg(4465), Nothing, PathWithSubstitutions & SubDirAndFileName, False, ComServiceName, False, 0, 0, RelItem.RelationId, False, True, Nothing, RootPathId, CurJobItem.CurrentNodeItem.FolderId, Me(False) & SubDirAndFileName, MFTEnums.AlertFilter_FilterTypes.SPIAlertFilter_AlertType_ProblemFiles)
			RelItem.InvalidatePath(Me, True)
		Finally
			cSPI.SPIExit(EnterId)
		End Try
	End Function
	
	Public Function SetFileAttributes(ByVal FileName As String, ByVal FileAttrs As WinAPIs.FileAttributes, Optional ByVal comService As SPIComServiceSetLib.ComServiceItem = Nothing, Optional ByVal CanSetCompression As Boolean = False) As Boolean
	End Function

	''' <summary>
	''' Rebuilds FTPInfo from the FTP profile in the database, under the shared LockTables mutex. A
	''' nonzero FtpProfileId must match a row. A zero id falls back to the profile named
	''' ftpProfileNameDefault and, failing that, to bare host and credential values.
	''' </summary>
	Public Sub LoadFTPProfile()
		Dim EnterId As Integer
		Try
			EnterId = cSPI.SPIEnter(ModuleName & ".LoadFTPProfile", SPIBase.EnterExitTraceLevels.SPI_EnterAndExitAtTraceLevel_Low)
			' The mutex is released in Finally, so every path through this method, including the
			' rethrow, gives it back.
			cSyncCommon.LockTables.WaitOne()
			' A fresh instance is created on each call, so no values from an earlier profile
			' survive a reload.
			FTPInfo = New SPIFtpProperties
			
			Using DBContext As SyncSQLDBLib.SureSyncEntities = cSyncDBAccess.CreateDBContext(IsolationLevel.ReadCommitted, 0, False)
				Dim FTPProfile As SyncSQLDBLib.FtpProfile = Nothing
				If FtpProfileId Then
					FTPProfile = WelreRix.EntityHelper.ExecuteLinqQuery(Function() LinqFirst((From p In DBContext.FtpProfiles Where p.FtpProfileID = FtpProfileId)), "FTPProfilesRow")
					' An explicit profile id that matches no row is fatal. The Catch below
					' rethrows it after notifying.
					If FTPProfile Is Nothing Then Throw New Exception(SPI_Msg(3464))
				Else
					FTPProfile = WelreRix.EntityHelper.ExecuteLinqQuery(Function() LinqFirst((From p In DBContext.FtpProfiles Where p.ProfileName = ftpProfileNameDefault)), "FTPProfilesRow")
					If FTPProfile Is Nothing Then
						cSPI.cSPILog.InsertMsg("Default FTP Profile not found. Will use a default. ", True, True)
						' Without a default profile, only host, credentials and path mode are set.
						' Every other FTP setting keeps its value from the new SPIFtpProperties.
						With FTPInfo
							.HostName = Server.ServerName
							.UserName = PathUserId
							.UserPassword = PathPassword
							.FtpPathIsAbsolute = FtpPathIsAbsolute
						End With
					End If
				End If
				If FTPProfile IsNot Nothing Then
					With FTPInfo
						' The cipher-suite mask is chosen from profile flag bits first and from
						' TlsCipherSuites second. For example, Flags=2 gives 2 And 6 = 2, so the
						' narrow mask is replaced by the full mask because 2 And 2 is nonzero.
						' Flags=4 keeps the narrow mask. Flags=0 with TlsCipherSuites =
						' Integer.MaxValue selects the full mask.
						If (FTPProfile.Flags And 6) <> 0 Then
							.AllowedTlsCipherSuites = &HC1F3CC32B000000L
							If (FTPProfile.Flags And 2) <> 0 Then
								.AllowedTlsCipherSuites = &HC1FFFFFFFFFFFFFL
							End If
						ElseIf FTPProfile.TlsCipherSuites = Integer.MaxValue Then
							.AllowedTlsCipherSuites = &HC1FFFFFFFFFFFFFL
						Else
							.AllowedTlsCipherSuites = &HC1F3CC32B000000L
						End If
						.AllowedTlsProtocols = FTPProfile.TlsProtocols
						.FtpConnectionType = FTPProfile.ConnectionType
						.FtpSecurityType = FTPProfile.FtpSecurity

						.IgnoreCertificateErrors = CBool(FTPProfile.Flags And SyncSQLDBLib.FTPProfileFlags.FTP_IgnoreCertificateErrors)
						' The host is the server's agent access name when one is set, and
						' otherwise the server name.
						.HostName = Server.AgentAccessName
						If String.IsNullOrEmpty(.HostName) Then
							'* Default to hostname
							.HostName = Server.ServerName
						End If
						.PortNumber = FTPProfile.Port
						.ProxyBypass = FTPProfile.ProxyBypass
						.ProxyHostName = FTPProfile.ProxyName
						.ProxyPassword = FTPProfile.ProxyPassword
						.ProxyPortNumber = FTPProfile.ProxyPort
						.ProxyType = FTPProfile.ProxyType
						.ProxyUserName = FTPProfile.ProxyUserName
						.UseClearChannelCmds = FTPProfile.UseClearCommandChannel
						.UsePassive = FTPProfile.Passive
						' Credentials and path mode always come from this root path, not from the
						' profile.
						.UserName = PathUserId
						.UserPassword = PathPassword
						.FtpPathIsAbsolute = FtpPathIsAbsolute
						.Flags = FTPProfile.Flags
						.TargetTransferRate = FTPProfile.CongestionControlStrategy
					End With
				End If
			End Using
			
		Catch Ex As Exception
			Globals.AssertDebugNotify(Ex, "", ComService.DisplayName(False), PathWithSubstitutions, True, MsgBoxStyle.OkOnly)
			Throw
		Finally
			cSPI.SPIExit(EnterId)
			' Runs after SPIExit, so the trace exit is recorded while the table lock is still
			' held.
			cSyncCommon.LockTables.ReleaseMutex()
		End Try
	End Sub
	
	''' <summary>
	''' Resolves SqlDatabase for this root by asking the remote service to enumerate SQL databases
	''' on SqlServerName, filtered by SqlDbName. An empty server name clears SqlDatabase. A failed
	''' connection or enumeration leaves it unchanged and only logs, and so does an empty result.
	''' </summary>
	Public Sub GetSQLDatabase()
		Dim EnterId As Integer
		Try
			EnterId = cSPI.SPIEnter(ModuleName & ".GetSQLDatabase", SPIBase.EnterExitTraceLevels.SPI_EnterAndExitAtTraceLevel_Low)
			
			If String.IsNullOrEmpty(SqlServerName) Then
				SqlDatabase = Nothing
				Exit Try
			End If
			'* Connect to server

            Dim Browse As New SPIFileIOShared.BrowseRequest
            With Browse
                .RequestId = Guid.NewGuid
                .AgentReg1 = AgentServer.AgentReg1
                .AgentReg2 = AgentServer.AgentReg2
                .NumberToReturn = 20
                .Flags = SPIFileIOShared.BrowseRequest.BrowseFlags.SPI_browseFlag_None
                ' For database-only authentication the root path's user and password travel in the
                ' SQL fields. Otherwise no SQL credentials are sent.
                If SqlAuthorizationType = SPIEnums.SQL_DBAuthenticationCodes.SPISQLDBAuthentication_DBOnly Then
                    .Flags = SPIFileIOShared.BrowseRequest.BrowseFlags.SPI_browseFlag_SqlDBOnly
                    .SQLReg1 = PathUserId
                    .SQLReg2 = PathPassword
                End If
                .RequestType = SPIFileIOShared.BrowseRequest.RequestTypes.SPI_drpDown_SQLDatabase
                .SQLServer = SqlServerName
                .Path = SqlDbName
            End With

			Dim ConnException As SPIException = Nothing
			' ConnException is filled by the call on failure and is used only for the log message.
			If Not ComService.FileIOConnectToService(ConnException) Then
                If cSPI.cSPILog.LogIsActive Then
                    cSPI.cSPILog.InsertMsg(String.Format("Error connecting to service on {0}" & vbCrLf & "{1}", ComService.AccessName, ConnException), True, True)
                End If
				Exit Try
			End If
			'* Sql
			ComService.FileIOBrowse(Browse)
			
			If Browse.ExceptionData IsNot Nothing Then
                If cSPI.cSPILog.LogIsActive Then
                    cSPI.cSPILog.InsertMsg(String.Format("Error enumerating SQL database - {0}", Browse.ExceptionData), True, True)
                End If
				Exit Try
			ElseIf CType(Browse.EnumeratedObjects, Object()) IsNot Nothing AndAlso CType(Browse.EnumeratedObjects, Object()).Count Then 
				SqlDatabase = CType(CType(Browse.EnumeratedObjects, Object())(0), SPISqlDatabase)
                If cSPI.cSPILog.LogIsActive Then
                    cSPI.cSPILog.InsertMsg(String.Format("Root={0}", Me(False)) & Environment.NewLine & SqlDatabase.ToString, True, True)
                End If
			End If
			
			' Reuses the same request, so its RequestId, credentials, server and Path carry over
			' to the database-object enumeration.
			Browse.RequestType = SPIFileIOShared.BrowseRequest.RequestTypes.SPI_drpDown_SqlDbObjects
			ComService.FileIOBrowse(Browse)
			
		Catch Ex As Exception
			SPI_AssertNotify(Ex, "", "")
		Finally
			cSPI.SPIExit(EnterId)
		End Try
	End Sub
	
	
	''' <summary>
	''' Logs that a folder could not be scanned and stops descent below the current job subfolder.
	''' The subfolder is recorded in NoScanSubDir, the folder's cache entry is marked as skipped
	''' with an error, and FoldersSkipped is counted. Exceptions are swallowed after a debug
	''' notification.
	''' </summary>
	Private Sub DisableDirectoryScanThisLevel(ByVal LogError As Boolean, ByVal FileSpec As String, ByVal TriggerRequest As SPIFileIOShared.FileTaskRequest)
		Dim EvtSeverity As SPIBase.EventSeverity
		Dim EnterId As Integer
		Try
			EnterId = cSPI.SPIEnter(ModuleName & ".DisableDirectoryScanThisLevel", SPIBase.EnterExitTraceLevels.SPI_EnterAndExitAtTraceLevel_Low)
			If LogError Then
				EvtSeverity = SPIBase.EventSeverity.SpiEvent_Error
				' For CyreFX sync objects an error is reported as information while fewer than 10
				' file retries have been attempted. It is logged as an error from the tenth retry
				' on.
				If SyncObjType = SPIEnums.SyncObjectTypes.SPISyncObjType_CyreFX Then
					If TriggerRequest.FileRetriesAttempted < 10 Then EvtSeverity = SPIBase.EventSeverity.SpiEvent_Information
				End If
			Else
				EvtSeverity = SPIBase.EventSeverity.SpiEvent_Information
			End If
			
			' The folder id falls back to 0 when there is no current job or node, so this call is
			' safe on either of them being Nothing.
			cSyncCommon.LogEvent(EvtSeverity, SPIEnums.SyncEventCategory.SPISyncEventCat_SourceData_Folder, SPI_Msg(557), Nothing, PathFromRoot(False, True, False, False, 0, 0), True, ComServiceName, True, 0, 0, RelItem.RelationId, False, True, Nothing, RootPathId, If(CurJobItem IsNot Nothing AndAlso CurJobItem.CurrentNodeItem IsNot Nothing, CurJobItem.CurrentNodeItem.FolderId, 0), "[" & ComService.DisplayName(False) & "]" & PathFromRoot(False, True, False, False, 0, 0), 0)
			If CurJobItem IsNot Nothing Then
				'* Need to supress recurse the best we can without an elephants raincoat
				NoScanSubDir = CurJobItem.SubDir
				cSPI.cSPILog.InsertMsg("Disabled processing folders for Subfolder=" & NoScanSubDir, True, True)
				If CurJobItem.CurrentNodeItem IsNot Nothing Then
					' Only a node with a parent gets its cache entry marked. The top node of the
					' job is left as it is.
					If CurJobItem.CurrentNodeItem.ParentNodeItem IsNot Nothing Then
						If RootCacheEntry.FileCacheEntry IsNot Nothing Then
							RootCacheEntry.FileCacheEntry.DirAction = SureSyncEnums.SyncActions.Action_Skipped_Error
						End If
					End If
				End If
				FoldersSkipped += 1
				If Not FileSpec.EndsWith("*") Then
					'* Force FindNext to return only files
					FileSpec = "."
				End If
			End If
		Catch ex As Exception
			AssertDebugNotify(ex, "", ComService.DisplayName(False), PathWithSubstitutions, True, MsgBoxStyle.OkOnly)
		End Try
		
		' Sits after the Try, so it also runs when the Catch has swallowed an exception.
		cSPI.SPIExit(EnterId)
	End Sub
	

	''' <summary>
	''' Writes the archive-version cache for the current file to the log, one entry per version
	''' index from 0 upward. It does nothing when logging is off, and it stops after the header line
	''' when the root has no file cache entry.
	''' </summary>
	Private Sub DisplayCache()
		Dim iVer As Integer
        Dim OutStr As String
        Dim EventDateTime As Date
        Dim AlterDate As Date
        Dim CreateDate As Date
        Dim AccessDate As Date
        If cSPI.cSPILog.LogIsActive Then
            cSPI.cSPILog.InsertMsg(">>>Cache entries for file=" & PathWithSubstitutions & CurJobItem.SubDir & ActnFileName, True, True)

            If RootCacheEntry.FileCacheEntry Is Nothing Then
                cSPI.cSPILog.InsertMsg("No cache entry found for root path. ", True, True)
                Exit Sub
            End If

            For iVer = 0 To RelItem.CurrentNodeItem.NumArchiveVersions(Me) - 1
                EventDateTime = CacheEventDate(iVer)

                AlterDate = Me.ArchiveVersionInfo(iVer).ModificationDate
                CreateDate = Me.ArchiveVersionInfo(iVer).CreateDate
                AccessDate = Me.ArchiveVersionInfo(iVer).AccessDate
                OutStr = "Cache Idx=" & iVer
                ' The entry at ArchiveCacheIdx gets the marker text. The others get padding of
                ' spaces so that the columns still line up.
                If iVer = ArchiveCacheIdx Then
                    OutStr = OutStr & SPI_Msg(3524)
                Else
                    OutStr = OutStr & "           "
                End If
                OutStr = OutStr & String.Format("Ver={0:n0}, EventDate={1:yyyy-MM-dd HH:mm:ss}, Type={2}, Mod={3:yyyy-MM-dd HH:mm:ss}, Cr={4:yyyy-MM-dd HH:mm:ss}",
                                                                    ArchiveVersionInfo(iVer).ArchVersion, EventDateTime, ArchiveVersionInfo(iVer).ArchiveType, AlterDate, CreateDate)
                OutStr = OutStr & vbCrLf
                ' The second line repeats the create and modify times to ten-millionths of a
                ' second, which the first line rounds to whole seconds.
                OutStr = OutStr & String.Format("    FileTime Create={0:yyyy-MM-dd HH:mm:ss.fffffff}, FileTime Alter={1:yyyy-MM-dd HH:mm:ss.fffffff}", ArchiveVersionInfo(iVer).CreateDate, ArchiveVersionInfo(iVer).ModificationDate)
                cSPI.cSPILog.InsertMsg(OutStr, True, True)
            Next
            cSPI.cSPILog.DumpWrapTrace(False)
        End If
	End Sub
	
	''' <summary>
	''' Removes NumVersionsToRemove archive versions between OldestEntryIndex and
	''' YoungestEntryIndex, one per pass. Each pass rescans the range and deletes the middle version
	''' of the closest-spaced run of three qualifying versions. With fewer than three, the pass
	''' deletes the oldest entry instead.
	''' </summary>
	Private Sub ArchiveThinSubIntervals(ByVal YoungestEntryIndex As Integer, ByVal OldestEntryIndex As Integer, ByVal NumVersionsToRemove As Integer, ByVal LastInterval As Boolean)
		Dim SenderMethod As String = ModuleName & ".ArchiveThinSubIntervals"
		Dim EnterId As Integer
		Try
			EnterId = cSPI.SPIEnter(SenderMethod, SPIBase.EnterExitTraceLevels.SPI_EnterAndExitAtTraceLevel_Low)
			
			'* Figure out which versions to remove
			Dim VerToRemove As Integer
			Dim VerIdx As Integer
			Dim CurInterval As Double
			Dim MinInterval As Double
			Dim PrevIdx As Integer
			Dim NextIdx As Integer
			Dim PrevPrevIdx As Integer
			Dim VersCount As Integer
			For VerToRemove = 1 To NumVersionsToRemove
				PrevPrevIdx = -1
				VersCount = 0
				' Starts above any real interval, so the first span that is measured always
				' becomes the minimum.
				MinInterval = Long.MaxValue
				PrevIdx = -1
				NextIdx = -1
				' Walks from the youngest index down to the oldest. PrevIdx and NextIdx hold the
				' previous one and two qualifying indices, which are younger than VerIdx.
				For VerIdx = YoungestEntryIndex To OldestEntryIndex Step -1
                    '* Count interal versions older than the interval we are trying to thin out
					If ArchiveVersionInfo(VerIdx).ArchVersion Then
						VersCount += 1
						Select Case ArchiveVersionInfo(VerIdx).ArchiveType
							Case SPIEnums.ArchInternalTypes.ArchInternal_Force
							Case SPIEnums.ArchInternalTypes.ArchInternal_AgedByHours
							Case SPIEnums.ArchInternalTypes.ArchInternal_DateTimeStamp
							Case SPIEnums.ArchInternalTypes.ArchInternal_AgedByDays
                            Case Else
								Continue For
						End Select
						If NextIdx >= 0 Then
							' Spans three qualifying versions: NextIdx, PrevIdx and VerIdx. With
							' event seconds 5:1000, 4:900, 3:800 and 2:0, the spans are 200 with
							' middle 4 and 900 with middle 3, so index 4 is removed. Because of
							' <=, a tie picks the older middle.
							CurInterval = (CacheEventDate(NextIdx) - CacheEventDate(VerIdx)).TotalSeconds
							If CurInterval <= MinInterval Then
								MinInterval = CurInterval
								PrevPrevIdx = PrevIdx
							End If
						End If
						NextIdx = PrevIdx
						PrevIdx = VerIdx
					End If
				Next
				If PrevPrevIdx < 0 Then 
					'* We are at the last interval
					PrevPrevIdx = OldestEntryIndex
				ElseIf LastInterval Then 
					'* Do not delete this interval if one of the following is true
					'* 1) The interval is for lowest and highest version and the highest version is less than 10 intervals away
					If VerToRemove = NumVersionsToRemove Then
						If OldestEntryIndex <> YoungestEntryIndex Then
							'* We have more than one archived version
							'* Get distance in time between the two
							CurInterval = (CacheEventDate(OldestEntryIndex+1) - CacheEventDate(OldestEntryIndex)).TotalSeconds
                            ' On the last removal of the last interval, a gap between the oldest
                            ' two entries larger than (MinInterval + 86400) * (VersCount + 5)
                            ' switches the target to OldestEntryIndex. For example, MinInterval
                            ' 3600 and VersCount 5 give a threshold of 900000 seconds.
                            If CurInterval > (MinInterval + 86400.0) * (VersCount + 5) Then
								'* Big hole in front of top version; do not delete if latest archive version is less 
								'* that 10 thinning intervals away
								PrevPrevIdx = OldestEntryIndex
							End If
						End If
					End If
				End If

                ' The chosen index is removed through ArchiveFileDelete with True. The next pass
                ' then rescans the range with that entry's result in place.
                ArchiveFileDelete(PrevPrevIdx, True)
			Next
		Catch ex As Exception
			SPI_AssertErrAttach(ex, "", "")
			Throw 
		End Try


		cSPI.SPIExit(EnterId)
	End Sub
	

	
	''' <summary>
	''' Deletes the current file's archive copies when no archive rule applies. With no cached
	''' versions it deletes the live file ActnFileName itself. Otherwise it deletes every cached
	''' version that has a nonzero ArchVersion, from the highest cache index down to 0. Each
	''' success, and each failure with error -2 or -3, is logged and counted as a deletion.
	''' </summary>
	Friend Sub DeleteNoRuleArchiveFiles()
		Dim EnterId As Integer
		Try
			EnterId = cSPI.SPIEnter(ModuleName & ".DeleteNoRuleArchiveFiles", SPIBase.EnterExitTraceLevels.SPI_EnterAndExitAtTraceLevel_Low)
			
			Dim ArchFileName As String
			If RelItem.CurrentNodeItem.NumArchiveVersions(Me) = 0 Then
				ArchFileName = PathWithSubstitutions & CurJobItem.SubDir & ActnFileName
				Dim FileDeletionOptions As New SPIFileRequest2
				' DeleteFile leaves its error in the thread exception, which is read right after a
				' False result.
				If Not DeleteFile(CurJobItem.SubDir, ActnFileName, FileDeletionOptions) Then
					'* Handle case of another process having locked this file for seamless backups; ignore
					If cSPI.MELRADEX_ThreadException.ErrNumber <> -2 AndAlso cSPI.MELRADEX_ThreadException.ErrNumber <> -3 Then
						cSyncCommon.LogEvent(SPIBase.EventSeverity.SpiEvent_Error, SPIEnums.SyncEventCategory.SPISyncEventCat_Delete_file, SPI_Msg(2469), Nothing, ArchFileName, False, ComService.DisplayName(False), False, 0, 0, RelItem.RelationId, False, True, Nothing, RootPathId, CurJobItem.CurrentNodeItem.FolderId, "[" & ComService.DisplayName(False) & "]" & ArchFileName, MFTEnums.AlertFilter_FilterTypes.SPIAlertFilter_AlertType_ProblemFiles)
						' Any other delete error ends the method. Finally still runs SPIExit.
						Exit Sub
					End If
				End If
				cSyncCommon.LogEvent(SPIEventSeverity.SPIEventSeverityInfo, SPIEnums.SyncEventCategory.SPISyncEventCat_SourceData_Delete, SPI_Msg(6697), Nothing, ArchFileName, False, ComService.DisplayName(False), False, 0, 0, RelItem.RelationId, False, True, Nothing, RootPathId, 0, "", 0)
				cProgress.IncrementDeleted(False, 1)
				Exit Sub
			End If
			
			Dim ArchVer As Integer
			Dim CacheIdx As Integer
			For CacheIdx = RelItem.CurrentNodeItem.NumArchiveVersions(Me) - 1 To 0 Step -1
				If ArchiveVersionInfo(CacheIdx).ArchVersion Then
					Dim VerFileName As String = ArchiveBuildName(ArchiveVersionInfo(CacheIdx).FileName, ArchiveVersionInfo(CacheIdx).ArchVersion, ArchiveVersionInfo(CacheIdx).ArchiveType)
					ArchFileName = PathWithSubstitutions & CurJobItem.SubDir & VerFileName
					ArchVer = ArchiveVersionInfo(CacheIdx).ArchVersion
					' The cache entry is cleared and VersionCount is decremented before the delete
					' is attempted. A failed delete therefore still leaves this version removed
					' from the cache.
					ArchiveVersionInfo(CacheIdx).ArchVersion = 0
					m_ArchVersion.VersionCount -= 1
					
                    Dim FileDeletionOptions As New SPIFileRequest2
                    ' Passes the version's cached attributes to the delete request.
                    FileDeletionOptions.CurAttributes = ArchiveVersionInfo(CacheIdx).Attr
                    If Not DeleteFile(CurJobItem.SubDir, VerFileName, FileDeletionOptions) Then
						'* Handle case of another process having locked this file for seamless backups; ignore
						If cSPI.MELRADEX_ThreadException.ErrNumber <> -2 AndAlso cSPI.MELRADEX_ThreadException.ErrNumber <> -3 Then
							cSyncCommon.LogEvent(SPIBase.EventSeverity.SpiEvent_Error, SPIEnums.SyncEventCategory.SPISyncEventCat_Delete_file, SPI_Msg(2469), Nothing, ArchFileName, False, ComService.DisplayName(False), False, 0, 0, RelItem.RelationId, False, True, Nothing, RootPathId, CurJobItem.CurrentNodeItem.FolderId, "[" & ComService.DisplayName(False) & "]" & ArchFileName, MFTEnums.AlertFilter_FilterTypes.SPIAlertFilter_AlertType_ProblemFiles)
							Exit Sub
						End If
					End If
					' The info event carries the archive version number in message 4782, and the
					' count goes to the progress deleted total.
					cSyncCommon.LogEvent(SPIEventSeverity.SPIEventSeverityInfo, SPIEnums.SyncEventCategory.SPISyncEventCat_SourceData_Delete, String.Format(SPI_Msg(4782), ArchVer), Nothing, ArchFileName, False, ComService.DisplayName(False), False, 0, 0, RelItem.RelationId, False, True, Nothing, RootPathId, 0, "", 0)
					cProgress.IncrementDeleted(False, 1)
				End If
			Next CacheIdx
			
		Catch Ex As Exception
			SPI_AssertNotify(Ex, "", "")
		Finally
			cSPI.SPIExit(EnterId)
		End Try
	End Sub
#End Region
End Class
End Namespace
