Imports System.IO
Imports System.Runtime.InteropServices
Imports Microsoft.Win32.SafeHandles
Imports PelneVex.WinAPIs

''' <summary>
''' A file opened with backup semantics, as a Stream of its backup data (the format of Windows'
''' BackupRead and BackupWrite: for each stream a WIN32_STREAM_ID header, the stream's name, then
''' its data), used by FileIOItem and FileTask.
''' Reading goes stream by stream: a read never passes the end of the current stream, the first
''' read of a stream returns its header (HeaderBytesInLastBuffer), and positions count within the
''' current stream's data. Seeks move within the current stream (BackupSeek); going back means
''' reading the file again up to the stream (RepositionToStream). Writing hands the data, headers
''' included, to BackupWrite. The handle stays the caller's.
''' </summary>
Friend Class MELRADEXBackupStream
    Inherits Stream

    Private Const ModuleName As String = "MELRADEXBackupStream"
    ''' <summary>The fixed part of WIN32_STREAM_ID; the stream's name follows it.</summary>
    Private Const StreamIdHeaderSize As Integer = 20

    Private m_FileHandle As SafeFileHandle
    Private m_Context As IntPtr = IntPtr.Zero
    Private m_Access As FileAccess
    Private m_ProcessSecurity As Boolean
    Private m_UseNonBufferedIO As Boolean
    Private m_WriteThrough As Boolean
    Private m_IsEFS As Boolean
    Private m_IsRestoreCopyAction As Boolean
    Private m_TraceLogId As String
    Private m_LastError As APIErrors = APIErrors.ERROR_SUCCESS
    Private m_ReparsePointFound As Boolean

    ''' <summary>The file's streams, as the open found them (read access only).</summary>
    Private ReadOnly m_Headers As New List(Of FileStreamHeader)
    ''' <summary>The stream that reads continue (an index into m_Headers).</summary>
    Private m_StreamIdx As Integer
    ''' <summary>The header bytes of the current stream already read.</summary>
    Private m_HeaderBytesRead As Integer
    ''' <summary>The data bytes of the current stream already read or skipped.</summary>
    Private m_StreamPosition As Long
    Private m_HeaderBytesInLastBuffer As Integer
    Private m_BytesWritten As Long
    Private m_Disposed As Boolean

    Public Sub New(ByVal FileHandle As SafeFileHandle,
                   ByVal UseNonBufferedIO As Boolean,
                   ByVal CopySecurity As Boolean,
                   ByVal BackupSecurity As Boolean,
                   ByVal RestoreSecurity As Boolean,
                   ByVal WriteThrough As Boolean,
                   ByVal IsEFS As Boolean,
                   ByVal Access As FileAccess,
                   ByVal TraceLogId As String,
                   ByVal IsRestoreCopyAction As Boolean)
        Dim RoutineId As Integer

        Try
            If Not String.IsNullOrEmpty(TraceLogId) Then cMELRADEX.LogTaskId = TraceLogId
            RoutineId = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".New")

            m_FileHandle = FileHandle
            m_UseNonBufferedIO = UseNonBufferedIO
            ' BackupRead returns, and BackupWrite applies, the security streams only when asked.
            m_ProcessSecurity = CopySecurity OrElse BackupSecurity OrElse RestoreSecurity
            m_WriteThrough = WriteThrough
            m_IsEFS = IsEFS
            m_Access = Access
            m_TraceLogId = TraceLogId
            m_IsRestoreCopyAction = IsRestoreCopyAction

            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Access={0}, ProcessSecurity={1}, UseNonBufferedIO={2}, WriteThrough={3}, IsEFS={4}, IsRestoreCopyAction={5}",
                                                               Access, m_ProcessSecurity, UseNonBufferedIO, WriteThrough, IsEFS, IsRestoreCopyAction), True, True)
            End If

            If (Access And FileAccess.Read) <> 0 Then OpenFile()

        Finally
            cMELRADEX.MELRADEX_RoutinePop(RoutineId)
        End Try
    End Sub

#Region "What the open found"

    ''' <summary>
    ''' Reads the file's stream headers, skipping each stream's data, then goes back to the start
    ''' of the file. On an error the stream list is left empty and LastError tells why.
    ''' </summary>
    Public Function OpenFile() As Boolean
        Dim RoutineId As Integer
        Dim Success As Boolean = False

        Try
            RoutineId = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".OpenFile")
            m_Headers.Clear()
            m_LastError = APIErrors.ERROR_SUCCESS
            m_ReparsePointFound = False

            Dim Offset As Long = 0
            Dim HeaderBuffer(StreamIdHeaderSize - 1) As Byte
            Do
                Dim BytesRead As Integer = BackupReadRaw(HeaderBuffer, 0, StreamIdHeaderSize)
                If BytesRead = 0 Then Exit Do
                If BytesRead <> StreamIdHeaderSize Then
                    m_LastError = APIErrors.ERROR_INVALID_DATA
                    Exit Try
                End If

                Dim StreamId As New WIN32_STREAM_ID
                StreamId.dwStreamId = CType(BitConverter.ToInt32(HeaderBuffer, 0), StreamIds)
                StreamId.dwStreamAttributes = CType(BitConverter.ToInt32(HeaderBuffer, 4), StreamAttributes)
                StreamId.Size = BitConverter.ToInt64(HeaderBuffer, 8)
                StreamId.dwStreamNameSize = BitConverter.ToInt32(HeaderBuffer, 16)

                Dim Header As New FileStreamHeader(StreamId)
                Header.StreamName = String.Empty
                If StreamId.dwStreamNameSize > 0 Then
                    Dim NameBuffer(StreamId.dwStreamNameSize - 1) As Byte
                    If BackupReadRaw(NameBuffer, 0, NameBuffer.Length) <> NameBuffer.Length Then
                        m_LastError = APIErrors.ERROR_INVALID_DATA
                        Exit Try
                    End If
                    Header.StreamName = System.Text.Encoding.Unicode.GetString(NameBuffer)
                End If
                Header.StreamOffset = Offset
                Header.IsDataStream = (StreamId.dwStreamId = StreamIds.BACKUP_DATA)
                Header.ProcessStream = True
                Header.StreamDescription = StreamId.dwStreamId.ToString
                If StreamId.dwStreamId = StreamIds.BACKUP_REPARSE_DATA Then m_ReparsePointFound = True
                m_Headers.Add(Header)
                If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(Header.ToString, True, True)

                If Header.Size > 0 AndAlso BackupSeekRaw(Header.Size) <> Header.Size Then
                    m_LastError = APIErrors.ERROR_INVALID_DATA
                    Exit Try
                End If
                Offset += StreamIdHeaderSize + Header.StreamNameLength + Header.Size
            Loop

            Success = True

        Catch ex As Exception
            If m_LastError = APIErrors.ERROR_SUCCESS Then m_LastError = APIErrors.ERROR_INVALID_FUNCTION
            MELRADEX_AssertErrAttach(ex)

        Finally
            If Not Success Then m_Headers.Clear()
            ' Back to the first stream, for the reads that follow.
            Restart()
            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("NumberOfStreams={0:n0}, Length={1:n0}, HasNonDataStreams={2}, ReparsePointFound={3}, LastError={4}",
                                                               m_Headers.Count, Length, HasNonDataStreams, m_ReparsePointFound, m_LastError), True, True)
            End If
            cMELRADEX.MELRADEX_RoutinePop(RoutineId)
        End Try

        Return Success
    End Function

    Public ReadOnly Property NumberOfStreams As Integer
        Get
            Return m_Headers.Count
        End Get
    End Property

    ''' <summary>True when the file has a stream besides its data (security, alternate data, reparse data, ...).</summary>
    Public ReadOnly Property HasNonDataStreams As Boolean
        Get
            Return m_Headers.Any(Function(h) h.StreamId <> StreamIds.BACKUP_DATA)
        End Get
    End Property

    Public ReadOnly Property ReparsePointFound As Boolean
        Get
            Return m_ReparsePointFound
        End Get
    End Property

    Public ReadOnly Property LastError As APIErrors
        Get
            Return m_LastError
        End Get
    End Property

#End Region

#Region "The current stream"

    Private ReadOnly Property CurrentHeader As FileStreamHeader
        Get
            If m_StreamIdx < 0 OrElse m_StreamIdx >= m_Headers.Count Then Return Nothing
            Return m_Headers(m_StreamIdx)
        End Get
    End Property

    Private Shared Function HeaderLength(Header As FileStreamHeader) As Integer
        Return StreamIdHeaderSize + Header.StreamNameLength
    End Function

    ''' <summary>The stream whose header is read next: the current one until its header is read, then the one after it.</summary>
    Private ReadOnly Property NextHeader As FileStreamHeader
        Get
            Dim Idx As Integer = m_StreamIdx
            If CurrentHeader IsNot Nothing AndAlso m_HeaderBytesRead >= HeaderLength(CurrentHeader) Then Idx += 1
            If Idx < 0 OrElse Idx >= m_Headers.Count Then Return Nothing
            Return m_Headers(Idx)
        End Get
    End Property

    Public ReadOnly Property StreamId As Integer
        Get
            If CurrentHeader Is Nothing Then Return 0
            Return CurrentHeader.StreamId
        End Get
    End Property

    Public ReadOnly Property StreamName As String
        Get
            If CurrentHeader Is Nothing Then Return String.Empty
            Return CurrentHeader.StreamName
        End Get
    End Property

    Public ReadOnly Property CurrentStreamPosition As Long
        Get
            Return m_StreamPosition
        End Get
    End Property

    Public ReadOnly Property CurrentStreamSize As Long
        Get
            If CurrentHeader Is Nothing Then Return 0
            Return CurrentHeader.Size
        End Get
    End Property

    Public ReadOnly Property NextStreamLength As Long
        Get
            If NextHeader Is Nothing Then Return 0
            Return NextHeader.Size
        End Get
    End Property

    Public ReadOnly Property NextStreamHeaderLength As Integer
        Get
            If NextHeader Is Nothing Then Return 0
            Return HeaderLength(NextHeader)
        End Get
    End Property

    Public ReadOnly Property HeaderBytesInLastBuffer As Integer
        Get
            Return m_HeaderBytesInLastBuffer
        End Get
    End Property

    ''' <summary>True when the current stream has been read to its end (and after the last stream).</summary>
    Public ReadOnly Property EndOfStream As Boolean
        Get
            If CurrentHeader Is Nothing Then Return True
            Return m_HeaderBytesRead >= HeaderLength(CurrentHeader) AndAlso m_StreamPosition >= CurrentHeader.Size
        End Get
    End Property

    ''' <summary>Skips what is left of the current stream, so that the next read begins the next stream.</summary>
    Public Function SkipToNextStream() As Boolean
        Dim RoutineId As Integer
        Try
            RoutineId = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".SkipToNextStream")
            If CurrentHeader Is Nothing Then Return False
            SkipHeader()
            Dim Remaining As Long = CurrentHeader.Size - m_StreamPosition
            If Remaining > 0 Then m_StreamPosition += BackupSeekRaw(Remaining)
            If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Skipped to the end of stream {0:n0} of {1:n0}: {2}", m_StreamIdx + 1, m_Headers.Count, CurrentHeader.StreamDescription), True, True)
            Return EndOfStream
        Finally
            cMELRADEX.MELRADEX_RoutinePop(RoutineId)
        End Try
    End Function

    ''' <summary>
    ''' Goes back to the start of the named stream by reading the file again from its beginning.
    ''' With SkipHeader the stream's header is passed too, so that the next read returns its data;
    ''' otherwise the next read begins with the header.
    ''' </summary>
    Public Sub RepositionToStream(ByVal StreamId As Integer, ByVal StreamName As String, ByVal SkipHeader As Boolean)
        Dim RoutineId As Integer
        Try
            RoutineId = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".RepositionToStream")
            If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("StreamId={0}, StreamName={1}, SkipHeader={2}", StreamId, StreamName, SkipHeader), True, True)

            Restart()
            Do While CurrentHeader IsNot Nothing
                If CurrentHeader.StreamId = StreamId AndAlso String.Equals(If(CurrentHeader.StreamName, ""), If(StreamName, ""), StringComparison.OrdinalIgnoreCase) Then
                    If SkipHeader Then Me.SkipHeader()
                    Return
                End If
                SkipToNextStream()
                NextStream()
            Loop

            m_LastError = APIErrors.ERROR_FILE_NOT_FOUND
            Throw New MELRADEXException(cMELRADEX, Nothing, -CInt(m_LastError), String.Format("Stream {0} {1} not found in the backup data.", StreamId, StreamName),
                                        MELRADEXCommon.EventSeverity.Error, MELRADEXCommon.EventCategory.FileIO)
        Finally
            cMELRADEX.MELRADEX_RoutinePop(RoutineId)
        End Try
    End Sub

    ''' <summary>Reads the rest of the current stream's header (its bytes are not returned).</summary>
    Private Sub SkipHeader()
        Dim HeaderLeft As Integer = HeaderLength(CurrentHeader) - m_HeaderBytesRead
        If HeaderLeft <= 0 Then Return
        Dim Scratch(HeaderLeft - 1) As Byte
        m_HeaderBytesRead += BackupReadRaw(Scratch, 0, HeaderLeft)
    End Sub

    Private Sub NextStream()
        m_StreamIdx += 1
        m_HeaderBytesRead = 0
        m_StreamPosition = 0
    End Sub

    ''' <summary>Ends the current BackupRead pass and starts a new one at the first stream.</summary>
    Private Sub Restart()
        EndContext()
        Dim NewPosition As Long
        If Not SetFilePointerEx(m_FileHandle, 0, NewPosition, SeekOrigin.Begin) Then
            m_LastError = CType(Marshal.GetLastWin32Error(), APIErrors)
        End If
        m_StreamIdx = 0
        m_HeaderBytesRead = 0
        m_StreamPosition = 0
        m_HeaderBytesInLastBuffer = 0
    End Sub

    ''' <summary>Frees the context that BackupRead or BackupWrite keeps between calls.</summary>
    Private Sub EndContext()
        If m_Context = IntPtr.Zero OrElse m_FileHandle Is Nothing OrElse m_FileHandle.IsClosed Then
            m_Context = IntPtr.Zero
            Return
        End If
        Dim Count As Integer
        If (m_Access And FileAccess.Read) <> 0 Then
            BackupRead(m_FileHandle, IntPtr.Zero, 0, Count, True, m_ProcessSecurity, m_Context)
        Else
            BackupWrite(m_FileHandle, IntPtr.Zero, 0, Count, True, m_ProcessSecurity, m_Context)
        End If
        m_Context = IntPtr.Zero
    End Sub

#End Region

#Region "Windows' calls"

    Private Function BackupReadRaw(Buffer As Byte(), Offset As Integer, Count As Integer) As Integer
        Dim BytesRead As Integer = 0
        If Count <= 0 Then Return 0
        Dim Pin As GCHandle = GCHandle.Alloc(Buffer, GCHandleType.Pinned)
        Try
            If Not BackupRead(m_FileHandle, Pin.AddrOfPinnedObject() + Offset, Count, BytesRead, False, m_ProcessSecurity, m_Context) Then
                ThrowLastError("BackupRead")
            End If
        Finally
            Pin.Free()
        End Try
        Return BytesRead
    End Function

    ''' <summary>Skips Count bytes of the current stream's data; returns the bytes skipped.</summary>
    Private Function BackupSeekRaw(Count As Long) As Long
        Dim Low As UInteger, High As UInteger
        If Not BackupSeek(m_FileHandle, CUInt(Count And &HFFFFFFFFL), CUInt(Count >> 32), Low, High, m_Context) Then
            ' A seek that stops at the end of the stream reports what it skipped; other failures are errors.
            Dim Err As Integer = Marshal.GetLastWin32Error()
            If Low = 0 AndAlso High = 0 Then ThrowLastError("BackupSeek", Err)
        End If
        Return (CLng(High) << 32) Or CLng(Low)
    End Function

    Private Sub ThrowLastError(ApiName As String, Optional Err As Integer = 0)
        If Err = 0 Then Err = Marshal.GetLastWin32Error()
        m_LastError = CType(Err, APIErrors)
        Throw New MELRADEXException(cMELRADEX, Nothing, -Err, String.Format("{0} failed. Error={1} {2}", ApiName, Err, MELRADEXCommon.DecodeAPIError(Err)),
                                    MELRADEXCommon.EventSeverity.Error, MELRADEXCommon.EventCategory.FileIO)
    End Sub

#End Region

#Region "Stream"

    Public Overrides ReadOnly Property CanRead As Boolean
        Get
            Return Not m_Disposed AndAlso (m_Access And FileAccess.Read) <> 0
        End Get
    End Property

    Public Overrides ReadOnly Property CanSeek As Boolean
        Get
            Return CanRead
        End Get
    End Property

    Public Overrides ReadOnly Property CanWrite As Boolean
        Get
            Return Not m_Disposed AndAlso (m_Access And FileAccess.Write) <> 0
        End Get
    End Property

    ''' <summary>Reading: the length of the backup data (all streams with their headers). Writing: the bytes written.</summary>
    Public Overrides ReadOnly Property Length As Long
        Get
            If CanWrite AndAlso Not CanRead Then Return m_BytesWritten
            Return m_Headers.Sum(Function(h) CLng(HeaderLength(h)) + h.Size)
        End Get
    End Property

    ''' <summary>Reading: the position in the current stream's data. Writing: the bytes written.</summary>
    Public Overrides Property Position As Long
        Get
            If CanWrite AndAlso Not CanRead Then Return m_BytesWritten
            Return m_StreamPosition
        End Get
        Set(value As Long)
            Seek(value, SeekOrigin.Begin)
        End Set
    End Property

    ''' <summary>Reads from the current stream, its header first; a read ends at the end of the stream.</summary>
    Public Overrides Function Read(buffer() As Byte, offset As Integer, count As Integer) As Integer
        Dim BytesRead As Integer = 0

        m_HeaderBytesInLastBuffer = 0
        If count <= 0 OrElse CurrentHeader Is Nothing Then Return 0

        ' A stream read to its end: go on with the next one.
        If EndOfStream Then
            NextStream()
            If CurrentHeader Is Nothing Then Return 0
        End If

        Dim HeaderLeft As Integer = HeaderLength(CurrentHeader) - m_HeaderBytesRead
        If HeaderLeft > 0 Then
            Dim HeaderBytes As Integer = BackupReadRaw(buffer, offset, Math.Min(count, HeaderLeft))
            m_HeaderBytesRead += HeaderBytes
            m_HeaderBytesInLastBuffer = HeaderBytes
            BytesRead += HeaderBytes
        End If

        If m_HeaderBytesRead >= HeaderLength(CurrentHeader) Then
            Dim DataBytes As Long = Math.Min(CLng(count - BytesRead), CurrentHeader.Size - m_StreamPosition)
            If DataBytes > 0 Then
                Dim DataRead As Integer = BackupReadRaw(buffer, offset + BytesRead, CInt(DataBytes))
                m_StreamPosition += DataRead
                BytesRead += DataRead
            End If
        End If

        Return BytesRead
    End Function

    ''' <summary>Moves within the current stream's data (back to its start by reading the file again).</summary>
    Public Overrides Function Seek(offset As Long, origin As SeekOrigin) As Long
        If Not CanSeek Then Throw New NotSupportedException()
        If CurrentHeader Is Nothing Then Return 0

        Dim Target As Long
        Select Case origin
            Case SeekOrigin.Begin : Target = offset
            Case SeekOrigin.Current : Target = m_StreamPosition + offset
            Case Else : Target = CurrentHeader.Size + offset
        End Select
        If Target < 0 OrElse Target > CurrentHeader.Size Then Throw New ArgumentOutOfRangeException(NameOf(offset))

        If Target < m_StreamPosition Then
            RepositionToStream(CurrentHeader.StreamId, CurrentHeader.StreamName, True)
        End If
        SkipHeader()
        If Target > m_StreamPosition Then m_StreamPosition += BackupSeekRaw(Target - m_StreamPosition)
        Return m_StreamPosition
    End Function

    ''' <summary>Hands the backup data (headers included) to BackupWrite.</summary>
    Public Overrides Sub Write(buffer() As Byte, offset As Integer, count As Integer)
        If Not CanWrite Then Throw New NotSupportedException()
        If count <= 0 Then Return
        Dim Written As Integer
        Dim Pin As GCHandle = GCHandle.Alloc(buffer, GCHandleType.Pinned)
        Try
            If Not BackupWrite(m_FileHandle, Pin.AddrOfPinnedObject() + offset, count, Written, False, m_ProcessSecurity, m_Context) Then
                ThrowLastError("BackupWrite")
            End If
        Finally
            Pin.Free()
        End Try
        m_BytesWritten += Written
        If m_WriteThrough Then FlushFileBuffers(m_FileHandle)
    End Sub

    ''' <summary>BackupWrite writes through to the file; there is nothing to flush.</summary>
    Public Overrides Sub Flush()
    End Sub

    Public Overrides Sub SetLength(value As Long)
        Throw New NotSupportedException()
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        If Not m_Disposed Then
            Try
                EndContext()
            Catch ex As Exception
                MELRADEX_AssertErrAttach(ex)
            End Try
            m_Disposed = True
        End If
        MyBase.Dispose(disposing)
    End Sub

#End Region

End Class
