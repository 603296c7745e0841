' Reads NTFS change journals for watched volumes, removes stale entries from the sync job's queue,
' and shuts down folder monitoring. ReadChangeJournals runs only after another path has set
' m_NeedReadJournal. It builds a list of distinct journal-enabled volumes and reads each one
' according to the flush or stop-USN state. When nothing is left to read, it can move the job to
' WaitForCompletion. The purge routines delete matching rows from the cached Queue table and, when
' m_UncachedDBQueueEntries is set, from the database with SQL, keeping m_DBQueueCount in step.
' MonitorWasDropped and StopMonitoring release per-folder watches, and StopMonitoring takes the
' same WriteQueueCollectionLock mutex that guards the journal-read flag.
Imports System.Threading
Imports SPIDBLib.SPIAdoNet
Imports SyncFileTaskLib.JobReqCatCodes
Imports System.Data.OleDb
Imports SPICommonLib.SPICommon
Imports SyncDBLib.DBTables
Imports SyncFileTaskLib
Imports SyncDBLib
Imports SyncCommonLib
Imports System.Security.Cryptography
Imports System.Drawing.Imaging
Imports SyncObjSecurityLib
Imports Rebex
Imports Rebex.Net
Imports SyncAsyncMsgsLib.SyncAsyncMsgs
Imports SyncFileTaskLib.JobChangeReqCodes
Imports SPIEMailLib.SPIEmail
Imports SPIEMailLib

Namespace SyncFilesRoot
Partial Friend Class SPISyncWatch
    Implements IDisposable

    ''' <summary>
    ''' Each call uses up one pending read request. It gathers volumes, decides per volume whether
    ''' to read, and if no volume did productive work it may declare the job ready to finish.
    ''' StartJournalFlush=True starts a fresh flush read on every volume. Any exception cancels the
    ''' whole job as failed rather than propagating.
    ''' </summary>
    Private Sub ReadChangeJournals(Optional ByVal StartJournalFlush As Boolean = False)
        Dim Rslt As Integer
        Dim SrcRel As Integer
        Dim NoPathsInRelation As Boolean
        Dim JrnlProcPerformed As Boolean
        Dim NextVolume As SPIVolumeInfo
        Dim VolumeListToProcess As List(Of SPIVolumeInfo)
        Dim RootNbr As Integer
        Dim RP As SPIRootPathItem

        Try
            Rslt = cSPI.SPI_RoutinePush("SPISyncWatch.ReadChangeJournals", SPIMsgManager.SPIMsgSource.IsPublic)
            Try
                ' The flag is tested and cleared under the mutex so that two callers cannot both
                ' see True and read the journals twice. The Exit Sub still runs the Finally, so
                ' the mutex is always released.
                WriteQueueCollectionLock.WaitOne()
                If Not m_NeedReadJournal Then
                    cSPI.cSPILog.InsertMsg("m_NeedReadJournal=False. No Journal read is needed. ", True, True)
                    Exit Sub
                Else
                    ' Cleared before reading, so a request raised while this read is running sets
                    ' the flag again and causes one more read later.
                    m_NeedReadJournal = False
                End If
            Catch ex As Exception
                SPIMsgManager.SPI_AssertErrAttach(ex, "", "")
                Throw
            Finally
                WriteQueueCollectionLock.ReleaseMutex()
            End Try

            VolumeListToProcess = New List(Of SPIVolumeInfo)
            ' Relations are indexed from 1, and empty slots come back as Nothing and are skipped.
            For SrcRel = 1 To RelSet.Count
                If RelSet(SrcRel, False) IsNot Nothing Then

                    ' Despite its name, NoPathsInRelation becomes True as soon as any relation
                    ' reports that it does have enough paths. The check further down exits when no
                    ' relation qualified.
                    If Not RelSet(SrcRel, False).NotEnoughPaths(False) Then NoPathsInRelation = True

                    For RootNbr = 1 To RelSet(SrcRel, False).Roots.Count
                        RP = RelSet(SrcRel, False).Roots.Item(RootNbr)
                        If RP.IsValid AndAlso RP.MonitorAgent IsNot Nothing Then
                            If RP.MonitorAgent.LoggedOntoAgent AndAlso RP.UseChangeJournal Then
                                ' Several roots can sit on the same volume. Contains keeps each
                                ' volume object in the list once, so its journal is read once per
                                ' call.
                                If Not VolumeListToProcess.Contains(RP.Volume) Then
                                    VolumeListToProcess.Add(RP.Volume)
                                End If
                            End If
                        End If
                    Next
                End If
            Next

            ' This test comes before the paths test, so when no volume qualifies
            ' m_FlushingChangeJournal keeps its current value.
            If VolumeListToProcess.Count = 0 Then
                cSPI.cSPILog.InsertMsg("No volumes found with active journals, will just exit. ", True, True)
                Exit Sub
            End If

            If Not NoPathsInRelation Then
                m_FlushingChangeJournal = False
                cSPI.cSPILog.InsertMsg("Not enough paths active to be productive. ", True, True)
                Exit Sub
            End If

            For Each NextVolume In VolumeListToProcess
                With NextVolume
                    ' Branch order matters. Directory-item jobs always read. Then an explicit
                    ' flush start is handled. Then a flush in progress reads only volumes whose
                    ' journal is not yet flushed. Otherwise volumes read until they reach their
                    ' stop USN.
                    If SyncObjType = SyncObjectTypes.DirItem Then
                        .ReadChangeJournal(False)
                        JrnlProcPerformed = True
                    ElseIf StartJournalFlush Then
                        .ReadChangeJournal(True)
                        JrnlProcPerformed = True
                    ElseIf m_FlushingChangeJournal Then
                        If Not .JournalFlushed Then
                            .ReadChangeJournal(False)
                            JrnlProcPerformed = True
                        End If
                    ElseIf Not .StopJrnlUSNReached Then
                        ' Example: StopJrnlUSN=0x5000 and LastUSNRead=0x5000 means the stop point
                        ' has been reached, so the volume is marked and not read again on later
                        ' calls.
                        If .LastUSNRead >= .StopJrnlUSN Then
                            .StopJrnlUSNReached = True
                            If cSPI.cSPILog.LogIsActive Then
                                cSPI.cSPILog.InsertMsg(String.Format("NextUSN=0x{0:x} is the stop point, Change Journal will not be read.", .LastUSNRead), True, True)
                            End If
                        Else
                            ' The read can itself carry LastUSNRead to or past the stop point. In
                            ' that case the read does not count as productive work, and the volume
                            ' is marked so it is skipped next time.
                            .ReadChangeJournal(False)
                            If .LastUSNRead < .StopJrnlUSN Then
                                JrnlProcPerformed = True
                            Else
                                .StopJrnlUSNReached = True
                            End If
                        End If
                    End If
                End With
            Next

            ' Only for non-directory jobs where no volume did work: if status is not already
            ' WaitForCompletion, the journal work queue is empty, and the job is not canceling,
            ' the job moves to WaitForCompletion. Delayed requests are released into the queue at
            ' that moment.
            If SyncObjType <> SyncObjectTypes.DirItem AndAlso Not JrnlProcPerformed Then
                If Not cSyncCommon.SyncStatus = SyncCommonLib.SyncCommon.SyncStsTypes.WaitForCompletion Then
                    If cQueueMgr.JrnlWorkQueueCount(Nothing) = 0 Then
                        If Not IsJobCanceling(SyncCommonLib.SyncCommon.SyncStsTypes.WaitCanceling) Then
                            cSyncCommon.SyncStatus = SyncCommonLib.SyncCommon.SyncStsTypes.WaitForCompletion
                            cQueueMgr.QueueAllDelayedRequests()
                            If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg("WaitForCompletion set in ReadChangeJournals", True, True)
                        End If
                    End If
                End If
            End If

        Catch ex As Exception
            AssertDebugNotify(ex, "", MsgBoxStyle.Exclamation)
            CancelJob(SyncCommon.SyncStsTypes.JobHasFailed)
        Finally
            cSPI.SPI_RoutinePop(Rslt)
        End Try
    End Sub
    ''' <summary>
    ''' Deletes the Queue row for a single request, identified by its QID, once that QID is no
    ''' longer in use by the queue manager. Errors are reported and swallowed, so callers continue.
    ''' </summary>
    Private Sub PurgeQueueDuplicates(ByVal ftRequest As FileTaskRequest)
        Dim Rslt As Integer
        Dim QID As String
        Dim DeletedObjects As DataRow
        Dim DeletedQueueRows As Integer
        Dim SqlCmd As String

        Try
            Rslt = cSPI.SPI_RoutinePush("SPISyncWatch.PurgeQueueDuplicates", SPIMsgManager.SPIMsgSource.IsPublic)

            With ftRequest
                If Not .InQueueTable Then Exit Sub
                ' A QID still held by the queue manager must keep its row, so nothing is deleted.
                If cQueueMgr.QIDInUse(ftRequest) Then Exit Sub
                QID = .QID.ToString

                ' The cached table is tried first. Only when the row is not cached is the database
                ' hit directly.
                DeletedObjects = cSyncDBAccess.Tables.Queue.FindByQID(QID)
                If DeletedObjects IsNot Nothing Then
                    If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg("Deleting queue item for SubPath=""" & ftRequest.Subfolder & ftRequest.PrimaryFileName & """, QueueRow.QID=" & QID, True, True)
                    DeletedObjects.Delete()
                    m_DBQueueCount = m_DBQueueCount - 1
                    DeletedQueueRows = DeletedQueueRows + 1
                    ' Pushes the row deletion to the database immediately, so the cached table and
                    ' the Queue table stay in step.
                    cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.Queue)
                Else
                    ' SQL Server takes named parameters, while the other provider uses positional
                    ' ? markers and "Delete *" syntax. Both receive the same value array in
                    ' RelationId, QID order.
                    If cAdoNet.IsSqlServer Then
                        SqlCmd = "Delete FROM Queue WHERE RelationId=@RelationId AND QID = @QID"
                    Else
                        SqlCmd = "Delete * FROM Queue WHERE RelationId=? AND QID = ?"
                    End If
                    Dim ParmArray() As Object = New Object(1) {RelSet(.IdxRel, False).Id, QID}
                    Dim ParmNames() As String = New String(1) {"@RelationId", "@QID"}
                    DeletedQueueRows = cAdoNet.ExecuteCmd(SqlCmd, 1, 600, ParmArray, ParmNames, Nothing, False)
                    ' The count of affected rows decides how far m_DBQueueCount drops, so a row
                    ' that was already gone changes nothing.
                    m_DBQueueCount = m_DBQueueCount - DeletedQueueRows
                End If
            End With

            If cSPI.cSPILog.LogIsActive Then
                If DeletedQueueRows > 0 Then cSPI.cSPILog.InsertMsg(CStr(DeletedQueueRows) & " database Queue items deleted.", True, True)
            End If
            ' Any deletion flags the progress counts for recalculation.
            If DeletedQueueRows > 0 Then Progress.NeedRetryCounts = True

        Catch ex As Exception
            AssertDebugNotify(ex, "", MsgBoxStyle.OkOnly)
        Finally
            cSPI.SPI_RoutinePop(Rslt)
        End Try
    End Sub
    ''' <summary>
    ''' Clears queued work covered by a folder-and-subfolder scan. The in-memory journal queue is
    ''' always purged. Database rows are purged only when every root of the relation is currently
    ''' valid, and the request's own QID is kept. Errors are reported but not rethrown.
    ''' </summary>
    Private Sub PurgeQueueForFolderAndSubfolderScan(ByVal ftRequest As FileTaskRequest)
        Dim Rslt As Integer
        Dim DeletedQueueRows, DeletedDBQueueRows As Integer

        Try
            Rslt = cSPI.SPI_RoutinePush("SPISyncWatch.PurgeQueueForFolderAndSubfolderScan", SPIMsgManager.SPIMsgSource.IsPublic)
            DeletedQueueRows = cQueueMgr.JrnlPurgeForFolder(ftRequest)
            ' Example: a relation with 3 roots of which 2 are valid keeps its database rows, while
            ' 3 of 3 valid allows the subfolder purge.
            If RelSet(ftRequest.IdxRel, False).Roots.NumValidPaths = RelSet(ftRequest.IdxRel, False).Roots.Count Then
                DeletedDBQueueRows = PurgeQueueEntriesForSubfolders(RelSet(ftRequest.IdxRel, False).Id, ftRequest.Subfolder, ftRequest.QID.ToString)
            End If
            If cSPI.cSPILog.LogIsActive Then
                If (DeletedQueueRows > 0) OrElse (DeletedDBQueueRows > 0) Then cSPI.cSPILog.InsertMsg(CStr(DeletedQueueRows) & " queue items deleted, " & CStr(DeletedDBQueueRows) & " database queued items deleted.", True, True)
            End If
            If DeletedDBQueueRows > 0 Then Progress.NeedRetryCounts = True

        Catch ex As Exception
            AssertDebugNotify(ex, "", MsgBoxStyle.OkOnly)
        Finally
            cSPI.SPI_RoutinePop(Rslt)
        End Try
    End Sub

    ''' <summary>
    ''' Returns how many Queue rows for relation RelId had a path starting with Subfolder and were
    ''' deleted, counting cached rows plus rows removed directly in the database. QIDtoKeep is never
    ''' deleted. Unlike its callers, errors are rethrown.
    ''' </summary>
    Public Function PurgeQueueEntriesForSubfolders(ByVal RelId As Integer, ByVal Subfolder As String, ByVal QIDtoKeep As String) As Integer
        Dim Rslt As Integer
        Dim CheckPath As String
        Dim DeletedQueueRows As Integer
        PurgeQueueEntriesForSubfolders = 0

        Try
            Rslt = cSPI.SPI_RoutinePush("SPISyncWatch.PurgeQueueEntriesForSubfolders", SPIMsgManager.SPIMsgSource.IsPublic)
            ' SPI_RemoveLikeCharacters is applied before the trailing * wildcard is added, and
            ' both sides are upper-cased, so the VB Like test is a case-insensitive prefix match.
            ' Example: Subfolder "Docs" gives "DOCS*", which matches "docs\a.txt".
            CheckPath = cSPI.SPI_RemoveLikeCharacters(Subfolder).ToUpper & "*"

            For Each NextQueueRow As QueueRow In cSyncDBAccess.Tables.Queue.Rows
                With NextQueueRow
                    If .RelationId = RelId AndAlso .QID <> QIDtoKeep Then
                        ' A long path is split across four columns, so they are joined to rebuild
                        ' the full path before comparing.
                        Dim PathName As String = .QItemSubPath & .QItemSubPath2 & .QItemSubPath3 & .QItemSubPath4
                        If Right(PathName, 1) = "\" Then PathName = Mid$(PathName, 1, Len(PathName) - 1)
                        If PathName.ToUpper Like CheckPath Then
                            If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg("Deleting from database QID=" & .QID & ", RelationId=" & .RelationId & ", Path=" & PathName, True, True)
                            .Delete()
                            m_DBQueueCount = m_DBQueueCount - 1
                            PurgeQueueEntriesForSubfolders = PurgeQueueEntriesForSubfolders + 1
                        End If
                    End If
                End With
            Next
            ' One adapter update sends every deletion marked in the loop above.
            cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.Queue)

            ' This flag is set when some queue rows are not held in the cached table, so those
            ' rows can only be reached with SQL.
            If m_UncachedDBQueueEntries Then
                CheckPath = cAdoNet.SqlRemoveLikeCharacters(Subfolder)

                Dim Sql As String
                ' If the search path fits inside the first column, any matching row must begin in
                ' QItemSubPath alone, so the concatenation can be skipped.
                If Len(CheckPath) <= cSyncDBAccess.Tables.Queue.QItemSubPathColumn.MaxLength Then
                    'The subfolder path is not more than one field and we can save time
                    If cAdoNet.IsSqlServer Then
                        Sql = "DELETE FROM Queue WHERE RelationId=@RelationId And QID<>@QIDtoKeep AND QItemSubPath LIKE @LikePath + N'%'"
                    Else
                        Sql = "DELETE * FROM Queue WHERE RelationId=? And QID<>? AND QItemSubPath LIKE ? + '%'"
                    End If
                Else
                    If cAdoNet.IsSqlServer Then
                        Sql = "DELETE FROM Queue WHERE RelationId=@RelationId And QID<>@QIDtoKeep AND (QItemSubPath + QItemSubPath2 + QItemSubPath3 + QItemSubPath4) LIKE @LikePath + N'%'"
                    Else
                        Sql = "DELETE * FROM Queue WHERE RelationId=? And QID<>? AND (QItemSubPath + QItemSubPath2 + QItemSubPath3 + QItemSubPath4) LIKE ? + '%'"
                    End If
                End If
                Dim ParmArray() As Object = New Object(2) {RelId, QIDtoKeep, CheckPath}
                Dim ParmNames() As String = New String(2) {"@RelationId", "@QIDtoKeep", "@LikePath"}
                ' One parameter array serves both providers, because positional ? markers bind in
                ' the same RelationId, QIDtoKeep, LikePath order as the names.
                DeletedQueueRows = cAdoNet.ExecuteCmd(Sql, 1, 600, ParmArray, ParmNames, Nothing, False)
                m_DBQueueCount = m_DBQueueCount - DeletedQueueRows
                PurgeQueueEntriesForSubfolders = PurgeQueueEntriesForSubfolders + DeletedQueueRows
            End If

        Catch ex As Exception
            SPIMsgManager.SPI_AssertErrAttach(ex, "", "")
            Throw
        Finally
            cSPI.SPI_RoutinePop(Rslt)
        End Try
    End Function
    ''' <summary>
    ''' Removes queued items that sit directly in the request's folder, but not items in deeper
    ''' subfolders and not rows whose name ends in "*". The request's own QID is kept. Database rows
    ''' are touched only when the request itself is in the Queue table, while the journal queue is
    ''' always purged.
    ''' </summary>
    Private Sub PurgeQueueForSingleFolder(ByVal ftRequest As FileTaskRequest)
        Dim Rslt As Integer
        Dim DeletedQueueRows, DeletedDBQueueRows As Integer
        Dim DirectoryPath, DirectoryName, PathName, FileName As String

        Try
            Rslt = cSPI.SPI_RoutinePush("SPISyncWatch.PurgeQueueForSingleFolder", SPIMsgManager.SPIMsgSource.IsPublic)
            DeletedQueueRows = cQueueMgr.JrnlPurgeForFolder(ftRequest)
            If ftRequest.InQueueTable Then
                ' PathName holds the request's QID here; it is the row to keep.
                PathName = ftRequest.QID.ToString
                DirectoryPath = ftRequest.Subfolder.ToUpper

                For Each NextQueueRow As QueueRow In cSyncDBAccess.Tables.Queue.Rows
                    With NextQueueRow
                        If .RelationId = RelSet(ftRequest.IdxRel, False).Id AndAlso .QID <> PathName Then
                            DirectoryName = .QItemSubPath & .QItemSubPath2 & .QItemSubPath3 & .QItemSubPath4
                            ' A row ending in "\" is a folder entry. Its whole path is compared as
                            ' the directory, with an empty file name. Other rows are split into
                            ' directory and file parts.
                            If Right$(DirectoryName, 1) <> "\" Then
                                FileName = cSPI.SPI_GetFileFromPath(DirectoryName)
                                DirectoryName = cSPI.SPI_GetDirFromPath(DirectoryName, True)
                            Else
                                FileName = ""
                            End If
                            If DirectoryName.ToUpper = DirectoryPath Then
                                ' A "*" file name is a wildcard row, and it survives the purge.
                                If FileName <> "*" Then
                                    .Delete()
                                    m_DBQueueCount = m_DBQueueCount - 1
                                    DeletedDBQueueRows = DeletedDBQueueRows + 1
                                End If
                            End If
                        End If
                    End With
                Next
                cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.Queue)

                ' The SQL repeats the in-memory rules. LIKE path+'%' selects rows under the
                ' folder, NOT LIKE path+'%\%' drops rows with a further backslash (deeper levels),
                ' and the Right test keeps wildcard rows. Example: for "A\", "A\f.txt" is deleted,
                ' but "A\B\g.txt" and "A\*" are kept.
                If m_UncachedDBQueueEntries Then
                    DirectoryPath = cAdoNet.SqlRemoveLikeCharacters(ftRequest.Subfolder)
                    Dim Sql As String = ""
                    Dim DeletedQueueRows1 As Integer
                    If Len(DirectoryPath) <= cSyncDBAccess.Tables.Queue.QItemSubPathColumn.MaxLength Then
                        'The subfolder path is not more than one field and we can save time
                        If cAdoNet.IsSqlServer Then
                            Sql = "DELETE FROM Queue WHERE RelationId=@RelationId And QID<>@QIDtoKeep AND QItemSubPath LIKE @LikePath + N'%' AND (Not QItemSubPath LIKE @LikePath2 + N'%\%') "
                            Sql = Sql & "AND Right(QItemSubPath, 1) <> '*' "
                        Else
                            Sql = "DELETE * FROM Queue WHERE RelationId=? And QID<>? AND QItemSubPath LIKE ? + '%' AND (Not QItemSubPath LIKE ? + '%\%') "
                            Sql = Sql & "AND Right(QItemSubPath, 1) <> '*'"
                        End If
                    Else
                        If cAdoNet.IsSqlServer Then
                            Sql = "DELETE FROM Queue WHERE RelationId=@RelationId And QID<>@QIDtoKeep AND (QItemSubPath + QItemSubPath2 + QItemSubPath3 + QItemSubPath4) LIKE @LikePath + N'%' AND (Not (QItemSubPath + QItemSubPath2 + QItemSubPath3 + QItemSubPath4) LIKE @LikePath2 + N'%\%') "
                            Sql = Sql & "AND Right((QItemSubPath + QItemSubPath2 + QItemSubPath3 + QItemSubPath4), 1) <> '*' "
                        Else
                            Sql = "DELETE * FROM Queue WHERE RelationId=? And QID<>? AND (QItemSubPath + QItemSubPath2 + QItemSubPath3 + QItemSubPath4) LIKE ? + '%' AND (Not (QItemSubPath + QItemSubPath2 + QItemSubPath3 + QItemSubPath4) LIKE ? + '%\%') "
                            Sql = Sql & "AND Right((QItemSubPath + QItemSubPath2 + QItemSubPath3 + QItemSubPath4), 1) <> '*'"
                        End If
                    End If
                    ' DirectoryPath is supplied twice because the positional form has two separate
                    ' ? markers for the same path.
                    Dim ParmArray() As Object = New Object(3) {RelSet(ftRequest.IdxRel, False).Id, PathName, DirectoryPath, DirectoryPath}
                    Dim ParmNames() As String = New String(3) {"@RelationId", "@QIDtoKeep", "@LikePath", "@LikePath2"}
                    DeletedQueueRows1 = cAdoNet.ExecuteCmd(Sql, 1, 600, ParmArray, ParmNames, Nothing, False)
                    m_DBQueueCount = m_DBQueueCount - DeletedQueueRows1
                    DeletedDBQueueRows = DeletedDBQueueRows + DeletedQueueRows1
                End If
            End If

            If cSPI.cSPILog.LogIsActive Then
                If (DeletedQueueRows > 0) OrElse (DeletedDBQueueRows > 0) Then cSPI.cSPILog.InsertMsg(CStr(DeletedQueueRows) & " queue items deleted, " & CStr(DeletedDBQueueRows) & " database queued items deleted.", True, True)
            End If
            If DeletedDBQueueRows > 0 Then Progress.NeedRetryCounts = True

        Catch ex As Exception
            AssertDebugNotify(ex, "", MsgBoxStyle.OkOnly)
        Finally
            cSPI.SPI_RoutinePop(Rslt)
        End Try
    End Sub
    ''' <summary>
    ''' Releases the watch on folder record Index after it failed or went offline, and schedules a
    ''' retry. The record only counts as monitored while DirWatchIdx &gt; 0, so a second call for
    ''' the same record does nothing and m_NumDirsMonitored is decremented only once.
    ''' </summary>
    Private Sub MonitorWasDropped(ByRef Index As Integer, Optional ByRef PathOffline As Boolean = False, Optional ByRef ErrorMsg As String = "", Optional ByRef ErrFileName As String = "")
        Dim Rslt As Integer

        Rslt = cSPI.SPI_RoutinePush("SPISyncWatch.MonitorWasDropped", SPIMsgManager.SPIMsgSource.IsPublic)
        With m_DirRecs(Index)
            If .DirWatchIdx > 0 Then
                .DirWatchIdx = 0 'To "natural" state

                If Len(ErrorMsg) > 0 Then
                    ' The pending error is cleared because a dropped monitor is logged here as an
                    ' event, not raised as a failure.
                    cSPI.SPI_ErrClear() 'This is an expected error
                    cSyncCommon.LogEvent(EventSeverity.MajorError, EventCategory.FilePath, ErrorMsg, ErrFileName, False, .MonitorAgent.AgentName, False, 0L, 0D, -1, False, True)
                End If

                If Not .ServerItem Is Nothing Then
                    StopMonitorPath(Index, .MonitorAgent, PathOffline)
                    ' IdxRel is bounds-checked and the slot null-checked because the relation set
                    ' may have changed since the record was made.
                    If .IdxRel <= RelSet.Count Then
                        If RelSet(.IdxRel, False) IsNot Nothing Then
                            ' Marks this root invalid in its relation. This in turn blocks the
                            ' database subfolder purge, which needs all roots valid.
                            RelSet(.IdxRel, False).InvalidatePath(.RootIndex, True)
                            If Not .MonitorAgent.Connected Then
                                cSPI.cSPILog.InsertMsg("Agent=" & RelSet(.IdxRel, False).Roots.Item(.RootIndex).Agent.AgentName & ", LoggedOn=" & RelSet(.IdxRel, False).Roots.Item(.RootIndex).Agent.LoggedOntoAgent, True, True)
                            End If
                        End If
                    End If
                End If
                .MonitorAgent.RemoveMonitorId(.IdxRel, Index)

                ' Example: if PathRetryWait is 30 and the monitor-retry alarm is set 60 seconds
                ' out, the alarm is moved forward to 30 seconds. If it was already due sooner, it
                ' is left alone.
                .RetryTime = DateTime.UtcNow.AddSeconds(PathRetryWait)
                If m_AlarmTimes(EnumTimerAlarms.AlarmMonitorRetry) > .RetryTime Then
                    AddAlarm(.RetryTime, EnumTimerAlarms.AlarmMonitorRetry)
                End If

                m_NumDirsMonitored = m_NumDirsMonitored - 1
            End If
        End With
        cSPI.SPI_RoutinePop(Rslt)
    End Sub

    ''' <summary>
    ''' Removes every folder record and disposes the agent set. The queue mutex is held throughout,
    ''' so this cannot overlap with a journal-read flag check.
    ''' </summary>
    Private Sub StopMonitoring()
        Dim Rslt As Integer
        Dim Tv As Integer

        Try
            WriteQueueCollectionLock.WaitOne()
            Rslt = cSPI.SPI_RoutinePush("SPISyncWatch.StopMonitoring", SPIMsgManager.SPIMsgSource.IsPublic)

            ' Folder records are indexed from 1 through UBound.
            For Tv = 1 To UBound(m_DirRecs)
                RemoveFolderItem(Tv)
            Next
            If MonitorAgentSet IsNot Nothing Then
                ' A failure while disposing is recorded but not rethrown, so MonitorAgentSet is
                ' still cleared.
                Try
                    MonitorAgentSet.Dispose()
                Catch ex As Exception
                    SPIMsgManager.SPI_AssertErrAttach(ex, "", "")
                End Try
                MonitorAgentSet = Nothing
            End If

        Catch ex As Exception
            SPIMsgManager.SPI_AssertErrAttach(ex, "", "")
            Throw
        Finally
            ' The routine is popped before the mutex is released, and both happen even when an
            ' error is rethrown.
            cSPI.SPI_RoutinePop(Rslt)
            WriteQueueCollectionLock.ReleaseMutex()
        End Try
    End Sub

End Class
End Namespace
