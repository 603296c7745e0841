' The name of the ValidateDB option bit that the log viewer (026) passes.
Partial Public Class MELRADEXSyncUtil
    ''' <summary>Bits of ValidateDB's Options.</summary>
    Public Enum SetPasswordOptions As Integer
        ''' <summary>Bit 4: the form that ValidateDB shows opens an existing database (and asks for its login).</summary>
        DisplayForCurrentPassword = 4
    End Enum
End Class
