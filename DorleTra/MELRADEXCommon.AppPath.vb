' A field of MELRADEXCommon that its other files use.
Partial Public Class MELRADEXCommon

    ''' <summary>The program's folder, cached by MELRADEX_GetAppPath.</summary>
    Private m_AppPath As String

End Class
