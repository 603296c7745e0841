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
End Class

''' <summary>The buffer and byte count of one read or write of a FileIOItem stream.</summary>
Friend Class StreamState
  Public Buffer As Byte()
  Public Offset As Integer
  Public BytesToProcess As Integer
  Public LastBlock As Boolean
End Class
