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

    <Fact>
    Public Sub BrowseFolders_WhileThePreviewWaits_IsAnsweredWithTheFoldersEntries()
        Dim Db = NewWorkerDatabase()
        Directory.CreateDirectory(Path.Combine(Db.SourcePath, "sub", "deeper"))
        File.WriteAllText(Path.Combine(Db.SourcePath, "sub", "c.txt"), "third")
        File.WriteAllText(Path.Combine(Db.SourcePath, "a.txt"), "first")
        ' A group whose members may browse the job's folders.
        Using ctx = NewContext(Db.Name)
            ctx.Securities.Add(New Security With {.SecurityId = 2, .ScheduleId = Db.ScheduleId, .GroupName = "Browsers", .SID = "", .AlterDate = Date.UtcNow, .AlterUser = "t",
                               .Permissions = PelneVex.MELRADEXEnums.PermissionGrantedFlags.eCanBrowseFolders})
            ctx.SaveChanges()
        End Using
        WorkerRunTests.WithAgent(
            Sub()
                Dim PreviewId As Guid = Guid.NewGuid
                WorkerRunTests.StartRun(Db, PreviewId)
                Dim DBGuid As New Guid(cSyncCommon.GetDatabaseGUID(False))
                ' A status window of a member of Browsers, while the preview waits for its go-ahead.
                Dim Browser As New WorkerRunTests.StatusClient(PreviewId)
                Dim Refused As MELRADEXExceptionData = Nothing
                Dim Answer As MELRADEXFileIOShared.CommandRequest = Nothing
                Dim Client = Task.Run(
                    Sub()
                        Dim Asked = Browser.Take(CommandTypes.rsMonitorBldPrev, 120)
                        Refused = Browser.Services.LocalServiceItem.StatusSendCommand(New MELRADEXFileIOShared.CommandRequest With {
                            .CommandType = CommandTypes.eBrowseFolders, .JobId = Asked.RequestorJobId, .DBGuid = DBGuid, .RelationId = Db.RelationId,
                            .ProgramType = MELRADEXCommon.MELRADEXProgramIds.SureSyncFiles, .FileName = "\sub\",
                            .RequestId = Guid.NewGuid, .RequestorJobId = PreviewId, .RequestorUserId = "browser", .RequestorGroups = "Browsers"})
                        Answer = Browser.Take(CommandTypes.CompletionCallback, 60)
                        Browser.Send(New MELRADEXFileIOShared.CommandRequest With {.CommandType = CommandTypes.eStartSync, .JobId = Asked.RequestorJobId, .DBGuid = DBGuid})
                    End Sub)
                cSyncWatch.Mainline()
                Client.Wait()
                Assert.Null(Refused)
                Assert.NotNull(Answer)
                Assert.Null(Answer.ExData)
                Assert.Equal({"c.txt", "deeper"}, (From v In Answer.FileVerisons Select v.FileName Distinct Order By FileName).ToArray)
            End Sub)
    End Sub
End Class
