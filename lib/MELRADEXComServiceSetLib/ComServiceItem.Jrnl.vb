Imports System.ServiceModel
Imports DorleTra
Imports MELRADEXFileIOShared

' The agent's change-journal service as this program reaches it: requests to watch or query a
' volume's journal go out on a duplex channel, and the journal's answers come back as the set's
' MonitorEvents, QueryJournal, Response and LockListFromService events.
Partial Public Class ComServiceItem

    Private ReadOnly m_JrnlLock As New Object
    ''' <summary>Held over each call on the journal channel (see m_FileIOCallLock).</summary>
    Private ReadOnly m_JrnlCallLock As New Object
    Private m_JrnlFactory As DuplexChannelFactory(Of ISPIFileJrnl)
    Private m_JrnlChannel As ISPIFileJrnl
    Private m_JrnlTracingService As RequestTrace.RequestTypes

    ''' <summary>Journal records the service returned and skipped for this program's last request.</summary>
    Public Property JrnlNumItemsReturned As Long
    Public Property JrnlNumItemsSkipped As Long

    Public ReadOnly Property JrnlConnected As Boolean
        Get
            Dim Channel = m_JrnlChannel
            Return Channel IsNot Nothing AndAlso CType(Channel, ICommunicationObject).State = CommunicationState.Opened
        End Get
    End Property

    ''' <summary>
    ''' Opens the channel to the agent's journal service and asks for its status. True when
    ''' connected; on failure exMELRADEX tells why.
    ''' </summary>
    Public Function JrnlConnectToService(Optional ByRef exMELRADEX As MELRADEXException = Nothing) As Boolean
        SyncLock m_JrnlLock
            If JrnlConnected Then Return True
            Try
                m_JrnlFactory = OpenFactory(Of ISPIFileJrnl)(ParentClass.clsMELRADEXComConfig.ServiceName_JrnlService, New JrnlCallback(Me))
                m_JrnlChannel = m_JrnlFactory.CreateChannel
                CType(m_JrnlChannel, ICommunicationObject).Open()
                Dim Status As JrnlServiceStatus = JrnlCall(Function(Channel) Channel.GetServiceStatus(ParentClass.JobId, 0, MachineName.LocalMachine.ComputerName, ParentClass.m_clsMELRADEX.AssemblyVersion, 0))
                ' A client the service refused has no callback there: its answers would reach no job.
                If Status IsNot Nothing AndAlso (Status.Flags And JrnlServiceStatus.JrnlStatus_Flags.InvalidClientVersion) <> 0 Then
                    Throw New MELRADEXException(ParentClass.m_clsMELRADEX, Nothing, 0, String.Format("The change journal service (version {0}) refused this program's version {1}. ", Status.ServiceVersionString, ParentClass.m_clsMELRADEX.AssemblyVersion),
                                                MELRADEXCommon.EventSeverity.Fatal, MELRADEXCommon.EventCategory.Service, "")
                End If
            Catch ex As Exception
                exMELRADEX = New MELRADEXException(ParentClass.m_clsMELRADEX, ex, 0, String.Format("Unable to connect to the change journal service on {0}. ", DisplayName),
                                                   MELRADEXCommon.EventSeverity.Error, MELRADEXCommon.EventCategory.Service, "")
                JrnlDropConnection()
                Return False
            End Try
        End SyncLock
        Return True
    End Function

    ''' <summary>Closes the channel to the journal service.</summary>
    Public Sub JrnlDropConnection()
        SyncLock m_JrnlLock
            If m_JrnlChannel IsNot Nothing Then
                CType(m_JrnlChannel, ICommunicationObject).Abort()
                m_JrnlChannel = Nothing
            End If
            If m_JrnlFactory IsNot Nothing Then
                m_JrnlFactory.Abort()
                m_JrnlFactory = Nothing
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Calls the journal service with this program's headers. A failure of the channel drops the
    ''' connection, raises ConnectionLost and is thrown on.
    ''' </summary>
    Private Function JrnlCall(Of T)(ServiceCall As Func(Of ISPIFileJrnl, T)) As T
        Dim Channel As ISPIFileJrnl = m_JrnlChannel
        If Channel Is Nothing Then Throw New CommunicationObjectFaultedException(String.Format("Not connected to the change journal service on {0}. ", DisplayName))
        Try
            Using New OperationContextScope(CType(Channel, IContextChannel))
                SetSourceHeaders()
                SyncLock m_JrnlCallLock
                    Return ServiceCall(Channel)
                End SyncLock
            End Using
        Catch ex As Exception When (TypeOf ex Is CommunicationException AndAlso Not TypeOf ex Is FaultException) OrElse TypeOf ex Is TimeoutException
            JrnlDropConnection()
            ParentClass.OnConnectionLost(Me, New MELRADEXException(ParentClass.m_clsMELRADEX, ex, 0, String.Format("The connection to the change journal service on {0} was lost. ", DisplayName),
                                                                   MELRADEXCommon.EventSeverity.Error, MELRADEXCommon.EventCategory.Service, ""),
                                         ParentClass.clsMELRADEXComConfig.ServiceName_JrnlService)
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Queues a request to watch a root path's journal; a refusal is thrown. A program's request
    ''' names its job (the set's JobKey) and its computer when it does not itself: the service keys
    ''' its jobs by JobKey and answers through the callback of the requesting computer.
    ''' </summary>
    Public Sub JrnlQueueMonRequest(Request As RequestMonitor)
        If Request.JobKey = Guid.Empty Then Request.JobKey = If(ParentClass.JobKey <> Guid.Empty, ParentClass.JobKey, ParentClass.JobId)
        If Len(Request.RequesterMachine) = 0 Then Request.RequesterMachine = MachineName.LocalMachine.ComputerName
        Dim Result As MELRADEXExceptionData = JrnlCall(Function(Channel) Channel.QueueRequest(Request))
        If Result IsNot Nothing Then Throw Result.CreateMELRADEXException(ParentClass.m_clsMELRADEX)
    End Sub

    ''' <summary>Queues a query of a volume's journal; the answer comes as the set's QueryJournal event.</summary>
    Public Sub JrnlQueueQueryJournal(Request As RequestMonitor)
        JrnlQueueMonRequest(Request)
    End Sub

    Public Function JrnlTraceRequest(Request As RequestTrace) As MELRADEXExceptionData
        Return JrnlCall(Function(Channel) Channel.ExecuteRequest(Request))
    End Function

    ''' <summary>The trace the journal service runs; setting it asks the service to start or stop tracing.</summary>
    Public Property JrnlTracingService As RequestTrace.RequestTypes
        Get
            Return m_JrnlTracingService
        End Get
        Set(value As RequestTrace.RequestTypes)
            JrnlTraceRequest(New RequestTrace With {.RequestType = value, .JobId = ParentClass.JobId, .JobDisplayId = ParentClass.JobDisplayId})
            m_JrnlTracingService = value
        End Set
    End Property

    ''' <summary>The journal service's calls back to this program, handed to the set's events.</summary>
    <CallbackBehavior(ConcurrencyMode:=ConcurrencyMode.Multiple, UseSynchronizationContext:=False)>
    Private Class JrnlCallback
        Implements ISPIFileJrnlCallback
        Private ReadOnly m_Item As ComServiceItem
        Public Sub New(Item As ComServiceItem)
            m_Item = Item
        End Sub

        Public Sub CallbackLockList(LockList As LockList) Implements ISPIFileJrnlCallback.CallbackLockList
            m_Item.ParentClass.OnLockListFromService(LockList)
        End Sub
        Public Function CallbackLockListWithReply(LockList As LockList) As String Implements ISPIFileJrnlCallback.CallbackLockListWithReply
            CallbackLockList(LockList)
            Return Nothing
        End Function
        Public Function CallbackMonitorEvents(ResponseMon As ResponseMonitorEvents) As Boolean Implements ISPIFileJrnlCallback.CallbackMonitorEvents
            Return m_Item.ParentClass.OnMonitorEvents(ResponseMon)
        End Function
        Public Sub CallbackQueryJournal(ResponseQuery As ResponseQueryJournal) Implements ISPIFileJrnlCallback.CallbackQueryJournal
            m_Item.ParentClass.OnQueryJournal(ResponseQuery)
        End Sub
        Public Function CallbackQueryJournalWithReply(ResponseQuery As ResponseQueryJournal) As String Implements ISPIFileJrnlCallback.CallbackQueryJournalWithReply
            CallbackQueryJournal(ResponseQuery)
            Return Nothing
        End Function
        Public Sub CallbackResponse(ResponseReq As ResponseToRequest) Implements ISPIFileJrnlCallback.CallbackResponse
            m_Item.ParentClass.OnResponse(ResponseReq)
        End Sub
        Public Function CallbackResponseWithReply(ResponseReq As ResponseToRequest) As String Implements ISPIFileJrnlCallback.CallbackResponseWithReply
            CallbackResponse(ResponseReq)
            Return Nothing
        End Function
        ''' <summary>Lock lists the journal service exchanges with this program arrive as LockListFromService.</summary>
        Public Sub CallbackExchangeLockLists(LockList As LockList) Implements ISPIFileJrnlCallback.CallbackExchangeLockLists
            m_Item.ParentClass.OnLockListFromService(LockList)
        End Sub
        Public Function CallbackExchangeLockListsWithReply(LockList As LockList) As String Implements ISPIFileJrnlCallback.CallbackExchangeLockListsWithReply
            CallbackExchangeLockLists(LockList)
            Return ""
        End Function
        ''' <summary>Service-to-service calls: a program queues no journal work and runs no service.</summary>
        Public Function CallbackQueueRequest(Request As RequestMonitor) As MELRADEXExceptionData Implements ISPIFileJrnlCallback.CallbackQueueRequest
            Return New MELRADEXExceptionData(0, "This program takes no journal requests. ", MELRADEXCommon.EventSeverity.Event_Warning)
        End Function
        Public Function CallbackExecuteRequest(Request As RequestTrace) As MELRADEXExceptionData Implements ISPIFileJrnlCallback.CallbackExecuteRequest
            Return m_Item.CallbackTraceRequest(Request)
        End Function
        Public Function CallbackGetServiceStatus(JobId As Guid, ProgramType As Integer, RequestorMachine As String, ClientVersionString As String, ClientFlags As Integer) As JrnlServiceStatus Implements ISPIFileJrnlCallback.CallbackGetServiceStatus
            Return Nothing
        End Function
        Public Sub CallbackMELRADEXSerialized(MELRADEXSerialized As MELRADEXSerialized) Implements ISPIFileJrnlCallback.CallbackMELRADEXSerialized
        End Sub
        Public Function CallbackMELRADEXSerializedWithReply(MELRADEXSerialized As MELRADEXSerialized) As MELRADEXSerialized Implements ISPIFileJrnlCallback.CallbackMELRADEXSerializedWithReply
            Return Nothing
        End Function
    End Class
End Class
