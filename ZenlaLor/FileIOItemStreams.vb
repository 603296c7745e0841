Imports System.IO
Imports PelneVex.WinAPIs

' The part of FileIOItem that FileTask and the item's other files
' read: where the item stands in the streams of its file. With
' BackupRead the open file is a MELRADEXBackupStream of several streams, and positions count
' within the current one; otherwise the file is its one data stream.
Partial Friend Class FileIOItem

  ''' <summary>The delta copy of this item (Nothing unless the open asked for deltas and RDC could be had).</summary>
  Private m_MELRADEXDelta As MELRADEXDelta

  Friend ReadOnly Property DeltaClass As MELRADEXDelta
    Get
      Return m_MELRADEXDelta
    End Get
  End Property

  ''' <summary>The task the item was made for.</summary>
  Friend ReadOnly Property TaskId As Guid
    Get
      Return m_TaskId
    End Get
  End Property

  Private ReadOnly Property BackupStream As MELRADEXBackupStream
    Get
      Return TryCast(m_FileStream, MELRADEXBackupStream)
    End Get
  End Property

  ''' <summary>The streams of the file: BackupRead's count, else one (none while nothing is open).</summary>
  Friend ReadOnly Property NumberOfStreams As Integer
    Get
      If BackupStream IsNot Nothing Then Return BackupStream.NumberOfStreams
      Return If(m_FileStream Is Nothing, 0, 1)
    End Get
  End Property

  ''' <summary>The position in the current stream's data.</summary>
  Friend ReadOnly Property CurrentStreamPosition As Long
    Get
      If BackupStream IsNot Nothing Then Return BackupStream.CurrentStreamPosition
      Return CurrentFilePosition
    End Get
  End Property

  ''' <summary>The data length of the current stream.</summary>
  Friend ReadOnly Property CurrentStreamSize As Long
    Get
      If BackupStream IsNot Nothing Then Return BackupStream.CurrentStreamSize
      Return CurrentFileSize
    End Get
  End Property

  ''' <summary>The data length of the stream whose header comes next (the file's length when there are no stream headers).</summary>
  Friend ReadOnly Property NextStreamLength As Long
    Get
      If BackupStream IsNot Nothing Then Return BackupStream.NextStreamLength
      Return CurrentFileSize
    End Get
  End Property

  ''' <summary>The header length of the stream whose header comes next (0 without stream headers).</summary>
  Friend ReadOnly Property NextStreamHeaderLength As Integer
    Get
      If BackupStream IsNot Nothing Then Return BackupStream.NextStreamHeaderLength
      Return 0
    End Get
  End Property

  ''' <summary>The stream header bytes at the front of the last read's data.</summary>
  Friend ReadOnly Property HeaderBytesInLastBuffer As Integer
    Get
      If BackupStream IsNot Nothing Then Return BackupStream.HeaderBytesInLastBuffer
      Return 0
    End Get
  End Property

  Friend ReadOnly Property CurrentStreamId As Integer
    Get
      If BackupStream IsNot Nothing Then Return BackupStream.StreamId
      Return StreamIds.BACKUP_DATA
    End Get
  End Property

  Friend ReadOnly Property CurrentStreamName As String
    Get
      If BackupStream IsNot Nothing Then Return BackupStream.StreamName
      Return String.Empty
    End Get
  End Property

  ''' <summary>
  ''' True once the current stream has been read to its end. Without stream headers the file is
  ''' one stream, so this is its end of file.
  ''' </summary>
  Friend ReadOnly Property EndOfStream As Boolean
    Get
      If m_FileStream Is Nothing Then Return EOF
      If BackupStream IsNot Nothing Then Return BackupStream.EndOfStream
      If TypeOf m_FileStream Is SPIEFSStream Then Return DirectCast(m_FileStream, SPIEFSStream).EOF
      If m_FileStream.CanSeek Then Return m_FileStream.Position >= m_FileStream.Length
      Return EOF
    End Get
  End Property

  ''' <summary>The hash of the data that went through the item, as hex ("" while there is none).</summary>
  Friend ReadOnly Property HashValueString As String
    Get
      Dim Value As Byte() = HashValue()
      If Value Is Nothing Then Return String.Empty
      Return BitConverter.ToString(Value).Replace("-", "")
    End Get
  End Property

  ''' <summary>The kind of archive item a name stands for (the library's, which the worker uses too).</summary>
  Friend Shared Function ArchiveExtractType(ByVal FileName As String) As PelneVex.MELRADEXEnums.ArchInternalTypes
    Return PelneVex.ArchiveNames.ArchiveExtractType(FileName)
  End Function
End Class
