' Copies network shares, their share-level security, and local user and group accounts from a
' source server to a destination server, and checks shares that were already migrated.
' MigrateShare and CompareShare turn a source path into the shares that point at it through each
' server's ShareSet. They look for the same name, or a prefixed and suffixed name, on the
' destination, read share records at level 502 through the Net API wrappers, and then either add a
' share or replace its descriptor at level 1501. The account helpers use
' System.DirectoryServices.AccountManagement and share one cached PrincipalContext,
' g_ServerContext. GetServerContext swaps that context when the server name changes, and
' Destructor disposes it. Most methods are wrapped by cSPI.SPIEnter and cSPI.SPIExit, and most
' failures are sent both to the event log and to the sync event stream under
' Globals.g_CurRelationId.
Option Explicit On

Imports System.DirectoryServices.AccountManagement
Imports System.Runtime.InteropServices
Imports SPIStdBaseLib
Imports SPIStdBaseWLib
Imports SPIStdEnumLib

Namespace SyncFilesRoot
''' <summary>
''' Holds shared helpers plus a disposable instance whose cleanup ends the shared principal context;
''' an instance keeps no state of its own beyond that.
''' </summary>
Friend Class MigratePro
  Implements IDisposable

  Private Const ModuleName As String = "MigratePro"

  ''' <summary>
  ''' Passed as the preferred maximum length to NetUserGetLocalGroups, NetLocalGroupGetMembers and
  ''' NetUserGetGroups, so the Net API allocates a buffer big enough for every entry it returns;
  ''' each such buffer must later be released with NetApiBufferFree.
  ''' </summary>
  Private Const MAX_PREFERRED_LENGTH As Integer = -1

  ''' <summary>
  ''' Win32 and Net API status codes returned by the WinAPIs wrappers; NetAPIErrorToString turns the
  ''' ones it lists into readable names for the log messages built throughout this class.
  ''' </summary>
  Public Const ERROR_SUCCESS As Long = (0)
  Public Const NERR_Success As Long = (0)
  Public Const ERROR_ACCESS_DENIED As Long = (5)
  Public Const ERROR_NOT_ENOUGH_MEMORY As Long = (8)
  Public Const ERROR_NETWORK_ACCESS_DENIED As Long = (65)
  Public Const ERROR_INVALID_PARAMETER As Long = (87)
  Public Const ERROR_BAD_NETPATH As Long = (53)
  Public Const ERROR_INVALID_NAME As Long = (123)
  Public Const ERROR_INVALID_LEVEL As Long = (124)
  Public Const ERROR_MORE_DATA As Long = (234)
  ''' <summary>
  ''' Net API specific codes are offsets from NERR_BASE, so NERR_DuplicateShare is 2100 + 18 = 2118,
  ''' NERR_UserNotFound is 2100 + 121 = 2221 and NERR_NetNameNotFound is 2100 + 210 = 2310.
  ''' </summary>
  Private Const NERR_BASE As Long = (2100)
  Private Const NERR_NetNotStarted As Long = (NERR_BASE + 2)
  Private Const NERR_RemoteOnly As Long = (NERR_BASE + 6)
  Private Const NERR_ServerNotStarted As Long = (NERR_BASE + 14)
  Private Const NERR_DuplicateShare As Long = (NERR_BASE + 18)
  Private Const NERR_BufTooSmall As Long = (NERR_BASE + 23)
  Private Const NERR_RemoteErr As Long = (NERR_BASE + 27)
  Private Const NERR_WkstaNotStarted As Long = (NERR_BASE + 38)
  Private Const NERR_BadTransactConfig As Long = (NERR_BASE + 41)
  Private Const NERR_UserNotFound As Long = (NERR_BASE + 121)
  Private Const NERR_UserExists As Long = (NERR_BASE + 124)
  Private Const NERR_PasswordTooShort As Long = (NERR_BASE + 145)
  Private Const NERR_DeviceNotShared As Long = (NERR_BASE + 211)
  Private Const NERR_NetNameNotFound As Long = (NERR_BASE + 210)
  Private Const NERR_InvalidComputer As Long = (NERR_BASE + 251)

  ''' <summary>
  ''' Field indexes that the share APIs report through their parameter error output when a call
  ''' fails with ERROR_INVALID_PARAMETER; AddShareParmNumToString maps them back to these names, for
  ''' example 8 to SHARE_PATH_PARMNUM and 501 to SHARE_FILE_SD_PARMNUM.
  ''' </summary>
  Private Const SHARE_NETNAME_PARMNUM As Long = 1
  Private Const SHARE_TYPE_PARMNUM As Long = 3
  Private Const SHARE_REMARK_PARMNUM As Long = 4
  Private Const SHARE_PERMISSIONS_PARMNUM As Long = 5
  Private Const SHARE_MAX_USES_PARMNUM As Long = 6
  Private Const SHARE_CURRENT_USES_PARMNUM As Long = 7
  Private Const SHARE_PATH_PARMNUM As Long = 8
  Private Const SHARE_PASSWD_PARMNUM As Long = 9
  Private Const SHARE_FILE_SD_PARMNUM As Long = 501

  ''' <summary>
  ''' Field indexes for local group calls, turned back into names by AddLocalGroupParmNumToString
  ''' when a call reports a bad field.
  ''' </summary>
  Private Const LOCALGROUP_NAME_PARMNUM As Long = 1
  Private Const LOCALGROUP_COMMENT_PARMNUM As Long = 2

  ''' <summary>
  ''' Field indexes for user account calls; USER_PROFILE and USER_PROFILE_PARMNUM carry the same
  ''' value, 52.
  ''' </summary>
  Private Const USER_NAME_PARMNUM As Long = 1
  Private Const USER_PASSWORD_PARMNUM As Long = 3
  Private Const USER_PASSWORD_AGE_PARMNUM As Long = 4
  Private Const USER_PRIV_PARMNUM As Long = 5
  Private Const USER_HOME_DIR_PARMNUM As Long = 6
  Private Const USER_COMMENT_PARMNUM As Long = 7
  Private Const USER_FLAGS_PARMNUM As Long = 8
  Private Const USER_SCRIPT_PATH_PARMNUM As Long = 9
  Private Const USER_AUTH_FLAGS_PARMNUM As Long = 10
  Private Const USER_FULL_NAME_PARMNUM As Long = 11
  Private Const USER_USR_COMMENT_PARMNUM As Long = 12
  Private Const USER_PARMS_PARMNUM As Long = 13
  Private Const USER_WORKSTATIONS_PARMNUM As Long = 14
  Private Const USER_LAST_LOGON_PARMNUM As Long = 15
  Private Const USER_LAST_LOGOFF_PARMNUM As Long = 16
  Private Const USER_ACCT_EXPIRES_PARMNUM As Long = 17
  Private Const USER_MAX_STORAGE_PARMNUM As Long = 18
  Private Const USER_UNITS_PER_WEEK_PARMNUM As Long = 19
  Private Const USER_LOGON_HOURS_PARMNUM As Long = 20
  Private Const USER_PAD_PW_COUNT_PARMNUM As Long = 21
  Private Const USER_NUM_LOGONS_PARMNUM As Long = 22
  Private Const USER_LOGON_SERVER_PARMNUM As Long = 23
  Private Const USER_COUNTRY_CODE_PARMNUM As Long = 24
  Private Const USER_CODE_PAGE_PARMNUM As Long = 25
  Private Const USER_PRIMARY_GROUP_PARMNUM As Long = 51
  Private Const USER_PROFILE As Long = 52
  Private Const USER_PROFILE_PARMNUM As Long = 52
  Private Const USER_HOME_DIR_DRIVE_PARMNUM As Long = 53

  ''' <summary>
  ''' Share type values: the first four are base types, while the two high bits are modifiers that
  ''' can be ORed onto a base type, so a temporary disk share would be &amp;H40000000.
  ''' </summary>
  Private Const STYPE_DISKTREE As Long = 0
  Private Const STYPE_PRINTQ As Long = 1
  Private Const STYPE_DEVICE As Long = 2
  Private Const STYPE_IPC As Long = 3
  Private Const STYPE_TEMPORARY As Long = &H40000000
  Private Const STYPE_SPECIAL As Long = &H80000000

  ''' <summary>
  ''' Account kinds numbered as in the SID_NAME_USE enumeration, from user (1) through computer (9).
  ''' </summary>
  Private Const SidTypeUser As Long = 1
  Private Const SidTypeGroup As Long = 2
  Private Const SidTypeDomain As Long = 3
  Private Const SidTypeAlias As Long = 4
  Private Const SidTypeWellKnownGroup As Long = 5
  Private Const SidTypeDeletedAccount As Long = 6
  Private Const SidTypeInvalid As Long = 7
  Private Const SidTypeUnknown As Long = 8
  Private Const SidTypeComputer As Long = 9

  ''' <summary>
  ''' Privilege level of a user account; the level sits in the two low bits, which USER_PRIV_MASK
  ''' selects, so a value of 6 masked gives 2, administrator.
  ''' </summary>
  Private Const USER_PRIV_MASK = &H3&
  Private Const USER_PRIV_GUEST = &H0&
  Private Const USER_PRIV_USER = &H1&
  Private Const USER_PRIV_ADMIN = &H2&

  ''' <summary>
  ''' Independent bit flags of a user account's flags field; any combination may be set, for example
  ''' a disabled normal account is &amp;H202.
  ''' </summary>
  Private Const UF_SCRIPT = &H1&
  Private Const UF_ACCOUNTDISABLE = &H2&
  Private Const UF_HOMEDIR_REQUIRED = &H8&
  Private Const UF_LOCKOUT = &H10&
  Private Const UF_PASSWD_NOTREQD = &H20&
  Private Const UF_PASSWD_CANT_CHANGE = &H40&
  Private Const UF_ENCRYPTED_TEXT_PASSWORD_ALLOWED = &H80&
  Private Const UF_TEMP_DUPLICATE_ACCOUNT = &H100&
  Private Const UF_NORMAL_ACCOUNT = &H200&
  Private Const UF_INTERDOMAIN_TRUST_ACCOUNT = &H800&
  Private Const UF_WORKSTATION_TRUST_ACCOUNT = &H1000&
  Private Const UF_SERVER_TRUST_ACCOUNT = &H2000&
  Private Const UF_DONT_EXPIRE_PASSWD = &H10000&
  Private Const UF_MNS_LOGON_ACCOUNT = &H20000&
  Private Const UF_SMARTCARD_REQUIRED = &H40000&
  Private Const UF_TRUSTED_FOR_DELEGATION = &H80000&
  Private Const UF_NOT_DELEGATED = &H100000&
  Private Const UF_USE_DES_KEY_ONLY = &H200000&
  Private Const UF_DONT_REQUIRE_PREAUTH = &H400000&
  Private Const UF_PASSWORD_EXPIRED = &H800000&
  Private Const UF_TRUSTED_TO_AUTHENTICATE_FOR_DELEGATION = &H1000000&
  Private Const UF_NO_AUTH_DATA_REQUIRED = &H2000000&

  ''' <summary>
  ''' Operator privilege bits for a user account's authorization flags field; they combine like the
  ''' account flags above.
  ''' </summary>
  Private Const AF_OP_PRINT = &H1&
  Private Const AF_OP_COMM = &H2&
  Private Const AF_OP_SERVER = &H4&
  Private Const AF_OP_ACCOUNTS = &H8&

  ''' <summary>
  ''' One principal context shared by all account helpers. GetServerContext creates it on demand and
  ''' replaces it when a different server is requested, and Destructor disposes it and resets it to
  ''' Nothing. Because the field is Shared, that disposal affects every caller of the class, and the
  ''' next request opens a new context.
  ''' </summary>
  Private Shared g_ServerContext As PrincipalContext = Nothing

  ''' <summary>
  ''' Bit flags that steer SID translation; values combine, so TransLocalUsers Or TransLocalGroups
  ''' gives 3 and adding CompareOnly gives &amp;H83.
  ''' </summary>
  <Flags()>
  Public Enum SPIAgentSIDTransform_Flags As Integer
    SIDTransFlag_TransLocalUsers = &H1
    SIDTransFlag_TransLocalGroups = &H2
    SIDTransFlag_KeepBUILTINGroups = &H8
    SIDTransFlag_KeepDomainUsers = &H10
    SIDTransFlag_KeepDomainGroups = &H20
    SIDTransFlag_NeedAccounts = &H40
    SIDTransFlag_CompareOnly = &H80
    SIDTransFlag_CompareFails = &H100
  End Enum

  ''' <summary>
  ''' Fixed header of a user SID enumeration buffer, laid out for native code in declaration order
  ''' with Unicode text. The variable part described in the trailing notes follows it in the same
  ''' buffer. ServerName is stored inline in 32 UTF-16 slots, so longer names are cut short when
  ''' marshalled.
  ''' </summary>
  <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
  Structure SPI_ENUM_USER_SIDS
    Public StructVersion As Short
    Public Reserved1 As Short
    Public ErrorCode As Integer ' Win32 Error
    Public BufSize As Integer    ' Size of strucutre including vars list
    Public SendSize As Integer   ' Size of strucutre returned on later calls
    Public Flags As SPI_ENUM_USER_SIDS_Flags
    Public NumEntries As Integer
    Public Reserved2 As Integer
    Public NextIndex As Integer
    <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=32)> Public ServerName As String
    ' PWSTR pServerNames, SizeConst:=NumServers
    ' struct NumEntries of [
    ' PPSID
    ' ]
    ' struct NumEntries of []
  End Structure

  ''' <summary>
  ''' Bit flags for SPI_ENUM_USER_SIDS.Flags; several can be set together, for example UsersComplete
  ''' Or GroupsComplete is &amp;H18.
  ''' </summary>
  <Flags()>
  Public Enum SPI_ENUM_USER_SIDS_Flags As Integer
    EnumUsersFlag_LocalsOnly = &H1
    EnumUsersFlag_StartNewList = &H2
    EnumUsersFlag_ListComplete = &H4
    EnumUsersFlag_UsersComplete = &H8
    EnumUsersFlag_GroupsComplete = &H10
    EnumUsersFlag_DomainController = &H20
  End Enum

  ''' <summary>
  ''' Used in the 'ptrSIDsToNameBuffer' provided to 'SPI_Agent_EnumUsers_GetSIDs' function as the defined structure
  ''' for each SID and Name found in the user name list.
  ''' </summary>
  <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
  Public Structure SPI_SIDName
    Public StructSize As Integer            ' Must be set to the size of this structure
    Public SIDType As WinAPIs.SID_NAME_USE ' Type of SID as indicated by LookupAccountName
    Public Flags As SPI_SIDName_Flags ' Misc flags, see SIDNameFlag_xxx
    Public SIDLength As Integer             ' Size of the SID data (GetLengthSID returned value)
    Public NameLength As Integer            ' Number of TCHARs in SID name
    Public DestSIDLength As Integer         ' Size of the destiniation SID data (GetLengthSID returned value)
    Public DestNameLength As Integer        ' Number of TCHARs in source or destination SID name

    ' +sizeof(SPI_SIDName) ' Method of obtaining SID
    ' +sid.LookupLateBinding
    ' +sid.NetUserEnum
    ' +sid.NetGroupEnum
    ' +sid.NetLocalGroupEnum
    ' +SIDLength ' Source Account SID data
    ' +If DestSIDLength > 0, SIDLength ' Transformed SID data
    ' +If NameLength > 0, TCHARs ' Source Account Name
    ' +If DestNameLength > 0, TCHARs ' Transformed Account Name
  End Structure

  ''' <summary>
  ''' Flags that occupy the overall 'Flags' value in the 'SPI_SIDName' structure.
  ''' </summary>
  <Flags()>
  Public Enum SPI_SIDName_Flags As Integer
    SIDNameFlag_NeedCreate = &H1         ' Name does not exist on the destination system
    SIDNameFlag_NewSID = &H2       ' Destination SID differs from Source
    SIDNameFlag_NamePresent = &H4   ' There is a name associated with the SID
    SIDNameFlag_DropName = &H8             ' SID should not be translated
    SIDNameFlag_Domain = &H10 ' On SourceServer, account from untrusted domain
    SIDNameFlag_Local = &H20               ' On SourceServer, account is from local server
    SIDNameFlag_Builtin = &H40   ' On SourceServer, account is from BUILTIN
    SIDNameFlag_MPROBuilt = &H80 ' On Destination, account was MPRO built due to missing on Source
    SIDNameFlag_CheckGroupMembers = &H100
    SIDNameFlag_GroupProcessed = &H200
  End Enum

  ''' <summary>
  ''' Does nothing beyond the trace entry and exit; an exception from SPIEnter is passed to
  ''' SPI_AssertErrAttach and is not rethrown, so construction itself does not fail on it.
  ''' </summary>
  Public Sub New()
    Dim EnterId As Integer

    Try
      EnterId = cSPI.SPIEnter("MigratePro.New")

    Catch ex As Exception
      SPI_AssertErrAttach(ex)
    End Try

    cSPI.SPIExit(EnterId)   '  SPIExit

  End Sub

  ''' <summary>
  ''' Disposes the shared principal context and clears it, so the next GetServerContext call from
  ''' anywhere in the process opens a new one. Any exception is reported through SPI_AssertErrAttach
  ''' and swallowed, and SPIExit always runs afterwards.
  ''' </summary>
  Public Sub Destructor()
    Dim EnterId As Integer

    Try
      EnterId = cSPI.SPIEnter("MigratePro.Destructor")

      g_ServerContext.Dispose()
      g_ServerContext = Nothing

      ' Tell the GC we completed cleanup so it doesn't have to call finalize
      GC.SuppressFinalize(Me)

    Catch ex As Exception
      SPI_AssertErrAttach(ex)
    End Try

    cSPI.SPIExit(EnterId)   '  SPIExit

  End Sub

  ''' <summary>
  ''' IDisposable entry point; passing False makes Dispose(Boolean) take the path that calls
  ''' Destructor.
  ''' </summary>
  Public Sub Dispose() Implements IDisposable.Dispose
    Dispose(False)
    ' Tell the GC we completed cleanup so it doesn't have to call finalize
    GC.SuppressFinalize(Me)
  End Sub 'Dispose

  ''' <summary>
  ''' With FromFinalize True only a log line is written, guarded by IsSPICommonInitialized so
  ''' logging is not touched before the common layer exists; the shared context is released only on
  ''' the False path through Destructor.
  ''' </summary>
  Protected Overridable Sub Dispose(ByVal FromFinalize As Boolean)
    If FromFinalize Then
      If IsSPICommonInitialized AndAlso cSPI.cSPILog.LogIsActive Then
        cSPI.cSPILog.InsertMsg("MigratePro.Finalize called", True)
      End If
    Else
      Destructor()
    End If
  End Sub 'Dispose

  ''' <summary>
  ''' Adds the share described by SH502 to ServerName and returns True on success. An empty or
  ''' Nothing ServerName leaves LocalServer as Nothing, which the Net API treats as the local
  ''' machine; otherwise the name gets a leading double backslash, so SRV1 becomes \\SRV1. A failure
  ''' is logged with its error name and returns False. An exception is reported and rethrown.
  ''' </summary>
  Private Shared Function AddShare(ServerName As String, ByRef SH502 As WinAPIs.SHARE_INFO_502) As Boolean
    Dim EnterId As Integer

    Dim RetBool As Boolean = False
    Dim LocalServer As String = Nothing
    Dim NewError As Integer = 0
    Dim ParmError As Integer = 0

    Try
      ' SPIEnter returns an id that must be handed to SPIExit; placing SPIExit in Finally keeps
      ' entry and exit paired even when the method throws or returns early.
      EnterId = cSPI.SPIEnter("MigratePro.AddShare")

      RetBool = False

      ' If a server was not specified, setup for local
      If ((ServerName IsNot Nothing) AndAlso (ServerName.Length > 0)) Then
        LocalServer = "\\" + ServerName
      End If

      If cSPI.cSPILog.LogIsActive Then
        cSPI.cSPILog.InsertMsg(String.Format("Adding share to server {0}", LocalServer) + vbCrLf + SH502.ToString, True)
      End If

      ' shi502_path is local to ServerName, so the folder is checked and created here only when
      ' that server is this machine, before NetShareAdd is asked to share it.
      If (String.IsNullOrEmpty(ServerName) OrElse String.Equals(ServerName, MachineName.LocalMachine.ComputerName, StringComparison.OrdinalIgnoreCase)) AndAlso (IO.Directory.Exists(SH502.shi502_path) = False) Then
        ' The folder is made only if it is missing; the name check against the local computer
        ' ignores case, so srv1 and SRV1 both count as this machine.
        IO.Directory.CreateDirectory(SH502.shi502_path)
      End If

      ' SH502 is passed ByRef to the native call; ParmError only means something when the result
      ' is ERROR_INVALID_PARAMETER.
      NewError = WinAPIs.NetShareAdd(LocalServer, 502, SH502, ParmError)

      Select Case NewError

        Case ERROR_SUCCESS
          Dim XMsg As String

          ' The event text comes from SPI_Msg(4335) formatted with the share name and the plain
          ' server name, without the backslash prefix.
          Globals.cSyncCommon.LogEvent(SPIBase.EventSeverity.esInfo3, SPIBase.EventCategory.ecGeneral, String.Format(SPI_Msg(4335), SH502.shi502_netname, ServerName),,,,,,,,
                                       Globals.g_CurRelationId)

          XMsg = "Network share " + SH502.shi502_netname + " added to " + ServerName
          If cSPI.cSPILog.LogIsActive Then
            cSPI.cSPILog.InsertMsg(XMsg, True)
          End If

          RetBool = True
          Exit Select

        Case Else
          Dim XMsg As String

          ' The message carries both the symbolic name and the numeric code, for example
          ' NERR_DuplicateShare (2118) when a share with that name already exists.
          XMsg = "NetShareAdd failure, error=" + NetAPIErrorToString(NewError) + " (" + NewError.ToString + ")"

          ' Only for an invalid parameter is the field index added, for example parameter
          ' index=SHARE_PATH_PARMNUM (8).
          If NewError = ERROR_INVALID_PARAMETER Then
            XMsg = XMsg + ", parameter index=" + AddShareParmNumToString(ParmError) + " (" + ParmError.ToString + ")"
          End If

          cSPIW.SPI_LogEvent(XMsg, EventLogEntryType.Error)
          ' The error event is tagged with ServerName in the ShareName slot and with the
          ' Filter_ShareUnique alert filter.
          Globals.cSyncCommon.LogEvent(SPIBase.EventSeverity.esError, SPIBase.EventCategory.ecShare, String.Format(XMsg),,,,,,,,
                                       Globals.g_CurRelationId, ShareName:=ServerName,
                                       AlertFilter:=MFTEnums.AlertFilter_FilterTypes.Filter_ShareUnique)

          Exit Select
      End Select

    Catch ex As Exception
      SPI_AssertErrAttach(ex)
      Throw
    Finally
      cSPI.SPIExit(EnterId)
    End Try

    Return RetBool

  End Function

  ''' <summary>
  ''' Deletes the share given by 'LocalPathName' in Pro_Shares list as a share on 'ServerItem'.
  ''' </summary>
  ''' <returns>True if share successfully deleted; otherwise returns False</returns>
  Friend Shared Function DeleteShares(ServerItem As SPIServerItem, SourceAgent As SPIComServiceSetLib.ComServiceItem, LocalPathName As String) As Boolean
    Dim EnterId As Integer
    Dim RetBool As Boolean = True

    Dim LocalServer As String = Nothing
    Dim NewError As Integer = 0
    Dim ParmError As Integer = 0

    Try
      EnterId = cSPI.SPIEnter("MigratePro.DeleteShare")

      ' An empty server name keeps LocalServer as Nothing, so NetShareDel works on the local
      ' machine.
      If ((ServerItem.ServerName IsNot Nothing) AndAlso (ServerItem.ServerName.Length > 0)) Then
        LocalServer = "\\" + ServerItem.ServerName
      End If

      Dim SourceShare As ShareItem
      Dim SourceSharesCol As List(Of ShareItem) = Nothing

      ' Get list of shares that point to 'LocalPAthname'
      Dim UncPathParts As SPIBaseW.MELRADEXPathParts = Nothing

      ' ParsePath expands %NAME% tokens, splits the path, and fills in the local computer name
      ' when the path has no server.
      ParsePath(LocalPathName, UncPathParts)

      Dim tmpShareSet = ServerItem.ShareSet
      Dim ShareColl As ShareSet = DirectCast(tmpShareSet, ShareSet)
      ' A share list built here is stored back on ServerItem, so later calls for the same server
      ' reuse it instead of building it again.
      If ShareColl Is Nothing Then
        ' If the ShareSet could not be set, allocate it here.  It should already be allocated by SetupShareSet
        ShareColl = New ShareSet(ServerItem.ServerName)
        ServerItem.ShareSet = ShareColl
      End If

      Dim LocTargetPath As String
      If UncPathParts.IsUNC Then

        ' Leading backslashes are trimmed from the share name before the lookup, so \Data is
        ' looked up as Data.
        SourceShare = ShareColl(UncPathParts.ShareName.TrimStart("\".ToCharArray))

        ' An unknown share logs a warning and leaves through Exit Try with RetBool still at its
        ' initial True and nothing deleted.
        If SourceShare Is Nothing Then
          Dim Msg As String = String.Format(SPI_Msg(4336), LocalPathName)
          Globals.cSyncCommon.LogEvent(SPIBase.EventSeverity.esWarn, SPIBase.EventCategory.ecGeneral, Msg,,,, MachineName.LocalMachine.ComputerName,,,,
                                       Globals.g_CurRelationId, ShareName:=LocalPathName,
                                       AlertFilter:=MFTEnums.AlertFilter_FilterTypes.Filter_ShareConfigure)
          Exit Try
        End If

        ' The share's local folder is the base, and the parsed directory is appended to it,
        ' followed by the file when one is present.
        LocTargetPath = SourceShare.Path

        If String.IsNullOrEmpty(UncPathParts.RawFile) Then
          LocTargetPath += UncPathParts.Directory
        Else
          Dim UncfilePath As String = UncPathParts.Path.Substring(UncPathParts.Drive.Length)
          LocTargetPath += UncPathParts.Directory + UncPathParts.File
        End If
      Else
        ' A path that is not UNC is used as given, minus trailing backslashes.
        LocTargetPath = LocalPathName.TrimEnd("\".ToCharArray)
      End If

      ' Collapses a doubled separator after a drive letter and drops any trailing backslash before
      ' the lookup, so D:\ plus \Sub, which gives D:\\Sub, becomes D:\Sub.
      LocTargetPath = LocTargetPath.Replace(":\\", ":\").TrimEnd("\".ToCharArray)
      ' Several shares can point at the same folder; every one that GetSharesByPath returns is
      ' deleted in the loop below.
      SourceSharesCol = ShareColl.GetSharesByPath(LocTargetPath)

      If cSPI.cSPILog.LogIsActive Then
        ' The count shows how many shares point at the folder; zero means the loop does nothing
        ' and the result stays True.
        cSPI.cSPILog.InsertMsg(String.Format("Number of shares to delete: {0}", SourceSharesCol.Count), True)
      End If

      For Each SourceShare In SourceSharesCol

        ' LocalServer, with its backslash prefix, is both the target of the delete and the server
        ' name shown in the events.
        NewError = WinAPIs.NetShareDel(LocalServer, SourceShare.Netname, ParmError)

        If NewError <> ERROR_SUCCESS Then
          Dim XMsg As String

          XMsg = "********** NetShareDel failure, error=" + NetAPIErrorToString(NewError) + " (" + NewError.ToString + ")"
          cSPIW.SPI_LogEvent(XMsg, EventLogEntryType.Error)

          Globals.cSyncCommon.LogEvent(SPIBase.EventSeverity.esError, SPIBase.EventCategory.ecDeleteShare, String.Format(SPI_Msg(4337) + SPI_Msg(4338), SourceShare.Netname, LocalServer),,,,,,,,
                                       Globals.g_CurRelationId, ShareName:=SourceShare.Netname,
                                       AlertFilter:=MFTEnums.AlertFilter_FilterTypes.Filter_ShareUnique)

          ' The failure is recorded in the result, and the loop goes on with the next share.
          RetBool = False
        Else
          Globals.cSyncCommon.LogEvent(SPIBase.EventSeverity.esInfo3, SPIBase.EventCategory.ecGeneral, String.Format(SPI_Msg(4339), SourceShare.Netname, LocalServer),,,,,,,,
                                       Globals.g_CurRelationId)

          If cSPI.cSPILog.LogIsActive Then
            cSPI.cSPILog.InsertMsg(String.Format("Network share {0} has been deleted from {1}", SourceShare.Netname, LocalServer), True)
          End If
        End If
      Next

    Catch ex As Exception
      ' The result is set to False before rethrowing, although callers receive the exception
      ' rather than the value.
      RetBool = False
      SPI_AssertErrAttach(ex)
      Throw
    Finally
      cSPI.SPIExit(EnterId)
    End Try

    Return RetBool

  End Function

  ''' <summary>
  ''' Reads one share's record at the given level, 502 or 2 in this class, into a Net API buffer. On
  ''' success BufPtr points at memory the caller must release with NetApiBufferFree. On failure the
  ''' error is logged with the server and share names and False is returned.
  ''' </summary>
  Private Shared Function GetShareInfo(ServerName As String, Sharename As String, level As Integer, ByRef BufPtr As IntPtr) As Boolean
    Dim EnterId As Integer

    Dim RetBool As Boolean = False
    Dim LocalServer As String = Nothing
    Dim NewError As Integer

    Try
      EnterId = cSPI.SPIEnter("MigratePro.GetShareInfo")

      If (Not String.IsNullOrEmpty(ServerName)) Then
        LocalServer = "\\" + ServerName
      End If

      NewError = WinAPIs.NetShareGetInfo(LocalServer, Sharename, level, BufPtr)

      If NewError <> ERROR_SUCCESS Then
        Dim XMsg As String = String.Format("NetShareGetInfo failure, Server={0}, ShareName={1}, error={2} ({3})", LocalServer, Sharename, NetAPIErrorToString(NewError), NewError.ToString)
        Globals.cSyncCommon.LogEvent(SPIBase.EventSeverity.esError, SPIBase.EventCategory.ecGeneral, String.Format(XMsg),,,,,,,,
                                     Globals.g_CurRelationId, AlertFilter:=MFTEnums.AlertFilter_FilterTypes.Filter_ShareUnique)
      Else
        RetBool = True
      End If

    Catch ex As Exception
      SPI_AssertErrAttach(ex)
      Throw
    Finally
      cSPI.SPIExit(EnterId)
    End Try

    Return RetBool

  End Function

  ''' <summary>
  ''' Writes share details at the given level from a buffer that the caller owns and frees;
  ''' MigrateShare uses level 1501, which replaces only the share's security descriptor. The buffer
  ''' is not freed here.
  ''' </summary>
  Private Shared Function SetShareInfo(ServerName As String, Sharename As String, level As Integer, BufPtr As IntPtr) As Boolean
    Dim EnterId As Integer

    Dim RetBool As Boolean = False
    Dim LocalServer As String = Nothing
    Dim NewError As Integer
    Dim ParmError As Integer

    Try
      EnterId = cSPI.SPIEnter("MigratePro.SetShareInfo")

      If (Not String.IsNullOrEmpty(ServerName)) Then
        LocalServer = "\\" + ServerName
      End If

      NewError = WinAPIs.NetShareSetInfo(LocalServer, Sharename, level, BufPtr, ParmError)

      If NewError <> ERROR_SUCCESS Then
        Dim XMsg As String = String.Format("NetShareSetInfo failure, Server={0}, ShareName={1}, error={2} ({3})", LocalServer, Sharename, NetAPIErrorToString(NewError), NewError.ToString)

        ' The field index is appended only for an invalid parameter error, because that is the
        ' only case in which ParmError is filled in.
        If NewError = ERROR_INVALID_PARAMETER Then
          XMsg = String.Format(XMsg + ", parameter index={0} ({1})", AddShareParmNumToString(ParmError), ParmError.ToString)
        End If

        cSPIW.SPI_LogEvent(XMsg, EventLogEntryType.Error)
        Globals.cSyncCommon.LogEvent(SPIBase.EventSeverity.esError, SPIBase.EventCategory.ecGeneral, String.Format(XMsg),,,,,,,,
                                     Globals.g_CurRelationId, AlertFilter:=MFTEnums.AlertFilter_FilterTypes.Filter_ShareUnique)
      Else
        RetBool = True
      End If

    Catch ex As Exception
      SPI_AssertErrAttach(ex)
      Throw
    Finally
      cSPI.SPIExit(EnterId)
    End Try

    Return RetBool

  End Function

  ''' <summary>
  ''' Asks the server's share list whether Path is shared; if the server has no list yet, one is
  ''' built and stored first, as the other share methods also do.
  ''' </summary>
  Private Shared Function IsPathAShare(Server As SPIServerItem, Path As String) As Boolean
    Dim tmpShareSet = Server.ShareSet
    Dim ShareColl As ShareSet = DirectCast(tmpShareSet, ShareSet)
    If ShareColl Is Nothing Then
      ' If the ShareSet could not be set, allocate it here.  It should already be allocated by SetupShareSet
      ShareColl = New ShareSet(Server.ServerName)
      Server.ShareSet = ShareColl
    End If
    Return ShareColl.IsPathAShare(Path)
  End Function

  ''' <summary>
  ''' Returns True when each share pointing at SourcePath, not yet processed for DestServer, has a
  ''' destination counterpart with equivalent security, and also when no share points at SourcePath.
  ''' The loop stops at the first missing share, failed read or unequal descriptor, so the result
  ''' reflects the last share examined. A translation failure gives False or throws, depending on
  ''' the CompareFails bit returned in Flags.
  ''' </summary>
  Friend Shared Function CompareShare(SourceServer As SPIServerItem, SourceAgent As SPIComServiceSetLib.ComServiceItem, DestServer As SPIServerItem, DestAgent As SPIComServiceSetLib.ComServiceItem, SourcePath As String, DestPath As String, CurRule As RuleItem) As Boolean

    Dim EnterId As Integer
    Dim RetBool As Boolean = False
    Dim SourceShare As ShareItem = Nothing
    Dim SharesColl As List(Of ShareItem)
    Dim DestShare As ShareItem = Nothing
    Dim DestShareName As String
    Dim LocNetShareInfo As IntPtr = IntPtr.Zero
    Dim SourceWinShare502 As New WinAPIs.SHARE_INFO_502
    Dim DestNetShareInfo As IntPtr = IntPtr.Zero
    Dim DestWinShare502 As WinAPIs.SHARE_INFO_502
    Dim LenNewDesc As Integer
    Dim DestSecDesc As IntPtr = IntPtr.Zero
    Dim SourcePathFileName As String

    Try
      EnterId = cSPI.SPIEnter("MigratePro.CompareShare")

      ' Get list of shares that point to 'SourcePath'
      Dim UncPathParts As SPIBaseW.MELRADEXPathParts = Nothing

      ParsePath(SourcePath, UncPathParts)

      Dim tmpShareSet = SourceServer.ShareSet
      Dim ShareColl As ShareSet = DirectCast(tmpShareSet, ShareSet)
      If ShareColl Is Nothing Then
        ' If the ShareSet could not be set, allocate it here.  It should already be allocated by SetupShareSet
        ShareColl = New ShareSet(SourceServer.ServerName)
        SourceServer.ShareSet = ShareColl
      End If

      If UncPathParts.IsUNC Then
        SourceShare = ShareColl(UncPathParts.ShareName.TrimStart("\".ToCharArray))

        ' Here an unknown share in SourcePath is an error that is logged and returns False at
        ' once; Finally still runs SPIExit.
        If SourceShare Is Nothing Then
          Dim Msg As String = String.Format(SPI_Msg(4336), SourcePath)
          cSPIW.SPI_LogEvent(Msg, EventLogEntryType.Error)
          Globals.cSyncCommon.LogEvent(SPIBase.EventSeverity.esError, SPIBase.EventCategory.ecGeneral, String.Format(Msg),,,,,,,,
                                       Globals.g_CurRelationId, AlertFilter:=MFTEnums.AlertFilter_FilterTypes.Filter_ShareUnique)
          Return False
        End If

        ' The share's local folder is the base. The rest of the path after Drive is appended
        ' unless the path names the share root itself, meaning no file and a directory of a single
        ' backslash.
        SourcePathFileName = SourceShare.Path

        If Not ((String.IsNullOrEmpty(UncPathParts.RawFile)) AndAlso (UncPathParts.Directory = "\")) Then
          SourcePathFileName += UncPathParts.Path.Substring(UncPathParts.Drive.Length)
          SourcePathFileName = SourcePathFileName.TrimEnd("\".ToCharArray)
        End If
      Else
        SourcePathFileName = SourcePath.TrimEnd("\".ToCharArray)
      End If

      SharesColl = ShareColl.GetSharesByPath(SourcePathFileName)

      ' No share points at the path, so nothing can differ and the comparison succeeds.
      If (SharesColl Is Nothing) OrElse (SharesColl.Count = 0) Then
        RetBool = True
        Return RetBool
      End If

      ' The destination share list is obtained or built the same way as the source list, and is
      ' stored back on DestServer.
      tmpShareSet = DestServer.ShareSet
      Dim DestShareColl As ShareSet = DirectCast(tmpShareSet, ShareSet)
      If DestShareColl Is Nothing Then
        ' If the ShareSet could not be set, allocate it here.  It should already be allocated by SetupShareSet
        DestShareColl = New ShareSet(DestServer.ServerName)
        DestServer.ShareSet = DestShareColl
      End If

      For Each SourceShare In SharesColl
        ' MigrateShare marks shares once it has handled a destination, so such shares count as
        ' equal without being read again.
        If SourceShare.WasDestServerProcessed(DestServer.ServerId) Then
          ' If we have already validated this server (ShareSet), go to the next share
          RetBool = True
        Else
          ' Build the validated share name for the comparison
          DestShareName = SourceShare.Netname

          ' See if the share exists on the destination
          DestShare = DestShareColl(DestShareName)

          ' A same-name destination share not created by this code is not taken as the counterpart
          ' when the rule renames or describes migrated shares. The prefixed and suffixed name is
          ' tried instead, so prefix Old_ and suffix _M turn Data into Old_Data_M.
          If (DestShare IsNot Nothing) AndAlso (Not DestShare.MProCreated) AndAlso ((CurRule.Flags2 And (SPIStdDEFIntl.RuleFlags2.DoApplyDescription Or SPIStdDEFIntl.RuleFlags2.DoApplyShareName)) <> 0) Then
            DestShareName = CurRule.MigratedSharePrefix + SourceShare.Netname + CurRule.MigratedShareSuffix
            DestShare = DestShareColl(DestShareName)
          End If

          ' With no counterpart under either name, the shares cannot be equal and the loop stops.
          If DestShare Is Nothing Then
            ' The share does not exist on the destination so they are automatically not equal
            RetBool = False
            Exit For
          End If

          ' Get the shares and compare the results
          If Not GetShareInfo(SourceServer.ServerName, SourceShare.Netname, 502, LocNetShareInfo) Then
            RetBool = False
            Exit For
          Else
            ' PtrToStructure copies the fixed fields, but shi502_security_descriptor still points
            ' into LocNetShareInfo, so that buffer must not be freed before the descriptor is
            ' copied.
            SourceWinShare502 = DirectCast(Marshal.PtrToStructure(LocNetShareInfo, GetType(WinAPIs.SHARE_INFO_502)), WinAPIs.SHARE_INFO_502)
            If Not GetShareInfo(DestServer.ServerName, DestShare.Netname, 502, DestNetShareInfo) Then
              RetBool = False
              Exit For
            Else
              DestWinShare502 = DirectCast(Marshal.PtrToStructure(DestNetShareInfo, GetType(WinAPIs.SHARE_INFO_502)), WinAPIs.SHARE_INFO_502)
              ' When neither share has a descriptor, the shares count as equal; both buffers are
              ' freed at once and the pointers zeroed, so Finally does not free them twice.
              If (SourceWinShare502.shi502_security_descriptor = IntPtr.Zero) AndAlso (DestWinShare502.shi502_security_descriptor = IntPtr.Zero) Then
                ' If both objects have no security descriptor, then assume the DACLs are equal.
                RetBool = True
                WinAPIs.NetApiBufferFree(LocNetShareInfo)
                LocNetShareInfo = IntPtr.Zero
                WinAPIs.NetApiBufferFree(DestNetShareInfo)
                DestNetShareInfo = IntPtr.Zero
              Else
                ' A descriptor on only one side means the shares differ, whichever side it is on.
                If (SourceWinShare502.shi502_security_descriptor <> IntPtr.Zero) AndAlso
                       (DestWinShare502.shi502_security_descriptor = IntPtr.Zero) Then
                  RetBool = False
                  Exit For
                End If
                If (SourceWinShare502.shi502_security_descriptor = IntPtr.Zero) AndAlso
                       (DestWinShare502.shi502_security_descriptor <> IntPtr.Zero) Then
                  RetBool = False
                  Exit For
                End If
                Dim SDSource As Security.AccessControl.CommonSecurityDescriptor = Nothing
                ' SDBytesFromPtr copies each native descriptor into a managed array, so these
                ' objects no longer depend on the Net API buffers.
                Dim SDBase As New Security.AccessControl.CommonSecurityDescriptor(True, True, SDBytesFromPtr(SourceWinShare502.shi502_security_descriptor), 0)
                Dim SDCompare As New Security.AccessControl.CommonSecurityDescriptor(True, True, SDBytesFromPtr(DestWinShare502.shi502_security_descriptor), 0)
                ' Flags is passed ByRef and comes back with result bits from the translation,
                ' which the failure branch below inspects.
                Dim Flags As SPIEnums.SIDTransform_Flags = SPIEnums.SIDTransform_Flags.SIDTranFlag_TransOPFiles Or SPIEnums.SIDTransform_Flags.SIDTranFlag_TransFolders
                ' Need to translate the Source Security Descriptor to use the destination server accounts.  This function may
                ' also create accounts on the destination when it is not found on the source.
                If Not TranslateSecurity(DestAgent, DestServer, SourceAgent, SourceServer, CurRule, SDBase, SDSource, LenNewDesc, Flags) Then
                  ' When TranslateSecurity sets CompareFails, the outcome is False; without that
                  ' bit the failure becomes an exception carrying SPI_Msg(4340), which the Catch
                  ' block reports and rethrows.
                  If (Flags And SPIEnums.SIDTransform_Flags.SIDTranFlag_CompareFails) <> 0 Then
                    RetBool = False
                  Else
                    Throw New Exception(SPI_Msg(4340))
                  End If
                  SDBase = Nothing
                  SDSource = Nothing
                  Exit For
                End If
                ' Owner, DACL and SACL are all compared; any part left out of these flags would be
                ' treated as matching by CompareSecurityDescriptors.
                Dim SIField As WinAPIs.SECURITY_INFORMATION = WinAPIs.SECURITY_INFORMATION.OwnerSecurity Or
                                                  WinAPIs.SECURITY_INFORMATION.DiskAccessControl Or
                                                  WinAPIs.SECURITY_INFORMATION.SystemSecurity
                RetBool = CompareSecurityDescriptors(SDSource, SDCompare, SIField)

                If Not RetBool Then
                  Exit For
                Else
                  ' After a match, this share's buffers are freed so the next share starts with
                  ' both pointers at zero.
                  If LocNetShareInfo <> IntPtr.Zero Then
                    WinAPIs.NetApiBufferFree(LocNetShareInfo)
                    LocNetShareInfo = IntPtr.Zero
                  End If
                  If DestNetShareInfo <> IntPtr.Zero Then
                    WinAPIs.NetApiBufferFree(DestNetShareInfo)
                    DestNetShareInfo = IntPtr.Zero
                  End If
                  If DestSecDesc <> IntPtr.Zero Then
                    DestSecDesc = IntPtr.Zero
                  End If
                End If
              End If
            End If
          End If
        End If
      Next

    Catch ex As Exception
      SPI_AssertErrAttach(ex)
      Throw ex
    Finally
      ' Buffers left behind by an Exit For, a Return or an exception are released here, and each
      ' pointer is checked first.
      If LocNetShareInfo <> IntPtr.Zero Then
        WinAPIs.NetApiBufferFree(LocNetShareInfo)
        LocNetShareInfo = IntPtr.Zero
      End If
      If DestNetShareInfo <> IntPtr.Zero Then
        WinAPIs.NetApiBufferFree(DestNetShareInfo)
        DestNetShareInfo = IntPtr.Zero
      End If
      cSPI.SPIExit(EnterId)
    End Try

    Return RetBool

  End Function

  ''' <summary>
  ''' Recreates on DestServer each share that points at SourcePath and has not yet been handled for
  ''' that server, moving its path under DestPath and translating its security. A new share is added
  ''' when no usable one exists. An existing usable share has its descriptor replaced when the rule
  ''' asks for permissions, when the share was created by this code, or when DestPath is a share
  ''' root. The result is True only if the loop finishes with no counted errors.
  ''' </summary>
  Friend Shared Function MigrateShare(SourceServer As SPIServerItem, SourceAgent As SPIComServiceSetLib.ComServiceItem, DestServer As SPIServerItem, DestAgent As SPIComServiceSetLib.ComServiceItem, SourcePath As String, DestPath As String, CurRule As RuleItem) As Boolean
    Dim EnterId As Integer
    Dim ErrCount As Integer = 0
    Dim RetBool As Boolean = False
    Dim SharesColl As List(Of ShareItem)
    Dim SourceShare As ShareItem = Nothing
    Dim DestShare As ShareItem = Nothing
    Dim DestShareName As String
    Dim LocNetShareInfo As IntPtr = IntPtr.Zero
    Dim SourceWinShare502 As New WinAPIs.SHARE_INFO_502
    Dim DestShare2 As New ShareSet.SHARE_INFO_2
    Dim LenSecDesc As Integer
    Dim SourcePathFileName As String
    Dim DestPathParts As SPIBaseW.MELRADEXPathParts
    Dim GCHDestSecDesc As GCHandle = Nothing
    Dim ForceDACL As Boolean = False

    Try
      EnterId = cSPI.SPIEnter("MigratePro.MigrateShare")

      ' The result stays False unless the loop below completes, so any Exit Try reports failure.
      RetBool = False

      ' Get the share(s) that start with 'SourcePath'.  Usually a single share will point to the
      ' root of the base path.
      Dim UncPathParts As SPIBaseW.MELRADEXPathParts = Nothing

      ' Environment tokens in SourcePath are expanded before the path is split into its parts.
      ParsePath(SourcePath, UncPathParts)

      Dim tmpShareSet = SourceServer.ShareSet
      Dim ShareColl As ShareSet = DirectCast(tmpShareSet, ShareSet)
      If ShareColl Is Nothing Then
        ' If the ShareSet could not be set, allocate it here.  It should already be allocated by SetupShareSet
        ShareColl = New ShareSet(SourceServer.ServerName)
        SourceServer.ShareSet = ShareColl
      End If

      If UncPathParts.IsUNC Then
        SourceShare = ShareColl(UncPathParts.ShareName.TrimStart("\".ToCharArray))

        If SourceShare Is Nothing Then
          ' A missing source share is counted and logged as a warning, and the method leaves with
          ' False.
          ErrCount += 1
          Dim Msg As String = String.Format(SPI_Msg(4336), SourcePath)
          Globals.cSyncCommon.LogEvent(SPIBase.EventSeverity.esWarn, SPIBase.EventCategory.ecGeneral, Msg,,,, SourceAgent.ComServerName,,,,
                                       Globals.g_CurRelationId)
          Exit Try
        End If

        SourcePathFileName = SourceShare.Path

        If (String.IsNullOrEmpty(UncPathParts.RawFile)) Then
          ' The share points to the root of the base path so it is all that needs to be compared.
          SourcePathFileName += UncPathParts.Directory
        Else
          SourcePathFileName += UncPathParts.Directory + UncPathParts.File
        End If
      Else
        SourcePathFileName = SourcePath.TrimEnd("\".ToCharArray)
      End If

      ' Same normalisation as in DeleteShares: D:\\Sub becomes D:\Sub and trailing backslashes are
      ' dropped before the share lookup.
      SourcePathFileName = SourcePathFileName.Replace(":\\", ":\").TrimEnd("\".ToCharArray)

      ' Find the share that points to 'SourcePath'
      UncPathParts = New SPIBaseW.MELRADEXPathParts
      SharesColl = ShareColl.GetSharesByPath(SourcePathFileName)

      ' No share points at the source path, so there is nothing to migrate and the result is True.
      If (SharesColl Is Nothing) OrElse (SharesColl.Count = 0) Then
        RetBool = True
        Exit Try
      End If

      Dim tmpDestShareSet = DestServer.ShareSet
      Dim DestShareColl As ShareSet = DirectCast(tmpDestShareSet, ShareSet)
      If DestShareColl Is Nothing Then
        ' If the ShareSet could not be set, allocate it here.  It should already be allocated by SetupShareSet
        DestShareColl = New ShareSet(DestServer.ServerName)
        DestServer.ShareSet = DestShareColl
      End If

      DestPathParts = New SPIBaseW.MELRADEXPathParts
      ' DestPath is parsed with the file option and UNC conversion only to test whether its folder
      ' exists; a missing folder is created before any share is made on it.
      ParsePath(DestPath, DestPathParts, SPIBaseW.PathPartFlags.PathFlag_File, True)
      If DestPathParts.DirectoryExists = False Then
        IO.Directory.CreateDirectory(DestPathParts.Directory)

        ' The creation is reported against the destination agent's server with the folder that was
        ' created.
        Globals.cSyncCommon.LogEvent(SPIBase.EventSeverity.esInfo3, SPIBase.EventCategory.ecCreateFolder, SPI_Msg(4950),, DestPathParts.Directory,, DestAgent.ComServerName,,,,
                                     Globals.g_CurRelationId)
      End If

      DestPathParts = New SPIBaseW.MELRADEXPathParts
      ' Each pass resets DestShare and parses DestPath into fresh parts, so no destination details
      ' carry over from the previous share.
      For Each SourceShare In SharesColl
        If SourceShare.WasDestServerProcessed(DestServer.ServerId) Then
          ' If we have already migrated this server/path, go to the next share
          Continue For
        End If

        DestShare = Nothing
        DestPathParts = New SPIBaseW.MELRADEXPathParts
        ParsePath(DestPath, DestPathParts)

        Dim DestPathFolderName As String

        ' For a UNC destination, the share named in DestPath must already exist on the destination
        ' server; otherwise the method returns False at once.
        If DestPathParts.IsUNC Then
          Dim BaseShare As ShareItem = DestShareColl(DestPathParts.ShareName.TrimStart("\".ToCharArray))

          If BaseShare Is Nothing Then
            ErrCount += 1
            Dim Msg As String = String.Format(SPI_Msg(4341), DestPath)
            Globals.cSyncCommon.LogEvent(SPIBase.EventSeverity.esWarn, SPIBase.EventCategory.ecGeneral, Msg,,,, DestAgent.ComServerName,,,,
                                         Globals.g_CurRelationId)
            Return False
          End If

          ' The base share's local folder is the starting point for the target folder.
          DestPathFolderName = BaseShare.Path

          If (String.IsNullOrEmpty(DestPathParts.RawFile)) AndAlso (DestPathParts.Directory = "\") Then
            ' The share points to the root of the base path so it is all that needs to be compared.
            DestShare = BaseShare
            ForceDACL = True  ' ForceDACL is set in case the ShareName already exists so the security will be overwritten.
          Else
            ' Otherwise the text after Drive is appended with a single separator: D:\Shares\ plus
            ' \Data gives D:\Shares\Data rather than a doubled backslash.
            Dim TargetPathSuffix As String = DestPathParts.Path.Substring(DestPathParts.Drive.Length)
            If (DestPathFolderName.EndsWith("\")) AndAlso (TargetPathSuffix.StartsWith("\")) Then
              DestPathFolderName = DestPathFolderName + TargetPathSuffix.Substring(1)
            Else
              DestPathFolderName = DestPathFolderName + TargetPathSuffix
            End If
            DestPathFolderName = DestPathFolderName.TrimEnd("\".ToCharArray)
          End If
        Else
          ' A local destination is used directly, minus trailing backslashes.
          DestPathFolderName = DestPath.TrimEnd("\".ToCharArray)
        End If

        ' Determine if the share exists on the destination
        If DestShare Is Nothing Then
          ' Check that the exact share name does not exist
          DestShareName = SourceShare.Netname
          ' First choice is the source share's own name on the destination.
          DestShare = DestShareColl(DestShareName)

          ' Paths are compared in upper case, so D:\data and D:\DATA match. A same-name share is
          ' usable only when it points at the wanted folder and was created by this code.
          If (DestShare IsNot Nothing) AndAlso ((DestShare.Path.ToUpperInvariant <> DestPathFolderName.ToUpperInvariant) OrElse (Not DestShare.MProCreated)) Then
            ' The share exists but does not point to the desired path or is not MPRO - invalid share
            If cSPI.cSPILog.LogIsActive Then
              cSPI.cSPILog.InsertMsg(String.Format("Share {0} exists on destination but not useable.  MProCreated = {1}", DestShareName, DestShare.MProCreated), True)
              cSPI.cSPILog.InsertMsg(String.Format("Destination share path {0} : Desired share path {1}", DestShare.Path, DestPathFolderName), True)
            End If

            ' When the rule renames or describes migrated shares, the prefixed and suffixed name
            ' is tried. If that name is free, DestShare stays Nothing and a new share is created
            ' under it below.
            If (CurRule.Flags2 And (SPIStdDEFIntl.RuleFlags2.DoApplyDescription Or SPIStdDEFIntl.RuleFlags2.DoApplyShareName)) <> 0 Then
              ' Check that the modified migration name does not exist
              DestShareName = CurRule.MigratedSharePrefix + SourceShare.Netname + CurRule.MigratedShareSuffix
              DestShare = DestShareColl(DestShareName)
              ' An existing renamed share is never updated. A different path counts as an error,
              ' and a matching path is kept as it is. Either way the share is skipped without
              ' being marked processed.
              If DestShare IsNot Nothing Then
                If DestShare.Path.ToUpperInvariant <> DestPathFolderName.ToUpperInvariant Then
                  If cSPI.cSPILog.LogIsActive Then
                    cSPI.cSPILog.InsertMsg(String.Format("Share {0} exists on destination but not useable.  MProCreated = {1}", DestShareName, DestShare.MProCreated), True)
                    cSPI.cSPILog.InsertMsg(String.Format("Destination share path {0} : Desired share path {1}", DestShare.Path, DestPathFolderName), True)
                  End If
                  ErrCount += 1
                  Globals.cSyncCommon.LogEvent(SPIBase.EventSeverity.esError, SPIBase.EventCategory.ecGeneral, String.Format(SPI_Msg(4342) + SPI_Msg(4343), DestShareName, DestShare.Path,
                                               DestPathFolderName, IIf(DestShare.MProCreated, SPI_Msg(4344), SPI_Msg(4345))),,,,,,,,
                                               Globals.g_CurRelationId)
                Else
                  cSPI.cSPILog.InsertMsg("Existing share will be retained on destination since it matches source. ", True)
                End If
                Continue For
              End If
            ElseIf DestShare.Path.ToUpperInvariant = DestPathFolderName.ToUpperInvariant Then
              Dim XMsg As String = "Existing share will be retained on destination since it matches source. "
              cSPI.cSPILog.InsertMsg(XMsg, True)
              Continue For
            Else
              ErrCount += 1
              Globals.cSyncCommon.LogEvent(SPIBase.EventSeverity.esError, SPIBase.EventCategory.ecGeneral, String.Format(SPI_Msg(4342) + SPI_Msg(4343), DestShareName, DestShare.Path,
                                           DestPathFolderName, IIf(DestShare.MProCreated, SPI_Msg(4344), SPI_Msg(4345))),,,,,,,,
                                           Globals.g_CurRelationId)
              Continue For
            End If
          End If
        Else
          ' DestShare was set in the share root case above, so its own name is the target.
          DestShareName = DestShare.Netname
        End If

        ' Get the shares and compare the results
        If DestShare Is Nothing Then
          If cSPI.cSPILog.LogIsActive Then
            cSPI.cSPILog.InsertMsg(String.Format("Migrating share {0}\{1}", SourceServer.ServerName, SourceShare.Netname), True)
          End If

          ' A failed read has already been logged by GetShareInfo; the method ends with False.
          If Not GetShareInfo(SourceServer.ServerName, SourceShare.Netname, 502, LocNetShareInfo) Then
            If cSPI.cSPILog.LogIsActive Then
              cSPI.cSPILog.InsertMsg(String.Format("GetShareInfo for source returned false for share {0}\{1}", SourceServer.ServerName, SourceShare.Netname), True)
            End If
            Exit Try
          End If

          SourceWinShare502 = DirectCast(Marshal.PtrToStructure(LocNetShareInfo, GetType(WinAPIs.SHARE_INFO_502)), WinAPIs.SHARE_INFO_502)

          If cSPI.cSPILog.LogIsActive Then
            cSPI.cSPILog.InsertMsg(String.Format("GetShareInfo from Server={0}, Share={1}", SourceServer.ServerName, SourceShare.Netname) & vbCrLf & SourceWinShare502.ToString, True)
          End If

          ' The source descriptor still points into LocNetShareInfo, so it is copied and
          ' translated before that buffer is freed below.
          If SourceWinShare502.shi502_security_descriptor <> IntPtr.Zero Then
            ' Must translate the user and group SIDs to the destination server and path
            Dim SDDestination As Security.AccessControl.CommonSecurityDescriptor = Nothing
            Dim SDSource As New Security.AccessControl.CommonSecurityDescriptor(True, True, SDBytesFromPtr(SourceWinShare502.shi502_security_descriptor), 0)
            Dim RetFlags As SPIEnums.SIDTransform_Flags = SPIEnums.SIDTransform_Flags.SIDTranFlag_TransOPFiles Or SPIEnums.SIDTransform_Flags.SIDTranFlag_TransFolders

            ' If translation fails, the method ends with False before anything has been created on
            ' the destination.
            If Not TranslateSecurity(DestAgent, DestServer, SourceAgent, SourceServer, CurRule, SDSource, SDDestination, LenSecDesc, RetFlags) Then
              SDSource = Nothing
              SDDestination = Nothing
              Exit Try
            End If

            ' The array is one byte longer than BinaryLength, and GetBinaryForm fills it from
            ' index 0. The array is pinned so its address stays valid until NetShareAdd returns.
            ' The handle is freed at the end of the iteration or in Finally.
            Dim SDDest(SDDestination.BinaryLength) As Byte
            ' GetBinaryForm fills the array from index 0; after pinning, the array's address
            ' stands in for the descriptor in the copied record.
            SDDestination.GetBinaryForm(SDDest, 0)
            GCHDestSecDesc = GCHandle.Alloc(SDDest, GCHandleType.Pinned)
            SourceWinShare502.shi502_security_descriptor = GCHDestSecDesc.AddrOfPinnedObject

            SDSource = Nothing
            SDDestination = Nothing

          Else
            ' If no security available of the source, then create a NULL DACL on the dest
            Dim SDSource As New Security.AccessControl.RawSecurityDescriptor(Security.AccessControl.ControlFlags.DiscretionaryAclPresent, Nothing, Nothing, Nothing, Nothing)
            ' A descriptor whose DACL-present flag has no ACL attached is a null DACL, which
            ' places no access restriction on the share.
            Dim SDDest(SDSource.BinaryLength) As Byte

            SDSource.GetBinaryForm(SDDest, 0)
            GCHDestSecDesc = GCHandle.Alloc(SDDest, GCHandleType.Pinned)

            SourceWinShare502.shi502_security_descriptor = GCHDestSecDesc.AddrOfPinnedObject
          End If
          ' The source descriptor points into this buffer, so it is freed only after the copy.
          WinAPIs.NetApiBufferFree(LocNetShareInfo)
          ' Zeroing the pointer keeps the later cleanup from freeing the same buffer a second
          ' time.
          LocNetShareInfo = IntPtr.Zero

          ' The record keeps the source share's type, limits and other settings; only the name,
          ' path, remark and descriptor are changed before the add.
          SourceWinShare502.shi502_netname = DestShareName

          If DestPathParts.IsUNC Then
            ' The destination path is a share mapped to a local path so uncPath Is True.  This path has to be 
            ' translated to the local path for use in the NetShareAdd.
            If Not GetShareInfo(DestServer.ServerName, DestPathParts.ShareName.TrimStart("\".ToCharArray), 2, LocNetShareInfo) Then
              Exit Try
            End If
            ' The record's Path is a String copied out by PtrToStructure, so the buffer can be
            ' freed at once.
            DestShare2 = DirectCast(Marshal.PtrToStructure(LocNetShareInfo, GetType(ShareSet.SHARE_INFO_2)), ShareSet.SHARE_INFO_2)
            WinAPIs.NetApiBufferFree(LocNetShareInfo)
            LocNetShareInfo = IntPtr.Zero

            If cSPI.cSPILog.LogIsActive Then
              cSPI.cSPILog.InsertMsg("Local Share Info2: " + DestShare2.ToString, True)
              cSPI.cSPILog.InsertMsg("DestPathParts.Path: " + DestPathParts.Path, True)
              cSPI.cSPILog.InsertMsg("             .Drive: " + DestPathParts.Drive, True)
            End If

            ' The share's local folder and the text after Drive are joined with one separator, so
            ' D:\ plus \Sub gives D:\Sub.
            Dim UncfilePath As String = DestShare2.Path

            ' If path inside share is present, add it to the translated local path.
            If DestShare2.Path.EndsWith("\") AndAlso (DestPathParts.Path.Substring(DestPathParts.Drive.Length).StartsWith("\")) Then
              UncfilePath += DestPathParts.Path.Substring(DestPathParts.Drive.Length + 1)
            Else
              UncfilePath += DestPathParts.Path.Substring(DestPathParts.Drive.Length)
            End If

            ' NetShareAdd needs the folder as seen locally on the destination server, without a
            ' trailing backslash.
            SourceWinShare502.shi502_path = UncfilePath.TrimEnd("\".ToCharArray)
          Else
            SourceWinShare502.shi502_path = DestPath.TrimEnd("\".ToCharArray)
          End If

          ' All created shares must be marked with '**MPRO**' as the last text in the remark segment.  This does not override 
          ' existing and unchanged shares with the same name on the destination
          SourceWinShare502.shi502_remark += "**MPRO**"

          ' A failed add has been logged by AddShare and ends the method with False.
          If Not AddShare(DestServer.ServerName, SourceWinShare502) Then
            Exit Try
          End If
          ' Clearing the destination share list makes the next lookup rebuild it, so the share
          ' just added is found by later calls.
          DestServer.ShareSet = Nothing
        Else
          ' Share exists on the destination server.  Update the permissions if permissioned is selected, otherwise
          ' skip and go to the next share
          If cSPI.cSPILog.LogIsActive Then
            cSPI.cSPILog.InsertMsg(String.Format("Share {0}\{1} exists on destination.", SourceServer.ServerName, SourceShare.Netname), True)
          End If

          ' The descriptor is replaced when the rule asks for permissions, when the share carries
          ' this code's marker, or when DestPath is a share root, which ForceDACL records.
          If ((CurRule.Flags2 And SPIStdDEFIntl.RuleFlags2.DoApplyPermissions) <> 0) OrElse (DestShare.MProCreated) OrElse (ForceDACL) Then
            Dim WinNetShare502Source As WinAPIs.SHARE_INFO_502
            ' Get the share information for the source and destination
            If Not GetShareInfo(SourceServer.ServerName, SourceShare.Netname, 502, LocNetShareInfo) Then
              Exit Try
            Else
              WinNetShare502Source = DirectCast(Marshal.PtrToStructure(LocNetShareInfo, GetType(WinAPIs.SHARE_INFO_502)), WinAPIs.SHARE_INFO_502)

              ' Level 1501 carries only a security descriptor, so NetShareSetInfo changes nothing
              ' else on the share.
              Dim WinNetShare1501 As New WinAPIs.SHARE_INFO_1501
              WinNetShare1501.Init()
              ' Translate the source security descriptor for the destination
              If WinNetShare502Source.shi502_security_descriptor <> IntPtr.Zero Then
                Dim SDDestination As Security.AccessControl.CommonSecurityDescriptor = Nothing
                Dim SDSource As New Security.AccessControl.CommonSecurityDescriptor(True, True, SDBytesFromPtr(WinNetShare502Source.shi502_security_descriptor), 0)
                Dim RetFlags As SPIEnums.SIDTransform_Flags = SPIEnums.SIDTransform_Flags.SIDTranFlag_TransOPFiles Or SPIEnums.SIDTransform_Flags.SIDTranFlag_TransFolders

                ' If translation fails, the method ends with False and the destination share is
                ' left unchanged.
                If Not TranslateSecurity(DestAgent, DestServer, SourceAgent, SourceServer, CurRule, SDSource, SDDestination, LenSecDesc, RetFlags) Then
                  WinNetShare1501 = Nothing
                  SDSource = Nothing
                  SDDestination = Nothing
                  Exit Try
                End If

                Dim SDDest(SDDestination.BinaryLength) As Byte    ' Make the byte array one bigger as on 64-bit, it gives an error if it is just the sizeof
                SDDestination.GetBinaryForm(SDDest, 0)
                GCHDestSecDesc = GCHandle.Alloc(SDDest, GCHandleType.Pinned)
                WinNetShare1501.shi1501_security_descriptor = GCHDestSecDesc.AddrOfPinnedObject
                SDSource = Nothing
                SDDestination = Nothing
              Else
                ' Build the security descriptor with a NULL DACL 
                Dim SDSource As New Security.AccessControl.RawSecurityDescriptor(Security.AccessControl.ControlFlags.DiscretionaryAclPresent, Nothing, Nothing, Nothing, Nothing)
                ' Null DACL built the same way as on the create path when the source share has no
                ' descriptor.
                Dim SDDest(SDSource.BinaryLength) As Byte
                SDSource.GetBinaryForm(SDDest, 0)
                GCHDestSecDesc = GCHandle.Alloc(SDDest, GCHandleType.Pinned)
                WinNetShare1501.shi1501_security_descriptor = GCHDestSecDesc.AddrOfPinnedObject

                If cSPI.cSPILog.LogIsActive Then
                  cSPI.cSPILog.InsertMsg(String.Format("SecurityDescriptor not returned by NetGetShareInfo - {0}\{1}", SourceServer.ServerName, SourceShare.Netname), True)
                  cSPI.cSPILog.InsertMsg(WinNetShare502Source.ToString, True)
                End If

              End If
              ' The source buffer is freed only after its descriptor has been copied into the
              ' managed array.
              WinAPIs.NetApiBufferFree(LocNetShareInfo)
              LocNetShareInfo = IntPtr.Zero

              ' Copy to unmanaged memory and set the permissions for the destination server/share
              Dim BufTransSecurity As IntPtr = cSPIW.SPI_MemoryAllocate(Marshal.SizeOf(WinNetShare1501))
              Marshal.StructureToPtr(WinNetShare1501, BufTransSecurity, False)

              ' Replace the security descriptor to the destination share
              If Not SetShareInfo(DestServer.ServerName, DestShareName, 1501, BufTransSecurity) Then
                WinNetShare1501 = Nothing
                cSPIW.SPI_MemoryFree(BufTransSecurity)
                Exit Try
              Else
                WinNetShare1501 = Nothing
                cSPIW.SPI_MemoryFree(BufTransSecurity)
                Globals.cSyncCommon.LogEvent(SPIBase.EventSeverity.esInfo3, SPIBase.EventCategory.ecGeneral, String.Format(SPI_Msg(4346), DestShareName),,,,,,,,
                                             Globals.g_CurRelationId)
              End If
            End If
          End If
        End If

        ' Per-share cleanup: any remaining Net API buffer and the pinned descriptor are released
        ' before the next share, so each iteration can allocate its own.
        If LocNetShareInfo <> IntPtr.Zero Then
          WinAPIs.NetApiBufferFree(LocNetShareInfo)
          LocNetShareInfo = IntPtr.Zero
        End If
        If GCHDestSecDesc.IsAllocated Then
          GCHDestSecDesc.Free()
        End If

        ' Marking the share stops later MigrateShare and CompareShare calls for this destination
        ' from handling it again.
        SourceShare.SetDestServerProcessed(DestServer.ServerId)
      Next
      ' The second equals sign is a comparison, so RetBool becomes True only when no error was
      ' counted. For example, one unusable destination share gives False while the other shares
      ' are still processed.
      RetBool = ErrCount = 0
    Catch ex As Exception
      SPI_AssertErrAttach(ex)
      Throw
    Finally
      ' After an early exit, a Net API buffer may still be set, and it is released here.
      If LocNetShareInfo <> IntPtr.Zero Then
        WinAPIs.NetApiBufferFree(LocNetShareInfo)
      End If
      ' A pinned descriptor buffer still held after an early exit is released here, after
      ' NetShareAdd or NetShareSetInfo has used its address.
      If GCHDestSecDesc.IsAllocated Then
        GCHDestSecDesc.Free()
      End If
      cSPI.SPIExit(EnterId)
    End Try
    Return RetBool

  End Function

  ''' <summary>
  ''' Returns the byte length of a native security descriptor, or 0 for a zero pointer or a
  ''' descriptor that fails IsValidSecurityDescriptor. The pointer itself is not changed.
  ''' </summary>
  Friend Shared Function GetSDLength(ByRef pSecurityDescriptor As IntPtr) As Integer

    Dim EnterId As Integer
    Dim SDLenBuff As Integer = 0

    Try
      EnterId = cSPI.SPIEnter("MigratePro.GetSDLength")

      ' Is the passed pointer set?
      If pSecurityDescriptor.ToInt64 = 0 Then
        Return 0
      End If

      ' The descriptor is validated before its length is asked for, so a damaged descriptor yields
      ' 0 instead of a bogus size.
      If Not WinAPIs.IsValidSecurityDescriptor(pSecurityDescriptor) Then
        If cSPI.cSPILog.LogIsActive Then
          cSPI.cSPILog.InsertMsg("Security descriptor is invalid", True)
        End If
        Return 0
      End If
      SDLenBuff = WinAPIs.GetSecurityDescriptorLength(pSecurityDescriptor)
      If cSPI.cSPILog.LogIsActive Then
        cSPI.cSPILog.InsertMsg("Security descriptor length is " & SDLenBuff.ToString, True)
      End If

    Catch ex As Exception
      SPI_AssertErrAttach(ex)
      Throw
    Finally
      cSPI.SPIExit(EnterId)
    End Try
    Return SDLenBuff
  End Function

  ''' <summary>
  ''' Copies a native descriptor into a managed array sized by GetSDLength; a length of 0 gives an
  ''' empty array and copies nothing.
  ''' </summary>
  Private Shared Function SDBytesFromPtr(pSD As IntPtr) As Byte()
    Dim SDLen As Integer = GetSDLength(pSD)
    Dim SDBytes(SDLen - 1) As Byte
    Marshal.Copy(pSD, SDBytes, 0, SDLen)
    Return SDBytes
  End Function

  ''' <summary>
  ''' Maps a share field index to its constant name, returning unknown for any other value. If an
  ''' exception occurs, it is logged and the name found so far is returned.
  ''' </summary>
  Private Shared Function AddShareParmNumToString(ParmNum As Integer) As String
    Dim EnterId As Integer
    Dim Name As String = "unknown"

    Try
      EnterId = cSPI.SPIEnter("MigratePro.AddShareParmNumToString")
      Select Case ParmNum
        Case SHARE_NETNAME_PARMNUM
          Name = "SHARE_NETNAME_PARMNUM"
          Exit Select

        Case SHARE_TYPE_PARMNUM
          Name = "SHARE_TYPE_PARMNUM"
          Exit Select

        Case SHARE_REMARK_PARMNUM
          Name = "SHARE_REMARK_PARMNUM"
          Exit Select

        Case SHARE_PERMISSIONS_PARMNUM
          Name = "SHARE_PERMISSIONS_PARMNUM"
          Exit Select

        Case SHARE_MAX_USES_PARMNUM
          Name = "SHARE_MAX_USES_PARMNUM"
          Exit Select

        Case SHARE_CURRENT_USES_PARMNUM
          Name = "SHARE_CURRENT_USES_PARMNUM"
          Exit Select

        Case SHARE_PATH_PARMNUM
          Name = "SHARE_PATH_PARMNUM"
          Exit Select

        Case SHARE_PASSWD_PARMNUM
          Name = "SHARE_PASSWD_PARMNUM"
          Exit Select

        Case SHARE_FILE_SD_PARMNUM
          Name = "SHARE_FILE_SD_PARMNUM"
          Exit Select
      End Select

    Catch Ex As Exception
      Dim tmpStr As String = "********** AddShareParmNumToString exception: " + Ex.ToString
      cSPIW.SPI_LogEvent(tmpStr, EventLogEntryType.Error)
    Finally
      cSPI.SPIExit(EnterId)
    End Try

    Return Name
  End Function

  ''' <summary>
  ''' Creates DestGroupName on DestServerName as a copy of SourceGroupName from SourceServerName,
  ''' with the same security flag, the same member principals and the description prefixed by the
  ''' marker. If the source group is missing, nothing changes and False is returned.
  ''' </summary>
  Private Shared Function CopyLocalGroup(SourceServerName As String, DestServerName As String, SourceGroupName As String, DestGroupName As String) As Boolean

    Dim EnterId As Integer
    Dim xRet As Boolean = False
    Dim ServerContext As PrincipalContext = Nothing
    Dim destContext As PrincipalContext = Nothing
    Dim SourceGroup As GroupPrincipal = Nothing
    Dim DestGroup As GroupPrincipal = Nothing
    Dim GroupMembers As PrincipalCollection = Nothing
    Try
      EnterId = cSPI.SPIEnter("MigratePro.CopyLocalGroup")

      xRet = False
      ' The source context is the shared cached one and is not disposed here. The destination
      ' context is opened separately and disposed in Finally.
      ServerContext = GetServerContext(SourceServerName)
      destContext = New PrincipalContext(ContextType.Machine, DestServerName)
      SourceGroup = GroupPrincipal.FindByIdentity(ServerContext, SourceGroupName)
      If SourceGroup Is Nothing Then
        If cSPI.cSPILog.LogIsActive Then
          cSPI.cSPILog.InsertMsg(String.Format("Group account {0} does not exist on {1}", SourceGroupName, SourceServerName), True)
        End If
      Else
        ' The new group is bound to the destination context; nothing is written until Save.
        DestGroup = New GroupPrincipal(destContext, DestGroupName)
        DestGroup.Name = DestGroupName
        DestGroup.Description = "**MPRO** " + SourceGroup.Description
        DestGroup.IsSecurityGroup = SourceGroup.IsSecurityGroup
        GroupMembers = SourceGroup.Members
        For Each member As Principal In GroupMembers
          DestGroup.Members.Add(member)
        Next
        ' A single Save writes the new group together with the members added above.
        DestGroup.Save()
        xRet = True
      End If

    Catch ex As Exception
      SPI_AssertErrAttach(ex)
      Throw
    Finally
      If destContext IsNot Nothing Then
        destContext.Dispose()
        destContext = Nothing
      End If
      If DestGroup IsNot Nothing Then
        DestGroup.Dispose()
        DestGroup = Nothing
      End If
      cSPI.SPIExit(EnterId)
    End Try

    Return xRet
  End Function

  Private Shared Function CreateLocalGroup(SrcServer As SPIServerItem, SrcAgent As SPIComServiceSetLib.ComServiceItem, DestServer As SPIServerItem, DestAgent As SPIComServiceSetLib.ComServiceItem, CurRule As RuleItem, DestGroupName As String, SourceGroupName As String, Flags As SPIEnums.SIDTransform_Flags) As Boolean
    Return False
  End Function

  ''' <summary>
  ''' Creates GroupName on TargetServer, or on the local computer when TargetServer is Nothing, and
  ''' marks it with the marker text in its description. Returns True only when the group was
  ''' created; an existing group is left unchanged and gives False. An empty TargetServer also
  ''' reaches the local computer, because GetServerContext treats empty names as local.
  ''' </summary>
  Private Shared Function AddGroupToServer(GroupName As String, TargetServer As String) As Boolean
    Dim EnterId As Integer
    Dim xRet As Boolean = False
    Dim ServerContext As PrincipalContext = Nothing
    Dim GroupAcct As GroupPrincipal = Nothing

    Try
      EnterId = cSPI.SPIEnter("MigratePro.AddGroupToServer")

      xRet = False

      Dim LServer As String = MachineName.LocalMachine.ComputerName
      If TargetServer IsNot Nothing Then
        LServer = TargetServer
      End If

      ' The shared context is reused and not disposed here; only the group object is disposed.
      ServerContext = GetServerContext(LServer)

      GroupAcct = GroupPrincipal.FindByIdentity(ServerContext, GroupName)
      If GroupAcct Is Nothing Then
        GroupAcct = New GroupPrincipal(ServerContext, GroupName)
        GroupAcct.Name = GroupName
        GroupAcct.DisplayName = GroupName
        ' mark this account as being created by MigratePro
        GroupAcct.Description = "**MPRO**"
        GroupAcct.Save()
        If cSPI.cSPILog.LogIsActive Then
          cSPI.cSPILog.InsertMsg(String.Format("Adding group account {0} to {1}", GroupName, LServer), True)
        End If
        xRet = True
      Else
        If cSPI.cSPILog.LogIsActive Then
          cSPI.cSPILog.InsertMsg(String.Format("Group account {0} already exists on {1}", GroupName, LServer), True)
        End If
      End If

      GroupAcct.Dispose()
    Catch ex As Exception
      SPI_AssertErrAttach(ex)
      Throw
    Finally
      cSPI.SPIExit(EnterId)
    End Try

    Return xRet
  End Function

  ''' <summary>
  ''' Deletes GroupName from TargetServer, or from the local computer when TargetServer is Nothing.
  ''' Returns True only when a group was found and deleted, and False when none existed.
  ''' </summary>
  Private Shared Function DeleteGroupFromServer(GroupName As String, TargetServer As String) As Boolean
    Dim EnterId As Integer
    Dim xRet As Boolean = False
    Dim GroupAcct As GroupPrincipal = Nothing

    Try
      EnterId = cSPI.SPIEnter("MigratePro.DeleteGroupFromServer")

      xRet = False

      Dim LServer As String = MachineName.LocalMachine.ComputerName
      If TargetServer IsNot Nothing Then
        LServer = TargetServer
      End If

      GroupAcct = GroupPrincipal.FindByIdentity(GetServerContext(LServer), GroupName)
      If GroupAcct IsNot Nothing Then
        GroupAcct.Delete()
        If cSPI.cSPILog.LogIsActive Then
          cSPI.cSPILog.InsertMsg(String.Format("Deleting group account {0} from {1}", GroupName, LServer), True)
        End If
        xRet = True
      Else
        If cSPI.cSPILog.LogIsActive Then
          cSPI.cSPILog.InsertMsg(String.Format("Group account {0} does not exist on {1}", GroupName, LServer), True)
        End If
      End If
      If GroupAcct IsNot Nothing Then GroupAcct.Dispose()
    Catch ex As Exception
      SPI_AssertErrAttach(ex)
      Throw
    Finally
      cSPI.SPIExit(EnterId)
    End Try

    Return xRet
  End Function

  ''' <summary>
  ''' Maps a local group field index to its constant name, or unknown otherwise. If an exception
  ''' occurs, its text is returned in place of a name.
  ''' </summary>
  Private Shared Function AddLocalGroupParmNumToString(ParmNum As Integer) As String
    Dim EnterId As Integer
    Dim retstr As String = "unknown"

    Try
      EnterId = cSPI.SPIEnter("MigratePro.AddLocalGroupParmNumToString")
      Select Case ParmNum
        Case LOCALGROUP_NAME_PARMNUM
          retstr = "LOCALGROUP_NAME_PARMNUM"
          Exit Select

        Case LOCALGROUP_COMMENT_PARMNUM
          retstr = "LOCALGROUP_COMMENT_PARMNUM"
          Exit Select
      End Select

    Catch Ex As Exception
      Dim tmpstr As String = "********** AddLocalGroupParmNumToString exception: " + Ex.ToString
      cSPIW.SPI_LogEvent(tmpstr, EventLogEntryType.Error)
      retstr = tmpstr
    Finally
      cSPI.SPIExit(EnterId)
    End Try

    Return retstr
  End Function

  ''' <summary>
  ''' Looks up the destination user's SID, logs the source user's local groups, and for an existing
  ''' user collects the destination user's current groups. It then walks transGroupCount
  ''' LOCALGROUP_USERS_INFO_0 entries at groupdata and adds the destination user to each group not
  ''' already in that list. The first failing lookup or add ends the method with False.
  ''' </summary>
  Private Shared Function CheckUserLocalGroups(SourceServerName As String, DestServerName As String, LocalUserName As String, DestUserName As String, ptrTransUserSids As IntPtr, NewUser As Boolean, ByRef Flags As SPIEnums.SIDTransform_Flags) As Boolean
    Dim EnterId As Integer
    Dim ErrorVar As Integer = ERROR_SUCCESS
    Dim xRet As Boolean = False
    Dim buffer As IntPtr = IntPtr.Zero
    Dim destBuffer As IntPtr = IntPtr.Zero
    Dim groupdata As IntPtr = IntPtr.Zero
    Dim ptrUserSid As IntPtr = IntPtr.Zero
    Dim memberData As IntPtr = IntPtr.Zero
    Dim entryCount As Integer = 0
    Dim totalentryCount As Integer = 0
    Dim destentryCount As Integer = 0
    Dim destTotalEntryCount As Integer = 0
    Dim transGroupCount As Integer = 0
    Dim destGroups As New List(Of String)
    Try
      EnterId = cSPI.SPIEnter("MigratePro.CheckUserGroups")

      ' Get the SID for the destination user name by performing a translate
      Dim retstr As New Text.StringBuilder(255)
      Dim snu As WinAPIs.SID_NAME_USE = WinAPIs.SID_NAME_USE.SidTypeInvalid
      Dim sidlen As Integer = 255

      ' Get the current SIDs of the local and destination user accounts
      ptrUserSid = cSPIW.SPI_MemoryAllocate(255)
      sidlen = 255
      ' The destination server name gets its backslash prefix here, so the lookup is resolved on
      ' that server.
      If Not WinAPIs.LookupAccountName("\\" + DestServerName, DestUserName, ptrUserSid, sidlen, retstr, 255, snu) Then
        ' Something is wrong with a destination user account name
        ErrorVar = Marshal.GetLastWin32Error
        Dim tMsg As String = String.Format("CheckUserGroups unable to locate user {0} on {1}, error={2} ({3})", DestUserName, DestServerName, NetAPIErrorToString(ErrorVar), ErrorVar.ToString)
        cSPIW.SPI_LogEvent(tMsg, EventLogEntryType.Error)
        Globals.cSyncCommon.LogEvent(SPIBase.EventSeverity.esError, SPIBase.EventCategory.ecGeneral, String.Format(tMsg),,,,,,,,
                                     Globals.g_CurRelationId)
        Exit Try
      Else
        If cSPI.cSPILog.LogIsActive Then
          Dim sidstr As String = "SID is not valid"
          Dim sidstrptr As IntPtr = IntPtr.Zero
          ' ConvertSidToStringSid allocates the text, so it is copied into a managed string and
          ' then released with LocalFree.
          If WinAPIs.ConvertSidToStringSid(ptrUserSid, sidstrptr) Then
            sidstr = Marshal.PtrToStringUni(sidstrptr).Trim
          End If
          WinAPIs.LocalFree(sidstrptr)
          cSPI.cSPILog.InsertMsg(String.Format("Local user name:{0}, destination user name:{1}, SID:{2}", LocalUserName, DestUserName, sidstr), True)
        End If
      End If

      ' Level 0 returns group names only, and flag 0 limits the list to direct memberships.
      ErrorVar = WinAPIs.NetUserGetLocalGroups(SourceServerName, LocalUserName, 0, 0, buffer, MAX_PREFERRED_LENGTH, entryCount, totalentryCount)

      If ErrorVar <> 0 Then
        Dim xMsg As String = String.Format("CheckUserGroups failure getting Source Users Groups, Sever = {0}, UserName={1}, error={2} ({3})", SourceServerName, LocalUserName, NetAPIErrorToString(ErrorVar), ErrorVar.ToString)
        cSPIW.SPI_LogEvent(xMsg, EventLogEntryType.Error)
        Globals.cSyncCommon.LogEvent(SPIBase.EventSeverity.esError, SPIBase.EventCategory.ecGeneral, String.Format(xMsg),,,,,,,,
                                     Globals.g_CurRelationId)
        Exit Try
      End If

      If cSPI.cSPILog.LogIsActive Then
        Dim tempstr As New Text.StringBuilder
        If totalentryCount = 0 Then
          tempstr.Append(SPI_Msg(4349))
        Else
          ' The buffer is an array of LOCALGROUP_USERS_INFO_0 entries, walked by adding the
          ' structure size to the pointer; the trailing comma is removed, so groups A and B log as
          ' A,B.
          Dim pTemp As IntPtr = buffer
          Dim ID As WinAPIs.LOCALGROUP_USERS_INFO_0
          For i As Integer = 1 To totalentryCount
            ID = DirectCast(Marshal.PtrToStructure(pTemp, GetType(WinAPIs.LOCALGROUP_USERS_INFO_0)), WinAPIs.LOCALGROUP_USERS_INFO_0)
            tempstr.Append(ID.lgrui0_name + ",")
            pTemp += Marshal.SizeOf(ID)
          Next
          If tempstr.Length <> 0 Then
            tempstr.Remove(tempstr.Length - 1, 1)
          End If
        End If
        cSPI.cSPILog.InsertMsg(String.Format("Source user {0} belongs to Groups{1}", SourceServerName + "\" + LocalUserName, tempstr.ToString), True)
      End If

      ' Get the groups for the destination user, if not manual, to check if user is in right group
      If cSPI.cSPILog.LogIsActive Then
        ' Log the translated source groups
        Dim tempstr1 As New Text.StringBuilder
        ' transGroupCount and groupdata describe the list walked below; with a count of zero, the
        ' log shows SPI_Msg(4349) and no entries are read.
        If transGroupCount = 0 Then
          tempstr1.Append(SPI_Msg(4349))
        Else
          Dim pTemp As IntPtr = groupdata
          Dim ID As WinAPIs.LOCALGROUP_USERS_INFO_0
          For i As Integer = 1 To transGroupCount
            ID = DirectCast(Marshal.PtrToStructure(pTemp, GetType(WinAPIs.LOCALGROUP_USERS_INFO_0)), WinAPIs.LOCALGROUP_USERS_INFO_0)
            tempstr1.Append(ID.lgrui0_name + ",")
            pTemp += Marshal.SizeOf(ID)
          Next
          If tempstr1.Length <> 0 Then
            tempstr1.Remove(tempstr1.Length - 1, 1)
          End If
        End If
        cSPI.cSPILog.InsertMsg(String.Format("Destination user {0} translated Groups={1}", DestServerName + "\" + DestUserName, tempstr1.ToString), True)
      End If

      ' A new user has no memberships yet, so current groups are read only for an existing user
      ' and only when there are entries to check.
      If Not NewUser AndAlso (transGroupCount <> 0) Then
        ErrorVar = WinAPIs.NetUserGetLocalGroups(DestServerName, DestUserName, 0, 0, destBuffer, MAX_PREFERRED_LENGTH, destentryCount, destTotalEntryCount)
        If ErrorVar <> 0 Then
          Dim xMsg As String = String.Format("CheckUserGroups failure getting Destination Users Groups, Server={0}, UserName={1}, error={2} ({3})", DestServerName, DestUserName, NetAPIErrorToString(ErrorVar), ErrorVar.ToString)
          cSPIW.SPI_LogEvent(xMsg, EventLogEntryType.Error)
          Globals.cSyncCommon.LogEvent(SPIBase.EventSeverity.esError, SPIBase.EventCategory.ecGeneral, String.Format(xMsg),,,,,,,,
                                       Globals.g_CurRelationId)
          Exit Try
        End If
        ' The destination user's group names are collected into destGroups for the membership test
        ' in the loop below.
        If destTotalEntryCount <> 0 Then
          Dim CurGroup As WinAPIs.LOCALGROUP_USERS_INFO_0
          Dim pdTemp As IntPtr = destBuffer
          For i As Integer = 1 To destTotalEntryCount
            CurGroup = DirectCast(Marshal.PtrToStructure(pdTemp, GetType(WinAPIs.LOCALGROUP_USERS_INFO_0)), WinAPIs.LOCALGROUP_USERS_INFO_0)
            destGroups.Add(CurGroup.lgrui0_name)
            pdTemp += Marshal.SizeOf(CurGroup)
          Next
        End If
        If cSPI.cSPILog.LogIsActive Then
          Dim tempstr As New Text.StringBuilder
          If destGroups.Count = 0 Then
            tempstr.Append(SPI_Msg(4349))
          Else
            For Each s As String In destGroups
              tempstr.Append(s + ",")
            Next
            tempstr.Remove(tempstr.Length - 1, 1)
          End If
          cSPI.cSPILog.InsertMsg(String.Format("Destination user {0} belongs to Groups{1}", DestServerName + "\" + DestUserName, tempstr.ToString), True)
        End If

      End If

      ' Now need to check if the user is properly in the groups
      Dim tempPtr As IntPtr = groupdata
      ' One LOCALGROUP_MEMBERS_INFO_0 holding the destination SID is marshalled once into
      ' memberData and passed with count 1 to every add.
      Dim LGMembersInfox0 As New WinAPIs.LOCALGROUP_MEMBERS_INFO_0
      Dim LGMembersInfo As WinAPIs.LOCALGROUP_USERS_INFO_0
      LGMembersInfox0.lgrmi0_sid = ptrUserSid
      memberData = cSPIW.SPI_MemoryAllocate(Marshal.SizeOf(LGMembersInfox0))
      Marshal.StructureToPtr(LGMembersInfox0, memberData, False)
      For i As Integer = 1 To transGroupCount
        LGMembersInfo = DirectCast(Marshal.PtrToStructure(tempPtr, GetType(WinAPIs.LOCALGROUP_USERS_INFO_0)), WinAPIs.LOCALGROUP_USERS_INFO_0)
        ' List.Contains compares names exactly, including case, so Users and users count as
        ' different groups.
        If Not destGroups.Contains(LGMembersInfo.lgrui0_name) Then
          'Destination server didn't contain the group in the user's local groups
          ErrorVar = WinAPIs.NetLocalGroupAddMembers("\\" + DestServerName, LGMembersInfo.lgrui0_name, 0, memberData, 1)
          ' The first failed add is logged and ends the method with False; memberships already
          ' added stay in place.
          If ErrorVar <> ERROR_SUCCESS Then
            Dim xMsg As String = $"CheckUserGroups failure adding user {DestUserName} on {DestServerName} to group {LGMembersInfo.lgrui0_name}, error=" + NetAPIErrorToString(ErrorVar) + " (" + ErrorVar.ToString + ")"
            cSPIW.SPI_LogEvent(xMsg, EventLogEntryType.Error)
            Globals.cSyncCommon.LogEvent(SPIBase.EventSeverity.esError, SPIBase.EventCategory.ecGeneral, String.Format(xMsg),,,,,,,,
                                         Globals.g_CurRelationId)
            Exit Try
          Else
            Globals.cSyncCommon.LogEvent(SPIBase.EventSeverity.esInfo3, SPIBase.EventCategory.ecGeneral, String.Format(SPI_Msg(4350), DestUserName, DestServerName + "\" + LGMembersInfo.lgrui0_name),,,,,,,,
                                         Globals.g_CurRelationId)
            If cSPI.cSPILog.LogIsActive Then
              cSPI.cSPILog.InsertMsg(String.Format("User {0} added to group {1}", DestUserName, DestServerName + "\" + LGMembersInfo.lgrui0_name), True)
            End If
          End If
        End If
        ' The pointer moves forward one entry on every pass, whether or not an add was needed.
        tempPtr += Marshal.SizeOf(LGMembersInfo)
      Next

      xRet = True

    Catch ex As Exception
      SPI_AssertErrAttach(ex)
      Throw
    Finally
      ' Net API buffers go to NetApiBufferFree and SPI allocations go to SPI_MemoryFree; each is
      ' freed only if it was set, so an early exit is also handled.
      If buffer <> IntPtr.Zero Then
        WinAPIs.NetApiBufferFree(buffer)
      End If
      If destBuffer <> IntPtr.Zero Then
        WinAPIs.NetApiBufferFree(destBuffer)
      End If
      If ptrUserSid <> IntPtr.Zero Then
        cSPIW.SPI_MemoryFree(ptrUserSid)
      End If
      If memberData <> IntPtr.Zero Then
        cSPIW.SPI_MemoryFree(memberData)
      End If
      cSPI.SPIExit(EnterId)
    End Try

    Return xRet
  End Function

  Private Shared Function CheckLocalGroupMembers(DestAgent As SPIComServiceSetLib.ComServiceItem, DestServer As SPIServerItem, SourceAgent As SPIComServiceSetLib.ComServiceItem, SourceServer As SPIServerItem, CurrRule As RuleItem, SourceGroupName As String, DestGroupName As String, MergeWithDest As Boolean, ByRef Flags As SPIEnums.SIDTransform_Flags) As Boolean
    Return False
  End Function

  ''' <summary>
  ''' Reads a local group's members at level 0, one SID per entry. ERROR_MORE_DATA is accepted, so
  ''' MembersInfo0 may hold only part of the list while TotalMemberCnt gives the full count. The
  ''' caller owns the buffer and frees it.
  ''' </summary>
  Private Shared Function GetLocalGroupMembers(ServerName As String, LocalGroupName As String, ByRef MembersInfo0 As IntPtr, ByRef TotalMemberCnt As Integer) As Boolean
    Dim EnterId As Integer
    Dim xRet As Boolean = False

    Try
      EnterId = cSPI.SPIEnter("MigratePro.GetLocalGroupMembers")

      Dim NErr As Integer
      Dim EntryCount As Integer = 0
      ' The resume handle starts at zero and is not passed to any later call.
      Dim ResumeHandle As IntPtr = Nothing
      NErr = WinAPIs.NetLocalGroupGetMembers("\\" + ServerName, LocalGroupName, 0, MembersInfo0, MAX_PREFERRED_LENGTH, EntryCount, TotalMemberCnt, ResumeHandle)
      If (NErr <> ERROR_SUCCESS) AndAlso (NErr <> ERROR_MORE_DATA) Then
        Dim XMsg As String = String.Format("GetLocalGroupMembers failure, Server={0}, Group={1}, error={2} ({3})", ServerName, LocalGroupName, NetAPIErrorToString(NErr), NErr.ToString)
        cSPIW.SPI_LogEvent(XMsg, EventLogEntryType.Error)
        Globals.cSyncCommon.LogEvent(SPIBase.EventSeverity.esError, SPIBase.EventCategory.ecGeneral, String.Format(XMsg),,,,,,,,
                                     Globals.g_CurRelationId)
        Exit Try
      End If

      xRet = True

    Catch ex As Exception
      SPI_AssertErrAttach(ex)
      Throw
    Finally
      cSPI.SPIExit(EnterId)
    End Try

    Return xRet
  End Function

  ''' <summary>
  ''' Replaces the group's whole membership with the TotalMemberCnt level-0 entries at MembersInfo0;
  ''' NetLocalGroupSetMembers removes any current member that is not in the list.
  ''' </summary>
  Private Shared Function SetLocalGroupMembers(ServerName As String, LocalGroupName As String, ByRef MembersInfo0 As IntPtr, ByRef TotalMemberCnt As Integer) As Boolean
    Dim EnterId As Integer
    Dim xRet As Boolean = False

    Try
      EnterId = cSPI.SPIEnter("MigratePro.SetLocalGroupMembers")

      Dim NErr As Integer
      NErr = WinAPIs.NetLocalGroupSetMembers("\\" + ServerName, LocalGroupName, 0, MembersInfo0, TotalMemberCnt)
      If NErr <> ERROR_SUCCESS Then
        Dim XMsg As String = String.Format("SetLocalGroupMembers failure, Server={0}, Group={1}, error={2} ({3})", ServerName, LocalGroupName, NetAPIErrorToString(NErr), NErr.ToString)
        cSPIW.SPI_LogEvent(XMsg, EventLogEntryType.Error)
        Globals.cSyncCommon.LogEvent(SPIBase.EventSeverity.esError, SPIBase.EventCategory.ecGeneral, String.Format(XMsg),,,,,,,,
                                     Globals.g_CurRelationId)
        Exit Try
      End If

      xRet = True

    Catch ex As Exception
      SPI_AssertErrAttach(ex)
      Throw
    Finally
      cSPI.SPIExit(EnterId)
    End Try

    Return xRet
  End Function

  ''' <summary>
  ''' Sets the global group memberships of UserName from GroupCount level-0 entries with
  ''' NetUserSetGroups. A Nothing or empty ServerName targets the local machine.
  ''' </summary>
  Private Shared Function SetUserGroups(ServerName As String, UserName As String, buffer As IntPtr, GroupCount As Integer) As Boolean
    Dim EnterId As Integer
    Dim xRet As Boolean
    Dim ErrorVar As Integer
    Dim UNCServer As String = Nothing

    xRet = False
    Try
      EnterId = cSPI.SPIEnter("MigratePro.SetUserGroups")

      If (Not String.IsNullOrEmpty(ServerName)) Then
        UNCServer = "\\" + ServerName
      End If

      ErrorVar = WinAPIs.NetUserSetGroups(UNCServer, UserName, 0, buffer, GroupCount)

      If ErrorVar <> ERROR_SUCCESS Then
        Dim XMsg As String = String.Format("SetUserGroups failure, Server={0}, User={1} error={2} ({3})", UNCServer, UserName, NetAPIErrorToString(ErrorVar), ErrorVar)
        cSPIW.SPI_LogEvent(XMsg, EventLogEntryType.Error)
        ' This failure event is written without the relation id that the other helpers pass.
        Globals.cSyncCommon.LogEvent(SPIBase.EventSeverity.esError, SPIBase.EventCategory.ecGeneral, String.Format(XMsg))
        Exit Try
      End If

      xRet = True

    Catch ex As Exception
      SPI_AssertErrAttach(ex)
      Throw
    Finally
      cSPI.SPIExit(EnterId)
    End Try

    Return xRet
  End Function

  ''' <summary>
  ''' Removes one member, identified by the SID in LGMInfo1, from LocalGroupName. A missing group
  ''' name or an invalid SID throws before any Net API call. A Net API error is logged and returns
  ''' False.
  ''' </summary>
  Private Shared Function DeleteLocalGroupMember(ServerName As String, LocalGroupName As String, ByRef LGMInfo1 As WinAPIs.LOCALGROUP_MEMBERS_INFO_1) As Boolean
    Dim EnterId As Integer
    Dim RetBool As Boolean = False
    Dim LocalServer As String = Nothing
    Dim NewError As Integer = 0

    Try
      EnterId = cSPI.SPIEnter("MigratePro.DeleteLocalGroupMember")

      RetBool = False
      If (ServerName IsNot Nothing) AndAlso (ServerName.Length > 0) Then
        LocalServer = "\\" + ServerName
      End If

      If (LocalGroupName Is Nothing) OrElse (LocalGroupName.Length < 1) Then
        Throw (New Exception("DeleteLocalGroupMember: a local group name was not specified"))
      End If

      If WinAPIs.IsValidSid(LGMInfo1.lgrmi1_sid) = False Then
        Throw (New Exception("DeleteLocalGroupMember: member SID is not valid"))
      End If

      If cSPI.cSPILog.LogIsActive Then
        Dim Msg As String = String.Format("Issuing NetLocalGroupDelMembers for member {0}, group {1}, on server {2}", LGMInfo1.lgrmi1_name, LocalGroupName, IIf(String.IsNullOrEmpty(LocalServer), "Local", LocalServer))
        cSPI.cSPILog.InsertMsg(Msg, True)
      End If
      ' The level-1 record is reduced to a level-0 record holding only the SID, which is passed to
      ' the delete call with count 1.
      Dim LGMInfo0 As New WinAPIs.LOCALGROUP_MEMBERS_INFO_0
      LGMInfo0.lgrmi0_sid = LGMInfo1.lgrmi1_sid

      ' Remove the member from the local group
      NewError = WinAPIs.NetLocalGroupDelMembers(LocalServer, LocalGroupName, 0, LGMInfo0, 1)

      If NewError <> ERROR_SUCCESS Then
        Dim XMsg As String = String.Format("NetLocalGroupDelMembers failure, Server={0}, Group={1} error={2} ({3})", LocalServer, LocalGroupName, NetAPIErrorToString(NewError), NewError.ToString)
        cSPIW.SPI_LogEvent(XMsg, EventLogEntryType.Error)
        Globals.cSyncCommon.LogEvent(SPIBase.EventSeverity.esError, SPIBase.EventCategory.ecGeneral, String.Format(XMsg),,,,,,,,
                                     Globals.g_CurRelationId)
        Exit Try
      Else
        If cSPI.cSPILog.LogIsActive Then
          cSPI.cSPILog.InsertMsg("NetLocalGroupDelMembers was successful", True)
        End If
      End If

      RetBool = True

    Catch ex As Exception
      SPI_AssertErrAttach(ex)
      Throw
    Finally
      cSPI.SPIExit(EnterId)
    End Try

    Return RetBool

  End Function

  ''' <summary>
  ''' Reads the global groups of UserName at level 0 into ptrGroups, and sets GroupCount to the
  ''' number of entries read. On success the caller frees ptrGroups with NetApiBufferFree. The total
  ''' count goes to EntriesNotTransferred, which is not returned.
  ''' </summary>
  Private Shared Function GetUserGroups(ServerName As String, UserName As String, ByRef ptrGroups As IntPtr, ByRef GroupCount As Integer) As Boolean
    Dim EnterId As Integer
    Dim xRet As Boolean
    Dim ErrorVar As Integer
    Dim UNCServer As String = Nothing
    Dim EntriesNotTransferred As Integer = 0

    xRet = False

    Try
      EnterId = cSPI.SPIEnter("MigratePro.GetUserGroups")

      If (Not String.IsNullOrEmpty(ServerName)) Then
        UNCServer = "\\" + ServerName
      End If

      ErrorVar = WinAPIs.NetUserGetGroups(UNCServer, UserName, 0, ptrGroups, MAX_PREFERRED_LENGTH, GroupCount, EntriesNotTransferred)

      If ErrorVar <> ERROR_SUCCESS Then
        Dim XMsg As String = String.Format("GetUserGroups failure, Server={0}, User={1} error={2} ({3})", UNCServer, UserName, NetAPIErrorToString(ErrorVar), ErrorVar)
        cSPIW.SPI_LogEvent(XMsg, EventLogEntryType.Error)
        Globals.cSyncCommon.LogEvent(SPIBase.EventSeverity.esError, SPIBase.EventCategory.ecGeneral, String.Format(XMsg),,,,,,,,
                                     Globals.g_CurRelationId)
        Exit Try
      End If

      xRet = True

    Catch ex As Exception
      SPI_AssertErrAttach(ex)
      Throw
    Finally
      cSPI.SPIExit(EnterId)
    End Try

    Return xRet

  End Function

  ''' <summary>
  ''' Reads a USER_INFO record at the given level. On success the caller owns BuffPtr. After a
  ''' failure or an exception, Finally frees any buffer and sets BuffPtr back to zero, so a False
  ''' result never leaves memory for the caller to free.
  ''' </summary>
  Private Shared Function GetUserInfo(ServerName As String, UserName As String, level As Integer, ByRef BuffPtr As IntPtr) As Boolean
    Dim EnterId As Integer
    Dim xRet As Boolean
    Dim ErrorVar As Integer
    Dim UNCServer As String = Nothing

    xRet = False
    Try
      EnterId = cSPI.SPIEnter("MigratePro.GetUserInfo")

      If (Not String.IsNullOrEmpty(ServerName)) Then
        UNCServer = "\\" + ServerName
      End If

      ErrorVar = WinAPIs.NetUserGetInfo(UNCServer, UserName, level, BuffPtr)

      If ErrorVar <> ERROR_SUCCESS Then
        Dim XMsg As String = String.Format("GetUserInfo failure, server={0} User={1}, error={2} ({3})", UNCServer, UserName, NetAPIErrorToString(ErrorVar), ErrorVar)
        cSPIW.SPI_LogEvent(XMsg, EventLogEntryType.Error)
        Globals.cSyncCommon.LogEvent(SPIBase.EventSeverity.esError, SPIBase.EventCategory.ecGeneral, String.Format(XMsg),,,,,,,,
                                     Globals.g_CurRelationId)
        Exit Try
      End If

      If cSPI.cSPILog.LogIsActive Then
        cSPI.cSPILog.InsertMsg(String.Format("Returned USER_INFO_x structure for level {0}", level), True)
      End If

      xRet = True

    Catch ex As Exception
      SPI_AssertErrAttach(ex)
      Throw
    Finally
      If (Not xRet) AndAlso (BuffPtr <> IntPtr.Zero) Then
        WinAPIs.NetApiBufferFree(BuffPtr)
        BuffPtr = IntPtr.Zero
      End If
      cSPI.SPIExit(EnterId)
    End Try

    Return xRet
  End Function

  ''' <summary>
  ''' Reads a local group's level-1 record into GroupInfo1; the Net API buffer is freed in Finally
  ''' whenever one was returned, whether the read succeeded or not.
  ''' </summary>
  Private Shared Function GetLocalGroupInfo(ServerName As String, GroupName As String, ByRef GroupInfo1 As WinAPIs.LOCALGROUP_INFO_1) As Boolean
    Dim EnterId As Integer
    Dim xRet As Boolean
    Dim ErrorVar As Integer
    Dim pGroupInfo As IntPtr = IntPtr.Zero

    xRet = False
    Try
      EnterId = cSPI.SPIEnter("MigratePro.GetLocalGroupInfo")

      Dim UNCServer As String = Nothing

      If (Not String.IsNullOrEmpty(ServerName)) Then
        UNCServer = "\\" + ServerName
      End If

      ErrorVar = WinAPIs.NetLocalGroupGetInfo(ServerName, GroupName, 1, pGroupInfo)

      If ErrorVar <> ERROR_SUCCESS Then
        Dim XMsg As String = String.Format("GetUserInfo failure, Server={0}, Group={1}, error={2} ({3})", ServerName, GroupName, NetAPIErrorToString(ErrorVar), ErrorVar)
        cSPIW.SPI_LogEvent(XMsg, EventLogEntryType.Error)
        Globals.cSyncCommon.LogEvent(SPIBase.EventSeverity.esError, SPIBase.EventCategory.ecGeneral, String.Format(XMsg),,,,,,,,
                                     Globals.g_CurRelationId)
        Exit Try
      End If

      ' GroupInfo1 is filled only on success; on failure it keeps whatever value the caller passed
      ' in.
      GroupInfo1 = DirectCast(Marshal.PtrToStructure(pGroupInfo, GetType(WinAPIs.LOCALGROUP_INFO_1)), WinAPIs.LOCALGROUP_INFO_1)

      xRet = True

    Catch ex As Exception
      SPI_AssertErrAttach(ex)
      Throw
    Finally
      If pGroupInfo <> IntPtr.Zero Then
        WinAPIs.NetApiBufferFree(pGroupInfo)
        pGroupInfo = IntPtr.Zero
      End If
      cSPI.SPIExit(EnterId)
    End Try

    Return xRet
  End Function

  ''' <summary>
  ''' Creates the specified user account on the destination server.</summary>
  ''' <returns>Return True if the account was created, otherwise return False.
  ''' </returns>
  Private Shared Function CreateUser(SrcServer As SPIServerItem, DestServer As SPIServerItem, CurRule As RuleItem, NewAcctName As String, SourceAcctName As String, ptrTransUserSids As IntPtr, Flags As SPIEnums.SIDTransform_Flags) As Boolean
    Dim EnterId As Integer

    Dim retbool As Boolean = True

    Try
      EnterId = cSPI.SPIEnter("MigratePro.CreateUser")

      ' The account is made by AddUser on the destination server, so an account that already
      ' exists there gives False.
      retbool = AddUser(NewAcctName, DestServer.ServerName, CurRule)

    Catch ex As Exception
      SPI_AssertErrAttach(ex)
      Throw
    Finally
      cSPI.SPIExit(EnterId)
    End Try

    Return retbool
  End Function

  ''' <summary>
  ''' Creates an enabled local user on TargetServer, or on the local computer when TargetServer is
  ''' Nothing, unless an account with that name exists. The password comes from the rule after
  ''' SPICrypto translation, or is generated when the rule has none. The account is marked with the
  ''' marker text and, if the rule asks, must change its password at next logon. Returns True only
  ''' when the account was created.
  ''' </summary>
  Private Shared Function AddUser(UserName As String, TargetServer As String, CurRule As RuleItem) As Boolean
    Dim EnterId As Integer
    Dim xRet As Boolean = False
    Dim ServerContext As PrincipalContext = Nothing
    Dim UserAcct As UserPrincipal = Nothing
    Dim XPassword As String = Nothing

    Try
      EnterId = cSPI.SPIEnter("MigratePro.AddUser")

      xRet = False
      Dim LServer As String = MachineName.LocalMachine.ComputerName
      If TargetServer IsNot Nothing Then
        LServer = TargetServer
      End If

      ServerContext = GetServerContext(LServer)

      UserAcct = UserPrincipal.FindByIdentity(ServerContext, UserName)
      If UserAcct Is Nothing Then
        If String.IsNullOrEmpty(CurRule.MigratedUserPassword) Then
          XPassword = NewAccountPassword()
        Else
          XPassword = SPILicenseLib.SPICrypto.Symmetric.TranslateFrom(CurRule.MigratedUserPassword, 2)
        End If
        ' The final True creates the account enabled; the password variable is cleared right after
        ' it is handed to the principal.
        UserAcct = New UserPrincipal(ServerContext, UserName, XPassword, True)
        XPassword = Nothing
        UserAcct.Name = UserName
        UserAcct.DisplayName = UserName
        ' Mark this account as being created by MigratePro
        UserAcct.Description = "**MPRO**"

        ' Set the password age
        If (CurRule.Flags2 And SPIStdDEFIntl.RuleFlags2.CheckNewUserMustChangePwd) <> 0 Then
          ' ExpirePasswordNow forces a password change at the next logon and takes effect with the
          ' single Save below.
          UserAcct.ExpirePasswordNow()
        End If

        UserAcct.Save()
        If cSPI.cSPILog.LogIsActive Then
          cSPI.cSPILog.InsertMsg(String.Format("Adding user account {0} to {1}", UserName, LServer), True)
        End If
        xRet = True
      Else
        If cSPI.cSPILog.LogIsActive Then
          cSPI.cSPILog.InsertMsg(String.Format("User account {0} already exists on {1}", UserName, LServer), True)
        End If
      End If

      ' Only the user object is disposed; the context is the shared one and stays open.
      UserAcct.Dispose()
    Catch ex As Exception
      SPI_AssertErrAttach(ex)
      Throw
    Finally
      cSPI.SPIExit(EnterId)
    End Try

    Return xRet
  End Function

  ''' <summary>
  ''' Builds a 24-character password from a cryptographic random generator. The first four
  ''' characters come one each from upper case, lower case, digits and symbols, so every class
  ''' appears; the other twenty are drawn from all 67 characters. Each byte picks a character by
  ''' remainder, so byte 200 against the 24 upper-case letters gives index 8, the letter J.
  ''' </summary>
  Private Shared Function NewAccountPassword() As String
    ' The pools hold 24, 25, 8 and 10 characters and leave out I, O, l, 0 and 1.
    Dim CharSets() As String = {"ABCDEFGHJKLMNPQRSTUVWXYZ", "abcdefghijkmnopqrstuvwxyz", "23456789", "!#$%*+-=?@"}
    Dim AllChars As String = String.Concat(CharSets)
    Dim RandomBytes(23) As Byte
    Using Rng As New System.Security.Cryptography.RNGCryptoServiceProvider()
      Rng.GetBytes(RandomBytes)
    End Using
    Dim Pwd As New Text.StringBuilder(RandomBytes.Length)
    For i As Integer = 0 To RandomBytes.Length - 1
      Dim Pool As String = If(i < CharSets.Length, CharSets(i), AllChars)
      Pwd.Append(Pool(RandomBytes(i) Mod Pool.Length))
    Next
    Return Pwd.ToString
  End Function

  ''' <summary>
  ''' Deletes UserName from TargetServer, or from the local computer when TargetServer is Nothing.
  ''' Returns True only when an account was found and deleted.
  ''' </summary>
  Private Shared Function DeleteUser(UserName As String, TargetServer As String) As Boolean
    Dim EnterId As Integer
    Dim xRet As Boolean = False
    Dim UserAcct As UserPrincipal = Nothing

    Try
      EnterId = cSPI.SPIEnter("MigratePro.DeleteUser")

      xRet = False
      Dim LServer As String = MachineName.LocalMachine.ComputerName
      If TargetServer IsNot Nothing Then
        LServer = TargetServer
      End If

      UserAcct = UserPrincipal.FindByIdentity(GetServerContext(LServer), UserName)
      If UserAcct IsNot Nothing Then
        UserAcct.Delete()
        If cSPI.cSPILog.LogIsActive Then
          cSPI.cSPILog.InsertMsg(String.Format("Deleting user account {0} from {1}", UserName, LServer), True)
        End If
        xRet = True
      Else
        If cSPI.cSPILog.LogIsActive Then
          cSPI.cSPILog.InsertMsg(String.Format("User account {0} does not exist on {1}", UserName, LServer), True)
        End If
      End If
      If UserAcct IsNot Nothing Then UserAcct.Dispose()

    Catch ex As Exception
      SPI_AssertErrAttach(ex)
      Throw
    Finally
      cSPI.SPIExit(EnterId)
    End Try

    Return xRet
  End Function

  ''' <summary>
  ''' Names the Net API and Win32 codes listed here, so 2221 gives NERR_UserNotFound. Any other
  ''' code, including 0, goes to cSPI.SPI_ErrAttach and that description is used, or ERROR_UNKNOWN
  ''' when the description is empty.
  ''' </summary>
  Friend Shared Function NetAPIErrorToString(NetRet As Integer) As String
    Dim EnterId As Integer
    Dim ErrorString As String = "unknown"

    Try
      EnterId = cSPI.SPIEnter("MigratePro.NetAPIErrorToString")

      Select Case NetRet
        Case ERROR_ACCESS_DENIED
          ErrorString = "ERROR_ACCESSED_DENIED"
        Case ERROR_INVALID_PARAMETER
          ErrorString = "ERROR_INVALID_PARAMETER"
        Case ERROR_INVALID_NAME
          ErrorString = "ERROR_INVALID_NAME"
        Case NERR_NetNotStarted
          ErrorString = "NERR_NetNotStarted"
        Case NERR_RemoteOnly
          ErrorString = "NERR_RemoteOnly"
        Case NERR_ServerNotStarted
          ErrorString = "NERR_ServerNotStarted"
        Case NERR_DuplicateShare
          ErrorString = "NERR_DuplicateShare"
        Case NERR_BufTooSmall
          ErrorString = "NERR_BufTooSmall"
        Case NERR_RemoteErr
          ErrorString = "NERR_RemoteErr"
        Case NERR_WkstaNotStarted
          ErrorString = "NERR_WkstaNotStarted"
        Case NERR_BadTransactConfig
          ErrorString = "NERR_BadTransactConfig"
        Case NERR_UserNotFound
          ErrorString = "NERR_UserNotFound"
        Case NERR_UserExists
          ErrorString = "NERR_UserExists"
        Case NERR_PasswordTooShort
          ErrorString = "NERR_PasswordTooShort"
        Case NERR_NetNameNotFound
          ErrorString = "NERR_NetNameNotFound"
        Case NERR_InvalidComputer
          ErrorString = "NERR_InvalidComputer"
        Case Else
          cSPI.SPI_ErrAttach(0, "", False, NetRet)
          If Len(cSPI.MELRADEXErr_Description) = 0 Then
            ErrorString = "ERROR_UNKNOWN"
          Else
            ErrorString = cSPI.MELRADEXErr_Description
          End If
          Exit Select
      End Select

    Catch Ex As Exception
      ' On an exception the exception text becomes the result, so callers still get a string to
      ' put in their message.
      Dim tmpstr As String = String.Format("NetAPIErrorToString exception: {0}", Ex.ToString)
      cSPIW.SPI_LogEvent(tmpstr, EventLogEntryType.Error)
      ErrorString = tmpstr
    Finally
      cSPI.SPIExit(EnterId)
    End Try

    Return ErrorString
  End Function

  Friend Shared Function TranslateSecurity(DestAgent As SPIComServiceSetLib.ComServiceItem, DestServer As SPIServerItem,
                                    SourceAgent As SPIComServiceSetLib.ComServiceItem, SourceServer As SPIServerItem,
                                    CurrRule As RuleItem, ptrSourceSecurityDesc As Security.AccessControl.CommonSecurityDescriptor,
                                    ByRef ptrModSecurityDesc As Security.AccessControl.CommonSecurityDescriptor, ByRef LenNewDescriptor As Integer, ByRef Flags As SPIEnums.SIDTransform_Flags) As Boolean
    Dim EnterId As Integer
    Dim xRet As Boolean

    Try
      EnterId = cSPI.SPIEnter("MigratePro.TranslateSecurity")
    Catch ex As Exception
      SPI_AssertErrAttach(ex)
      Throw
    Finally
      cSPI.SPIExit(EnterId)
    End Try

    Return xRet

  End Function

  Private Shared Function CheckAndCreateAccounts(DestAgent As SPIComServiceSetLib.ComServiceItem, DestServer As SPIServerItem,
                                          SourceAgent As SPIComServiceSetLib.ComServiceItem, SourceServer As SPIServerItem,
                                          CurrRule As RuleItem, ptrTransSIDs As IntPtr, ByRef Flags As SPIEnums.SIDTransform_Flags) As Boolean

    Return False
  End Function

  Private Shared Sub TraceSIDList(ptrSIDs As IntPtr)
    If cSPI.cSPILog.LogIsActive Then
    End If
  End Sub

  ''' <summary>
  ''' Expands %NAME% environment tokens in Path, splits the result into PathParts with
  ''' SPI_SplitPath, and fills in the local computer name when there is no server. For example
  ''' %SystemDrive%\Data becomes C:\Data when SystemDrive is C:. An exception is logged and gives
  ''' False rather than being rethrown.
  ''' </summary>
  Private Shared Function ParsePath(Path As String, ByRef PathParts As SPIBaseW.MELRADEXPathParts, Optional ParseOptions As SPIBaseW.PathPartFlags = SPIBaseW.PathPartFlags.PathFlag_Parent_Name,
                                    Optional ConvertToUNC As Boolean = False) As Boolean
    Dim EnterId As Integer
    Dim Overwrite As Boolean = True
    Dim outputStr As String = ""
    Dim RetVal As Boolean = False

    Try
      EnterId = cSPI.SPIEnter("MigratePro.ParsePath")

      If Path.Contains("%") Then
        Dim InToken As Boolean = False
        Dim Token As String = ""
        For Each chr As Char In Path
          Select Case chr
            Case "%"c
              ' Overwrite is always True here, so every percent sign flips between collecting a
              ' name and copying text.
              InToken = InToken Xor Overwrite
              If Not InToken Then
                ' An empty name, as in %%, adds nothing. An unknown variable is dropped entirely,
                ' so %NOPE%\Data gives \Data.
                If Token.Count > 0 Then
                  Dim XText = Environment.GetEnvironmentVariable(Token)
                  If XText IsNot Nothing Then
                    outputStr += XText
                  End If
                End If
                Token = ""
              End If
            ' Characters after an unmatched percent sign stay in Token and are never copied, so
            ' C:\Data%tail gives C:\Data.
            Case Else
              If InToken Then
                Token += chr.ToString
              Else
                outputStr += chr.ToString
              End If
          End Select
        Next
      Else
        outputStr = Path
      End If

      cSPIW.SPI_SplitPath(outputStr, PathParts, ParseOptions, True, ConvertToUNC:=ConvertToUNC)

      ' Local paths receive the current computer name, so callers can rely on ServerName always
      ' being set.
      If (PathParts.ServerName Is Nothing) OrElse (PathParts.ServerName = "") Then
        PathParts.ServerName = MachineName.LocalMachine.ComputerName
      End If

      RetVal = True
    Catch ex As Exception
      SPI_AssertErrAttach(ex)
    Finally
      cSPI.SPIExit(EnterId)
    End Try

    Return RetVal
  End Function

  ''' <summary>
  ''' Compares the owner, DACL and SACL of two descriptors, each only when its flag is in
  ''' CompareOptions; a part that is not requested counts as matching. Either descriptor being
  ''' Nothing gives False. Each part adds a phrase to LogLine, which is written together with the
  ''' result in Finally.
  ''' </summary>
  Private Shared Function CompareSecurityDescriptors(SecDesc1 As Security.AccessControl.CommonSecurityDescriptor,
                                              SecDesc2 As Security.AccessControl.CommonSecurityDescriptor,
                                              CompareOptions As WinAPIs.SECURITY_INFORMATION) As Boolean
    Dim EnterId As Integer
    Dim RetVal As Boolean
    Dim OwnersMatch As Boolean = False
    Dim DACLsMatch As Boolean = False
    Dim SACLsMatch As Boolean = False
    Dim LogLine As String = ""

    RetVal = False
    Try
      EnterId = cSPI.SPIEnter("MigratePro.CompareSecurityDescriptors")

      If (SecDesc1 Is Nothing) OrElse (SecDesc2 Is Nothing) Then
        Exit Try
      End If

      If cSPI.cSPILog.LogIsActive Then
        cSPI.cSPILog.InsertMsg("Security Descriptor: " + SecDesc1.ToString, True)
        cSPI.cSPILog.InsertMsg("Security Descriptor: " + SecDesc2.ToString, True)
      End If

      ' Compare Owners of the Security Descriptors
      If CompareOptions.HasFlag(WinAPIs.SECURITY_INFORMATION.OwnerSecurity) Then
        ' Two missing owners match; one missing owner does not.
        If (SecDesc1.Owner Is Nothing) OrElse (SecDesc2.Owner Is Nothing) Then
          If (SecDesc1.Owner Is Nothing) AndAlso (SecDesc2.Owner Is Nothing) Then
            OwnersMatch = True
            LogLine += " Owners match as missing;"
          Else
            LogLine += " One owner missing;"
          End If
        Else
          ' Owner SIDs that are not account SIDs are only noted in the log and do not change the
          ' result.
          If SecDesc1.Owner IsNot Nothing AndAlso Not SecDesc1.Owner.IsAccountSid Then LogLine += " Invalid SID (1);"
          If SecDesc2.Owner IsNot Nothing AndAlso Not SecDesc2.Owner.IsAccountSid Then LogLine += " Invalid SID (2);"
          If (SecDesc1.Owner IsNot Nothing) AndAlso (SecDesc2.Owner IsNot Nothing) Then
            If SecDesc1.Owner.Equals(SecDesc2.Owner) Then
              OwnersMatch = True
              LogLine += " Owner matches;"
            Else
              LogLine += " Owners are unequal;"
            End If
          End If
        End If
      Else
        OwnersMatch = True
      End If

      ' Are we comparing permissions
      If CompareOptions.HasFlag(WinAPIs.SECURITY_INFORMATION.DiskAccessControl) Then
        ' Missing DACLs follow the owner rule: both missing match, and one missing does not.
        If (SecDesc1.DiscretionaryAcl Is Nothing) OrElse (SecDesc2.DiscretionaryAcl Is Nothing) Then
          If (SecDesc1.DiscretionaryAcl Is Nothing) AndAlso (SecDesc2.DiscretionaryAcl Is Nothing) Then
            DACLsMatch = True
            LogLine += " DACLs match as missing;"
          Else
            LogLine += " One DACL missing;"
          End If
        Else
          DACLsMatch = CompareACLs(SecDesc1.DiscretionaryAcl, SecDesc2.DiscretionaryAcl)
          If DACLsMatch Then
            LogLine += " Permissions match;"
          Else
            LogLine += " Permissions unequal;"
          End If
        End If
      Else
        DACLsMatch = True
      End If

      ' Are we comparing auditing
      If CompareOptions.HasFlag(WinAPIs.SECURITY_INFORMATION.SystemSecurity) Then
        ' SACLs follow the same rule; both present are compared entry by entry in CompareACLs.
        If (SecDesc1.SystemAcl Is Nothing) OrElse (SecDesc2.SystemAcl Is Nothing) Then
          If (SecDesc1.SystemAcl Is Nothing) AndAlso (SecDesc2.SystemAcl Is Nothing) Then
            SACLsMatch = True
            LogLine += " SACLs match as missing;"
          Else
            LogLine += " One SACL missing;"
          End If
        Else
          SACLsMatch = CompareACLs(SecDesc1.SystemAcl, SecDesc2.SystemAcl)
          If SACLsMatch Then
            LogLine += " Auditing match;"
          Else
            LogLine += " Auditing unequal;"
          End If
        End If
      Else
        SACLsMatch = True
      End If

      If OwnersMatch AndAlso DACLsMatch AndAlso SACLsMatch Then RetVal = True

    Catch ex As Exception
      SPI_AssertErrAttach(ex)
    Finally
      If cSPI.cSPILog.LogIsActive Then
        LogLine += " Return value=" + RetVal.ToString
        cSPI.cSPILog.InsertMsg(LogLine, True)
      End If
      cSPI.SPIExit(EnterId)
    End Try

    Return RetVal
  End Function

  ''' <summary>
  ''' Two ACLs are equal when every explicit ACE in each has an equal explicit ACE in the other,
  ''' with the same flags and type. Order and counts are not compared, so A,B equals B,A and A,A
  ''' equals A. Inherited ACEs are not compared one by one; they only have to be present in both
  ''' ACLs or in neither.
  ''' </summary>
  Private Shared Function CompareACLs(ACL1 As Security.AccessControl.CommonAcl, ACL2 As Security.AccessControl.CommonAcl) As Boolean
    Dim EnterId As Integer
    Dim x As Integer = 0
    Dim y As Integer = 0
    Dim ACE1 As Security.AccessControl.GenericAce = Nothing
    Dim ACE2 As Security.AccessControl.GenericAce = Nothing
    Dim Matched As Boolean = False
    Dim RetVal As Boolean = False
    Dim FoundInherit1 As Boolean = False
    Dim FoundInherit2 As Boolean = False

    Try
      EnterId = cSPI.SPIEnter("MigratePro.CompareACLs")

      RetVal = False

      ' Exactly one ACL missing gives False; both missing gives True.
      If (ACL1 Is Nothing) AndAlso (ACL2 IsNot Nothing) OrElse (ACL1 IsNot Nothing) AndAlso (ACL2 Is Nothing) Then
        Exit Try
      End If
      If (ACL1 Is Nothing) AndAlso (ACL2 Is Nothing) Then
        RetVal = True
        Exit Try
      End If

      If cSPI.cSPILog.LogIsActive Then
        cSPI.cSPILog.InsertMsg("ACL: " + ACL1.ToString, True)
        cSPI.cSPILog.InsertMsg("ACL: " + ACL2.ToString, True)
      End If

      ' Cycle through the permission entries in the ACL
      For x = 0 To ACL1.Count - 1
        ACE1 = ACL1(x)
        If Not ACE1.IsInherited Then
          Matched = False
          ' Find a matching ACE
          For y = 0 To ACL2.Count - 1
            ACE2 = ACL2(y)
            If Not ACE2.IsInherited AndAlso (ACE1.AceFlags = ACE2.AceFlags) AndAlso
                (ACE1.AceType = ACE2.AceType) AndAlso ACE1.Equals(ACE2) Then
              Matched = True
              Exit For
            End If
          Next
          ' The first explicit ACE with no partner ends the comparison with False, and the second
          ' pass is skipped.
          If Not Matched Then Exit Try
        Else
          ' Inherited.. so need to compare below
          FoundInherit1 = True
        End If
      Next

      ' Check ACl2 entries
      For y = 0 To ACL2.Count - 1
        ACE2 = ACL2(y)
        ' The second pass catches explicit ACEs that exist only in ACL2, which the first pass
        ' cannot see.
        If Not ACE2.IsInherited Then
          ' Find an ACE2 that matches an ACE in ACL1
          Matched = False
          For x = 0 To ACL1.Count - 1
            ACE1 = ACL1(x)
            If Not ACE1.IsInherited _
                AndAlso (ACE2.AceFlags = ACE1.AceFlags) _
                AndAlso (ACE2.AceType = ACE1.AceType) _
                AndAlso ACE2.Equals(ACE1) Then
              Matched = True
              Exit For
            End If
          Next
          If Not Matched Then Exit Try
        Else
          ' Inherited.. so need to compare below
          FoundInherit2 = True
        End If
      Next
      ' For example, ACL1 with an inherited ACE and ACL2 with only explicit ACEs gives False even
      ' when all explicit entries match.
      If FoundInherit1 = FoundInherit2 Then RetVal = True

    Catch ex As Exception
      SPI_AssertErrAttach(ex)
    Finally
      If cSPI.cSPILog.LogIsActive Then
        cSPI.cSPILog.InsertMsg("Return value=" + RetVal.ToString, True)
      End If
      cSPI.SPIExit(EnterId)
    End Try

    Return RetVal
  End Function

  ''' <summary>
  ''' Returns the shared machine context for ServerName, or for the local computer when ServerName
  ''' is empty. The context is reused when the name matches ignoring case, so SRV1 then srv1 share
  ''' one. A different name disposes the old context and opens a new one. Callers must not dispose
  ''' the returned context, because it is the cached instance.
  ''' </summary>
  Private Shared Function GetServerContext(ServerName As String) As PrincipalContext
    Dim EnterId As Integer
    Dim RetValue As PrincipalContext
    Dim lServerName As String = Nothing

    Try
      EnterId = cSPI.SPIEnter("MigratePro.GetServerContext")

      lServerName = MachineName.LocalMachine.ComputerName
      If ServerName IsNot Nothing AndAlso ServerName.Length > 0 Then
        lServerName = ServerName
      End If

      If g_ServerContext Is Nothing Then
        g_ServerContext = New PrincipalContext(ContextType.Machine, lServerName)
      Else
        ' The cached context's Name is the server it was opened for, compared ignoring case with
        ' the requested name.
        If String.Compare(lServerName, g_ServerContext.Name, True) <> 0 Then
          ' The server name does not match so deallocate and reallocate
          g_ServerContext.Dispose()
          g_ServerContext = Nothing
          g_ServerContext = New PrincipalContext(ContextType.Machine, lServerName)
        End If
      End If
      RetValue = g_ServerContext
    Catch ex As Exception
      SPI_AssertErrAttach(ex)
      Throw
    Finally
      cSPI.SPIExit(EnterId)
    End Try

    Return RetValue
  End Function
End Class

End Namespace
