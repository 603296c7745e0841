Imports System.IO
Imports Xunit
Imports DorleTra
Imports PelneVex
Imports SyncSQLDBLib
Imports SyncFilesRoot
Imports SyncFilesRoot.Globals
Imports SPIBase = DorleTra.MELRADEXCommon

''' <summary>The worker started as a monitor (/M), with its agent (007) running in this process.</summary>
Public Class WorkerMonitorTests

    Public Sub New()
        AsANewProcess()
    End Sub

    ''' <summary>Db's schedule made a monitor: ScheduleType 1, one interval over every day, its job
    ''' asking for the change journal, its source root monitored.</summary>
    Private Shared Sub MakeMonitor(Db As WorkerDatabase)
        Using ctx = NewContext(Db.Name)
            ctx.Schedules.Find(Db.ScheduleId).ScheduleType = 1
            ctx.RelationRoots.Find(Db.RelationId).Flags = SureSyncEnums.RelationFlags.UsesChangeJournal
            ctx.RootPaths.Single(Function(r) r.RootPathId = Db.SourceRootId).EnableMonitoring = True
            ctx.MonitorIntervals.Add(New MonitorInterval With {.ScheduleId = Db.ScheduleId, .IntervalId = 1, .StartTime = 0, .EndTime = 0, .PriorityId = 2,
                                     .Weekdays = "11111111", .AlterDate = Date.UtcNow, .AlterUser = "t"})
            ctx.SaveChanges()
        End Using
    End Sub

    ''' <summary>
    ''' A monitor whose source volume has no change journal (here no volume is NTFS or ReFS, which
    ''' the journal needs): the job logs that for the root and monitors without the journal. Its
    ''' start scan copies the source, then it stays in its interval (its schedule Busy), idle,
    ''' until the program is told to end (MELRADEX_TerminateProgram, the work-ready signal waking
    ''' its loop).
    ''' </summary>
    <Fact>
    Public Sub Monitor_OnAVolumeWithoutAChangeJournal_LogsIt_CopiesByItsStartScan_AndRunsUntilTheProgramEnds()
        Dim Db = NewWorkerDatabase()
        File.WriteAllText(Path.Combine(Db.SourcePath, "a.txt"), "first")
        MakeMonitor(Db)
        WorkerRunTests.WithAgent(
            Sub()
                AsANewProcess()
                InitWorker()
                g_MainThreadId = Threading.Thread.CurrentThread.ManagedThreadId
                Dim App = CommandLine(Db)
                SetField(App, "m_paramSchedule", "")
                SetField(App, "m_paramMonitor", ScheduleName) ' /M<name>
                Assert.True(StartJob(App), cMELRADEX.MELRADEXErr_LastException?.ToString)
                Assert.Equal(MELRADEXEnums.SyncObjectTypes.Monitor, SyncObjType)
                Dim ExecId As Integer = cSyncCommon.ExecId
                Dim Common = cMELRADEX
                Dim Job = cSyncCommon
                Dim Watch = cSyncWatch
                Dim Ended As Boolean
                Dim RunningAfterItsScan As Boolean
                Dim StatusAfterItsScan As SureSyncEnums.SyncStsTypes
                Dim ScheduleStatus As String = ""
                Dim Stopper = Task.Run(
                    Sub()
                        Dim Until As Date = Date.UtcNow.AddSeconds(60)
                        Do Until File.Exists(Path.Combine(Db.DestPath, "a.txt")) OrElse Ended OrElse Date.UtcNow > Until
                            Threading.Thread.Sleep(200)
                        Loop
                        Threading.Thread.Sleep(3000)
                        RunningAfterItsScan = Not Ended
                        StatusAfterItsScan = Job.SyncStatus
                        Using ctx = NewContext(Db.Name)
                            ScheduleStatus = ctx.Schedules.Find(Db.ScheduleId).Status
                        End Using
                        If RunningAfterItsScan Then
                            Common.MELRADEX_TerminateProgram = True
                            Watch.SignalWorkIsReady()
                        End If
                    End Sub)
                cSyncWatch.Mainline()
                Ended = True
                Stopper.Wait()

                Dim Logs = WorkerRunTests.JobLogs(Db, ExecId)
                Assert.True(RunningAfterItsScan AndAlso File.Exists(Path.Combine(Db.DestPath, "a.txt")), $"ExecId {ExecId}:" & vbLf & WorkerRunTests.AllLogs(Db))
                Assert.Contains(Logs, Function(r) r.EventCategory = SPIBase.EventCategory.ConfigurationChanged AndAlso r.FileName = WinPath(Db.SourcePath))
                Assert.Equal("first", File.ReadAllText(Path.Combine(Db.DestPath, "a.txt")))
                Assert.Equal(SureSyncEnums.SyncStsTypes.Idle, StatusAfterItsScan)
                Assert.Equal(SureSyncEnums.ScheduleStatus_Busy, ScheduleStatus) ' in its interval
                Assert.Contains(Logs, Function(r) r.EventCategory = SPIBase.EventCategory.JobCancelRequest)
            End Sub)
    End Sub
End Class
