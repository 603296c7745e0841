Imports System.Runtime.InteropServices

' Names that the database utility (031 SyncUtilLib) uses.
' The Win32 crypto declarations and constants are Windows' own (advapi32); the
' flag values of the older job tables are not in the repo and are numbered here (bits in order of
' first use), so that the copy of an old database compiles.
Namespace Global.PelneVex

Partial Public Class WinAPIs
  <DllImport("advapi32.dll", CharSet:=CharSet.Unicode, SetLastError:=True)>
  Public Shared Function CryptAcquireContext(ByRef hProv As IntPtr, ByVal pszContainer As String, ByVal pszProvider As String, ByVal dwProvType As Integer, ByVal dwFlags As Integer) As Boolean
  End Function
  <DllImport("advapi32.dll", SetLastError:=True)>
  Public Shared Function CryptCreateHash(ByVal hProv As IntPtr, ByVal Algid As Integer, ByVal hKey As IntPtr, ByVal dwFlags As Integer, ByRef phHash As IntPtr) As Boolean
  End Function
  <DllImport("advapi32.dll", SetLastError:=True)>
  Public Shared Function CryptDeriveKey(ByVal hProv As IntPtr, ByVal Algid As Integer, ByVal hBaseData As IntPtr, ByVal dwFlags As Integer, ByRef phKey As IntPtr) As Boolean
  End Function
  <DllImport("advapi32.dll", SetLastError:=True)>
  Public Shared Function CryptDecrypt(ByVal hKey As IntPtr, ByVal hHash As IntPtr, ByVal Final As Boolean, ByVal dwFlags As Integer, ByVal pbData As System.Text.StringBuilder, ByRef pdwDataLen As Integer) As Boolean
  End Function
  <DllImport("advapi32.dll", SetLastError:=True)>
  Public Shared Function CryptDestroyKey(ByVal hKey As IntPtr) As Boolean
  End Function
End Class

''' <summary>Windows CryptoAPI constants (wincrypt.h).</summary>
Public Class CommonConstants
  Public Const PROV_RSA_FULL As Integer = 1
  Public Const CALG_MD5 As Integer = &H8003
  Public Const CALG_RC4 As Integer = &H6801
End Class

<Flags> Public Enum SingleRelFlags As Integer
  SingleRel_SaveHistory = &H1
  SingleRel_UseNodeTable = &H2
End Enum

<Flags> Public Enum SubSyncRootFlags As Integer
  SubSync_SlavePath = &H1
End Enum

<Flags> Public Enum ArchFlags As Integer
  FA_PromoteHistory = &H1
  FA_HasBackupRecord = &H2
End Enum

<Flags> Public Enum ArchAttributes As Integer
  ABUAttr_SyncJobRec = &H1
  ABUAttr_PromoteHistory = &H2
  ABUAttr_SortMask = &H3
End Enum

Public Enum RelRootConstants As Integer
  Rootconst_SameFileOrigDate = 1
End Enum

''' <summary>Error numbers of the older code: an error whose message was already shown takes the number MELRADEXCommon.MELRADEXErrCodes leaves free (1035).</summary>
Public Class ENums
  Public Enum SPIERR_NUMBER As Integer
    SIError_MsgAlreadyPosted = 1035
  End Enum
End Class

End Namespace
