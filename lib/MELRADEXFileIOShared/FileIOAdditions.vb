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
