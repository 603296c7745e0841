''' <summary>
''' Holds one connection record between agents, with plain properties for identifiers, throughput
''' limits, latency, priority and timeout, storing whatever is assigned without checks or
''' cross-field rules.
''' </summary>
Public Class AgentConnection

    Private _AccessName As String

    Public Property AccessName() As String
        Get
            Return _AccessName
        End Get
        Set
            _AccessName = Value
        End Set
    End Property

    ''' <summary>
    ''' Kept as a String, the same type as AgentConfig.AgentConfigId; there is no object reference
    ''' here, so matching a connection to its configuration is up to the calling code.
    ''' </summary>
    Private _AgentConfigId As String

    Public Property AgentConfigId() As String
        Get
            Return _AgentConfigId
        End Get
        Set
            _AgentConfigId = Value
        End Set
    End Property

    ''' <summary>
    ''' As a Date value type this never holds Nothing; a new instance returns Date's default until
    ''' assigned.
    ''' </summary>
    Private _AlterDate As Date

    Public Property AlterDate() As Date
        Get
            Return _AlterDate
        End Get
        Set
            _AlterDate = Value
        End Set
    End Property

    Private _AlterUser As String

    Public Property AlterUser() As String
        Get
            Return _AlterUser
        End Get
        Set
            _AlterUser = Value
        End Set
    End Property

    ''' <summary>
    ''' BestBytesPerMS, Latency, LimitBytesPerMS and LimitPercentOfNet are Single, which keeps about
    ''' seven significant digits, so a rate like 123456.789 is stored as roughly 123456.8.
    ''' </summary>
    Private _BestBytesPerMS As Single

    Public Property BestBytesPerMS() As Single
        Get
            Return _BestBytesPerMS
        End Get
        Set
            _BestBytesPerMS = Value
        End Set
    End Property

    ''' <summary>
    ''' Byte restricts Compression to 0 through 255; a wider integer must be converted first, and
    ''' CByte throws OverflowException for 256 or -1.
    ''' </summary>
    Private _Compression As Byte

    Public Property Compression() As Byte
        Get
            Return _Compression
        End Get
        Set
            _Compression = Value
        End Set
    End Property

    Private _ConnectionId As String

    Public Property ConnectionId() As String
        Get
            Return _ConnectionId
        End Get
        Set
            _ConnectionId = Value
        End Set
    End Property

    ''' <summary>
    ''' SourceAgentId, DestAgentId and RoutingAgentId are plain integers with no navigation objects,
    ''' and nothing here requires them to differ or to match an existing AgentConfig.AgentId.
    ''' </summary>
    Private _DestAgentId As Integer

    Public Property DestAgentId() As Integer
        Get
            Return _DestAgentId
        End Get
        Set
            _DestAgentId = Value
        End Set
    End Property

    Private _Flags As Integer

    Public Property Flags() As Integer
        Get
            Return _Flags
        End Get
        Set
            _Flags = Value
        End Set
    End Property

    Private _Latency As Single

    Public Property Latency() As Single
        Get
            Return _Latency
        End Get
        Set
            _Latency = Value
        End Set
    End Property

    Private _LimitBytesPerMS As Single

    Public Property LimitBytesPerMS() As Single
        Get
            Return _LimitBytesPerMS
        End Get
        Set
            _LimitBytesPerMS = Value
        End Set
    End Property

    ''' <summary>
    ''' No bound is enforced, so a percentage above 100 or below 0 is stored unchanged.
    ''' </summary>
    Private _LimitPercentOfNet As Single

    Public Property LimitPercentOfNet() As Single
        Get
            Return _LimitPercentOfNet
        End Get
        Set
            _LimitPercentOfNet = Value
        End Set
    End Property

    Private _PerformanceTestDate As Date

    Public Property PerformanceTestDate() As Date
        Get
            Return _PerformanceTestDate
        End Get
        Set
            _PerformanceTestDate = Value
        End Set
    End Property

    ''' <summary>
    ''' Same 0 to 255 range as Compression, with no ordering or default beyond 0.
    ''' </summary>
    Private _Priority As Byte

    Public Property Priority() As Byte
        Get
            Return _Priority
        End Get
        Set
            _Priority = Value
        End Set
    End Property

    Private _RoutingAgentId As Integer

    Public Property RoutingAgentId() As Integer
        Get
            Return _RoutingAgentId
        End Get
        Set
            _RoutingAgentId = Value
        End Set
    End Property

    ''' <summary>
    ''' Held as free text; no address parsing or format check happens when it is set.
    ''' </summary>
    Private _SendIPAddress As String

    Public Property SendIPAddress() As String
        Get
            Return _SendIPAddress
        End Get
        Set
            _SendIPAddress = Value
        End Set
    End Property

    Private _SourceAgentId As Integer

    Public Property SourceAgentId() As Integer
        Get
            Return _SourceAgentId
        End Get
        Set
            _SourceAgentId = Value
        End Set
    End Property

    ''' <summary>
    ''' Short limits TimeoutSeconds to -32768 through 32767, so the longest representable timeout is
    ''' 32767 seconds, roughly 9.1 hours.
    ''' </summary>
    Private _TimeoutSeconds As Short

    Public Property TimeoutSeconds() As Short
        Get
            Return _TimeoutSeconds
        End Get
        Set
            _TimeoutSeconds = Value
        End Set
    End Property

End Class
