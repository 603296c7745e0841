' Writes numbered blocks to an open file stream, inflating blocks flagged as compressed before
' they are written. Write accepts a block only when its sequence number is one more than the last
' accepted one. Plain input goes to WriteBlock in one pass; compressed input goes to a
' decompressor whose output buffer is drained in a loop, with each chunk throttled and then
' written. The decompressor and its pooled output buffer stay alive across calls until a block
' flagged as end of source finishes. Failures are caught into m_LastException and reported through
' the Boolean result.
Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Threading
Imports Ionic.Zlib
Imports Microsoft.Win32.SafeHandles
Imports Rebex.IO
Imports Rebex.Net
Imports Rebex.Security.Certificates
Imports JaldaVia
Imports DorleTra
Imports AltaNix
Imports MELRADEXComServiceSetLib
Imports PelneVex
Imports MELRADEXFileIOShared
Imports MELRADEXLicenseLib4
Imports RalveTec
Imports MELRADEXThrottleLib

Partial Friend Class FileIOItem
    Implements IDisposable

    'Routines for FileIOItem.

    Private ModuleName As String
    ''' <summary>
    ''' Target stream for the blocks; Write touches it directly only for a zero-length write on EFS
    ''' files at a segment end.
    ''' </summary>
    Private m_FileStream As Stream
    Private m_FilePathInfo As MELRADEXPathInfo
    ''' <summary>
    ''' Cleared at the start of each Write, so it and m_LastException describe only the most recent
    ''' call.
    ''' </summary>
    Private m_LastError As WinAPIs.APIErrors
    Private m_LastException As MELRADEXException
    ''' <summary>
    ''' Write accepts only SequenceNumber equal to this plus one, so while it is 0 the next block
    ''' must be 1.
    ''' </summary>
    Private m_lastWriteBlockSequenceNumber As Integer

    ''' <summary>
    ''' Created on the first compressed block and kept across calls, so one compressed stream split
    ''' over many blocks inflates as a whole; dropped when an end-of-source block completes.
    ''' </summary>
    Private m_CompressClass As MELRADEXCompress
    ''' <summary>
    ''' Pooled buffer receiving inflated output; its HeaderBytesInBuffer holds the header count
    ''' captured when the buffer was allocated.
    ''' </summary>
    Private m_DecompressedBuffer As FileBuffer
    Private disposedValue As Boolean

    ''' <summary>
    ''' Output buffer size for decompression; raised to at least 256 KB before the buffer is taken
    ''' from the pool.
    ''' </summary>
    Private m_DataBlockSize As Integer

    'DESIGN NOTE: The thread-safety model for this class is that a client app will call core
    '             methods from a single thread; sequentially processing data to and from a file.
    '             For this reason, no thread-safety is implemented here. With exception of Dispose,
    '             all non-shared public methods and properties should be called from a single thread.

#Region "Public Function - Write"
    ''' <summary>
    ''' Returns True only if the sequence check passes and every chunk is written. The byte counts
    ''' add up WriteBlock's figures over all chunks, so a failure part way through leaves partial
    ''' totals. The sequence number advances only on success, so a failed block can be presented
    ''' again with the same number.
    ''' </summary>
    Public Function Write(ByVal Buffer() As Byte, ByVal NumBytesToWrite As Integer, ByRef NumBytesWritten As Integer, ByRef DataBytesWritten As Integer,
                          ByVal BlockType As FileBuffer.sectDescFlags, ByVal SequenceNumber As Integer, ByVal HeaderBytesInBuffer As Integer, ByVal FlushStream As Boolean,
                          ByVal DestLimitBytesPerMS As Single, ByVal DestMachineUpper As String) As Boolean
        'Buffer presented to be written to file.
        'Returns NumBytesWritten as 0 if error or data sent to buffered reader...
        Const RoutineName As String = "Write"
        Dim MELRADEXRoutineId As Integer

        Dim Success As Boolean = False

        Try
            If String.IsNullOrEmpty(Me.TraceLogId) = False Then
                cMELRADEX.LogTaskId = Me.TraceLogId
            End If

            'Push so if logging is prevented, true push/pop count is still identified
            MELRADEXRoutineId = cMELRADEX.MELRADEX_RoutinePush(ModuleName & "." & RoutineName, MELRADEX_RoutineType.StandardLogThreshold)
            ' Reset first so an early exit reports zero bytes and no stale error.
            m_LastError = WinAPIs.APIErrors.OK
            m_LastException = Nothing
            NumBytesWritten = 0
            DataBytesWritten = 0

            ' A null buffer becomes empty so the Buffer.Length logging and the later buffer calls
            ' have an array to work with.
            If Buffer Is Nothing Then Buffer = {}
            '--------------------------------------------------------------------------------

            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Write called for FileIOItem.FileIOGuid={0}, IsDisposed={1}" & Environment.NewLine &
                                                     "NumBytesToWrite={2:n0}, BlockType={3}, SequenceNumber={4:n0}, HeaderBytesInBuffer={5:n0}, Buffer.Length={6:n0}",
                                                     Me.FileIOGuid, Me.IsDisposed, NumBytesToWrite, BlockType, SequenceNumber, HeaderBytesInBuffer, Buffer.Length) & Environment.NewLine &
                                                     "Path=" & m_FilePathInfo.FullPath,
                                       True, True)
                Dim LogString As String = "FileHandle "
                If Me.FileHandle Is Nothing Then
                    LogString &= "nothing"
                Else
                    LogString &= String.Format("IsClosed={0}, IsInvalid={1}",
                                               Me.FileHandle.IsClosed, Me.FileHandle.IsInvalid)
                End If
                cMELRADEX.cMELRADEXLog.InsertMsg(LogString, True, True)
            End If

            ' Example: with the last block at 4, only 5 is accepted; 4 or 6 records an
            ' assert-severity exception and nothing is written.
            If SequenceNumber <> m_lastWriteBlockSequenceNumber + 1 Then
                Dim Msg As String = String.Format("Buffer presented out of sequence. Passed={0:n0}, Last={1:n0}", SequenceNumber, m_lastWriteBlockSequenceNumber)
                If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(Msg, True, True)
                m_LastException = New MELRADEXException(cMELRADEX, Nothing, 0, Msg, MELRADEXCommon.EventSeverity.ErrorAssert, MELRADEXCommon.EventCategory.Filedata, "")
                Exit Try
            End If

            Dim compressSource As Boolean = ((BlockType And FileBuffer.sectDescFlags.sectcompressed) <> 0)
            Dim dataBuffer As Byte() = Buffer
            Dim sizeToBuffer As Integer = NumBytesToWrite
            Dim endBufferSequence As Boolean = True
            Dim bufferHasData As Boolean = True
            Dim sourceAtSegmentEnd As Boolean = ((BlockType And FileBuffer.sectDescFlags.sectInflatedSegmentPaddedFlag) <> 0)
            Dim sourceAtEOS As Boolean = ((BlockType And FileBuffer.sectDescFlags.sectInflatedSourceEOS) <> 0)
            ' The inflater is told to finish when either the segment padding flag or the
            ' end-of-source flag is set.
            Dim finishInflate As Boolean = (sourceAtSegmentEnd Or sourceAtEOS)

            If compressSource Then
                If m_CompressClass Is Nothing Then
                    'For uncompressed input, SegmentPaddingByteCount and DataBytesInCompressedSegment are both 0; 
                    'both known only when segment is inflated. DataBlockSize now set when first input buffer is decompressed.
                    'DataBlockSize must be a minimum of 256k in order for file streams to be written (min stream compresses into at least 94 bytes,
                    'and 256/94=2731). If MinCompressSegmentSize is > 94, this matters too.
                    m_CompressClass = New MELRADEXCompress
                    m_CompressClass.Initialize(CompressionMode.Decompress)
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("Allocating new MELRADEXCompress class", True, True)
                End If

                ' Example: a stored size of 65536 becomes 262144; the comment above gives why 256
                ' KB is the floor.
                If m_DataBlockSize < 1024 * 256 Then m_DataBlockSize = 1024 * 256

                If m_DecompressedBuffer Is Nothing Then
                    m_DecompressedBuffer = New FileBuffer()
                    m_DecompressedBuffer.Buffer = BufferManager.GetBuffer(m_DataBlockSize, False)
                    ' Set only when the buffer is allocated, so only the first block of a
                    ' compressed stream supplies the header count.
                    m_DecompressedBuffer.HeaderBytesInBuffer = HeaderBytesInBuffer
                    m_CompressClass.SetOutputBuffer(m_DecompressedBuffer.Buffer, 0)
                End If

                ' Output now comes from the decompressed buffer; both flags start False because
                ' InflateBuffer reports whether a chunk is ready and whether the input is used up.
                m_CompressClass.SetInputBuffer(Buffer, 0, NumBytesToWrite)
                dataBuffer = m_DecompressedBuffer.Buffer
                bufferHasData = False
                endBufferSequence = False

                ' Compression and boundary flags are stripped so written chunks are not marked
                ' compressed; the boundary flags are restored only on the last chunk.
                BlockType = BlockType And Not (FileBuffer.sectDescFlags.sectcompressed Or FileBuffer.sectDescFlags.sectInflatedSegmentPaddedFlag Or FileBuffer.sectDescFlags.sectInflatedSourceEOS)
            End If

            ' Plain input makes one pass because endBufferSequence starts True; compressed input
            ' loops until InflateBuffer reports the end of the sequence.
            Do
                If compressSource Then
                    Dim Ex As MELRADEXException = Nothing
                    ' InflateBuffer returns its results ByRef; an error comes back in Ex and is
                    ' rethrown to reach the Catch below.
                    m_CompressClass.InflateBuffer(finishInflate, endBufferSequence, sizeToBuffer, bufferHasData, Ex)
                    If Ex IsNot Nothing Then Throw Ex
                    cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("FinishInflate={0}, WriteBuffer={1}, SourceAtEOS={2}, SourceAtSegmentEnd={3}",
                                                         finishInflate, bufferHasData, sourceAtSegmentEnd, sourceAtEOS),
                                           True, True)

                    If bufferHasData Then
                        'When client header bytes are written, they are always first in the uncompressed file block.
                        'Therefore, all HeaderBytesInBuffer can be applied to each uncompressed block without ill effect.
                        HeaderBytesInBuffer = m_DecompressedBuffer.HeaderBytesInBuffer
                        ' Zeroed once taken, so the header count goes only to the first chunk of
                        ' the stream.
                        m_DecompressedBuffer.HeaderBytesInBuffer = 0

                        ' Boundary flags go back only on the final chunk of a finishing sequence,
                        ' so a reader sees each segment end or EOS once.
                        If finishInflate Then
                            If endBufferSequence Then
                                If sourceAtSegmentEnd Then BlockType = BlockType Or FileBuffer.sectDescFlags.sectInflatedSegmentPaddedFlag
                                If sourceAtEOS Then BlockType = BlockType Or FileBuffer.sectDescFlags.sectInflatedSourceEOS
                            End If
                        End If
                    End If
                End If

                'Write this buffer...
                Dim physicalBytesWritten As Integer = 0
                Dim dataBytesInBuffer As Integer = 0
                If bufferHasData Then
                    ' Throttling is applied per chunk, using that chunk's size.
                    ThrottleDestinationWrites(sizeToBuffer, DestLimitBytesPerMS, DestMachineUpper)
                    ' A failed WriteBlock leaves Success False.
                    If WriteBlock(dataBuffer, sizeToBuffer, physicalBytesWritten, dataBytesInBuffer, BlockType, HeaderBytesInBuffer, FlushStream) = False Then Exit Try
                    ' Later chunks from the same input carry no header bytes.
                    If compressSource Then HeaderBytesInBuffer = 0
                    NumBytesWritten += physicalBytesWritten
                    DataBytesWritten += dataBytesInBuffer
                    ' The output position is reset to 0 for the next inflate pass, so each chunk
                    ' must be written before inflating continues.
                    If compressSource Then m_CompressClass.SetOutputBuffer(m_DecompressedBuffer.Buffer, 0)
                End If
            Loop While Not endBufferSequence

            If Me.IsEFS Then
                If sourceAtSegmentEnd Then
                    Dim id(0) As Byte
                    ' A zero-byte write; no data reaches the file.
                    m_FileStream.Write(id, 0, 0)
                End If
            End If

            ' At end of source the decompressor is dropped and the buffer returned to the pool, so
            ' the next compressed stream starts fresh and supplies its own header count.
            If compressSource AndAlso sourceAtEOS Then
                m_CompressClass = Nothing
                BufferManager.ReleaseBuffer(m_DecompressedBuffer.Buffer)
                m_DecompressedBuffer = Nothing
            End If

            m_lastWriteBlockSequenceNumber += 1
            Success = True

        Catch ace As Microsoft.WindowsAzure.Storage.StorageException
            ' After Dispose, exceptions are swallowed without being recorded; Azure storage errors
            ' also get storage details added.
            If Not Me.disposedValue Then
                MELRADEX_AssertErrAttach(ace, "", "")
                m_LastException = cMELRADEX.MELRADEXErr_LastException
                AddAzureStorageExceptionData(ace, m_LastException)
            End If

        Catch ex As Exception
            If Not Me.disposedValue Then
                MELRADEX_AssertErrAttach(ex, "", "")
                m_LastException = cMELRADEX.MELRADEXErr_LastException
            End If

        Finally
            ' Totals are logged on every path, including partial writes.
            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("NumBytesWritten={0:n0}, DataBytesWritten={1:n0}", NumBytesWritten, DataBytesWritten), True, True)
            End If

            ' Being in Finally, the pop always pairs with the push made above.
            cMELRADEX.MELRADEX_RoutinePop(MELRADEXRoutineId)

        End Try

        Return Success
    End Function

#End Region

End Class
