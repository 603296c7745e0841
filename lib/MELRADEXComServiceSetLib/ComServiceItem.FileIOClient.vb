Imports System.ServiceModel
Imports System.Threading
Imports DorleTra
Imports MELRADEXFileIOShared

' The file-IO connection that the worker (009) opens to each agent, and
' the calls it makes through it. Folder listings, volume, path
' and server information travel as the service's FindData, VolumeInfo, PathInfo and ServerInfo file
' tasks; a SQL browse as its Browse call, whose result comes back through the callback.
Partial Public Class ComServiceItem

    Private ReadOnly m_FileIOLock As New Object
    Private m_FileIOFactory As DuplexChannelFactory(Of IFileIOService)

    ''' <summary>
    ''' Opens the channel to the agent's file-IO service (its calls back go to the in-process bus
    ''' SPIIOBus) and connects this job. True when connected; on failure exMELRADEX tells why.
    ''' </summary>
    Public Function FileIOConnectToService(Optional ByRef exMELRADEX As MELRADEXException = Nothing) As Boolean
        Return FileIOConnectToService(Guid.Empty, exMELRADEX, ParentClass.JobId, ParentClass.JobDisplayId, False)
    End Function

    ''' <summary>
    ''' The file-IO service's form: connects job JobId through the agent's connection AgentConfigId
    ''' (empty: its first listening connection). RaiseEvents raises ConnectionEstablished for a new
    ''' connection.
    ''' </summary>
    Public Function FileIOConnectToService(AgentConfigId As Guid, ByRef exMELRADEX As MELRADEXException, JobId As Guid, JobDisplayId As String,
                                           Optional RaiseEvents As Boolean = True) As Boolean
        SyncLock m_FileIOLock
            If FileIOConnected Then Return True
            Try
                ' The service's calls back arrive at SPIIOBus: completed requests go to this set
                ' and browse results to their waiting callers, where no handler (this process's own
                ' file-IO service) has taken them yet.
                If RalveTec.SPIIOBus.ptrFileIOResponse Is Nothing Then RalveTec.SPIIOBus.ptrFileIOResponse = AddressOf ParentClass.EnqueueFileIOResponse
                If RalveTec.SPIIOBus.ptrBrowseResponse Is Nothing Then RalveTec.SPIIOBus.ptrBrowseResponse = AddressOf ComServiceSet.BrowseResponseReceived
                m_FileIOFactory = OpenFactory(Of IFileIOService)(MELRADEXComConfigLib.MELRADEXComConfig.ServiceName_FileIOService, RalveTec.SPIIOBus.CallbackFileIO,
                                                                 AgentConfigId, MELRADEXComConfigLib.MELRADEXComConfig.DefaultIOMaxBuffSize)
                m_FileIOChannel = m_FileIOFactory.CreateChannel
                CType(m_FileIOChannel, ICommunicationObject).Open()
                Dim ClientData As New FileIOConnectData With {.ComputerName = MachineName.LocalMachine.ComputerName, .JobKey = JobId,
                    .ProductId = ParentClass.m_clsMELRADEX.MELRADEX_ProductId, .ProgramId = ParentClass.m_clsMELRADEX.MELRADEXProgramId,
                    .VersionString = ParentClass.m_clsMELRADEX.AssemblyVersion}
                Dim Reply As FileIOConnectData
                Using New OperationContextScope(CType(m_FileIOChannel, IContextChannel))
                    SetSourceHeaders()
                    SyncLock m_FileIOCallLock
                        Reply = m_FileIOChannel.ConnectToService(0, AccessName, JobId, JobDisplayId, ClientData)
                    End SyncLock
                End Using
                If Reply IsNot Nothing AndAlso Reply.ExData IsNot Nothing Then Throw Reply.ExData.CreateMELRADEXException(ParentClass.m_clsMELRADEX)
                If Reply IsNot Nothing Then FileSvcDLLVersion = If(Reply.VersionString, "")
            Catch ex As Exception
                exMELRADEX = If(TryCast(ex, MELRADEXException),
                                New MELRADEXException(ParentClass.m_clsMELRADEX, ex, 0, String.Format("Unable to connect to the file-IO service on {0}. ", DisplayName),
                                                      MELRADEXCommon.EventSeverity.Error, MELRADEXCommon.EventCategory.Service, ""))
                FileIODropConnection()
                Return False
            End Try
        End SyncLock
        If RaiseEvents Then ParentClass.OnConnectionEstablished(Me)
        Return True
    End Function

    ''' <summary>Closes the channel to the file-IO service.</summary>
    Public Sub FileIODropConnection()
        SyncLock m_FileIOLock
            If m_FileIOChannel IsNot Nothing Then
                CType(m_FileIOChannel, ICommunicationObject).Abort()
                m_FileIOChannel = Nothing
            End If
            If m_FileIOFactory IsNot Nothing Then
                m_FileIOFactory.Abort()
                m_FileIOFactory = Nothing
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Drops the file-IO, journal and status connections to the agent. With RefreshConfig the
    ''' computer's configuration is read again; AgentChanged tells whether it is another one.
    ''' </summary>
    Public Sub DropConnections(ByRef AgentChanged As Boolean, RefreshConfig As Boolean)
        FileIODropConnection()
        JrnlDropConnection()
        StatusDropConnection()
        AgentChanged = False
        If RefreshConfig Then
            Dim Before = ComputerConfig
            RefreshComputerConfig()
            AgentChanged = ComputerConfig IsNot Before
        End If
    End Sub

    ''' <summary>
    ''' The next files of a folder listing on the agent (its FindData request): the listing as the
    ''' agent returned it, its error in exMELRADEX; FindData itself where nothing came back.
    ''' </summary>
    Public Function FindDataRequest(FindData As MELRADEXFindData, Reg1 As String, Reg2 As String, ByRef exMELRADEX As MELRADEXException) As MELRADEXFindData
        Dim Request As FileTaskRequest = NewInfoRequest(FileTaskRequest.ActionRequests.FindData, Reg1, Reg2)
        Request.FindData = FindData
        Return If(InfoRequest(Request, exMELRADEX), Request).FindData
    End Function

    ''' <summary>The agent's information on a path's volume (its VolumeInfo request), its error in exMELRADEX; VolumeInfo itself where nothing came back.</summary>
    Public Function GetVolumeInfo(VolumeInfo As MELRADEXVolumeInfoData, Reg1 As String, Reg2 As String, ByRef exMELRADEX As MELRADEXException) As MELRADEXVolumeInfoData
        Dim Request As FileTaskRequest = NewInfoRequest(FileTaskRequest.ActionRequests.VolumeInfo, Reg1, Reg2)
        Request.VolumeInfo = VolumeInfo
        Return If(InfoRequest(Request, exMELRADEX), Request).VolumeInfo
    End Function

    ''' <summary>
    ''' A browse request (SQL servers, databases, objects) to the agent's file-IO service (its Browse).
    ''' The service returns the result through this program's callback (BrowseResponse); it is
    ''' written into Browse (EnumeratedObjects, Flags, ExceptionData). No result within the
    ''' connection's timeout, or a failed connection, ends with that error in ExceptionData.
    ''' </summary>
    Public Sub FileIOBrowse(Browse As BrowseRequest)
        Dim Reason As MELRADEXException = Nothing
        Try
            Dim Channel As IFileIOService = FileIOChannel()
            Dim Wait As ComServiceSet.FileIOWait = ComServiceSet.FileIOWaitBegin(Browse.RequestId)
            Try
                Using New OperationContextScope(CType(Channel, IContextChannel))
                    SetSourceHeaders()
                    Channel.Browse(Browse)
                End Using
                Dim Result As BrowseRequest = TryCast(FileIOWaitEnd(Wait, CLng(CType(Channel, IContextChannel).OperationTimeout.TotalMilliseconds), Reason), BrowseRequest)
                If Result IsNot Nothing Then
                    Browse.EnumeratedObjects = Result.EnumeratedObjects
                    Browse.Flags = Result.Flags
                    Browse.ExceptionData = Result.ExceptionData
                    Return
                End If
            Finally
                ComServiceSet.FileIOWaitDrop(Browse.RequestId)
            End Try
        Catch ex As Exception
            Reason = New MELRADEXException(ParentClass.m_clsMELRADEX, ex, 0, ex.Message, MELRADEXCommon.EventSeverity.Error, MELRADEXCommon.EventCategory.Service, "")
        End Try
        Browse.ExceptionData = New MELRADEXExceptionData(Reason)
    End Sub

    ''' <summary>Sends the completion of a command back through the status hub, to the program that
    ''' sent it (the hub routes a completion by its JobId).</summary>
    Public Function StatusSendCommandCompletion(Command As CommandRequest) As MELRADEXExceptionData
        Command.JobId = Command.RequestorJobId
        Return Refused(StatusCall(Function(Channel) Channel.SendCommandCompletion(Command)))
    End Function

    ''' <summary>A configuration (the XML of a DBAgentConfig) merged into the configuration of the status hub's computer (its MergeConfig).</summary>
    Public Function StatusMergeConfig(ConfigXml As String, JobDisplayId As String, Options As Integer) As MELRADEXExceptionData
        Return Refused(StatusCall(Function(Channel) Channel.MergeConfig(ConfigXml, JobDisplayId, Options)))
    End Function

    ''' <summary>
    ''' Sends a browse result back to the program SourceId of this computer through its callback
    ''' session (the file-IO service's Browse); this program's own (no SourceId, the local
    ''' computer) goes straight to its waiting caller.
    ''' </summary>
    Public Sub BrowseResponse(Browse As BrowseRequest, SourceId As Guid)
        If SourceId = Guid.Empty AndAlso Me Is ParentClass.LocalServiceItem Then
            ComServiceSet.BrowseResponseReceived(Browse)
            Return
        End If
        Dim Session = CallbackSessionFor(SourceId)
        If Session Is Nothing Then Throw New CommunicationObjectFaultedException(String.Format("No callback connection from {0} (SourceId {1}) for its browse result. ", DisplayName, SourceId))
        CallbackCall(Session, Sub(Callback) Callback.BrowseResponse(Browse))
    End Sub
End Class

Partial Public Class ComServiceSet
    Private Shared ReadOnly s_OrphanEvents As New List(Of ManualResetEvent)

    ''' <summary>A wait event that another thread may still hold: kept here and never disposed.</summary>
    Public Shared Sub OrphanManualResetEvent(CompletionEvent As ManualResetEvent)
        If CompletionEvent Is Nothing Then Return
        SyncLock s_OrphanEvents
            s_OrphanEvents.Add(CompletionEvent)
        End SyncLock
    End Sub
End Class
