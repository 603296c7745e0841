' Data of the file-IO service's connection and progress calls (016/017 FileIOService).

''' <summary>What a client and the file-IO service exchange on ConnectToService.</summary>
<DataContract()> Partial Public Class FileIOConnectData
    <DataMember()> Public ViaServiceBus As Boolean
End Class

''' <summary>The state of a connection between file-IO services.</summary>
<DataContract()> Partial Public Class ConnectionStatus
    Public Function Clone() As ConnectionStatus
        Return DeepCopy(Me)
    End Function
End Class

''' <summary>A request for the progress of running copies.</summary>
<DataContract()> Public Class CopyProgressRequest
    <DataMember()> Public ViaServiceBus As Boolean
End Class

