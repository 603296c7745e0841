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

' ---- Members of the file-IO data that 016/017 use (types from their callers). ----

Partial Public Class ActionPath
  <Flags()> Public Enum FlagValues As Long
    None = 0
    OverwriteSecurity = &H2L
    SkipTransmitArchiveBit = &H1L
  End Enum
  <Flags()> Public Enum OpenFlagOptions As Long
    None = 0
    LockOpen = &H1L
  End Enum
  Public Enum StorageTypes As Integer
    FileSystem = 0
    Ftp = 1
    AzureBlobStorage = 2
  End Enum
  <Flags()> Public Enum SuperOpenParamFlags As Integer
    None = 0
    WaitForExclusiveOnError = &H10000
  End Enum

  <DataMember()> Public AgentVersion As Integer
  <DataMember()> Public AmazonRegionName As String
  <DataMember()> Public ArchiveVersionPrior As Integer
  <DataMember()> Public BackupFolder As String
  <DataMember()> Public FileIOGuid As Guid
  <DataMember()> Public FileId As Guid
  <DataMember()> Public InstanceId As Guid
  <DataMember()> Public FileRecoveryLastWriteTime As DateTime
  <DataMember()> Public FtpProperties As MELRADEXFtpProperties
  <DataMember()> Public MaxDiskBusyForVolume As Double
  <DataMember()> Public OpenFlags As MELRADEXFileRequest.MELRADEX_File_Request_Flags
  <DataMember()> Public RequiredPrivileges As PelneVex.MELRADEXEnums.TokenPrivileges
  <DataMember()> Public SQLAuthType As Integer
  <DataMember()> Public SQLRelocationFiles As String
  <DataMember()> Public SQLSeedFileName As String
  <DataMember()> Public StorageType As StorageTypes
End Class

Partial Public Class FileTaskRequest
  <Flags()> Public Enum ActionFlags As Long
    None = 0
    ForceFileCopyBlockServiceCallback = &H1L
    PassThrough = &H2L
  End Enum
  <Flags()> Public Enum MELRADEX_Action_Request_Flags As Long
    None = 0
    eMELRADEX_SourceDirPurgeEnabled = &H1000000L
    eMELRADEX_SourceDirPurgeIfOriginalEntry = &H2000000L
  End Enum

  <DataMember()> Public BlocksTransmitted As Long
  <DataMember()> Public BytesCopied As Long
  <DataMember()> Public BytesTransmitted As Long
  <DataMember()> Public DeltaRequest As DeltaRequest
  <DataMember()> Public FileUtility As MELRADEXFileUtility
  <DataMember()> Public FindData As MELRADEXFindData
  <DataMember()> Public VolumeInfo As MELRADEXVolumeInfoData
  <DataMember()> Public OriginServiceAccessName As String
  <DataMember()> Public SymKey As String
  <DataMember()> Public SymKeyType As Integer
  <DataMember()> Public ThreadPriority As Integer
  <DataMember()> Public UseUdpTransport As Boolean
  ''' <summary>The open that this request's paths belong to (stays on this side).</summary>
  <IgnoreDataMember()> Public ParentOpen As FileTaskRequest
  ''' <summary>The file-IO service's state of the job and the connection the request came on (stay on this side).</summary>
  <IgnoreDataMember()> Public JobState As Object
  <IgnoreDataMember()> Public ServiceItem As Object

  ''' <summary>A path's full name: its root, the request's subfolder and its file name (or the new name).</summary>
  Public Function FullPath(IdxPath As Integer, Optional UseNewFileName As Boolean = False) As String
    Dim Path As ActionPath = ActionPaths(IdxPath)
    Dim Name As String = If(UseNewFileName AndAlso Not String.IsNullOrEmpty(Path.NewFileName), Path.NewFileName,
                            If(String.IsNullOrEmpty(Path.FileName), PrimaryFileName, Path.FileName))
    Return Path.RootPath & Subfolder & Name
  End Function
End Class

Partial Public Class MELRADEXFileRequest
  <DataMember()> Public FileName As MELRADEXPathInfo
  <DataMember()> Public DeltaPath As MELRADEXPathInfo
  <DataMember()> Public TempName As String
  <DataMember()> Public FileAccess As PelneVex.MELRADEXEnums.AccessFlags
  <DataMember()> Public FileShareMode As PelneVex.MELRADEXEnums.ShareFlags
  <DataMember()> Public FileDisposition As PelneVex.MELRADEXEnums.CreationFlags
  <DataMember()> Public FileFlagsAttr As Integer
  <DataMember()> Public FileHTemplate As IntPtr
  <DataMember()> Public FileRequest2 As MELRADEXFileRequest2
  <DataMember()> Public Flags As MELRADEX_File_Request_Flags
  <DataMember()> Public Version As Integer
  <DataMember()> Public ErrorCode As Integer
  <DataMember()> Public HasNonDataStreams As Boolean
  <DataMember()> Public NumStreams As Integer
  <DataMember()> Public LastWriteTime As Long
  <DataMember()> Public TotalFileSize As Long
  <DataMember()> Public RecoveredFileSize As Long
End Class

Partial Public Class MELRADEXFileRequest2
  <DataMember()> Public Flags As MELRADEX_File_Request_Flags2
  <DataMember()> Public NetType As Short
  <DataMember()> Public CurFileSize As Long
  <DataMember()> Public CurIOAttributes As IO.FileAttributes
  <DataMember()> Public CurLastWriteTime As Long
  <DataMember()> Public NewFileSize As Long
  <DataMember()> Public NewIOAttributes As IO.FileAttributes
  <DataMember()> Public NewCreateDate As DateTime
  <DataMember()> Public NewEventDate As DateTime
  <DataMember()> Public NewModificationDate As DateTime
  <DataMember()> Public NewLastAccessTime As Long
  <DataMember()> Public SecFlags As MELRADEX_File_Request_Flags2
  <DataMember()> Public SecInfo As Integer
  <DataMember()> Public SecurityDescriptor As Byte()
End Class

Partial Public Class MELRADEXSecurityDescriptor
  <DataMember()> Public Flags As MELRADEX_SecurityDescriptor_Flags
  <DataMember()> Public FilePath As MELRADEXPathInfo
  <DataMember()> Public NetType As Short
  <DataMember()> Public SecInfo As Integer
  <DataMember()> Public ErrorCode As Integer
  <IgnoreDataMember()> Public SecurityDescriptor As System.Security.AccessControl.CommonSecurityDescriptor

  ''' <summary>The descriptor in SDDL form, for the trace log.</summary>
  Public Shared Function TraceSecurityDescriptor(SD As System.Security.AccessControl.GenericSecurityDescriptor) As String
    If SD Is Nothing Then Return "SecurityDescriptor=(none)"
    Return "SecurityDescriptor=" & SD.GetSddlForm(System.Security.AccessControl.AccessControlSections.All)
  End Function
End Class

Partial Public Class MELRADEXFileUtility
  Public Enum MELRADEX_File_Utility_Req As Integer
    None = 0
    CloseFile
    HashSpecifyRange
  End Enum
  <Flags()> Public Enum RequestBitFlags As Integer
    None = 0
    ArchiveBundle = &H100
  End Enum
  <DataMember()> Public Request As MELRADEX_File_Utility_Req
  <DataMember()> Public Flags As Integer
  <DataMember()> Public ErrorCode As Integer
  <DataMember()> Public EventCategory As MELRADEXCommon.EventCategory
  <DataMember()> Public HashValue As Byte()
  <DataMember()> Public cbAllStreams As Long
  <DataMember()> Public cbDataStream As Long
End Class

Partial Public Class MELRADEXFindData
  ''' <summary>Bytes a serialized listing takes besides its members.</summary>
  Public Const ClassSizeWithoutDataMembers As Integer = 1024
  <DataMember()> Public RequestType As MELRADEXFindData_Requests
  <DataMember()> Public FileIOGuid As Guid
  <DataMember()> Public SearchPath As MELRADEXPathInfo
  <DataMember()> Public ServerName As String
  <DataMember()> Public PathUserName As String
  <DataMember()> Public PathPassword As String
  <DataMember()> Public IsFTPPath As Boolean
  <DataMember()> Public FtpProperties As MELRADEXFtpProperties
  <DataMember()> Public NetType As Short
  <DataMember()> Public StorageType As Integer
  <DataMember()> Public RequiredPrivileges As PelneVex.MELRADEXEnums.TokenPrivileges
  <DataMember()> Public FilesToReturn As Integer
  <DataMember()> Public FindDataMembers As List(Of MELRADEXFindDataMember)
  <DataMember()> Public ErrorCode As Integer
End Class

Partial Public Class MELRADEXFindDataMember
  <DataMember()> Public FileName As String
  <DataMember()> Public FileSize As Long
  <DataMember()> Public Created As DateTime
End Class

Partial Public Class MELRADEXVolumeInfoData
  <DataMember()> Public Path As String
  <DataMember()> Public VolumeName As String
  <DataMember()> Public FileSystemType As String
  <DataMember()> Public SerialNumber As Integer
  <DataMember()> Public MaxNameLength As Integer
  <DataMember()> Public Flags As Integer
  <DataMember()> Public ErrorCode As Integer
  <DataMember()> Public FreeBytesAvailable As Long
  <DataMember()> Public TotalNumberOfBytes As Long
  <DataMember()> Public TotalNumberOfFreeBytes As Long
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

Partial Public Class FileIOConnectData
  <Flags()> Public Enum ConnectFlags As Integer
    None = 0
    CanUseCredential = &H1
    ClientDropCallbacks = &H2
    MinimumProductVersionError = &H4
  End Enum
  <DataMember()> Public Flags As Integer
  <DataMember()> Public ComputerName As String
  <DataMember()> Public JobKey As Guid
  <DataMember()> Public ProductId As MELRADEXCommon.ProductIds
  <DataMember()> Public ProgramId As Integer
  <DataMember()> Public VersionString As String
  <DataMember()> Public VersionInt As Integer
  <DataMember()> Public PublicCert As String
  <DataMember()> Public ExData As MELRADEXExceptionData
End Class

Partial Public Class ConnectionStatus
  Public Enum ConnectionStatuses As Integer
    None = 0
    TestConnection
  End Enum
  <DataMember()> Public RequestId As Guid
  <DataMember()> Public ConnectionStatus As ConnectionStatuses
  <DataMember()> Public ClientMachineName As String
  <DataMember()> Public ViaMachineName As String
  <DataMember()> Public DestMachineName As String
  <DataMember()> Public exData As MELRADEXExceptionData
End Class

Partial Public Class MELRADEXCredentials
  <Flags()> Public Enum CredentialFlags As Integer
    None = 0
    UseWindowsCredentials = &H1
  End Enum
  <DataMember()> Public JobId As Guid
  <DataMember()> Public JobDisplayId As String
  <DataMember()> Public Flags As CredentialFlags
  <DataMember()> Public Latency As Double
  <DataMember()> Public ConnectionDB As String
  <DataMember()> Public Credentials As List(Of String)
End Class

Partial Public Class IOServiceStatus
  <Flags()> Public Enum SystemFeatures As Integer
    None = 0
    LockingDriver = &H1
    OutOfCopySlots = &H2
  End Enum
  <DataMember()> Public ServiceStartTime As DateTime
  <DataMember()> Public CurrentUTCTime As DateTime
  <DataMember()> Public DBDateZero As DateTime
  <DataMember()> Public TimeZoneUtcOffset As Integer
  <DataMember()> Public ServiceVersion As Integer
  <DataMember()> Public ServiceRelease As Integer
  <DataMember()> Public ServiceVersionString As String
  <DataMember()> Public OSVersionString As String
  <DataMember()> Public RDCVersion As Integer
  <DataMember()> Public MinimumRDCVersion As Integer
  <DataMember()> Public StatusMessage As String
  <DataMember()> Public SystemFeatureFlags As SystemFeatures
  <DataMember()> Public ConnectionsLatency As Dictionary(Of String, Double)
End Class

Partial Public Class FileActionStatus
  <DataMember()> Public LastActionActivityCheck As DateTime
  <DataMember()> Public RetransmitsPerSec As Double
End Class

Partial Public Class FileBuffer
  ''' <summary>The sequence number under which the buffer is (re)sent.</summary>
  <DataMember()> Public CurSequenceNumber As Long
End Class
