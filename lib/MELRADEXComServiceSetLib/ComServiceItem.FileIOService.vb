Imports System.ServiceModel
Imports System.Threading
Imports DorleTra
Imports MELRADEXComConfigLib
Imports MELRADEXFileIOShared

' What 016's FileIOService and FileTask use of the
' set and its items. An agent's file-IO service keeps, per computer
' that connects to it, the callback channels of that computer's sessions (SaveOperationContext);
' requests and completed requests go back to a computer through its callback when it has one for
' the request's SourceId, else through this program's own connection to its service. Completed
' requests for this program's tasks arrive in EnqueueFileIOResponse and are handed out, in order,
' as CopyBlockEvent.
Partial Public Class ComServiceItem

    ''' <summary>One session of a program connected to this program's file-IO service.</summary>
    Private Class FileIOCallbackSession
        Public SessionId As String
        Public SourceId As Guid
        Public Callback As IFileIOCallback
        Public AgentVersion As Integer
        Public ProgramId As Integer

        Public ReadOnly Property IsOpen As Boolean
            Get
                Dim Channel = TryCast(Callback, ICommunicationObject)
                Return Channel Is Nothing OrElse Channel.State = CommunicationState.Opened
            End Get
        End Property
    End Class

    Private ReadOnly m_FileIOSessions As New List(Of FileIOCallbackSession)

    ''' <summary>The Flags of a computer entry that the service finds or creates to reach a second drive of a computer (value ours).</summary>
    Public Const IsSecondaryDriveConnection As Integer = &H100000

    ''' <summary>The program that connected from this computer last (its ConnectToService type).</summary>
    Public Property ClientType As MELRADEXCommon.MELRADEXProgramIds
    ''' <summary>The network latency to this computer, as its program reported it (SetCredentials).</summary>
    Public Property Latency As Double
    ''' <summary>Set when this program may connect to the computer's service itself rather than only answer its callbacks.</summary>
    Public Property AttemptDirectConnect As Boolean
    ''' <summary>When a deferred direct connection may be tried again (#1/1/1900#: none scheduled yet).</summary>
    Public Property NextDirectConnectAttempt As Date = #1/1/1900#

    ''' <summary>The agent's version, when it reported one.</summary>
    Public Sub SetAgentVersion(Version As Integer)
        If Version <> 0 Then AgentVersion = Version
    End Sub

    ''' <summary>The computer's configuration asks that its clients open the connections (it is not reached from here).</summary>
    Public ReadOnly Property ClientCreatesConnection As Boolean
        Get
            Return ServiceConfig.ClientCreatesConnection
        End Get
    End Property

    ''' <summary>The computer listens on a UDP connection.</summary>
    Public ReadOnly Property HasUdpConnection As Boolean
        Get
            Return ComputerConfig.ListenPorts.Any(Function(p) p.BindingType = BindingTypes.WcfUdp)
        End Get
    End Property

    ''' <summary>The share of the network (a fraction) that copies to this computer may use: its first listening connection's.</summary>
    Public ReadOnly Property LimitPercentOfNet As Double
        Get
            Dim Port = ComputerConfig.ListenPorts.Where(Function(p) p.BindingType <> BindingTypes.WcfUdp).OrderBy(Function(p) If(p.BindingType = BindingTypes.WcfNetTcp, 0, 1)).FirstOrDefault
            Return If(Port Is Nothing, ParentClass.SystemLimitPercentOfNet, Port.LimitPercentOfNet)
        End Get
    End Property

    ''' <summary>The largest block sent to this computer's service: what its largest message holds beside the header.</summary>
    Public ReadOnly Property RecommendedBlockSize As Integer
        Get
            Return MELRADEXComConfig.DefaultIOMaxBuffSize - MELRADEXComConfig.DefaultMaxBuffSize
        End Get
    End Property

#Region "Callback sessions of the programs connected to this program's service"
    ''' <summary>
    ''' Keeps the callback channel of the session that Context belongs to (the program's
    ''' ConnectToService), under the program's SourceId. A session without a callback (a one-way
    ''' transport) is not kept.
    ''' </summary>
    Public Sub SaveOperationContext(Context As OperationContext, SourceId As Guid, AgentVersion As Integer, ProgramId As Integer)
        If Context Is Nothing Then Return
        Dim Callback As IFileIOCallback
        Try
            Callback = Context.GetCallbackChannel(Of IFileIOCallback)()
        Catch ex As InvalidOperationException
            Return
        End Try
        If Callback Is Nothing Then Return
        Dim SessionId As String = If(Context.SessionId, "")
        SyncLock m_FileIOSessions
            m_FileIOSessions.RemoveAll(Function(s) s.SessionId = SessionId)
            m_FileIOSessions.Add(New FileIOCallbackSession With {.SessionId = SessionId, .SourceId = SourceId, .Callback = Callback,
                                                                 .AgentVersion = AgentVersion, .ProgramId = ProgramId})
        End SyncLock
    End Sub

    ''' <summary>Forgets the callback sessions of one program (it connects again with a new one).</summary>
    Public Sub FileIODropCallbacksForSourceId(SourceId As Guid)
        SyncLock m_FileIOSessions
            m_FileIOSessions.RemoveAll(Function(s) s.SourceId = SourceId)
        End SyncLock
    End Sub

    ''' <summary>Forgets one session's callback (the program disconnected).</summary>
    Public Sub FileIODropCallbackSession(SessionId As String)
        SyncLock m_FileIOSessions
            m_FileIOSessions.RemoveAll(Function(s) s.SessionId = If(SessionId, ""))
        End SyncLock
    End Sub

    ''' <summary>The program SourceId has an open callback session.</summary>
    Public Function FileIOAnyCallbackConnections(SourceId As Guid) As Boolean
        Return CallbackSessionFor(SourceId) IsNot Nothing
    End Function

    ''' <summary>Some connection with this computer is open: this program's own, or a session of one of its programs.</summary>
    Public Function FileIOAnyConnectionFullyOpen() As Boolean
        If FileIOConnected Then Return True
        SyncLock m_FileIOSessions
            Return m_FileIOSessions.Any(Function(s) s.IsOpen)
        End SyncLock
    End Function

    ''' <summary>The SourceId of the program whose session this is (Guid.Empty: none known).</summary>
    Public Function SourceIdFromSessionId(SessionId As String) As Guid
        SyncLock m_FileIOSessions
            Dim Session = m_FileIOSessions.FirstOrDefault(Function(s) s.SessionId = If(SessionId, ""))
            Return If(Session Is Nothing, Guid.Empty, Session.SourceId)
        End SyncLock
    End Function

    Private Function CallbackSessionFor(SourceId As Guid) As FileIOCallbackSession
        If SourceId = Guid.Empty Then Return Nothing
        SyncLock m_FileIOSessions
            m_FileIOSessions.RemoveAll(Function(s) Not s.IsOpen)
            Return m_FileIOSessions.LastOrDefault(Function(s) s.SourceId = SourceId)
        End SyncLock
    End Function

    ''' <summary>
    ''' Calls a program's callback with this program's headers (and a file task's, for Request). A failure of the channel forgets the
    ''' session and is thrown on.
    ''' </summary>
    Private Sub CallbackCall(Session As FileIOCallbackSession, CallbackCall As Action(Of IFileIOCallback), Optional Request As FileTaskRequest = Nothing)
        Try
            Dim Channel = TryCast(Session.Callback, IContextChannel)
            If Channel Is Nothing Then
                CallbackCall(Session.Callback)
            Else
                Using New OperationContextScope(Channel)
                    SetSourceHeaders()
                    If Request IsNot Nothing Then SharedHelper.SetFileTaskHeaders(Request)
                    CallbackCall(Session.Callback)
                End Using
            End If
        Catch ex As Exception When (TypeOf ex Is CommunicationException AndAlso Not TypeOf ex Is FaultException) OrElse TypeOf ex Is TimeoutException OrElse TypeOf ex Is ObjectDisposedException
            FileIODropCallbackSession(Session.SessionId)
            Throw
        End Try
    End Sub
#End Region

#Region "Requests and completed requests to this computer"
    ''' <summary>
    ''' Sends a file task to this computer: through the callback of its program SourceId when it
    ''' has one, else through this program's connection to its service. With ResponseExpected the
    ''' call returns the completed request (through the callback as the 3-argument form does through
    ''' the connection: that computer's service returns it to this one's FileIOResponseViaService);
    ''' with AllowAsync a one-way request may be sent on another thread (a failure then drops the
    ''' connection, which raises ConnectionLost).
    ''' </summary>
    Public Function FileIOFileTaskRequest(Request As FileTaskRequest, ResponseExpected As Boolean, AllowAsync As Boolean, TimeoutMS As Integer) As FileTaskRequest
        Dim Session = CallbackSessionFor(Request.SourceId)
        If Session Is Nothing Then
            If AllowAsync AndAlso Not ResponseExpected Then
                FileIOChannel()
                Dim LogTaskId As String = ParentClass.m_clsMELRADEX.LogTaskId
                Tasks.Task.Run(Sub()
                                   Try
                                       ParentClass.m_clsMELRADEX.LogTaskId = LogTaskId
                                       FileIOFileTaskRequest(Request, False, TimeoutMS)
                                   Catch ex As Exception
                                       FileIOConnectionLost(ex)
                                   End Try
                               End Sub)
                Return Request
            End If
            Return FileIOFileTaskRequest(Request, ResponseExpected, TimeoutMS)
        End If
        If Not ResponseExpected Then
            CallbackCall(Session, Sub(Callback) Callback.FileIORequestViaCallback(Request), Request)
            Return Request
        End If
        Dim Wait As ComServiceSet.FileIOWait = ComServiceSet.FileIOWaitBegin(Request.RequestId)
        Try
            Dim Reply As FileTaskRequestReply = Nothing
            CallbackCall(Session, Sub(Callback) Reply = Callback.FileIORequestViaCallbackWithReply(Request), Request)
            If Reply IsNot Nothing AndAlso Reply.exData IsNot Nothing Then
                Request.exData = Reply.exData
                Return Request
            End If
            Return FileIOCompleted(TryCast(FileIOWaitEnd(Wait, TimeoutMS, Request.ex, Session), FileTaskRequest), Request)
        Finally
            ComServiceSet.FileIOWaitDrop(Request.RequestId)
        End Try
    End Function

    ''' <summary>
    ''' Returns a completed request to the program that sent it: through the callback of its program
    ''' SourceId, to this program's own tasks (the local computer, no SourceId) through the set's
    ''' EnqueueFileIOResponse, else through this program's connection to the computer's service.
    ''' </summary>
    Public Sub FileIOResponse(Request As FileTaskRequest)
        Dim Session = CallbackSessionFor(Request.SourceId)
        If Session IsNot Nothing Then
            CallbackCall(Session, Sub(Callback) Callback.FileIOResponse(Request), Request)
        ElseIf Request.SourceId = Guid.Empty AndAlso Me Is ParentClass.LocalServiceItem Then
            ParentClass.EnqueueFileIOResponse(Request)
        Else
            Dim Channel As IFileIOService = FileIOChannel()
            Try
                Using New OperationContextScope(CType(Channel, IContextChannel))
                    SetSourceHeaders()
                    SharedHelper.SetFileTaskHeaders(Request)
                    Channel.FileIOResponseViaService(Request)
                End Using
            Catch ex As Exception When (TypeOf ex Is CommunicationException AndAlso Not TypeOf ex Is FaultException) OrElse TypeOf ex Is TimeoutException
                FileIOConnectionLost(ex)
                Throw
            End Try
        End If
    End Sub

    ''' <summary>Tells a remote copy-block task that its origin task still runs (through the callback of SourceId, else this program's connection).</summary>
    Public Sub FileIOPingCopyBlockTask(TaskId As Guid, JobId As Guid, SourceId As Guid)
        Dim Session = CallbackSessionFor(SourceId)
        If Session IsNot Nothing Then
            CallbackCall(Session, Sub(Callback) Callback.CallbackPingCopyBlockTask(TaskId))
            Return
        End If
        Dim Channel As IFileIOService
        Try
            Channel = FileIOChannel()
        Catch ex As CommunicationObjectFaultedException
            Throw New CommunicationObjectFaultedException(String.Format("{0} (job {1})", ex.Message, JobId), ex)
        End Try
        Using New OperationContextScope(CType(Channel, IContextChannel))
            SetSourceHeaders()
            Channel.PingCopyBlockTask(TaskId)
        End Using
    End Sub

    Private Sub FileIOConnectionLost(ex As Exception)
        FileIODropConnection()
        ParentClass.OnConnectionLost(Me, New MELRADEXException(ParentClass.m_clsMELRADEX, ex, 0, String.Format("The connection to the file-IO service on {0} was lost. ", DisplayName),
                                                               MELRADEXCommon.EventSeverity.Error, MELRADEXCommon.EventCategory.Service, ""),
                                     MELRADEXComConfig.ServiceName_FileIOService)
    End Sub

    ''' <summary>The deferred direct connection that FileTask starts in the background (its times are kept by the caller).</summary>
    Public Sub DoDeferredConnect()
        FileIOConnectToService(Guid.Empty, Nothing, ParentClass.JobId, ParentClass.JobDisplayId, True)
    End Sub
#End Region

#Region "Connection tests"
    ''' <summary>Asks the status service for its status on the connection DestConfigId (empty: the first listening one), on a channel of its own.</summary>
    Public Sub StatusTestConnection(DestConfigId As Guid, ByRef Result As MELRADEXException, ByRef ocConnection As OutboundConnection)
        TestConnection(Of ISPIStatus)(ParentClass.clsMELRADEXComConfig.ServiceName_StatusService, "status", Me, DestConfigId, Result, ocConnection,
                                      Sub(Channel) Channel.GetServiceStatus(ParentClass.JobId, 0, MachineName.LocalMachine.ComputerName, ParentClass.m_clsMELRADEX.AssemblyVersion, 0))
    End Sub

    ''' <summary>The journal service's test, as StatusTestConnection.</summary>
    Public Sub JrnlTestConnection(DestConfigId As Guid, ByRef Result As MELRADEXException, ByRef ocConnection As OutboundConnection)
        TestConnection(Of ISPIFileJrnl)(ParentClass.clsMELRADEXComConfig.ServiceName_JrnlService, "change journal", New JrnlCallback(Me), DestConfigId, Result, ocConnection,
                                        Sub(Channel) Channel.GetServiceStatus(ParentClass.JobId, 0, MachineName.LocalMachine.ComputerName, ParentClass.m_clsMELRADEX.AssemblyVersion, 0))
    End Sub

    ''' <summary>The file-IO service's test, as StatusTestConnection, asking for its status for job JobId.</summary>
    Public Sub FileIOTestConnection(DestConfigId As Guid, ByRef Result As MELRADEXException, ByRef ocConnection As OutboundConnection, JobId As Guid, JobDisplayId As String)
        TestConnection(Of IFileIOService)(MELRADEXComConfig.ServiceName_FileIOService, String.Format("file-IO (job {0})", JobDisplayId), RalveTec.SPIIOBus.CallbackFileIO, DestConfigId, Result, ocConnection,
                                          Sub(Channel) Channel.GetServiceStatus(JobId, ParentClass.m_clsMELRADEX.MELRADEXProgramId, MachineName.LocalMachine.ComputerName),
                                          MELRADEXComConfig.DefaultIOMaxBuffSize)
    End Sub

    Private Sub TestConnection(Of TChannel)(ServiceName As String, What As String, Callback As Object, DestConfigId As Guid,
                                            ByRef Result As MELRADEXException, ByRef ocConnection As OutboundConnection, TestCall As Action(Of TChannel),
                                            Optional MaxMessageSize As Integer = MELRADEXComConfig.DefaultMaxBuffSize)
        Result = Nothing
        ocConnection = Nothing
        Dim Factory As DuplexChannelFactory(Of TChannel) = Nothing
        Try
            ServiceEndpoint(ServiceName, ocConnection, DestConfigId)
            Factory = OpenFactory(Of TChannel)(ServiceName, Callback, DestConfigId, MaxMessageSize)
            Dim Channel As TChannel = Factory.CreateChannel
            CType(Channel, ICommunicationObject).Open()
            Using New OperationContextScope(CType(Channel, IContextChannel))
                SetSourceHeaders()
                TestCall(Channel)
            End Using
            CType(Channel, ICommunicationObject).Close()
        Catch ex As Exception
            Result = New MELRADEXException(ParentClass.m_clsMELRADEX, ex, 0, String.Format("Unable to connect to the {0} service on {1}. ", What, DisplayName),
                                           MELRADEXCommon.EventSeverity.Error, MELRADEXCommon.EventCategory.Service, "")
        Finally
            If Factory IsNot Nothing Then Factory.Abort()
        End Try
    End Sub
#End Region

    ''' <summary>Asks the agent's status service to start or stop a trace.</summary>
    Public Function StatusTraceRequest(Request As RequestTrace) As MELRADEXExceptionData
        Return StatusCall(Function(Channel) Channel.TraceRequest(Request))
    End Function
End Class

Partial Public Class ComServiceSet
    ''' <summary>A completed request for a task of this program, or a block request between tasks (raised in the order they arrived).</summary>
    Public Event CopyBlockEvent(Request As FileTaskRequest)

    Private ReadOnly m_FileIOResponses As New Queue(Of FileTaskRequest)
    Private m_FileIOResponseThread As Thread
    Private ReadOnly m_Retransmits As New Queue(Of Date)
    ''' <summary>The span over which RetransmitsPerSecond counts (ours).</summary>
    Private Shared ReadOnly s_RetransmitSpan As TimeSpan = TimeSpan.FromSeconds(10)

    ''' <summary>
    ''' Takes a completed request (or a block request) for this program's tasks; a thread of the
    ''' set hands each on as CopyBlockEvent, in order, so the caller returns at once.
    ''' </summary>
    Public Sub EnqueueFileIOResponse(Request As FileTaskRequest)
        If Request Is Nothing Then Return
        ' A caller that waits for this request (FileIOFileTaskRequest with WaitForReply) takes it.
        If FileIOWaitComplete(Request.RequestId, Request) Then Return
        SyncLock m_FileIOResponses
            m_FileIOResponses.Enqueue(Request)
            If m_FileIOResponseThread Is Nothing Then
                m_FileIOResponseThread = New Thread(AddressOf FileIOResponseThread) With {.IsBackground = True, .Name = "FileIOResponses"}
                m_FileIOResponseThread.Start()
            End If
            Monitor.Pulse(m_FileIOResponses)
        End SyncLock
    End Sub

    Private Sub FileIOResponseThread()
        Do
            Dim Request As FileTaskRequest
            SyncLock m_FileIOResponses
                While m_FileIOResponses.Count = 0
                    Monitor.Wait(m_FileIOResponses)
                End While
                Request = m_FileIOResponses.Dequeue
            End SyncLock
            If Request.FileAction = FileTaskRequest.ActionRequests.RequestForFileBlockResend Then
                SyncLock m_Retransmits
                    m_Retransmits.Enqueue(Date.UtcNow)
                End SyncLock
            End If
            Try
                RaiseEvent CopyBlockEvent(Request)
            Catch ex As Exception
                MELRADEXCommonSource.MELRADEX_AssertNotify(ex)
            End Try
        Loop
    End Sub

    ''' <summary>Block resends asked of this program's tasks per second, over the last ten seconds.</summary>
    Public ReadOnly Property RetransmitsPerSecond As Double
        Get
            SyncLock m_Retransmits
                Dim Since As Date = Date.UtcNow - s_RetransmitSpan
                While m_Retransmits.Count > 0 AndAlso m_Retransmits.Peek < Since
                    m_Retransmits.Dequeue()
                End While
                Return m_Retransmits.Count / s_RetransmitSpan.TotalSeconds
            End SyncLock
        End Get
    End Property

    ''' <summary>Drops the job's completed requests that wait to be handed on; each dropped request raises RequestAborted.</summary>
    Public Sub AbortJobRequests(JobId As Guid)
        Dim Aborted As New List(Of FileTaskRequest)
        SyncLock m_FileIOResponses
            Dim Kept As New List(Of FileTaskRequest)
            For Each Request In m_FileIOResponses
                If Request.JobId = JobId Then Aborted.Add(Request) Else Kept.Add(Request)
            Next
            m_FileIOResponses.Clear()
            For Each Request In Kept
                m_FileIOResponses.Enqueue(Request)
            Next
        End SyncLock
        For Each Request In Aborted
            ReleaseBuffers(Request)
            FileIORequestAborted(Request.RequestId)
        Next
    End Sub

    ''' <summary>Gives the data blocks that a request carries back to the buffer pool.</summary>
    Public Sub ReleaseBuffers(Request As FileTaskRequest)
        If Request Is Nothing Then Return
        If Request.Buffer IsNot Nothing Then BufferManager.ReleaseBuffer(Request.Buffer.Buffer)
        If Request.FileBuffers IsNot Nothing Then
            For Each Block As FileBuffer In Request.FileBuffers
                If Block IsNot Nothing Then BufferManager.ReleaseBuffer(Block.Buffer)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Disposes a wait handle that its other thread has signalled; one that is not signalled may
    ''' still be waited on or set there, so it is kept and never disposed.
    ''' </summary>
    Public Shared Sub DisposeWaitHandleIfSignaled(Handle As ManualResetEvent)
        If Handle Is Nothing Then Return
        If Handle.WaitOne(0) Then
            Handle.Dispose()
        Else
            OrphanManualResetEvent(Handle)
        End If
    End Sub
End Class
