Imports System.Runtime.InteropServices
Imports Microsoft.Win32.SafeHandles

' The Win32 declarations that 018 ZennoRio (the NTFS
' change-journal reader) uses, as Windows defines them.
Namespace Global.PelneVex
Partial Public Class WinAPIs
  ' FileSystemFeature, GetVolumeInformation, BY_HANDLE_FILE_INFORMATION and
  ' GetFileInformationByHandle: in WinAPIs.FileIO.vb

  <DllImport("kernel32.dll", CharSet:=CharSet.Unicode, SetLastError:=True)>
  Public Shared Function CreateFile(ByVal lpFileName As String, ByVal dwDesiredAccess As UInteger, ByVal dwShareMode As UInteger,
                                    ByVal lpSecurityAttributes As IntPtr, ByVal dwCreationDisposition As UInteger,
                                    ByVal dwFlagsAndAttributes As UInteger, ByVal hTemplateFile As IntPtr) As SafeFileHandle
  End Function

  ''' <summary>
  ''' The control code to pass to the Integer overload of DeviceIoControl below. A code typed as
  ''' EIOControlCode selects the overload in WinAPIs.FileIO.vb instead.
  ''' </summary>
  Public Const FSCTL_QUERY_USN_JOURNAL As Integer = &H900F4

  <DllImport("kernel32.dll", SetLastError:=True)>
  Public Shared Function DeviceIoControl(ByVal hDevice As SafeFileHandle, ByVal dwIoControlCode As Integer, ByVal lpInBuffer As IntPtr, ByVal nInBufferSize As Integer,
                                         ByVal lpOutBuffer As IntPtr, ByVal nOutBufferSize As Integer, ByRef lpBytesReturned As Integer, ByVal lpOverlapped As IntPtr) As Boolean
  End Function

  ''' <summary>
  ''' Cancels only the pending I/O that the calling thread started on this handle, such as a read
  ''' begun on a handle opened with FILE_FLAG_OVERLAPPED.
  ''' </summary>
  <DllImport("kernel32.dll", SetLastError:=True)>
  Public Shared Function CancelIo(ByVal hFile As SafeFileHandle) As Boolean
  End Function

  ''' <summary>
  ''' The SafeAccessTokenHandle closes the token when disposed. To adjust privileges, ask for
  ''' TOKEN_QUERY Or TOKEN_ADJUST_PRIVILEGES (&amp;H8 Or &amp;H20 = &amp;H28).
  ''' </summary>
  <DllImport("advapi32.dll", SetLastError:=True)>
  Public Shared Function OpenProcessToken(ByVal ProcessHandle As IntPtr, ByVal DesiredAccess As Integer, ByRef TokenHandle As SafeAccessTokenHandle) As Boolean
  End Function

  <DllImport("advapi32.dll", CharSet:=CharSet.Unicode, SetLastError:=True)>
  Public Shared Function LookupPrivilegeValue(ByVal lpSystemName As String, ByVal lpName As String, ByRef lpLuid As Long) As Boolean
  End Function

  ''' <summary>
  ''' Pack:=4 keeps the 8-byte Luid at offset 4, so the record is 16 bytes, as Windows lays it out.
  ''' At default alignment Luid would move to offset 8 and the size would grow to 24.
  ''' </summary>
  <StructLayout(LayoutKind.Sequential, Pack:=4)>
  Public Structure TOKEN_PRIVILEGES_ONE
    ''' <summary>
    ''' Must be 1, because the structure holds exactly one Luid/Attributes pair.
    ''' </summary>
    Public PrivilegeCount As Integer
    Public Luid As Long
    Public Attributes As Integer
  End Structure

  ''' <summary>
  ''' A True result does not prove the privilege was enabled. The call also succeeds when the token
  ''' lacks it, and then Marshal.GetLastWin32Error returns ERROR_NOT_ALL_ASSIGNED.
  ''' </summary>
  <DllImport("advapi32.dll", SetLastError:=True)>
  Public Shared Function AdjustTokenPrivileges(ByVal TokenHandle As SafeAccessTokenHandle, ByVal DisableAllPrivileges As Boolean, ByRef NewState As TOKEN_PRIVILEGES_ONE,
                                               ByVal BufferLength As Integer, ByVal PreviousState As IntPtr, ByVal ReturnLength As IntPtr) As Boolean
  End Function
End Class
End Namespace
