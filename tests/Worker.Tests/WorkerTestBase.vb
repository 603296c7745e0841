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
        ' The tests' one with the worker's program id, as AppInit's carries it (the status hub keeps
        ' a job's publication, and routes commands to it, only from the worker), past its
        ' constructor's signature check as in Init.
        If Not MELRADEXCommonSource.IsMELRADEXCommonInitialized Then
            Try
                cSPI = New SPIBase("Tests", SPIBase.ProductIds.None, "1.0", SPIBase.MELRADEX_AssemblyFileVersion(), False, SPIBase.MELRADEXProgramIds.SyncFiles)
            Catch ex As Exception
            End Try
        End If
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
            ' This computer as an earlier licensed run left it: its agent running (ComAgent), licensed
            ' for the worker's product (LicensedUse: the bits that the roots' licence checks test),
            ' its server information read and checked (the start verifies the licence again only for
            ' a server or root that is new or changed).
            Dim Checked As New Date(Now.Ticks - Now.Ticks Mod TimeSpan.TicksPerSecond)
            Dim Licensed As Integer = SyncFilesRoot.ServerLicensedUse.ProLic Or SyncFilesRoot.ServerLicensedUse.ProWebLic
            Dim ServerType As Integer = PelneVex.WinAPIs.SV_101_TYPES.SV_TYPE_WORKSTATION Or PelneVex.WinAPIs.SV_101_TYPES.SV_TYPE_SERVER Or PelneVex.WinAPIs.SV_101_TYPES.SV_TYPE_NT
            ctx.Servers.Add(New Server With {.ServerId = 1, .ServerName = MachineName.LocalMachine.ComputerName, .AlterDate = Now, .DateChecked = Checked, .IsEnabled = True,
                            .AgentReg1 = "", .AgentReg2 = "", .AgentTracePath = "", .AlterUser = "", .CertMatchValue = "", .ClientId = "", .DBReg1 = "", .DBReg2 = "",
                            .DomainName = "", .Provider = "", .Security = "", .SendIPAddress = "", .SID = "", .StorageAccessName = "", .LicensedUse = Licensed, .MonitorId = 0, .SchedBusyProcessId = 0,
                            .ProductUse = PelneVex.MFTEnums.ProductFlags.ComAgent, .SV_Type = ServerType,
                            .ServiceVersion = FileVersionInfo.GetVersionInfo(Reflection.Assembly.Load("ZenlaLor").Location).FileVersion,
                            .Security2 = QuaroTo.MELRADEXServerSet.Servers_Security2_Calc(1, 0, 0, Checked, 0, 0, 0, ServerType, 0, Licensed, PelneVex.MFTEnums.ProductFlags.ComAgent)})
            ' The agent's listening connection (the worker's server set builds its configuration from it).
            ctx.AgentConfigs.Add(New AgentConfig With {.AgentConfigId = Guid.NewGuid.ToString, .AgentId = 1, .AlterDate = Now, .AlterUser = "t",
                                 .BindingType = MELRADEXComConfigLib.BindingTypes.WcfNetTcp, .EncryptionType = MELRADEXComConfigLib.EncryptionTypes.Both,
                                 .Flags = 0, .ListenAccessName = "127.0.0.1", .PortNumber = AgentHost.Port})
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
            For Each Root In {(1S, Db.SourceRootId, WinPath(Source), True), (2S, Db.DestRootId, WinPath(Dest), False)}
                ctx.RootPaths.Add(New RootPath With {.RelationId = Db.RelationId, .RootNumber = Root.Item1, .RootPathId = Root.Item2, .Path = Root.Item3, .IsSource = Root.Item4,
                                  .ServerId = 1, .AgentId = 1, .AlertDefnId = "", .AltRootPath = "", .ConnectionName = "", .ConnectionName2 = "", .FtpRegister1 = "", .FtpRegister2 = "",
                                  .LastVolumeName = "", .LastVolumeSerial = 0, .DateChecked = Now, .LastBackupPurgeDate = Now, .StorageType = 0,
                                  .SQLDatabase = "", .SQLInstance = "", .AlterDate = Now, .AlterUser = "t"})
                ctx.RelationRulePaths.Add(New RelationRulePath With {.RelationId = Db.RelationId, .RuleNumber = 1, .RootNumber = Root.Item1, .RootPathId = Root.Item2,
                                          .Action = CByte(If(Root.Item4, SureSyncEnums.MirroringTypes.Source, SureSyncEnums.MirroringTypes.Both)),
                                          .Flags = If(Root.Item4, 0, RelationRulePaths_Flags.Selected), .AlterDate = Now, .AlterUser = "t"})
            Next
            ctx.RelationRules.Add(New RelationRule With {.RelationId = Db.RelationId, .RuleNumber = 1, .Method = SureSyncEnums.RuleMethods.Mirror, .FileMask = "*.*", .SubDir = "\", .DoSubs = True, .SaveHistory = True,
                                  .IncludeAttr = PelneVex.WinAPIs.FileAttributes.FILE_ATTRIBUTE_READONLY Or PelneVex.WinAPIs.FileAttributes.FILE_ATTRIBUTE_HIDDEN Or PelneVex.WinAPIs.FileAttributes.FILE_ATTRIBUTE_SYSTEM Or
                                                 PelneVex.WinAPIs.FileAttributes.Archive Or PelneVex.WinAPIs.FileAttributes.FILE_ATTRIBUTE_NORMAL,
                                  .FolderIncludeAttr = PelneVex.WinAPIs.FileAttributes.FILE_ATTRIBUTE_DIRECTORY Or PelneVex.WinAPIs.FileAttributes.FILE_ATTRIBUTE_HIDDEN Or PelneVex.WinAPIs.FileAttributes.FILE_ATTRIBUTE_SYSTEM Or
                                                       PelneVex.WinAPIs.FileAttributes.FILE_ATTRIBUTE_NORMAL,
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

    ''' <summary>A worker database whose roots are two empty folders under a new temporary folder:
    ''' Source and Dest.</summary>
    Public Function NewWorkerDatabase() As WorkerDatabase
        Dim Root As String = Path.Combine(Path.GetTempPath(), "WorkerTests", Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(Path.Combine(Root, "Source"))
        Directory.CreateDirectory(Path.Combine(Root, "Dest"))
        Return NewWorkerDatabase(Path.Combine(Root, "Source"), Path.Combine(Root, "Dest"))
    End Function

    ''' <summary>What AppInit does before its signature check: its wrap trace, and the command line's
    ''' switches of a job on this database as its parse leaves them (/I, /D, /$, /# and /S).</summary>
    Friend Function CommandLine(Db As WorkerDatabase) As AppInitializeSyncFiles
        cSPI.cSPILog.StartFileNameWithDate = False
        cSPI.cSPILog.LogFileNamePrefix = cSPI.ProductTracePrefix & " 00000" & " " & "SyncFiles"
        cSPI.cSPILog.LogStart(True, True, 2000)
        cSPIW = cSPI ' AppInit's second name for the common instance
        Dim App As New AppInitializeSyncFiles
        SetField(App, "m_paramSQLServer", Server)
        SetField(App, "m_paramSQLDB", Db.Name)
        SetField(App, "m_paramReg1", MELRADEXLicenseLib4.MELRADEXCrypto.Symmetric.TranslateTo(User, 1))
        SetField(App, "m_paramReg2", MELRADEXLicenseLib4.MELRADEXCrypto.Symmetric.TranslateTo(Password, 2))
        SetField(App, "m_paramSchedule", ScheduleName)
        SetField(App, "m_paramJobId", Guid.NewGuid)
        SyncRunMode = SureSyncEnums.SyncRunModes.None
        ServerComputer = MachineName.LocalMachine.ComputerName
        UserIdStartingJob = cSPI.SPI_GetLogonId
        Return App
    End Function

    ''' <summary>What a new process starts with, for a job started again in this process: no common
    ''' instance yet; the last
    ''' run's close left TerminateProg set, and the flag by which TerminateSyncProg (a Static local)
    ''' closes a job only once; and the busy marks' lock files that an earlier start still holds
    ''' (every test database's schedule and job are number 1, in the one shared data folder).</summary>
    Friend Sub AsANewProcess()
        ' No common instance yet (InitWorker makes the tests' one; an earlier test may have left
        ' AppInit's, whose product id is SyncFiles)
        cMELRADEX = Nothing
        TerminateProg = False
        GetType(SyncFiles).GetField("$STATIC$TerminateSyncProg$001$m_TerminateNotActive", BindingFlags.NonPublic Or BindingFlags.Static).SetValue(Nothing, False)
        Dim HeldLocks = CType(GetType(SyncCommonLib.SPISyncBusy).GetField("s_HeldLocks", BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing), List(Of FileStream))
        SyncLock HeldLocks
            For Each Held As FileStream In HeldLocks
                Held.Close()
            Next
            HeldLocks.Clear()
        End SyncLock
    End Sub

    ''' <summary>A folder of this machine as a Windows path on drive C: (the Windows API stand-in maps
    ''' it back).</summary>
    Public Function WinPath(LocalPath As String) As String
        Return "C:" & LocalPath.Replace("/"c, "\"c)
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
