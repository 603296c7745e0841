Imports System.IO
Imports Xunit
Imports DorleTra
Imports PelneVex
Imports SPIEnums = PelneVex.MELRADEXEnums
Imports SPIBase = DorleTra.MELRADEXCommon
Imports SPIException = DorleTra.MELRADEXException
Imports SPIServerSet = QuaroTo.MELRADEXServerSet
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
        Dim Root As String = Path.Combine(Path.GetTempPath(), "WorkerTests", Guid.NewGuid.ToString("N"))
        Dim Db = NewWorkerDatabase(Path.Combine(Root, "Source"), Path.Combine(Root, "Dest"))
        Assert.False(StartJob(CommandLine(Db)))
        Assert.Equal(SureSyncEnums.SyncStsTypes.Holding, cSyncCommon.SyncStatus)
        Assert.Contains("Unable to connect to the file-IO service", cMELRADEX.MELRADEXErr_LastException.Message)
        Using ctx = NewContext(Db.Name)
            Assert.Equal(SureSyncEnums.ScheduleStatus_Waiting, ctx.Schedules.Single.Status)
            Assert.Contains(ctx.JobLogs.ToList, Function(l) l.EventDesc.Contains(WorkerTestBase.ScheduleName))
        End Using
    End Sub
    <Fact>
    Public Sub MakeJobBusy_MarksTheScheduleBusy_AndRefusesASecondStartOfIt()
        Dim Root As String = Path.Combine(Path.GetTempPath(), "WorkerTests", Guid.NewGuid.ToString("N"))
        Dim Db = NewWorkerDatabase(Path.Combine(Root, "Source"), Path.Combine(Root, "Dest"))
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
End Class
