Imports DorleTra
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

' ---- Members of the file-IO data that 016/017 use (types from their callers). ----

Partial Public Class ActionPath
  <Flags()> Public Enum FlagValues As Long
    None = 0
    OverwriteSecurity = &H2L
    SkipTransmitArchiveBit = &H1L
  End Enum

End Class

Partial Public Class FileTaskRequest
  ' ActionFlags: in FileTask.vb (PassThrough joined there)

  <DataMember()> Public BlocksTransmitted As Long
  <DataMember()> Public FileUtility As MELRADEXFileUtility
  <DataMember()> Public SymKey As String
  <DataMember()> Public SymKeyType As Integer
  <DataMember()> Public ThreadPriority As Integer
  ''' <summary>The open that this request's paths belong to (stays on this side).</summary>
  <IgnoreDataMember()> Public ParentOpen As FileTaskRequest

End Class

Partial Public Class MELRADEXFileRequest
  <DataMember()> Public Version As Integer
End Class

Partial Public Class MELRADEXFileRequest2
  <DataMember()> Public NewLastAccessTime As Long
End Class

Partial Public Class MELRADEXFileUtility
  <Flags()> Public Enum RequestBitFlags As Integer
    None = 0
    ArchiveBundle = &H100
  End Enum

  ''' <summary>The older files' request of a hash only (016 FileTask): the file item runs it as FU_CalculateFileHash.</summary>
  Public Enum SPI_File_Utility_Req As Integer
    FileUtility_File_Hash_Only = FileUtilityRequests.FU_CalculateFileHash
  End Enum

  ''' <summary>The older files' flag of a hash that takes the file's time as it is (the bit is ours, clear of the others in Flags).</summary>
  <Flags()> Public Enum SPI_File_Utility_Flags As Integer
    FileUtility_Flag_IgnoreCheckFileTimeDifference = &H8
  End Enum
End Class

Partial Public Class MELRADEXFindData
  <DataMember()> Public RequiredPrivileges As PelneVex.MELRADEXEnums.TokenPrivileges
End Class

Partial Public Class MELRADEXVolumeInfoData
  <DataMember()> Public TotalNumberOfBytes As Long
End Class

Partial Public Class CopyStats
  <DataMember()> Public NumFiles As Integer
  <DataMember()> Public BlocksCopied As Long
  <DataMember()> Public DataBlocks As Long
  <DataMember()> Public DataBytes As Long
  <DataMember()> Public DeltaBlocks As Long
  <DataMember()> Public DeltaBytes As Long
  <DataMember()> Public BytesFromLocal As Long
  <DataMember()> Public BytesProcessedAllStreams As Long
  <DataMember()> Public BytesProcessedDataStream As Long
  <DataMember()> Public HashProvider As Integer
  <DataMember()> Public HashValue As Byte()

  Public Function Clone() As CopyStats
    Return DeepCopy(Me)
  End Function
End Class


Partial Public Class MELRADEXCredentials
  <Flags()> Public Enum CredentialFlags As Integer
    None = 0
    UseWindowsCredentials = &H1
    ' the worker's (009)
    UseCallersPermissions = &H2
    SentienceAdminChecked = &H4
  End Enum
  <DataMember()> Public JobId As Guid
  <DataMember()> Public JobDisplayId As String
  <DataMember()> Public Flags As CredentialFlags
  <DataMember()> Public Latency As Double
  <DataMember()> Public ConnectionDB As String
  <DataMember()> Public Credentials As List(Of MELRADEXCredential)
End Class

Partial Public Class FileActionStatus
  <DataMember()> Public RetransmitsPerSec As Double
End Class


Partial Public Class MELRADEXFtpProperties
  ''' <summary>Whether the server takes uploads to the service's temp folder (the service's FTP client checks).</summary>
  <DataMember()> Public UseTempFolder As Boolean
End Class
