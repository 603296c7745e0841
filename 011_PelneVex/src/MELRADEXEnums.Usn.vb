' Added by the runtime helper (issue 9): the change-journal reasons that 028 SyncQMgrLib names,
' with the values of Windows' USN_REASON_* flags.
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
  End Enum
End Class
End Namespace
