Imports System.IO
Imports Xunit
Imports DorleTra
Imports PelneVex
Imports SyncSQLDBLib
Imports SyncFilesRoot
Imports SyncFilesRoot.Globals
Imports SPIBase = DorleTra.MELRADEXCommon

''' <summary>The worker's job run through Mainline, with its agent (007) running in this process.</summary>
Public Class WorkerRunTests

    ''' <summary>Each test starts as a new process would (an earlier test may have left AppInit's common
    ''' instance, whose shared data folder is another: the test database's saved connection and the
    ''' run must see the same one).</summary>
    Public Sub New()
        AsANewProcess()
    End Sub

    ''' <summary>One run of the job on Db as the worker's command line starts it, in a process of its
    ''' own: its start (behind the signature checks) and Mainline, which ends with the common instance
    ''' disposed, so each run starts a new one. Gives the run's ExecId (its log rows' and statistics').</summary>
    Friend Shared Function RunJob(Db As WorkerDatabase) As Integer
        Dim ExecId As Integer = StartRun(Db)
        cSyncWatch.Mainline()
        Return ExecId
    End Function

    ''' <summary>A run's start up to Mainline, on this thread as Main's (commands run on it); with a
    ''' preview id, as /XP&lt;id&gt; starts it. Gives the run's ExecId.</summary>
    Friend Shared Function StartRun(Db As WorkerDatabase, Optional PreviewId As Guid = Nothing) As Integer
        AsANewProcess()
        InitWorker()
        g_MainThreadId = Threading.Thread.CurrentThread.ManagedThreadId
        Dim App = CommandLine(Db)
        If PreviewId <> Guid.Empty Then
            SyncRunMode = SureSyncEnums.SyncRunModes.AutoPreview
            g_PreviewJobId = PreviewId
        End If
        Assert.True(StartJob(App), cMELRADEX.MELRADEXErr_LastException?.ToString)
        Return cSyncCommon.ExecId
    End Function

    ''' <summary>A program on this computer that talks to the job through the agent's status hub (the
    ''' scheduler that asked for a preview, a status window): connected and subscribed under JobId,
    ''' the commands it receives in Received.</summary>
    Friend Class StatusClient
        Public ReadOnly Services As MELRADEXComServiceSetLib.ComServiceSet
        Public ReadOnly Received As New Concurrent.BlockingCollection(Of MELRADEXFileIOShared.CommandRequest)
        Public ReadOnly JobId As Guid

        Public Sub New(JobId As Guid)
            Me.JobId = JobId
            Services = New MELRADEXComServiceSetLib.ComServiceSet(cMELRADEX, New MELRADEXComConfigLib.MELRADEXComConfig(cMELRADEX)) With {.JobId = JobId}
            AddHandler Services.StatusCommand, Sub(Cmd, Id) Received.Add(Cmd)
            Dim e As MELRADEXException = Nothing
            Assert.True(Services.LocalServiceItem.StatusConnectToService(e), e?.ToString)
            Assert.Null(Services.LocalServiceItem.StatusSubscribe(New MELRADEXFileIOShared.SubscribeRequest With {
                .JobId = JobId, .RequestorJobId = JobId, .SubscriberType = MELRADEXCommon.MELRADEXProgramIds.ClientGUI,
                .DetailsNeeded = MELRADEXFileIOShared.SubscribeRequest.StatusDetailFlags.JobDone}))
        End Sub

        ''' <summary>The first command received of the type (Nothing after the time).</summary>
        Public Function Take(CommandType As MELRADEXFileIOShared.CommandRequest.CommandTypes, Seconds As Integer) As MELRADEXFileIOShared.CommandRequest
            Dim Until As Date = Date.UtcNow.AddSeconds(Seconds)
            Dim Cmd As MELRADEXFileIOShared.CommandRequest = Nothing
            Do While Date.UtcNow < Until
                If Received.TryTake(Cmd, 500) AndAlso Cmd.CommandType = CommandType Then Return Cmd
            Loop
            Return Nothing
        End Function

        ''' <summary>Sends a command to the job (WorkerJobId) through the hub; the hub's refusal, if any.</summary>
        Public Function Send(Command As MELRADEXFileIOShared.CommandRequest) As MELRADEXExceptionData
            Command.RequestId = Guid.NewGuid
            Command.RequestorJobId = JobId
            Command.RequestorUserId = Environment.UserName
            Command.RequestorGroups = Environment.UserName
            Return Services.LocalServiceItem.StatusSendCommand(Command)
        End Function
    End Class

    ''' <summary>Work with the agent running (its ComConfig.xml naming this computer written first).</summary>
    Friend Shared Sub WithAgent(Work As Action)
        AgentHost.WriteConfig()
        Agent = AgentHost.Start()
        Try
            Work()
        Finally
            Agent.Stop()
            Agent = Nothing
        End Try
    End Sub

    Friend Shared Function JobLogs(Db As WorkerDatabase, ExecId As Integer) As List(Of JobLog)
        Using ctx = NewContext(Db.Name)
            Return (From r In ctx.JobLogs Where r.ExecId = ExecId Order By r.EventTime Select r).ToList
        End Using
    End Function

    ''' <summary>Every log row of Db (ExecId, severity, category, text, file), for a failure's message.</summary>
    Friend Shared Function AllLogs(Db As WorkerDatabase) As String
        Using ctx = NewContext(Db.Name)
            Return String.Join(vbLf, From r In ctx.JobLogs.ToList Order By r.EventTime
                                     Select $"{r.ExecId} {r.EventSeverity} {r.EventCategory} {r.EventDesc} | {r.FileName}")
        End Using
    End Function

    ''' <summary>The files a run's log names under Category (the log row of each file task): copied
    ''' as new (InformationOnlyDetail), replaced (InformationOnly), deleted (Del).</summary>
    Private Shared Function LoggedFiles(Db As WorkerDatabase, ExecId As Integer, Category As SPIBase.EventCategory) As List(Of String)
        Return (From r In JobLogs(Db, ExecId)
                Where r.EventCategory = Category AndAlso r.FileName IsNot Nothing
                Select r.FileName.Substring(WinPath(Db.DestPath).Length)).ToList
    End Function

    <Fact>
    Public Sub Run_SynchronisesTheSourceIntoTheEmptyDestination_AndASecondRunReplacesTheChangedFileAndDeletesTheDeletedOnes()
        Dim Db = NewWorkerDatabase()
        File.WriteAllText(Path.Combine(Db.SourcePath, "a.txt"), "first")
        File.WriteAllText(Path.Combine(Db.SourcePath, "b.txt"), "second file")
        Directory.CreateDirectory(Path.Combine(Db.SourcePath, "sub"))
        File.WriteAllText(Path.Combine(Db.SourcePath, "sub", "c.txt"), "third")
        WithAgent(
            Sub()
                Dim ExecId As Integer = RunJob(Db)
                Assert.Equal("first", File.ReadAllText(Path.Combine(Db.DestPath, "a.txt")))
                Assert.Equal("second file", File.ReadAllText(Path.Combine(Db.DestPath, "b.txt")))
                Assert.Equal("third", File.ReadAllText(Path.Combine(Db.DestPath, "sub", "c.txt")))
                Assert.True({"\a.txt", "\b.txt", "\sub\c.txt"}.SequenceEqual(LoggedFiles(Db, ExecId, SPIBase.EventCategory.InformationOnlyDetail).OrderBy(Function(f) f)), $"ExecId {ExecId}:" & vbLf & AllLogs(Db))
                Assert.Contains(JobLogs(Db, ExecId), Function(r) r.EventCategory = SPIBase.EventCategory.evc_BackupOK)
                Using ctx = NewContext(Db.Name)
                    ' each item's history on both roots
                    Dim Histories = (From h In ctx.FileHistories Where h.RelationId = Db.RelationId Select h).ToList
                    For Each Name As String In {"a.txt", "b.txt", "sub", "c.txt"}
                        Assert.Equal({Db.SourceRootId, Db.DestRootId}.OrderBy(Function(g) g), From h In Histories Where h.FileName = Name Select h.RootPathId Order By RootPathId)
                    Next
                    Assert.Equal(5D, (From h In Histories Where h.FileName = "a.txt" AndAlso h.RootPathId = Db.SourceRootId Select h.FileSize).Single)
                    Dim Stats = (From s In ctx.JobStatistics Where s.ExecId = ExecId Select s).First
                    Assert.Equal(3, Stats.FilesAdded)
                    Assert.Equal(1, Stats.FoldersAdded)
                    Assert.Equal(21D, Stats.BytesCopied)
                End Using

                ' b.txt changes, a.txt and the folder sub are deleted in between: the second run
                ' replaces b.txt and deletes the others in the destination (the mirror), and copies
                ' nothing else.
                File.WriteAllText(Path.Combine(Db.SourcePath, "b.txt"), "second file, changed")
                File.SetLastWriteTimeUtc(Path.Combine(Db.SourcePath, "b.txt"), Date.UtcNow.AddMinutes(1))
                File.Delete(Path.Combine(Db.SourcePath, "a.txt"))
                Directory.Delete(Path.Combine(Db.SourcePath, "sub"), True)
                Dim ExecId2 As Integer = RunJob(Db)
                Assert.Equal("second file, changed", File.ReadAllText(Path.Combine(Db.DestPath, "b.txt")))
                Assert.False(File.Exists(Path.Combine(Db.DestPath, "a.txt")) OrElse Directory.Exists(Path.Combine(Db.DestPath, "sub")), $"ExecId {ExecId2}:" & vbLf & AllLogs(Db))
                Assert.True({"\b.txt"}.SequenceEqual(LoggedFiles(Db, ExecId2, SPIBase.EventCategory.InformationOnly)), $"ExecId {ExecId2}:" & vbLf & AllLogs(Db))
                Assert.Equal({"\a.txt", "\sub", "\sub\c.txt"}, LoggedFiles(Db, ExecId2, SPIBase.EventCategory.Del).OrderBy(Function(f) f))
                Assert.Contains(JobLogs(Db, ExecId2), Function(r) r.EventCategory = SPIBase.EventCategory.evc_BackupOK)
                Using ctx = NewContext(Db.Name)
                    Dim Stats = (From s In ctx.JobStatistics Where s.ExecId = ExecId2 Select s).First
                    Assert.Equal({0, 1, 2, 1}, {Stats.FilesAdded, Stats.FilesReplaced, Stats.FilesRemoved, Stats.FoldersRemoved})
                    Assert.Equal(20D, Stats.BytesCopied)
                End Using
            End Sub)
    End Sub

    <Fact>
    Public Sub Run_WithASourceRootThatDoesNotExist_EndsTheJobWithItsLoggedError()
        Dim Root As String = Path.Combine(Path.GetTempPath(), "WorkerTests", Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(Path.Combine(Root, "Dest"))
        Dim Db = NewWorkerDatabase(Path.Combine(Root, "Missing"), Path.Combine(Root, "Dest"))
        Dim ExecId As Integer
        WithAgent(Sub() ExecId = RunJob(Db))
        Dim Logs = JobLogs(Db, ExecId)
        ' the root's error (not found), then the job's end as failed
        Assert.Contains(Logs, Function(r) r.EventCategory = SPIBase.EventCategory.NotFound AndAlso r.FileName = WinPath(Path.Combine(Root, "Missing")) AndAlso
                                          r.EventSeverity = SPIBase.EventSeverity.Event_Exception)
        Assert.Contains(Logs, Function(r) r.EventSeverity = SPIBase.EventSeverity.Event_JobFail)
        Assert.Empty(Directory.GetFileSystemEntries(Path.Combine(Root, "Dest")))
    End Sub
    <Fact>
    Public Sub Preview_ListsTheWorkAndCopiesNothing_AndTheRunFromItCopiesWhatItListed()
        Dim Db = NewWorkerDatabase()
        File.WriteAllText(Path.Combine(Db.SourcePath, "a.txt"), "first")
        File.WriteAllText(Path.Combine(Db.SourcePath, "b.txt"), "second file")
        WithAgent(
            Sub()
                Dim PreviewId As Guid = Guid.NewGuid
                StartRun(Db, PreviewId)
                Dim DBGuid As New Guid(cSyncCommon.GetDatabaseGUID(False))
                ' The scheduler that asked for the preview: it is told when the preview's list is
                ' built (rsMonitorBldPrev), looks at it, and gives the job that asked the go-ahead (eStartSync).
                Dim Scheduler As New StatusClient(PreviewId)
                Dim Listed As List(Of Preview) = Nothing
                Dim DestAtPreview As String() = Nothing
                Dim Asked As MELRADEXFileIOShared.CommandRequest = Nothing
                Dim GoAhead As MELRADEXExceptionData = Nothing
                Dim Server = Task.Run(
                    Sub()
                        Asked = Scheduler.Take(MELRADEXFileIOShared.CommandRequest.CommandTypes.rsMonitorBldPrev, 120)
                        Using ctx = NewContext(Db.Name)
                            Listed = ctx.Previews.ToList
                        End Using
                        DestAtPreview = Directory.GetFileSystemEntries(Db.DestPath)
                        GoAhead = Scheduler.Send(New MELRADEXFileIOShared.CommandRequest With {
                            .CommandType = MELRADEXFileIOShared.CommandRequest.CommandTypes.eStartSync, .JobId = Asked.RequestorJobId, .DBGuid = DBGuid})
                    End Sub)
                cSyncWatch.Mainline()
                Server.Wait()
                Assert.NotNull(Asked)
                Assert.Null(GoAhead)
                Assert.Empty(DestAtPreview)
                Assert.Equal({"a.txt", "b.txt"}, From p In Listed Select p.FileName Order By FileName)
                Assert.All(Listed, Sub(p) Assert.Equal(CByte(MELRADEXFileIOShared.FileTaskRequest.ActionRequests.actionCopy), p.FileAction))
                Assert.Equal("first", File.ReadAllText(Path.Combine(Db.DestPath, "a.txt")))
                Assert.Equal("second file", File.ReadAllText(Path.Combine(Db.DestPath, "b.txt")))
            End Sub)
    End Sub

    <Fact>
    Public Sub RunFromPreview_SkipsARowWhoseDestinationRootIsNotTheJobs_AndQueuesTheRowsAfterIt()
        Dim Db = NewWorkerDatabase()
        File.WriteAllText(Path.Combine(Db.SourcePath, "a.txt"), "first")
        File.WriteAllText(Path.Combine(Db.SourcePath, "b.txt"), "second file")
        WithAgent(
            Sub()
                Dim PreviewId As Guid = Guid.NewGuid
                StartRun(Db, PreviewId)
                Dim DBGuid As New Guid(cSyncCommon.GetDatabaseGUID(False))
                Dim Scheduler As New StatusClient(PreviewId)
                Dim Moved As String = Nothing
                Dim Server = Task.Run(
                    Sub()
                        Dim Asked = Scheduler.Take(MELRADEXFileIOShared.CommandRequest.CommandTypes.rsMonitorBldPrev, 120)
                        ' the first listed row names a destination root (9) that the job does not have
                        Using ctx = NewContext(Db.Name)
                            Dim First As Preview = (From p In ctx.Previews Order By p.EventId Select p).First
                            First.DestRootIdx = 9S
                            Moved = First.FileName
                            ctx.SaveChanges()
                        End Using
                        Scheduler.Send(New MELRADEXFileIOShared.CommandRequest With {
                            .CommandType = MELRADEXFileIOShared.CommandRequest.CommandTypes.eStartSync, .JobId = Asked.RequestorJobId, .DBGuid = DBGuid})
                    End Sub)
                cSyncWatch.Mainline()
                Server.Wait()
                Dim Other As String = If(Moved = "a.txt", "b.txt", "a.txt")
                Assert.True(File.Exists(Path.Combine(Db.DestPath, Other)), AllLogs(Db))
            End Sub)
    End Sub

    <Fact>
    Public Sub Run_LeavesOutAFolderExcludedWithASpaceAfterTheMinus()
        Dim Db = NewWorkerDatabase()
        Using ctx = NewContext(Db.Name)
            ctx.RelationRules.Single.SubDir = "\|- skip"
            ctx.SaveChanges()
        End Using
        Directory.CreateDirectory(Path.Combine(Db.SourcePath, "skip"))
        File.WriteAllText(Path.Combine(Db.SourcePath, "skip", "b.txt"), "excluded")
        Directory.CreateDirectory(Path.Combine(Db.SourcePath, "keep"))
        File.WriteAllText(Path.Combine(Db.SourcePath, "keep", "c.txt"), "kept")
        WithAgent(
            Sub()
                Dim ExecId As Integer = RunJob(Db)
                Assert.Equal("kept", File.ReadAllText(Path.Combine(Db.DestPath, "keep", "c.txt")))
                Assert.False(Directory.Exists(Path.Combine(Db.DestPath, "skip")), $"ExecId {ExecId}:" & vbLf & AllLogs(Db))
            End Sub)
    End Sub
End Class
