' Added by the file-IO task helper (issue 14): the Windows error numbers under the names that 016's
' FileTask.11 compares a path's error with (the numbers the names carry, the Windows SDK's values).
Partial Public Class MELRADEXException
    Public Enum MELRADEXErrNumbers As Integer
        FileNotFound = 2            ' ERROR_FILE_NOT_FOUND
        PathNotFound = 3            ' ERROR_PATH_NOT_FOUND
        AccessDenied = 5            ' ERROR_ACCESS_DENIED
        Err_21_DeviceNotReady = 21
        Err_53_NetworkPathNotFound = 53
        Err_64_NetPathNameNotFound = 64
        Err_1314_LogonTimeRestricted = 1314
        Err_1816_NotEnoughQuota = 1816
    End Enum
End Class
