Imports Ionic.Zlib
Imports DorleTra

''' <summary>
''' Block compression of a file copy (used by FileTask.CopyFileBlocks and FileIOItem): the source
''' deflates each stream of a file into the
''' task's target buffers, the destination inflates them back. Built on DotNetZip's zlib codec.
''' </summary>
Friend Class MELRADEXCompress
  Implements IDisposable

  Private m_Codec As ZlibCodec
  Private m_Mode As CompressionMode

  Public Sub Initialize(Optional Mode As CompressionMode = CompressionMode.Compress)
    m_Mode = Mode
    m_Codec = New ZlibCodec()
    If Mode = CompressionMode.Compress Then m_Codec.InitializeDeflate() Else m_Codec.InitializeInflate()
  End Sub

  Public Sub SetInputBuffer(Buffer As Byte(), Offset As Integer, Count As Integer)
    m_Codec.InputBuffer = Buffer
    m_Codec.NextIn = Offset
    m_Codec.AvailableBytesIn = Count
  End Sub

  Public Sub SetOutputBuffer(Buffer As Byte(), Offset As Integer)
    m_Codec.OutputBuffer = Buffer
    m_Codec.NextOut = Offset
    m_Codec.AvailableBytesOut = Buffer.Length - Offset
  End Sub

  ''' <summary>
  ''' Deflates the input into the output buffer and returns the bytes added. NeedMoreData: the
  ''' input is used up (and, when FinishStream, the stream is closed). OutputBytes: the bytes now in
  ''' the output buffer. OutputFull: the output buffer is full and is to be sent.
  ''' </summary>
  Public Function DeflateBuffer(FinishStream As Boolean, ByRef NeedMoreData As Boolean, ByRef OutputBytes As Integer, ByRef OutputFull As Boolean) As Integer
    Dim OutBefore As Integer = m_Codec.NextOut
    Dim rc As Integer = m_Codec.Deflate(If(FinishStream, FlushType.Finish, FlushType.None))
    If rc < 0 AndAlso rc <> ZlibConstants.Z_BUF_ERROR Then Throw New ZlibException($"Deflate failed ({rc}): {m_Codec.Message}")
    OutputBytes = m_Codec.NextOut
    OutputFull = (m_Codec.AvailableBytesOut = 0)
    If FinishStream Then
      NeedMoreData = (rc = ZlibConstants.Z_STREAM_END)
      ' The next stream of the file starts a new deflate stream.
      If NeedMoreData Then m_Codec.ResetDeflate()
    Else
      NeedMoreData = (m_Codec.AvailableBytesIn = 0) AndAlso Not OutputFull
    End If
    Return m_Codec.NextOut - OutBefore
  End Function

  ''' <summary>
  ''' Inflates the input into the output buffer. InputDone: the input is used up and no output is
  ''' pending. OutputBytes: the bytes now in the output buffer. OutputReady: the output buffer is
  ''' to be written (it is full, or the segment ends here). Errors come back in Ex.
  ''' </summary>
  Public Sub InflateBuffer(FinishSegment As Boolean, ByRef InputDone As Boolean, ByRef OutputBytes As Integer, ByRef OutputReady As Boolean, ByRef Ex As MELRADEXException)
    Try
      Dim rc As Integer = m_Codec.Inflate(FlushType.None)
      If rc < 0 AndAlso rc <> ZlibConstants.Z_BUF_ERROR Then Throw New ZlibException($"Inflate failed ({rc}): {m_Codec.Message}")
      OutputBytes = m_Codec.NextOut
      If m_Codec.AvailableBytesOut = 0 Then
        OutputReady = True
        InputDone = False
      Else
        InputDone = True
        OutputReady = FinishSegment AndAlso OutputBytes > 0
        ' A segment holds one deflate stream; the next segment starts a new one.
        If rc = ZlibConstants.Z_STREAM_END Then m_Codec.EndInflate() : m_Codec.InitializeInflate()
      End If
    Catch exc As Exception
      Ex = New MELRADEXException(exc.Message, exc)
    End Try
  End Sub

  Public Sub Dispose() Implements IDisposable.Dispose
    If m_Codec Is Nothing Then Return
    If m_Mode = CompressionMode.Compress Then m_Codec.EndDeflate() Else m_Codec.EndInflate()
    m_Codec = Nothing
  End Sub
End Class
