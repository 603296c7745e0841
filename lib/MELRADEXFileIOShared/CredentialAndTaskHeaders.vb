' Contract data that 016's FileIOService names: a computer's credential, the file task's
' headers and trace switches, the reply bit of a buffer block.

''' <summary>One computer's entry in MELRADEXCredentials.Credentials (FileIOService.SetCredentials looks for the local computer's).</summary>
<DataContract()> Public Class MELRADEXCredential
  <DataMember()> Public MachineName As String = ""

  Public ReadOnly Property MachineNameUpper As String
    Get
      Return If(MachineName, "").ToUpperInvariant
    End Get
  End Property
End Class

''' <summary>Switches of this library's helpers that the file-IO service sets from its trace request.</summary>
Public NotInheritable Class SharedHelper
  ''' <summary>Each message's encoded size and file task go to the log (the counting encoder, with LogDetailLevels.SizesSerializedIO).</summary>
  Public Shared Property TraceSerializedSizes As Boolean

  ''' <summary>The headers that name a file task's message to the counting encoder (its job and task).</summary>
  Public Const JobIdHeader As String = "JobId"
  Public Const FileTaskIdHeader As String = "FileTaskId"

  ''' <summary>Marks the current outgoing message as one of Request's file task (the counting encoder counts its bytes for the task).</summary>
  Public Shared Sub SetFileTaskHeaders(Request As FileTaskRequest)
    MELRADEXMsgHeader(Of Guid).Current(JobIdHeader) = Request.JobId
    MELRADEXMsgHeader(Of Guid).Current(FileTaskIdHeader) = Request.OriginFileTaskId
  End Sub
End Class

''' <summary>Kinds of block in FileBuffer.BlockType that the file-IO service tests (016 IsResponseRequired).</summary>
Public NotInheritable Class BufferBlock
  <Flags()> Public Enum BufferType As Integer
    ''' <summary>An IsFileAlreadyOnFile request that asks for a reply (value ours: a bit of the low byte that BlockTypes' ordinals do not use).</summary>
    FileComparison = &H40
  End Enum
End Class
