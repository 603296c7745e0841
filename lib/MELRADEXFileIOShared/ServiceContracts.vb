Imports DorleTra

' The WCF service contracts of the agent's services and their callback contracts. Operations
' without a reply (Sub) are one-way; each has a "WithReply" twin for callers that wait.

''' <summary>Status hub (020 MELRADEXStatus): publishers publish, subscribers subscribe, commands pass through.</summary>
<ServiceContract(SessionMode:=SessionMode.Allowed, CallbackContract:=GetType(ISPIStatusCallback))>
Public Interface ISPIStatus
    ''' <summary>
    ''' Request-reply: the subscriber waits for the MELRADEXExceptionData, and what the hub sends
    ''' later reaches it through the ISPIStatusCallback operations on the duplex channel this call
    ''' opened.
    ''' </summary>
    <OperationContract()> Function Subscribe(Request As SubscribeRequest) As MELRADEXExceptionData
    <OperationContract()> Function Publish(PublisherInfo As PublisherInfo) As MELRADEXExceptionData
    ''' <summary>
    ''' The three Send operations take the same CommandRequest type, so the operation called is the
    ''' only thing the contract itself uses to tell a command, its completion and the either-way
    ''' case apart.
    ''' </summary>
    <OperationContract()> Function SendCommand(CommandRequest As CommandRequest) As MELRADEXExceptionData
    <OperationContract()> Function SendCommandCompletion(CommandRequest As CommandRequest) As MELRADEXExceptionData
    <OperationContract()> Function SendCommandOrResponse(CommandRequest As CommandRequest) As MELRADEXExceptionData
    <OperationContract()> Function TraceRequest(Request As RequestTrace) As MELRADEXExceptionData
    ''' <summary>
    ''' Int32 and Integer are the same type in Visual Basic; the whole configuration comes back as
    ''' one string.
    ''' </summary>
    <OperationContract()> Function GetConfiguration(Options As Int32) As String
    ''' <summary>
    ''' The reply's Flags is a Flags enum, so ClientTooOld, ClientReady, Refresh, GetLicense and
    ''' RefreshLicenses can arrive together, and JobRequestDelay comes in seconds;
    ''' ClientVersionString and ClientFlags are what the hub learns of the caller.
    ''' </summary>
    <OperationContract()> Function GetServiceStatus(JobId As Guid, ProgramType As Integer, RequestorMachine As String, ClientVersionString As String, ClientFlags As Integer) As StatusServiceStatus
    ' A program's configuration merged into the hub's computer (the hub's MergeConfig, which its bus reaches as MergeConfigCallback).
    <OperationContract()> Function MergeConfig(ConnectionDB As String, JobDisplayId As String, Options As Integer) As MELRADEXExceptionData
End Interface

''' <summary>What the status hub calls back on its subscribers (006 MELRADEXStatusBus implements it in-process).</summary>
<ServiceContract()>
Public Interface ISPIStatusCallback
    ''' <summary>
    ''' In each one-way/WithReply pair the parameters match; the one-way Sub gets neither a result
    ''' nor a fault from the subscriber, while the twin waits for a String.
    ''' </summary>
    <OperationContract(IsOneWay:=True)> Sub CallbackCommand(CommandRequest As CommandRequest, ComServiceId As Guid)
    <OperationContract()> Function CallbackCommandWithReply(CommandRequest As CommandRequest, ComServiceId As Guid) As String
    <OperationContract(IsOneWay:=True)> Sub CallbackCommandCompleted(CommandRequest As CommandRequest, ComServiceId As Guid)
    <OperationContract()> Function CallbackCommandCompletedWithReply(CommandRequest As CommandRequest, ComServiceId As Guid) As String
    ''' <summary>
    ''' It has no one-way twin: the hub waits for the subscriber to hand back a LicenseUpdate.
    ''' </summary>
    <OperationContract()> Function CallbackLicenseUpdate(ServiceLicenses As LicenseUpdate) As LicenseUpdate
    <OperationContract(IsOneWay:=True)> Sub CallbackObjectChanged(ObjectChange As ObjectChange, ComServiceId As Guid)
    <OperationContract()> Function CallbackObjectChangedWithReply(ObjectChange As ObjectChange, ComServiceId As Guid) As String
    ''' <summary>
    ''' ComServiceId names the subscriber. Each package's ClassSize runs a full
    ''' DataContractSerializer pass, so measuring a large array costs one serialization per item.
    ''' </summary>
    <OperationContract(IsOneWay:=True)> Sub CallbackStatusPackages(StatusPackages() As StatusPackage, ComServiceId As Guid)
    <OperationContract()> Function CallbackStatusPackagesWithReply(StatusPackages() As StatusPackage, ComServiceId As Guid) As String
    <OperationContract(IsOneWay:=True)> Sub CallbackStatusPublisherRequest(StatusNeedChangeInfo As PublisherRequest)
    <OperationContract()> Function CallbackStatusPublisherRequestWithReply(StatusNeedChangeInfo As PublisherRequest) As String
    <OperationContract()> Function MergeConfigCallback(ConnectionDB As String, JobDisplayId As String, Options As Integer) As MELRADEXExceptionData
    ''' <summary>
    ''' SerializeObjectWithProtoBuf fills only Data, so the sender must set Method and ObjectType
    ''' itself; they are the only fields that tell the receiver how to read the bytes.
    ''' </summary>
    <OperationContract(IsOneWay:=True)> Sub CallbackMELRADEXSerialized(MELRADEXSerialized As MELRADEXSerialized)
    ''' <summary>
    ''' The reply is itself a MELRADEXSerialized, so an answer can come back in the same serialized
    ''' form.
    ''' </summary>
    <OperationContract()> Function CallbackMELRADEXSerializedWithReply(MELRADEXSerialized As MELRADEXSerialized) As MELRADEXSerialized
    <OperationContract()> Function CallbackTraceRequest(Request As RequestTrace) As MELRADEXExceptionData
    <OperationContract()> Function CallbackGetServiceStatus(JobId As Guid, ProgramType As Integer, RequestorMachine As String, ClientVersionString As String, ClientFlags As Integer) As StatusServiceStatus
    ''' <summary>
    ''' One-way, so whether the restart happened never reaches the hub through this call.
    ''' </summary>
    <OperationContract(IsOneWay:=True)> Sub CallbackRestartService(AuthKey As String)
End Interface

''' <summary>Change-journal service (018 MELRADEXFileJrnl).</summary>
<ServiceContract(SessionMode:=SessionMode.Allowed, CallbackContract:=GetType(ISPIFileJrnlCallback))>
Public Interface ISPIFileJrnl
    ''' <summary>
    ''' Request-reply with MELRADEXExceptionData and no one-way twin, unlike the paired journal
    ''' operations below.
    ''' </summary>
    <OperationContract()> Function QueueRequest(Request As RequestMonitor) As MELRADEXExceptionData
    <OperationContract(IsOneWay:=True)> Sub QueryJournal(ResponseQuery As ResponseQueryJournal)
    <OperationContract()> Function QueryJournalWithReply(ResponseQuery As ResponseQueryJournal) As String
    <OperationContract(IsOneWay:=True)> Sub Response(ResponseReq As ResponseToRequest)
    <OperationContract()> Function ResponseWithReply(ResponseReq As ResponseToRequest) As String
    <OperationContract(IsOneWay:=True)> Sub LockList(LockList As LockList)
    <OperationContract()> Function LockListWithReply(LockList As LockList) As String
    ''' <summary>
    ''' The one-way form names its parameter JobLockList and the twin names it LockList; WCF builds
    ''' message element names from parameter names, so renaming either changes what goes on the wire
    ''' and both ends must change together.
    ''' </summary>
    <OperationContract(IsOneWay:=True)> Sub ExchangeLockLists(JobLockList As LockList)
    <OperationContract()> Function ExchangeLockListsWithReply(LockList As LockList) As String
    <OperationContract()> Function ExecuteRequest(Request As RequestTrace) As MELRADEXExceptionData
    ''' <summary>
    ''' Same parameters as the hub's GetServiceStatus, but the reply is a JrnlServiceStatus.
    ''' </summary>
    <OperationContract()> Function GetServiceStatus(JobId As Guid, ProgramType As Integer, RequestorMachine As String, ClientVersionString As String, ClientFlags As Int32) As JrnlServiceStatus
    <OperationContract()> Function MonitorEvents(ResponseMon As ResponseMonitorEvents) As Boolean
    ''' <summary>
    ''' The reply twin returns MELRADEXExceptionData, whereas CallbackMELRADEXSerializedWithReply
    ''' returns a MELRADEXSerialized.
    ''' </summary>
    <OperationContract(IsOneWay:=True)> Sub SendMELRADEXSerialized(MELRADEXSerialized As MELRADEXSerialized)
    <OperationContract()> Function SendMELRADEXSerializedWithReply(MELRADEXSerialized As MELRADEXSerialized) As MELRADEXExceptionData
End Interface

''' <summary>What the journal service calls back on its clients (006 MELRADEXJrnlBus implements it in-process).</summary>
<ServiceContract()>
Public Interface ISPIFileJrnlCallback
    ''' <summary>
    ''' Each ISPIFileJrnl operation has a counterpart here with the same parameter types, so a
    ''' change to one side needs the matching change to the other.
    ''' </summary>
    <OperationContract(IsOneWay:=True)> Sub CallbackLockList(LockList As LockList)
    <OperationContract()> Function CallbackLockListWithReply(LockList As LockList) As String
    <OperationContract()> Function CallbackMonitorEvents(ResponseMon As ResponseMonitorEvents) As Boolean
    <OperationContract(IsOneWay:=True)> Sub CallbackQueryJournal(ResponseQuery As ResponseQueryJournal)
    <OperationContract()> Function CallbackQueryJournalWithReply(ResponseQuery As ResponseQueryJournal) As String
    <OperationContract(IsOneWay:=True)> Sub CallbackResponse(ResponseReq As ResponseToRequest)
    <OperationContract()> Function CallbackResponseWithReply(ResponseReq As ResponseToRequest) As String
    <OperationContract()> Function CallbackQueueRequest(Request As RequestMonitor) As MELRADEXExceptionData
    <OperationContract(IsOneWay:=True)> Sub CallbackExchangeLockLists(LockList As LockList)
    <OperationContract()> Function CallbackExchangeLockListsWithReply(LockList As LockList) As String
    <OperationContract()> Function CallbackExecuteRequest(Request As RequestTrace) As MELRADEXExceptionData
    <OperationContract()> Function CallbackGetServiceStatus(JobId As Guid, ProgramType As Integer, RequestorMachine As String, ClientVersionString As String, ClientFlags As Integer) As JrnlServiceStatus
    <OperationContract(IsOneWay:=True)> Sub CallbackMELRADEXSerialized(MELRADEXSerialized As MELRADEXSerialized)
    <OperationContract()> Function CallbackMELRADEXSerializedWithReply(MELRADEXSerialized As MELRADEXSerialized) As MELRADEXSerialized
End Interface

''' <summary>File-IO service (016/017 FileIOService).</summary>
<ServiceContract(SessionMode:=SessionMode.Allowed, CallbackContract:=GetType(IFileIOCallback))>
Public Interface IFileIOService
    ''' <summary>
    ''' Both sides exchange FileIOConnectData; CallbackConnectToService has this exact signature.
    ''' </summary>
    <OperationContract()> Function ConnectToService(Type As Integer, AccessName As String, JobId As Guid, JobDisplayId As String, ClientData As FileIOConnectData) As FileIOConnectData
    ''' <summary>
    ''' One-way and keyed only by JobId, so the caller learns nothing of whether the disconnect was
    ''' handled.
    ''' </summary>
    <OperationContract(IsOneWay:=True)> Sub DisconnectFromService(JobId As Guid)
    <OperationContract()> Function ExecuteRequest(Request As RequestTrace) As MELRADEXExceptionData
    <OperationContract(IsOneWay:=True)> Sub FileIOResponseViaService(Request As FileTaskRequest)
    <OperationContract()> Function FileIOResponseViaServiceWithReply(Request As FileTaskRequest) As FileTaskRequestReply
    <OperationContract(IsOneWay:=True)> Sub FileTaskDisposed(TaskId As Guid)
    ''' <summary>
    ''' Takes three parameters, without the client version string and flags the hub and journal
    ''' versions take, and returns an IOServiceStatus.
    ''' </summary>
    <OperationContract()> Function GetServiceStatus(JobId As Guid, ProgramType As Integer, RequestorMachine As String) As IOServiceStatus
    ''' <summary>
    ''' The only reply form of this ping is CallbackPingCopyBlockTaskWithReply on the callback side.
    ''' </summary>
    <OperationContract(IsOneWay:=True)> Sub PingCopyBlockTask(TaskId As Guid)
    <OperationContract(IsOneWay:=True)> Sub SendConnectionStatus(ConnectionStatus As ConnectionStatus)
    ''' <summary>
    ''' The answer is a ConnectionStatus object rather than a string.
    ''' </summary>
    <OperationContract()> Function SendConnectionStatusWithReply(ConnectionStatus As ConnectionStatus) As ConnectionStatus
    <OperationContract()> Function SetCredentials(Credentials As MELRADEXCredentials) As MELRADEXExceptionData
    ''' <summary>
    ''' Request-reply, so the caller waits until the test's MELRADEXExceptionData comes back.
    ''' </summary>
    <OperationContract()> Function TestOutboundConnection(RequestId As Guid, JobDisplayId As String, DestComputerName As String, DestConfigId As Guid, Options As Integer) As MELRADEXExceptionData
    ' A program's file task (the service's FileIORequest, which its UDP endpoint also reaches); the completed request comes back through FileIOResponse.
    <OperationContract(IsOneWay:=True)> Sub FileIORequest(Request As FileTaskRequest)
    ''' <summary>
    ''' The immediate reply is a FileTaskRequestReply, a different type from the FileTaskRequest
    ''' that later carries the completed task.
    ''' </summary>
    <OperationContract()> Function FileIORequestWithReply(Request As FileTaskRequest) As FileTaskRequestReply
    ' The copies the service runs (what its callers ask of a client as CallbackGetCopyProgress).
    <OperationContract()> Function GetCopyProgress(CopyProgressRequest As CopyProgressRequest) As FileActionStatus()
    ' A SQL browse; the result comes back through BrowseResponse.
    <OperationContract(IsOneWay:=True)> Sub Browse(BrowseRequest As BrowseRequest)
End Interface

''' <summary>The file-IO service's datagram endpoint.</summary>
<ServiceContract()>
Public Interface IUdpFileIOService
    <OperationContract()> Function SetCredentials(Credentials As MELRADEXCredentials) As MELRADEXExceptionData
    ''' <summary>
    ''' Only the datagram endpoint offers a shutdown; being one-way, its sender gets no
    ''' confirmation.
    ''' </summary>
    <OperationContract(IsOneWay:=True)> Sub ShutdownService()
    <OperationContract(IsOneWay:=True)> Sub UdpFileIORequest(Request As FileTaskRequest)
End Interface

''' <summary>What the file-IO service calls back on its clients (006 SPIIOBus implements it in-process).</summary>
<ServiceContract()>
Public Interface IFileIOCallback
    ''' <summary>
    ''' EnumeratedObjects is typed Object, so DataContractSerializer can only send the types
    ''' BrowseRequest lists as KnownType; a new result type needs its own KnownType entry, its array
    ''' included.
    ''' </summary>
    <OperationContract(IsOneWay:=True)> Sub BrowseResponse(BrowseRequest As BrowseRequest)
    <OperationContract()> Function BrowseResponseWithReply(BrowseRequest As BrowseRequest) As FileTaskRequestReply
    ''' <summary>
    ''' The request-reply counterpart of the one-way Browse, answered at once with a
    ''' FileTaskRequestReply.
    ''' </summary>
    <OperationContract()> Function CallbackBrowse(BrowseRequest As BrowseRequest) As FileTaskRequestReply
    <OperationContract()> Function CallbackConnectToService(Type As Integer, AccessName As String, JobId As Guid, JobDisplayId As String, ClientData As FileIOConnectData) As FileIOConnectData
    <OperationContract(IsOneWay:=True)> Sub CallbackConnectionStatus(ConnectionStatus As ConnectionStatus)
    <OperationContract()> Function CallbackConnectionStatusWithReply(ConnectionStatus As ConnectionStatus) As ConnectionStatus
    <OperationContract()> Function CallbackExecuteRequest(Request As RequestTrace) As MELRADEXExceptionData
    ''' <summary>
    ''' Returns the same FileActionStatus array as GetCopyProgress.
    ''' </summary>
    <OperationContract()> Function CallbackGetCopyProgress(CopyProgressRequest As CopyProgressRequest) As FileActionStatus()
    <OperationContract()> Function CallbackGetServiceStatus(JobId As Guid, ProgramType As Integer, RequestorMachine As String) As IOServiceStatus
    <OperationContract(IsOneWay:=True)> Sub CallbackMELRADEXSerialized(MELRADEXSerialized As MELRADEXSerialized)
    <OperationContract()> Function CallbackMELRADEXSerializedWithReply(MELRADEXSerialized As MELRADEXSerialized) As MELRADEXSerialized
    <OperationContract(IsOneWay:=True)> Sub CallbackPingCopyBlockTask(TaskId As Guid)
    <OperationContract()> Function CallbackPingCopyBlockTaskWithReply(TaskId As Guid) As String
    <OperationContract()> Function CallbackSetCredentials(Credentials As MELRADEXCredentials) As MELRADEXExceptionData
    ''' <summary>
    ''' Carries a file task from the service to the client, the reverse of FileIORequest;
    ''' FileIOResponse then carries a completed task the same way.
    ''' </summary>
    <OperationContract(IsOneWay:=True)> Sub FileIORequestViaCallback(Request As FileTaskRequest)
    <OperationContract()> Function FileIORequestViaCallbackWithReply(Request As FileTaskRequest) As FileTaskRequestReply
    <OperationContract(IsOneWay:=True)> Sub FileIOResponse(Request As FileTaskRequest)
    <OperationContract()> Function FileIOResponseWithReply(Request As FileTaskRequest) As FileTaskRequestReply
End Interface
