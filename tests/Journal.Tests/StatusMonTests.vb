Imports DorleTra
Imports LormeVio
Imports MELRADEXComServiceSetLib
Imports MELRADEXFileIOShared
Imports ObleRen
Imports PelneVex
Imports Xunit

''' <summary>
''' The status monitor of the status windows, subscribed to the status hub as the agent runs it
''' (on 127.0.0.1, from a configuration of this computer as a scheduler), with a job's publisher
''' reporting to the same hub.
''' </summary>
Public Class StatusMonTests
    Private Const TestPort As Integer = 18751

    Private Shared Function Row(Monitor As StatusMon, ScheduleId As Integer) As JobStatusItem
        SyncLock Monitor.JobStatusItems
            Return Monitor.JobStatusItems.FirstOrDefault(Function(i) i.ScheduleId = ScheduleId)
        End SyncLock
    End Function

    Private Shared Function WaitFor(Condition As Func(Of Boolean)) As Boolean
        Dim Until As Date = Date.UtcNow.AddSeconds(20)
        Do Until Condition()
            If Date.UtcNow > Until Then Return False
            Threading.Thread.Sleep(100)
        Loop
        Return True
    End Function

    <Fact>
    Public Sub MonitorShowsAJobRunningAndDropsItsPublisherWhenItGoesAway()
        Dim Config = WrittenConfig(TestPort, MFTEnums.AgentConfig_Flags.HasScheduler)
        Dim Bus As RalveTec.ServiceBus = If(RalveTec.ServiceBus.cServiceBus, New RalveTec.ServiceBus(Common))
        Dim Hub As New MELRADEXStatus(RequestTrace.RequestTypes.None, 0, False, Config, Common, New ComServiceSet(Common, Config))
        Dim Monitor As New StatusMon(Common)
        Try
            ' The monitor connects to the schedulers of its configuration and subscribes. No scheduler
            ' program answers its status request at the hub (the hub refuses it): listed offline.
            Monitor.AskSchedulersForJobsStatus()
            Assert.True(Monitor.ServiceSet.LocalServiceItem.StatusConnected)
            Assert.Equal("Offline: Scheduler " & Monitor.ServiceSet.LocalServiceItem.ComServerName, Monitor.StatusErrorMessages)

            ' The worker publishes job 5 running, under its program id. (A worker's final status
            ' is left for the scheduler's answer, which the monitor then asks for.)
            Dim Publisher As New ComServiceSet(Common, Config)
            Assert.True(Publisher.LocalServiceItem.StatusConnectToService())
            Publisher.LocalServiceItem.StatusPublish(New PublisherInfo With {
                .JobId = Guid.NewGuid, .DBGuid = Guid.NewGuid, .ScheduleId = 5, .PublisherType = MELRADEXCommon.MELRADEXProgramIds.SyncFiles,
                .PublisherMachine = MachineName.LocalMachine.ComputerName, .StatusChange = StatusPackage.StatusChangeFlags.JobStatus,
                .JobStatus = New JobStatus With {.JobName = "Nightly", .ScheduleId = 5, .JobStatus = MELRADEXEnums.JobObjectStatus.Running, .JobStartTime = Date.UtcNow.AddMinutes(-1)}})
            Assert.True(WaitFor(Function() Row(Monitor, 5) IsNot Nothing AndAlso Row(Monitor, 5).IsBusy), "the running job did not show")
            Assert.Equal("Nightly", Row(Monitor, 5).ScheduleName)

            ' While the publisher's computer is among the monitor's agents, its job stays; once it
            ' has gone, the job's row goes with it.
            Monitor.RemoveDisconnectedSchedulers()
            Assert.NotNull(Row(Monitor, 5))
            Dim Agent As ComServiceItem = Monitor.ServiceSet.LocalServiceItem
            Monitor.ServiceSet.Remove(Agent.ComServiceId)
            Agent.Dispose()
            Monitor.RemoveDisconnectedSchedulers()
            Assert.Null(Row(Monitor, 5))
            Publisher.Dispose()
        Finally
            Monitor.Dispose()
            Hub.Dispose()
        End Try
    End Sub
End Class
