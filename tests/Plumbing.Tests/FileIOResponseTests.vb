Imports System.IO
Imports System.Threading
Imports System.Collections.Concurrent
Imports MELRADEXComConfigLib
Imports MELRADEXComServiceSetLib
Imports MELRADEXFileIOShared
Imports Xunit

''' <summary>
''' Completed requests that reach an agent for its own tasks (the file-IO service's
''' EnqueueFileIOResponse) are handed on as CopyBlockEvent; a cancelled job's waiting ones are dropped.
''' </summary>
Public Class FileIOResponseTests
    <Fact>
    Public Sub ResponsesComeOutInOrder_AJobsWaitingOnesAreAbortedWhenTheJobIsCancelled()
        MELRADEXComConfig.XMLDatabaseFile = Path.Combine(Path.GetTempPath(), "PlumbingTests", Guid.NewGuid.ToString("N"), "ComConfig.xml")
        Dim ServiceSet As New ComServiceSet(Common, New MELRADEXComConfig(Common))
        Dim Delivered As New BlockingCollection(Of FileTaskRequest)
        Dim Aborted As New BlockingCollection(Of Guid)
        Dim Hold As New ManualResetEventSlim(False)
        AddHandler ServiceSet.CopyBlockEvent, Sub(Req)
                                                  Delivered.Add(Req)
                                                  Hold.Wait(20000)
                                              End Sub
        AddHandler ServiceSet.RequestAborted, Sub(Id) Aborted.Add(Id)

        Dim JobA As Guid = Guid.NewGuid, JobB As Guid = Guid.NewGuid
        Dim First As New FileTaskRequest With {.RequestId = Guid.NewGuid, .JobId = JobA}
        Dim Second As New FileTaskRequest With {.RequestId = Guid.NewGuid, .JobId = JobB}
        Dim Third As New FileTaskRequest With {.RequestId = Guid.NewGuid, .JobId = JobA}
        ServiceSet.EnqueueFileIOResponse(First)
        ServiceSet.EnqueueFileIOResponse(Second)
        ServiceSet.EnqueueFileIOResponse(Third)

        ' While the first is being handled, job A is cancelled: its waiting response goes, B's stays.
        Dim Got As FileTaskRequest = Nothing
        Assert.True(Delivered.TryTake(Got, 20000))
        Assert.Same(First, Got)
        ServiceSet.AbortJobRequests(JobA)
        Dim AbortedId As Guid
        Assert.True(Aborted.TryTake(AbortedId, 20000))
        Assert.Equal(Third.RequestId, AbortedId)

        Hold.Set()
        Assert.True(Delivered.TryTake(Got, 20000))
        Assert.Same(Second, Got)
        Assert.False(Delivered.TryTake(Got, 500))
    End Sub
End Class
