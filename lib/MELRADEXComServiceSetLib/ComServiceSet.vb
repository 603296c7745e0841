Imports DorleTra
Imports MELRADEXComConfigLib
Imports MELRADEXFileIOShared

''' <summary>
''' The agents (computers' services) that this program talks to, keyed by ComServiceId. Each
''' item opens the channels to its agent's services; the callbacks of those services arrive here
''' as events.
''' </summary>
Public Class ComServiceSet
    Inherits Dictionary(Of Guid, ComServiceItem)
    Implements IDisposable

    Public Event ConnectionEstablished(ServiceItem As ComServiceItem)
    Public Event ConnectionLost(ServiceItem As ComServiceItem, exMELRADEX As MELRADEXException, ServiceName As String)
    Public Event ConnectionRecovered(ServiceItem As ComServiceItem, ServiceName As String)
    Public Event StatusCommand(CommandRequest As CommandRequest, ComServiceId As Guid)
    Public Event StatusPackages(StatusPackages() As StatusPackage, ComServiceId As Guid)
    Public Event StatusObjectChange(ObjectChange As ObjectChange, ComServiceId As Guid)
    Public Event StatusPublisherRequest(StatusNeedChangeInfo As PublisherRequest)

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
    Public Property LogDetailLevel As Integer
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
    Public Function FindOrCreateServiceItem(ComputerName As String, AccessName As String, Optional Flags As Integer = 0) As ComServiceItem
        SyncLock Me
            Dim Item As ComServiceItem = FindServiceByComputerName(ComputerName)
            If Item Is Nothing Then
                Item = New ComServiceItem(Me, ComputerName, AccessName, clsMELRADEXComConfig.FindOrCreateServiceConfig(ComputerName, AccessName, Flags))
                Add(Item.ComServiceId, Item)
            End If
            Return Item
        End SyncLock
    End Function

    Public Function CloneAgentList() As List(Of ComServiceItem)
        SyncLock Me
            Return Values.ToList
        End SyncLock
    End Function

    Public Sub SignalConnectionRecovered(ServiceItem As ComServiceItem, ServiceName As String)
        RaiseEvent ConnectionRecovered(ServiceItem, ServiceName)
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

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each Item As ComServiceItem In CloneAgentList()
            Item.Dispose()
        Next
        Clear()
    End Sub
End Class
