Imports System.IO
Imports Xunit
Imports PelneVex
Imports SyncSQLDBLib

''' <summary>A job whose destination is an archive root: a changed file's versions kept there,
''' thinned by the rule's archive rule and listed to a status window.</summary>
Public Class WorkerArchiveTests

    Public Sub New()
        AsANewProcess()
    End Sub

    ''' <summary>Makes Db's destination an archive root (its server licensed for archives) and gives
    ''' the rule an archive rule of one interval: a day, one version.</summary>
    Friend Shared Sub ArchiveTheDestination(Db As WorkerDatabase)
        Dim RuleId As Guid = Guid.NewGuid
        Using ctx = NewContext(Db.Name)
            ctx.ArchiveRules.Add(New ArchiveRule With {.ArchiveRuleId = RuleId, .ArchiveRuleName = "Daily", .ArchiveRetention = 86400 * 30, .RecentVersions = 1,
                                 .AlterDate = Date.UtcNow, .AlterUser = "t"})
            ctx.ArchiveRuleIntervals.Add(New SyncSQLDBLib.ArchiveRuleInterval With {.ArchiveRuleIntervalId = Guid.NewGuid.ToString, .ArchiveRuleId = RuleId, .IntervalEnd = 86400,
                                         .MaxVersions = 1, .Flags = MFTEnums.ArchiveRuleInterval_Flags.IG_Days, .AlterDate = Date.UtcNow, .AlterUser = "t"})
            ctx.RelationRules.Single.ArchiveRuleId = RuleId
            Dim Dest = ctx.RootPaths.Single(Function(r) r.RootPathId = Db.DestRootId)
            Dest.Flags = Dest.Flags Or MFTEnums.RootPath_Flags.Archive
            Dim Srv = ctx.Servers.Single
            Srv.LicensedUse = Srv.LicensedUse Or SyncFilesRoot.ServerLicensedUse.ProArchiveLic
            Srv.Security2 = QuaroTo.MELRADEXServerSet.Servers_Security2_Calc(1, 0, 0, Srv.DateChecked, 0, 0, 0, Srv.SV_Type, 0, Srv.LicensedUse, Srv.ProductUse)
            ctx.SaveChanges()
        End Using
    End Sub

    <Fact>
    Public Sub Archive_AChangedFilesOldVersionIsKeptInTheArchive_ThinnedByItsRule_AndListedToAStatusWindow()
        Dim Db = NewWorkerDatabase()
        ArchiveTheDestination(Db)
        Dim Source As String = Path.Combine(Db.SourcePath, "a.txt")
        Dim Version = Function(n As Integer) Path.Combine(Db.DestPath, $"a.txt~{n:0000}F.~~A")
        File.WriteAllText(Source, "first")
        ' beside it a folder: the archive root holds it as a folder, with its file's version in it
        Directory.CreateDirectory(Path.Combine(Db.SourcePath, "sub"))
        File.WriteAllText(Path.Combine(Db.SourcePath, "sub", "c.txt"), "in a folder")
        WorkerRunTests.WithAgent(
            Sub()
                WorkerRunTests.RunJob(Db)
                Assert.Equal(SureSyncEnums.SyncStsTypes.SyncCompleted, SyncFilesRoot.Globals.cSyncCommon.SyncStatus)
                Assert.Equal("in a folder", File.ReadAllText(Path.Combine(Db.DestPath, "sub", "c.txt~0001F.~~A")))
                File.WriteAllText(Source, "first, changed")
                File.SetLastWriteTimeUtc(Source, Date.UtcNow.AddMinutes(1))
                WorkerRunTests.RunJob(Db)
                ' the old version kept beside the new one
                Assert.Equal("first", File.ReadAllText(Version(1)))
                Assert.Equal("first, changed", File.ReadAllText(Version(2)))

                ' a third version: the rule keeps one a day, so the oldest goes
                File.WriteAllText(Source, "first, changed again")
                File.SetLastWriteTimeUtc(Source, Date.UtcNow.AddMinutes(2))
                Dim ExecId As Integer = WorkerRunTests.RunJob(Db)
                Assert.Equal("first, changed again", File.ReadAllText(Version(3)))
                Assert.False(File.Exists(Version(1)), $"ExecId {ExecId}:" & vbLf & WorkerRunTests.AllLogs(Db))

                ' a status window lists the versions of a.txt (eBrowseArchives) while a preview
                ' waits: the source's file and each version that the archive root keeps
                Dim Kept = (From n In {1, 2, 3} Where File.Exists(Version(n)) Select (Db.DestRootId, n)).ToList
                Dim Answer = WorkerBrowseTests.AskWhileThePreviewWaits(Db, New MELRADEXFileIOShared.CommandRequest With {
                    .CommandType = MELRADEXFileIOShared.CommandRequest.CommandTypes.eBrowseArchives, .FileName = "\a.txt"})
                Assert.Equal({(Db.SourceRootId, 0)}.Concat(Kept), From v In Answer.FileVerisons Where v.FileName = "a.txt" Order By v.VersionNumber Select (v.RootPathId, v.VersionNumber))
            End Sub)
    End Sub
End Class
