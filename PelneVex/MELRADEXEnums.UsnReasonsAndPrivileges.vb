' The change-journal reasons that 028 SyncQMgrLib names,
' with the values of Windows' USN_REASON_* flags, and the token privileges a server item (019)
' keeps and the file-IO service (016) enables.
Namespace Global.PelneVex
Partial Public Class MELRADEXEnums
  <Flags> Public Enum USN_ReasonCodes As Integer
    FileCreate = &H100
    USN_ReasonSecurityChange = &H800
    RenameOldName = &H1000
    RenameNewName = &H2000
    BasicInfoChange = &H8000
    Close = &H80000000
    USN_ReasonClose = Close
    ' 009's names (the worker)
    SecurityChange = USN_ReasonSecurityChange
    USN_REASON_BASIC_INFO_CHANGE = BasicInfoChange
    USN_REASON_FILE_CREATE = FileCreate
    USN_REASON_FILE_DELETE = &H200
    USN_REASON_RENAME_NEW_NAME = RenameNewName
    USN_REASON_RENAME_OLD_NAME = RenameOldName
  End Enum

  <Flags> Public Enum TokenPrivileges As Integer
    None = 0
    SE_BACKUP_PRIVILEGE = &H1
    SE_RESTORE_PRIVILEGE = &H2
    SE_SECURITY_PRIVILEGE = &H4
    SE_TAKE_OWNERSHIP_PRIVILEGE = &H8
    SE_CHANGE_NOTIFY_PRIVILEGE = &H10
    ' 009's names (the worker)
    ACLChange = SE_RESTORE_PRIVILEGE
    Backup = SE_BACKUP_PRIVILEGE
    OpenStream = SE_BACKUP_PRIVILEGE
  End Enum
End Class
End Namespace
