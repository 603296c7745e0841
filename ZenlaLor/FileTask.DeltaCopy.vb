' Rebuilds a file by multi-level delta copy against a local seed copy. It loads the source
' signature header into a chosen seed, then asks the originating task for signature blocks. Each
' pass generates a needs list, sends batched requests for the source needs, and serves seed needs
' locally from the seed. Passes repeat at lower signature levels until level zero, where real data
' buffers are written to the destinations. Progress lives in m_DeltaProgress under
' m_DeltaProgressLock, copy status under m_LockFileCopyStatus and destination lists under the
' m_LockCopyDests mutex. The Finally block stops the helper thread, the seed reader task, the
' timer and the events, and releases buffers, however the method ends.
Imports DorleTra
Imports System.Threading

Partial Friend Class FileTask
    Implements IDisposable

#Region "Process Request"
    ''' <summary>
    ''' Requires HeaderBuffer to carry the Signatures section flag. Returns nothing: failures are
    ''' reported through CreateTaskException, through action path results, or by stopping early. The
    ''' source data arrives only as reply blocks taken from GetNextDeltaBlock.
    ''' </summary>
    Private Sub ProcessDeltaCopy(ByVal SourceFileIO As FileIOItem,
                                 ByVal HeaderBuffer As MELRADEXFileIOShared.FileBuffer,
                                 Optional ByVal DestinationOnSource As Boolean = False)

        Dim RoutineId As Integer
        Dim SeedDataBuffer As MELRADEXFileIOShared.FileBuffer = Nothing
        Dim LCopyLocalFileItem As FileIOItem
        Dim SeedBufferTask As System.Threading.Tasks.Task = Nothing
        Dim NewDeltaRequest As MELRADEXFileIOShared.FileTaskRequest
        ' Numbers outgoing requests in send order, starting at 1. It is separate from the progress
        ' ActivityCounter, which counts stages.
        Dim ActivityCount As Integer
        ' Starts at the level returned by SetSourceSignatures and drops by one each pass; zero
        ' means needs are answered with raw file data instead of signatures.
        Dim SignatureLevel As Integer
        ' Counter handed to GetNextDeltaBlock. It starts at 1, rises by one per block received,
        ' and goes back to 1 when a block marks a new set of block boundaries.
        Dim CurrentSignatureLevel As Integer

        ' In VB every Exit Sub inside this Try still runs the Finally block, so each early return
        ' below gets the same cleanup.
        Try

            cMELRADEX.LogTaskId = m_TaskRequest.JobDisplayId 'Set log file id
            ' Paired with MELRADEX_RoutinePop in the Finally block.
            RoutineId = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".ProcessDeltaCopy", -2)

            'Check header
            If (HeaderBuffer.BlockType And MELRADEXFileIOShared.FileBuffer.sectDescFlags.Signatures) = 0 Then
                ' Fails before the progress timer, seed reader task or any request exists, so the
                ' Finally block has little to undo.
                Call CreateTaskException(New MELRADEXException(cMELRADEX, Nothing, 0, "FileBuffer does not contain signature headers.", MELRADEXCommon.EventSeverity.Critical, MELRADEXCommon.EventCategory.DeltaCopy, ""))
                ' Only busy action paths are moved to Errored; paths that already have a result
                ' keep it.
                MarkAllBusyPathsAction(MELRADEXFileIOShared.ActionPath.ActionResults.Errored)
                Exit Sub
            End If

            'Start busy action
            SyncLock m_LockFileCopyStatus
                ' Raised for the signature phase and cleared again once each pass's needs list has
                ' been generated.
                If m_FileCopyStatus IsNot Nothing Then m_FileCopyStatus.Flags = m_FileCopyStatus.Flags Or MELRADEXFileIOShared.FileActionStatus.FileActionFlags.NeedsLargeBufferCount
            End SyncLock

            'Initialize progress reporting
            SyncLock m_DeltaProgressLock
                ' The progress request is a separate FileTaskRequest of type DeltaProgress. It is
                ' addressed like the real requests below and set back to Nothing in Finally.
                m_DeltaProgress = New MELRADEXFileIOShared.FileTaskRequest(0)
                With m_DeltaProgress
                    .RequestId = Guid.NewGuid
                    .FileAction = MELRADEXFileIOShared.FileTaskRequest.ActionRequests.DeltaCopyRequest
                    .DeltaRequest = New MELRADEXFileIOShared.DeltaRequest
                    .DestinationFileTaskId = m_TaskRequest.OriginFileTaskId
                    ' With no origin task the request is addressed to this task itself, which
                    ' later sends it to the local inter-task queue instead of to remotes.
                    If .DestinationFileTaskId = Guid.Empty Then
                        .DestinationFileTaskId = TaskId
                    End If
                    .ParentRequestId = m_TaskRequest.ParentRequestId
                    ' Chains every request under the parent of the starting request, or under the
                    ' starting request itself when it has no parent.
                    If .ParentRequestId = Guid.Empty Then
                        .ParentRequestId = m_TaskRequest.RequestId
                    End If
                    .OriginFileTaskId = m_TaskId
                    .ComServiceAccessName = m_ParentAccessName
                    .ComServerName = m_ParentServerName
                    .OriginServiceAccessName = m_TaskRequest.ComServiceAccessName
                    .OriginComServerName = m_TaskRequest.ComServerName
                    .JobDisplayId = m_TaskRequest.JobDisplayId
                    .JobId = m_TaskRequest.JobId
                    .SourceId = m_ParentSourceId
                    .ServiceItem = m_ParentSourceAgent
                End With
                With m_DeltaProgress.DeltaRequest
                    .RequestType = MELRADEXFileIOShared.DeltaRequest.RequestTypes.DeltaProgress
                    .BytesCopied = 0
                    .ActivityCounter = 1
                    ' Ties progress reports to the request that started this delta copy.
                    .StartDeltaReqId = m_TaskRequest.RequestId
                End With
            End SyncLock
            ' With AutoReset False the timer fires once, two seconds after being enabled. It is
            ' disabled and disposed under m_DeltaProgressLock in Finally.
            m_ProgressTimer = New System.Timers.Timer
            m_ProgressTimer.Interval = 2000
            m_ProgressTimer.AutoReset = False
            m_ProgressTimer.Enabled = True

            'Get Seed item, select copy item without deltapath as seed or one with a non unc delta path
            Using MELRADEXReaderWriterWait.CreateReadLock(m_LockCopyLocalFileIOItems)
                ' Seed choice example: items A (UNC), B (FTP) and C (local path) in that order. A
                ' is taken as a fallback, B is skipped because a seed is already set, and C
                ' replaces A and ends the scan. m_CopyDeltaSeed is not cleared first, so an
                ' earlier seed stays unless a local-path item is found.
                For Each LCopyLocalFileItem In m_CopyLocalFileIOItems.Values
                    ' The item being copied from is never chosen as its own seed.
                    If SourceFileIO IsNot LCopyLocalFileItem Then
                        If Not LCopyLocalFileItem.DeltaPath.IsUNC AndAlso Not LCopyLocalFileItem.DeltaPath.IsFTP Then
                            m_CopyDeltaSeed = LCopyLocalFileItem
                            Exit For
                        Else
                            If LCopyLocalFileItem.DeltaPath.IsUNC Then
                                If m_CopyDeltaSeed Is Nothing Then
                                    m_CopyDeltaSeed = LCopyLocalFileItem
                                End If
                            Else
                                If m_CopyDeltaSeed Is Nothing Then
                                    m_CopyDeltaSeed = LCopyLocalFileItem
                                End If
                            End If
                        End If
                    End If
                Next
            End Using

            'Increment activity count
            SyncLock m_DeltaProgressLock
                ' The seed's SetSourceSignatures, called next, consumes HeaderBuffer and returns
                ' the starting SignatureLevel.
                With m_DeltaProgress.DeltaRequest
                    .ActivityCounter += 1
                End With
            End SyncLock

            'Set signatures on the seed file
            SignatureLevel = m_CopyDeltaSeed.DeltaClass.SetSourceSignatures(HeaderBuffer, Me)

            'Increment activity count
            SyncLock m_DeltaProgressLock
                With m_DeltaProgress.DeltaRequest
                    .ActivityCounter += 1
                End With
            End SyncLock

            ' The last cancel check before any request leaves this task.
            If CancelAction Then Exit Sub

            'Request signatures from destinations
            ActivityCount = 1
            ' The first request asks for signatures at the starting level. Its addressing matches
            ' the progress request built above.
            NewDeltaRequest = New MELRADEXFileIOShared.FileTaskRequest(0)
            With NewDeltaRequest
                'Assign request ID
                .RequestId = Guid.NewGuid
                .DestinationFileTaskId = m_TaskRequest.OriginFileTaskId
                If .DestinationFileTaskId = Guid.Empty Then
                    .DestinationFileTaskId = TaskId
                End If
                .FileAction = MELRADEXFileIOShared.FileTaskRequest.ActionRequests.DeltaCopyRequest
                .DeltaRequest = New MELRADEXFileIOShared.DeltaRequest
                .ParentRequestId = m_TaskRequest.ParentRequestId
                If .ParentRequestId = Guid.Empty Then
                    .ParentRequestId = m_TaskRequest.RequestId
                End If
                .OriginFileTaskId = m_TaskId
                .ComServiceAccessName = m_ParentAccessName
                .ComServerName = m_ParentServerName
                .OriginServiceAccessName = m_TaskRequest.ComServiceAccessName
                .OriginComServerName = m_TaskRequest.ComServerName
                .JobDisplayId = m_TaskRequest.JobDisplayId
                .JobId = m_TaskRequest.JobId
                .SourceId = m_ParentSourceId
                .ServiceItem = m_ParentSourceAgent
                ' A request for another task with no ComServerName is rejected before sending.
                ' Self-addressed requests skip this check because they go through
                ' EnqueInterTaskRequest.
                If String.IsNullOrEmpty(.ComServerName) Then
                    If .DestinationFileTaskId <> TaskId Then
                        CreateTaskException(New MELRADEXException(cMELRADEX, Nothing, 0, MELRADEX_Msg(3476), MELRADEXCommon.EventSeverity.Error, MELRADEXCommon.EventCategory.Processing, ""))
                        Exit Sub
                    End If
                End If
                'Request signatures
                With .DeltaRequest
                    ' This request takes number 1; every later request takes the next value.
                    .ActivityCounter = ActivityCount
                    ActivityCount += 1
                    .SignatureLevel = SignatureLevel
                    .RequestType = MELRADEXFileIOShared.DeltaRequest.RequestTypes.Signatures
                    .Flags = MELRADEXFileIOShared.DeltaRequest.DeltaRequestFlags.NewBlob Or MELRADEXFileIOShared.DeltaRequest.DeltaRequestFlags.SignatureRequest
                    ' Needs holds 16-byte entries: an 8-byte offset followed by an 8-byte length,
                    ' as the batch builder below writes them. This request carries one entry, all
                    ' zero, with NeedsCount 1.
                    ReDim .Needs(15)
                    BitConverter.GetBytes(CLng(0)).CopyTo(.Needs, 0)
                    BitConverter.GetBytes(CLng(0)).CopyTo(.Needs, 7)
                    .NeedsCount = 1
                End With
            End With

            ' The same self-versus-remote dispatch is repeated for each need batch further down.
            If NewDeltaRequest.DestinationFileTaskId = TaskId Then
                Call EnqueInterTaskRequest(NewDeltaRequest)
                'Increment activity count
                SyncLock m_DeltaProgressLock
                    With m_DeltaProgress.DeltaRequest
                        .ActivityCounter += 1
                    End With
                End SyncLock
            Else
                Dim SendException As DorleTra.MELRADEXException = Nothing
                ' SendException is filled in on failure. When set, it is reported as an Error in
                ' the Processing category and the method stops.
                FileIOService.cFileIOService.SendRequestToRemotes(NewDeltaRequest, SendException, m_ParentSourceId, m_ParentSourceAgent, False)
                If SendException IsNot Nothing Then
                    SendException.EventSeverity = MELRADEXCommon.EventSeverity.Error
                    SendException.EventCategory = MELRADEXCommon.EventCategory.Processing
                    Call CreateTaskException(SendException)
                    Exit Sub
                End If
                'Increment activity count
                SyncLock m_DeltaProgressLock
                    With m_DeltaProgress.DeltaRequest
                        .ActivityCounter += 1
                    End With
                End SyncLock
            End If

            ' The reply block counter starts at 1 for the first signature block.
            CurrentSignatureLevel = 1

            ' Reads signature reply blocks until one carries AllSourceProcessed. The previous
            ' buffer goes back to BufferManager before the next fetch, so at most one is held; the
            ' last one is released in Finally.
            Do
                'Reset local file buffer
                If SeedDataBuffer IsNot Nothing Then Call DorleTra.BufferManager.ReleaseBuffer(SeedDataBuffer.Buffer)
                ' GetNextDeltaBlock is passed -1 as the offset for signature replies. A False
                ' return ends the method here without raising a task exception.
                SeedDataBuffer = Nothing

                'Get next signature block
                If Not GetNextDeltaBlock(SignatureLevel, -1, CurrentSignatureLevel, SeedDataBuffer) Then
                    'Error occured abort
                    Exit Sub
                End If

                'Increment activity count
                SyncLock m_DeltaProgressLock
                    With m_DeltaProgress.DeltaRequest
                        .ActivityCounter += 1
                    End With
                End SyncLock

                ' The byte count returned by ReceiveSourceSignatures feeds the received-delta
                ' statistics.
                Dim RecBytes As Integer = m_CopyDeltaSeed.DeltaClass.ReceiveSourceSignatures(SeedDataBuffer)
                CurrentSignatureLevel += 1
                IncrementDeltaBytesReceived(RecBytes)
            Loop Until (SeedDataBuffer.BlockType And MELRADEXFileIOShared.FileBuffer.sectDescFlags.AllSourceProcessed) <> 0

            ' CRC calculation on the source item is switched off before the data passes begin.
            ' SourceFileIO may be Nothing.
            If SourceFileIO IsNot Nothing Then SourceFileIO.CalculateCRC = False

            ' One pass per signature level. Example: SetSourceSignatures returns 2. Pass one
            ' generates needs at level 2 and requests level-1 signatures. Pass two generates needs
            ' at level 1, drops to 0 and moves raw data, and the Until test then ends the loop.
            Do
                If CancelAction Then Exit Sub

                'Increment activity count
                SyncLock m_DeltaProgressLock
                    With m_DeltaProgress.DeltaRequest
                        .ActivityCounter += 1
                    End With
                End SyncLock

                'Create and test needs list against seed file
                ' Need True seed bytes to be be slightly more than DataBlockSize bytes, this to make sure seed and source get different block boundries
                ' Therefore random seed blobs.
                Dim RequestNeeds As Queue(Of RdcNeed) = Nothing
                ' Sequence number stamped on each data buffer sent in this pass. It restarts at 1
                ' every pass, and the empty-needs case also hands it to CopyFileBlocks.
                Dim LocalNeedsCount As Integer = 1

                ' Raised only while GenerateNeedsList runs and lowered on both of its outcomes.
                m_GeneratingNeeds = True
                ' Restarts reply block counting for the blocks this pass will receive.
                CurrentSignatureLevel = 1
                If Not m_CopyDeltaSeed.DeltaClass.GenerateNeedsList(SignatureLevel, RequestNeeds) Then
                    ' On failure, busy paths get the seed's GenerateSignatureError as their
                    ' ResultEx, and the method stops.
                    For Each LAction In From ap In m_TaskRequest.ActionPaths Where ap IsNot Nothing
                        If LAction.ActionResult = MELRADEXFileIOShared.ActionPath.ActionResults.Busy Then
                            LAction.ActionResult = MELRADEXFileIOShared.ActionPath.ActionResults.Errored
                            LAction.ResultEx = m_CopyDeltaSeed.DeltaClass.GenerateSignatureError
                        End If
                    Next
                    m_GeneratingNeeds = False
                    Exit Sub
                End If
                m_GeneratingNeeds = False

                'Increment activity count
                SyncLock m_DeltaProgressLock
                    With m_DeltaProgress.DeltaRequest
                        .ActivityCounter += 1
                    End With
                End SyncLock

                ' Set file copy status to busy
                SyncLock m_LockFileCopyStatus
                    ' Per-pass copy status is reset, and the large-buffer flag set for the
                    ' signature phase is cleared.
                    If m_FileCopyStatus IsNot Nothing Then
                        m_FileCopyStatus.BytesCopied = 0
                        m_FileCopyStatus.Flags = m_FileCopyStatus.Flags And (Not MELRADEXFileIOShared.FileActionStatus.FileActionFlags.NeedsLargeBufferCount)
                    End If
                End SyncLock

                ' Check for copy complete - send blobs
                If RequestNeeds.Count = 0 Then
                    ' No needs at all: the whole result is copied from the seed file by
                    ' CopyFileBlocks. The level is forced to 0, so Continue Do reaches the Until
                    ' test and ends the pass loop; a False result stops the method.
                    SignatureLevel = 0
                    If CopyFileBlocks(m_CopyDeltaSeed.DeltaClass.SeedFile, LocalNeedsCount, 0, 0, False, m_CopyDeltaSeed.UsingBackupRead, True) Then
                        Continue Do
                    Else
                        Exit Sub
                    End If
                Else
                    ' Move to the next lower signature level
                    SignatureLevel -= 1
                End If


                ' When set, the first source batch starts with an extra all-zero entry, which the
                ' log calls NeedForHeaderRequired.
                Dim BaseLineHasLocks As Boolean = False

                ' Only the raw-data pass checks for destination paths opened with LockOpen. The
                ' inactivity check of the opening copy block task is turned back on at that point.
                If SignatureLevel = 0 Then
                    If m_OpensCopyBlockTask IsNot Nothing Then m_OpensCopyBlockTask.SkipInactivityCheck = False
                    For Each LPath In From ap In m_TaskRequest.ActionPaths Where ap IsNot Nothing
                        If LPath.IsSourcePath = False AndAlso
                           LPath.ActionResult = MELRADEXFileIOShared.ActionPath.ActionResults.Busy AndAlso
                           (LPath.OpenFlags And MELRADEXFileIOShared.ActionPath.OpenFlagOptions.LockOpen) <> 0 Then

                            ' The list is never empty here, so the flag is set only when the first
                            ' need is a seed need and a busy, non-source LockOpen path exists. A
                            ' list that starts with a source need leaves it False.
                            If RequestNeeds.Count <> 0 Then
                                If RequestNeeds.First.blockType <> RdcNeedType.Seed Then
                                    Continue For
                                End If

                                BaseLineHasLocks = True
                                Exit For
                            Else
                                BaseLineHasLocks = True
                                Exit For
                            End If
                        End If
                    Next
                End If
                'Add baseline data bock to needs
                Dim LocalSourceNeeds As List(Of RdcNeed) = (From ANeed In RequestNeeds Where ANeed.blockType = RdcNeedType.Source Select ANeed).ToList
                ' Example: 12 needs, 5 of them source needs, with the baseline entry:
                ' SourceNeedsCount is 6 and SourceBytesCount is the sum of the 5 lengths.
                Dim SourceNeedsCount As Integer = LocalSourceNeeds.Count
                Dim SourceBytesCount As Long = LocalSourceNeeds.Sum(Function(u) u.blockLength)
                If BaseLineHasLocks Then SourceNeedsCount += 1

                'Send request
                If SourceNeedsCount <> 0 Then
                    ' Each entry is 16 bytes, so a batch fills at most DataBlockSize bytes.
                    ' Example: with DataBlockSize 65536 a batch holds 4096 entries, and 10000
                    ' needs make two full batches plus one of 1808, so BatchCount is 3.
                    Dim BlobBatchSize As Integer = DataBlockSize \ 16
                    Dim BatchCount As Integer = SourceNeedsCount \ BlobBatchSize
                    Dim BatchMod As Integer = SourceNeedsCount Mod BlobBatchSize
                    If BatchMod > 0 Then BatchCount += 1

                    'Increment activity count
                    SyncLock m_DeltaProgressLock
                        With m_DeltaProgress.DeltaRequest
                            .ActivityCounter += 1
                        End With
                    End SyncLock

                    If cMELRADEX.cMELRADEXLog.LogIsActive Then
                        cMELRADEX.cMELRADEXLog.InsertMsg($"Processing {RequestNeeds.Count:n0} Needs. {SourceNeedsCount:n0} are Source Needs, representing {SourceBytesCount:n0} bytes to come from the source." & System.Environment.NewLine & _
                                               $"CurrentSignatureLevel={SignatureLevel}", True, True)
                    End If

                    ' Index into LocalSourceNeeds. It advances only by source needs written, never
                    ' counting the baseline entry.
                    Dim NeedOffset As Integer = 0
                    For BatchIndex = 1 To BatchCount
                        Dim BatchBlobCount As Integer = BlobBatchSize
                        ' Only the final batch shrinks to the remainder.
                        If BatchIndex = BatchCount AndAlso BatchMod > 0 Then BatchBlobCount = BatchMod
                        Dim BatchDataLength As Integer = BatchBlobCount * 16
                        If cMELRADEX.cMELRADEXLog.LogIsActive Then
                            ' Skips the log when a batch carrying the baseline entry has two or
                            ' fewer slots, where the first or last index could fall outside the
                            ' source needs.
                            If BatchBlobCount > 2 OrElse BaseLineHasLocks = False Then
                                Dim FirstBlobNeed As RdcNeed = LocalSourceNeeds(NeedOffset)
                                Dim LastBlobNeed As RdcNeed
                                If BaseLineHasLocks Then
                                    ' Minus 2 because one slot of this batch holds the baseline
                                    ' entry.
                                    LastBlobNeed = LocalSourceNeeds(NeedOffset + BatchBlobCount - 2)
                                Else
                                    LastBlobNeed = LocalSourceNeeds(NeedOffset + BatchBlobCount - 1)
                                End If
                                cMELRADEX.cMELRADEXLog.InsertMsg($"Batch First Need Offset={FirstBlobNeed.fileOffset:n0}, Length={FirstBlobNeed.blockLength:n0}, Last Need Offset={LastBlobNeed.fileOffset:n0}, Length={LastBlobNeed.blockLength:n0}, NeedsAlreadyProcessed={NeedOffset:n0}, NeedsInBatch={BatchBlobCount:n0}, NeedForHeaderRequired={BaseLineHasLocks}", True, True)
                            End If
                        End If
                        'Construct request
                        Dim NewDeltaNeeds As New MELRADEXFileIOShared.DeltaRequest
                        With NewDeltaNeeds
                            .Flags = MELRADEXFileIOShared.DeltaRequest.DeltaRequestFlags.NewBlob Or MELRADEXFileIOShared.DeltaRequest.DeltaRequestFlags.NeedRequest
                            ' The Needs buffer is sized in bytes: entry count times 16.
                            ReDim .Needs((BatchDataLength - 1))
                            .NeedsCount = BatchBlobCount
                            .RequestType = MELRADEXFileIOShared.DeltaRequest.RequestTypes.None
                            ' At a nonzero level the batch asks for signatures at the new lower
                            ' level; at level 0 it asks for raw data.
                            If SignatureLevel <> 0 Then
                                .RequestType = MELRADEXFileIOShared.DeltaRequest.RequestTypes.Signatures
                            Else
                                .RequestType = MELRADEXFileIOShared.DeltaRequest.RequestTypes.Needs
                            End If
                            .SignatureLevel = SignatureLevel
                            .ActivityCounter = ActivityCount
                            ActivityCount += 1
                        End With

                        Dim NeedIndex As Integer = 0
                        ' The baseline entry fills the first 16 bytes of the first batch only.
                        ' Clearing the flag stops later batches from repeating it, and lowering
                        ' BatchBlobCount leaves the remaining slots for source needs. Example:
                        ' 4096 slots become 1 zero entry plus 4095 needs, and NeedOffset advances
                        ' by 4095.
                        If BaseLineHasLocks Then
                            BitConverter.GetBytes(CLng(0)).CopyTo(NewDeltaNeeds.Needs, NeedIndex)
                            BitConverter.GetBytes(CLng(0)).CopyTo(NewDeltaNeeds.Needs, NeedIndex + 8)
                            NeedIndex += 16
                            BaseLineHasLocks = False
                            BatchBlobCount -= 1
                        End If

                        If BatchBlobCount > 0 Then
                            For NeedCount As Integer = NeedOffset To NeedOffset + BatchBlobCount - 1
                                Dim LocalBlobChain As RdcNeed = LocalSourceNeeds(NeedCount)
                                ' Entries are written in BitConverter's machine byte order: offset
                                ' at +0, length at +8.
                                BitConverter.GetBytes(LocalBlobChain.fileOffset).CopyTo(NewDeltaNeeds.Needs, NeedIndex)
                                BitConverter.GetBytes(LocalBlobChain.blockLength).CopyTo(NewDeltaNeeds.Needs, NeedIndex + 8)
                                NeedIndex += 16
                            Next
                        End If

                        NeedOffset += BatchBlobCount

                        'Send Request
                        NewDeltaRequest = New MELRADEXFileIOShared.FileTaskRequest(0)
                        ' Addressing mirrors the signature request. Unlike that request, this path
                        ' does not check for an empty ComServerName.
                        With NewDeltaRequest
                            'Assign request ID
                            .RequestId = Guid.NewGuid
                            .DestinationFileTaskId = m_TaskRequest.OriginFileTaskId
                            If .DestinationFileTaskId = Guid.Empty Then
                                .DestinationFileTaskId = TaskId
                            End If
                            .FileAction = MELRADEXFileIOShared.FileTaskRequest.ActionRequests.DeltaCopyRequest
                            .DeltaRequest = NewDeltaNeeds
                            .OriginFileTaskId = m_TaskId
                            .ParentRequestId = m_TaskRequest.ParentRequestId
                            If .ParentRequestId = Guid.Empty Then
                                .ParentRequestId = m_TaskRequest.RequestId
                            End If
                            .ComServiceAccessName = m_ParentAccessName
                            .ComServerName = m_ParentServerName
                            .OriginServiceAccessName = m_TaskRequest.ComServiceAccessName
                            .OriginComServerName = m_TaskRequest.ComServerName
                            .JobDisplayId = m_TaskRequest.JobDisplayId
                            .JobId = m_TaskRequest.JobId
                            .SourceId = m_ParentSourceId
                            .ServiceItem = m_ParentSourceAgent
                        End With

                        ' Self-addressed batches go to the local inter-task queue; others go to
                        ' remotes, and a send failure stops the method.
                        If NewDeltaRequest.DestinationFileTaskId = TaskId Then
                            Call EnqueInterTaskRequest(NewDeltaRequest)
                        Else
                            Dim SendException As DorleTra.MELRADEXException = Nothing
                            FileIOService.cFileIOService.SendRequestToRemotes(NewDeltaRequest, SendException, m_ParentSourceId, m_ParentSourceAgent, False)
                            If SendException IsNot Nothing Then
                                SendException.EventSeverity = MELRADEXCommon.EventSeverity.Error
                                SendException.EventCategory = MELRADEXCommon.EventCategory.Processing
                                Call CreateTaskException(SendException)
                                Exit Sub
                            End If
                        End If

                        'Increment activity count
                        SyncLock m_DeltaProgressLock
                            With m_DeltaProgress.DeltaRequest
                                .ActivityCounter += 1
                            End With
                        End SyncLock

                    Next

                End If

                'Process Needs
                Dim BytesWritten As Long
                Dim NextNeed As RdcNeed = Nothing
                Dim NeedNumber As Integer = 0
                ' Captured before dequeuing so log lines can show "n of total".
                Dim TotalNeeds As Integer = RequestNeeds.Count

                ' For the raw-data pass, seed needs are read ahead by a background task into
                ' m_SeedBufferQueue. The pass creates a fresh queue and events: Available starts
                ' reset and CanAdd starts set. GetNextSeedDataBuffer takes the buffers from the
                ' queue.
                If SignatureLevel = 0 Then
                    'Start reading seed data buffers
                    Dim SeedNeeds As List(Of RdcNeed) = (From ANeed In RequestNeeds Where ANeed.blockType = RdcNeedType.Seed Select ANeed).ToList
                    m_SeedBufferQueue = New Queue(Of MELRADEXFileIOShared.FileBuffer)
                    m_SeedBufferAvailable = New ManualResetEvent(False)
                    m_SeedBufferCanAdd = New ManualResetEvent(True)
                    SeedBufferTask = System.Threading.Tasks.Task.Factory.StartNew(Sub()
                                                                                      ReadDeltaSeedData(SeedNeeds)
                                                                                  End Sub, System.Threading.Tasks.TaskCreationOptions.LongRunning Or System.Threading.Tasks.TaskCreationOptions.AttachedToParent)
                End If

                ' Needs are handled strictly in the queue order that GenerateNeedsList produced,
                ' with seed and source needs mixed.
                Do While RequestNeeds.Count <> 0
                    If CancelAction Then Exit Sub
                    ' The job-wide cancel is rethrown so that Catch records it and Finally cleans
                    ' up.
                    If JobState.CancelException IsNot Nothing Then Throw JobState.CancelException

                    'Increment activity count
                    SyncLock m_DeltaProgressLock
                        With m_DeltaProgress.DeltaRequest
                            .ActivityCounter += 1
                        End With
                    End SyncLock

                    'Get next need
                    NextNeed = RequestNeeds.Dequeue
                    NeedNumber += 1
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg($"Processing need for level={SignatureLevel:n0}, NeedNumber={NeedNumber:n0} of {TotalNeeds:n0}, type={NextNeed.blockType}, offset={NextNeed.fileOffset:n0}, length={NextNeed.blockLength:n0}", True, True)

                    ' Tracks the file position reached inside the current need, starting at its
                    ' offset. The raw source path passes it to GetNextDeltaBlock.
                    BytesWritten = NextNeed.fileOffset

                    'Process Seed needs locally
                    If NextNeed.blockType = RdcNeedType.Seed Then
                        If SignatureLevel > 0 Then
                            ' The last argument is True only for the final need of the pass.
                            If Not m_CopyDeltaSeed.DeltaClass.CopySeedSignaturesForNeed(SignatureLevel, NextNeed.fileOffset, NextNeed.blockLength, RequestNeeds.Count = 0) Then
                                CreateTaskException(m_CopyDeltaSeed.DeltaClass.GenerateSignatureError)
                                MarkAllBusyPathsAction(MELRADEXFileIOShared.ActionPath.ActionResults.Errored)
                                Exit Sub
                            End If
                        Else
                            'Read next data buffer
                            Dim CopyBuffer As MELRADEXFileIOShared.FileBuffer
                            Do
                                ' A Nothing result ends this need's loop early; the need is still
                                ' credited with its full blockLength afterwards.
                                CopyBuffer = GetNextSeedDataBuffer(NextNeed.fileOffset)

                                If CancelAction Then Exit Sub
                                If CopyBuffer Is Nothing Then Exit Do 'Seed returned nothing

                                CopyBuffer.BlockOffset = 0
                                ' Each outgoing buffer gets BlockOffset 0 and the pass-wide
                                ' sequence number.
                                CopyBuffer.SequenceNumber = LocalNeedsCount
                                ' Example: DataInBuffer 65600 with 64 header bytes moves
                                ' BytesWritten forward by 65536.
                                BytesWritten += CopyBuffer.DataInBuffer - CopyBuffer.HeaderBytesInBuffer 'Account for original offset ( (CopyBuffer.DataInBuffer - CopyBuffer.BlockOffset) changes with every recomputed buffer operation }
                                ' The flag is stripped from every buffer and restored only on the
                                ' final stream block of the pass's last need.
                                CopyBuffer.BlockType = CopyBuffer.BlockType And Not MELRADEXFileIOShared.FileBuffer.sectDescFlags.AllSourceProcessed

                                ' If this is the last block of the final stream then mark in the buffer
                                If (CopyBuffer.BlockType And MELRADEXFileIOShared.FileBuffer.sectDescFlags.FinalStreamBlock) <> 0 AndAlso RequestNeeds.Count = 0 Then
                                    CopyBuffer.BlockType = CopyBuffer.BlockType Or MELRADEXFileIOShared.FileBuffer.sectDescFlags.AllSourceProcessed
                                End If

                                Call RequestBufferReply(CopyBuffer)

                                'Send between destinations
                                If Not WriteToDestinations(CopyBuffer, False) Then
                                    'Check remote agent
                                    If m_TaskRequest.ParentOpen IsNot Nothing Then
                                        'Remote Copy failed, copy completely locally
                                        m_LockCopyDests.WaitOne()
                                        ' Cleared while holding the m_LockCopyDests mutex, which
                                        ' is released before the method returns.
                                        m_RemoteRequestIsBusy = False
                                        m_CopyRemoteDests.Clear()
                                        m_CopyLocalDest = Nothing
                                        m_LockCopyDests.ReleaseMutex()
                                        Exit Sub
                                    Else
                                        'Check remotes
                                        SplitCopyRequest(m_SplitForStreams, False)
                                        ' SplitCopyRequest has just re-divided the destinations;
                                        ' the copy goes on only if any remain.
                                        If NumberOfCopyDestinations = 0 Then
                                            Exit Sub
                                        End If
                                    End If
                                End If

                                'Its all or nothing now
                                If Not WaitForDestWrites(CopyBuffer) Then
                                    ' A failed wait on the seed path first checks for cancel, then
                                    ' re-splits the same way as a failed write.
                                    If CancelAction Then Exit Sub
                                    'Check remotes
                                    SplitCopyRequest(m_SplitForStreams, False)
                                    If NumberOfCopyDestinations = 0 Then
                                        Exit Sub
                                    End If
                                End If
                                If CancelAction Then Exit Sub

                                'Increment activity count
                                SyncLock m_DeltaProgressLock
                                    If m_DeltaProgress IsNot Nothing AndAlso m_DeltaProgress.DeltaRequest IsNot Nothing Then
                                        With m_DeltaProgress.DeltaRequest
                                            .ActivityCounter += 1
                                        End With
                                    End If
                                End SyncLock

                                ' The sequence number advances once per buffer sent.
                                LocalNeedsCount += 1
                            Loop Until (CopyBuffer.BlockType And MELRADEXFileIOShared.FileBuffer.sectDescFlags.FinalStreamBlock) <> 0
                            ' Local byte statistics are credited once per seed need, after all of
                            ' its buffers.
                            IncrementLocalBytesCopied(NextNeed.blockLength)
                        End If

                    Else
                        'Source signatures for source need or data buffer for raw need
                        If SignatureLevel > 0 Then
                            ' Get new sig buffer until buffer has encompassed entire need
                            Dim LastBatch As Boolean = False

                            ' For source needs above level 0, reply signature blocks are read
                            ' until one is the final stream block. Each block goes to the seed's
                            ' ReceiveSourceSignatures, ready for the next pass's
                            ' GenerateNeedsList.
                            Do
                                If SeedDataBuffer IsNot Nothing Then
                                    Call DorleTra.BufferManager.ReleaseBuffer(SeedDataBuffer.Buffer)
                                    SeedDataBuffer = Nothing
                                End If

                                ' -1 again, since signature replies are not placed by file offset.
                                If Not GetNextDeltaBlock(SignatureLevel, -1, CurrentSignatureLevel, SeedDataBuffer) Then
                                    Exit Sub
                                End If
                                If CancelAction Then Exit Sub

                                'Increment activity count
                                SyncLock m_DeltaProgressLock
                                    With m_DeltaProgress.DeltaRequest
                                        .ActivityCounter += 1
                                    End With
                                End SyncLock

                                ' An incoming AllSourceProcessed marks a new set of block
                                ' boundaries: the block numbers are reset and the counter returns
                                ' to 1.
                                LastBatch = (SeedDataBuffer.BlockType And MELRADEXFileIOShared.FileBuffer.sectDescFlags.FinalStreamBlock) <> 0
                                If (SeedDataBuffer.BlockType And MELRADEXFileIOShared.FileBuffer.sectDescFlags.AllSourceProcessed) <> 0 Then
                                    ' New block boundries in sig
                                    ResetDeltaBlockNumbers()
                                    CurrentSignatureLevel = 1
                                Else
                                    CurrentSignatureLevel += 1
                                End If

                                ' If this is the last block of the final stream then mark in the buffer
                                SeedDataBuffer.BlockType = SeedDataBuffer.BlockType And Not MELRADEXFileIOShared.FileBuffer.sectDescFlags.AllSourceProcessed
                                ' As on the seed path, only the last block of the pass's last need
                                ' keeps AllSourceProcessed before the seed receives it.
                                If LastBatch AndAlso RequestNeeds.Count = 0 Then
                                    SeedDataBuffer.BlockType = SeedDataBuffer.BlockType Or MELRADEXFileIOShared.FileBuffer.sectDescFlags.AllSourceProcessed
                                End If

                                Dim RecBytes As Integer = m_CopyDeltaSeed.DeltaClass.ReceiveSourceSignatures(SeedDataBuffer)
                                IncrementDeltaBytesReceived(RecBytes)
                                ' At levels above 0, BytesWritten grows by signature bytes
                                ' received.
                                BytesWritten += RecBytes
                            Loop Until LastBatch

                        Else
                            'Get data buffer, check if it is next stream
                            Dim LastBatch As Boolean = False

                            ' For raw-data source needs, data buffers are fetched until one is the
                            ' final stream block, and each is forwarded to the destinations.
                            Do
                                ' Pause source file if an OpenForCopy for update is needing to read from the source
                                PauseReads() 'Other task may be trying to re-open this file as a seed. Pause this one for 500ms if another wants to read.

                                If CancelAction Then Exit Sub

                                If SeedDataBuffer IsNot Nothing Then
                                    Call DorleTra.BufferManager.ReleaseBuffer(SeedDataBuffer.Buffer)
                                    SeedDataBuffer = Nothing
                                End If

                                ' Passes the position reached in the need so the next data block
                                ' lines up with it.
                                If Not GetNextDeltaBlock(SignatureLevel, BytesWritten, CurrentSignatureLevel, SeedDataBuffer) Then Exit Sub

                                SeedDataBuffer.BlockOffset = 0
                                SeedDataBuffer.SequenceNumber = LocalNeedsCount
                                LastBatch = (SeedDataBuffer.BlockType And MELRADEXFileIOShared.FileBuffer.sectDescFlags.FinalStreamBlock) <> 0

                                ' Compressed buffers advance by BytesProcessed minus header bytes;
                                ' uncompressed ones by DataInBuffer minus header bytes.
                                If (SeedDataBuffer.BlockType And MELRADEXFileIOShared.FileBuffer.sectDescFlags.Compressed) <> 0 Then
                                    BytesWritten += SeedDataBuffer.BytesProcessed - SeedDataBuffer.HeaderBytesInBuffer
                                Else
                                    BytesWritten += SeedDataBuffer.DataInBuffer - SeedDataBuffer.HeaderBytesInBuffer 'Account for original offset ( (CopyBuffer.DataInBuffer - CopyBuffer.BlockOffset) changes with every recomputed buffer operation }
                                End If

                                ' Same boundary and counter handling as in the signature branch.
                                If (SeedDataBuffer.BlockType And MELRADEXFileIOShared.FileBuffer.sectDescFlags.AllSourceProcessed) <> 0 Then
                                    ' New block boundries in sig
                                    ResetDeltaBlockNumbers()
                                    CurrentSignatureLevel = 1
                                Else
                                    CurrentSignatureLevel += 1
                                End If

                                ' If this is the last block of the final stream then mark in the last data buffer
                                SeedDataBuffer.BlockType = SeedDataBuffer.BlockType And Not MELRADEXFileIOShared.FileBuffer.sectDescFlags.AllSourceProcessed
                                ' Only the final stream block of the pass's last need goes out
                                ' marked AllSourceProcessed.
                                If LastBatch AndAlso RequestNeeds.Count = 0 Then
                                    SeedDataBuffer.BlockType = SeedDataBuffer.BlockType Or MELRADEXFileIOShared.FileBuffer.sectDescFlags.AllSourceProcessed
                                End If

                                Call RequestBufferReply(SeedDataBuffer)

                                'Send between destinations
                                If Not WriteToDestinations(SeedDataBuffer, True) Then
                                    'Check remote agent
                                    If m_TaskRequest.ParentOpen IsNot Nothing Then
                                        'Remote Copy failed, copy completely locally
                                        m_LockCopyDests.WaitOne()
                                        ' Same mutex-guarded teardown as on the seed path.
                                        m_RemoteRequestIsBusy = False
                                        m_CopyRemoteDests.Clear()
                                        m_CopyLocalDest = Nothing
                                        m_LockCopyDests.ReleaseMutex()
                                        Exit Sub
                                    Else
                                        'Check remotes
                                        SplitCopyRequest(m_SplitForStreams, False)
                                        If NumberOfCopyDestinations = 0 Then
                                            Exit Sub
                                        End If
                                    End If
                                End If

                                'Its all or nothing now
                                If Not WaitForDestWrites(SeedDataBuffer) Then Exit Sub
                                ' On this path a failed WaitForDestWrites, just above, ends the
                                ' method without a re-split.
                                If CancelAction Then Exit Sub

                                ' Counts buffers, not needs.
                                LocalNeedsCount += 1 'Update buffer count
                            Loop Until LastBatch
                        End If
                        ' Received-data statistics are credited with the need's full length once
                        ' all of its buffers are sent.
                        IncrementDeltaDataBytesReceived(NextNeed.blockLength)
                    End If

                    ' Cleared after every need; the baseline entry only matters while batches are
                    ' being built.
                    BaseLineHasLocks = False

                Loop
            Loop Until SignatureLevel = 0

            ' After the last pass, a seed read through a backup stream is moved past the rest of
            ' its current stream. The cast requires that FileStream be a MELRADEXBackupStream.
            If m_CopyDeltaSeed.DeltaClass.SeedFile.UsingBackupRead AndAlso Not m_CopyDeltaSeed.DeltaClass.SeedFile.EndOfStream Then
                DirectCast(m_CopyDeltaSeed.DeltaClass.SeedFile.FileStream, MELRADEXBackupStream).SkipToNextStream()
            End If

            ' Leaving here still runs the Finally cleanup.
            Exit Sub
        Catch ex As Exception
            ' Any exception, including the rethrown job cancel, is recorded as a task exception.
            Call CreateTaskException(ex)

        Finally
            ' Raised before the inter-task queue thread is woken and joined.
            m_CancelThreads = True
            If m_InterTaskQueueThread IsNot Nothing Then
                ' Setting the event wakes a thread waiting for queue work. The join waits at most
                ' 5 seconds, and the reference is dropped either way.
                If m_InterTaskRequestQueueAvailable IsNot Nothing Then m_InterTaskRequestQueueAvailable.Set()
                m_InterTaskQueueThread.Join(5000)
                m_InterTaskQueueThread = Nothing
            End If
            'Set Seed Block Thread able to complete
            If SeedBufferTask IsNot Nothing Then
                ' Setting CanAdd lets the seed reader task proceed; the wait is bounded at 5
                ' seconds.
                m_SeedBufferCanAdd.Set()
                If Not SeedBufferTask.IsCompleted Then SeedBufferTask.Wait(5000)
            End If
            ' The events are disposed only after the reader task has finished or the wait has
            ' timed out.
            If m_SeedBufferCanAdd IsNot Nothing Then
                m_SeedBufferCanAdd.Dispose()
                m_SeedBufferCanAdd = Nothing
            End If
            If m_SeedBufferAvailable IsNot Nothing Then
                m_SeedBufferAvailable.Dispose()
                m_SeedBufferAvailable = Nothing
            End If
            ' The timer is stopped and disposed under the same lock that guards m_DeltaProgress,
            ' then the progress request is dropped.
            SyncLock m_DeltaProgressLock
                If m_ProgressTimer IsNot Nothing Then
                    m_ProgressTimer.Enabled = False
                    m_ProgressTimer.Dispose()
                    m_ProgressTimer = Nothing
                End If
                m_DeltaProgress = Nothing
            End SyncLock

            ' Release buffer
            If SeedDataBuffer IsNot Nothing Then Call DorleTra.BufferManager.ReleaseBuffer(SeedDataBuffer.Buffer)
            ' Releases the signature or data buffer still held from the last GetNextDeltaBlock
            ' call.
            SeedDataBuffer = Nothing

            ' Release local blob task
            If m_LocalCopyBlockTask IsNot Nothing Then
                ' If an opening copy block task exists, it drops its local references and gets its
                ' inactivity check back. Otherwise the local copy block task is ended through the
                ' service by its origin task id.
                If m_OpensCopyBlockTask IsNot Nothing Then
                    m_OpensCopyBlockTask.DropLocalReferences()
                    m_OpensCopyBlockTask.SkipInactivityCheck = False
                    m_OpensCopyBlockTask = Nothing
                    m_LocalCopyBlockTask = Nothing
                Else
                    FileIOService.cFileIOService.TerminateCopyBlockTask(m_LocalCopyBlockTask.OriginFileTaskId)
                    m_LocalCopyBlockTask = Nothing
                End If
            End If

            ' Matches the push at the start and runs on every exit path.
            cMELRADEX.MELRADEX_RoutinePop(RoutineId)

        End Try
    End Sub

#End Region


End Class
