Imports System.IO
Imports System.Reflection
Imports DorleTra
Imports MELRADEXComConfigLib
Imports MELRADEXComServiceSetLib
Imports MELRADEXFileIOShared
Imports Xunit

' The configuration file (MELRADEXComConfig.XMLDatabaseFile) and the common instance are process-wide.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The agent as its service start runs it: constructed as Sub Main constructs it, then OnStart with
''' the command line's switches (what mono-service and the Windows service manager call), against a
''' configuration of this computer written with ComConfigLib.
''' </summary>
Public Class AgentTests
    Private Const TestPort As Integer = 18751

    Friend Shared Function NewAgent() As SyncEndpointAgent.SyncEndpointAgent
        ' MachineName reads this computer's name through kernel32 (GetComputerNameEx), which
        ' exists only on Windows: the test gives it the name that call would return.
        For Each Field As String In {"_LocalMachineName", "_LocalMachineClusterName"}
            GetType(MachineName).GetField(Field, BindingFlags.NonPublic Or BindingFlags.Static).SetValue(Nothing, Environment.MachineName)
        Next
        ' Its constructor makes the process's common object (registered before the signature check
        ' refuses our unsigned build; the test begins behind that check).
        Dim Agent As New SyncEndpointAgent.SyncEndpointAgent
        ' The refusal was counted as the program's first critical error, which tells its worker
        ' threads to end (MELRADEX_TerminateProgram); behind the check there is none.
        cMELRADEX.MELRADEX_ErrorCountCritical = 0
        cMELRADEX.MELRADEX_TerminateProgram = False
        Return Agent
    End Function

    Friend Shared Function Invoke(Agent As Object, Name As String, ParamArray Args As Object()) As Object
        Try
            Return Agent.GetType.GetMethod(Name, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(Agent, Args)
        Catch ex As TargetInvocationException
            Return ex.InnerException
        End Try
    End Function

    Friend Shared Sub WriteConfig()
        MELRADEXComConfig.XMLDatabaseFile = Path.Combine(Path.GetTempPath(), "AgentTests", Guid.NewGuid.ToString("N"), "ComConfig.xml")
        Dim Config As New MELRADEXComConfig(cMELRADEX)
        Config.FindOrCreateServiceConfig(MachineName.LocalMachine.ComputerName, "127.0.0.1", 0, BindingTypes.WcfNetTcp, EncryptionTypes.Both, TestPort)
        Config.WriteXMLDatabase()
    End Sub

    <Fact>
    Public Sub StartHostsTheStatusHubOnTheConfiguredPortAndStopEndsIt()
        Dim Agent = NewAgent()
        WriteConfig()
        ' Traced, as the start command allows (/TA sets the journal's and file-IO service's trace bits).
        Assert.Null(Invoke(Agent, "OnStart", New Object() {New String() {"/TA"}}))
        Assert.True(IsMELRADEXCommonInitialized, "the start stopped the agent")
        Try
            ' The journal and status services share the configured port, as the agent hosts them.
            Dim Client As New ComServiceSet(cMELRADEX, New MELRADEXComConfig(cMELRADEX)) With {.MinTimeOutForRequest = 3}
            Assert.True(Client.LocalServiceItem.StatusConnectToService())
            Assert.Null(Client.LocalServiceItem.StatusSubscribe(New SubscribeRequest With {
                .SubscriberType = MELRADEXCommon.MELRADEXProgramIds.StatusMonitor, .DetailsNeeded = SubscribeRequest.StatusDetailFlags.Summary}))
            ' The file-IO service takes a job's connect under the same trace.
            Dim ex As MELRADEXException = Nothing
            Client.JobDisplayId = "AgentTests"
            Assert.True(Client.LocalServiceItem.FileIOConnectToService(ex), If(ex Is Nothing, "", ex.Message))
        Finally
            Invoke(Agent, "OnStop")
        End Try
        ' The stop closed every host: the port is free again.
        Dim Probe As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, TestPort)
        Probe.Start()
        Probe.Stop()
    End Sub

    Private Shared Function Field(Agent As Object, Name As String) As Object
        Return Agent.GetType.GetField(Name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Agent)
    End Function

    <Fact>
    Public Sub StartThatCannotHostItsServicesStopsTheAgent()
        Dim Agent = NewAgent()
        WriteConfig()
        ' Another program holds the configured port, so the first service's host cannot open.
        Dim Holder As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, TestPort)
        Holder.Start()
        Try
            Assert.True(IsMELRADEXCommonInitialized)
            ' The failed start ends without an error of its own, though its stop cleared the common object.
            Assert.Null(Invoke(Agent, "OnStart", New Object() {New String() {}}))
            ' The start stopped the agent: its stop disposed the services and the common object.
            Assert.False(IsMELRADEXCommonInitialized)
            Assert.Null(Field(Agent, "m_FileJrnl"))
            Assert.Null(Field(Agent, "m_StatusService"))
        Finally
            Holder.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub CommandLineSetsTracingAndRefusesUnknownOptions()
        Dim Agent = NewAgent()
        ' The last service trace given wins; request flags add up; an unknown option fails the line.
        Assert.False(CBool(Invoke(Agent, "ProcessCommandLine", "/TJSW /TJS /TIJ /TJJ /X")))
        Assert.Equal(RequestTrace.RequestTypes.Service, Field(Agent, "m_TraceJrnlServices"))
        Assert.Equal(RequestTrace.RequestTypes.None, Field(Agent, "m_TraceIOServices"))
        Assert.Equal(PelneVex.MELRADEXEnums.LogDetailLevels.TraceIOSvc Or PelneVex.MELRADEXEnums.LogDetailLevels.TraceJournal, Field(Agent, "m_TraceRequestFlags"))

        ' /TAW wraps every service's trace; /MT marks the program as a background service.
        Assert.True(CBool(Invoke(Agent, "ProcessCommandLine", "/TAW /MT")))
        For Each Name As String In {"m_TraceJrnlServices", "m_TraceIOServices", "m_TraceStatusServices"}
            Assert.Equal(RequestTrace.RequestTypes.ServiceWrap, Field(Agent, Name))
        Next
        Assert.Equal(MELRADEXCommon.MELRADEXAppOption.RunAsBackGroundService, cMELRADEX.MELRADEXAppOptions And MELRADEXCommon.MELRADEXAppOption.RunAsBackGroundService)
    End Sub
End Class
