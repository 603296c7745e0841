' The binding, encryption and flag values that the configuration and the service hosts
' (002's StartService, the ComServiceSet's channels) name.

''' <summary>
''' How a service is reached. The numbers are those stored in the AgentConfigs table's
''' BindingType column (2 is the TCP binding, as the database utility writes it).
''' </summary>
Public Enum BindingTypes As Integer
    WcfIPCDuplex = 1
    WcfNetTcp = 2
    WcfBasicHttpS = 4
    WcfHttp = 7
    WcfUdp = 15
    ' Direction bits of an agent configuration: a listening (inbound) agent or one that makes
    ' the outbound connections of a route.
    Inbound = &H10000
    Outbound = &H20000
    ' 019's names: the TCP binding, an FTP agent configuration and a listening configuration.
    TCP = WcfNetTcp
    FTP = 16
    Listen = Inbound
End Enum

''' <summary>
''' Message protection of a connection. None means "not chosen": the host and the client then
''' use ConnectionConfig.DefaultEncryptionType. Both is the plain channel without message
''' security (used for UDP and IPC); ECDHEAndRSA protects messages with the server certificate.
''' </summary>
Public Enum EncryptionTypes As Integer
    None = 0
    Both = 1
    ECDHEAndRSA = 2
End Enum

Public Class General
    ''' <summary>
    ''' Bits of ServiceConfigsFlags (the Trace*Startup values, above the bits that
    ''' MFTEnums.Server_ServiceConfigsFlags uses) and of an agent configuration's Flags
    ''' (AgentActive, above the bits of MFTEnums.AgentConfig_Flags).
    ''' </summary>
    <Flags> Public Enum Flags32 As Integer
        None = 0
        AgentActive = 256
        TraceIOAgentStartup = &H8000000
        TraceStatusStartup = &H10000000
        TraceJournalStartup = &H20000000
        TraceHubStartup = &H40000000
        TraceHubStartupLimit = &H80000000
    End Enum
End Class

''' <summary>Flags of a ServiceConfigs row (a computer in the configuration).</summary>
<Flags> Public Enum ServerFlags As Integer
    None = 0
    ''' <summary>The computer is a source of routed connections.</summary>
    Source = &H1000000
    ''' <summary>The computer's configuration was approved in its own database (not valid in a copy).</summary>
    ApprovalValid = &H2000000
End Enum

''' <summary>Flags of an AgentConfigs row (a connection) beyond MFTEnums.AgentConfig_Flags.</summary>
<Flags> Public Enum AgentConfigFlags As Integer
    None = 0
    ''' <summary>Other computers may route their connections through this one.</summary>
    Routable = &H1000
    ''' <summary>The connection was copied in to configure a route.</summary>
    RoutingConfiged = &H2000
End Enum

Public Class MELRADEXComServicesEnums
    ''' <summary>The status service's bits of ServiceConfigsFlags (as MFTEnums.Server_ServiceConfigsFlags).</summary>
    <Flags> Public Enum ComConfigServiceConfigsFlags As Integer
        None = 0
        TraceStatus = 16
        ''' <summary>A limited (wrapping) trace: the TraceStatusWrap bit.</summary>
        TraceLite = 32
    End Enum
End Class
