Imports System.Runtime.InteropServices
Imports Microsoft.Win32.SafeHandles

' Added by the journal helper (issue 10): the Win32 declarations that 018 ZennoRio (the NTFS
' change-journal reader) uses, as Windows defines them.
Namespace Global.PelneVex
Partial Public Class WinAPIs
  <Flags> Public Enum FileSystemFeature As UInteger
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

  <DllImport("kernel32.dll", CharSet:=CharSet.Unicode, SetLastError:=True)>
  Public Shared Function GetVolumeInformation(ByVal RootPathName As String, ByVal VolumeNameBuffer As System.Text.StringBuilder, ByVal VolumeNameSize As Integer,
                                              ByRef VolumeSerialNumber As Integer, ByRef MaximumComponentLength As Integer, ByRef FileSystemFlags As FileSystemFeature,
                                              ByVal FileSystemNameBuffer As System.Text.StringBuilder, ByVal nFileSystemNameSize As Integer) As Boolean
  End Function

  <DllImport("kernel32.dll", CharSet:=CharSet.Unicode, SetLastError:=True)>
  Public Shared Function CreateFile(ByVal lpFileName As String, ByVal dwDesiredAccess As Integer, ByVal dwShareMode As Integer,
                                    ByVal lpSecurityAttributes As IntPtr, ByVal dwCreationDisposition As Integer,
                                    ByVal dwFlagsAndAttributes As Integer, ByVal hTemplateFile As IntPtr) As SafeFileHandle
  End Function

  Public Const FSCTL_QUERY_USN_JOURNAL As Integer = &H900F4

  <DllImport("kernel32.dll", SetLastError:=True)>
  Public Shared Function DeviceIoControl(ByVal hDevice As SafeFileHandle, ByVal dwIoControlCode As Integer, ByVal lpInBuffer As IntPtr, ByVal nInBufferSize As Integer,
                                         ByVal lpOutBuffer As IntPtr, ByVal nOutBufferSize As Integer, ByRef lpBytesReturned As Integer, ByVal lpOverlapped As IntPtr) As Boolean
  End Function

  <DllImport("kernel32.dll", SetLastError:=True)>
  Public Shared Function CancelIo(ByVal hFile As SafeFileHandle) As Boolean
  End Function

  <StructLayout(LayoutKind.Sequential)>
  Public Structure BY_HANDLE_FILE_INFORMATION
    Public FileAttributes As UInteger
    Public CreationTime As System.Runtime.InteropServices.ComTypes.FILETIME
    Public LastAccessTime As System.Runtime.InteropServices.ComTypes.FILETIME
    Public LastWriteTime As System.Runtime.InteropServices.ComTypes.FILETIME
    Public VolumeSerialNumber As UInteger
    Public FileSizeHigh As UInteger
    Public FileSizeLow As UInteger
    Public NumberOfLinks As UInteger
    Public FileIndexHigh As UInteger
    Public FileIndexLow As UInteger
  End Structure

  <DllImport("kernel32.dll", SetLastError:=True)>
  Public Shared Function GetFileInformationByHandle(ByVal hFile As SafeFileHandle, ByRef lpFileInformation As BY_HANDLE_FILE_INFORMATION) As Boolean
  End Function

  <DllImport("advapi32.dll", SetLastError:=True)>
  Public Shared Function OpenProcessToken(ByVal ProcessHandle As IntPtr, ByVal DesiredAccess As Integer, ByRef TokenHandle As SafeAccessTokenHandle) As Boolean
  End Function

  <DllImport("advapi32.dll", CharSet:=CharSet.Unicode, SetLastError:=True)>
  Public Shared Function LookupPrivilegeValue(ByVal lpSystemName As String, ByVal lpName As String, ByRef lpLuid As Long) As Boolean
  End Function

  <StructLayout(LayoutKind.Sequential, Pack:=4)>
  Public Structure TOKEN_PRIVILEGES_ONE
    Public PrivilegeCount As Integer
    Public Luid As Long
    Public Attributes As Integer
  End Structure

  <DllImport("advapi32.dll", SetLastError:=True)>
  Public Shared Function AdjustTokenPrivileges(ByVal TokenHandle As SafeAccessTokenHandle, ByVal DisableAllPrivileges As Boolean, ByRef NewState As TOKEN_PRIVILEGES_ONE,
                                               ByVal BufferLength As Integer, ByVal PreviousState As IntPtr, ByVal ReturnLength As IntPtr) As Boolean
  End Function
End Class
End Namespace
