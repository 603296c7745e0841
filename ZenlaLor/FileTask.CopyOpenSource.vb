Imports DorleTra
Imports MELRADEXComServiceSetLib
Imports PelneVex.MELRADEXEnums
Imports MELRADEXFileIOShared
Imports System.IO
Imports DorleTra.MELRADEXCommon
Imports MELRADEXComConfigLib
Imports FenraLia.SQL_Connection
Imports JaldaVia
Imports MELRADEXThrottleLib
Imports ValnoVel
Imports System.IO.Compression
Imports System.Threading
Imports System.Security.Cryptography.X509Certificates
Imports System.ServiceModel
Imports System.Security.Cryptography
Imports System.Runtime.InteropServices
Imports System.Runtime.Serialization.Formatters.Binary

Partial Class FileTask
   Implements IDisposable

#Region "Variables - Processing"
   '/// <summary>
   '/// Module Name
   '/// </summary>

   Private m_CopyRemoteDests As Dictionary(Of String, FileTaskRequest)   ' Used to store copy destinations
   Private m_CurActionPath As ActionPath
#End Region

   '/// <summary>
   '/// Attempt a direct service connection
   '/// </summary>
   '/// <param name="JobDisplayId">Database Display Id of the Task_Job record that initiated the request.</param>
   Private Sub AttemptDirectConnection(ByVal Service As ComServiceItem, ByVal JobDisplayId As String)
      Dim RoutineId As Integer

      Try
         ' The task id is set before the push so the routine's log entries belong to the job that
         ' made the request.
         cSPI.LogTaskId = JobDisplayId
         RoutineId = cSPI.SPI_RoutinePush(ModuleName & ".AttemptDirectConnection")
         ' Connect to service.
         Dim ErrorException As SPIException = Nothing
         Service.FileIOConnectToService(Guid.Empty, ErrorException, m_TaskRequest.JobId, JobDisplayId)

      Catch ex As Exception
         ' Connection errors are attached but not rethrown, so the caller goes on after a failed
         ' connect.
         SPI_AssertErrAttach(ex)

      Finally
         cSPI.SPI_RoutinePop(RoutineId)
         ' The thread is released on every exit, including after an exception.
         cSPI.ThreadRelease()

      End Try
   End Sub

   '/// <summary>
   '/// Open/Action the copy source file; Get the source file file sizes.
   '/// </summary>
   '/// <param name="SourceOpenFlags">Open flags associated with the copy source file</param>
   '/// <param name="SourceActionPath">Action/Path associated with the source path</param>
   '/// <param name="SourceFileIO">Source FileIO Item</param>
   '/// <param name="VerifySourceCRCOnClose">True if verifying source crc on close; else false</param>
   Private Function CopyFileOpenSource(ByRef SourceOpenFlags As MELRADEXFileRequest.MELRADEX_File_Request_Flags, ByVal SourceActionPath As ActionPath, ByVal SourceFileIO As FileIOItem, ByRef SourceHasEAStreams As Boolean, ByRef FileWasOpened As Boolean, ByRef VerifySourceCRCOnClose As Boolean, ByRef NoStreamSupportForDests As Boolean) As Boolean
      Dim RoutineId As Integer
      Dim SrcHandle As Integer, SrcAlreadyOpened As Boolean
      Dim SrcFileSize As Long
      Dim lOpenFlags As MELRADEXEnums.FileFlags


      Dim RtnValue As Boolean = False
      Try
         RoutineId = cSPI.SPI_RoutinePush(ModuleName & ".CopyFileOpenSource")

         ' Use this value to allow open of busy file by other processes
         Dim ShareFlags As MELRADEXEnums.ShareFlags
         ' Read sharing lets other readers keep or gain access while this handle is open.
         ShareFlags = MELRADEXEnums.ShareFlags.FILE_SHARE_READ

         If ((SourceOpenFlags And MELRADEXFileRequest.MELRADEX_File_Request_Flags.SPI_FileRequest_BackupMode) <> 0) Then
            ' Add backup read and write to source file open flags if backup mode is on
            ShareFlags = ShareFlags Or MELRADEXEnums.ShareFlags.FILE_SHARE_WRITE
            ' Forcing SetSourceAttr here means backup mode always takes the backup branch below,
            ' never the checksum branch.
            SourceOpenFlags = SourceOpenFlags Or MELRADEXFileRequest.MELRADEX_File_Request_Flags.SPI_FileRequest_SetSourceAttr
         End If

         ' Set current path being worked on
         m_CurActionPath = SourceActionPath

         ' Open the source file; Open the source for action
         SrcFileSize = SourceActionPath.SuperOpenParams.CurFileSize
         lOpenFlags = MELRADEXEnums.FileFlags.FILE_FLAG_SEQUENTIAL_SCAN Or MELRADEXEnums.FileFlags.FILE_FLAG_BACKUP_SEMANTICS
         ' With OpenReparsePoint the link itself is opened instead of its target.
         If ((m_TaskRequest.Flags And FileTaskRequest.RequestFlags.OpenReparsePoint) <> 0) Then lOpenFlags = lOpenFlags Or MELRADEXEnums.FileFlags.FILE_FLAG_OPEN_REPARSE_POINT

         ' Exit Function returns False without setting FileWasOpened, and the Finally block still
         ' pops the routine.
         If CancelAction Then Exit Function

         If Not OpenFile(SourceFileIO, m_CurActionPath, New SPIPathInfo(FullPath(SourceActionPath), False, False, 0, False, 0, ""), MELRADEXEnums.AccessFlags.GENERIC_READ, 0, ShareFlags, 3, lOpenFlags, SourceOpenFlags, "", 0, SrcHandle, SrcAlreadyOpened, SourceHasEAStreams, SrcFileSize) Then
            ' SkipIfInUse is tested before the error number, so it wins over not-found, cancel and
            ' access-denied handling.
            If ((SourceOpenFlags And MELRADEXFileRequest.MELRADEX_File_Request_Flags.SPI_FileRequest_SkipIfInUse) <> 0) Then
               SourceActionPath.ActionResult = ActionPath.ActionResults.SkippedInUse
               MarkAllBusyPathsAction(ActionPath.ActionResults.SkippedInUse)
               Exit Try
            ElseIf cSPI.MELRADEXErr_Number = -5 OrElse cSPI.MELRADEXErr_Number = -32 OrElse cSPI.MELRADEXErr_Number = -33 Then
               ' Create path error event
               CreatePathEvent(SourceActionPath, EventSeverity.Warning, EventCategory.FileIO, SPI_Msg(4952), cSPI.MELRADEXErr_LastException)

               ' Mark as a source file not found error; and all other copies as well
               SourceActionPath.ActionResult = ActionPath.ActionResults.NotifySourceNotFound
               MarkAllBusyPathsAction(ActionPath.ActionResults.NotifySourceNotFound)
               Exit Try
            ElseIf cSPI.MELRADEXErr_Number = -1223 Then
               CreatePathEvent(SourceActionPath, EventSeverity.Warning, EventCategory.Cancel, "The action was canceled by the user. ", cSPI.MELRADEXErr_LastException)
               SourceActionPath.ActionResult = ActionPath.ActionResults.SkippedInUse
               MarkAllBusyPathsAction(ActionPath.ActionResults.SkippedInUse)
               Exit Try
            ElseIf cSPI.MELRADEXErr_Number = -2 OrElse cSPI.MELRADEXErr_Number = -3 Then
               ' Create path error event
               CreatePathEvent(SourceActionPath, EventSeverity.Error, EventCategory.AccessDenied, SPI_Msg(4952), cSPI.MELRADEXErr_LastException)

               ' Mark the source and all other copies as skipped
               SourceActionPath.ActionResult = ActionPath.ActionResults.SkippedInUse
               MarkAllBusyPathsAction(ActionPath.ActionResults.SkippedInUse)
               Exit Try
            Else
               ' Since the open source file failed, mark all pending paths appropriately.
               InvalidateFileCopy(SourceActionPath, SPI_Msg(2384))
               ' InvalidateFileCopy sets the source result first, and the other busy paths copy
               ' that same result.
               MarkAllBusyPathsAction(SourceActionPath.ActionResult)
               Exit Try
            End If
         End If

         ' From here the function returns True even if a later step leaves no destinations or
         ' exits early.
         RtnValue = True
         FileWasOpened = True
         ' Store the final source flags, including any added above, before destination flags are
         ' derived from them.
         SourceActionPath.OpenFlags = SourceOpenFlags

         If (SourceOpenFlags And MELRADEXFileRequest.MELRADEX_File_Request_Flags.SPI_FileRequest_SetSourceAttr) <> 0 Then
            ' Without backup mode, source attributes are checked by a checksum on close, so every
            ' pending destination must also calculate one.
            If (SourceOpenFlags And MELRADEXFileRequest.MELRADEX_File_Request_Flags.SPI_FileRequest_BackupMode) = 0 Then
               VerifySourceCRCOnClose = True
               SourceOpenFlags = SourceOpenFlags Or MELRADEXFileRequest.MELRADEX_File_Request_Flags.SPI_FileRequest_CalcChecksum

               ' Update all buffers to ensure that they get the calc crc flag on them too.
               For Each lActionPath As ActionPath In m_TaskRequest.ActionPaths
                  If lActionPath IsNot Nothing Then
                     If (lActionPath.ActionResult = ActionPath.ActionResults.Unknown) AndAlso (Not lActionPath.IsSourcePath) Then
                        lActionPath.OpenFlags = lActionPath.OpenFlags Or MELRADEXFileRequest.MELRADEX_File_Request_Flags.SPI_FileRequest_CalcChecksum
                     End If
                  End If
               Next 'lActionPath
            Else
               ' In backup mode, apply the backup times to the source
               m_TaskRequest.OpenRetryDelay = SourceFileIO.SnapshotExpireSeconds
               m_TaskRequest.Flags = m_TaskRequest.Flags Or FileTaskRequest.RequestFlags.ApplyBackupTimesToSource

               ' Set all paths lastwrite and file sizes to match source path/action.
               Dim SrcPath As ActionPath = m_TaskRequest.ActionPaths(m_TaskRequest.SourcePathIdx)
               For Each lActionPath As ActionPath In m_TaskRequest.ActionPaths
                  If lActionPath IsNot Nothing Then
                     If (lActionPath.ActionResult = ActionPath.ActionResults.Unknown) AndAlso (Not lActionPath.IsSourcePath) Then
                        ' Display update attributes if log isset
                        If cSPI.cSPILog.LogIsActive Then
                           ' Only values that actually change are logged; write times are FILETIME
                           ' values, shown as local dates.
                           If lActionPath.SuperOpenParams.NewLastWriteTime <> SrcPath.SuperOpenParams.CurLastWriteTime Then
                              cSPI.cSPILog.InsertMsg(String.Format("Updated RootIndex={0}, NewLastWriteTime from {1} to {2}", lActionPath.RootIndex, System.DateTime.FromFileTime(lActionPath.SuperOpenParams.NewLastWriteTime), System.DateTime.FromFileTime(SrcPath.SuperOpenParams.CurLastWriteTime)))
                           End If
                           If lActionPath.SuperOpenParams.NewFileSize <> SrcPath.SuperOpenParams.CurFileSize Then
                              cSPI.cSPILog.InsertMsg(String.Format("Updated RootIndex={0}, NewFileSize from {1:n0} to {2:n0}", lActionPath.RootIndex, lActionPath.SuperOpenParams.NewFileSize, SrcPath.SuperOpenParams.CurFileSize))
                           End If
                        End If
                        ' Update last write and file size based on source params.
                        lActionPath.SuperOpenParams.NewLastWriteTime = SrcPath.SuperOpenParams.CurLastWriteTime
                        lActionPath.SuperOpenParams.NewFileSize = SrcPath.SuperOpenParams.CurFileSize
                     End If
                  End If ' lActionPath Is Nothing
               Next ' lActionPath

               ' Update all local dest actionpaths
               If (m_CopyLocalDest IsNot Nothing) Then
                  ' Local copy destinations get the same write time and size as the master request
                  ' so every copy matches the source.
                  For Each ActionPath As ActionPath In m_CopyLocalDest.ActionPaths
                     If ActionPath IsNot Nothing Then
                        With ActionPath
                           If (.ActionResult = ActionPath.ActionResults.Unknown) AndAlso (Not .IsSourcePath) Then
                              ' Display update attributes if log isset
                              If cSPI.cSPILog.LogIsActive Then
                                 If .SuperOpenParams.NewLastWriteTime <> SrcPath.SuperOpenParams.CurLastWriteTime Then
                                    cSPI.cSPILog.InsertMsg(String.Format("Updated RootIndex={0}, NewLastWriteTime from {1} to {2}", .RootIndex, System.DateTime.FromFileTime(.SuperOpenParams.NewLastWriteTime), System.DateTime.FromFileTime(SrcPath.SuperOpenParams.CurLastWriteTime)))
                                 End If
                                 If .SuperOpenParams.NewFileSize <> SrcPath.SuperOpenParams.CurFileSize Then
                                    cSPI.cSPILog.InsertMsg(String.Format("Updated RootIndex={0}, NewFileSize from {1:n0} to {2:n0}", .RootIndex, .SuperOpenParams.NewFileSize, SrcPath.SuperOpenParams.CurFileSize))
                                 End If
                              End If
                              ' Update last write and file size based on source params.
                              .SuperOpenParams.NewLastWriteTime = SrcPath.SuperOpenParams.CurLastWriteTime
                              .SuperOpenParams.NewFileSize = SrcPath.SuperOpenParams.CurFileSize
                           End If
                        End With
                     End If
                  Next
               End If

               ' Update all remote dest actionpaths
               For Each FileReq As FileTaskRequest In m_CopyRemoteDests.Values
                  For Each ActionPath As ActionPath In FileReq.ActionPaths
                     If ActionPath IsNot Nothing Then
                        With ActionPath
                           If (.ActionResult = ActionPath.ActionResults.Unknown) AndAlso (Not .IsSourcePath) Then
                              ' Display update attributes if log isset
                              If cSPI.cSPILog.LogIsActive Then
                                 If .SuperOpenParams.NewLastWriteTime <> SrcPath.SuperOpenParams.CurLastWriteTime Then
                                    cSPI.cSPILog.InsertMsg(String.Format("Updated RootIndex={0}, NewLastWriteTime from {1} to {2}", .RootIndex, System.DateTime.FromFileTime(.SuperOpenParams.NewLastWriteTime), System.DateTime.FromFileTime(SrcPath.SuperOpenParams.CurLastWriteTime)))
                                 End If
                                 If .SuperOpenParams.NewFileSize <> SrcPath.SuperOpenParams.CurFileSize Then
                                    cSPI.cSPILog.InsertMsg(String.Format("Updated RootIndex={0}, NewFileSize from {1:n0} to {2:n0}", .RootIndex, .SuperOpenParams.NewFileSize, SrcPath.SuperOpenParams.CurFileSize))
                                 End If
                              End If
                              ' Update last write and file size based on source params.
                              .SuperOpenParams.NewLastWriteTime = SrcPath.SuperOpenParams.CurLastWriteTime
                              .SuperOpenParams.NewFileSize = SrcPath.SuperOpenParams.CurFileSize
                           End If
                        End With
                     End If
                  Next ' ActionPath
               Next ' FileReq
            End If
         End If

         ' If file was open for action then check to see if the destinations can support streams
         If (SourceOpenFlags And MELRADEXFileRequest.MELRADEX_File_Request_Flags.SPI_FileRequest_Action) <> 0 Then
            For Each lActionPath As ActionPath In m_TaskRequest.ActionPaths.Where(Function(ap) ap IsNot Nothing)
               ' When the source is opened for action, each pending destination that will not set
               ' its own attributes needs stream support.
               If (Not lActionPath.IsSourcePath) AndAlso (lActionPath.ActionResult = ActionPath.ActionResults.Unknown) AndAlso ((lActionPath.OpenFlags And MELRADEXFileRequest.MELRADEX_File_Request_Flags.SPI_FileRequest_SetDestAttr) = 0) Then
                  ' DisableStreamSupport lets the copy go on without streams, with a warning and
                  ' NoStreamSupportForDests set for the caller.
                  If ((lActionPath.Flags And ActionPath.ActionPathFlags.DisableStreamSupport) <> 0) Then
                     ' Notify user of the lack of stream support or if this hasn't been setup properly
                     CreatePathEvent(lActionPath, EventSeverity.Warning, EventCategory.NoEAStreamSupport, SPI_Msg(547), Nothing)
                     NoStreamSupportForDests = True
                  Else
                     ' Otherwise that destination is failed and split off; once no copy
                     ' destinations remain, nothing is left to copy.
                     InvalidateFileCopy(lActionPath, "", New SPIException(cSPI, Nothing, 0, SPI_Msg(547), EventSeverity.SystemError, EventCategory.CustomMessage))
                     SplitCopyRequest(True)
                     If (NumberOfCopyDestinations = 0) Then Exit Try
                  End If
               End If
            Next
         Else
            ' Clear the set destination attribute flag on all pending destinations
            For Each lActionPath As ActionPath In m_TaskRequest.ActionPaths.Where(Function(ap) ap IsNot Nothing)
               ' Without an action open, destinations must not try to set attributes from the
               ' source.
               If (Not lActionPath.IsSourcePath) AndAlso (lActionPath.ActionResult = ActionPath.ActionResults.Unknown) Then
                  lActionPath.OpenFlags = lActionPath.OpenFlags And Not MELRADEXFileRequest.MELRADEX_File_Request_Flags.SPI_FileRequest_SetDestAttr
               End If
            Next
         End If

         ' If the destination file was opened for action and should be locked after processing to ensure that the file does not change, then
         ' Open the destinations locked; Any other calls through this method will just merely lock the target file after copy completion
         If (SourceOpenFlags And MELRADEXFileRequest.MELRADEX_File_Request_Flags.SPI_FileRequest_Action) <> 0 Then
            ' Destinations are locked after the copy if the source was already open, or if
            ' MaintainDestStateAfterCopy is set and IgnoreDestStateAfterCopy is not. The Ignore
            ' flag does not override an already open source.
            If SrcAlreadyOpened OrElse ((m_CurActionPath.Flags And ActionPath.ActionPathFlags.MaintainDestStateAfterCopy) <> 0 AndAlso (m_CurActionPath.Flags And ActionPath.ActionPathFlags.IgnoreDestStateAfterCopy) = 0) Then
               For Each lActionPath As ActionPath In m_TaskRequest.ActionPaths.Where(Function(ap) ap IsNot Nothing)
                  If (Not lActionPath.IsSourcePath) AndAlso (lActionPath.ActionResult = ActionPath.ActionResults.Unknown) Then
                     ' Set destination locking flags when action is occuring
                     lActionPath.OpenFlags = lActionPath.OpenFlags Or MELRADEXFileRequest.MELRADEX_File_Request_Flags.SPI_FileRequest_LockDestinationAfterCopy
                  End If
               Next
            End If
         End If

         ' Update open flags for all action paths.
         If (m_TaskRequest.ActionPaths IsNot Nothing) Then
            ' Flags are copied by index, so slot i in every remote and local copy request must
            ' describe the same path as slot i in m_TaskRequest. This loop must stay after every
            ' flag change above, or the copies miss the checksum, dest-attribute and locking
            ' flags.
            For lPathIndex As Integer = 0 To m_TaskRequest.ActionPaths.Count - 1
               If (m_TaskRequest.ActionPaths(lPathIndex) IsNot Nothing) Then
                  ' Update open flags for the master and all copy destinations, if any.
                  If (m_CopyRemoteDests IsNot Nothing) Then
                     ' Update open flags for all remote dest action paths
                     For Each lFileTaskRequest As FileTaskRequest In m_CopyRemoteDests.Values
                        If (lFileTaskRequest.ActionPaths(lPathIndex) IsNot Nothing) Then
                           ' Set open flags for dest path to the same as source
                           lFileTaskRequest.ActionPaths(lPathIndex).OpenFlags = m_TaskRequest.ActionPaths(lPathIndex).OpenFlags
                        End If
                     Next 'lFileTaskRequest
                  End If ' m_CopyRemoteDests Is Nothing

                  ' Update open flags for all local dest action paths
                  If (m_CopyLocalDest IsNot Nothing) AndAlso (m_CopyLocalDest.ActionPaths(lPathIndex) IsNot Nothing) Then
                     ' Set open flags for dest path to the same as source
                     m_CopyLocalDest.ActionPaths(lPathIndex).OpenFlags = m_TaskRequest.ActionPaths(lPathIndex).OpenFlags
                  End If
               End If
            Next ' lPathIndex
         End If

         If cSPI.cSPILog.LogIsActive Then
            ' Both the path's size and the size used for blocking are logged, so any difference
            ' can be seen.
            cSPI.cSPILog.InsertMsg(String.Format("Source File Size={0:n0}, Total File Size={1:n0}", SourceActionPath.SuperOpenParams.CurFileSize, SrcFileSize))
         End If
         ' Blocking is sized from SrcFileSize as it stands after the open, not from the path's
         ' stored size.
         SourceFileIO.SourceTotalFileSize = SrcFileSize
         SetBlocksize(SrcFileSize)

         ' If file size is < 1 block and greater than minimum then make blocksize = file size + 256 bytes
         If (DataBlockSize > SrcFileSize) AndAlso (SrcFileSize <= 65536) Then
            If (CInt(SrcFileSize) < m_MinDataBlksize) Then
               DataBlockSize = m_MinDataBlksize
            Else
               DataBlockSize = SrcFileSize + 256
            End If
         End If

      Catch ex As Exception
         ' The error is attached for logging and rethrown, so the caller handles the failure while
         ' the Finally block still pops the routine.
         SPI_AssertErrAttach(ex)
         Throw

      Finally
         cSPI.SPI_RoutinePop(RoutineId)

      End Try

      Return RtnValue
   End Function
End Class
