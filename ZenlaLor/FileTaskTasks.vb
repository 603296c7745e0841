Imports DorleTra
Imports DorleTra.MELRADEXCommon
Imports MELRADEXComConfigLib
Imports AltaNix
Imports MELRADEXComServiceSetLib
Imports PelneVex
Imports MELRADEXFileIOShared

Partial Friend Class FileTask
    Implements IDisposable

    ''' <summary>
    ''' Compares the source file of the task request with every destination.
    ''' The source file and all destination files are opened, the hash value of the source file is calculated
    ''' and compared to the hash value of each destination.  Destinations whose hash value differs are marked as failed.
    ''' </summary>
    Private Sub ProcessCompareFile()
        Dim CurFileSize As Long
        Dim CurOpenFlags As MELRADEXFileRequest.MELRADEX_File_Request_Flags
        Dim DestCnt As Integer
        Dim FileIOItem As FileIOItem = Nothing
        Dim FileSetIdx As Integer
        Dim IsLocalService As Boolean
        Dim IsSourceOpen As Boolean = False
        Dim LocalService As ComServiceItem
        Dim ModuleDepth As Integer
        Dim ReadOnlyOpen As Boolean
        Dim ShareFlags As PelneVex.MELRADEXEnums.ShareFlags
        Dim SourceFilePathInfo As MELRADEXPathInfo
        Dim SrcPath As ActionPath

        Try
            ModuleDepth = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".ProcessCompareFile", -2)

            ' Without a source index no path is opened. Every non-null path gets the same
            ' MELRADEXFault event.
            If m_TaskRequest.SourcePathIdx < 0 Then
                '''''''''''''''''''''''''''''''
                ' no SourcePath
                '''''''''''''''''''''''''''''''
                For Each SrcPath In m_TaskRequest.ActionPaths.Where(Function(ap) ap IsNot Nothing)
                    CreatePathEvent(SrcPath, EventSeverity.MELRADEXFault, EventCategory.ExecutionStatus, MELRADEX_Msg(4295) & MELRADEX_Msg(4306))
                Next
                Exit Sub
            End If

            ' Set before the first SplitCopyRequest below and never cleared in this routine.
            m_TaskRequest.Flags = m_TaskRequest.Flags Or FileTaskRequest.RequestFlags.SourcePathIsPrimaryDest

            '''''''''''''''''''''''''''''''
            ' update SourcePath
            '''''''''''''''''''''''''''''''
            m_CopyLocalDest = Nothing

            LocalService = FileIOService.cFileIOService.ServiceSet.FindServiceByComputerName(m_ParentServerName)
            IsLocalService = (LocalService IsNot Nothing AndAlso LocalService Is FileIOService.cFileIOService.ServiceSet.LocalServiceItem)

            For Each SrcPath In m_TaskRequest.ActionPaths.Where(Function(ap) ap IsNot Nothing)
                With SrcPath
                    If .ActionResult = ActionPath.ActionResults.Waiting AndAlso Not .IsSourcePath AndAlso
                            .IdxPath <> m_TaskRequest.SourcePathIdx Then
                        ''''''''''''''''''''''''''''''''''''''''''''''''''''
                        ' Make sure that there is a ServiceItem for the DEST path,
                        ' validate that service is available
                        ' see if we can open a direct connection to the service
                        ' mark the path as a destination that is valid,
                        ''''''''''''''''''''''''''''''''''''''''''''''''''''
                        Dim DestServer As ComServiceItem = FileIOService.cFileIOService.ServiceSet.FindOrCreateServiceItem(.ComServerName, .ComServiceAccessName, MFTEnums.AgentConfig_Flags.IsCopyDest)
                        Dim ex As MELRADEXException
                        ' Destinations served by the local service or by the launching server
                        ' need no connection handling here.
                        If DestServer IsNot FileIOService.cFileIOService.ServiceSet.LocalServiceItem AndAlso
                                    DestServer IsNot LocalService Then
                            ' The connect is done inline only when the launching server is the
                            ' local service. A failure marks just this path Err_DirectConnect,
                            ' which leaves it out of the destination roots built below.
                            If IsLocalService Then
                                DestServer.AttemptDirectConnect = True
                                If Not DestServer.FileIOConnected OrElse DestServer.AgentVersion = 0 Then
                                    ' changed from FileIOConnectToService() due to cancel
                                    ex = Nothing
                                    DestServer.FileIOConnectToService(Guid.Empty, ex, m_TaskRequest.JobId, m_TaskRequest.JobDisplayId, False)
                                    If ex IsNot Nothing Then
                                        CreatePathEvent(SrcPath, EventSeverity.MELRADEXFault, EventCategory.ComServer_DirectConnectFailure, "", ex)
                                        .ActionResult = ActionPath.ActionResults.Err_DirectConnect
                                        Continue For
                                    End If
                                End If
                            Else
                                ' AgentVersion 0 means the version is still unknown. This call
                                ' passes Nothing for the exception, so a failure leaves the
                                ' path as it is.
                                If DestServer.FileIOConnected Then
                                    ' we have a connection to the dest server, make sure we know it's version
                                    If DestServer.AgentVersion = 0 Then
                                        ' Changed from FileIOConnectToService() because of Cancel requests that
                                        '   could occur anytime and actually cause this routine to wait.
                                        ' We must be able to cancel at anytime.
                                        DestServer.FileIOConnectToService(Guid.Empty, Nothing, m_TaskRequest.JobId, m_TaskRequest.JobDisplayId, False)
                                    End If
                                Else
                                    ' try to connect to the dest server
                                    If DestServer.NextDirectConnectAttempt <= DateTime.UtcNow Then
                                        ' NextDirectConnectAttempt still at its initial marker
                                        ' means this server was never tried, and the next try
                                        ' waits 10 minutes. Otherwise, with
                                        ' AttemptDirectConnect set, it waits 30 minutes. For
                                        ' example, a first try at T blocks further tries until
                                        ' T plus 10 minutes.
                                        If DestServer.AttemptDirectConnect OrElse DestServer.NextDirectConnectAttempt = New DateTime(1900, 1, 1) Then
                                            If DestServer.NextDirectConnectAttempt = New DateTime(1900, 1, 1) Then
                                                DestServer.NextDirectConnectAttempt = DateTime.UtcNow.AddMinutes(10)
                                            Else
                                                If DestServer.AttemptDirectConnect Then
                                                    DestServer.NextDirectConnectAttempt = DateTime.UtcNow.AddMinutes(30)
                                                Else
                                                    DestServer.NextDirectConnectAttempt = DateTime.UtcNow.AddHours(8)
                                                End If
                                            End If
                                            ' The connect runs on a long-running background task
                                            ' so this loop never waits on it. Its outcome is not
                                            ' checked here, and the path stays Waiting.
                                            Task.Factory.StartNew(Sub() DestServer.FileIOConnectToService(Guid.Empty, Nothing, m_TaskRequest.JobId, m_TaskRequest.JobDisplayId, False), TaskCreationOptions.LongRunning)
                                        End If
                                    End If
                                End If

                            End If
                        End If
                    End If
                End With
            Next

            ' now create the status for this file
            SyncLock m_LockFileCopyStatus
                ' The status object is replaced and filled inside the lock. Readers taking
                ' m_LockFileCopyStatus therefore see either the old status or a complete new
                ' one.
                m_FileCopyStatus = New FileActionStatus()
                With m_FileCopyStatus
                    .BytesCopied = 0
                    Dim DestLocalRootList As New List(Of String)
                    For Each SrcPath In m_TaskRequest.ActionPaths.Where(Function(ap) ap IsNot Nothing)
                        ' only list destinations that are actually copying to disk
                        If Not SrcPath.IsSourcePath AndAlso SrcPath.ActionResult = ActionPath.ActionResults.Waiting Then
                            ' Only destinations still Waiting are listed, so paths that failed
                            ' the direct connect above are left out. Entries read
                            ' "[server]root", for example "[SRV2]D:\Data".
                            DestLocalRootList.Add($"[{SrcPath.ComServerName}]{SrcPath.RootPath}")
                        End If
                    Next
                    .DestRoots = DestLocalRootList.ToArray
                    .FileAction = m_TaskRequest.FileAction
                    .FileName = m_TaskRequest.PrimaryFileName
                    ' This size comes from the open parameters of the source path before the
                    ' source is opened below. OpenFile reports the total size separately in
                    ' CurFileSize.
                    .FileSize = m_TaskRequest.ActionPaths(m_TaskRequest.SourcePathIdx).SuperOpenParams.CurFileSize
                    With m_TaskRequest.ActionPaths(m_TaskRequest.SourcePathIdx)
                        m_FileCopyStatus.SourceRoot = $"[{.ComServerName}]{.RootPath}"
                    End With
                    .StartTime = Date.UtcNow
                    .SubFolder = m_TaskRequest.Subfolder
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("FileCopyStatus: {0}", .ToString))
                End With
            End SyncLock
            SrcPath = m_TaskRequest.ActionPaths(m_TaskRequest.SourcePathIdx)
            FileIOItem = FileIOItem.CreateFileIOItem(JobState, m_TaskId, DataBlockSize)
            ' SrcPath.FileIOGuid links the source path to this item, which is added to
            ' m_CopyLocalFileIOItems under the write lock.
            SrcPath.FileIOGuid = FileIOItem.FileIOGuid
            Using lw As DorleTra.MELRADEXReaderWriterWait = DorleTra.MELRADEXReaderWriterWait.CreateWriteLock(m_LockCopyLocalFileIOItems)
                m_CopyLocalFileIOItems.Add(FileIOItem.FileIOGuid, FileIOItem)
            End Using

            ' try to create local dest and all remote destinations
            '  if the source is accessible without verifying all write servers
            '  are available then go ahead and start the MainCopyLoop
            SplitCopyRequest(False, False)

            ' SourceFileIsLocked is tested only after SplitCopyRequest. Without it the compare
            ' stops before the source is opened, so the Finally block closes nothing.
            If (m_TaskRequest.Flags And FileTaskRequest.RequestFlags.SourceFileIsLocked) = 0 Then
                ' a compare needs exclusive access to the source file
                CreatePathEvent(SrcPath, EventSeverity.MELRADEXFault, EventCategory.ComServer_DestinationFailure, MELRADEX_Msg(4307))
                MarkAllBusyPathsAction(ActionPath.ActionResults.Err_Network)
                Exit Sub
            End If

            ' so now open the source file, normal or BackupRead depending
            CurOpenFlags = SrcPath.OpenFlags
            ' From here on, events raised through m_CurActionPath are attached to the source
            ' path, both in this routine and in CompareFile.
            m_CurActionPath = SrcPath

            ShareFlags = ShareFlags.Read   ' During a copy the source is ALWAYS shared read
            SourceFilePathInfo = New MELRADEXPathInfo(FullPath(SrcPath))

            ' Only after this open succeeds does IsSourceOpen let the Finally block reset
            ' paths and close files.
            If OpenFile(FileIOItem, SrcPath, SourceFilePathInfo, MELRADEXEnums.AccessFlags.GenericRead, IntPtr.Zero, ShareFlags,
                        MELRADEXEnums.CreationFlags.OpenExisting, MELRADEXEnums.FileFlags.BackupSemantics Or MELRADEXEnums.FileFlags.SequentialScan, CurOpenFlags, "",, FileSetIdx, ReadOnlyOpen,, CurFileSize) Then
                IsSourceOpen = True
                If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Source File Size = {0:n0}, Total File Size = {1:n0}", SrcPath.SuperOpenParams.CurFileSize, CurFileSize))
            Else
                ' This exit comes before IsSourceOpen is set, so nothing is closed in the
                ' Finally block.
                InvalidateFileCopy(SrcPath, MELRADEX_Msg(2384))
                Exit Sub
            End If

            Dim ReportReopenErr As Boolean = False
            If (CurOpenFlags And MELRADEXFileRequest.MELRADEX_File_Request_Flags.ReadOnlySource) <> 0 Then
                For Each DestPath In m_TaskRequest.ActionPaths.Where(Function(ap) ap IsNot Nothing)
                    ' we MUST open all Download, normal files here
                    '  we can NOT open a Copy-Operation SourcePath here no matter what openFlags it 
                    '  has been assigned.  That would create a deadlock.
                    If Not DestPath.IsSourcePath AndAlso DestPath.ActionResult = ActionPath.ActionResults.Waiting Then
                        If (DestPath.OpenFlags And MELRADEXFileRequest.MELRADEX_File_Request_Flags.Shareable) = 0 Then
                            ' if the Dest is only FileRead or FileWrite then we can NOT 
                            ' open it because we already have the source open and our attempts at
                            ' reopening the source in FileRead mode will fail.
                            CreatePathEvent(m_CurActionPath, EventSeverity.Warning, EventCategory.ExecutionWarning, MELRADEX_Msg(2388))
                            ' On the first pass, ReportReopenErr forces a re-split for streams
                            ' when the source has more than one stream.
                            ReportReopenErr = True
                        Else
                            ' allow the MainCopyLoop to open the dest if possible
                            DestPath.OpenFlags = DestPath.OpenFlags Or MELRADEXFileRequest.MELRADEX_File_Request_Flags.ReadOnlySource
                        End If
                    End If
                Next
            Else
                ' Without ReadOnlySource on the source, no waiting destination may keep
                ' Shareable.
                For Each DestPath In m_TaskRequest.ActionPaths.Where(Function(ap) ap IsNot Nothing)
                    If Not DestPath.IsSourcePath AndAlso DestPath.ActionResult = ActionPath.ActionResults.Waiting Then
                        DestPath.OpenFlags = DestPath.OpenFlags And Not MELRADEXFileRequest.MELRADEX_File_Request_Flags.Shareable
                    End If
                Next
            End If

            ' A failure with m_TaskRequest.ex set counts as a network error. Without it, the
            ' destinations are re-split once without stream splitting. Both exits run the
            ' Finally cleanup, because the source is already open.
            If Not OpenDestinations(IntPtr.Zero) Then
                If m_TaskRequest.ex IsNot Nothing Then
                    SrcPath.ActionResult = ActionPath.ActionResults.Err_Network
                    m_RemoteRequestIsBusy = False
                    m_CopyRemoteDests.Clear()
                    m_CopyLocalDest = Nothing
                    Exit Sub
                Else
                    ' must have been an inUse error
                    m_SplitForStreams = False
                    SplitCopyRequest(False, False)
                    ' With no destinations left, the source is marked failed, and the Finally
                    ' block still closes it.
                    If NumberOfCopyDestinations = 0 Then
                        SrcPath.ActionResult = ActionPath.ActionResults.Err_Network
                        Exit Sub
                    End If
                End If
            End If

            ' When splitting produced no local destination, a clone of the request is used
            ' instead, with its source path set to Waiting.
            If m_CopyLocalDest Is Nothing Then
                m_CopyLocalDest = m_TaskRequest.Clone(False, False, False)
                m_CopyLocalDest.ActionPaths(m_TaskRequest.SourcePathIdx).ActionResult = ActionPath.ActionResults.Waiting
            End If

            ' DestCnt starts at 1 and the loop test is DestCnt <= 1, so the body runs once
            ' unless Exit Do or Exit Sub leaves it first. On that pass, DestCnt <>
            ' NumberOfStreams holds whenever the source has more than one stream.
            DestCnt = 1

            ' This Do-loop Compares the hash value of the Source to the hash value of every destination re-splitting the
            ' copy request if there where any difference.
            If (m_TaskRequest.Flags And FileTaskRequest.RequestFlags.SourceFileIsLocked) <> 0 AndAlso
                        (m_TaskRequest.ActionPaths(m_TaskRequest.SourcePathIdx).OpenFlags And MELRADEXFileRequest.MELRADEX_File_Request_Flags.BackupRead) = 0 Then

                ' we now have the source FileIOItem and File
                ' we have the write request destination File IO Items and Files (unless any are waiting)
                '  we need to calculate the file hash for the source and every destination.

                Do
                    ' the first loop Through the CopyDestinations will ALWAYS calculate the hash
                    ' based upon CopyLocationInfo.HashValue = Nothing 
                    '  => delete the item if we had to Re-CreateDestinations
                    If Not CalculateFileHash() Then
                        If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("CalculateFileHash returned false")
                    End If
                    If cMELRADEX.cMELRADEXLog.LogIsActive() Then
                        If m_TaskRequest.ActionPaths(m_TaskRequest.SourcePathIdx).CopyStats.HashValue Is Nothing Then
                            cMELRADEX.cMELRADEXLog.InsertMsg("Source hash value is Nothing")
                        Else
                            cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Source hash value={0}", BitConverter.ToString(m_TaskRequest.ActionPaths(m_TaskRequest.SourcePathIdx).CopyStats.HashValue)))
                            If DestCnt <> FileIOItem.NumberOfStreams Then
                                ' if this is first time through this loop and the source file has multiple streams
                                ' then it really changes when we have finished splitting for streams support.
                                m_TaskRequest.ActionPaths(m_TaskRequest.SourcePathIdx).ActionResult = ActionPath.ActionResults.Waiting
                            End If
                        End If
                    End If

                    ' Without a source hash no destination can be judged, so every busy path
                    ' is failed and the source exception names the file.
                    If m_TaskRequest.ActionPaths(m_TaskRequest.SourcePathIdx).ActionResult = ActionPath.ActionResults.Err_Network OrElse m_TaskRequest.ActionPaths(m_TaskRequest.SourcePathIdx).CopyStats.HashValue Is Nothing Then
                        ' if there is an error on the source or we do not have its hash value then we are done.
                        If m_TaskRequest.ActionPaths(m_TaskRequest.SourcePathIdx).ResultEx IsNot Nothing Then
                            m_TaskRequest.ActionPaths(m_TaskRequest.SourcePathIdx).ResultEx.AddMessagePrefix(String.Format(MELRADEX_Msg(4308) & MELRADEX_Msg(4309), FullPath(SrcPath)))
                        Else
                            m_TaskRequest.ActionPaths(m_TaskRequest.SourcePathIdx).ResultEx = New MELRADEXException(cMELRADEX, Nothing, 0, String.Format(MELRADEX_Msg(4308) & MELRADEX_Msg(4309), FullPath(SrcPath)),
                   EventSeverity.MELRADEXFault, EventCategory.ComServer_DestinationFailure, "")
                        End If
                        MarkAllBusyPathsAction(ActionPath.ActionResults.Err_Network)
                        Exit Sub
                    End If

                    ' this is not the source path so compare with the SourcePath
                    ' if the SourcePath HashValue is the same as a destination path HashValue then mark that dest as good
                    ' else mark it as bad
                    Dim DestHasError As Boolean = False
                    For Each DestPath In m_TaskRequest.ActionPaths.Where(Function(ap) ap IsNot Nothing)
                        With DestPath
                            If Not .IsSourcePath AndAlso
                                   (.ActionResult = ActionPath.ActionResults.Success_Compare OrElse .ActionResult = ActionPath.ActionResults.Waiting) Then

                                If cMELRADEX.cMELRADEXLog.LogIsActive Then
                                    If .CopyStats.HashValue Is Nothing Then
                                        cMELRADEX.cMELRADEXLog.InsertMsg("Destination hash value is Nothing")
                                    Else
                                        cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Destination hash value={0}", BitConverter.ToString(.CopyStats.HashValue)))
                                    End If
                                End If
                                ' The check above guarantees the source hash is set here. A
                                ' destination whose hash is Nothing cannot be shown to match, so
                                ' it fails as a mismatch and the other destinations are still judged.
                                If .CopyStats.HashValue Is Nothing OrElse Not m_TaskRequest.ActionPaths(m_TaskRequest.SourcePathIdx).CopyStats.HashValue.SequenceEqual(.CopyStats.HashValue) Then
                                    CreatePathEvent(DestPath, EventSeverity.Warning, EventCategory.ComServer_DestinationFailure, "Destination data does not match source data. ")
                                    .ActionResult = ActionPath.ActionResults.Err_Network
                                    DestHasError = True
                                Else
                                    CreatePathEvent(DestPath, EventSeverity.Information, EventCategory.ExecutionStatus, "Destination matches source. ")
                                    ' With more than one stream, a match on this pass is
                                    ' provisional. The destination goes back to Waiting and
                                    ' its hash is cleared so the next CalculateFileHash
                                    ' recomputes it.
                                    If DestCnt <> FileIOItem.NumberOfStreams Then
                                        ' set ActionResult = .ActionResults.Waiting because some streams may not have been
                                        ' attempted with the current number of streams.
                                        .ActionResult = ActionPath.ActionResults.Waiting
                                        .CopyStats.HashValue = Nothing
                                    End If
                                End If
                            ' Destinations that already failed count toward the re-split
                            ' decision, although they are not compared again.
                            ElseIf .ActionResult = ActionPath.ActionResults.Err_Network Then
                                DestHasError = True
                            End If
                        End With
                    Next

                    ' if the source file is split then re-split the request and 
                    '  re-create all destination files.

                    If FileIOItem.NumberOfStreams <> 1 AndAlso
                            (((DestCnt = 1) AndAlso ReportReopenErr) OrElse DestHasError) Then
                        ' if we have to re-create the destinations then it is possible that we should
                        ' have a different number of streams  
                        ' if we changed a destination BEFORE we used any then we can alter the desitination usage
                        ' only if DestCnt = 1.  DestCnt > 1 only occurs if we have previously recreated the destinations.
                        If cMELRADEX.cMELRADEXLog.LogIsActive Then
                            cMELRADEX.cMELRADEXLog.InsertMsg("Re-Splitting request for streams support")
                        End If

                        ' A re-split happens only when the source has several streams and
                        ' either a destination failed or, on the first pass, a non-shareable
                        ' destination was skipped. m_SplitForStreams must be set before the
                        ' call.
                        m_SplitForStreams = True
                        SplitCopyRequest(True, False)
                        ' Leaving the loop here still reaches the Success_Compare marking of
                        ' busy paths below.
                        If NumberOfCopyDestinations = 0 Then
                            ' we've gone thru all the responsive servers and failed to open any dest files.
                            ' or we encountered a serious error trying to re-open the dest files, however
                            ' since we have the source files open still we should try to keep the task running
                            ' to the extent possible.
                            Exit Do
                        End If
                    End If
                    DestCnt += 1
                Loop While DestCnt <= 1

                MarkAllBusyPathsAction(ActionPath.ActionResults.Success_Compare)
            ElseIf (m_TaskRequest.Flags And FileTaskRequest.RequestFlags.SourceFileIsLocked) <> 0 Then
                ' The source is read with BackupRead, whose blocks a hash of a plain destination
                ' cannot match: the local destinations are compared with it block by block.
                CompareDestinationBlocks(FileIOItem)
                MarkAllBusyPathsAction(ActionPath.ActionResults.Success_Compare)
            End If
        Catch ex As Exception
            ' Exceptions are recorded on the task and not rethrown.
            MELRADEX_AssertErrAttach(ex)
            CreateTaskException(ex)
        Finally
            If IsSourceOpen Then
                ' This reference is written back under FileIOService.LockFileTaskPool after
                ' the split and close calls below. That way m_TaskRequest ends as the request
                ' this cleanup began with.
                Dim SavedTaskRequest As FileTaskRequest = m_TaskRequest
                ' mark all but the source path as waiting again, unless their result is still unknown
                For Each DestPath In m_TaskRequest.ActionPaths.Where(Function(ap) ap IsNot Nothing)
                    ' Results set by the compare are overwritten with Waiting here,
                    ' Success_Compare and Err_Network included. The outcome for each
                    ' destination survives only in the path events already created.
                    If Not DestPath.IsSourcePath AndAlso DestPath.ActionResult <> ActionPath.ActionResults.Unknown Then
                        DestPath.ActionResult = ActionPath.ActionResults.Waiting
                    End If
                Next

                SplitCopyRequest(False, False)

                CloseDestinations(False, False)
                CloseFile(FileIOItem, m_TaskRequest.ActionPaths(m_TaskRequest.SourcePathIdx), False, False)

                SyncLock FileIOService.LockFileTaskPool
                    m_TaskRequest = SavedTaskRequest
                End SyncLock
            End If

            ' This runs on every exit path, including each early Exit Sub, so the push above
            ' is always matched.
            cMELRADEX.MELRADEX_RoutinePop(ModuleDepth)
        End Try
    End Sub

    ''' <summary>
    ''' Reads the next destination block into ReadbackBuf and checks end of file, offset and
    ''' length against the source block. Returns True only when source and destination reach end
    ''' of file on the same call; every other outcome returns False.
    ''' </summary>
    Public Function CompareFile(ByRef Buffer As IntPtr, ByRef NumberOfBytesToCompare As Integer,
                    ByRef SourceBlkType As Integer, ByRef DestBlkType As Integer,
                    ByRef SourceEOF As Boolean, ByRef DestEOF As Boolean,
                    ByRef SourceBlkOffset As Long, ByRef DestBlkOffset As Long,
                    UseBackupRead As Boolean,
                    ByRef ReadbackBuf As IntPtr, ByRef ReadbackBufSize As Integer,
                    FileSetIdx As Integer) As Boolean

        Dim ModuleDepth As Integer
        Dim NumberOfBytesCompared As Integer = 0
        Try
            ModuleDepth = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".CompareFile", 0)
            cMELRADEX.MELRADEX_ErrClear()
            ' this is the destination path so compare with the SourcePath
            ' if the SourcePath has the same content as this Destination then mark the dest as good
            ' else mark it as having an expected error

            Dim BytesRead As Integer
            Dim BytesWrit As Integer
            Dim FileSize As Long
            ' Bit 2048 of SourceBlkType is taken as the mark of a source block read with
            ' BackupRead.
            Dim SourceBackupRead As Boolean = ((SourceBlkType And 2048) <> 0)

            ' there are two basic types of Destination Path to consider:
            ' 1 DestIsSource: the source is open in MELRADEXFileRequest.MELRADEX_File_Request_Flags.BackupRead mode.
            ' 2 normal destination path
            If (UseBackupRead AndAlso SourceBackupRead) OrElse Not SourceBackupRead Then
                ' read a similar block of data from the destination
                If ReadbackBufSize < NumberOfBytesToCompare Then
                    ' ReadbackBuf is kept across calls through the ByRef pair and only grows.
                    ' For requests of 64K, 32K and 128K it is reallocated on the first and
                    ' third call only. The caller keeps whatever buffer is left in it.
                    cMELRADEX.MELRADEX_MemoryFree(ReadbackBuf)
                    ReadbackBuf = cMELRADEX.MELRADEX_MemoryAllocate(NumberOfBytesToCompare)
                    ReadbackBufSize = NumberOfBytesToCompare
                End If

                NumberOfBytesCompared = 0

                ' A failed read is treated as destination end of file, and no separate read
                ' error is raised.
                If Not ReadFileData(ReadbackBuf, ReadbackBufSize, NumberOfBytesToCompare, BytesRead, BytesWrit, FileSetIdx, FileSize, DestBlkOffset, DestBlkType) Then
                    DestEOF = True
                End If

                ' The end-of-file checks come first. A destination that ends early is
                ' therefore reported as an end-of-file mismatch rather than as an offset or
                ' length mismatch.
                If SourceEOF AndAlso Not DestEOF Then
                    CreatePathEvent(m_CurActionPath, EventSeverity.Warning, EventCategory.ComServer_DestinationFailure, MELRADEX_Msg(3451) & MELRADEX_Msg(3452) & CStr(SourceBlkOffset))
                ElseIf DestEOF AndAlso Not SourceEOF Then
                    CreatePathEvent(m_CurActionPath, EventSeverity.Warning, EventCategory.ComServer_DestinationFailure, MELRADEX_Msg(3453) & MELRADEX_Msg(3454) & CStr(DestBlkOffset))
                ElseIf DestEOF AndAlso SourceEOF Then
                    ' both hit EOF at same time
                    NumberOfBytesCompared = -1
                ElseIf DestBlkOffset <> SourceBlkOffset Then
                    CreatePathEvent(m_CurActionPath, EventSeverity.Warning, EventCategory.ComServer_DestinationFailure, MELRADEX_Msg(3455) & MELRADEX_Msg(3456) &
                        CStr(SourceBlkOffset) & MELRADEX_Msg(3457) & CStr(DestBlkOffset))
                ElseIf NumberOfBytesToCompare <> BytesRead Then
                    CreatePathEvent(m_CurActionPath, EventSeverity.Warning, EventCategory.ComServer_DestinationFailure, MELRADEX_Msg(3458) & MELRADEX_Msg(2337) &
                        CStr(SourceBlkOffset) & ". " & MELRADEX_Msg(3459) & CStr(NumberOfBytesToCompare) & MELRADEX_Msg(3460) & CStr(BytesRead))
                Else
                    ' The bytes that match from the start of the block; a difference is reported
                    ' at its offset in the file.
                    NumberOfBytesCompared = MatchingBytes(Buffer, ReadbackBuf, NumberOfBytesToCompare)
                    If NumberOfBytesCompared <> NumberOfBytesToCompare Then
                        CreatePathEvent(m_CurActionPath, EventSeverity.Warning, EventCategory.ComServer_DestinationFailure, MELRADEX_Msg(3461) & MELRADEX_Msg(2337) &
                            CStr(SourceBlkOffset + NumberOfBytesCompared))
                        If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(Environment.NewLine & String.Format("Source Buffer at offset={0:n0}, Destination Buffer at offset={1:n0}", SourceBlkOffset, DestBlkOffset), False)
                    End If
                End If
                ' Exit Try still runs the Finally block, which turns NumberOfBytesCompared
                ' into the result.
                Exit Try
            End If

            ' this is the destination path and it is the same as the source path
            NumberOfBytesCompared = 0
            ' Reached only when the source block came from BackupRead and UseBackupRead is
            ' False.
            CreatePathEvent(m_CurActionPath, EventSeverity.Warning, EventCategory.ComServer_DestinationFailure, MELRADEX_Msg(3462))
            Exit Try

        Catch ex As Exception
            CreateTaskException(ex)
        Finally
            ' The result is set in Finally so it holds on every exit, including after an
            ' exception.
            CompareFile = (NumberOfBytesCompared = -1)
            cMELRADEX.MELRADEX_RoutinePop(ModuleDepth)
        End Try
    End Function

    ''' <summary>The number of bytes, from the start, that two blocks of Length bytes have in common.</summary>
    Private Shared Function MatchingBytes(Block1 As IntPtr, Block2 As IntPtr, Length As Integer) As Integer
        Dim Bytes1(Length - 1) As Byte
        Dim Bytes2(Length - 1) As Byte
        Runtime.InteropServices.Marshal.Copy(Block1, Bytes1, 0, Length)
        Runtime.InteropServices.Marshal.Copy(Block2, Bytes2, 0, Length)
        For Idx As Integer = 0 To Length - 1
            If Bytes1(Idx) <> Bytes2(Idx) Then Return Idx
        Next
        Return Length
    End Function

    ''' <summary>
    ''' Compares each local destination of the compare with the source, read block by block from
    ''' SourceItem, through CompareFile. A destination that matches to the end of both files gets an
    ''' informational event; one that differs (CompareFile reports where) ends as Err_Network.
    ''' CompareFile reads each destination through ReadFileData, with the destination path's index
    ''' as its FileSetIdx.
    ''' </summary>
    Private Sub CompareDestinationBlocks(SourceItem As FileIOItem)
        Dim ModuleDepth As Integer
        Dim SourceBuf As IntPtr = IntPtr.Zero
        Dim ReadbackBuf As IntPtr = IntPtr.Zero
        Dim ReadbackBufSize As Integer = 0
        Try
            ModuleDepth = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".CompareDestinationBlocks", -2)
            If m_CopyLocalDest Is Nothing Then Exit Try

            ' The destinations still compared, each with its own position and end of file.
            Dim Dests As List(Of ActionPath) = m_CopyLocalDest.ActionPaths.Where(Function(ap) ap IsNot Nothing AndAlso Not ap.IsSourcePath AndAlso
                                                                                   ap.ActionResult = ActionPath.ActionResults.Waiting).ToList
            Dim DestOffsets(m_CopyLocalDest.ActionPaths.Length - 1) As Long
            Dim DestEOFs(m_CopyLocalDest.ActionPaths.Length - 1) As Boolean

            Dim Block(DataBlockSize - 1) As Byte
            SourceBuf = cMELRADEX.MELRADEX_MemoryAllocate(DataBlockSize)
            ' CompareFile reads a source block's BackupRead mark in bit 2048.
            Dim SourceBlkBits As Integer = If(SourceItem.UsingBackupRead, 2048, 0)
            Dim SourceEOF As Boolean = False
            Do While Dests.Count > 0 AndAlso Not CancelAction
                Dim BytesRead As Integer = 0
                Dim SourceBlkOffset As Long = 0
                Dim SourceBlkType As FileBuffer.sectDescFlags = FileBuffer.sectDescFlags.None
                If Not SourceItem.ReadBlock(Block, 0, DataBlockSize, BytesRead, SourceBlkOffset, SourceBlkType) OrElse BytesRead = 0 Then SourceEOF = True
                If BytesRead > 0 Then Runtime.InteropServices.Marshal.Copy(Block, 0, SourceBuf, BytesRead)

                For Each DestPath In Dests.ToArray
                    m_CurActionPath = DestPath
                    Dim DestBlkType As Integer = 0
                    If CompareFile(SourceBuf, BytesRead, SourceBlkBits, DestBlkType, SourceEOF, DestEOFs(DestPath.IdxPath), SourceBlkOffset,
                                   DestOffsets(DestPath.IdxPath), True, ReadbackBuf, ReadbackBufSize, DestPath.IdxPath) Then
                        CreatePathEvent(m_TaskRequest.ActionPaths(DestPath.IdxPath), EventSeverity.Information, EventCategory.ExecutionStatus, "Destination matches source. ")
                        Dests.Remove(DestPath)
                    ElseIf DestPath.ResultEx IsNot Nothing OrElse SourceEOF Then
                        ' CompareFile's report of the difference goes with it.
                        CreatePathEvent(m_TaskRequest.ActionPaths(DestPath.IdxPath), EventSeverity.Warning, EventCategory.ComServer_DestinationFailure, "Destination data does not match source data. ", DestPath.ResultEx)
                        m_TaskRequest.ActionPaths(DestPath.IdxPath).ActionResult = ActionPath.ActionResults.Err_Network
                        Dests.Remove(DestPath)
                    End If
                Next
                If SourceEOF Then Exit Do
            Loop

        Catch ex As Exception
            CreateTaskException(ex)
        Finally
            If SourceBuf <> IntPtr.Zero Then cMELRADEX.MELRADEX_MemoryFree(SourceBuf)
            If ReadbackBuf <> IntPtr.Zero Then cMELRADEX.MELRADEX_MemoryFree(ReadbackBuf)
            cMELRADEX.MELRADEX_RoutinePop(ModuleDepth)
        End Try
    End Sub

End Class
