Imports System.Runtime.InteropServices

' The Win32 types that the file-IO service (016/017) names, with the
' values Windows defines for them (winbase.h, winnt.h, winerror.h).
Namespace Global.PelneVex
Partial Public Class WinAPIs
  ''' <summary>
  ''' Several names share one value: four names for 0, and FileNotFound equals ERROR_FILE_NOT_FOUND.
  ''' Compare by value, because Enum.ToString on a shared value may return any one of its names.
  ''' </summary>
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
    ' the worker's (009) names, with the Windows SDK's values
    FileNotFound = ERROR_FILE_NOT_FOUND
    PathNotFound = ERROR_PATH_NOT_FOUND
    InvalidDrive = 15 ' ERROR_INVALID_DRIVE
    NotReady = 21 ' ERROR_NOT_READY
    BadNetPath = 53 ' ERROR_BAD_NETPATH
    NetNameDeleted = ERROR_NETNAME_DELETED
    BadNetName = 67 ' ERROR_BAD_NET_NAME
    DeviceDoesNotExist = 433 ' ERROR_DEVICE_DOES_NOT_EXIST
    BadDevice = 1200 ' ERROR_BAD_DEVICE
    ConnectionUnavailable = 1201 ' ERROR_CONNECTION_UNAVAIL
    NoNetOrBadPath = 1203 ' ERROR_NO_NET_OR_BAD_PATH
    NoNetwork = 1222 ' ERROR_NO_NETWORK
    NetworkUnreachable = 1231 ' ERROR_NETWORK_UNREACHABLE
    ' the file-IO service's (016), with the Windows SDK's values
    ERROR_HANDLE_EOF = 38
    ERROR_IO_INCOMPLETE = 996
    ERROR_DIR_NOT_EMPTY = 145
    ''' <summary>
    ''' Signals that the output buffer was too small for the whole result, and the call is repeated
    ''' with a larger buffer.
    ''' </summary>
    ERROR_MORE_DATA = 234
  End Enum

  ''' <summary>
  ''' The kind of each stream that BackupRead yields, found in WIN32_STREAM_ID.dwStreamId.
  ''' BACKUP_DATA is the unnamed main data, BACKUP_ALTERNATE_DATA is a named stream whose name
  ''' follows the header, and BACKUP_SECURITY appears only when bProcessSecurity is True.
  ''' </summary>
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

  ''' <summary>
  ''' Bit flags from WIN32_STREAM_ID.dwStreamAttributes; 0 means no special handling, so test single
  ''' bits with And rather than comparing for equality.
  ''' </summary>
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
    ''' <summary>
    ''' With Pack:=4 the marshaled size is 20 bytes, with Size at offset 8. Default alignment would
    ''' pad the tail to 24, and Marshal.SizeOf would then point 4 bytes past where the stream name
    ''' starts.
    ''' </summary>
    Public dwStreamId As StreamIds
    Public dwStreamAttributes As StreamAttributes
    ''' <summary>
    ''' Counts only the stream's data. The next header begins 20 + dwStreamNameSize + Size bytes
    ''' after this one; for example, a 14-byte name and 1000 data bytes put it 1034 bytes on.
    ''' </summary>
    Public Size As Long
    ''' <summary>
    ''' A byte count of a UTF-16 name, so read exactly this many bytes; 14 bytes is 7 characters.
    ''' </summary>
    Public dwStreamNameSize As Integer
  End Structure

  ''' <summary>
  ''' Declared As UInteger because PROTECTED_DACL_SECURITY_INFORMATION is &amp;H80000000, the sign
  ''' bit, which an Integer enum cannot hold as a positive constant. Combine with Or; for example,
  ''' OwnerSecurity Or DiskAccessControl = &amp;H5.
  ''' </summary>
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
    ''' <summary>
    ''' Reading or writing the SACL bit needs the security privilege enabled on the token first;
    ''' without it the security calls return ERROR_PRIVILEGE_NOT_HELD (1314).
    ''' </summary>
    SystemSecurity = SACL_SECURITY_INFORMATION
  End Enum

  ''' <summary>
  ''' Many bits carry two names with the same value. Test the flags that GetVolumeInformation
  ''' returns bit by bit, for example (flags And SupportsUsnJournal) &lt;&gt; 0 before a change
  ''' journal is read.
  ''' </summary>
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

  ''' <summary>
  ''' Sizes the StringBuilder buffers for GetVolumeInformation, which need room for MAX_PATH + 1
  ''' characters.
  ''' </summary>
  Public Const MAX_PATH As Integer = 260
  ''' <summary>
  ''' A handle opened with this flag needs an OVERLAPPED structure for ReadFile, WriteFile and
  ''' DeviceIoControl. Passing IntPtr.Zero as lpOverlapped fits only handles opened without it.
  ''' </summary>
  Public Const FILE_FLAG_OVERLAPPED As Integer = &H40000000
  ''' <summary>
  ''' CreateFile returns a directory handle only with this flag, which is also the same bit as
  ''' MELRADEXEnums.FileFlags.BackupSemantics.
  ''' </summary>
  Public Const FILE_FLAG_BACKUP_SEMANTICS As Integer = &H2000000
  Public Const TOKEN_QUERY As Integer = &H8
  Public Const TOKEN_ADJUST_PRIVILEGES As Integer = &H20
  ''' <summary>
  ''' The Attributes value that turns a privilege on; 0 turns it off.
  ''' </summary>
  Public Const SE_PRIVILEGE_ENABLED As Integer = &H2
  ''' <summary>
  ''' Plain Integer copies of error codes, compared directly with Marshal.GetLastWin32Error, which
  ''' returns Integer, so no enum conversion is needed.
  ''' </summary>
  Public Const ERROR_FILE_NOT_FOUND As Integer = 2
  Public Const ERROR_PATH_NOT_FOUND As Integer = 3
  Public Const ERROR_INVALID_NAME As Integer = 123
  Public Const ERROR_ALREADY_EXISTS As Integer = 183
  Public Const ERROR_CANCELLED As Integer = 1223
  ''' <summary>
  ''' OpenThreadToken fails with this code when the thread is not impersonating; the process token
  ''' is then the one to open.
  ''' </summary>
  Public Const ERROR_NO_TOKEN As Integer = 1008
  ''' <summary>
  ''' The ulFlags for OpenEncryptedFileRaw: 0 opens the context for export through
  ''' ReadEncryptedFileRaw, and 1 opens it for import through WriteEncryptedFileRaw.
  ''' </summary>
  Public Const EFS_TYPEFLAG_OPEN_FOR_READ As Integer = 0
  Public Const EFS_TYPEFLAG_CREATE_FOR_WRITE As Integer = 1

  Public Enum SE_OBJECT_TYPE As Integer
    SE_UNKNOWN_OBJECT_TYPE = 0
    SE_FILE_OBJECT = 1
  End Enum

  <Flags()> Public Enum MoveFileOptions As Integer
    ReplaceExisting = &H1
    CopyAllowed = &H2
    DelayUntilReboot = &H4
    WriteThrough = &H8
    ' the file-IO service's name (017)
    REPLACE_EXISTING = ReplaceExisting
  End Enum

  ''' <summary>
  ''' Selects WIN32_FILE_ATTRIBUTE_DATA as the output of GetFileAttributesEx.
  ''' </summary>
  Public Enum GET_FILEEX_INFO_LEVELS As Integer
    GetFileExInfoStandard = 0
  End Enum

  ''' <summary>
  ''' Class 12 is the one for which SetFileInformationByHandle takes a FILE_IO_PRIORITY_HINT_INFO,
  ''' the only ByRef type its declaration below accepts.
  ''' </summary>
  Public Enum FILE_INFO_BY_HANDLE_CLASS As Integer
    FileIoPriorityHintInfo = 12
  End Enum

  Public Enum PRIORITY_HINT As Integer
    IoPriorityHintVeryLow = 0
    IoPriorityHintLow = 1
    IoPriorityHintNormal = 2
  End Enum

  ''' <summary>
  ''' FsctlSetCompression reads a 2-byte compression format from the input buffer. Both codes go
  ''' through the DeviceIoControl overload whose control code is an EIOControlCode.
  ''' </summary>
  Public Enum EIOControlCode As UInteger
    FsctlSetSparse = &H900C4UI
    FsctlSetCompression = &H9C040UI
  End Enum

  <StructLayout(LayoutKind.Sequential)>
  Public Structure FILE_IO_PRIORITY_HINT_INFO
    Public PriorityHint As PRIORITY_HINT
  End Structure

  <StructLayout(LayoutKind.Sequential)>
  Public Structure WIN32_FILE_ATTRIBUTE_DATA
    Public dwFileAttributes As IO.FileAttributes
    Public ftCreationTime As ComTypes.FILETIME
    Public ftLastAccessTime As ComTypes.FILETIME
    Public ftLastWriteTime As ComTypes.FILETIME
    ''' <summary>
    ''' The full size is (CLng(nFileSizeHigh) &lt;&lt; 32) Or nFileSizeLow; high 1 and low 0 give
    ''' 4294967296 bytes. Shifting the UInteger before widening it to Long loses the high part.
    ''' </summary>
    Public nFileSizeHigh As UInteger
    Public nFileSizeLow As UInteger
  End Structure

  ''' <summary>
  ''' Sequential layout with FILETIME at 4-byte alignment gives 52 bytes, matching what
  ''' GetFileInformationByHandle writes.
  ''' </summary>
  <StructLayout(LayoutKind.Sequential)>
  Public Structure BY_HANDLE_FILE_INFORMATION
    Public dwFileAttributes As IO.FileAttributes
    Public ftCreationTime As ComTypes.FILETIME
    Public ftLastAccessTime As ComTypes.FILETIME
    Public ftLastWriteTime As ComTypes.FILETIME
    Public dwVolumeSerialNumber As UInteger
    Public nFileSizeHigh As UInteger
    Public nFileSizeLow As UInteger
    Public nNumberOfLinks As UInteger
    ''' <summary>
    ''' nFileIndexHigh and nFileIndexLow together form a 64-bit file ID. With dwVolumeSerialNumber
    ''' it identifies the file on its volume, and hard links to one file (nNumberOfLinks &gt; 1)
    ''' share it.
    ''' </summary>
    Public nFileIndexHigh As UInteger
    Public nFileIndexLow As UInteger
  End Structure

  ''' <summary>
  ''' Occupies the same 8 bytes as the Long in TOKEN_PRIVILEGES_ONE; as a Long the value is
  ''' (CLng(HighPart) &lt;&lt; 32) Or LowPart.
  ''' </summary>
  <StructLayout(LayoutKind.Sequential)>
  Public Structure LUID
    Public LowPart As UInteger
    Public HighPart As Integer
  End Structure

  ' TOKEN_PRIVILEGES with one privilege, as AdjustTokenPrivileges takes it.
  <StructLayout(LayoutKind.Sequential, Pack:=4)>
  Public Structure TOKEN_PRIVILEGES
    ''' <summary>
    ''' Must be 1, because only one LUID/Attributes slot follows; with LUID aligned to 4, the record
    ''' is 16 bytes.
    ''' </summary>
    Public PrivilegeCount As Integer
    Public TheLuid As LUID
    Public Attributes As Integer
  End Structure

  ''' <summary>
  ''' Called repeatedly with DataLength bytes at pbData. Returning 0 continues, and any other value
  ''' stops the read and becomes ReadEncryptedFileRaw's result.
  ''' </summary>
  Public Delegate Function PFE_EXPORT_FUNC(pbData As IntPtr, pvCallbackContext As IntPtr, DataLength As Integer) As Integer
  ''' <summary>
  ''' Fills up to DataLength bytes at pbData and sets DataLength to the count supplied; setting it
  ''' to 0 ends the import.
  ''' </summary>
  Public Delegate Function PFE_IMPORT_FUNC(pbData As IntPtr, pvCallbackContext As IntPtr, ByRef DataLength As Integer) As Integer

  ''' <summary>
  ''' On failure the returned handle's IsInvalid is True and the cause comes from
  ''' Marshal.GetLastWin32Error. With OPEN_ALWAYS or CREATE_ALWAYS, success on an existing file
  ''' still leaves the last error at 183.
  ''' </summary>
  <DllImport("kernel32.dll", SetLastError:=True, CharSet:=CharSet.Unicode)>
  Public Shared Function CreateFile(lpFileName As String, dwDesiredAccess As MELRADEXEnums.AccessFlags, dwShareMode As MELRADEXEnums.ShareFlags,
                                    lpSecurityAttributes As IntPtr, dwCreationDisposition As MELRADEXEnums.CreationFlags,
                                    dwFlagsAndAttributes As Integer, hTemplateFile As IntPtr) As Microsoft.Win32.SafeHandles.SafeFileHandle
  End Function
  ''' <summary>
  ''' Presets the thread's last-error value. It needs no SetLastError:=True because it only writes
  ''' that value.
  ''' </summary>
  <DllImport("kernel32.dll")> Public Shared Sub SetLastError(dwErrCode As Integer)
  End Sub
  ''' <summary>
  ''' Returns a pseudo-handle for the calling thread. It is not closed and has no meaning in another
  ''' thread; it is passed to OpenThreadToken.
  ''' </summary>
  <DllImport("kernel32.dll")> Public Shared Function GetCurrentThread() As IntPtr
  End Function
  ''' <summary>
  ''' SeekOrigin's Begin, Current and End (0, 1, 2) equal FILE_BEGIN, FILE_CURRENT and FILE_END.
  ''' Seeking to a length and then calling SetEndOfFile truncates or extends the file to that
  ''' length.
  ''' </summary>
  <DllImport("kernel32.dll", SetLastError:=True)>
  Public Shared Function SetFilePointerEx(hFile As Microsoft.Win32.SafeHandles.SafeFileHandle, liDistanceToMove As Long, ByRef lpNewFilePointer As Long, dwMoveMethod As IO.SeekOrigin) As Boolean
  End Function
  <DllImport("kernel32.dll", SetLastError:=True)>
  Public Shared Function SetEndOfFile(hFile As Microsoft.Win32.SafeHandles.SafeFileHandle) As Boolean
  End Function
  <DllImport("kernel32.dll", SetLastError:=True)>
  Public Shared Function FlushFileBuffers(hFile As Microsoft.Win32.SafeHandles.SafeFileHandle) As Boolean
  End Function
  ''' <summary>
  ''' A synchronous read at end of file returns True with lpNumberOfBytesRead set to 0, so a read
  ''' loop ends on a zero count, not on False.
  ''' </summary>
  <DllImport("kernel32.dll", SetLastError:=True)>
  Public Shared Function ReadFile(hFile As Microsoft.Win32.SafeHandles.SafeFileHandle, lpBuffer As IntPtr, nNumberOfBytesToRead As Integer, ByRef lpNumberOfBytesRead As Integer, lpOverlapped As IntPtr) As Boolean
  End Function
  <DllImport("kernel32.dll", SetLastError:=True)>
  Public Shared Function WriteFile(hFile As Microsoft.Win32.SafeHandles.SafeFileHandle, lpBuffer As IntPtr, nNumberOfBytesToWrite As Integer, ByRef lpNumberOfBytesWritten As Integer, lpOverlapped As IntPtr) As Boolean
  End Function
  ''' <summary>
  ''' Passing IntPtr.Zero for the creation or write time leaves that time unchanged; only the
  ''' last-access time is passed by reference.
  ''' </summary>
  <DllImport("kernel32.dll", SetLastError:=True)>
  Public Shared Function SetFileTime(hFile As Microsoft.Win32.SafeHandles.SafeFileHandle, lpCreationTime As IntPtr, ByRef lpLastAccessTime As ComTypes.FILETIME, lpLastWriteTime As IntPtr) As Boolean
  End Function
  ''' <summary>
  ''' Chosen over the Integer-coded overload when the control code is typed as EIOControlCode.
  ''' </summary>
  <DllImport("kernel32.dll", SetLastError:=True)>
  Public Shared Function DeviceIoControl(hDevice As Microsoft.Win32.SafeHandles.SafeFileHandle, dwIoControlCode As EIOControlCode, lpInBuffer As IntPtr, nInBufferSize As Integer,
                                         lpOutBuffer As IntPtr, nOutBufferSize As Integer, ByRef lpBytesReturned As Integer, lpOverlapped As IntPtr) As Boolean
  End Function
  <DllImport("kernel32.dll", SetLastError:=True)>
  Public Shared Function GetFileInformationByHandle(hFile As Microsoft.Win32.SafeHandles.SafeFileHandle, ByRef lpFileInformation As BY_HANDLE_FILE_INFORMATION) As Boolean
  End Function
  ''' <summary>
  ''' dwBufferSize is Marshal.SizeOf of FILE_IO_PRIORITY_HINT_INFO, which is 4.
  ''' </summary>
  <DllImport("kernel32.dll", SetLastError:=True)>
  Public Shared Function SetFileInformationByHandle(hFile As Microsoft.Win32.SafeHandles.SafeFileHandle, FileInformationClass As FILE_INFO_BY_HANDLE_CLASS, ByRef lpFileInformation As FILE_IO_PRIORITY_HINT_INFO, dwBufferSize As Integer) As Boolean
  End Function
  ''' <summary>
  ''' Returns -1 (INVALID_FILE_ATTRIBUTES as Integer) on failure, for example with last error 2 or 3
  ''' when the file or path is absent.
  ''' </summary>
  <DllImport("kernel32.dll", SetLastError:=True, CharSet:=CharSet.Unicode)>
  Public Shared Function GetFileAttributes(lpFileName As String) As Integer
  End Function
  <DllImport("kernel32.dll", SetLastError:=True, CharSet:=CharSet.Unicode)>
  Public Shared Function SetFileAttributes(lpFileName As String, dwFileAttributes As IO.FileAttributes) As Boolean
  End Function
  <DllImport("kernel32.dll", SetLastError:=True, CharSet:=CharSet.Unicode)>
  Public Shared Function GetFileAttributesEx(lpFileName As String, fInfoLevelId As GET_FILEEX_INFO_LEVELS, ByRef lpFileInformation As WIN32_FILE_ATTRIBUTE_DATA) As Boolean
  End Function
  ''' <summary>
  ''' Removes only an empty directory; otherwise it fails with ERROR_DIR_NOT_EMPTY (145).
  ''' </summary>
  <DllImport("kernel32.dll", SetLastError:=True, CharSet:=CharSet.Unicode)>
  Public Shared Function RemoveDirectory(lpPathName As String) As Boolean
  End Function
  ''' <summary>
  ''' The root path ends with a backslash. Each StringBuilder's capacity is the size passed beside
  ''' it, and lpFileSystemFlags arrives as FileSystemFeature bits.
  ''' </summary>
  <DllImport("kernel32.dll", SetLastError:=True, CharSet:=CharSet.Unicode)>
  Public Shared Function GetVolumeInformation(lpRootPathName As String, lpVolumeNameBuffer As Text.StringBuilder, nVolumeNameSize As Integer,
                                              ByRef lpVolumeSerialNumber As Integer, ByRef lpMaximumComponentLength As Integer,
                                              ByRef lpFileSystemFlags As FileSystemFeature, lpFileSystemNameBuffer As Text.StringBuilder, nFileSystemNameSize As Integer) As Boolean
  End Function
  ''' <summary>
  ''' Returns DRIVE_NO_ROOT_DIR when the path is not a valid root.
  ''' </summary>
  <DllImport("kernel32.dll", SetLastError:=True, CharSet:=CharSet.Unicode)>
  Public Shared Function GetDriveType(lpRootPathName As String) As DriveType
  End Function
  ''' <summary>
  ''' lpFreeBytesAvailable is the space open to the caller and can be smaller than
  ''' lpTotalNumberOfFreeBytes when quotas apply.
  ''' </summary>
  <DllImport("kernel32.dll", SetLastError:=True, CharSet:=CharSet.Unicode)>
  Public Shared Function GetDiskFreeSpaceEx(lpDirectoryName As String, ByRef lpFreeBytesAvailable As Long, ByRef lpTotalNumberOfBytes As Long, ByRef lpTotalNumberOfFreeBytes As Long) As Boolean
  End Function
  ''' <summary>
  ''' This overload returns a raw token handle that nothing closes automatically, unlike the
  ''' SafeAccessTokenHandle overload.
  ''' </summary>
  <DllImport("advapi32.dll", SetLastError:=True)>
  Public Shared Function OpenProcessToken(ProcessHandle As IntPtr, DesiredAccess As Integer, ByRef TokenHandle As IntPtr) As Boolean
  End Function
  ''' <summary>
  ''' With OpenAsSelf True, access to the token is checked against the process rather than the
  ''' identity the thread impersonates.
  ''' </summary>
  <DllImport("advapi32.dll", SetLastError:=True)>
  Public Shared Function OpenThreadToken(ThreadHandle As IntPtr, DesiredAccess As Integer, OpenAsSelf As Boolean, ByRef TokenHandle As IntPtr) As Boolean
  End Function
  <DllImport("advapi32.dll", SetLastError:=True, CharSet:=CharSet.Unicode)>
  Public Shared Function LookupPrivilegeValue(lpSystemName As String, lpName As String, ByRef lpLuid As LUID) As Boolean
  End Function
  ''' <summary>
  ''' BufferLength may be 0 when PreviousState is IntPtr.Zero, because no previous state is
  ''' returned.
  ''' </summary>
  <DllImport("advapi32.dll", SetLastError:=True)>
  Public Shared Function AdjustTokenPrivileges(TokenHandle As IntPtr, DisableAllPrivileges As Boolean, ByRef NewState As TOKEN_PRIVILEGES, BufferLength As Integer,
                                               PreviousState As IntPtr, ReturnLength As IntPtr) As Boolean
  End Function
  ''' <summary>
  ''' Gives the byte length of a self-relative descriptor, such as the one GetNamedSecurityInfo
  ''' returns, so it can be copied with Marshal.Copy.
  ''' </summary>
  <DllImport("advapi32.dll", SetLastError:=True)>
  Public Shared Function GetSecurityDescriptorLength(pSecurityDescriptor As IntPtr) As Integer
  End Function
  <DllImport("advapi32.dll", SetLastError:=True)>
  Public Shared Function IsValidSecurityDescriptor(pSecurityDescriptor As IntPtr) As Boolean
  End Function
  ''' <summary>
  ''' Returns the Win32 error code itself, with 0 meaning success, rather than setting the last
  ''' error. ppSecurityDescriptor receives a system-allocated self-relative descriptor.
  ''' </summary>
  <DllImport("advapi32.dll", SetLastError:=True, CharSet:=CharSet.Unicode)>
  Public Shared Function GetNamedSecurityInfo(pObjectName As String, ObjectType As SE_OBJECT_TYPE, SecurityInfo As SECURITY_INFORMATION,
                                              ppsidOwner As IntPtr, ppsidGroup As IntPtr, ppDacl As IntPtr, ppSacl As IntPtr, ByRef ppSecurityDescriptor As IntPtr) As Integer
  End Function
  ''' <summary>
  ''' Also returns the error code directly. Setting a SACL needs the same privilege as reading one.
  ''' </summary>
  <DllImport("advapi32.dll", SetLastError:=True, CharSet:=CharSet.Unicode)>
  Public Shared Function SetNamedSecurityInfo(pObjectName As String, ObjectType As SE_OBJECT_TYPE, SecurityInfo As SECURITY_INFORMATION,
                                              psidOwner As IntPtr, psidGroup As IntPtr, pDacl As IntPtr, pSacl As IntPtr) As Integer
  End Function
  ''' <summary>
  ''' Returns an error code directly; a context it opens is released with CloseEncryptedFileRaw.
  ''' </summary>
  <DllImport("advapi32.dll", SetLastError:=True, CharSet:=CharSet.Unicode)>
  Public Shared Function OpenEncryptedFileRaw(lpFileName As String, ulFlags As Integer, ByRef pvContext As IntPtr) As Integer
  End Function
  <DllImport("advapi32.dll", SetLastError:=True)>
  Public Shared Function ReadEncryptedFileRaw(pfExportCallback As PFE_EXPORT_FUNC, pvCallbackContext As IntPtr, pvContext As IntPtr) As Integer
  End Function
  <DllImport("advapi32.dll", SetLastError:=True)>
  Public Shared Function WriteEncryptedFileRaw(pfImportCallback As PFE_IMPORT_FUNC, pvCallbackContext As IntPtr, pvContext As IntPtr) As Integer
  End Function
  <DllImport("advapi32.dll")>
  Public Shared Sub CloseEncryptedFileRaw(pvContext As IntPtr)
  End Sub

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
  ''' <summary>
  ''' Bit flags; FILE_SHARE_READWRITE = 3 is FILE_SHARE_READ Or FILE_SHARE_WRITE, and None and
  ''' FILE_SHARE_NONE are both 0.
  ''' </summary>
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

  ''' <summary>
  ''' CREATE_NEW fails with ERROR_FILE_EXISTS (80) when the file is already there; the other names
  ''' are aliases of the same values.
  ''' </summary>
  Public Enum CreationFlags As UInteger
    CREATE_NEW = 1
    CREATE_ALWAYS = 2
    CreateAlways = 2
    OPEN_EXISTING = 3
    OpenExisting = 3
    OpenFile = 3
    OPEN_ALWAYS = 4
  End Enum

  ''' <summary>
  ''' NoBuffering requires sector-aligned buffers, offsets and sizes. FILE_FLAG_OPEN_REPARSE_POINT
  ''' opens the link itself instead of its target.
  ''' </summary>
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
    ''' <summary>
    ''' The unnumbered members take 0 through 28 in order (ZipFile = 28), and the explicit values
    ''' begin at 29. Inserting a member here would shift every later implicit value and collide with
    ''' ArchAttrFile.
    ''' </summary>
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
    ''' <summary>
    ''' Many names below equal NormalFile (0), so any of them matches an item of no archive type.
    ''' </summary>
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
    ' The version listing (RootPathItem.BrowseFolderContents) takes a plain root's entry (no archive
    ' type) as atFile and an archive root's file version (eFile) as atPreview.
    atPreview = DateVersion
    atPrvFolder = 42
    atPrvRFile = 43
    ' A file's version in an archive root (F): the file-IO service writes it as DateVersion, the
    ' worker reads it back as eFile and keeps and thins it as atRFile (one value, ours).
    atRFile = DateVersion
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
    ''' <summary>
    ''' eFile, atPreview, atRFile and DateVersion are all 6 and cannot be told apart once stored;
    ''' Enum.ToString may print any of them.
    ''' </summary>
    eFile = DateVersion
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

' The file-IO item's (016/017 FileIOItem) Win32 calls, as Windows declares them, and the records
' it keeps beside a file's data (the record layouts are ours).
Partial Public Class WinAPIs
  ''' <summary>
  ''' The header of one record in an archive simulation or a saved security stream: the kind of
  ''' record, its flags, and the byte counts of the name and the data that follow it.
  ''' </summary>
  <StructLayout(LayoutKind.Sequential, Pack:=4)>
  Public Structure MELRADEX_SimStream
    Public Type As MELRADEXEnums.MELRADEX_SimStreamTypes
    Public Flags As Integer
    ''' <summary>
    ''' A reader finds the next header 16 + NameLength + DataLength bytes after this one; for
    ''' example, NameLength 10 and DataLength 100 put it 126 bytes on.
    ''' </summary>
    Public NameLength As Integer
    Public DataLength As Integer
  End Structure

  ''' <summary>The dates of an archive file as FILETIMEs (UTC): when the original was created and when it was archived.</summary>
  <StructLayout(LayoutKind.Sequential, Pack:=4)>
  Public Structure MELRADEX_ArchiveDates
    ''' <summary>
    ''' Both values are FILETIME ticks, 100-nanosecond units in UTC, read with
    ''' DateTime.FromFileTimeUtc.
    ''' </summary>
    Public CreateDate As Long
    Public ArchiveDate As Long
  End Structure

  ''' <summary>
  ''' lpContext starts as IntPtr.Zero and carries state between calls. A final call with bAbort True
  ''' frees it, and each stream arrives as a 20-byte WIN32_STREAM_ID, then its name, then its data.
  ''' </summary>
  <DllImport("kernel32.dll", SetLastError:=True)>
  Public Shared Function BackupRead(hFile As Microsoft.Win32.SafeHandles.SafeFileHandle, lpBuffer As IntPtr, nNumberOfBytesToRead As Integer, ByRef lpNumberOfBytesRead As Integer,
                                    bAbort As Boolean, bProcessSecurity As Boolean, ByRef lpContext As IntPtr) As Boolean
  End Function
  <DllImport("kernel32.dll", SetLastError:=True)>
  Public Shared Function BackupWrite(hFile As Microsoft.Win32.SafeHandles.SafeFileHandle, lpBuffer As IntPtr, nNumberOfBytesToWrite As Integer, ByRef lpNumberOfBytesWritten As Integer,
                                     bAbort As Boolean, bProcessSecurity As Boolean, ByRef lpContext As IntPtr) As Boolean
  End Function
  ''' <summary>
  ''' Skips data only within the current stream and stops at its end, so it cannot pass over the
  ''' next stream's header.
  ''' </summary>
  <DllImport("kernel32.dll", SetLastError:=True)>
  Public Shared Function BackupSeek(hFile As Microsoft.Win32.SafeHandles.SafeFileHandle, dwLowBytesToSeek As UInteger, dwHighBytesToSeek As UInteger,
                                    ByRef lpdwLowByteSeeked As UInteger, ByRef lpdwHighByteSeeked As UInteger, ByRef lpContext As IntPtr) As Boolean
  End Function
  <DllImport("kernel32.dll", SetLastError:=True, CharSet:=CharSet.Unicode)>
  Public Shared Function DeleteFile(lpFileName As String) As Boolean
  End Function
  <DllImport("kernel32.dll", SetLastError:=True, CharSet:=CharSet.Unicode)>
  Public Shared Function MoveFileEx(lpExistingFileName As String, lpNewFileName As String, dwFlags As MoveFileOptions) As Boolean
  End Function
  ''' <summary>
  ''' Fails with ERROR_ALREADY_EXISTS (183) when the directory is already there.
  ''' </summary>
  <DllImport("kernel32.dll", SetLastError:=True, CharSet:=CharSet.Unicode)>
  Public Shared Function CreateDirectory(lpPathName As String, lpSecurityAttributes As IntPtr) As Boolean
  End Function
  ''' <summary>SetFileTime with each time as a one-element FILETIME array; Nothing leaves that time unchanged.</summary>
  <DllImport("kernel32.dll", SetLastError:=True)>
  Public Shared Function SetFileTime(hFile As Microsoft.Win32.SafeHandles.SafeFileHandle, lpCreationTime As Long(), lpLastAccessTime As Long(), lpLastWriteTime As Long()) As Boolean
  End Function
  ''' <summary>
  ''' Takes a managed array; nNumberOfBytesToWrite must not exceed its length.
  ''' </summary>
  <DllImport("kernel32.dll", SetLastError:=True)>
  Public Shared Function WriteFile(hFile As Microsoft.Win32.SafeHandles.SafeFileHandle, lpBuffer As Byte(), nNumberOfBytesToWrite As Integer, ByRef lpNumberOfBytesWritten As Integer, lpOverlapped As IntPtr) As Boolean
  End Function
End Class

Partial Public Class MELRADEXEnums
  ''' <summary>
  ''' Kinds of record in an archive simulation or a saved security stream. The values are ours;
  ''' the three names of the security record (written by WriteBlock and SetSecurityDescriptor,
  ''' looked for by GetSecurityDescriptor) are one value.
  ''' </summary>
  Public Enum MELRADEX_SimStreamTypes As Integer
    ''' <summary>
    ''' All three security names are 1, so a record written under any of them matches a search for
    ''' any other.
    ''' </summary>
    SecurityDescriptor = 1
    MELRADEX_SecurityData = SecurityDescriptor
    MELRADEX_SECURITY_STREAM = SecurityDescriptor
    ''' <summary>
    ''' The record whose data is a MELRADEX_ArchiveDates, 16 bytes.
    ''' </summary>
    MELRADEX_ArchiveDates = 2
  End Enum
End Class
End Namespace
