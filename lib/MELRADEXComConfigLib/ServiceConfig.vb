Imports PelneVex

''' <summary>
''' One connection (an AgentConfigs row): how a service is reached.
''' </summary>
Public Class ConnectionConfig

    ''' <summary>The protection used where a connection leaves its EncryptionType at None.</summary>
    Public Shared Property DefaultEncryptionType As EncryptionTypes = EncryptionTypes.ECDHEAndRSA
    ''' <summary>The protection written into a new configuration's connections.</summary>
    Public Shared Property DefaultConfigEncryptionType As EncryptionTypes = EncryptionTypes.None

    Protected ReadOnly m_Row As DBAgentConfig.AgentConfigsRow
    Protected ReadOnly m_ComputerName As String

    Friend Sub New(Row As DBAgentConfig.AgentConfigsRow, ComputerName As String)
        m_Row = Row
        m_ComputerName = ComputerName
    End Sub

    Public ReadOnly Property AgentConfigId As Guid
        Get
            Return m_Row.AgentConfigId
        End Get
    End Property
    Public Property BindingType As BindingTypes
        Get
            Return CType(m_Row.BindingType, BindingTypes)
        End Get
        Set(value As BindingTypes)
            m_Row.BindingType = value
        End Set
    End Property
    Public Property EncryptionType As EncryptionTypes
        Get
            Return CType(m_Row.EncryptionType, EncryptionTypes)
        End Get
        Set(value As EncryptionTypes)
            m_Row.EncryptionType = value
        End Set
    End Property
    ''' <summary>The name or address the service listens on; empty means the computer's name.</summary>
    Public Property AccessName As String
        Get
            Return m_Row.AccessName
        End Get
        Set(value As String)
            m_Row.AccessName = value
        End Set
    End Property
    Public Property PortNumber As Integer
        Get
            Return m_Row.PortNumber
        End Get
        Set(value As Integer)
            m_Row.PortNumber = value
        End Set
    End Property
    Public Property TimeoutSeconds As Integer
        Get
            Return m_Row.TimeoutSeconds
        End Get
        Set(value As Integer)
            m_Row.TimeoutSeconds = value
        End Set
    End Property
    ''' <summary>The share of the network (a fraction, 1 = all) that copies over this connection may use.</summary>
    Public ReadOnly Property LimitPercentOfNet As Double
        Get
            Return m_Row.LimitPercentOfNet
        End Get
    End Property
    Public Property AgentConfigFlags As General.Flags32
        Get
            Return CType(m_Row.Flags, General.Flags32)
        End Get
        Set(value As General.Flags32)
            m_Row.Flags = value
        End Set
    End Property

    Public ReadOnly Property AccessNameResolved As String
        Get
            If Len(m_Row.AccessName) > 0 Then Return m_Row.AccessName
            Return m_ComputerName
        End Get
    End Property
    Public ReadOnly Property PortResolved As Integer
        Get
            If m_Row.PortNumber <> 0 Then Return m_Row.PortNumber
            Return MELRADEXComConfig.DefaultPort(BindingType)
        End Get
    End Property
    Public ReadOnly Property EncryptionTypeResolved As EncryptionTypes
        Get
            If EncryptionType = EncryptionTypes.None Then Return DefaultEncryptionType
            Return EncryptionType
        End Get
    End Property
    Public ReadOnly Property BindingTypeShortName As String
        Get
            Return MELRADEXComConfig.UriScheme(BindingType)
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return String.Format("AccessName={0}, BindingType={1}, Port={2}, EncryptionType={3}, TimeoutSeconds={4}, Flags={5}",
                             AccessNameResolved, BindingType, PortResolved, EncryptionTypeResolved, TimeoutSeconds, AgentConfigFlags)
    End Function
End Class

''' <summary>
''' A connection as an address: the base addresses that a host listens on or a client opens
''' its channels to (service name and encryption type are appended to them).
''' </summary>
Public Class OutboundConnection
    Inherits ConnectionConfig

    Friend Sub New(Row As DBAgentConfig.AgentConfigsRow, ComputerName As String)
        MyBase.New(Row, ComputerName)
    End Sub

    Public ReadOnly Property BaseAddrList As List(Of Uri)
        Get
            Dim Host As String = AccessNameResolved
            If BindingType = BindingTypes.WcfIPCDuplex Then Host = "localhost"
            Return New List(Of Uri) From {New Uri(String.Format("{0}://{1}:{2}/", BindingTypeShortName, Host, PortResolved))}
        End Get
    End Property
End Class

''' <summary>
''' The configuration of one computer's services (a ServiceConfigs row and its AgentConfigs rows).
''' </summary>
Public Class ServiceConfig

    Protected ReadOnly m_Row As DBAgentConfig.ServiceConfigsRow

    Friend Sub New(Row As DBAgentConfig.ServiceConfigsRow)
        m_Row = Row
    End Sub

    Public ReadOnly Property ServiceConfigId As Guid
        Get
            Return m_Row.ServiceConfigId
        End Get
    End Property
    Public ReadOnly Property ComputerName As String
        Get
            Return m_Row.ComputerName
        End Get
    End Property
    Public Property Flags As Integer
        Get
            Return m_Row.Flags
        End Get
        Set(value As Integer)
            m_Row.Flags = value
        End Set
    End Property
    ''' <summary>The status monitor's (021) names: Flags, the upper-case name, the scheduler bit of Flags.</summary>
    Public ReadOnly Property ConfigFlags As Integer
        Get
            Return Flags
        End Get
    End Property
    Public ReadOnly Property ComputerNameUpper As String
        Get
            Return ComputerName.ToUpperInvariant
        End Get
    End Property
    Public ReadOnly Property HasScheduler As Boolean
        Get
            Return (Flags And PelneVex.MFTEnums.AgentConfig_Flags.HasScheduler) <> 0
        End Get
    End Property
    Public Property ServiceConfigsFlags As Integer
        Get
            Return m_Row.ServiceConfigsFlags
        End Get
        Set(value As Integer)
            m_Row.ServiceConfigsFlags = value
        End Set
    End Property
    Public Property TracePath As String
        Get
            Return m_Row.TracePath
        End Get
        Set(value As String)
            m_Row.TracePath = value
        End Set
    End Property
    ''' <summary>The computer's limits that its file-IO service applies (016 RefreshAgentConfig): copies at once, disk busy percent, share of the network.</summary>
    Public ReadOnly Property MaxFileCopies As Integer
        Get
            Return m_Row.MaxFileCopies
        End Get
    End Property
    Public ReadOnly Property MaxDiskBusy As Short
        Get
            Return m_Row.MaxDiskBusy
        End Get
    End Property
    Public ReadOnly Property SystemLimitPercentOfNet As Double
        Get
            Return m_Row.SystemLimitPercentOfNet
        End Get
    End Property

    Private Property FlagSet(Flag As MFTEnums.Server_ServiceConfigsFlags) As Boolean
        Get
            Return (m_Row.ServiceConfigsFlags And Flag) <> 0
        End Get
        Set(value As Boolean)
            If value Then
                m_Row.ServiceConfigsFlags = m_Row.ServiceConfigsFlags Or Flag
            Else
                m_Row.ServiceConfigsFlags = m_Row.ServiceConfigsFlags And Not Flag
            End If
        End Set
    End Property
    Public Property TraceIO As Boolean
        Get
            Return FlagSet(MFTEnums.Server_ServiceConfigsFlags.TraceIO)
        End Get
        Set(value As Boolean)
            FlagSet(MFTEnums.Server_ServiceConfigsFlags.TraceIO) = value
        End Set
    End Property
    Public Property TraceJournal As Boolean
        Get
            Return FlagSet(MFTEnums.Server_ServiceConfigsFlags.TraceJournal)
        End Get
        Set(value As Boolean)
            FlagSet(MFTEnums.Server_ServiceConfigsFlags.TraceJournal) = value
        End Set
    End Property
    Public Property TraceStatus As Boolean
        Get
            Return FlagSet(MFTEnums.Server_ServiceConfigsFlags.TraceStatus)
        End Get
        Set(value As Boolean)
            FlagSet(MFTEnums.Server_ServiceConfigsFlags.TraceStatus) = value
        End Set
    End Property
    Public Property TraceDriver As Boolean
        Get
            Return FlagSet(MFTEnums.Server_ServiceConfigsFlags.TraceDriver)
        End Get
        Set(value As Boolean)
            FlagSet(MFTEnums.Server_ServiceConfigsFlags.TraceDriver) = value
        End Set
    End Property
    Public Property TraceClientJob As Boolean
        Get
            Return FlagSet(MFTEnums.Server_ServiceConfigsFlags.TraceClientJob)
        End Get
        Set(value As Boolean)
            FlagSet(MFTEnums.Server_ServiceConfigsFlags.TraceClientJob) = value
        End Set
    End Property
    Public Property TraceClientIO As Boolean
        Get
            Return FlagSet(MFTEnums.Server_ServiceConfigsFlags.TraceClientIO)
        End Get
        Set(value As Boolean)
            FlagSet(MFTEnums.Server_ServiceConfigsFlags.TraceClientIO) = value
        End Set
    End Property
    Public Property TraceClientJournal As Boolean
        Get
            Return FlagSet(MFTEnums.Server_ServiceConfigsFlags.TraceClientJournal)
        End Get
        Set(value As Boolean)
            FlagSet(MFTEnums.Server_ServiceConfigsFlags.TraceClientJournal) = value
        End Set
    End Property
    Public Property TraceClientWrap As Boolean
        Get
            Return FlagSet(MFTEnums.Server_ServiceConfigsFlags.TraceClientWrap)
        End Get
        Set(value As Boolean)
            FlagSet(MFTEnums.Server_ServiceConfigsFlags.TraceClientWrap) = value
        End Set
    End Property
    Public Property TraceTrayApp As Boolean
        Get
            Return FlagSet(MFTEnums.Server_ServiceConfigsFlags.TraceTrayApp)
        End Get
        Set(value As Boolean)
            FlagSet(MFTEnums.Server_ServiceConfigsFlags.TraceTrayApp) = value
        End Set
    End Property
    Public ReadOnly Property ClientCreatesConnection As Boolean
        Get
            Return FlagSet(MFTEnums.Server_ServiceConfigsFlags.ClientCreatesConnection)
        End Get
    End Property

    ''' <summary>The connections this computer's services listen on.</summary>
    Public ReadOnly Property ListenPorts As List(Of OutboundConnection)
        Get
            Return (From a In m_Row.GetAgentConfigsRows Where (a.BindingType And BindingTypes.Outbound) = 0
                    Select New OutboundConnection(a, m_Row.ComputerName)).ToList
        End Get
    End Property

End Class

Public Class ComputerConfig
    Inherits ServiceConfig

    Friend Sub New(Row As DBAgentConfig.ServiceConfigsRow)
        MyBase.New(Row)
    End Sub

    ''' <summary>
    ''' The host's base addresses: the first listening address of each scheme (a host takes one
    ''' base address per scheme). The endpoints themselves are added with full addresses.
    ''' </summary>
    Public Function BaseAddresses(ServiceName As String, DebugMode As Boolean) As Uri()
        Dim Result As New List(Of Uri)
        For Each Port As OutboundConnection In ListenPorts
            For Each Address As Uri In Port.BaseAddrList
                If Not Result.Any(Function(u) u.Scheme = Address.Scheme) Then Result.Add(New Uri(Address, ServiceName))
            Next
        Next
        Return Result.ToArray
    End Function
End Class
