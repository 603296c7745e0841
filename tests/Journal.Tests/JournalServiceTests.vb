Imports System.Collections.Concurrent
Imports System.ServiceModel
Imports DorleTra
Imports MELRADEXComConfigLib
Imports MELRADEXComServiceSetLib
Imports MELRADEXFileIOShared
Imports PelneVex
Imports Xunit
Imports ZennoRio

''' <summary>
''' The change-journal service as the agent hosts it: started by its constructor on 127.0.0.1 from
''' a configuration of this computer, reached over NetTcp by a client with a callback, as the
''' jobs reach it.
''' </summary>
Public Class JournalServiceTests
    Implements IDisposable

    Private Const TestPort As Integer = 18741
    Private Const ClientVersion As String = "8.0.1.1"

    ''' <summary>The client's side of the callback: the journal's answers to requests.</summary>
    <CallbackBehavior(ConcurrencyMode:=ConcurrencyMode.Multiple, UseSynchronizationContext:=False)>
    Private Class Client
        Implements ISPIFileJrnlCallback
        Public ReadOnly Responses As New BlockingCollection(Of ResponseToRequest)
        Public Sub CallbackResponse(ResponseReq As ResponseToRequest) Implements ISPIFileJrnlCallback.CallbackResponse
            Responses.Add(ResponseReq)
        End Sub
        Public Function CallbackResponseWithReply(ResponseReq As ResponseToRequest) As String Implements ISPIFileJrnlCallback.CallbackResponseWithReply
            Responses.Add(ResponseReq)
            Return Nothing
        End Function
        Public Sub CallbackLockList(LockList As LockList) Implements ISPIFileJrnlCallback.CallbackLockList
        End Sub
        Public Function CallbackLockListWithReply(LockList As LockList) As String Implements ISPIFileJrnlCallback.CallbackLockListWithReply
            Return Nothing
        End Function
        Public Function CallbackMonitorEvents(ResponseMon As ResponseMonitorEvents) As Boolean Implements ISPIFileJrnlCallback.CallbackMonitorEvents
            Return False
        End Function
        Public ReadOnly Queries As New BlockingCollection(Of ResponseQueryJournal)
        Public Sub CallbackQueryJournal(ResponseQuery As ResponseQueryJournal) Implements ISPIFileJrnlCallback.CallbackQueryJournal
            Queries.Add(ResponseQuery)
        End Sub
        Public Function CallbackQueryJournalWithReply(ResponseQuery As ResponseQueryJournal) As String Implements ISPIFileJrnlCallback.CallbackQueryJournalWithReply
            Return Nothing
        End Function
        Public Function CallbackQueueRequest(Request As RequestMonitor) As MELRADEXExceptionData Implements ISPIFileJrnlCallback.CallbackQueueRequest
            Return Nothing
        End Function
        Public Sub CallbackExchangeLockLists(LockList As LockList) Implements ISPIFileJrnlCallback.CallbackExchangeLockLists
        End Sub
        Public Function CallbackExchangeLockListsWithReply(LockList As LockList) As String Implements ISPIFileJrnlCallback.CallbackExchangeLockListsWithReply
            Return Nothing
        End Function
        Public Function CallbackExecuteRequest(Request As RequestTrace) As MELRADEXExceptionData Implements ISPIFileJrnlCallback.CallbackExecuteRequest
            Return Nothing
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

    Private ReadOnly Service As MELRADEXFileJrnl
    Private ReadOnly Callback As New Client
    Private ReadOnly Factory As DuplexChannelFactory(Of ISPIFileJrnl)
    Private ReadOnly Channel As ISPIFileJrnl
    Private ReadOnly Machine As String = MachineName.LocalMachine.ComputerName

    Public Sub New()
        ' This computer takes the connections of its clients (ClientCreatesConnection): the
        ' service answers requests through the callback channel the client opened.
        Dim Config = WrittenConfig(TestPort, 0, MFTEnums.Server_ServiceConfigsFlags.ClientCreatesConnection)
        Service = New MELRADEXFileJrnl(RequestTrace.RequestTypes.None, 0, Config, False, Common, New ComServiceSet(Common, Config))
        Dim Port As OutboundConnection = Config.FindOrCreateComputerConfig(Machine).ListenPorts.Single
        Dim Binding = Config.CreateBinding(BindingTypes.WcfNetTcp, EncryptionTypes.Both, MELRADEXComConfig.DefaultMaxBuffSize, False, 10)
        Factory = New DuplexChannelFactory(Of ISPIFileJrnl)(New InstanceContext(Callback), Binding,
                        New EndpointAddress(Port.BaseAddrList(0).ToString & MELRADEXComConfig.ServiceName_JrnlService & CInt(EncryptionTypes.Both)))
        Channel = Factory.CreateChannel
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Factory.Abort()
        Service.Dispose()
    End Sub

    ''' <summary>Calls the service with the header that names the sending computer, as the agents send it.</summary>
    Private Function Send(Of T)(ServiceCall As Func(Of ISPIFileJrnl, T)) As T
        Using New OperationContextScope(CType(Channel, IContextChannel))
            MELRADEXMsgHeader(Of String).Current("SourceMachine") = MachineName.LocalMachine.ComputerNameUpper
            Return ServiceCall(Channel)
        End Using
    End Function

    Private Function Request(RequestType As RequestMonitor.RequestTypes, JobKey As Guid, RootPath As String) As RequestMonitor
        Return New RequestMonitor With {.RequestId = Guid.NewGuid, .RequestType = RequestType, .JobId = Guid.NewGuid, .JobKey = JobKey,
                                        .JobDisplayId = "J7", .RequesterMachine = Machine, .RootKey = "R1", .RootPath = RootPath,
                                        .Rules = New MonitorRule() {}}
    End Function

    <Fact>
    Public Sub ServiceAnswersItsStatusAndTakesLockListBlocksInOrder()
        Dim Status = Send(Function(c) c.GetServiceStatus(Guid.Empty, 0, Machine, ClientVersion, 0))
        Assert.Equal(JrnlServiceStatus.JrnlStatus_Flags.None, Status.Flags)
        Assert.True(Status.ServiceStartTime <= Status.CurrentUTCTime)
        ' A client older than the service is told so.
        Assert.Equal(JrnlServiceStatus.JrnlStatus_Flags.InvalidClientVersion, Send(Function(c) c.GetServiceStatus(Guid.Empty, 0, Machine, "7.9.0.0", 0)).Flags)

        ' A job makes itself known with a request that needs no volume, then sends its locks:
        ' block 1 before block 0 waits for block 0; block 1's release of a lock from block 0 then counts.
        Dim JobKey As Guid = Guid.NewGuid
        Assert.Null(Send(Function(c) c.QueueRequest(Request(RequestMonitor.RequestTypes.GetSpecificFiles, JobKey, ""))))
        Dim Answer As ResponseToRequest = Nothing
        Assert.True(Callback.Responses.TryTake(Answer, 20000))
        Assert.Null(Answer.ExData)
        Dim Lock1 As New LockStatus With {.LockId = Guid.NewGuid, .Folder = "\DATA\", .FileName = "A.TXT"}
        Dim Lock2 As New LockStatus With {.LockId = Guid.NewGuid, .Folder = "\DATA\", .FileName = "B.TXT"}
        Dim Release1 As LockStatus = Lock1.Clone
        Release1.Flags = LockStatus.LockStatus_Flags.Closed
        Send(Function(c) c.ExchangeLockListsWithReply(New LockList With {.JobKey = JobKey, .BlockNumber = 1, .Locks = New List(Of LockStatus) From {Release1}}))
        Send(Function(c) c.ExchangeLockListsWithReply(New LockList With {.JobKey = JobKey, .BlockNumber = 0, .Locks = New List(Of LockStatus) From {Lock1, Lock2}}))

        Dim Stats = Send(Function(c) c.GetServiceStatus(Guid.Empty, 0, Machine, ClientVersion, JrnlServiceStatus.JrnlStatusRq_ClientFlags.ReturnStatistics))
        Dim Job = Stats.Jobs.Single(Function(j) j.JobKey = JobKey)
        Assert.Equal(2L, Job.ExpectedLockListBlockNumber)
        Assert.Equal(1, Job.LocksHeld)
    End Sub

    <Fact>
    Public Sub JournalRequestOnAPathWithoutNTFSJournalIsAnsweredWithTheServicesError()
        Send(Function(c) c.GetServiceStatus(Guid.Empty, 0, Machine, ClientVersion, 0))
        ' A path with no drive letter has no journal: refused at once.
        Dim Refusal = Send(Function(c) c.QueueRequest(Request(RequestMonitor.RequestTypes.StartMonitoring, Guid.NewGuid, "/srv/data")))
        Assert.Contains("Root path does not specify a drive letter", Refusal.Message)
        ' A drive path: the job asks the volume for its file system and journal, and answers the
        ' request with the error it met (here no NTFS volume answers).
        Dim Monitor = Request(RequestMonitor.RequestTypes.StartMonitoring, Guid.NewGuid, "Q:\Data")
        Assert.Null(Send(Function(c) c.QueueRequest(Monitor)))
        Dim Answer As ResponseToRequest = Nothing
        Assert.True(Callback.Responses.TryTake(Answer, 20000))
        Assert.Equal(Monitor.RequestId, Answer.RequestId)
        Assert.NotNull(Answer.ExData)
        Assert.NotEmpty(Answer.ExData.Message)
        ' A query of the volume's journal is answered as a query (the worker waits for that answer).
        Dim Query = Request(RequestMonitor.RequestTypes.eQueryJournal, Monitor.JobKey, "Q:")
        Assert.Null(Send(Function(c) c.QueueRequest(Query)))
        Dim QueryAnswer As ResponseQueryJournal = Nothing
        Assert.True(Callback.Queries.TryTake(QueryAnswer, 20000))
        Assert.Equal(Query.RequestId, QueryAnswer.RequestId)
        Assert.NotNull(QueryAnswer.ExData)
    End Sub
End Class
