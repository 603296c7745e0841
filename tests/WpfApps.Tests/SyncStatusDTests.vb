Imports Xunit
Imports DorleTra
Imports MELRADEXFileIOShared
Imports SyncStatusD

''' <summary>
''' 030's status window: the job status as FormDataSource shapes it for display (its window does
''' not run here).
''' </summary>
Public Class SyncStatusDTests
    Private Shared Function Action(FileAction As FileTaskRequest.ActionRequests, Source As String, Dest As String, FileSize As Long, Copied As Long) As FileActionStatus
        Return New FileActionStatus With {.FileAction = FileAction, .SourceRoot = Source, .SubFolder = "Docs\", .FileName = "a.txt",
                                          .DestRoots = If(Dest Is Nothing, Nothing, {Dest}), .FileSize = FileSize, .BytesCopied = Copied, .BytesTransmitted = Copied \ 2}
    End Function

    <Fact>
    Public Sub ShapesAJobStatusForDisplay()
        Init()
        Dim status As New FormDataSource
        Dim copy = FileTaskRequest.ActionRequests.CopyFileReplaceExisting
        status.BytesCopied = 1000
        status.BytesTransmitted = 400
        status.FileActionStatuses = {Action(copy, "C:\Data\", Nothing, 5000, 200), Action(copy, "C:\Data\", Nothing, 0, 300)}
        ' The totals fold in the bytes of the actions under way.
        Assert.Equal(cSPIFormat(1500), status.BytesCopiedFormatted)
        Assert.Equal(cSPIFormat(650), status.BytesTransmittedFormatted)

        ' One line per pending action that names a path: the size only when known, the first
        ' destination when there is no source; an action with neither adds no line.
        status.PendingActions = {Action(copy, "C:\Data\", Nothing, 2048, 0), Action(copy, "", "\\srv\share\", 0, 0), Action(copy, "", Nothing, 0, 0)}
        Assert.Equal("(" & copy.ToString & ") C:\Data\Docs\a.txt " & MELRADEXCommonSource.cMELRADEX.MELRADEX_FormatByteCount(2048) & vbCrLf &
                     "(" & copy.ToString & ") \\srv\share\Docs\a.txt", status.ActionsQueuedToolTip)
        Assert.Equal(MELRADEXCommonSource.MELRADEX_Msg(5554), status.ActionsQueuedTag)
        status.PendingActions = {Action(copy, "", Nothing, 0, 0)}
        Assert.Null(status.ActionsQueuedToolTip)
        Assert.Equal(MELRADEXCommonSource.MELRADEX_Msg(5553), status.ActionsQueuedTag)
    End Sub

    Private Shared Function cSPIFormat(Bytes As Long) As String
        Return MELRADEXCommonSource.cMELRADEX.MELRADEX_FormatByteCount(Bytes, False, False, False)
    End Function

    <Fact>
    Public Sub TheWindowsProductIdsHaveACategoryAndATracePrefix()
        Init()
        ' The ids DetailDisplay gives its common object: the sync product's, the migration product's.
        Dim Common = MELRADEXCommonSource.cMELRADEX
        Assert.Equal(MELRADEXCommon.ProductCategories.Sync, Common.ProductCategoryFromId(MELRADEXCommon.ProductIds.ProdSureSync))
        Assert.Equal("SS9", Common.ProductTracePrefixFromId(MELRADEXCommon.ProductIds.ProdSureSync))
        Assert.Equal(MELRADEXCommon.ProductCategories.MigratePro, Common.ProductCategoryFromId(MELRADEXCommon.ProductIds.ProdMigratePro))
    End Sub

    <Fact>
    Public Sub SplitsTheOfflinePathsOffTheMessages()
        Init()
        Dim status As New FormDataSource
        status.Messages = "Copying files. Offline paths: \\srv\gone"
        Assert.Equal("Copying files. ", status.Messages)
        status.Messages = "Offline paths: \\srv\gone"
        Assert.Equal("", status.Messages)
        status.Messages = Nothing
        Assert.Equal("", status.OfflineMsgs)
    End Sub

    <Fact>
    Public Sub ListsTheRetriesAfterTheQueuedFolderScans()
        Init()
        Dim status As New FormDataSource
        Assert.Null(status.RetryListToolTip)
        Assert.Equal(MELRADEXCommonSource.MELRADEX_Msg(5555), status.RetryListTag)
        status.QueuedFolderScans = 2
        status.QueuedForRetry = {"C:\a.txt", "C:\b.txt"}
        Assert.Equal(String.Format(MELRADEXCommonSource.MELRADEX_Msg(6237), 2) & vbCrLf & "C:\a.txt" & vbCrLf & "C:\b.txt", status.RetryListToolTip)
        Assert.Equal(MELRADEXCommonSource.MELRADEX_Msg(5556), status.RetryListTag)
    End Sub
End Class
