Imports System.IO
Imports Xunit
Imports DorleTra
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
        AsANewProcess()
        InitWorker()
        Assert.True(StartJob(CommandLine(Db)), cMELRADEX.MELRADEXErr_LastException?.ToString)
        Dim ExecId As Integer = cSyncCommon.ExecId
        cSyncWatch.Mainline()
        Return ExecId
    End Function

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

    ''' <summary>The files a run's log names as copied (the log row of each file task).</summary>
    Private Shared Function CopiedFiles(Db As WorkerDatabase, ExecId As Integer) As List(Of String)
        Return (From r In JobLogs(Db, ExecId)
                Where r.EventCategory = SPIBase.EventCategory.InformationOnlyDetail AndAlso r.FileName IsNot Nothing
                Select r.FileName.Substring(WinPath(Db.DestPath).Length)).ToList
    End Function

    <Fact>
    Public Sub Run_SynchronisesTheSourceIntoTheEmptyDestination_AndASecondRunCopiesOnlyTheChangedFile()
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
                Assert.True({"\a.txt", "\b.txt", "\sub\c.txt"}.SequenceEqual(CopiedFiles(Db, ExecId).OrderBy(Function(f) f)), $"ExecId {ExecId}:" & vbLf & AllLogs(Db))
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

                ' b.txt changes in between: the second run copies it and nothing else.
                File.WriteAllText(Path.Combine(Db.SourcePath, "b.txt"), "second file, changed")
                File.SetLastWriteTimeUtc(Path.Combine(Db.SourcePath, "b.txt"), Date.UtcNow.AddMinutes(1))
                Dim ExecId2 As Integer = RunJob(Db)
                Assert.Equal("second file, changed", File.ReadAllText(Path.Combine(Db.DestPath, "b.txt")))
                Assert.True({"\b.txt"}.SequenceEqual(CopiedFiles(Db, ExecId2)), $"ExecId {ExecId2}:" & vbLf & AllLogs(Db))
                Assert.Contains(JobLogs(Db, ExecId2), Function(r) r.EventCategory = SPIBase.EventCategory.evc_BackupOK)
                Using ctx = NewContext(Db.Name)
                    Dim Stats = (From s In ctx.JobStatistics Where s.ExecId = ExecId2 Select s).First
                    Assert.Equal(1, Stats.FilesAdded + Stats.FilesReplaced)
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
End Class
