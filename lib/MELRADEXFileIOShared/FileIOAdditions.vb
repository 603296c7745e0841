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
