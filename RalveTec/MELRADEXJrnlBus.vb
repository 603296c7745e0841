' Gives the journal service two ways into one set of host handlers: shared methods that can be
' called directly in-process, and instance methods that implement ISPIFileJrnlCallback for service
' callbacks. Both kinds read the same shared delegate fields. The host must assign the ptr*
' properties before any traffic arrives, because dispatch calls each delegate without a Nothing
' check; GetJournalOperationContext is the one exception. For lock lists, trace requests and
' monitor events, RequestId is read from the original and written onto the clone before dispatch.
' The WithReply variants run the plain callback and then return Nothing or an empty string, not a
' reply built by the handler.
Imports System.ComponentModel
Imports System.ServiceModel
Imports DorleTra
Imports MELRADEXCommonSource
Imports MELRADEXFileIOShared

''' <summary>
''' Relays journal-service traffic to handlers that the host registers in the shared ptr*
''' properties. Each incoming object is cloned before the handoff, so a handler never receives
''' the caller's instance. cMELRADEX.LogTaskId is saved before each handler call and written
''' back after it.
''' </summary>
Public Class MELRADEXJrnlBus
    Implements ISPIFileJrnlCallback

#Region "The Callback"
    ''' <summary>
    ''' Each delegate type fixes the signature a host handler needs to be stored in the matching
    ''' ptr* property. The values returned by the ExecuteRequest, GetServiceStatus, QueueRequest and
    ''' MonitorEvents handlers are passed back to callers unchanged.
    ''' </summary>
    Public Delegate Sub ExchangeLockListsDelegate(LockList As LockList)
    Public Delegate Function ExecuteRequestDelegate(Request As RequestTrace) As MELRADEXExceptionData
    Public Delegate Function GetServiceStatusDelegate(JobId As Guid, ProgramType As Integer, RequestorMachine As String, ClientVersionString As String, ClientFlags As Integer) As JrnlServiceStatus
    Public Delegate Function QueueRequestDelegate(Request As RequestMonitor) As MELRADEXExceptionData
    Public Delegate Sub ReleaseDestinationFileLockDelegate(FullPathUpper As String)

    Public Delegate Sub CallbackLockListDelegate(LockList As LockList)
    Public Delegate Function CallbackMonitorEventsDelegate(ResponseMon As ResponseMonitorEvents) As Boolean
    Public Delegate Sub CallbackQueryJournalDelegate(ResponseQuery As ResponseQueryJournal)
    Public Delegate Sub CallbackResponseDelegate(ResponseReq As ResponseToRequest)
    ''' <summary>
    ''' Maps a machine name to an OperationContext; its handler is the only one the class checks for
    ''' Nothing before calling.
    ''' </summary>
    Public Delegate Function GetServiceOperationContextDelegate(MachineName As String) As OperationContext

    ''' <summary>
    ''' The instance is created once, when the class is first used. Instance methods read only
    ''' shared handler fields, so any instance dispatches the same way as this one.
    ''' </summary>
    Public Shared ReadOnly Property CallbackJrnl As New MELRADEXJrnlBus

    ''' <summary>
    ''' Handler storage is Shared, so one assignment serves every instance and every shared entry
    ''' point. A replaced handler is picked up on the next call, and there is no locking around the
    ''' reads or writes.
    ''' </summary>
    Private Shared _ptrExchangeLockLists As ExchangeLockListsDelegate
    Private Shared _ptrExecuteRequest As ExecuteRequestDelegate
    Private Shared _ptrGetServiceStatus As GetServiceStatusDelegate
    Private Shared _ptrQueueRequest As QueueRequestDelegate

    Private Shared _ptrCallbackLockList As CallbackLockListDelegate
    Private Shared _ptrCallbackMonitorEvents As CallbackMonitorEventsDelegate
    Private Shared _ptrCallbackQueryJournal As CallbackQueryJournalDelegate
    Private Shared _ptrCallbackResponse As CallbackResponseDelegate
    Private Shared _ptrGetJournalOperationContext As GetServiceOperationContextDelegate
    Private Shared _ptrReleaseDestinationFileLock As ReleaseDestinationFileLockDelegate

    Public Shared Property ptrExchangeLockLists() As ExchangeLockListsDelegate
        Set(ByVal value As ExchangeLockListsDelegate)
            _ptrExchangeLockLists = value
        End Set
        Get
            Return _ptrExchangeLockLists
        End Get
    End Property

    Public Shared Property ptrExecuteRequest() As ExecuteRequestDelegate
        Set(ByVal value As ExecuteRequestDelegate)
            _ptrExecuteRequest = value
        End Set
        Get
            Return _ptrExecuteRequest
        End Get
    End Property

    Public Shared Property ptrGetServiceStatus() As GetServiceStatusDelegate
        Set(ByVal value As GetServiceStatusDelegate)
            _ptrGetServiceStatus = value
        End Set
        Get
            Return _ptrGetServiceStatus
        End Get
    End Property

    Public Shared Property ptrQueueRequest() As QueueRequestDelegate
        Set(ByVal value As QueueRequestDelegate)
            _ptrQueueRequest = value
        End Set
        Get
            Return _ptrQueueRequest
        End Get
    End Property


    Public Shared Property ptrCallbackLockList() As CallbackLockListDelegate
        Set(ByVal value As CallbackLockListDelegate)
            _ptrCallbackLockList = value
        End Set
        Get
            Return _ptrCallbackLockList
        End Get
    End Property
    Public Shared Property ptrCallbackMonitorEvents() As CallbackMonitorEventsDelegate
        Set(ByVal value As CallbackMonitorEventsDelegate)
            _ptrCallbackMonitorEvents = value
        End Set
        Get
            Return _ptrCallbackMonitorEvents
        End Get
    End Property
    Public Shared Property ptrCallbackQueryJournal() As CallbackQueryJournalDelegate
        Set(ByVal value As CallbackQueryJournalDelegate)
            _ptrCallbackQueryJournal = value
        End Set
        Get
            Return _ptrCallbackQueryJournal
        End Get
    End Property
    Public Shared Property ptrCallbackResponse() As CallbackResponseDelegate
        Set(ByVal value As CallbackResponseDelegate)
            _ptrCallbackResponse = value
        End Set
        Get
            Return _ptrCallbackResponse
        End Get
    End Property
    Public Shared Property ptrGetJournalOperationContext() As GetServiceOperationContextDelegate
        Set(ByVal value As GetServiceOperationContextDelegate)
            _ptrGetJournalOperationContext = value
        End Set
        Get
            Return _ptrGetJournalOperationContext
        End Get
    End Property
    ''' <summary>
    ''' Read only by ReleaseDestinationFileLock, which passes the path through with no clone and no
    ''' LogTaskId save.
    ''' </summary>
    Public Shared Property ptrReleaseDestinationFileLock() As ReleaseDestinationFileLockDelegate
        Set(ByVal value As ReleaseDestinationFileLockDelegate)
            _ptrReleaseDestinationFileLock = value
        End Set
        Get
            Return _ptrReleaseDestinationFileLock
        End Get
    End Property

#End Region


    ''' <summary>
    ''' Dispatches a copy of the lock list with ViaServiceBus set to True on the copy only, so the
    ''' caller's list keeps its original flag. A Nothing argument fails with NullReferenceException
    ''' at the RequestId read, before the handler runs.
    ''' </summary>
    Public Shared Sub ExchangeLockLists(LockList As LockList)

        ' The restore below is not in a Finally block. If the handler throws, LogTaskId keeps
        ' whatever value the handler left and the exception reaches the caller.
        Dim priorLogTaskId = cMELRADEX.LogTaskId
        ' RequestId is taken from the original before cloning and assigned to the copy, so the
        ' copy carries the caller's id whatever Clone does with that field.
        Dim tempId = LockList.RequestId
        Dim templist = LockList.Clone
        templist.RequestId = tempId
        templist.ViaServiceBus = True
        ptrExchangeLockLists.Invoke(templist)
        cMELRADEX.LogTaskId = priorLogTaskId

    End Sub
    ''' <summary>
    ''' Same copy-and-restore pattern as ExchangeLockLists, but ViaServiceBus is left as Clone
    ''' produced it. The handler's MELRADEXExceptionData is returned unchanged, including Nothing.
    ''' </summary>
    Public Shared Function ExecuteRequest(Request As RequestTrace) As MELRADEXExceptionData
        Dim ex As MELRADEXExceptionData
        Dim priorLogTaskId = cMELRADEX.LogTaskId
        Dim tempId = Request.RequestId
        Dim tempReq = Request.Clone
        tempReq.RequestId = tempId
        ex = ptrExecuteRequest(tempReq)
        cMELRADEX.LogTaskId = priorLogTaskId
        Return ex
    End Function
    ''' <summary>
    ''' No clone is made, and none is needed for isolation: Guid and Integer arguments are passed by
    ''' value, and .NET strings are immutable.
    ''' </summary>
    Public Shared Function GetServiceStatus(JobId As Guid, ProgramType As Integer, RequestorMachine As String, ClientVersionString As String, ClientFlags As Integer) As JrnlServiceStatus

        Dim serviceStatus As JrnlServiceStatus
        Dim priorLogTaskId = cMELRADEX.LogTaskId

        serviceStatus = ptrGetServiceStatus(JobId, ProgramType, RequestorMachine, ClientVersionString, ClientFlags)
        cMELRADEX.LogTaskId = priorLogTaskId

        Return serviceStatus

    End Function
    ''' <summary>
    ''' Sets ViaServiceBus on the copy but does not re-copy RequestId, so the copy's RequestId is
    ''' whatever Clone produced.
    ''' </summary>
    Public Shared Function QueueRequest(Request As RequestMonitor) As MELRADEXExceptionData
        Dim ex As MELRADEXExceptionData
        Dim priorLogTaskId = cMELRADEX.LogTaskId

        Dim tmpReq As RequestMonitor = Request.Clone
        tmpReq.ViaServiceBus = True

        ex = ptrQueueRequest(tmpReq)
        cMELRADEX.LogTaskId = priorLogTaskId

        Return ex
    End Function
    ''' <summary>
    ''' Unlike the other dispatchers, this passes the argument straight through and does not save or
    ''' restore LogTaskId. If no handler is registered, Invoke on Nothing throws
    ''' NullReferenceException.
    ''' </summary>
    Public Shared Sub ReleaseDestinationFileLock(FullPathUpper As String)
        ptrReleaseDestinationFileLock.Invoke(FullPathUpper)
    End Sub

#Region "ISPIFileJrnlCallback Members"
    ''' <summary>
    ''' Shared twin of CallbackQueryJournal. Both route to ptrCallbackQueryJournal, so in-process
    ''' callers and service callbacks reach the same handler.
    ''' </summary>
    Public Shared Sub QueryMonitor(queryResponse As ResponseQueryJournal)
        Dim priorLogTaskId = cMELRADEX.LogTaskId
        Dim tempQuery As ResponseQueryJournal = queryResponse.Clone
        ptrCallbackQueryJournal.Invoke(tempQuery)
        cMELRADEX.LogTaskId = priorLogTaskId
    End Sub
    ''' <summary>
    ''' Shared twin of CallbackResponse and routes to the same handler. No RequestId is carried over
    ''' here; the copy holds only what Clone gives it.
    ''' </summary>
    Public Shared Sub Response(requestResponse As ResponseToRequest)
        Dim priorLogTaskId = cMELRADEX.LogTaskId
        Dim tempRequest As ResponseToRequest = requestResponse.Clone
        ptrCallbackResponse.Invoke(tempRequest)
        cMELRADEX.LogTaskId = priorLogTaskId
    End Sub
    ''' <summary>
    ''' Returns the handler's Boolean result unchanged. If ptrCallbackMonitorEvents is Nothing, the
    ''' call throws NullReferenceException before any value is returned.
    ''' </summary>
    Public Shared Function MonitorEvents(Events As ResponseMonitorEvents) As Boolean

        Dim FindOK As Boolean
        Dim priorLogTaskId = cMELRADEX.LogTaskId
        Dim tempId = Events.RequestId
        Dim tempEvents = Events.Clone
        tempEvents.RequestId = tempId
        FindOK = ptrCallbackMonitorEvents(tempEvents)
        cMELRADEX.LogTaskId = priorLogTaskId
        Return FindOK

    End Function
    ''' <summary>
    ''' Shared twin of CallbackLockList, with the same RequestId carry-over and the same
    ''' ptrCallbackLockList handler.
    ''' </summary>
    Public Shared Sub LockList(List As LockList)
        Dim priorLogTaskId = cMELRADEX.LogTaskId
        Dim tempId = List.RequestId
        Dim tempList = List.Clone
        tempList.RequestId = tempId
        ptrCallbackLockList.Invoke(tempList)
        cMELRADEX.LogTaskId = priorLogTaskId
    End Sub


#End Region

#Region "ISPIFileJrnlCallback Members"

    ''' <summary>
    ''' Entry point the service calls through ISPIFileJrnlCallback. Apart from being an instance
    ''' method, it behaves exactly like the shared LockList.
    ''' </summary>
    Public Sub CallbackLockList(LockList As LockList) Implements ISPIFileJrnlCallback.CallbackLockList
        Dim priorLogTaskId = cMELRADEX.LogTaskId
        Dim tempId = LockList.RequestId
        Dim tempList = LockList.Clone
        tempList.RequestId = tempId
        ptrCallbackLockList.Invoke(tempList)
        cMELRADEX.LogTaskId = priorLogTaskId
    End Sub

    ''' <summary>
    ''' Instance counterpart of MonitorEvents; the Boolean from the handler goes back to the service
    ''' unchanged.
    ''' </summary>
    Public Function CallbackMonitorEvents(ResponseMon As ResponseMonitorEvents) As Boolean Implements ISPIFileJrnlCallback.CallbackMonitorEvents
        Dim FindOK As Boolean
        Dim priorLogTaskId = cMELRADEX.LogTaskId
        Dim tempId = ResponseMon.RequestId
        Dim tempEvents = ResponseMon.Clone
        tempEvents.RequestId = tempId
        FindOK = ptrCallbackMonitorEvents(tempEvents)
        cMELRADEX.LogTaskId = priorLogTaskId
        Return FindOK
    End Function

    ''' <summary>
    ''' Instance counterpart of QueryMonitor; the handler receives a clone of the response, not the
    ''' service's object.
    ''' </summary>
    Public Sub CallbackQueryJournal(ResponseQuery As ResponseQueryJournal) Implements ISPIFileJrnlCallback.CallbackQueryJournal
        Dim priorLogTaskId = cMELRADEX.LogTaskId
        Dim tempQuery As ResponseQueryJournal = ResponseQuery.Clone
        ptrCallbackQueryJournal.Invoke(tempQuery)
        cMELRADEX.LogTaskId = priorLogTaskId
    End Sub

    ''' <summary>
    ''' Instance counterpart of Response, with the same clone-only handoff and no RequestId
    ''' carry-over.
    ''' </summary>
    Public Sub CallbackResponse(ResponseReq As ResponseToRequest) Implements ISPIFileJrnlCallback.CallbackResponse
        Dim priorLogTaskId = cMELRADEX.LogTaskId
        Dim tempRequest As ResponseToRequest = ResponseReq.Clone
        ptrCallbackResponse.Invoke(tempRequest)
        cMELRADEX.LogTaskId = priorLogTaskId
    End Sub

    ''' <summary>
    ''' XMLReply is never assigned, so the service always gets Nothing back; all the work happens in
    ''' CallbackLockList.
    ''' </summary>
    Public Function CallbackLockListWithReply(LockList As LockList) As String Implements ISPIFileJrnlCallback.CallbackLockListWithReply
        Dim XMLReply As String = Nothing
        CallbackLockList(LockList)
        Return XMLReply
    End Function

    ''' <summary>
    ''' Same pattern as CallbackLockListWithReply: it delegates to CallbackQueryJournal and returns
    ''' Nothing.
    ''' </summary>
    Public Function CallbackQueryJournalWithReply(ResponseQuery As ResponseQueryJournal) As String Implements ISPIFileJrnlCallback.CallbackQueryJournalWithReply
        Dim XMLReply As String = Nothing
        CallbackQueryJournal(ResponseQuery)
        Return XMLReply
    End Function

    ''' <summary>
    ''' Delegates to CallbackResponse and returns Nothing, whatever the handler did.
    ''' </summary>
    Public Function CallbackResponseWithReply(ResponseReq As ResponseToRequest) As String Implements ISPIFileJrnlCallback.CallbackResponseWithReply
        Dim XMLReply As String = Nothing
        CallbackResponse(ResponseReq)
        Return XMLReply
    End Function

    ''' <summary>
    ''' When no handler is registered this returns Nothing rather than throwing. For example, before
    ''' the host assigns ptrGetJournalOperationContext, any MachineName yields Nothing, so callers
    ''' must handle a Nothing context.
    ''' </summary>
    Public Shared Function GetJournalOperationContext(MachineName As String) As OperationContext
        If ptrGetJournalOperationContext Is Nothing Then Return Nothing
        Return ptrGetJournalOperationContext(MachineName)
    End Function


    ''' <summary>
    ''' Reaches the same handler as QueueRequest, but the copy keeps whatever ViaServiceBus value
    ''' Clone gave it. A request arriving here can therefore carry a different flag than one
    ''' arriving through the shared path.
    ''' </summary>
    Public Function CallbackQueueRequest(Request As RequestMonitor) As MELRADEXExceptionData Implements ISPIFileJrnlCallback.CallbackQueueRequest
        Dim ex As MELRADEXExceptionData
        Dim priorLogTaskId = cMELRADEX.LogTaskId
        Dim tmpReq As RequestMonitor = Request.Clone
        ex = ptrQueueRequest(tmpReq)
        cMELRADEX.LogTaskId = priorLogTaskId
        Return ex
    End Function

    ''' <summary>
    ''' Same dispatch as ExchangeLockLists, except that ViaServiceBus on the copy is not set to
    ''' True.
    ''' </summary>
    Public Sub CallbackExchangeLockLists(LockList As LockList) Implements ISPIFileJrnlCallback.CallbackExchangeLockLists
        Dim priorLogTaskId = cMELRADEX.LogTaskId
        Dim tempId = LockList.RequestId
        Dim tempList = LockList.Clone
        tempList.RequestId = tempId
        ptrExchangeLockLists.Invoke(tempList)
        cMELRADEX.LogTaskId = priorLogTaskId
    End Sub

    ''' <summary>
    ''' Repeats CallbackExchangeLockLists inline and then returns an empty string. A caller testing
    ''' the reply with Is Nothing gets False here, but True from the other WithReply methods.
    ''' </summary>
    Public Function CallbackExchangeLockListsWithReply(LockList As LockList) As String Implements ISPIFileJrnlCallback.CallbackExchangeLockListsWithReply
        Dim priorLogTaskId = cMELRADEX.LogTaskId
        Dim tempId = LockList.RequestId
        Dim tempList = LockList.Clone
        tempList.RequestId = tempId
        ptrExchangeLockLists.Invoke(tempList)
        cMELRADEX.LogTaskId = priorLogTaskId

        Return ""
    End Function

    ''' <summary>
    ''' Instance counterpart of ExecuteRequest: RequestId is carried onto the clone and the
    ''' handler's MELRADEXExceptionData is returned as is.
    ''' </summary>
    Public Function CallbackExecuteRequest(Request As RequestTrace) As MELRADEXExceptionData Implements ISPIFileJrnlCallback.CallbackExecuteRequest
        Dim ex As MELRADEXExceptionData
        Dim priorLogTaskId = cMELRADEX.LogTaskId
        Dim tempId = Request.RequestId
        Dim tempReq = Request.Clone
        tempReq.RequestId = tempId
        ex = ptrExecuteRequest(tempReq)
        cMELRADEX.LogTaskId = priorLogTaskId
        Return ex
    End Function

    ''' <summary>
    ''' Instance counterpart of GetServiceStatus; the five values go straight to the handler and its
    ''' JrnlServiceStatus comes back unchanged.
    ''' </summary>
    Public Function CallbackGetServiceStatus(JobId As Guid, ProgramType As Integer, RequestorMachine As String, ClientVersionString As String, ClientFlags As Integer) As JrnlServiceStatus Implements ISPIFileJrnlCallback.CallbackGetServiceStatus
        Dim serviceStatus As JrnlServiceStatus
        Dim priorLogTaskId = cMELRADEX.LogTaskId
        serviceStatus = ptrGetServiceStatus(JobId, ProgramType, RequestorMachine, ClientVersionString, ClientFlags)
        cMELRADEX.LogTaskId = priorLogTaskId
        Return serviceStatus
    End Function

    Public Sub CallbackMELRADEXSerialized(MELRADEXSerialized As MELRADEXSerialized) Implements ISPIFileJrnlCallback.CallbackMELRADEXSerialized
    End Sub
    Public Function CallbackMELRADEXSerializedWithReply(MELRADEXSerialized As MELRADEXSerialized) As MELRADEXSerialized Implements ISPIFileJrnlCallback.CallbackMELRADEXSerializedWithReply
        Return Nothing
    End Function

#End Region

End Class
