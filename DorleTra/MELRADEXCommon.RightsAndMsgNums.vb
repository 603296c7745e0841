' Members of the common class that 027 SyncObjSecurityLib (and the worker, 009) names: the rights
' of a security row and message numbers.
Partial Public Class MELRADEXCommon
    ''' <summary>Every right a security row can grant: enable, read, write, full control and both overrides,
    ''' and the rights a running job's commands ask for (browse, cancel).</summary>
    Public Const SPI_CONST_ENABLE_ALL_RIGHTS As Integer = PelneVex.MELRADEXEnums.PermissionGrantedFlags.Enable Or
        PelneVex.MELRADEXEnums.PermissionGrantedFlags.Read Or PelneVex.MELRADEXEnums.PermissionGrantedFlags.Write Or
        PelneVex.MELRADEXEnums.PermissionGrantedFlags.FullControl Or PelneVex.MELRADEXEnums.PermissionGrantedFlags.OverrideAdd Or
        PelneVex.MELRADEXEnums.PermissionGrantedFlags.OverrideDelete Or
        PelneVex.MELRADEXEnums.PermissionGrantedFlags.eCanBrowseFolders Or PelneVex.MELRADEXEnums.PermissionGrantedFlags.eCanCancelSyncsB

    ''' <summary>
    ''' Message numbers 027 names; their texts are not among the message resources of the first
    ''' commit, so MELRADEX_Msg answers them with its undefined-message text.
    ''' </summary>
    Public Enum MsgNums As Integer
        DeskTopFolderRowNotFound = 90001
        DisplayInvalidSecurityRecord = 90002
        ' 009's names (the worker)
        eFileNotAvailable = 90003
    End Enum
End Class
