' Answers a destination's delta request by reading each requested byte range (the current need)
' from m_CopyDeltaSource, optionally deflating it, and passing the resulting numbered blocks to
' ReturnDeltaBlock. ReturnDeltaFileData is called once per need and keeps partly processed read
' and compressed buffers on the need between calls. Seek, read and reposition failures are
' reported back to the destination as DeltaRequestError requests, and ReturnDeltaError also drops
' the request from m_DeltaNeedsQueue. RequestDeltaBufferReply marks periodic blocks as needing a
' reply and records the wait per destination server in m_BackgroundDestWriterPauseRequesters under
' m_LockCopyDests.
Imports System.Data.SqlClient
Imports DorleTra
Imports MELRADEXFileIOShared.FileBuffer

Partial Friend Class FileTask
Implements IDisposable

   ''' <summary>
   ''' Used as the modulus in RequestDeltaBufferReply, so it sets how many buffers are sent per
   ''' destination between reply requests; zero makes that Mod throw.
   ''' </summary>
   Private m_BlocksBeforeAck As Integer
   ''' <summary>
   ''' Pause/resume state per destination, keyed by the upper-cased destination server name and only
   ''' read or written while m_LockCopyDests is held.
   ''' </summary>
   Private m_BackgroundDestWriterPauseRequesters As Dictionary(Of String, PauseResumeState)
   ''' <summary>
   ''' Delta request state keyed by the destination file task id; ReturnDeltaError removes the entry
   ''' once an error has been sent for it.
   ''' </summary>
   Private m_DeltaNeedsQueue As Dictionary(Of Guid, DeltaRequestState)

#Region "Media Sender"

   ''' <summary>
   ''' Sends ExceptionToReturn to the destination server as a DeltaRequestError request carrying the
   ''' request being processed, then forgets that destination task. Any exception raised here is
   ''' passed to SPI_AssertNotify and not rethrown, so callers carry on.
   ''' </summary>
   Private Sub ReturnDeltaError(DeltaRequestState As DeltaRequestState, ExceptionToReturn As SPIException)
      Dim RoutineEntryCount As Integer

      Try

         RoutineEntryCount = cSPI.SPI_RoutinePush($"{ModuleName}.ReturnDeltaError")

         Dim ftq As New SPIFileIOShared.FileTaskRequest(0)
         With ftq
            Dim ex As SPIException = Nothing

            .RequestId = Guid.NewGuid
            .FileAction = SPIFileIOShared.FileTaskRequest.ActionRequests.DeltaRequestError
            .Buffer = Nothing
            .FileBuffers = Nothing
            .ex = ExceptionToReturn
            .DeltaRequest = DeltaRequestState.DeltaRequestNowProcessing
            .ComServiceAccessName = DeltaRequestState.DestServiceAccessName
            .ComServerName = DeltaRequestState.DestComServerName
            .ServiceItem = Nothing
            .SourceId = Guid.Empty

            ' The source id and agent are attached only when the destination is the parent agent's
            ' own server (compared in upper case); otherwise both stay empty.
            If .ComServerNameUpper = m_ParentSourceAgent.ComServerNameUpper Then
               .SourceId = m_ParentSourceId
               .ServiceItem = m_ParentSourceAgent
            End If
            .DestinationFileTaskId = DeltaRequestState.DestTaskId
            .ParentRequestId = m_TaskRequest.ParentRequestId
            ' A top-level task has no parent request, so its own request id stands in as the
            ' parent.
            If .ParentRequestId = Guid.Empty Then .ParentRequestId = m_TaskRequest.RequestId
            .JobDisplayId = m_TaskRequest.JobDisplayId
            .JobId = m_TaskRequest.JobId

            FileIOService.cFileIOService.SendRequestToRemotes(ftq, ex, m_ParentSourceId, m_ParentSourceAgent)

            ' Runs after the send, so the entry is removed only if SendRequestToRemotes returns
            ' without throwing.
            m_DeltaNeedsQueue.Remove(DeltaRequestState.DestTaskId)

         End With

      Catch ex As Exception
         SPI_AssertNotify(ex)
      Finally
         cSPI.SPI_RoutinePop(RoutineEntryCount)
      End Try

   End Sub

   ''' <summary>
   ''' Processes one need: seeks to its offset, reads at most one block, and sends every block that
   ''' block yields. Returns True unless an exception occurs (which also sets CancelAction) or
   ''' CancelAction is already set before the read. A need with bytes left is finished over several
   ''' calls, with FileOffset and BytesRemaining advanced each time.
   ''' </summary>
   Private Function ReturnDeltaFileData(DeltaRequestState As DeltaRequestState, LastNeedInBatch As Boolean) As Boolean
      Dim RoutineEntryCount As Integer
      Dim FileBufferToSend As SPIFileIOShared.FileBuffer = Nothing
      Dim DeltaFileRequest As SPIFileIOShared.DeltaRequest = Nothing
      Dim ReturnResult As Boolean = False

      Try
         RoutineEntryCount = cSPI.SPI_RoutinePush($"{ModuleName}.ReturnDeltaFileData {DeltaRequestState.DestComServerName}")

         DeltaFileRequest = DeltaRequestState.DeltaRequestNowProcessing

         Dim CurrentNeed = DeltaRequestState.CurrentNeed
         FileBufferToSend = Nothing

         ' A missing read buffer means a fresh block starts here. If no compressed block is still
         ' being filled, output offsets restart at the need's file offset; otherwise the pending
         ' compressed block keeps its running offset.
         If CurrentNeed.ReadBuffer Is Nothing Then
            With CurrentNeed
               .ReadBuffer = New SPIFileIOShared.FileBuffer
               With .ReadBuffer
                  .BlockOffset = CurrentNeed.FileOffset
                  .BlockType = sectDescFlags.none
                  .BufferOffset = 0
                  .BytesProcessed = 0
                  .DataInBuffer = 0

                  If CurrentNeed.CompressedBuffer Is Nothing Then
                     DeltaRequestState.NextOutputOffset = CurrentNeed.FileOffset
                  End If
               End With
            End With
         End If

         Dim FilePositionReset As Boolean = False
         'Get the next data block
         If CurrentNeed.FileOffset <> m_CopyDeltaSource.CurrentFilePosition Then
            ' For a plain stream this is an absolute seek to FileOffset. For a backup stream it
            ' becomes a move relative to the current stream position, e.g. position 5000 and
            ' FileOffset 8000 gives a forward move of 3000.
            Dim FilePositionChange As Long = CurrentNeed.FileOffset
            Dim Origin As IO.SeekOrigin = IO.SeekOrigin.Begin

            If m_CopyDeltaSource.UsingBackupRead Then
               With CType(m_CopyDeltaSource.FileStream, SPIBackupStream)
                  ' A backup stream cannot move backwards, so the stream is restarted with
                  ' RepositionToStream, and the full FileOffset is then applied as a relative
                  ' move.
                  If FilePositionChange < m_CopyDeltaSource.CurrentStreamPosition Then
                     Try
                        .RepositionToStream(.StreamId, .StreamName, CurrentNeed.FileOffset <> 0)
                     Catch ex As Exception
                        ' Non-SPI exceptions are wrapped so the error request always carries an
                        ' SPIException.
                        Dim sex As SPIException = Nothing
                        If TypeOf (ex) Is SPIException Then
                           sex = CType(ex, SPIException)
                        Else
                           sex = New SPIException("Error repositioning to stream", ex)
                        End If

                        Dim ftq As New SPIFileIOShared.FileTaskRequest(0)
                        With ftq
                           Dim SPIEx As SPIException = Nothing

                           .RequestId = Guid.NewGuid
                           .FileAction = SPIFileIOShared.FileTaskRequest.ActionRequests.DeltaRequestError
                           .Buffer = Nothing
                           .FileBuffers = Nothing
                           .ex = sex
                           .DeltaRequest = DeltaFileRequest
                           .ComServiceAccessName = DeltaRequestState.DestServiceAccessName
                           .ComServerName = DeltaRequestState.DestComServerName
                           .ServiceItem = Nothing
                           .SourceId = Guid.Empty

                           If .ComServerNameUpper = m_ParentSourceAgent.ComServerNameUpper Then
                              .SourceId = m_ParentSourceId
                              .ServiceItem = m_ParentSourceAgent
                           End If
                           .DestinationFileTaskId = DeltaRequestState.DestTaskId
                           .ParentRequestId = m_TaskRequest.ParentRequestId
                           If .ParentRequestId = Guid.Empty Then .ParentRequestId = m_TaskRequest.RequestId
                           .JobDisplayId = m_TaskRequest.JobDisplayId
                           .JobId = m_TaskRequest.JobId

                           FileIOService.cFileIOService.SendRequestToRemotes(ftq, SPIEx, m_ParentSourceId, m_ParentSourceAgent)
                        End With
                        ' The need is abandoned: with no read buffer and zero bytes remaining, the
                        ' read and send stages below are skipped. A zero relative move leaves the
                        ' position unchanged.
                        CurrentNeed.ReadBuffer = Nothing
                        CurrentNeed.BytesRemaining = 0
                        FilePositionChange = 0
                     End Try
                  Else
                     FilePositionChange -= m_CopyDeltaSource.CurrentStreamPosition
                  End If
               End With
               Origin = IO.SeekOrigin.Current
            End If

            ' On a failed seek the need is abandoned in the same way, and the source's last
            ' exception is what the destination receives.
            If m_CopyDeltaSource.SetFilePosition(FilePositionChange, Origin) = False Then
               Dim ftq As New SPIFileIOShared.FileTaskRequest(0)
               With ftq
                  Dim SPIEx As SPIException = Nothing

                  .RequestId = Guid.NewGuid
                  .FileAction = SPIFileIOShared.FileTaskRequest.ActionRequests.DeltaRequestError
                  .Buffer = Nothing
                  .FileBuffers = Nothing
                  .ex = m_CopyDeltaSource.LastMELRADEXException
                  .DeltaRequest = DeltaFileRequest
                  .ComServiceAccessName = DeltaRequestState.DestServiceAccessName
                  .ComServerName = DeltaRequestState.DestComServerName
                  .ServiceItem = Nothing
                  .SourceId = Guid.Empty

                  If .ComServerNameUpper = m_ParentSourceAgent.ComServerNameUpper Then
                     .SourceId = m_ParentSourceId
                     .ServiceItem = m_ParentSourceAgent
                  End If
                  .DestinationFileTaskId = DeltaRequestState.DestTaskId
                  .ParentRequestId = m_TaskRequest.ParentRequestId
                  If .ParentRequestId = Guid.Empty Then .ParentRequestId = m_TaskRequest.RequestId
                  .JobDisplayId = m_TaskRequest.JobDisplayId
                  .JobId = m_TaskRequest.JobId

                  FileIOService.cFileIOService.SendRequestToRemotes(ftq, SPIEx, m_ParentSourceId, m_ParentSourceAgent)

                  CurrentNeed.ReadBuffer = Nothing
                  CurrentNeed.BytesRemaining = 0
               End With
            End If
            ' After landing at position zero (or, for a backup stream, at stream start or end of
            ' stream), the next stream header is read along with the data, so the block is sized
            ' to hold it.
            FilePositionReset = m_CopyDeltaSource.CurrentFilePosition = 0
            If m_CopyDeltaSource.UsingBackupRead Then
               FilePositionReset = m_CopyDeltaSource.CurrentStreamPosition = 0 OrElse m_CopyDeltaSource.EndOfStream
            End If
            cSPI.cSPILog.InsertMsg($"Before Read BytesRemaining={CurrentNeed.BytesRemaining:n0}, RepositionedToBegining={FilePositionReset}", True, True)
         End If

         ' A read happens only when bytes remain or the destination set DataProcessingFinished;
         ' that flag is cleared as soon as a read is started.
         If CurrentNeed.BytesRemaining <> 0 OrElse (DeltaFileRequest.Flags And SPIFileIOShared.DeltaRequest.DeltaRequestFlags.DataProcessingFinished) <> 0 Then
            ' A nonzero BufferOffset means this buffer was already read on an earlier call and is
            ' still being compressed, so it must not be read again.
            If CurrentNeed.ReadBuffer IsNot Nothing AndAlso CurrentNeed.ReadBuffer.BufferOffset = 0 Then
               'Read and send the block of data
               Dim BlockSize As Integer
               Dim BytesInReadBuffer As Long = CurrentNeed.BytesRemaining
               DeltaFileRequest.Flags = DeltaFileRequest.Flags And Not SPIFileIOShared.DeltaRequest.DeltaRequestFlags.DataProcessingFinished
               BlockSize = DataBlockSize

               ' Example with DataBlockSize 65536: 1000 bytes remaining gives a 1000-byte block,
               ' and 70000 remaining gives a full 65536-byte block.
               If CurrentNeed.BytesRemaining < BlockSize Then BlockSize = CInt(CurrentNeed.BytesRemaining)

               Dim StreamHeaderLength As Integer = 0
               If FilePositionReset Then
                  StreamHeaderLength = m_CopyDeltaSource.NextStreamHeaderLength
                  If StreamHeaderLength > 0 Then
                     ' The header is added on top of a short block, capped at DataBlockSize. A
                     ' block that is already full is not enlarged, so its data is shortened
                     ' instead.
                     If BlockSize <> DataBlockSize Then
                        BlockSize += StreamHeaderLength
                        If BlockSize > DataBlockSize Then BlockSize = DataBlockSize
                     End If
                  End If
               End If

               ' The buffer must be exactly BlockSize long, so a buffer of any other size is
               ' returned to BufferManager and replaced.
               If CurrentNeed.ReadBuffer.Buffer IsNot Nothing AndAlso
                     CurrentNeed.ReadBuffer.Buffer.Length <> BlockSize Then
                  With CurrentNeed.ReadBuffer
                     BufferManager.ReleaseBuffer(.Buffer)
                     .Buffer = BufferManager.GetBuffer(BlockSize)
                  End With
               ElseIf CurrentNeed.ReadBuffer.Buffer Is Nothing Then
                  CurrentNeed.ReadBuffer.Buffer = BufferManager.GetBuffer(BlockSize)
               End If

               ' Data bytes are limited to what is left after the header, e.g. 70000 remaining
               ' with a 20-byte header reads 65516 data bytes; 1000 remaining in a 1020-byte block
               ' reads all 1000.
               If BytesInReadBuffer > BlockSize - StreamHeaderLength Then BytesInReadBuffer = BlockSize - StreamHeaderLength
               ' The job is marked as active before the read, which may take a while.
               JobState.LastJobReference = DateTime.UtcNow
               If CancelAction Then Exit Function
               ' On a failed read the error is sent to the destination, the read buffer is
               ' released, and the need is abandoned.
               If m_CopyDeltaSource.ReadBlock(CurrentNeed.ReadBuffer.Buffer, 0, CInt(BytesInReadBuffer), CurrentNeed.ReadBuffer.DataInBuffer, 0, CurrentNeed.ReadBuffer.BlockType) = False Then
                  Dim ftq As New SPIFileIOShared.FileTaskRequest(0)
                  With ftq
                     Dim ex As SPIException = Nothing

                     .RequestId = Guid.NewGuid
                     .FileAction = SPIFileIOShared.FileTaskRequest.ActionRequests.DeltaRequestError
                     .Buffer = Nothing
                     .FileBuffers = Nothing
                     .ex = m_CopyDeltaSource.LastMELRADEXException
                     .DeltaRequest = DeltaFileRequest
                     .ComServiceAccessName = DeltaRequestState.DestServiceAccessName
                     .ComServerName = DeltaRequestState.DestComServerName
                     .ServiceItem = Nothing
                     .SourceId = Guid.Empty

                     If .ComServerNameUpper = m_ParentSourceAgent.ComServerNameUpper Then
                        .SourceId = m_ParentSourceId
                        .ServiceItem = m_ParentSourceAgent
                     End If
                     .DestinationFileTaskId = DeltaRequestState.DestTaskId
                     .ParentRequestId = m_TaskRequest.ParentRequestId
                     If .ParentRequestId = Guid.Empty Then .ParentRequestId = m_TaskRequest.RequestId
                     .JobDisplayId = m_TaskRequest.JobDisplayId
                     .JobId = m_TaskRequest.JobId

                     FileIOService.cFileIOService.SendRequestToRemotes(ftq, ex, m_ParentSourceId, m_ParentSourceAgent)

                     BufferManager.ReleaseBuffer(CurrentNeed.ReadBuffer.Buffer)
                     CurrentNeed.ReadBuffer = Nothing
                     CurrentNeed.BytesRemaining = 0
                  End With
               Else
                  'Keep track of how much we've read
                  With CurrentNeed
                     ' Header bytes count toward DataInBuffer but not toward the file range, so
                     ' they are subtracted. For example, 1020 bytes read with a 20-byte header
                     ' advance FileOffset and reduce BytesRemaining by 1000.
                     .ReadBuffer.HeaderBytesInBuffer = 0
                     If FilePositionReset Then .ReadBuffer.HeaderBytesInBuffer = m_CopyDeltaSource.HeaderBytesInLastBuffer
                     .BytesRemaining -= (CurrentNeed.ReadBuffer.DataInBuffer - CurrentNeed.ReadBuffer.HeaderBytesInBuffer)
                     .FileOffset += (.ReadBuffer.DataInBuffer - .ReadBuffer.HeaderBytesInBuffer)
                     ' Setting BufferOffset to the data length marks this buffer as already read
                     ' for the check above.
                     .ReadBuffer.BufferOffset = .ReadBuffer.DataInBuffer
                  End With

                  cSPI.cSPILog.InsertMsg($"After Read BytesRemaining={CurrentNeed.BytesRemaining:n0}", True, True)

                  ' The compressor and the compressed output buffer are created lazily and then
                  ' kept on the need, so one compressed block can span several read buffers.
                  If m_TaskRequest.AgentCompressLevel <> 0 Then
                     If CurrentNeed.CompressClass Is Nothing Then
                        CurrentNeed.CompressClass = New SPICompress
                        CurrentNeed.CompressClass.Initialize(Ionic.Zlib.CompressionMode.Compress)
                     End If

                     If CurrentNeed.CompressedBuffer Is Nothing Then
                        DeltaRequestState.LogicalBytesInCompressedBlock = 0
                        CurrentNeed.CompressedBuffer = New SPIFileIOShared.FileBuffer
                        CurrentNeed.CompressedBuffer.Buffer = BufferManager.GetBuffer(DataBlockSize, True)
                        If FilePositionReset Then CurrentNeed.CompressedBuffer.HeaderBytesInBuffer = CurrentNeed.ReadBuffer.HeaderBytesInBuffer
                        CurrentNeed.CompressClass.SetOutputBuffer(CurrentNeed.CompressedBuffer.Buffer, 0)
                        ' The compressed block starts at the logical file offset of the first data
                        ' it will hold, not at the offset of the current read.
                        CurrentNeed.CompressedBuffer.BlockOffset = DeltaRequestState.NextOutputOffset
                     End If

                     CurrentNeed.CompressClass.SetInputBuffer(CurrentNeed.ReadBuffer.Buffer, 0, CurrentNeed.ReadBuffer.DataInBuffer)
                     ' The read block's flags are merged into the compressed block, which may
                     ' therefore carry flags from several reads.
                     CurrentNeed.CompressedBuffer.BlockType = CurrentNeed.CompressedBuffer.BlockType Or CurrentNeed.ReadBuffer.BlockType Or sectDescFlags.Compressed
                  End If
               End If
            End If
         End If

         ' Loops until the current read buffer has been fully consumed (CorrectComplete). Each
         ' pass may emit one full compressed block, and the uncompressed path always sends the
         ' read buffer in a single pass.
         If CurrentNeed.ReadBuffer IsNot Nothing Then
            'Send the data block
            Dim CorrectComplete As Boolean = False
            Dim SavedBlockTypeFlags As sectDescFlags = sectDescFlags.none
            Do
               If m_TaskRequest.AgentCompressLevel <> 0 Then
                  Dim OutputBufferComplete As Boolean = False
                  ' Once no bytes remain, the deflater is asked to finish so that all output is
                  ' flushed into the final block.
                  Dim FinishDecompress As Boolean = CurrentNeed.BytesRemaining = 0

                  ' Reached after a full compressed block was sent earlier in this loop; the new
                  ' block takes over the Section flags saved from the previous one.
                  If CurrentNeed.CompressedBuffer Is Nothing Then
                     DeltaRequestState.LogicalBytesInCompressedBlock = 0
                     CurrentNeed.CompressedBuffer = New SPIFileIOShared.FileBuffer
                     CurrentNeed.CompressedBuffer.Buffer = BufferManager.GetBuffer(DataBlockSize, True)
                     CurrentNeed.CompressClass.SetOutputBuffer(CurrentNeed.CompressedBuffer.Buffer, 0)
                     CurrentNeed.CompressedBuffer.BlockOffset = DeltaRequestState.NextOutputOffset
                     CurrentNeed.CompressedBuffer.BlockType = CurrentNeed.CompressedBuffer.BlockType Or SavedBlockTypeFlags Or sectDescFlags.Compressed
                     SavedBlockTypeFlags = sectDescFlags.none
                  End If

                  ' The logical (uncompressed) byte count returned by each deflate pass is
                  ' accumulated until the output block fills.
                  DeltaRequestState.LogicalBytesInCompressedBlock += CurrentNeed.CompressClass.DeflateBuffer(FinishDecompress, CorrectComplete, CurrentNeed.CompressedBuffer.DataInBuffer, OutputBufferComplete)
                  If cSPI.cSPILog.LogIsActive Then
                     cSPI.cSPILog.InsertMsg($"DeflateBuffer: InputBufferCompete={CorrectComplete}, OutputBufferFull={OutputBufferComplete}, OutputDataLength={CurrentNeed.CompressedBuffer.DataInBuffer:n0}" & Environment.NewLine &
                                            $"FinishDeflate={FinishDecompress}, LogicalBytesInCompressedBlock={DeltaRequestState.LogicalBytesInCompressedBlock:n0}")
                  End If

                  If OutputBufferComplete Then
                     FileBufferToSend = CurrentNeed.CompressedBuffer

                     ' BytesProcessed carries the uncompressed length covered by the compressed
                     ' block, and the next block's offset moves past that length minus any header
                     ' bytes.
                     FileBufferToSend.BytesProcessed = CInt(DeltaRequestState.LogicalBytesInCompressedBlock)
                     DeltaRequestState.NextOutputOffset += DeltaRequestState.LogicalBytesInCompressedBlock - CurrentNeed.CompressedBuffer.HeaderBytesInBuffer

                     CurrentNeed.CompressedBuffer = Nothing
                     ' Input is left over for the next block, so the Section1/Section2 flags move
                     ' to the next compressed block, and hiPriority is cleared so it is not
                     ' repeated.
                     If CorrectComplete = False Then
                        'Clear the flag that the data is in the read buffer this compressed block is taking will be carried over to next block
                        CurrentNeed.ReadBuffer.BlockType = CurrentNeed.ReadBuffer.BlockType And Not SPIFileIOShared.FileBuffer.sectDescFlags.hiPriority

                        SavedBlockTypeFlags = FileBufferToSend.BlockType And (sectDescFlags.Section1 Or sectDescFlags.Section2)
                        cSPI.cSPILog.InsertMsg($"SavedBlockTypeFlags = {SavedBlockTypeFlags}")
                        FileBufferToSend.BlockType = FileBufferToSend.BlockType And Not (sectDescFlags.Section1 Or sectDescFlags.Section2)
                     End If
                  End If

                  If CorrectComplete Then
                     'Release the input read buffer
                     BufferManager.ReleaseBuffer(CurrentNeed.ReadBuffer.Buffer)
                     CurrentNeed.ReadBuffer = Nothing

                     'Check if we need to set the last block for the file flag on the output compressed block
                     If FinishDecompress Then
                        If OutputBufferComplete = False Then
                           FileBufferToSend = CurrentNeed.CompressedBuffer
                           FileBufferToSend.BytesProcessed = CInt(DeltaRequestState.LogicalBytesInCompressedBlock)
                           CurrentNeed.CompressedBuffer = Nothing
                           DeltaRequestState.NextOutputOffset += DeltaRequestState.LogicalBytesInCompressedBlock
                           OutputBufferComplete = True
                        End If

                        FileBufferToSend.BlockType = FileBufferToSend.BlockType Or sectDescFlags.SECTION33
                     End If
                  End If

                  ' The compressor is dropped only when finishing, all input is consumed, and the
                  ' last block has been emitted; until then it stays on the need for the next pass
                  ' or call.
                  If FinishDecompress Then
                     If CorrectComplete Then
                        If OutputBufferComplete Then
                           'Terminate the compressor
                           CurrentNeed.CompressClass = Nothing
                        End If
                     End If
                  End If
               Else
                  ' Without compression the read buffer itself is sent, and SECTION33 marks it
                  ' when it ends the need.
                  FileBufferToSend = CurrentNeed.ReadBuffer

                  CurrentNeed.ReadBuffer = Nothing
                  CorrectComplete = True
                  If CurrentNeed.BytesRemaining = 0 Then
                     FileBufferToSend.BlockType = FileBufferToSend.BlockType Or SPIFileIOShared.FileBuffer.sectDescFlags.SECTION33
                  End If
               End If

               If FileBufferToSend IsNot Nothing Then
                  'Set the sequence number for the block
                  DeltaRequestState.LastDeltaBlockSeq += 1
                  ' Sequence numbers increase by one per block for each request state, and the
                  ' first block after a reset gets 1.
                  FileBufferToSend.SequenceNumber = DeltaRequestState.LastDeltaBlockSeq

                  If FileBufferToSend.Buffer IsNot Nothing Then
                     ' A block that uses much less than its buffer is copied into a right-sized
                     ' buffer, e.g. 10000 bytes in a 65536-byte buffer with m_MinDataBlksize 4096.
                     ' An empty block gets a 4-byte array.
                     If FileBufferToSend.DataInBuffer < FileBufferToSend.Buffer.Length - m_MinDataBlksize Then
                        Dim CopyOfBuffer As SPIFileIOShared.FileBuffer = FileBufferToSend.Clone
                        If FileBufferToSend.DataInBuffer = 0 Then
                           CopyOfBuffer.Buffer = New Byte(3) {}
                        Else
                           CopyOfBuffer.Buffer = BufferManager.GetBuffer(FileBufferToSend.DataInBuffer)
                           Array.Copy(FileBufferToSend.Buffer, CopyOfBuffer.Buffer, FileBufferToSend.DataInBuffer)
                        End If
                        FileBufferToSend = CopyOfBuffer
                     End If
                  End If

                  ' LastDeltaBlock is set only on the block that completes the last need of the
                  ' batch, and the sequence restarts from zero after it is sent.
                  If CorrectComplete Then
                     If LastNeedInBatch Then
                        FileBufferToSend.BlockType = FileBufferToSend.BlockType Or sectDescFlags.LastDeltaBlock
                     End If
                  End If

                  ReturnDeltaBlock(FileBufferToSend, DeltaRequestState)

                  If CorrectComplete Then
                     If LastNeedInBatch Then
                        DeltaRequestState.LastDeltaBlockSeq = 0
                     End If
                  End If

                  FileBufferToSend = Nothing
               End If
            Loop Until CorrectComplete
         End If

         'Completed with this need.  Check if we're done with the batch
         If CurrentNeed.BytesRemaining = 0 Then
            ' Runs even when the need was abandoned after an error, so the end-of-data marker (a
            ' Nothing buffer) still follows the last need of a batch.
            If LastNeedInBatch Then
               If DeltaRequestState.DeltaFileRequest IsNot Nothing Then
                  'Send the EOD marker
                  ReturnDeltaBlock(Nothing, DeltaRequestState)
               End If
            End If
         End If

         ReturnResult = True

      Catch ex As Exception
         ' Any unexpected exception cancels the whole task and the function returns False.
         SPI_AssertErrAttach(ex)
         CancelAction = True
      Finally
         cSPI.SPI_RoutinePop(RoutineEntryCount)
      End Try

      Return ReturnResult

   End Function

#End Region

   ''' <summary>
   ''' Counts each buffer sent and sets ACK on every m_BlocksBeforeAck-th one. With 16, buffers 16,
   ''' 32 and so on ask for a reply, and their destination holds the sends to it until it resumes
   ''' them (SourceWriterSuspended). m_BlocksBeforeAck must be nonzero, since Mod by zero throws
   ''' before the Try.
   ''' </summary>
   Private Sub RequestDeltaBufferReply(DeltaReqState As DeltaRequestState, DeltaBuffer As SPIFileIOShared.FileBuffer)
      Dim RoutineId As Integer

      With DeltaReqState
         .BufferSentCount += 1
      End With

      ' Buffers that are not on the interval, and any last-block or marker buffer, have ACK
      ' cleared so they never ask for a reply.
      If DeltaReqState.BufferSentCount Mod m_BlocksBeforeAck <> 0 OrElse (DeltaBuffer.BlockType And sectDescFlags.LastBlockOrMarker) <> 0 Then
         DeltaBuffer.BlockType = DeltaBuffer.BlockType And Not sectDescFlags.ACK
         Exit Sub
      End If

      Try
         RoutineId = cSPI.SPI_RoutinePush($"{ModuleName}.RequestDeltaBufferReply")

         If cSPI.cSPILog.LogIsActive Then
            cSPI.cSPILog.InsertMsg($"Sending reply request for delta buffer.  SequenceNumber={DeltaBuffer.SequenceNumber}, RecursionLevel={DeltaReqState.DeltaRequestNowProcessing.SignatureLevel}, BufferSentCount={DeltaReqState.BufferSentCount}")
         End If

         DeltaBuffer.BlockType = DeltaBuffer.BlockType Or sectDescFlags.ACK Or sectDescFlags.SourceWriterSuspended

         Using New SPIMutexWait(m_LockCopyDests)

            Dim DestPause As PauseResumeState = Nothing
            ' Pause state is shared per destination server, so several delta requests to one
            ' server use a single entry.
            Dim AddRequest As Boolean = Not m_BackgroundDestWriterPauseRequesters.TryGetValue(DeltaReqState.DestComServerName.ToUpperInvariant, DestPause)

            If AddRequest Then
               DestPause = New PauseResumeState()
               With DestPause
                  .DestMachineName = DeltaReqState.DestComServerName.ToUpperInvariant
                  ' An early placeholder time means that no pause or resume has happened yet for a
                  ' new entry.
                  .LastPauseResumeTime = New DateTime(1900, 1, 1)
                  .LastRequestWasPause = False
                  .IsDeltaStateObject = True
               End With
               m_BackgroundDestWriterPauseRequesters.Add(DestPause.DestMachineName, DestPause)
            End If

            ' Set even on an existing entry, so an entry first made for another purpose is also
            ' treated as delta state.
            DestPause.IsDeltaStateObject = True
            ' Marks this request as blocked until the destination replies to the ACK.
            DeltaReqState.WaitingForBufferReply = True

            With DestPause
               .ReplyRequestTime = DateTime.UtcNow

               If cSPI.cSPILog.LogIsActive Then
                  cSPI.cSPILog.InsertMsg(.ToString)
               End If

            End With

         End Using

      Catch ex As Exception
         SPI_AssertErrAttach(ex)
         ' Unlike the other methods in this file, errors here are rethrown to the caller after
         ' being attached.
         Throw
      Finally
         cSPI.SPI_RoutinePop(RoutineId)
      End Try


   End Sub


End Class
