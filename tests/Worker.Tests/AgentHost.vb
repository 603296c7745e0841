Imports System.Collections
Imports System.IO
Imports System.Reflection
Imports DorleTra
Imports MELRADEXComConfigLib
Imports MELRADEXFileIOShared

''' <summary>
''' The agent (007) as its service start runs it (Agent.Tests' way: constructed as Sub Main does,
''' then OnStart), in an application domain of its own: the worker's Mainline disposes the
''' process's common object when its job ends, and the agent keeps its own there, as it does in
''' its own process.
''' </summary>
Public Class AgentHost
    Inherits MarshalByRefObject

    Public Const Port As Integer = 18761
    Private m_Domain As AppDomain
    Private m_Agent As Object

    ''' <summary>This computer's configuration naming the agent on Port, in a new temporary folder.</summary>
    Public Shared Function WriteConfig() As String
        Dim ConfigFile As String = Path.Combine(Path.GetTempPath(), "WorkerTests", Guid.NewGuid.ToString("N"), "ComConfig.xml")
        MELRADEXComConfig.XMLDatabaseFile = ConfigFile
        Dim Config As New MELRADEXComConfig(cMELRADEX)
        Config.FindOrCreateServiceConfig(MachineName.LocalMachine.ComputerName, "127.0.0.1", 0, BindingTypes.WcfNetTcp, EncryptionTypes.Both, Port)
        Config.WriteXMLDatabase()
        Return ConfigFile
    End Function

    ''' <summary>Starts the agent in its own domain on the configuration this domain uses.</summary>
    Public Shared Function Start() As AgentHost
        Dim Domain As AppDomain = AppDomain.CreateDomain("Agent", Nothing, AppDomain.CurrentDomain.SetupInformation)
        Dim Host = CType(Domain.CreateInstanceAndUnwrap(GetType(AgentHost).Assembly.FullName, GetType(AgentHost).FullName), AgentHost)
        Host.m_Domain = Domain
        Host.StartHere(MELRADEXComConfig.XMLDatabaseFile, Environment.GetEnvironmentVariable("PUBLIC"))
        Return Host
    End Function

    ''' <summary>In the agent's domain: this computer's name (MachineName reads it through kernel32),
    ''' the configuration, the agent's constructor and its OnStart.</summary>
    Public Sub StartHere(ConfigFile As String, SharedFolder As String)
        If SharedFolder IsNot Nothing Then Environment.SetEnvironmentVariable("PUBLIC", SharedFolder)
        For Each Field As String In {"_LocalMachineName", "_LocalMachineClusterName"}
            GetType(MachineName).GetField(Field, BindingFlags.NonPublic Or BindingFlags.Static).SetValue(Nothing, Environment.MachineName)
        Next
        MELRADEXComConfig.XMLDatabaseFile = ConfigFile
        m_Agent = New SyncEndpointAgent.SyncEndpointAgent
        ' The refusal was counted as the program's first critical error, which tells its worker
        ' threads to end (MELRADEX_TerminateProgram); behind the check there is none.
        cMELRADEX.MELRADEX_ErrorCountCritical = 0
        cMELRADEX.MELRADEX_TerminateProgram = False
        Call Run("OnStart", New Object() {New String() {}})
    End Sub

    ''' <summary>
    ''' In the agent's domain: the job's file tasks run as its caller's Windows identity (the
    ''' service's UseWindowsCredential path; logging on with the agent credentials is advapi32's
    ''' LogonUser, Windows only). The service takes that identity from the connection's Windows
    ''' security, which the NetTcp binding without security does not carry: the job is given this
    ''' process's identity, as the connect would (as Agent.Tests' FileIOTests do).
    ''' </summary>
    Public Sub UseCallersIdentity(JobId As Guid)
        Dim ServiceType As Type = GetType(SyncEndpointAgent.SyncEndpointAgent).Assembly.GetReferencedAssemblies.
            Where(Function(a) a.Name = "ZenlaLor").Select(Function(a) Assembly.Load(a).GetType("ZenlaLor.FileIOService")).First
        Dim Service As Object = ServiceType.GetField("cFileIOService", BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing)
        Dim JobStates As IDictionary = CType(ServiceType.GetField("m_JobStates", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Service), IDictionary)
        Dim JobState As Object = JobStates(JobId)
        JobState.GetType.GetField("UseWindowsCredential").SetValue(JobState, True)
        JobState.GetType.GetField("WinId").SetValue(JobState, Security.Principal.WindowsIdentity.GetCurrent())
    End Sub

    Private Sub Run(Name As String, ParamArray Args As Object())
        Try
            m_Agent.GetType.GetMethod(Name, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(m_Agent, Args)
        Catch ex As TargetInvocationException
            Throw New ApplicationException(ex.InnerException.ToString)
        End Try
    End Sub

    Public Sub StopHere()
        Run("OnStop")
    End Sub

    ''' <summary>Stops the agent. Its domain stays loaded: Mono's unload waits for every thread
    ''' that the services left in it.</summary>
    Public Sub [Stop]()
        StopHere()
    End Sub

    Public Overrides Function InitializeLifetimeService() As Object
        Return Nothing
    End Function
End Class
