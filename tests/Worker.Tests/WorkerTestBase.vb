Imports System.IO
Imports System.Reflection
Imports System.Runtime.Serialization
Imports DorleTra
Imports SyncSQLDBLib
Imports PelneVex
Imports SPIEnums = PelneVex.MELRADEXEnums
Imports SPIBase = DorleTra.MELRADEXCommon
Imports SPIException = DorleTra.MELRADEXException
Imports SPIServerSet = QuaroTo.MELRADEXServerSet
Imports SyncFilesRoot
Imports SyncFilesRoot.Globals

''' <summary>
''' What the worker's tests need beside Model.Tests' TestBase (compiled in here too): a model
''' database holding one job as the worker's start reads it, and the worker's start taken behind
''' the signature checks that our unsigned build fails by design (AppInit's own check, and those of
''' the server set's and the licence's constructors).
''' </summary>
Public Module WorkerTestBase
    Friend Const ScheduleName As String = "Nightly"
    Friend Const RelationName As String = "Documents"

    ''' <summary>The common instance, this computer's name (MachineName reads it through kernel32, on
    ''' Windows only) and the shared data folder (PUBLIC) under this run's temporary folder.</summary>
    Public Sub InitWorker()
        If Environment.GetEnvironmentVariable("PUBLIC") Is Nothing Then
            Environment.SetEnvironmentVariable("PUBLIC", Path.Combine(Path.GetTempPath(), "WorkerTests", Guid.NewGuid.ToString("N")))
        End If
        For Each Field As String In {"_LocalMachineName", "_LocalMachineClusterName"}
            GetType(MachineName).GetField(Field, BindingFlags.NonPublic Or BindingFlags.Static).SetValue(Nothing, Environment.MachineName)
        Next
        Init()
    End Sub

    ''' <summary>The rows of one job in a worker database.</summary>
    Public Class WorkerDatabase
        Public Name As String
        Public SourcePath As String
        Public DestPath As String
        Public ScheduleId As Integer = 1
        Public RelationId As Integer = 1
        Public SourceRootId As Guid = Guid.NewGuid
        Public DestRootId As Guid = Guid.NewGuid
    End Class

    ''' <summary>
    ''' A model database with one job: this computer as its server, a folder, the current user's
    ''' full control of the schedule, one schedule running one relation (job), two root paths on
    ''' this server (Source a source, Dest its destination) and one rule mirroring every file from the
    ''' first to the second; and the saved connection (MELRADEXAdoNet.xml in the shared data folder)
    ''' that the worker's DataSet access opens.
    ''' </summary>
    Public Function NewWorkerDatabase(Source As String, Dest As String) As WorkerDatabase
        InitWorker()
        Dim Db As New WorkerDatabase With {.Name = NewModelDatabase(), .SourcePath = Source, .DestPath = Dest}
        Dim Now As Date = Date.UtcNow
        Using ctx = NewContext(Db.Name)
            ctx.MELRADEX_Controls.Add(New MELRADEX_Control With {.ItemName = "DBVersion", .ItemDescription = "", .IntegerValue = 84, .DateValue = New Date(1900, 1, 1), .StringValue = "", .AlterDate = Now, .AlterUser = "t"})
            ctx.Servers.Add(New Server With {.ServerId = 1, .ServerName = MachineName.LocalMachine.ComputerName, .AlterDate = Now, .DateChecked = Now, .IsEnabled = True,
                            .AgentReg1 = "", .AgentReg2 = "", .AgentTracePath = "", .AlterUser = "", .CertMatchValue = "", .ClientId = "", .DBReg1 = "", .DBReg2 = "",
                            .DomainName = "", .Provider = "", .Security = "", .SendIPAddress = "", .ServiceVersion = "", .SID = "", .StorageAccessName = "", .LicensedUse = 0, .MonitorId = 0, .ProductUse = 0, .SchedBusyProcessId = 0})
            ctx.DesktopFolders.Add(New DesktopFolder With {.DesktopFolderId = 1, .FolderName = "Jobs", .FolderDescription = "", .AlterDate = Now, .AlterUser = "t", .NextSecurityId = 2})
            ctx.Securities.Add(New Security With {.SecurityId = 1, .ScheduleId = Db.ScheduleId, .GroupName = System.Security.Principal.WindowsIdentity.GetCurrent.Name.Replace("\"c, "/"c),
                               .Permissions = PelneVex.MELRADEXEnums.Permissions_.FullControl, .SID = "", .AlterDate = Now, .AlterUser = "t"})
            ctx.Schedules.Add(New Schedule With {.ScheduleId = Db.ScheduleId, .ScheduleName = ScheduleName, .ScheduleType = 0, .DesktopFolderId = 1, .JobKey = Guid.NewGuid.ToString,
                              .Status = SureSyncEnums.ScheduleStatus_Waiting, .PriorityId = 2, .Description = "", .Days = "", .Weekdays = "", .Weeks = "", .Months = "",
                              .LogPath = "", .ScriptOnStart = "", .ScriptOnFinish = "", .SchedServer = "", .SchedulerUsed = "", .UserId = "", .BusyAgentId = "", .BusyMachine = "",
                              .AlterDate = Now, .AlterUser = "t", .NextExecution = Now, .NextSchedExec = Now, .LastStarted = Now, .LastCompleted = Now, .Terminate = New Date(1900, 1, 1)})
            ctx.RelationRoots.Add(New RelationRoot With {.RelationId = Db.RelationId, .RelationName = RelationName, .RelationDesc = "", .DesktopFolderId = 1, .PriorityId = 2,
                                  .BusyAgentId = "", .BusyMachine = "", .SchedulerUsed = "", .UserId = "", .AlterDate = Now, .AlterUser = "t", .LastExecuted = Now, .ScanSecurDate = Now,
                                  .LastCompleted = New Date(1900, 1, 1), .LastFullScanDate = New Date(1900, 1, 1),
                                  .NextFileId = 1, .NextNodeId = 1, .NextSecurityId = 1})
            ctx.JobDefinitions.Add(New JobDefinition With {.ScheduleId = Db.ScheduleId, .RelationId = Db.RelationId, .JobStep = 1, .AlterDate = Now, .AlterUser = "t"})
            For Each Root In {(1S, Db.SourceRootId, Source, True), (2S, Db.DestRootId, Dest, False)}
                ctx.RootPaths.Add(New RootPath With {.RelationId = Db.RelationId, .RootNumber = Root.Item1, .RootPathId = Root.Item2, .Path = Root.Item3, .IsSource = Root.Item4,
                                  .ServerId = 1, .AgentId = 1, .AlertDefnId = "", .AltRootPath = "", .ConnectionName = "", .ConnectionName2 = "", .FtpRegister1 = "", .FtpRegister2 = "",
                                  .LastVolumeName = "", .LastVolumeSerial = 0, .DateChecked = Now, .LastBackupPurgeDate = Now, .StorageType = 0,
                                  .SQLDatabase = "", .SQLInstance = "", .AlterDate = Now, .AlterUser = "t"})
                ctx.RelationRulePaths.Add(New RelationRulePath With {.RelationId = Db.RelationId, .RuleNumber = 1, .RootNumber = Root.Item1, .RootPathId = Root.Item2,
                                          .Action = CByte(If(Root.Item4, SureSyncEnums.MirroringTypes.Source, SureSyncEnums.MirroringTypes.Both)), .AlterDate = Now, .AlterUser = "t"})
            Next
            ctx.RelationRules.Add(New RelationRule With {.RelationId = Db.RelationId, .RuleNumber = 1, .Method = 0, .FileMask = "*.*", .SubDir = "\", .DoSubs = True, .SaveHistory = True,
                                  .MigratedUserPassword = "", .NewGroupName = "", .NewShareName = "", .NewUserName = "",
                                  .AlterDate = Now, .AlterUser = "t", .DateHigh = New Date(1900, 1, 1), .DateLow = New Date(1900, 1, 1), .RestoreDate = New Date(1900, 1, 1)})
            ctx.SaveChanges()
        End Using
        ' The worker's DataSet access (022, 025, 027) opens the connection saved for this computer.
        Dim ado As New SyviRel.MELRADEXAdoNet(cMELRADEX)
        ado.Register1 = MELRADEXLicenseLib4.MELRADEXCrypto.Symmetric.TranslateTo(User, 1)
        ado.Register2 = MELRADEXLicenseLib4.MELRADEXCrypto.Symmetric.TranslateTo(Password, 2)
        ado.SaveConnectionInfo("", "", "", Server, Db.Name)
        ado.WriteConnectionInfo("", "")
        Return Db
    End Function

    ''' <summary>A worker database whose roots are folders under a new temporary folder: Source (made,
    ''' empty) and Dest (not made).</summary>
    Public Function NewWorkerDatabase() As WorkerDatabase
        Dim Root As String = Path.Combine(Path.GetTempPath(), "WorkerTests", Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(Path.Combine(Root, "Source"))
        Return NewWorkerDatabase(Path.Combine(Root, "Source"), Path.Combine(Root, "Dest"))
    End Function

    ''' <summary>What AppInit does before its signature check: its wrap trace, and the command line's
    ''' switches of a job on this database as its parse leaves them (/I, /D, /$, /# and /S).</summary>
    Friend Function CommandLine(Db As WorkerDatabase) As AppInitializeSyncFiles
        cSPI.cSPILog.StartFileNameWithDate = False
        cSPI.cSPILog.LogFileNamePrefix = cSPI.ProductTracePrefix & " 00000" & " " & "SyncFiles"
        cSPI.cSPILog.LogStart(True, True, 2000)
        Dim App As New AppInitializeSyncFiles
        SetField(App, "m_paramSQLServer", Server)
        SetField(App, "m_paramSQLDB", Db.Name)
        SetField(App, "m_paramReg1", MELRADEXLicenseLib4.MELRADEXCrypto.Symmetric.TranslateTo(User, 1))
        SetField(App, "m_paramReg2", MELRADEXLicenseLib4.MELRADEXCrypto.Symmetric.TranslateTo(Password, 2))
        SetField(App, "m_paramSchedule", ScheduleName)
        SyncRunMode = SureSyncEnums.SyncRunModes.None
        ServerComputer = MachineName.LocalMachine.ComputerName
        UserIdStartingJob = cSPI.SPI_GetLogonId
        Return App
    End Function

    Friend Sub SetField(Target As Object, Name As String, Value As Object)
        Target.GetType.GetField(Name, BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(Target, Value)
    End Sub

    Friend Function GetField(Target As Object, Name As String) As Object
        Return Target.GetType.GetField(Name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Target)
    End Function

    Friend Function Invoke(Target As Object, Name As String, ParamArray Args As Object()) As Object
        Try
            Return Target.GetType.GetMethod(Name, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(Target, Args)
        Catch ex As TargetInvocationException
            Throw ex.InnerException
        End Try
    End Function
End Module
