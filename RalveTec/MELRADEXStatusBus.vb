' Routes status-bus traffic to handler delegates that the host assigns at runtime to the shared
' ptr properties, covering both the shared request methods and the ISPIStatusCallback instance
' callbacks. Most forwarding methods save cMELRADEX.LogTaskId, clone the incoming object, invoke
' the matching handler and then write the saved task id back. Many of them also mark the clone
' ViaServiceBus, and some copy RequestId from the original onto the clone. A single shared
' instance, exposed through CallbackStatus, is the callback object, so inbound callbacks and
' outbound requests reach the same handler set. Each handler must be assigned before its
' forwarding method runs.
Imports System.ServiceModel
Imports DorleTra
Imports MELRADEXCommonSource
Imports MELRADEXFileIOShared

''' <summary>
''' Instance members satisfy ISPIStatusCallback for incoming callbacks, while shared members are the
''' outbound request entry points; several pairs share a single handler.
''' </summary>
Public Class MELRADEXStatusBus
	Implements MELRADEXFileIOShared.ISPIStatusCallback
#Region "Delegates"
	''' <summary>
	''' Handler signatures the host supplies; each matches one forwarding method below, with the
	''' request object passed as the sole or first argument.
	''' </summary>
	Public Delegate Function SubscribeDelegate(ByVal Request As SubscribeRequest) As MELRADEXExceptionData
	Public Delegate Function TraceRequestDelegate(ByVal Request As RequestTrace) As MELRADEXExceptionData
	Public Delegate Function PublishDelegate(ByVal PublisherInfo As PublisherInfo) As MELRADEXExceptionData
	Public Delegate Function GetConfigurationDelegate(ByVal Options As Integer) As String
	Public Delegate Function GetServiceStatusDelegate(ByVal JobId As Guid, _
		ByVal ProgramType As Integer, ByVal RequestorMachine As String, ByVal ClientVersionString As String, _
		ByVal ClientFlags As Integer) As StatusServiceStatus
	Public Delegate Sub RestartServiceDelegate(ByVal AuthKey As String)
	Public Delegate Function SendCommandDelegate(ByVal CommandRequest As CommandRequest) As MELRADEXExceptionData
	Public Delegate Function SendCommandResponseDelegate(ByVal CommandRequest As CommandRequest) As MELRADEXExceptionData
	Public Delegate Function MergeConfigCallbackDelegate(ByVal ConnectionDB As String, _
		ByVal JobDisplayId As String, ByVal Options As Integer) As MELRADEXExceptionData
	Public Delegate Function GetServiceOperationContextDelegate(ByVal MachineName As String) As OperationContext
	Public Delegate Sub CallbackCommandCompletedDelegate(ByVal CommandRequest As CommandRequest, _
		ByVal ComServiceId As Guid)
	Public Delegate Sub CallbackCommandDelegate(ByVal CommandRequest As CommandRequest, _
		ByVal ComServiceId As Guid)
	Public Delegate Function CallbackLicenseUpdateDelegate(ByVal ServiceLicenses As LicenseUpdate) As LicenseUpdate
	Public Delegate Sub CallbackObjectChangedDelegate(ByVal ObjectChange As ObjectChange, ByVal ComServiceId As Guid)
	Public Delegate Sub CallbackStatusPackagesDelegate(ByVal StatusPackages() As MELRADEXFileIOShared.StatusPackage, _
		ByVal ComServiceId As Guid)
	Public Delegate Sub CallbackStatusPublisherRequestDelegate(ByVal StatusNeedChangeInfo As PublisherRequest)
#End Region

	''' <summary>
	''' Created when the class is first used; pass this object wherever an ISPIStatusCallback is
	''' needed so all callbacks land in the shared handlers.
	''' </summary>
	Private Shared _CallbackStatus As New MELRADEXStatusBus
	Public Shared ReadOnly Property CallbackStatus() As MELRADEXStatusBus
		Get
			Return _CallbackStatus
		End Get
	End Property

	''' <summary>
	''' Process-wide handler slots; assigning a property replaces the stored delegate, and the
	''' forwarding methods read it at call time, so a later assignment takes effect on the next
	''' call.
	''' </summary>
	Public Shared Property ptrSubscribe() As SubscribeDelegate
	Public Shared Property ptrTraceRequest() As TraceRequestDelegate
	Public Shared Property ptrPublish() As PublishDelegate
	Public Shared Property ptrSendCommand() As SendCommandDelegate
	Public Shared Property ptrSendCommandResponse() As SendCommandResponseDelegate
	Public Shared Property ptrGetServiceStatus() As GetServiceStatusDelegate
	Public Shared Property ptrGetConfiguration() As GetConfigurationDelegate
	Public Shared Property ptrRestartService() As RestartServiceDelegate
	Public Shared Property ptrCallbackCommand() As CallbackCommandDelegate
	Public Shared Property ptrCallbackCommandCompleted() As CallbackCommandCompletedDelegate
	Public Shared Property ptrCallbackLicenseUpdate() As CallbackLicenseUpdateDelegate
	Public Shared Property ptrCallbackObjectChanged() As CallbackObjectChangedDelegate
	Public Shared Property ptrCallbackStatusPackages() As CallbackStatusPackagesDelegate
	Public Shared Property ptrCallbackStatusPublisherRequest() As CallbackStatusPublisherRequestDelegate
	Public Shared Property ptrGetServiceOperationContext() As GetServiceOperationContextDelegate
	Public Shared Property ptrMergeConfigCallback() As MergeConfigCallbackDelegate

	''' <summary>
	''' LogTaskId is saved before the handler runs and written back after it returns, so a task id
	''' set by the handler does not carry over into the caller's later logging. For example, if it
	''' is "A" on entry and the handler sets "B", the caller sees "A" again on return.
	''' </summary>
	Public Shared Function GetConfiguration(ByVal Options As Integer) As String
		Dim OldTaskId As String
		OldTaskId = cMELRADEX.LogTaskId
		GetConfiguration = ptrGetConfiguration.Invoke(Options)
		cMELRADEX.LogTaskId = OldTaskId
	End Function

	''' <summary>
	''' All five arguments go to the handler unchanged, and its StatusServiceStatus is returned as
	''' is.
	''' </summary>
	Public Shared Function GetServiceStatus(ByVal JobId As Guid, ByVal ProgramType As Integer, _
		ByVal RequestorMachine As String, ByVal ClientVersionString As String, _
		ByVal ClientFlags As Integer) As StatusServiceStatus
		Dim OldTaskId As String
		OldTaskId = cMELRADEX.LogTaskId
		GetServiceStatus = ptrGetServiceStatus.Invoke(JobId, ProgramType, _
			RequestorMachine, ClientVersionString, ClientFlags)
		cMELRADEX.LogTaskId = OldTaskId
	End Function

	Public Shared Function Publish(ByVal PublisherInfo As PublisherInfo) As MELRADEXExceptionData
		Dim OldTaskId As String
		Dim RequestId As Guid
		Dim Publisher As PublisherInfo

		OldTaskId = cMELRADEX.LogTaskId
		' The id is read from the caller's object before cloning and written onto the clone, so
		' the forwarded copy carries the caller's RequestId whatever Clone does with that field.
		RequestId = PublisherInfo.RequestId
		Publisher = PublisherInfo.Clone
		Publisher.RequestId = RequestId
		' Only the clone is flagged, so the caller's PublisherInfo keeps its own ViaServiceBus
		' value and the handler can tell the request came through the bus.
		Publisher.ViaServiceBus = True
		Publish = ptrPublish.Invoke(Publisher)
		cMELRADEX.LogTaskId = OldTaskId
	End Function

	''' <summary>
	''' The key goes to the handler exactly as given; no return value comes back to the caller.
	''' </summary>
	Public Shared Sub RestartService(ByVal AuthKey As String)
		Dim OldTaskId As String

		OldTaskId = cMELRADEX.LogTaskId
		ptrRestartService.Invoke(AuthKey)
		cMELRADEX.LogTaskId = OldTaskId
	End Sub

	Public Shared Function SendCommand(ByVal CommandRequest As CommandRequest) As MELRADEXExceptionData
		Dim OldTaskId As String
		Dim Command As CommandRequest

		OldTaskId = cMELRADEX.LogTaskId
		' Cloning before setting the flag keeps ViaServiceBus off the caller's CommandRequest. No
		' RequestId is copied back here, unlike Publish.
		Command = CommandRequest.Clone
		Command.ViaServiceBus = True
		SendCommand = ptrSendCommand.Invoke(Command)
		cMELRADEX.LogTaskId = OldTaskId
	End Function

	''' <summary>
	''' Routed to ptrSendCommandResponse rather than ptrSendCommand, so completions and new commands
	''' can be handled by separate delegates.
	''' </summary>
	Public Shared Function SendCommandCompletion(ByVal CommandResponse As CommandRequest) As MELRADEXExceptionData
		Dim OldTaskId As String
		Dim Command As CommandRequest

		OldTaskId = cMELRADEX.LogTaskId
		Command = CommandResponse.Clone
		Command.ViaServiceBus = True
		SendCommandCompletion = ptrSendCommandResponse.Invoke(Command)
		cMELRADEX.LogTaskId = OldTaskId
	End Function

	Public Shared Function SendConfiguration(ByVal Config As String) As MELRADEXExceptionData
		Throw New System.NotImplementedException("SendConfiguration is not implemented on the Service Bus.")
	End Function

	''' <summary>
	''' Same steps as Publish: keep the original RequestId, clone, reapply the id, flag as
	''' bus-routed, forward.
	''' </summary>
	Public Shared Function Subscribe(ByVal Request As SubscribeRequest) As MELRADEXExceptionData
		Dim OldTaskId As String
		Dim RequestId As Guid
		Dim SubRequest As SubscribeRequest

		OldTaskId = cMELRADEX.LogTaskId
		RequestId = Request.RequestId
		SubRequest = Request.Clone
		SubRequest.RequestId = RequestId
		SubRequest.ViaServiceBus = True
		Subscribe = ptrSubscribe.Invoke(SubRequest)
		cMELRADEX.LogTaskId = OldTaskId
	End Function

	''' <summary>
	''' Like Subscribe, except that the clone is not flagged ViaServiceBus.
	''' </summary>
	Public Shared Function TraceRequest(ByVal Request As RequestTrace) As MELRADEXExceptionData
		Dim OldTaskId As String
		Dim RequestId As Guid
		Dim Trace As RequestTrace

		OldTaskId = cMELRADEX.LogTaskId
		RequestId = Request.RequestId
		Trace = Request.Clone
		Trace.RequestId = RequestId
		TraceRequest = ptrTraceRequest.Invoke(Trace)
		cMELRADEX.LogTaskId = OldTaskId
	End Function

	''' <summary>
	''' An inbound command is cloned and flagged as bus-routed, then handed to ptrCallbackCommand
	''' along with the sending service's id.
	''' </summary>
	Public Sub CallbackCommand(ByVal CommandRequest As CommandRequest, ByVal ComServiceId As Guid) Implements ISPIStatusCallback.CallbackCommand
		Dim OldTaskId As String
		Dim Command As CommandRequest

		OldTaskId = cMELRADEX.LogTaskId
		Command = CommandRequest.Clone
		Command.ViaServiceBus = True
		ptrCallbackCommand.Invoke(Command, ComServiceId)
		cMELRADEX.LogTaskId = OldTaskId
	End Sub

	''' <summary>
	''' Mirrors CallbackCommand but goes to the completion handler; the caller's object is not
	''' modified.
	''' </summary>
	Public Sub CallbackCommandCompleted(ByVal CommandRequest As CommandRequest, ByVal ComServiceId As Guid) Implements ISPIStatusCallback.CallbackCommandCompleted
		Dim OldTaskId As String
		Dim Command As CommandRequest

		OldTaskId = cMELRADEX.LogTaskId
		Command = CommandRequest.Clone
		Command.ViaServiceBus = True
		ptrCallbackCommandCompleted.Invoke(Command, ComServiceId)
		cMELRADEX.LogTaskId = OldTaskId
	End Sub

	Public Function CallbackLicenseUpdate(ByVal ServiceLicenses As LicenseUpdate) As LicenseUpdate Implements ISPIStatusCallback.CallbackLicenseUpdate
		Throw New System.NotImplementedException("CallbackLicenseUpdate is not implemented on the Service Bus.")
	End Function

	''' <summary>
	''' The change is cloned but neither flagged nor given a restored id before it reaches the
	''' handler.
	''' </summary>
	Public Sub CallbackObjectChanged(ByVal ObjectChange As ObjectChange, ByVal ComServiceId As Guid) Implements ISPIStatusCallback.CallbackObjectChanged
		Dim OldTaskId As String
		Dim Change As ObjectChange

		OldTaskId = cMELRADEX.LogTaskId
		Change = ObjectChange.Clone
		ptrCallbackObjectChanged.Invoke(Change, ComServiceId)
		cMELRADEX.LogTaskId = OldTaskId
	End Sub

	Public Sub CallbackStatusPackages(ByVal StatusPackages() As MELRADEXFileIOShared.StatusPackage, ByVal ComServiceId As Guid) Implements ISPIStatusCallback.CallbackStatusPackages
		Throw New System.NotImplementedException("The Service Bus does not implement CallbackStatusPackages.")
	End Sub

	''' <summary>
	''' The local variable shares its name with its type; the clone receives the original RequestId
	''' but is not flagged ViaServiceBus.
	''' </summary>
	Public Sub CallbackStatusPublisherRequest(ByVal StatusNeedChangeInfo As PublisherRequest) Implements ISPIStatusCallback.CallbackStatusPublisherRequest
		Dim OldTaskId As String
		Dim RequestId As Guid
		Dim PublisherRequest As PublisherRequest

		OldTaskId = cMELRADEX.LogTaskId
		RequestId = StatusNeedChangeInfo.RequestId
		PublisherRequest = StatusNeedChangeInfo.Clone
		PublisherRequest.RequestId = RequestId
		ptrCallbackStatusPublisherRequest.Invoke(PublisherRequest)
		cMELRADEX.LogTaskId = OldTaskId
	End Sub

	''' <summary>
	''' Checks for an unset handler: when ptrGetServiceOperationContext is Nothing the method
	''' returns Nothing without invoking anything, whereas every other forwarding method invokes its
	''' handler directly.
	''' </summary>
	Public Shared Function GetServiceOperationContext(ByVal MachineName As String) As OperationContext
		If ptrGetServiceOperationContext Is Nothing Then
			Return Nothing
		Else
			Return ptrGetServiceOperationContext.Invoke(MachineName)
		End If
	End Function

	''' <summary>
	''' Unlike the other forwarders, this one neither saves nor restores LogTaskId and does not
	''' clone; the three arguments and the handler's result pass straight through.
	''' </summary>
	Public Function MergeConfigCallback(ByVal ConnectionDB As String, _
		ByVal JobDisplayId As String, ByVal Options As Integer) As MELRADEXExceptionData Implements ISPIStatusCallback.MergeConfigCallback
		Return ptrMergeConfigCallback.Invoke(ConnectionDB, JobDisplayId, Options)
	End Function

	''' <summary>
	''' Each WithReply variant sets its string result to Nothing first and then runs the matching
	''' one-way callback, so a normal return always yields Nothing and the callback's own cloning
	''' and task-id steps still apply.
	''' </summary>
	Public Function CallbackCommandCompletedWithReply(ByVal CommandRequest As CommandRequest, ByVal ComServiceId As Guid) As String Implements ISPIStatusCallback.CallbackCommandCompletedWithReply
		CallbackCommandCompletedWithReply = Nothing
		CallbackCommandCompleted(CommandRequest, ComServiceId)
	End Function

	''' <summary>
	''' Delegates to CallbackCommand, which clones, flags and forwards to ptrCallbackCommand.
	''' </summary>
	Public Function CallbackCommandWithReply(ByVal CommandRequest As CommandRequest, ByVal ComServiceId As Guid) As String Implements ISPIStatusCallback.CallbackCommandWithReply
		CallbackCommandWithReply = Nothing
		CallbackCommand(CommandRequest, ComServiceId)
	End Function

	''' <summary>
	''' Delegates to CallbackObjectChanged; the reply string stays Nothing.
	''' </summary>
	Public Function CallbackObjectChangedWithReply(ByVal ObjectChange As ObjectChange, ByVal ComServiceId As Guid) As String Implements ISPIStatusCallback.CallbackObjectChangedWithReply
		CallbackObjectChangedWithReply = Nothing
		CallbackObjectChanged(ObjectChange, ComServiceId)
	End Function

	Public Function CallbackStatusPackagesWithReply(ByVal StatusPackages() As StatusPackage, ByVal ComServiceId As Guid) As String Implements ISPIStatusCallback.CallbackStatusPackagesWithReply
		CallbackStatusPackagesWithReply = Nothing
		CallbackStatusPackages(StatusPackages, ComServiceId)
	End Function

	''' <summary>
	''' Delegates to CallbackStatusPublisherRequest, which carries the RequestId onto the forwarded
	''' clone.
	''' </summary>
	Public Function CallbackStatusPublisherRequestWithReply(ByVal StatusNeedChangeInfo As PublisherRequest) As String Implements ISPIStatusCallback.CallbackStatusPublisherRequestWithReply
		CallbackStatusPublisherRequestWithReply = Nothing
		CallbackStatusPublisherRequest(StatusNeedChangeInfo)
	End Function

	Public Sub CallbackMELRADEXSerialized(ByVal MELRADEXSerialized As MELRADEXSerialized) Implements ISPIStatusCallback.CallbackMELRADEXSerialized
		Throw New System.NotImplementedException()
	End Sub

	Public Function CallbackMELRADEXSerializedWithReply(ByVal MELRADEXSerialized As MELRADEXSerialized) As MELRADEXSerialized _
		Implements ISPIStatusCallback.CallbackMELRADEXSerializedWithReply
		Throw New System.NotImplementedException()
	End Function

	''' <summary>
	''' Inbound twin of the shared TraceRequest: the same steps and the same ptrTraceRequest
	''' handler, so inbound and outbound trace requests reach one delegate.
	''' </summary>
	Public Function CallbackTraceRequest(ByVal Request As RequestTrace) As MELRADEXExceptionData Implements ISPIStatusCallback.CallbackTraceRequest
		Dim OldTaskId As String
		Dim RequestId As Guid
		Dim TraceRequest As RequestTrace

		OldTaskId = cMELRADEX.LogTaskId
		RequestId = Request.RequestId
		TraceRequest = Request.Clone
		TraceRequest.RequestId = RequestId
		CallbackTraceRequest = ptrTraceRequest.Invoke(TraceRequest)
		cMELRADEX.LogTaskId = OldTaskId
	End Function

	''' <summary>
	''' Shares ptrGetServiceStatus with the shared GetServiceStatus, so a status request arriving as
	''' a callback is answered by the same handler as a direct call.
	''' </summary>
	Public Function CallbackGetServiceStatus(ByVal JobId As Guid, ByVal ProgramType As Integer, _
		ByVal RequestorMachine As String, ByVal ClientVersionString As String, _
		ByVal ClientFlags As Integer) As StatusServiceStatus Implements ISPIStatusCallback.CallbackGetServiceStatus
		Dim OldTaskId As String

		OldTaskId = cMELRADEX.LogTaskId
		CallbackGetServiceStatus = ptrGetServiceStatus.Invoke(JobId, ProgramType, _
			RequestorMachine, ClientVersionString, ClientFlags)
		cMELRADEX.LogTaskId = OldTaskId
	End Function

	''' <summary>
	''' Shares ptrRestartService with the shared RestartService, with the same save and restore of
	''' LogTaskId around the call.
	''' </summary>
	Public Sub CallbackRestartService(ByVal AuthKey As String) Implements ISPIStatusCallback.CallbackRestartService
		Dim OldTaskId As String

		OldTaskId = cMELRADEX.LogTaskId
		ptrRestartService.Invoke(AuthKey)
		cMELRADEX.LogTaskId = OldTaskId
	End Sub

End Class
