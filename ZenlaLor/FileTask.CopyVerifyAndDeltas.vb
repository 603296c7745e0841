' Checks a finished copy and runs delta-based copies to remote and local destinations. The verify
' step compares the source size against the size recorded when the copy started and, when the
' source was opened with Verify_On_Close, rehashes the source and compares the result with the
' copy-time hash; any mismatch marks the busy paths SOURCENEWER and asks the caller to delete
' temporary destination files. The delta step registers remote services for pinging, starts two
' background threads and builds the source signature. It sends that signature asynchronously to
' every remote destination while a local delta copy runs alongside, then waits for all of them and
' merges their results. Its Finally block tears down the timer and threads by raising
' m_CancelThreads, signalling their events and joining them.
Imports System.Threading
Imports MELRADEXComConfigLib
Imports DorleTra.MELRADEXCommon
Imports AltaNix
Imports MELRADEXComServiceSetLib
Imports RalveTec
Imports MELRADEXFileIOShared
Imports System.IO
Imports MELRADEXLicenseLib4
Imports DorleTra
Imports PelneVex
Imports System.Linq
Imports ZenlaLor.FileIOService
Imports MELRADEXThrottleLib

Partial Class FileTask
    Implements IDisposable

#Region "Variables"
    ''' <summary>
    ''' Cleared when verification starts, because the data transfer is finished by the time the copy
    ''' is checked.
    ''' </summary>
    Private m_CopyBusy As Boolean
    Private m_InterTaskQueueThread As Thread
    ''' <summary>
    ''' Set False before the worker threads start and True in the teardown, just before their wake
    ''' events are signalled.
    ''' </summary>
    Private m_CancelThreads As Boolean
    Private m_DeltaNeedsThread As Thread
    ''' <summary>
    ''' Signalled during teardown so a thread blocked on it wakes and can see m_CancelThreads.
    ''' </summary>
    Private m_DeltaNeedsAvailable As ManualResetEvent
    ''' <summary>
    ''' Signalled during teardown, when it exists, before the queue thread is joined.
    ''' </summary>
    Private m_InterTaskRequestQueueAvailable As ManualResetEvent
    ''' <summary>
    ''' True while asynchronous sends to remotes are outstanding; cleared after results are merged
    ''' and again in Finally.
    ''' </summary>
    Private m_RemoteRequestIsBusy As Boolean
    ''' <summary>
    ''' The source that signature generation works on; its CRC calculation is switched off once the
    ''' signature exists.
    ''' </summary>
    Private m_CopyDeltaSource As FileIOItem

    ''' <summary>
    ''' Keyed by CopyBlockServiceToPing.Key, so destinations that share a key get a single entry;
    ''' every access locks the dictionary itself.
    ''' </summary>
    Private m_CopyBlockServicesToPing As Dictionary(Of String, CopyBlockServiceToPing)
#End Region

#Region "Events"
    ''' <summary>
    ''' One-shot timer with a 30 second interval and AutoReset False, so it fires once unless its
    ''' handler restarts it; it is disposed in the delta teardown.
    ''' </summary>
    Private WithEvents m_CopyBlockPingTimer As Timers.Timer
#End Region

#Region " CopyFileVerifyCopy "

    ''' <summary>
    ''' When VerifySourceCRCOnClose: then we need to rehash the source and make sure it is still the same value.  If not then
    ''' cancel remotes, halt the copy and update the database.  
    ''' Returns True if the CRC check OK and no error path has been cut.
    ''' </summary>
    Private Function CopyFileVerifyCopy(ByVal SourceActionPath As ActionPath, ByVal VerifySourceCRCOnClose As Boolean, ByRef DeleteTempDestFiles As Boolean, ByVal SourceFileIO As FileIOItem, ByVal SourceHashValue As Byte(), ByVal SourceOpenFlags As MELRADEXFileIOShared.MELRADEXFileRequest.MELRADEX_File_Request_Flags, ByVal HashProvider As MELRADEXCrypto.Hash.Provider) As Boolean

        ' Pairs the push with the pop in Finally so the routine stack stays balanced on every
        ' exit, including rethrown exceptions.
        Dim RoutineId As Integer
        ' Stays False on every early exit; only a run that passes all checks sets it True.
        Dim RetVal As Boolean = False

        Try
            RoutineId = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".CopyFileVerifyCopy", -2)
            ' On cancellation all busy paths become FATALERROR and False is returned, without
            ' asking for temp destination files to be deleted.
            If Me.CancelAction Then
                CreatePathEvent(SourceActionPath, EventSeverity.HandledErr, EventCategory.FileCopySubsystem, MELRADEX_Msg(4955), Nothing, Integer.MinValue)
                MarkAllBusyPathsAction(ActionPath.ActionResults.FATALERROR)
                Exit Function
            End If
            m_CopyBusy = False
            ' Later result updates go through m_CurActionPath, so it must point at the source path
            ' before any check fails.
            m_CurActionPath = SourceActionPath

            If VerifySourceCRCOnClose Then
                Dim FindData As MELRADEXFindDataMember

                FindData = New MELRADEXFindDataMember

                'Now verify the CRCs
                'Get the filesize, it may have changed since the last IO though
                If Not GetFileFindData(FindData) Then
                    ' Failing to read the find data is fatal; unlike the size and hash failures,
                    ' this first read does not set DeleteTempDestFiles.
                    MarkAllBusyPathsAction(ActionPath.ActionResults.FATALERROR)
                    Exit Function
                End If
                ' Size is checked before hashing to skip a costly rehash: a CurFileSize of 1000
                ' against a current FileSize of 1200 means the source changed mid-copy, so the
                ' result is SOURCENEWER.
                If SourceActionPath.SuperOpenParams.CurFileSize <> FindData.FileSize Then
                    'Don't bother to hash the source, it has changed since we started copying the file
                    CreatePathEvent(SourceActionPath, EventSeverity.HandledErr, EventCategory.VerifyCopyErrors, MELRADEX_Msg(4301) & MELRADEX_Msg(4952), Nothing, Integer.MinValue)
                    m_CurActionPath.ActionResult = ActionPath.ActionResults.SOURCENEWER
                    MarkAllBusyPathsAction(ActionPath.ActionResults.SOURCENEWER)
                    DeleteTempDestFiles = True

                    Exit Function
                End If

                ' Only sources opened with Verify_On_Close are rehashed; otherwise only the size
                ' checks run.
                If (SourceOpenFlags And MELRADEXFileIOShared.MELRADEXFileRequest.MELRADEX_File_Request_Flags.Verify_On_Close) <> 0 Then
                    Dim ReHashUtil As MELRADEXFileIOShared.MELRADEXFileUtility

                    ReHashUtil = New MELRADEXFileIOShared.MELRADEXFileUtility
                    ' HashSpecifyRange makes the utility compute a hash whose result is read back
                    ' from ReHashUtil.HashValue.
                    ReHashUtil.Request = MELRADEXFileIOShared.MELRADEXFileUtility.MELRADEX_File_Utility_Req.HashSpecifyRange

                    ' A failed rehash is treated like a changed source: SOURCENEWER, with temp
                    ' destination files flagged for deletion.
                    If Not SourceFileIO.ExecuteFileUtility(ReHashUtil, m_CurActionPath.CopyStats, HashProvider, Me.FileCopyStatus, Nothing, Nothing) Then
                        CreatePathEvent(SourceActionPath, EventSeverity.HandledErr, EventCategory.VerifyCopyErrors, MELRADEX_Msg(4957) & MELRADEX_Msg(4952), SourceFileIO.LastMELRADEXException, Integer.MinValue)
                        m_CurActionPath.ActionResult = ActionPath.ActionResults.SOURCENEWER
                        MarkAllBusyPathsAction(ActionPath.ActionResults.SOURCENEWER)
                        DeleteTempDestFiles = True
                        Exit Function
                    Else
                        ' SequenceEqual compares length and every byte, so any difference from the
                        ' copy-time hash fails verification.
                        If Not ReHashUtil.HashValue.SequenceEqual(SourceHashValue) Then
                            CreatePathEvent(SourceActionPath, EventSeverity.HandledErr, EventCategory.VerifyCopyErrors, MELRADEX_Msg(4956) & MELRADEX_Msg(4952), Nothing, Integer.MinValue)
                            m_CurActionPath.ActionResult = ActionPath.ActionResults.SOURCENEWER
                            MarkAllBusyPathsAction(ActionPath.ActionResults.SOURCENEWER)
                            DeleteTempDestFiles = True
                            Exit Function
                        End If
                    End If
                End If

                'Verify the source is still the same
                If Not GetFileFindData(FindData) Then
                    ' A second size check catches changes made while the rehash was running;
                    ' failing to read the find data here also requests deletion of temp
                    ' destination files.
                    MarkAllBusyPathsAction(ActionPath.ActionResults.FATALERROR)
                    DeleteTempDestFiles = True
                    Exit Function
                End If
                If SourceActionPath.SuperOpenParams.CurFileSize <> FindData.FileSize Then
                    'The source has changed since we started copying the file
                    CreatePathEvent(SourceActionPath, EventSeverity.HandledErr, EventCategory.VerifyCopyErrors, MELRADEX_Msg(4301) & MELRADEX_Msg(4952), Nothing, Integer.MinValue)
                    m_CurActionPath.ActionResult = ActionPath.ActionResults.SOURCENEWER
                    MarkAllBusyPathsAction(ActionPath.ActionResults.SOURCENEWER)
                    DeleteTempDestFiles = True
                    Exit Function
                End If

            End If

            ' Reached either when verification is off or when every check passed.
            RetVal = True

        Catch ex As Exception
            ' The error is attached and then rethrown, so the caller still sees the exception
            ' after Finally pops the routine.
            MELRADEX_AssertErrAttach(ex, "", "")
            Throw
        Finally

            cMELRADEX.MELRADEX_RoutinePop(RoutineId)
        End Try

        Return RetVal
    End Function

#End Region

#Region "Deltas"
    ''' <summary>
    ''' Returns True only when the work finishes without an exception and no remote is marked
    ''' offline; the value is assigned in Finally.
    ''' </summary>
    Private Function CopyWithDeltas(ByVal SourceFileIO As FileIOItem) As Boolean

        Dim AllAsyncResults As New List(Of IAsyncResult)
        Dim AsyncResultProcessDeltaCopy As IAsyncResult = Nothing
        Dim AsyncDeltaMethods As AsyncSendRequestToRemotes = Nothing
        Dim AllSendRequestToRemotesAsyncWaitHandles As New List(Of WaitHandle)
        Dim AsyncProcessDeltaCopyFunc As ProcessDeltaCopyAsync = Nothing
        Dim RoutineId As Integer
        Dim ProcessingFailed As Boolean = False
        Dim Completed As Boolean = False

        CopyWithDeltas = False

        Try
            RoutineId = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".CopyWithDeltas", -2)

            'Tell the download services when to timeout if one of the targets stream
            'stops communicating.
            SyncLock m_LockFileCopyStatus
                If m_FileCopyStatus IsNot Nothing Then
                    ' Sets the PrepWithDeltas flag under the status lock, and only when a status
                    ' object exists.
                    m_FileCopyStatus.Flags = m_FileCopyStatus.Flags Or FileActionStatus.FileActionFlags.PrepWithDeltas
                End If
            End SyncLock


            'Setup the timers to ping the b-task services
            Dim TargetPingObject As CopyBlockServiceToPing

            ' Builds one ping entry per remote destination, falling back to a lookup by computer
            ' name when the request has no ServiceItem.
            For Each Dst As FileTaskRequest In Me.m_CopyRemoteDests.Values
                TargetPingObject = New CopyBlockServiceToPing
                TargetPingObject.ComService = Dst.ServiceItem
                TargetPingObject.SourceId = Dst.SourceId
                If TargetPingObject.ComService Is Nothing Then
                    TargetPingObject.ComService = cFileIOService.ServiceSet.FindServiceByComputerName(Dst.ComServerName)
                End If

                SyncLock Me.m_CopyBlockServicesToPing
                    If Not Me.m_CopyBlockServicesToPing.ContainsKey(TargetPingObject.Key) Then
                        Me.m_CopyBlockServicesToPing.Add(TargetPingObject.Key, TargetPingObject)
                    End If
                End SyncLock
            Next
            SyncLock Me.m_CopyBlockServicesToPing
                ' The timer is created only when at least one service is registered for pinging.
                If Me.m_CopyBlockServicesToPing.Count > 0 Then
                    m_CopyBlockPingTimer = New System.Timers.Timer
                    m_CopyBlockPingTimer.Interval = 30000D
                    m_CopyBlockPingTimer.AutoReset = False
                    m_CopyBlockPingTimer.Enabled = True
                End If
            End SyncLock

            'Setup the queue thread and delta thread
            m_CancelThreads = False
            ' Both threads are background threads, so they do not keep the process alive if
            ' teardown's bounded joins time out.
            m_InterTaskQueueThread = New Thread(AddressOf InterTaskQueueThread)
            m_InterTaskQueueThread.IsBackground = True
            m_InterTaskQueueThread.Start()

            m_DeltaNeedsThread = New Thread(AddressOf DeltaNeedsThread)
            m_DeltaNeedsThread.IsBackground = True
            m_DeltaNeedsThread.Start()

            'Get the signature
            m_CopyDeltaSource = SourceFileIO
            ' Signature generation is started first and its headers are read next; a Nothing
            ' buffer means generation failed.
            SourceFileIO.DeltaClass.StartSignatureGeneration(SourceFileIO, Me)
            Dim SigBuf As FileBuffer

            SigBuf = SourceFileIO.DeltaClass.GetSignatureHeaders

            If SigBuf Is Nothing Then
                'Signature copy failed mark the destinations as copy error

                For Each ap As ActionPath In m_TaskRequest.ActionPaths.Where(Function(p) p IsNot Nothing)

                    ' Only paths still InProcess are failed, carrying the generation error; the
                    ' function then returns False because Completed is still False.
                    If ap.ActionResult = ActionPath.ActionResults.InProcess Then
                        ap.ActionResult = ActionPath.ActionResults.FATALERROR
                        ap.ResultEx = SourceFileIO.DeltaClass.GenerateSignatureError
                    End If
                Next
                Exit Function
            End If

            If CancelAction Then
                Exit Function
            End If

            m_CopyDeltaSource.CalculateCRC = False  'Don't calculate the CRC on the source file, we do it at the target

            AsyncDeltaMethods = AddressOf FileIOService.cFileIOService.SendRequestToRemotes

            'Send the deltas
            Dim Req As FileTaskRequest

            ' Each destination's own request is reused as a CopyFile_Request carrying the same
            ' signature buffer, with the stream id and name set again on each pass.
            For Each Dst As FileTaskRequest In m_CopyRemoteDests.Values
                Req = Dst
                Req.FileAction = FileTaskRequest.ActionRequests.CopyFile_Request
                SigBuf.StreamId = SourceFileIO.CurrentStreamId
                SigBuf.StreamName = SourceFileIO.CurrentStreamName

                Req.Buffer = SigBuf

                Req.AgentCompressLevel = 0
                PrepareRemoteDestRequest(Dst)

                Req.RequestId = Guid.NewGuid
                If cMELRADEX.cMELRADEXLog.LogIsActive Then
                    cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Starting AsyncSendRequestToRemotes for RequestId={0}, FileAction={1}", Req.RequestId, Req.FileAction), True, True)
                End If
                m_RemoteRequestIsBusy = True
                ' Dst is passed as the async state and read back later through AsyncState to match
                ' each result to its request.
                Dim myAsyncResultSend As IAsyncResult = AsyncDeltaMethods.BeginInvoke(Dst, Req.ex, Me.m_ParentSourceId, Me.m_ParentSourceAgent, False, Nothing, Dst)
                AllAsyncResults.Add(myAsyncResultSend)
                AllSendRequestToRemotesAsyncWaitHandles.Add(myAsyncResultSend.AsyncWaitHandle)
                Req = Nothing
            Next

            ' LastJobReference is refreshed around the long waits so the job shows recent
            ' activity.
            JobState.LastJobReference = Date.UtcNow

            If m_CopyLocalDest IsNot Nothing Then
                'Set up the delta copy
                AsyncProcessDeltaCopyFunc = AddressOf ProcessDeltaCopy
                If cMELRADEX.cMELRADEXLog.LogIsActive Then
                    cMELRADEX.cMELRADEXLog.InsertMsg("Starting AsyncProcessDeltaCopy", True, True)
                End If
                ' The local delta copy's wait handle joins the same list, so the wait below covers
                ' local and remote work together.
                AsyncResultProcessDeltaCopy = AsyncProcessDeltaCopyFunc.BeginInvoke(SourceFileIO, SigBuf, True, Nothing, Nothing)
                AllSendRequestToRemotesAsyncWaitHandles.Add(AsyncResultProcessDeltaCopy.AsyncWaitHandle)
            End If


            JobState.LastJobReference = Date.UtcNow
            'Remote work and local work are independent and asyncrhonous. We will wait for all additional work to finish with our remotes to process the source
            While FileIOService.WaitOnAllHandles(AllSendRequestToRemotesAsyncWaitHandles, System.TimeSpan.FromMilliseconds(5000)) = False
                If CancelAction Then
                    Exit Function
                End If
            End While

            JobState.LastJobReference = Date.UtcNow

            'get all the async completitions results. 
            If AllAsyncResults.Count Then
                For Each ares As IAsyncResult In AllAsyncResults
                    Dim SendReq As FileTaskRequest = ares.AsyncState
                    Dim SendAsyncCompletetionFailedRequest As FileTaskRequest = Nothing
                    ' EndInvoke fills SendAsyncCompletetionFailedRequest; when it returns False,
                    ' the original request is used for the merge instead.
                    If AsyncDeltaMethods.EndInvoke(SendAsyncCompletetionFailedRequest, SendReq.ex, ares) = False Then
                        SendAsyncCompletetionFailedRequest = SendReq
                    End If
                    ' A result that never completed marks each non-source path still InProcess as
                    ' BTASKOFFLINE, and ProcessingFailed makes the method return False.
                    If ares.IsCompleted = False Then
                        'OK, what the heck is wrong over here. Why dont they complete?

                        For Each ap As ActionPath In SendReq.ActionPaths.Where(Function(p) p IsNot Nothing)

                            If ap.IsSourcePath = False AndAlso ap.ActionResult = ActionPath.ActionResults.InProcess Then
                                CreatePathEvent(ap, EventSeverity.HandledErr, EventCategory.FileProcessingSubsystemError, String.Format(MELRADEX_Msg(4962), ap.ComServerName), Nothing, Integer.MinValue)
                                ap.ActionResult = ActionPath.ActionResults.BTASKOFFLINE
                                m_TaskRequest.ActionPaths(ap.IdxPath) = ap
                                ProcessingFailed = True
                            End If

                        Next
                        Continue For
                    End If

                    If cMELRADEX.cMELRADEXLog.LogIsActive Then
                        cMELRADEX.cMELRADEXLog.InsertMsg(SendAsyncCompletetionFailedRequest.ToString, True, True)
                    End If
                    ' Folds the remote's reported path results back into the task's own request.
                    MergeCompletitionIntoOriginalRequest(SendAsyncCompletetionFailedRequest, True)
                Next
            End If
            m_RemoteRequestIsBusy = False
            If AsyncResultProcessDeltaCopy IsNot Nothing Then
                ' EndInvoke waits for the local delta copy and surfaces any exception it threw to
                ' the Catch below.
                AsyncProcessDeltaCopyFunc.EndInvoke(AsyncResultProcessDeltaCopy)
            End If
            Completed = True
        Catch ex As Exception
            ' The exception is recorded on the task and not rethrown; Completed stays False, so
            ' the method returns False.
            CreateTaskException(ex)
        Finally
            m_RemoteRequestIsBusy = False
            ' Wait handles are released on every path, including cancellation and exceptions.
            ReleaseWaitHandles(AllSendRequestToRemotesAsyncWaitHandles)
            If m_CopyBlockPingTimer IsNot Nothing Then
                m_CopyBlockPingTimer.Stop()
                m_CopyBlockPingTimer.Dispose()
                m_CopyBlockPingTimer = Nothing
            End If
            ' Raised before the events are signalled so that each woken thread sees the
            ' cancellation.
            m_CancelThreads = True

            If m_InterTaskQueueThread IsNot Nothing Then
                If m_InterTaskRequestQueueAvailable IsNot Nothing Then
                    m_InterTaskRequestQueueAvailable.Set()
                End If
                ' The join is bounded to 5 seconds, and the reference is dropped even if the
                ' thread is still running.
                m_InterTaskQueueThread.Join(5000)
                m_InterTaskQueueThread = Nothing
            End If

            If m_DeltaNeedsThread IsNot Nothing Then
                m_DeltaNeedsAvailable.Set()
                m_DeltaNeedsThread.Join(5000)
                m_DeltaNeedsThread = Nothing
            End If

            ' Set in Finally, so this is the value returned on every path; early exits, caught
            ' exceptions and targets marked offline make it False.
            CopyWithDeltas = Completed AndAlso Not ProcessingFailed
            cMELRADEX.MELRADEX_RoutinePop(RoutineId)
        End Try
    End Function

#End Region

End Class
