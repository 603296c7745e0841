' Opens and closes the copy destinations of a file task. OpenDestination works out the destination
' name, including archive version names, and builds the open flags. It opens the file through
' OpenFile and registers the resulting FileIOItem in m_CopyLocalFileIOItems under the write side
' of m_LockCopyLocalFileIOItems. CloseDestinations holds the m_LockCopyDests mutex while it sends
' close or cancel requests to remote destinations in the background. It then closes each local
' destination by finding its FileIOItem through the path's FileIOGuid under the read lock. It
' waits up to five minutes for the remote replies and merges every outcome back into
' m_TaskRequest.ActionPaths by IdxPath.
Imports ZenlaLor.FileStreams
Imports ZenlaLor.FileTaskMeta
Imports ZenlaLor.FileTaskData
Imports System.Collections.Generic
Imports System.Data.SqlClient
Imports System.IO
Imports System.Linq
Imports System.Threading
Imports DorleTra
Imports DorleTra.MELRADEXCommonSource
Imports MELRADEXFileIOShared
Imports PelneVex.MELRADEXEnums
Imports AltaNix.ComServiceBase
Imports MELRADEXFileIOShared.MELRADEXPathInfo
Imports MELRADEXComServiceSetLib.ComServiceSet
Imports MELRADEXComServiceSetLib.ComServiceItem
Imports MELRADEXBrowseLib4.cDBScanLib4
Imports MELRADEXThrottleLib.AzureQueueThrottle
Imports DorleTra.MELRADEXCommon
Imports RalveTec

#Const MELRADEXTraceThread = True
Partial Friend Class FileTask
    Implements IDisposable



    ''' <summary>
    ''' Close all the destination paths for this task.(Copy only)
    ''' </summary>
    ''' <returns>Are all destinations closed sucessfully.</returns>
    ''' <remarks></remarks>
    Private Function CloseDestinations(ByVal CloseSuccess As Boolean, ByVal DeleteFiles As Boolean) As Boolean
        Dim rtn As Boolean = False
        Dim DestError As Boolean = False
        Dim RoutineId As Integer

        ' Every remote request's wait handle is collected here so the Finally block can release
        ' them even when the method fails part way.
        Dim WaitHandles As New List(Of Threading.WaitHandle)
        Try
            RoutineId = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".CloseDestinations", -2)

            ' Held for the whole close so the remote destination set is not changed meanwhile; the
            ' Finally block releases it on every exit path once it has been taken.
            m_LockCopyDests.WaitOne()
            Dim AsyncResults As New List(Of IAsyncResult)
            Dim caller As New FileIOService.AsyncSendRequestToRemotes(AddressOf FileIOService.cFileIOService.SendRequestToRemotes)

            ' Each remote destination gets a CopyClose or CopyCancel request, and the requests are
            ' all sent before any local file is closed, so remote and local closing overlap.
            For Each reqCopy In m_CopyRemoteDests.Values
                Dim request = reqCopy
                If CloseSuccess Then
                    request.FileAction = FileTaskRequest.ActionRequests.CopyClose
                Else
                    request.FileAction = FileTaskRequest.ActionRequests.CopyCancel
                End If
                If DeleteFiles Then
                    request.Flags = request.Flags Or FileTaskRequest.RequestFlags.DeleteFiles
                End If
                ' Buffers are cleared because a close or cancel carries no file data.
                request.Buffer = Nothing
                request.FileBuffers = Nothing
                PrepareRemoteDestRequest(reqCopy)
                ' A fresh RequestId lets each close request be told apart in the log from earlier
                ' requests sent to the same destination.
                request.RequestId = Guid.NewGuid
                If (cMELRADEX.cMELRADEXLog.LogIsActive) Then
                    cMELRADEX.cMELRADEXLog.InsertMsg($"Starting AsyncSendRequestToRemotes for RequestId={request.RequestId}, FileAction={request.FileAction}", True, True)
                End If
                m_RemoteRequestIsBusy = True
                ' The request is passed as the AsyncState so the reply loop below can get it back
                ' from the IAsyncResult with DirectCast.
                Dim iar As IAsyncResult = caller.BeginInvoke(reqCopy, request.ex, m_ParentSourceId, m_ParentSourceAgent, False, Nothing, reqCopy)
                AsyncResults.Add(iar)
                WaitHandles.Add(iar.AsyncWaitHandle)
            Next

            ' Only non-source paths still in the Started state are closed; paths that already
            ' finished or failed are left as they are.
            If m_CopyLocalDest IsNot Nothing Then
                For Each ActionPath In m_CopyLocalDest.ActionPaths.Where(Function(ap) ap IsNot Nothing)
                    If Not (ActionPath.IsSourcePath) AndAlso ActionPath.ActionResult = ActionPath.ActionResults.Started Then
                        Dim FileIO As FileIOItem = Nothing
                        Using RWLWait = MELRADEXReaderWriterWait.CreateReadLock(m_LockCopyLocalFileIOItems)
                            ' A started path with no registered FileIOItem cannot be closed, so it
                            ' counts as a destination error and the loop moves to the next path.
                            If m_CopyLocalFileIOItems.TryGetValue(ActionPath.FileIOGuid, FileIO) Then
                            Else
                                If (cMELRADEX.cMELRADEXLog.LogIsActive) Then
                                    cMELRADEX.cMELRADEXLog.InsertMsg($"FileIOItem {ActionPath.FileIOGuid} not found for path {FullPath(ActionPath)}", True, True)
                                End If
                                DestError = True
                                Continue For
                            End If
                        End Using

                        ' When the close fails, the failure is sorted by the category already set
                        ' on the path's ResultEx. The result is copied into the task's path only
                        ' when closing for success, because a cancel failure needs no further
                        ' reporting.
                        If Not (CloseFile(FileIO, ActionPath, DeleteFiles, CloseSuccess)) Then
                            If CloseSuccess Then

                                Select Case ActionPath.ResultEx.EventCategory
                                    ' A missing destination file is skipped entirely: the task
                                    ' path is not updated and DestError is not set.
                                    Case MELRADEXCommon.EventCategory.FileNotFound
                                        Continue For
                                    Case MELRADEXCommon.EventCategory.FileCannotBeAccessed
                                        ' An access denied error, a sharing violation, or error
                                        ' number -5 is reported as a locked destination.
                                        If cMELRADEX.MELRADEXErr_Number = -5 OrElse cMELRADEX.MELRADEXErr_Number = MELRADEX_Error_Values.Access_Denied OrElse cMELRADEX.MELRADEXErr_Number = MELRADEX_Error_Values.Sharing_violation Then
                                            ActionPath.ResultEx.EventCategory = MELRADEXCommon.EventCategory.DestinationLocked
                                            ActionPath.ResultEx.AddMessagePrefix(cMELRADEX.MELRADEXErr_Description & Environment.NewLine & "Failed to complete the file copy because the destination file appears to be open in another process or is locked. ")
                                        Else
                                            ActionPath.ResultEx.AddMessagePrefix(MELRADEXCommonSource.MELRADEX_Msg(486, {m_TaskRequest.FullPath(ActionPath.IdxPath, False)}))
                                        End If
                                        ' The path is marked Failed unless both of these hold: the
                                        ' error is the 100 percent locked one, and the primary
                                        ' file name is 8 to 12 characters long with "~" as its
                                        ' seventh character. For example, a 12-character name with
                                        ' "~" at index 6 that is fully locked keeps its current
                                        ' ActionResult.
                                        If cMELRADEX.MELRADEXErr_Number <> MELRADEX_Error_Values.File_cannot_be_copied_because_100_percent_locked OrElse
                                            (Len(m_TaskRequest.PrimaryFileName) > 12 OrElse Len(m_TaskRequest.PrimaryFileName) < 8 OrElse m_TaskRequest.PrimaryFileName.Substring(6, 1) <> "~") Then
                                            ActionPath.ActionResult = ActionPath.ActionResults.Failed
                                        End If
                                    Case MELRADEXCommon.EventCategory.CopyingCleaningDestFiles, MELRADEXCommon.EventCategory.DestinationInUseDuringCleanup
                                        ActionPath.ResultEx.AddMessagePrefix(MELRADEXCommonSource.MELRADEX_Msg(515, {}))
                                    Case MELRADEXCommon.EventCategory.CopyingNotAllDestinationFilesClosed
                                        ActionPath.ResultEx.AddMessagePrefix(MELRADEXCommonSource.MELRADEX_Msg(456, {}))
                                    Case MELRADEXCommon.EventCategory.RecoveryArchiveFailed
                                        ActionPath.ResultEx.AddMessagePrefix(MELRADEXCommonSource.MELRADEX_Msg(3480, {}))
                                    ' Any category not listed is turned into GeneralFailure, so
                                    ' the reported category is always one the task knows.
                                    Case Else
                                        ActionPath.ResultEx.EventCategory = MELRADEXCommon.EventCategory.GeneralFailure
                                        ActionPath.ResultEx.AddMessagePrefix(MELRADEXCommonSource.MELRADEX_Msg(431, {}))
                                End Select
                                m_TaskRequest.ActionPaths(ActionPath.IdxPath) = ActionPath.Clone
                            End If
                            DestError = True
                        Else
                            ' On a successful close, the path takes the running copy statistics
                            ' from the task's path and counts one more file.
                            If CloseSuccess Then
                                ActionPath.CopyStats = m_TaskRequest.ActionPaths(ActionPath.IdxPath).CopyStats
                                ActionPath.CopyStats.NumFiles += 1
                            End If
                            ' If the task's path already holds an error, the new result is only
                            ' logged as an event against it, so the earlier error is kept.
                            ' Otherwise the local path replaces the task's path when the local one
                            ' has moved past Started, or when both are still Started.
                            If m_TaskRequest.ActionPaths(ActionPath.IdxPath).ResultEx IsNot Nothing Then
                                If ActionPath.ResultEx IsNot Nothing Then
                                    CreatePathEvent(m_TaskRequest.ActionPaths(ActionPath.IdxPath), ActionPath.ResultEx.EventSeverity, ActionPath.ResultEx.EventCategory, "", ActionPath.ResultEx, Integer.MinValue)
                                End If
                            ElseIf (m_TaskRequest.ActionPaths(ActionPath.IdxPath).ActionResult = ActionPath.ActionResults.Started) AndAlso (ActionPath.ActionResult <> ActionPath.ActionResults.Started) Then
                                m_TaskRequest.ActionPaths(ActionPath.IdxPath) = ActionPath.Clone
                                ActionPath.ResultEx = Nothing
                            ElseIf (ActionPath.ActionResult = ActionPath.ActionResults.Started) AndAlso (m_TaskRequest.ActionPaths(ActionPath.IdxPath).ActionResult = ActionPath.ActionResults.Started) Then
                                m_TaskRequest.ActionPaths(ActionPath.IdxPath) = ActionPath.Clone
                            End If
                        End If
                    End If

                Next


            End If


            ' A nonzero count means remote requests were sent; without any, the wait and reply
            ' handling are skipped.
            If AsyncResults.Count Then
                Dim TimeOutTimespan = TimeSpan.FromMinutes(5)

                ' All remote replies share one five-minute limit. Any request still unfinished
                ' after that is treated as timed out, not waited on further.
                FileIOService.WaitOnAllHandles(WaitHandles, TimeOutTimespan)

                For Each iar As IAsyncResult In AsyncResults
                    Dim request = DirectCast(iar.AsyncState, FileTaskRequest)
                    Dim DestRequest As FileTaskRequest = Nothing
                    ' A request that did not finish in time has each started non-source path
                    ' marked TimedOut with an error event. EndInvoke is not called for it, since
                    ' that would block.
                    If Not (iar.IsCompleted) Then
                        For Each ActionPath In request.ActionPaths.Where(Function(ap) ap IsNot Nothing)
                            If Not (ActionPath.IsSourcePath) AndAlso ActionPath.ActionResult = ActionPath.ActionResults.Started Then
                                CreatePathEvent(ActionPath, MELRADEXCommon.EventSeverity.Error_, MELRADEXCommon.EventCategory.FileDestRequestTimedOut, String.Format(MELRADEXCommonSource.MELRADEX_Msg(5818, {}), TimeOutTimespan.TotalMinutes, ActionPath.ComServerName), Nothing, Integer.MinValue)
                                ActionPath.ActionResult = MELRADEXFileIOShared.ActionPath.ActionResults.TimedOut
                                m_TaskRequest.ActionPaths(ActionPath.IdxPath) = ActionPath.Clone
                                DestError = True
                            End If
                        Next
                        Continue For
                    End If


                    Dim ex As DorleTra.MELRADEXException = Nothing
                    ' If EndInvoke reports failure, the original request is used in its place, so
                    ' the merge below still has paths to read. Its exception is stored back on the
                    ' request.
                    If Not (caller.EndInvoke(DestRequest, ex, iar)) Then
                        DestRequest = request
                    End If
                    request.ex = ex
                    For Each ActionPath In DestRequest.ActionPaths.Where(Function(ap) ap IsNot Nothing)
                        If ActionPath.ActionResult <> ActionPath.ActionResults.None AndAlso Not (ActionPath.IsSourcePath) Then
                            ' A Canceled or Started path that carries an error, its own or the
                            ' request's, is raised to Warning. Canceled without an error is then
                            ' set back to Started, which is not counted as a destination error.
                            If (ActionPath.ActionResult = ActionPath.ActionResults.Canceled) OrElse (ActionPath.ActionResult = ActionPath.ActionResults.Started) Then

                                If ActionPath.ResultEx IsNot Nothing OrElse DestRequest.ex IsNot Nothing Then
                                    ActionPath.ActionResult = ActionPath.ActionResults.Warning
                                    If ActionPath.ResultEx Is Nothing Then ActionPath.ResultEx = DestRequest.ex
                                End If
                            End If

                            If ActionPath.ActionResult = ActionPath.ActionResults.Canceled Then
                                ActionPath.ActionResult = ActionPath.ActionResults.Started
                            ElseIf ActionPath.ActionResult = ActionPath.ActionResults.Warning Then
                                If ActionPath.ResultEx Is Nothing AndAlso DestRequest.ex IsNot Nothing Then
                                    ActionPath.ResultEx = DestRequest.ex
                                End If

                                ' Any Warning outcome makes the whole close report failure.
                                DestError = True
                            End If

                            If CloseSuccess Then ActionPath.CopyStats = m_TaskRequest.ActionPaths(ActionPath.IdxPath).CopyStats
                            ' This is the same merge rule as for local paths, except that a remote
                            ' path still in Started is not copied over.
                            If m_TaskRequest.ActionPaths(ActionPath.IdxPath).ResultEx IsNot Nothing Then
                                If ActionPath.ResultEx IsNot Nothing Then
                                    CreatePathEvent(m_TaskRequest.ActionPaths(ActionPath.IdxPath), ActionPath.ResultEx.EventSeverity, ActionPath.ResultEx.EventCategory, "", ActionPath.ResultEx, Integer.MinValue)
                                End If
                            ElseIf (m_TaskRequest.ActionPaths(ActionPath.IdxPath).ActionResult = ActionPath.ActionResults.Started) AndAlso (ActionPath.ActionResult <> ActionPath.ActionResults.Started) Then
                                m_TaskRequest.ActionPaths(ActionPath.IdxPath) = ActionPath.Clone
                                ActionPath.ResultEx = Nothing
                            End If
                        End If
                    Next
                Next
            End If


        Catch ex As Exception
            ' Unexpected exceptions are recorded on the task and make the method return False
            ' instead of passing the exception up.
            CreateTaskException(ex)
            DestError = True
        Finally
            m_RemoteRequestIsBusy = False
            m_LockCopyDests.ReleaseMutex()
            ReleaseWaitHandles(WaitHandles)
            ' The result is False if any local or remote destination failed, timed out, or threw.
            rtn = Not (DestError)
            cMELRADEX.MELRADEX_RoutinePop(RoutineId)
        End Try

        Return rtn
    End Function

    ''' <summary>
    ''' Open a file IO task to a destination. copy
    ''' </summary>
    ''' <param name="ActnPath">Action to open the file for</param>
    ''' <param name="SourceHandle">Handle opened by vss or md to read the file</param>
    ''' <returns>Did the file open</returns>
    ''' <remarks></remarks>
    Private Function OpenDestination(ByVal ActnPath As ActionPath, ByVal SourceHandle As IntPtr, ByVal OriginFileTaskId As Guid) As Boolean
        Dim rtn As Boolean = False
        Dim FileIO As FileIOItem = Nothing
        Dim RoutineId As Integer
        Try
            cMELRADEX.LogTaskId = m_TaskRequest.JobDisplayId
            RoutineId = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".OpenDestination", -2)
            Dim ThisFile As MELRADEXPathInfo
            ' Archive-version paths get a versioned destination name. Other paths use their plain
            ' full path.
            If (ActnPath.Flags And ActionPath.ActionPathFlags.GetArchiveVersion) <> 0 Then
                ' Folder destinations first have their parent folders created. A failure there is
                ' reported as an event, but the open is still attempted.
                If ActnPath.StorageType = MELRADEXCoreObjectTypes.Folder Then

                    Dim directoryexists = False
                    Dim DestinationPathCreated = False
                    If Not MakeNestedDirs(ActnPath, directoryexists, DestinationPathCreated, Nothing) Then
                        CreatePathEvent(ActnPath, MELRADEXCommon.EventSeverity.Error_, MELRADEXCommon.EventCategory.CantOpenParent, String.Format(MELRADEXCommonSource.MELRADEX_Msg(4975, {}), FullPath(ActnPath)), Nothing, Integer.MinValue)
                    End If
                    ' Without NewFile, a unique archive name is picked and the chosen version is
                    ' written back to the path. NewFile is then set, so a later open of the same
                    ' path builds the name from that stored version instead of picking a new one.
                    If (ActnPath.Flags And ActionPath.ActionPathFlags.NewFile) = 0 Then
                        Dim ArchVersion As Integer = ActnPath.ArchiveVersion
                        Dim ArchType = ArchInternalTypes.DateVersion
                        If cMELRADEX.IsMFT Then ArchType = ArchInternalTypes.MFTDateVersion
                        ThisFile = New MELRADEXPathInfo(ArchiveBuildUniqueName(ActnPath, FullPath(ActnPath), ArchType, ArchVersion), False, False, ActnPath.RootPath.Length, False, 0, "")
                        ActnPath.ArchiveVersion = ArchVersion
                        ActnPath.Flags = ActnPath.Flags Or ActionPath.ActionPathFlags.NewFile
                    Else
                        ' With NewFile already set, the name is rebuilt from the stored
                        ' ArchiveVersion, so the same archive file is opened again.
                        Dim ArchType = ArchInternalTypes.DateVersion
                        If cMELRADEX.IsMFT Then ArchType = ArchInternalTypes.MFTDateVersion
                        ThisFile = New MELRADEXPathInfo(ArchiveBuildName(FullPath(ActnPath), ActnPath.ArchiveVersion, ArchType), False, False, ActnPath.RootPath.Length, False, 0, "")
                    End If
                Else
                    ' For non-folder archive paths, a unique name is picked only when NewFile is
                    ' not set. The versioned name is only used when IsMFT is true; otherwise the
                    ' plain full path is opened, though the version and NewFile flag are still
                    ' recorded.
                    Dim ThisFileTemp As MELRADEXPathInfo = Nothing
                    If (ActnPath.Flags And ActionPath.ActionPathFlags.NewFile) = 0 Then
                        Dim ArchType = ArchInternalTypes.DateVersion
                        If cMELRADEX.IsMFT Then ArchType = ArchInternalTypes.MFTDateVersion
                        Dim ArchVersion As Integer = ActnPath.ArchiveVersion
                        ThisFileTemp = New MELRADEXPathInfo(ArchiveBuildUniqueName(ActnPath, FullPath(ActnPath), ArchType, ArchVersion), False, False, ActnPath.RootPath.Length, False, 0, "")
                        ActnPath.ArchiveVersion = ArchVersion
                        ActnPath.Flags = ActnPath.Flags Or ActionPath.ActionPathFlags.NewFile
                    End If

                    If cMELRADEX.IsMFT Then
                        If ThisFileTemp Is Nothing Then
                            ThisFile = New MELRADEXPathInfo(ArchiveBuildName(FullPath(ActnPath), ActnPath.ArchiveVersion, ArchInternalTypes.MFTDateVersion), False, False, ActnPath.RootPath.Length, False, 0, "")
                        Else
                            ThisFile = ThisFileTemp
                        End If
                    Else
                        ThisFile = New MELRADEXPathInfo(FullPath(ActnPath), False, False, ActnPath.RootPath.Length, False, 0, "")
                    End If
                End If
            Else
                ThisFile = New MELRADEXPathInfo(FullPath(ActnPath), False, False, ActnPath.RootPath.Length, False, 0, "")
            End If

            ' Every destination open carries CopyDest. Both branches below create the file with
            ' CreateAlways.
            Dim OpenFlags As MELRADEXFileRequest.MELRADEX_File_Request_Flags = ActnPath.OpenFlags
            OpenFlags = OpenFlags Or MELRADEXFileRequest.MELRADEX_File_Request_Flags.CopyDest
            Dim eCreationFlags As CreationFlags = CreationFlags.OpenFile
            ' Without Overwrite_Read_Only_Files, Do_Not_Overwrite_Folder_or_File is added. With
            ' it, the source path's open flags are merged in.
            If (OpenFlags And MELRADEXFileRequest.MELRADEX_File_Request_Flags.Overwrite_Read_Only_Files) = 0 Then
                OpenFlags = OpenFlags Or MELRADEXFileRequest.MELRADEX_File_Request_Flags.Do_Not_Overwrite_Folder_or_File
                eCreationFlags = CreationFlags.CreateAlways
            Else
                eCreationFlags = CreationFlags.CreateAlways
                OpenFlags = OpenFlags Or m_TaskRequest.ActionPaths(m_TaskRequest.SourcePathIdx).OpenFlags
            End If

            ' The destination takes the path's new IO attributes with RandomAccess added and
            ' NoBuffering removed.
            Dim OpenFileIOFlags As FileFlags =
                ((ActnPath.SuperOpenParams.NewIOAttributes Or FileFlags.RandomAccess) And Not (FileFlags.NoBuffering))

            ' An empty SQLSeedFile means no seed. A seed is set either from the prior archive
            ' version or from the path's SQL seed file name, and either way File_Is_Seed is added
            ' to the flags.
            Dim SQLSeedFile As String = ""
            'This is a archive created differental or cumulative 
            If ((ActnPath.Flags And ActionPath.ActionPathFlags.GetArchiveVersion) <> 0) AndAlso
                ((OpenFlags And MELRADEXFileRequest.MELRADEX_File_Request_Flags.Overwrite_Archive_Files) <> 0) Then

                OpenFlags = OpenFlags Or MELRADEXFileRequest.MELRADEX_File_Request_Flags.File_Is_Seed
                Dim ArchType = ArchInternalTypes.DateVersion
                If cMELRADEX.IsMFT Then ArchType = ArchInternalTypes.MFTDateVersion
                SQLSeedFile = ArchiveBuildName(FullPath(ActnPath), ActnPath.ArchiveVersionPrior, ArchType)

            ElseIf Not (String.IsNullOrEmpty(ActnPath.SQLSeedFileName)) Then

                OpenFlags = OpenFlags Or MELRADEXFileRequest.MELRADEX_File_Request_Flags.File_Is_Seed
                ' The seed file is looked for under the destination root plus the task's
                ' subfolder.
                SQLSeedFile = ActnPath.RootPath & m_TaskRequest.Subfolder & ActnPath.SQLSeedFileName

            End If


            ' The FileIOItem is created before the open so the Finally block can dispose it if the
            ' open fails.
            FileIO = FileIOItem.CreateFileIOItem(JobState, OriginFileTaskId, DataBlockSize, ThreadPoolClass)
            FileIO.TraceLogId = m_TaskRequest.JobDisplayId
            Dim FileAccess = AccessFlags.GENERIC_WRITE
            Dim FileShare As ShareFlags = ShareFlags.None
            ' When read-only files may be overwritten, the destination is opened for read and
            ' write and shared for delete. Otherwise it is write-only with no sharing.
            If (ActnPath.OpenFlags And MELRADEXFileRequest.MELRADEX_File_Request_Flags.Overwrite_Read_Only_Files) <> 0 Then
                FileAccess = AccessFlags.GENERIC_READ Or AccessFlags.GENERIC_WRITE
                FileShare = ShareFlags.ShareDelete
            End If

            Dim FileId As Int64 = 0
            Dim InstanceId As Int64 = 0
            Dim SourceFileId As Int64 = 0
            ' File and instance ids are read only when IsMFT is true and the source index points
            ' at an existing path. Otherwise all three ids stay 0.
            If cMELRADEX.IsMFT AndAlso (m_TaskRequest.SourcePathIdx >= 0) AndAlso (m_TaskRequest.SourcePathIdx <= UBound(m_TaskRequest.ActionPaths)) AndAlso (m_TaskRequest.ActionPaths(m_TaskRequest.SourcePathIdx) IsNot Nothing) Then
                FileId = m_TaskRequest.ActionPaths(m_TaskRequest.SourcePathIdx).FileId
                InstanceId = m_TaskRequest.ActionPaths(m_TaskRequest.SourcePathIdx).InstanceId
                SourceFileId = ActnPath.FileId
            End If

            ' Any journal lock on the destination is released before the open, keyed by the
            ' upper-case full path.
            MELRADEXJrnlBus.ReleaseDestinationFileLock(FullPath(ActnPath).ToUpperInvariant)

            Dim RetryOpen As Boolean
            ' The loop makes at most two attempts. If the first attempt fails while a source
            ' handle is set, it retries once with the handle cleared. A second failure then has no
            ' handle to clear and is sorted below.
            Do
                RetryOpen = False
                'send open request to dest
                Dim TimeStamp = HighResTimer()
                ' The recovery time is converted from file time and back, so any value OpenFile
                ' leaves in it is stored on the path.
                Dim RecoveryLastWriteTime As Date = Date.FromFileTimeUtc(ActnPath.FileRecoveryLastWriteTime)
                Dim Opened As Boolean = OpenFile(FileIO, ActnPath, ThisFile, FileAccess, SourceHandle, FileShare, eCreationFlags, OpenFileIOFlags, OpenFlags, SQLSeedFile, ActnPath.FileRecoverySize, 0, False, False, 0, RecoveryLastWriteTime, FileId, InstanceId, SourceFileId)
                ActnPath.FileRecoveryLastWriteTime = RecoveryLastWriteTime.ToFileTimeUtc
                If Not (Opened) Then
                    If SourceHandle <> Nothing Then
                        SourceHandle = Nothing
                        RetryOpen = True
                    Else
                        ' An optional file that does not exist is reported as information and
                        ' marked FailedWarn, not failed.
                        If (OpenFlags And MELRADEXFileRequest.MELRADEX_File_Request_Flags.Optional_File_Does_Not_Exist) <> 0 Then
                            CreatePathEvent(ActnPath, MELRADEXCommon.EventSeverity.Info, MELRADEXCommon.EventCategory.FileNotFound, MELRADEXCommonSource.MELRADEX_Msg(4996, {}), Nothing, Integer.MinValue)
                            ActnPath.ActionResult = ActionPath.ActionResults.FailedWarn
                            Exit Try
                        ElseIf ((OpenFlags And MELRADEXFileRequest.MELRADEX_File_Request_Flags.File_Version_Not_Same_As_Source)) <> 0 Then
                            Dim err As String = "The file was added after this copy a copy action was queued. "
                            Dim Path2 As New MELRADEXPathInfo(FullPath(ActnPath), False, False, 0, False, 0, "")
                            ' Names of exactly 12 characters containing "~" get an extra message,
                            ' and their ActionResult is left unchanged.
                            If Path2.FileNameAndExt.Contains("~") AndAlso Path2.FileNameAndExt.Length = 12 Then
                                err &= MELRADEXCommonSource.MELRADEX_Msg(470, {cMELRADEX.MELRADEXErr_Description})
                            End If
                            CreatePathEvent(ActnPath, MELRADEXCommon.EventSeverity.Info, MELRADEXCommon.EventCategory.FileNewerThanFileBeingCopied, err, Nothing, Integer.MinValue)
                            ' Do not send 8.3 file errors
                            If Not (Path2.FileNameAndExt.Contains("~") AndAlso Path2.FileNameAndExt.Length = 12) Then
                                ActnPath.ActionResult = ActionPath.ActionResults.FailedWarn
                            End If
                            Exit Try
                        Else
                            ' Any other open failure invalidates the copy for this path. Exit Try
                            ' leaves rtn False, so the Finally block disposes the FileIOItem.
                            InvalidateFileCopy(ActnPath, MELRADEXCommonSource.MELRADEX_Msg(2465, {}), Nothing)
                            Exit Try
                        End If
                    End If
                End If
            Loop While RetryOpen

            ' The final flags are stored on the path, so later stages see the flags the file was
            ' actually opened with.
            ActnPath.OpenFlags = OpenFlags
            rtn = True
        Catch ex As Exception
            ' An exception is recorded as an information event of FileCannotBeOpened, and the
            ' method returns False.
            CreatePathEvent(ActnPath, MELRADEXCommon.EventSeverity.Info, MELRADEXCommon.EventCategory.FileCannotBeOpened, "", ex, Integer.MinValue)
        Finally
            ' Registration uses the write lock that CloseDestinations reads under. The GUID is
            ' written to both the local and the task copies of the path, so either copy can find
            ' the FileIOItem.
            Using RWLWait = MELRADEXReaderWriterWait.CreateWriteLock(m_LockCopyLocalFileIOItems)
                If rtn Then
                    ActnPath.FileIOGuid = FileIO.FileIOGuid
                    m_TaskRequest.ActionPaths(ActnPath.IdxPath).FileIOGuid = FileIO.FileIOGuid
                    m_CopyLocalFileIOItems.Add(FileIO.FileIOGuid, FileIO)
                End If
            End Using
            If Not (rtn) Then
                ' If CreateFileIOItem itself threw, FileIO is still Nothing and there is nothing
                ' to dispose.
                If FileIO IsNot Nothing Then
                    FileIOItem.DisposeFileIOClass(FileIO)
                End If
            End If
            cMELRADEX.MELRADEX_RoutinePop(RoutineId)
        End Try

        Return rtn
    End Function

End Class
