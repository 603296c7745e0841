Imports System.Runtime.InteropServices

' Added by the file-IO helper (016/017): the Win32 types that the file-IO service names, with the
' values Windows defines for them (winbase.h, winnt.h, winerror.h).
Namespace Global.PelneVex
Partial Public Class WinAPIs
  Public Enum APIErrors As Integer
    ERROR_SUCCESS = 0
    NO_ERROR = 0
    NOERROR = 0
    OK = 0
    ERROR_INVALID_FUNCTION = 1
    ERROR_FILE_NOT_FOUND = 2
    ERROR_PATH_NOT_FOUND = 3
    ERROR_ACCESS_DENIED = 5
    ERROR_INVALID_DATA = 13
    ERROR_NO_MORE_FILES = 18
    ERROR_SHARING_VIOLATION = 32
    ERROR_LOCK_VIOLATION = 33
    ERROR_NOT_SUPPORTED = 50
    ERROR_NETNAME_DELETED = 64
    ERROR_FILE_EXISTS = 80
    INVALID_PARAMETER = 87
    ERROR_ALREADY_EXISTS = 183
    ERROR_CANCELLED = 1223
    ERROR_PRIVILEGE_NOT_HELD = 1314
    ERROR_INTERNET_TIMEOUT = 12002
  End Enum

  Public Enum StreamIds As Integer
    BACKUP_DATA = 1
    BACKUP_EA_DATA = 2
    BACKUP_SECURITY = 3
    BACKUP_ALTERNATE_DATA = 4
    BACKUP_LINK = 5
    BACKUP_PROPERTY_DATA = 6
    BACKUP_OBJECT_ID = 7
    BACKUP_REPARSE_DATA = 8
    BACKUP_SPARSE_BLOCK = 9
    BACKUP_TXFS_DATA = 10
  End Enum

  <Flags()> Public Enum StreamAttributes As Integer
    BACKUP_ATTR_NORMAL = 0
    BACKUP_ATTR_MODIFIED_WHEN_READ = 1
    BACKUP_ATTR_CONTAINS_SECURITY = 2
    BACKUP_ATTR_SUB_STREAMS_SUPPORTED = 4
    BACKUP_ATTR_FILE_OWNER_OK = 8
  End Enum

  ''' <summary>The header that BackupRead puts before each stream (20 bytes, name follows).</summary>
  <StructLayout(LayoutKind.Sequential, Pack:=4)>
  Public Structure WIN32_STREAM_ID
    Public dwStreamId As StreamIds
    Public dwStreamAttributes As StreamAttributes
    Public Size As Long
    Public dwStreamNameSize As Integer
  End Structure

  <Flags()> Public Enum SECURITY_INFORMATION As UInteger
    None = 0
    OWNER_SECURITY_INFORMATION = &H1UI
    GROUP_SECURITY_INFORMATION = &H2UI
    DACL_SECURITY_INFORMATION = &H4UI
    SACL_SECURITY_INFORMATION = &H8UI
    UNPROTECTED_SACL_SECURITY_INFORMATION = &H10000000UI
    UNPROTECTED_DACL_SECURITY_INFORMATION = &H20000000UI
    PROTECTED_SACL_SECURITY_INFORMATION = &H40000000UI
    PROTECTED_DACL_SECURITY_INFORMATION = &H80000000UI
    ' 009's names (the worker)
    AUDIT_SECURITY_INFORMATION = SACL_SECURITY_INFORMATION
    DiskAccessControl = DACL_SECURITY_INFORMATION
    OwnerSecurity = OWNER_SECURITY_INFORMATION
    SystemSecurity = SACL_SECURITY_INFORMATION
  End Enum

  <Flags()> Public Enum FileSystemFeature As Integer
    Case_Sensitive_Search = &H1
    File_Case_Preserved_Names = &H2
    Unicode_On_Disk = &H4
    Persistent_ACLs = &H8
    FS_FileCompression = &H10
    Volume_Files_Compressed = &H8000
    ' the journal service's (018) names
    CaseSensitiveSearch = &H1
    CasePreservedNames = &H2
    UnicodeOnDisk = &H4
    PersistentACLS = &H8
    FileCompression = &H10
    VolumeQuotas = &H20
    SupportsSparseFiles = &H40
    SupportsReparsePoints = &H80
    VolumeIsCompressed = &H8000
    SupportsObjectIDs = &H10000
    SupportsEncryption = &H20000
    NamedStreams = &H40000
    ReadOnlyVolume = &H80000
    SupportsUsnJournal = &H2000000
  End Enum

  Public Enum DriveType As Integer
    DRIVE_UNKNOWN = 0
    DRIVE_NO_ROOT_DIR = 1
    DRIVE_REMOVABLE = 2
    DRIVE_FIXED = 3
    DRIVE_NETWORK = 4
    DRIVE_CDROM = 5
    DRIVE_RAMDISK = 6
  End Enum
End Class

Partial Public Class MELRADEXEnums
  <Flags()> Public Enum AccessFlags As UInteger
    Read_Data = &H1UI
    Write_Data = &H2UI
    WRITE = &H2UI
    READ_CONTROL = &H20000UI
    WRITE_DAC = &H40000UI
    WRITE_OWNER = &H80000UI
    ACCESS_SYSTEM_SECURITY = &H1000000UI
    GENERIC_WRITE = &H40000000UI
    GENERIC_READ = &H80000000UI
    GenericRead = GENERIC_READ
    CACHE_DATA = 0 ' no bit of its own in the Windows access mask
  End Enum

  <Flags()> Public Enum ShareFlags As UInteger
    None = 0
    FILE_SHARE_NONE = 0
    FILE_SHARE_READ = 1
    Read = 1
    FILE_SHARE_WRITE = 2
    FILE_SHARE_READWRITE = 3
    ShareDelete = 4
    FILE_SHARE_DELETE = 4
  End Enum

  Public Enum CreationFlags As UInteger
    CREATE_NEW = 1
    CREATE_ALWAYS = 2
    CreateAlways = 2
    OPEN_EXISTING = 3
    OpenExisting = 3
    OpenFile = 3
    OPEN_ALWAYS = 4
  End Enum

  <Flags()> Public Enum FileFlags As UInteger
    NoBuffering = &H20000000UI
    RandomAccess = &H10000000UI
    FILE_FLAG_SEQUENTIAL_SCAN = &H8000000UI
    SequentialScan = &H8000000UI
    FILE_FLAG_BACKUP_SEMANTICS = &H2000000UI
    BackupSemantics = &H2000000UI
    FILE_FLAG_OPEN_REPARSE_POINT = &H200000UI
  End Enum

  ''' <summary>How an item is stored or handled inside an archive or a restore.</summary>
  Public Enum ArchInternalTypes As Integer
    NormalFile = 0
    Alter_File
    Alter_FileMFT
    Alter_Folder
    Alter_FolderMFT
    Cab
    DateVersion
    Delete_File
    Delete_Folder
    Exe
    FileCatalystZipz
    InstallMaster
    LocalArchive
    LocalCDWrite
    LocalDVDWrite
    MFTDateVersion
    MTRestoreEmptyFolder
    MTRestoreTempFile
    MelradexZipFileStream
    Obnetra_Custom_Per_File
    Obnetra_Custom_Per_Folder
    Reparse
    RestoreEmptyFolder
    RestoreTempFile
    SecuritySimStream
    SecurityStream
    WindowsCompressedFolder
    ZIP
    ZipFile
    ' 009's names (the worker)
    ArchAttrFile = 29
    ArchAttrFileLinkDeleted = 30
    ArchInternal_AgedByDays = 31
    ArchInternal_AgedByHours = 32
    ArchInternal_DateTimeStamp = 33
    ArchInternal_Force = 34
    ARCHIVE_FILE = NormalFile
    ARCHIVE_FOLDER = 35
    ARCHIVE_SKIP_FOLDER = 36
    ARCHIVE_SKPDATA_FOLDER = 37
    ARCHIVE_UNSPECIFIED = NormalFile
    archiveNone = NormalFile
    ArchNone = NormalFile
    atDFFile = 38
    atFile = NormalFile
    atIdent = 39
    atIFile = 40
    atPreview = 41
    atPrvFolder = 42
    atPrvRFile = 43
    atRFile = 44
    atRootDir = 45
    Backup_Plus_Ext = 46
    Backup_Plus_Ext_Obsolete = 47
    BARCTDCopy = 48
    BARCTDVault = 49
    eArchiveDeleted = 50
    eArchiveFromTypeZip = 51
    eArchiveObjectCopy = 52
    eArchiveObjectDeletedAlt = 53
    eArchiveReplica = 54
    eArchiveToTypeZip = 55
    eArchiveVersion = 56
    eArchStamp = 57
    eAttr = 58
    eAttrCr = 59
    eDelete = 60
    eDirAdd = 61
    eDirAddCr = 62
    eDirDel = 63
    eFile = NormalFile
    eFileCr = 64
    eNotArchive = NormalFile
    iNoArchiveType = NormalFile
    LinkToCollapseVerion = 65
    LinkToDeletedFile = 66
    LinkToMostRecent = 67
    None = NormalFile
    SKIPDATA_FOLDER = 68
  End Enum

End Class
End Namespace
