Imports System.IO
Imports Xunit
Imports DorleTra
Imports PelneVex
Imports SPIEnums = PelneVex.MELRADEXEnums
Imports SPIBase = DorleTra.MELRADEXCommon
Imports SyncFilesRoot
Imports SyncFilesRoot.Globals

' The worker keeps its state in module fields and the common instance is process-wide.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>The worker program (009, SyncFiles.exe): its start and the job it runs.</summary>
Public Class WorkerTests

    <Fact>
    Public Sub Main_RefusesOurUnsignedBuild()
        cSyncDBAccess = Nothing   ' a fresh process's module fields
        cSyncWatch = Nothing
        SyncFilesRoot.Globals.Main()
        ' The common constructor's signature check (MELRADEX_MsgToken: an unsigned assembly has no
        ' public key token to compare) ended the start before any job was opened.
        Dim Refusal As Exception = cMELRADEX.MELRADEXErr_LastException
        Do While Refusal.InnerException IsNot Nothing
            Refusal = Refusal.InnerException
        Loop
        Assert.Contains("MsgToken", Refusal.StackTrace)
        Assert.Null(cSyncDBAccess)
        Assert.Null(cSyncWatch)
    End Sub

    <Fact>
    Public Sub Start_WithoutItsAgent_EndsOnHold_WithTheJobNotMadeBusy()
        Dim Db = NewWorkerDatabase()
        Assert.False(StartJob(CommandLine(Db)))
        Assert.Equal(SureSyncEnums.SyncStsTypes.Holding, cSyncCommon.SyncStatus)
        Assert.Contains("Unable to connect to the file-IO service", cMELRADEX.MELRADEXErr_LastException.Message)
        Using ctx = NewContext(Db.Name)
            Assert.Equal(SureSyncEnums.ScheduleStatus_Waiting, ctx.Schedules.Single.Status)
            Assert.Contains(ctx.JobLogs.ToList, Function(l) l.EventDesc.Contains(WorkerTestBase.ScheduleName))
        End Using
    End Sub

    ''' <summary>Under Mono, Command() reads the runtime's main arguments: this sets them as a start does.</summary>
    <Runtime.InteropServices.DllImport("__Internal")>
    Private Shared Function mono_runtime_set_main_args(argc As Integer, argv As String()) As Integer
    End Function

    <Fact>
    Public Sub ProcessCommandLine_TakesTheWholeValueOfASwitchThatHoldsABlank()
        InitWorker()
        Dim App As New AppInitializeSyncFiles
        ' The arguments of a process that a shell started with /R"Studio files".
        mono_runtime_set_main_args(2, {"SyncFiles.exe", "/RStudio files"})
        Assert.True(CBool(Invoke(App, "ProcessCommandLine")))
        Assert.Equal("Studio files", GetField(App, "m_paramRelation"))
    End Sub

    <Fact>
    Public Sub Start_OfARelationThatDoesNotExist_LeavesItsReasonInTheEventLog()
        Dim Db = NewWorkerDatabase()
        Dim App = CommandLine(Db)
        SetField(App, "m_paramSchedule", "")
        SetField(App, "m_paramRelation", "Night backups")
        ' Mono's local event log, in a folder of this test's own.
        Environment.SetEnvironmentVariable("MONO_EVENTLOG_TYPE", "local:" & Path.Combine(Path.GetTempPath(), "WorkerTests", Guid.NewGuid.ToString("N")))
        Try
            WorkerRunTests.WithAgent(Sub() Assert.False(StartJob(App)))
            Using Log As New EventLog("Application")
                ' The refusal's reason as MakeJobBusy gives it (messages 4704 and 4705).
                Dim Reason As String = String.Format(SPI_Msg(4704), "Night backups") & String.Format(SPI_Msg(4705), SyncObjTypeName)
                Assert.Contains(Log.Entries.Cast(Of EventLogEntry), Function(e) e.Message.EndsWith(Reason))
            End Using
        Finally
            Environment.SetEnvironmentVariable("MONO_EVENTLOG_TYPE", Nothing)
        End Try
    End Sub

    <Fact>
    Public Sub MakeJobBusy_MarksTheScheduleBusy_AndRefusesASecondStartOfIt()
        Dim Db = NewWorkerDatabase()
        Dim App = CommandLine(Db)
        StepsBeforeTheAgent(App)
        Dim Args As Object() = {Nothing, Nothing, ""}
        Assert.True(CBool(Invoke(App, "MakeJobBusy", Args)), CStr(Args(2)))
        Assert.Equal(Db.ScheduleId, cSyncCommon.ScheduleId)
        Using ctx = NewContext(Db.Name)
            Assert.Equal(SureSyncEnums.ScheduleStatus_Busy, ctx.Schedules.Single.Status)
        End Using
        ' The same schedule started again while it runs: refused, with the reason.
        Dim Again As Object() = {Nothing, Nothing, ""}
        Assert.False(CBool(Invoke(CommandLine(Db), "MakeJobBusy", Again)))
        Assert.NotEqual("", CStr(Again(2)))
    End Sub

    <Fact>
    Public Sub SendStatus_Pieces_CarryTheLockChangesAgainstWhatWasSent()
        ' A status whose lock list holds three locks, one of which the subscriber has, while a
        ' fourth it was sent is gone; pieces too small for more than one part each.
        Dim Lock = Function(Name As String) New MELRADEXFileIOShared.LockStatus With {.LockId = Guid.NewGuid, .FileName = Name, .Folder = "\", .BlockedUsers = {"user"}}
        Dim Held = {Lock("a.txt"), Lock("b.txt"), Lock("c.txt")}
        Dim Gone = Lock("old.txt")
        Dim Sent As New Dictionary(Of Guid, MELRADEXFileIOShared.LockStatus) From {{Held(0).LockId, Held(0)}, {Gone.LockId, Gone}}
        Dim Status As New MELRADEXFileIOShared.PublisherInfo With {.Messages = "Scanning",
            .StatusChange = MELRADEXFileIOShared.StatusPackage.StatusChangeFlags.Messages,
            .LockStatusList = Held.ToDictionary(Function(l) l.LockId)}
        Dim Pieces As New List(Of MELRADEXFileIOShared.PublisherInfo)
        Do
            Dim Piece = Status.MoveStatus(1, Sent, False)
            If Piece.StatusChange = 0 Then Exit Do
            Pieces.Add(Piece)
        Loop
        Assert.Equal("Scanning", Pieces(0).Messages)
        Dim Locks = Pieces.Where(Function(p) p.LockStatuses IsNot Nothing).SelectMany(Function(p) p.LockStatuses).ToList
        ' The two new locks whole, the lost one by its id alone; the one already sent not again.
        Assert.Equal({"b.txt", "c.txt", Nothing}, Locks.Select(Function(l) l.FileName).ToArray)
        Assert.Equal(Gone.LockId, Locks(2).LockId)
        Assert.Equal(4, Pieces.Count)
        Assert.Equal(Held.Select(Function(l) l.LockId).OrderBy(Function(g) g), Sent.Keys.OrderBy(Function(g) g))
    End Sub

    <Fact>
    Public Sub HistoryPurge_OfARootMarkedForDelete_RunsInTheBackgroundUntilNoneIsPending()
        Dim Db = NewWorkerDatabase()
        Using ctx = NewContext(Db.Name)
            ctx.RootPaths.Single(Function(r) r.RootPathId = Db.DestRootId).Flags = PelneVex.MFTEnums.RootPath_Flags.RootIsBeingDeleted
            For Each RootId In {Db.SourceRootId, Db.DestRootId}
                For FileId As Long = 1 To 3
                    ctx.FileHistories.Add(New SyncSQLDBLib.FileHistory With {.RelationId = Db.RelationId, .FileId = FileId, .RootPathId = RootId, .FileName = "f" & FileId, .ModificationDate = Date.UtcNow})
                Next
            Next
            ctx.SaveChanges()
        End Using
        StepsBeforeTheAgent(CommandLine(Db))
        Using ctx = cSyncDBAccess.CreateDBContext()
            Assert.Equal({Db.DestRootId}, ctx.HistPurgeNeeded(g_ProgId).Select(Function(r) r.RootPathId).ToArray)
        End Using
        cSyncDBAccess.StartBackgroundDeletes()
        Dim Until As Date = Date.UtcNow.AddSeconds(30)
        Do
            Threading.Thread.Sleep(100)
            Using ctx = cSyncDBAccess.CreateDBContext()
                If Not ctx.HistPurgeNeeded(g_ProgId).Any() OrElse Date.UtcNow > Until Then Exit Do
            End Using
        Loop
        ' The marked root's history is gone, the other root's stays.
        Using ctx = NewContext(Db.Name)
            Assert.Equal({Db.SourceRootId}, ctx.FileHistories.Select(Function(h) h.RootPathId).Distinct.ToArray)
        End Using
    End Sub

    ''' <summary>
    ''' A rescan of a folder asked again while its first request is the queue manager's work (the
    ''' main loop's load of due scans made the queued row a journal item under the row's id): the
    ''' request, with the row's own flags, is merged into the row and marks it qsf_ClosedTaskPending,
    ''' by which the work's completion (ProcessCompletedScan) makes the row due again.
    ''' </summary>
    <Fact>
    Public Sub QueueScanRequest_WhileTheQueueManagerHoldsThePathsScan_MarksItsRowClosedTaskPending()
        Dim Db = NewWorkerDatabase()
        Directory.CreateDirectory(Path.Combine(Db.SourcePath, "sub"))
        WorkerRunTests.WithAgent(
            Sub()
                WorkerRunTests.StartRun(Db)
                ' The main loop's take of its job: the relation initialized (its roots connected), the
                ' current job, the scan cache cleared.
                CurJobItem = JobSet.Item(1, True)
                ScanManager.ClearScanCache()
                Dim Request = Sub() ScanManager.QueueScanRequest(Db.RelationId, "\sub\", 0, Date.UtcNow, SureSyncEnums.ScanReasons.UserRequest, Guid.Empty, SureSyncEnums.QueuedScan_Flags.qsf_FullSub)
                Request()
                Dim JrnlCount As Integer, EarliestPending As Date
                ScanManager.LoadScansIntoQueueManager(JrnlCount, EarliestPending)
                Dim QueuedScanId As Guid
                Using ctx = NewContext(Db.Name)
                    QueuedScanId = ctx.QueuedScans.Single(Function(r) r.RelativeScanPath = "\SUB\").QueuedScanId
                End Using
                Assert.True(cQueueMgr.QIDInUse(QueuedScanId))
                Request()
                Using ctx = NewContext(Db.Name)
                    Assert.Equal(CInt(SureSyncEnums.QueuedScan_Flags.qsf_FullSub Or SureSyncEnums.QueuedScan_Flags.qsf_ClosedTaskPending), ctx.QueuedScans.Find(QueuedScanId).Flags)
                End Using
                cSyncWatch.Mainline() ' the job runs on to its end
            End Sub)
    End Sub

    ''' <summary>
    ''' The rules loaded again into the same set (RuleSet.Initialize) after the job's rule copied
    ''' permissions and no longer does: the reload reports no security to process.
    ''' </summary>
    <Fact>
    Public Sub RuleSetInitialize_AgainAfterARuleThatCopiedPermissions_HasNoSecurityToProcess()
        Dim Db = NewWorkerDatabase()
        WorkerRunTests.WithAgent(
            Sub()
                WorkerRunTests.StartRun(Db)
                CurJobItem = JobSet.Item(1, True) ' the relation initialized, its rules loaded
                Dim Reload = Sub(Flags As SureSyncEnums.RulesFlags)
                                 Using ctx = NewContext(Db.Name)
                                     ctx.RelationRules.Single.Flags = CInt(Flags)
                                     ctx.SaveChanges()
                                 End Using
                                 CurJobItem.Rules.Initialize(CurJobItem)
                             End Sub
                Reload(SureSyncEnums.RulesFlags.RulesFlagCopyPermissions)
                Assert.True(CurJobItem.Rules.HasRuleProcessingSecurity)
                Reload(0)
                Assert.False(CurJobItem.Rules.HasRuleProcessingSecurity)
                cSyncWatch.Mainline() ' the job runs on to its end
            End Sub)
    End Sub

    ''' <summary>
    ''' A rule whose relative window takes files written one to seven days ago, and a file written
    ''' thirty days ago (RuleSet.ProcessFile): the file is older than the window and never enters
    ''' it, so it gets no date to be tried again at (NextRelDate stays DBDateZero).
    ''' </summary>
    <Fact>
    Public Sub RuleSetProcessFile_OfAFileOlderThanARelativeWindow_GivesItNoRetryDate()
        Dim Db = NewWorkerDatabase()
        Using ctx = NewContext(Db.Name)
            With ctx.RelationRules.Single
                .DateRelative = True
                .DateLow = SPIBase.DBDateZero.AddDays(1)
                .DateHigh = SPIBase.DBDateZero.AddDays(7)
            End With
            ctx.SaveChanges()
        End Using
        WorkerRunTests.WithAgent(
            Sub()
                WorkerRunTests.StartRun(Db)
                CurJobItem = JobSet.Item(1, True) ' the relation initialized, its rules loaded
                Dim Written As Date = Date.UtcNow.AddDays(-30)
                Dim Old As New MELRADEXFileIOShared.MELRADEXFindDataMember With {.FileName = "old.txt", .Modified = Written, .ftLastWriteTime = Written.ToFileTimeUtc,
                                                                                .dwFileAttributes = PelneVex.WinAPIs.FileAttributes.Archive}
                Dim NextRelDate As Date
                CurJobItem.Rules.ProcessFile(Old, "OLD.TXT", False, False, 0, Nothing, SPIEnums.ArchInternalTypes.eNotArchive, "\", NextRelDate)
                Assert.Equal(SPIBase.DBDateZero, NextRelDate)
                cSyncWatch.Mainline() ' the job runs on to its end
            End Sub)
    End Sub

    ''' <summary>
    ''' A root path of database Sales on SQL1 and, beside it, the scanned file of another database
    ''' (RootPathItem.GetSqlDbFiles, the files that a restore relocates): only the file of Sales is
    ''' listed.
    ''' </summary>
    <Fact>
    Public Sub GetSqlDbFiles_WithAnotherDatabasesFileScanned_ListsOnlyTheFilesOfItsOwnDatabase()
        Dim Db = NewWorkerDatabase()
        Using ctx = NewContext(Db.Name)
            For Each DbFile In {(3S, "Sales"), (4S, "Other")}
                ctx.RootPaths.Add(New SyncSQLDBLib.RootPath With {.RelationId = Db.RelationId, .RootNumber = DbFile.Item1, .RootPathId = Guid.NewGuid, .Path = "C:\Data\" & DbFile.Item2 & ".mdf",
                                  .Flags = CInt(SureSyncEnums.RootPathFlags.FileScanFinished), .SQLDatabase = DbFile.Item2, .SQLInstance = "SQL1",
                                  .ServerId = 1, .AgentId = 1, .AlertDefnId = "", .AltRootPath = "", .ConnectionName = "", .ConnectionName2 = "", .FtpRegister1 = "", .FtpRegister2 = "",
                                  .LastVolumeName = "", .StorageType = 0, .AlterDate = Date.UtcNow, .AlterUser = "t"})
            Next
            ctx.SaveChanges()
        End Using
        WorkerRunTests.WithAgent(
            Sub()
                WorkerRunTests.StartRun(Db)
                CurJobItem = JobSet.Item(1, True) ' the relation initialized, its roots made
                Dim Root = CurJobItem.Roots.RootPathDictionary(Db.DestRootId)
                With CType(GetField(Root, "m_RootPathRow"), SyncSQLDBLib.RootPath)
                    .SQLDatabase = "Sales"
                    .SQLInstance = "SQL1"
                End With
                Assert.Equal({"C:\Data\Sales.mdf"}, Root.GetSqlDbFiles.Select(Function(f) f.FileName))
                cSyncWatch.Mainline() ' the job runs on to its end
            End Sub)
    End Sub
End Class
