''' <summary>
''' The public key tokens that MELRADEX_MsgToken compares with, one per place that checks. The
''' tokens of the signed build are not in the repo; no value here matches any key.
''' </summary>
Public Enum TokenIds As Long
    MELRADEXCommonCreate_2
End Enum

''' <summary>Message numbers of MELRADEX_Msg; each name ends in its number.</summary>
Public Enum eMsgID
    MELRADEX_Directory_NotFound_3335_msg = 3335
    MELRADEX_Error_3676_msg = 3676
    MELRADEX_InternalEAppErrorOccurred_3955_msg = 3955
    MELRADEX_ServerKeyPath_4069_comment = 4069
    MELRADEX_FileLocked_4104_msg = 4104
End Enum
