' Exposes a Windows EFS raw-encrypted file as a forward-only Stream, reading or writing its raw
' encrypted form through OpenEncryptedFileRaw, ReadEncryptedFileRaw, WriteEncryptedFileRaw and
' CloseEncryptedFileRaw. Those raw calls push data through callbacks, so the first Read or Write
' queues a thread-pool worker that runs the raw call, while the caller's thread drains or fills
' each callback buffer. Two manual-reset events pass control back and forth: the callback
' publishes a buffer and signals m_EFSReturned, then blocks on m_ReturnToEFS until Read or Write
' has consumed or filled it. OpenFile must run first, and Dispose ends a write, waits for the
' worker, closes the context and frees the events.
Imports System.Runtime.InteropServices
Imports System.Threading
Imports JaldaVia
Imports DorleTra
Imports MELRADEXCommonSource
Imports MELRADEXComServiceSetLib
Imports PelneVex.MELRADEXEnums
Imports PelneVex.WinAPIs
Imports MELRADEXFileIOShared

Public Class SPIEFSStream
    Inherits System.IO.Stream
    Private Const ModuleName As String = "SPIEFSStream"

    ' Constants used for open encrypted files
    <Flags()>
    Public Enum EFSOpenFlags
        ''' <summary>
        ''' Bit values that can be combined with Or, as the Flags attribute allows; OpenFile itself
        ''' passes the EFS_TYPEFLAG constants instead.
        ''' </summary>
        CREATE_FOR_IMPORT = &H1
        CREATE_FOR_DIR = &H2
        OVERWRITE_HIDDEN = &H4
        EFSRPC_SECURE_ONLY = &H8
    End Enum
    ''' <summary>
    ''' Holds the access requested in OpenFile; CanRead and CanWrite test its bits, so they report
    ''' the request even when the open failed.
    ''' </summary>
    Private m_AccessType As AccessFlags = 0
    ''' <summary>
    ''' Context returned by OpenEncryptedFileRaw; it is passed to the worker's raw read or write
    ''' call and released only by Dispose.
    ''' </summary>
    Private m_pvEFSContext As IntPtr = System.IntPtr.Zero
    Private m_CallbackContext As IntPtr = System.IntPtr.Zero
    ''' <summary>
    ''' Holds the buffer and length from the latest callback. On read, the length is the data EFS
    ''' supplied; on write, it starts as the buffer's capacity and is overwritten with the bytes
    ''' actually filled before the buffer goes back.
    ''' </summary>
    Private m_EFSBuffer As IntPtr = System.IntPtr.Zero
    Private m_EFSBufferLength As Integer = 0
    ''' <summary>
    ''' Cursor into m_EFSBuffer and the bytes left past it. On write, m_NextEFSByte is set to
    ''' Nothing (IntPtr.Zero) once the buffer is full, which tells the next loop pass or Write call
    ''' to hand it back.
    ''' </summary>
    Private m_NextEFSByte As IntPtr = System.IntPtr.Zero
    Private m_EFSBytesRemaining As Integer = 0
    ''' <summary>
    ''' Set by Read on a zero-length callback, or by the write worker once WriteEncryptedFileRaw
    ''' returns; Dispose checks it to skip the final empty Write.
    ''' </summary>
    Private m_EOF As Boolean = False
    ''' <summary>
    ''' Stays False until the caller's first wait for a callback; while it is False no buffer is
    ''' held, so the wait begins without setting m_ReturnToEFS.
    ''' </summary>
    Private m_IOStarted As Boolean = False
    ''' <summary>
    ''' Counts the bytes moved so far; it serves as Position, and as Length for writable streams.
    ''' </summary>
    Private m_CurFilePosition As Long = 0
    ' Contains the last value of DataLength when EFS called my callback. 
    Private m_LastWriteDataLength As Integer = 0

    ' Thread communications: objects used to coordinate reading and writing data
    Private m_EFSReturned As New ManualResetEvent(False)
    ''' <summary>
    ''' Each side resets the event it waited on right after waking, so each Set carries one handoff.
    ''' </summary>
    Private m_ReturnToEFS As New ManualResetEvent(False)
    Private m_EFSIOExited As New ManualResetEvent(True)
    ''' <summary>
    ''' Set when a wait on the matching event expires; Dispose then hands that event to
    ''' DisposeWaitHandleIfSignaled rather than disposing it outright, because the other thread may
    ''' still be blocked on it.
    ''' </summary>
    Private m_EFSReturnedTimeout As Boolean
    Private m_ReturnToEFSTimeout As Boolean
    Private m_EFSIOExitedTimeout As Boolean

    ''' <summary>
    ''' The caller's log task id, copied onto the worker and callback threads so their log entries
    ''' are grouped with the caller's.
    ''' </summary>
    Private m_LogId As String = ""
    ''' <summary>
    ''' Error raised on the callback thread; Read and Write rethrow it after a handoff, since the
    ''' worker cannot throw to the caller.
    ''' </summary>
    Private m_Exception As MELRADEXException = Nothing

#Region "Stream Methods"
    Public Overrides ReadOnly Property CanRead() As Boolean
        Get
            ' The And of the enum gives a non-zero value when the bit is set, and that value
            ' converts to True.
            CanRead = (m_AccessType And AccessFlags.GENERIC_READ)
        End Get
    End Property

    Public Overrides ReadOnly Property CanSeek() As Boolean
        Get
            CanSeek = False
        End Get
    End Property

    Public Overrides ReadOnly Property CanWrite() As Boolean
        Get
            CanWrite = (m_AccessType And AccessFlags.GENERIC_WRITE)
        End Get
    End Property

    ''' <summary>
    ''' Nothing to flush: Write itself hands filled buffers to EFS, and the last one goes only
    ''' through a zero-count Write or Dispose.
    ''' </summary>
    Public Overrides Sub Flush()
    End Sub

    Public Overrides ReadOnly Property Length() As Long
        Get
            ' Only a writer knows a size, the count of bytes written so far; a reader reports 0.
            If CanWrite Then
                Return m_CurFilePosition
            Else
                Return 0
            End If
        End Get
    End Property

    Public Overrides Property Position() As Long
        Get
            Return m_CurFilePosition
        End Get
        Set(ByVal value As Long)
            Throw New NotSupportedException("Seeking not supported for EFS files.")
        End Set
    End Property

    Public ReadOnly Property EOF() As Boolean
        Get
            Return m_EOF
        End Get
    End Property

    ''' <summary>
    ''' Stores the requested access and opens the raw context. If GENERIC_READ is set, the file is
    ''' opened for read even when write is also asked; otherwise it is created for write. The Win32
    ''' code is returned rather than thrown; an exception clears the context and is rethrown.
    ''' </summary>
    Public Function OpenFile(ByVal FilePath As MELRADEXPathInfo, ByVal DesiredAccess As AccessFlags) As APIErrors
        Dim RetCode As APIErrors = APIErrors.ERROR_ACCESS_DENIED
        Dim Index As Integer

        Try
            Index = cMELRADEX.MELRADEX_RoutinePush(Module_:="SPIEFSStream.EFSOpenFile", Type:=LogAttr.NoTrace Or LogAttr.NoLogTaskId)

            m_AccessType = DesiredAccess
            If DesiredAccess And AccessFlags.GENERIC_READ Then
                RetCode = OpenEncryptedFileRaw(FilePath.InternalPath(), EFS_TYPEFLAG_OPEN_FOR_READ, m_pvEFSContext)
            Else
                RetCode = OpenEncryptedFileRaw(FilePath.InternalPath(), EFS_TYPEFLAG_CREATE_FOR_WRITE, m_pvEFSContext)
            End If

            If cMELRADEX.cMELRADEXLog.LogIsActive Then _
                cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("OpenEncryptedFileRaw completed with error code:{0:x}", RetCode), True, True)
        Catch ex As Exception
            ' Reset Return code
            RetCode = APIErrors.ERROR_ACCESS_DENIED
            m_pvEFSContext = System.IntPtr.Zero
            MELRADEX_AssertErrAttach(ex)
            Throw
        Finally
            OpenFile = RetCode
            cMELRADEX.MELRADEX_RoutinePop(Index)
        End Try
    End Function


    ''' <summary>
    ''' Pulls bytes from the buffers EFS hands to EFSReadCallback until count bytes are copied or
    ''' the end is reached, and returns the number copied. A buffer can be drained across several
    ''' calls; only when it is used up is the callback released to fetch the next one.
    ''' </summary>
    Public Overrides Function Read(ByVal buffer() As Byte, ByVal offset As Integer, ByVal count As Integer) As Integer
        Dim Index As Integer
        Dim Length As Integer = 0
        Dim Chunk As Integer
        Dim TmpOffset = offset

        Try
            Index = cMELRADEX.MELRADEX_RoutinePush("SPIEFSStream.Read")

            m_LogId = cMELRADEX.LogTaskId

            If Not m_IOStarted Then
                ' The worker is queued only on the first call; m_IOStarted is set further down,
                ' before the first wait, so later calls don't queue another.
                System.Threading.ThreadPool.QueueUserWorkItem(AddressOf EFSReadFile)
            End If

            Dim Remaining As Integer = count
            ' With count 0 the loop still runs once, so a call made when no buffer is cached waits
            ' for one before returning 0.
            Do
                If m_EFSBytesRemaining = 0 Then
                    If m_EOF Then
                        Exit Do
                    Else
                        ' On the first pass no buffer is held, so there is nothing to release;
                        ' later passes must release the blocked callback before EFS can deliver
                        ' more.
                        If Not m_IOStarted Then
                            m_IOStarted = True
                        Else
                            ' Notify EFS callback to return data
                            m_ReturnToEFS.Set()
                        End If

                        ' Wait for EFS to return data
                        Dim Timeout As TimeSpan = TimeSpan.FromSeconds(60)
                        If Not m_EFSReturned.WaitOne(Timeout) Then
                            m_EFSReturnedTimeout = True
                            Throw New MELRADEXException(cMELRADEX, Desc:=String.Format(MELRADEX_Msg(5822), Timeout.TotalSeconds))
                        End If
                        ' Reset before the shared fields are read, so the next wait blocks until
                        ' the callback signals again.
                        m_EFSReturned.Reset()
                        ' A timeout or error recorded on the callback thread is surfaced here
                        ' instead of copying stale data.
                        If m_Exception IsNot Nothing Then
                            MELRADEX_AssertErrAttach(m_Exception)
                            Throw m_Exception
                        End If

                        ' We now have Data available from EFS.
                        m_NextEFSByte = m_EFSBuffer
                        m_EFSBytesRemaining = m_EFSBufferLength

                        ' EFSReadCallback signals a zero length without waiting, and that is taken
                        ' as end of data; later Read calls return 0 at once.
                        If m_EFSBufferLength = 0 Then
                            If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("Setting Read EOF", True, True)
                            m_EOF = True
                            Exit Do
                        End If
                    End If
                End If

                ' Example: with 4096 bytes left in the EFS buffer and 1000 requested, Chunk is
                ' 1000 and 3096 remain for the next Read, while the callback stays blocked.
                Chunk = m_EFSBytesRemaining
                If Chunk > Remaining Then Chunk = Remaining
                Marshal.Copy(m_NextEFSByte, buffer, TmpOffset, Chunk)
                m_NextEFSByte += Chunk
                TmpOffset += Chunk
                m_EFSBytesRemaining -= Chunk
                Length += Chunk
                Remaining -= Chunk
                m_CurFilePosition += Chunk
            Loop While (Remaining)
        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex)
            Throw
        Finally
            Read = Length
            cMELRADEX.MELRADEX_RoutinePop(Index)
        End Try
    End Function

    ''' <summary>
    ''' Raw EFS data is produced and consumed strictly in order, so neither seeking nor resizing is
    ''' offered.
    ''' </summary>
    Public Overrides Function Seek(ByVal offset As Long, ByVal origin As System.IO.SeekOrigin) As Long
        Throw New NotSupportedException("Seeking not supported for EFS files.")
    End Function

    Public Overrides Sub SetLength(ByVal value As Long)
        Throw New NotSupportedException("SetLength not supported for EFS files.")
    End Sub

    ''' <summary>
    ''' Copies bytes into the buffers EFS offers through EFSWriteCallback. A full buffer is marked
    ''' by clearing m_NextEFSByte and is handed back only when more data needs room, so the last
    ''' full buffer waits for the next Write or the final call. A count of 0 ends the file: a partly
    ''' filled buffer is returned with its filled length, then a zero length tells EFS the data is
    ''' complete.
    ''' </summary>
    Public Overrides Sub Write(ByVal buffer() As Byte, ByVal offset As Integer, ByVal count As Integer)
        Dim Chunk As Integer
        Dim Index As Integer

        Try
            Index = cMELRADEX.MELRADEX_RoutinePush("SPIEFSStream.Write")

            m_LogId = cMELRADEX.LogTaskId

            If cMELRADEX.cMELRADEXLog.LogIsActive Then _
                cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Write entered: Offset={0:n0}, count={1:n0}", offset, count),
                                   True, True)

            ' Clears any earlier callback error; the waits below can still record a fresh one.
            m_Exception = Nothing
            Dim Remaining As Integer = count
            Dim TmpOffset = offset

            ' First time thru, let's fire off the net file operation.
            If Not m_IOStarted Then
                ' The shared buffer state is cleared so the loop below, seeing m_NextEFSByte =
                ' Nothing, waits for the first callback.
                System.Threading.ThreadPool.QueueUserWorkItem(AddressOf EFSWriteFile)
                m_EFSBuffer = Nothing
                m_EFSBufferLength = 0
                m_NextEFSByte = Nothing
                m_EFSBytesRemaining = 0
            End If

            ' If Remaining is 0, then we are in the end of file, flush out the last buffer.
            If Remaining = 0 Then
                ' Something must be handed back when a buffer is partly filled (cursor set), when
                ' the worker has not yet made its first callback, or when a full buffer is still
                ' held (length above 0).
                If Not (m_NextEFSByte = Nothing) OrElse Not m_IOStarted OrElse m_EFSBufferLength > 0 Then
                    If Not m_IOStarted Then
                        m_IOStarted = True
                    Else
                        ' We are done with current buffer, notify EFS callback to obtain next buffer
                        ' to write new data. This time however the buffer length should be zero.
                        m_EFSBufferLength = m_EFSBufferLength - m_EFSBytesRemaining
                        m_ReturnToEFS.Set()
                    End If

                    ' Wait for EFS to return data
                    Dim Timeout As TimeSpan = TimeSpan.FromSeconds(60)
                    ' After this wait the callback holds a new, empty buffer, which is returned
                    ' below with length 0.
                    If Not (m_EFSReturned.WaitOne(Timeout)) Then
                        m_EFSReturnedTimeout = True
                        Throw New MELRADEXException(cMELRADEX, Desc:=String.Format(MELRADEX_Msg(5823), Timeout.TotalSeconds))
                    End If

                    m_EFSReturned.Reset()
                End If

                ' A zero DataLength from EFSWriteCallback tells EFS no more data follows, so
                ' WriteEncryptedFileRaw can finish. Nothing waits here for that; Dispose does it
                ' through m_EFSIOExited.
                m_EFSBufferLength = 0
                m_ReturnToEFS.Set()
                m_NextEFSByte = Nothing
                Exit Sub
            End If

            Do
                ' Nothing here means the buffer is full or none has arrived yet, so a new one is
                ' needed before copying.
                If m_NextEFSByte = Nothing Then
                    ' We have no more space left in the EFS supplied buffer, so
                    ' either notify the EFS callback to obtain a new buffer, or if
                    ' this is the first time through, indicate that so it doesn't occur again.
                    If Not m_IOStarted Then
                        m_IOStarted = True
                    Else
                        ' Releases the callback, which reports m_EFSBufferLength to EFS and
                        ' returns; EFS writes those bytes and calls back with the next buffer.
                        m_ReturnToEFS.Set()
                    End If

                    ' Wait for EFS to return data
                    Dim Timeout As TimeSpan = TimeSpan.FromSeconds(60)
                    If Not m_EFSReturned.WaitOne(Timeout) Then
                        m_EFSReturnedTimeout = True
                        Throw New MELRADEXException(cMELRADEX, Desc:=String.Format(MELRADEX_Msg(5824), Timeout.TotalSeconds))
                    End If
                    m_EFSReturned.Reset()
                    If Not m_Exception Is Nothing Then
                        MELRADEX_AssertErrAttach(m_Exception)
                        Throw m_Exception
                    End If

                    ' Get next buffer location to place data.
                    m_NextEFSByte = m_EFSBuffer
                    m_EFSBytesRemaining = m_EFSBufferLength
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then _
                        cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("EFS would like {0:n0} bytes be written.", m_EFSBufferLength),
                                          True, True)
                End If

                Chunk = Remaining
                ' Example: 10000 bytes written into 4096 free bytes copies 4096 this pass, fills
                ' the buffer, and loops to get another buffer for the remaining 5904.
                If Chunk > m_EFSBytesRemaining Then Chunk = m_EFSBytesRemaining
                Marshal.Copy(buffer, TmpOffset, m_NextEFSByte, Chunk)
                m_EFSBytesRemaining -= Chunk
                m_NextEFSByte += Chunk

                TmpOffset += Chunk
                Remaining -= Chunk

                ' Increment File Pointer
                m_CurFilePosition += Chunk

                If m_EFSBytesRemaining = 0 Then
                    ' Means we have filled the EFS buffer, let's hang onto the current buffer
                    ' and all us the thread to exit.
                    ' 
                    m_EFSBufferLength = m_NextEFSByte.ToInt64 - m_EFSBuffer.ToInt64
                    m_NextEFSByte = Nothing
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then _
                        cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("{0:n0} bytes of data returned to be written.", m_EFSBufferLength),
                                          True, True)
                End If
            Loop While (Remaining)
        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex)
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(Index)
        End Try
    End Sub

    ''' <summary>
    ''' Finishes a write the caller did not end with a zero-count Write, then waits up to 60 seconds
    ''' for the worker to leave before closing the context. The events are then released and set to
    ''' Nothing, which the workers' Finally blocks check before signaling.
    ''' </summary>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Dim Index As Integer
        If disposing Then
            ' Code to dispose the managed resources of the Stream
            Try
                cMELRADEX.MELRADEX_RoutinePush(Module_:="SPIEFSStream.Dispose")

                ' If m_EOF is set, the write worker has already returned and there is no callback
                ' left to end.
                If m_pvEFSContext <> System.IntPtr.Zero AndAlso CanWrite AndAlso Not m_EOF Then
                    Dim Buffer(0) As Byte
                    Write(Buffer, 0, 0)
                End If

                Dim Timeout As TimeSpan = TimeSpan.FromSeconds(60)
                ' m_EFSIOExited starts signaled and only a running worker resets it, so a stream
                ' whose worker never started does not wait here.
                If Not m_EFSIOExited.WaitOne(Timeout) Then
                    ' We got a timeout
                    m_EFSIOExitedTimeout = True
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then _
                        cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Timeout after {0:n0} seconds waiting for EFS I/O to complete. ",
                                                        Timeout.TotalSeconds),
                                           True, True)
                End If
                ' Closed whether or not the wait above timed out.
                If m_pvEFSContext <> System.IntPtr.Zero Then
                    CloseEncryptedFileRaw(m_pvEFSContext)
                    m_pvEFSContext = System.IntPtr.Zero
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then _
                        cMELRADEX.cMELRADEXLog.InsertMsg("File has been closed.",
                                           True, True)
                End If

                If Not (m_EFSReturned Is Nothing) Then
                    If m_EFSReturnedTimeout Then
                        ' Avoid closing handles in unmanaged memory.
                        ComServiceSet.DisposeWaitHandleIfSignaled(m_EFSReturned)
                    Else
                        m_EFSReturned.Dispose()
                    End If
                    m_EFSReturned = Nothing
                End If
                If Not (m_ReturnToEFS Is Nothing) Then
                    If m_ReturnToEFSTimeout Then
                        ' Avoid closing handles in unmanaged memory.
                        ComServiceSet.DisposeWaitHandleIfSignaled(m_ReturnToEFS)
                    Else
                        m_ReturnToEFS.Dispose()
                    End If
                    m_ReturnToEFS = Nothing
                End If
                If Not (m_EFSIOExited Is Nothing) Then
                    If m_EFSIOExitedTimeout Then
                        ' Avoid closing handles in unmanaged memory.
                        ComServiceSet.DisposeWaitHandleIfSignaled(m_EFSIOExited)
                    Else
                        m_EFSIOExited.Dispose()
                    End If
                    m_EFSIOExited = Nothing
                End If

                m_Exception = Nothing
            Catch ex As Exception
                MELRADEX_AssertErrAttach(ex)
                Throw
            Finally
                cMELRADEX.MELRADEX_RoutinePop(Index)
            End Try
        End If

        ' Dispose of base class resources.
        MyBase.Dispose(disposing)
    End Sub

#End Region

#Region "EFS Methods"
    ' EFS Reading callback
    '             pbData		    IN OUT LPBYTE           - Data to be written with
    '             pvCallbackContext   IN OUT PVOID            - Callback Context
    '             DataLength	    IN OUT ULONG            - Length  (Contains length of buffer returned by EFS)
    ' 
    '    Returns: windows.Win32Error
    '              0 - Success
    '              Else error code.
    Private Sub EFSReadFile(ByVal State As Object)
        ' Runs on a pool thread for the whole read: ReadEncryptedFileRaw blocks here and calls
        ' EFSReadCallback once per buffer until it ends. A failure is reported through
        ' MELRADEX_AssertNotify rather than rethrown, since no caller is on this thread.
        Dim RetCode As Integer
        Dim Index As Integer

        Try
            cMELRADEX.LogTaskId = m_LogId
            Index = cMELRADEX.MELRADEX_RoutinePush("SPIEFSStream.EFSReadFile")
            ' Cleared so Dispose waits for this thread; Finally sets it again on every exit path.
            m_EFSIOExited.Reset()
            RetCode = ReadEncryptedFileRaw(AddressOf EFSReadCallback, Nothing, m_pvEFSContext)
            If cMELRADEX.cMELRADEXLog.LogIsActive Then _
                cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("ReadEncryptedFileRaw completed with error code:{0}", RetCode),
                                   True, True)
            If (RetCode) Then
                ' Throw an error since it wasn't handled by our callback.
                Throw New MELRADEXException(cMELRADEX, String.Format(MELRADEX_Msg(5010), RetCode), RetCode)
            End If

        Catch ex As Exception
            MELRADEX_AssertNotify(ex)
        Finally
            cMELRADEX.MELRADEX_RoutinePop(Index)
            ' Signal that this thread is releasing all its resources, and then release the thread 
            ' in 'Dispose'.
            If Not (m_EFSIOExited Is Nothing) Then
                m_EFSIOExited.Set()
            End If
            cMELRADEX.ThreadRelease()
        End Try
    End Sub

    ''' <summary>
    ''' EFS calls this with each buffer of raw data, and the buffer is EFS's own, so Read copies out
    ''' of it while this call stays blocked. Returning non-zero tells EFS to stop the read.
    ''' </summary>
    Private Function EFSReadCallback(ByVal pbData As IntPtr, ByVal pvCallbackContext As IntPtr, ByVal DataLength As Integer) As Integer
        Dim Index As Integer
        Dim RetCode As Integer = 0

        Try

            cMELRADEX.LogTaskId = m_LogId
            cMELRADEX.MELRADEX_RoutinePush("SPIEFSStream.EFSReadCallback")

            If cMELRADEX.cMELRADEXLog.LogIsActive Then _
                cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("EFSReadCallback returned {0:n0} bytes.", DataLength),
                                   True, True)

            ' Cache data length and data received from EFS.
            m_EFSBuffer = pbData
            ' DataLength is ByVal: EFS supplies the byte count and nothing is passed back through
            ' it.
            m_EFSBufferLength = DataLength

            ' Now, EFS has returned data, let's signal the manager to use it.
            m_EFSReturned.Set()

            ' If DataSize = 0, then EFS is exiting, don't wait for any more.
            If (DataLength) Then

                ' Hang onto the current buffer till we get a signal back to return to EFS.
                Dim Timeout As TimeSpan = TimeSpan.FromSeconds(60)
                ' A zero length skips this wait, so the final signal never blocks the worker.
                If Not (m_ReturnToEFS.WaitOne(Timeout)) Then
                    m_ReturnToEFSTimeout = True
                    ' Recorded for the caller's thread; the timeout code returned to EFS ends the
                    ' read.
                    m_Exception = New MELRADEXException(cMELRADEX, Desc:=String.Format(MELRADEX_Msg(5825), Timeout.TotalSeconds))
                    RetCode = APIErrors.ERROR_INTERNET_TIMEOUT ' Timeout
                    m_ReturnToEFS.Reset()
                    Exit Function
                End If
                m_ReturnToEFS.Reset()

            End If

        Catch ex As Exception
            MELRADEX_AssertNotify(ex)
            RetCode = APIErrors.ERROR_INVALID_FUNCTION
        Finally
            cMELRADEX.MELRADEX_RoutinePop(Index)
            EFSReadCallback = RetCode
        End Try
    End Function

    Private Sub EFSWriteFile(ByVal State As Object)
        ' Pool-thread body for writing: WriteEncryptedFileRaw blocks here, calling
        ' EFSWriteCallback for each buffer, until a callback returns DataLength 0 or an error
        ' code.
        Dim Index As Integer
        Dim RetCode As Integer

        Try
            cMELRADEX.LogTaskId = m_LogId
            Index = cMELRADEX.MELRADEX_RoutinePush("SPIEFSStream.EFSWriteFile")
            m_EFSIOExited.Reset()
            RetCode = WriteEncryptedFileRaw(AddressOf EFSWriteCallback, Nothing, m_pvEFSContext)
            ' A non-zero last DataLength means EFS stopped before the zero-length end marker was
            ' returned.
            If m_LastWriteDataLength Then
                If cMELRADEX.cMELRADEXLog.LogIsActive Then _
                        cMELRADEX.cMELRADEXLog.InsertMsg(
                            String.Format("EFSWrite file is exiting before expected.  Bytes Remaining={0}",
                                          m_EFSBytesRemaining), True, True)
            Else
                If cMELRADEX.cMELRADEXLog.LogIsActive Then _
                        cMELRADEX.cMELRADEXLog.InsertMsg("EFSWrite has completed.", True, True)
            End If
            ' Set once the raw call returns, whatever its result, so Dispose does not try to end a
            ' write that EFS has already finished.
            m_EOF = True
            If (RetCode) Then
                Throw New MELRADEXException(cMELRADEX, String.Format("WriteEncryptedFileRaw completed with error code:{0}", RetCode), RetCode)
            End If
        Catch ex As Exception
            MELRADEX_AssertNotify(ex)
        Finally
            cMELRADEX.MELRADEX_RoutinePop(Index)
            ' Signal that this thread is releasing all its resources, and then release the thread 
            ' in 'Dispose'.
            If Not (m_EFSIOExited Is Nothing) Then
                m_EFSIOExited.Set()
            End If
            cMELRADEX.ThreadRelease()
        End Try
    End Sub

    ''' <summary>
    ''' EFS calls this with an empty buffer: DataLength comes in as its capacity and goes out as the
    ''' bytes Write placed there, where 0 means no more data. It blocks until Write signals
    ''' m_ReturnToEFS, which keeps the buffer available to Write in the meantime.
    ''' </summary>
    Function EFSWriteCallback(ByVal pbData As IntPtr, ByVal pvCallbackContext As IntPtr, ByRef DataLength As Integer) As Integer
        Dim RetCode As APIErrors = APIErrors.ERROR_INVALID_FUNCTION
        Dim Index As Integer

        Try
            cMELRADEX.LogTaskId = m_LogId
            cMELRADEX.MELRADEX_RoutinePush("SPIEFSStream.EFSWriteCallback")

            ' Cache data length and data received from EFS.
            m_EFSBuffer = pbData
            m_EFSBufferLength = DataLength
            If cMELRADEX.cMELRADEXLog.LogIsActive Then _
                cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("EFS returned buffer at 0x{0:x}, length={1:n0}", pbData, DataLength),
                                                True, True)

            ' Now, EFS has returned data, let's signal the manager to use it.
            m_EFSReturned.Set()

            If cMELRADEX.cMELRADEXLog.LogIsActive Then _
                cMELRADEX.cMELRADEXLog.InsertMsg("Entering wait", True, True)
            Dim Timeout As TimeSpan = TimeSpan.FromSeconds(60)
            If Not (m_ReturnToEFS.WaitOne(Timeout)) Then
                m_ReturnToEFSTimeout = True
                ' On timeout, DataLength is left at the capacity EFS passed in and an error code
                ' is returned, which ends WriteEncryptedFileRaw.
                m_Exception = New MELRADEXException(cMELRADEX, Desc:=String.Format(MELRADEX_Msg(5826), Timeout.TotalSeconds))
                RetCode = APIErrors.ERROR_INVALID_FUNCTION ' Timeout
                m_ReturnToEFS.Reset()
                Exit Function
            End If

            m_ReturnToEFS.Reset()

            If cMELRADEX.cMELRADEXLog.LogIsActive Then _
                cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Returning buffer with {0:n0} bytes", m_EFSBufferLength),
                                   True, True)

            ' Tell EFS the length of the data that we want them to write.
            DataLength = m_EFSBufferLength

            RetCode = 0

        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex)
            RetCode = APIErrors.ERROR_INVALID_FUNCTION

        Finally
            ' Recorded on every exit so EFSWriteFile can tell a normal zero-length end from an
            ' early stop.
            m_LastWriteDataLength = DataLength
            If cMELRADEX.cMELRADEXLog.LogIsActive Then _
                cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Exiting with APICode = {0}, DataLength={1:n0}",
                                                RetCode, m_LastWriteDataLength), True, True)
            cMELRADEX.MELRADEX_RoutinePop(Index)
            EFSWriteCallback = RetCode
        End Try
    End Function
#End Region

End Class
