Imports System.ServiceModel
Imports System.Threading
Imports DorleTra
Imports MELRADEXFileIOShared

' Added by the worker helper (009): the file-IO connection that the worker opens to each agent, and
' the calls it makes through it, written from the worker's callers. The file-IO service contract
' (IFileIOService) carries the connection and the file tasks; the calls that it has no operation for
' (find data, volume information, browse) are refused with the connection's own error when there is
' no connection and with a not-supported error when there is one.
Partial Public Class ComServiceItem

    Private ReadOnly m_FileIOLock As New Object
    Private m_FileIOFactory As DuplexChannelFactory(Of IFileIOService)

    ''' <summary>
    ''' Opens the channel to the agent's file-IO service (its calls back go to the in-process bus
    ''' SPIIOBus) and connects this job. True when connected; on failure exMELRADEX tells why.
    ''' </summary>
    Public Function FileIOConnectToService(Optional ByRef exMELRADEX As MELRADEXException = Nothing) As Boolean
        SyncLock m_FileIOLock
            If FileIOConnected Then Return True
            Try
                m_FileIOFactory = OpenFactory(Of IFileIOService)(MELRADEXComConfigLib.MELRADEXComConfig.ServiceName_FileIOService, RalveTec.SPIIOBus.CallbackFileIO)
                m_FileIOChannel = m_FileIOFactory.CreateChannel
                CType(m_FileIOChannel, ICommunicationObject).Open()
                Dim ClientData As New FileIOConnectData With {.ComputerName = MachineName.LocalMachine.ComputerName, .JobKey = ParentClass.JobId,
                    .ProductId = ParentClass.m_clsMELRADEX.MELRADEX_ProductId, .ProgramId = ParentClass.m_clsMELRADEX.MELRADEXProgramId,
                    .VersionString = ParentClass.m_clsMELRADEX.AssemblyVersion}
                Dim Reply As FileIOConnectData
                Using New OperationContextScope(CType(m_FileIOChannel, IContextChannel))
                    SetSourceHeaders()
                    Reply = m_FileIOChannel.ConnectToService(0, AccessName, ParentClass.JobId, ParentClass.JobDisplayId, ClientData)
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
    Public Sub DropConnections(ByRef AgentChanged As Boolean, Optional RefreshConfig As Boolean = False)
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

    ''' <summary>The error of a call that the file-IO service contract has no operation for.</summary>
    Private Function FileIONotSupported(What As String) As MELRADEXException
        Try
            FileIOChannel()
            Throw New NotSupportedException(String.Format("The file-IO service on {0} has no {1} call. ", DisplayName, What))
        Catch ex As Exception
            Return New MELRADEXException(ParentClass.m_clsMELRADEX, ex, 0, ex.Message, MELRADEXCommon.EventSeverity.Error, MELRADEXCommon.EventCategory.Service, "")
        End Try
    End Function

    ''' <summary>The next files of a folder listing on the agent; refused (see above) into exMELRADEX.</summary>
    Public Function FindDataRequest(FindData As MELRADEXFindData, Reg1 As String, Reg2 As String, ByRef exMELRADEX As MELRADEXException) As MELRADEXFindData
        exMELRADEX = FileIONotSupported("find-data")
        Return FindData
    End Function

    ''' <summary>The agent's information on a path's volume; refused (see above) into exMELRADEX.</summary>
    Public Function GetVolumeInfo(VolumeInfo As MELRADEXVolumeInfoData, Reg1 As String, Reg2 As String, ByRef exMELRADEX As MELRADEXException) As MELRADEXVolumeInfoData
        exMELRADEX = FileIONotSupported("volume-information")
        Return VolumeInfo
    End Function

    ''' <summary>A browse request (SQL servers, databases, objects); refused (see above) into the request's ExceptionData.</summary>
    Public Sub FileIOBrowse(Browse As BrowseRequest)
        Browse.ExceptionData = New MELRADEXExceptionData(FileIONotSupported("browse"))
    End Sub

    ''' <summary>Sends the completion of a command back through the status hub.</summary>
    Public Function StatusSendCommandCompletion(Command As CommandRequest) As MELRADEXExceptionData
        Return Refused(StatusCall(Function(Channel) Channel.SendCommandCompletion(Command)))
    End Function

    ''' <summary>
    ''' A configuration to merge into the agent's. The status hub's contract carries no merge call
    ''' (the hub asks its clients through MergeConfigCallback), so it is refused.
    ''' </summary>
    Public Function StatusMergeConfig(ConfigXml As String, JobDisplayId As String, Options As Integer) As MELRADEXExceptionData
        StatusCall(Function(Channel) True)
        Throw New NotSupportedException(String.Format("The status service on {0} has no configuration-merge call. ", DisplayName))
    End Function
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
