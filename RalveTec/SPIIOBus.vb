' Routes file-service calls and IFileIOCallback callbacks to handlers that other code plugs in
' through the shared ptr… delegate properties, so a caller reaches the handler without holding a
' reference to it. A typical entry point marks its request as having come through the bus
' (ViaServiceBus), sometimes on a clone so the caller's object keeps its own flag, then invokes
' the matching delegate and returns its result. Several interface callbacks share a delegate with
' a shared entry point; for example, CallbackExecuteRequest and ExecuteRequest both end in
' ptrExecuteRequest. Each delegate must be assigned before its entry point runs, because invoking
' an unset delegate throws NullReferenceException.
Imports DorleTra
Imports MELRADEXCommonSource
Imports MELRADEXFileIOShared

Public Class SPIIOBus
    Implements IFileIOCallback


    ''' <summary>
    ''' A single shared instance that can serve as the IFileIOCallback object. All routing state
    ''' lives in shared delegate properties, so every instance forwards to the same handlers.
    ''' </summary>
    Public Shared ReadOnly Property CallbackFileIO As New SPIIOBus

#Region "msfileservice interface"
    Public Delegate Sub BrowseDelegate(BrowseRequest As BrowseRequest)
    ''' <summary>
    ''' Also invoked by CallbackBrowse, so the shared and callback browse paths reach the same
    ''' handler.
    ''' </summary>
    Public Shared Property ptrBrowse As BrowseDelegate

    ''' <summary>
    ''' The flag is set on the caller's own object, with no clone. Unlike most wrappers here, this
    ''' one does not keep cMELRADEX.LogTaskId across the call.
    ''' </summary>
    Public Shared Sub Browse(BrowseRequest As BrowseRequest)
        'Assume any browse from here is because it went through the bus
        BrowseRequest.ViaServiceBus = True
        ptrBrowse.Invoke(BrowseRequest)
    End Sub

    Public Delegate Function ConnectToServiceDelegate(Type As Integer, AccessName As String, JobId As Guid, JobDisplayId As String, ClientData As FileIOConnectData) As FileIOConnectData
    ''' <summary>
    ''' Shared with CallbackConnectToService, so both connect paths reach one handler.
    ''' </summary>
    Public Shared Property ptrConnectToService As ConnectToServiceDelegate

    Public Shared Function ConnectToService(Type As Integer, AccessName As String, JobId As Guid, JobDisplayId As String, ClientData As FileIOConnectData) As FileIOConnectData
        ' Handlers may change cMELRADEX.LogTaskId, so it is saved here and written back after the
        ' handler returns, and the caller keeps its own log task. The restore sits after the call
        ' with no Finally, so it runs only when the handler returns normally.
        Dim LogTaskId As String = cMELRADEX.LogTaskId
        'Assume any connect from here is because it went through the bus
        ClientData.ViaServiceBus = True
        ' ClientData is passed by reference and not cloned, so the caller's object still has
        ' ViaServiceBus set to True after the call returns.
        ConnectToService = ptrConnectToService(Type, AccessName, JobId, JobDisplayId, ClientData)
        cMELRADEX.LogTaskId = LogTaskId
    End Function

    Public Delegate Sub DisconnectFromServiceDelegate(JobId As Guid)
    Public Shared Property ptrDisconnectFromService As DisconnectFromServiceDelegate

    ''' <summary>
    ''' Only a Guid is passed, so there is no request object to flag as bus traffic.
    ''' </summary>
    Public Shared Sub DisconnectFromService(JobId As Guid)
        Dim LogTaskId As String = cMELRADEX.LogTaskId
        ptrDisconnectFromService.Invoke(JobId)
        cMELRADEX.LogTaskId = LogTaskId
    End Sub

    Public Delegate Function ExecuteRequestDelegate(Request As RequestTrace) As MELRADEXExceptionData
    Public Shared Property ptrExecuteRequest As ExecuteRequestDelegate

    Public Shared Function ExecuteRequest(Request As RequestTrace) As MELRADEXExceptionData
        Dim LogTaskId As String = cMELRADEX.LogTaskId
        ' The id is read before cloning and written onto the copy. The handler therefore sees the
        ' caller's RequestId even if Clone assigns a new one, and the caller's Request object
        ' itself is not passed on.
        Dim RequestId As Guid = Request.RequestId
        Dim newRequest As RequestTrace = Request.Clone
        newRequest.RequestId = RequestId
        ExecuteRequest = ptrExecuteRequest(newRequest)
        cMELRADEX.LogTaskId = LogTaskId
    End Function

    ''' <summary>
    ''' The TaskId is forwarded unchanged. CallbackPingCopyBlockTask uses a separate delegate,
    ''' ptrCallbackPingCopyBlockTask.
    ''' </summary>
    Public Delegate Sub PingCopyBlockTaskDelegate(TaskId As System.Guid)
    Public Shared Property ptrPingCopyBlockTask As PingCopyBlockTaskDelegate

    Public Shared Sub PingCopyBlockTask(TaskId As System.Guid)
        Dim LogTaskId As String = cMELRADEX.LogTaskId
        ptrPingCopyBlockTask.Invoke(TaskId)
        cMELRADEX.LogTaskId = LogTaskId
    End Sub

    Public Delegate Sub SendConnectionStatusDelegate(ConnectionStatus As ConnectionStatus)
    Public Shared Property ptrSendConnectionStatus As SendConnectionStatusDelegate

    Public Shared Sub SendConnectionStatus(ConnectionStatus As ConnectionStatus)
        Dim LogTaskId As String = cMELRADEX.LogTaskId
        ' The handler works on the copy returned by Clone, not on the caller's ConnectionStatus.
        ' No bus flag is set on this path.
        Dim newConnectionStatus As ConnectionStatus = ConnectionStatus.Clone
        ptrSendConnectionStatus.Invoke(newConnectionStatus)
        cMELRADEX.LogTaskId = LogTaskId
    End Sub

    Public Delegate Function SetCredentialsDelegate(Credentials As MELRADEXCredentials) As MELRADEXExceptionData
    Public Shared Property ptrSetCredentials As SetCredentialsDelegate

    Public Shared Function SetCredentials(Credentials As MELRADEXCredentials) As MELRADEXExceptionData
        Dim LogTaskId As String = cMELRADEX.LogTaskId
        ' Credentials are passed as received, with no clone and no flag. The handler's
        ' MELRADEXExceptionData is returned directly.
        SetCredentials = ptrSetCredentials(Credentials)
        cMELRADEX.LogTaskId = LogTaskId
    End Function

#End Region

#Region "IFileioCallback Interface and pointers for bus"

    '  This is to be used when the client desires to do a triangulation (3rd party) transfer and goes over
    '    service bus to ultimate destination
    Public Shared Sub FileIOResponseViaService(Request As FileTaskRequest)
        Dim LogTaskId As String = cMELRADEX.LogTaskId
        ' CloneExact gives the handler its own copy, so setting ViaServiceBus here leaves the
        ' caller's Request unchanged.
        Dim newRequest As FileTaskRequest = Request.CloneExact
        newRequest.ViaServiceBus = True
        ptrFileIOResponseViaService.Invoke(newRequest)
        cMELRADEX.LogTaskId = LogTaskId
    End Sub
    Public Delegate Sub FileIOResponseViaServiceDelegate(Request As FileTaskRequest)
    Public Shared Property ptrFileIOResponseViaService As FileIOResponseViaServiceDelegate

    ''' <summary>
    ''' This follows the same clone-and-flag steps as FileIOResponseViaService, but it goes to a
    ''' different handler, ptrFileIORequest.
    ''' </summary>
    Public Shared Sub FileIORequest(Request As FileTaskRequest)
        Dim LogTaskId As String = cMELRADEX.LogTaskId
        Dim hubFileTask As FileTaskRequest = Request.CloneExact
        hubFileTask.ViaServiceBus = True
        ptrFileIORequest.Invoke(hubFileTask)
        cMELRADEX.LogTaskId = LogTaskId
    End Sub
    Public Delegate Sub FileIORequestDelegate(Request As FileTaskRequest)
    Public Shared Property ptrFileIORequest As FileIORequestDelegate

    Public Shared Function GetCopyProgress(CopyProgressRequest As CopyProgressRequest) As FileActionStatus()
        Dim LogTaskId As String = cMELRADEX.LogTaskId
        ' The flag is set on the caller's object, not on a copy. The array returned by the handler
        ' is passed back as is.
        CopyProgressRequest.ViaServiceBus = True
        GetCopyProgress = ptrGetCopyProgress(CopyProgressRequest)
        cMELRADEX.LogTaskId = LogTaskId
    End Function
    Public Delegate Function GetCopyProgressDelegate(CopyProgressRequest As CopyProgressRequest) As FileActionStatus()
    Public Shared Property ptrGetCopyProgress As GetCopyProgressDelegate

    Public Shared Function GetServiceStatus(JobId As Guid, ProgramType As Integer, RequestorMachine As String) As IOServiceStatus
        Dim LogTaskId As String = cMELRADEX.LogTaskId
        ' The arguments pass through unchanged; the status object comes from the handler.
        GetServiceStatus = ptrGetServiceStatus(JobId, ProgramType, RequestorMachine)
        cMELRADEX.LogTaskId = LogTaskId
    End Function
    Public Delegate Function GetServiceStatusDelegate(JobId As Guid, ProgramType As Integer, RequestorMachine As String) As IOServiceStatus
    Public Shared Property ptrGetServiceStatus As GetServiceStatusDelegate



    ''' <summary>
    ''' Its only invocation in this class is in UpdateHubServer.
    ''' </summary>
    Public Delegate Sub UpdateServerDelegate(ComputerName As String)
    Public Shared Property ptrUpdateServer As UpdateServerDelegate

#End Region

#Region "ifilioCallback Interface Calls"

    ''' <summary>
    ''' This goes to ptrBrowseResponse, which is separate from ptrBrowse. The flag is set on the
    ''' caller's object, with no clone.
    ''' </summary>
    Public Sub BrowseResponse(BrowseRequest As BrowseRequest) Implements IFileIOCallback.BrowseResponse
        Dim LogTaskId As String = cMELRADEX.LogTaskId
        BrowseRequest.ViaServiceBus = True
        ptrBrowseResponse.Invoke(BrowseRequest)
        cMELRADEX.LogTaskId = LogTaskId
    End Sub
    Public Delegate Sub BrowseResponseDelegate(BrowseRequest As BrowseRequest)
    Public Shared Property ptrBrowseResponse As BrowseResponseDelegate

    ''' <summary>
    ''' This follows the same steps as SendConnectionStatus, but it uses its own delegate, so
    ''' callback traffic and shared-call traffic can go to different handlers.
    ''' </summary>
    Public Sub CallbackConnectionStatus(ConnectionStatus As ConnectionStatus) Implements IFileIOCallback.CallbackConnectionStatus
        Dim LogTaskId As String = cMELRADEX.LogTaskId
        Dim newConnectionStatus As ConnectionStatus = ConnectionStatus.Clone
        ptrCallbackConnectionStatus.Invoke(newConnectionStatus)
        cMELRADEX.LogTaskId = LogTaskId
    End Sub
    Public Delegate Sub CallbackConnectionStatusDelegate(ConnectionStatus As ConnectionStatus)
    Public Shared Property ptrCallbackConnectionStatus As CallbackConnectionStatusDelegate

    ''' <summary>
    ''' The handler receives a flagged CloneExact copy, and the incoming Request is left as it was.
    ''' </summary>
    Public Sub FileIORequestViaCallback(Request As FileTaskRequest) Implements IFileIOCallback.FileIORequestViaCallback
        Dim LogTaskId As String = cMELRADEX.LogTaskId
        Dim newRequest As FileTaskRequest = Request.CloneExact
        newRequest.ViaServiceBus = True
        ptrFileIORequestViaCallback.Invoke(newRequest)
        cMELRADEX.LogTaskId = LogTaskId
    End Sub
    Public Delegate Sub FileIORequestViaCallbackDelegate(Request As FileTaskRequest)
    Public Shared Property ptrFileIORequestViaCallback As FileIORequestViaCallbackDelegate

#End Region

#Region "ifilioCallback Interface Calls to broker files via the service bus and are handled when received by the service"

    ''' <summary>
    ''' The flagged CloneExact copy goes to ptrFileIOResponse, which is separate from
    ''' ptrFileIOResponseViaService.
    ''' </summary>
    Public Sub FileIOResponse(Request As FileTaskRequest) Implements IFileIOCallback.FileIOResponse
        Dim LogTaskId As String = cMELRADEX.LogTaskId
        Dim newRequest As FileTaskRequest = Request.CloneExact
        newRequest.ViaServiceBus = True
        ptrFileIOResponse.Invoke(newRequest)
        cMELRADEX.LogTaskId = LogTaskId
    End Sub
    Public Delegate Sub FileIOResponseDelegate(Request As FileTaskRequest)
    Public Shared Property ptrFileIOResponse As FileIOResponseDelegate

    ''' <summary>
    ''' The TaskId is forwarded unchanged to the callback-side ping handler.
    ''' </summary>
    Public Sub CallbackPingCopyBlockTask(TaskId As System.Guid) Implements IFileIOCallback.CallbackPingCopyBlockTask
        Dim LogTaskId As String = cMELRADEX.LogTaskId
        ptrCallbackPingCopyBlockTask.Invoke(TaskId)
        cMELRADEX.LogTaskId = LogTaskId
    End Sub
    Public Delegate Sub CallbackPingCopyBlockTaskDelegate(TaskId As System.Guid)
    Public Shared Property ptrCallbackPingCopyBlockTask As CallbackPingCopyBlockTaskDelegate

#End Region

#Region "IFileIOResponse Interface with Reply"
    ''' <summary>
    ''' Each WithReply member forwards to its plain counterpart and then returns Nothing, so the
    ''' handler's work happens but the caller always receives Nothing as the reply.
    ''' </summary>
    Function BrowseResponseWithReply(BrowseRequest As BrowseRequest) As FileTaskRequestReply Implements IFileIOCallback.BrowseResponseWithReply
        Dim resp As FileTaskRequestReply = Nothing
        BrowseResponse(BrowseRequest)
        Return resp
    End Function
    ''' <summary>
    ''' Even though the handler receives a cloned status, Nothing is returned here rather than that
    ''' status.
    ''' </summary>
    Function CallbackConnectionStatusWithReply(ConnectionStatus As ConnectionStatus) As ConnectionStatus Implements IFileIOCallback.CallbackConnectionStatusWithReply
        Dim resp As ConnectionStatus = Nothing
        CallbackConnectionStatus(ConnectionStatus)
        Return resp
    End Function
    ''' <summary>
    ''' The ping is forwarded, and the string result is always Nothing.
    ''' </summary>
    Function CallbackPingCopyBlockTaskWithReply(TaskId As Guid) As String Implements IFileIOCallback.CallbackPingCopyBlockTaskWithReply
        Dim resp As String = Nothing
        CallbackPingCopyBlockTask(TaskId)
        Return resp
    End Function

    ''' <summary>
    ''' Delegates to FileIORequestViaCallback, so the handler gets a flagged copy; the reply is
    ''' Nothing.
    ''' </summary>
    Function FileIORequestViaCallbackWithReply(Request As FileTaskRequest) As FileTaskRequestReply Implements IFileIOCallback.FileIORequestViaCallbackWithReply
        Dim resp As FileTaskRequestReply = Nothing
        FileIORequestViaCallback(Request)
        Return resp
    End Function

    ''' <summary>
    ''' Delegates to FileIOResponse, so the handler gets a flagged copy; the reply is Nothing.
    ''' </summary>
    Function FileIOResponseWithReply(Request As FileTaskRequest) As FileTaskRequestReply Implements IFileIOCallback.FileIOResponseWithReply
        Dim resp As FileTaskRequestReply = Nothing
        FileIOResponse(Request)
        Return resp
    End Function
#End Region
    ''' <summary>
    ''' This runs ptrUpdateServer without keeping cMELRADEX.LogTaskId around the call.
    ''' </summary>
    Public Shared Sub UpdateHubServer(ComputerName As String)
        ptrUpdateServer.Invoke(ComputerName)
    End Sub

#Region "ifilioCallback Interface with reply that are real Callbacks"
    Public Sub CallbackMELRADEXSerialized(MELRADEXSerialized As MELRADEXSerialized) Implements IFileIOCallback.CallbackMELRADEXSerialized
    End Sub

    ''' <summary>
    ''' Returns Nothing without reading the argument.
    ''' </summary>
    Public Function CallbackMELRADEXSerializedWithReply(MELRADEXSerialized As MELRADEXSerialized) As MELRADEXSerialized Implements IFileIOCallback.CallbackMELRADEXSerializedWithReply
        Return Nothing
    End Function
    ''' <summary>
    ''' This does the same steps as the shared ConnectToService and uses the same delegate,
    ''' including setting the flag in place on the caller's ClientData.
    ''' </summary>
    Public Function CallbackConnectToService(Type As Integer, AccessName As String, JobId As System.Guid, JobDisplayId As String, ClientData As FileIOConnectData) As FileIOConnectData Implements IFileIOCallback.CallbackConnectToService
        Dim LogTaskId As String = cMELRADEX.LogTaskId
        'Assume any connect from here is because it went through the bus
        ClientData.ViaServiceBus = True
        CallbackConnectToService = ptrConnectToService(Type, AccessName, JobId, JobDisplayId, ClientData)
        cMELRADEX.LogTaskId = LogTaskId
    End Function

    ''' <summary>
    ''' Shares ptrGetCopyProgress with GetCopyProgress, so both paths reach the same progress
    ''' handler.
    ''' </summary>
    Public Function CallbackGetCopyProgress(CopyProgressRequest As CopyProgressRequest) As FileActionStatus() Implements IFileIOCallback.CallbackGetCopyProgress
        Dim LogTaskId As String = cMELRADEX.LogTaskId

        'If it came in through callback, then pass on via service bus otherwise it'll call this when going from hub to service. (infinity loop)
        CopyProgressRequest.ViaServiceBus = True
        CallbackGetCopyProgress = ptrGetCopyProgress(CopyProgressRequest)
        cMELRADEX.LogTaskId = LogTaskId
    End Function

    ''' <summary>
    ''' The browse request is flagged in place and sent to the same handler as Browse. Nothing is
    ''' returned whatever the handler does, and LogTaskId is not kept across the call.
    ''' </summary>
    Public Function CallbackBrowse(BrowseRequest As BrowseRequest) As FileTaskRequestReply Implements IFileIOCallback.CallbackBrowse
        BrowseRequest.ViaServiceBus = True
        ptrBrowse.Invoke(BrowseRequest)
        Return Nothing
    End Function

    ''' <summary>
    ''' This repeats ExecuteRequest's steps: the handler gets a clone carrying the original
    ''' RequestId.
    ''' </summary>
    Function CallbackExecuteRequest(Request As RequestTrace) As MELRADEXExceptionData Implements IFileIOCallback.CallbackExecuteRequest
        Dim LogTaskId As String = cMELRADEX.LogTaskId
        Dim RequestId As Guid = Request.RequestId
        Dim newRequest As RequestTrace = Request.Clone
        newRequest.RequestId = RequestId
        CallbackExecuteRequest = ptrExecuteRequest(newRequest)
        cMELRADEX.LogTaskId = LogTaskId
    End Function

    ''' <summary>
    ''' This reaches the same status handler as GetServiceStatus, with the arguments unchanged.
    ''' </summary>
    Function CallbackGetServiceStatus(JobId As Guid, ProgramType As Integer, RequestorMachine As String) As IOServiceStatus Implements IFileIOCallback.CallbackGetServiceStatus
        Dim LogTaskId As String = cMELRADEX.LogTaskId
        CallbackGetServiceStatus = ptrGetServiceStatus(JobId, ProgramType, RequestorMachine)
        cMELRADEX.LogTaskId = LogTaskId
    End Function
    ''' <summary>
    ''' This reaches the same credentials handler as SetCredentials and returns its exception data.
    ''' </summary>
    Function CallbackSetCredentials(Credentials As MELRADEXCredentials) As MELRADEXExceptionData Implements IFileIOCallback.CallbackSetCredentials
        Dim LogTaskId As String = cMELRADEX.LogTaskId
        CallbackSetCredentials = ptrSetCredentials(Credentials)
        cMELRADEX.LogTaskId = LogTaskId
    End Function
#End Region

End Class
