Imports System.Runtime.InteropServices
Imports System.Text

' The Win32 account and SID declarations that 027
' SyncObjSecurityLib and 019 QuaroTo use (well-known SIDs, account look-up, domain controller), as Windows
' defines them, and the record GetAccountBySIDType fills.
Namespace Global.PelneVex
Partial Public Class WinAPIs
  ''' <summary>Server types of SERVER_INFO_101 (sv101_type), with Windows' values.</summary>
  <Flags> Public Enum SV_101_TYPES As Integer
    None = 0
    ''' <summary>
    ''' These are bit flags, so test membership with And, e.g. (type And SV_TYPE_SERVER) &lt;&gt; 0.
    ''' </summary>
    SV_TYPE_WORKSTATION = &H1
    SV_TYPE_SERVER = &H2
    SV_TYPE_NT = &H1000
  End Enum

  Public Enum SID_NAME_USE As Integer
    ''' <summary>
    ''' Later members count up from 1, so SidTypeGroup is 2 and SidTypeComputer is 9, matching the
    ''' values LookupAccountSid writes to peUse.
    ''' </summary>
    SidTypeUser = 1
    SidTypeGroup
    SidTypeDomain
    SidTypeAlias
    SidTypeWellKnownGroup
    SidTypeDeletedAccount
    SidTypeInvalid
    SidTypeUnknown
    SidTypeComputer
    SidTypeLabel
  End Enum

  ''' <summary>The members of Windows' WELL_KNOWN_SID_TYPE that the code names, with Windows' values.</summary>
  Public Enum WELL_KNOWN_SID_TYPE As Integer
    WinBuiltinAdministratorsSid = 26
    WinAccountDomainAdminsSid = 41
  End Enum

  ''' <summary>
  ''' This is the level-2 record of NetUserModalsGet; ptrDomainId points into that call's buffer, so
  ''' copy the SID before NetApiBufferFree releases it.
  ''' </summary>
  <StructLayout(LayoutKind.Sequential)>
  Public Structure USER_MODALS_INFO_2
    <MarshalAs(UnmanagedType.LPWStr)> Public usrmod2_domain_name As String
    Public ptrDomainId As IntPtr
  End Structure

  ''' <summary>An account found for a well-known SID: its name, domain, string SID and kind.</summary>
  Public Structure WellKnownSidInfo
    Public UserName As String
    Public RefDomainName As String
    ''' <summary>
    ''' The SID is kept in string form, which stays valid after the native SID memory is freed.
    ''' </summary>
    Public SIDString As String
    Public PeUse As SID_NAME_USE
  End Structure

  ''' <summary>
  ''' Calling first with pSid zero and cbSid 0 fails but sets cbSid to the needed size.
  ''' WinAccountDomainAdminsSid needs a DomainSid, while the builtin administrators SID takes
  ''' IntPtr.Zero.
  ''' </summary>
  <DllImport("advapi32.dll", SetLastError:=True)>
  Public Shared Function CreateWellKnownSid(ByVal WellKnownSidType As WELL_KNOWN_SID_TYPE, ByVal DomainSid As IntPtr, ByVal pSid As IntPtr, ByRef cbSid As Integer) As Boolean
  End Function

  ''' <summary>
  ''' cchName and cchReferencedDomainName go in as StringBuilder capacities in characters; when too
  ''' small, the call fails and sets them to the required size.
  ''' </summary>
  <DllImport("advapi32.dll", CharSet:=CharSet.Unicode, SetLastError:=True)>
  Public Shared Function LookupAccountSid(ByVal lpSystemName As String, ByVal Sid As IntPtr, ByVal lpName As StringBuilder, ByRef cchName As Integer,
                                          ByVal ReferencedDomainName As StringBuilder, ByRef cchReferencedDomainName As Integer, ByRef peUse As SID_NAME_USE) As Boolean
  End Function

  ''' <summary>
  ''' The returned string is allocated by Windows and must be read with Marshal.PtrToStringUni, then
  ''' released with LocalFree.
  ''' </summary>
  <DllImport("advapi32.dll", CharSet:=CharSet.Unicode, SetLastError:=True)>
  Public Shared Function ConvertSidToStringSid(ByVal Sid As IntPtr, ByRef StringSid As IntPtr) As Boolean
  End Function

  ''' <summary>
  ''' The returned Sid is also released with LocalFree.
  ''' </summary>
  <DllImport("advapi32.dll", CharSet:=CharSet.Unicode, SetLastError:=True)>
  Public Shared Function ConvertStringSidToSid(ByVal StringSid As String, ByRef Sid As IntPtr) As Boolean
  End Function

  ''' <summary>
  ''' The netapi calls return their status code (0 is success) instead of setting the last error, so
  ''' they have no SetLastError. The buffer holds the controller name and needs NetApiBufferFree.
  ''' </summary>
  <DllImport("netapi32.dll", CharSet:=CharSet.Unicode)>
  Public Shared Function NetGetDCName(ByVal ServerName As String, ByVal DomainName As String, ByRef Buffer As IntPtr) As Integer
  End Function

  <DllImport("netapi32.dll", CharSet:=CharSet.Unicode)>
  Public Shared Function NetUserModalsGet(ByVal ServerName As String, ByVal Level As Integer, ByRef Buffer As IntPtr) As Integer
  End Function

  <DllImport("netapi32.dll")>
  Public Shared Function NetApiBufferFree(ByVal Buffer As IntPtr) As Integer
  End Function

  ''' <summary>
  ''' LocalFree returns IntPtr.Zero on success.
  ''' </summary>
  <DllImport("kernel32.dll", SetLastError:=True)>
  Public Shared Function LocalFree(ByVal hMem As IntPtr) As IntPtr
  End Function

  ' 017's read of a file's owner.
  <DllImport("advapi32.dll", EntryPoint:="GetFileSecurityW", CharSet:=CharSet.Unicode, SetLastError:=True)>
  Public Shared Function GetFileSecurity(ByVal lpFileName As String, ByVal RequestedInformation As SECURITY_INFORMATION, ByVal pSecurityDescriptor As IntPtr,
                                         ByVal nLength As Integer, ByRef lpnLengthNeeded As Integer) As Boolean
  End Function
End Class
End Namespace
