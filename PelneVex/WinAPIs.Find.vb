Imports System.Runtime.InteropServices
Imports Microsoft.Win32.SafeHandles

' The Win32 declarations that 010 FenraLia uses (file search
' of the staging folder, logon for impersonation), as Windows defines them.
Namespace Global.PelneVex
Partial Public Class WinAPIs
  ''' <summary>
  ''' FindNextFile returning False with this last-error code means the listing has ended, not that
  ''' the search failed.
  ''' </summary>
  Public Const ERROR_NO_MORE_FILES As Integer = 18
  ''' <summary>
  ''' LogonUser fails with this code when the account lacks the right for the requested LogonType.
  ''' </summary>
  Public Const ERROR_LOGON_TYPE_NOT_GRANTED As Integer = 1385

  ''' <summary>
  ''' The sequential Unicode layout matches the wide-character WIN32_FIND_DATA, so fields must keep
  ''' this order and the two names are marshalled inline.
  ''' </summary>
  <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
  Public Structure WIN32_FIND_DATA
    Public dwFileAttributes As UInteger
    Public ftCreationTime As System.Runtime.InteropServices.ComTypes.FILETIME
    Public ftLastAccessTime As System.Runtime.InteropServices.ComTypes.FILETIME
    Public ftLastWriteTime As System.Runtime.InteropServices.ComTypes.FILETIME
    ''' <summary>
    ''' The size is split into two halves: size = nFileSizeHigh * 2^32 + nFileSizeLow, so high 1 and
    ''' low 0 give 4,294,967,296 bytes.
    ''' </summary>
    Public nFileSizeHigh As UInteger
    Public nFileSizeLow As UInteger
    Public dwReserved0 As UInteger
    Public dwReserved1 As UInteger
    ''' <summary>
    ''' This holds the bare file name, without its folder, in at most 260 characters.
    ''' </summary>
    <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=260)> Public cFileName As String
    <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=14)> Public cAlternateFileName As String
  End Structure

  ''' <summary>
  ''' On failure the handle wraps INVALID_HANDLE_VALUE, so check IsInvalid and
  ''' Marshal.GetLastWin32Error before reading lpFindFileData.
  ''' </summary>
  <DllImport("kernel32.dll", CharSet:=CharSet.Unicode, SetLastError:=True)>
  Public Shared Function FindFirstFile(ByVal lpFileName As String, ByRef lpFindFileData As WIN32_FIND_DATA) As MELRADEXSafeFindHandle
  End Function

  <DllImport("kernel32.dll", CharSet:=CharSet.Unicode, SetLastError:=True)>
  Public Shared Function FindNextFile(ByVal hFindFile As MELRADEXSafeFindHandle, ByRef lpFindFileData As WIN32_FIND_DATA) As Boolean
  End Function

  ''' <summary>
  ''' This takes a raw IntPtr because ReleaseHandle calls it while the SafeHandle is releasing
  ''' itself.
  ''' </summary>
  <DllImport("kernel32.dll", SetLastError:=True)>
  Public Shared Function FindClose(ByVal hFindFile As IntPtr) As Boolean
  End Function

  ''' <summary>
  ''' This closes tokens from LogonUser; a find handle needs FindClose instead.
  ''' </summary>
  <DllImport("kernel32.dll", SetLastError:=True)>
  Public Shared Function CloseHandle(ByVal hObject As IntPtr) As Boolean
  End Function

  Public Enum LogonType As Integer
    LOGON32_LOGON_INTERACTIVE = 2
    LOGON32_LOGON_NETWORK = 3
    LOGON32_LOGON_BATCH = 4
    LOGON32_LOGON_SERVICE = 5
  End Enum

  Public Enum LogonProvider As Integer
    [Default] = 0
    ' Windows' name of the same provider (016 ThreadPoolItem).
    LOGON32_PROVIDER_DEFAULT = [Default]
  End Enum

  ''' <summary>
  ''' On success phToken receives a token handle that the caller owns and must close with
  ''' CloseHandle.
  ''' </summary>
  <DllImport("advapi32.dll", CharSet:=CharSet.Unicode, SetLastError:=True)>
  Public Shared Function LogonUser(ByVal lpszUsername As String, ByVal lpszDomain As String, ByVal lpszPassword As String,
                                   ByVal dwLogonType As LogonType, ByVal dwLogonProvider As LogonProvider, ByRef phToken As IntPtr) As Boolean
  End Function
End Class

''' <summary>A FindFirstFile search handle; closing it calls FindClose.</summary>
Public Class MELRADEXSafeFindHandle
  Inherits SafeHandleZeroOrMinusOneIsInvalid

  Public Sub New()
    ' True makes the handle owned, so Dispose or finalization runs ReleaseHandle exactly once.
    MyBase.New(True)
  End Sub

  Protected Overrides Function ReleaseHandle() As Boolean
    ' Returning False reports a failed release to the SafeHandle machinery.
    Return WinAPIs.FindClose(handle)
  End Function

  ''' <summary>The handle's value (for trace lines).</summary>
  Public ReadOnly Property HandlePtr As IntPtr
    Get
      ' This is the raw value, still owned by this object; closing it directly would double-close.
      Return handle
    End Get
  End Property
End Class
End Namespace
