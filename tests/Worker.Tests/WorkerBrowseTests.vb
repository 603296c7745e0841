Imports System.IO
Imports Xunit
Imports DorleTra
Imports SyncSQLDBLib
Imports SyncFilesRoot
Imports SyncFilesRoot.Globals
Imports CommandTypes = MELRADEXFileIOShared.CommandRequest.CommandTypes

''' <summary>The commands a running job takes through the agent's status hub: browsing its folders.</summary>
Public Class WorkerBrowseTests

    Public Sub New()
        AsANewProcess()
    End Sub

    ''' <summary>A run of Db from a preview, to which a status window of a member of Browsers (a
    ''' group whose members may browse the job's folders) sends Command while the preview waits for
    ''' its go-ahead, given after the answer: the job's answer (the hub refused nothing, the job
    ''' answered without error).</summary>
    Friend Shared Function AskWhileThePreviewWaits(Db As WorkerDatabase, Command As MELRADEXFileIOShared.CommandRequest) As MELRADEXFileIOShared.CommandRequest
        Using ctx = NewContext(Db.Name)
            ctx.Securities.Add(New Security With {.SecurityId = 2, .ScheduleId = Db.ScheduleId, .GroupName = "Browsers", .SID = "", .AlterDate = Date.UtcNow, .AlterUser = "t",
                               .Permissions = PelneVex.MELRADEXEnums.PermissionGrantedFlags.eCanBrowseFolders})
            ctx.SaveChanges()
        End Using
        Dim PreviewId As Guid = Guid.NewGuid
        WorkerRunTests.StartRun(Db, PreviewId)
        Dim DBGuid As New Guid(cSyncCommon.GetDatabaseGUID(False))
        Dim Browser As New WorkerRunTests.StatusClient(PreviewId)
        Dim Refused As MELRADEXExceptionData = Nothing
        Dim Answer As MELRADEXFileIOShared.CommandRequest = Nothing
        Dim Client = Task.Run(
            Sub()
                Dim Asked = Browser.Take(CommandTypes.rsMonitorBldPrev, 120)
                With Command
                    .JobId = Asked.RequestorJobId : .DBGuid = DBGuid : .RelationId = Db.RelationId : .ProgramType = MELRADEXCommon.MELRADEXProgramIds.SureSyncFiles
                    .RequestId = Guid.NewGuid : .RequestorJobId = PreviewId : .RequestorUserId = "browser" : .RequestorGroups = "Browsers"
                End With
                Refused = Browser.Services.LocalServiceItem.StatusSendCommand(Command)
                Answer = Browser.Take(CommandTypes.CompletionCallback, 60)
                Browser.Send(New MELRADEXFileIOShared.CommandRequest With {.CommandType = CommandTypes.eStartSync, .JobId = Asked.RequestorJobId, .DBGuid = DBGuid})
            End Sub)
        cSyncWatch.Mainline()
        Client.Wait()
        Assert.Null(Refused)
        Assert.NotNull(Answer)
        Assert.Null(Answer.ExData)
        Return Answer
    End Function

    <Fact>
    Public Sub BrowseFolders_WhileThePreviewWaits_IsAnsweredWithTheFoldersEntries()
        Dim Db = NewWorkerDatabase()
        Directory.CreateDirectory(Path.Combine(Db.SourcePath, "sub", "deeper"))
        File.WriteAllText(Path.Combine(Db.SourcePath, "sub", "c.txt"), "third")
        File.WriteAllText(Path.Combine(Db.SourcePath, "a.txt"), "first")
        WorkerRunTests.WithAgent(
            Sub()
                Dim Answer = AskWhileThePreviewWaits(Db, New MELRADEXFileIOShared.CommandRequest With {.CommandType = CommandTypes.eBrowseFolders, .FileName = "\sub\"})
                Assert.Equal({"c.txt", "deeper"}, (From v In Answer.FileVerisons Select v.FileName Distinct Order By FileName).ToArray)
            End Sub)
    End Sub
End Class
