Imports System.IO
Imports Xunit
Imports DorleTra
Imports SyncFilesRoot
Imports SyncFilesRoot.Globals
Imports SPIBase = DorleTra.MELRADEXCommon
Imports Worker.Tests.WorkerRunTests

''' <summary>A command that a running job takes through its agent's status hub.</summary>
Public Class WorkerCancelTests

    Public Sub New()
        AsANewProcess()
    End Sub

    <Fact>
    Public Sub Cancel_SentThroughTheStatusHub_EndsTheRunningJobCancelled_WithItsLogRows()
        Dim Db = NewWorkerDatabase()
        Const Files As Integer = 400
        For i As Integer = 1 To Files
            File.WriteAllText(Path.Combine(Db.SourcePath, $"f{i:000}.txt"), New String("x"c, 1000))
        Next
        WithAgent(
            Sub()
                Dim ExecId As Integer = StartRun(Db)
                Dim WorkerJobId As Guid = ServiceSet.JobId
                ' A status window: once the job has copied a file, its Stop Job sends the Cancel
                ' command as 030's StopJobCommand builds it (the whole job: no relation).
                Dim Window As New StatusClient(Guid.NewGuid)
                Dim Refused As MELRADEXExceptionData = Nothing
                Dim Answer As MELRADEXFileIOShared.CommandRequest = Nothing
                Dim Canceller = Task.Run(
                    Sub()
                        Dim Until As Date = Date.UtcNow.AddSeconds(120)
                        Do While Directory.GetFiles(Db.DestPath).Length = 0 AndAlso Date.UtcNow < Until
                            Threading.Thread.Sleep(20)
                        Loop
                        Refused = Window.Send(New MELRADEXFileIOShared.CommandRequest With {
                            .CommandType = MELRADEXFileIOShared.CommandRequest.CommandTypes.Cancel, .CommandText = "stop now",
                            .JobId = WorkerJobId, .DBGuid = New Guid(cSyncCommon.GetDatabaseGUID(False)), .ScheduleId = Db.ScheduleId, .RelationId = 0})
                        Answer = Window.Take(MELRADEXFileIOShared.CommandRequest.CommandTypes.CompletionCallback, 120)
                    End Sub)
                cSyncWatch.Mainline()
                Canceller.Wait()
                Assert.Null(Refused)
                Assert.NotNull(Answer)
                Assert.Null(Answer.ExData)
                Assert.InRange(Directory.GetFiles(Db.DestPath).Length, 1, Files - 1)
                ' The request as the job took it, then the job's end as cancelled, with the comment.
                Dim Logs = JobLogs(Db, ExecId)
                Assert.True(Logs.Any(Function(r) r.EventCategory = SPIBase.EventCategory.JobCancelRequest AndAlso r.EventDesc.Contains("Cmt='stop now'")), AllLogs(Db))
                Assert.True(Logs.Any(Function(r) r.EventCategory = SPIBase.EventCategory.evc_Queue AndAlso r.EventDesc.EndsWith("Cmt='stop now'")), AllLogs(Db))
                Assert.DoesNotContain(Logs, Function(r) r.EventCategory = SPIBase.EventCategory.evc_BackupOK)
            End Sub)
    End Sub
End Class
