Imports System.ServiceModel
Imports DorleTra
Imports MELRADEXFileIOShared

''' <summary>
''' The endpoint window's (024) name: an agent found on the network (nothing here discovers agents
''' yet, so nothing raises it).
''' </summary>
Partial Public Class ComServiceSet
    Public Event AgentDiscovered(ServiceItem As ComServiceItem)
End Class

' What the endpoint window (024) asks of an agent: the
' state of its status channel, the service status without a request flag, whether it was found by
' discovery, the service traces it turns on and off, and the drop of all its connections.
Partial Public Class ComServiceItem
    Private m_StatusTracingService As RequestTrace.RequestTypes
    Private m_TracingIOService As RequestTrace.RequestTypes

    ''' <summary>While set, setting StatusTracingService or TracingIOService sends the request even when the value is unchanged.</summary>
    Public Property ForceSendingTraceCommand As Boolean

    ''' <summary>The state of the channel to the status service (Closed when there is none).</summary>
    Public ReadOnly Property StatusClientState As CommunicationState
        Get
            Dim Channel = m_StatusChannel
            If Channel Is Nothing Then Return CommunicationState.Closed
            Return CType(Channel, ICommunicationObject).State
        End Get
    End Property

    ''' <summary>The agent's configuration was found by discovery (AgentConfig_Flags.Discovered).</summary>
    Public ReadOnly Property AutoDiscovered As Boolean
        Get
            Return (ServiceConfig.Flags And PelneVex.MFTEnums.AgentConfig_Flags.Discovered) <> 0
        End Get
    End Property

    ''' <summary>A status channel that is no longer open is dropped and its loss raised (ConnectionLost).</summary>
    Public Sub CheckConnectState()
        If m_StatusChannel IsNot Nothing AndAlso StatusClientState <> CommunicationState.Opened Then StatusConnectionLost(Nothing)
    End Sub

    ''' <summary>The service's status for this program's job, with no request flag.</summary>
    Public Function StatusGetServiceStatus() As StatusServiceStatus
        Return StatusGetServiceStatus(ParentClass.JobId, ParentClass.m_clsMELRADEX.MELRADEXProgramId, 0)
    End Function

    ''' <summary>The trace the status service runs; setting it asks the service to start or stop tracing.</summary>
    Public Property StatusTracingService As RequestTrace.RequestTypes
        Get
            Return m_StatusTracingService
        End Get
        Set(value As RequestTrace.RequestTypes)
            If value = m_StatusTracingService AndAlso Not ForceSendingTraceCommand Then Return
            Dim Result As MELRADEXExceptionData = StatusCall(Function(Channel) Channel.TraceRequest(New RequestTrace With {.RequestId = Guid.NewGuid, .RequestType = value, .JobId = ParentClass.JobId, .JobDisplayId = ParentClass.JobDisplayId}))
            If Result IsNot Nothing Then Throw Result.CreateMELRADEXException(ParentClass.m_clsMELRADEX)
            m_StatusTracingService = value
        End Set
    End Property

    ''' <summary>The trace the file-IO service runs; setting it asks the service to start or stop tracing.</summary>
    Public Property TracingIOService As RequestTrace.RequestTypes
        Get
            Return m_TracingIOService
        End Get
        Set(value As RequestTrace.RequestTypes)
            If value = m_TracingIOService AndAlso Not ForceSendingTraceCommand Then Return
            Dim Channel As IFileIOService = FileIOChannel()
            Dim Result As MELRADEXExceptionData
            Using New OperationContextScope(CType(Channel, IContextChannel))
                SetSourceHeaders()
                SyncLock m_FileIOCallLock
                    Result = Channel.ExecuteRequest(New RequestTrace With {.RequestId = Guid.NewGuid, .RequestType = value, .JobId = ParentClass.JobId, .JobDisplayId = ParentClass.JobDisplayId})
                End SyncLock
            End Using
            If Result IsNot Nothing Then Throw Result.CreateMELRADEXException(ParentClass.m_clsMELRADEX)
            m_TracingIOService = value
        End Set
    End Property

    ''' <summary>
    ''' The endpoint's form of DropConnections (030 gives only the first argument): drops the
    ''' file-IO, journal and status connections; RefreshConfig reads the computer's configuration
    ''' again; RaiseConnectionLost tells the set's listeners of the status connection's loss. The
    ''' log entries of the drop go under LogTaskId when one is given.
    ''' </summary>
    Public Sub DropConnections(AgentChanged As Boolean, Optional RefreshConfig As Boolean = False, Optional RaiseConnectionLost As Boolean = False, Optional LogTaskId As String = "")
        If Len(LogTaskId) > 0 Then ParentClass.m_clsMELRADEX.LogTaskId = LogTaskId
        Dim WasConnected As Boolean = StatusConnected
        DropConnections(AgentChanged, RefreshConfig)
        If ParentClass.m_clsMELRADEX.cMELRADEXLog.LogIsActive Then ParentClass.m_clsMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Connections to {0} dropped. ", DisplayName), True, True)
        If RaiseConnectionLost AndAlso WasConnected Then
            ParentClass.OnConnectionLost(Me, New MELRADEXException(ParentClass.m_clsMELRADEX, Nothing, 0, String.Format("The connection to the status service on {0} was dropped. ", DisplayName),
                                                                   MELRADEXCommon.EventSeverity.Info, MELRADEXCommon.EventCategory.Service, ""),
                                         ParentClass.clsMELRADEXComConfig.ServiceName_StatusService)
        End If
    End Sub
End Class
