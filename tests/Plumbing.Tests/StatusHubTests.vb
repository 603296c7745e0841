Imports System.IO
Imports System.Threading
Imports System.Collections.Concurrent
Imports DorleTra
Imports LormeVio
Imports MELRADEXComConfigLib
Imports MELRADEXComServiceSetLib
Imports MELRADEXFileIOShared
Imports Xunit

''' <summary>
''' The status hub as the agent runs it: started by StartService on 127.0.0.1 from a configuration
''' written with WriteXMLDatabase, reached by ComServiceSets as the programs reach it.
''' </summary>
Public Class StatusHubTests
    ' A port of its own, away from the configuration's default TCP port.
    Private Const TestPort As Integer = 18731
    Private Const WaitMs As Integer = 20000


    ''' <summary>A configuration of this computer listening on 127.0.0.1:TestPort, written and read back.</summary>
    Private Shared Function WrittenConfig() As MELRADEXComConfig
        MELRADEXComConfig.XMLDatabaseFile = Path.Combine(Path.GetTempPath(), "PlumbingTests", Guid.NewGuid.ToString("N"), "ComConfig.xml")
        Dim Config As New MELRADEXComConfig(Common)
        Config.FindOrCreateServiceConfig(MachineName.LocalMachine.ComputerName, "127.0.0.1", 0, BindingTypes.WcfNetTcp, EncryptionTypes.Both, TestPort)
        Config.WriteXMLDatabase()
        Return New MELRADEXComConfig(Common)
    End Function

    Private Shared Function Client(Config As MELRADEXComConfig) As ComServiceSet
        Return New ComServiceSet(Common, Config) With {.MinTimeOutForRequest = 3}
    End Function

    <Fact>
    Public Sub HubRelaysStatusAndCommandsAndLosesConnectionWhenStopped()
        Dim Config = WrittenConfig()
        ' As the agent starts its services: the service bus first.
        Dim Bus As RalveTec.ServiceBus = If(RalveTec.ServiceBus.cServiceBus, New RalveTec.ServiceBus(Common))
        Dim Hub As New MELRADEXStatus(RequestTrace.RequestTypes.None, 0, False, Config, Common, New ComServiceSet(Common, Config))
        Try
            Assert.Equal(TestPort, Hub.ComputerConfig.ListenPorts.Single.PortResolved)

            Dim Subscriber = Client(Config)
            Dim Established As ComServiceItem = Nothing
            AddHandler Subscriber.ConnectionEstablished, Sub(Item) Established = Item
            Dim Packages As New BlockingCollection(Of StatusPackage)
            AddHandler Subscriber.StatusPackages, Sub(Pkgs, Id) Array.ForEach(Pkgs, Sub(p) Packages.Add(p))
            Dim Lost As New ManualResetEventSlim
            AddHandler Subscriber.ConnectionLost, Sub(Item, ex, Name) Lost.Set()

            Assert.True(Subscriber.LocalServiceItem.StatusConnectToService())
            Assert.Same(Subscriber.LocalServiceItem, Established)
            Subscriber.LocalServiceItem.StatusSubscribe(New SubscribeRequest With {
                .JobId = Guid.Empty, .SubscriberType = MELRADEXCommon.MELRADEXProgramIds.StatusMonitor,
                .DetailsNeeded = SubscribeRequest.StatusDetailFlags.Summary Or SubscribeRequest.StatusDetailFlags.JobDetail Or SubscribeRequest.StatusDetailFlags.AnyJobChange})

            ' A job publishes its status; the subscriber receives it as a status package.
            Dim Publisher = Client(Config)
            Dim Commands As New BlockingCollection(Of CommandRequest)
            AddHandler Publisher.StatusCommand, Sub(Cmd, Id) Commands.Add(Cmd)
            Assert.True(Publisher.LocalServiceItem.StatusConnectToService())
            Dim JobId As Guid = Guid.NewGuid
            Publisher.LocalServiceItem.StatusPublish(New PublisherInfo With {
                .JobId = JobId, .DBGuid = Guid.NewGuid, .PublisherType = MELRADEXCommon.MELRADEXProgramIds.MELRADEXJobMgr_Bus,
                .PublisherMachine = MachineName.LocalMachine.ComputerName, .Messages = "Job started",
                .StatusChange = StatusPackage.StatusChangeFlags.JobStatus})
            Dim Received As StatusPackage = Nothing
            Do
                Assert.True(Packages.TryTake(Received, WaitMs), "no status package arrived")
            Loop Until Received.JobId = JobId

            ' A command to the job reaches its publisher.
            Subscriber.LocalServiceItem.StatusSendCommand(New CommandRequest With {
                .JobId = JobId, .CommandType = CommandRequest.CommandTypes.Stop, .CommandText = "stop",
                .RequestorJobId = Subscriber.SourceId, .RequestorMachine = MachineName.LocalMachine.ComputerName})
            Dim Command As CommandRequest = Nothing
            Assert.True(Commands.TryTake(Command, WaitMs), "the command did not reach the publisher")
            Assert.Equal(CommandRequest.CommandTypes.Stop, Command.CommandType)
            Assert.Equal("stop", Command.CommandText)

            ' Stopping the service: the next request fails and the connection is reported lost.
            Hub.Dispose()
            Assert.ThrowsAny(Of Exception)(Sub() Subscriber.LocalServiceItem.StatusSendCommand(New CommandRequest With {.JobId = JobId}))
            Assert.True(Lost.Wait(WaitMs))
            Assert.False(Subscriber.LocalServiceItem.StatusConnected)
        Finally
            Hub.Dispose()
        End Try
    End Sub
    <Fact>
    Public Sub EndpointSubscriberWithoutLicenceIsRefused()
        Dim Config = WrittenConfig()
        Dim Bus As RalveTec.ServiceBus = If(RalveTec.ServiceBus.cServiceBus, New RalveTec.ServiceBus(Common))
        Dim Hub As New MELRADEXStatus(RequestTrace.RequestTypes.None, 0, False, Config, Common, New ComServiceSet(Common, Config))
        Try
            Dim Endpoint = Client(Config)
            Assert.True(Endpoint.LocalServiceItem.StatusConnectToService())
            ' No scheduler has handed the hub endpoint licences: the endpoint's subscription is refused.
            Dim Refusal = Assert.Throws(Of MELRADEXException)(Function() Endpoint.LocalServiceItem.StatusSubscribe(New SubscribeRequest With {
                .SubscriberType = MELRADEXCommon.MELRADEXProgramIds.SSEndpoint,
                .DetailsNeeded = SubscribeRequest.StatusDetailFlags.Summary Or SubscribeRequest.StatusDetailFlags.WhoAmI}))
            Assert.Equal(MELRADEXCommon.EventSeverity.FatalSubordinate, Refusal.EventSeverity)
            ' A status monitor needs no licence of its own.
            Assert.Null(Endpoint.LocalServiceItem.StatusSubscribe(New SubscribeRequest With {
                .SubscriberType = MELRADEXCommon.MELRADEXProgramIds.StatusMonitor, .DetailsNeeded = SubscribeRequest.StatusDetailFlags.Summary}))
        Finally
            Hub.Dispose()
        End Try
    End Sub

    <Fact>
    Public Sub ProgramsConfigurationIsMergedIntoTheHubsComputer()
        Dim Config = WrittenConfig()
        Dim Bus As RalveTec.ServiceBus = If(RalveTec.ServiceBus.cServiceBus, New RalveTec.ServiceBus(Common))
        Dim Hub As New MELRADEXStatus(RequestTrace.RequestTypes.None, 0, False, Config, Common, New ComServiceSet(Common, Config))
        Try
            ' The worker sends the agent its configuration of another computer (SendConfigToAgent).
            Dim Worker = Client(New MELRADEXComConfig(Common))
            Assert.True(Worker.LocalServiceItem.StatusConnectToService())
            Dim Sent As DBAgentConfig = Worker.clsMELRADEXComConfig.CloneConfigDataset
            Dim Row = Sent.ServiceConfigs.NewServiceConfigsRow
            Row.ServiceConfigId = Guid.NewGuid
            Row.ComputerName = "OTHERPC"
            Row.SendIPAddress = "10.9.8.7"
            Sent.ServiceConfigs.AddServiceConfigsRow(Row)
            Assert.Null(Worker.LocalServiceItem.StatusMergeConfig(Sent.GetXml, "", 0))
            ' The hub's computer wrote it: its configuration, read again, knows the other computer.
            Dim Written As New MELRADEXComConfig(Common)
            Written.ValidateSendersIPAddress("OTHERPC", "10.9.8.7")
        Finally
            Hub.Dispose()
        End Try
    End Sub
End Class
