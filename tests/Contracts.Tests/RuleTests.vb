Imports Xunit

' Rules that the callers rely on.
Public Class RuleTests
    <Fact>
    Public Sub PublisherInfoCloneKeepsOnlyTheNamedParts()
        ' The hub seeds a job's current status with All And Not LockStatus: locks are kept apart.
        Dim Publisher As New PublisherInfo With {
            .JobId = Guid.NewGuid, .Messages = "m", .JobStatus = New JobStatus With {.JobName = "J"},
            .LockStatuses = {New LockStatus()}, .StatusChange = StatusPackage.StatusChangeFlags.LockStatus Or StatusPackage.StatusChangeFlags.JobStatus}

        Dim Seed = Publisher.Clone(PublisherInfo.StatusChangeFlags.All And Not PublisherInfo.StatusChangeFlags.LockStatus)

        Assert.Null(Seed.LockStatuses)
        Assert.Equal("J", Seed.JobStatus.JobName)
        Assert.Equal(StatusPackage.StatusChangeFlags.JobStatus, Seed.StatusChange)
        Assert.NotSame(Publisher.JobStatus, Seed.JobStatus)
        Assert.NotNull(Publisher.LockStatuses)
        ' AllStatus leaves the locks out too.
        Assert.Null(Publisher.Clone(PublisherInfo.StatusChangeFlags.AllStatus).LockStatuses)
        Assert.Equal(1, Publisher.Clone(PublisherInfo.StatusChangeFlags.All).LockStatuses.Length)
    End Sub

    <Fact>
    Public Sub FileTaskRequestCloneIsANewRequestCloneExactIsTheSame()
        Dim Request As New FileTaskRequest With {.RequestId = Guid.NewGuid, .RequestOrder = 5,
            .ActionPaths = {New ActionPath With {.FileName = "x"}}}

        Dim Resend = Request.Clone(False, False, False)
        Dim Exact = Request.CloneExact()

        Assert.NotEqual(Request.RequestId, Resend.RequestId)
        Assert.Equal(1, Resend.RequestOrder)
        Assert.Equal("x", Resend.ActionPaths(0).FileName)
        Assert.NotSame(Request.ActionPaths(0), Resend.ActionPaths(0))
        Assert.Equal(Request.RequestId, Exact.RequestId)
        Assert.Equal(5, Exact.RequestOrder)
    End Sub

    <Fact>
    Public Sub FullPathJoinsRootSubfolderAndName()
        ' The SQL backup takes its destination from FullPath(IdxPath); a path without a name takes the request's.
        Dim Request As New FileTaskRequest With {.Subfolder = "Sub\", .PrimaryFileName = "a.bak",
            .ActionPaths = {New ActionPath With {.RootPath = "C:\Data\"}, New ActionPath With {.RootPath = "\\HOST\Share", .FileName = "b.bak"}}}
        Assert.Equal("C:\Data\Sub\a.bak", Request.FullPath(0))
        Assert.Equal("\\HOST\Share\Sub\b.bak", Request.FullPath(1))
    End Sub

    <Fact>
    Public Sub ReturnedRequestTakesBackWhatStaysOnThisSide()
        ' The queue manager merges a request that came back from the file-IO service with the one it
        ' sent: the database rows never cross the wire.
        Dim Row As New Object, HistoryRow As New Object
        Dim Sent As New FileTaskRequest With {.RequestId = Guid.NewGuid, .FileActionsRow = Row,
            .ActionPaths = {New ActionPath With {.FileHistoryRow = HistoryRow}}}

        Dim Returned = Sent.CloneExact()
        Assert.Null(Returned.FileActionsRow)
        Assert.Null(Returned.ActionPaths(0).FileHistoryRow)

        Returned.MergeUnSerializedMembers(Sent)
        Assert.Same(Row, Returned.FileActionsRow)
        Assert.Same(HistoryRow, Returned.ActionPaths(0).FileHistoryRow)
    End Sub
End Class

Public Class PathInfoTests
    <Fact>
    Public Sub PathIsTakenApartAndTurnedIntoTheFormsTheCallsNeed()
        ' FenraLia builds a staging path from DriveOrShare & Directory; the archive code compares FileExt.
        Dim Local As New MELRADEXPathInfo("C:\Backups\Sql\db1.~~A", False, False, 0, False, 0, "")
        Assert.Equal("C:\Backups\Sql\", Local.DriveOrShare & Local.Directory)
        Assert.Equal("db1.~~A", Local.FileNameAndExt)
        Assert.Equal(".~~A", Local.FileExt)
        Assert.Equal("db1", Local.FileName)
        Assert.Equal("\\?\C:\Backups\Sql\db1.~~A", Local.InternalPath(False))

        Local.SetServerName("HOST9")
        Assert.Equal("\\HOST9\C$\Backups\Sql\db1.~~A", Local.UNCPath)
        Dim Remote As New MELRADEXPathInfo(Local.UNCPath)
        Assert.True(Remote.IsUNC)
        Assert.Equal("HOST9", Remote.ServerName())
        Assert.Equal("\\HOST9\C$", Remote.DriveOrShare)
        Assert.Equal("C:\Backups\Sql\db1.~~A", Remote.LocalPath)
        Assert.Equal("\\?\UNC\HOST9\C$\Backups\Sql\db1.~~A", Remote.InternalPath(False))
        Assert.Equal("\", New MELRADEXPathInfo("D:\file.txt").Directory)
    End Sub
End Class
