' Copies one source file to every queued destination path of a file task request. It first checks
' that a source index exists and records the shared copy status once under a lock. It then
' connects to remote destination agents, or schedules those connections, while gathering the
' highest latency and the lowest throughput. Next it decides, per destination and then for the
' whole copy, whether delta transfer is used. The copy is either handed to a FileCatalyst helper
' or run as the fixed chain: open source, open destinations, set resume point, stream, verify,
' close. The Finally block tears down destination state, the local copy block task and every
' FileIO item registered in m_CopyLocalFileIOItems, and stores the transmitted byte count.
Imports DorleTra
Imports DorleTra.MELRADEXCommon
Imports MELRADEXFileIOShared
Imports MELRADEXThrottleLib
Imports PelneVex
Imports JaldaVia
Imports MELRADEXVssLibInterface
Imports System.IO
Imports MELRADEXComConfigLib
Imports Rebex.Networking
Imports Rebex
Imports Rebex.Net
Imports AltaNix
Imports MELRADEXComServiceSetLib
Imports RalveTec
Imports System.Runtime.InteropServices
Imports System.Net.Sockets
Imports FileRequestFlags = MELRADEXFileIOShared.MELRADEXFileRequest.MELRADEX_File_Request_Flags

Partial Friend Class FileTask

    Implements IDisposable

#Region "ProcessCopyFile"    'PROCESS TASK PathActions.FileCopyFile -------------------------------------------------------------------------
    ''' <summary>
    ''' Failures are reported through path events and ActionResult values, not through return
    ''' values; any exception is caught, the current path is invalidated and all busy paths are
    ''' marked aborted.
    ''' </summary>
    Private Sub ProcessCopyFile()
        Dim intMELRADEXRtn As Integer
        Dim fCompleted As Boolean
        ' Filled while streaming and passed to CloseDestinations in Finally, so destinations
        ' closed after an incomplete copy know whether the source hash was already sent.
        Dim fHashSourceSent As Boolean
        ' Set by reference in CopyFileOpenSource; only when it is true does Finally close the
        ' destinations and the source after an incomplete copy.
        Dim fDestinationsOpened As Boolean = False
        ' Declared outside Try so Finally can close it; it is also registered in
        ' m_CopyLocalFileIOItems, which is where Finally disposes it.
        Dim oFileIO As FileIOItem = Nothing
        Try
            ' Paired with MELRADEX_RoutinePop at the end of Finally, which still runs on every
            ' early Exit Sub below.
            intMELRADEXRtn = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".ProcessCopyFile", -2)
            ' A negative SourcePathIdx means no source path was resolved, so every non-null path
            ' gets an error event and nothing is copied.
            If m_TaskRequest.SourcePathIdx < 0 Then
                For Each Path As ActionPath In m_TaskRequest.ActionPaths.Where(Function(ap) ap IsNot Nothing)
                    CreatePathEvent(Path, EventSeverity.Error, EventCategory.NetWorkBasic, MELRADEX_Msg(4295) & MELRADEX_Msg(4296), Nothing, Integer.MinValue)
                Next
                Exit Sub
            End If
            ' Marks the request as copy-active before any connection or file work starts.
            m_TaskRequest.Flags = m_TaskRequest.Flags Or FileTaskRequest.RequestFlags.FileCopyActive
            'When there are multiple PathActions calls from a source we need to initialize the status information only once.
            SyncLock m_LockFileCopyStatus
                ' Only the first call creates the status; later calls for the same source find it
                ' set and leave it unchanged.
                If m_FileCopyStatus Is Nothing Then
                    m_FileCopyStatus = New FileActionStatus()
                    With m_FileCopyStatus
                        .BytesCopied = 0
                        Dim LstDestRoots As New List(Of String)()
                        For Each Path As ActionPath In m_TaskRequest.ActionPaths.Where(Function(ap) ap IsNot Nothing)
                            If Not Path.IsSourcePath Then
                                ' Each root is written as "[server]root", so server FS1 with root
                                ' D:\Data gives "[FS1]D:\Data". Only queued, non-source paths are
                                ' listed.
                                If Path.ActionResult = ActionPath.ActionResults.Queued Then LstDestRoots.Add(String.Format("[{0}]{1}", Path.ComServerName, Path.RootPath))
                            End If
                        Next
                        .DestRoots = LstDestRoots.ToArray
                        .FileAction = m_TaskRequest.FileAction
                        .FileName = m_TaskRequest.PrimaryFileName
                        ' The size is read from the source path's open parameters, so
                        ' SourcePathIdx must point at a non-null entry by this point.
                        .FileSize = m_TaskRequest.ActionPaths(m_TaskRequest.SourcePathIdx).SuperOpenParams.CurFileSize
                        With m_TaskRequest.ActionPaths(m_TaskRequest.SourcePathIdx)
                            m_FileCopyStatus.SourceRoot = String.Format("[{0}]{1}", .ComServerName, .RootPath)
                        End With
                        .StartTime = Date.UtcNow
                        .SubFolder = m_TaskRequest.Subfolder
                        If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("FileCopyStatus: {0}", .ToString), True, True)
                    End With
                End If
            End SyncLock
            ' The source agent is looked up by the parent server name; fSourceIsLocal is true only
            ' when that agent is the local service item itself.
            Dim oSourceAgent As ComServiceItem = FileIOService.cFileIOService.ServiceSet.FindServiceByComputerName(m_ParentServerName)
            Dim fSourceIsLocal As Boolean = False
            If oSourceAgent IsNot Nothing AndAlso oSourceAgent Is FileIOService.cFileIOService.ServiceSet.LocalServiceItem Then fSourceIsLocal = True
            ' Reset so that the loop below can keep the maximum latency and the minimum throughput
            ' over the destinations.
            JobState.LongestPingDuration = 0.0
            JobState.MinBytesPerMS = 0.0
            For Each FullPath As ActionPath In m_TaskRequest.ActionPaths.Where(Function(ap) ap IsNot Nothing)
                With FullPath
                    If .ActionResult = ActionPath.ActionResults.Queued AndAlso Not .IsSourcePath AndAlso .IdxPath <> m_TaskRequest.SourcePathIdx Then
                        ' A volume throttle is set only for drive-letter roots; "E:\Backup" yields
                        ' volume "E:", while UNC roots or roots shorter than two characters are
                        ' skipped.
                        If .MaxDiskBusyForVolume <> 0.0 AndAlso Len(.RootPath) >= 2 AndAlso .RootPath.Substring(1, 1) = ":" Then FileIOService.cFileIOService.SetVolumeThrottle(.RootPath.Substring(0, 2), .MaxDiskBusyForVolume)
                        Dim oDestAgent As ComServiceItem = FileIOService.cFileIOService.ServiceSet.FindOrCreateServiceItem(.ComServerName, .ComServiceAccessName, MFTEnums.AgentConfig_Flags.Service)
                        Dim ex As MELRADEXException = Nothing
                        ' Connection handling applies only to destinations on a remote agent that
                        ' differs from the source agent.
                        If oDestAgent IsNot FileIOService.cFileIOService.ServiceSet.LocalServiceItem AndAlso oDestAgent IsNot oSourceAgent Then
                            ' With a local source this process connects to the destination
                            ' directly; a failed connect turns that path into NetworkFault and
                            ' skips its latency and throughput figures.
                            If fSourceIsLocal Then
                                oDestAgent.AttemptDirectConnect = True
                                If Not oDestAgent.FileIOConnected OrElse oDestAgent.AgentVersion = 0 Then
                                    'If we are not acting as a service with the ability to proxy for a local agent we will
                                    'create a direct connection to the remote Agent and use that for all of our requests.
                                    oDestAgent.FileIOConnectToService(Guid.Empty, ex, m_TaskRequest.JobId, m_TaskRequest.JobDisplayId, False)
                                    If ex IsNot Nothing Then
                                        CreatePathEvent(FullPath, EventSeverity.Error, EventCategory.NetWorkData, "", ex, Integer.MinValue)
                                        .ActionResult = ActionPath.ActionResults.NetworkFault
                                        Continue For
                                    Else
                                        .ActionResult = ActionPath.ActionResults.Queued
                                    End If
                                End If
                            Else
                                ' With a remote source, an agent that is already connected only
                                ' needs its version fetched while AgentVersion is still 0; the
                                ' error argument is Nothing, so a failure here is not reported.
                                If oDestAgent.FileIOConnected Then
                                    If oDestAgent.AgentVersion = 0 Then
                                        'Get the agent version
                                        oDestAgent.FileIOConnectToService(Guid.Empty, Nothing, m_TaskRequest.JobId, m_TaskRequest.JobDisplayId, False)
                                    End If
                                Else
                                    ' A disconnected agent is retried in the background only once
                                    ' its scheduled time has passed.
                                    If oDestAgent.NextDirectConnectAttempt <= Date.UtcNow Then
                                        'A deferred direct connection is attempted again after 10 minutes, 30 minutes or 8 hours.
                                        If oDestAgent.AttemptDirectConnect OrElse oDestAgent.NextDirectConnectAttempt = #1/1/1900# Then
                                            If oDestAgent.NextDirectConnectAttempt = #1/1/1900# Then
                                                oDestAgent.NextDirectConnectAttempt = Date.UtcNow.AddMinutes(10.0)
                                            ElseIf oDestAgent.AttemptDirectConnect Then
                                                oDestAgent.NextDirectConnectAttempt = Date.UtcNow.AddMinutes(30.0)
                                            Else
                                                oDestAgent.NextDirectConnectAttempt = Date.UtcNow.AddHours(8.0)
                                            End If
                                            ' The connect runs on a long-running task, so this
                                            ' copy does not wait for it and continues with
                                            ' whatever connection exists now.
                                            Task.Factory.StartNew(AddressOf oDestAgent.DoDeferredConnect, TaskCreationOptions.LongRunning)
                                        End If
                                    End If
                                End If
                            End If
                        End If
                        ' LongestPingDuration ends as the highest Latency among the probed
                        ' destinations; it is compared with 20.0 later when deltas are decided.
                        If oDestAgent.Latency > JobState.LongestPingDuration Then JobState.LongestPingDuration = oDestAgent.Latency

                        Dim dblCoef As Double
                        Dim dblMaxMBPs As Double
                        MELRADEXThrottle.cMELRADEXThrottle.StatisticsForEndpoint(oDestAgent.ComServerNameUpper, dblCoef, dblMaxMBPs)
                        ' Starting from 0, the smallest reported maximum is kept; rates 50, 30 and
                        ' 80 leave 30. A destination reporting 0 is replaced by the next rate.
                        If JobState.MinBytesPerMS = 0.0 OrElse dblMaxMBPs < JobState.MinBytesPerMS Then JobState.MinBytesPerMS = dblMaxMBPs
                    End If
                End With
            Next

            m_CopyLocalDest = Nothing
            Dim SourceFullPath = m_TaskRequest.ActionPaths(m_TaskRequest.SourcePathIdx)
            Dim SourceOpenFlags = SourceFullPath.OpenFlags
            ' The source FileIO item is created here and its guid is stored on the source path and
            ' used as its registry key, so the cleanup in Finally can find and dispose it.
            oFileIO = FileIOItem.CreateFileIOItem(JobState, m_TaskId, DataBlockSize, ThreadPoolClass)
            oFileIO.TraceLogId = m_TaskRequest.JobDisplayId
            SourceFullPath.FileIOGuid = oFileIO.FileIOGuid
            ' A write lock is needed because Finally also removes entries from this dictionary.
            Using MELRADEXReaderWriterWait.CreateWriteLock(m_LockCopyLocalFileIOItems)
                m_CopyLocalFileIOItems.Add(oFileIO.FileIOGuid, oFileIO)
            End Using
            m_HasFtpDest = False
            Dim lngMaxBlockSize As Long = Long.MaxValue
            Dim fNewDestinationFile As Boolean = False
            Dim ioDeltaForce As Boolean = False
            Dim bolDeltasSuppressed As Boolean = False
            Dim NumberOfDestinations As Integer = 0
            Dim NumberOfDeltaDest As Integer = 0
            ' An index loop assigns the field m_CurActionPath, so the Catch block invalidates
            ' whichever path was being processed when an exception occurred.
            For intIdx As Integer = 0 To m_TaskRequest.ActionPaths.Length - 1
                m_CurActionPath = m_TaskRequest.ActionPaths(intIdx)
                If m_CurActionPath Is Nothing OrElse m_CurActionPath.ActionResult <> ActionPath.ActionResults.Queued Then Continue For
                With m_CurActionPath
                    If .IsSourcePath Then
                        ' A source on a FileCatalyst FTP server qualifies only if the name lacks
                        ' "－" and the size is over 2097152 bytes (2 MiB). m_HasFtpDest reflects
                        ' only destinations earlier in the array, so path order decides the flag.
                        If .IsFTP AndAlso .FtpProperties.IsFileCatalystServer AndAlso Not m_TaskRequest.PrimaryFileName.Contains("－") AndAlso
                                .SuperOpenParams.CurFileSize > 2097152L Then
                            If Not m_HasFtpDest Then m_FtpIsOnFileCatalyst = True Else m_FtpIsOnFileCatalyst = False
                        End If
                        m_SourceIsFtp = m_CurActionPath.IsFTP
                        ' A source under 2 MiB loses DeltasSupported; for example, 1,500,000 bytes
                        ' is below 2,097,152.
                        If .SuperOpenParams.CurFileSize < 2097152L Then
                            If (.OpenFlags And FileRequestFlags.DeltasSupported) <> 0 Then
                                cMELRADEX.cMELRADEXLog.InsertMsg("File is too small to use deltas. IdxPath=" & m_CurActionPath.IdxPath, True, True)
                                .OpenFlags = .OpenFlags And (Not FileRequestFlags.DeltasSupported)
                            End If
                            ioDeltaForce = False
                        End If
                    Else
                        ' Counts queued destinations; if the count stays at zero, the copy stops
                        ' below with an error event.
                        NumberOfDestinations += 1
                        ' Any destination that asks for an archive makes the source open request
                        ' include CreateArchive as well.
                        If (.OpenFlags And FileRequestFlags.CreateArchive) <> 0 Then SourceOpenFlags = SourceOpenFlags Or FileRequestFlags.CreateArchive
                        If m_TaskRequest.ActionPaths(intIdx).IsFTP Then
                            ' The FileCatalyst helper is chosen for an FTP destination only when
                            ' the source is not FTP. m_SourceIsFtp holds the value set when the
                            ' source path was visited, so this also depends on path order.
                            If m_TaskRequest.ActionPaths(intIdx).FtpProperties.IsFileCatalystServer AndAlso Not m_TaskRequest.PrimaryFileName.Contains("－") AndAlso
                                    m_TaskRequest.ActionPaths(m_TaskRequest.SourcePathIdx).SuperOpenParams.CurFileSize > 2097152L Then
                                If Not m_SourceIsFtp Then m_FtpIsOnFileCatalyst = True Else m_FtpIsOnFileCatalyst = False
                            End If
                            m_HasFtpDest = True
                        End If
                        If (.OpenFlags And FileRequestFlags.DeltasSupported) <> 0 Then
                            ' The first rule that matches wins. A destination on the same server
                            ' as the source is suppressed and sets bolDeltasSuppressed, which
                            ' blocks later forcing. A destination under 2 MiB is suppressed. A
                            ' destination whose agent is missing or below the minimum version,
                            ' unless it is on the request's own server, is suppressed. Every other
                            ' destination is counted as a delta destination.
                            If m_CurActionPath.ComServerNameUpper = m_TaskRequest.ActionPaths(m_TaskRequest.SourcePathIdx).ComServerNameUpper Then
                                .OpenFlags = .OpenFlags And (Not FileRequestFlags.DeltasSupported)
                                cMELRADEX.cMELRADEXLog.InsertMsg("Deltas suppressed on source machine, IdxPath=" & m_CurActionPath.IdxPath, True, True)
                                bolDeltasSuppressed = True
                                ioDeltaForce = False
                            ElseIf m_CurActionPath.SuperOpenParams.CurFileSize < 2097152L Then
                                .OpenFlags = .OpenFlags And (Not FileRequestFlags.DeltasSupported)
                                cMELRADEX.cMELRADEXLog.InsertMsg("Destination file is too small to use deltas. IdxPath=" & m_CurActionPath.IdxPath, True, True)
                                ioDeltaForce = False
                            Else
                                ' Minimum agent version for deltas, built by BytesToInt from the
                                ' bytes shown.
                                Dim ServiceVersion As Integer = cMELRADEX.BytesToInt(New Byte() {7, 2, 7, 10})
                                Dim DestServiceItem As ComServiceItem = FileIOService.cFileIOService.ServiceSet.FindServiceByComputerName(m_CurActionPath.ComServerNameUpper)
                                If DestServiceItem Is Nothing OrElse (DestServiceItem.AgentVersion < ServiceVersion AndAlso m_CurActionPath.ComServerNameUpper <> m_TaskRequest.ComServerNameUpper) Then
                                    .OpenFlags = .OpenFlags And (Not FileRequestFlags.DeltasSupported)
                                    cMELRADEX.cMELRADEXLog.InsertMsg("Deltas suppressed for old agent, IdxPath=" & m_CurActionPath.IdxPath, True, True)
                                    ioDeltaForce = False
                                Else
                                    NumberOfDeltaDest += 1
                                    ' Forcing needs block counts with hashes and no earlier
                                    ' same-server suppression; any later suppressed destination
                                    ' resets ioDeltaForce to False.
                                    If (.OpenFlags And FileRequestFlags.BlockCountSupportedWithHashes) <> 0 AndAlso Not bolDeltasSuppressed Then ioDeltaForce = True
                                End If
                            End If
                        End If
                        ' A destination with no last-write time and no prior archive version
                        ' counts as new, which disables deltas for all destinations below.
                        If m_CurActionPath.SuperOpenParams.CurLastWriteTime = 0 AndAlso m_CurActionPath.ArchiveVersionPrior = 0 Then fNewDestinationFile = True
                        If m_CurActionPath.SuperOpenParams.CurFileSize < lngMaxBlockSize Then lngMaxBlockSize = m_CurActionPath.SuperOpenParams.CurFileSize
                    End If
                End With
            Next

            ' Clears the flag on every queued destination and zeroes NumberOfDeltaDest, so the
            ' all-destinations test below cannot pass.
            If fNewDestinationFile OrElse m_HasFtpDest Then
                'No deltas when a destination file is new or a destination is FTP.
                For Each Path As ActionPath In m_TaskRequest.ActionPaths.Where(Function(ap) ap IsNot Nothing)
                    With Path
                        If .ActionResult = ActionPath.ActionResults.Queued AndAlso Not .IsSourcePath Then
                            .OpenFlags = .OpenFlags And (Not FileRequestFlags.DeltasSupported)
                        End If
                    End With
                Next
                NumberOfDeltaDest = 0
            End If

            ' With no queued destination, only the source gets an error event before exiting.
            If NumberOfDestinations = 0 Then
                CreatePathEvent(SourceFullPath, EventSeverity.Error, EventCategory.NetWorkBasic, MELRADEX_Msg(4297) & MELRADEX_Msg(4296), Nothing, Integer.MinValue)
                Exit Sub
            End If

            SplitCopyRequest(False, False)
            ' Deltas are used only if every destination qualified and either the longest latency
            ' is over 20.0 or forcing is on. With three qualifying destinations at pings 4, 25 and
            ' 8, the value 25 exceeds 20 and deltas are used; at 2, 5 and 8 without forcing,
            ' deltas are suppressed.
            If NumberOfDeltaDest = NumberOfDestinations Then
                If JobState.LongestPingDuration > 20.0 OrElse ioDeltaForce Then
                    'Maybe could go even higher or lower. In a LAN, Rsync is slower than just sending the file because it takes too much CPU to move a small file. Even at 5.0 rSync is slower than just resending.
                    SourceOpenFlags = SourceOpenFlags Or (FileRequestFlags.DeltasSupported Or FileRequestFlags.CreateArchive)
                    cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Using Deltas. LongestPingDuration={0:n3}ms, MinBytesPerMS={1:n0}, CurFileSize={2:n0}, ioDeltaForce={3}", JobState.LongestPingDuration, JobState.MinBytesPerMS, SourceFullPath.SuperOpenParams.CurFileSize, ioDeltaForce), True, True)
                    ' Skips the block below that strips DeltasSupported from the source and from
                    ' all paths.
                    GoTo UseDeltas_Set
                End If
            End If
            ' The suppression reason is logged only when every destination qualified; a latency of
            ' exactly 0 is reported as missing network data.
            If cMELRADEX.cMELRADEXLog.LogIsActive AndAlso NumberOfDeltaDest = NumberOfDestinations Then
                If JobState.LongestPingDuration = 0.0 Then
                    cMELRADEX.cMELRADEXLog.InsertMsg("The use of deltas was suppressed because there is insufficient network performance data. " & Environment.NewLine & String.Format("LongestPingDuration={0:n3}ms, MinBytesPerMS={1:n0}, CurFileSize={2:n0}, ioDeltaForce={3}", JobState.LongestPingDuration, JobState.MinBytesPerMS, SourceFullPath.SuperOpenParams.CurFileSize, ioDeltaForce), True, True)
                Else
                    cMELRADEX.cMELRADEXLog.InsertMsg("The use of deltas was suppressed because the network appears to be a LAN. " & Environment.NewLine & String.Format("LongestPingDuration={0:n3}ms, MinBytesPerMS={1:n0}, CurFileSize={2:n0}, ioDeltaForce={3}", JobState.LongestPingDuration, JobState.MinBytesPerMS, SourceFullPath.SuperOpenParams.CurFileSize, ioDeltaForce), True, True)
                End If
            End If
            ' Reached whenever deltas are not used, so the source and every path lose
            ' DeltasSupported together and cannot disagree.
            SourceOpenFlags = SourceOpenFlags And (Not FileRequestFlags.DeltasSupported)
            For Each FullPath As ActionPath In m_TaskRequest.ActionPaths.Where(Function(ap) ap IsNot Nothing)
                FullPath.OpenFlags = FullPath.OpenFlags And (Not FileRequestFlags.DeltasSupported)
            Next

UseDeltas_Set:
            ' The FileCatalyst helper performs the whole copy, so the open, stream and verify
            ' chain is skipped; Finally still cleans up.
            If m_FtpIsOnFileCatalyst Then
                m_FileCatalystHelper = New MELRADEXFileCatalyst(m_TaskRequest, Me)
                m_FileCatalystHelper.CopyFile()
                Exit Sub
            End If

            Dim fError As Boolean = False
            Dim aHashSource As Byte() = Nothing
            Dim fSkipJustCopyTheFile As Boolean = False
            Dim CreateLocalArchive As Boolean = False

            ' Each CopyFile step returns False to stop the copy and reports its own events; this
            ' one also sets CreateLocalArchive, fDestinationsOpened, fSkipJustCopyTheFile and
            ' fError by reference.
            If Not CopyFileOpenSource(SourceOpenFlags, SourceFullPath, oFileIO, CreateLocalArchive, fDestinationsOpened, fSkipJustCopyTheFile, fError) Then
                Exit Sub
            End If
            ' NumberOfCopyDestinations is checked again once the source is open; if it is zero,
            ' the copy stops with an error event.
            If NumberOfCopyDestinations = 0 Then
                CreatePathEvent(SourceFullPath, EventSeverity.Error, EventCategory.NetWorkBasic, MELRADEX_Msg(4297) & MELRADEX_Msg(4296), Nothing, Integer.MinValue)
                Exit Sub
            End If

            Dim intFileHandle As IntPtr = IntPtr.Zero
            ' The raw source handle is passed to OpenDestinations only for a local archive, and
            ' IntPtr.Zero otherwise; oFileIO still owns and closes the handle.
            If CreateLocalArchive Then intFileHandle = oFileIO.FileHandle.DangerousGetHandle()

            If CancelAction Then Exit Sub

            Dim fUseDeltas As Boolean = (SourceOpenFlags And FileRequestFlags.DeltasSupported) <> 0
            If Not OpenDestinations(intFileHandle) Then
                ' A set m_TaskRequest.ex is taken as a failure on the source agent, so the source
                ' is aborted and remote destination state is cleared. Otherwise the request is
                ' split again and the copy goes on with the remaining destinations.
                If m_TaskRequest.ex IsNot Nothing Then
                    'An exception on the source Agent.
                    SourceFullPath.ActionResult = ActionPath.ActionResults.ErrorActionAborted
                    m_RemoteRequestIsBusy = False
                    m_CopyRemoteDests.Clear()
                    m_CopyLocalDest = Nothing
                    Exit Sub
                Else
                    SplitCopyRequest(False, False)
                End If
            End If

            If NumberOfCopyDestinations = 0 Then
                SourceFullPath.ActionResult = ActionPath.ActionResults.ErrorActionAborted
                Exit Sub
            End If
            ' If any queued destination lost DeltasSupported while being opened, the source drops
            ' it too, so every destination receives full data.
            If (SourceOpenFlags And FileRequestFlags.DeltasSupported) <> 0 Then
                For Each Fi As ActionPath In m_TaskRequest.ActionPaths.Where(Function(fn) fn IsNot Nothing)
                    If Not Fi.IsSourcePath AndAlso Fi.ActionResult = ActionPath.ActionResults.Queued AndAlso (Fi.OpenFlags And FileRequestFlags.DeltasSupported) = 0 Then
                        SourceOpenFlags = SourceOpenFlags And Not FileRequestFlags.DeltasSupported
                        Exit For
                    End If
                Next
            End If

            Dim FileSizeChanges As Integer = 0
            ' FileSizeChanges is filled by the resume step and passed to the streaming step.
            If Not CopyFileSetResumePoint(SourceOpenFlags, SourceFullPath, oFileIO, m_HasFtpDest, FileSizeChanges) Then
                Exit Sub
            End If
            ' Stays true through streaming and verification; Finally resets it.
            m_CopyBusy = True
            ' A streaming failure marks the source path aborted before exiting.
            If Not CopyFileEachStream(oFileIO, SourceOpenFlags, SourceFullPath, aHashSource, fHashSourceSent, fError, FileSizeChanges) Then
                m_TaskRequest.ActionPaths(m_TaskRequest.SourcePathIdx).ActionResult = ActionPath.ActionResults.ErrorActionAborted
                Exit Sub
            End If
            ' Verification compares against the source hash gathered while streaming, and uses
            ' fHashSourceSent to know whether it was sent.
            If Not CopyFileVerifyCopy(SourceFullPath, fSkipJustCopyTheFile, fHashSourceSent, oFileIO, aHashSource, SourceOpenFlags, m_HashProvider) Then
                Exit Sub
            End If

            SplitCopyRequest(False, False)
            ' The True argument is used on this completed path; an incomplete copy closes with
            ' False and fHashSourceSent in Finally.
            CloseDestinations(True, False)

            'Send delete orphans requests for the aborted paths that still hold a FileIO item.
            For Each ap As ActionPath In m_TaskRequest.ActionPaths.Where(Function(p) p IsNot Nothing)
                ' Only aborted paths that still hold a FileIO guid need orphan cleanup; the guid
                ' is cleared at the end of each pass, so a path is cleaned once.
                If ap.ActionResult <> ActionPath.ActionResults.ErrorActionAborted OrElse ap.FileIOGuid = Guid.Empty Then Continue For
                ' A path on the request's own server is closed locally through its FileIO item and
                ' marked Failed.
                If m_TaskRequest.ComServerNameUpper = ap.ComServerNameUpper Then
                    'This logic should never be executed. The processing of File Ops should never occur on the parent Agent.
                    Dim oFileOpsFileIO As FileIOItem = FileIOItem.GetFileIOClass(ap.FileIOGuid, Me.ThreadPoolClass)
                    If oFileOpsFileIO IsNot Nothing Then
                        CreatePathEvent(ap, EventSeverity.Warning, EventCategory.FileIODataDetail, String.Format("FileIOItem not found for RootPath={0}", ap.RootPath), Nothing, Integer.MinValue)
                        ap.ActionResult = ActionPath.ActionResults.Failed
                        oFileOpsFileIO.PathServerName = ap.ServerName
                        CloseFile(oFileOpsFileIO, ap, False, False)
                    End If
                Else
                    ' Any other path gets a clone of the request turned into
                    ' FileOperationDeleteOrphans with no flags. Only the matching path is set back
                    ' to Queued, and the request is routed to that path's agent.
                    Dim oSendRequest As FileTaskRequest = m_TaskRequest.Clone(False, False, False)
                    PrepDestinationRequest(oSendRequest)
                    oSendRequest.FileAction = FileTaskRequest.ActionRequests.FileOperationDeleteOrphans
                    oSendRequest.Flags = FileTaskRequest.RequestFlags.None
                    For Each FullPath As ActionPath In oSendRequest.ActionPaths.Where(Function(p) p IsNot Nothing)
                        If FullPath.IdxPath = ap.IdxPath Then
                            FullPath.ActionResult = ActionPath.ActionResults.Queued
                            oSendRequest.ServiceItem = Nothing
                            oSendRequest.ComServiceAccessName = ap.ComServiceAccessName
                            oSendRequest.ComServerName = ap.ComServerName
                            oSendRequest.SourceId = Guid.Empty
                            ' When the target is the parent source agent, the parent source id and
                            ' service item are reused instead of a fresh lookup.
                            If oSendRequest.ComServerNameUpper = m_ParentSourceAgent.ComServerNameUpper Then
                                'This should never be executed. This will only happen if the request has been queued on the source Agent.
                                oSendRequest.SourceId = m_ParentSourceId
                                oSendRequest.ServiceItem = m_ParentSourceAgent
                            End If
                            oSendRequest.AgentReg1 = FullPath.AgentReg1
                            oSendRequest.AgentReg2 = FullPath.AgentReg2
                            Exit For
                        End If
                    Next
                    ' Sent through the parent source agent with its source id.
                    FileIOService.cFileIOService.SendRequestToRemotes(oSendRequest, Nothing, m_ParentSourceId, m_ParentSourceAgent, False)
                End If
                ap.FileIOGuid = Guid.Empty
            Next
            For Each Path As ActionPath In m_TaskRequest.ActionPaths.Where(Function(ap) ap IsNot Nothing)
                ' Only queued destinations, meaning those still in good standing after the copy,
                ' get a completion event.
                If Path.IsSourcePath OrElse Path.ActionResult <> ActionPath.ActionResults.Queued OrElse Path.ActionResult <> ActionPath.ActionResults.Queued Then Continue For
                ' The path's current exception is detached before the event is created and added
                ' back to ResultEx afterwards.
                Dim ExtractPathException As MELRADEXException = Path.ResultEx : Path.ResultEx = Nothing
                Dim strSnapShot As String = ""
                ' The snapshot note comes from the source flags: a snapshot-destination message,
                ' with an extra retry note when an old snapshot was reused, or otherwise a
                ' hard-link archive message.
                If (SourceOpenFlags And FileRequestFlags.CreateSnapShotDest) <> 0 Then
                    strSnapShot = MELRADEX_Msg(4958)
                    If (SourceOpenFlags And FileRequestFlags.ReUseOldSnapshot) <> 0 Then strSnapShot &= "An old snapshot was used and a retry has been queued. "
                ElseIf (SourceOpenFlags And FileRequestFlags.ArchiveUsesHardLinks) <> 0 Then
                    strSnapShot = MELRADEX_Msg(4959)
                End If
                Dim strResumeUsed As String = ""
                ' The resume note appears only for a nonzero resume point; 1048576 yields " File
                ' resume used starting at location 1,048,576."
                If m_LowestResumePoint <> 0 Then strResumeUsed = String.Format(" File resume used starting at location {0:n0}.", m_LowestResumePoint)
                ' History paths report their archive version. Names ending in ".~~A" report an
                ' added archive when CurLastWriteTime is 0 and a replaced one otherwise. All other
                ' files use the same 0 test to pick between the two messages.
                If (Path.Flags And FileQueryFlags.IsHistory) <> 0 Then
                    CreatePathEvent(Path, EventSeverity.Info, EventCategory.File, String.Format(MELRADEX_Msg(4960) & MELRADEX_Msg(4961), Path.ArchiveVersion) & strSnapShot & strResumeUsed, Nothing, Integer.MinValue)
                ElseIf Path.FileName.EndsWith(".~~A") Then
                    If Path.SuperOpenParams.CurLastWriteTime = 0 Then
                        CreatePathEvent(Path, EventSeverity.Info, EventCategory.InformationOnlyDetail, String.Format("Added archive file {0}. ", Path.FileName) & strSnapShot & strResumeUsed, Nothing, Integer.MinValue)
                    Else
                        CreatePathEvent(Path, EventSeverity.Info, EventCategory.InformationOnlyDetail, String.Format("Replaced archive file {0}. ", Path.FileName) & strSnapShot & strResumeUsed, Nothing, Integer.MinValue)
                    End If
                Else
                    If Path.SuperOpenParams.CurLastWriteTime = 0 Then
                        CreatePathEvent(Path, EventSeverity.Info, EventCategory.InformationOnlyDetail, MELRADEX_Msg(491) & strSnapShot & strResumeUsed, Nothing, Integer.MinValue)
                    Else
                        CreatePathEvent(Path, EventSeverity.Info, EventCategory.InformationOnly, MELRADEX_Msg(493) & strSnapShot & strResumeUsed, Nothing, Integer.MinValue)
                    End If
                End If
                If ExtractPathException IsNot Nothing Then Path.ResultEx.AddNew(ExtractPathException, 0, "", Nothing, Nothing, "")
            Next

            ' The source is made current before it is closed, so a failure while closing is
            ' charged to the source path.
            m_CurActionPath = SourceFullPath
            CloseFile(oFileIO, SourceFullPath, False, False)
            ' Set only after the source is closed; Finally uses it to skip closing files a second
            ' time.
            fCompleted = True
        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex, "", "")
            ' Invalidates whatever path m_CurActionPath held when the exception was thrown.
            InvalidateFileCopy(m_CurActionPath, MELRADEXException.MELRADEX_ExceptionMessage(ex), Nothing)
            MarkAllBusyPathsAction(ActionPath.ActionResults.ErrorActionAborted)
        Finally
            If Not fCompleted Then
                ' Cleanup after an incomplete copy runs only if destinations were opened; it then
                ' closes them and the source file.
                If fDestinationsOpened Then
                    CloseDestinations(False, fHashSourceSent)
                    m_CurActionPath = m_TaskRequest.ActionPaths(m_TaskRequest.SourcePathIdx)
                    CloseFile(oFileIO, m_CurActionPath, False, False)
                End If
            End If
            ' The block-resend counter is logged and reset so the next copy starts counting from
            ' zero.
            If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Number of file blocks resent for Udp = {0}", m_NumberOfFileBlocksResent), True, True)
            m_NumberOfFileBlocksResent = 0
            ' The mutex guards clearing the local and remote destination state and ending the
            ' local copy block task; it is released before the FileIO items are disposed.
            m_LockCopyDests.WaitOne()
            m_CopyLocalDest = Nothing
            If m_CopyRemoteDests IsNot Nothing Then
                m_RemoteRequestIsBusy = False
                m_CopyRemoteDests.Clear()
                m_CopyRemoteDests = Nothing
            End If
            If m_LocalCopyBlockTask IsNot Nothing Then
                FileIOService.cFileIOService.TerminateCopyBlockTask(m_LocalCopyBlockTask.OriginFileTaskId)
                m_LocalCopyBlockTask = Nothing
            End If
            m_LockCopyDests.ReleaseMutex()
            If m_CopyLocalFileIOItems IsNot Nothing Then
                ' Items are removed one at a time under the write lock and disposed outside it.
                ' Once the dictionary is empty it is set to Nothing, which ends the loop on the
                ' next pass.
                Do
                    Dim oLocalFileIO As FileIOItem = Nothing
                    Using MELRADEXReaderWriterWait.CreateWriteLock(m_LockCopyLocalFileIOItems)
                        If m_CopyLocalFileIOItems IsNot Nothing AndAlso m_CopyLocalFileIOItems.Count > 0 Then
                            oLocalFileIO = m_CopyLocalFileIOItems.Values.ElementAtOrDefault(0)
                            m_CopyLocalFileIOItems.Remove(m_CopyLocalFileIOItems.Keys.ElementAtOrDefault(0))
                        Else
                            m_CopyLocalFileIOItems = Nothing
                        End If
                    End Using
                    If oLocalFileIO Is Nothing Then Exit Do
                    Dim LocalFileIOGuid As Guid = oLocalFileIO.FileIOGuid
                    FileIOItem.DisposeFileIOClass(LocalFileIOGuid)
                Loop
            End If
            ' Stores the encoded bytes read plus the encoded bytes written that were recorded for
            ' this task; 400 read and 600 written give 1000.
            With MELRADEXThrottle.cMELRADEXThrottle.StatisticsForTask(TaskId, JobState.JobId)
                m_TaskRequest.BytesTransmitted = .ReadEncodedBytes + .WriteEncodedBytes
            End With
            ' Reset before RoutinePop so that every exit path leaves the copy marked as not busy.
            m_CopyBusy = False
            cMELRADEX.MELRADEX_RoutinePop(intMELRADEXRtn)
        End Try
    End Sub
#End Region

End Class
