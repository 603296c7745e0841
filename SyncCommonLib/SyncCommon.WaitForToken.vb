' WaitForToken, which the licence library (025) and the WPF windows call.
Partial Public Class SyncCommon
    ''' <summary>
    ''' Waits, at most 30 seconds, until the database reads the control number "Token" at DBToken
    ''' or later, so that what was written before the token was issued can be read. 0 is no token.
    ''' </summary>
    Public Sub WaitForToken(ByVal DBToken As Integer)
        If DBToken = 0 Then Exit Sub
        Dim GiveUpAt As Date = Date.UtcNow.AddSeconds(30)
        Do While cSyncDBAccess.ControlValueGet("Token", 0) < DBToken AndAlso Date.UtcNow < GiveUpAt
            Threading.Thread.Sleep(100)
        Loop
    End Sub
End Class
