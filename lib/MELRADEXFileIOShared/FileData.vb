' Data of the file-IO calls (016/017 FileIO, FileIOItem, FileTask): file requests, find data,
' security descriptors, volume information. The nested enums hold the members their callers name.

''' <summary>How a file is to be opened and copied.</summary>
<DataContract()> Public Class MELRADEXFileRequest
    <Flags()> Public Enum MELRADEX_File_Request_Flags As Long
        None = 0
        AttributeChanged = &H1L
        BackupAndRestore = &H2L
        BackupRead = &H4L
        BackupSecurity = &H8L
        BackupWrite = &H10L
        CopyDeltaIfPossible = &H20L
        CopyDest = &H40L
        CopySecurity = &H80L
        CreateFileNoOverwrite = &H100L
        DeltaCopyOption = &H200L
        Do_Not_Overwrite_Folder_or_File = &H400L
        DoNotBackup = &H800L
        EFS = &H1000L
        EnableFSCTL_SET_SPARSE = &H2000L
        EnableVSS = &H4000L
        File_Is_Seed = &H8000L
        File_Version_Not_Same_As_Source = &H10000L
        Has_EAStreams = &H20000L
        Is_MT_Enabled = &H40000L
        MELRADEX_DESTINATION_FILE = &H80000L
        Melradex_File_Request_Expired_Snapshot_On_Success = &H100000L
        MELRADEX_NO_VSS_WAIT = &H200000L
        Optional_File_Does_Not_Exist = &H400000L
        Overwrite_Archive_Files = &H800000L
        Overwrite_Read_Only_Files = &H1000000L
        PreserveOutputRedFile = &H2000000L
        ReadOnlySource = &H4000000L
        RestoreSecurity = &H8000000L
        RetryShareFlags = &H10000000L
        ReturnedFileInfo = &H20000000L
        SecurityInfoOnly = &H40000000L
        Shareable = &H80000000L
        SharingViolation = &H100000000L
        SparseFile = &H200000000L
        TempDestWillExist = &H400000000L
        TempFileRename = &H800000000L
        Use_VSS_Snapshot_One_Time = &H1000000000L
        UseBackupWrite = &H2000000000L
        UseNonBackupIO = &H4000000000L
        UseNonBufferedIO = &H8000000000L
        UseTempName = &H10000000000L
        UseVSS = &H20000000000L
        Verify_On_Close = &H40000000000L
        VerifyDests = &H80000000000L
        WriteNewStreams = &H100000000000L
        WriteToTempFile = &H200000000000L
        HistoryErrorCount = &H400000000000L
        ' Passed to CreateFile as its flag (017 FileIOItem.CloseSuccess): Windows' FILE_FLAG_BACKUP_SEMANTICS.
        MELRADEX_BACKUP_SEMANTICS = &H2000000L
        Melradex_File_Request_Snapshot_requested = &H1000000000000L
        NeedSavePassword_ToCache = &H2000000000000L
        NonBlocking = &H4000000000000L
        ReturnedCRC = &H8000000000000L
        Use_VSS_Snapshot = &H10000000000000L
        ArchiveUsesHardLinks = &H20000000000000L
        BlockCountSupportedWithHashes = &H40000000000000L
        CreateArchive = &H80000000000000L
        CreateSnapShotDest = &H100000000000000L
        DeltasSupported = &H200000000000000L
        ReUseOldSnapshot = &H400000000000000L
        ' The older files' SPI_FileRequest_ names (016/017).
        SPI_FileRequest_SetSourceAttr = &H800000000000000L
        SPI_FileRequest_SetDestAttr = &H1000000000000000L
        SPI_FileRequest_CalcChecksum = &H2000000000000000L
        SPI_FileRequest_SkipIfInUse = &H4000000000000000L
        SPI_FileRequest_LockDestinationAfterCopy = &H8000000000000000L
        SPI_FileRequest_BackupMode = BackupAndRestore
        ' The older files' name (016 FileTask.CopyOpenSource) for a source opened to read all of its streams,
        ' whose destinations must take streams (every bit is taken, so it shares BackupRead's).
        SPI_FileRequest_Action = BackupRead
    End Enum

    ' The older engine's flag names (a flag set of their own).
    <Flags()> Public Enum SPI_File_Request_Flags As Long
        None = 0
        DeltaData = &H1L
        dwFlagsAndAttributes_FILE_FLAG_BACKUP_SEMANTICS = &H2L
        dwFlagsAndAttributes_SPI_FILE_FLAG_BACKUP_READ = &H4L
        dwFlagsAndAttributes_SPI_FILE_FLAG_NO_OPLOCK = &H8L
        dwFlagsAndAttributes_SPI_FILE_FLAG_SQL_BACKUP_WAIT = &H10L
        FF_dwCreationDisposition_RenameFile_ReplaceIfExists = &H20L
        File_Action_Create_Hardlink = &H40L
        SPI_Bkup_operation = &H80L
        SPI_FileRequest_Action = &H100L
        SPI_FileRequest_BackupMode = &H200L
        SPI_FileRequest_CalcChecksum = &H400L
        SPI_FileRequest_LockDestinationAfterCopy = &H800L
        SPI_FileRequest_SetDestAttr = &H1000L
        SPI_FileRequest_SetSourceAttr = &H2000L
        SPI_FileRequest_SkipIfInUse = &H4000L
        SPI_Open_Archive = &H8000L
        SPI_Open_DestAttr = &H10000L
        SPI_Open_DestChgModFileDate = &H20000L
        SPI_Open_DestRead_AWO = &H40000L
        SPI_Open_Encrypted = &H80000L
        SPI_Open_IsDir = &H100000L
        SPI_Open_MetaData = &H200000L
        SPI_Open_NoDelta = &H400000L
        SPI_Open_PriorArch = &H800000L
        SPI_Open_ReadDenied_AWO = &H1000000L
        SPI_Open_SuperDiff = &H2000000L
        SPI_Open_XferOverFtp = &H4000000L
        SPIWin32_dwCreationDisposition_AllowRuleChangeOverride = &H8000000L
        SPIWin32_dwFlagsAndAttributes_SPIFileFlagUseDeltas = &H10000000L
    End Enum

    <DataMember()> Public Flags As MELRADEX_File_Request_Flags
    <DataMember()> Public FileName As MELRADEXPathInfo
    <DataMember()> Public DeltaPath As MELRADEXPathInfo
    <DataMember()> Public TempName As String
    <DataMember()> Public FileAccess As Integer
    <DataMember()> Public FileShareMode As Integer
    <DataMember()> Public FileDisposition As Integer
    <DataMember()> Public FileFlagsAttr As Integer
    <DataMember()> Public FileHTemplate As IntPtr
    <DataMember()> Public ErrorCode As Integer
    <DataMember()> Public TotalFileSize As Long
    <DataMember()> Public RecoveredFileSize As Long
    <DataMember()> Public LastWriteTime As Long
    <DataMember()> Public NumStreams As Integer
    <DataMember()> Public HasNonDataStreams As Boolean
    <DataMember()> Public FileRequest2 As MELRADEXFileRequest2
End Class

''' <summary>The second part of a file request: what an open found (Cur*) and what the copy is to give
''' the file (New*); an action path carries one as its SuperOpenParams.</summary>
<DataContract()> Public Class MELRADEXFileRequest2
    <Flags()> Public Enum MELRADEX_File_Request_Flags2 As Long
        None = 0
        BackupCreationTime = &H1L
        CanRetryShareFlags = &H2L
        DestinationIsDir = &H4L
        FailIfExists = &H8L
        IsEncrypted = &H10L
        MaybeTransientFileErr = &H20L
        MELRADEX_COMPRESSED_DISABLE_BACKUP = &H40L
        MELRADEX_COMPRESSED_RESET_TIMES = &H80L
        MELRADEX_COMPRESSED_SET = &H100L
        MELRADEX_COPY_FILE_ATTRIB_SOURCE_FOLDER = &H200L
        MELRADEX_COPYFILE_COPY_SEC_ALL = &H400L
        MELRADEX_DISABLE_COPY_SPARSE = &H800L
        MELRADEX_GEN_SAME_VOLUME_NAME = &H1000L
        MELRADEX_IGNORE_OPEN = &H2000L
        MELRADEX_PRESERVE_ATTRIBUTES = &H4000L
        MELRADEX_READ_ONLY_LAST_ACCESS = &H8000L
        MELRADEX_RENAME = &H10000L
        MELRADEX_SECURITY_DESC_IS_DACL = &H20000L
        MELRADEX_SECURITY_DESC_IS_SACL = &H40000L
        NeedsVSSLocks = &H80000L
        NewFile = &H100000L
        OpenReparsePoint = &H200000L
        OverwriteFile = &H400000L
        ReplaceFile = &H800000L
        SourceIsDir = &H1000000L
        UseBackupRestore = &H2000000L
        Melradex_File_Request2_Use_VSSNetworkPath = &H4000000L
        Use_VS_Snapshot_Optional = &H8000000L
        UseThroughput = &H10000000L
        ' The worker's own flags (its older engine's SPI_File_Request_Flags2), carried in these Flags
        ' (a DataContract enum carries only its members) and not acted on by the service.
        File_Request2_AttribsNoSecurity = &H100000000L
        File_Request2_CopyACL = &H200000000L
        File_Request2_CreateTime = &H400000000L
        File_Request2_DeleteArchTemp = &H800000000L
        File_Request2_IsLargeFile = &H1000000000L
        File_Request2_KeepCreateDate = &H2000000000L
        File_Request2_LeaveArchTemp = &H4000000000L
        File_Request2_LeaveArchTempDest = &H8000000000L
        File_Request2_QueryModificationTime = &H10000000000L
        File_Request2_SetArchTemp = &H20000000000L
        File_Request2_SetTimeAfterAttributes = &H40000000000L
        File_Request2_SetTimes = &H80000000000L
        File_Request2_TimeoutBlock = &H100000000000L
        File_Request2_TimeoutShareDenyRead = &H200000000000L
        GetCurrentArchiveBit = &H400000000000L
        PathRelativeToOpenedFolder = &H800000000000L
        PerformSourceAndDestinationShadowFileListCFOnly = &H1000000000000L
        SkipSourceVerify = &H2000000000000L
        SPIWin_Req2_dwFlags3_AllowChangeForAllFiles = &H4000000000000L
        SPIWin_Req2_dwFlags3_AllowRuleChangeOverRide = &H8000000000000L
    End Enum

    ' The older engine's flag names, which the worker sets in the same Flags as the file-IO service's
    ' own (MELRADEX_File_Request_Flags2): each is the service's member of that name, above the
    ' service's bits (File_Request2_DeleteArchTemp as &H8 was the service's FailIfExists, and a copy
    ' over an existing destination failed).
    <Flags()> Public Enum SPI_File_Request_Flags2 As Long
        None = 0
        File_Request2_AttribsNoSecurity = MELRADEX_File_Request_Flags2.File_Request2_AttribsNoSecurity
        File_Request2_CopyACL = MELRADEX_File_Request_Flags2.File_Request2_CopyACL
        File_Request2_CreateTime = MELRADEX_File_Request_Flags2.File_Request2_CreateTime
        File_Request2_DeleteArchTemp = MELRADEX_File_Request_Flags2.File_Request2_DeleteArchTemp
        File_Request2_IsLargeFile = MELRADEX_File_Request_Flags2.File_Request2_IsLargeFile
        File_Request2_KeepCreateDate = MELRADEX_File_Request_Flags2.File_Request2_KeepCreateDate
        File_Request2_LeaveArchTemp = MELRADEX_File_Request_Flags2.File_Request2_LeaveArchTemp
        File_Request2_LeaveArchTempDest = MELRADEX_File_Request_Flags2.File_Request2_LeaveArchTempDest
        File_Request2_QueryModificationTime = MELRADEX_File_Request_Flags2.File_Request2_QueryModificationTime
        File_Request2_SetArchTemp = MELRADEX_File_Request_Flags2.File_Request2_SetArchTemp
        File_Request2_SetTimeAfterAttributes = MELRADEX_File_Request_Flags2.File_Request2_SetTimeAfterAttributes
        File_Request2_SetTimes = MELRADEX_File_Request_Flags2.File_Request2_SetTimes
        File_Request2_TimeoutBlock = MELRADEX_File_Request_Flags2.File_Request2_TimeoutBlock
        File_Request2_TimeoutShareDenyRead = MELRADEX_File_Request_Flags2.File_Request2_TimeoutShareDenyRead
        GetCurrentArchiveBit = MELRADEX_File_Request_Flags2.GetCurrentArchiveBit
        PathRelativeToOpenedFolder = MELRADEX_File_Request_Flags2.PathRelativeToOpenedFolder
        PerformSourceAndDestinationShadowFileListCFOnly = MELRADEX_File_Request_Flags2.PerformSourceAndDestinationShadowFileListCFOnly
        SkipSourceVerify = MELRADEX_File_Request_Flags2.SkipSourceVerify
        SPIWin_Req2_dwFlags3_AllowChangeForAllFiles = MELRADEX_File_Request_Flags2.SPIWin_Req2_dwFlags3_AllowChangeForAllFiles
        SPIWin_Req2_dwFlags3_AllowRuleChangeOverRide = MELRADEX_File_Request_Flags2.SPIWin_Req2_dwFlags3_AllowRuleChangeOverRide
    End Enum

    <DataMember()> Public Flags As MELRADEX_File_Request_Flags2
    <DataMember()> Public NetType As Short
    <DataMember()> Public CurIOAttributes As IO.FileAttributes
    <DataMember()> Public CurFileSize As Long
    <DataMember()> Public CurLastWriteTime As Long
    <DataMember()> Public CurModificationDate As DateTime
    <DataMember()> Public NewIOAttributes As IO.FileAttributes
    <DataMember()> Public NewFileSize As Long
    <DataMember()> Public NewLastWriteTime As Long
    <DataMember()> Public NewCreationTime As Long
    <DataMember()> Public NewCreateDate As DateTime
    <DataMember()> Public NewModificationDate As DateTime
    <DataMember()> Public NewLastAccessDate As DateTime
    <DataMember()> Public NewEventDate As DateTime
    <DataMember()> Public BkupFileCreateDate As DateTime
    <DataMember()> Public BackupCreateDate As DateTime
    <DataMember()> Public SecurityDescriptor As Byte()
    <DataMember()> Public SecFlags As MELRADEXSecurityDescriptor.MELRADEX_SecurityDescriptor_Flags
    <DataMember()> Public SecInfo As Integer

    ''' <summary>The item's attributes now, under the worker's name (009, 028): the same value as
    ''' CurIOAttributes, which the file-IO service reads.</summary>
    Public Property CurAttributes As Integer
        Get
            Return CInt(CurIOAttributes)
        End Get
        Set(value As Integer)
            CurIOAttributes = CType(value, IO.FileAttributes)
        End Set
    End Property

    ''' <summary>The attributes the item is to get (a copy's destination takes the source's), under the
    ''' worker's name: the same value as NewIOAttributes, which the file-IO service sets.</summary>
    Public Property NewAttributes As Integer
        Get
            Return CInt(NewIOAttributes)
        End Get
        Set(value As Integer)
            NewIOAttributes = CType(value, IO.FileAttributes)
        End Set
    End Property
End Class

''' <summary>A file's security descriptor as it travels between services.</summary>
<DataContract()> Public Class MELRADEXSecurityDescriptor
    <Flags()> Public Enum MELRADEX_SecurityDescriptor_Flags
        None = 0
        AllStreamsRequired = &H1
        Exists = &H2
        Native = &H4
        NativeOnly = &H8
        NoAPI = &H10
        NoFCOpen = &H20
        NoMelradexLogging = &H40
        NoSTM = &H80
        SkipTraceLogging = &H100
        Streamed = &H200
        Encrypted = &H400
        ' The worker's flags (the older engine's names) that it sets in SecFlags: members here too,
        ' so that a request carrying them can be sent.
        ExcludeStandardDirectoryPermissions = SPI_SecurityDescriptor_Flags.ExcludeStandardDirectoryPermissions
        ExcludeStandardFilePermissions = SPI_SecurityDescriptor_Flags.ExcludeStandardFilePermissions
        GenerateCi = SPI_SecurityDescriptor_Flags.GenerateCi
        GenerateEx = SPI_SecurityDescriptor_Flags.GenerateEx
        SaveAuditing = SPI_SecurityDescriptor_Flags.SaveAuditing
        TraceSecurity = SPI_SecurityDescriptor_Flags.TraceSecurity
    End Enum

    ' The older engine's flag names (a flag set of their own).
    <Flags()> Public Enum SPI_SecurityDescriptor_Flags
        None = 0
        ExcludeStandardDirectoryPermissions = &H10000
        ExcludeStandardFilePermissions = &H20000
        GenerateCi = &H40000
        GenerateEx = &H80000
        SaveAuditing = &H100000
        SPI_SD_F_GROUP = &H200000
        SPI_SD_F_SEARCHINGROUP = &H400000
        SuppressTrace = &H800000
        TraceSecurity = &H1000000
        WriteAltStream = &H2000000
        WriteSimStream = &H4000000
    End Enum

    <DataMember()> Public Flags As MELRADEX_SecurityDescriptor_Flags
    <DataMember()> Public FilePath As MELRADEXPathInfo
    <DataMember()> Public SecInfo As Integer
    <DataMember()> Public NetType As Short
    <DataMember()> Public ErrorCode As Integer
    <DataMember()> Private m_BinaryForm As Byte()
    <DataMember()> Private m_IsContainer As Boolean

    ''' <summary>The descriptor; it travels in its binary form.</summary>
    Public Property SecurityDescriptor As System.Security.AccessControl.CommonSecurityDescriptor
        Get
            If m_BinaryForm Is Nothing Then Return Nothing
            Return New System.Security.AccessControl.CommonSecurityDescriptor(m_IsContainer, False, m_BinaryForm, 0)
        End Get
        Set(value As System.Security.AccessControl.CommonSecurityDescriptor)
            If value Is Nothing Then
                m_BinaryForm = Nothing
                Return
            End If
            m_IsContainer = value.IsContainer
            ReDim m_BinaryForm(value.BinaryLength - 1)
            value.GetBinaryForm(m_BinaryForm, 0)
        End Set
    End Property

    ''' <summary>
    ''' True when Other holds the same parts of a descriptor as this one, for the parts that SecInfo
    ''' names (owner, group, permissions, auditing); the worker's comparison of a source's security
    ''' with a destination's.
    ''' </summary>
    Public Function CompareSecurity(Other As System.Security.AccessControl.CommonSecurityDescriptor) As Boolean
        Dim Sections As System.Security.AccessControl.AccessControlSections = System.Security.AccessControl.AccessControlSections.None
        If (SecInfo And PelneVex.WinAPIs.SECURITY_INFORMATION.OWNER_SECURITY_INFORMATION) <> 0 Then Sections = Sections Or System.Security.AccessControl.AccessControlSections.Owner
        If (SecInfo And PelneVex.WinAPIs.SECURITY_INFORMATION.GROUP_SECURITY_INFORMATION) <> 0 Then Sections = Sections Or System.Security.AccessControl.AccessControlSections.Group
        If (SecInfo And PelneVex.WinAPIs.SECURITY_INFORMATION.DACL_SECURITY_INFORMATION) <> 0 Then Sections = Sections Or System.Security.AccessControl.AccessControlSections.Access
        If (SecInfo And PelneVex.WinAPIs.SECURITY_INFORMATION.SACL_SECURITY_INFORMATION) <> 0 Then Sections = Sections Or System.Security.AccessControl.AccessControlSections.Audit
        Dim Mine As System.Security.AccessControl.CommonSecurityDescriptor = SecurityDescriptor
        If Mine Is Nothing OrElse Other Is Nothing Then Return Mine Is Other
        Return Mine.GetSddlForm(Sections) = Other.GetSddlForm(Sections)
    End Function

    ''' <summary>The descriptor in SDDL, for the log.</summary>
    Public Shared Function TraceSecurityDescriptor(Descriptor As System.Security.AccessControl.GenericSecurityDescriptor) As String
        If Descriptor Is Nothing Then Return "(no security descriptor)"
        Return Descriptor.GetSddlForm(System.Security.AccessControl.AccessControlSections.All)
    End Function
End Class

''' <summary>A file utility request (close, delete, delta final).</summary>
<DataContract()> Public Class MELRADEXFileUtility
    <Flags()> Public Enum MELRADEX_File_Utility_Flags
        None = 0
        CloseSuccess = &H1
        DeleteFile = &H2
        DeltaFinal = &H4
    End Enum

    <Flags()> Public Enum MELRADEX_File_Utility_Req
        None = 0
        CloseFile = &H1
        HashSpecifyRange = &H2
    End Enum

    <DataMember()> Public Request As MELRADEX_File_Utility_Req
    <DataMember()> Public Flags As MELRADEX_File_Flags
    <DataMember()> Public EventCategory As DorleTra.MELRADEXCommon.EventCategory
    <DataMember()> Public ErrorCode As Integer
    <DataMember()> Public HashValue As Byte()
    <DataMember()> Public cbDataStream As Long
    <DataMember()> Public cbAllStreams As Long
End Class

''' <summary>A directory listing in progress and the entries it returned.</summary>
<DataContract()> Public Class MELRADEXFindData
    Public Enum MELRADEXFindData_Requests
        FindClose
        FindFirst
        FindNext
        GetFiles
        GetFindData
    End Enum

    ' The older engine's names, which the worker sets: each takes the value of the service's
    ' request that carries it out (FileTask's FindData dispatch). None is ours, none of them.
    Public Enum SPIFindData_Requests
        None = -1
        Close = MELRADEXFindData_Requests.FindClose
        First = MELRADEXFindData_Requests.FindFirst
        GetInfo = MELRADEXFindData_Requests.GetFindData
        GetNextFindDataMember = MELRADEXFindData_Requests.FindNext
        IO_SearchBegin = MELRADEXFindData_Requests.FindFirst
        IO_SearchEnd = MELRADEXFindData_Requests.FindClose
        IO_SearchNext = MELRADEXFindData_Requests.FindNext
    End Enum
    <Flags()> Public Enum SPIFindData_Flags
        None = 0
        IsSnapshotCapable = &H1
        IsUdf = &H2
        NoByteCounters = &H4
    End Enum
    <Flags()> Public Enum SPIFindData_FilesToReturns
        None = 0
        AllFiles = &H1
        CacheInSuperMembers = &H2
        Directories = &H4
    End Enum

    <DataMember()> Public RequestType As MELRADEXFindData_Requests
    <DataMember()> Public FileIOGuid As Guid
    <DataMember()> Public SearchPath As MELRADEXPathInfo
    <DataMember()> Public ServerName As String
    <DataMember()> Public PathUserName As String
    <DataMember()> Public PathPassword As String
    <DataMember()> Public IsFTPPath As Boolean
    <DataMember()> Public FtpProperties As MELRADEXFtpProperties
    <DataMember()> Public StorageType As Integer
    <DataMember()> Public NetType As Short
    <DataMember()> Public FilesToReturn As Integer
    <DataMember()> Public ErrorCode As Integer
    <DataMember()> Public FindDataMembers As MELRADEXFindDataMember()

    ''' <summary>Bytes a serialized MELRADEXFindData takes besides its entries (what a block has left for entries).</summary>
    Public ReadOnly Property ClassSizeWithoutDataMembers As Integer
        Get
            Dim Copy As MELRADEXFindData = DirectCast(MemberwiseClone(), MELRADEXFindData)
            Copy.FindDataMembers = Nothing
            Dim Serializer As New DataContractSerializer(GetType(MELRADEXFindData))
            Using Buffer As New IO.MemoryStream()
                Serializer.WriteObject(Buffer, Copy)
                Return CInt(Buffer.Length)
            End Using
        End Get
    End Property
End Class

''' <summary>One entry of a directory listing.</summary>
<DataContract()> Public Class MELRADEXFindDataMember
    <DataMember()> Public FileName As String
    <DataMember()> Public FileSize As Long
    <DataMember()> Public Created As DateTime
    <DataMember()> Public Modified As DateTime
    <DataMember()> Public Accessed As DateTime
    <DataMember()> Public ftLastWriteTime As Long
    <DataMember()> Public ftLastAccessTime As Long
    <DataMember()> Public dwFileAttributes As Integer
    <DataMember()> Public ReparsePath As String
    <DataMember()> Public Security As Byte()
    <DataMember()> Public SecurityError As Integer

    Public ReadOnly Property FileIOAttributes As IO.FileAttributes
        Get
            Return CType(dwFileAttributes, IO.FileAttributes)
        End Get
    End Property
End Class

''' <summary>What a volume reports of itself.</summary>
<DataContract()> Public Class MELRADEXVolumeInfoData
    <DataMember()> Public Path As String
    <DataMember()> Public AgentReg1 As String
    <DataMember()> Public AgentReg2 As String
    <DataMember()> Public ErrorCode As Integer
    <DataMember()> Public ServerName As String
    <DataMember()> Public VolumeName As String
    <DataMember()> Public FileSystemType As String
    <DataMember()> Public DriveType As Integer
    <DataMember()> Public SerialNumber As Integer
    <DataMember()> Public MaxNameLength As Integer
    <DataMember()> Public Flags As Integer
    <DataMember()> Public RequiredPrivileges As Integer
    <DataMember()> Public FreeBytesAvailable As Long
    <DataMember()> Public TotalNumberOfFreeBytes As Long
End Class

''' <summary>The connection settings of an FTP path.</summary>
<DataContract()> Public Class MELRADEXFtpProperties
    <DataMember()> Public HostName As String
    <DataMember()> Public PortNumber As Integer
    <DataMember()> Public Flags As Integer
    <DataMember()> Public ForceUDP As Boolean
    <DataMember()> Public IsFileCatalystServer As Boolean
End Class

''' <summary>Flags of a file utility request. The field also carries MELRADEX_File_Utility_Flags
''' (set by the service's close): a close asked to delete the file is the one that deletes its
''' target, so those two meet; the archive-extract bit is ours, clear of the others.</summary>
<Flags()> Public Enum MELRADEX_File_Flags
    None = 0
    MELRADEX_DELETETARGETONFAILURE = MELRADEXFileUtility.MELRADEX_File_Utility_Flags.DeleteFile
    MELRADEX_ARCHIVE_EXTRACT = &H10
End Enum

''' <summary>The file utility's requests under the service's names (bits above MELRADEX_File_Utility_Req's).</summary>
<Flags()> Public Enum FileUtilityRequests
    None = 0
    FU_CalculateFileHash = &H100
    FU_CopyFileLocal = &H200
End Enum

