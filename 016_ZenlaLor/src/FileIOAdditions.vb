Imports MELRADEXFileIOShared

' Small types that 016/017 name but the first commit lacks (written from their callers).

''' <summary>The kind of a block in a delta copy's need list (the values of MSRDC's RDCNEED_TYPE).</summary>
Friend Enum RdcNeedType As Integer
  Source = 0
  Target = 1
  Seed = 2
End Enum

''' <summary>One need of a delta copy: where the block comes from and which bytes it covers.</summary>
Friend Structure RdcNeed
  Public blockType As RdcNeedType
  Public fileOffset As Long
  Public blockLength As Long
End Structure

''' <summary>The delta source's progress through its current need.</summary>
Friend Class NeedCopyState
  Public FileOffset As Long
  Public BytesRemaining As Long
  Public ReadBuffer As FileBuffer
  Public CompressedBuffer As FileBuffer
  Public CompressClass As MELRADEXCompress
End Class

''' <summary>The buffer and byte count of one read or write of a FileIOItem stream.</summary>
Friend Class StreamState
  Public Buffer As Byte()
  Public Offset As Integer
  Public BytesToProcess As Integer
  Public LastBlock As Boolean
End Class

Partial Friend Class FileIOItem
  ''' <summary>Closes what the item holds open: its stream and file handle, and its compressor; its delta copy, lock, listing and FTP connection.</summary>
  Protected Overridable Sub Dispose(disposing As Boolean)
    If Not disposedValue Then
      If disposing Then
        If m_MELRADEXDelta IsNot Nothing Then m_MELRADEXDelta.Dispose() : m_MELRADEXDelta = Nothing
        If m_FileStream IsNot Nothing Then m_FileStream.Dispose() : m_FileStream = Nothing
        If m_FileHandle IsNot Nothing Then m_FileHandle.Dispose() : m_FileHandle = Nothing
        If m_DestLock IsNot Nothing Then m_DestLock.Dispose() : m_DestLock = Nothing
        If m_CompressClass IsNot Nothing Then m_CompressClass.Dispose() : m_CompressClass = Nothing
        CloseFind()
        If m_FtpClass IsNot Nothing Then MELRADEXFtp.ReleaseFTPConnection(m_FtpClass) : m_FtpClass = Nothing
      End If
      disposedValue = True
    End If
  End Sub

  Public Sub Dispose() Implements IDisposable.Dispose
    Dispose(True)
  End Sub
End Class

Partial Friend Class FileTask
  ''' <summary>Disposes the delta copy's file items and the task's wait handles; the service's task pool lets the task go (FileTaskDisposed).</summary>
  Public Sub Dispose() Implements IDisposable.Dispose
    If FileIOService.cFileIOService IsNot Nothing Then FileIOService.cFileIOService.FileTaskDisposed(TaskId)
    If m_CopyDeltaSource IsNot Nothing Then m_CopyDeltaSource.Dispose() : m_CopyDeltaSource = Nothing
    If m_CopyDeltaSeed IsNot Nothing Then m_CopyDeltaSeed.Dispose() : m_CopyDeltaSeed = Nothing
    For Each WaitHandle In {m_SeedBufferAvailable, m_SeedBufferCanAdd, m_BackgroundDestWriterPause, m_DeltaNeedsAvailable, m_InterTaskRequestQueueAvailable, m_DeltaBufferAvailable}
      If WaitHandle IsNot Nothing Then WaitHandle.Dispose()
    Next
  End Sub
End Class

''' <summary>The bits of ActionPath.Flags that the FileCatalyst hook tests: a new archive version (the bit FileTask sets as NewFile when it builds one).</summary>
<Flags> Friend Enum FileOpenFlags As Long
  NewVersion = ActionPath.ActionPathFlags.NewFile
End Enum
