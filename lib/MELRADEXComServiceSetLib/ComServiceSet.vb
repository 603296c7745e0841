Imports DorleTra
Imports MELRADEXComConfigLib
Imports MELRADEXFileIOShared

''' <summary>
''' The agents (computers' services) that this program talks to, keyed by ComServiceId. Each
''' item opens the channels to its agent's services; the callbacks of those services arrive here
''' as events.
''' </summary>
Partial Public Class ComServiceSet
    Inherits Dictionary(Of Guid, ComServiceItem)
    Implements IDisposable

    Public Event ConnectionEstablished(ServiceItem As ComServiceItem)
    Public Event ConnectionLost(ServiceItem As ComServiceItem, exMELRADEX As MELRADEXException, ServiceName As String)
    Public Event ConnectionRecovered(ServiceItem As ComServiceItem, ServiceName As String)
    Public Event StatusCommand(CommandRequest As CommandRequest, ComServiceId As Guid)
    Public Event StatusPackages(StatusPackages() As StatusPackage, ComServiceId As Guid)
    Public Event StatusObjectChange(ObjectChange As ObjectChange, ComServiceId As Guid)
    Public Event StatusPublisherRequest(StatusNeedChangeInfo As PublisherRequest)
    Public Event MonitorEvents(ResponseMon As ResponseMonitorEvents, ByRef SendMoreEvents As Boolean)
    Public Event QueryJournal(ResponseQuery As ResponseQueryJournal)
    Public Event Response(ResponseReq As ResponseToRequest)
    Public Event LockListFromService(LockList As LockList)
    ' A remote agent's copy-block task is alive (the file-IO service's ping callback, 016).
    Public Event PingCopyBlockTask(ServiceItem As ComServiceItem, TaskId As Guid)

    Friend ReadOnly m_clsMELRADEX As MELRADEXCommon
    Private ReadOnly m_LocalServiceItem As ComServiceItem

    Public ReadOnly Property clsMELRADEXComConfig As MELRADEXComConfig
    ''' <summary>The older name of clsMELRADEXComConfig.</summary>
    Public ReadOnly Property clsSPIComConfig As MELRADEXComConfig
        Get
            Return clsMELRADEXComConfig
        End Get
    End Property

    ''' <summary>Identifies this program's connections to the services (the SourceId header).</summary>
    Public Property SourceId As Guid = Guid.NewGuid
    Public Property JobKey As Guid
    Public Property JobId As Guid
    Public Property JobDisplayId As String = ""
    ''' <summary>The detail this program traces at, and asks the services to trace its requests at.</summary>
    Public Property LogDetailLevel As PelneVex.MELRADEXEnums.LogDetailLevels
    ''' <summary>The traces this program asks of the services: of its own job's requests (…Job) and of the whole service (…Services).</summary>
    Public Property TraceIOJob As RequestTrace.RequestTypes
    Public Property TraceJrnlJob As RequestTrace.RequestTypes
    Public Property TraceIOServices As RequestTrace.RequestTypes
    Public Property TraceJrnlServices As RequestTrace.RequestTypes
    Public Property TraceStatusServices As RequestTrace.RequestTypes
    Public Property TraceLockDriver As Boolean
    ''' <summary>The name this program's traces carry.</summary>
    Public Property TraceTitle As String = ""
    ''' <summary>The share of the network (a fraction, 1 = all) this program's copies may use.</summary>
    Public Property SystemLimitPercentOfNet As Double = 1.0#
    ''' <summary>The job whose lock status this program asks of a remote service.</summary>
    Public Property RemoteLPStatusJobId As Guid
    ''' <summary>The shortest time, in seconds, that a request to a service may take before it fails.</summary>
    Public Property MinTimeOutForRequest As Integer = 30

    Public Sub New(clsMELRADEX As MELRADEXCommon, clsMELRADEXComConfig As MELRADEXComConfig)
        m_clsMELRADEX = clsMELRADEX
        _clsMELRADEXComConfig = clsMELRADEXComConfig
        m_LocalServiceItem = FindOrCreateServiceItem(MachineName.LocalMachine.ComputerName, "")
    End Sub

    ''' <summary>The agent of this computer.</summary>
    Public ReadOnly Property LocalServiceItem As ComServiceItem
        Get
            Return m_LocalServiceItem
        End Get
    End Property

    Public Function FindServiceByComputerName(ComputerName As String) As ComServiceItem
        SyncLock Me
            Return Values.FirstOrDefault(Function(s) String.Compare(s.ComServerName, ComputerName, True) = 0)
        End SyncLock
    End Function

    ''' <summary>
    ''' The item of the named computer's agent; a computer not yet in the set is added, with its
    ''' configuration found or created in clsMELRADEXComConfig.
    ''' </summary>
    Public Function FindOrCreateServiceItem(ComputerName As String, Optional AccessName As String = "", Optional Flags As Integer = 0) As ComServiceItem
        SyncLock Me
            Dim Item As ComServiceItem = FindServiceByComputerName(ComputerName)
            If Item Is Nothing Then
                Item = New ComServiceItem(Me, ComputerName, AccessName, clsMELRADEXComConfig.FindOrCreateServiceConfig(ComputerName, AccessName, Flags))
                Add(Item.ComServiceId, Item)
            End If
            Return Item
        End SyncLock
    End Function

    ''' <summary>Takes an agent out of the set and closes its channels.</summary>
    Public Sub RemoveComServiceItem(ServiceItem As ComServiceItem)
        SyncLock Me
            Remove(ServiceItem.ComServiceId)
        End SyncLock
        ServiceItem.Dispose()
    End Sub

    ''' <summary>The set itself, as the status monitor (021) names it: the items by ComServiceId.</summary>
    Public ReadOnly Property dictServices As Dictionary(Of Guid, ComServiceItem)
        Get
            Return Me
        End Get
    End Property

    Public Function CloneAgentList() As List(Of ComServiceItem)
        SyncLock Me
            Return Values.ToList
        End SyncLock
    End Function

    Public Sub SignalConnectionRecovered(ServiceItem As ComServiceItem, ServiceName As String)
        RaiseEvent ConnectionRecovered(ServiceItem, ServiceName)
    End Sub

    ''' <summary>A service of this program took a connection from the agent (the journal service's clients).</summary>
    Public Sub AgentConnectionEstablished(ServiceItem As ComServiceItem)
        OnConnectionEstablished(ServiceItem)
    End Sub

    Friend Sub OnConnectionEstablished(ServiceItem As ComServiceItem)
        RaiseEvent ConnectionEstablished(ServiceItem)
    End Sub
    Friend Sub OnConnectionLost(ServiceItem As ComServiceItem, exMELRADEX As MELRADEXException, ServiceName As String)
        RaiseEvent ConnectionLost(ServiceItem, exMELRADEX, ServiceName)
    End Sub
    Friend Sub OnStatusCommand(CommandRequest As CommandRequest, ComServiceId As Guid)
        RaiseEvent StatusCommand(CommandRequest, ComServiceId)
    End Sub
    Friend Sub OnStatusPackages(Packages() As StatusPackage, ComServiceId As Guid)
        RaiseEvent StatusPackages(Packages, ComServiceId)
    End Sub
    Friend Sub OnStatusObjectChange(ObjectChange As ObjectChange, ComServiceId As Guid)
        RaiseEvent StatusObjectChange(ObjectChange, ComServiceId)
    End Sub
    Friend Sub OnStatusPublisherRequest(StatusNeedChangeInfo As PublisherRequest)
        RaiseEvent StatusPublisherRequest(StatusNeedChangeInfo)
    End Sub

    ''' <summary>Journal events for this program; the answer tells the service whether to send more.</summary>
    Friend Function OnMonitorEvents(ResponseMon As ResponseMonitorEvents) As Boolean
        Dim SendMoreEvents As Boolean = True
        RaiseEvent MonitorEvents(ResponseMon, SendMoreEvents)
        Return SendMoreEvents
    End Function
    Friend Sub OnQueryJournal(ResponseQuery As ResponseQueryJournal)
        RaiseEvent QueryJournal(ResponseQuery)
    End Sub
    Friend Sub OnResponse(ResponseReq As ResponseToRequest)
        RaiseEvent Response(ResponseReq)
    End Sub
    Friend Sub OnPingCopyBlockTask(ServiceItem As ComServiceItem, TaskId As Guid)
        RaiseEvent PingCopyBlockTask(ServiceItem, TaskId)
    End Sub
    Friend Sub OnLockListFromService(LockList As LockList)
        RaiseEvent LockListFromService(LockList)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each Item As ComServiceItem In CloneAgentList()
            Item.Dispose()
        Next
        Clear()
    End Sub
End Class
