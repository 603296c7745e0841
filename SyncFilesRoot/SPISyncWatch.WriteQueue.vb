Imports System.Runtime.InteropServices
Imports System.IO
Imports System.threading
Imports SPICommonLib.SPICommon
Imports SPICommonLib.WindowsAPIs
Imports SPISystemSet
Imports SyncObjSecurityLib.SyncRoot
Imports SyncCommonLib.SyncCommon
Imports SPIDBLib.SPIDB
Imports SyncDBLib.SyncDB
Imports SPIAgentSetLib.SPIAgentItem
Imports QuaroTo.SPIServerTypes
Imports SPIMessageTypes.SPI_MsgTypes
Imports SyncFileTaskLib.SyncFileTask
Imports SyncObjSecurityLib.SyncRoot.SecErrorType
Imports SyncQMgrLib
Imports SyncUtilLib
Imports System.Transactions
Imports Rebex.Net
Imports SPIEMailLib

Imports SyncFilesRoot.SPIMsgManager

Namespace SyncFilesRoot
    Partial Friend Class SPISyncWatch
        Implements IDisposable

        ''' <summary>
        ''' Works out the queue time for one change event, drops events that need no work, and sends
        ''' the rest to the work queue or the database queue. The reason for every skip is logged.
        ''' </summary>
        Private Sub WriteQueueItem(ByVal ChangeEvent As MonitorChangeEvents, _
                                   ByVal MonitorIndex As Integer, _
                                   ByVal MonGUID As Guid, _
                                   ByVal IdxRel As Integer, _
                                   ByVal RelId As Integer, _
                                   ByVal SubPath As String, _
                                   ByVal ModFolder As Boolean, _
                                   ByVal MonTimeStampDate As Date, _
                                   ByVal MonUSN As Long, _
                                   ByVal MonJournalId As Long, _
                                   ByVal MonReason As USN_ReasonCodes, _
                                   ByVal MonFRN As Long, _
                                   ByVal FileLockHeld As Boolean, _
                                   ByVal ChangeFlags As SPIDMChange_MonFlags2)
            Dim RetStr As String = ""
            Dim SkipEvent As String = ""
            Dim MonDataSt As String = "Unknown"
            Static SPIStartTime As Date = Date.UtcNow
            Dim h As Integer
            Dim FileName As String
            Dim EventLastLocalPath As String
            Dim EventTime As Date
            Dim ActionReq As FileTaskRequest
            Dim FolderEvent As Boolean
            Dim SkipEventNow As Boolean
            Dim QueueTime As Date
            Dim Copied As Boolean
            Dim QueueDateCopy As Date
            Dim PathTmp As String
            Dim DupPathIdxRel As String
            Dim JrnlWorkCount As Integer
            Dim iSlash As Integer
            Dim SPIFindDataFile As SPIFindData
            Dim HasBackslash As Boolean
            Dim ActiveChangeFlags As SPIDMChange_MonFlags2
            Dim iPos As Integer
            Try
                h = cSPI.SPI_RoutinePush("SPISyncWatch.WriteQueueItem", -2)
                SubPath = RTrim(SubPath)

                If MonTimeStampDate <> #1/1/1900# Then
                    EventTime = MonTimeStampDate
                    If FileLockHeld = False And MonReason = 0 Then
                        ' The agent's clock difference is removed only for plain events. Lock
                        ' events and events with a reason code keep the stamped time.
                        EventTime -= m_DirRecs(MonitorIndex).MonitorAgent.AgentTimeDiff
                    End If

                Else
                    EventTime = Date.UtcNow
                End If
                If SubPath.EndsWith("*.*") Then
                    ' "dir\*.*" is cut to "dir\*", so the trailing "*" check below treats both
                    ' forms as a folder event.
                    SubPath = Mid(SubPath, 1, Len(SubPath) - 2)

                End If

                FolderEvent = SubPath.EndsWith("*")

        
                ' Queue times here are fixed dates rather than computed ones. Held locks get a
                ' date far in the future. A root-wide folder event ("*") gets an earlier date than
                ' a folder event for a subfolder.
                If FileLockHeld Then
                    QueueTime = #6/1/2059#
                ElseIf FolderEvent Then
                    If SubPath = "*" Then
                        QueueTime = #1/2/2002#
                    Else
                        QueueTime = #1/3/2002#
                    End If
                Else
                    Dim EventDelay As Double
                    EventDelay = RelSet.PriorityDefs.EventDelay(PriorityIdx)
                    If EventDelay < 5 Then
                        EventDelay = 5
                    End If
                    ' A create that has not yet been closed waits at least 30 seconds. All other
                    ' events wait at least 5 seconds.
                    If (MonReason And USN_ReasonCodes.USN_REASON_CLOSE) = 0 Then
                        If (MonReason And USN_ReasonCodes.USN_REASON_FILE_CREATE) <> 0 Then
                            If EventDelay < 30 Then
                                EventDelay = 30
                            End If
                        End If
                    End If
                    If ModFolder Then
                        If ChangeEvent = MonitorChangeEvents.DeleteFolder_ChangeEvent Or ChangeEvent = MonitorChangeEvents.ModifyFolder_ChangeEvent Then

                            SkipEventNow = True
                        End If
                    End If

                    ' Events stamped at or before the first call of this method on this instance
                    ' get no delay. SPIStartTime is a Static local, so it is set only once.
                    If EventTime <= SPIStartTime Then
                        QueueTime = EventTime
                    Else
                        QueueTime = EventTime.AddSeconds(EventDelay)
                    End If
                    ' A time already in the past is replaced by a fixed date. Events being skipped
                    ' now get 1/1/2010 and all others get 1/2/2010.
                    If QueueTime < Date.UtcNow Then
                        QueueTime = #1/2/2010#
                        If SkipEventNow Then
                            QueueTime = #1/1/2010#
                        End If
                    Else
                        Dim AllowableFuture As Date
                        AllowableFuture = Date.UtcNow.AddMinutes(3)
                        If QueueTime >= AllowableFuture Then
                            If SkipEventNow = False Then
                                ' A time three or more minutes ahead is moved to the next whole
                                ' minute: one minute is added and the seconds are cut off.
                                ' Example: 10:05:42 becomes 10:06:42, then 10:06:00. The result is
                                ' never earlier than the computed time and at most one minute
                                ' later.
                                QueueTime = CDate(QueueTime.AddMinutes(1).ToString("yyyy/MM/dd HH:mm"))
                            End If
                        End If
                    End If
                End If
                If Not m_DirRecs(MonitorIndex).Volume Is Nothing Then

                    MonDataSt = m_DirRecs(MonitorIndex).Volume.VolumeKey
                End If

                ' The root part is cut off to give a path relative to the root. Example: Path
                ' "C:\data\sub" with RootPathLen 7 and SubPath "a.txt" gives "\sub\a.txt".
                EventLastLocalPath = Mid(m_DirRecs(MonitorIndex).Path & "\" & SubPath, m_DirRecs(MonitorIndex).RootPathLen + 1)
                If ModFolder Then
                    If FolderEvent Then
                        If Right$(EventLastLocalPath, 1) <> "\" Then
                            EventLastLocalPath = EventLastLocalPath & "\"
                        End If
                    End If
                End If

                If cSPI.cSPILog.LogIsActive Then
                    ' Errors while building the log text are swallowed so that logging can never
                    ' stop the event from being queued.
                    Try
                        JrnlWorkCount = cQueueMgr.JrnlWorkQueueCount(EventTime)
                        With m_DirRecs(MonitorIndex)
                            RetStr = "MonIdx=" & MonitorIndex & ", IdxRel=" & IdxRel & ", RelationId=" & RelId & ", ChangeEvent=" & ChangeEvent.ToString & ", MonReason=" & MonReason.ToString & ", ChangeFlags=" & ChangeFlags.ToString & vbCrLf & _
                                "EventTime.ToLocalTime=" & EventTime.ToLocalTime & ", QueueTime.ToLocalTime=" & QueueTime.ToLocalTime & String.Format(", FRN=0x{0:x}", MonFRN) & vbCrLf & _
                                "VolumeKey=" & MonDataSt & String.Format(", USN=0x{0:x}", MonUSN) & ", JournalId=" & MonJournalId & ", Prior Queue=" & JrnlWorkCount & ", DBQueue=" & m_DBQueueCount & ", Folder=" & ModFolder & vbCrLf & _
                                "FileLockHeld=" & FileLockHeld & ", MonGUID=" & MonGUID.ToString & vbCrLf & _
                                "ServerName=" & .ServerItem.ServerName
                            If RelSet.Count = 0 OrElse RelSet(IdxRel) Is Nothing Then
                                RetStr = RetStr & ", Path=<root not valid> " & SubPath

                            Else
                                RetStr = RetStr & _
                                ", Path=" & RelSet(.IdxRel).Roots.Item(.RootIndex).Path & _
                            EventLastLocalPath
                            End If
                        End With

                    Catch ex As Exception

                    End Try
                End If

                ' Lock events are still handled after the job has ended or been cancelled.
                If FileLockHeld = False Then
                    If cSyncCommon.SyncStatus = SyncStsTypes.SyncEnded OrElse _
                        cSyncCommon.SyncStatus = SyncStsTypes.SyncCancelled Then

                        SkipEvent = "Relation/Job has finished. "
                        Exit Try
                    End If
                End If
                If IdxRel = 0 Then

                    Beep()
                    SkipEvent = "IdxRel = 0. "
                    Exit Try
                End If
                If Len(EventLastLocalPath) = 0 OrElse _
                    EventLastLocalPath = "\" Then

                    SkipEvent = "Event to root folder. "
                    Exit Try

                End If
                SPIFindDataFile = New SPIFindData
                SPIFindDataFile.ftModified = 0
                SPIFindDataFile.Attributes = 0

                PathTmp = EventLastLocalPath
                ' A trailing backslash is what marks the entry as a directory. It is removed
                ' before the name is split off.
                HasBackslash = (Right$(PathTmp, 1) = "\")
                If HasBackslash = True Then
                    PathTmp = Mid(PathTmp, 1, Len(PathTmp) - 1)
                    SPIFindDataFile.Attributes = SPIFindDataFile.Attributes Or SPICommonLib.WindowsAPIs.FileAttributes.Directory
                End If

                FileName = cSPI.SPI_GetFileFromPath(PathTmp)
                Dim SPIDirPath As String
                ' The directory part keeps its trailing backslash. Example: "\sub\a.txt" gives
                ' "\sub\".
                SPIDirPath = Left$(PathTmp, Len(PathTmp) - Len(FileName))

                If FolderEvent = False AndAlso FileLockHeld = False Then
                    Dim RuleForFile As Boolean
                    Dim DeleteRule As Boolean

                    ' The file name is passed in upper case and the folder in lower case. A False
                    ' result means no rule covers the file.
                    If RelSet(IdxRel).Rules.ProcessFile(SPIFindDataFile, _
                        UCase$(FileName), _
                        RuleForFile, _
                        DeleteRule, _
                        iPos, _
                        ArchInternalTypes.UnKnown, _
                        SPIDirPath.ToLower, _
                        QueueDateCopy, _
                        False) = False Then
                        SkipEvent = "No Rule applies. "
                        SkipEventNow = True
                        Exit Try

                    End If
                    If iPos Then

                        ' A Skip rule drops the event only when RuleForFile and DeleteRule are
                        ' both False.
                        If RelSet(IdxRel).Rules.Item(iPos).Method = RuleMethods.Skip AndAlso _
                    RuleForFile = False AndAlso _
                    DeleteRule = False Then
                            SkipEvent = "Skip Rule applies. "
                            SkipEventNow = True
                            Exit Try

                        Else
                            With RelSet(IdxRel).Rules.Item(iPos)
                                ' If the matched rule filters on date or size, the rule index is
                                ' dropped. The find data built above has no modified time or size
                                ' to test those filters against.
                                If .DateRelative OrElse _
                                    .DateLow > #2/1/1900#.ToFileTime OrElse _
                                    .DateHigh < #12/1/2099#.ToFileTime OrElse _
                                    .FilterFileSize <> 0 Then
                                    iPos = 0
                                End If
                            End With

                        End If
                    End If
                End If

                Dim EventLastLocalPath_LCase As String
                EventLastLocalPath_LCase = LCase$(EventLastLocalPath)
                If FileLockHeld = False Then

                    If SyncRunMode <> SyncRunModes.Audit Then
                        ' The busy-file filter is checked for files, and for folders only when the
                        ' event is not a delete or rename.
                        If (HasBackslash = False Or _
                            (MonReason And (USN_ReasonCodes.USN_REASON_FILE_DELETE Or USN_ReasonCodes.USN_REASON_RENAME_OLD_NAME Or USN_ReasonCodes.USN_REASON_RENAME_NEW_NAME)) = 0) Then
                            If cQueueMgr.SearchEventFilter(m_DirRecs(MonitorIndex).IdxRel, EventLastLocalPath, m_DirRecs(MonitorIndex).MonitorAgent.AgentIndex, EventTime) = True Then

                                If m_FlushingChangeJournal Then
                                    SkipEvent = "Event for busy file while flushing journal. "
                                Else
                                    SkipEvent = "Event for busy file. "
                                End If
                                SkipEventNow = True
                                Exit Try
                            End If
                        End If
                    End If

                End If

                If Len(m_SyncDBDirAndFile) > 0 Then
                    Select Case Right$(EventLastLocalPath_LCase, 4)
                        Case ".ldb", ".mdb"

                            If Len(EventLastLocalPath_LCase) - Len(m_SyncDBDirAndFile) - 3 > 0 Then
                                ' The database file name is matched against the text just before
                                ' the last four characters, so m_SyncDBDirAndFile must be lower
                                ' case and hold neither the dot nor the extension. Example: for a
                                ' path of 20 characters and a name of 10, the match starts at 20 -
                                ' 10 - 3 = 7 and takes characters 7 to 16, and ".mdb" or ".ldb"
                                ' fills 17 to 20.
                                If Mid$(EventLastLocalPath_LCase, Len(EventLastLocalPath_LCase) - Len(m_SyncDBDirAndFile) - 3, Len(m_SyncDBDirAndFile)) = m_SyncDBDirAndFile Then

                                    SkipEvent = "Event for Jet database. "
                                    SkipEventNow = True
                                    Exit Try
                                End If

                            End If
                        Case Else
                            If ModFolder AndAlso _
                                RelSet.Count > 0 AndAlso _
                                RelSet(m_DirRecs(MonitorIndex).IdxRel) IsNot Nothing Then
                                DupPathIdxRel = LCase$(RelSet(m_DirRecs(MonitorIndex).IdxRel).Roots.Item(m_DirRecs(MonitorIndex).RootIndex).Path) & _
                                    EventLastLocalPath_LCase & "\"
                                ' The drive letter ("c:\sync\db\" becomes "\sync\db\") or the
                                ' server name ("\\srv\share\db\" becomes "\share\db\") is removed
                                ' so the path compares with m_SyncDBFolder, which must use the
                                ' same form.
                                If Mid$(DupPathIdxRel, 2, 1) = ":" Then
                                    DupPathIdxRel = Mid$(DupPathIdxRel, 3)
                                ElseIf Left$(DupPathIdxRel, 2) = "\\" Then
                                    iSlash = InStr(3, DupPathIdxRel, "\")
                                    If iSlash > 0 Then
                                        DupPathIdxRel = Mid$(DupPathIdxRel, iSlash)
                                    End If
                                End If

                                If DupPathIdxRel = m_SyncDBFolder Then

                                    SkipEvent = "Event for Jet database folder. "
                                    SkipEventNow = True
                                    Exit Try
                                End If
                            End If
                    End Select
                End If
                If SPIDirPath.ToLower.EndsWith("~~SureSync.tmp\".ToLower) Then
                    SkipEvent = "Event for temporary folder. "
                    SkipEventNow = True
                    Exit Try

                End If
                ActiveChangeFlags = ChangeFlags And SPIDMChange_MonFlags2.MaskActiveBits
                ActionReq = CreateJrnlWorkItem(RelSet(m_DirRecs(MonitorIndex).IdxRel), _
                    m_DirRecs(MonitorIndex).RootIndex, _
                    SPIDirPath, _
                    FileName, _
                    HasBackslash, _
                    QueueTime, _
                    EventTime, _
                    ChangeEvent, _
                    MonReason, _
                    MonFRN, _
                    MonUSN, _
                    MonTimeStampDate, _
                    MonGUID, _
                    FileLockHeld, _
                    MonitorIndex, _
                    iPos, _
                    ActiveChangeFlags)

                ' Events with an FRN, or with a held lock, go to the in-memory work queue. Others
                ' go to the database queue unless the journal is being flushed.
                If MonFRN <> 0 Or FileLockHeld Then

                    If FileLockHeld Then

                        ' A close event for a held lock on a file with an extension is dropped
                        ' once the open file has been tested, so the lock can be tested again
                        ' later.
                        If (ActionReq.Flags And FileTaskRequest.RequestFlags.Tested_Open_File) <> 0 Then
                            If (ActionReq.MonReason And USN_ReasonCodes.USN_REASON_CLOSE) <> 0 Then
                                Dim FileExt As String
                                FileExt = IO.Path.GetExtension(ActionReq.PrimaryFileName)

                                If Len(FileExt) > 0 Then
                                    SkipEvent = "Ignoring lock close so lock can be tested later. "
                                    ActionReq.Dispose()
                                    ActionReq = Nothing
                                    Exit Try

                                End If

                            End If
                        End If

                    End If
                    ' When the request is not queued it is disposed here. Copied tells a rename
                    ' merge apart from a duplicate.
                    If cQueueMgr.QueueJrnlWork(ActionReq, Copied, False) Then

                        If (ActionReq.Flags And FileTaskRequest.RequestFlags.Test_Locks) <> 0 Then
                            m_TestLocksEvent.Set()
                        End If
                    Else
                        If Copied Then
                            SkipEvent = "Merged Rename New into Rename Old. "
                        Else
                            SkipEvent = "Duplicate event. "
                        End If
                        ActionReq.Dispose()
                        ActionReq = Nothing
                        SkipEventNow = True
                    End If
                Else
                    If m_FlushingChangeJournal Then
                        SkipEvent = "Event without FRN while Flushing Journal. "
                        ActionReq.Dispose()
                        ActionReq = Nothing
                        SkipEventNow = True
                    Else

                        ' Passing #1/1/1900# keeps the request's own WhenToProcess.
                        QueueRequestToDBQueue(ActionReq, True, #1/1/1900#, True)
                        If cSPI.cSPILog.LogIsActive Then
                            RetStr = RetStr & " (to database)"
                        End If
                    End If
                End If

            Catch ex As Exception
                SPI_AssertErrAttach(ex, "", "")
                cSyncCommon.LogEvent(EventSeverity.IntermediateFailure, EventCategory.CantQueueFileSystemWatcherEvent, SPI_Msg(3543), "", False, "", False, 0, 0, -1, False, True)
                SkipEvent = SkipEvent & "Exception thrown. "
            Finally
                If cSPI.cSPILog.LogIsActive Then
                    If Len(SkipEvent) > 0 Then
                        cSPI.cSPILog.InsertMsg("-->Ignoring Event. " & SkipEvent & RetStr, True, True)
                    Else
                        cSPI.cSPILog.InsertMsg("--->Queuing " & RetStr, True, True)
                    End If
                End If
                If Len(SkipEvent) > 0 AndAlso SkipEventNow AndAlso _
                    SyncRunMode <> SyncRunModes.Audit AndAlso _
                        MonUSN Then
                    With m_DirRecs(MonitorIndex).Volume

                        .USNProcessingComplete(m_DirRecs(MonitorIndex).IdxRel, MonUSN, MonTimeStampDate)
                    End With
                End If
                cSPI.SPI_RoutinePop(h)
            End Try

        End Sub

        ''' <summary>
        ''' Adds a request to the list waiting to be written to the database queue table. Each
        ''' queued record gets a new QID and has InQueueTable set.
        ''' </summary>
        Public Sub QueueRequestToDBQueue(ByVal ftRequest As FileTaskRequest, _
                                          Optional ByVal NeedClone As Boolean = True, _
                                          Optional ByVal NewWhenToProcess As Date = #1/1/1900#, Optional ByVal QueueOriginal As Boolean = False, Optional ByVal RetryReason As EventCategory = EventCategory.NoCategory)

            ' A request without a file name throws and nothing is queued.
            If Len(ftRequest.PrimaryFileName) = 0 Then
                Throw New ApplicationException("Missing file name in request. ")
            End If
            Dim Qid As Guid
            Qid = System.Guid.NewGuid()
            If NewWhenToProcess = #1/1/1900# Then
                NewWhenToProcess = ftRequest.WhenToProcess
            End If

            Dim NewName As String
            NewName = ""
            With ftRequest
                ' The rename target is read only when TriggerPathIdx lies inside ActionPaths.
                If (.TriggerPathIdx >= 0) AndAlso (Not .ActionPaths Is Nothing) AndAlso (.TriggerPathIdx <= UBound(.ActionPaths)) Then
                    NewName = .ActionPaths(.TriggerPathIdx).NewFileName
                End If
            End With

            Dim ActionReq2 As FileTaskRequest
            Dim ActionPathCopy As FileTaskRequest.ActionPath

            If cSPI.cSPILog.LogIsActive Then
                cSPI.cSPILog.InsertMsg(String.Format("QueueRequestToDBQueue for SubPathAndFile={0} " & vbCrLf & _
                                                     "for local time={1}, NeedClone={2}, OldQid={3}, NewQid={4}, QueueOriginal={5}, NewName={6}", _
                                                     ftRequest.Subfolder & ftRequest.PrimaryFileName, _
                                                     NewWhenToProcess.ToLocalTime, NeedClone, ftRequest.QID.ToString, Qid.ToString, QueueOriginal, NewName), True, True)
            End If

            ' Only requests queued while the sync is in progress are counted.
            If cSyncCommon.SyncStatus = SyncStsTypes.SyncInProgress Then
                RelSet.NumQueuedMustProcess += 1
            End If

            ' All enqueues for one request happen under one lock, so its records are added
            ' together.
            SyncLock m_NeedToWriteLock
                If NeedClone Then

                    ' The copy gets the new QID and zeroed FRN and USN values. The request passed
                    ' in is left unchanged unless QueueOriginal is set.
                    ActionReq2 = ftRequest.Clone(False, False)
                    ActionReq2.QID = Qid
                    ActionReq2.InQueueTable = True
                    ActionReq2.WhenToProcess = NewWhenToProcess
                    ActionReq2.RetryReason = RetryReason

                    For Each ActionPathCopy In ActionReq2.ActionPaths

                        ActionPathCopy.FRN = 0
                        ActionPathCopy.USN = 0
                    Next


                    m_NeedToWriteQueue.Enqueue(ActionReq2)
                    ' With QueueOriginal, the request passed in also goes to the in-memory work
                    ' queue with the same QID as the copy. The result of that call is not checked.
                    If QueueOriginal Then
                        ftRequest.QID = Qid
                        ftRequest.InQueueTable = True
                        ftRequest.WhenToProcess = NewWhenToProcess
                        cQueueMgr.QueueJrnlWork(ftRequest, False, False)

                    End If
                Else

                    ' Without a clone, the request passed in is itself changed and enqueued.
                    ftRequest.QID = Qid
                    ftRequest.InQueueTable = True
                    ftRequest.WhenToProcess = NewWhenToProcess
                    ftRequest.RetryReason = RetryReason
                    m_NeedToWriteQueue.Enqueue(ftRequest)
                End If

                ' A rename target gets its own record with a separate QID, and its folder and file
                ' name are taken from NewName.
                If Len(NewName) Then
                    Dim ActionReq3 As FileTaskRequest

                    ActionReq3 = ftRequest.Clone(False, False)
                    ActionReq3.QID = System.Guid.NewGuid
                    ActionReq3.InQueueTable = True
                    ActionReq3.WhenToProcess = NewWhenToProcess
                    ActionReq3.RetryReason = RetryReason
                    ActionReq3.Subfolder = cSPI.SPI_GetDirFromPath(NewName, True)
                    ActionReq3.PrimaryFileName = cSPI.SPI_GetFileFromPath(NewName)
                    For Each ActionPathCopy In ActionReq3.ActionPaths

                        ActionPathCopy.FRN = 0
                        ActionPathCopy.USN = 0
                    Next

                    m_NeedToWriteQueue.Enqueue(ActionReq3)
                End If
            End SyncLock

        End Sub
    End Class
End Namespace
