' Added by the file-IO helper (016/017): the file-IO data that its callers name and the library
' lacked.

''' <summary>Attributes to set on a file, and the Win32 error of the attempt.</summary>
<DataContract()> Public Class MELRADEXAttributes
  <Flags()> Public Enum Attribute_Flags As Integer
    None = 0
    Attribute_CanSetCompression = 2
  End Enum
  <DataMember()> Public Flags As Attribute_Flags
  <DataMember()> Public IOAttributes As IO.FileAttributes
  <DataMember()> Public FilePath As MELRADEXPathInfo
  <DataMember()> Public ErrorCode As Integer
End Class

''' <summary>
''' The file-IO service keeps its received and returned requests in priority queues: a request is
''' due by WhenToProcess, and among equals by the order in which it was stamped (RequestOrder,
''' taken from s_RequestOrder).
''' </summary>
Partial Public Class FileTaskRequest
  Implements IComparable(Of FileTaskRequest)

  Public Shared s_RequestOrder As Integer

  Public Function CompareTo(other As FileTaskRequest) As Integer Implements IComparable(Of FileTaskRequest).CompareTo
    Dim Result As Integer = WhenToProcess.CompareTo(other.WhenToProcess)
    If Result = 0 Then Result = RequestOrder.CompareTo(other.RequestOrder)
    Return Result
  End Function
End Class

''' <summary>
''' A delta-copy request between the destination and the source of a file: signatures asked
''' for or sent, or the needs (offset/length pairs, 16 bytes each) that the source is to send.
''' </summary>
Partial Public Class DeltaRequest
  Implements IComparable(Of DeltaRequest)

  Public Enum RequestTypes As Integer
    None = 0
    Signatures
    Needs
    DeltaProgress
  End Enum

  <Flags()> Public Enum DeltaRequestFlags As Integer
    None = 0
    SignatureRequest = 1
    NeedRequest = 2
    NewBlob = 4
    DataProcessingFinished = 8
  End Enum

  <DataMember()> Public RequestType As RequestTypes
  <DataMember()> Public Flags As DeltaRequestFlags
  <DataMember()> Public SignatureLevel As Integer
  <DataMember()> Public Needs As Byte()
  <DataMember()> Public NeedsCount As Integer
  ''' <summary>Raised on every pass of the copy so a waiting side sees the request is alive.</summary>
  <DataMember()> Public ActivityCounter As Integer

  Public Function CompareTo(other As DeltaRequest) As Integer Implements IComparable(Of DeltaRequest).CompareTo
    Return ActivityCounter.CompareTo(other.ActivityCounter)
  End Function
End Class
