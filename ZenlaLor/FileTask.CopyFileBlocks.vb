' Copies a byte range of a source file, or the whole file, in blocks to every copy destination
' still active on the task. CopyFileBlocks positions the source, sizes a pooled read buffer, then
' repeats three steps: an inner loop fills the read buffer, optional symmetric encryption moves
' the data into a second buffer, and a write loop slices or deflates it into target buffers that
' are sequence-numbered and passed to WriteToDestinations. Before a target buffer is reused, the
' previous write is awaited through WaitForDestWrites, and failed destinations are split off with
' SplitCopyRequest. The copy stops once no destinations remain. m_DeltaProgress, m_FileCopyStatus
' and the destination lists are shared state, each changed only under its own lock.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports Rebex.Net
Imports DorleTra.MELRADEXCommon
Imports MELRADEXFileIOShared
Imports MELRADEXFileIOShared.AgentAction
Imports MELRADEXFileIOShared.FileBuffer
Imports MELRADEXFileIOShared.FileTaskRequest
Imports System.Collections.Generic
Imports MELRADEXFileIOShared.DeltaRequest
Imports MELRADEXLicenseLib4

Partial Friend Class FileTask
    Implements IDisposable

#Region "Private Data Members"

    ''' <summary>
    ''' Created on the first encrypted copy and kept for later calls, but its Key is reloaded from
    ''' the task's SymKey on every call.
    ''' </summary>
    Private m_SymCrypto As MELRADEXCrypto.Symmetric

#Region "Copy Destinations"

    ''' <summary>
    ''' Mutex around the copy destination fields; it is held while m_CopyRemoteDests and
    ''' m_CopyLocalDest are cleared after a fatal write.
    ''' </summary>
    Private m_LockCopyDests As DorleTra.MELRADEXMutexTraced

#End Region

#Region "Delta Classpath"

    'If M-Classpaths is optimized for Delta, then this member will be populated in Response to FileBufferRequest
    Private m_DeltaProgress As FileTaskRequest
    ''' <summary>
    ''' Guards m_DeltaProgress; every loop pass in CopyFileBlocks takes it to bump the delta
    ''' request's ActivityCounter, so a delta transfer sees the copy is still working.
    ''' </summary>
    Private m_DeltaProgressLock As Object

#End Region

    'Request objects -- There is a leak here during recursion.  Recursion will cause these objects to switch.  Therefore, any object fetched from
    'within a recursive call should not cache the reference (or be easily migrated elsewhere.  PostActions and Sinks are the culprits here.)

#End Region

#Region "Target File Read Subs"

#Region "Copy File Blocks"

    ''' <summary>
    ''' Reads from FileOffset for LengthToCopy bytes (0 means to end of file) and sends the data as
    ''' numbered FileBuffers; BufferSequence is ByRef so the next call continues the numbering.
    ''' Returns True only after the loops finish with at least one destination left; cancellation,
    ''' read errors, losing every destination or an exception give False.
    ''' </summary>
    Private Function CopyFileBlocks(SourceFileIO As FileIOItem,
                                    ByRef BufferSequence As Integer,
                                    Optional FileOffset As Long = 0,
                                    Optional LengthToCopy As Long = 0,
                                    Optional ForceEOFOnCompletion As Boolean = False,
                                    Optional StopAtEndOfStream As Boolean = False,
                                    Optional SourceFileIOIsDeltaSeed As Boolean = False) As Boolean
        Dim RoutineId As Integer
        Dim FnRetVal As Boolean
        ' BytesProcessed is the offset already sliced out of WriteBuffer1 in the uncompressed
        ' write path, kept apart from ReadBuffer.BytesProcessed.
        Dim TotalStreamSize As Long, BytesToRead As Integer, BytesToWrite As Integer, BytesProcessed As Integer
        Dim BytesLeftToCopy As Long
        ' DataWasWritten holds the EndOfFile flag of the current read buffer; it decides whether
        ' the last target buffer of the pass gets EndOfFile.
        Dim ReadToEOF As Boolean, DataWasWritten As Boolean, BytesInTargetbuffer As Integer
        ' NeedMoreData ends the write loop once the current input has been fully turned into
        ' target buffers.
        Dim NeedMoreData As Boolean
        ' SkipBytes means a target buffer is ready to number and send; WriteBuffer holds the read
        ' buffer's EndOfStream flag for the final slice.
        Dim SkipBytes As Boolean, WriteBuffer As Boolean
        Dim FirstRead As Boolean, FirstWrite As Boolean
        Dim MelradexBackupItem As MELRADEXBackupStream
        ' BytesRead also serves the FTP end-of-file test: an empty first read counts as premature
        ' EOF only while nothing has been read yet.
        Dim BytesRead As Long, BytesWritten As Long

        ' ReadBuffer owns a pooled array returned in Finally; WriteBuffer1 either points at it or
        ' holds encrypted output.
        Dim ReadBuffer As FileBuffer = Nothing
        Dim WriteBuffer1 As FileBuffer = Nothing
        ' TargetBuffer is the buffer actually sent; it is kept across write passes and only
        ' replaced when a streaming send hands it off.
        Dim TargetBuffer As FileBuffer = Nothing
        Dim cCompress As MELRADEXCompress = Nothing
        ' LastBufferWritten is the sent buffer that must be confirmed by WaitForDestWrites before
        ' TargetBuffer can be overwritten.
        Dim LastBufferWritten As FileBuffer = Nothing

        ' A Static local keeps its value between calls on the same instance; it restarts at 0
        ' whenever a new compressed target buffer is created and adds up DeflateBuffer's return
        ' values.
        Static DestCompressBufferIdx As Long = 0

        FnRetVal = False

        Try
            ' Paired with MELRADEX_RoutinePop in Finally, so the routine stack is unwound on every
            ' exit path.
            RoutineId = cMELRADEX.MELRADEX_RoutinePush(ModuleName + ".CopyFileBlocks")

            ' Sizes the copy as the larger of the next stream plus its header and the current
            ' stream, e.g. next 1,000 plus header 20 against current 500 gives 1,020; FTP then
            ' overrides this with the whole file size.
            TotalStreamSize = SourceFileIO.NextStreamLength + SourceFileIO.NextStreamHeaderLength
            If SourceFileIO.CurrentStreamSize > TotalStreamSize Then TotalStreamSize = SourceFileIO.CurrentStreamSize

            'If we are an FTP file, we have to copy the entire file out in one shot.
            If SourceFileIO.IsFtp Then TotalStreamSize = SourceFileIO.SourceTotalFileSize

            ' Logs the call arguments, showing a LengthToCopy of 0 as "To EOF".
            If (cMELRADEX.cMELRADEXLog.LogIsActive) Then _
                cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("BufferSequence={0:n0}, FileOffset={1:n0}, LengthToCopy={2}, ForceEOFOnCompletion={3}" & Environment.NewLine &
                                                     "StopAtEndOfStream={4}, SourceFileIOIsDeltaSeed={5}, TotalStreamSize={6:n0}",
                                                     BufferSequence,
                                                     FileOffset,
                                                     If(LengthToCopy = 0, "To EOF", LengthToCopy.ToString("n0")),
                                                     ForceEOFOnCompletion,
                                                     StopAtEndOfStream,
                                                     SourceFileIOIsDeltaSeed,
                                                     TotalStreamSize))


            'Position the tempfile to the read position if required 
            'Delta does not require a reposition
            If Not (SourceFileIO.IsFtp) Then
                ' Seeks only when the source is not already at FileOffset; FTP sources skip this
                ' block entirely because they are copied out in one pass.
                If (FileOffset <> SourceFileIO.CurrentFilePosition) Then
                    If (cMELRADEX.cMELRADEXLog.LogIsActive) Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Requesting to reposition from {0:n0} to {1:n0}",
                                                                                            SourceFileIO.CurrentFilePosition, FileOffset),
                                                                              True)
                    ' Plain files seek to FileOffset from the start; backup-read files switch
                    ' below to a seek relative to the current position.
                    Dim Offset As Long = FileOffset
                    Dim Origin As IO.SeekOrigin = SeekOrigin.Begin
                    'Adjust the offset if we are a backup read file
                    If (SourceFileIO.UsingBackupRead) Then
                        MelradexBackupItem = CType(SourceFileIO.FileStream, MELRADEXBackupStream)
                        ' For a backup read stream, a target behind the current stream position
                        ' first rewinds the stream with RepositionToStream and then seeks forward
                        ' by the full offset. Otherwise only the gap is skipped: a current
                        ' position of 4,096 and FileOffset 10,000 give a relative seek of 5,904.
                        If (Offset < SourceFileIO.CurrentStreamPosition) Then
                            MelradexBackupItem.RepositionToStream(MelradexBackupItem.StreamId, MelradexBackupItem.StreamName, SourceFileIOIsDeltaSeed)
                        Else
                            Offset -= SourceFileIO.CurrentStreamPosition
                        End If
                        Origin = SeekOrigin.Current
                    End If


                    ' A failed seek invalidates just the source path's copy when that path exists;
                    ' otherwise it raises a task exception and marks every busy path
                    ' OpenReadError.
                    If (Not SourceFileIO.SetFilePosition(Offset, Origin)) Then
                        If m_TaskRequest.ActionPaths(m_TaskRequest.SourcePathIdx) IsNot Nothing Then
                            cMELRADEX.MELRADEX_ErrAttach()
                            InvalidateFileCopy(m_TaskRequest.ActionPaths(m_TaskRequest.SourcePathIdx),
                                               String.Format("Error repositioning source file.  ErrorCode={0}", SourceFileIO.LastError),
                                               SourceFileIO.LastMELRADEXException)
                        Else
                            CreateTaskException(New DorleTra.MELRADEXException(cMELRADEX, Nothing, 0, String.Format("Error repositioning source file.  ErrorCode={0}", SourceFileIO.LastError)))
                            MarkAllBusyPathsAction(ActionPath.ActionResults.OpenReadError)
                        End If
                        GoTo ExitSub
                    End If
                End If
            End If

            ' A zero LengthToCopy switches on to-EOF mode, and BytesLeftToCopy is then unused;
            ' otherwise it counts down to zero.
            ReadToEOF = LengthToCopy = 0
            BytesLeftToCopy = LengthToCopy

            'Set up a compression stream if required
            If m_TaskRequest.AgentCompressLevel Then
                cCompress = New MELRADEXCompress
                cCompress.Initialize()
            End If

            ' Buffer size: EFS sources always use DataBlockSize. A stream that fits in one block
            ' gets exactly its size, with a minimum of 4 bytes (2 gives 4, 10,000 gives 10,000).
            ' Larger streams get at least 256 KB, so a DataBlockSize of 64 KB with a 1 MB stream
            ' reads into a 256 KB buffer.
            ReadBuffer = New FileBuffer

            'Fetch a buffer
            If SourceFileIO.IsEFS Then
                ReadBuffer.Buffer = DorleTra.BufferManager.GetBuffer(DataBlockSize, False)
            ElseIf TotalStreamSize <= DataBlockSize Then
                If (TotalStreamSize < 4) Then
                    ReadBuffer.Buffer = DorleTra.BufferManager.GetBuffer(4, False)
                Else


                    ReadBuffer.Buffer = DorleTra.BufferManager.GetBuffer(CInt(TotalStreamSize), False)
                End If

            ElseIf DataBlockSize < (256 * 1024) Then
                ReadBuffer.Buffer = DorleTra.BufferManager.GetBuffer(256 * 1024, False)
            Else
                ReadBuffer.Buffer = DorleTra.BufferManager.GetBuffer( _
                    DataBlockSize, False)
            End If

            ' Encryption applies only with a non-empty SymKey and no AgentToAgent flag;
            ' WriteBuffer1 then becomes a separate buffer so the pooled read array is never
            ' replaced by ciphertext.
            WriteBuffer1 = ReadBuffer
            If Len(m_TaskRequest.SymKey) > 0 AndAlso (m_TaskRequest.Flags And TaskRequestFlags.AgentToAgent) = 0 Then
                WriteBuffer1 = New FileBuffer
                If (m_SymCrypto Is Nothing) Then m_SymCrypto = New MELRADEXCrypto.Symmetric(m_TaskRequest.SymKeyType)
                m_SymCrypto.Key = FileIOService.cFileIOService.GetSymKey(m_TaskRequest.SymKey)
            End If

            ' Outer loop: each pass fills the read buffer once and then sends its contents before
            ' the next fill.
            Do
                If CancelAction Then GoTo ExitSub
                SyncLock m_DeltaProgressLock
                    If m_DeltaProgress IsNot Nothing Then
                        If m_DeltaProgress.DeltaRequest IsNot Nothing Then
                            m_DeltaProgress.DeltaRequest.ActivityCounter += 1
                        End If
                    End If
                End SyncLock
                ' When every destination has been marked invalid there is nothing left to copy to,
                ' so all actions are cancelled.
                If NumberOfCopyDestinations = 0 Then
                    If (cMELRADEX.cMELRADEXLog.LogIsActive) Then cMELRADEX.cMELRADEXLog.InsertMsg("All destinations have been marked invalid.  Copy aborted.", True)
                    CancelActions()
                    GoTo ExitSub
                End If


                ' Caps the read at the buffer length, then trims it. At end of stream, or for a
                ' backup read sitting at position 0, the cap is TotalStreamSize; otherwise, for
                ' non-FTP files, it is what remains of the current stream. For example, a
                ' 262,144-byte buffer with stream size 100,000 and position 40,000 reads 60,000.
                BytesToRead = ReadBuffer.Buffer.Length
                If (cMELRADEX.cMELRADEXLog.LogIsActive) Then
                    cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("CurrentStreamPosition={0:n0}, EndOfStream={1}, CurrentStreamSize={2:n0}, UsingBackupRead={3}",
                                                         SourceFileIO.CurrentFilePosition,
                                                         SourceFileIO.EndOfStream,
                                                         SourceFileIO.CurrentStreamSize,
                                                         SourceFileIO.UsingBackupRead),
                                           True)

                End If
                If Not SourceFileIO.IsEFS Then
                    If SourceFileIO.EndOfStream OrElse (SourceFileIO.UsingBackupRead AndAlso SourceFileIO.CurrentFilePosition = 0) Then
                        'If we are backup read stream, the endofstream indicator will set false when the end of the stream is reached
                        'instead of setting EOS=true, current file position is reset to 0.  Size will be 0 in the event the body is not sent.
                        If BytesToRead > TotalStreamSize Then BytesToRead = CInt(TotalStreamSize)
                    ElseIf Not SourceFileIO.IsFtp AndAlso
                        BytesToRead > SourceFileIO.CurrentStreamSize - SourceFileIO.CurrentStreamPosition Then

                        BytesToRead = CInt(SourceFileIO.CurrentStreamSize - SourceFileIO.CurrentStreamPosition)
                    End If
                End If

                ' Resets the read buffer for a new fill; BlockOffset records the source position
                ' of its first byte, which later sets target BlockOffsets.
                ReadBuffer.BlockType = 0
                ReadBuffer.BlockOffset = SourceFileIO.CurrentFilePosition
                ReadBuffer.BufferOffset = 0
                ReadBuffer.BytesProcessed = 0
                ReadBuffer.DataInBuffer = 0
                FirstRead = True

                ' Inner read loop: keeps calling ReadBlock until the buffer holds BytesToRead
                ' bytes, the range is done, EOF is hit, or a stream ends.
                Do
                    'If we are not tracking a seperate stream, the datalength is the buffer length
                    If CancelAction Then GoTo ExitSub

                    SyncLock m_DeltaProgressLock
                        If m_DeltaProgress IsNot Nothing Then
                            If m_DeltaProgress.DeltaRequest IsNot Nothing Then
                                m_DeltaProgress.DeltaRequest.ActivityCounter += 1
                            End If
                        End If
                    End SyncLock

                    ' Requests the room still free in the buffer, capped by what is left of a
                    ' fixed range: BytesToRead 262,144, BufferOffset 200,000 and 10,000 left
                    ' request 10,000.
                    BytesToWrite = BytesToRead - ReadBuffer.BufferOffset

                    'Updated to allow large file reads (over 2GB)
                    If Not ReadToEOF AndAlso BytesLeftToCopy < BytesToWrite Then BytesToWrite = CInt(BytesLeftToCopy)

                    cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("BytesToRead={0:n0}, MaxBytesToReadIntoBuffer={1:n0}, TotalBytesToRead={2:n0}, BufferOffset={3:n0}, ReadToEOF={4}",
                                                     BytesToWrite,
                                                     BytesToRead,
                                                     BytesLeftToCopy,
                                                     ReadBuffer.BufferOffset,
                                                     ReadToEOF))


                    ' The job timestamp is refreshed on both sides of PauseReads so a long pause
                    ' does not make the job look stalled, and cancellation is checked again after
                    ' the pause.
                    JobState.LastJobReference = DateTime.UtcNow
                    PauseReads()
                    If CancelAction Then GoTo ExitSub
                    JobState.LastJobReference = DateTime.UtcNow

                    ' ReadBlock writes into the buffer at BufferOffset and returns the bytes
                    ' moved, block offset and block type through the buffer's fields.
                    If Not SourceFileIO.ReadBlock(ReadBuffer.Buffer, ReadBuffer.BufferOffset, BytesToWrite,
                                                  ReadBuffer.BytesProcessed, ReadBuffer.BlockOffset, ReadBuffer.BlockType) Then

                        If (cMELRADEX.cMELRADEXLog.LogIsActive) Then _
                           cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Read failed.  LastError={0}, LastEx={1}",
                                                                SourceFileIO.LastError, SourceFileIO.LastMELRADEXException), True)


                        ' Read failures go to the source action path when there is one; without it
                        ' they become a task exception with every busy path marked OpenReadError.
                        Dim tmpPath As ActionPath = m_TaskRequest.ActionPaths(m_TaskRequest.SourcePathIdx)
                        If tmpPath IsNot Nothing Then
                            Dim ErrorHandled As Boolean = False

                            ' When the error number is -33 and the path's open parameters carry
                            ' WaitForExclusiveOnError, a notice event is raised and the path is
                            ' marked OpenReadSharingViolation instead of invalidating the copy.
                            If SourceFileIO.LastMELRADEXException IsNot Nothing AndAlso SourceFileIO.LastMELRADEXException.ErrNumber = -33 Then
                                If Not tmpPath.SuperOpenParams Is Nothing AndAlso tmpPath.SuperOpenParams.Flags And ActionPath.SuperOpenParamFlags.WaitForExclusiveOnError Then
                                    CreatePathEvent(tmpPath, EventSeverity.Notice, EventCategory.SharingViolationOnByPassRetry, String.Empty, SourceFileIO.LastMELRADEXException)
                                    tmpPath.ActionResult = ActionPath.ActionResults.OpenReadSharingViolation
                                    MarkAllBusyPathsAction(ActionPath.ActionResults.OpenReadError)
                                    ErrorHandled = True
                                End If
                            End If

                            If Not ErrorHandled Then
                                cMELRADEX.MELRADEX_ErrAttach(0, "", True, False, SourceFileIO.LastError)
                                InvalidateFileCopy(m_TaskRequest.ActionPaths(m_TaskRequest.SourcePathIdx), "", SourceFileIO.LastMELRADEXException)
                            End If

                        Else
                            CreateTaskException(New DorleTra.MELRADEXException(cMELRADEX, Nothing, 0, String.Format("Error reading file.  ErrorCode={0}", SourceFileIO.LastError)))
                            MarkAllBusyPathsAction(ActionPath.ActionResults.OpenReadError)
                        End If

                        ' Any read failure cancels the remaining actions before the method leaves.
                        CancelActions()

                        GoTo ExitSub
                    End If
                    If CancelAction Then GoTo ExitSub

                    ' Header bytes are recorded only from the first read of each fill.
                    If FirstRead Then
                        'Set the HeaderBytesInBuffer prior to checking to see if we are missing data.
                        'If we are reading an blockheader, there is a chance that we would have indicated
                        'data on the first read, but no bytes on the second
                        'Under these circumstances, HeaderBytesInLastBuffer is still set, but our logic
                        'determines 'that we are missing data.
                        'This fixes the issue where we send a faked file open, and end up treating
                        'the possible missing data as an incomplete read ...
                        'See Directory Service Restore test (xpQA3529 Comp D test=4)
                        ReadBuffer.HeaderBytesInBuffer = SourceFileIO.HeaderBytesInLastBuffer
                        ' BytesToWrite is tested as a Boolean. Zero bytes from a successful first
                        ' read that asked for data means the source ended early; for FTP this
                        ' applies only if nothing has been read at all.
                        If ReadBuffer.BytesProcessed = 0 AndAlso BytesToWrite Then
                            'Updated to allow large file reads (over 2GB)
                            'No data was moved from a successfull read ...
                            'apparently we have reached the file EOF
                            If SourceFileIO.IsFtp AndAlso BytesRead = 0 OrElse
                               Not SourceFileIO.IsFtp Then
                                cMELRADEX.MELRADEX_ErrAttach()
                                InvalidateFileCopy(m_TaskRequest.ActionPaths(m_TaskRequest.SourcePathIdx), "Reached EOF before reading required data.")
                                GoTo ExitSub
                            End If
                        End If

                    End If

                    ' Header bytes do not count against the requested length: a read of 5,020
                    ' bytes with a 20-byte header lowers BytesLeftToCopy by 5,000.
                    If Not ReadToEOF Then
                        'Updated to allow large file reads (over 2GB)
                        BytesLeftToCopy -= (ReadBuffer.BytesProcessed - ReadBuffer.HeaderBytesInBuffer)
                    End If
                    ReadBuffer.BufferOffset += ReadBuffer.BytesProcessed
                    ReadBuffer.DataInBuffer += ReadBuffer.BytesProcessed

                    BytesRead += ReadBuffer.BytesProcessed

                    ' Progress counts each byte once per destination, so 65,536 bytes read with
                    ' three destinations add 196,608, and the highest retransmit rate seen by the
                    ' service is kept.
                    SyncLock m_LockFileCopyStatus
                        If m_FileCopyStatus IsNot Nothing Then
                            m_FileCopyStatus.BytesCopied += (ReadBuffer.BytesProcessed * NumberOfCopyDestinations)
                            If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("TotalBytesRead={0:n0}, m_FileCopyStatus.BytesCopied={1:n0}, NumberOfCopyDestinations={2:n0}",
                                                                                               BytesRead, m_FileCopyStatus.BytesCopied, NumberOfCopyDestinations), True)
                            If FileIOService.cFileIOService.ServiceSet.RetransmitsPerSecond > m_FileCopyStatus.RetransmitsPerSec Then
                                m_FileCopyStatus.RetransmitsPerSec = FileIOService.cFileIOService.ServiceSet.RetransmitsPerSecond
                            End If


                        End If
                    End SyncLock


                    ' The fill is complete when a fixed range reaches zero, or when EOF arrives in
                    ' to-EOF mode.
                    If (Not ReadToEOF AndAlso BytesLeftToCopy = 0) OrElse (ReadToEOF AndAlso SourceFileIO.EOF) Then Exit Do

                    ' EOF before a fixed range is satisfied means the requested data does not
                    ' exist, so the copy is invalidated rather than sent short.
                    If SourceFileIO.EOF AndAlso Not ReadToEOF Then
                        If m_TaskRequest.ActionPaths(m_TaskRequest.SourcePathIdx) IsNot Nothing Then
                            cMELRADEX.MELRADEX_ErrAttach()
                            InvalidateFileCopy(m_TaskRequest.ActionPaths(m_TaskRequest.SourcePathIdx),
                                               "Reached EOF before reading required data.")
                        Else
                            CreateTaskException(New DorleTra.MELRADEXException(cMELRADEX, Nothing, 0, "Reached EOF before reading required data."))
                            MarkAllBusyPathsAction(ActionPath.ActionResults.OpenReadError)
                        End If
                        GoTo ExitSub
                    End If
                    ' A stream boundary closes the fill early, marks the buffer EndOfStream and
                    ' EndOfFile and resets delta block numbering, so one buffer never spans two
                    ' streams.
                    If SourceFileIO.EndOfStream Then
                        ReadBuffer.BlockType = CType(ReadBuffer.BlockType Or FileBuffer.SectionFlags.EndOfStream Or FileBuffer.SectionFlags.EndOfFile, FileBuffer.sectDescFlags)
                        ResetDeltaBlockNumbers()
                        'If we didn't have data in this read, loop back to the top and release the data
                        'Else, release this buffer before we request more data
                        Exit Do
                    End If
                    FirstRead = False
                Loop While ReadBuffer.BufferOffset < BytesToRead
                ' TargetBuffer is about to be overwritten, so the previous send must be confirmed
                ' first; destinations that failed are split off, and the compressor output is
                ' pointed back at the start of TargetBuffer.
                If LastBufferWritten IsNot Nothing Then
                    If Not WaitForDestWrites(LastBufferWritten) Then
                        If CancelAction Then GoTo ExitSub
                        SplitCopyRequest(m_SplitForStreams)
                        If NumberOfCopyDestinations = 0 Then GoTo ExitSub
                    End If
                    LastBufferWritten = Nothing
                    If cCompress IsNot Nothing Then cCompress.SetOutputBuffer(TargetBuffer.Buffer, 0)
                End If

                SyncLock m_DeltaProgressLock
                    If m_DeltaProgress IsNot Nothing Then
                        If m_DeltaProgress.DeltaRequest IsNot Nothing Then
                            m_DeltaProgress.DeltaRequest.ActivityCounter += 1
                        End If
                    End If
                End SyncLock

                '***************************************************************************************
                '  Write loop.
                '***************************************************************************************
                'Updated to allow large file reads (over 2GB)
                If (SourceFileIO.EOF AndAlso ReadToEOF) OrElse
                   (Not ReadToEOF AndAlso ForceEOFOnCompletion AndAlso BytesLeftToCopy = 0) Then
                    ' End-of-file flags go on when the whole file has been read, or when a fixed
                    ' range finishes with ForceEOFOnCompletion.
                    ReadBuffer.BlockType = CType(ReadBuffer.BlockType Or FileBuffer.SectionFlags.EndOfFile Or FileBuffer.SectionFlags.EndOfStream, FileBuffer.sectDescFlags)
                    ResetDeltaBlockNumbers()
                End If
                ' A finished fixed range always ends a stream, even without ForceEOFOnCompletion.
                If Not ReadToEOF AndAlso BytesLeftToCopy = 0 Then ReadBuffer.BlockType = CType(ReadBuffer.BlockType Or FileBuffer.SectionFlags.EndOfStream, FileBuffer.sectDescFlags)
                NeedMoreData = False
                SkipBytes = False
                ' Target buffers are created without EndOfFile and EndOfStream; these captured
                ' flags are added back only to the last target produced from this read buffer.
                DataWasWritten = (ReadBuffer.BlockType And FileBuffer.SectionFlags.EndOfFile) <> 0
                WriteBuffer = (ReadBuffer.BlockType And FileBuffer.SectionFlags.EndOfStream) <> 0
                FirstWrite = (ReadBuffer.BlockType And FileBuffer.SectionFlags.EndOfStream) <> 0

                ' Clears the encryption flag left from the previous pass, which matters when this
                ' pass has no data to encrypt.
                WriteBuffer1.BlockType = WriteBuffer1.BlockType And Not FileBuffer.SectionFlags.ComponentSymKeyEncrypt

                'Encrypt the buffer
                If WriteBuffer1 IsNot ReadBuffer AndAlso ReadBuffer.DataInBuffer > 0 Then
                    WriteBuffer1.BlockOffset = ReadBuffer.BlockOffset
                    WriteBuffer1.BlockType = ReadBuffer.BlockType
                    WriteBuffer1.BufferOffset = 0
                    WriteBuffer1.BytesProcessed = ReadBuffer.BytesProcessed
                    WriteBuffer1.DataInBuffer = ReadBuffer.DataInBuffer
                    WriteBuffer1.HeaderBytesInBuffer = ReadBuffer.HeaderBytesInBuffer
                    WriteBuffer1.SequenceNumber = ReadBuffer.SequenceNumber
                    WriteBuffer1.SignatureRecursionLevel = ReadBuffer.SignatureRecursionLevel
                    WriteBuffer1.StreamId = ReadBuffer.StreamId
                    WriteBuffer1.StreamName = ReadBuffer.StreamName
                    Dim bufft() As Byte = Nothing
                    Dim d1 As MELRADEXCrypto.Data
                    If ReadBuffer.Buffer.Length = ReadBuffer.DataInBuffer Then
                        d1 = New MELRADEXCrypto.Data(ReadBuffer.Buffer)
                    Else
                        bufft = DorleTra.BufferManager.GetBuffer(ReadBuffer.DataInBuffer, False)
                        Array.Copy(ReadBuffer.Buffer, 0, bufft, 0, ReadBuffer.DataInBuffer)
                        d1 = New MELRADEXCrypto.Data(bufft)
                    End If
                    ' The ciphertext array replaces WriteBuffer1.Buffer and the block is flagged
                    ' ComponentSymKeyEncrypt; the temporary plaintext copy goes back to the pool.
                    Dim d As MELRADEXCrypto.Data = m_SymCrypto.Encrypt(d1)
                    WriteBuffer1.Buffer = d.Bytes
                    WriteBuffer1.BlockType = WriteBuffer1.BlockType Or FileBuffer.SectionFlags.ComponentSymKeyEncrypt
                    If bufft IsNot Nothing Then DorleTra.BufferManager.ReleaseBuffer(bufft)
                End If
                ' The compressor reads its input from WriteBuffer1, so it sees ciphertext when
                ' encryption is active.
                If cCompress IsNot Nothing Then
                    cCompress.SetInputBuffer(WriteBuffer1.Buffer, 0, WriteBuffer1.DataInBuffer)
                End If

                BytesProcessed = 0
                'Updated to allow large file reads (over 2GB)
                Do
                    If CancelAction Then GoTo ExitSub

                    SyncLock m_DeltaProgressLock
                        If m_DeltaProgress IsNot Nothing Then
                            If m_DeltaProgress.DeltaRequest IsNot Nothing Then
                                m_DeltaProgress.DeltaRequest.ActivityCounter += 1
                            End If
                        End If
                    End SyncLock
                    If cCompress IsNot Nothing Then
                        ' The compressed target is allocated once at DataBlockSize and reused. It
                        ' inherits the block type plus CompressedData but without the end flags,
                        ' and carries header bytes only when it is buffer 1 of the sequence.
                        If TargetBuffer Is Nothing Then
                            'Initialize this with the blocktype of the incoming buffer
                            DestCompressBufferIdx = 0
                            TargetBuffer = New FileBuffer

                            TargetBuffer.Buffer = DorleTra.BufferManager.GetBuffer(DataBlockSize, True)

                            cCompress.SetOutputBuffer(TargetBuffer.Buffer, 0)

                            TargetBuffer.BlockType = WriteBuffer1.BlockType Or FileBuffer.SectionFlags.CompressedData
                            TargetBuffer.BlockType = TargetBuffer.BlockType And Not (FileBuffer.SectionFlags.EndOfFile Or FileBuffer.SectionFlags.EndOfStream)

                            If BufferSequence = 1 Then TargetBuffer.HeaderBytesInBuffer = WriteBuffer1.HeaderBytesInBuffer

                        End If
                        ' In this path NeedMoreData only changes through DeflateBuffer, so the
                        ' write loop ends when the compressor reports its input used up.
                        DestCompressBufferIdx += cCompress.DeflateBuffer(FirstWrite, NeedMoreData, TargetBuffer.DataInBuffer, SkipBytes)

                        ' For a stream-ending buffer, once input runs out the last compressed
                        ' target gets the end flags and SkipBytes is forced, so the final partial
                        ' output is still sent.
                        If FirstWrite Then
                            If NeedMoreData Then
                                If WriteBuffer Then TargetBuffer.BlockType = TargetBuffer.BlockType Or FileBuffer.SectionFlags.EndOfStream
                                If DataWasWritten Then
                                    TargetBuffer.BlockType = TargetBuffer.BlockType Or FileBuffer.SectionFlags.EndOfFile
                                    ResetDeltaBlockNumbers()
                                End If
                                SkipBytes = True
                            End If
                        End If
                    Else
                        ' Uncompressed data is cut into slices of at most DataBlockSize: 300,000
                        ' bytes with a 131,072-byte block give 131,072, 131,072 and 37,856.
                        BytesInTargetbuffer = WriteBuffer1.DataInBuffer - BytesProcessed
                        If BytesInTargetbuffer > DataBlockSize Then BytesInTargetbuffer = DataBlockSize

                        ' The first target copies the stream identity and block type without the
                        ' end flags; header bytes go only to buffer 1 of the sequence.
                        If TargetBuffer Is Nothing Then
                            TargetBuffer = New FileBuffer
                            TargetBuffer.Buffer = DorleTra.BufferManager.GetBuffer(BytesInTargetbuffer, True)
                            With TargetBuffer


                                .SignatureRecursionLevel = WriteBuffer1.SignatureRecursionLevel
                                .StreamId = WriteBuffer1.StreamId
                                .StreamName = WriteBuffer1.StreamName
                                .BlockType = WriteBuffer1.BlockType
                                .BufferOffset = 0
                                .BlockType = .BlockType And Not (FileBuffer.SectionFlags.EndOfFile Or FileBuffer.SectionFlags.EndOfStream)

                                If BufferSequence = 1 Then .HeaderBytesInBuffer = WriteBuffer1.HeaderBytesInBuffer Else .HeaderBytesInBuffer = 0
                            End With
                        Else
                            'The Buffer length is really data in block
                            'BufferOffset is reset when we load the buffer from the cache
                            TargetBuffer.HeaderBytesInBuffer = 0
                        End If

                        With TargetBuffer
                            ' Each slice's BlockOffset is the read buffer's source offset plus the
                            ' bytes already sliced.
                            .BlockOffset = WriteBuffer1.BlockOffset + BytesProcessed
                            .BytesProcessed = BytesInTargetbuffer
                            .DataInBuffer = BytesInTargetbuffer


                            ' An empty slice still goes out with a 4-byte placeholder array, so
                            ' the end flags of an empty stream reach the destinations.
                            If .DataInBuffer = 0 Then
                                DorleTra.BufferManager.ReleaseBuffer(.Buffer)
                                .Buffer = New Byte(3) {}
                            Else
                                'If the buffers match, then trimming the buffer could be problematic.
                                'Create a new buffer if:
                                If .Buffer Is Nothing OrElse
                                   .Buffer.Length < .DataInBuffer OrElse
                                   .Buffer.Length > .DataInBuffer - 65536 Then


                                    DorleTra.BufferManager.ReleaseBuffer(.Buffer)
                                    .Buffer = DorleTra.BufferManager.GetBuffer(.DataInBuffer, False)
                                End If
                                Array.Copy( _
                                   WriteBuffer1.Buffer, BytesProcessed, _
                                   .Buffer, 0, _
                                   .DataInBuffer)
                            End If

                            ' Reaching the end of WriteBuffer1 marks this slice as the last, and
                            ' only the last slice takes the EndOfStream and EndOfFile flags
                            ' captured earlier.
                            BytesProcessed += BytesInTargetbuffer
                            If BytesProcessed >= WriteBuffer1.DataInBuffer Then
                                NeedMoreData = True
                            End If
                            If NeedMoreData Then
                                If WriteBuffer Then .BlockType = .BlockType Or FileBuffer.SectionFlags.EndOfStream
                                If DataWasWritten Then
                                    .BlockType = .BlockType Or FileBuffer.SectionFlags.EndOfFile
                                    ResetDeltaBlockNumbers()
                                End If
                            End If
                        End With
                        ' Without compression every slice is sent at once.
                        SkipBytes = True
                    End If

                    If SkipBytes Then

                        ' The shared sequence number is stamped and advanced before the send, so
                        ' numbers stay consecutive across calls.
                        TargetBuffer.SequenceNumber = BufferSequence
                        BufferSequence += 1
                        RequestBufferReply(TargetBuffer)
                        If CancelAction Then GoTo ExitSub

                        ' If a write fails and m_TaskRequest.ex is set, all destinations are
                        ' cleared under m_LockCopyDests and the copy stops. Otherwise only the
                        ' failed destinations are split off and the UDP setting is reapplied.
                        If Not WriteToDestinations(TargetBuffer, True) Then
                            'copy failure
                            If m_TaskRequest.ex IsNot Nothing Then
                                'A fatal attach was executed during write -- trap early so SQL can succeed
                                m_LockCopyDests.WaitOne()
                                m_RemoteRequestIsBusy = False
                                m_CopyRemoteDests.Clear()
                                m_CopyLocalDest = Nothing
                                m_LockCopyDests.ReleaseMutex()
                                GoTo ExitSub
                            End If

                            SplitCopyRequest(m_SplitForStreams)
                            If NumberOfCopyDestinations = 0 Then GoTo ExitSub
                            SetUdpInRemoteCopyRequest()
                        End If
                        ' The sent buffer becomes the one to wait on before TargetBuffer is
                        ' touched again.
                        LastBufferWritten = TargetBuffer
                        BytesWritten += TargetBuffer.BytesProcessed

                        If cMELRADEX.cMELRADEXLog.LogIsActive Then _
                                cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("TotalBytesWritten={0:n0}",
                                                                     BytesWritten),
                                                       True)

                        ' A streaming buffer that does not end a stream is left with the
                        ' destinations and not waited on, so a new target is allocated next pass
                        ' and Finally does not release it.
                        If (LastBufferWritten.BlockType And FileBuffer.SectionFlags.Streaming) AndAlso
                          (LastBufferWritten.BlockType And FileBuffer.SectionFlags.EndOfStream) = 0 Then
                            TargetBuffer = Nothing
                            LastBufferWritten = Nothing
                        End If

                        ' More slices from the same input will overwrite TargetBuffer, so this
                        ' send must be confirmed first.
                        If Not NeedMoreData Then
                            If LastBufferWritten IsNot Nothing Then
                                If Not WaitForDestWrites(LastBufferWritten) Then
                                    If CancelAction Then GoTo ExitSub
                                    SplitCopyRequest(m_SplitForStreams)
                                    If NumberOfCopyDestinations = 0 Then GoTo ExitSub
                                    SetUdpInRemoteCopyRequest()
                                End If
                                LastBufferWritten = Nothing
                                If cCompress IsNot Nothing Then cCompress.SetOutputBuffer(TargetBuffer.Buffer, 0)

                            End If
                        End If
                    End If
                Loop While Not NeedMoreData

                ' Leaves after a to-EOF copy reaches EOF, or at a stream end when
                ' StopAtEndOfStream is set; otherwise the loop continues while bytes remain or
                ' ReadToEOF holds.
                If (ReadToEOF AndAlso SourceFileIO.EOF) OrElse
                    (StopAtEndOfStream AndAlso SourceFileIO.EndOfStream) Then
                    Exit Do
                End If

            Loop While ReadToEOF OrElse BytesLeftToCopy

            ' The last buffer is awaited before returning, so success is reported only after the
            ' final write has been handled.
            If LastBufferWritten IsNot Nothing Then
                If Not WaitForDestWrites(LastBufferWritten) Then
                    SplitCopyRequest(m_SplitForStreams)
                    If NumberOfCopyDestinations = 0 Then GoTo ExitSub
                    SetUdpInRemoteCopyRequest()
                End If
            End If

            FnRetVal = True

        Catch ex As Exception
            ' Exceptions are recorded on the task and the function returns False.
            CreateTaskException(ex)
        Finally
            ' Finally returns pooled arrays: WriteBuffer1's only when it is separate from
            ' ReadBuffer, and a streaming TargetBuffer's not at all.
            If cCompress IsNot Nothing Then
                cCompress.Dispose()
                cCompress = Nothing
            End If

            If WriteBuffer1 IsNot Nothing Then
                If WriteBuffer1 IsNot ReadBuffer Then
                    DorleTra.BufferManager.ReleaseBuffer(WriteBuffer1.Buffer)
                    WriteBuffer1 = Nothing
                End If
            End If

            If ReadBuffer IsNot Nothing Then
                DorleTra.BufferManager.ReleaseBuffer(ReadBuffer.Buffer)
                ReadBuffer = Nothing
            End If

            LastBufferWritten = Nothing

            If TargetBuffer IsNot Nothing Then
                If (TargetBuffer.BlockType And FileBuffer.SectionFlags.Streaming) = 0 Then
                    DorleTra.BufferManager.ReleaseBuffer(TargetBuffer.Buffer)
                    TargetBuffer = Nothing
                End If
            End If
            ' Pops the routine id pushed at entry on every path, including early exits.
            cMELRADEX.MELRADEX_RoutinePop(RoutineId)
        End Try

ExitSub:
        ' FnRetVal is True only when the copy loop and the final wait both completed.
        Return FnRetVal
    End Function

#End Region

#End Region

End Class
