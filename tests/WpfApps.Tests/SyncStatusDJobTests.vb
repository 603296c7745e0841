Imports System.Collections.Concurrent
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Threading
Imports Xunit
Imports DorleTra
Imports MELRADEXComConfigLib
Imports MELRADEXComServiceSetLib
Imports MELRADEXFileIOShared
Imports SyncStatusD

''' <summary>
''' 030's start and its job, behind the signature check: AppInit takes the command line, connects to
''' the status hub of this computer, and the status that a job publishes reaches the window's data
''' (Globals' status handler into FormDataSource), up to the run's end; Stop Job's answer goes to
''' the job as a command, and the hub's refusal comes back in Stop Job's request.
''' The hub runs as the agent starts it, on 127.0.0.1:TestPort; the options come from a database on
''' the SQL Server stand-in, saved as the program's default connection.
''' </summary>
Public Class SyncStatusDJobTests
    Implements IClassFixture(Of HubAndDatabase)

    Private Const WaitMs As Integer = 20000

    ''' <summary>Under Mono, Command() reads the runtime's main arguments: set as a start with these switches sets them.</summary>
    <DllImport("__Internal")>
    Private Shared Function mono_runtime_set_main_args(argc As Integer, argv As String()) As Integer
    End Function

    ''' <summary>
    ''' AppInit as the window's Initialized handler calls it. The user's groups are the ones a
    ''' Windows look-up gave before (it needs Windows' account management, not here).
    ''' </summary>
    Private Shared Function AppInit(ParamArray Switches() As String) As Boolean
        SetGlobal(GetType(FormDataSource).Assembly, "SyncStatusD.Globals", "SecurityUserGroupsGet", MachineName.LocalMachine.ComputerNameUpper & "/" & Environment.UserName.ToUpperInvariant)
        Dim Args = {"SyncStatusD.exe"}.Concat(Switches).ToArray
        mono_runtime_set_main_args(Args.Length, Args)
        g_JobIdForJob = Guid.Empty
        g_DBGuid = Guid.Empty
        g_StartCmdOperands.Clear()
        Return New AppInitialize().AppInit()
    End Function

    Private ReadOnly Hub As HubAndDatabase

    Public Sub New(Hub As HubAndDatabase)
        Me.Hub = Hub
    End Sub

    <Fact>
    Public Sub TakesAJobsSwitchesAndRefusesOneGivenTwice()
        Dim DBGuid As Guid = Guid.NewGuid
        Assert.True(AppInit("/RNightly", "/7" & DBGuid.ToString, "/XT"))
        ' The job is started under a new id, with the switches it is to run with.
        Assert.NotEqual(Guid.Empty, g_JobIdForJob)
        Assert.Equal(DBGuid, g_DBGuid)
        Dim Start As String = g_StartCmdOperands.ToString
        Assert.StartsWith(" /XT /R""Nightly"" /C""", Start)
        Assert.EndsWith(" /6" & g_JobIdForJob.ToString, Start)
        Assert.True(StatusServer.StatusConnected)
        ' Stop Job before any run publishes the job: the hub's refusal is the answer Stop Job reads.
        Dim Refused As CommandRequest = StopJobCommand(SyncCancelChoices.CancelSkipStep, "", False)
        StatusServer.StatusSendCommand(Refused)
        Assert.Equal(MELRADEXCommonSource.MELRADEX_Msg(4934), Refused.ExData?.Message)

        ' A second /R: refused (its message goes to an alert, a WPF window), the job not started.
        Assert.False(AppInit("/RNightly", "/RWeekly"))
        Assert.Equal(Guid.Empty, g_JobIdForJob)
        Assert.Equal("", g_StartCmdOperands.ToString)
    End Sub

    <Fact>
    Public Sub ShowsTheJobThatIsReportedAndStopsIt()
        Dim JobId As Guid = Guid.NewGuid
        Assert.True(AppInit("/6" & JobId.ToString))
        ' As the window subscribes (InitializeForm).
        g_SubscriptionRequest.DBGuid = Guid.Empty
        g_SubscriptionRequest.DetailsNeeded = CType(3334, SubscribeRequest.StatusDetailFlags)
        g_SubscriptionRequest.JobId = g_JobIdForJob
        g_SubscriptionRequest.RequestorGroups = SecurityUserGroups
        StatusServer.StatusSubscribe(g_SubscriptionRequest)

        ' The worker reports the job's status, as its Progress publishes it: under its program id.
        Dim Job = Hub.Client()
        Dim Commands As New BlockingCollection(Of CommandRequest)
        AddHandler Job.StatusCommand, Sub(Cmd, Id) Commands.Add(Cmd)
        Assert.True(Job.LocalServiceItem.StatusConnectToService())
        Dim Published As New PublisherInfo With {
            .JobId = JobId, .DBGuid = Guid.NewGuid, .ScheduleId = 12, .PublisherType = MELRADEXCommon.MELRADEXProgramIds.SyncFiles,
            .PublisherMachine = MachineName.LocalMachine.ComputerName,
            .JobStatus = New JobStatus With {.JobName = "Nightly", .JobType = PelneVex.MELRADEXEnums.SyncObjectTypes.Schedule, .NumSteps = 1,
                                             .RelationId = 3, .ServerName = "SRV1", .JobStartTime = Date.UtcNow, .JobCompletedTime = MELRADEXCommon.DBDateZero},
            .StatusChange = StatusPackage.StatusChangeFlags.JobStatus}
        Job.LocalServiceItem.StatusPublish(Published)
        WaitUntil(Function() g_FormDataSource.JobPackageLine = "Nightly" & vbCrLf & " ")
        Assert.Equal("Nightly" & vbCrLf & " ", g_FormDataSource.JobPackageLine)
        Assert.Equal(MELRADEXCommonSource.MELRADEX_Msg(752), g_FormDataSource.JobTypeName)
        Assert.Equal("SRV1", g_FormDataSource.ServerName)

        ' Stop Job's answer (this step, for good, with a reason): the job receives the Cancel command.
        StatusServer.StatusSendCommand(StopJobCommand(SyncCancelChoices.CancelSkipStep, "Maintenance", True))
        Dim Command As CommandRequest = Nothing
        Assert.True(Commands.TryTake(Command, WaitMs), "the command did not reach the job")
        Assert.Equal(CommandRequest.CommandTypes.Cancel, Command.CommandType)
        Assert.Equal("Maintenance", Command.CommandText)
        Assert.Equal(CommandRequest.CommandFlags.Forever, Command.Flags And CommandRequest.CommandFlags.Forever)
        Assert.Equal(12, Command.ScheduleId)
        Assert.Equal(3, Command.RelationId)

        ' The run's end, as the worker's Progress.JobCompleted publishes it: its completion time.
        Published.JobStatus.JobCompletedTime = Date.UtcNow
        Job.LocalServiceItem.StatusPublish(Published)
        Assert.True(WaitUntil(Function() g_CurrentStatus.JobStatus.JobCompletedTime > MELRADEXCommon.DateNullValue), "the run's end did not reach the window")
    End Sub

    Private Shared Function WaitUntil(Condition As Func(Of Boolean)) As Boolean
        Dim Deadline As Date = Date.UtcNow.AddMilliseconds(WaitMs)
        Do Until Condition() OrElse Date.UtcNow > Deadline
            Thread.Sleep(50)
        Loop
        Return Condition()
    End Function
End Class

''' <summary>
''' What the program finds on this computer, once for the tests above: the shared data folder (in
''' the temporary folder) with its default database connection, this computer's configuration,
''' the status hub as the agent starts it, and the theme the window builds (no WPF application).
''' </summary>
Public Class HubAndDatabase
    Implements IDisposable

    Private Const TestPort As Integer = 18741
    Private ReadOnly Config As MELRADEXComConfig
    Private ReadOnly Hub As LormeVio.MELRADEXStatus
    Private ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "WpfApps" & Guid.NewGuid.ToString("N").Substring(0, 8))

    Public Sub New()
        Init()
        Environment.SetEnvironmentVariable("PUBLIC", Folder)
        Dim Common = MELRADEXCommonSource.cMELRADEX
        Directory.CreateDirectory(Common.SharedDataFolderForProductVersion)
        Dim ado = NewDatabase("CREATE TABLE MELRADEX_Control (ItemName nvarchar(255) NOT NULL PRIMARY KEY, StringValue nvarchar(255) NULL, IntegerValue int NULL)",
                              "CREATE TABLE Security (SecurityId int NOT NULL PRIMARY KEY, AlterDate datetime NULL, AlterUser nvarchar(255) NULL, DesktopFolderId int NULL, Flags int NULL, GroupName nvarchar(255) NULL, Permissions int NULL, RelationId int NULL, ScheduleId int NULL, SID nvarchar(255) NULL)",
                              "CREATE TABLE Schedules (ScheduleId int NOT NULL PRIMARY KEY, Flags int NULL)",
                              "CREATE TABLE RelationRoots (RelationId int NOT NULL, ScheduleId int NOT NULL, Flags int NULL, PRIMARY KEY (RelationId, ScheduleId))")
        ado.WriteConnectionInfo(Common.SharedDataFolderForProductVersion, "")
        g_WPFThemes = New GalbeTec.WPFTheme(Common, Nothing, "")

        MELRADEXComConfig.XMLDatabaseFile = Path.Combine(Folder, "ComConfig.xml")
        Dim Written As New MELRADEXComConfig(Common)
        Written.FindOrCreateServiceConfig(MachineName.LocalMachine.ComputerName, "127.0.0.1", 0, BindingTypes.WcfNetTcp, EncryptionTypes.Both, TestPort)
        Written.WriteXMLDatabase()
        Config = New MELRADEXComConfig(Common)
        Dim Bus As RalveTec.ServiceBus = If(RalveTec.ServiceBus.cServiceBus, New RalveTec.ServiceBus(Common))
        Hub = New LormeVio.MELRADEXStatus(RequestTrace.RequestTypes.None, 0, False, Config, Common, New ComServiceSet(Common, Config))
    End Sub

    Public Function Client() As ComServiceSet
        Return New ComServiceSet(MELRADEXCommonSource.cMELRADEX, Config) With {.MinTimeOutForRequest = 3}
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Hub.Dispose()
    End Sub
End Class
