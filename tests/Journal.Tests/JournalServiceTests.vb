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
''' a configuration of this computer, reached by a job as the worker reaches it (its agent's
''' ComServiceItem, with the version the program sends), and over a raw NetTcp channel for the
''' service's own status.
''' </summary>
Public Class JournalServiceTests
    Implements IDisposable

    Private Const TestPort As Integer = 18741

    ''' <summary>The raw client's side of the callback.</summary>
    <CallbackBehavior(ConcurrencyMode:=ConcurrencyMode.Multiple, UseSynchronizationContext:=False)>
    Private Class Client
        Implements ISPIFileJrnlCallback
        Public Sub CallbackResponse(ResponseReq As ResponseToRequest) Implements ISPIFileJrnlCallback.CallbackResponse
        End Sub
        Public Function CallbackResponseWithReply(ResponseReq As ResponseToRequest) As String Implements ISPIFileJrnlCallback.CallbackResponseWithReply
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
        Public Sub CallbackQueryJournal(ResponseQuery As ResponseQueryJournal) Implements ISPIFileJrnlCallback.CallbackQueryJournal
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

    Private ReadOnly Config As MELRADEXComConfig
    Private ReadOnly Service As MELRADEXFileJrnl
    Private ReadOnly Callback As New Client
    Private ReadOnly Factory As DuplexChannelFactory(Of ISPIFileJrnl)
    Private ReadOnly Channel As ISPIFileJrnl
    Private ReadOnly Machine As String = MachineName.LocalMachine.ComputerName

    Public Sub New()
        ' This computer takes the connections of its clients (ClientCreatesConnection): the
        ' service answers requests through the callback channel the client opened.
        Config = WrittenConfig(TestPort, 0, MFTEnums.Server_ServiceConfigsFlags.ClientCreatesConnection)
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

    ''' <summary>
    ''' A job's set of agents, as the worker has it: its ids, this computer's agent, and the
    ''' journal's answers to its requests (the set's Response event), connected by JrnlConnectToService.
    ''' </summary>
    Private Function ConnectedJob(Answers As BlockingCollection(Of ResponseToRequest)) As ComServiceSet
        Dim Job As New ComServiceSet(Common, Config) With {.JobId = Guid.NewGuid, .JobKey = Guid.NewGuid, .JobDisplayId = "J7"}
        AddHandler Job.Response, Sub(r) Answers.Add(r)
        Dim ex As MELRADEXException = Nothing
        Assert.True(Job.LocalServiceItem.JrnlConnectToService(ex), If(ex Is Nothing, "", ex.Message))
        Return Job
    End Function

    ''' <summary>A request of the job, as the worker fills it in (JrnlMonRequest).</summary>
    Private Function Request(Job As ComServiceSet, RequestType As RequestMonitor.RequestTypes, RootPath As String) As RequestMonitor
        Return New RequestMonitor With {.RequestId = Guid.NewGuid, .RequestType = RequestType, .JobId = Job.JobId, .JobKey = Job.JobKey,
                                        .JobDisplayId = Job.JobDisplayId, .RequesterMachine = Machine, .RootKey = "R1", .RootPath = RootPath,
                                        .Rules = New MonitorRule() {}, .ComServiceId = Job.LocalServiceItem.ComServerGuid}
    End Function

    Private Shared Function WaitFor(Condition As Func(Of Boolean)) As Boolean
        Dim Until As Date = Date.UtcNow.AddSeconds(20)
        Do Until Condition()
            If Date.UtcNow > Until Then Return False
            Threading.Thread.Sleep(100)
        Loop
        Return True
    End Function

    <Fact>
    Public Sub AJobConnectsAndItsLockListBlocksAreTakenInOrder()
        ' A client older than the service is told so.
        Assert.Equal(JrnlServiceStatus.JrnlStatus_Flags.InvalidClientVersion, Send(Function(c) c.GetServiceStatus(Guid.Empty, 0, Machine, "7.9.0.0", 0)).Flags)

        ' A job makes itself known with a request that needs no volume, then sends its locks:
        ' block 1 before block 0 waits for block 0; block 1's release of a lock from block 0 then counts.
        Dim Answers As New BlockingCollection(Of ResponseToRequest)
        Using Job As ComServiceSet = ConnectedJob(Answers)
            Dim Item As ComServiceItem = Job.LocalServiceItem
            Dim Known = Request(Job, RequestMonitor.RequestTypes.GetSpecificFiles, "")
            Item.JrnlQueueMonRequest(Known)
            Dim Answer As ResponseToRequest = Nothing
            Assert.True(Answers.TryTake(Answer, 20000))
            Assert.Equal(Known.RequestId, Answer.RequestId)
            Assert.Null(Answer.ExData)
            Dim Lock1 As New LockStatus With {.LockId = Guid.NewGuid, .Folder = "\DATA\", .FileName = "A.TXT"}
            Dim Lock2 As New LockStatus With {.LockId = Guid.NewGuid, .Folder = "\DATA\", .FileName = "B.TXT"}
            Dim Release1 As LockStatus = Lock1.Clone
            Release1.Flags = LockStatus.LockStatus_Flags.Closed
            Item.JrnlSendLockList(New LockList With {.JobKey = Job.JobKey, .BlockNumber = 1, .Locks = New List(Of LockStatus) From {Release1}})
            Item.JrnlSendLockList(New LockList With {.JobKey = Job.JobKey, .BlockNumber = 0, .Locks = New List(Of LockStatus) From {Lock1, Lock2}})

            Dim Stats As Func(Of JrnlJobStatistics) = Function() Send(Function(c) c.GetServiceStatus(Guid.Empty, 0, Machine, MELRADEXCommon.MELRADEX_AssemblyFileVersion(), JrnlServiceStatus.JrnlStatusRq_ClientFlags.ReturnStatistics)).Jobs.Single(Function(j) j.JobKey = Job.JobKey)
            Assert.True(WaitFor(Function() Stats().ExpectedLockListBlockNumber = 2L), "the lock list blocks were not taken")
            Assert.Equal(1, Stats().LocksHeld)
        End Using
    End Sub

    <Fact>
    Public Sub AfterTooManyBlocksOutOfSequenceTheNextExpectedIsTheOneAfterTheHighest()
        ' Block 1 never comes: blocks 12 down to 2 wait for it until there are too many, then all
        ' are taken, and the job's next block, 13, is the one expected.
        Dim Answers As New BlockingCollection(Of ResponseToRequest)
        Using Job As ComServiceSet = ConnectedJob(Answers)
            Dim Item As ComServiceItem = Job.LocalServiceItem
            Item.JrnlQueueMonRequest(Request(Job, RequestMonitor.RequestTypes.GetSpecificFiles, ""))
            Assert.True(Answers.TryTake(Nothing, 20000))
            Dim Block = Function(n As Long) New LockList With {.JobKey = Job.JobKey, .BlockNumber = n,
                .Locks = New List(Of LockStatus) From {New LockStatus With {.LockId = Guid.NewGuid, .Folder = "\DATA\", .FileName = "F" & n & ".TXT"}}}
            Dim Stats As Func(Of JrnlJobStatistics) = Function() Send(Function(c) c.GetServiceStatus(Guid.Empty, 0, Machine, MELRADEXCommon.MELRADEX_AssemblyFileVersion(), JrnlServiceStatus.JrnlStatusRq_ClientFlags.ReturnStatistics)).Jobs.Single(Function(j) j.JobKey = Job.JobKey)
            Item.JrnlSendLockList(Block(0))
            Assert.True(WaitFor(Function() Stats().ExpectedLockListBlockNumber = 1L), "block 0 was not taken")
            For n As Long = 12 To 2 Step -1
                Item.JrnlSendLockList(Block(n))
            Next
            Assert.True(WaitFor(Function() Stats().LocksHeld = 12), "the waiting blocks were not taken")
            Assert.Equal(13L, Stats().ExpectedLockListBlockNumber)
        End Using
    End Sub

    <Fact>
    Public Sub JournalRequestOnAPathWithoutNTFSJournalIsAnsweredToTheJobWithTheServicesError()
        Dim Answers As New BlockingCollection(Of ResponseToRequest)
        Using Job As ComServiceSet = ConnectedJob(Answers)
            Dim Item As ComServiceItem = Job.LocalServiceItem
            ' A path with no drive letter has no journal: refused at once.
            Dim Refusal = Assert.Throws(Of MELRADEXException)(Sub() Item.JrnlQueueMonRequest(Request(Job, RequestMonitor.RequestTypes.StartMonitoring, "/srv/data")))
            Assert.Contains("Root path does not specify a drive letter", Refusal.Message)
            ' A drive path: the service asks the volume for its file system and journal, and answers
            ' the job's request with the error it met (here no NTFS volume answers).
            Dim Monitor = Request(Job, RequestMonitor.RequestTypes.StartMonitoring, "Q:\Data")
            Item.JrnlQueueMonRequest(Monitor)
            Dim Answer As ResponseToRequest = Nothing
            Assert.True(Answers.TryTake(Answer, 20000))
            Assert.Equal(Monitor.RequestId, Answer.RequestId)
            Assert.NotNull(Answer.ExData)
            Assert.NotEmpty(Answer.ExData.Message)
            ' A query of the volume's journal is answered as a query (the worker waits for that answer).
            Dim Queries As New BlockingCollection(Of ResponseQueryJournal)
            AddHandler Job.QueryJournal, Sub(q) Queries.Add(q)
            Dim Query = Request(Job, RequestMonitor.RequestTypes.eQueryJournal, "Q:")
            Item.JrnlQueueQueryJournal(Query)
            Dim QueryAnswer As ResponseQueryJournal = Nothing
            Assert.True(Queries.TryTake(QueryAnswer, 20000))
            Assert.Equal(Query.RequestId, QueryAnswer.RequestId)
            Assert.NotNull(QueryAnswer.ExData)
        End Using
    End Sub
End Class
