' Added for the licence library (025) and the WPF windows: members of SyncCommon that they call.
Partial Public Class SyncCommon
    ''' <summary>The product's web help, which the programs open at a topic.</summary>
    Private Const HelpSite As String = "http://www.bravador.example/suresync/HelpFile_v7/"

    ''' <summary>Opens the help at the topic numbered TopicId.</summary>
    Public Sub DisplayHelpTopic(ByVal TopicId As String)
        Process.Start(New ProcessStartInfo(HelpSite & "#" & TopicId))
    End Sub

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
