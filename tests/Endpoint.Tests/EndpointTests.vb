Imports System.Collections.Concurrent
Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Reflection
Imports System.Runtime.ExceptionServices
Imports System.Windows.Threading
Imports Xunit
Imports DorleTra
Imports MELRADEXComConfigLib
Imports MELRADEXClientConfigLib
Imports MELRADEXComServiceSetLib
Imports MELRADEXFileIOShared
Imports PelneVex
Imports SyncDBLib
Imports SyncEndpoint
Imports SyviRel

' The program's globals, the configuration file and the common instance are process-wide.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' 024's tray program behind the signature check: started as its window starts it (AppInit) on a
''' local model database on the stand-in and a configuration of this computer, then its jobs: a
''' change set downloaded from a scheduler mirrored into the local database, the monitored jobs
''' made from it, the status window's command line of a job, a job's status from its run and a
''' job's cancel.
''' </summary>
Public Class EndpointTests
    Private Const TestPort As Integer = 18771
    Private Const Any As BindingFlags = BindingFlags.Static Or BindingFlags.NonPublic Or BindingFlags.Public
    Private Shared ReadOnly Program As Assembly = GetType(MonitorJob).Assembly
    Private Shared ReadOnly Globals As Type = Program.GetType("SyncEndpoint.SyncEndpointGlobals", True)
    Private Shared ReadOnly MasterGuid As Guid = Guid.NewGuid
    Private Shared ReadOnly HourlyJobId As Guid = Guid.NewGuid

    Private Shared Function GlobalValue(Name As String) As Object
        Dim Field = Globals.GetField(Name, Any)
        If Field IsNot Nothing Then Return Field.GetValue(Nothing)
        Return Globals.GetProperty(Name, Any).GetValue(Nothing)
    End Function

    Private Shared Function MonitorJobs() As ObservableCollection(Of MonitorJob)
        Return CType(GlobalValue("g_MonitorJobs"), ObservableCollection(Of MonitorJob))
    End Function

    Private Shared Sub Run(Name As String, ParamArray Args As Object())
        Try
            Globals.GetMethod(Name, Any).Invoke(Nothing, Args)
        Catch ex As TargetInvocationException
            ExceptionDispatchInfo.Capture(ex.InnerException).Throw()
        End Try
    End Sub

    ''' <summary>
    ''' The program started as the window starts it, after the common instance: the installation
    ''' saved the local database's connection in the shared data folder (PUBLIC) and this computer's
    ''' configuration names its agent (127.0.0.1:TestPort) and the Schedulers. Returns the database.
    ''' </summary>
    Private Shared Function StartEndpoint(ParamArray Schedulers() As String) As String
        Init()
        Dim Folder As String = Path.Combine(Path.GetTempPath(), "EndpointTests", Guid.NewGuid.ToString("N"))
        Environment.SetEnvironmentVariable("PUBLIC", Folder)
        Dim Name As String = NewModelDatabase()
        Dim Saved As New MELRADEXAdoNet(cMELRADEX)
        Saved.Register1 = MELRADEXLicenseLib4.MELRADEXCrypto.Symmetric.TranslateTo(User, 1)
        Saved.Register2 = MELRADEXLicenseLib4.MELRADEXCrypto.Symmetric.TranslateTo(Password, 2)
        Saved.SaveConnectionInfo("", "", "", Server, Name)
        Saved.WriteConnectionInfo("", "")

        MELRADEXComConfig.XMLDatabaseFile = Path.Combine(Folder, "ComConfig.xml")
        Dim Config As New MELRADEXComConfig(cMELRADEX)
        Config.FindOrCreateServiceConfig(MachineName.LocalMachine.ComputerName, "127.0.0.1", 0, BindingTypes.WcfNetTcp, EncryptionTypes.Both, TestPort)
        For Each Scheduler In Schedulers
            Config.FindOrCreateServiceConfig(Scheduler, "127.0.0.1", MFTEnums.Server_ServiceConfigsFlags.Flg_ScheduleSync, BindingTypes.WcfNetTcp, EncryptionTypes.Both, TestPort + 1)
        Next
        Config.WriteXMLDatabase()

        ' The window builds its theme before it starts the program.
        Globals.GetField("g_WPFThemes", Any).SetValue(Nothing, New GalbeTec.WPFTheme(cMELRADEX, Nothing))
        MonitorJobs.Clear()
        Dim Start = Activator.CreateInstance(Program.GetType("SyncEndpoint.SyncEndpointAppInitialize", True), True)
        Assert.True(CBool(Start.GetType.GetMethod("AppInit").Invoke(Start, New Object() {Nothing, Dispatcher.CurrentDispatcher, Nothing})))
        Return Name
    End Function

    ''' <summary>A row with every column at its type's empty value, then the given columns (name, value, ...).</summary>
    Private Shared Sub AddRow(Table As DataTable, ParamArray NamesAndValues() As Object)
        Dim Row As DataRow = Table.NewRow
        For Each Column As DataColumn In Table.Columns
            Row(Column) = If(Column.DataType Is GetType(String), "", If(Column.DataType Is GetType(Date), CObj(#1/1/1900#),
                          If(Column.DataType.IsValueType, Activator.CreateInstance(Column.DataType), DBNull.Value)))
        Next
        For i = 0 To NamesAndValues.Length - 1 Step 2
            Row(CStr(NamesAndValues(i))) = NamesAndValues(i + 1)
        Next
        Table.Rows.Add(Row)
    End Sub

    ''' <summary>
    ''' A scheduler's change set (as UpdateJobDefinitionsAndLaunch reads it): its database id and
    ''' options, a job step of relation 10 (one root path on SRV1) in schedule Nightly. The first
    ''' also holds schedule Dropped; the second, a newer Nightly, schedule Hourly (on hold, its run
    ''' named in BusyAgentId) and another ExecId.
    ''' </summary>
    Private Shared Function ChangeSet(Second As Boolean) As DBTables
        Dim Master As New DBTables With {.EnforceConstraints = False}
        AddRow(Master.MELRADEX_Control, "ItemName", "DatabaseGUID", "StringValue", MasterGuid.ToString)
        AddRow(Master.MELRADEX_Control, "ItemName", "ExecId", "IntegerValue", If(Second, 500, 7))
        AddRow(Master.Schedules, "ScheduleId", 1, "ScheduleName", "Nightly", "Status", "R", "Description", If(Second, "v2", "v1"))
        If Second Then
            AddRow(Master.Schedules, "ScheduleId", 2, "ScheduleName", "Hourly", "Status", "H", "ExecId", 41, "BusyAgentId", "SRV1|" & HourlyJobId.ToString)
        Else
            AddRow(Master.Schedules, "ScheduleId", 3, "ScheduleName", "Dropped", "Status", "R")
        End If
        AddRow(Master.RelationRoots, "RelationId", 10, "RelationName", "Docs")
        AddRow(Master.Servers, "ServerId", 1, "ServerName", "SRV1")
        AddRow(Master.RootPaths, "RelationId", 10, "RootNumber", 1, "AgentId", 1, "ServerId", 1, "RootPath", "C:\Docs\")
        AddRow(Master.JobDefinitions, "ScheduleId", 1, "JobStep", 1, "RelationId", 10)
        Master.AcceptChanges()
        Return Master
    End Function

    <Fact>
    Public Sub StartOpensTheLocalDatabaseAndTakesTheSchedulersOfTheConfiguration()
        Dim Name As String = StartEndpoint("SCHED1")
        Using ctx = NewContext(Name)
            Assert.Equal(ctx.MELRADEX_Controls.Single(Function(c) c.ItemName = "DatabaseGUID").StringValue, GlobalValue("g_LocalDBGuid").ToString)
        End Using
        ' The scheduler bit that marks SCHED1 in the configuration is the one the service item reads.
        Dim Scheduler As SchedulerServiceItem = Assert.Single(CType(GlobalValue("g_Servers"), ObservableCollection(Of SchedulerServiceItem)))
        Assert.Equal("SCHED1", Scheduler.DisplayName)
        Assert.True(Scheduler.ComService.HasScheduler)
    End Sub

    <Fact>
    Public Sub PerformLocalUpdatesMirrorsTheChangeSetIntoTheLocalDatabase()
        Dim Name As String = StartEndpoint()
        Run("PerformLocalUpdates", ChangeSet(False))
        Run("PerformLocalUpdates", ChangeSet(True))
        Using ctx = NewContext(Name)
            ' Schedules as the master has them: Dropped gone, Hourly added, Nightly updated.
            Assert.Equal({"Hourly", "Nightly"}, ctx.Schedules.OrderBy(Function(s) s.ScheduleName).Select(Function(s) s.ScheduleName).ToArray)
            Assert.Equal("v2", ctx.Schedules.Single(Function(s) s.ScheduleId = 1).Description)
            Assert.Equal("C:\Docs\", ctx.RootPaths.Single.Path)
            ' The master's database id is taken; the endpoint's own ExecId is not.
            Assert.Equal(MasterGuid.ToString, ctx.MELRADEX_Controls.Single(Function(c) c.ItemName = "DatabaseGUID").StringValue)
            Assert.Equal(7, ctx.MELRADEX_Controls.Single(Function(c) c.ItemName = "ExecId").IntegerValue)
            ' The rescan that the new root path asked for stays set although the master's flags lack it.
            Assert.NotEqual(0, ctx.RelationRoots.Single.Flags And DBTables.DesktopFolderFlags.JobNeedsRootPathScan)
        End Using
        Assert.Equal(MasterGuid, GlobalValue("g_LocalDBGuid"))
    End Sub

    <Fact>
    Public Sub CreateMonitorJobsMakesTheMonitoredJobsFromTheSchedules()
        StartEndpoint()
        Run("PerformLocalUpdates", ChangeSet(True))
        Run("CreateMonitorJobs")
        Dim Jobs = MonitorJobs.ToList
        Assert.Equal({"Hourly", "Nightly"}, Jobs.Select(Function(j) j.JobName).ToArray)
        ' A schedule on hold is monitored but not started; its run is the one BusyAgentId names.
        Assert.Equal(MELRADEXEnums.JobObjectStatus.OnHold, Jobs(0).Status)
        Assert.False(Jobs(0).IsEnabled)
        Assert.Equal(HourlyJobId, Jobs(0).JobID)
        Assert.Equal(41, Jobs(0).ExecID)
        Assert.Equal(MELRADEXEnums.JobObjectStatus.Ready, Jobs(1).Status)
        Assert.True(Jobs(1).IsEnabled)
        Assert.Equal(1, Jobs(1).ScheduleId)
    End Sub

    <Fact>
    Public Sub SyncStatusDShellCommandGivesTheStatusWindowsSwitches()
        Dim Name As String = StartEndpoint()
        Dim Job As New MonitorJob("Nightly") With {.JobID = Guid.NewGuid}
        ' Read as the status window (030) reads its command line: the first two characters of each
        ' argument are the switch, the rest its value.
        Dim Switches As New Dictionary(Of String, String)
        Dim Operands As String = Job.SyncStatusDShellCommand
        Do While Len(Operands)
            Dim Argument As String = Trim(cMELRADEX.MELRADEX_ParseDelimitedString(Operands, " "))
            If Len(Argument) Then Switches.Add(UCase(Left(Argument, 2)), If(Len(Argument) > 2, Trim(cMELRADEX.MELRADEX_ParseDelimitedString(Mid(Argument, 3), " ")), ""))
        Loop
        Assert.Equal("Nightly", Switches("/M"))
        Assert.Equal(Job.JobID, New Guid(Switches("/6")))
        Assert.Equal(GlobalValue("g_LocalDBGuid"), New Guid(Switches("/7")))
        Assert.Equal(Server, Switches("/I"))
        Assert.Equal(Name, Switches("/D"))
    End Sub

    <Fact>
    Public Sub ARunMarksItsJobRunningAndCancelStopsItThroughTheLocalStatusService()
        Init()
        MELRADEXComConfig.XMLDatabaseFile = Path.Combine(Path.GetTempPath(), "EndpointTests", Guid.NewGuid.ToString("N"), "ComConfig.xml")
        Dim HubConfig As New MELRADEXComConfig(cMELRADEX)
        HubConfig.FindOrCreateServiceConfig(MachineName.LocalMachine.ComputerName, "127.0.0.1", 0, BindingTypes.WcfNetTcp, EncryptionTypes.Both, TestPort)
        Dim Bus As RalveTec.ServiceBus = If(RalveTec.ServiceBus.cServiceBus, New RalveTec.ServiceBus(cMELRADEX))
        Dim Hub As New LormeVio.MELRADEXStatus(RequestTrace.RequestTypes.None, 0, False, HubConfig, cMELRADEX, New ComServiceSet(cMELRADEX, HubConfig))
        ' Mono's transaction-flow channel listener leaves a TransactionScope of its own as this
        ' thread's ambient transaction when the hub opens (the agent opens it on a thread of its own).
        Transactions.Transaction.Current = Nothing
        Try
            StartEndpoint()
            ' The job's run (the worker) publishes its status to the local hub and takes its commands.
            Dim Worker As New ComServiceSet(cMELRADEX, New MELRADEXComConfig(cMELRADEX)) With {.MinTimeOutForRequest = 3}
            Dim Commands As New BlockingCollection(Of CommandRequest)
            AddHandler Worker.StatusCommand, Sub(Command, Id) Commands.Add(Command)
            Assert.True(Worker.LocalServiceItem.StatusConnectToService())
            Dim RunId As Guid = Guid.NewGuid
            ' The monitored job is under way once its run publishes (its schedule, this database).
            Dim Job As New MonitorJob("Nightly") With {.ScheduleId = 1, .Status = MELRADEXEnums.JobObjectStatus.Ready}
            MonitorJobs.Add(Job)
            Worker.LocalServiceItem.StatusPublish(New PublisherInfo With {.JobId = RunId, .DBGuid = CType(GlobalValue("g_LocalDBGuid"), Guid), .ScheduleId = 1,
                                                                         .PublisherType = MELRADEXCommon.MELRADEXProgramIds.SyncFiles, .PublisherMachine = MachineName.LocalMachine.ComputerName,
                                                                         .JobStatus = New JobStatus With {.JobCompletedTime = MELRADEXCommon.DBDateZero}, .StatusChange = StatusPackage.StatusChangeFlags.JobStatus})
            Dim Deadline As Date = Date.UtcNow.AddSeconds(20)
            Do Until Job.IsRunning OrElse Date.UtcNow > Deadline
                Threading.Thread.Sleep(50)
            Loop
            Assert.True(Job.IsRunning, "the run's status did not reach the monitored job")
            Assert.Equal(RunId, Job.JobID)
            Assert.Null(Job.Cancel())
            Assert.DoesNotContain(Job, MonitorJobs)
            Dim Received As CommandRequest = Nothing
            Assert.True(Commands.TryTake(Received, 20000), "the cancel did not reach the job's run")
            Assert.Equal(CommandRequest.CommandTypes.Cancel, Received.CommandType)
            Assert.Equal(RunId, Received.JobId)
        Finally
            Hub.Dispose()
        End Try
    End Sub
End Class
