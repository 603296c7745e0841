' Copies one file between a local path and a remote FTP-style path. It configures an FCClient from
' a FileTaskRequest, then polls a TransferHook until the transfer ends. The constructor calls
' BuildClient at once, which picks the active source and destination paths, derives both root
' folders and sets the client options, so construction throws when either active path is missing.
' CopyFile then calls DownloadFile or UploadFile, depending on whether the source is remote. Both
' start the transfer, watch progress and cancellation, and write the outcome onto the request and
' the two paths rather than throwing for a failed or canceled transfer.
Imports ValnoVel
Imports DorleTra
Imports DorleTra.MELRADEXCommon
Imports FileTaskRequest = MELRADEXFileIOShared.FileTaskRequest
Imports ActionPath = MELRADEXFileIOShared.ActionPath
Imports System.Threading
Imports SPIFIleIOSHared

Friend Class MELRADEXFileCatalyst
   Private Const ModuleName As String = "MELRADEXFileCatalyst"
   ''' <summary>
   ''' Created once by BuildClient during construction and used by whichever transfer CopyFile
   ''' starts.
   ''' </summary>
   Private m_client As FCClient = Nothing
   ''' <summary>
   ''' Replaced by a new TransferHook at the start of each upload or download, so it stays Nothing
   ''' until CopyFile runs.
   ''' </summary>
   Private m_CopyStatus As TransferHook = Nothing
   Private m_FtpProp As MELRADEXFtpProperties = Nothing
   ''' <summary>
   ''' The last PathIsActive entry in Request.ActionPaths with IsSourcePath set; a failed or
   ''' canceled transfer marks it PathIsError.
   ''' </summary>
   Private m_SourcePath As ActionPath = Nothing
   ''' <summary>
   ''' The last PathIsActive entry that is not a source path; a completed transfer records
   ''' BytesCopied and a ResultEx on it.
   ''' </summary>
   Private m_DestPath As ActionPath = Nothing
   ''' <summary>
   ''' Its ex member receives the exception describing a failed or canceled transfer, instead of
   ''' that exception being thrown.
   ''' </summary>
   Private m_Request As FileTaskRequest = Nothing
   ''' <summary>
   ''' Only used to supply the job state when BuildClient computes the client's target rate.
   ''' </summary>
   Private m_ParentFileTask As FileTask = Nothing

   ''' <summary>
   ''' Building the client here means a missing active path or a configuration error is thrown from
   ''' New, before CopyFile can ever be called.
   ''' </summary>
   Public Sub New(FileTaskReq As FileTaskRequest, ParentFileTask As FileTask)
      m_Request = FileTaskReq
      m_ParentFileTask = ParentFileTask
      BuildClient(FileTaskReq)
   End Sub

   Private _CancelAction As Boolean
   ''' <summary>
   ''' Polled every 250 ms by the transfer loop, which blocks CopyFile. Setting it True while a
   ''' transfer runs makes the loop set the hook's canceled property, and the result is then
   ''' reported as a cancellation.
   ''' </summary>
   Public Property CancelAction() As Boolean
      Get
         Return _CancelAction
      End Get
      Set(ByVal Value As Boolean)
         _CancelAction = Value
      End Set
   End Property

   ''' <summary>
   ''' Returns the same hook object that was handed to the client, so callers can read live progress
   ''' while CopyFile is running.
   ''' </summary>
   Public ReadOnly Property CopyStatus() As TransferHook
      Get
         Return m_CopyStatus
      End Get
   End Property

   ''' <summary>
   ''' A remote source means a download into the local destination; any other case uploads from the
   ''' local source. Exceptions are rethrown unchanged, and the routine id pushed here is popped in
   ''' Finally.
   ''' </summary>
   Public Sub CopyFile()
      Const MethodName As String = "CopyFile"
      Dim RoutineId As Integer
      Try
         RoutineId = cMELRADEX.MELRADEX_RoutinePush(ModuleName & "." & MethodName, -2)

         If m_SourcePath.IsFTP Then
            DownloadFile()
         Else
            UploadFile()
         End If

      Catch MELRADEXEx As Exception
         'Original error message will be displayed, if the exception is re-thrown
         Throw

      Finally
         cMELRADEX.MELRADEX_RoutinePop(RoutineId)
      End Try

   End Sub


   ''' <summary>
   ''' Starts the upload with a fresh hook and blocks until the hook reports canceled,
   ''' TransferCancelled, TransferComplete or TransferError. Failure and cancellation are recorded
   ''' on m_Request.ex and on both paths rather than thrown; only unexpected exceptions leave the
   ''' method.
   ''' </summary>
   Private Sub UploadFile()
      Const MethodName As String = "UploadFile"
      Dim RoutineId As Integer
      Dim iPercent As Integer = 0
      Try
         RoutineId = cMELRADEX.MELRADEX_RoutinePush(ModuleName & "." & MethodName, -2)

         m_CopyStatus = New TransferHook()
         Dim TransferStatusType As Type
         TransferStatusType = m_CopyStatus.GetType()
         ' The canceled flag is looked up by name once, then read and written through reflection
         ' on every loop pass and in the outcome test below.
         Dim ST_canceled = TransferStatusType.GetProperty("canceled")

         m_client.Upload(Me.CopyStatus)

         ' The four end states are tested again after each 250 ms sleep, or at once after a cancel
         ' has been requested.
         Do While (Not CBool(ST_canceled.GetValue(m_CopyStatus))) _
            AndAlso (Not m_CopyStatus.TransferCancelled) _
            AndAlso (Not m_CopyStatus.TransferComplete) _
            AndAlso (Not m_CopyStatus.TransferError)
            Dim iCurPercent As Integer

            ' A program-wide terminate request, CancelAction, or any nonzero ErrorCode requests
            ' cancellation. This branch skips the sleep, so the next loop test exits.
            If cMELRADEX.MELRADEX_TerminateProgram _
               OrElse CancelAction _
               OrElse (m_CopyStatus.ErrorCode <> 0) Then
               ST_canceled.SetValue(m_CopyStatus, True)

            Else
               '(Percent using Int32 division, so round down to the nearest 10 %.
               iCurPercent = m_CopyStatus.Percent \ 10

               'track status every 10%
               If (iCurPercent > iPercent) Then
                  ' Example: iPercent starts at 0. Percent 37 gives 3 and logs, 39 gives 3 again
                  ' and is skipped, and 40 gives 4 and logs. So at most ten progress entries are
                  ' written, and none while below 10 percent.
                  iPercent = iCurPercent

                  With m_CopyStatus
                     cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Status Message: {0}, StatusCode={1}, CurrentName={2}, BytesSoFarCurrentFile={3:n0}" & Environment.NewLine _
                            & "SizeTransferredAlreadyCurrentFile={4:n0}, BytesSoFarAllFiles={5:n0}, SizeTransferredAlreadyAllFiles={6:n0}, CurrentPercent={7}" & Environment.NewLine _
                            & "Percent={8}, RateInKBperSecond={9:n2}, OverallTransferTime={10:n0},OverallTimeRemainingMillis={11:n0}, SizeAllFiles={12:n0}", _
                            .StatusMessage, .StatusCode, .CurrentFilename, .BytesSoFarCurrentFile, .SizeTransferredAlreadyCurrentFile, .BytesSoFarAllFiles, .SizeTransferredAlreadyAllFiles, .CurrentPercent, _
                            .Percent, .RateInKBperSecond, .OverallTransferTime, .OverallTimeRemainingMillis, .SizeAllFiles), True, True)
                     ' Warnings that arise during the transfer are only logged at these 10 percent
                     ' steps; the final check after the loop catches any still set.
                     If .TransferWarning Then
                        cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("TransferWarning={0}, TransferWarningMessage{1}, ErrorCode={2}, ErrorMessage={3}", .TransferWarning, .TransferWarningMessage, .ErrorCode, .ErrorMessage), True, True)
                     End If

                  End With
               End If

               System.Threading.Thread.Sleep(250)
            End If

         Loop

         ' Final warning and packet-loss details are written only when the log is active.
         With m_CopyStatus
            If cMELRADEX.cMELRADEXLog.LogIsActive Then
               If .TransferWarning Then
                  cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("TransferWarning={0}, TransferWarningMessage{1}, ErrorCode={2}, ErrorMessage={3}", .TransferWarning, .TransferWarningMessage, .ErrorCode, .ErrorMessage), True, True)
               End If
               If .PacketLossPercent <> 0 Then
                  cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("PacketLossPercent={0:n1}", .PacketLossPercent), True, True)
               End If
            End If
         End With

         ' Error is tested before cancellation and completion, so a hook reporting both an error
         ' and completion counts as an error. A nonzero ErrorCode without TransferError reaches
         ' the canceled branch, because the loop set canceled.
         If m_CopyStatus.TransferError Then
            cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Transfer Error - {0} - {1}", m_CopyStatus.ErrorCode, m_CopyStatus.ErrorMessage), True, True)
            ' Stored rather than thrown: the caller must inspect m_Request.ex and each path's
            ' ActionResult to learn that the transfer failed.
            m_Request.ex = New MELRADEXException(cMELRADEX, False, Nothing, 0, String.Format("Upload transfer error - {0} - {1}", m_CopyStatus.ErrorCode, m_CopyStatus.ErrorMessage), EventSeverity.SevError, EventCategory.NE_CAT_Transfer, "")
            m_SourcePath.ActionResult = ActionPath.ActionResults.PathIsError
            m_DestPath.ActionResult = ActionPath.ActionResults.PathIsError

         ElseIf m_CopyStatus.TransferCancelled _
               OrElse CBool(ST_canceled.GetValue(m_CopyStatus)) Then
            cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Transfer was canceled."), True, True)
            m_Request.ex = New MELRADEXException(cMELRADEX, False, Nothing, 0, String.Format("Transfer was canceled"), EventSeverity.SevError, EventCategory.NE_CAT_Canceled, "")
            m_SourcePath.ActionResult = ActionPath.ActionResults.PathIsError
            m_DestPath.ActionResult = ActionPath.ActionResults.PathIsError

         ElseIf m_CopyStatus.TransferComplete Then
            cMELRADEX.cMELRADEXLog.InsertMsg("Transfer completed.", True, True)
            ' Only the current file's byte count is recorded as the copied size.
            m_DestPath.CopyStats.BytesCopied = m_CopyStatus.BytesSoFarCurrentFile
            ' The result message follows a fixed precedence. The NewVersion flag on the
            ' destination comes first; otherwise a CurLastWriteTime of 0 gives the new-file
            ' message and any other value gives the updated-file message.
            If ((m_DestPath.Flags And FileOpenFlags.NewVersion) <> 0) Then
               'New archived file.
               m_DestPath.ResultEx = New MELRADEXException(cMELRADEX, False, Nothing, 0, String.Format("Archived New file version.  New Archive version = {0}. ", m_DestPath.ArchiveVersion), EventSeverity.SevDetails, EventCategory.NE_CAT_Archive, "")
            ElseIf (m_DestPath.SuperOpenParams.CurLastWriteTime = 0) Then
               'New file.
               m_DestPath.ResultEx = New MELRADEXException(cMELRADEX, False, Nothing, 0, MELRADEX_Msg(491), EventSeverity.SevDetails, EventCategory.NE_CAT_CopyNew, "")
            Else
               'Updated File.
               m_DestPath.ResultEx = New MELRADEXException(cMELRADEX, False, Nothing, 0, MELRADEX_Msg(493), EventSeverity.SevDetails, EventCategory.NE_CAT_CopyUpdate, "")
            End If
         End If

      Catch MELRADEXEx As Exception
         ' Attaches context to the exception and rethrows it; Finally still pops the routine id.
         MELRADEX_AssertErrAttach(MELRADEXEx, "", "")
         Throw

      Finally
         cMELRADEX.MELRADEX_RoutinePop(RoutineId)
      End Try
   End Sub

   ''' <summary>
   ''' Mirrors UploadFile step for step, differing only in calling Download and in the error text. A
   ''' change to the loop, its cancel rules or the outcome rules usually belongs in both methods.
   ''' </summary>
   Private Sub DownloadFile()
      Const MethodName As String = "DownloadFile"
      Dim RoutineId As Integer
      Dim iPercent As Integer = 0
      Try
         RoutineId = cMELRADEX.MELRADEX_RoutinePush(ModuleName & "." & MethodName, -2)

         m_CopyStatus = New TransferHook()
         Dim TransferStatusType As Type
         TransferStatusType = m_CopyStatus.GetType()
         Dim ST_canceled = TransferStatusType.GetProperty("canceled")

         m_client.Download(Me.CopyStatus)

         Do While (Not CBool(ST_canceled.GetValue(m_CopyStatus))) _
            AndAlso (Not m_CopyStatus.TransferCancelled) _
            AndAlso (Not m_CopyStatus.TransferComplete) _
            AndAlso (Not m_CopyStatus.TransferError)
            Dim iCurPercent As Integer

            ' Same cancel triggers as the upload loop: terminate request, CancelAction or a
            ' nonzero ErrorCode.
            If cMELRADEX.MELRADEX_TerminateProgram _
               OrElse CancelAction _
               OrElse (m_CopyStatus.ErrorCode <> 0) Then
               ST_canceled.SetValue(m_CopyStatus, True)

            Else
               '(Percent using Int32 division, so round down to the nearest 10 %.
               iCurPercent = m_CopyStatus.Percent \ 10

               'track status every 10%
               If (iCurPercent > iPercent) Then
                  iPercent = iCurPercent

                  With m_CopyStatus
                     cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Status Message: {0}, StatusCode={1}, CurrentName={2}, BytesSoFarCurrentFile={3:n0}" & Environment.NewLine _
                            & "SizeTransferredAlreadyCurrentFile={4:n0}, BytesSoFarAllFiles={5:n0}, SizeTransferredAlreadyAllFiles={6:n0}, CurrentPercent={7}" & Environment.NewLine _
                            & "Percent={8}, RateInKBperSecond={9:n2}, OverallTransferTime={10:n0},OverallTimeRemainingMillis={11:n0}, SizeAllFiles={12:n0}", _
                            .StatusMessage, .StatusCode, .CurrentFilename, .BytesSoFarCurrentFile, .SizeTransferredAlreadyCurrentFile, .BytesSoFarAllFiles, .SizeTransferredAlreadyAllFiles, .CurrentPercent, _
                            .Percent, .RateInKBperSecond, .OverallTransferTime, .OverallTimeRemainingMillis, .SizeAllFiles), True, True)
                     If .TransferWarning Then
                        cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("TransferWarning={0}, TransferWarningMessage{1}, ErrorCode={2}, ErrorMessage={3}", .TransferWarning, .TransferWarningMessage, .ErrorCode, .ErrorMessage), True, True)
                     End If

                  End With
               End If

               System.Threading.Thread.Sleep(250)
            End If

         Loop

         With m_CopyStatus
            If cMELRADEX.cMELRADEXLog.LogIsActive Then
               If .TransferWarning Then
                  cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("TransferWarning={0}, TransferWarningMessage{1}, ErrorCode={2}, ErrorMessage={3}", .TransferWarning, .TransferWarningMessage, .ErrorCode, .ErrorMessage), True, True)
               End If
               If .PacketLossPercent <> 0 Then
                  cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("PacketLossPercent={0:n1}", .PacketLossPercent), True, True)
               End If
            End If
         End With

         ' Same outcome precedence as UploadFile: error first, then cancellation, then completion.
         If m_CopyStatus.TransferError Then
            cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Transfer Error - {0} - {1}", m_CopyStatus.ErrorCode, m_CopyStatus.ErrorMessage), True, True)
            m_Request.ex = New MELRADEXException(cMELRADEX, False, Nothing, 0, String.Format("Download transfer error - {0} - {1}", m_CopyStatus.ErrorCode, m_CopyStatus.ErrorMessage), EventSeverity.SevError, EventCategory.NE_CAT_Transfer, "")
            m_SourcePath.ActionResult = ActionPath.ActionResults.PathIsError
            m_DestPath.ActionResult = ActionPath.ActionResults.PathIsError

         ElseIf m_CopyStatus.TransferCancelled _
               OrElse CBool(ST_canceled.GetValue(m_CopyStatus)) Then
            cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Transfer was canceled."), True, True)
            m_Request.ex = New MELRADEXException(cMELRADEX, False, Nothing, 0, String.Format("Transfer was canceled"), EventSeverity.SevError, EventCategory.NE_CAT_Canceled, "")
            m_SourcePath.ActionResult = ActionPath.ActionResults.PathIsError
            m_DestPath.ActionResult = ActionPath.ActionResults.PathIsError

         ElseIf m_CopyStatus.TransferComplete Then
            'Transfer was successful.
            cMELRADEX.cMELRADEXLog.InsertMsg("Transfer completed.", True, True)
            m_DestPath.CopyStats.BytesCopied = m_CopyStatus.BytesSoFarCurrentFile
            If ((m_DestPath.Flags And FileOpenFlags.NewVersion) <> 0) Then
               'New archived file.
               m_DestPath.ResultEx = New MELRADEXException(cMELRADEX, False, Nothing, 0, String.Format("Archived New file version.  New Archive version = {0}. ", m_DestPath.ArchiveVersion), EventSeverity.SevDetails, EventCategory.NE_CAT_Archive, "")
            ElseIf (m_DestPath.SuperOpenParams.CurLastWriteTime = 0) Then
               'New file.
               m_DestPath.ResultEx = New MELRADEXException(cMELRADEX, False, Nothing, 0, MELRADEX_Msg(491), EventSeverity.SevDetails, EventCategory.NE_CAT_CopyNew, "")
            Else
               'Updated File.
               m_DestPath.ResultEx = New MELRADEXException(cMELRADEX, False, Nothing, 0, MELRADEX_Msg(493), EventSeverity.SevDetails, EventCategory.NE_CAT_CopyUpdate, "")
            End If
         End If

      Catch MELRADEXEx As Exception
         MELRADEX_AssertErrAttach(MELRADEXEx, "", "")
         Throw

      Finally
         cMELRADEX.MELRADEX_RoutinePop(RoutineId)
      End Try
   End Sub

   ''' <summary>
   ''' Selects the active paths, derives the local and remote root folders and configures m_client.
   ''' The remote side, or the source when the destination is not remote, supplies the host, port,
   ''' file name and credentials.
   ''' </summary>
   Private Sub BuildClient(Request As FileTaskRequest)
      Const MethodName As String = "BuildClient"
      Dim RoutineId As Integer
      Dim ActivePath As ActionPath

      Try
         RoutineId = cMELRADEX.MELRADEX_RoutinePush(ModuleName & "." & MethodName, -2)

         'Init default vars
         ActivePath = Nothing
         ' If more than one active path of a kind exists, the later one in the list overwrites the
         ' earlier.
         For Each aPath As ActionPath In Request.ActionPaths
            If aPath.ActionResult = ActionPath.ActionResults.PathIsActive Then
               If aPath.IsSourcePath Then
                  m_SourcePath = aPath
               Else
                  m_DestPath = aPath
               End If

            End If
         Next

         ' Both checks throw, so a client is only built when an active source and an active
         ' destination exist.
         If (m_SourcePath Is Nothing) Then
            If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("An active source path was Not found."), True, True)
            Throw New MELRADEXException(cMELRADEX, EventSeverity.SevError, EventCategory.NE_CAT_Transfer, "An active source path was Not found.", 0, "", False, Nothing)
         End If

         If (m_DestPath Is Nothing) Then
            If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("An active destination path was Not found."), True, True)
            Throw New MELRADEXException(cMELRADEX, EventSeverity.SevError, EventCategory.NE_CAT_Transfer, "An active destination path was Not found.", 0, "", False, Nothing)
         End If

         Dim SourceRoot As String = ""
         Dim DestRoot As String = ""
         ' The remote root loses its leading slash (PathIsAbsolute False) while the local root
         ' keeps it. Example with HostName hostA: once the scheme is dropped, hostA/in/x becomes
         ' /in/x and then in/x for the remote side.
         If m_DestPath.IsFTP Then
            ActivePath = m_DestPath
            ' Must be set before NormalizePath runs, because StripFtpRoot reads
            ' m_FtpProp.HostName.
            m_FtpProp = ActivePath.FtpProperties
            SourceRoot = NormalizePath(m_SourcePath.RootPath & Request.Subfolder, True)
            DestRoot = NormalizePath(m_DestPath.RootPath & Request.Subfolder, False)
         Else
            ActivePath = m_SourcePath
            m_FtpProp = ActivePath.FtpProperties
            SourceRoot = NormalizePath(m_SourcePath.RootPath & Request.Subfolder, False)
            DestRoot = NormalizePath(m_DestPath.RootPath & Request.Subfolder, True)
         End If

         ' The client is bound to the active path's host, and every option below is set before any
         ' transfer can start.
         m_client = New FCClient(m_FtpProp.HostName)
         With m_client
            .AutoResume = True
            .AutoZip = False

            ' A compression strategy is set only for a positive level, while UseCompression below
            ' is on for any nonzero level.
            .CompLevel = Request.AgentCompressLevel
            If .CompLevel > 0 Then
               .CompStrategy = 1
            End If

            ' The same flag bit both forces strategy 0 here and turns on UseCongestionControl
            ' below.
            If ((m_FtpProp.Flags And 32) <> 0) Then
               .CongestionControlStrategy = 0
            End If

            .CreateNoWindow = True
            ' Client debug output is switched by a bit in the log's detail level.
            .Debug = (cMELRADEX.cMELRADEXLog.DetailLevel And &H20000) <> 0
            .FileToTransfer = ActivePath.FileName

            'Determines what LocalWorkingDirectory is set to
            If m_SourcePath.IsFTP Then
               ' The local working directory is the local side's root: the destination when
               ' downloading, the source when uploading.
               .LocalWorkingDirectory = DestRoot
            Else
               .LocalWorkingDirectory = SourceRoot
            End If

            ' Backslashes in the log folder become forward slashes, the same form the roots use.
            .LogLocation = cMELRADEX.cMELRADEXLog.LogFolder.Replace("\", "/")
            .MaintainLastModified = True
            .MaintainPermissions = False
            If m_FtpProp.ForceUDP Then
               .Mode = 4 'UDP
            Else
               .Mode = 2 'TCP
            End If
            .NumThreads = 10

            ' Both credentials come from the active path and pass through ProcessValue and then
            ' TranslateFrom, with selector 2 for the password and 1 for the user id.
            .Password = MELRADEXLicenseLib4.MELRADEXCrypto.Symmetric.TranslateFrom(FileIOService.cFileIOService.ProcessValue(ActivePath.PathPassword), 2)
            ' The remote directory is chosen by the destination's IsFTP, whereas
            ' LocalWorkingDirectory above is chosen by the source's IsFTP.
            If m_DestPath.IsFTP Then
               .RemoteDirectory = DestRoot
            Else
               .RemoteDirectory = SourceRoot
            End If
            .RemotePort = m_FtpProp.PortNumber

            .StartRate = 10000
            ' The value from TargetBandWidth is multiplied by 8. TargetBandWidth is given the FTP
            ' properties, the parent task's job state and both paths' server names.
            .TargetRate = MELRADEXFtp.TargetBandWidth(m_FtpProp, m_ParentFileTask.JobState, m_SourcePath.ComServerName, m_DestPath.ComServerName) * 8

            .TransferWithTempName = True
            .UseCompression = Request.AgentCompressLevel <> 0
            .UseCongestionControl = (m_FtpProp.Flags And 32) <> 0
            .UserName = MELRADEXLicenseLib4.MELRADEXCrypto.Symmetric.TranslateFrom(FileIOService.cFileIOService.ProcessValue(ActivePath.PathUserId), 1)
            .VerifyMode = 1
            .WelcomeMessage = "Hello"
            ' Logs the effective tuning values, including ones this method never sets, such as
            ' BlockSize and the buffer sizes, as the client reports them.
            If cMELRADEX.cMELRADEXLog.LogIsActive Then
               cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("FCClient TargetRate={0:n0}, BlockSize={1:n0}, Mode={2}, NumThreads={3:n0}, NumberSenderSockets={4:n0}", _
                                                    .TargetRate, .BlockSize, .Mode, .NumThreads, .NumberSenderSockets) & Environment.NewLine _
                                    & String.Format("OptimizeBlockSize={0}, ReadBufferSizeKB={1:n0}, WriteBufferSizeKB={2:n0}, UseCompression={3}, AutoZip={4}", _
                                                    .OptimizeBlockSize, .ReadBufferSizeKB, .WriteBufferSizeKB, .UseCompression, .AutoZip) & Environment.NewLine _
                                    & String.Format("UseCongestionControl={0}, CongestionControlStrategy={1}, CongestionControlAggression={2}, StartRate={3:n0}", _
                                                    .UseCongestionControl, .CongestionControlStrategy, .CongestionControlAggression, .StartRate), True, True)
            End If
         End With

      Catch Ex As Exception
         ' Rethrown after attaching context, so the constructor fails with this exception.
         MELRADEX_AssertErrAttach(Ex, "", "")
         Throw

      Finally
         cMELRADEX.MELRADEX_RoutinePop(RoutineId)
      End Try

   End Sub

   ''' <summary>
   ''' Drops an ftp, sftp or ftps scheme, matched case-insensitively but cut from the original text
   ''' so case is kept. It then drops a leading host name equal to m_FtpProp.HostName and turns
   ''' backslashes into slashes. Example with HostName hosta: HostA\dir left after the scheme
   ''' becomes \dir, then /dir.
   ''' </summary>
   Private Function StripFtpRoot(Path As String) As String
      Dim LCPath As String = Path.ToUpperInvariant
      Dim sLocal As String
      If LCPath.StartsWith("FTP://") Then
         sLocal = Path.Substring(6)
      ElseIf LCPath.StartsWith("SFTP://") Then
         sLocal = Path.Substring(7)
      ElseIf LCPath.StartsWith("FTPS://") Then
         sLocal = Path.Substring(7)
      Else
         sLocal = Path
      End If
      If Not String.IsNullOrEmpty(m_FtpProp.HostName) Then
         ' The host match is a plain case-insensitive prefix test; text that is only the host
         ' becomes /.
         If (LCase(Microsoft.VisualBasic.Left(sLocal, Len(m_FtpProp.HostName))) = LCase(m_FtpProp.HostName)) Then
            If (Len(sLocal) > Len(m_FtpProp.HostName)) Then
               sLocal = Microsoft.VisualBasic.Mid(sLocal, Len(m_FtpProp.HostName) + 1)
            Else
               sLocal = "/"
            End If
         End If
      End If
      sLocal = sLocal.Replace("\", "/")

      Return sLocal
   End Function

   ''' <summary>
   ''' Removes one leading slash when a relative path is wanted; for absolute paths the output of
   ''' StripFtpRoot is returned unchanged.
   ''' </summary>
   Private Function NormalizePath(FilePath As String, PathIsAbsolute As Boolean) As String
      Dim Path As String = StripFtpRoot(FilePath)
      If Not PathIsAbsolute _
            AndAlso Path.StartsWith("/") Then
         Path = Path.Substring(1)
      End If
      Return Path
   End Function
End Class
