' The worker's (009) name of FindServer.
Partial Public Class MELRADEXServerSet
    Public Function FindServerByName(ByVal ServerName As String) As MELRADEXServerItem
        Return FindServer(ServerName)
    End Function
End Class
