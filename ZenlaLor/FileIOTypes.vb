Imports MELRADEXFileIOShared

' Small types of the file-IO service: a delta copy's needs, one read or write of a FileIOItem
' stream, and the open flags that the FileCatalyst hook tests.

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

''' <summary>The bits of ActionPath.Flags that the FileCatalyst hook tests: a new archive version (the bit FileTask sets as NewFile when it builds one).</summary>
<Flags> Friend Enum FileOpenFlags As Long
  NewVersion = ActionPath.ActionPathFlags.NewFile
End Enum
