Namespace SyncFilesRoot
Partial Module SyncFiles

    ''' <summary>
    ''' Writes each root's RootFileHist for the current file under its FileActions row. The rows are
    ''' queued and saved by FlushHistoryRecords; each root keeps its row in FileHistoryRow, which the
    ''' file task requests carry to WriteCompletedHistory. Returns False when the write failed.
    ''' </summary>
    Friend Function WriteFileHistory(ByVal TriggerRequest As SPIFileIOShared.FileTaskRequest) As Boolean
        ' In archive preview and file comparison runs nothing is queued, and True is returned so
        ' callers treat the step as done.
        If SyncRunMode = SyncRunModes.eArchivePreview OrElse SyncRunMode = SyncRunModes.eFileComparison Then Return True
        Try
            ' The FileActions row is looked up or created once per file and then reused, so its
            ' RelationId and FileId are known before any history row is built.
            If ActnFileActionsRow Is Nothing Then
                ActnFileActionsRow = FindOrCreateFileActionsRow(ActnFileName, CurJobItem.CurrentNodeItem.FolderId, DirFound, CurJobItem)
            End If
            ' One history row is queued per root; an exception on any root jumps to the Catch, and
            ' roots handled before it stay queued.
            For Each RootPath As RootPathItem In CurJobItem.Roots.RootPathDictionary.Values
                QueueFileHistory(ActnFileActionsRow, RootPath.RootFileHist, RootPath.RootPathId, RootPath.RootNumber, CurJobItem.CurrentNodeItem.FolderId)
            Next
            Return True
        Catch ex As Exception
            ' The exception is reported through SPI_AssertErrAttach and becomes a False result
            ' instead of being rethrown.
            SPI_AssertErrAttach(ex, "", "")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Saves the history rows of the paths that completed, with the history flags each path ended with.
    ''' </summary>
    Friend Sub WriteCompletedHistory(ByVal ftRequest As SPIFileIOShared.FileTaskRequest, ByVal AllPathsCompleted As Boolean)
        ' Requests flagged DontSaveHistory leave the queues untouched and also skip the flush
        ' below, even when AllPathsCompleted is True.
        If (ftRequest.Flags And SPIFileIOShared.FileTaskRequest.RequestFlags.DontSaveHistory) <> 0 Then Exit Sub
        ' The two queue dictionaries are shared state, so this method and QueueFileHistory change
        ' them only while holding g_LockFileTables.
        Using SPILockWait As New SPIMutexWait(g_LockFileTables)
            For Each CP As SPIFileIOShared.ActionPath In ftRequest.ActionPaths
                Dim FHRow As SyncSQLDBLib.FileHistory = TryCast(CP.FileHistoryRow, SyncSQLDBLib.FileHistory)
                ' A path with no history row, or whose action did not end in Success, leaves
                ' whatever was already queued for its key unchanged.
                If FHRow Is Nothing OrElse CP.ActionResult <> SPIFileIOShared.ActionPath.ActionResults.Success Then Continue For
                FHRow.Flags = CInt(CP.FileHistFlags)
                FHRow.AlterDate = Date.UtcNow.ToFileTimeUtc
                ' A row still waiting for insertion stays in the new queue, so it is not sent as
                ' an update to a row that is not yet stored.
                If g_NewFileHistoryToWrite.ContainsKey(FHRow.FileHistoryKeyValue) Then
                    g_NewFileHistoryToWrite(FHRow.FileHistoryKeyValue) = FHRow
                Else
                    g_UpdatedFileHistoryToWrite(FHRow.FileHistoryKeyValue) = FHRow
                End If
            Next
        End Using
        ' The flush runs after the lock is released and only after every path of this request has
        ' been queued.
        If AllPathsCompleted Then FlushHistoryRecords()
    End Sub

    Private Sub QueueFileHistory(ByVal FARow As SyncSQLDBLib.FileAction, ByVal Hist As FileHist, ByVal RootPathId As Guid, ByVal RootNumber As Short, ByVal NodeId As Long)
        ' A root whose FileHist already holds a row has that row updated in place; otherwise a new
        ' row is built from the FileActions row's RelationId and FileId plus the root's id and
        ' number.
        Dim FHRow As SyncSQLDBLib.FileHistory = Hist.FileHistoryRow
        Dim IsNew As Boolean = FHRow Is Nothing
        If IsNew Then FHRow = New SyncSQLDBLib.FileHistory With {.RelationId = FARow.RelationId, .FileId = FARow.FileId, .RootPathId = RootPathId, .RootNumber = RootNumber}
        With FHRow
            .AlterDate = Date.UtcNow.ToFileTimeUtc
            .Attributes = CInt(Hist.Attr)
            .CreateDate = Hist.CreateDate.ToFileTimeUtc
            .DirAction = CByte(Hist.DirAction)
            .FileAction = CByte(Hist.FileAction)
            ' When the history has no file name, the FileActions row's name is used instead.
            .FileName = If(Hist.FileName, FARow.FileName)
            .FileSize = Hist.FileSize
            .Flags = CInt(Hist.Flags)
            .ModificationDate = Hist.ModificationDate
            ' NodeId arrives as a Long, and CInt throws OverflowException outside Integer range,
            ' which WriteFileHistory catches and turns into False.
            .NodeId = CInt(NodeId)
            .OrigAttr = CInt(Hist.OrigAttr)
            .OrigDate = Hist.OrigModDate.ToFileTimeUtc
            .OrigDirAction = CByte(Hist.OrigDirAction)
            .OrigFileAction = CByte(Hist.OrigFileAction)
        End With
        ' Storing the row back in FileHist lets a later call for the same root reuse it instead of
        ' creating a second row.
        Hist.FileHistoryRow = FHRow
        Using SPILockWait As New SPIMutexWait(g_LockFileTables)
            ' Assigning by key replaces any earlier entry for the same key, so a key appears at
            ' most once in each queue; an existing row goes to the update queue only if it is not
            ' already pending insertion.
            If IsNew OrElse g_NewFileHistoryToWrite.ContainsKey(FHRow.FileHistoryKeyValue) Then
                g_NewFileHistoryToWrite(FHRow.FileHistoryKeyValue) = FHRow
            Else
                g_UpdatedFileHistoryToWrite(FHRow.FileHistoryKeyValue) = FHRow
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Source of Preview EventId values; Interlocked.Increment gives each row a distinct number
    ''' across threads, the first being 1.
    ''' </summary>
    Private m_PreviewEventId As Integer

    ''' <summary>
    ''' Writes one Previews row per destination path of the request (one row without a destination
    ''' when the request has none), in the form QueueWorkFromPreview reads back.
    ''' </summary>
    Friend Sub WritePreviewRecord(ByVal Request As SPIFileIOShared.FileTaskRequest, ByVal ArchiveVersionNum As Integer)
        ' Paths on the source root are left out; when no source root is known, every path counts
        ' as a destination.
        Dim Source As RootPathItem = SourceRootPathForFile
        Dim Dests As New List(Of SPIFileIOShared.ActionPath)
        For Each CP As SPIFileIOShared.ActionPath In Request.ActionPaths
            If Source Is Nothing OrElse CP.RootIndex <> Source.RootIndex Then Dests.Add(CP)
        Next
        ' The Nothing entry stands for the single row written without a destination.
        If Dests.Count = 0 Then Dests.Add(Nothing)

        Using dbContext As SyncSQLDBLib.SureSyncEntities = cSyncDBAccess.CreateDBContext(IsolationLevel.ReadCommitted, 0, False)
            For Each CP As SPIFileIOShared.ActionPath In Dests
                Dim Dest As RootPathItem = Nothing
                ' A root index missing from s_RootPathFromRootIndex leaves Dest as Nothing, so
                ' that row gets default destination values.
                If CP IsNot Nothing Then RootPathItem.s_RootPathFromRootIndex.TryGetValue(CP.RootIndex, Dest)
                Dim SrcHist As FileHist = If(Source Is Nothing, New FileHist, Source.RootFileHist)
                Dim DestHist As FileHist = If(Dest Is Nothing, New FileHist, Dest.RootFileHist)
                ' Archive version fields come from the destination when it is an archive root, and
                ' from the source otherwise.
                Dim ArchHist As FileHist = If(Dest IsNot Nothing AndAlso Dest.IsArchiveRoot, DestHist, SrcHist)
                Dim NodeId As Integer = CInt(CurJobItem.CurrentNodeItem.FolderId)
                ' -1 marks a missing source; a missing destination is stored as null in
                ' DestRootIdx but as -1 in OrigDestRootIdx.
                Dim SourceIdx As Short = If(Source Is Nothing, -1S, Source.RootNumber)
                Dim DestIdx As Short? = If(Dest Is Nothing, CType(Nothing, Short?), Dest.RootNumber)
                Dim Row As New SyncSQLDBLib.Preview With {
                    .RelationId = CurJobItem.RelationId, .ScheduleId = cSyncCommon.ScheduleId,
                    .EventId = Threading.Interlocked.Increment(m_PreviewEventId),
                    .NodeId = NodeId, .NewNodeId = NodeId,
                    .FileId = If(ActnFileActionsRow Is Nothing, 0, CInt(ActnFileActionsRow.FileId)),
                    .FileName = ActnFileName, .FileAction = CByte(Request.FileAction), .OrigFileAction = CByte(Request.FileAction),
                    .Flags = CInt(ActnFlags), .RuleNum = CShort(ActnRuleNum),
                    .SourceRootIdx = SourceIdx, .OrigSourceRootIdx = SourceIdx,
                    .DestRootIdx = DestIdx, .OrigDestRootIdx = If(DestIdx, -1S),
                    .TriggerRootIdx = CShort(Request.TriggerPathIdx), .QID = Request.QID.ToString,
                    .SourceAttr = CInt(SrcHist.Attr), .SourceCreateDate = SrcHist.CreateDate, .SourceModDate = SrcHist.ModificationDate, .SourceFileSize = SrcHist.FileSize,
                    .DestAttr = CInt(DestHist.Attr), .DestCreateDate = DestHist.CreateDate, .DestModDate = DestHist.ModificationDate, .DestFileSize = DestHist.FileSize,
                    .ArchiveSelVerNum = ArchHist.ArchiveSelVer, .ArchiveFileVerNum = ArchHist.ArchiveFileVer, .ArchiveType = CByte(ArchHist.ArchiveType),
                    .NumVersions = CShort(ArchiveVersionNum)}
                ' The USN is read from the triggering path only when TriggerPathIdx is not
                ' negative.
                If Request.TriggerPathIdx >= 0 Then Row.USN = Request.ActionPaths(Request.TriggerPathIdx).USN.ToString
                If CP IsNot Nothing Then
                    Row.FileHistoryFlags = CInt(CP.FileHistFlags)
                    Row.ArchiveVerPrior = CP.ArchiveVersionPrior
                    ' Len gives 0 for Nothing, and only the name part is kept, so "C:\dir\b.txt"
                    ' is stored as "b.txt".
                    If Len(CP.NewFileName) > 0 Then Row.NewFileName = IO.Path.GetFileName(CP.NewFileName)
                End If
                dbContext.Previews.Add(Row)
            Next
            ' All rows of the request are saved in one SaveChanges call on this context.
            cSyncDBAccess.SaveChanges(dbContext)
        End Using
    End Sub

End Module
End Namespace
