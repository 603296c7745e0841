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
