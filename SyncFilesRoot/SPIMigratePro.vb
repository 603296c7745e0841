' Migrates Windows network shares, local groups and local user accounts from a source server to a
' destination server through Netapi32 and Advapi32 calls, translating security descriptors and
' SIDs along the way. Share work starts at CompareShare, MigrateShare and DeleteShares, which turn
' a path into a local folder, look up the cached share set of each server, and then read, add,
' update or delete shares. Security descriptors pass through TranslateSecurity, which loops over
' the agent's SID transform and CheckAndCreateAccounts until no account is left to create.
' Creating an account recurses through CreateUser or CreateLocalGroup and CheckLocalGroupMembers.
' State shared between calls lives in the server items, whose share sets and SID lists are reset
' or extended after shares or accounts change. Buffers from Net calls are freed with
' NetApiBufferFree and those from the agent with SPIAgentMemFree.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Security.AccessControl
Imports System.Security.Cryptography
Imports System.Text
Imports SPIAgentSetLib
Imports QuaroTo
Imports SPICommonLib

Namespace SyncFilesRoot
''' <summary>
''' Holds only static helpers besides the IDisposable plumbing. Instances carry no fields, so New
''' and Dispose only record routine entry and exit in the trace.
''' </summary>
Friend Class SPIMigratePro : Implements IDisposable

	Private Const ModuleName As String = "SPIMigratePro"
	''' <summary>
	''' Named value for asking a Net enumeration call to allocate one buffer large enough for every
	''' entry. The calls below pass the literal -1 for the same purpose.
	''' </summary>
	Private Const MAX_PREFERRED_LENGTH As Integer = -1

#Region "SPIMigratePro Structures"

	''' <summary>
	''' Level-1501 share data, which holds only a security descriptor pointer. MigrateShare writes
	''' it with NetShareSetInfo to replace the security of an existing destination share. The
	''' sequential Unicode layout lets the marshaler map it onto the native structure.
	''' </summary>
	<StructLayout(LayoutKind.Sequential, Pack:=4, CharSet:=CharSet.Unicode)>
	Private Structure SHARE_INFO_1501
		Public shi1501_reserved As Integer
		Public shi1501_security_descriptor As IntPtr

		Public Overrides Function ToString() As String

			Dim temp As String
			Dim SB As New StringBuilder
			' IIf evaluates all its arguments left to right, so the ConvertSidToStringSid call
			' fills SB before SB.ToString is read. When the call returns False, the fixed text is
			' used instead.
			temp = String.Format("SHARE_INFO_1501 {0}", IIf(ConvertSidToStringSid(shi1501_security_descriptor, SB), SB.ToString, "Security descriptor is not valid"))
			Return temp

		End Function

		''' <summary>
		''' Resets to a reserved value of 0 with no descriptor.
		''' </summary>
		Public Sub Init()

			shi1501_reserved = 0
			shi1501_security_descriptor = IntPtr.Zero

		End Sub

	End Structure

	''' <summary>
	''' Level-502 share data as read by NetShareGetInfo and written by NetShareAdd: name, type,
	''' remark, limits, local path and a security descriptor pointer. String fields are marshaled as
	''' wide string pointers.
	''' </summary>
	<StructLayout(LayoutKind.Sequential, Pack:=4, CharSet:=CharSet.Unicode)>
	Private Structure SHARE_INFO_502 : Implements IComparable

		<MarshalAs(UnmanagedType.LPWStr)> Public shi502_netname As String
		Public shi502_type As Integer
		<MarshalAs(UnmanagedType.LPWStr)> Public shi502_remark As String
		Public shi502_permissions As Integer
		Public shi502_max_uses As Integer
		Public shi502_current_uses As Integer
		<MarshalAs(UnmanagedType.LPWStr)> Public shi502_path As String
		<MarshalAs(UnmanagedType.LPWStr)> Public shi502_passwd As String
		Public shi502_reserved As Integer
		''' <summary>
		''' Points into whatever buffer supplied it. When read, that is the NetShareGetInfo buffer;
		''' before NetShareAdd, MigrateShare points it at a translated descriptor or a pinned array.
		''' It is valid only while that buffer lives.
		''' </summary>
		Public shi502_security_descriptor As IntPtr

		''' <summary>
		''' A zero descriptor pointer is reported as null and is not passed to the conversion call.
		''' Otherwise SB holds the conversion text or a failure note.
		''' </summary>
		Public Overrides Function ToString() As String

			Dim SB As New StringBuilder
			If shi502_security_descriptor = IntPtr.Zero Then
				SB.Append("(Null Security Pointer)")
			ElseIf ConvertSidToStringSid(shi502_security_descriptor, SB) = False Then
				SB.Append("Security descriptor is not valid")
			End If

			Return String.Format("SHARE_INFO_502 netname={0}, type={1}, remark={2}, permissions={3}, max_uses={4}, current_uses={5}" & vbCrLf &
								 "path={6}, Security={7}",
								 shi502_netname, shi502_typeToString(shi502_type), shi502_remark, shi502_permissions, shi502_max_uses, shi502_current_uses,
								 shi502_path, SB.ToString)

		End Function

		''' <summary>
		''' The low byte selects the base type, so at most one of the first four tests can match;
		''' the special and temporary bits are then appended. For a type of &amp;H80000003 the
		''' result is "STYPE_IPC, STYPE_SPECIAL", and a type of 0 gives "STYPE_DISKTREE".
		''' </summary>
		Public Function shi502_typeToString(shi502_type As Integer) As String

			Dim temp = ""

			If (shi502_type And 255) = STYPE_DISKTREE Then
				temp += "STYPE_DISKTREE"
			End If

			If (shi502_type And 255) = STYPE_PRINTQ Then
				temp += "STYPE_PRINTQ"
			End If

			If (shi502_type And 255) = STYPE_DEVICE Then
				temp += "STYPE_DEVICE"
			End If

			If (shi502_type And 255) = STYPE_IPC Then
				temp += "STYPE_IPC"
			End If

			If (shi502_type And STYPE_SPECIAL) <> 0 Then
				temp += ", STYPE_SPECIAL"
			End If

			If (shi502_type And STYPE_TEMPORARY) <> 0 Then
				temp += ", STYPE_TEMPORARY"
			End If

			Return temp

		End Function

		Public Sub Init()

			shi502_netname = ""
			shi502_type = 0
			shi502_remark = ""
			shi502_permissions = 0
			shi502_max_uses = 0
			shi502_current_uses = 0
			shi502_path = ""
			shi502_passwd = ""
			shi502_reserved = 0
			shi502_security_descriptor = System.IntPtr.Zero

		End Sub

		''' <summary>
		''' Orders shares by local path, ignoring case, so sorting places shares on the same folder
		''' next to each other. Comparing with anything that is not a SHARE_INFO_502 throws
		''' ArgumentException.
		''' </summary>
		Public Function CompareTo(obj As Object) As Integer _
		Implements IComparable.CompareTo

			If TypeOf obj Is SHARE_INFO_502 Then
				Dim other As SHARE_INFO_502 = CType(obj, SHARE_INFO_502)
				Return String.Compare(Me.shi502_path, other.shi502_path, True)
			Else
				Throw New ArgumentException("Object is not a SHARE_INFO_502 structure")
			End If
		End Function

	End Structure

	''' <summary>
	''' Level-1 local group data (name and comment). CreateLocalGroup reads it from the source,
	''' renames it and passes it to NetLocalGroupAdd.
	''' </summary>
	<StructLayout(LayoutKind.Sequential, Pack:=4, CharSet:=CharSet.Unicode)>
	Private Structure LOCALGROUP_INFO_1
		<MarshalAs(UnmanagedType.LPWStr)> Public lgrpi1_name As String
		<MarshalAs(UnmanagedType.LPWStr)> Public lgrpi1_comment As String

		Public Overrides Function ToString() As String

			Return String.Format("LOCALGROUP_INFO_1 name={0}, comment={1}", lgrpi1_name, lgrpi1_comment)

		End Function

		Public Sub Init()

			lgrpi1_name = ""
			lgrpi1_comment = ""

		End Sub

	End Structure


	''' <summary>
	''' Level-0 group member entry holding only a SID pointer. The group member calls read and write
	''' arrays of these, and CheckUserLocalGroups builds one by hand to add a single user.
	''' </summary>
	<StructLayout(LayoutKind.Sequential, Pack:=4, CharSet:=CharSet.Unicode)>
	Private Structure LOCALGROUP_MEMBERS_INFO_0

		Public lgrmi0_sid As IntPtr

		Public Overrides Function ToString() As String

			' Reports only whether the SID pointer passes IsValidSid, without converting it.
			Dim SIDStatus As String = "SID is Not valid"
			If IsValidSid(Me.lgrmi0_sid) Then SIDStatus = "SID is valid"
			Return String.Format("LOCALGROUP_MEMBERS_INFO_0 {0}", SIDStatus)

		End Function

		Public Sub Init()

			lgrmi0_sid = IntPtr.Zero

		End Sub

	End Structure

	''' <summary>
	''' Level-1 group member entry with SID, SID usage and account name. DeleteLocalGroupMember
	''' takes one and forwards only its SID.
	''' </summary>
	<StructLayout(LayoutKind.Sequential, Pack:=4, CharSet:=CharSet.Unicode)>
	Private Structure LOCALGROUP_MEMBERS_INFO_1
		Public lgrmi1_sid As IntPtr
		Public lgrmi1_sidusage As Integer
		<MarshalAs(UnmanagedType.LPWStr)> Public lgrmi1_name As String

		Public Overrides Function ToString() As String

			Dim SIDStatus As String = "SID is Not valid"
			If IsValidSid(Me.lgrmi1_sid) Then SIDStatus = "SID is valid"
			Return String.Format("LOCALGROUP_MEMBERS_INFO_1 name={0}, SID_NAME_USE={1}, {2}", lgrmi1_name, SidNameUseToString(lgrmi1_sidusage), SIDStatus)

		End Function

		''' <summary>
		''' Each test overwrites temp, so the last matching constant wins. A value outside 1 to 9
		''' returns an empty string.
		''' </summary>
		Public Function SidNameUseToString(ByVal SidNameUse As Integer) As String

			Dim temp = ""

			If SidNameUse = SidTypeUser Then temp = "SidTypeUser"
			If SidNameUse = SidTypeGroup Then temp = "SidTypeGroup"
			If SidNameUse = SidTypeDomain Then temp = "SidTypeDomain"
			If SidNameUse = SidTypeAlias Then temp = "SidTypeAlias"
			If SidNameUse = SidTypeWellKnownGroup Then temp = "SidTypeWellKnownGroup"
			If SidNameUse = SidTypeDeletedAccount Then temp = "SidTypeDeletedAccount"
			If SidNameUse = SidTypeInvalid Then temp = "SidTypeInvalid"
			If SidNameUse = SidTypeUnknown Then temp = "SidTypeUnknown"
			If SidNameUse = SidTypeComputer Then temp = "SidTypeComputer"

			Return temp

		End Function

		Public Sub Init()

			lgrmi1_sid = IntPtr.Zero
			lgrmi1_sidusage = 0
			lgrmi1_name = ""

		End Sub

	End Structure

	''' <summary>
	''' Level-2 member entry whose name carries the domain\name form.
	''' </summary>
	<StructLayout(LayoutKind.Sequential, Pack:=4, CharSet:=CharSet.Unicode)>
	Private Structure LOCALGROUP_MEMBERS_INFO_2
		Public lgrmi2_sid As IntPtr
		Public lgrmi2_sidusage As Integer
		<MarshalAs(UnmanagedType.LPWStr)> Public lgrmi2_domainandname As String

		Public Overrides Function ToString() As String

			Dim SIDStatus As String = "SID is Not valid"
			If IsValidSid(Me.lgrmi2_sid) Then SIDStatus = "SID is valid"
			Return String.Format("LOCALGROUP_MEMBERS_INFO_2 domain\name={0}, SID_NAME_USE={1}, {2}", lgrmi2_domainandname, SidNameUseToString(lgrmi2_sidusage), SIDStatus)

		End Function

		''' <summary>
		''' Same mapping as the level-1 entry; unmatched values give an empty string.
		''' </summary>
		Public Function SidNameUseToString(ByVal SidNameUse As Integer) As String

			Dim temp = ""

			If SidNameUse = SidTypeUser Then temp = "SidTypeUser"
			If SidNameUse = SidTypeGroup Then temp = "SidTypeGroup"
			If SidNameUse = SidTypeDomain Then temp = "SidTypeDomain"
			If SidNameUse = SidTypeAlias Then temp = "SidTypeAlias"
			If SidNameUse = SidTypeWellKnownGroup Then temp = "SidTypeWellKnownGroup"
			If SidNameUse = SidTypeDeletedAccount Then temp = "SidTypeDeletedAccount"
			If SidNameUse = SidTypeInvalid Then temp = "SidTypeInvalid"
			If SidNameUse = SidTypeUnknown Then temp = "SidTypeUnknown"
			If SidNameUse = SidTypeComputer Then temp = "SidTypeComputer"

			Return temp

		End Function

		Public Sub Init()

			lgrmi2_sid = IntPtr.Zero
			lgrmi2_sidusage = 0
			lgrmi2_domainandname = ""
		End Sub
	End Structure

	''' <summary>
	''' Level-2 user account data. Its field order must match the native layout field for field,
	''' because the marshaler maps it sequentially.
	''' </summary>
	<StructLayout(LayoutKind.Sequential, Pack:=4, CharSet:=CharSet.Unicode)>
	Private Structure USER_INFO_2
		<MarshalAs(UnmanagedType.LPWStr)> Public usri2_name As String
		<MarshalAs(UnmanagedType.LPWStr)> Public usri2_password As String
		Public usri2_password_age As Integer
		Public usri2_priv As Integer
		<MarshalAs(UnmanagedType.LPWStr)> Public usri2_home_dir As String
		<MarshalAs(UnmanagedType.LPWStr)> Public usri2_comment As String
		Public usri2_flags As Integer
		<MarshalAs(UnmanagedType.LPWStr)> Public usri2_script_path As String
		Public usri2_auth_flags As Integer
		<MarshalAs(UnmanagedType.LPWStr)> Public usri2_full_name As String
		<MarshalAs(UnmanagedType.LPWStr)> Public usri2_usr_comment As String
		<MarshalAs(UnmanagedType.LPWStr)> Public usri2_parms As String
		<MarshalAs(UnmanagedType.LPWStr)> Public usri2_workstations As String
		Public usri2_last_logon As Integer
		Public usri2_last_logoff As Integer
		Public usri2_acct_expires As Integer
		Public usri2_max_storage As Integer
		Public usri2_units_per_week As Integer
		Public usri2_logon_hours As IntPtr
		Public usri2_bad_pw_count As Integer
		Public usri2_num_logons As Integer
		<MarshalAs(UnmanagedType.LPWStr)> Public usri2_logon_server As String
		Public usri2_country_code As Integer
		Public usri2_code_page As Integer

		''' <summary>
		''' Builds a multi-line dump for the trace log. The password itself is not written; only
		''' whether the field is null is shown.
		''' </summary>
		Public Overrides Function ToString() As String

			Dim PasswordStatus As String = "Password is NULL"
			If Not (usri2_password Is Nothing) Then PasswordStatus = "Password is valid"

			' Privilege starts as guest and is overwritten by each set bit. With Option Strict
			' off, the And result converts to Boolean, where nonzero means True. A value of 2
			' gives USER_PRIV_ADMIN, 1 gives USER_PRIV_USER, and 0 stays guest.
			Dim priv As String = "USER_PRIV_GUEST"
			If usri2_priv And USER_PRIV_USER Then priv = "USER_PRIV_USER"
			If usri2_priv And USER_PRIV_ADMIN Then priv = "USER_PRIV_ADMIN"

			' Each set flag bit adds its name followed by a comma and space; the trailing
			' separator is cut afterwards.
			Dim uflags = ""
			If usri2_flags And UF_SCRIPT Then uflags += "UF_SCRIPT, "
			If usri2_flags And UF_ACCOUNTDISABLE Then uflags += "UF_ACCOUNTDISABLE, "
			If usri2_flags And UF_HOMEDIR_REQUIRED Then uflags += "UF_HOMEDIR_REQUIRED, "
			If usri2_flags And UF_LOCKOUT Then uflags += "UF_LOCKOUT, "
			If usri2_flags And UF_PASSWD_NOTREQD Then uflags += "UF_PASSWD_NOTREQD, "
			If usri2_flags And UF_PASSWD_CANT_CHANGE Then uflags += "UF_PASSWD_CANT_CHANGE, "
			If usri2_flags And UF_ENCRYPTED_TEXT_PASSWORD_ALLOWED Then uflags += "UF_ENCRYPTED_TEXT_PASSWORD_ALLOWED, "
			If usri2_flags And UF_TEMP_DUPLICATE_ACCOUNT Then uflags += "UF_TEMP_DUPLICATE_ACCOUNT, "
			If usri2_flags And UF_NORMAL_ACCOUNT Then uflags += "UF_NORMAL_ACCOUNT, "
			If usri2_flags And UF_INTERDOMAIN_TRUST_ACCOUNT Then uflags += "UF_INTERDOMAIN_TRUST_ACCOUNT, "
			If usri2_flags And UF_WORKSTATION_TRUST_ACCOUNT Then uflags += "UF_WORKSTATION_TRUST_ACCOUNT, "
			If usri2_flags And UF_SERVER_TRUST_ACCOUNT Then uflags += "UF_SERVER_TRUST_ACCOUNT, "
			If usri2_flags And UF_DONT_EXPIRE_PASSWD Then uflags += "UF_DONT_EXPIRE_PASSWD, "
			If usri2_flags And UF_MNS_LOGON_ACCOUNT Then uflags += "UF_MNS_LOGON_ACCOUNT, "
			If usri2_flags And UF_SMARTCARD_REQUIRED Then uflags += "UF_SMARTCARD_REQUIRED, "
			If usri2_flags And UF_TRUSTED_FOR_DELEGATION Then uflags += "UF_TRUSTED_FOR_DELEGATION, "
			If usri2_flags And UF_NOT_DELEGATED Then uflags += "UF_NOT_DELEGATED, "
			If usri2_flags And UF_USE_DES_KEY_ONLY Then uflags += "UF_USE_DES_KEY_ONLY, "
			If usri2_flags And UF_DONT_REQUIRE_PREAUTH Then uflags += "UF_DONT_REQUIRE_PREAUTH, "
			If usri2_flags And UF_PASSWORD_EXPIRED Then uflags += "UF_PASSWORD_EXPIRED, "
			If usri2_flags And UF_TRUSTED_TO_AUTHENTICATE_FOR_DELEGATION Then uflags += "UF_TRUSTED_TO_AUTHENTICATE_FOR_DELEGATION, "
			If usri2_flags And UF_NO_AUTH_DATA_REQUIRED Then uflags += "UF_NO_AUTH_DATA_REQUIRED, "
			' Drops the final ", " left by the last appended flag. For "UF_SCRIPT,
			' UF_NORMAL_ACCOUNT, " the result is "UF_SCRIPT, UF_NORMAL_ACCOUNT"; an empty list
			' stays empty.
			If uflags.Length > 2 Then uflags = uflags.Substring(0, uflags.Length - 2)

			' Operator rights use the same append-and-trim scheme as the account flags.
			Dim auth = ""
			If usri2_auth_flags And AF_OP_PRINT Then auth += "AF_OP_PRINT, "
			If usri2_auth_flags And AF_OP_COMM Then auth += "AF_OP_COMM, "
			If usri2_auth_flags And AF_OP_SERVER Then auth += "AF_OP_SERVER, "
			If usri2_auth_flags And AF_OP_ACCOUNTS Then auth += "AF_OP_ACCOUNTS, "
			If auth.Length > 2 Then auth = auth.Substring(0, auth.Length - 2)

			Dim temp = ""
			temp = "USER_INFO_2 name={0}, {1}, Password age={2}, Privilege={3}, Home dir={4}," & vbCrLf &
								 "            Comment={5}, flags={6}, script path={7}, AuthFlags={8}, " & vbCrLf &
								 "            Full Name={9}, User comment={10}, Parms={11}, Workstations={12}, " & vbCrLf &
								 "            Last logon={13}, Last logoff={14}, Acct expires={15}, Max storage={16}, " & vbCrLf &
								 "            Units/week={17}, Logon hours={18}, Bad pswd cnt={19}, Nbr logons={20}, " & vbCrLf &
								 "            Logon server={21}, Country code={22}, Code page={23}"
			' The logon hours are shown as their pointer value, not decoded.
			Return String.Format(temp, usri2_name, PasswordStatus, usri2_password_age, priv, usri2_home_dir,
								 usri2_comment, uflags, usri2_script_path, auth, usri2_full_name, usri2_usr_comment,
								 usri2_parms, usri2_workstations, usri2_last_logon, usri2_last_logoff, usri2_acct_expires, usri2_max_storage,
								 usri2_units_per_week, usri2_logon_hours.ToString(), usri2_bad_pw_count, usri2_num_logons, usri2_logon_server, usri2_country_code, usri2_code_page)

		End Function

		''' <summary>
		''' Field-by-field copy. The logon hours pointer is copied as an address, so both copies
		''' refer to the same buffer.
		''' </summary>
		Public Function Copy() As USER_INFO_2

			Dim ui2 As New USER_INFO_2
			ui2.usri2_name = Me.usri2_name
			ui2.usri2_password = Me.usri2_password
			ui2.usri2_password_age = Me.usri2_password_age
			ui2.usri2_priv = Me.usri2_priv
			ui2.usri2_home_dir = Me.usri2_home_dir
			ui2.usri2_comment = Me.usri2_comment
			ui2.usri2_flags = Me.usri2_flags
			ui2.usri2_script_path = Me.usri2_script_path
			ui2.usri2_auth_flags = Me.usri2_auth_flags
			ui2.usri2_full_name = Me.usri2_full_name
			ui2.usri2_usr_comment = Me.usri2_usr_comment
			ui2.usri2_parms = Me.usri2_parms
			ui2.usri2_workstations = Me.usri2_workstations
			ui2.usri2_last_logon = Me.usri2_last_logon
			ui2.usri2_last_logoff = Me.usri2_last_logoff
			ui2.usri2_acct_expires = Me.usri2_acct_expires
			ui2.usri2_max_storage = Me.usri2_max_storage
			ui2.usri2_units_per_week = Me.usri2_units_per_week
			ui2.usri2_logon_hours = Me.usri2_logon_hours
			ui2.usri2_bad_pw_count = Me.usri2_bad_pw_count
			ui2.usri2_num_logons = Me.usri2_num_logons
			ui2.usri2_logon_server = Me.usri2_logon_server
			ui2.usri2_country_code = Me.usri2_country_code
			ui2.usri2_code_page = Me.usri2_code_page
			Return ui2

		End Function

		''' <summary>
		''' Resets strings to empty and numbers and pointers to zero.
		''' </summary>
		Public Sub Init()

			usri2_name = ""
			usri2_password = ""
			usri2_password_age = 0
			usri2_priv = 0
			usri2_home_dir = ""
			usri2_comment = ""
			usri2_flags = 0
			usri2_script_path = ""
			usri2_auth_flags = 0
			usri2_full_name = ""
			usri2_usr_comment = ""
			usri2_parms = ""
			usri2_workstations = ""
			usri2_last_logon = 0
			usri2_last_logoff = 0
			usri2_acct_expires = 0
			usri2_max_storage = 0
			usri2_units_per_week = 0
			usri2_logon_hours = IntPtr.Zero
			usri2_bad_pw_count = 0
			usri2_num_logons = 0
			usri2_logon_server = ""
			usri2_country_code = 0
			usri2_code_page = 0

		End Sub

	End Structure

	''' <summary>
	''' Level-4 user account data: the level-2 fields plus user SID, primary group, profile, home
	''' drive and a password-expired flag. CreateUser reads it from the source, edits it and hands
	''' it to NetUserAdd.
	''' </summary>
	<StructLayout(LayoutKind.Sequential, Pack:=4, CharSet:=CharSet.Unicode)>
	Private Structure USER_INFO_4
		<MarshalAs(UnmanagedType.LPWStr)> Public usri4_name As String
		<MarshalAs(UnmanagedType.LPWStr)> Public usri4_password As String
		Public usri4_password_age As Integer
		Public usri4_priv As Integer
		<MarshalAs(UnmanagedType.LPWStr)> Public usri4_home_dir As String
		<MarshalAs(UnmanagedType.LPWStr)> Public usri4_comment As String
		Public usri4_flags As Integer
		<MarshalAs(UnmanagedType.LPWStr)> Public usri4_script_path As String
		Public usri4_auth_flags As Integer
		<MarshalAs(UnmanagedType.LPWStr)> Public usri4_full_name As String
		<MarshalAs(UnmanagedType.LPWStr)> Public usri4_usr_comment As String
		<MarshalAs(UnmanagedType.LPWStr)> Public usri4_parms As String
		<MarshalAs(UnmanagedType.LPWStr)> Public usri4_workstations As String
		Public usri4_last_logon As Integer
		Public usri4_last_logoff As Integer
		Public usri4_acct_expires As Integer
		Public usri4_max_storage As Integer
		Public usri4_units_per_week As Integer
		Public usri4_logon_hours As IntPtr
		Public usri4_bad_pw_count As Integer
		Public usri4_num_logons As Integer
		<MarshalAs(UnmanagedType.LPWStr)> Public usri4_logon_server As String
		Public usri4_country_code As Integer
		Public usri4_code_page As Integer
		''' <summary>
		''' SID pointer into the buffer that held this structure; it is valid only while that buffer
		''' is allocated.
		''' </summary>
		Public usri4_user_sid As IntPtr
		Public usri4_primary_group_id As Integer
		<MarshalAs(UnmanagedType.LPWStr)> Public usri4_profile As String
		<MarshalAs(UnmanagedType.LPWStr)> Public usri4_home_dir_drive As String
		''' <summary>
		''' Nonzero means the password is treated as expired. CreateUser sets it to 1 when the rule
		''' asks for that.
		''' </summary>
		Public usri4_password_expired As Integer

		''' <summary>
		''' Same dump as USER_INFO_2 plus the level-4 extras; the password value itself is not
		''' logged.
		''' </summary>
		Public Overrides Function ToString() As String

			Dim PasswordStatus As String = "Password is NULL"
			If Not (usri4_password Is Nothing) Then PasswordStatus = "Password is valid"

			Dim priv As String = "USER_PRIV_GUEST"
			If usri4_priv And USER_PRIV_USER Then priv = "USER_PRIV_USER"
			If usri4_priv And USER_PRIV_ADMIN Then priv = "USER_PRIV_ADMIN"

			Dim uflags = ""
			If usri4_flags And UF_SCRIPT Then uflags += "UF_SCRIPT, "
			If usri4_flags And UF_ACCOUNTDISABLE Then uflags += "UF_ACCOUNTDISABLE, "
			If usri4_flags And UF_HOMEDIR_REQUIRED Then uflags += "UF_HOMEDIR_REQUIRED, "
			If usri4_flags And UF_LOCKOUT Then uflags += "UF_LOCKOUT, "
			If usri4_flags And UF_PASSWD_NOTREQD Then uflags += "UF_PASSWD_NOTREQD, "
			If usri4_flags And UF_PASSWD_CANT_CHANGE Then uflags += "UF_PASSWD_CANT_CHANGE, "
			If usri4_flags And UF_ENCRYPTED_TEXT_PASSWORD_ALLOWED Then uflags += "UF_ENCRYPTED_TEXT_PASSWORD_ALLOWED, "
			If usri4_flags And UF_TEMP_DUPLICATE_ACCOUNT Then uflags += "UF_TEMP_DUPLICATE_ACCOUNT, "
			If usri4_flags And UF_NORMAL_ACCOUNT Then uflags += "UF_NORMAL_ACCOUNT, "
			If usri4_flags And UF_INTERDOMAIN_TRUST_ACCOUNT Then uflags += "UF_INTERDOMAIN_TRUST_ACCOUNT, "
			If usri4_flags And UF_WORKSTATION_TRUST_ACCOUNT Then uflags += "UF_WORKSTATION_TRUST_ACCOUNT, "
			If usri4_flags And UF_SERVER_TRUST_ACCOUNT Then uflags += "UF_SERVER_TRUST_ACCOUNT, "
			If usri4_flags And UF_DONT_EXPIRE_PASSWD Then uflags += "UF_DONT_EXPIRE_PASSWD, "
			If usri4_flags And UF_MNS_LOGON_ACCOUNT Then uflags += "UF_MNS_LOGON_ACCOUNT, "
			If usri4_flags And UF_SMARTCARD_REQUIRED Then uflags += "UF_SMARTCARD_REQUIRED, "
			If usri4_flags And UF_TRUSTED_FOR_DELEGATION Then uflags += "UF_TRUSTED_FOR_DELEGATION, "
			If usri4_flags And UF_NOT_DELEGATED Then uflags += "UF_NOT_DELEGATED, "
			If usri4_flags And UF_USE_DES_KEY_ONLY Then uflags += "UF_USE_DES_KEY_ONLY, "
			If usri4_flags And UF_DONT_REQUIRE_PREAUTH Then uflags += "UF_DONT_REQUIRE_PREAUTH, "
			If usri4_flags And UF_PASSWORD_EXPIRED Then uflags += "UF_PASSWORD_EXPIRED, "
			If usri4_flags And UF_TRUSTED_TO_AUTHENTICATE_FOR_DELEGATION Then uflags += "UF_TRUSTED_TO_AUTHENTICATE_FOR_DELEGATION, "
			If usri4_flags And UF_NO_AUTH_DATA_REQUIRED Then uflags += "UF_NO_AUTH_DATA_REQUIRED, "
			If uflags.Length > 2 Then uflags = uflags.Substring(0, uflags.Length - 2)

			Dim auth = ""
			If usri4_auth_flags And AF_OP_PRINT Then auth += "AF_OP_PRINT, "
			If usri4_auth_flags And AF_OP_COMM Then auth += "AF_OP_COMM, "
			If usri4_auth_flags And AF_OP_SERVER Then auth += "AF_OP_SERVER, "
			If usri4_auth_flags And AF_OP_ACCOUNTS Then auth += "AF_OP_ACCOUNTS, "
			If auth.Length > 2 Then auth = auth.Substring(0, auth.Length - 2)

			Dim temp = ""
			temp = "USER_INFO_4: name={0}, {1}, Password age={2}, Privilege={3}, Home dir={4}," & vbCrLf &
								 "            Comment={5}, flags={6}, script path={7}, AuthFlags={8}, " & vbCrLf &
								 "            Full Name={9}, User comment={10}, Parms={11}, Workstations={12}, " & vbCrLf &
								 "            Last logon={13}, Last logoff={14}, Acct expires={15}, Max storage={16}, " & vbCrLf &
								 "            Units/week={17}, Logon hours={18}, Bad pswd cnt={19}, Nbr logons={20}, " & vbCrLf &
								 "            Logon server={21}, Country code={22}, Code page={23}"

			Dim temp2 = String.Format(temp, usri4_name, PasswordStatus, usri4_password_age, priv, usri4_home_dir,
								 usri4_comment, uflags, usri4_script_path, auth, usri4_full_name, usri4_usr_comment,
								 usri4_parms, usri4_workstations, usri4_last_logon, usri4_last_logoff, usri4_acct_expires, usri4_max_storage,
								 usri4_units_per_week, usri4_logon_hours.ToString(), usri4_bad_pw_count, usri4_num_logons, usri4_logon_server, usri4_country_code, usri4_code_page)

			Dim SB As New System.Text.StringBuilder

			' IIf evaluates the conversion call before SB.ToString, so SB already holds the SID
			' string. On failure the fallback text is shown instead.
			temp2 += vbCrLf & String.Format("            User's SID={0}, Primary Group Id={1}, Profile={2},",
				IIf(ConvertSidToStringSid(usri4_user_sid, SB), SB.ToString, "Security descriptor is not valid"),
				usri4_primary_group_id, usri4_profile)

			' Any nonzero expired flag prints Yes.
			temp2 += vbCrLf & String.Format("            Home Dir Drive={0}, Password Expired={1}",
				usri4_home_dir_drive, IIf(usri4_password_expired = 0, "No", "Yes"))

			Return temp2
		End Function


		''' <summary>
		''' Copies every field. The logon hours and SID pointers are copied as addresses and still
		''' refer to the original buffers.
		''' </summary>
		Public Function Copy() As USER_INFO_4

			Dim ui4 As New USER_INFO_4
			ui4.usri4_name = Me.usri4_name
			ui4.usri4_password = Me.usri4_password
			ui4.usri4_password_age = Me.usri4_password_age
			ui4.usri4_priv = Me.usri4_priv
			ui4.usri4_home_dir = Me.usri4_home_dir
			ui4.usri4_comment = Me.usri4_comment
			ui4.usri4_flags = Me.usri4_flags
			ui4.usri4_script_path = Me.usri4_script_path
			ui4.usri4_auth_flags = Me.usri4_auth_flags
			ui4.usri4_full_name = Me.usri4_full_name
			ui4.usri4_usr_comment = Me.usri4_usr_comment
			ui4.usri4_parms = Me.usri4_parms
			ui4.usri4_workstations = Me.usri4_workstations
			ui4.usri4_last_logon = Me.usri4_last_logon
			ui4.usri4_last_logoff = Me.usri4_last_logoff
			ui4.usri4_acct_expires = Me.usri4_acct_expires
			ui4.usri4_max_storage = Me.usri4_max_storage
			ui4.usri4_units_per_week = Me.usri4_units_per_week
			ui4.usri4_logon_hours = Me.usri4_logon_hours
			ui4.usri4_bad_pw_count = Me.usri4_bad_pw_count
			ui4.usri4_num_logons = Me.usri4_num_logons
			ui4.usri4_logon_server = Me.usri4_logon_server
			ui4.usri4_country_code = Me.usri4_country_code
			ui4.usri4_code_page = Me.usri4_code_page
			ui4.usri4_user_sid = Me.usri4_user_sid
			ui4.usri4_primary_group_id = Me.usri4_primary_group_id
			ui4.usri4_profile = Me.usri4_profile
			ui4.usri4_home_dir_drive = Me.usri4_home_dir_drive
			ui4.usri4_password_expired = Me.usri4_password_expired

			Return ui4

		End Function

		''' <summary>
		''' Resets all fields to empty or zero.
		''' </summary>
		Public Sub Init()

			usri4_name = ""
			usri4_password = ""
			usri4_password_age = 0
			usri4_priv = 0
			usri4_home_dir = ""
			usri4_comment = ""
			usri4_flags = 0
			usri4_script_path = ""
			usri4_auth_flags = 0
			usri4_full_name = ""
			usri4_usr_comment = ""
			usri4_parms = ""
			usri4_workstations = ""
			usri4_last_logon = 0
			usri4_last_logoff = 0
			usri4_acct_expires = 0
			usri4_max_storage = 0
			usri4_units_per_week = 0
			usri4_logon_hours = IntPtr.Zero
			usri4_bad_pw_count = 0
			usri4_num_logons = 0
			usri4_logon_server = ""
			usri4_country_code = 0
			usri4_code_page = 0
			usri4_user_sid = IntPtr.Zero
			usri4_primary_group_id = 0
			usri4_profile = ""
			usri4_home_dir_drive = ""
			usri4_password_expired = 0

		End Sub

	End Structure

	''' <summary>
	''' Level-1005 user data holding only the privilege level.
	''' </summary>
	<StructLayout(LayoutKind.Sequential, Pack:=4, CharSet:=CharSet.Unicode)>
	Private Structure USER_INFO_1005
		Public usri1005_priv As Integer

		''' <summary>
		''' Matches the privilege exactly, so combined or out-of-range values print "unknown".
		''' </summary>
		Public Overrides Function ToString() As String

			Dim priv As String = "unknown"

			Select Case usri1005_priv
				Case SPIMigratePro.USER_PRIV_GUEST
					priv = "USER_PRIV_GUEST"
				Case SPIMigratePro.USER_PRIV_USER
					priv = "USER_PRIV_USER"
				Case SPIMigratePro.USER_PRIV_ADMIN
					priv = "USER_PRIV_ADMIN"
			End Select

			Return String.Format("USER_INFO_1005 {0}", priv)

		End Function

		Public Sub Init()

			usri1005_priv = 0

		End Sub

	End Structure

	''' <summary>
	''' Level-0 entry naming one group of a user. Its single string field is marshaled as a wide
	''' string pointer because of the structure's Unicode charset. CheckUserLocalGroups walks arrays
	''' of these one pointer-sized entry at a time.
	''' </summary>
	<StructLayout(LayoutKind.Sequential, Pack:=4, CharSet:=CharSet.Unicode)>
	Private Structure LOCALGROUP_USERS_INFO_0
		Public lgrui0_name As String

		Public Overrides Function ToString() As String

			Return String.Format("LOCALGROUP_USERS_INFO_0 {0}", lgrui0_name)

		End Function

		Public Sub Init()

			lgrui0_name = ""

		End Sub


	End Structure

#End Region

#Region "SPIMigratePro Constants"

	''' <summary>
	''' Win32 and Net API status codes compared against return values; ERROR_SUCCESS and
	''' NERR_Success are both 0.
	''' </summary>
	Public Const ERROR_SUCCESS As Long = 0
	Public Const NERR_Success As Long = 0
	Public Const ERROR_ACCESS_DENIED As Long = 5
	Public Const ERROR_NOT_ENOUGH_MEMORY As Long = 8
	Public Const ERROR_NETWORK_ACCESS_DENIED As Long = 65
	Public Const ERROR_INVALID_PARAMETER As Long = 87
	Public Const ERROR_BAD_NETPATH As Long = 53
	Public Const ERROR_INVALID_NAME As Long = 123
	Public Const ERROR_INVALID_LEVEL As Long = 124
	''' <summary>
	''' Returned when an enumeration has more entries than it delivered. GetLocalGroupMembers
	''' accepts it as success.
	''' </summary>
	Public Const ERROR_MORE_DATA As Long = 234
	''' <summary>
	''' Returned when an account is already in a local group. CheckUserLocalGroups tolerates it when
	''' adding members.
	''' </summary>
	Public Const ERROR_MEMBER_IN_ALIAS As Long = 1378


	'Share Constants

	Private Const NERR_BASE As Long = 2100
	''' <summary>
	''' Net API codes are offsets from NERR_BASE: NERR_NetNotStarted is 2102, NERR_DuplicateShare is
	''' 2118 and NERR_UserNotFound is 2221.
	''' </summary>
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
	''' Field indexes that NetShareAdd and NetShareSetInfo report through parm_err on
	''' ERROR_INVALID_PARAMETER. AddShareParmNumToString turns them into names for the log.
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


	'Local Group constants
	Private Const LOCALGROUP_NAME_PARMNUM As Long = 1
	''' <summary>
	''' Field indexes NetLocalGroupAdd reports through parm_err; AddLocalGroupParmNumToString maps
	''' them to names.
	''' </summary>
	Private Const LOCALGROUP_COMMENT_PARMNUM As Long = 2

	'USER_PARMNUM constants
	Private Const USER_NAME_PARMNUM As Long = (1)
	''' <summary>
	''' User field indexes NetUserAdd reports through parm_err; AddUserParmNumToString maps them
	''' back to names.
	''' </summary>
	Private Const USER_PASSWORD_PARMNUM As Long = (3)
	Private Const USER_PASSWORD_AGE_PARMNUM As Long = (4)
	Private Const USER_PRIV_PARMNUM As Long = (5)
	Private Const USER_HOME_DIR_PARMNUM As Long = (6)
	Private Const USER_COMMENT_PARMNUM As Long = (7)
	Private Const USER_FLAGS_PARMNUM As Long = (8)
	Private Const USER_SCRIPT_PATH_PARMNUM As Long = (9)
	Private Const USER_AUTH_FLAGS_PARMNUM As Long = (10)
	Private Const USER_FULL_NAME_PARMNUM As Long = (11)
	Private Const USER_USR_COMMENT_PARMNUM As Long = (12)
	Private Const USER_PARMS_PARMNUM As Long = (13)
	Private Const USER_WORKSTATIONS_PARMNUM As Long = (14)
	Private Const USER_LAST_LOGON_PARMNUM As Long = (15)
	Private Const USER_LAST_LOGOFF_PARMNUM As Long = (16)
	Private Const USER_ACCT_EXPIRES_PARMNUM As Long = (17)
	Private Const USER_MAX_STORAGE_PARMNUM As Long = (18)
	Private Const USER_UNITS_PER_WEEK_PARMNUM As Long = (19)
	Private Const USER_LOGON_HOURS_PARMNUM As Long = (20)
	Private Const USER_PAD_PW_COUNT_PARMNUM As Long = (21)
	Private Const USER_NUM_LOGONS_PARMNUM As Long = (22)
	Private Const USER_LOGON_SERVER_PARMNUM As Long = (23)
	Private Const USER_COUNTRY_CODE_PARMNUM As Long = (24)
	Private Const USER_CODE_PAGE_PARMNUM As Long = (25)
	Private Const USER_PRIMARY_GROUP_PARMNUM As Long = (51)
	''' <summary>
	''' USER_PROFILE and USER_PROFILE_PARMNUM share the value 52; AddUserParmNumToString matches on
	''' USER_PROFILE.
	''' </summary>
	Private Const USER_PROFILE As Long = (52)
	Private Const USER_PROFILE_PARMNUM As Long = (52)
	Private Const USER_HOME_DIR_DRIVE_PARMNUM As Long = (53)

	'LmShare.h Constants

	Private Const STYPE_DISKTREE As Long = 0
	''' <summary>
	''' Base share types live in the low byte of the type field and are checked by masking with 255.
	''' The temporary and special bits lie above that byte.
	''' </summary>
	Private Const STYPE_PRINTQ As Long = 1
	Private Const STYPE_DEVICE As Long = 2
	Private Const STYPE_IPC As Long = 3
	''' <summary>
	''' High-bit flags are tested with And rather than by equality, since they combine with a base
	''' type.
	''' </summary>
	Private Const STYPE_TEMPORARY As Long = &H40000000
	Private Const STYPE_SPECIAL As Long = &H80000000

	'SID name usage constants
	Private Const SidTypeUser As Long = 1
	''' <summary>
	''' Values of the SID usage field in member entries, read by SidNameUseToString.
	''' </summary>
	Private Const SidTypeGroup As Long = 2
	Private Const SidTypeDomain As Long = 3
	Private Const SidTypeAlias As Long = 4
	Private Const SidTypeWellKnownGroup As Long = 5
	Private Const SidTypeDeletedAccount As Long = 6
	Private Const SidTypeInvalid As Long = 7
	Private Const SidTypeUnknown As Long = 8
	Private Const SidTypeComputer As Long = 9

	'USER_INFO_1 constants
	Private Const USER_PRIV_MASK As Long = &H3
	''' <summary>
	''' Privilege levels occupy the low two bits (USER_PRIV_MASK). AddUser submits USER_PRIV_USER
	''' for every new account.
	''' </summary>
	Private Const USER_PRIV_GUEST As Long = &H0
	Private Const USER_PRIV_USER As Long = &H1
	Private Const USER_PRIV_ADMIN As Long = &H2
	'USER_INFO_2 constants:
	Private Const UF_SCRIPT As Long = &H1
	''' <summary>
	''' Account flag bits, tested one by one in the user dumps; AddUser forces UF_SCRIPT on.
	''' </summary>
	Private Const UF_ACCOUNTDISABLE As Long = &H2
	Private Const UF_HOMEDIR_REQUIRED As Long = &H8
	Private Const UF_LOCKOUT As Long = &H10
	Private Const UF_PASSWD_NOTREQD As Long = &H20
	Private Const UF_PASSWD_CANT_CHANGE As Long = &H40
	Private Const UF_ENCRYPTED_TEXT_PASSWORD_ALLOWED As Long = &H80

	Private Const UF_TEMP_DUPLICATE_ACCOUNT As Long = &H100
	Private Const UF_NORMAL_ACCOUNT As Long = &H200
	Private Const UF_INTERDOMAIN_TRUST_ACCOUNT As Long = &H800
	Private Const UF_WORKSTATION_TRUST_ACCOUNT As Long = &H1000
	Private Const UF_SERVER_TRUST_ACCOUNT As Long = &H2000

	Private Const UF_DONT_EXPIRE_PASSWD As Long = &H10000
	Private Const UF_MNS_LOGON_ACCOUNT As Long = &H20000
	Private Const UF_SMARTCARD_REQUIRED As Long = &H40000
	Private Const UF_TRUSTED_FOR_DELEGATION As Long = &H80000
	Private Const UF_NOT_DELEGATED As Long = &H100000
	Private Const UF_USE_DES_KEY_ONLY As Long = &H200000
	Private Const UF_DONT_REQUIRE_PREAUTH As Long = &H400000
	Private Const UF_PASSWORD_EXPIRED As Long = &H800000
	Private Const UF_TRUSTED_TO_AUTHENTICATE_FOR_DELEGATION As Long = &H1000000
	Private Const UF_NO_AUTH_DATA_REQUIRED As Long = &H2000000

	''' <summary>
	''' Operator rights bits from the auth flags field, listed only in the user dumps.
	''' </summary>
	Private Const AF_OP_PRINT As Long = &H1
	Private Const AF_OP_COMM As Long = &H2
	Private Const AF_OP_SERVER As Long = &H4
	Private Const AF_OP_ACCOUNTS As Long = &H8

#End Region

#Region "SPIMigratePro Imports"

	''' <summary>
	''' Descriptor and SID helpers used to check a pointer before asking for its length, so
	''' GetSDLength and the SID cache code size only structures that pass validation.
	''' </summary>
	Private Declare Unicode Function GetSecurityDescriptorLength Lib "Advapi32.dll" Alias "GetSecurityDescriptorLength" (pSecurityDescriptor As IntPtr) As Integer
	Private Declare Unicode Function IsValidSecurityDescriptor Lib "Advapi32.dll" Alias "IsValidSecurityDescriptor" (pSecurityDescriptor As IntPtr) As Boolean
	Private Declare Unicode Function IsValidSid Lib "Advapi32.dll" Alias "IsValidSid" (pSID As IntPtr) As Boolean
	Private Declare Unicode Function GetLengthSid Lib "Advapi32.dll" Alias "GetLengthSid" (pSID As IntPtr) As Integer

	''' <summary>
	''' Resolves a SID to account and domain names. Used when logging new group members, with a
	''' fallback to the SID string.
	''' </summary>
	Private Declare Auto Function LookupAccountSid Lib "advapi32.dll" Alias "LookupAccountSid" (lpSystemName As String, pSid As IntPtr, lpName As StringBuilder, ByRef cbName As Integer, ReferencedDomainName As StringBuilder, ByRef cbReferencedDomainName As Integer, ByRef peUse As SPIAgentItem.SID_NAME_USE) As Boolean
	''' <summary>
	''' Resolves a name to its SID in a caller-sized buffer. cbSid is read and written, so the
	''' 255-byte buffers passed in bound the result.
	''' </summary>
	Private Declare Unicode Function LookupAccountName Lib "advapi32.dll" Alias "LookupAccountNameW" (ByVal lpSystemName As String, ByVal lpAccountName As String, ByVal pSid As IntPtr, ByRef cbSid As Integer, ByVal ReferencedDomainName As StringBuilder, ByRef cbReferencedDomainName As Integer, ByRef peUse As SPIAgentItem.SID_NAME_USE) As Boolean
	''' <summary>
	''' Turns a SID into its string form in a StringBuilder; returns False when the pointer is not a
	''' valid SID.
	''' </summary>
	Private Declare Auto Function ConvertSidToStringSid Lib "advapi32.dll" Alias "ConvertSidToStringSid" (ptrSID As IntPtr, ByRef SIDString As StringBuilder) As Boolean

	''' <summary>
	''' Both aliases map to RtlMoveMemory, which copies a byte range between addresses.
	''' </summary>
	Private Declare Sub CopyMemory Lib "kernel32" Alias "RtlMoveMemory" (ByVal Destination As IntPtr, ByVal Source As IntPtr, ByVal Length As Integer)
	Private Declare Sub CopyMemorySPISIDName Lib "kernel32" Alias "RtlMoveMemory" (ByVal Destination As IntPtr, ByRef Source As SPIAgentItem.SPI_SIDName, ByVal Length As Integer)
	''' <summary>
	''' Read immediately after a failed LookupAccountName, so no other call runs in between.
	''' </summary>
	Private Declare Unicode Function GetLastError Lib "Kernel32.dll" () As Integer

	'These are for share manipulation
	Private Declare Unicode Function NetShareGetInfo Lib "Netapi32.dll" (ByVal servername As String, ByVal netname As String, ByVal level As Integer, ByRef bufptr As IntPtr) As Integer
	''' <summary>
	''' Buffers returned through ByRef bufptr by the Get and Enum calls are allocated by the Net API
	''' and must be released with NetApiBufferFree.
	''' </summary>
	Private Declare Unicode Function NetShareSetInfo Lib "Netapi32.dll" (ByVal servername As String, ByVal netname As String, ByVal level As Integer, ByVal bufptr As IntPtr, ByRef parm_err As Integer) As Integer
	Private Declare Unicode Function NetShareEnum Lib "Netapi32.dll" (ByVal servername As String, ByVal level As Integer, ByRef bufptr As IntPtr, ByVal prefmaxlen As Integer, ByRef entriesread As Integer, ByRef totalentries As Integer, ByRef resume_handle As Integer) As Integer
	''' <summary>
	''' Takes the share structure ByRef, so the marshaler builds a native copy from the managed
	''' fields for the call.
	''' </summary>
	Private Declare Unicode Function NetShareAdd Lib "Netapi32.dll" (ByVal servername As String, ByVal level As Integer, ByRef bufptr As SHARE_INFO_502, ByRef parm_err As Integer) As Integer
	Private Declare Unicode Function NetShareDel Lib "Netapi32.dll" (ByVal servername As String, ByVal netname As String, ByVal reserved As Integer) As Integer
	Private Declare Function NetApiBufferFree Lib "Netapi32.dll" (ByVal pSHARE_INFO_502 As IntPtr) As Integer

	'Declaration for networking functions to management local groups
	Private Declare Unicode Function NetLocalGroupEnum Lib "Netapi32.dll" (ByVal servername As String, ByVal level As Integer, ByRef bufptr As IntPtr, ByVal prefmaxlen As Integer, ByRef entriesread As Integer, ByRef totalentries As Integer, ByRef resume_handle As IntPtr) As Integer
	Private Declare Unicode Function NetLocalGroupAdd Lib "Netapi32.dll" (ByVal servername As String, ByVal level As Integer, ByRef bufptr As LOCALGROUP_INFO_1, ByRef parm_err As Integer) As Integer
	Private Declare Unicode Function NetLocalGroupDel Lib "Netapi32.dll" (ByVal servername As String, ByVal localgroupname As String) As Integer
	Private Declare Unicode Function NetLocalGroupGetInfo Lib "Netapi32.dll" (ByVal servername As String, ByVal localgroupname As String, ByVal level As Integer, ByRef bufptr As IntPtr) As Integer
	Private Declare Unicode Function NetLocalGroupGetMembers Lib "Netapi32.dll" (ByVal servername As String, ByVal localgroupname As String, ByVal level As Integer, ByRef bufptr As IntPtr, ByVal prefmaxlen As Integer, ByRef entriesread As Integer, ByRef totalentries As Integer, ByRef resume_handle As IntPtr) As Integer
	''' <summary>
	''' Set replaces the group's whole member list with the buffer, while AddMembers only adds;
	''' CheckLocalGroupMembers chooses between them.
	''' </summary>
	Private Declare Unicode Function NetLocalGroupSetMembers Lib "Netapi32.dll" (ByVal servername As String, ByVal localgroupname As String, ByVal level As Integer, ByVal bufptr As IntPtr, ByVal totalentries As Integer) As Integer
	Private Declare Unicode Function NetLocalGroupAddMembers Lib "Netapi32.dll" (ByVal servername As String, ByVal localgroupname As String, ByVal level As Integer, ByVal bufptr As IntPtr, ByVal totalentries As Integer) As Integer
	Private Declare Unicode Function NetLocalGroupDelMembers Lib "Netapi32.dll" (ByVal servername As String, ByVal localgroupname As String, ByVal level As Integer, ByRef bufptr As LOCALGROUP_MEMBERS_INFO_0, ByVal totalentries As Integer) As Integer

	'Declaration for networking functions to manipulate users
	Private Declare Unicode Function NetUserAdd Lib "Netapi32.dll" (ByVal servername As String, ByVal level As Integer, ByRef bufptr As USER_INFO_4, ByRef parm_err As Integer) As Integer
	Private Declare Unicode Function NetUserDel Lib "Netapi32.dll" (ByVal servername As String, ByVal username As String) As Integer
	Private Declare Unicode Function NetUserEnum Lib "Netapi32.dll" (ByVal servername As String, ByVal level As Integer, filter As Integer, ByRef bufptr As IntPtr, ByVal prefmaxlen As Integer, ByRef entriesread As Integer, ByRef totalentries As Integer, ByRef resume_handle As IntPtr) As Integer
	Private Declare Unicode Function NetUserGetInfo Lib "Netapi32.dll" (ByVal servername As String, ByVal username As String, ByVal level As Integer, ByRef bufptr As IntPtr) As Integer
	Private Declare Unicode Function NetUserSetInfo Lib "Netapi32.dll" (ByVal servername As String, ByVal username As String, ByVal level As Integer, ByRef bufptr As USER_INFO_1005, ByRef parm_err As Integer) As Integer
	''' <summary>
	''' Callers pass flags 0 and prefmaxlen -1, so the whole list comes back in one buffer.
	''' </summary>
	Private Declare Unicode Function NetUserGetLocalGroups Lib "Netapi32.dll" (ByVal servername As String, ByVal username As String, ByVal level As Integer, flags As Integer, ByRef bufptr As IntPtr, ByVal prefmaxlen As Integer, ByRef entriesread As Integer, ByRef totalentries As Integer) As Integer
	Private Declare Unicode Function NetUserGetGroups Lib "Netapi32.dll" (ByVal servername As String, ByVal username As String, ByVal level As Integer, ByRef bufptr As IntPtr, ByVal prefmaxlen As Integer, ByRef entriesread As Integer, ByRef totalentries As Integer) As Integer
	Private Declare Unicode Function NetUserSetGroups Lib "Netapi32.dll" (ByVal servername As String, ByVal username As String, ByVal level As Integer, ByVal bufptr As IntPtr, ByVal num_entries As Integer) As Integer

#End Region

#Region "SPIMigratePro UDT"

	''' <summary>
	''' Only records entry and exit in the routine trace. A failing push is reported, and the pop
	''' still runs after the Try.
	''' </summary>
	Public Sub New()

		Dim RoutineId As Integer

		Try
			RoutineId = SPIMsgManager.cSPI.SPI_RoutinePush("SPIMigratePro.New", -2)
		Catch ex As Exception
			SPIMsgManager.SPI_AssertErrAttach(ex, , )
		End Try

		SPIMsgManager.cSPI.SPI_RoutinePop(RoutineId)

	End Sub

	''' <summary>
	''' Suppresses finalization inside the traced region; reached from Dispose when it is not called
	''' from a finalizer.
	''' </summary>
	Private Sub Destructor()

		Dim RoutineId As Integer

		Try
			RoutineId = SPIMsgManager.cSPI.SPI_RoutinePush("SPIMigratePro.Destructor", -2)
			GC.SuppressFinalize(Me)
		Catch ex As Exception
			SPIMsgManager.SPI_AssertErrAttach(ex, , )
		End Try

		SPIMsgManager.cSPI.SPI_RoutinePop(RoutineId)

	End Sub

	''' <summary>
	''' Routes to Dispose(False), which runs Destructor; finalization is then suppressed again here.
	''' </summary>
	Public Sub Dispose() Implements IDisposable.Dispose

		Dispose(False)
		GC.SuppressFinalize(Me)

	End Sub

	''' <summary>
	''' With FromFinalize True only a log line is written; otherwise Destructor runs.
	''' </summary>
	Protected Overridable Sub Dispose(FromFinalize As Boolean)

		If FromFinalize Then
			If SPIMsgManager.cSPI.cSPILog.LogIsActive Then SPIMsgManager.cSPI.cSPILog.InsertMsg("SPIMigratePro.Finalize called", True, True)
		Else
			Destructor()
		End If

	End Sub

	''' <summary>
	''' Creates one share on ServerName at level 502 and returns True on success. Failures are
	''' logged with the decoded error and, for invalid parameters, the offending field. Exceptions
	''' are logged and rethrown.
	''' </summary>
	Private Shared Function AddShare(ServerName As String, ByRef SH502 As SHARE_INFO_502) As Boolean

		Dim LocalRC As Boolean
		Dim ServerRet As Integer = 0
		Dim UNCServer As String = Nothing
		Dim RetErr As Integer = 0
		Dim RoutineId As Integer

		Try

			RoutineId = SPIMsgManager.cSPI.SPI_RoutinePush("SPIMigratePro.AddShare", -2)
			LocalRC = False

			' A null or empty server name leaves UNCServer as Nothing, which the Net API treats as
			' the local machine.
			If Not (ServerName Is Nothing) AndAlso ServerName.Length > 0 Then
				UNCServer = "\\" & ServerName
			End If

			If SPIMsgManager.cSPI.cSPILog.LogIsActive Then SPIMsgManager.cSPI.cSPILog.InsertMsg(String.Format("Adding share to " & _
													"server {0}", UNCServer) & vbCrLf & SH502.ToString, True, True)

			' NetShareAdd fails for a path that does not exist, so for the local machine the path
			' is created first. Directory.Exists and CreateDirectory act on the file system of the
			' machine running this code.
			If (String.IsNullOrEmpty(ServerName) OrElse String.Equals(ServerName, SPIMsgManager.cSPI.SPI_GetComputerName, StringComparison.OrdinalIgnoreCase)) AndAlso Directory.Exists(SH502.shi502_path) = False Then Directory.CreateDirectory(SH502.shi502_path)

			' RetErr receives the index of the rejected field only when the result is
			' ERROR_INVALID_PARAMETER.
			ServerRet = NetShareAdd(UNCServer, 502, SH502, RetErr)

			If ServerRet <> ERROR_SUCCESS Then
				Dim ErrMsg = "NetShareAdd failure, error=" & NetAPIErrorToString(ServerRet) & " (" & _
													  ServerRet.ToString & ")"

				If ServerRet = ERROR_INVALID_PARAMETER Then
					ErrMsg &= ", parameter index=" & AddShareParmNumToString(RetErr) & " (" & RetErr.ToString & _
									  ")"
				End If

				SPIMsgManager.cSPI.SPI_LogEvent(ErrMsg, EventLogEntryType.Error, 0)
				cSyncCommon.LogEvent(SPICommonLib.SPICommon.EventSeverity.Error, SPICommonLib.SPICommon.EventCategory.Unknown, (String.Format(ErrMsg)))
				' GoTo done leaves the Try; the Finally still pops the routine, and LocalRC is
				' still False.
				GoTo done

			Else
				cSyncCommon.LogEvent(SPICommonLib.SPICommon.EventSeverity.Information, SPICommonLib.SPICommon.EventCategory.Unknown, (String.Format(SPIMsgManager.SPI_Msg(4335), SH502.shi502_netname, ServerName)))
				If SPIMsgManager.cSPI.cSPILog.LogIsActive Then SPIMsgManager.cSPI.cSPILog.InsertMsg("Network share " & (SH502.shi502_netname & (" added to " & ServerName)), True, True)
			End If

			LocalRC = True

		Catch ex As Exception
			SPIMsgManager.SPI_AssertErrAttach(ex, , )
			Throw

		Finally

			SPIMsgManager.cSPI.SPI_RoutinePop(RoutineId)

		End Try

done:

		AddShare = LocalRC

	End Function

	''' <summary>
	''' Deletes every share whose local path equals LocalPathName on ServerItem. A UNC input is
	''' first turned into the local folder behind its share; a plain path is used as is. Each failed
	''' delete is logged and sets the result to False, but the loop still tries the remaining
	''' shares.
	''' </summary>
	Friend Shared Function DeleteShares(ServerItem As SPIServerItem, SourceAgent As SPIAgentItem, LocalPathName As String) As Boolean

		Dim UNCServer As String = Nothing
		Dim RetCode As Integer = 0
		Dim Shares As List(Of SPIShareItem) = Nothing
		Dim TruePath As String
		Dim RetErr As Integer = 0
		Dim LocalRC = True
		Dim RoutineId As Integer

		Try

			RoutineId = SPIMsgManager.cSPI.SPI_RoutinePush("SPIMigratePro.DeleteShare", -2)
			' An empty server name leaves UNCServer as Nothing, so the deletes target the local
			' machine.
			If Not (ServerItem.ServerName Is Nothing) AndAlso ServerItem.ServerName.Length > 0 Then
				UNCServer = ("\\" & ServerItem.ServerName)
			End If

			'Set path to delete
			Dim SourcePsp As New SPICommonLib.SPICommon.SPIPathParts
			SourceAgent.SPIAgent_ParsePath(LocalPathName, SourcePsp, True, True, False)

			' The server's share list is cached on the server item and built on first use.
			Dim SrcShSet = CType(ServerItem.ShareSet, SPIShareSet)
			If SrcShSet Is Nothing Then
				SrcShSet = New SPIShareSet(ServerItem.ServerName)
				ServerItem.ShareSet = SrcShSet
			End If
			If SourcePsp.IsUNC Then
				'Path contains a share, get what resource is being shared
				Dim SrcSh As SPIShareItem = SrcShSet(SourcePsp.ShareName.TrimStart("\".ToCharArray))
				' An unknown share is only a warning. LocalRC starts True, so the method returns
				' True without deleting anything.
				If SrcSh Is Nothing Then
					Dim ErrMsg = String.Format(SPIMsgManager.SPI_Msg(4336), LocalPathName)
					cSyncCommon.LogEvent(SPICommonLib.SPICommon.EventSeverity.Warning, SPICommonLib.SPICommon.EventCategory.Unknown, ErrMsg, "", False, SourceAgent.AgentName)
					GoTo done
				Else
					' The share's root path plus the directory (and the file, if any) of the UNC
					' path gives the local path. Example: share root D:\Data with directory \Sub\
					' gives D:\Data\Sub\.
					TruePath = SrcSh.Path
					If String.IsNullOrEmpty(SourcePsp.RawFile) Then
						TruePath += SourcePsp.Directory
					Else
						Dim Temp As String = SourcePsp.Path.Substring(SourcePsp.Drive.Length)
						TruePath += SourcePsp.Directory & SourcePsp.File
					End If
				End If
			Else
				TruePath = LocalPathName.TrimEnd("\".ToCharArray)
			End If

			' Joining a drive root such as D:\ with \Sub yields D:\\Sub, and the replace turns it
			' into D:\Sub. The trailing backslash is removed before the lookup.
			TruePath = (TruePath.Replace(":\\", ":\").TrimEnd("\".ToCharArray))

			'TruePath now has the local path
			'See if shares exist for the path
			Shares = SrcShSet.GetSharesByPath(TruePath)
			If SPIMsgManager.cSPI.cSPILog.LogIsActive Then SPIMsgManager.cSPI.cSPILog.InsertMsg("Number of shares to delete: " & Shares.Count.ToString, True, True)
			For Each Sh As SPIShareItem In Shares

				'Delete Share
				RetCode = NetShareDel(UNCServer, Sh.Netname, RetErr)

				If (RetCode <> ERROR_SUCCESS) Then
					Dim ErrMsg = "********** NetShareDel failure, error=" & NetAPIErrorToString(RetCode) & " (" & RetCode.ToString & ")"
					SPIMsgManager.cSPI.SPI_LogEvent(ErrMsg, EventLogEntryType.Error, 0)
					cSyncCommon.LogEvent(SPICommonLib.SPICommon.EventSeverity.Error, SPICommonLib.SPICommon.EventCategory.NetShareDel, (String.Format(SPIMsgManager.SPI_Msg(4337) & SPIMsgManager.SPI_Msg(4338), Sh.Netname, UNCServer)))
					LocalRC = False
					Continue For

				End If

				cSyncCommon.LogEvent(SPICommonLib.SPICommon.EventSeverity.Information, SPICommonLib.SPICommon.EventCategory.Unknown, (String.Format(SPIMsgManager.SPI_Msg(4339), Sh.Netname, UNCServer)))
				If SPIMsgManager.cSPI.cSPILog.LogIsActive Then SPIMsgManager.cSPI.cSPILog.InsertMsg(String.Format("Network share {0} has been deleted from {1}", Sh.Netname, UNCServer), True, True)

			Next
			' Drops the cached share list, so the next lookup on this server re-reads it without
			' the deleted shares.
			ServerItem.ShareSet = Nothing

		Catch ex As Exception
			LocalRC = False
			SPIMsgManager.SPI_AssertErrAttach(ex, , )
			Throw
		Finally
			SPIMsgManager.cSPI.SPI_RoutinePop(RoutineId)
		End Try

done:
		Return LocalRC

	End Function

	''' <summary>
	''' Reads one share at the given level into a buffer allocated by the Net API and returned in
	''' BufPtr; the caller frees it with NetApiBufferFree. Returns False after logging when the call
	''' fails.
	''' </summary>
	Private Shared Function GetShareInfo(ServerName As String, Sharename As String, level As Integer, ByRef BufPtr As IntPtr) As Boolean

		Dim RetCode As Integer
		Dim LocalRC = False
		Dim UNCServer As String = Nothing
		Dim RoutineId As Integer

		Try

			RoutineId = SPIMsgManager.cSPI.SPI_RoutinePush("SPIMigratePro.GetShareInfo", -2)

			'Format UNC Server name
			If Not String.IsNullOrEmpty(ServerName) Then UNCServer = ("\\" & ServerName)

			RetCode = NetShareGetInfo(UNCServer, Sharename, level, BufPtr)

			If RetCode <> ERROR_SUCCESS Then
				Dim ErrMsg = String.Format("NetShareGetInfo failure, Server={0}, ShareName={1}, error={2} ({3})", UNCServer, Sharename, NetAPIErrorToString(RetCode), RetCode.ToString)
				SPIMsgManager.cSPI.SPI_LogEvent(ErrMsg, EventLogEntryType.Error, 0)
				cSyncCommon.LogEvent(SPICommonLib.SPICommon.EventSeverity.Error, SPICommonLib.SPICommon.EventCategory.Unknown, (String.Format(ErrMsg)))
				GoTo done

			End If

			LocalRC = True

		Catch ex As Exception
			SPIMsgManager.SPI_AssertErrAttach(ex, , )
			Throw

		Finally

			SPIMsgManager.cSPI.SPI_RoutinePop(RoutineId)

		End Try

done:

		GetShareInfo = LocalRC

	End Function

	''' <summary>
	''' Writes share data at the given level from a caller-owned buffer; the caller keeps ownership
	''' of BufPtr and frees it. For ERROR_INVALID_PARAMETER, the log names the rejected field.
	''' </summary>
	Private Shared Function SetShareInfo(ServerName As String, Sharename As String, level As Integer, BufPtr As IntPtr) As Boolean

		Dim RetCode As Integer
		Dim RetErr As Integer
		Dim UNCServer As String = Nothing
		Dim LocalRC = False
		Dim RoutineId As Integer

		Try

			RoutineId = SPIMsgManager.cSPI.SPI_RoutinePush("SPIMigratePro.SetShareInfo", -2)

			'Format UNC Server name
			If Not String.IsNullOrEmpty(ServerName) Then UNCServer = ("\\" & ServerName)

			RetCode = NetShareSetInfo(UNCServer, Sharename, level, BufPtr, RetErr)

			If RetCode <> ERROR_SUCCESS Then

				Dim ErrMsg = String.Format("NetShareSetInfo failure, Server={0}, ShareName={1}, error={2} ({3})", UNCServer, Sharename, NetAPIErrorToString(RetCode), RetCode.ToString)
				If RetCode = ERROR_INVALID_PARAMETER Then
					ErrMsg = String.Format(ErrMsg & ", parameter index={0} ({1})", AddShareParmNumToString(RetErr), RetErr.ToString)
				End If
				SPIMsgManager.cSPI.SPI_LogEvent(ErrMsg, EventLogEntryType.Error, 0)
				cSyncCommon.LogEvent(SPICommonLib.SPICommon.EventSeverity.Error, SPICommonLib.SPICommon.EventCategory.Unknown, (String.Format(ErrMsg)))
				GoTo done

			End If

			LocalRC = True

		Catch ex As Exception
			SPIMsgManager.SPI_AssertErrAttach(ex, , )
			Throw

		Finally

			SPIMsgManager.cSPI.SPI_RoutinePop(RoutineId)

		End Try

done:

		SetShareInfo = LocalRC

	End Function


	''' <summary>
	''' Builds and caches the server's share set on first use, then asks it whether Path is shared.
	''' </summary>
	Private Shared Function IsPathAShare(Server As SPIServerItem, Path As String) As Boolean
		Dim SrcShSet = CType(Server.ShareSet, SPIShareSet)
		If SrcShSet Is Nothing Then
			SrcShSet = New SPIShareSet(Server.ServerName)
			Server.ShareSet = SrcShSet
		End If
		Return SrcShSet.IsPathAShare(Path)
	End Function

	''' <summary>
	''' Returns True when every share on SourcePath already has a matching share on DestServer, or
	''' when no share exists there; False means the shares need migrating. A destination share
	''' matches when it exists under its own name or the rule's migrated name, and the agent finds
	''' no difference between its security descriptor and the source descriptor translated to
	''' destination SIDs. Shares already marked processed for this destination are skipped.
	''' </summary>
	Friend Shared Function CompareShare(SourceServer As SPIServerItem, SourceAgent As SPIAgentItem, DestServer As SPIServerItem, DestAgent As SPIAgentItem, SourcePath As String, DestPath As String, CurRule As SPIRuleItem) As Boolean

		Dim SrcSh As SPIShareItem = Nothing
		Dim DestSh As SPIShareItem = Nothing
		Dim DestSharename As String
		Dim cport1 As IntPtr = IntPtr.Zero
		Dim cport2 As IntPtr = IntPtr.Zero
		Dim ptrSD As IntPtr = IntPtr.Zero
		Dim sdLenNew As Integer
		Dim lerr As Integer = 0
		Dim transOK As Boolean
		Dim LocalRC = False
		Dim RoutineId As Integer

		Try

			RoutineId = SPIMsgManager.cSPI.SPI_RoutinePush("SPIMigratePro.CompareShare", -2)

			Dim SourcePsp = New SPICommon.SPIPathParts()
			SourceAgent.SPIAgent_ParsePath(SourcePath, SourcePsp, True, True, False)

			Dim path As String
			Dim SrcShSet = CType(SourceServer.ShareSet, SPIShareSet)
			If SrcShSet Is Nothing Then
				SrcShSet = New SPIShareSet(SourceServer.ServerName)
				SourceServer.ShareSet = SrcShSet
			End If
			' For a UNC source path, the share name is resolved to its local folder so that shares
			' can be found by local path.
			If SourcePsp.IsUNC Then
				'Path contains a share, get what resource is being shared
				SrcSh = SrcShSet(SourcePsp.ShareName.TrimStart("\".ToCharArray))
				If SrcSh Is Nothing Then
					Dim msg = String.Format(SPIMsgManager.SPI_Msg(4336), SourcePath)
					SPIMsgManager.cSPI.SPI_LogEvent(msg, EventLogEntryType.Error, 0)
					cSyncCommon.LogEvent(SPICommonLib.SPICommon.EventSeverity.Error, SPICommonLib.SPICommon.EventCategory.Unknown, (String.Format(msg)))
					GoTo done
				End If
				path = SrcSh.Path
				' At the share root the path stays the share's own folder. Deeper paths append the
				' rest of the UNC path after the drive part and drop trailing backslashes.
				If String.IsNullOrEmpty(SourcePsp.RawFile) AndAlso SourcePsp.Directory = "\" Then
					'Share path = Path
					DestSh = SrcSh
				Else
					path += SourcePsp.Path.Substring(SourcePsp.Drive.Length)
					path = path.TrimEnd("\".ToCharArray)
				End If
			Else
				path = SourcePath.TrimEnd("\".ToCharArray)
			End If

			'TruePath now has the local path, get shares
			Dim Shares = SrcShSet.GetSharesByPath(path)

			' No shares on this path means nothing to compare, which counts as a match.
			If Shares Is Nothing OrElse Shares.Count = 0 Then
				LocalRC = True
				GoTo done
			End If

			Dim DestShSet = CType(DestServer.ShareSet, SPIShareSet)
			If DestShSet Is Nothing Then
				DestShSet = New SPIShareSet(DestServer.ServerName)
				DestServer.ShareSet = DestShSet
			End If

			' In this loop DestSh holds each source share and SrcSh holds its destination
			' counterpart.
			For Each DestSh In Shares

				'Check to see if share was processed
				If DestSh.WasDestServerProcessed(DestServer.ServerId) = True Then
					'Nothing else to do here
					LocalRC = True
					Continue For
				End If

				DestSharename = DestSh.Netname
				SrcSh = DestShSet(DestSharename)

				' When the same-named destination share was not created by this tool and the rule
				' renames migrated shares, the renamed share is looked up instead. Example: prefix
				' "M_", share Data and an empty suffix give M_Data.
				If Not (SrcSh Is Nothing) AndAlso Not (SrcSh.MProCreated) AndAlso (CurRule.Flags2 And (SPICommon.SyncRuleFlags2.AddMigratedShareName Or SPICommon.SyncRuleFlags2.AppendMigratedShareName)) <> 0 Then
					DestSharename = CurRule.MigratedSharePrefix & DestSh.Netname & CurRule.MigratedShareSuffix
					SrcSh = DestShSet(DestSharename)
				End If

				' A missing destination share means migration is still needed.
				If SrcSh Is Nothing Then
					LocalRC = False
					GoTo done
				End If


				'Get actual share info
				'We need to look at the two security descriptors, so compare the share SDs and the resources
				LocalRC = False
				' Both level-502 buffers are held until the security comparison ends. cport1 and
				' cport2 are zeroed after each free so the Finally block does not free them again.
				If Not GetShareInfo(SourceServer.ServerName, DestSh.Netname, 502, cport1) Then GoTo done

				' The marshaled structure's descriptor pointer still refers into cport1, so cport1
				' must stay allocated while it is used.
				Dim src502 As SHARE_INFO_502 = CType(Marshal.PtrToStructure(cport1, GetType(SHARE_INFO_502)), SHARE_INFO_502)

				If Not GetShareInfo(DestServer.ServerName, SrcSh.Netname, 502, cport2) Then GoTo done

				Dim dest502 As SHARE_INFO_502 = CType(Marshal.PtrToStructure(cport2, GetType(SHARE_INFO_502)), SHARE_INFO_502)

				' Two null descriptors are equal, so the next share is checked.
				If src502.shi502_security_descriptor = IntPtr.Zero AndAlso dest502.shi502_security_descriptor = IntPtr.Zero Then
					'No Security Descriptors, then no need to check
					LocalRC = True
					NetApiBufferFree(cport1)
					cport1 = IntPtr.Zero
					NetApiBufferFree(cport2)
					cport2 = IntPtr.Zero
					Continue For
				End If

				' Exactly one null descriptor, on either side, means the shares differ.
				If src502.shi502_security_descriptor <> IntPtr.Zero AndAlso dest502.shi502_security_descriptor = IntPtr.Zero Then
					'Security Descriptors not the same, then share needs to be updated
					LocalRC = False
					GoTo done
				End If

				If src502.shi502_security_descriptor = IntPtr.Zero AndAlso dest502.shi502_security_descriptor <> IntPtr.Zero Then
					'Security Descriptors not the same, then share needs to be updated
					LocalRC = False
					GoTo done
				End If

				'Translate the source security descriptor to the values in the destination
				Dim TransFlags As SPIAgentItem.SPIAgentSIDTransform_Flags = CType(11, SPIAgentItem.SPIAgentSIDTransform_Flags)
				transOK = TranslateSecurity(DestAgent, DestServer, SourceAgent, SourceServer, CurRule, src502.shi502_security_descriptor, ptrSD, sdLenNew, TransFlags)
				' When translation fails because SIDs are missing on the destination
				' (SPI_SID_XF_NOSIDS), the share is reported as different; any other failure
				' throws.
				If transOK = False Then
					'See if security transform failed because of a missing SID
					If (TransFlags And SPIAgentItem.SPIAgentSIDTransform_Flags.SPI_SID_XF_NOSIDS) <> 0 Then
						LocalRC = False
						GoTo done
					Else
						Throw New Exception(SPIMsgManager.SPI_Msg(4340))
					End If
				End If

				Dim securityFlags As SPIAgentItem.SPI_SecurityDescriptor_Flags = SPIAgentItem.SPI_SecurityDescriptor_Flags.SPI_SD_F_SEARCHINGROUP Or SPIAgentItem.SPI_SecurityDescriptor_Flags.SPI_SD_F_GROUP
				Dim secCopyFlags As SPIAgentItem.CopySecFlags = SPIAgentItem.CopySecFlags.SPI_CPY_SECF_REPLACEIFLATER Or SPIAgentItem.CopySecFlags.SPI_CPY_SECF_REPLIFLBYMDT_OR_TIP Or SPIAgentItem.CopySecFlags.SPI_CPY_SECF_REPLIFLBYSIZE_OR_TIP
				Dim len1 = SPIMigratePro.GetSDLength(ptrSD)
				Dim len2 = SPIMigratePro.GetSDLength(dest502.shi502_security_descriptor)
				' The agent compares the translated source descriptor with the destination's. On
				' failure, the error is attached, its number decides the log severity, and the
				' method returns False.
				If Not SourceAgent.SPIAgent_SetSecurity("", "", secCopyFlags, ptrSD, len1, SourceServer.NetType, lerr, securityFlags, dest502.shi502_security_descriptor, len2, SourceServer.ServerName, DestServer.ServerName) Then
					SPIMsgManager.cSPI.SPI_ErrClear()
					SPIMsgManager.cSPI.SPI_ErrAttach(0, , , , lerr)
					Select Case -SPIMsgManager.cSPI.SPIErr_Number
						Case 2, 3
							cSyncCommon.LogEvent(CType(6, SPICommonLib.SPICommon.EventSeverity), SPICommonLib.SPICommon.EventCategory.SecurityCopy, (SPIMsgManager.SPI_Msg(514)), DestPath, False, DestAgent.AgentName)
						Case Else
							cSyncCommon.LogEvent(SPICommonLib.SPICommon.EventSeverity.Error, SPICommonLib.SPICommon.EventCategory.SecurityCopy, (SPIMsgManager.SPI_Msg(514)), DestPath, False, DestAgent.AgentName)
					End Select
					GoTo done
				End If

				'Set result so that we know share was processed
				LocalRC = (secCopyFlags = SPIAgentItem.CopySecFlags.SPI_CPY_SECF_NORESULT)
				If Not (LocalRC) Then GoTo done


				' Frees this share's buffers before the next iteration, zeroing each one so the
				' Finally skips it.
				If cport1 <> IntPtr.Zero Then
					NetApiBufferFree(cport1)
					cport1 = IntPtr.Zero
				End If

				If cport2 <> IntPtr.Zero Then
					NetApiBufferFree(cport2)
					cport2 = IntPtr.Zero
				End If
				If ptrSD <> IntPtr.Zero Then
					SPIAgentItem.SPIAgentMemFree(ptrSD)
					ptrSD = IntPtr.Zero
				End If

			Next

		Catch ex As Exception
			SPIMsgManager.SPI_AssertErrAttach(ex, , )
			Throw ex
		Finally
			If cport1 <> IntPtr.Zero Then
				NetApiBufferFree(cport1)
			End If
			If cport2 <> IntPtr.Zero Then
				NetApiBufferFree(cport2)
			End If
			If ptrSD <> IntPtr.Zero Then
				SPIAgentItem.SPIAgentMemFree(ptrSD)
			End If
			SPIMsgManager.cSPI.SPI_RoutinePop(RoutineId)
		End Try
done:
		Return LocalRC
	End Function

	''' <summary>
	''' Copies the shares on SourcePath to DestServer at DestPath and returns True when no share
	''' error was counted. Each source share not yet processed for this destination is either
	''' created from the source's name, remark, path and translated security, or, when a usable
	''' share exists, has its security replaced. An existing share with the wrong path, or one not
	''' created by this tool, is sidestepped by trying the rule's migrated name; a conflict there
	''' ends the run. Each handled share is marked processed.
	''' </summary>
	Friend Shared Function MigrateShare(SourceServer As SPIServerItem, SourceAgent As SPIAgentItem,
											DestServer As SPIServerItem, DestAgent As SPIAgentItem,
											SourcePath As String, DestPath As String, CurRule As SPIRuleItem) As Boolean

		Dim SrcSh As SPIShareItem = Nothing
		Dim DestSh As SPIShareItem = Nothing
		Dim DestShare As SPIShareItem = Nothing
		Dim SrcInfo502 As New SHARE_INFO_502
		Dim SrcInfo2 As New SPIShareSet.SHARE_INFO_2
		Dim DestSharename As String
		Dim ok As Boolean = False
		Dim cport1 As IntPtr = IntPtr.Zero
		Dim ptrSD As IntPtr = IntPtr.Zero
		Dim sdLenNew As Integer
		Dim transOK As Boolean
		Dim pinnedArray As GCHandle = Nothing
		Dim errCreate As Integer
		Dim ShareErrors As Integer
		Dim LocalRC = False
		Dim RoutineId As Integer

		Try

			RoutineId = SPIMsgManager.cSPI.SPI_RoutinePush("SPIMigratePro.MigrateShare", -2)

			'Set path to share
			Dim SourcePsp = New SPICommon.SPIPathParts()
			SourceAgent.SPIAgent_ParsePath(SourcePath, SourcePsp, True, True, False)

			Dim path As String
			Dim SrcShSet = CType(SourceServer.ShareSet, SPIShareSet)
			If SrcShSet Is Nothing Then
				SrcShSet = New SPIShareSet(SourceServer.ServerName)
				SourceServer.ShareSet = SrcShSet
			End If

			' A UNC source is mapped to the local folder behind its share; a plain path is used
			' after trimming backslashes.
			If SourcePsp.IsUNC Then
				'Path contains a share, get what resource is being shared
				SrcSh = SrcShSet(SourcePsp.ShareName.TrimStart("\".ToCharArray))
				If SrcSh Is Nothing Then
					Dim msg = String.Format(SPIMsgManager.SPI_Msg(4336), SourcePath)
					cSyncCommon.LogEvent(SPICommonLib.SPICommon.EventSeverity.Warning, SPICommonLib.SPICommon.EventCategory.Unknown, msg, "", False, SourceAgent.AgentName)
					GoTo done
				End If

				path = SrcSh.Path
				If String.IsNullOrEmpty(SourcePsp.RawFile) Then
					path += SourcePsp.Directory
				Else
					Dim Temp As String = SourcePsp.Path.Substring(SourcePsp.Drive.Length)
					path += SourcePsp.Directory & SourcePsp.File
				End If
			Else
				path = SourcePath.TrimEnd("\".ToCharArray)
			End If

			' Collapses the D:\\ form produced when a drive-root share is joined with a directory,
			' then removes trailing backslashes.
			path = (path.Replace(":\\", ":\").TrimEnd("\".ToCharArray))

			'TruePath now has the local path, get shares
			Dim Shares = SrcShSet.GetSharesByPath(path)

			' No shares on the path returns False.
			If Shares Is Nothing OrElse Shares.Count = 0 Then
				GoTo done
			End If

			Dim DestShSet = CType(DestServer.ShareSet, SPIShareSet)
			If DestShSet Is Nothing Then
				DestShSet = New SPIShareSet(DestServer.ServerName)
				DestServer.ShareSet = DestShSet
			End If

			' The destination folder must exist before a share can point at it, so it is created
			' through the destination agent when missing.
			If Not DestAgent.SPIAgent_DirExists(DestPath, SPICommonLib.SPICommon.NetworkTypes.UNKNOWN, "", 0, True) Then
				If DestAgent.SPIAgent_CreateDirectory(DestPath, "", errCreate) Then
					cSyncCommon.LogEvent(SPICommonLib.SPICommon.EventSeverity.Information, SPICommonLib.SPICommon.EventCategory.CreateDestFolder, "Folder created. ", DestPath, False, DestAgent.AgentName)
				Else
					SPIMsgManager.cSPI.SPI_ErrAttach(0, , , , errCreate)
					cSyncCommon.LogEvent(SPICommonLib.SPICommon.EventSeverity.Error, SPICommonLib.SPICommon.EventCategory.CreateDestFolder, "Unable to create destination folder. Unable to copy shares to this folder. ", DestPath, False, DestAgent.AgentName)
					GoTo done
				End If
			End If

			For Each DestSh In Shares

				'Check to see if share was processed
				If DestSh.WasDestServerProcessed(DestServer.ServerId) = True Then Continue For

				'Get the destination information for this share
				Dim spDest As New SPICommon.SPIPathParts
				' DestPath is parsed with the source agent. A UNC destination is resolved to its
				' share's local folder below.
				SourceAgent.SPIAgent_ParsePath(DestPath, spDest, True, True, False)
				DestShare = Nothing

				If spDest.IsUNC Then

					'We have a UNC path verify that share exists
					Dim DestSh2 As SPIShareItem = DestShSet(spDest.ShareName.TrimStart("\".ToCharArray))
					If DestSh2 Is Nothing Then
						Dim msg = String.Format(SPIMsgManager.SPI_Msg(4341), DestPath)
						ShareErrors += 1
						cSyncCommon.LogEvent(SPICommonLib.SPICommon.EventSeverity.Warning, SPICommonLib.SPICommon.EventCategory.Unknown, msg, "", False, DestAgent.AgentName)
						GoTo done
					Else
						path = DestSh2.Path
						' A destination at its share root reuses that share, and ok stays True so
						' the update branch below rewrites its security.
						If String.IsNullOrEmpty(spDest.RawFile) AndAlso spDest.Directory = "\" Then
							'share path = path
							DestShare = DestSh2
							ok = True
						Else
							'spDest.RawFile is either a filename or lastpath
							Dim Temp As String = spDest.Path.Substring(spDest.Drive.Length)
							If path.EndsWith("\") AndAlso Temp.StartsWith("\") Then
								path += Temp.Substring(1)
							Else
								path += Temp
							End If
							path = path.TrimEnd("\".ToCharArray)
						End If
					End If
				Else
					path = DestPath.TrimEnd("\".ToCharArray)
				End If

				If DestShare Is Nothing Then

					DestSharename = DestSh.Netname
					'Now see if a share with that name exists
					DestShare = DestShSet(DestSharename)

					If Not (DestShare Is Nothing) Then
						' An existing share is reused directly only when it points at the wanted
						' folder (case ignored) and was created by this tool. Otherwise a renamed
						' or conflicting share is handled below.
						If DestShare.Path.ToUpper <> path.ToUpper OrElse Not DestShare.MProCreated Then
							If SPIMsgManager.cSPI.cSPILog.LogIsActive Then
								SPIMsgManager.cSPI.cSPILog.InsertMsg(String.Format("Share {0} exists on destination.  MProCreated = {1}", DestSharename, DestShare.MProCreated), True, True)
								SPIMsgManager.cSPI.cSPILog.InsertMsg(String.Format("Destination share path {0} : Desired share path {1}", DestShare.Path, path), True, True)
							End If

							'The existing share is not usable, so look for a share with the generated migration name
							If (CurRule.Flags2 And (SPICommon.SyncRuleFlags2.AddMigratedShareName Or SPICommon.SyncRuleFlags2.AppendMigratedShareName)) <> 0 Then
								' The renamed form is prefix + source name + suffix. If no share
								' has that name, one is created under it.
								DestSharename = CurRule.MigratedSharePrefix & DestSh.Netname & CurRule.MigratedShareSuffix
								DestShare = DestShSet(DestSharename)
								If DestShare Is Nothing Then GoTo CreateShare

								' A renamed share on another folder is a conflict: it is counted
								' and logged, and the run stops.
								If DestShare.Path.ToUpper <> path.ToUpper Then
									If SPIMsgManager.cSPI.cSPILog.LogIsActive Then
										SPIMsgManager.cSPI.cSPILog.InsertMsg(String.Format("Share {0} exists on destination but not useable.  MProCreated = {1}", DestSharename, DestShare.MProCreated), True, True)
										SPIMsgManager.cSPI.cSPILog.InsertMsg(String.Format("Destination share path {0} : Desired share path {1}", DestShare.Path, path), True, True)
									End If
									ShareErrors += 1
									cSyncCommon.LogEvent(SPICommonLib.SPICommon.EventSeverity.Error, SPICommonLib.SPICommon.EventCategory.Unknown, String.Format(SPIMsgManager.SPI_Msg(4342) & SPIMsgManager.SPI_Msg(4343), DestSharename, DestShare.Path, path, IIf(DestShare.MProCreated, SPIMsgManager.SPI_Msg(4344), SPIMsgManager.SPI_Msg(4345))))
									GoTo done
								End If

								SPIMsgManager.cSPI.cSPILog.InsertMsg("Existing share will be retained on destination since it matches source. ", True, True)
								DestSh.SetDestServerProcessed(DestServer.ServerId)
								Continue For
							End If

							' Without renaming rules, a share on the same folder is kept even if
							' this tool did not create it; any other case stops the run with an
							' error.
							If DestShare.Path.ToUpper = path.ToUpper Then
								SPIMsgManager.cSPI.cSPILog.InsertMsg("Existing share will be retained on destination since it matches source. ", True, True)
								DestSh.SetDestServerProcessed(DestServer.ServerId)
								Continue For
							End If

							ShareErrors += 1
							cSyncCommon.LogEvent(SPICommonLib.SPICommon.EventSeverity.Error, SPICommonLib.SPICommon.EventCategory.Unknown, String.Format(SPIMsgManager.SPI_Msg(4342) & SPIMsgManager.SPI_Msg(4343), DestSharename, DestShare.Path, path, IIf(DestShare.MProCreated, SPIMsgManager.SPI_Msg(4344), SPIMsgManager.SPI_Msg(4345))))
							GoTo done
						End If
' Reached when the existing share is usable or when no renamed share exists; DestShare then
' decides between update and create.
CreateShare:
					End If

				Else

					DestSharename = DestShare.Netname

				End If

				' Create branch: starts from the source's level-502 data.
				If DestShare Is Nothing Then
					If SPIMsgManager.cSPI.cSPILog.LogIsActive Then SPIMsgManager.cSPI.cSPILog.InsertMsg((String.Format("Migrating share {0}\{1}", SourceServer.ServerName, DestSh.Netname)), True, True)
					If Not GetShareInfo(SourceServer.ServerName, DestSh.Netname, 502, cport1) Then
						If SPIMsgManager.cSPI.cSPILog.LogIsActive Then SPIMsgManager.cSPI.cSPILog.InsertMsg((String.Format("GetShareInfo for source returned false for share {0}\{1}", SourceServer.ServerName, DestSh.Netname)), True, True)
						GoTo done
					End If
					' Strings are marshaled into managed fields, but the descriptor pointer still
					' points into cport1 until it is replaced below.
					SrcInfo502 = CType(Marshal.PtrToStructure(cport1, GetType(SHARE_INFO_502)), SHARE_INFO_502)
					If SPIMsgManager.cSPI.cSPILog.LogIsActive Then SPIMsgManager.cSPI.cSPILog.InsertMsg((String.Format("GetShareInfo from Server={0}, Share={1}", SourceServer.ServerName, DestSh.Netname) & vbCrLf & SrcInfo502.ToString), True, True)

					' A source descriptor is translated to destination SIDs, and the copy replaces
					' the pointer in SrcInfo502.
					If SrcInfo502.shi502_security_descriptor <> IntPtr.Zero Then
						'Translate the source security descriptor to the values in the destination
						Dim TransFlags As SPIAgentItem.SPIAgentSIDTransform_Flags = CType(11, SPIAgentItem.SPIAgentSIDTransform_Flags)
						transOK = TranslateSecurity(DestAgent, DestServer, SourceAgent, SourceServer, CurRule, SrcInfo502.shi502_security_descriptor, ptrSD, sdLenNew, TransFlags)
						If transOK = False Then
							GoTo done
						End If
						SrcInfo502.shi502_security_descriptor = ptrSD
					Else
						If SPIMsgManager.cSPI.cSPILog.LogIsActive Then
							SPIMsgManager.cSPI.cSPILog.InsertMsg(String.Format("SecurityDescriptor not returned by NetGetShareInfo - {0}\{1}", DestServer, SrcInfo502.shi502_netname), True, True)
							SPIMsgManager.cSPI.cSPILog.InsertMsg(SrcInfo502.ToString, True, True)
						End If

						'Create NULL security acl
						Dim sd = New RawSecurityDescriptor(ControlFlags.DiscretionaryAclPresent, Nothing, Nothing, Nothing, Nothing)
						' DiscretionaryAclPresent with no DACL is a null DACL, which Windows
						' treats as allowing all access. New Byte(n) has n + 1 elements, so the
						' array is one byte longer than BinaryLength. The array is pinned so its
						' address stays fixed while the Net API reads it; the handle is freed
						' once the share is handled.
						Dim retVal() = New Byte(sd.BinaryLength) {}
						sd.GetBinaryForm(retVal, 0)
						pinnedArray = GCHandle.Alloc(retVal, GCHandleType.Pinned)
						SrcInfo502.shi502_security_descriptor = pinnedArray.AddrOfPinnedObject()
					End If

					' The new share takes the destination name, which may be the renamed form.
					SrcInfo502.shi502_netname = DestSharename
					' For a UNC destination, the target folder is the destination share's local
					' path (read at level 2) plus the rest of DestPath. By now the descriptor
					' field points to ptrSD or the pinned array rather than into cport1, so cport1
					' can be freed and reused.
					If spDest.IsUNC Then
						'Prepare to create share to replicate source path
						'Get destination resource information
						NetApiBufferFree(cport1)
						cport1 = IntPtr.Zero
						If Not GetShareInfo(DestServer.ServerName, spDest.ShareName.TrimStart("\".ToCharArray), 2, cport1) Then GoTo done
						SrcInfo2 = CType(Marshal.PtrToStructure(cport1, GetType(SPIShareSet.SHARE_INFO_2)), SPIShareSet.SHARE_INFO_2)
						If SPIMsgManager.cSPI.cSPILog.LogIsActive Then
							SPIMsgManager.cSPI.cSPILog.InsertMsg("Local Share Info2: " & SrcInfo2.ToString, True, True)
							SPIMsgManager.cSPI.cSPILog.InsertMsg("DestPathParts.Path: " & spDest.Path, True, True)
							SPIMsgManager.cSPI.cSPILog.InsertMsg("             .Drive: " & spDest.Drive, True, True)
						End If

						path = SrcInfo2.Path

						' Avoids a doubled separator when the share path already ends in a
						' backslash.
						If SrcInfo2.Path.EndsWith("\") = True AndAlso spDest.Path.Substring(spDest.Drive.Length).StartsWith("\") Then
							path += spDest.Path.Substring(spDest.Drive.Length + 1)
						Else
							path += spDest.Path.Substring(spDest.Drive.Length)
						End If

						path = path.TrimEnd("\".ToCharArray)
						NetApiBufferFree(cport1)
						cport1 = IntPtr.Zero

					End If

					SrcInfo502.shi502_path = path
					' Mark the share as having been automatically created by MigratePro
					SrcInfo502.shi502_remark = SrcInfo502.shi502_remark & "**MPRO**"
					' AddShare creates the folder first when the target is the local machine,
					' meaning an empty name or this computer's name.
					If Not AddShare(DestServer.ServerName, SrcInfo502) Then
						GoTo done
					End If
					' Clears the cached destination share list so the new share is seen on the
					' next lookup.
					DestServer.ShareSet = Nothing
				Else

					'Need to check[and update] resource or security descriptor
					If SPIMsgManager.cSPI.cSPILog.LogIsActive Then SPIMsgManager.cSPI.cSPILog.InsertMsg(String.Format("Share {0}\{1} exists on destination.", SourceServer.ServerName, DestSh.Netname), True, True)
					' Security is rewritten when the rule flag DontOverwriteExistingShares is set,
					' when the share was created by this tool, or when the destination is a share
					' root (ok).
					If (CurRule.Flags2 And SPICommon.SyncRuleFlags2.DontOverwriteExistingShares) <> 0 OrElse DestShare.MProCreated OrElse ok Then

						If Not GetShareInfo(SourceServer.ServerName, DestSh.Netname, 502, cport1) Then GoTo done

						SrcInfo502 = CType(Marshal.PtrToStructure(cport1, GetType(SHARE_INFO_502)), SHARE_INFO_502)

						' Level 1501 carries only a descriptor, so only the share's security
						' changes.
						Dim psi As New SHARE_INFO_1501
						psi.Init()

						If SrcInfo502.shi502_security_descriptor <> IntPtr.Zero Then
							'Translate the source security descriptor to the values in the destination
							Dim TransFlags As SPIAgentItem.SPIAgentSIDTransform_Flags = CType(11, SPIAgentItem.SPIAgentSIDTransform_Flags)
							transOK = TranslateSecurity(DestAgent, DestServer, SourceAgent, SourceServer, CurRule, SrcInfo502.shi502_security_descriptor, ptrSD, sdLenNew, TransFlags)
							If transOK = False Then
								GoTo done
							End If
							psi.shi1501_security_descriptor = ptrSD
						Else
							'Create NULL security acl
							Dim sd = New RawSecurityDescriptor(ControlFlags.DiscretionaryAclPresent, Nothing, Nothing, Nothing, Nothing)
							Dim retVal() = New Byte(sd.BinaryLength) {}
							sd.GetBinaryForm(retVal, 0)
							pinnedArray = GCHandle.Alloc(retVal, GCHandleType.Pinned)

							psi.shi1501_security_descriptor = pinnedArray.AddrOfPinnedObject()
							If SPIMsgManager.cSPI.cSPILog.LogIsActive Then
								SPIMsgManager.cSPI.cSPILog.InsertMsg(String.Format("SecurityDescriptor not returned by NetGetShareInfo - {0}\{1}", SourceServer.ServerName, DestSh.Netname), True, True)
								SPIMsgManager.cSPI.cSPILog.InsertMsg(SrcInfo502.ToString, True, True)
							End If
						End If

						' The structure is copied into unmanaged memory for NetShareSetInfo, and
						' that memory is freed on both the success and failure paths.
						Dim ptrInfo As IntPtr = SPIMsgManager.cSPI.SPI_MemoryAllocate(Marshal.SizeOf(psi))
						Marshal.StructureToPtr(psi, ptrInfo, False)
						If Not SetShareInfo(DestServer.ServerName, DestSharename, 1501, ptrInfo) Then
							SPIMsgManager.cSPI.SPI_MemoryFree(ptrInfo)
							GoTo done
						End If
						SPIMsgManager.cSPI.SPI_MemoryFree(ptrInfo)
						cSyncCommon.LogEvent(SPICommonLib.SPICommon.EventSeverity.Information, SPICommonLib.SPICommon.EventCategory.Unknown, (String.Format(SPIMsgManager.SPI_Msg(4346), DestSharename)))

					End If

				End If

				' Per-share cleanup frees the Net buffer, the translated descriptor and the pinned
				' array, zeroing handles so the Finally block skips them. The share is then marked
				' processed for this destination.
				If cport1 <> IntPtr.Zero Then
					NetApiBufferFree(cport1)
					cport1 = IntPtr.Zero
				End If

				If ptrSD <> IntPtr.Zero Then
					SPIAgentItem.SPIAgentMemFree(ptrSD)
					ptrSD = IntPtr.Zero
				End If
				If pinnedArray.IsAllocated Then
					pinnedArray.Free()
				End If
				DestSh.SetDestServerProcessed(DestServer.ServerId)

			Next

			' Any counted share error gives False. Paths that jump to done skip this line and keep
			' False.
			LocalRC = (ShareErrors = 0)

		Catch ex As Exception
			SPIMsgManager.SPI_AssertErrAttach(ex, , )
			Throw ex
		Finally
			' Releases whatever an early exit or an exception left allocated.
			If cport1 <> IntPtr.Zero Then
				NetApiBufferFree(cport1)
			End If
			If ptrSD <> IntPtr.Zero Then
				SPIAgentItem.SPIAgentMemFree(ptrSD)
			End If
			If pinnedArray.IsAllocated Then
				pinnedArray.Free()
			End If

			SPIMsgManager.cSPI.SPI_RoutinePop(RoutineId)

		End Try

done:
		Return LocalRC

	End Function

	''' <summary>
	''' Returns the byte length of a security descriptor. It returns 0 when the pointer is zero or
	''' the descriptor fails IsValidSecurityDescriptor, so callers can pass the result straight to
	''' the agent.
	''' </summary>
	Friend Shared Function GetSDLength(ByRef pSecurityDescriptor As IntPtr) As Integer

		Dim LocalRC = 0
		Dim RoutineId As Integer

		Try

			RoutineId = SPIMsgManager.cSPI.SPI_RoutinePush("SPIMigratePro.GetSDLength", -2)

			If pSecurityDescriptor.ToInt64 = 0 Then
				GoTo done
			End If

			If IsValidSecurityDescriptor(pSecurityDescriptor) = False Then
				If SPIMsgManager.cSPI.cSPILog.LogIsActive Then SPIMsgManager.cSPI.cSPILog.InsertMsg("Security descriptor is invalid", True, True)
				GoTo done
			End If

			LocalRC = GetSecurityDescriptorLength(pSecurityDescriptor)
			If SPIMsgManager.cSPI.cSPILog.LogIsActive Then SPIMsgManager.cSPI.cSPILog.InsertMsg("Security descriptor length is " & LocalRC.ToString, True, True)

		Catch ex As Exception
			SPIMsgManager.SPI_AssertErrAttach(ex, , )
			Throw

		Finally

			SPIMsgManager.cSPI.SPI_RoutinePop(RoutineId)

		End Try

done:

		Return LocalRC

	End Function

	''' <summary>
	''' Maps a parm_err index to its constant name, or to "unknown". Exceptions are logged and not
	''' rethrown, so error reporting cannot fail.
	''' </summary>
	Private Shared Function AddShareParmNumToString(ParmNum As Integer) As String

		Dim LocalRC = "unknown"
		Dim RoutineId As Integer

		Try

			RoutineId = SPIMsgManager.cSPI.SPI_RoutinePush("SPIMigratePro.AddShareParmNumToString", -2)

			Select Case ParmNum

				Case SHARE_NETNAME_PARMNUM
					LocalRC = "SHARE_NETNAME_PARMNUM"
				Case SHARE_TYPE_PARMNUM
					LocalRC = "SHARE_TYPE_PARMNUM"
				Case SHARE_REMARK_PARMNUM
					LocalRC = "SHARE_REMARK_PARMNUM"
				Case SHARE_PERMISSIONS_PARMNUM
					LocalRC = "SHARE_PERMISSIONS_PARMNUM"
				Case SHARE_MAX_USES_PARMNUM
					LocalRC = "SHARE_MAX_USES_PARMNUM"
				Case SHARE_CURRENT_USES_PARMNUM
					LocalRC = "SHARE_CURRENT_USES_PARMNUM"
				Case SHARE_PATH_PARMNUM
					LocalRC = "SHARE_PATH_PARMNUM"
				Case SHARE_PASSWD_PARMNUM
					LocalRC = "SHARE_PASSWD_PARMNUM"
				Case SHARE_FILE_SD_PARMNUM
					LocalRC = "SHARE_FILE_SD_PARMNUM"

			End Select

		Catch ex As Exception
			Dim errMsg = "********** AddShareParmNumToString exception: " & ex.ToString
			SPIMsgManager.cSPI.SPI_LogEvent(errMsg, EventLogEntryType.Error, 0)
		Finally
			SPIMsgManager.cSPI.SPI_RoutinePop(RoutineId)
		End Try

		Return LocalRC

	End Function

	''' <summary>
	''' Creates DestGroupName on the destination from the source group's level-1 data, sets its
	''' members to the translated source members, and records the new group's SID in the
	''' destination's SID list. Returns True once the group and its members are in place, even if
	''' the SID lookup afterwards fails.
	''' </summary>
	Private Shared Function CreateLocalGroup(SrcServer As SPIServerItem, SrcAgent As SPIAgentItem,
											 DestServer As SPIServerItem, DestAgent As SPIAgentItem,
											 CurRule As SPIRuleItem, DestGroupName As String,
											 SourceGroupName As String, Flags As SPIAgentItem.SPIAgentSIDTransform_Flags) As Boolean

		Dim LocalRC = False
		Dim cport As IntPtr = IntPtr.Zero
		Dim RoutineId As Integer

		Try
			RoutineId = SPIMsgManager.cSPI.SPI_RoutinePush("SPIMigratePro.CreateLocalGroup", -2)

			'Get the local group info from the source server
			Dim lgrpi1 As New LOCALGROUP_INFO_1
			If GetLocalGroupInfo(SrcServer.ServerName, SourceGroupName, lgrpi1) = False Then
				LocalRC = False
				GoTo done
			End If

			If SPIMsgManager.cSPI.cSPILog.LogIsActive Then SPIMsgManager.cSPI.cSPILog.InsertMsg(String.Format("Source {0}", lgrpi1.ToString), True, True)

			' Only the name changes; the comment gets the marker appended.
			lgrpi1.lgrpi1_name = DestGroupName
			'Add **MPRO** comment
			lgrpi1.lgrpi1_comment = lgrpi1.lgrpi1_comment & "**MPRO**"

			If AddLocalGroup(DestServer.ServerName, lgrpi1) = False Then
				LocalRC = False
				GoTo done
			End If

			'Group created, now check the members
			If CheckLocalGroupMembers(DestAgent, DestServer, SrcAgent, SrcServer, CurRule, SourceGroupName, DestGroupName, False, Flags) = False Then
				LocalRC = False
				GoTo done
			End If

			'Group was successfully created.
			LocalRC = True

			Dim RefDomain As New StringBuilder(255)
			Dim SidLen = 255
			Dim userType As SPIAgentItem.SID_NAME_USE = SPIAgentItem.SID_NAME_USE.SidTypeInvalid

			' The SID buffer is 255 bytes and cbSid starts at 255, which bounds the SID
			' LookupAccountName can return.
			cport = SPIMsgManager.cSPI.SPI_MemoryAllocate(255)
			If Not (LookupAccountName("\\" & DestServer.ServerName, lgrpi1.lgrpi1_name, cport, SidLen, RefDomain, 255, userType)) Then
				' If the SID cannot be found, the cached destination SID list is dropped so that
				' it is re-enumerated.
				DestServer.ClearSIDsEnum()
				GoTo done
			End If

			Dim spi As New SPIAgentItem.SPI_SIDName
			' Cached names are stored as a backslash followed by the name.
			Dim UserName = "\" & lgrpi1.lgrpi1_name

			spi.DestNameLength = 0
			spi.DestSIDLength = 0
			spi.Flags = CType(676, SPIAgentItem.SPI_SIDName_Flags)
			' NameLength counts UTF-16 bytes including the terminator: for "\Staff" (6 characters)
			' it is 14. StructSize adds the record header, the SID and the name, which is how
			' readers step to the next record.
			spi.NameLength = (UserName.Length + 1) * 2
			spi.SIDLength = 0
			If IsValidSid(cport) Then
				spi.SIDLength = GetLengthSid(cport)
			End If
			spi.SIDType = SPIAgentItem.SID_NAME_USE.SidTypeGroup
			spi.StructSize = Marshal.SizeOf(spi) + spi.SIDLength + spi.NameLength

			' If appending to the cached list fails, the list is dropped so the next use
			' re-enumerates it.
			If Not (DestServer.AppendSPISIDName(spi, cport, UserName)) Then
				DestServer.ClearSIDsEnum()
			End If

			cSyncCommon.LogEvent(SPICommonLib.SPICommon.EventSeverity.Information, SPICommonLib.SPICommon.EventCategory.Unknown, (String.Format(SPIMsgManager.SPI_Msg(4347), lgrpi1.lgrpi1_name, DestServer.ServerName)))

' This label lies inside the Try, so jumps to it still run the Finally that frees the SID buffer.
done:
		Catch ex As Exception
			SPIMsgManager.SPI_AssertErrAttach(ex, , )
			Throw
		Finally
			If cport <> IntPtr.Zero Then SPIMsgManager.cSPI.SPI_MemoryFree(cport)
			SPIMsgManager.cSPI.SPI_RoutinePop(RoutineId)
		End Try

		Return LocalRC

	End Function

	''' <summary>
	''' Adds a local group at level 1; an empty server name targets the local machine. Failures are
	''' logged with the decoded error and, for invalid parameters, the rejected field.
	''' </summary>
	Private Shared Function AddLocalGroup(ServerName As String, ByRef LGInfo1 As LOCALGROUP_INFO_1) As Boolean

		Dim UNCServer As String = Nothing
		Dim errCode As Integer = 0
		Dim RetErr As Integer = 0
		Dim LocalRC As Boolean
		Dim RoutineId As Integer

		Try
			RoutineId = SPIMsgManager.cSPI.SPI_RoutinePush("SPIMigratePro.AddLocalGroup", -2)

			Dim errMsg = ""
			LocalRC = False

			If Not (ServerName Is Nothing) AndAlso ServerName.Length > 0 Then UNCServer = ("\\" & ServerName)
			errCode = NetLocalGroupAdd(UNCServer, 1, LGInfo1, RetErr)

			If errCode <> ERROR_SUCCESS Then

				errMsg = String.Format("NetLocalGroupAdd failure, Server={0} error={1} ({2})", UNCServer, NetAPIErrorToString(errCode), errCode.ToString)

				If errCode = ERROR_INVALID_PARAMETER Then
					errMsg = String.Format(errMsg & ", parameter index={0} ({1})", AddLocalGroupParmNumToString(RetErr), RetErr.ToString)
				End If

				SPIMsgManager.cSPI.SPI_LogEvent(errMsg, EventLogEntryType.Error, 0)
				cSyncCommon.LogEvent(SPICommonLib.SPICommon.EventSeverity.Error, SPICommonLib.SPICommon.EventCategory.Unknown, (String.Format(errMsg)))
				GoTo done
			End If

			If SPIMsgManager.cSPI.cSPILog.LogIsActive Then SPIMsgManager.cSPI.cSPILog.InsertMsg(String.Format("Local group {0} added to {1}", LGInfo1.lgrpi1_name, UNCServer), True, True)
			LocalRC = True

		Catch ex As Exception
			SPIMsgManager.SPI_AssertErrAttach(ex, , )
			Throw
		Finally
			SPIMsgManager.cSPI.SPI_RoutinePop(RoutineId)
		End Try

done:

		Return LocalRC

	End Function

	''' <summary>
	''' Deletes a local group by name and logs the result; returns False on a Net error.
	''' </summary>
	Private Shared Function DeleteLocalGroup(ServerName As String, LocalGroupName As String) As Boolean

		Dim UNCServer As String = Nothing
		Dim errCode = 0
		Dim LocalRC As Boolean
		Dim RoutineId As Integer

		Try
			RoutineId = SPIMsgManager.cSPI.SPI_RoutinePush("SPIMigratePro.DeleteLocalGroup", -2)

			LocalRC = False
			Dim errMsg As String = ""

			If Not (ServerName Is Nothing) AndAlso ServerName.Length > 0 Then UNCServer = ("\\" & ServerName)
			errCode = NetLocalGroupDel(UNCServer, LocalGroupName)

			If (errCode <> ERROR_SUCCESS) Then
				errMsg = String.Format("NetLocalGroupDel failure, Server={0}" & " error={1} ({2})", UNCServer, NetAPIErrorToString(errCode), errCode.ToString)
				SPIMsgManager.cSPI.SPI_LogEvent(errMsg, EventLogEntryType.Error, 0)
				cSyncCommon.LogEvent(SPICommonLib.SPICommon.EventSeverity.Error, SPICommonLib.SPICommon.EventCategory.Unknown, (String.Format(errMsg)))
				GoTo done
			End If

			cSyncCommon.LogEvent(SPICommonLib.SPICommon.EventSeverity.Information, SPICommonLib.SPICommon.EventCategory.Unknown, (String.Format(SPIMsgManager.SPI_Msg(4348), LocalGroupName, UNCServer)))

			If SPIMsgManager.cSPI.cSPILog.LogIsActive Then SPIMsgManager.cSPI.cSPILog.InsertMsg(String.Format("Local group {0} has been deleted from {1}", LocalGroupName, UNCServer), True, True)

			LocalRC = True

		Catch ex As Exception
			SPIMsgManager.SPI_AssertErrAttach(ex, , )
			Throw
		Finally
			SPIMsgManager.cSPI.SPI_RoutinePop(RoutineId)
		End Try

done:

		Return LocalRC

	End Function

	''' <summary>
	''' Maps a group parm_err index to its name. On an exception, the returned string is the error
	''' text itself.
	''' </summary>
	Private Shared Function AddLocalGroupParmNumToString(ParmNum As Integer) As String

		Dim LocalRC = "unknown"
		Dim RoutineId As Integer

		Try

			RoutineId = SPIMsgManager.cSPI.SPI_RoutinePush("SPIMigratePro.AddLocalGroupParmNumToString", -2)

			Select Case ParmNum

				Case LOCALGROUP_NAME_PARMNUM
					LocalRC = "LOCALGROUP_NAME_PARMNUM"
				Case LOCALGROUP_COMMENT_PARMNUM
					LocalRC = "LOCALGROUP_COMMENT_PARMNUM"

			End Select

		Catch ex As Exception
			Dim errMsg = "********** AddLocalGroupParmNumToString exception: " & ex.ToString
			SPIMsgManager.cSPI.SPI_LogEvent(errMsg, EventLogEntryType.Error, 0)
			LocalRC = errMsg
		Finally
			SPIMsgManager.cSPI.SPI_RoutinePop(RoutineId)
		End Try

		Return LocalRC

	End Function

	''' <summary>
	''' Adds DestUserName on the destination to the translated counterparts of the local groups
	''' LocalUserName belongs to on the source. The destination user's SID is looked up first. The
	''' source groups are then read, translated by the local agent using ptrTransUserSids, and, for
	''' an existing user, compared with the groups the user already has. Groups already held are
	''' skipped; any add failure other than "already a member" stops the loop and returns False.
	''' </summary>
	Private Shared Function CheckUserLocalGroups(SourceServerName As String, DestServerName As String, LocalUserName As String, DestUserName As String, ptrTransUserSids As IntPtr, NewUser As Boolean, ByRef Flags As SPIAgentItem.SPIAgentSIDTransform_Flags) As Boolean

		Dim errCode As Integer
		Dim ptrSourceGroups As IntPtr = IntPtr.Zero
		Dim ptrDestGroups As IntPtr = IntPtr.Zero
		Dim ptrTransGroups As IntPtr = IntPtr.Zero
		Dim ptrUserSid As IntPtr = IntPtr.Zero
		Dim ptrMemberInfo As IntPtr = IntPtr.Zero
		Dim ptrGroup As IntPtr
		Dim StrBuf As StringBuilder
		Dim LocalRC = False
		Dim SourceGroupCnt As Integer = 0
		Dim SourceEntriesRead As Integer
		Dim DestEntriesRead As Integer = 0
		Dim DestGroupCnt As Integer = 0
		Dim TransGroupCnt As Integer = 0
		Dim DestGrouplist As New List(Of String)
		Dim RoutineId As Integer

		Try

			RoutineId = SPIMsgManager.cSPI.SPI_RoutinePush("SPIMigratePro.CheckUserGroups", -2)

			Dim RefDomain As New StringBuilder(255)
			Dim SidLen = 255
			Dim DestUserType As SPIAgentItem.SID_NAME_USE = SPIAgentItem.SID_NAME_USE.SidTypeInvalid

			ptrUserSid = SPIMsgManager.cSPI.SPI_MemoryAllocate(255)
			' The user's SID fills a 255-byte buffer that later becomes the single member entry
			' used for every add.
			If Not (LookupAccountName("\\" & DestServerName, DestUserName, ptrUserSid, SidLen, RefDomain, 255, DestUserType)) Then
				' The last error is read straight after the failed lookup so no other call
				' overwrites it.
				errCode = GetLastError()
				Dim errMsg = String.Format("CheckUserGroups unable to locate user {0} on {1}, error={2} ({3})", DestUserName, DestServerName, NetAPIErrorToString(errCode), errCode.ToString)
				SPIMsgManager.cSPI.SPI_LogEvent(errMsg, EventLogEntryType.Error, 0)
				cSyncCommon.LogEvent(SPICommonLib.SPICommon.EventSeverity.Error, SPICommonLib.SPICommon.EventCategory.Unknown, (String.Format(errMsg)))
				GoTo done
			End If

			If SPIMsgManager.cSPI.cSPILog.LogIsActive Then
				Dim tempSid = New StringBuilder
				SPIMsgManager.cSPI.cSPILog.InsertMsg(String.Format("Local user name:{0}, destination user name:{1}, SID:{2}", LocalUserName, DestUserName, IIf(ConvertSidToStringSid(ptrUserSid, tempSid), tempSid.ToString, "SID is not valid")), True, True)
			End If

			' Level 0 returns group names, and prefmaxlen -1 returns all entries in one buffer,
			' which is freed in the Finally.
			errCode = NetUserGetLocalGroups(SourceServerName, LocalUserName, 0, 0, ptrSourceGroups, -1, SourceEntriesRead, SourceGroupCnt)

			If errCode <> ERROR_SUCCESS Then
				Dim errMsg = String.Format("CheckUserGroups failure getting Source Users Groups, Sever = {0}, UserName={1}, error={2} ({3})", SourceServerName, LocalUserName, NetAPIErrorToString(errCode), errCode.ToString)
				SPIMsgManager.cSPI.SPI_LogEvent(errMsg, EventLogEntryType.Error, 0)
				cSyncCommon.LogEvent(SPICommonLib.SPICommon.EventSeverity.Error, SPICommonLib.SPICommon.EventCategory.Unknown, (String.Format(errMsg)))
				GoTo done
			End If

			If SPIMsgManager.cSPI.cSPILog.LogIsActive Then
				StrBuf = New StringBuilder
				If SourceGroupCnt = 0 Then
					StrBuf.Append(SPIMsgManager.SPI_Msg(4349))
				Else
					ptrGroup = ptrSourceGroups
					' Each entry is one pointer-sized LOCALGROUP_USERS_INFO_0, so the pointer
					' advances by that size for each group.
					For Ndx As Integer = 1 To SourceGroupCnt
						Dim TempGroup = CType(Marshal.PtrToStructure(ptrGroup, GetType(LOCALGROUP_USERS_INFO_0)), LOCALGROUP_USERS_INFO_0)
						StrBuf.Append(TempGroup.lgrui0_name & ",")
						ptrGroup = IntPtr.Add(ptrGroup, Marshal.SizeOf(TempGroup))
					Next
					' Drops the trailing comma.
					If StrBuf.Length <> 0 Then StrBuf.Remove(StrBuf.Length - 1, 1)
				End If
				SPIMsgManager.cSPI.cSPILog.InsertMsg(String.Format("Source user {0} belongs to Groups{1}", SourceServerName & "\" & LocalUserName, StrBuf.ToString), True, True)
			End If

			' The agent maps source group names to destination names and returns a new buffer in
			' ptrTransGroups, which the Finally frees with SPIAgentMemFree.
			AgentSet.LocalAgent.SPIAgent_TransformGroupNames(ptrSourceGroups, SourceGroupCnt, ptrTransUserSids, ptrTransGroups, TransGroupCnt, Flags)

			If SPIMsgManager.cSPI.cSPILog.LogIsActive Then
				StrBuf = New StringBuilder
				If TransGroupCnt = 0 Then
					StrBuf.Append(SPIMsgManager.SPI_Msg(4349))
				Else
					ptrGroup = ptrTransGroups
					For Ndx As Integer = 1 To TransGroupCnt
						Dim TempGroup = CType(Marshal.PtrToStructure(ptrGroup, GetType(LOCALGROUP_USERS_INFO_0)), LOCALGROUP_USERS_INFO_0)
						StrBuf.Append(TempGroup.lgrui0_name & ",")
						ptrGroup = IntPtr.Add(ptrGroup, Marshal.SizeOf(TempGroup))
					Next
					If StrBuf.Length <> 0 Then StrBuf.Remove(StrBuf.Length - 1, 1)
				End If
				SPIMsgManager.cSPI.cSPILog.InsertMsg(String.Format("Destination user {0} translated Groups={1}", DestServerName & "\" & DestUserName, StrBuf.ToString), True, True)
			End If

			'Get Current Destination Groups
			'First check if new user account
			If NewUser = False AndAlso TransGroupCnt <> 0 Then
				errCode = NetUserGetLocalGroups(DestServerName, DestUserName, 0, 0, ptrDestGroups, -1, DestEntriesRead, DestGroupCnt)
				If Not (errCode = ERROR_SUCCESS) Then
					Dim errMsg = String.Format("CheckUserGroups failure getting Destination Users Groups, Server={0}, UserName={1}, error={2} ({3})", DestServerName, DestUserName, NetAPIErrorToString(errCode), errCode.ToString)
					SPIMsgManager.cSPI.SPI_LogEvent(errMsg, EventLogEntryType.Error, 0)
					cSyncCommon.LogEvent(SPICommonLib.SPICommon.EventSeverity.Error, SPICommonLib.SPICommon.EventCategory.Unknown, (String.Format(errMsg)))
					GoTo done
				ElseIf DestGroupCnt <> 0 Then
					ptrGroup = ptrDestGroups
					For Ndx As Integer = 1 To DestGroupCnt
						Dim TempGroup = CType(Marshal.PtrToStructure(ptrGroup, GetType(LOCALGROUP_USERS_INFO_0)), LOCALGROUP_USERS_INFO_0)
						' List.Contains compares names case-sensitively, so a name differing only
						' in case counts as missing. The add then returns ERROR_MEMBER_IN_ALIAS,
						' which is tolerated.
						DestGrouplist.Add(TempGroup.lgrui0_name)
						ptrGroup = IntPtr.Add(ptrGroup, Marshal.SizeOf(TempGroup))
					Next
				End If

				If SPIMsgManager.cSPI.cSPILog.LogIsActive Then
					StrBuf = New StringBuilder
					If DestGrouplist.Count = 0 Then
						StrBuf.Append(SPIMsgManager.SPI_Msg(4349))
					Else
						For Each tmpGroup In DestGrouplist
							StrBuf.Append(tmpGroup & ",")
						Next
						' The list is non-empty here, so there is a trailing comma to remove.
						StrBuf.Remove(StrBuf.Length - 1, 1)
					End If
					SPIMsgManager.cSPI.cSPILog.InsertMsg(String.Format("Destination user {0} belongs to Groups{1}", DestServerName & "\" & DestUserName, StrBuf.ToString), True, True)
				End If
			End If


			ptrGroup = ptrTransGroups
			' One LOCALGROUP_MEMBERS_INFO_0 holding the user's SID is marshaled once and reused
			' for every add with a count of 1.
			Dim luserinfo As New LOCALGROUP_MEMBERS_INFO_0
			luserinfo.lgrmi0_sid = ptrUserSid
			ptrMemberInfo = SPIMsgManager.cSPI.SPI_MemoryAllocate(Marshal.SizeOf(luserinfo))
			Marshal.StructureToPtr(luserinfo, ptrMemberInfo, False)

			For Ndx As Integer = 1 To TransGroupCnt

				Dim dgroup = CType(Marshal.PtrToStructure(ptrGroup, GetType(LOCALGROUP_USERS_INFO_0)), LOCALGROUP_USERS_INFO_0)
				If DestGrouplist.Contains(dgroup.lgrui0_name) = False Then
					'If group is not already in list add user to local group on destination
					errCode = NetLocalGroupAddMembers("\\" & DestServerName, dgroup.lgrui0_name, 0, ptrMemberInfo, 1)
					' ERROR_MEMBER_IN_ALIAS means the user is already a member, which counts as
					' success.
					If (errCode <> ERROR_SUCCESS) AndAlso errCode <> ERROR_MEMBER_IN_ALIAS Then
						Dim errMsg = String.Format("CheckUserGroups failure adding user {0} on {1} to group {2}, error={3} ({4})", DestUserName, DestServerName, dgroup.lgrui0_name, NetAPIErrorToString(errCode), errCode.ToString)
						SPIMsgManager.cSPI.SPI_LogEvent(errMsg, EventLogEntryType.Error, 0)
						cSyncCommon.LogEvent(SPICommonLib.SPICommon.EventSeverity.Error, SPICommonLib.SPICommon.EventCategory.Unknown, (String.Format(errMsg)))
						GoTo done
					End If
					cSyncCommon.LogEvent(SPICommonLib.SPICommon.EventSeverity.Information, SPICommonLib.SPICommon.EventCategory.Unknown, (String.Format(SPIMsgManager.SPI_Msg(4350), DestUserName, DestServerName & "\" & dgroup.lgrui0_name)))
					If SPIMsgManager.cSPI.cSPILog.LogIsActive Then SPIMsgManager.cSPI.cSPILog.InsertMsg(String.Format("User {0} added to group {1}", DestUserName, DestServerName & "\" & dgroup.lgrui0_name), True, True)


				End If
				' Advances to the next translated group entry.
				ptrGroup = IntPtr.Add(ptrGroup, Marshal.SizeOf(dgroup))

			Next

			LocalRC = True

		Catch ex As Exception
			SPIMsgManager.SPI_AssertErrAttach(ex, , )
			Throw
		Finally
			' Each buffer is freed by the allocator that produced it: the Net API, the agent or
			' the message manager.
			If ptrSourceGroups <> IntPtr.Zero Then NetApiBufferFree(ptrSourceGroups)
			If ptrDestGroups <> IntPtr.Zero Then NetApiBufferFree(ptrDestGroups)
			If ptrTransGroups <> IntPtr.Zero Then SPIAgentItem.SPIAgentMemFree(ptrTransGroups)
			If ptrUserSid <> IntPtr.Zero Then SPIMsgManager.cSPI.SPI_MemoryFree(ptrUserSid)
			If ptrMemberInfo <> IntPtr.Zero Then SPIMsgManager.cSPI.SPI_MemoryFree(ptrMemberInfo)
			SPIMsgManager.cSPI.SPI_RoutinePop(RoutineId)
		End Try

done:
		Return LocalRC

	End Function

	''' <summary>
	''' Sets a destination group's members from the source group's members, translated to
	''' destination SIDs. With MergeWithDest, the current destination members are read and the
	''' translated list is added to them; without it, the group's membership is replaced.
	''' Translation repeats while the agent requests account creation, so members missing on the
	''' destination are created first. Each applied member is logged by name.
	''' </summary>
	Private Shared Function CheckLocalGroupMembers(DestAgent As SPIAgentItem, DestServer As SPIServerItem,
												   SourceAgent As SPIAgentItem, SourceServer As SPIServerItem,
												   CurrRule As SPIRuleItem, SourceGroupName As String,
												   DestGroupName As String, MergeWithDest As Boolean,
												   ByRef Flags As SPIAgentItem.SPIAgentSIDTransform_Flags) As Boolean

		Dim ptrSource As IntPtr = IntPtr.Zero
		Dim ptrDest As IntPtr = IntPtr.Zero
		Dim ptrTrans As IntPtr = IntPtr.Zero
		Dim SourceMembersCnt As Integer = 0
		Dim SourceEntriesRead As Integer
		Dim DestEntriesRead As Integer = 0
		Dim DestMemberCnt As Integer = 0
		Dim TransMemberCnt As Integer = 0
		Dim tmpHandle As IntPtr
		Dim errCode As Integer
		Dim LocalRC = False
		Dim RoutineId As Integer

		Try

			RoutineId = SPIMsgManager.cSPI.SPI_RoutinePush("SPIMigratePro.CheckLocalGroupMembers", -2)

			'Get source group members (Global or local)
			errCode = NetLocalGroupGetMembers("\\" & SourceServer.ServerName, SourceGroupName, 0, ptrSource, -1, SourceEntriesRead, SourceMembersCnt, tmpHandle)

			If errCode <> ERROR_SUCCESS Then
				Dim errMsg = String.Format("CheckLocalGroupMembers failure getting Source members, Server={0}, GroupName={1}, error={2} ({3})", SourceServer.ServerName, SourceGroupName, NetAPIErrorToString(errCode), errCode.ToString)
				SPIMsgManager.cSPI.SPI_LogEvent(errMsg, EventLogEntryType.Error, 0)
				cSyncCommon.LogEvent(SPICommonLib.SPICommon.EventSeverity.Error, SPICommonLib.SPICommon.EventCategory.Unknown, (String.Format(errMsg)))
				GoTo done
			End If

			If MergeWithDest Then

				'Get destination group members
				errCode = NetLocalGroupGetMembers("\\" & DestServer.ServerName, DestGroupName, 0, ptrDest, -1, DestEntriesRead, DestMemberCnt, tmpHandle)
				If errCode <> ERROR_SUCCESS Then
					Dim errMsg = String.Format("CheckLocalGroupMembers failure getting destination members, Server={0}, GroupName={1}, error={2} ({3})", DestServer.ServerName, DestGroupName, NetAPIErrorToString(errCode), errCode.ToString)
					SPIMsgManager.cSPI.SPI_LogEvent(errMsg, EventLogEntryType.Error, 0)
					cSyncCommon.LogEvent(SPICommonLib.SPICommon.EventSeverity.Error, SPICommonLib.SPICommon.EventCategory.Unknown, (String.Format(errMsg)))
					GoTo done
				End If
			End If
			' SYNCREATE is removed before each pass so it is set only when the transform asks
			' for an account.
			Dim GPFlags As SPIAgentItem.SPIAgentSIDTransform_Flags = Flags And (Not SPIAgentItem.SPIAgentSIDTransform_Flags.SPI_SID_XF_SYNCREATE)
			Dim ptrNewSids As IntPtr

			'Does agent need to create accounts?
			Do
				GPFlags = GPFlags And (Not SPIAgentItem.SPIAgentSIDTransform_Flags.SPI_SID_XF_SYNCREATE)
				If ptrTrans <> IntPtr.Zero Then
					SPIAgentItem.SPIAgentMemFree(ptrTrans)
					ptrTrans = IntPtr.Zero
				End If
				'Translate the SIDs and determine of something needs to be created
				ptrNewSids = DestServer.TranslatedSIDs(DestAgent, SourceAgent, SourceServer, CurrRule.MigratedUserPrefix, CurrRule.MigratedUserSuffix, CurrRule.MigratedGroupPrefix, CurrRule.MigratedGroupSuffix, GPFlags)
				TraceSIDList(ptrNewSids)
				AgentSet.LocalAgent.SPIAgent_GroupMemberSIDTransform(ptrSource, SourceMembersCnt, ptrDest, DestMemberCnt, ptrTrans, TransMemberCnt, ptrNewSids, GPFlags)

				If (GPFlags And SPIAgentItem.SPIAgentSIDTransform_Flags.SPI_SID_XF_SYNCREATE) <> 0 AndAlso CheckAndCreateAccounts(DestAgent, DestServer, SourceAgent, SourceServer, CurrRule, ptrNewSids, GPFlags) = False Then
					LocalRC = False
					GoTo done
				End If

			Loop While (GPFlags And SPIAgentItem.SPIAgentSIDTransform_Flags.SPI_SID_XF_SYNCREATE) <> 0
			' With zero translated members nothing is written, so the existing membership is left
			' as it is.
			If TransMemberCnt <> 0 Then
				'Apply new group membership
				If MergeWithDest Then
					errCode = NetLocalGroupAddMembers("\\" & DestServer.ServerName, DestGroupName, 0, ptrTrans, TransMemberCnt)
				Else
					errCode = NetLocalGroupSetMembers("\\" & DestServer.ServerName, DestGroupName, 0, ptrTrans, TransMemberCnt)
				End If

				If errCode <> ERROR_SUCCESS Then
					Dim errMsg = String.Format("CheckLocalGroupMembers failure setting new Destination members, Server={0}, GroupName={1}, error={2} ({3})", DestServer.ServerName, DestGroupName, NetAPIErrorToString(errCode), errCode.ToString)
					SPIMsgManager.cSPI.SPI_LogEvent(errMsg, EventLogEntryType.Error, 0)
					cSyncCommon.LogEvent(SPICommonLib.SPICommon.EventSeverity.Error, SPICommonLib.SPICommon.EventCategory.Unknown, (String.Format(errMsg)))
					GoTo done
				End If

				'Mark all accounts in group to exist on destination
				Dim ptrMember As IntPtr = ptrTrans

				' Each entry is one pointer-sized LOCALGROUP_MEMBERS_INFO_0. Its SID is resolved
				' to domain\name for the log, with the SID string used when the lookup fails.
				For Ndx As Integer = 0 To TransMemberCnt - 1
					Dim memInfo = CType(Marshal.PtrToStructure(New IntPtr(ptrMember.ToInt64()), GetType(LOCALGROUP_MEMBERS_INFO_0)), LOCALGROUP_MEMBERS_INFO_0)

					Dim tmpName As New StringBuilder(255)
					Dim DomainName As New StringBuilder(255)
					Dim nameType As SPIAgentItem.SID_NAME_USE = SPIAgentItem.SID_NAME_USE.SidTypeInvalid
					If Not (LookupAccountSid("\\" & DestServer.ServerName, memInfo.lgrmi0_sid, tmpName, 255, DomainName, 255, nameType)) Then
						ConvertSidToStringSid(memInfo.lgrmi0_sid, tmpName)
					End If
					cSyncCommon.LogEvent(SPICommonLib.SPICommon.EventSeverity.Information, SPICommonLib.SPICommon.EventCategory.Unknown, (String.Format(SPIMsgManager.SPI_Msg(4351), IIf(DomainName.Length <> 0, DomainName.ToString & "\" & tmpName.ToString, tmpName), DestGroupName, DestServer.ServerName)))
					ptrMember = IntPtr.Add(ptrMember, Marshal.SizeOf(memInfo))
				Next
			End If
			LocalRC = True

		Catch ex As Exception
			SPIMsgManager.SPI_AssertErrAttach(ex, , )
			Throw

		Finally

			' The source and destination lists come from the Net API; the translated list comes
			' from the agent.
			If ptrSource <> IntPtr.Zero Then
				NetApiBufferFree(ptrSource)
			End If

			If ptrDest <> IntPtr.Zero Then
				NetApiBufferFree(ptrDest)
			End If

			If ptrTrans <> IntPtr.Zero Then SPIAgentItem.SPIAgentMemFree(ptrTrans)
			SPIMsgManager.cSPI.SPI_RoutinePop(RoutineId)
		End Try

done:
		Return LocalRC

	End Function

	''' <summary>
	''' Reads a group's level-0 members into a Net API buffer returned in MembersInfo0, which the
	''' caller frees. TotalMemberCnt receives the total count reported by the API, not the count
	''' read, and ERROR_MORE_DATA is also accepted.
	''' </summary>
	Private Shared Function GetLocalGroupMembers(ServerName As String, LocalGroupName As String, ByRef MembersInfo0 As IntPtr, ByRef TotalMemberCnt As Integer) As Boolean

		Dim tmpHandle As IntPtr
		Dim EntriesRead As Integer
		Dim LocalRC = False
		Dim RoutineId As Integer

		Try

			RoutineId = SPIMsgManager.cSPI.SPI_RoutinePush("SPIMigratePro.GetLocalGroupMembers", -2)

			Dim RetCode As Integer
			Dim UNCServer = ("\\" & ServerName)
			RetCode = NetLocalGroupGetMembers(UNCServer, LocalGroupName, 0, MembersInfo0, -1, EntriesRead, TotalMemberCnt, tmpHandle)

			If RetCode <> ERROR_SUCCESS AndAlso RetCode <> ERROR_MORE_DATA Then
				Dim errMsg = String.Format("GetLocalGroupMembers failure, Server={0}, Group={1}, error={2} ({3})", ServerName, LocalGroupName, NetAPIErrorToString(RetCode), RetCode.ToString)
				SPIMsgManager.cSPI.SPI_LogEvent(errMsg, EventLogEntryType.Error, 0)
				cSyncCommon.LogEvent(SPICommonLib.SPICommon.EventSeverity.Error, SPICommonLib.SPICommon.EventCategory.Unknown, (String.Format(errMsg)))
				GoTo done
			End If

			LocalRC = True

		Catch ex As Exception
			SPIMsgManager.SPI_AssertErrAttach(ex, , )
			Throw
		Finally
			SPIMsgManager.cSPI.SPI_RoutinePop(RoutineId)
		End Try

done:
		Return LocalRC

	End Function

	''' <summary>
	''' Replaces a group's members with the TotalMemberCnt level-0 entries in MembersInfo0.
	''' </summary>
	Private Shared Function SetLocalGroupMembers(ServerName As String, LocalGroupName As String, ByRef MembersInfo0 As IntPtr, ByRef TotalMemberCnt As Integer) As Boolean

		Dim LocalRC = False
		Dim RoutineId As Integer

		Try

			RoutineId = SPIMsgManager.cSPI.SPI_RoutinePush("SPIMigratePro.SetLocalGroupMembers", -2)

			Dim Ret As Integer
			Dim UNCServer = ("\\" & ServerName)
			Ret = NetLocalGroupSetMembers(UNCServer, LocalGroupName, 0, MembersInfo0, TotalMemberCnt)

			If Ret <> ERROR_SUCCESS Then
				Dim errMsg = String.Format("SetLocalGroupMembers failure, Server={0}, Group={1}, error={2} ({3})", ServerName, LocalGroupName, NetAPIErrorToString(Ret), Ret.ToString)
				SPIMsgManager.cSPI.SPI_LogEvent(errMsg, EventLogEntryType.Error, 0)
				cSyncCommon.LogEvent(SPICommonLib.SPICommon.EventSeverity.Error, SPICommonLib.SPICommon.EventCategory.Unknown, (String.Format(errMsg)))
				GoTo done
			End If

			LocalRC = True

		Catch ex As Exception
			SPIMsgManager.SPI_AssertErrAttach(ex, , )
			Throw
		Finally
			SPIMsgManager.cSPI.SPI_RoutinePop(RoutineId)
		End Try

done:

		Return LocalRC

	End Function

	''' <summary>
	''' Sets the global groups of a user from a level-0 buffer of GroupCount entries.
	''' </summary>
	Private Shared Function SetUserGroups(ServerName As String, UserName As String, buffer As IntPtr, GroupCount As Integer) As Boolean

		Dim Ret As Integer
		Dim UNCServer As String = Nothing
		Dim LocalRC = False
		Dim TotalMemberCnt As Integer = 0
		Dim RoutineId As Integer

		Try

			RoutineId = SPIMsgManager.cSPI.SPI_RoutinePush("SPIMigratePro.SetUserGroups", -2)

			If Not String.IsNullOrEmpty(ServerName) Then UNCServer = ("\\" & ServerName)

			Ret = NetUserSetGroups(UNCServer, UserName, 0, buffer, GroupCount)

			If Ret <> ERROR_SUCCESS Then
				Dim errMsg = String.Format("SetUserGroups failure, Server={0}, User={1} error={2} ({3})", UNCServer, UserName, NetAPIErrorToString(Ret), Ret)
				SPIMsgManager.cSPI.SPI_LogEvent(errMsg, EventLogEntryType.Error, 0)
				cSyncCommon.LogEvent(SPICommonLib.SPICommon.EventSeverity.Error, SPICommonLib.SPICommon.EventCategory.Unknown, (String.Format(errMsg)))
				GoTo done
			End If

			LocalRC = True

		Catch ex As Exception
			SPIMsgManager.SPI_AssertErrAttach(ex, , )
			Throw
		Finally
			SPIMsgManager.cSPI.SPI_RoutinePop(RoutineId)
		End Try

done:

		Return LocalRC

	End Function

	''' <summary>
	''' Removes one member from a local group. The group name must be non-empty and the member SID
	''' valid, otherwise it throws. The level-1 entry is reduced to a level-0 entry carrying only
	''' the SID.
	''' </summary>
	Private Shared Function DeleteLocalGroupMember(ServerName As String, LocalGroupName As String, ByRef LGMInfo1 As LOCALGROUP_MEMBERS_INFO_1) As Boolean

		Dim errCode As Integer
		Dim UNCServer As String = Nothing
		Dim LocalRC As Boolean
		Dim RoutineId As Integer

		Try

			RoutineId = SPIMsgManager.cSPI.SPI_RoutinePush("SPIMigratePro.DeleteLocalGroupMember", -2)

			LocalRC = False
			Dim errMsg As String = ""

			If Not (ServerName Is Nothing) AndAlso ServerName.Length > 0 Then UNCServer = ("\\" & ServerName)

			If LocalGroupName Is Nothing OrElse LocalGroupName.Length < 1 Then Throw New Exception("DeleteLocalGroupMember: a local group name was not specified")

			If IsValidSid(LGMInfo1.lgrmi1_sid) = False Then Throw New Exception("DeleteLocalGroupMember: member SID is not valid")

			If SPIMsgManager.cSPI.cSPILog.LogIsActive Then
				Dim Temp = String.Format("Issuing NetLocalGroupDelMembers for member {0}, group {1}, on server {2}", LGMInfo1.lgrmi1_name, LocalGroupName, IIf(String.IsNullOrEmpty(UNCServer), "Local", UNCServer))
				SPIMsgManager.cSPI.cSPILog.InsertMsg(Temp, True, True)
			End If

			' NetLocalGroupDelMembers takes this single entry ByRef with a count of 1.
			Dim lgrmi0 As LOCALGROUP_MEMBERS_INFO_0
			lgrmi0.lgrmi0_sid = LGMInfo1.lgrmi1_sid
			errCode = NetLocalGroupDelMembers(UNCServer, LocalGroupName, 0, lgrmi0, 1)

			If errCode <> ERROR_SUCCESS Then

				errMsg = String.Format("NetLocalGroupDelMembers failure, Server={0}, Group={1} error={2} ({3})", UNCServer, LocalGroupName, NetAPIErrorToString(errCode), errCode.ToString)
				SPIMsgManager.cSPI.SPI_LogEvent(errMsg, EventLogEntryType.Error, 0)
				cSyncCommon.LogEvent(SPICommonLib.SPICommon.EventSeverity.Error, SPICommonLib.SPICommon.EventCategory.Unknown, (String.Format(errMsg)))
				GoTo done

			End If
			If SPIMsgManager.cSPI.cSPILog.LogIsActive Then SPIMsgManager.cSPI.cSPILog.InsertMsg("NetLocalGroupDelMembers was successful", True, True)
			LocalRC = True

		Catch ex As Exception
			SPIMsgManager.SPI_AssertErrAttach(ex, , )
			Throw

		Finally

			SPIMsgManager.cSPI.SPI_RoutinePop(RoutineId)

		End Try

done:

		Return LocalRC

	End Function

	''' <summary>
	''' Reads a user's level-0 global groups into a Net API buffer owned by the caller. GroupCount
	''' receives the entries read; the total count is discarded.
	''' </summary>
	Private Shared Function GetUserGroups(ServerName As String, UserName As String, ByRef ptrGroups As IntPtr, ByRef GroupCount As Integer) As Boolean

		Dim errCode As Integer
		Dim UNCServer As String = Nothing
		Dim LocalRC = False
		Dim GroupCntOld As Integer = 0
		Dim RoutineId As Integer

		Try

			RoutineId = SPIMsgManager.cSPI.SPI_RoutinePush("SPIMigratePro.GetUserGroups", -2)

			'Format UNC Server name
			If Not String.IsNullOrEmpty(ServerName) Then UNCServer = ("\\" & ServerName)
			errCode = NetUserGetGroups(UNCServer, UserName, 0, ptrGroups, -1, GroupCount, GroupCntOld)

			If errCode <> ERROR_SUCCESS Then
				Dim errMsg = String.Format("GetUserGroups failure, Server={0}, User={1} error={2} ({3})", UNCServer, UserName, NetAPIErrorToString(errCode), errCode)
				SPIMsgManager.cSPI.SPI_LogEvent(errMsg, EventLogEntryType.Error, 0)
				cSyncCommon.LogEvent(SPICommonLib.SPICommon.EventSeverity.Error, SPICommonLib.SPICommon.EventCategory.Unknown, (String.Format(errMsg)))
				GoTo done

			End If

			LocalRC = True

		Catch ex As Exception
			SPIMsgManager.SPI_AssertErrAttach(ex, , )
			Throw
		Finally

			SPIMsgManager.cSPI.SPI_RoutinePop(RoutineId)
		End Try

done:

		Return LocalRC

	End Function

	''' <summary>
	''' Reads a user at the given level into a Net API buffer returned in BuffPtr. On success the
	''' caller frees it; on failure the Finally frees any buffer and zeroes BuffPtr.
	''' </summary>
	Private Shared Function GetUserInfo(ServerName As String, UserName As String, level As Integer, ByRef BuffPtr As IntPtr) As Boolean

		Dim errCode As Integer
		Dim UNCServer As String = Nothing
		Dim LocalRC = False
		Dim RoutineId As Integer

		Try

			RoutineId = SPIMsgManager.cSPI.SPI_RoutinePush("SPIMigratePro.GetUserInfo", -2)

			'Format UNC Server name
			If Not String.IsNullOrEmpty(ServerName) Then UNCServer = ("\\" & ServerName)

			errCode = NetUserGetInfo(UNCServer, UserName, level, BuffPtr)

			If errCode <> ERROR_SUCCESS Then
				Dim errMsg = String.Format("GetUserInfo failure, server={0} User={1}, error={2} ({3})", UNCServer, UserName, NetAPIErrorToString(errCode), errCode)
				SPIMsgManager.cSPI.SPI_LogEvent(errMsg, EventLogEntryType.Error, 0)
				cSyncCommon.LogEvent(SPICommonLib.SPICommon.EventSeverity.Error, SPICommonLib.SPICommon.EventCategory.Unknown, (String.Format(errMsg)))
				GoTo done

			End If
			If SPIMsgManager.cSPI.cSPILog.LogIsActive Then SPIMsgManager.cSPI.cSPILog.InsertMsg((String.Format("Returned USER_INFO_x structure for level {0}", level)), True, True)
			LocalRC = True

		Catch ex As Exception

			SPIMsgManager.SPI_AssertErrAttach(ex, , )
			Throw

		Finally
			If Not (LocalRC) AndAlso BuffPtr <> IntPtr.Zero Then
				NetApiBufferFree(BuffPtr)
				BuffPtr = IntPtr.Zero
			End If
			SPIMsgManager.cSPI.SPI_RoutinePop(RoutineId)
		End Try

done:

		Return LocalRC

	End Function

	''' <summary>
	''' Reads a group's level-1 data and copies it into GroupInfo1. The Net buffer is freed in the
	''' Finally once the structure has been marshaled out.
	''' </summary>
	Private Shared Function GetLocalGroupInfo(ServerName As String, GroupName As String, ByRef GroupInfo1 As LOCALGROUP_INFO_1) As Boolean

		Dim errCode As Integer
		Dim lgrpi1 As LOCALGROUP_INFO_1
		Dim bufptr As New IntPtr
		Dim UNCServer As String = Nothing
		Dim LocalRC = False
		Dim RoutineId As Integer

		Try
			RoutineId = SPIMsgManager.cSPI.SPI_RoutinePush("SPIMigratePro.GetLocalGroupInfo", -2)

			If Not String.IsNullOrEmpty(ServerName) Then UNCServer = ("\\" & ServerName)

			errCode = NetLocalGroupGetInfo(ServerName, GroupName, 1, bufptr)

			If errCode = ERROR_SUCCESS Then
				' Marshals the structure out of the buffer before the Finally releases it.
				lgrpi1 = CType(Marshal.PtrToStructure(New IntPtr(bufptr.ToInt64()), GetType(LOCALGROUP_INFO_1)), LOCALGROUP_INFO_1)
				GroupInfo1 = lgrpi1

			Else
				Dim ErrMsg = String.Format("GetUserInfo failure, Server={0}, Group={1}, error={2} ({3})", ServerName, GroupName, NetAPIErrorToString(errCode), errCode)
				SPIMsgManager.cSPI.SPI_LogEvent(ErrMsg, EventLogEntryType.Error, 0)
				cSyncCommon.LogEvent(SPICommonLib.SPICommon.EventSeverity.Error, SPICommonLib.SPICommon.EventCategory.Unknown, (String.Format(ErrMsg)))
				GoTo done
			End If

			LocalRC = True

		Catch ex As Exception
			SPIMsgManager.SPI_AssertErrAttach(ex, , )
			Throw
		Finally

			If bufptr <> IntPtr.Zero Then
				NetApiBufferFree(bufptr)
			End If

			SPIMsgManager.cSPI.SPI_RoutinePop(RoutineId)

		End Try

done:
		Return LocalRC

	End Function

	''' <summary>
	''' Creates NewAcctName on the destination from the level-4 data of SourceAcctName on the
	''' source. It then adds the account to the translated source local groups and records its SID
	''' in the destination's SID list. A failing read, add or group step returns False; a failed
	''' readback only drops the cached SID list.
	''' </summary>
	Private Shared Function CreateUser(SrcServer As SPIServerItem, DestServer As SPIServerItem, CurRule As SPIRuleItem,
									   NewAcctName As String, SourceAcctName As String,
									   ptrTransUserSids As IntPtr, Flags As SPIAgentItem.SPIAgentSIDTransform_Flags) As Boolean
		Dim cport1 As IntPtr = IntPtr.Zero
		Dim LocalRC = False
		Dim srcInfo4 As USER_INFO_4
		Dim RoutineId As Integer

		Try

			RoutineId = SPIMsgManager.cSPI.SPI_RoutinePush("SPIMigratePro.CreateUser", -2)

			If SPIMsgManager.cSPI.cSPILog.LogIsActive Then
				SPIMsgManager.cSPI.cSPILog.InsertMsg(String.Format("Creating account {0} on {1} from source account {2} on {3}", NewAcctName, DestServer.ServerName, SourceAcctName, SrcServer.ServerName), True, True)
			End If

			'Get user info from source
			If GetUserInfo(SrcServer.ServerName, SourceAcctName, 4, cport1) = False Then
				LocalRC = False
				GoTo done
			End If
			srcInfo4 = New USER_INFO_4

			srcInfo4 = CType(Marshal.PtrToStructure(cport1, GetType(USER_INFO_4)), USER_INFO_4)
			If SPIMsgManager.cSPI.cSPILog.LogIsActive Then SPIMsgManager.cSPI.cSPILog.InsertMsg(String.Format("Source {0}", srcInfo4.ToString), True, True)

			' Name and comment change; the comment gets the marker appended.
			srcInfo4.usri4_name = NewAcctName
			'Add **MPRO** comment
			srcInfo4.usri4_comment = srcInfo4.usri4_comment & "**MPRO**"
			' Without a rule password a random one is generated; otherwise the rule's stored value
			' is converted by SPICrypto before use.
			If String.IsNullOrEmpty(CurRule.MigratedUserPassword) Then
				srcInfo4.usri4_password = GenerateAccountPassword()
			Else
				srcInfo4.usri4_password = SPILicenseLib.SPICrypto.Symmetric.TranslateFrom(CurRule.MigratedUserPassword, 2)
			End If

			' Marks the password expired when the rule flag SetMigratedPasswordAsExpired is set.
			If (CurRule.Flags2 And SPICommon.SyncRuleFlags2.SetMigratedPasswordAsExpired) <> 0 Then
				srcInfo4.usri4_password_expired = 1
			End If

			If AddUser(DestServer.ServerName, srcInfo4) = False Then
				GoTo done
			End If

			'see if agent knows about user - probably not
			Dim SourceName = DestServer.ServerName & "\" & srcInfo4.usri4_name

			'Assign the new user to the groups the destination server is allowed to have them added to.
			'The agent has to SIDTransform the groups the user belongs to and then add the specific groups to the users
			'account info

			Dim EnbledSFlags = Flags And (Not SPIAgentItem.SPIAgentSIDTransform_Flags.SPI_SID_XF_SYNCREATE)
			' SYNCREATE is removed so that translating this user's groups does not ask for more
			' account creation. NewUser True skips reading existing destination groups.
			If CheckUserLocalGroups(SrcServer.ServerName, DestServer.ServerName, SourceAcctName, srcInfo4.usri4_name, ptrTransUserSids, True, EnbledSFlags) = False Then GoTo done

			cSyncCommon.LogEvent(SPICommonLib.SPICommon.EventSeverity.Information, SPICommonLib.SPICommon.EventCategory.Unknown, (String.Format(SPIMsgManager.SPI_Msg(4352), srcInfo4.usri4_name, DestServer.ServerName)))
			' The source buffer is no longer needed, so cport1 is reused for the destination
			' readback.
			NetApiBufferFree(cport1)
			cport1 = IntPtr.Zero

			' Reading the new account back gives its SID for the cached SID list.
			If GetUserInfo(DestServer.ServerName, NewAcctName, 4, cport1) Then

				Dim destInfo4 As New USER_INFO_4
				destInfo4 = CType(Marshal.PtrToStructure(cport1, GetType(USER_INFO_4)), USER_INFO_4)
				If SPIMsgManager.cSPI.cSPILog.LogIsActive Then SPIMsgManager.cSPI.cSPILog.InsertMsg(String.Format("New {0}", destInfo4.ToString), True, True)

				Dim SidProp As New SPIAgentItem.SPI_SIDName
				Dim ServerName1 = "\" & NewAcctName
				SidProp.DestNameLength = 0
				SidProp.DestSIDLength = 0
				' The cache record uses the same layout as in CreateLocalGroup: header, SID, then
				' the name "\NewAcctName" in UTF-16 with its terminator.
				SidProp.Flags = CType(164, SPIAgentItem.SPI_SIDName_Flags)

				SidProp.NameLength = (ServerName1.Length + 1) * 2

				SidProp.SIDLength = 0
				If IsValidSid(destInfo4.usri4_user_sid) Then
					SidProp.SIDLength = GetLengthSid(destInfo4.usri4_user_sid)
				End If

				SidProp.SIDType = SPIAgentItem.SID_NAME_USE.SidTypeUser
				SidProp.StructSize = Marshal.SizeOf(SidProp) + SidProp.SIDLength + SidProp.NameLength
				' A zero-length SID cannot be cached, so the list is dropped instead and
				' re-enumerated later.
				If SidProp.SIDLength <> 0 Then
					If Not (DestServer.AppendSPISIDName(SidProp, destInfo4.usri4_user_sid, ServerName1)) Then
						DestServer.ClearSIDsEnum()
					End If
				Else
					DestServer.ClearSIDsEnum()
				End If

			Else

				DestServer.ClearSIDsEnum()

			End If

			LocalRC = True

		Catch ex As Exception
			SPIMsgManager.SPI_AssertErrAttach(ex, , )
			Throw
		Finally
			If cport1 <> IntPtr.Zero Then
				NetApiBufferFree(cport1)
			End If
			SPIMsgManager.cSPI.SPI_RoutinePop(RoutineId)

		End Try

done:
		Return LocalRC

	End Function

	''' <summary>
	''' Builds a 20-character password from a cryptographic random source. Ambiguous characters are
	''' left out: no I, O or l, and no 0 or 1. The first four characters come one from each set,
	''' guaranteeing an upper, lower, digit and symbol; the other sixteen come from all 68
	''' characters. A Fisher-Yates shuffle then moves the forced ones to random positions.
	''' </summary>
	Private Shared Function GenerateAccountPassword() As String

		Const UpperChars As String = "ABCDEFGHJKLMNPQRSTUVWXYZ"
		Const LowerChars As String = "abcdefghijkmnopqrstuvwxyz"
		Const DigitChars As String = "23456789"
		Const SymbolChars As String = "!#$%*+-=?@_"
		Dim CharSets() As String = {UpperChars, LowerChars, DigitChars, SymbolChars}
		Dim AllChars As String = UpperChars & LowerChars & DigitChars & SymbolChars
		' Chars(19) declares indexes 0 to 19, so the password has 20 characters.
		Dim Chars(19) As Char

		Using Rng As New RNGCryptoServiceProvider()
			For Ndx As Integer = 0 To Chars.Length - 1
				Dim Source As String = If(Ndx < CharSets.Length, CharSets(Ndx), AllChars)
				Chars(Ndx) = Source(RandomIndex(Rng, Source.Length))
			Next
			' Swaps each position with one at or before it, so every ordering is equally likely.
			For Ndx As Integer = Chars.Length - 1 To 1 Step -1
				Dim Other As Integer = RandomIndex(Rng, Ndx + 1)
				Dim Tmp As Char = Chars(Ndx)
				Chars(Ndx) = Chars(Other)
				Chars(Other) = Tmp
			Next
		End Using

		Return New String(Chars)

	End Function

	''' <summary>
	''' Returns an unbiased value from 0 to Count-1 by rejecting bytes at or above the largest
	''' multiple of Count that fits in 256. For Count 24 the limit is 240, so bytes 240 to 255 are
	''' redrawn and each index has 10 byte values. For Count 8 the limit is 256 and no byte is
	''' rejected. Count must be between 1 and 256.
	''' </summary>
	Private Shared Function RandomIndex(Rng As RandomNumberGenerator, Count As Integer) As Integer

		Dim Buffer(0) As Byte
		Dim Limit As Integer = 256 - (256 Mod Count)
		Do
			Rng.GetBytes(Buffer)
		Loop While CInt(Buffer(0)) >= Limit
		Return CInt(Buffer(0)) Mod Count

	End Function

	''' <summary>
	''' Creates a user at level 4 on ServerName, or on the local machine when the name is empty.
	''' UserInfo4 is changed in place: UF_SCRIPT stays set after the call. Failures are logged with
	''' the decoded error and, for invalid parameters, the rejected field.
	''' </summary>
	Private Shared Function AddUser(ServerName As String, ByRef UserInfo4 As USER_INFO_4) As Boolean
		Dim UNCServer As String = Nothing
		Dim RetCode As Integer = 0
		Dim RetErr As Integer = 0
		Dim RetPriv As Integer = 0
		Dim LocalRC As Boolean
		Dim RoutineId As Integer

		Try

			RoutineId = SPIMsgManager.cSPI.SPI_RoutinePush("SPIMigratePro.AddUser", -2)

			Dim errMsg = ""
			LocalRC = False

			If Not (ServerName Is Nothing) AndAlso ServerName.Length > 0 Then UNCServer = ("\\" & ServerName)

			If SPIMsgManager.cSPI.cSPILog.LogIsActive Then
				Dim TempServerName = SPIMsgManager.cSPI.SPI_GetComputerName
				If Not (ServerName Is Nothing) Then TempServerName = ServerName
				If SPIMsgManager.cSPI.cSPILog.LogIsActive Then SPIMsgManager.cSPI.cSPILog.InsertMsg(String.Format("Adding user account {0} to {1}", UserInfo4.usri4_name, TempServerName), True, True)
			End If

			' NetUserAdd expects UF_SCRIPT to be set for a new account, and accepts only
			' USER_PRIV_USER as the privilege.
			UserInfo4.usri4_flags = UserInfo4.usri4_flags Or UF_SCRIPT
			RetPriv = UserInfo4.usri4_priv
			UserInfo4.usri4_priv = CInt(USER_PRIV_USER)
			RetCode = NetUserAdd(UNCServer, 4, UserInfo4, RetErr)
			' This runs after NetUserAdd, so it restores only the caller's ByRef copy, not the
			' created account.
			UserInfo4.usri4_priv = RetPriv

			If RetCode <> ERROR_SUCCESS Then
				errMsg = String.Format("NetUserAdd failure, Server={0}, User={1}, error={2} ({3})",
					UNCServer, UserInfo4.usri4_name,
					      NetAPIErrorToString(RetCode), RetCode.ToString)
				If RetCode = ERROR_INVALID_PARAMETER Then errMsg =
					String.Format(errMsg & ", parameter index={0} ({1})", AddUserParmNumToString(RetErr),
						      RetErr.ToString)
				SPIMsgManager.cSPI.SPI_LogEvent(errMsg, EventLogEntryType.Error, 0)
				cSyncCommon.LogEvent(SPICommonLib.SPICommon.EventSeverity.Error, SPICommonLib.SPICommon.EventCategory.Unknown, (String.Format(errMsg)))
				GoTo done
			End If

			LocalRC = True

		Catch ex As Exception
			SPIMsgManager.SPI_AssertErrAttach(ex, , )
			Throw
		Finally
			SPIMsgManager.cSPI.SPI_RoutinePop(RoutineId)

		End Try

done:

		Return LocalRC

	End Function

	''' <summary>
	''' Deletes a user account by name; logs and returns False on a Net error.
	''' </summary>
	Private Shared Function DeleteUser(ServerName As String, UserName As String) As Boolean

		Dim errCode As Integer
		Dim UNCServer As String = Nothing
		Dim LocalRC As Boolean
		Dim RoutineId As Integer

		Try

			RoutineId = SPIMsgManager.cSPI.SPI_RoutinePush("SPIMigratePro.DeleteUser", -2)

			LocalRC = False
			Dim errMsg As String = ""

			If Not (ServerName Is Nothing) AndAlso ServerName.Length > 0 Then UNCServer = ("\\" & ServerName)
			errCode = NetUserDel(UNCServer, UserName)

			If (errCode <> ERROR_SUCCESS) Then
				errMsg = String.Format("NetUserDel failure, Server={0}, User={1}, error={2} ({3})", UNCServer, UserName, NetAPIErrorToString(errCode), errCode.ToString)
				SPIMsgManager.cSPI.SPI_LogEvent(errMsg, EventLogEntryType.Error, 0)
				cSyncCommon.LogEvent(SPICommonLib.SPICommon.EventSeverity.Error, SPICommonLib.SPICommon.EventCategory.Unknown, (String.Format(errMsg)))
				GoTo done
			End If

			If SPIMsgManager.cSPI.cSPILog.LogIsActive Then SPIMsgManager.cSPI.cSPILog.InsertMsg((String.Format("User account {0} deleted from {1}", UserName, UNCServer)), True, True)
			LocalRC = True

		Catch ex As Exception
			SPIMsgManager.SPI_AssertErrAttach(ex, , )
			Throw
		Finally
			SPIMsgManager.cSPI.SPI_RoutinePop(RoutineId)
		End Try

done:
		Return LocalRC

	End Function

	''' <summary>
	''' Maps a NetUserAdd parm_err index to its constant name; unknown indexes and exceptions give
	''' "unknown".
	''' </summary>
	Private Shared Function AddUserParmNumToString(ParmNum As Integer) As String

		Dim LocalRC = "unknown"
		Dim RoutineId As Integer

		Try

			RoutineId = SPIMsgManager.cSPI.SPI_RoutinePush("SPIMigratePro.AddUserParmNumToString", -2)

			Select Case ParmNum

				Case USER_NAME_PARMNUM
					LocalRC = "USER_NAME_PARMNUM"
				Case USER_PASSWORD_PARMNUM
					LocalRC = "USER_PASSWORD_PARMNUM"
				Case USER_PASSWORD_AGE_PARMNUM
					LocalRC = "USER_PASSWORD_AGE_PARMNUM"
				Case USER_PRIV_PARMNUM
					LocalRC = "USER_PRIV_PARMNUM"
				Case USER_HOME_DIR_PARMNUM
					LocalRC = "USER_HOME_DIR_PARMNUM"
				Case USER_COMMENT_PARMNUM
					LocalRC = "USER_COMMENT_PARMNUM"
				Case USER_FLAGS_PARMNUM
					LocalRC = "USER_FLAGS_PARMNUM"
				Case USER_SCRIPT_PATH_PARMNUM
					LocalRC = "USER_SCRIPT_PATH_PARMNUM"
				Case USER_AUTH_FLAGS_PARMNUM
					LocalRC = "USER_AUTH_FLAGS_PARMNUM"
				Case USER_FULL_NAME_PARMNUM
					LocalRC = "USER_FULL_NAME_PARMNUM"
				Case USER_USR_COMMENT_PARMNUM
					LocalRC = "USER_USR_COMMENT_PARMNUM"
				Case USER_PARMS_PARMNUM
					LocalRC = "USER_PARMS_PARMNUM"
				Case USER_WORKSTATIONS_PARMNUM
					LocalRC = "USER_WORKSTATIONS_PARMNUM"
				Case USER_LAST_LOGON_PARMNUM
					LocalRC = "USER_LAST_LOGON_PARMNUM"
				Case USER_LAST_LOGOFF_PARMNUM
					LocalRC = "USER_LAST_LOGOFF_PARMNUM"
				Case USER_ACCT_EXPIRES_PARMNUM
					LocalRC = "USER_ACCT_EXPIRES_PARMNUM"
				Case USER_MAX_STORAGE_PARMNUM
					LocalRC = "USER_MAX_STORAGE_PARMNUM"
				Case USER_UNITS_PER_WEEK_PARMNUM
					LocalRC = "USER_UNITS_PER_WEEK_PARMNUM"
				Case USER_LOGON_HOURS_PARMNUM
					LocalRC = "USER_LOGON_HOURS_PARMNUM"
				Case USER_PAD_PW_COUNT_PARMNUM
					LocalRC = "USER_PAD_PW_COUNT_PARMNUM"
				Case USER_NUM_LOGONS_PARMNUM
					LocalRC = "USER_NUM_LOGONS_PARMNUM"
				Case USER_LOGON_SERVER_PARMNUM
					LocalRC = "USER_LOGON_SERVER_PARMNUM"
				Case USER_COUNTRY_CODE_PARMNUM
					LocalRC = "USER_COUNTRY_CODE_PARMNUM"
				Case USER_CODE_PAGE_PARMNUM
					LocalRC = "USER_CODE_PAGE_PARMNUM"
				Case USER_PRIMARY_GROUP_PARMNUM
					LocalRC = "USER_PRIMARY_GROUP_PARMNUM"
				Case USER_PROFILE
					LocalRC = "USER_PROFILE"
				Case USER_HOME_DIR_DRIVE_PARMNUM
					LocalRC = "USER_HOME_DIR_DRIVE_PARMNUM"
			End Select

		Catch ex As Exception
			Dim errMsg = String.Format("AddUserParmNumToString exception: {0} ", ex.ToString)
			SPIMsgManager.cSPI.SPI_LogEvent(errMsg, EventLogEntryType.Error, 0)
		Finally
			SPIMsgManager.cSPI.SPI_RoutinePop(RoutineId)
		End Try

		Return LocalRC

	End Function

	''' <summary>
	''' Names the common Net API and Win32 codes directly, for example 2118 as NERR_DuplicateShare.
	''' Any other code, such as ERROR_MORE_DATA, is attached to the message manager's error state,
	''' and its description is returned, or ERROR_UNKNOWN when that description is empty. This
	''' changes the current error state as a side effect.
	''' </summary>
	Friend Shared Function NetAPIErrorToString(NetRet As Integer) As String

		Dim LocalRC = "unknown"
		Dim RoutineId As Integer

		Try

			RoutineId = SPIMsgManager.cSPI.SPI_RoutinePush("SPIMigratePro.NetAPIErrorToString", -2)

			Select Case NetRet

				Case ERROR_ACCESS_DENIED
					LocalRC = "ERROR_ACCESSED_DENIED"
				Case ERROR_INVALID_PARAMETER
					LocalRC = "ERROR_INVALID_PARAMETER"
				Case ERROR_INVALID_NAME
					LocalRC = "ERROR_INVALID_NAME"
				Case NERR_NetNotStarted
					LocalRC = "NERR_NetNotStarted"
				Case NERR_RemoteOnly
					LocalRC = "NERR_RemoteOnly"
				Case NERR_ServerNotStarted
					LocalRC = "NERR_ServerNotStarted"
				Case NERR_DuplicateShare
					LocalRC = "NERR_DuplicateShare"
				Case NERR_BufTooSmall
					LocalRC = "NERR_BufTooSmall"
				Case NERR_RemoteErr
					LocalRC = "NERR_RemoteErr"
				Case NERR_WkstaNotStarted
					LocalRC = "NERR_WkstaNotStarted"
				Case NERR_BadTransactConfig
					LocalRC = "NERR_BadTransactConfig"
				Case NERR_UserNotFound
					LocalRC = "NERR_UserNotFound"
				Case NERR_UserExists
					LocalRC = "NERR_UserExists"
				Case NERR_PasswordTooShort
					LocalRC = "NERR_PasswordTooShort"
				Case NERR_NetNameNotFound
					LocalRC = "NERR_NetNameNotFound"
				Case NERR_InvalidComputer
					LocalRC = "NERR_InvalidComputer"
				Case Else
					SPIMsgManager.cSPI.SPI_ErrAttach(0, , , , NetRet)
					If Len(SPIMsgManager.cSPI.SPIErr_Description) = 0 Then
						LocalRC = "ERROR_UNKNOWN"
					Else
						LocalRC = SPIMsgManager.cSPI.SPIErr_Description
					End If
			End Select

		Catch ex As Exception
			Dim errMsg = String.Format("NetAPIErrorToString exception: {0}", ex.ToString)
			SPIMsgManager.cSPI.SPI_LogEvent(errMsg, EventLogEntryType.Error, 0)
			LocalRC = errMsg
		Finally
			SPIMsgManager.cSPI.SPI_RoutinePop(RoutineId)
		End Try

		Return LocalRC

	End Function

	''' <summary>
	''' Translates a security descriptor's SIDs to destination accounts, creating missing accounts
	''' as the agent requests. The result in ptrModSecurityDesc is agent-allocated and belongs to
	''' the caller. Any non-zero value passed in is freed first, so callers must pass zero or an
	''' agent buffer. Flags returns the final transform flags, which callers inspect for
	''' SPI_SID_XF_NOSIDS. Returns False only when account creation fails.
	''' </summary>
	Friend Shared Function TranslateSecurity(DestAgent As SPIAgentItem, DestServer As SPIServerItem,
											 SourceAgent As SPIAgentItem, SourceServer As SPIServerItem,
											 CurrRule As SPIRuleItem, ptrSourceSecurityDesc As IntPtr,
											 ByRef ptrModSecurityDesc As IntPtr, ByRef LenNewDescriptor As Integer,
											 ByRef Flags As SPIAgentItem.SPIAgentSIDTransform_Flags) As Boolean

		' A Static local in a Shared function gives one flag for all calls, so the SID lists of
		' both servers are traced only on the first call in the process.
		Static ST_SecurityTranslated As Boolean
		Dim LocalRC As Boolean
		Dim RoutineId As Integer

		Try
			RoutineId = SPIMsgManager.cSPI.SPI_RoutinePush("SPIMigratePro.TranslateSecurity", -2)

			If ST_SecurityTranslated = False Then

				ST_SecurityTranslated = True

				'List SIDs of both servers when we transform the ACE the first time
				SPIMsgManager.cSPI.cSPILog.InsertMsg("Source Server SID values:", True, True)
				TraceSIDList(SourceServer.SIDsEnum(SourceAgent))

				SPIMsgManager.cSPI.cSPILog.InsertMsg("Destination Server SID values:", True, True)
				TraceSIDList(DestServer.SIDsEnum(DestAgent))

			End If

			Dim ptrNewSids As IntPtr

			' Each pass clears the create request, frees the previous result, rebuilds the
			' translated SID list and transforms the descriptor again. When the agent sets
			' SPI_SID_XF_SYNCREATE, CheckAndCreateAccounts handles one account and the loop
			' repeats so that the new account is used.
			Do

				Flags = Flags And (Not SPIAgentItem.SPIAgentSIDTransform_Flags.SPI_SID_XF_SYNCREATE)

				If ptrModSecurityDesc <> IntPtr.Zero Then
					SPIAgentItem.SPIAgentMemFree(ptrModSecurityDesc)
					ptrModSecurityDesc = IntPtr.Zero
				End If

				LenNewDescriptor = 0

				'Translate the SIDs and determine of something needs to be created
				ptrNewSids = DestServer.TranslatedSIDs(DestAgent, SourceAgent, SourceServer, CurrRule.MigratedUserPrefix, CurrRule.MigratedUserSuffix, CurrRule.MigratedGroupPrefix, CurrRule.MigratedGroupSuffix, Flags)
				TraceSIDList(ptrNewSids)

				'Translate the ACE
				AgentSet.LocalAgent.SPIAgent_SIDTransform(ptrSourceSecurityDesc, ptrNewSids, ptrModSecurityDesc, Flags, LenNewDescriptor)

				If (Flags And SPIAgentItem.SPIAgentSIDTransform_Flags.SPI_SID_XF_SYNCREATE) <> 0 AndAlso CheckAndCreateAccounts(DestAgent, DestServer, SourceAgent, SourceServer, CurrRule, ptrNewSids, Flags) = False Then
					LocalRC = False
					GoTo done
				End If

			Loop While (Flags And SPIAgentItem.SPIAgentSIDTransform_Flags.SPI_SID_XF_SYNCREATE) <> 0

			LocalRC = True

		Catch ex As Exception
			SPIMsgManager.SPI_AssertErrAttach(ex, , )
			Throw
		Finally
			SPIMsgManager.cSPI.SPI_RoutinePop(RoutineId)
		End Try

done:

		Return LocalRC

	End Function

	''' <summary>
	''' Finds the first entry in a translated SID list that needs work and handles only that one.
	''' The buffer is an SPI_ENUM_USER_SIDS header followed by NumEntries SPI_SIDName records, each
	''' with its SID, source name and destination name behind it; StructSize steps to the next
	''' record. A marked user or local group is created, or a group whose members may need accounts
	''' has its members checked, and the method returns so the caller can translate again.
	''' </summary>
	Private Shared Function CheckAndCreateAccounts(DestAgent As SPIAgentItem, DestServer As SPIServerItem, SourceAgent As SPIAgentItem, SourceServer As SPIServerItem, CurrRule As SPIRuleItem, ptrTransSIDs As IntPtr, ByRef Flags As SPIAgentItem.SPIAgentSIDTransform_Flags) As Boolean

		Dim SidProperties As SPIAgentItem.SPI_SIDName
		Dim sid_enum1 As SPIAgentItem.SPI_ENUM_USER_SIDS
		Dim ptrProp As IntPtr
		Dim LocalRC = False
		Dim ContinueOK As Boolean
		Dim RoutineId As Integer

		Try

			RoutineId = SPIMsgManager.cSPI.SPI_RoutinePush("SPIMigratePro.CheckAndCreateAccounts", -2)

			ContinueOK = True
			If SPIMsgManager.cSPI.cSPILog.LogIsActive Then SPIMsgManager.cSPI.cSPILog.InsertMsg(String.Format("DestServer={0}, SourceServer={1}, Flags={2}", DestServer.ServerName, SourceServer.ServerName, Flags.ToString), True, True)
			sid_enum1 = CType(Marshal.PtrToStructure(ptrTransSIDs, GetType(SPIAgentItem.SPI_ENUM_USER_SIDS)), SPIAgentItem.SPI_ENUM_USER_SIDS)

			'Do we need to create an account?
			ptrProp = New IntPtr(ptrTransSIDs.ToInt64() + Marshal.SizeOf(sid_enum1))

			' Example layout: with SIDLength 28 and NameLength 14, the source name begins 28 bytes
			' past the record header and the destination name 42 bytes past it. The lengths are in
			' bytes, so they are halved to get character counts.
			For NdxEnum As Integer = 1 To sid_enum1.NumEntries
				SidProperties = CType(Marshal.PtrToStructure(ptrProp, GetType(SPIAgentItem.SPI_SIDName)), SPIAgentItem.SPI_SIDName)

				'See if we need to create this account
				If (SidProperties.Flags And SPIAgentItem.SPI_SIDName_Flags.SPI_SIDNAME_F_SYNCREATE) <> 0 Then

					'We can only create if we have an account
					If (Flags And SPIAgentItem.SPIAgentSIDTransform_Flags.SPI_SID_XF_NOSYNC) <> 0 Then
						'Do not touch a file or folder if ACLs did not process correctly.
						Flags = Flags Or SPIAgentItem.SPIAgentSIDTransform_Flags.SPI_SID_XF_NOSIDS
						LocalRC = False
						GoTo done
					End If

					If SidProperties.SIDType = SPIAgentItem.SID_NAME_USE.SidTypeUser Then
						'We need to create a user and assign the user to the users local groups on the source server
						'Get the source and destination user account names
						Dim SourceAcctName = Marshal.PtrToStringUni(New IntPtr(ptrProp.ToInt64() + Marshal.SizeOf(SidProperties) + SidProperties.SIDLength), SidProperties.NameLength \ 2).Trim(ChrW(0))
						Dim NewAcctName = Marshal.PtrToStringUni(New IntPtr(ptrProp.ToInt64() + Marshal.SizeOf(SidProperties) + SidProperties.SIDLength + SidProperties.NameLength), SidProperties.DestNameLength \ 2).Trim(ChrW(0))

						If SPIMsgManager.cSPI.cSPILog.LogIsActive Then SPIMsgManager.cSPI.cSPILog.InsertMsg(String.Format("Creating User for SIDType={0}, Flags={1}, SourceAcctName={2}, NewAcctName={3}", SidProperties.SIDType.ToString, SidProperties.Flags.ToString, SourceAcctName, NewAcctName), True, True)
						If Not (CreateUser(SourceServer, DestServer, CurrRule, NewAcctName, SourceAcctName, ptrTransSIDs, Flags)) Then
							LocalRC = False
							GoTo done
						End If
						' Both SID lists are dropped so the next translation sees the new account.
						SourceServer.ClearSIDsEnum()
						DestServer.ClearSIDsEnum()
						Exit For

					ElseIf (SidProperties.Flags And SPIAgentItem.SPI_SIDName_Flags.SPI_SIDNAME_F_LOCAL_GROUP) <> 0 Then
						Dim SourceGroupName = Marshal.PtrToStringUni(New IntPtr(ptrProp.ToInt64() + Marshal.SizeOf(SidProperties) + SidProperties.SIDLength), SidProperties.NameLength \ 2).Trim(ChrW(0))
						Dim DestGroupName = Marshal.PtrToStringUni(New IntPtr(ptrProp.ToInt64() + Marshal.SizeOf(SidProperties) + SidProperties.SIDLength + SidProperties.NameLength), SidProperties.DestNameLength \ 2).Trim(ChrW(0))

						If SPIMsgManager.cSPI.cSPILog.LogIsActive Then SPIMsgManager.cSPI.cSPILog.InsertMsg(String.Format("Creating group for SIDType={0}, Flags={1}, SourceGroupName={2}, DestGroupName={3}", SidProperties.SIDType.ToString, SidProperties.Flags.ToString, SourceGroupName, DestGroupName), True, True)

						If CreateLocalGroup(SourceServer, SourceAgent, DestServer, DestAgent, CurrRule, DestGroupName, SourceGroupName, Flags) = False Then
							LocalRC = False
							GoTo done
						End If
						SourceServer.ClearSIDsEnum()
						DestServer.ClearSIDsEnum()

						'At this point we need to see if the source group has other groups in it, if so we should make sure they
						'are created on the destination
						If CheckLocalGroupMembers(DestAgent, DestServer, SourceAgent, SourceServer, CurrRule, SourceGroupName, DestGroupName, True, Flags) = False Then
							LocalRC = False
							GoTo done
						End If
						SourceServer.ClearSIDsEnum()
						DestServer.ClearSIDsEnum()
						Exit For

					Else
						' An entry needing creation that is neither a user nor a local group stops
						' the run with an exception.
						Throw New ApplicationException("Global group creation is not supported. ")
					End If

				ElseIf (SidProperties.Flags And SPIAgentItem.SPI_SIDName_Flags.SPI_SIDNAME_F_GROUP_ALLOWS_SYNCREATE) <> 0 Then

					' Only rules that synchronize shares, folders or files, or merge them, check
					' the group's members. Either way the group is then marked processed in the
					' translated list and, at the offset past both names, in the destination list,
					' so later accounts do not repeat it.
					If (CurrRule.Flags2 And (SPICommon.SyncRuleFlags2.SynchronizeShares Or
											  SPICommon.SyncRuleFlags2.SynchronizeFolders Or
											  SPICommon.SyncRuleFlags2.SynchronizeFiles Or
											  SPICommon.SyncRuleFlags2.MergeFilesAndFolders)) <> 0 Then
						Dim SourceGroupName = Marshal.PtrToStringUni(New IntPtr(ptrProp.ToInt64() + Marshal.SizeOf(SidProperties) + SidProperties.SIDLength), SidProperties.NameLength \ 2).Trim(ChrW(0))
						Dim DestGroupName = Marshal.PtrToStringUni(New IntPtr(ptrProp.ToInt64() + Marshal.SizeOf(SidProperties) + SidProperties.SIDLength + SidProperties.NameLength), SidProperties.DestNameLength \ 2).Trim(ChrW(0))

						' Flags is saved and restored so member checking does not change the
						' caller's transform flags.
						Dim tmpFlags = Flags

						If SPIMsgManager.cSPI.cSPILog.LogIsActive Then SPIMsgManager.cSPI.cSPILog.InsertMsg(String.Format("Checking group members for SIDType={0}, Flags={1}, SourceGroupName={2}, DestGroupName={3}", SidProperties.SIDType.ToString, SidProperties.Flags.ToString, SourceGroupName, DestGroupName), True, True)

						If CheckLocalGroupMembers(DestAgent, DestServer, SourceAgent, SourceServer, CurrRule, SourceGroupName, DestGroupName, True, Flags) = False Then
							LocalRC = False
							GoTo done
						End If

						Flags = tmpFlags

						'Prevent duplicate group processing when migrating multiple accounts
						SourceAgent.SPIAgent_MarkGroupSidEnumProcessed(New IntPtr(ptrProp.ToInt64() + Marshal.SizeOf(SidProperties)), ptrTransSIDs)

						'Mark the destination group as processed also
						If Not (DestServer.SIDsEnum(DestAgent) = IntPtr.Zero) Then
							SourceAgent.SPIAgent_MarkGroupSidEnumProcessed(New IntPtr(ptrProp.ToInt64() + Marshal.SizeOf(SidProperties) + SidProperties.SIDLength + SidProperties.NameLength + SidProperties.DestNameLength),
																		   DestServer.SIDsEnum(DestAgent))

						End If
					Else
						SourceAgent.SPIAgent_MarkGroupSidEnumProcessed(New IntPtr(ptrProp.ToInt64() + Marshal.SizeOf(SidProperties)), ptrTransSIDs)
						If DestServer.SIDsEnum(DestAgent) <> IntPtr.Zero Then SourceAgent.SPIAgent_MarkGroupSidEnumProcessed(New IntPtr(ptrProp.ToInt64() + Marshal.SizeOf(SidProperties) + SidProperties.SIDLength + SidProperties.NameLength + SidProperties.DestNameLength), DestServer.SIDsEnum(DestAgent))
					End If
					Exit For
				End If

				' Advances by the record's full size, including its SID and names.
				ptrProp = IntPtr.Add(ptrProp, SidProperties.StructSize)

			Next

			LocalRC = True

		Catch ex As Exception
			SPIMsgManager.SPI_AssertErrAttach(ex, , )
			Throw
		Finally

			SPIMsgManager.cSPI.SPI_RoutinePop(RoutineId)

		End Try

done:
		Return LocalRC

	End Function

	''' <summary>
	''' Writes a translated SID list to the trace log, one line per record with its type, flags and
	''' names. Does nothing unless logging is active. Exceptions are reported but not rethrown, so
	''' tracing cannot fail a migration.
	''' </summary>
	Private Shared Sub TraceSIDList(ptrSIDs As IntPtr)

		If SPIMsgManager.cSPI.cSPILog.LogIsActive = False Then Exit Sub

		Dim RoutineId As Integer

		Try

			RoutineId = SPIMsgManager.cSPI.SPI_RoutinePush("SPIMigratePro.TraceSIDList", -2)

			Dim sid_enum1 = CType(Marshal.PtrToStructure(ptrSIDs, GetType(SPIAgentItem.SPI_ENUM_USER_SIDS)), SPIAgentItem.SPI_ENUM_USER_SIDS)

			SPIMsgManager.cSPI.cSPILog.InsertMsg(String.Format("SPI_ENUM_USER_SIDS ServerName={0}, ptrSIDs={1:x}, BufSize={2:n0}, SendSize={3:n0}" & vbCrLf & "NumEntries={4:n0}, NextIndex={5:n0}, Flags={6}", sid_enum1.ServerName, ptrSIDs.ToInt64(), sid_enum1.BufSize, sid_enum1.SendSize, sid_enum1.NumEntries, sid_enum1.NextIndex, sid_enum1.Flags.ToString), True, True)

			Dim ptrProp = New IntPtr(ptrSIDs.ToInt64() + Marshal.SizeOf(sid_enum1))

			For NdxEnum As Integer = 1 To sid_enum1.NumEntries

				Dim sidProperties = CType(Marshal.PtrToStructure(ptrProp, GetType(SPIAgentItem.SPI_SIDName)), SPIAgentItem.SPI_SIDName)
				Dim SourceAcctName = Marshal.PtrToStringUni(New IntPtr(ptrProp.ToInt64() + Marshal.SizeOf(sidProperties) + sidProperties.SIDLength), sidProperties.NameLength \ 2).Trim(ChrW(0))

				Dim DestAcctName As String = ""

				' Destination names are read only for users and groups with a non-zero destination
				' length.
				Select Case sidProperties.SIDType
					Case SPIAgentItem.SID_NAME_USE.SidTypeUser, SPIAgentItem.SID_NAME_USE.SidTypeGroup
						If sidProperties.DestNameLength > 0 Then
							DestAcctName = Marshal.PtrToStringUni(New IntPtr(ptrProp.ToInt64() + Marshal.SizeOf(sidProperties) + sidProperties.SIDLength + sidProperties.NameLength), sidProperties.DestNameLength \ 2).Trim(ChrW(0))
						End If
				End Select

				SPIMsgManager.cSPI.cSPILog.InsertMsg(String.Format("SIDType={0}, Flags={1}, SourceName={2}, DestName={3}", sidProperties.SIDType.ToString, sidProperties.Flags.ToString, SourceAcctName, DestAcctName), True, True)

				ptrProp = IntPtr.Add(ptrProp, sidProperties.StructSize)

			Next

		Catch ex As Exception
			SPIMsgManager.SPI_AssertErrAttach(ex, , )
		Finally
			SPIMsgManager.cSPI.SPI_RoutinePop(RoutineId)
		End Try

	End Sub

#End Region

End Class
End Namespace
