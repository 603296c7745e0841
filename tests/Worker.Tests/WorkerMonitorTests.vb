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

    ''' <summary>Db's monitor started as /M starts it (behind the checks). Gives its ExecId.</summary>
    Private Shared Function StartMonitor(Db As WorkerDatabase) As Integer
        AsANewProcess()
        InitWorker()
        g_MainThreadId = Threading.Thread.CurrentThread.ManagedThreadId
        Dim App = CommandLine(Db)
        SetField(App, "m_paramSchedule", "")
        SetField(App, "m_paramMonitor", ScheduleName) ' /M<name>
        Assert.True(StartJob(App), cMELRADEX.MELRADEXErr_LastException?.ToString)
        Return cSyncCommon.ExecId
    End Function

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
                Dim ExecId As Integer = StartMonitor(Db)
                Assert.Equal(MELRADEXEnums.SyncObjectTypes.Monitor, SyncObjType)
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

    ''' <summary>
    ''' A monitor whose destination keeps what it deletes in a backup root (for a day), whose folder
    ''' is not there yet: a rescan of the backup root (eReScanBackup through the hub) makes the
    ''' folder (ThinBackups' CreateFolder). a.txt deleted from the source, a rescan of the job
    ''' (eReScanSubFolder) deletes it from the destination by moving it into the backup folder; kept
    ''' there more than a day ago, it goes at the next backup rescan (its DeleteFile), logged.
    ''' </summary>
    <Fact>
    Public Sub Monitor_WithABackupRoot_KeepsTheFileItDeletes_AndItsRescanThinsItAfterItsRetention()
        Dim Db = NewWorkerDatabase()
        File.WriteAllText(Path.Combine(Db.SourcePath, "a.txt"), "first")
        MakeMonitor(Db)
        Dim Backup As String = Path.Combine(Path.GetDirectoryName(Db.DestPath), "Backup")
        Dim Kept As String = Path.Combine(Backup, "a.txt")
        Using ctx = NewContext(Db.Name)
            ctx.RootPaths.Add(New RootPath With {.RelationId = Db.RelationId, .RootNumber = 3, .RootPathId = Guid.NewGuid, .Path = WinPath(Backup), .IsBackupRoot = True, .BackupRetention = 1,
                              .ServerId = 1, .AgentId = 1, .AlertDefnId = "", .AltRootPath = "", .ConnectionName = "", .ConnectionName2 = "", .FtpRegister1 = "", .FtpRegister2 = "",
                              .LastVolumeName = "", .StorageType = 0, .SQLDatabase = "", .SQLInstance = "", .AlterDate = Date.UtcNow, .AlterUser = "t"})
            ctx.RootPaths.Single(Function(r) r.RootPathId = Db.DestRootId).BackupRootPathId = 3
            ctx.SaveChanges()
        End Using
        WorkerRunTests.WithAgent(
            Sub()
                Dim ExecId As Integer = StartMonitor(Db)
                Dim Common = cMELRADEX
                Dim Watch = cSyncWatch
                Dim Window As New WorkerRunTests.StatusClient(Guid.NewGuid)
                ' Sends a rescan (of the backup root, or of the job's "\") once Dest holds a.txt
                ' (the start scan's copy) or it is kept; True once Done.
                Dim Rescan = Function(Type As MELRADEXFileIOShared.CommandRequest.CommandTypes, Done As Func(Of Boolean))
                                 Dim Until As Date = Date.UtcNow.AddSeconds(60)
                                 Do Until File.Exists(Path.Combine(Db.DestPath, "a.txt")) OrElse File.Exists(Kept) OrElse Date.UtcNow > Until
                                     Threading.Thread.Sleep(200)
                                 Loop
                                 Window.Send(New MELRADEXFileIOShared.CommandRequest With {.CommandType = Type, .CommandText = "\",
                                     .JobId = ServiceSet.JobId, .DBGuid = New Guid(cSyncCommon.GetDatabaseGUID(False)), .FileName = ""})
                                 Do Until Done() OrElse Date.UtcNow > Until
                                     Threading.Thread.Sleep(200)
                                 Loop
                                 Return Done()
                             End Function
                Dim Made, Moved, Thinned, Ended As Boolean
                Dim Client = Task.Run(
                    Sub()
                        Made = Rescan(MELRADEXFileIOShared.CommandRequest.CommandTypes.eReScanBackup, Function() Directory.Exists(Backup))
                        File.Delete(Path.Combine(Db.SourcePath, "a.txt"))
                        Moved = Made AndAlso Rescan(MELRADEXFileIOShared.CommandRequest.CommandTypes.eReScanSubFolder, Function() File.Exists(Kept)) AndAlso
                                Not File.Exists(Path.Combine(Db.DestPath, "a.txt")) AndAlso File.ReadAllText(Kept) = "first"
                        If Moved Then
                            ' kept two days ago
                            Using Handle = WinAPIs.CreateFile(WinPath(Kept), MELRADEXEnums.AccessFlags.GENERIC_WRITE, 0, IntPtr.Zero, MELRADEXEnums.CreationFlags.OpenExisting, 0, IntPtr.Zero)
                                WinAPIs.SetFileTime(Handle, {Date.UtcNow.AddDays(-2).ToFileTimeUtc}, Nothing, Nothing)
                            End Using
                            Thinned = Rescan(MELRADEXFileIOShared.CommandRequest.CommandTypes.eReScanBackup, Function() Not File.Exists(Kept))
                        End If
                        If Not Ended Then ' (a cancelled job has ended by itself)
                            Common.MELRADEX_TerminateProgram = True
                            Watch.SignalWorkIsReady()
                        End If
                    End Sub)
                cSyncWatch.Mainline()
                Ended = True
                Client.Wait()
                Assert.True(Made AndAlso Moved AndAlso Thinned, $"ExecId {ExecId}:" & vbLf & WorkerRunTests.AllLogs(Db))
                Assert.Contains(WorkerRunTests.JobLogs(Db, ExecId), Function(r) r.EventDesc = "Backup file deleted while thinning. " AndAlso r.FileName = WinPath(Kept))
            End Sub)
    End Sub
End Class
