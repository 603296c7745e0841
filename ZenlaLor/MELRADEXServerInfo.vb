Imports System.Runtime.InteropServices
Imports PelneVex.MELRADEXEnums

' The server classes that 016/017 name (MELRADEXServerInfo,
' MELRADEXForceClose). Each calls the Windows API that its job needs
' (mpr, netapi32, advapi32, the RDC library through COM); where Windows is not there the call fails
' and the caller's own error path runs.

''' <summary>
''' A server as the file-IO service uses it: connecting and disconnecting UNC paths with
''' credentials, its platform, the thread's privileges, the remote differential compression
''' version, and closing files that others hold open on it (older name SPIServerInfo).
''' </summary>
Friend Class MELRADEXServerInfo
  ''' <summary>The server; empty for this computer.</summary>
  Friend Property ServerName As String = ""
  ''' <summary>The Windows error of the last Connect or Disconnect (0: none).</summary>
  Friend Property ErrorCode As Integer

  Private Const RESOURCETYPE_DISK As Integer = 1
  Private Const CONNECT_UPDATE_PROFILE As Integer = 1
  Private Const ERROR_NOT_SUPPORTED As Integer = 50
  Private Const PLATFORM_ID_NT As Integer = 500
  Private Const MAX_PREFERRED_LENGTH As Integer = -1

  <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
  Private Structure NETRESOURCE
    Public dwScope As Integer
    Public dwType As Integer
    Public dwDisplayType As Integer
    Public dwUsage As Integer
    Public lpLocalName As String
    Public lpRemoteName As String
    Public lpComment As String
    Public lpProvider As String
  End Structure

  <StructLayout(LayoutKind.Sequential)>
  Private Structure FILE_INFO_3
    Public fi3_id As Integer
    Public fi3_permissions As Integer
    Public fi3_num_locks As Integer
    Public fi3_pathname As IntPtr
    Public fi3_username As IntPtr
  End Structure

  <StructLayout(LayoutKind.Sequential)>
  Private Structure SERVER_INFO_101
    Public sv101_platform_id As Integer
    Public sv101_name As IntPtr
    Public sv101_version_major As Integer
    Public sv101_version_minor As Integer
    Public sv101_type As Integer
    Public sv101_comment As IntPtr
  End Structure

  <DllImport("mpr.dll", EntryPoint:="WNetAddConnection2W", CharSet:=CharSet.Unicode)>
  Private Shared Function WNetAddConnection2(ByRef lpNetResource As NETRESOURCE, ByVal lpPassword As String, ByVal lpUserName As String, ByVal dwFlags As Integer) As Integer
  End Function

  <DllImport("mpr.dll", EntryPoint:="WNetCancelConnection2W", CharSet:=CharSet.Unicode)>
  Private Shared Function WNetCancelConnection2(ByVal lpName As String, ByVal dwFlags As Integer, ByVal fForce As Boolean) As Integer
  End Function

  <DllImport("netapi32.dll", CharSet:=CharSet.Unicode)>
  Private Shared Function NetFileEnum(ByVal servername As String, ByVal basepath As String, ByVal username As String, ByVal level As Integer, ByRef bufptr As IntPtr,
                                      ByVal prefmaxlen As Integer, ByRef entriesread As Integer, ByRef totalentries As Integer, ByVal resume_handle As IntPtr) As Integer
  End Function

  <DllImport("netapi32.dll", CharSet:=CharSet.Unicode)>
  Private Shared Function NetFileClose(ByVal servername As String, ByVal fileid As Integer) As Integer
  End Function

  <DllImport("netapi32.dll", CharSet:=CharSet.Unicode)>
  Private Shared Function NetServerGetInfo(ByVal servername As String, ByVal level As Integer, ByRef bufptr As IntPtr) As Integer
  End Function

  ''' <summary>
  ''' The remote differential compression version of this computer and (MinimumRDCVersion) the
  ''' oldest it works with; 0 where the RDC library is not there.
  ''' </summary>
  Friend Shared Function RDCVersion(ByRef MinimumRDCVersion As Integer) As Integer
    MinimumRDCVersion = 0
    Try
      Return MELRADEXDelta.RDCVersion(MinimumRDCVersion)
    Catch ex As COMException
      MinimumRDCVersion = 0
      Return 0
    End Try
  End Function

  ''' <summary>Connects a UNC path with the given credentials (empty: the service's own). False with ErrorCode on failure.</summary>
  Friend Function Connect(PathKey As String, UserId As String, Password As String, Persistent As Boolean) As Boolean
    Dim Resource As New NETRESOURCE With {.dwType = RESOURCETYPE_DISK, .lpRemoteName = PathKey}
    Try
      ErrorCode = WNetAddConnection2(Resource, If(Len(Password) > 0, Password, Nothing), If(Len(UserId) > 0, UserId, Nothing),
                                     If(Persistent, CONNECT_UPDATE_PROFILE, 0))
    Catch ex As Exception When TypeOf ex Is DllNotFoundException OrElse TypeOf ex Is EntryPointNotFoundException
      ErrorCode = ERROR_NOT_SUPPORTED
    End Try
    Return ErrorCode = 0
  End Function

  ''' <summary>Drops the connection to a UNC path (open files are closed).</summary>
  Friend Function Disconnect(PathKey As String) As Boolean
    Try
      ErrorCode = WNetCancelConnection2(PathKey, 0, True)
    Catch ex As Exception When TypeOf ex Is DllNotFoundException OrElse TypeOf ex Is EntryPointNotFoundException
      ErrorCode = ERROR_NOT_SUPPORTED
    End Try
    Return ErrorCode = 0
  End Function

  ''' <summary>The server runs Windows NT (so it keeps NTFS security).</summary>
  Friend ReadOnly Property IsNt As Boolean
    Get
      If Len(ServerName) = 0 OrElse String.Compare(ServerName.TrimStart("\"c), Environment.MachineName, True) = 0 Then
        Return Environment.OSVersion.Platform = PlatformID.Win32NT
      End If
      Dim Buffer As IntPtr = IntPtr.Zero
      Try
        If NetServerGetInfo(ServerName, 101, Buffer) <> 0 Then Return False
        Return Marshal.PtrToStructure(Of SERVER_INFO_101)(Buffer).sv101_platform_id = PLATFORM_ID_NT
      Catch ex As Exception When TypeOf ex Is DllNotFoundException OrElse TypeOf ex Is EntryPointNotFoundException
        Return False
      Finally
        If Buffer <> IntPtr.Zero Then PelneVex.WinAPIs.NetApiBufferFree(Buffer)
      End Try
    End Get
  End Property

  ''' <summary>Enables each of the privileges on this thread (its impersonation token, else the process's).</summary>
  Friend Function EnablePrivileges(DesiredPrivileges As TokenPrivileges, ServerName As String) As Boolean
    Dim Names As New Dictionary(Of TokenPrivileges, String) From {
      {TokenPrivileges.SE_BACKUP_PRIVILEGE, "SeBackupPrivilege"},
      {TokenPrivileges.SE_RESTORE_PRIVILEGE, "SeRestorePrivilege"},
      {TokenPrivileges.SE_SECURITY_PRIVILEGE, "SeSecurityPrivilege"},
      {TokenPrivileges.SE_TAKE_OWNERSHIP_PRIVILEGE, "SeTakeOwnershipPrivilege"},
      {TokenPrivileges.SE_CHANGE_NOTIFY_PRIVILEGE, "SeChangeNotifyPrivilege"}}
    Dim Result As Boolean = True
    For Each Privilege In Names
      If (DesiredPrivileges And Privilege.Key) <> 0 Then
        Try
          If Not FileIOService.cFileIOService.EnablePrivilege(Privilege.Value, ServerName) Then Result = False
        Catch ex As Exception When TypeOf ex Is DllNotFoundException OrElse TypeOf ex Is EntryPointNotFoundException
          Result = False
        End Try
      End If
    Next
    Return Result
  End Function

  ''' <summary>
  ''' Closes the files that others hold open on this server under CloseInfo.FilePath; the count
  ''' goes to FilesClosed, a failure to ErrorCode.
  ''' </summary>
  Friend Function CloseOpenFile(CloseInfo As MELRADEXForceClose) As Boolean
    Dim Server As String = If(Len(ServerName) = 0, Nothing, ServerName)
    Dim BasePath As String = CloseInfo.FilePath
    If BasePath.StartsWith("\\?\") Then BasePath = BasePath.Substring(4)
    Dim Buffer As IntPtr = IntPtr.Zero
    Try
      Dim Read As Integer, Total As Integer
      CloseInfo.ErrorCode = NetFileEnum(Server, BasePath, Nothing, 3, Buffer, MAX_PREFERRED_LENGTH, Read, Total, IntPtr.Zero)
      If CloseInfo.ErrorCode <> 0 Then Return False
      Dim Size As Integer = Marshal.SizeOf(GetType(FILE_INFO_3))
      For i As Integer = 0 To Read - 1
        Dim Info = Marshal.PtrToStructure(Of FILE_INFO_3)(Buffer + i * Size)
        Dim Result As Integer = NetFileClose(Server, Info.fi3_id)
        If Result = 0 Then
          CloseInfo.FilesClosed += 1
        Else
          CloseInfo.ErrorCode = Result
        End If
      Next
      Return CloseInfo.ErrorCode = 0
    Catch ex As Exception When TypeOf ex Is DllNotFoundException OrElse TypeOf ex Is EntryPointNotFoundException
      CloseInfo.ErrorCode = ERROR_NOT_SUPPORTED
      Return False
    Finally
      If Buffer <> IntPtr.Zero Then PelneVex.WinAPIs.NetApiBufferFree(Buffer)
    End Try
  End Function
End Class

''' <summary>A request to close the files open on a path (MELRADEXServerInfo.CloseOpenFile) and its result.</summary>
Friend Class MELRADEXForceClose
  Friend Property FilePath As String = ""
  Friend Property Flags As Integer
  Friend Property Version As Integer
  Friend Property FilesClosed As Integer
  Friend Property ErrorCode As Integer
End Class
