Imports System.Threading
Imports System.IO.MemoryMappedFiles
Imports DorleTra
Imports DorleTra.MELRADEXCommon
Imports MELRADEXComServiceSetLib
Imports MELRADEXFileIOShared

' FileTask's copy engine (used by the other FileTask files, the service, CopyBlockTask and
' DeltaSignatureItem): how a copy request is split
' into the destinations on this computer and one request per other computer, how those
' destinations are opened, written, waited on, paused and resumed, and the threads that serve the
' requests other tasks hand to this one (delta needs and blocks, pauses, copy blocks).
'
' The requests this engine sends to another computer's service: OpenFiles opens that computer's
' destinations (its FileIOGuids come back in the paths), CopyBlock carries one block to them,
' DeltaFile_PrepareToCopy positions them at the resume point, and CloseDestinations sends
' CopyClose or CopyCancel.
Partial Friend Class FileTask
    Implements IDisposable

#Region "Copy Engine Variables"

    Private m_FileCatalystHelper As MELRADEXFileCatalyst

    ''' <summary>Buffers counted for RequestBufferReply.</summary>
    Private m_BufferSentCount As Integer

    ''' <summary>Set when a destination reported a copy-block error; the next WaitForDestWrites returns False.</summary>
    Private m_DestWriteFailed As Boolean

    ''' <summary>One block sent to the destinations of one other computer and not yet waited for.</summary>
    Private Class PendingDestWrite
        Public Property Buffer As FileBuffer
        Public Property Request As FileTaskRequest
        Public Property Sender As FileIOService.AsyncSendRequestToRemotes
        Public Property Result As IAsyncResult
        Public Property ReleaseBuffer As Boolean
    End Class

    ''' <summary>Remote block writes in the order they were sent (locked on itself).</summary>
    Private ReadOnly m_PendingDestWrites As New List(Of PendingDestWrite)

    ''' <summary>
    ''' The results under which the copy code keeps a path in the copy (each routine of the copy
    ''' names the state its own way). Any other result means the path has left the copy.
    ''' </summary>
    Private Shared ReadOnly s_CopyPathActiveResults As ActionPath.ActionResults() = {
        ActionPath.ActionResults.Busy, ActionPath.ActionResults.Queued, ActionPath.ActionResults.Started,
        ActionPath.ActionResults.Unknown, ActionPath.ActionResults.ExistsProcessNow, ActionPath.ActionResults.InProcess,
        ActionPath.ActionResults.Executed, ActionPath.ActionResults.Waiting, ActionPath.ActionResults.eNone,
        ActionPath.ActionResults.Pending}

#End Region

#Region "Split"

    Private Shared Function IsCopyPathActive(ByVal ActnPath As ActionPath) As Boolean
        Return s_CopyPathActiveResults.Contains(ActnPath.ActionResult)
    End Function

    ''' <summary>The destination paths of the task's request (not the source).</summary>
    Private Function DestinationPaths(ByVal Request As FileTaskRequest) As IEnumerable(Of ActionPath)
        If Request Is Nothing OrElse Request.ActionPaths Is Nothing Then Return New ActionPath() {}
        Return Request.ActionPaths.Where(Function(p) p IsNot Nothing AndAlso Not p.IsSourcePath AndAlso p.IdxPath <> m_TaskRequest.SourcePathIdx)
    End Function

    ''' <summary>
    ''' Whether a destination can take the streams after the data stream. Under MFT the ones that
    ''' cannot were given FILE-Attributes sim streams, so all of them go on.
    ''' </summary>
    Private Function DestTakesStreams(ByVal ActnPath As ActionPath, ByVal IsMFT As Boolean) As Boolean
        If IsMFT Then Return True
        If (ActnPath.Flags And ActionPath.ActionPathFlags.DisableStreamSupport) <> 0 OrElse ActnPath.IsFTP Then Return False
        Dim FileIO As FileIOItem = Nothing
        Using MELRADEXReaderWriterWait.CreateReadLock(m_LockCopyLocalFileIOItems)
            If m_CopyLocalFileIOItems IsNot Nothing AndAlso m_CopyLocalFileIOItems.TryGetValue(ActnPath.FileIOGuid, FileIO) Then Return FileIO.CanWriteStreams
        End Using
        Return True
    End Function

    ''' <summary>
    ''' Splits the copy request into the destinations on this computer (m_CopyLocalDest, whose
    ''' paths are the task request's own) and one request per other computer (m_CopyRemoteDests,
    ''' keyed by its upper-case name). Called again after failures, it drops the destinations that
    ''' have left the copy: a local one's file is closed (kept for a resume), another computer is
    ''' told to cancel its paths. With SplitForStreams, once the data stream is copied
    ''' (m_SplitForStreams), the destinations that take no further stream are closed as copied.
    ''' </summary>
    Private Sub SplitCopyRequest(ByVal SplitForStreams As Boolean, Optional ByVal IsMFT As Boolean = False)
        Dim RoutineEntry As Integer
        Dim LocalLeaving As New List(Of ActionPath)
        Dim LocalFinished As New List(Of ActionPath)
        Dim RemoteLeaving As New Dictionary(Of String, List(Of ActionPath))(StringComparer.OrdinalIgnoreCase)
        Dim RemoteFinished As New Dictionary(Of String, List(Of ActionPath))(StringComparer.OrdinalIgnoreCase)

        Try
            RoutineEntry = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".SplitCopyRequest", -2)
            If m_TaskRequest.ActionPaths Is Nothing Then Exit Try
            Dim LocalServer As String = m_TaskRequest.ComServerNameUpper
            Dim StreamSplit As Boolean = SplitForStreams AndAlso m_SplitForStreams

            Using New MELRADEXMutexWait(m_LockCopyDests)
                Dim LocalPaths As New List(Of ActionPath)
                Dim RemotePaths As New Dictionary(Of String, List(Of ActionPath))(StringComparer.OrdinalIgnoreCase)

                For Each ap As ActionPath In DestinationPaths(m_TaskRequest)
                    Dim IsLocal As Boolean = (ap.ComServerNameUpper = LocalServer)
                    Dim Leaving As Boolean = Not IsCopyPathActive(ap)
                    Dim Finished As Boolean = False
                    ' A destination without stream support has its whole data stream by now.
                    If Not Leaving AndAlso StreamSplit AndAlso Not DestTakesStreams(ap, IsMFT) Then Finished = True

                    If Not Leaving AndAlso Not Finished Then
                        If IsLocal Then
                            LocalPaths.Add(ap)
                        Else
                            If Not RemotePaths.ContainsKey(ap.ComServerNameUpper) Then RemotePaths.Add(ap.ComServerNameUpper, New List(Of ActionPath))
                            RemotePaths(ap.ComServerNameUpper).Add(ap)
                        End If
                    ElseIf ap.FileIOGuid <> Guid.Empty Then
                        ' Only a destination that holds an open file has something to end.
                        If IsLocal Then
                            If Finished Then LocalFinished.Add(ap) Else LocalLeaving.Add(ap)
                        Else
                            Dim Target = If(Finished, RemoteFinished, RemoteLeaving)
                            If Not Target.ContainsKey(ap.ComServerNameUpper) Then Target.Add(ap.ComServerNameUpper, New List(Of ActionPath))
                            Target(ap.ComServerNameUpper).Add(ap)
                        End If
                    End If
                Next

                ' The local split shares the task request's path objects, so whatever happens to a
                ' local destination shows in the task request at once.
                If LocalPaths.Count = 0 Then
                    m_CopyLocalDest = Nothing
                Else
                    Dim LocalRequest As FileTaskRequest = m_TaskRequest.Clone(False, False, False)
                    LocalRequest.Buffer = Nothing
                    LocalRequest.FileBuffers = Nothing
                    ReDim LocalRequest.ActionPaths(m_TaskRequest.ActionPaths.Length - 1)
                    If m_TaskRequest.SourcePathIdx >= 0 Then LocalRequest.ActionPaths(m_TaskRequest.SourcePathIdx) = m_TaskRequest.ActionPaths(m_TaskRequest.SourcePathIdx)
                    For Each ap In LocalPaths
                        LocalRequest.ActionPaths(ap.IdxPath) = ap
                    Next
                    m_CopyLocalDest = LocalRequest
                End If

                ' One request per other computer: a copy of the task request that holds the source
                ' path and that computer's destinations, addressed to that computer's service.
                Dim NewRemoteDests As New Dictionary(Of String, FileTaskRequest)(StringComparer.OrdinalIgnoreCase)
                For Each Server As String In RemotePaths.Keys
                    Dim FirstPath As ActionPath = RemotePaths(Server)(0)
                    Dim PrevRequest As FileTaskRequest = Nothing
                    If m_CopyRemoteDests IsNot Nothing Then m_CopyRemoteDests.TryGetValue(Server, PrevRequest)
                    Dim ServerRequest As FileTaskRequest = m_TaskRequest.Clone(False, False, False)
                    With ServerRequest
                        .Buffer = Nothing
                        .FileBuffers = Nothing
                        ReDim .ActionPaths(m_TaskRequest.ActionPaths.Length - 1)
                        If m_TaskRequest.SourcePathIdx >= 0 AndAlso m_TaskRequest.ActionPaths(m_TaskRequest.SourcePathIdx) IsNot Nothing Then
                            .ActionPaths(m_TaskRequest.SourcePathIdx) = m_TaskRequest.ActionPaths(m_TaskRequest.SourcePathIdx).Clone
                        End If
                        For Each ap In RemotePaths(Server)
                            .ActionPaths(ap.IdxPath) = ap.Clone
                        Next
                        .ServiceItem = Nothing
                        .ComServerName = FirstPath.ComServerName
                        .ComServiceAccessName = FirstPath.ComServiceAccessName
                        .SourceId = Guid.Empty
                        ' Only a destination on the parent agent's computer travels under the
                        ' parent's source id and service item.
                        If m_ParentSourceAgent IsNot Nothing AndAlso .ComServerNameUpper = m_ParentSourceAgent.ComServerNameUpper Then
                            .SourceId = m_ParentSourceId
                            .ServiceItem = m_ParentSourceAgent
                        End If
                        .AgentReg1 = FirstPath.AgentReg1
                        .AgentReg2 = FirstPath.AgentReg2
                        If PrevRequest IsNot Nothing Then .UseUdpTransport = PrevRequest.UseUdpTransport
                    End With
                    NewRemoteDests.Add(Server, ServerRequest)
                Next
                If m_CopyRemoteDests Is Nothing Then
                    m_CopyRemoteDests = NewRemoteDests
                Else
                    m_CopyRemoteDests.Clear()
                    For Each Entry In NewRemoteDests
                        m_CopyRemoteDests.Add(Entry.Key, Entry.Value)
                    Next
                End If

                If cMELRADEX.cMELRADEXLog.LogIsActive Then
                    cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("SplitCopyRequest: SplitForStreams={0}, LocalDestinations={1:n0}, RemoteServers={2:n0}, Leaving={3:n0}, FinishedForStreams={4:n0}",
                                                                   StreamSplit, LocalPaths.Count, m_CopyRemoteDests.Count,
                                                                   LocalLeaving.Count + RemoteLeaving.Values.Sum(Function(l) l.Count),
                                                                   LocalFinished.Count + RemoteFinished.Values.Sum(Function(l) l.Count)), True, True)
                End If
            End Using

            ' The files are ended outside the lock: the local ones here, the other computers' by
            ' a request to their service.
            For Each ap In LocalLeaving.Concat(LocalFinished)
                Dim FileIO As FileIOItem = Nothing
                Using MELRADEXReaderWriterWait.CreateWriteLock(m_LockCopyLocalFileIOItems)
                    If m_CopyLocalFileIOItems IsNot Nothing AndAlso m_CopyLocalFileIOItems.TryGetValue(ap.FileIOGuid, FileIO) Then m_CopyLocalFileIOItems.Remove(ap.FileIOGuid)
                End Using
                If FileIO Is Nothing Then Continue For
                Dim Finished As Boolean = LocalFinished.Contains(ap)
                If CloseFile(FileIO, ap, False, Finished) AndAlso Finished Then ap.ActionResult = ActionPath.ActionResults.CopyComplete
                ap.FileIOGuid = Guid.Empty
            Next
            For Each Server In RemoteLeaving.Keys
                EndRemotePaths(Server, RemoteLeaving(Server), False)
            Next
            For Each Server In RemoteFinished.Keys
                EndRemotePaths(Server, RemoteFinished(Server), True)
            Next

        Catch ex As Exception
            CreateTaskException(ex)
        Finally
            cMELRADEX.MELRADEX_RoutinePop(RoutineEntry)
        End Try
    End Sub

    ''' <summary>
    ''' Asks another computer's service to close (CopyClose, as copied) or cancel (CopyCancel) some
    ''' of its destinations. A path whose request went through no longer holds a file there.
    ''' </summary>
    Private Sub EndRemotePaths(ByVal Server As String, ByVal Paths As List(Of ActionPath), ByVal CloseSuccess As Boolean)
        Dim EndRequest As FileTaskRequest = m_TaskRequest.Clone(False, False, False)
        With EndRequest
            .Buffer = Nothing
            .FileBuffers = Nothing
            ReDim .ActionPaths(m_TaskRequest.ActionPaths.Length - 1)
            If m_TaskRequest.SourcePathIdx >= 0 AndAlso m_TaskRequest.ActionPaths(m_TaskRequest.SourcePathIdx) IsNot Nothing Then
                .ActionPaths(m_TaskRequest.SourcePathIdx) = m_TaskRequest.ActionPaths(m_TaskRequest.SourcePathIdx).Clone
            End If
            For Each ap In Paths
                .ActionPaths(ap.IdxPath) = ap.Clone
            Next
            .FileAction = If(CloseSuccess, FileTaskRequest.ActionRequests.CopyClose, FileTaskRequest.ActionRequests.CopyCancel)
            .ComServerName = Paths(0).ComServerName
            .ComServiceAccessName = Paths(0).ComServiceAccessName
            .ServiceItem = Nothing
            .SourceId = Guid.Empty
            If m_ParentSourceAgent IsNot Nothing AndAlso .ComServerNameUpper = m_ParentSourceAgent.ComServerNameUpper Then
                .SourceId = m_ParentSourceId
                .ServiceItem = m_ParentSourceAgent
            End If
        End With
        PrepareRemoteDestRequest(EndRequest)
        Dim ex As MELRADEXException = Nothing
        If FileIOService.cFileIOService.SendRequestToRemotes(EndRequest, ex, m_ParentSourceId, m_ParentSourceAgent, False) AndAlso EndRequest.ex Is Nothing Then
            For Each ap In Paths
                If CloseSuccess Then ap.ActionResult = ActionPath.ActionResults.CopyComplete
                ap.FileIOGuid = Guid.Empty
            Next
        ElseIf cMELRADEX.cMELRADEXLog.LogIsActive Then
            cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Unable to end {0:n0} destinations on {1}: {2}", Paths.Count, Server, If(ex, EndRequest.ex)), True, True)
        End If
    End Sub

    ''' <summary>
    ''' Readies a request for another computer: PrepDestinationRequest, then that computer's
    ''' destinations marked Busy, the result under which its service processes a path.
    ''' </summary>
    Private Sub PrepareRemoteDestRequest(ByVal Request As FileTaskRequest)
        PrepDestinationRequest(Request)
        For Each ap As ActionPath In Request.ActionPaths.Where(Function(p) p IsNot Nothing AndAlso Not p.IsSourcePath)
            If ap.ComServerNameUpper = Request.ComServerNameUpper Then ap.ActionResult = ActionPath.ActionResults.Busy
        Next
    End Sub

    ''' <summary>
    ''' Takes the results another computer sent back into the task request: a path that left the
    ''' copy there leaves it here too, and its stats and file id come across. A request-level error
    ''' fails that computer's destinations. With KeepAsCopyDest the returned request replaces the
    ''' one kept for that computer, so later requests carry what it returned.
    ''' </summary>
    Private Sub MergeCompletitionIntoOriginalRequest(ByVal CompletedRequest As FileTaskRequest, ByVal KeepAsCopyDest As Boolean)
        Dim RoutineEntry As Integer
        Try
            RoutineEntry = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".MergeCompletitionIntoOriginalRequest", -2)
            If CompletedRequest Is Nothing Then Exit Try
            If CompletedRequest.ex Is Nothing AndAlso CompletedRequest.exData IsNot Nothing Then
                CompletedRequest.ex = CompletedRequest.exData.CreateMELRADEXException(cMELRADEX)
                CompletedRequest.exData = Nothing
            End If

            If CompletedRequest.ActionPaths IsNot Nothing Then
                For Each ap As ActionPath In CompletedRequest.ActionPaths.Where(Function(p) p IsNot Nothing AndAlso Not p.IsSourcePath)
                    If ap.IdxPath < 0 OrElse ap.IdxPath > UBound(m_TaskRequest.ActionPaths) OrElse m_TaskRequest.ActionPaths(ap.IdxPath) Is Nothing Then Continue For
                    Dim OrigPath As ActionPath = m_TaskRequest.ActionPaths(ap.IdxPath)
                    If ap.ResultEx Is Nothing AndAlso ap.ResultExData IsNot Nothing Then
                        ap.ResultEx = ap.ResultExData.CreateMELRADEXException(cMELRADEX)
                        ap.ResultExData = Nothing
                    End If
                    If ap.CopyStats IsNot Nothing Then OrigPath.CopyStats = ap.CopyStats
                    If ap.FileIOGuid <> Guid.Empty Then OrigPath.FileIOGuid = ap.FileIOGuid
                    ' None and NotYetProcessed: the other service did not get to this path.
                    If ap.ActionResult = ActionPath.ActionResults.None OrElse ap.ActionResult = ActionPath.ActionResults.NotYetProcessed Then Continue For
                    If Not IsCopyPathActive(ap) Then
                        If ap.ResultEx IsNot Nothing AndAlso OrigPath.ResultEx IsNot Nothing AndAlso OrigPath.ResultEx IsNot ap.ResultEx Then
                            CreatePathEvent(OrigPath, ap.ResultEx.EventSeverity, ap.ResultEx.EventCategory, "", ap.ResultEx, Integer.MinValue)
                        ElseIf ap.ResultEx IsNot Nothing Then
                            OrigPath.ResultEx = ap.ResultEx
                        End If
                        OrigPath.ActionResult = ap.ActionResult
                    ElseIf ap.ResultEx IsNot Nothing AndAlso OrigPath.ResultEx Is Nothing Then
                        OrigPath.ResultEx = ap.ResultEx
                    End If
                Next
            End If

            ' An error on the request itself ends every destination of that computer still in the
            ' copy.
            If CompletedRequest.ex IsNot Nothing AndAlso CompletedRequest.ex.EventSeverity >= EventSeverity.Warning Then
                For Each ap As ActionPath In DestinationPaths(m_TaskRequest)
                    If ap.ComServerNameUpper = CompletedRequest.ComServerNameUpper AndAlso IsCopyPathActive(ap) Then
                        CreatePathEvent(ap, CompletedRequest.ex.EventSeverity, CompletedRequest.ex.EventCategory, "", CompletedRequest.ex.Clone, Integer.MinValue)
                        If IsCopyPathActive(ap) Then ap.ActionResult = ActionPath.ActionResults.ErrorActionAborted
                    End If
                Next
            End If

            If KeepAsCopyDest Then
                Using New MELRADEXMutexWait(m_LockCopyDests)
                    If m_CopyRemoteDests IsNot Nothing AndAlso m_CopyRemoteDests.ContainsKey(CompletedRequest.ComServerNameUpper) Then
                        CompletedRequest.Buffer = Nothing
                        CompletedRequest.FileBuffers = Nothing
                        m_CopyRemoteDests(CompletedRequest.ComServerNameUpper) = CompletedRequest
                    End If
                End Using
            End If
        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex, "", "")
        Finally
            cMELRADEX.MELRADEX_RoutinePop(RoutineEntry)
        End Try
    End Sub

    ''' <summary>Closes the wait handles of finished asynchronous calls; a handle still in use is left to its call.</summary>
    Private Sub ReleaseWaitHandles(ByVal WaitHandles As List(Of WaitHandle))
        If WaitHandles Is Nothing Then Exit Sub
        For Each Handle As WaitHandle In WaitHandles
            Try
                If Handle.WaitOne(0) Then Handle.Close()
            Catch ex As ObjectDisposedException
                ' Already closed.
            End Try
        Next
        WaitHandles.Clear()
    End Sub

#End Region

#Region "Open and Prepare"

    ''' <summary>
    ''' Opens every destination of the split. The local ones are opened side by side, each through
    ''' AsyncOpenDestination (OpenDestination); each other computer gets an OpenFiles request for
    ''' its destinations, sent while the local files open. A compare's destinations are read, never
    ''' created: the local ones are opened as they are (OpenCompareDestination), and the other
    ''' computers' are left to CalculateFileHash's own request. Returns False when a destination did
    ''' not open; an error of this task itself is left on the task request.
    ''' </summary>
    Private Function OpenDestinations(ByVal SourceHandle As IntPtr) As Boolean
        Dim RoutineEntry As Integer
        Dim AllOpened As Boolean = True
        Dim LocalHandles As New List(Of WaitHandle)
        Dim RemoteHandles As New List(Of WaitHandle)
        Dim IsCompare As Boolean = (m_TaskRequest.FileAction = FileTaskRequest.ActionRequests.Compare_File_Dest)

        Try
            RoutineEntry = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".OpenDestinations", -2)
            JobState.LastJobReference = Date.UtcNow

            Dim Sender As New FileIOService.AsyncSendRequestToRemotes(AddressOf FileIOService.cFileIOService.SendRequestToRemotes)
            Dim RemoteSends As New List(Of IAsyncResult)
            Dim RemoteRequests As List(Of FileTaskRequest)
            Using New MELRADEXMutexWait(m_LockCopyDests)
                RemoteRequests = If(m_CopyRemoteDests Is Nothing OrElse IsCompare, New List(Of FileTaskRequest), m_CopyRemoteDests.Values.ToList)
            End Using
            For Each DestRequest As FileTaskRequest In RemoteRequests
                DestRequest.FileAction = FileTaskRequest.ActionRequests.OpenFiles
                PrepareRemoteDestRequest(DestRequest)
                If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Starting AsyncSendRequestToRemotes for RequestId={0}, FileAction={1}", DestRequest.RequestId, DestRequest.FileAction), True, True)
                m_RemoteRequestIsBusy = True
                Dim SendResult As IAsyncResult = Sender.BeginInvoke(DestRequest, DestRequest.ex, m_ParentSourceId, m_ParentSourceAgent, False, Nothing, DestRequest)
                RemoteSends.Add(SendResult)
                RemoteHandles.Add(SendResult.AsyncWaitHandle)
            Next

            Dim Opener As New AsyncOpenDestination(AddressOf OpenDestination)
            If IsCompare Then Opener = New AsyncOpenDestination(AddressOf OpenCompareDestination)
            Dim LocalOpens As New List(Of IAsyncResult)
            For Each ap As ActionPath In DestinationPaths(m_CopyLocalDest).Where(Function(p) IsCopyPathActive(p)).ToList
                Dim OpenResult As IAsyncResult = Opener.BeginInvoke(ap, SourceHandle, m_TaskId, Nothing, ap)
                LocalOpens.Add(OpenResult)
                LocalHandles.Add(OpenResult.AsyncWaitHandle)
            Next
            ' Every open runs to its end; the job is kept alive meanwhile.
            If LocalHandles.Count > 0 Then
                Do Until FileIOService.WaitOnAllHandles(LocalHandles, TimeSpan.FromSeconds(5))
                    JobState.LastJobReference = Date.UtcNow
                Loop
            End If
            For Each OpenResult In LocalOpens
                Dim ap As ActionPath = CType(OpenResult.AsyncState, ActionPath)
                Try
                    If Not Opener.EndInvoke(OpenResult) Then AllOpened = False
                Catch ex As Exception
                    CreatePathEvent(ap, EventSeverity.Error, EventCategory.FileCannotBeOpened, "", ex, Integer.MinValue)
                    AllOpened = False
                End Try
            Next

            If RemoteHandles.Count > 0 Then
                ' The other computers get five minutes together, as for their closes.
                Dim GiveUpTime As Date = Date.UtcNow.AddMinutes(5)
                Do Until FileIOService.WaitOnAllHandles(RemoteHandles, TimeSpan.FromSeconds(5))
                    JobState.LastJobReference = Date.UtcNow
                    If CancelAction OrElse Date.UtcNow > GiveUpTime Then Exit Do
                Loop
            End If
            For Each SendResult In RemoteSends
                Dim SentRequest As FileTaskRequest = CType(SendResult.AsyncState, FileTaskRequest)
                If Not SendResult.IsCompleted Then
                    For Each ap In DestinationPaths(m_TaskRequest).Where(Function(p) p.ComServerNameUpper = SentRequest.ComServerNameUpper AndAlso IsCopyPathActive(p))
                        CreatePathEvent(ap, EventSeverity.Error, EventCategory.FileDestRequestTimedOut, String.Format("The service on {0} did not open the destination in time. ", ap.ComServerName), Nothing, Integer.MinValue)
                        ap.ActionResult = ActionPath.ActionResults.TimedOut
                    Next
                    AllOpened = False
                    Continue For
                End If
                Dim Returned As FileTaskRequest = Nothing
                Dim SendEx As MELRADEXException = Nothing
                If Not Sender.EndInvoke(Returned, SendEx, SendResult) OrElse Returned Is Nothing Then Returned = SentRequest
                If SendEx IsNot Nothing AndAlso Returned.ex Is Nothing Then Returned.ex = SendEx
                MergeCompletitionIntoOriginalRequest(Returned, True)
                If DestinationPaths(m_TaskRequest).Any(Function(p) p.ComServerNameUpper = SentRequest.ComServerNameUpper AndAlso Not IsCopyPathActive(p)) Then AllOpened = False
            Next

        Catch ex As Exception
            CreateTaskException(ex)
            AllOpened = False
        Finally
            m_RemoteRequestIsBusy = False
            ReleaseWaitHandles(LocalHandles)
            ReleaseWaitHandles(RemoteHandles)
            cMELRADEX.MELRADEX_RoutinePop(RoutineEntry)
        End Try

        Return AllOpened
    End Function

    ''' <summary>
    ''' Opens one local destination of a compare as the compare opens its source: the existing file,
    ''' read and shared for reading, so that CalculateFileHash and CompareFile read it and nothing
    ''' changes it. Its FileIOItem is registered under the path's FileIOGuid, as OpenDestination
    ''' registers a copy's; a failure is recorded on the path.
    ''' </summary>
    Private Function OpenCompareDestination(ByVal ActnPath As ActionPath, ByVal SourceHandle As IntPtr, ByVal OriginFileTaskId As Guid) As Boolean
        Dim FileIO As FileIOItem = FileIOItem.CreateFileIOItem(JobState, OriginFileTaskId, DataBlockSize, ThreadPoolClass)
        FileIO.TraceLogId = m_TaskRequest.JobDisplayId
        If Not OpenFile(FileIO, ActnPath, New MELRADEXPathInfo(FullPath(ActnPath)), PelneVex.MELRADEXEnums.AccessFlags.GenericRead, IntPtr.Zero, PelneVex.MELRADEXEnums.ShareFlags.Read,
                        PelneVex.MELRADEXEnums.CreationFlags.OpenExisting, PelneVex.MELRADEXEnums.FileFlags.BackupSemantics Or PelneVex.MELRADEXEnums.FileFlags.SequentialScan, ActnPath.OpenFlags) Then
            InvalidateFileCopy(ActnPath, MELRADEXCommonSource.MELRADEX_Msg(2465, {}), Nothing)
            FileIOItem.DisposeFileIOClass(FileIO)
            Return False
        End If
        Using MELRADEXReaderWriterWait.CreateWriteLock(m_LockCopyLocalFileIOItems)
            ActnPath.FileIOGuid = FileIO.FileIOGuid
            m_TaskRequest.ActionPaths(ActnPath.IdxPath).FileIOGuid = FileIO.FileIOGuid
            m_CopyLocalFileIOItems.Add(FileIO.FileIOGuid, FileIO)
        End Using
        Return True
    End Function

    ''' <summary>
    ''' Positions one destination file at the resume point; an FTP destination is readied for the
    ''' upload from there. A failure is recorded on the path.
    ''' </summary>
    Private Function PrepareDestination(ByVal FileIO As FileIOItem, ByVal ActnPath As ActionPath, ByVal ResumePoint As Long) As Boolean
        Try
            If FileIO.IsFtp Then
                ' A destination always gets its upload (PrepareFtpForCopy's empty-source case is a source's, FileTask.CopyResumeAndStreams):
                ' an empty source's upload writes nothing and leaves the file empty, also where one was there.
                FileIO.PrepareFtpForCopy(ResumePoint, False)
            ElseIf Not FileIO.SetFilePosition(ResumePoint, IO.SeekOrigin.Begin) Then
                InvalidateFileCopy(ActnPath, String.Format("Error positioning the destination at {0:n0} for the resume. Error={1}. ", ResumePoint, FileIO.LastError), FileIO.LastMELRADEXException)
                Return False
            End If
            Return True
        Catch ex As Exception
            InvalidateFileCopy(ActnPath, String.Format("Error preparing the destination for the copy at {0:n0}. ", ResumePoint), New MELRADEXException(cMELRADEX, ex, 0, "", EventSeverity.Error, EventCategory.FileIO, ""))
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Readies every destination for the copy from ResumePoint: the local ones here, the others by
    ''' a DeltaFile_PrepareToCopy request carrying the point in the paths' FileRecoverySize.
    ''' Returns False when a destination could not be readied.
    ''' </summary>
    Private Function PrepareToCopy(ByVal ResumePoint As Long) As Boolean
        Dim RoutineEntry As Integer
        Dim AllReady As Boolean = True
        Dim RemoteHandles As New List(Of WaitHandle)
        Try
            RoutineEntry = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".PrepareToCopy", -2)
            If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Preparing destinations to copy from offset {0:n0}", ResumePoint), True, True)

            Dim Sender As New FileIOService.AsyncSendRequestToRemotes(AddressOf FileIOService.cFileIOService.SendRequestToRemotes)
            Dim RemoteSends As New List(Of IAsyncResult)
            Dim RemoteRequests As List(Of FileTaskRequest)
            Using New MELRADEXMutexWait(m_LockCopyDests)
                RemoteRequests = If(m_CopyRemoteDests Is Nothing, New List(Of FileTaskRequest), m_CopyRemoteDests.Values.ToList)
            End Using
            For Each DestRequest As FileTaskRequest In RemoteRequests
                Dim PrepareRequest As FileTaskRequest = DestRequest.Clone(False, False, False)
                PrepareRequest.FileAction = FileTaskRequest.ActionRequests.DeltaFile_PrepareToCopy
                For Each ap As ActionPath In PrepareRequest.ActionPaths.Where(Function(p) p IsNot Nothing AndAlso Not p.IsSourcePath)
                    ap.FileRecoverySize = ResumePoint
                Next
                PrepareRemoteDestRequest(PrepareRequest)
                m_RemoteRequestIsBusy = True
                Dim SendResult As IAsyncResult = Sender.BeginInvoke(PrepareRequest, PrepareRequest.ex, m_ParentSourceId, m_ParentSourceAgent, False, Nothing, PrepareRequest)
                RemoteSends.Add(SendResult)
                RemoteHandles.Add(SendResult.AsyncWaitHandle)
            Next

            For Each ap As ActionPath In DestinationPaths(m_CopyLocalDest).Where(Function(p) IsCopyPathActive(p)).ToList
                Dim FileIO As FileIOItem = Nothing
                Using MELRADEXReaderWriterWait.CreateReadLock(m_LockCopyLocalFileIOItems)
                    m_CopyLocalFileIOItems.TryGetValue(ap.FileIOGuid, FileIO)
                End Using
                If FileIO Is Nothing Then
                    InvalidateFileCopy(ap, "FileIOItem for path not found. ", New MELRADEXException(cMELRADEX, Nothing, 0, "FileIOItem for path not found. ", EventSeverity.ErrDataLoss, EventCategory.General, ""))
                    AllReady = False
                ElseIf Not PrepareDestination(FileIO, ap, ResumePoint) Then
                    AllReady = False
                End If
            Next

            If RemoteHandles.Count > 0 Then
                Dim GiveUpTime As Date = Date.UtcNow.AddMinutes(5)
                Do Until FileIOService.WaitOnAllHandles(RemoteHandles, TimeSpan.FromSeconds(5))
                    JobState.LastJobReference = Date.UtcNow
                    If CancelAction OrElse Date.UtcNow > GiveUpTime Then Exit Do
                Loop
            End If
            For Each SendResult In RemoteSends
                Dim SentRequest As FileTaskRequest = CType(SendResult.AsyncState, FileTaskRequest)
                If Not SendResult.IsCompleted Then
                    For Each ap In DestinationPaths(m_TaskRequest).Where(Function(p) p.ComServerNameUpper = SentRequest.ComServerNameUpper AndAlso IsCopyPathActive(p))
                        CreatePathEvent(ap, EventSeverity.Error, EventCategory.FileDestRequestTimedOut, String.Format("The service on {0} did not prepare the destination in time. ", ap.ComServerName), Nothing, Integer.MinValue)
                        ap.ActionResult = ActionPath.ActionResults.TimedOut
                    Next
                    AllReady = False
                    Continue For
                End If
                Dim Returned As FileTaskRequest = Nothing
                Dim SendEx As MELRADEXException = Nothing
                If Not Sender.EndInvoke(Returned, SendEx, SendResult) OrElse Returned Is Nothing Then Returned = SentRequest
                If SendEx IsNot Nothing AndAlso Returned.ex Is Nothing Then Returned.ex = SendEx
                MergeCompletitionIntoOriginalRequest(Returned, False)
                If DestinationPaths(m_TaskRequest).Any(Function(p) p.ComServerNameUpper = SentRequest.ComServerNameUpper AndAlso Not IsCopyPathActive(p)) Then AllReady = False
            Next
        Catch ex As Exception
            CreateTaskException(ex)
            AllReady = False
        Finally
            m_RemoteRequestIsBusy = False
            ReleaseWaitHandles(RemoteHandles)
            cMELRADEX.MELRADEX_RoutinePop(RoutineEntry)
        End Try
        Return AllReady
    End Function

    ''' <summary>
    ''' DeltaFile_PrepareToCopy on a destination's computer: each destination file of the request
    ''' (opened before by OpenFiles) is readied for the copy from its path's FileRecoverySize.
    ''' </summary>
    Private Sub ProcessPrepareToCopy()
        Dim RoutineEntry As Integer
        Try
            RoutineEntry = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".ProcessPrepareToCopy", -2)
            For Each ap As ActionPath In m_TaskRequest.ActionPaths.Where(Function(p) p IsNot Nothing)
                If ap.IsSourcePath OrElse ap.ActionResult <> ActionPath.ActionResults.Busy Then Continue For
                Dim FileIO As FileIOItem = FileIOItem.GetFileIOClass(ap.FileIOGuid, ThreadPoolClass)
                If FileIO Is Nothing Then
                    CreatePathEvent(ap, EventSeverity.ErrDataLoss, EventCategory.General, "FileIOItem for path not found", Nothing, Integer.MinValue)
                    Continue For
                End If
                FileIO.PathServerName = ap.ServerName
                PrepareDestination(FileIO, ap, ap.FileRecoverySize)
            Next
        Catch ex As Exception
            CreateTaskException(ex)
        Finally
            cMELRADEX.MELRADEX_RoutinePop(RoutineEntry)
        End Try
    End Sub

#End Region

#Region "Write"

    ''' <summary>Writes one block into one destination file; a failure is recorded on the path.</summary>
    Private Function WriteBufferToFileIO(ByVal FileIO As FileIOItem, ByVal ActnPath As ActionPath, ByVal Buffer As FileBuffer) As Boolean
        Dim BytesWritten As Integer
        Dim DataBytesWritten As Integer
        If FileIO.Write(Buffer.Buffer, Buffer.DataInBuffer, BytesWritten, DataBytesWritten, CType(Buffer.BlockType, FileBuffer.sectDescFlags), CInt(Buffer.SequenceNumber),
                        Buffer.HeaderBytesInBuffer, (Buffer.BlockType And FileBuffer.SectionFlags.EndOfFile) <> 0,
                        ActnPath.DestLimitBytesPerMS, ActnPath.ComServerNameUpper) Then
            Return True
        End If
        InvalidateFileCopy(ActnPath, "Error writing to the destination. ", FileIO.LastMELRADEXException)
        Return False
    End Function

    ''' <summary>
    ''' Writes one block to every destination: to the local files here, and to each other computer
    ''' by a CopyBlock request that runs while the local files are written (WaitForDestWrites waits
    ''' for those). With CallerReleasesBuffer False the block's memory goes back to the pool once
    ''' every write of it is done. Returns False when a destination failed.
    ''' </summary>
    Private Function WriteToDestinations(ByVal Buffer As FileBuffer, ByVal CallerReleasesBuffer As Boolean) As Boolean
        Dim RoutineEntry As Integer
        Dim AllWritten As Boolean = True
        Dim LastRemoteWrite As PendingDestWrite = Nothing

        Try
            RoutineEntry = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".WriteToDestinations", -2)
            JobState.LastJobReference = Date.UtcNow

            Dim RemoteRequests As List(Of FileTaskRequest)
            Using New MELRADEXMutexWait(m_LockCopyDests)
                RemoteRequests = If(m_CopyRemoteDests Is Nothing, New List(Of FileTaskRequest), m_CopyRemoteDests.Values.ToList)
            End Using
            For Each DestRequest As FileTaskRequest In RemoteRequests
                Dim WriteRequest As FileTaskRequest = DestRequest.Clone(False, False, False)
                WriteRequest.FileAction = FileTaskRequest.ActionRequests.CopyBlock
                WriteRequest.FileBuffers = Nothing
                PrepareRemoteDestRequest(WriteRequest)
                WriteRequest.Buffer = Buffer
                ' A UDP destination may ask for the block again, so a copy of it is kept until
                ' its reply.
                If WriteRequest.UseUdpTransport AndAlso m_UdpCopyBlocks IsNot Nothing Then
                    SyncLock m_UdpCopyBlocks
                        If Not m_UdpCopyBlocks.ContainsKey(CInt(Buffer.SequenceNumber)) Then m_UdpCopyBlocks.Add(CInt(Buffer.SequenceNumber), Buffer.Clone)
                    End SyncLock
                End If
                Dim DestWrite As New PendingDestWrite With {.Buffer = Buffer, .Request = WriteRequest,
                    .Sender = New FileIOService.AsyncSendRequestToRemotes(AddressOf FileIOService.cFileIOService.SendRequestToRemotes)}
                m_RemoteRequestIsBusy = True
                DestWrite.Result = DestWrite.Sender.BeginInvoke(WriteRequest, WriteRequest.ex, m_ParentSourceId, m_ParentSourceAgent, False, Nothing, WriteRequest)
                SyncLock m_PendingDestWrites
                    m_PendingDestWrites.Add(DestWrite)
                End SyncLock
                LastRemoteWrite = DestWrite
            Next

            For Each ap As ActionPath In DestinationPaths(m_CopyLocalDest).Where(Function(p) IsCopyPathActive(p)).ToList
                If CancelAction Then Exit For
                Dim FileIO As FileIOItem = Nothing
                Using MELRADEXReaderWriterWait.CreateReadLock(m_LockCopyLocalFileIOItems)
                    m_CopyLocalFileIOItems.TryGetValue(ap.FileIOGuid, FileIO)
                End Using
                If FileIO Is Nothing Then
                    InvalidateFileCopy(ap, "FileIOItem for path not found. ", New MELRADEXException(cMELRADEX, Nothing, 0, "FileIOItem for path not found. ", EventSeverity.ErrDataLoss, EventCategory.General, ""))
                    AllWritten = False
                ElseIf Not WriteBufferToFileIO(FileIO, ap, Buffer) Then
                    AllWritten = False
                End If
            Next

            If Not CallerReleasesBuffer Then
                If LastRemoteWrite Is Nothing Then
                    BufferManager.ReleaseBuffer(Buffer.Buffer)
                Else
                    LastRemoteWrite.ReleaseBuffer = True
                End If
            End If

        Catch ex As Exception
            CreateTaskException(ex)
            AllWritten = False
        Finally
            cMELRADEX.MELRADEX_RoutinePop(RoutineEntry)
        End Try

        Return AllWritten
    End Function

    ''' <summary>
    ''' Waits until the other computers have written Buffer and every block sent before it. A
    ''' computer's answer is also its reply to a block that asked for one. Returns False when a
    ''' destination failed, did not answer within five minutes, or the task is cancelled.
    ''' </summary>
    Private Function WaitForDestWrites(ByVal Buffer As FileBuffer) As Boolean
        Dim RoutineEntry As Integer
        Dim AllWritten As Boolean = True
        Dim Writes As List(Of PendingDestWrite) = Nothing
        Dim WaitHandles As New List(Of WaitHandle)

        Try
            RoutineEntry = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".WaitForDestWrites", -2)
            SyncLock m_PendingDestWrites
                Dim LastIdx As Integer = m_PendingDestWrites.FindLastIndex(Function(w) w.Buffer Is Buffer)
                If LastIdx >= 0 Then
                    Writes = m_PendingDestWrites.GetRange(0, LastIdx + 1)
                    m_PendingDestWrites.RemoveRange(0, LastIdx + 1)
                End If
            End SyncLock

            If Writes IsNot Nothing Then
                WaitHandles.AddRange(Writes.Select(Function(w) w.Result.AsyncWaitHandle))
                Dim GiveUpTime As Date = Date.UtcNow.AddMinutes(5)
                Do Until FileIOService.WaitOnAllHandles(WaitHandles, TimeSpan.FromSeconds(5))
                    JobState.LastJobReference = Date.UtcNow
                    If CancelAction Then
                        AllWritten = False
                        Exit Try
                    End If
                    If Date.UtcNow > GiveUpTime Then Exit Do
                Loop

                For Each DestWrite In Writes
                    If Not DestWrite.Result.IsCompleted Then
                        For Each ap In DestinationPaths(m_TaskRequest).Where(Function(p) p.ComServerNameUpper = DestWrite.Request.ComServerNameUpper AndAlso IsCopyPathActive(p))
                            CreatePathEvent(ap, EventSeverity.Error, EventCategory.FileDestRequestTimedOut, String.Format("The service on {0} did not write the block in time. ", ap.ComServerName), Nothing, Integer.MinValue)
                            ap.ActionResult = ActionPath.ActionResults.TimedOut
                        Next
                        AllWritten = False
                        Continue For
                    End If
                    Dim Returned As FileTaskRequest = Nothing
                    Dim SendEx As MELRADEXException = Nothing
                    If Not DestWrite.Sender.EndInvoke(Returned, SendEx, DestWrite.Result) OrElse Returned Is Nothing Then Returned = DestWrite.Request
                    If SendEx IsNot Nothing AndAlso Returned.ex Is Nothing Then Returned.ex = SendEx
                    MergeCompletitionIntoOriginalRequest(Returned, False)
                    If Returned.ex IsNot Nothing OrElse DestinationPaths(m_TaskRequest).Any(Function(p) p.ComServerNameUpper = DestWrite.Request.ComServerNameUpper AndAlso Not IsCopyPathActive(p)) Then
                        AllWritten = False
                    ElseIf (DestWrite.Buffer.BlockType And FileBuffer.sectDescFlags.ACK) <> 0 Then
                        BufferReplyReceived(DestWrite.Request.ComServerNameUpper, CInt(DestWrite.Buffer.SequenceNumber))
                    End If
                    If DestWrite.ReleaseBuffer AndAlso DestWrite.Result.IsCompleted Then BufferManager.ReleaseBuffer(DestWrite.Buffer.Buffer)
                Next
            End If

            If m_DestWriteFailed Then
                m_DestWriteFailed = False
                AllWritten = False
            End If
        Catch ex As Exception
            CreateTaskException(ex)
            AllWritten = False
        Finally
            SyncLock m_PendingDestWrites
                m_RemoteRequestIsBusy = m_PendingDestWrites.Count > 0
            End SyncLock
            ReleaseWaitHandles(WaitHandles)
            cMELRADEX.MELRADEX_RoutinePop(RoutineEntry)
        End Try

        Return AllWritten
    End Function

#End Region

#Region "Pause and Resume"

    ''' <summary>
    ''' Counts each block sent and asks for a reply on every m_BlocksBeforeAck-th one (ACK), as
    ''' RequestDeltaBufferReply does for delta blocks; last blocks and markers never ask. The
    ''' computers that are to reply are noted with the time of the request.
    ''' </summary>
    Private Sub RequestBufferReply(ByVal Buffer As FileBuffer)
        m_BufferSentCount += 1
        If m_BufferSentCount Mod m_BlocksBeforeAck <> 0 OrElse (Buffer.BlockType And FileBuffer.sectDescFlags.LastBlockOrMarker) <> 0 Then
            Buffer.BlockType = Buffer.BlockType And Not FileBuffer.sectDescFlags.ACK
            Exit Sub
        End If
        Buffer.BlockType = Buffer.BlockType Or FileBuffer.sectDescFlags.ACK
        Using New MELRADEXMutexWait(m_LockCopyDests)
            If m_CopyRemoteDests Is Nothing Then Exit Sub
            For Each Server As String In m_CopyRemoteDests.Keys
                Dim DestPause As PauseResumeState = Nothing
                If Not m_BackgroundDestWriterPauseRequesters.TryGetValue(Server.ToUpperInvariant, DestPause) Then
                    DestPause = New PauseResumeState With {.DestMachineName = Server.ToUpperInvariant, .LastPauseResumeTime = New DateTime(1900, 1, 1)}
                    m_BackgroundDestWriterPauseRequesters.Add(DestPause.DestMachineName, DestPause)
                End If
                DestPause.ReplyRequestTime = Date.UtcNow
            Next
        End Using
        If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Reply requested for buffer. SequenceNumber={0:n0}, BufferSentCount={1:n0}", Buffer.SequenceNumber, m_BufferSentCount), True, True)
    End Sub

    ''' <summary>A destination computer has everything up to SequenceNumber: its saved UDP blocks are no longer needed.</summary>
    Private Sub BufferReplyReceived(ByVal DestMachineUpper As String, ByVal SequenceNumber As Integer)
        Using New MELRADEXMutexWait(m_LockCopyDests)
            Dim DestPause As PauseResumeState = Nothing
            If m_BackgroundDestWriterPauseRequesters.TryGetValue(DestMachineUpper, DestPause) Then DestPause.LastBlockSequenceReplyReceived = SequenceNumber
        End Using
        If m_UdpCopyBlocks IsNot Nothing AndAlso m_UdpCopyBlocks.Count > 0 Then ReleaseUdpBuffers(SequenceNumber)
    End Sub

    ''' <summary>
    ''' Holds the reads of the copy while a destination has asked to pause (until it resumes, the
    ''' connection to it is lost, or the task is cancelled).
    ''' </summary>
    Private Sub PauseReads()
        If m_BackgroundDestWriterPause Is Nothing OrElse m_BackgroundDestWriterPause.WaitOne(0) Then Exit Sub
        If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("Reads paused at the request of a destination.", True, True)
        Do Until m_BackgroundDestWriterPause.WaitOne(1000)
            If CancelAction Then Exit Do
            JobState.LastJobReference = Date.UtcNow
        Loop
        If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("Reads resumed.", True, True)
    End Sub

    ''' <summary>
    ''' A destination's pause (PauseDestCopyBlockSend, PauseMigration) or resume (ResumeDestCopyBlockSend,
    ''' ResumeMigration, or a block carrying ResumeWriter). The request's computer is the
    ''' destination. Reads go on once no destination is paused; a resume of delta blocks lets the
    ''' needs thread send to that destination again. Returns the error, if any.
    ''' </summary>
    Friend Function PauseOrResumeDestWriter(ByVal Request As FileTaskRequest, ByVal IsDeltaReply As Boolean) As MELRADEXException
        Dim RoutineEntry As Integer
        Dim RetEx As MELRADEXException = Nothing
        Try
            RoutineEntry = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".PauseOrResumeDestWriter", -2)
            Dim DestMachine As String = Request.ComServerNameUpper
            Dim IsPause As Boolean = (Request.FileAction = FileTaskRequest.ActionRequests.PauseDestCopyBlockSend OrElse
                                      Request.FileAction = FileTaskRequest.ActionRequests.PauseMigration)
            Dim DestPause As PauseResumeState = Nothing
            Using New MELRADEXMutexWait(m_LockCopyDests)
                If Not m_BackgroundDestWriterPauseRequesters.TryGetValue(DestMachine, DestPause) Then
                    DestPause = New PauseResumeState With {.DestMachineName = DestMachine, .IsDeltaStateObject = IsDeltaReply}
                    m_BackgroundDestWriterPauseRequesters.Add(DestMachine, DestPause)
                End If
                DestPause.LastRequestWasPause = IsPause
                DestPause.LastPauseResumeTime = Date.UtcNow
                If Not IsPause AndAlso Request.Buffer IsNot Nothing Then DestPause.LastBlockSequenceReplyReceived = CInt(Request.Buffer.SequenceNumber)
                If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(DestPause.ToString, True, True)
                If m_BackgroundDestWriterPauseRequesters.Values.Any(Function(p) p.LastRequestWasPause) Then
                    m_BackgroundDestWriterPause.Reset()
                Else
                    m_BackgroundDestWriterPause.Set()
                End If
            End Using

            If Not IsPause Then
                If IsDeltaReply OrElse DestPause.IsDeltaStateObject Then
                    SyncLock m_DeltaNeedsQueueLock
                        For Each DeltaReqState In m_DeltaNeedsQueue.Values
                            If String.Compare(DeltaReqState.DestComServerName, DestMachine, True) = 0 Then DeltaReqState.WaitingForBufferReply = False
                        Next
                    End SyncLock
                    m_DeltaNeedsAvailable.Set()
                End If
                If Request.Buffer IsNot Nothing AndAlso m_UdpCopyBlocks IsNot Nothing AndAlso m_UdpCopyBlocks.Count > 0 Then ReleaseUdpBuffers(CInt(Request.Buffer.SequenceNumber))
            End If
        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex, "", "")
            RetEx = If(TryCast(ex, MELRADEXException), New MELRADEXException(cMELRADEX, ex, 0, "Error pausing or resuming the destination writer. ", EventSeverity.Error, EventCategory.Processing, ""))
        Finally
            cMELRADEX.MELRADEX_RoutinePop(RoutineEntry)
        End Try
        Return RetEx
    End Function

    ''' <summary>
    ''' A destination reported that it could not take a copy block (CopyBlockError,
    ''' DestinationByteRequestError). Its paths leave the copy, and the copy's next wait for its
    ''' writes fails so that they are split off.
    ''' </summary>
    Friend Sub CopyBlockErrorReturned(ByVal Request As FileTaskRequest)
        Dim RoutineEntry As Integer
        Try
            cMELRADEX.LogTaskId = Request.JobDisplayId
            RoutineEntry = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".CopyBlockErrorReturned", -2)
            If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("Copy block error returned: " & Request.ToString, True, True)
            If m_TaskRequest Is Nothing Then Exit Try
            If Request.ex Is Nothing AndAlso Request.exData Is Nothing Then
                Request.ex = New MELRADEXException(cMELRADEX, Nothing, 0, String.Format("The service on {0} could not write the copy block. ", Request.ComServerName), EventSeverity.Error, EventCategory.CommErrorGen, "")
            End If
            MergeCompletitionIntoOriginalRequest(Request, False)
            m_DestWriteFailed = True
            ' A paused copy is woken so it sees the failure.
            m_BackgroundDestWriterPause.Set()
        Catch ex As Exception
            MELRADEX_AssertNotify(ex, "", "")
        Finally
            cMELRADEX.MELRADEX_RoutinePop(RoutineEntry)
        End Try
    End Sub

    ''' <summary>
    ''' The service lost its connection to ServiceItem: requests of this task to it fail
    ''' (ConnectionLost), its delta destinations are dropped, and when it is the agent this task
    ''' works for, the task is cancelled.
    ''' </summary>
    Friend Async Function EndCopyDueToServiceSetLoss(ByVal ServiceItem As ComServiceItem, ByVal exMELRADEX As MELRADEXException) As Task
        If m_TaskRequest Is Nothing OrElse ServiceItem Is Nothing Then Return
        Dim LostServer As String = ServiceItem.ComServerNameUpper
        Await Task.Run(Sub() ConnectionLost(LostServer, exMELRADEX))

        Dim LostDeltaDests As List(Of DeltaRequestState)
        SyncLock m_DeltaNeedsQueueLock
            LostDeltaDests = m_DeltaNeedsQueue.Values.Where(Function(s) String.Compare(s.DestComServerName, LostServer, True) = 0).ToList
            For Each DeltaReqState In LostDeltaDests
                m_DeltaNeedsQueue.Remove(DeltaReqState.DestTaskId)
            Next
        End SyncLock
        If LostDeltaDests.Count > 0 Then m_DeltaNeedsAvailable.Set()

        If m_ParentSourceAgent Is ServiceItem Then
            If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Connection to the requesting agent {0} lost. Task canceled.", LostServer), True, True)
            Await Task.Run(Sub() CancelActions())
            m_DeltaBufferAvailable.Set()
        End If
    End Function

#End Region

#Region "Inter-Task Requests"

    ''' <summary>
    ''' Serves the requests other tasks hand this one (EnqueInterTaskRequest) until the task's
    ''' threads are cancelled: delta needs go to the needs thread, delta blocks to the delta copy,
    ''' pauses and resumes to the writer, copy blocks are written to this task's destinations.
    ''' </summary>
    Private Sub InterTaskQueueThread()
        Dim RoutineEntry As Integer
        Try
            If m_TaskRequest IsNot Nothing Then cMELRADEX.LogTaskId = m_TaskRequest.JobDisplayId
            RoutineEntry = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".InterTaskQueueThread", -2)
            Do Until m_CancelThreads
                m_InterTaskRequestQueueAvailable.WaitOne(1000)
                If m_CancelThreads Then Exit Do
                Do
                    Dim Request As FileTaskRequest = Nothing
                    SyncLock m_InterTaskRequestsQueue
                        If m_InterTaskRequestsQueue.Count > 0 Then
                            Request = m_InterTaskRequestsQueue.Dequeue()
                        Else
                            m_InterTaskRequestQueueAvailable.Reset()
                        End If
                    End SyncLock
                    If Request Is Nothing OrElse m_CancelThreads Then Exit Do
                    ProcessInterTaskRequest(Request)
                Loop
            Loop
        Catch ex As Exception
            MELRADEX_AssertNotify(ex, "", "")
        Finally
            cMELRADEX.MELRADEX_RoutinePop(RoutineEntry)
            cMELRADEX.ThreadRelease()
        End Try
    End Sub

    Private Sub ProcessInterTaskRequest(ByVal Request As FileTaskRequest)
        Dim RoutineEntry As Integer
        Try
            RoutineEntry = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".ProcessInterTaskRequest", -2)
            If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("Inter-task request: " & Request.ToString, True, True)
            If Request.ex Is Nothing AndAlso Request.exData IsNot Nothing Then
                Request.ex = Request.exData.CreateMELRADEXException(cMELRADEX)
                Request.exData = Nothing
            End If
            JobState.LastJobReference = Date.UtcNow

            Select Case Request.FileAction
                Case FileTaskRequest.ActionRequests.DeltaCopyRequest
                    If Request.DeltaRequest Is Nothing Then Exit Select
                    If Request.DeltaRequest.RequestType = DeltaRequest.RequestTypes.DeltaProgress Then
                        ' A destination's delta copy is moving: the job stays alive and the
                        ' progress shows its bytes.
                        SyncLock m_LockFileCopyStatus
                            If m_FileCopyStatus IsNot Nothing AndAlso Request.DeltaRequest.BytesCopied > m_FileCopyStatus.BytesCopied Then m_FileCopyStatus.BytesCopied = Request.DeltaRequest.BytesCopied
                        End SyncLock
                    Else
                        EnqueueDeltaNeedsRequest(Request)
                    End If

                Case FileTaskRequest.ActionRequests.DeltaBlock
                    EnqueueDeltaBlockRequest(Request)

                Case FileTaskRequest.ActionRequests.DeltaRequestError
                    ' The source could not serve the delta copy: the destinations fail and the
                    ' copy waiting for blocks stops.
                    InvalidateDeltaDestinations(If(Request.ex Is Nothing, "The delta source returned an error. ", MELRADEXException.MELRADEX_ExceptionMessage(Request.ex)))
                    CancelAction = True
                    m_DeltaBufferAvailable.Set()

                Case FileTaskRequest.ActionRequests.FileWriteBlock
                    If Request.Buffer IsNot Nothing AndAlso (Request.Buffer.BlockType And FileBuffer.sectDescFlags.ResumeWriter) <> 0 Then
                        PauseOrResumeDestWriter(Request, True)
                    End If

                Case FileTaskRequest.ActionRequests.PauseDestCopyBlockSend, FileTaskRequest.ActionRequests.ResumeDestCopyBlockSend,
                     FileTaskRequest.ActionRequests.PauseMigration, FileTaskRequest.ActionRequests.ResumeMigration
                    PauseOrResumeDestWriter(Request, False)

                Case FileTaskRequest.ActionRequests.CopyBlockError, FileTaskRequest.ActionRequests.DestinationByteRequestError
                    CopyBlockErrorReturned(Request)

                Case FileTaskRequest.ActionRequests.CopyBlock, FileTaskRequest.ActionRequests.WriteData
                    WriteCopyBlock(Request)
                    LocalCopyBlockTaskComplete(Request)

                Case Else
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Inter-task request ignored. FileAction={0}", Request.FileAction), True, True)
            End Select
        Catch ex As Exception
            MELRADEX_AssertNotify(ex, "", "")
        Finally
            cMELRADEX.MELRADEX_RoutinePop(RoutineEntry)
        End Try
    End Sub

    ''' <summary>
    ''' Writes a copy block that another computer's task sent to the destination files this
    ''' task holds (found by the paths' FileIOGuids). A failure is recorded on the request's path,
    ''' so it goes back with the answer.
    ''' </summary>
    Private Sub WriteCopyBlock(ByVal Request As FileTaskRequest)
        Dim Buffers As New List(Of FileBuffer)
        If Request.FileBuffers IsNot Nothing Then Buffers.AddRange(Request.FileBuffers)
        If Request.Buffer IsNot Nothing Then Buffers.Add(Request.Buffer)
        If Request.ActionPaths Is Nothing Then Exit Sub
        For Each ap As ActionPath In Request.ActionPaths.Where(Function(p) p IsNot Nothing AndAlso Not p.IsSourcePath AndAlso p.FileIOGuid <> Guid.Empty)
            Dim FileIO As FileIOItem = Nothing
            Using MELRADEXReaderWriterWait.CreateReadLock(m_LockCopyLocalFileIOItems)
                If m_CopyLocalFileIOItems IsNot Nothing Then m_CopyLocalFileIOItems.TryGetValue(ap.FileIOGuid, FileIO)
            End Using
            If FileIO Is Nothing Then FileIO = FileIOItem.GetFileIOClass(ap.FileIOGuid, ThreadPoolClass)
            If FileIO Is Nothing Then
                CreatePathEvent(ap, EventSeverity.ErrDataLoss, EventCategory.General, "FileIOItem for path not found", Nothing, Integer.MinValue)
                Continue For
            End If
            For Each Buffer In Buffers
                If Not WriteBufferToFileIO(FileIO, ap, Buffer) Then Exit For
            Next
        Next
    End Sub

    ''' <summary>
    ''' A request that came through the copy-block task and that this task has served goes back to
    ''' the task that sent it, as CopyBlockComplete and without its data.
    ''' </summary>
    Private Sub LocalCopyBlockTaskComplete(ByVal Request As FileTaskRequest)
        Try
            If Request.Buffer IsNot Nothing Then BufferManager.ReleaseBuffer(Request.Buffer.Buffer)
            Request.Buffer = Nothing
            Request.FileBuffers = Nothing
            Request.FileAction = FileTaskRequest.ActionRequests.CopyBlockComplete
            Request.DestinationFileTaskId = Request.OriginFileTaskId
            FileIOService.cFileIOService.FileTaskRequestComplete(Request)
        Catch ex As Exception
            MELRADEX_AssertNotify(ex, "", "")
        End Try
    End Sub

#End Region

#Region "Delta Needs"

    ''' <summary>Queues a destination's delta request under that destination's task, in the order of its steps.</summary>
    Private Sub EnqueueDeltaNeedsRequest(ByVal Request As FileTaskRequest)
        SyncLock m_DeltaNeedsQueueLock
            Dim DeltaReqState As DeltaRequestState = Nothing
            If Not m_DeltaNeedsQueue.TryGetValue(Request.OriginFileTaskId, DeltaReqState) Then
                DeltaReqState = New DeltaRequestState With {.DestTaskId = Request.OriginFileTaskId,
                                                             .DestServiceAccessName = Request.OriginServiceAccessName,
                                                             .DestComServerName = Request.OriginComServerName}
                m_DeltaNeedsQueue.Add(DeltaReqState.DestTaskId, DeltaReqState)
            End If
            DeltaReqState.DeltaRequests.Enqueue(Request.DeltaRequest)
            If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Queued delta request ActivityCounter={0:n0}, Type={1}, NeedsCount={2:n0} for {3}", Request.DeltaRequest.ActivityCounter, Request.DeltaRequest.RequestType, Request.DeltaRequest.NeedsCount, DeltaReqState.DestComServerName), True, True)
        End SyncLock
        m_DeltaNeedsAvailable.Set()
    End Sub

    ''' <summary>The next request of a destination, when it is the step that destination expects next.</summary>
    Private Function TakeNextDeltaRequest(ByVal DeltaReqState As DeltaRequestState) As DeltaRequest
        SyncLock m_DeltaNeedsQueueLock
            If DeltaReqState.DeltaRequests.Count() = 0 Then Return Nothing
            If DeltaReqState.DeltaRequests.Peek().ActivityCounter > DeltaReqState.NextActivityCounter Then Return Nothing
            Dim NextRequest As DeltaRequest = DeltaReqState.DeltaRequests.Dequeue()
            DeltaReqState.NextActivityCounter = NextRequest.ActivityCounter + 1
            Return NextRequest
        End SyncLock
    End Function

    ''' <summary>
    ''' Serves the delta requests of the destinations until the task's threads are cancelled: each
    ''' need of a Needs request is read from the copy's source and sent back (ReturnDeltaFileData),
    ''' pausing while the destination owes a reply. A request this source cannot serve goes back as
    ''' a DeltaRequestError.
    ''' </summary>
    Private Sub DeltaNeedsThread()
        Dim RoutineEntry As Integer
        Try
            If m_TaskRequest IsNot Nothing Then cMELRADEX.LogTaskId = m_TaskRequest.JobDisplayId
            RoutineEntry = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".DeltaNeedsThread", -2)
            Do Until m_CancelThreads OrElse CancelAction
                m_DeltaNeedsAvailable.WaitOne(1000)
                If m_CancelThreads OrElse CancelAction Then Exit Do
                m_DeltaNeedsAvailable.Reset()

                Dim States As List(Of DeltaRequestState)
                SyncLock m_DeltaNeedsQueueLock
                    States = m_DeltaNeedsQueue.Values.ToList
                End SyncLock
                For Each DeltaReqState In States
                    If m_CancelThreads OrElse CancelAction Then Exit For
                    Do
                        Dim NextRequest As DeltaRequest = TakeNextDeltaRequest(DeltaReqState)
                        If NextRequest Is Nothing Then Exit Do
                        DeltaReqState.DeltaRequestNowProcessing = NextRequest
                        If Not ServeDeltaRequest(DeltaReqState) Then Exit Do
                        DeltaReqState.DeltaRequestNowProcessing = Nothing
                    Loop
                Next
            Loop
        Catch ex As Exception
            MELRADEX_AssertNotify(ex, "", "")
        Finally
            cMELRADEX.MELRADEX_RoutinePop(RoutineEntry)
            cMELRADEX.ThreadRelease()
        End Try
    End Sub

    ''' <summary>Sends every need of the request being processed; False when the task stops or the source fails.</summary>
    Private Function ServeDeltaRequest(ByVal DeltaReqState As DeltaRequestState) As Boolean
        Dim Request As DeltaRequest = DeltaReqState.DeltaRequestNowProcessing
        If Request.RequestType <> DeltaRequest.RequestTypes.Needs OrElse m_CopyDeltaSource Is Nothing Then
            ReturnDeltaError(DeltaReqState, New MELRADEXException(cMELRADEX, Nothing, 0,
                String.Format("The delta source cannot serve a {0} request at signature level {1:n0}. ", Request.RequestType, Request.SignatureLevel),
                EventSeverity.Error, EventCategory.DeltaCopy, ""))
            Return False
        End If

        ' Each need takes 16 bytes of Needs: its offset, then its length.
        DeltaReqState.NeedsLeftToProcess = Request.NeedsCount
        For NeedIdx As Integer = 0 To Request.NeedsCount - 1
            DeltaReqState.CurrentNeedIdx = NeedIdx
            DeltaReqState.CurrentNeed = New NeedCopyState With {.FileOffset = BitConverter.ToInt64(Request.Needs, NeedIdx * 16),
                                                                .BytesRemaining = BitConverter.ToInt64(Request.Needs, NeedIdx * 16 + 8)}
            Do
                If m_CancelThreads OrElse CancelAction Then Return False
                If Not ReturnDeltaFileData(DeltaReqState, NeedIdx = Request.NeedsCount - 1) Then Return False
                ' A block that asked for a reply holds this destination until it resumes.
                Do While DeltaReqState.WaitingForBufferReply
                    If m_CancelThreads OrElse CancelAction Then Return False
                    m_DeltaNeedsAvailable.WaitOne(1000)
                    JobState.LastJobReference = Date.UtcNow
                Loop
            Loop While DeltaReqState.CurrentNeed.BytesRemaining > 0
            DeltaReqState.NeedsLeftToProcess -= 1
        Next
        Return True
    End Function

    ''' <summary>
    ''' Sends the progress of this task's delta copy (m_DeltaProgress) to the task it copies from,
    ''' then starts the timer again.
    ''' </summary>
    Private Sub m_ProgressTimer_Elapsed(sender As Object, e As Timers.ElapsedEventArgs) Handles m_ProgressTimer.Elapsed
        Try
            Dim Progress As FileTaskRequest
            SyncLock m_DeltaProgressLock
                If m_DeltaProgress Is Nothing Then Exit Sub
                SyncLock m_LockFileCopyStatus
                    If m_FileCopyStatus IsNot Nothing Then m_DeltaProgress.DeltaRequest.BytesCopied = m_FileCopyStatus.BytesCopied
                End SyncLock
                Progress = m_DeltaProgress.Clone(False, False, False)
            End SyncLock
            If Progress.DestinationFileTaskId = TaskId Then
                EnqueInterTaskRequest(Progress)
            Else
                Dim SendEx As MELRADEXException = Nothing
                FileIOService.cFileIOService.SendRequestToRemotes(Progress, SendEx, m_ParentSourceId, m_ParentSourceAgent, False)
            End If
        Catch ex As Exception
            MELRADEX_AssertNotify(ex, "", "")
        Finally
            SyncLock m_DeltaProgressLock
                If m_ProgressTimer IsNot Nothing AndAlso m_DeltaProgress IsNot Nothing Then m_ProgressTimer.Enabled = True
            End SyncLock
        End Try
    End Sub

#End Region

#Region "Local Items and Folders"

    ''' <summary>
    ''' Takes the FileIO items that the paths of m_CopyLocalDest name (opened by an earlier
    ''' request) into m_CopyLocalFileIOItems. With DestinationsOnly the source path is left out.
    ''' Returns False when an item was not found; that path gets an event.
    ''' </summary>
    Private Function GetLocalFileIOItems(ByVal DestinationsOnly As Boolean) As Boolean
        Dim AllFound As Boolean = True
        If m_CopyLocalDest Is Nothing OrElse m_CopyLocalDest.ActionPaths Is Nothing Then Return True
        For Each ap As ActionPath In m_CopyLocalDest.ActionPaths.Where(Function(p) p IsNot Nothing AndAlso p.FileIOGuid <> Guid.Empty)
            If DestinationsOnly AndAlso ap.IsSourcePath Then Continue For
            Dim FileIO As FileIOItem = FileIOItem.GetFileIOClass(ap.FileIOGuid, ThreadPoolClass)
            If FileIO Is Nothing Then
                CreatePathEvent(ap, EventSeverity.ErrDataLoss, EventCategory.General, "FileIOItem for path not found", Nothing, Integer.MinValue)
                AllFound = False
                Continue For
            End If
            FileIO.PathServerName = ap.ServerName
            Using MELRADEXReaderWriterWait.CreateWriteLock(m_LockCopyLocalFileIOItems)
                If Not m_CopyLocalFileIOItems.ContainsKey(FileIO.FileIOGuid) Then m_CopyLocalFileIOItems.Add(FileIO.FileIOGuid, FileIO)
            End Using
        Next
        Return AllFound
    End Function

    ''' <summary>
    ''' Makes the folders a path needs: for a folder request (or SendFolder) the path's folder itself, otherwise
    ''' the folder that holds the path's file, with every missing folder above it. The last folder
    ''' takes its attributes from OrigSrcPath when one is given (the source folder on the same
    ''' computer). MadeDirs tells whether a folder was created, TargetDirExisted whether the last
    ''' folder was there already. FTP and cloud paths have no folders to make. Returns False, with a
    ''' path event, when a folder could not be made.
    ''' </summary>
    Private Function MakeNestedDirs(ByVal ActnPath As ActionPath, ByRef MadeDirs As Boolean, ByRef TargetDirExisted As Boolean, ByVal OrigSrcPath As MELRADEXPathInfo) As Boolean
        Dim RoutineEntry As Integer
        MadeDirs = False
        TargetDirExisted = False
        Try
            RoutineEntry = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".MakeNestedDirs", -2)
            If ActnPath.IsFTP OrElse ActnPath.StorageType <> 0 Then Return True

            Dim PathInfo As New MELRADEXPathInfo(FullPath(ActnPath), False, False)
            Dim TargetDir As String = PathInfo.FullPath.TrimEnd("\"c)
            If Not (m_TaskRequest.IsFolder OrElse m_TaskRequest.FileAction = FileTaskRequest.ActionRequests.SendFolder) Then TargetDir = (PathInfo.DriveOrShare & PathInfo.Directory).TrimEnd("\"c)
            If TargetDir.Length <= PathInfo.DriveOrShare.Length Then
                TargetDirExisted = True
                Return True
            End If
            ' The folders are read and made through kernel32, as the service's other file work is.
            Dim IsFolder = Function(Folder As String) (WinAPIs.GetFileAttributes(Folder) And (IO.FileAttributes.Directory Or &H80000000)) = IO.FileAttributes.Directory
            If IsFolder(TargetDir) Then
                TargetDirExisted = True
                Return True
            End If

            ' Each missing folder from the drive or share down is made in turn.
            Dim Parts As String() = TargetDir.Substring(PathInfo.DriveOrShare.Length).Split({"\"c}, StringSplitOptions.RemoveEmptyEntries)
            Dim CurDir As String = PathInfo.DriveOrShare
            For Each Part In Parts
                CurDir &= "\" & Part
                If Not IsFolder(CurDir) Then
                    If Not WinAPIs.CreateDirectory(CurDir, IntPtr.Zero) Then Throw New ComponentModel.Win32Exception()
                    MadeDirs = True
                End If
            Next
            If MadeDirs AndAlso OrigSrcPath IsNot Nothing AndAlso IsFolder(OrigSrcPath.FullPath) Then
                WinAPIs.SetFileAttributes(TargetDir, CType(WinAPIs.GetFileAttributes(OrigSrcPath.FullPath), IO.FileAttributes))
            End If
            If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Folder {0} made. ", TargetDir), True, True)
            Return True
        Catch ex As Exception
            CreatePathEvent(ActnPath, EventSeverity.Error, EventCategory.Directory, String.Format("Unable to create the folder for {0}. ", FullPath(ActnPath)), ex, Integer.MinValue)
            Return False
        Finally
            cMELRADEX.MELRADEX_RoutinePop(RoutineEntry)
        End Try
    End Function

    ''' <summary>A memory-mapped file for the task's delta signatures, made on the task's pool thread (outside its impersonation).</summary>
    Friend Function CreateMemoryMappedFile(ByVal Size As Long, ByVal Id As String) As MemoryMappedFile
        If ThreadPoolClass IsNot Nothing Then Return ThreadPoolClass.CreateMemoryMappedFile(Size, Id)
        Return MemoryMappedFile.CreateNew(Id, Size)
    End Function

#End Region

#Region "SQL Progress"

    ''' <summary>The backup's or restore's percent complete, shown as the action's progress out of 100.</summary>
    Private Sub SQLProgressEventHandler(ByVal sender As Object, ByVal e As Microsoft.SqlServer.Management.Smo.PercentCompleteEventArgs)
        SyncLock m_LockFileCopyStatus
            If m_FileCopyStatus IsNot Nothing Then
                m_FileCopyStatus.FileSize = 100
                m_FileCopyStatus.BytesCopied = e.Percent
                m_FileCopyStatus.LastActionActivityCheck = Date.UtcNow
            End If
        End SyncLock
        JobState.LastJobReference = Date.UtcNow
        If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("SQL action {0}% complete. {1}", e.Percent, e.Message), True, True)
    End Sub

    ''' <summary>Called while a backup or restore runs: the action and its job are still active.</summary>
    Private Sub SQLActivityCheckHandler()
        SyncLock m_LockFileCopyStatus
            If m_FileCopyStatus IsNot Nothing Then m_FileCopyStatus.LastActionActivityCheck = Date.UtcNow
        End SyncLock
        JobState.LastJobReference = Date.UtcNow
    End Sub

#End Region

End Class
