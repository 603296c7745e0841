Imports System.ServiceModel
Imports System.ServiceModel.Channels
Imports DorleTra
Imports MELRADEXComConfigLib
Imports MELRADEXFileIOShared

''' <summary>
''' One agent: a computer's services as this program reaches them. The item opens a duplex WCF
''' channel to the agent's status service, sends each request with the SourceMachine and SourceId
''' headers, and turns the service's callbacks into its set's events. A request that fails on
''' the channel drops the connection and raises ConnectionLost.
''' </summary>
<CallbackBehavior(ConcurrencyMode:=ConcurrencyMode.Multiple, UseSynchronizationContext:=False)>
Partial Public Class ComServiceItem
    Implements ISPIStatusCallback
    Implements IDisposable

    Private ReadOnly m_StatusLock As New Object
    ''' <summary>Held over each call on the status channel (see m_FileIOCallLock).</summary>
    Private ReadOnly m_StatusCallLock As New Object
    Private m_StatusFactory As DuplexChannelFactory(Of ISPIStatus)
    Private m_StatusChannel As ISPIStatus

    Public ReadOnly Property ParentClass As ComServiceSet
    ''' <summary>The item's key in its set: the computer's configuration id.</summary>
    Public ReadOnly Property ComServiceId As Guid
    Public ReadOnly Property ComServerName As String
    Public ReadOnly Property AccessName As String
    Public Property ComputerConfig As ComputerConfig
    Public ReadOnly Property ServiceConfig As ServiceConfig

    Friend Sub New(Parent As ComServiceSet, ComputerName As String, AccessName As String, Config As ServiceConfig)
        ParentClass = Parent
        _ComServerName = ComputerName
        _AccessName = If(AccessName, "")
        _ServiceConfig = Config
        _ComServiceId = Config.ServiceConfigId
        ComputerConfig = Parent.clsMELRADEXComConfig.FindOrCreateComputerConfig(ComputerName)
    End Sub

    Public ReadOnly Property ComServerNameUpper As String
        Get
            Return ComServerName.ToUpperInvariant
        End Get
    End Property
    ''' <summary>The agent's id, as requests to it name it (the same as ComServiceId).</summary>
    Public ReadOnly Property ComServerGuid As Guid
        Get
            Return ComServiceId
        End Get
    End Property
    ''' <summary>The computer's name, with the name it is reached by when that differs.</summary>
    Public ReadOnly Property DisplayName(Optional WithAccessName As Boolean = True) As String
        Get
            If WithAccessName AndAlso Len(AccessName) > 0 AndAlso String.Compare(AccessName, ComServerName, True) <> 0 Then Return String.Format("{0} ({1})", ComServerName, AccessName)
            Return ComServerName
        End Get
    End Property

    ''' <summary>The agent's clock less this computer's, as the status service told it when connecting.</summary>
    Public Property ServerTimeDiff As TimeSpan
    ''' <summary>The agent runs a scheduler (its configuration's HasScheduler).</summary>
    Public ReadOnly Property HasScheduler As Boolean
        Get
            Return ServiceConfig.HasScheduler
        End Get
    End Property

    Public ReadOnly Property StatusConnected As Boolean
        Get
            Dim Channel = m_StatusChannel
            Return Channel IsNot Nothing AndAlso CType(Channel, ICommunicationObject).State = CommunicationState.Opened
        End Get
    End Property

    ''' <summary>
    ''' The address of one of the agent's services: its first listening connection (TCP first),
    ''' with the service name and the connection's encryption number appended, as the service
    ''' host names its endpoints.
    ''' </summary>
    Private Function ServiceEndpoint(ServiceName As String, ByRef Port As OutboundConnection, Optional AgentConfigId As Guid = Nothing) As EndpointAddress
        Port = ComputerConfig.ListenPorts.Where(Function(p) p.BindingType <> BindingTypes.WcfUdp AndAlso (AgentConfigId = Guid.Empty OrElse p.AgentConfigId = AgentConfigId)).OrderBy(Function(p) If(p.BindingType = BindingTypes.WcfNetTcp, 0, 1)).First
        Dim Name As String = ServiceName
        Select Case ParentClass.m_clsMELRADEX.MELRADEX_ProductId
            Case MELRADEXCommon.ProductIds.FileMoverPlus, MELRADEXCommon.ProductIds.FileMover, MELRADEXCommon.ProductIds.FileMoverStandard,
                 MELRADEXCommon.ProductIds.FileMoverEnterprise, MELRADEXCommon.ProductIds.FileMoverExpress
            Case Else
                Dim Encryption As EncryptionTypes = Port.EncryptionTypeResolved
                If Port.BindingType = BindingTypes.WcfIPCDuplex Then Encryption = EncryptionTypes.Both
                Name &= CInt(Encryption).ToString
        End Select
        Dim Host As String = If(Len(AccessName) > 0, AccessName, Port.AccessNameResolved)
        Dim Builder As New UriBuilder(Port.BaseAddrList(0))
        If Port.BindingType <> BindingTypes.WcfIPCDuplex Then Builder.Host = Host
        Return New EndpointAddress(Builder.Uri.ToString & Name)
    End Function

    ''' <summary>
    ''' The channel factory for one of the agent's services, with the binding that the service's
    ''' host built for the same connection (AgentConfigId: that connection; empty: the first
    ''' listening one); Callback takes the service's calls back.
    ''' </summary>
    Private Function OpenFactory(Of TChannel)(ServiceName As String, Callback As Object, Optional AgentConfigId As Guid = Nothing,
                                              Optional MaxMessageSize As Integer = MELRADEXComConfig.DefaultMaxBuffSize) As DuplexChannelFactory(Of TChannel)
        Dim Port As OutboundConnection = Nothing
        Dim Address As EndpointAddress = ServiceEndpoint(ServiceName, Port, AgentConfigId)
        Dim Encryption As EncryptionTypes = If(Port.BindingType = BindingTypes.WcfIPCDuplex, EncryptionTypes.Both, Port.EncryptionTypeResolved)
        Dim Timeout As Integer = Math.Max(Port.TimeoutSeconds, ParentClass.MinTimeOutForRequest)
        Dim Binding As Binding = ParentClass.clsMELRADEXComConfig.CreateBinding(Port.BindingType, Encryption, MaxMessageSize, False, Timeout)
        Dim Factory As New DuplexChannelFactory(Of TChannel)(New InstanceContext(Callback), Binding, Address)
        Factory.Credentials.ServiceCertificate.Authentication.CertificateValidationMode = Security.X509CertificateValidationMode.None
        ' Mono's transaction-flow channel factory makes a TransactionScope of its own the opening
        ' thread's ambient transaction and never ends it (SQL on that thread would then enlist in
        ' it): the factory is opened here and the thread's ambient transaction put back.
        Dim Ambient As Transactions.Transaction = Transactions.Transaction.Current
        Factory.Open()
        If Transactions.Transaction.Current IsNot Ambient Then Transactions.Transaction.Current = Ambient
        Return Factory
    End Function

    ''' <summary>Sets this program's headers (SourceMachine, SourceId) on the current outgoing message.</summary>
    Private Sub SetSourceHeaders()
        MELRADEXMsgHeader(Of String).Current("SourceMachine") = MachineName.LocalMachine.ComputerNameUpper
        MELRADEXMsgHeader(Of Guid).Current("SourceId") = ParentClass.SourceId
    End Sub

    ''' <summary>
    ''' Opens the channel to the agent's status service and asks for the service's status. True
    ''' when connected (at once when already connected); on failure exMELRADEX tells why.
    ''' RaiseEvents raises ConnectionEstablished for a new connection.
    ''' </summary>
    Public Function StatusConnectToService(Optional ByRef exMELRADEX As MELRADEXException = Nothing, Optional RaiseEvents As Boolean = True) As Boolean
        SyncLock m_StatusLock
            If StatusConnected Then Return True
            Try
                m_StatusFactory = OpenFactory(Of ISPIStatus)(ParentClass.clsMELRADEXComConfig.ServiceName_StatusService, Me)
                m_StatusChannel = m_StatusFactory.CreateChannel
                AddHandler CType(m_StatusChannel, ICommunicationObject).Faulted, AddressOf StatusChannelFaulted
                CType(m_StatusChannel, ICommunicationObject).Open()
                Dim Status As StatusServiceStatus = StatusCall(Function(Channel) Channel.GetServiceStatus(ParentClass.JobId, 0, MachineName.LocalMachine.ComputerName,
                                                                       ParentClass.m_clsMELRADEX.AssemblyVersion, 0), False)
                If Status IsNot Nothing AndAlso (Status.Flags And StatusServiceStatus.Status_Flags.ClientTooOld) <> 0 Then
                    Throw New MELRADEXException(ParentClass.m_clsMELRADEX, Nothing, 0, String.Format("The status service (version {0}) refused this program's version {1}. ", Status.ServiceVersionString, ParentClass.m_clsMELRADEX.AssemblyVersion),
                                                MELRADEXCommon.EventSeverity.Fatal, MELRADEXCommon.EventCategory.Service, "")
                End If
                If Status IsNot Nothing Then ServerTimeDiff = Status.CurrentUTCTime - Date.UtcNow
            Catch ex As Exception
                exMELRADEX = New MELRADEXException(ParentClass.m_clsMELRADEX, ex, 0, String.Format("Unable to connect to the status service on {0}. ", DisplayName),
                                                   MELRADEXCommon.EventSeverity.Error, MELRADEXCommon.EventCategory.Service, "")
                StatusDropConnection()
                Return False
            End Try
        End SyncLock
        If RaiseEvents Then ParentClass.OnConnectionEstablished(Me)
        Return True
    End Function

    Private Sub StatusChannelFaulted(sender As Object, e As EventArgs)
        If sender Is m_StatusChannel Then StatusConnectionLost(Nothing)
    End Sub

    Private Sub StatusConnectionLost(ex As Exception)
        SyncLock m_StatusLock
            If m_StatusChannel Is Nothing Then Return
            StatusDropConnection()
        End SyncLock
        ParentClass.OnConnectionLost(Me, New MELRADEXException(ParentClass.m_clsMELRADEX, ex, 0, String.Format("The connection to the status service on {0} was lost. ", DisplayName),
                                                               MELRADEXCommon.EventSeverity.Error, MELRADEXCommon.EventCategory.Service, ""),
                                     ParentClass.clsMELRADEXComConfig.ServiceName_StatusService)
    End Sub

    ''' <summary>Closes the channel to the status service.</summary>
    Public Sub StatusDropConnection()
        SyncLock m_StatusLock
            If m_StatusChannel IsNot Nothing Then
                RemoveHandler CType(m_StatusChannel, ICommunicationObject).Faulted, AddressOf StatusChannelFaulted
                CType(m_StatusChannel, ICommunicationObject).Abort()
                m_StatusChannel = Nothing
            End If
            If m_StatusFactory IsNot Nothing Then
                m_StatusFactory.Abort()
                m_StatusFactory = Nothing
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Calls the status service with this program's headers. A failure of the channel drops the
    ''' connection, raises ConnectionLost (when DropOnFailure) and is thrown on.
    ''' </summary>
    Private Function StatusCall(Of T)(ServiceCall As Func(Of ISPIStatus, T), Optional DropOnFailure As Boolean = True) As T
        Dim Channel As ISPIStatus = m_StatusChannel
        If Channel Is Nothing Then Throw New CommunicationObjectFaultedException(String.Format("Not connected to the status service on {0}. ", DisplayName))
        Try
            Using New OperationContextScope(CType(Channel, IContextChannel))
                SetSourceHeaders()
                SyncLock m_StatusCallLock
                    Return ServiceCall(Channel)
                End SyncLock
            End Using
        Catch ex As Exception When TypeOf ex Is CommunicationException OrElse TypeOf ex Is TimeoutException
            If DropOnFailure AndAlso Not TypeOf ex Is FaultException Then StatusConnectionLost(ex)
            Throw
        End Try
    End Function

    Private Function Refused(Result As MELRADEXExceptionData) As MELRADEXExceptionData
        If Result IsNot Nothing AndAlso Result.EventSeverity >= MELRADEXCommon.EventSeverity.FatalSubordinate Then
            Throw Result.CreateMELRADEXException(ParentClass.m_clsMELRADEX)
        End If
        Return Result
    End Function

    ''' <summary>
    ''' Subscribes this program to the status that Request names, filling in who asks. A refused
    ''' subscription (licence, permissions) throws; a notice (such as a licence's expiry date) is
    ''' returned.
    ''' </summary>
    Public Function StatusSubscribe(Request As SubscribeRequest) As MELRADEXExceptionData
        With Request
            If .RequestId = Guid.Empty Then .RequestId = Guid.NewGuid
            If .RequestorJobId = Guid.Empty Then .RequestorJobId = ParentClass.SourceId
            If Len(.RequestorMachine) = 0 Then .RequestorMachine = MachineName.LocalMachine.ComputerName
            .ComServiceId = ComServiceId
        End With
        Return Refused(StatusCall(Function(Channel) Channel.Subscribe(Request)))
    End Function

    Public Function StatusPublish(PublisherInfo As PublisherInfo) As MELRADEXExceptionData
        If PublisherInfo.ComServiceId = Guid.Empty Then PublisherInfo.ComServiceId = ComServiceId
        Return StatusCall(Function(Channel) Channel.Publish(PublisherInfo))
    End Function

    ''' <summary>
    ''' Sends a command through the status service to the job or program it names. The hub's answer
    ''' (its refusal, or Nothing) is also the request's ExData, where the senders read it.
    ''' </summary>
    Public Function StatusSendCommand(CommandRequest As CommandRequest) As MELRADEXExceptionData
        ' Who asks, filled in as StatusSubscribe does: the hub keeps the asker's subscription by it.
        With CommandRequest
            If .RequestorJobId = Guid.Empty Then .RequestorJobId = ParentClass.SourceId
            If Len(.RequestorMachine) = 0 Then .RequestorMachine = MachineName.LocalMachine.ComputerName
        End With
        CommandRequest.ExData = StatusCall(Function(Channel) Channel.SendCommand(CommandRequest))
        Return CommandRequest.ExData
    End Function

    Public Function StatusGetServiceStatus(JobId As Guid, ProgramType As Integer, ClientFlags As Integer) As StatusServiceStatus
        Return StatusCall(Function(Channel) Channel.GetServiceStatus(JobId, ProgramType, MachineName.LocalMachine.ComputerName, ParentClass.m_clsMELRADEX.AssemblyVersion, ClientFlags))
    End Function

#Region "ISPIStatusCallback: the status service's calls to this program"
    Public Sub CallbackCommand(CommandRequest As CommandRequest, ComServiceId As Guid) Implements ISPIStatusCallback.CallbackCommand
        ParentClass.OnStatusCommand(CommandRequest, Me.ComServiceId)
    End Sub
    Public Function CallbackCommandWithReply(CommandRequest As CommandRequest, ComServiceId As Guid) As String Implements ISPIStatusCallback.CallbackCommandWithReply
        CallbackCommand(CommandRequest, ComServiceId)
        Return Nothing
    End Function
    Public Sub CallbackCommandCompleted(CommandRequest As CommandRequest, ComServiceId As Guid) Implements ISPIStatusCallback.CallbackCommandCompleted
        ParentClass.OnStatusCommand(CommandRequest, Me.ComServiceId)
    End Sub
    Public Function CallbackCommandCompletedWithReply(CommandRequest As CommandRequest, ComServiceId As Guid) As String Implements ISPIStatusCallback.CallbackCommandCompletedWithReply
        CallbackCommandCompleted(CommandRequest, ComServiceId)
        Return Nothing
    End Function
    Public Sub CallbackObjectChanged(ObjectChange As ObjectChange, ComServiceId As Guid) Implements ISPIStatusCallback.CallbackObjectChanged
        ParentClass.OnStatusObjectChange(ObjectChange, Me.ComServiceId)
    End Sub
    Public Function CallbackObjectChangedWithReply(ObjectChange As ObjectChange, ComServiceId As Guid) As String Implements ISPIStatusCallback.CallbackObjectChangedWithReply
        CallbackObjectChanged(ObjectChange, ComServiceId)
        Return Nothing
    End Function
    Public Sub CallbackStatusPackages(StatusPackages() As StatusPackage, ComServiceId As Guid) Implements ISPIStatusCallback.CallbackStatusPackages
        ParentClass.OnStatusPackages(StatusPackages, Me.ComServiceId)
    End Sub
    Public Function CallbackStatusPackagesWithReply(StatusPackages() As StatusPackage, ComServiceId As Guid) As String Implements ISPIStatusCallback.CallbackStatusPackagesWithReply
        CallbackStatusPackages(StatusPackages, ComServiceId)
        Return Nothing
    End Function
    Public Sub CallbackStatusPublisherRequest(StatusNeedChangeInfo As PublisherRequest) Implements ISPIStatusCallback.CallbackStatusPublisherRequest
        StatusNeedChangeInfo.ComServiceId = ComServiceId
        ParentClass.OnStatusPublisherRequest(StatusNeedChangeInfo)
    End Sub
    Public Function CallbackStatusPublisherRequestWithReply(StatusNeedChangeInfo As PublisherRequest) As String Implements ISPIStatusCallback.CallbackStatusPublisherRequestWithReply
        CallbackStatusPublisherRequest(StatusNeedChangeInfo)
        Return Nothing
    End Function
    ''' <summary>Licences are exchanged between services; a program has none to give back.</summary>
    Public Function CallbackLicenseUpdate(ServiceLicenses As LicenseUpdate) As LicenseUpdate Implements ISPIStatusCallback.CallbackLicenseUpdate
        Return Nothing
    End Function
    Public Sub CallbackMELRADEXSerialized(MELRADEXSerialized As MELRADEXSerialized) Implements ISPIStatusCallback.CallbackMELRADEXSerialized
    End Sub
    Public Function CallbackMELRADEXSerializedWithReply(MELRADEXSerialized As MELRADEXSerialized) As MELRADEXSerialized Implements ISPIStatusCallback.CallbackMELRADEXSerializedWithReply
        Return Nothing
    End Function
    ''' <summary>A configuration that the service sends is merged into this program's configuration.</summary>
    Public Function MergeConfigCallback(ConnectionDB As String, JobDisplayId As String, Options As Integer) As MELRADEXExceptionData Implements ISPIStatusCallback.MergeConfigCallback
        Try
            Dim Config As New DBAgentConfig
            Using Reader As New IO.StringReader(ConnectionDB)
                Config.ReadXml(Reader, XmlReadMode.IgnoreSchema)
            End Using
            ParentClass.clsMELRADEXComConfig.MergeConfiguration(Config, DisplayName)
            ParentClass.clsMELRADEXComConfig.WriteXMLDatabase()
            Return Nothing
        Catch ex As Exception
            Return New MELRADEXExceptionData(ex)
        End Try
    End Function
    ''' <summary>The service starts or stops this program's trace.</summary>
    Public Function CallbackTraceRequest(Request As RequestTrace) As MELRADEXExceptionData Implements ISPIStatusCallback.CallbackTraceRequest
        Select Case Request.RequestType
            Case RequestTrace.RequestTypes.TraceStart
                ParentClass.m_clsMELRADEX.cMELRADEXLog.LogStart(True, True)
            Case RequestTrace.RequestTypes.TraceStop
                ParentClass.m_clsMELRADEX.cMELRADEXLog.LogStop()
        End Select
        Return Nothing
    End Function
    ''' <summary>Service-to-service calls: a program runs no service to report on or restart.</summary>
    Public Function CallbackGetServiceStatus(JobId As Guid, ProgramType As Integer, RequestorMachine As String, ClientVersionString As String, ClientFlags As Integer) As StatusServiceStatus Implements ISPIStatusCallback.CallbackGetServiceStatus
        Return Nothing
    End Function
    Public Sub CallbackRestartService(AuthKey As String) Implements ISPIStatusCallback.CallbackRestartService
    End Sub
#End Region

    Public Sub Dispose() Implements IDisposable.Dispose
        StatusDropConnection()
        JrnlDropConnection()
        FileIODropConnection()
    End Sub
End Class
