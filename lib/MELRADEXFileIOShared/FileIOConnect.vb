' Data of the file-IO service's connection and progress calls (016/017 FileIOService).

''' <summary>What a client and the file-IO service exchange on ConnectToService.</summary>
<DataContract()> Public Class FileIOConnectData
    <Flags()> Public Enum ConnectFlags
        None = 0
        MinimumProductVersionError = &H1
        CanUseCredential = &H2
        ClientDropCallbacks = &H4
    End Enum

    <DataMember()> Public Flags As ConnectFlags
    <DataMember()> Public ComputerName As String
    <DataMember()> Public JobKey As Guid
    <DataMember()> Public ProductId As DorleTra.MELRADEXCommon.ProductIds
    <DataMember()> Public ProgramId As DorleTra.MELRADEXCommon.MELRADEXProgramIds
    <DataMember()> Public VersionString As String
    <DataMember()> Public VersionInt As Integer
    <DataMember()> Public PublicCert As String
    <DataMember()> Public ExData As DorleTra.MELRADEXExceptionData
    <DataMember()> Public ViaServiceBus As Boolean
End Class

''' <summary>The state of a connection between file-IO services.</summary>
<DataContract()> Public Class ConnectionStatus
    Public Enum ConnectionStatuses
        None = 0
        TestConnection
    End Enum

    <DataMember()> Public RequestId As Guid
    <DataMember()> Public ConnectionStatus As ConnectionStatuses
    <DataMember()> Public ClientMachineName As String
    <DataMember()> Public DestMachineName As String
    <DataMember()> Public ViaMachineName As String
    <DataMember()> Public exData As DorleTra.MELRADEXExceptionData

    Public Function Clone() As ConnectionStatus
        Return DeepCopy(Me)
    End Function
End Class

''' <summary>A request for the progress of running copies.</summary>
<DataContract()> Public Class CopyProgressRequest
    <DataMember()> Public ViaServiceBus As Boolean
    ''' <summary>The job whose copies are asked for (Guid.Empty: all of the service's).</summary>
    <DataMember()> Public JobId As Guid
End Class


''' <summary>The file-IO service's answer to GetServiceStatus.</summary>
<DataContract()> Public Class IOServiceStatus
    <Flags()> Public Enum SystemFeatures
        None = 0
        LockingDriver = &H1
        OutOfCopySlots = &H2
    End Enum

    <DataMember()> Public SystemFeatureFlags As SystemFeatures
    <DataMember()> Public ServiceVersion As Integer
    <DataMember()> Public ServiceRelease As Integer
    <DataMember()> Public ServiceVersionString As String
    <DataMember()> Public OSVersionString As String
    <DataMember()> Public ServiceStartTime As DateTime
    <DataMember()> Public CurrentUTCTime As DateTime
    <DataMember()> Public DBDateZero As DateTime
    <DataMember()> Public TimeZoneUtcOffset As Integer
    <DataMember()> Public RDCVersion As Integer
    <DataMember()> Public MinimumRDCVersion As Integer
    <DataMember()> Public StatusMessage As String
    <DataMember()> Public ConnectionsLatency As Dictionary(Of String, Single)
End Class
