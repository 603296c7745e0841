Imports System.ServiceModel
Imports DorleTra
Imports MELRADEXFileIOShared

' Added by the runtime helper (issue 9): the members of the file-IO service's client side that
' 028 SyncQMgrLib and 019 QuaroTo call. The channel is opened by the file-IO connection (not part of this
' slice); without it every request is refused with a communication error, which the queue
' manager records on the request.
Partial Public Class ComServiceItem

    ''' <summary>The form in which the queue manager calls FileIOFileTaskRequest asynchronously.</summary>
    Public Delegate Function FileIOFileTaskRequestDelegate(Request As FileTaskRequest, WaitForReply As Boolean, TimeoutMS As Integer) As FileTaskRequest

    Private m_FileIOChannel As IFileIOService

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

    ''' <summary>Sends a file task to the agent's file-IO service; the service's refusal comes back in the request's exData.</summary>
    Public Function FileIOFileTaskRequest(Request As FileTaskRequest, Optional WaitForReply As Boolean = False, Optional TimeoutMS As Integer = 600000) As FileTaskRequest
        Dim Channel As IFileIOService = FileIOChannel()
        Using New OperationContextScope(CType(Channel, IContextChannel))
            SetSourceHeaders()
            SharedHelper.SetFileTaskHeaders(Request)
            If WaitForReply Then
                Dim Reply As FileTaskRequestReply = Channel.FileIOResponseViaServiceWithReply(Request)
                If Reply IsNot Nothing AndAlso Reply.exData IsNot Nothing Then Request.exData = Reply.exData
            Else
                Channel.FileIOResponseViaService(Request)
            End If
        End Using
        Return Request
    End Function

    Public Function GetIOServiceStatus() As IOServiceStatus
        Dim Channel As IFileIOService = FileIOChannel()
        Using New OperationContextScope(CType(Channel, IContextChannel))
            SetSourceHeaders()
            Return Channel.GetServiceStatus(ParentClass.JobId, ParentClass.m_clsMELRADEX.MELRADEXProgramId, MachineName.LocalMachine.ComputerName)
        End Using
    End Function

    ''' <summary>
    ''' The copies the agent is running. The file-IO service contract offers no call for it (the
    ''' service asks its clients through CallbackGetCopyProgress), so a connected agent refuses it.
    ''' </summary>
    Public Function GetCopyProgress() As FileActionStatus()
        FileIOChannel()
        Throw New NotSupportedException(String.Format("The file-IO service on {0} has no copy-progress call. ", DisplayName))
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
    ''' What the agent knows of a server. The file-IO service contract offers no call for it, so
    ''' a connected agent refuses it; without a connection the communication error is thrown.
    ''' </summary>
    Public Function GetServerInfo(ServerName As String, Reg1 As String, Reg2 As String, Privileges As Integer, ByRef exMELRADEX As MELRADEXException) As ServerInfo
        FileIOChannel()
        Throw New NotSupportedException(String.Format("The file-IO service on {0} has no server-information call. ", DisplayName))
    End Function

    ''' <summary>What the agent knows of a path; refused as GetServerInfo is.</summary>
    Public Function GetFilePathInfo(Path As String, ByRef IsLocal As Boolean, CheckEncrypted As Boolean, CheckArchive As Boolean, ArchVersion As Integer,
                                    Flags As Integer, ServerName As String, Privileges As Integer, Reg1 As String, Reg2 As String,
                                    ByRef exMELRADEX As MELRADEXException) As MELRADEXPathInfo
        FileIOChannel()
        Throw New NotSupportedException(String.Format("The file-IO service on {0} has no path-information call. ", DisplayName))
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

    Public Sub FileIORequestAborted(RequestId As Guid)
        RaiseEvent RequestAborted(RequestId)
    End Sub
End Class
