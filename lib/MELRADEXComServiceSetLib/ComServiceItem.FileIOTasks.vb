Imports System.ServiceModel
Imports System.Threading
Imports DorleTra
Imports MELRADEXFileIOShared

' The members of the file-IO service's client side that
' 028 SyncQMgrLib and 019 QuaroTo call. The channel is opened by the file-IO connection
' (ComServiceItem.FileIOClient.vb); without it every request is refused with a communication
' error, which the queue manager records on the request. A caller that waits for a request's
' completion gets it from the service's callback (FileIOResponse, through SPIIOBus and the set's
' EnqueueFileIOResponse), matched by RequestId.
Partial Public Class ComServiceItem

    ''' <summary>The form in which the queue manager calls FileIOFileTaskRequest asynchronously.</summary>
    Public Delegate Function FileIOFileTaskRequestDelegate(Request As FileTaskRequest, WaitForReply As Boolean, TimeoutMS As Integer) As FileTaskRequest

    Private m_FileIOChannel As IFileIOService
    ''' <summary>
    ''' Held over each call on the file-IO channel that waits for its reply (StatusCall and JrnlCall
    ''' hold their channels' own): Mono's duplex client channel hands each reply that arrives to the
    ''' call that asked first, from a queue that it does not lock, so two such calls at once on one
    ''' channel can take each other's reply or lose one (that call then fails on its timeout).
    ''' </summary>
    Private ReadOnly m_FileIOCallLock As New Object

    ''' <summary>Set while the agent asks that new file copies wait until its current copy ends.</summary>
    Public Property DelayFileCopies As Boolean

    Public ReadOnly Property FileIOConnected As Boolean
        Get
            Dim Channel = m_FileIOChannel
            Return Channel IsNot Nothing AndAlso CType(Channel, ICommunicationObject).State = CommunicationState.Opened
        End Get
    End Property

    Private Function FileIOChannel() As IFileIOService
        Dim Channel As IFileIOService = m_FileIOChannel
        If Channel Is Nothing OrElse Not FileIOConnected Then Throw New CommunicationObjectFaultedException(String.Format("Not connected to the file-IO service on {0}. ", DisplayName))
        Return Channel
    End Function

    ''' <summary>
    ''' Sends a file task to the agent's file-IO service (its FileIORequest). With WaitForReply the
    ''' call waits, up to TimeoutMS, for the completed request that the service returns through this
    ''' program's callback (FileIOResponse) and returns it, its errors as live exceptions (ex and each
    ''' path's ResultEx). The service's refusal comes back in the request's exData; a wait that ends
    ''' without the completed request (the connection closed, the time is up, the request was given
    ''' up) returns the request sent with the reason in ex. Without WaitForReply the completed request
    ''' reaches the set's CopyBlockEvent.
    ''' </summary>
    Public Function FileIOFileTaskRequest(Request As FileTaskRequest, Optional WaitForReply As Boolean = False, Optional TimeoutMS As Integer = 600000) As FileTaskRequest
        Dim Channel As IFileIOService = FileIOChannel()
        ' The service answers the computer a request came from (its ReturnRequestThread compares
        ' this name with the sender's): a program's own request starts here.
        If Len(Request.OriginComServerName) = 0 Then Request.OriginComServerName = MachineName.LocalMachine.ComputerName
        ' The service runs a request under its job's state (the credentials the job connected
        ' with): a program's request that names no job is the program's own job's.
        If Request.JobId = Guid.Empty Then Request.JobId = ParentClass.JobId : Request.JobDisplayId = ParentClass.JobDisplayId
        If Not WaitForReply Then
            Using New OperationContextScope(CType(Channel, IContextChannel))
                SetSourceHeaders()
                SharedHelper.SetFileTaskHeaders(Request)
                Channel.FileIORequest(Request)
            End Using
            Return Request
        End If
        Dim Wait As ComServiceSet.FileIOWait = ComServiceSet.FileIOWaitBegin(Request.RequestId)
        Try
            Dim Reply As FileTaskRequestReply
            Using New OperationContextScope(CType(Channel, IContextChannel))
                SetSourceHeaders()
                SharedHelper.SetFileTaskHeaders(Request)
                SyncLock m_FileIOCallLock
                    Reply = Channel.FileIORequestWithReply(Request)
                End SyncLock
            End Using
            If Reply IsNot Nothing AndAlso Reply.exData IsNot Nothing Then
                Request.exData = Reply.exData
                Return Request
            End If
            Return FileIOCompleted(TryCast(FileIOWaitEnd(Wait, TimeoutMS, Request.ex), FileTaskRequest), Request)
        Finally
            ComServiceSet.FileIOWaitDrop(Request.RequestId)
        End Try
    End Function

    ''' <summary>The completed request (Done) as the callers read it, or the request sent where none came.</summary>
    Private Function FileIOCompleted(Done As FileTaskRequest, Request As FileTaskRequest) As FileTaskRequest
        If Done Is Nothing Then Return Request
        ' The service sent its errors as data; the callers read them as exceptions.
        If Done.exData IsNot Nothing Then
            Done.ex = Done.exData.CreateMELRADEXException(ParentClass.m_clsMELRADEX)
            Done.exData = Nothing
        End If
        If Done.ActionPaths IsNot Nothing Then
            For Each Path As ActionPath In Done.ActionPaths.Where(Function(p) p IsNot Nothing AndAlso p.ResultExData IsNot Nothing)
                Path.ResultEx = Path.ResultExData.CreateMELRADEXException(ParentClass.m_clsMELRADEX)
                Path.ResultExData = Nothing
            Next
        End If
        Return Done
    End Function

    ''' <summary>
    ''' Waits, up to TimeoutMS and while the connection to the file-IO service (or the callback
    ''' Session the request went through) stays open, for the answer that Wait was registered for
    ''' and returns it; without one it returns Nothing and the reason in Reason.
    ''' </summary>
    Private Function FileIOWaitEnd(Wait As ComServiceSet.FileIOWait, TimeoutMS As Long, ByRef Reason As MELRADEXException, Optional Session As FileIOCallbackSession = Nothing) As Object
        Dim Waited As Stopwatch = Stopwatch.StartNew
        Dim Why As String = Nothing
        Dim Category As MELRADEXCommon.EventCategory
        SyncLock Wait
            Do While Wait.Response Is Nothing
                If Wait.Aborted Then
                    Why = "The request was given up before the file-IO service on {0} completed it. "
                    Category = MELRADEXCommon.EventCategory.Cancel
                ElseIf If(Session Is Nothing, Not FileIOConnected, Not Session.IsOpen) Then
                    Why = "The connection to the file-IO service on {0} closed before the service completed the request. "
                    Category = MELRADEXCommon.EventCategory.ServiceConnectionFailure
                ElseIf Waited.ElapsedMilliseconds >= TimeoutMS Then
                    Why = "The file-IO service on {0} did not complete the request in time. "
                    Category = MELRADEXCommon.EventCategory.Timeout
                End If
                If Why IsNot Nothing Then
                    Reason = New MELRADEXException(ParentClass.m_clsMELRADEX, Nothing, 0, String.Format(Why, DisplayName), MELRADEXCommon.EventSeverity.Error, Category, "")
                    Return Nothing
                End If
                ' The connection is looked at again every second.
                Monitor.Wait(Wait, CInt(Math.Min(1000, TimeoutMS - Waited.ElapsedMilliseconds)))
            Loop
            Return Wait.Response
        End SyncLock
    End Function

    Public Function GetIOServiceStatus() As IOServiceStatus
        Dim Channel As IFileIOService = FileIOChannel()
        Using New OperationContextScope(CType(Channel, IContextChannel))
            SetSourceHeaders()
            SyncLock m_FileIOCallLock
                Return Channel.GetServiceStatus(ParentClass.JobId, ParentClass.m_clsMELRADEX.MELRADEXProgramId, MachineName.LocalMachine.ComputerName)
            End SyncLock
        End Using
    End Function

    ''' <summary>The copies of this program's job that the agent is running (its GetCopyProgress).</summary>
    Public Function GetCopyProgress() As FileActionStatus()
        Dim Channel As IFileIOService = FileIOChannel()
        Using New OperationContextScope(CType(Channel, IContextChannel))
            SetSourceHeaders()
            SyncLock m_FileIOCallLock
                Return Channel.GetCopyProgress(New CopyProgressRequest With {.JobId = ParentClass.JobId})
            End SyncLock
        End Using
    End Function

    ''' <summary>The version of the agent's file-IO service and of its remote differential compression, as it reported them.</summary>
    Public Property FileSvcDLLVersion As String = ""
    Public Property RDCVersion As Integer

    ''' <summary>The computer of this service.</summary>
    Public ReadOnly Property MachineName As MachineName
        Get
            Return New MachineName(ComServerName)
        End Get
    End Property

    ''' <summary>
    ''' A stored credential value as it goes to the agent: values stay as stored; the agent's
    ''' file-IO service decrypts those it marked ("*7") with its own key.
    ''' </summary>
    Public Function ProcessValue(Item As String) As String
        Return Item
    End Function

    ''' <summary>Reads this computer's configuration again from the configuration set.</summary>
    Public Sub RefreshComputerConfig()
        ComputerConfig = ParentClass.clsMELRADEXComConfig.FindOrCreateComputerConfig(ComServerName)
    End Sub

    ''' <summary>
    ''' A request for what the agent finds itself (a path, a server, a volume, a folder listing), sent
    ''' for this program's job with the credentials the agent works under.
    ''' </summary>
    Private Function NewInfoRequest(Action As FileTaskRequest.ActionRequests, Reg1 As String, Reg2 As String) As FileTaskRequest
        Return New FileTaskRequest With {.RequestId = Guid.NewGuid, .FileAction = Action, .ActionPaths = New ActionPath() {},
                                         .JobId = ParentClass.JobId, .JobDisplayId = ParentClass.JobDisplayId,
                                         .ComServerName = ComServerName, .ComServiceAccessName = AccessName, .AgentReg1 = Reg1, .AgentReg2 = Reg2}
    End Function

    ''' <summary>
    ''' Sends an information request and waits for it (up to the connection's timeout); its error,
    ''' or the connection's, goes to exMELRADEX. Nothing when no completed request came back.
    ''' </summary>
    Private Function InfoRequest(Request As FileTaskRequest, ByRef exMELRADEX As MELRADEXException) As FileTaskRequest
        Dim Done As FileTaskRequest
        Try
            Done = FileIOFileTaskRequest(Request, True, CInt(CType(FileIOChannel(), IContextChannel).OperationTimeout.TotalMilliseconds))
        Catch ex As Exception
            exMELRADEX = New MELRADEXException(ParentClass.m_clsMELRADEX, ex, 0, String.Format("The file-IO service on {0} could not be asked for {1}. ", DisplayName, Request.FileAction),
                                               MELRADEXCommon.EventSeverity.Error, MELRADEXCommon.EventCategory.Service, "")
            Return Nothing
        End Try
        If Done.exData IsNot Nothing Then Done.ex = Done.exData.CreateMELRADEXException(ParentClass.m_clsMELRADEX)
        exMELRADEX = Done.ex
        Return If(Done Is Request, Nothing, Done)
    End Function

    ''' <summary>What the agent knows of a server (its ServerInfo request); its error goes to exMELRADEX.</summary>
    Public Function GetServerInfo(ServerName As String, Reg1 As String, Reg2 As String, Privileges As Integer, ByRef exMELRADEX As MELRADEXException) As ServerInfo
        Dim Request As FileTaskRequest = NewInfoRequest(FileTaskRequest.ActionRequests.ServerInfo, Reg1, Reg2)
        Request.ServerInfo = New ServerInfo With {.ServerName = ServerName}
        Return If(InfoRequest(Request, exMELRADEX), Request).ServerInfo
    End Function

    ''' <summary>
    ''' What the agent finds of a path (its PathInfo request); Nothing, with the error in
    ''' exMELRADEX, where it found nothing. IsLocal tells whether the path lies on the agent's computer.
    ''' </summary>
    Public Function GetFilePathInfo(Path As String, ByRef IsLocal As Boolean, CheckEncrypted As Boolean, CheckArchive As Boolean, ArchVersion As Integer,
                                    Flags As Integer, ServerName As String, Privileges As Integer, Reg1 As String, Reg2 As String,
                                    ByRef exMELRADEX As MELRADEXException) As MELRADEXPathInfo
        Dim Request As FileTaskRequest = NewInfoRequest(FileTaskRequest.ActionRequests.PathInfo, Reg1, Reg2)
        Request.PathInfo = New MELRADEXPathInfo(Path, False, False, ArchVersion) With {.NetType = Flags}
        If Len(ServerName) > 0 Then Request.PathInfo.SetServerName(ServerName)
        Dim Done As FileTaskRequest = InfoRequest(Request, exMELRADEX)
        If Done Is Nothing OrElse Done.ex IsNot Nothing Then Return Nothing
        IsLocal = String.Compare(Done.PathInfo.ServerName(), ComServerName, True) = 0
        Return Done.PathInfo
    End Function
End Class

Partial Public Class ComServiceSet
    ''' <summary>A server name that means this computer ("", ".", "localhost", the loopback address) as this computer's name.</summary>
    Public Shared Function MapToLocalMachine(ServerName As String) As String
        Select Case If(ServerName, "").Trim.ToUpperInvariant
            Case "", ".", "LOCALHOST", "127.0.0.1", "::1"
                Return MachineName.LocalMachine.ComputerName
        End Select
        Return ServerName
    End Function

    ''' <summary>A file task that its service will not answer (the queue manager gave it up).</summary>
    Public Event RequestAborted(RequestId As Guid)

    ''' <summary>A request given up: a caller that waits for it stops waiting.</summary>
    Public Sub FileIORequestAborted(RequestId As Guid)
        FileIOWaitAbort(RequestId)
        RaiseEvent RequestAborted(RequestId)
    End Sub

    ''' <summary>A caller's wait for the answer to one of its requests (a completed file task, a browse result).</summary>
    Friend Class FileIOWait
        Public Response As Object
        Public Aborted As Boolean
    End Class

    ''' <summary>
    ''' The waits by RequestId. They are the process's: the file-IO callbacks of every set in it
    ''' arrive through the one RalveTec.SPIIOBus, at whichever set took them.
    ''' </summary>
    Private Shared ReadOnly s_FileIOWaits As New Dictionary(Of Guid, FileIOWait)

    Friend Shared Function FileIOWaitBegin(RequestId As Guid) As FileIOWait
        Dim Wait As New FileIOWait
        SyncLock s_FileIOWaits
            s_FileIOWaits(RequestId) = Wait
        End SyncLock
        Return Wait
    End Function

    Friend Shared Sub FileIOWaitDrop(RequestId As Guid)
        SyncLock s_FileIOWaits
            s_FileIOWaits.Remove(RequestId)
        End SyncLock
    End Sub

    ''' <summary>Hands an answer to the caller that waits for RequestId; False when none waits (the first answer ends the wait).</summary>
    Friend Shared Function FileIOWaitComplete(RequestId As Guid, Response As Object) As Boolean
        Dim Wait As FileIOWait = Nothing
        SyncLock s_FileIOWaits
            If Not s_FileIOWaits.TryGetValue(RequestId, Wait) Then Return False
            s_FileIOWaits.Remove(RequestId)
        End SyncLock
        SyncLock Wait
            Wait.Response = Response
            Monitor.PulseAll(Wait)
        End SyncLock
        Return True
    End Function

    Private Shared Sub FileIOWaitAbort(RequestId As Guid)
        Dim Wait As FileIOWait = Nothing
        SyncLock s_FileIOWaits
            If Not s_FileIOWaits.TryGetValue(RequestId, Wait) Then Return
        End SyncLock
        SyncLock Wait
            Wait.Aborted = True
            Monitor.PulseAll(Wait)
        End SyncLock
    End Sub

    ''' <summary>A browse result that the file-IO service returned (SPIIOBus's BrowseResponse), for the caller that waits for it.</summary>
    Public Shared Sub BrowseResponseReceived(BrowseRequest As BrowseRequest)
        FileIOWaitComplete(BrowseRequest.RequestId, BrowseRequest)
    End Sub
End Class
