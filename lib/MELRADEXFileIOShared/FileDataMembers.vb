Imports DorleTra
' File-IO data that the file-IO service (016/017) and its callers name, beyond FileData.vb.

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

' ---- Members of the file-IO data that 016/017 use. ----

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
  ''' <summary>The older files' names of Request and Flags (016's hash of a copy's destinations):
  ''' the hash-only request is the service's FU_CalculateFileHash.</summary>
  Public Enum SPI_File_Utility_Req
    FileUtility_File_Hash_Only = FileUtilityRequests.FU_CalculateFileHash
  End Enum
  <Flags()> Public Enum SPI_File_Utility_Flags
    None = 0
    FileUtility_Flag_IgnoreCheckFileTimeDifference = &H8 ' value is ours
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


' ---- Names of 016's older files (FileTask.RenameAndAlter, FileTask.UdpAndTempFiles) for values the request carries. ----

''' <summary>ActionPath.StorageType's kinds as FileTask.RenameAndAlter names them (MFTEnums.StorageTypes' numbers).</summary>
Public Enum SPIStorageType
  AzureDirectory = PelneVex.MFTEnums.StorageTypes.AzureBlob
  AzureBlobFile = PelneVex.MFTEnums.StorageTypes.AzureFile
End Enum

''' <summary>ActionPath.StorageType's kinds as FileTask.UdpAndTempFiles names them (MFTEnums.StorageTypes' numbers).</summary>
Public Enum StorageTypeEnum
  FTP = PelneVex.MFTEnums.StorageTypes.FTP
  CloudBlob = PelneVex.MFTEnums.StorageTypes.AzureBlob
  AmazonS3 = PelneVex.MFTEnums.StorageTypes.Amazon
  SFTP = 9 ' value is ours (MFTEnums.StorageTypes has none)
End Enum

''' <summary>
''' A bit of SuperOpenParams.Flags as FileTask.RenameAndAlter names it: the item takes the not-content-indexed
''' attribute of its folder (FileTask.VolumeAndFolder tests the same request bit as AD_Dest_Dir_NOT_CI).
''' </summary>
<Flags()> Public Enum OpenFileFlags As Long
  None = 0
  FILE_ATTRIBUTE_NOT_CONTENT_INDEXED = &H20000000L ' value is ours, a bit that MELRADEX_File_Request_Flags2 leaves free
End Enum

''' <summary>
''' More bits of SuperOpenParams.Flags as FileTask.VolumeAndFolder names them (a created folder's attributes).
''' AD_Dest_Dir_NOT_CI is FileTask.RenameAndAlter's FILE_ATTRIBUTE_NOT_CONTENT_INDEXED request bit; the other two
''' values are ours (bits that MELRADEX_File_Request_Flags2 leaves free).
''' </summary>
<Flags()> Public Enum MELRADEX_FILE_ATTRIBUTES_DATA_Flags As Long
  None = 0
  AD_Dest_Dir_NOT_CI = OpenFileFlags.FILE_ATTRIBUTE_NOT_CONTENT_INDEXED
  AD_NoRetrieveFirst = &H40000000L
  AD_Dest_Dir_Exists = &H80000000L
End Enum

''' <summary>
''' Bits of ActionPath.Flags as FileTask.VolumeAndFolder names them. TF_PRESERVE_PRINCIPALS is the worker's
''' WrtSecurityAttr (the destination root writes security); the other two values are ours (bits
''' that neither ActionPathFlags nor PathFlags holds).
''' </summary>
<Flags()> Public Enum FileTaskFlags As Long
  None = 0
  TF_PRESERVE_PRINCIPALS = ActionPath.ActionPathFlags.WrtSecurityAttr
  TF_XTB_MODE = &H8000000000000L
  TF_IGNORE_READONLY_ATTRIB = &H10000000000000L
End Enum

''' <summary>A bit of ActionPath.Flags as FileTask.CopyFile names it: the path is an archived version (the worker's ArchivedVersParam).</summary>
<Flags()> Public Enum FileQueryFlags As Long
  None = 0
  IsHistory = ActionPath.ActionPathFlags.ArchivedVersParam
End Enum

''' <summary>A bit of FileTaskRequest.Flags as FileTask.CopyFileBlocks names it; the value is ours (the one bit that no RequestFlags name holds).</summary>
<Flags()> Public Enum TaskRequestFlags As Long
  None = 0
  AgentToAgent = &H8000000000000000L
End Enum

''' <summary>FileBuffer.BlockType's last-block bit as FileTask.UdpAndTempFiles names it.</summary>
<Flags()> Public Enum BufBlockTypeEnum
  None = 0
  LastBlock_DisconnectPath = FileBuffer.sectDescFlags.LastBlock
End Enum
Partial Public Class MELRADEXFtpProperties
  ''' <summary>Whether the server takes uploads to the service's temp folder (the service's FTP client checks).</summary>
  <DataMember()> Public UseTempFolder As Boolean
End Class
