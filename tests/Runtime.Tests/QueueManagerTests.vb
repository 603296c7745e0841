Imports Xunit
Imports DorleTra
Imports MELRADEXFileIOShared
Imports MELRADEXComServiceSetLib
Imports SyncQMgrLib

''' <summary>028: file-task requests through the queue manager's queue, worker threads and completed queue.</summary>
<Collection("cMELRADEX")>
Public Class QueueManagerTests

    ''' <summary>
    ''' Builds one CopyFiles request whose single action path is still Pending and names a server
    ''' that no agent answers to. WhenToProcess decides when the queue hands it on.
    ''' </summary>
    Private Shared Function NewRequest(FileName As String, WhenToProcess As Date) As FileTaskRequest
        Return New FileTaskRequest With {.RequestId = Guid.NewGuid, .NodeItemId = "1|DOCS\", .PrimaryFileName = FileName, .SourcePathIdx = -1,
                                         .FileAction = FileTaskRequest.ActionRequests.CopyFiles, .WhenToProcess = WhenToProcess,
                                         .ActionPaths = {New ActionPath With {.IdxPath = 0, .ComServerName = "NO-SUCH-AGENT", .ActionResult = ActionPath.ActionResults.Pending}}}
    End Function

    ''' <summary>The worker finds no agent of the request's name: its path comes back marked for a retry.</summary>
    <Fact>
    Public Sub QueuedRequest_GoesToAWorker_AndComesBackCompleted()
        Init()
        ' A real service set is given so that the worker can look for the named agent and fail to
        ' find it.
        Dim Manager As New TaskQueueManager(cMELRADEX, New ComServiceSet(cMELRADEX, New MELRADEXComConfigLib.MELRADEXComConfig(cMELRADEX)), False)
        Dim Request As FileTaskRequest = NewRequest("a.txt", Date.UtcNow)
        Manager.QueueFileTaskRequest(Request)
        ' Waits up to 30 s for CompletedRequestReady, which is signalled once the worker puts the
        ' request on the completed queue. GetCompletedFileTskReq then takes it off.
        Assert.True(Manager.CompletedRequestReady.WaitOne(TimeSpan.FromSeconds(30)))
        Dim Completed As FileTaskRequest = Manager.GetCompletedFileTskReq()
        Assert.Equal(Request.RequestId, Completed.RequestId)
        ' The failed lookup does not drop the request; its path is marked for a later retry.
        Assert.Equal(ActionPath.ActionResults.TargetOfflineRetryListed, Completed.ActionPaths(0).ActionResult)
        Manager.CancelJob(False)
    End Sub

    <Fact>
    Public Sub CancelJob_DropsTheQueuedRequests()
        Init()
        ' Both requests are due an hour ahead, so they stay queued, as the count of 2 shows. That
        ' is why no service set is needed.
        Dim Manager As New TaskQueueManager(cMELRADEX, Nothing, False)
        Manager.QueueFileTaskRequest(NewRequest("a.txt", Date.UtcNow.AddHours(1)))
        Manager.QueueFileTaskRequest(NewRequest("b.txt", Date.UtcNow.AddHours(1)))
        Assert.Equal(2, Manager.RequestQueueCount)
        ' CancelJob(True) empties the queue. With nothing queued, AllTaskRequestsComplete reports
        ' True.
        Manager.CancelJob(True)
        Assert.Equal(0, Manager.RequestQueueCount)
        Assert.True(Manager.AllTaskRequestsComplete())
    End Sub
End Class
