' Runs one file task request from start to finish and always returns or releases it in its Finally
' block. The request is prepared first: its readiness and response flags are cleared, the busy
' action paths are counted, a hash provider is chosen, and the origin routing fields are saved and
' blanked. Next, token privileges are set for the action type and for each local path, and the
' FileAction value selects a Process handler. The Finally block restores the routing fields and
' turns a cancel or exception into per-path results. It then balances the active-copy counter,
' sends the response, and tears down the queues, the inter-task thread and the copy state shared
' through the m_ fields.
#If Not UNICODE_CLEAN Then
#Const UNICODE_CLEAN = False
#End If

Imports MELRADEXCommonSource.cMELRADEX
Imports PelneVex.MELRADEXEnums
Imports PelneVex.CLOSE_FILE_REQUEST.MELRADEX_Close_File_Request_Flags
Imports PelneVex.FIND_FILES_REQUEST.MELRADEX_Find_File_Flags
Imports PelneVex.FILE_ATTRIBUTE_DATA.MELRADEX_FileAttributes
Imports PelneVex.FILE_BASIC_INFO.MELRADEX_Attribute_Flags
Imports PelneVex.WinAPIs
Imports MELRADEXFileIOShared.FileUtilityRequest
Imports MELRADEXFileIOShared.FileUtility
Imports MELRADEXFileIOShared.FileUtilityResponse
Imports MELRADEXFileIOShared.MELRADEXFileUtility
Imports MELRADEXFileIOShared.MELRADEXFileRequest
Imports DorleTra.MELRADEXReaderWriterWait
Imports MELRADEXCommonSource
Imports DorleTra.MELRADEXCommon
Imports DorleTra.MELRADEXException
Imports MELRADEXFileIOShared.ActionPath
Imports MELRADEXFileIOShared.FileTaskRequest
Imports MELRADEXFileIOShared.FileTaskRequest.RequestFlags
Imports MELRADEXFileIOShared.MELRADEXVolumeInfoData
Imports MELRADEXFileIOShared.MELRADEXFindData
Imports MELRADEXLicenseLib4.MELRADEXCrypto.Hash
Imports MELRADEXFileIOShared.MELRADEXFtp
Imports DorleTra.MELRADEXLog
Imports System.Threading.Thread
Imports DorleTra
Imports PelneVex

Partial Friend Class FileTask : Implements IDisposable

    '===================================
    '==
    '== FileTask.ProcessRequest
    '==
    Friend Sub ProcessRequest()
        ' This routine name is pushed onto the routine stack below and popped as the last step of
        ' the outer Finally.
        Dim cRoutine As String = ModuleName & ".ProcessRequest"
        Dim RoutineId As Integer
        ' This starts True and is only recomputed after the privilege setup. An early exit or
        ' exception before that point therefore still sends the request back from the Finally
        ' block.
        Dim IsResponseRequired As Boolean = True
        ' This becomes True only right after NumActiveFileCopiesIncrement(1), and the Finally
        ' block decrements only when it is True. Each increment is therefore matched by exactly
        ' one decrement, even when the copy handler throws.
        Dim IsCopyAction As Boolean = False
        ' This counts every non-null path still marked Busy, the source path included. The copy
        ' and compare cases need at least 2 (a source and one destination); most other cases need
        ' at least 1.
        Dim NumBusyPaths As Integer

        Try

            ' add extra blank line so that new request is split from last request (for easier reading)
            cMELRADEXLog.InsertMsg("", True, True)
            RoutineId = cMELRADEX.MELRADEX_RoutinePush(cRoutine, -2)

            ' Get some soon used fields
            m_ThreadIdForRequest = CurrentThread.ManagedThreadId
            ' Only ReadyForNextAction and ResponsePending are cleared here, and all other request
            ' flags are kept. For example, Flags = CreateHash1 Or ResponsePending becomes just
            ' CreateHash1.
            m_TaskRequest.Flags = m_TaskRequest.Flags And Not (RequestFlags.ReadyForNextAction Or RequestFlags.ResponsePending)

            ' This counts only busy paths that are not the source. A busy source plus two busy
            ' destinations gives NumBusyPaths = 3 and m_NumberOfDestinations = 2.
            m_NumberOfDestinations = 0
            For Each ap In m_TaskRequest.ActionPaths.Where(Function(p) p IsNot Nothing)
                If ap.ActionResult = ActionPath.ActionResults.Busy Then
                    NumBusyPaths += 1
                    If ap.IsSourcePath = False Then m_NumberOfDestinations += 1
                    ' NonBlocking is removed from each busy path's open flags, so every open made
                    ' for this request uses the blocking mode.
                    ap.OpenFlags = ap.OpenFlags And Not MELRADEX_File_Request_Flags.NonBlocking
                End If
            Next

            ' CreateHash1 takes precedence over CreateHash2, and SHA256 is used when neither flag
            ' is set. The copy and compare cases below replace this choice with
            ' FileIOItem.BestHashProvider.
            If m_TaskRequest.Flags And RequestFlags.CreateHash1 Then
                m_HashProvider = Provider.CRC64
            ElseIf m_TaskRequest.Flags And RequestFlags.CreateHash2 Then
                m_HashProvider = Provider.CRC16
            Else
                m_HashProvider = Provider.SHA256
            End If

            ' The origin identity is saved here so that the Finally block can put it back on the
            ' same request object, which is returned as the response.
            m_ParentSourceId = m_TaskRequest.SourceId
            m_ParentSourceAgent = m_TaskRequest.ServiceItem
            m_ParentAccessName = m_TaskRequest.OriginServiceAccessName
            m_ParentServerName = m_TaskRequest.OriginComServerName

            ' log the fact this is a new request and its contents
            If cMELRADEXLog.LogIsActive Then cMELRADEXLog.InsertMsg(String.Format("Processing Request. NumBusyPaths={0:n0}, HashProvider={1}", NumBusyPaths, m_HashProvider) &
                    Environment.NewLine & m_TaskRequest.ToString(),
                    True, True)

            ' Blank these out to catch any code which tries to echo back on completion.
            '   By convention, these should only be added at the point a request is sent back.
            m_TaskRequest.SourceId = Guid.Empty
            m_TaskRequest.ServiceItem = Nothing

            ' A request that already carries an exception is not processed. The Finally block
            ' still runs: because ex is set, every busy path is marked Skipped with that
            ' exception, and a response is sent because IsResponseRequired is still True.
            If m_TaskRequest.ex IsNot Nothing Then Exit Sub

            ' PassThrough requests are only forwarded, so no privileges are set for them and they
            ' are not logged as busy copy actions.
            If m_TaskRequest.FileAction <> ActionRequests.PassThrough Then
                ' before we process any requests, we need to make sure the impersonation tokens (thread and process tokens),
                ' have all the privileges we need
                Dim RequiredTokenPrivileges As MELRADEXEnums.TokenPrivileges = Nothing
                ' The mask chosen here is later intersected with each path's own required
                ' privileges. Actions with an empty Case leave it as Nothing, which is zero, so
                ' the intersection for them is zero.
                Select Case m_TaskRequest.FileAction
                    Case ActionRequests.CopyFile_Dest, ActionRequests.DeltaFile_Dest, ActionRequests.Alter_File_Dest, ActionRequests.Rename_File,
                        ActionRequests.ArchiveAppend, ActionRequests.ArchiveAlter, ActionRequests.Compare_File_Dest, ActionRequests.Create_File_Dest,
                        ActionRequests.OpenFiles, ActionRequests.CloseFiles, ActionRequests.DeltaFile_PrepareToCopy, ActionRequests.ArchiveCreate,
                        ActionRequests.CopyClose, ActionRequests.CopyCancel
                        ' dest privileges: required for write and bypass check (SE_RESTORE_PRIVILEGE), change owner and security info (SE_TAKE_OWNERSHIP_PRIVILEGE)
                        RequiredTokenPrivileges = MELRADEXEnums.TokenPrivileges.SE_SECURITY_PRIVILEGE Or MELRADEXEnums.TokenPrivileges.SE_CHANGE_NOTIFY_PRIVILEGE Or
                            MELRADEXEnums.TokenPrivileges.SE_BACKUP_PRIVILEGE Or MELRADEXEnums.TokenPrivileges.SE_RESTORE_PRIVILEGE Or
                            MELRADEXEnums.TokenPrivileges.SE_TAKE_OWNERSHIP_PRIVILEGE
                    ' Existence checks and seed reads get only the change-notify privilege.
                    Case ActionRequests.FileExists, ActionRequests.FolderExists, ActionRequests.DeltaFile_Seed
                        ' required for read
                        RequiredTokenPrivileges = MELRADEXEnums.TokenPrivileges.SE_CHANGE_NOTIFY_PRIVILEGE

                    ' Unlike the other cases, these actions also apply the mask at once to the
                    ' request's ComServerName, before the per-path loop runs.
                    Case ActionRequests.FindData, ActionRequests.Delete_Tempfiles
                        ' required for setting change owner
                        RequiredTokenPrivileges = MELRADEXEnums.TokenPrivileges.SE_SECURITY_PRIVILEGE Or MELRADEXEnums.TokenPrivileges.SE_CHANGE_NOTIFY_PRIVILEGE Or
                            MELRADEXEnums.TokenPrivileges.SE_TAKE_OWNERSHIP_PRIVILEGE
                        If Not ThreadPoolClass.SetPrivileges(RequiredTokenPrivileges, m_TaskRequest.ComServerName) Then Exit Select

                    ' Deletes, file utilities and block-info writes ask only for the backup
                    ' privilege from the paths.
                    Case ActionRequests.Delete_File, ActionRequests.ArchiveDelete, ActionRequests.WriteFileBlockInfo, ActionRequests.FileUtility,
                        ActionRequests.ArchiveDeleteMFT
                        ' Client May have specified tokens or not, no need to return to client, but do use for setting priv on local service
                        RequiredTokenPrivileges = MELRADEXEnums.TokenPrivileges.SE_BACKUP_PRIVILEGE

                    ' None of these cases adds a privilege, so RequiredTokenPrivileges stays zero.
                    Case ActionRequests.Close_Files

                    Case ActionRequests.CopyFile_Request

                    Case ActionRequests.ServerInfo

                    Case ActionRequests.PathInfo

                    Case ActionRequests.VolumeInfo
                        'Client May have specified tokens or not, no need to return to client, but do use for setting priv on local service

                    Case ActionRequests.Copy_Request_Response

                End Select

                ' set privileges on the associated impersonated server name for the create, alter, delete, rename, read and write actions
                For Each ap As ActionPath In m_TaskRequest.ActionPaths.Where(Function(p) p IsNot Nothing)
                    ' Privileges are only set for busy, non-FTP paths with StorageType 0 whose
                    ' ComServerName matches the request's ComServerName. The name comparison
                    ' ignores case. All other paths are skipped here.
                    If ap.ActionResult = ActionPath.ActionResults.Busy AndAlso ap.IsFTP = False AndAlso ap.StorageType = 0 AndAlso
                            String.Compare(ap.ComServerName, m_TaskRequest.ComServerName, True) = 0 Then

                        ' The default is the intersection. For example, a path that requires
                        ' BACKUP, RESTORE and SECURITY on a destination action gets all three.
                        ' Outside MFT mode, with no SuperOpenParams or a SecInfo of None, tp is
                        ' instead reset to the path's full requirement minus SECURITY,
                        ' TAKE_OWNERSHIP and RESTORE, which for that path leaves BACKUP only.
                        Dim tp As MELRADEXEnums.TokenPrivileges = (ap.RequiredPrivileges And RequiredTokenPrivileges)
                        If Not cMELRADEX.IsMFT Then
                            If IsNothing(ap.SuperOpenParams) OrElse ap.SuperOpenParams.SecInfo = SECURITY_INFORMATION.None Then
                                tp = ap.RequiredPrivileges And Not (MELRADEXEnums.TokenPrivileges.SE_SECURITY_PRIVILEGE Or MELRADEXEnums.TokenPrivileges.SE_TAKE_OWNERSHIP_PRIVILEGE Or
                                    MELRADEXEnums.TokenPrivileges.SE_RESTORE_PRIVILEGE)
                            End If
                        End If

                        ' The privileges go to the path's ServerName, not to the ComServerName
                        ' used in the filter above.
                        ThreadPoolClass.SetPrivileges(tp, ap.ServerName)
                    End If

                Next

                ' Busy copy actions are logged by RequestId and removed again in the Finally
                ' block. TryAdd leaves an existing entry unchanged when the key is already
                ' present.
                If m_TaskRequest.IsCopyAction Then
                    With m_TaskRequest
                        '-- 2.3.x+ Log Item
                        JobState.BusyCopyActions.TryAdd(.RequestId, $"FileAction={ .FileAction}, SubPath={ .NodeItemId}{ .PrimaryFileName}, RequestId={ .RequestId}")
                    End With
                End If
            End If

            ' The PassThrough branch can still force this to True when forwarding fails.
            IsResponseRequired = cFileIOService.IsResponseRequired(m_TaskRequest)
            ' set the blocksize in use for this job -- required to accomplish per loop
            SetBlocksize(0)

            Select Case m_TaskRequest.FileAction

                Case ActionRequests.CopyFile_Dest, ActionRequests.DeltaFile_Dest

                    ' Copies to a destination use the item-level best provider, whatever the
                    ' request's hash flags say.
                    m_HashProvider = FileIOItem.BestHashProvider

                    ' A folder copy only creates the folder. It does not touch the active-copy
                    ' counter, so IsCopyAction stays False.
                    If m_TaskRequest.IsFolder Then
                        ProcessCreateFolder()
                    Else
                        ' just return if there is not at least one destination or if the source path is not there
                        If NumBusyPaths < 2 OrElse m_TaskRequest.ActionPaths(m_TaskRequest.SourcePathIdx).ActionResult <> ActionPath.ActionResults.Busy Then
                            ' With fewer than two busy paths there is no source and destination
                            ' pair. For example, a busy source alone gives 1, and every busy path
                            ' is marked NotPerformed.
                            MarkAllBusyPathsAction(ActionPath.ActionResults.NotPerformed)
                            Exit Sub
                        End If

                        ' only process request if there is at least one destination and the source path is present
                        cFileIOService.NumActiveFileCopiesIncrement(1) ' increment copy file action
                        ' This is set right after the increment so that the Finally block
                        ' decrements the counter and queues any delayed copies.
                        IsCopyAction = True

                        ProcessCopyFile()
                    End If

                Case ActionRequests.Compare_File_Dest
                    ' just return if there is not at least one destination or if the source path is not there
                    If NumBusyPaths < 2 OrElse m_TaskRequest.ActionPaths(m_TaskRequest.SourcePathIdx).ActionResult <> ActionPath.ActionResults.Busy Then
                        MarkAllBusyPathsAction(ActionPath.ActionResults.NotPerformed)
                        Exit Sub
                    End If
                    ' For a compare, the provider is only overridden after the path checks have
                    ' passed.
                    m_HashProvider = FileIOItem.BestHashProvider

                    cFileIOService.NumActiveFileCopiesIncrement(1) ' increment copy file action
                    IsCopyAction = True
                    ProcessCompareFile()

                Case ActionRequests.Delete_File

                    ' With no busy path there is nothing to delete, so any remaining paths are
                    ' marked NotPerformed.
                    If NumBusyPaths < 1 Then
                        MarkAllBusyPathsAction(ActionPath.ActionResults.NotPerformed)
                        Exit Sub
                    End If

                    ProcessDelete()

                Case ActionRequests.Alter_File_Dest

                    ' Same guard as for delete: an alter needs at least one busy path.
                    If NumBusyPaths < 1 Then
                        MarkAllBusyPathsAction(ActionPath.ActionResults.NotPerformed)
                        Exit Sub
                    End If

                    ProcessAlter()

                Case ActionRequests.ArchiveAppend

                    ' An archive append needs at least one busy path.
                    If NumBusyPaths < 1 Then
                        MarkAllBusyPathsAction(ActionPath.ActionResults.NotPerformed)
                        Exit Sub
                    End If
                    ProcessArchiveAdd()

                Case ActionRequests.ArchiveAlter, FileTaskRequest.ActionRequests.ArchiveCreate
                    If NumBusyPaths < 1 Then
                        MarkAllBusyPathsAction(ActionPath.ActionResults.NotPerformed)
                        Exit Sub
                    End If

                    ' The archive type is chosen in two steps. A file gives Alter_File, while a
                    ' folder or an ArchiveCreate gives Alter_Folder. In MFT mode these become
                    ' Alter_FileMFT or Alter_FolderMFT, so an ArchiveCreate under MFT ends as
                    ' Alter_FolderMFT.
                    Dim archiveprocess As MELRADEXEnums.ArchInternalTypes = MELRADEXEnums.ArchInternalTypes.Alter_File

                    If m_TaskRequest.IsFolder OrElse m_TaskRequest.FileAction = ActionRequests.ArchiveCreate Then
                        archiveprocess = MELRADEXEnums.ArchInternalTypes.Alter_Folder
                    End If

                    If cMELRADEX.IsMFT Then
                        archiveprocess = MELRADEXEnums.ArchInternalTypes.Alter_FileMFT

                        If m_TaskRequest.IsFolder OrElse m_TaskRequest.FileAction = ActionRequests.ArchiveCreate Then
                            archiveprocess = MELRADEXEnums.ArchInternalTypes.Alter_FolderMFT
                        End If
                    End If

                    ProcessArchiveAlter(archiveprocess)

                Case ActionRequests.ArchiveDelete, ActionRequests.ArchiveDeleteMFT
                    If NumBusyPaths < 1 Then
                        MarkAllBusyPathsAction(ActionPath.ActionResults.NotPerformed)
                        Exit Sub
                    End If

                    Dim archiveprocess2 As MELRADEXEnums.ArchInternalTypes = MELRADEXEnums.ArchInternalTypes.Delete_File
                    ' Either ArchiveDeleteMFT or a folder target selects Delete_Folder. There is
                    ' no separate MFT type in this branch.
                    If m_TaskRequest.FileAction = ActionRequests.ArchiveDeleteMFT OrElse m_TaskRequest.IsFolder Then
                        archiveprocess2 = MELRADEXEnums.ArchInternalTypes.Delete_Folder
                    End If

                    ProcessArchiveDelete(archiveprocess2)

                Case ActionRequests.Rename_File

                    ' A rename needs at least one busy path.
                    If NumBusyPaths < 1 Then
                        MarkAllBusyPathsAction(ActionPath.ActionResults.NotPerformed)
                        Exit Sub
                    End If

                    ProcessRename()

                Case ActionRequests.Create_File_Dest

                    ' Create_File_Dest reuses the same folder handler as a folder copy.
                    If m_TaskRequest.IsFolder Then
                        ProcessCreateFolder()
                    Else
                        ProcessCreateFile()
                    End If

                Case ActionRequests.FileExists
                    ProcessFileExists()

                Case ActionRequests.FolderExists
                    ProcessFolderExists()

                Case ActionRequests.OpenFiles
                    ProcessOpenFiles()

                Case ActionRequests.WriteFileBlockInfo
                    ' Block writes are rejected here as a task exception rather than being
                    ' processed.
                    CreateTaskException(New ApplicationException("WriteFileBlock not supported in FileTask"))

                Case ActionRequests.Close_Files, ActionRequests.CloseFiles, ActionRequests.CopyClose, ActionRequests.CopyCancel
                    ' A copy's destinations are closed as copied (CopyClose) or cancelled (CopyCancel).
                    If m_TaskRequest.FileAction = ActionRequests.CopyCancel Then CancelAction = True
                    ' CancelAction also matters in the Finally block. There it attaches a cancel
                    ' warning if no exception is present, and it disposes the FileIO items of
                    ' every path.
                    ProcessCloseFiles()

                Case ActionRequests.FindData
                    ' Find requests take their privileges and server name from the FindData
                    ' object, not from the action paths.
                    Dim findData As MELRADEXFileIOShared.MELRADEXFindData = m_TaskRequest.FindData

                    ' set the correct privileges according to the paths in the request
                    ThreadPoolClass.SetPrivileges(findData.RequiredPrivileges, findData.ServerName)

                    Select Case findData.RequestType

                        Case MELRADEXFindData.MELRADEXFindData_Requests.FindFirst
                            ProcessFindFirst(findData)

                        Case MELRADEXFindData.MELRADEXFindData_Requests.FindNext
                            ProcessFindNext(findData)

                        Case MELRADEXFindData.MELRADEXFindData_Requests.FindClose
                            ProcessFindClose(findData)

                        Case MELRADEXFindData.MELRADEXFindData_Requests.GetFindData
                            ProcessGetFindData(findData)

                        Case Else
                            ' Any other find request type is reported as a task exception, and the
                            ' Finally block then marks the busy paths.
                            CreateTaskException(New ApplicationException("Invalid FindData request type passed."))
                    End Select

                Case ActionRequests.PathInfo
                    ProcessPathInfo()

                Case ActionRequests.ServerInfo
                    ProcessServerInfo()

                Case ActionRequests.VolumeInfo
                    ProcessVolumeInfo(m_TaskRequest.VolumeInfo)

                Case ActionRequests.CopyFile_Request

                    ' For each busy destination path, the FileIOItem is looked up by its guid. A
                    ' path whose item is missing gets an ErrDataLoss path event and is not added
                    ' to the local list.
                    For Each ap As ActionPath In m_TaskRequest.ActionPaths.Where(Function(p) p IsNot Nothing)
                        If ap.IsSourcePath OrElse ap.ActionResult <> ActionPath.ActionResults.Busy Then Continue For
                        Dim dpClass As FileIOItem = FileIOItem.GetFileIOClass(ap.FileIOGuid, ThreadPoolClass)

                        If dpClass Is Nothing Then
                            CreatePathEvent(ap,
                                            MELRADEXCommon.EventSeverity.ErrDataLoss, MELRADEXCommon.EventCategory.General,
                                            "FileIOItem for path not found",
                                            Nothing, Integer.MinValue)
                        Else
                            ' set the fileiocaller in the new thread frame
                            ap.FileIOGuid = dpClass.FileIOGuid
                            dpClass.PathServerName = ap.ServerName
                            ' The write sequence counter restarts at 0 for this copy.
                            dpClass.LastWriteBlockSeqNumber = 0
                            ' add this new FileIOItem to the list of FileIOItems for this connection
                            Using CreateWriteLock(m_LockCopyLocalFileIOItems)
                                ' The local item list is guarded by a write lock because other
                                ' code reads it through m_LockCopyLocalFileIOItems.
                                m_CopyLocalFileIOItems.Add(dpClass.FileIOGuid, dpClass)
                            End Using
                        End If
                    Next

                    ' If no destination item was found, the whole request fails with a task
                    ' exception and no copy is started.
                    If m_CopyLocalFileIOItems.Count = 0 Then
                        CreateTaskException(New MELRADEXException(cMELRADEX, Nothing, 0,
                                MELRADEX_Msg(4943),
                                MELRADEXCommon.EventSeverity.ErrDataLoss, MELRADEXCommon.EventCategory.Arguments, ""))
                    Else

                        ' set up the inter task service BEFORE any request is generated
                        m_OpensCopyBlockTask = cFileIOService.GetCopyBlockTask(m_TaskRequest.OriginFileTaskId)
                        ' When the originating CopyBlockTask runs in this same service, the two
                        ' tasks are linked directly. LocalCopyBlockTaskComplete is the completion
                        ' callback, and inactivity checks are turned off for that task.
                        If m_OpensCopyBlockTask IsNot Nothing Then
                            ' if we now have the CopyBlockTask for the initiating service, then
                            '   setup for sharing info directly between tasks within the same service.
                            m_LocalCopyBlockTask = m_OpensCopyBlockTask
                            m_OpensCopyBlockTask.SetupForLocal(Me, AddressOf LocalCopyBlockTaskComplete)
                            m_OpensCopyBlockTask.SkipInactivityCheck = True
                        End If

                        ' This holds the request as the local destination until the Finally block
                        ' clears it.
                        m_CopyLocalDest = m_TaskRequest

                        ' The inter-task queue thread is started before ProcessDeltaCopy so that
                        ' it can consume the requests that the copy produces. The Finally block
                        ' signals this thread and joins it.
                        m_InterTaskQueueThread = New Threading.Thread(AddressOf InterTaskQueueThread)
                        m_InterTaskQueueThread.IsBackground = True
                        m_InterTaskQueueThread.Start()

                        ' The block size is set again just before the copy runs.
                        SetBlocksize(0)
                        ProcessDeltaCopy(Nothing, m_TaskRequest.Buffer, False)
                    End If

                Case ActionRequests.DeltaFile_PrepareToCopy
                    ProcessPrepareToCopy()

                Case ActionRequests.Copy_Request_Response

                    ' this shouldn't happen for now as we won't send a request till the destinations are acquired
                    '   by way of the multiple requests we send out.

                    For Each ap As ActionPath In m_TaskRequest.ActionPaths.Where(Function(p) p IsNot Nothing)
                        ' Only busy FTP paths on the request's ComServerName are handled here.
                        If ap.ActionResult <> ActionPath.ActionResults.Busy OrElse ap.IsFTP = False OrElse String.Compare(ap.ComServerName, m_TaskRequest.ComServerName, True) <> 0 Then Continue For

                        ' this is an FTP IO class
                        Dim ftpIOClass As MELRADEXFtp = Nothing
                        Try
                            Try
                                ftpIOClass = MELRADEXFtp.GetFTPConnection(ap.FtpProperties)
                                Dim sourceComServerName = ""
                                Dim destComServerName = ""
                                ' When several busy sources or destinations exist, the last one in
                                ' path order supplies the name. Without any, the name stays an
                                ' empty string.
                                For Each ap2 As ActionPath In m_TaskRequest.ActionPaths
                                    If ap2 Is Nothing Then Continue For

                                    With ap2
                                        If .ActionResult = ActionPath.ActionResults.Busy Then
                                            If .IsSourcePath Then
                                                sourceComServerName = .ComServerName
                                            Else
                                                destComServerName = .ComServerName
                                            End If
                                        End If
                                    End With
                                Next

                                ftpIOClass.Connect(JobState, sourceComServerName, destComServerName)
                            Catch ex As Exception
                                ' A failed connection is recorded as an ErrDataLoss IO event on
                                ' that path only, and the loop goes on to the next path.
                                CreatePathEvent(ap,
                                                MELRADEXCommon.EventSeverity.ErrDataLoss, MELRADEXCommon.EventCategory.IO,
                                                "Unable to connect to the FTP server. ",
                                                cMELRADEX.MELRADEXErr_LastException, Integer.MinValue)
                            End Try
                        Finally
                            ' The connection is released in a Finally block, so it is released
                            ' even when Connect throws.
                            MELRADEXFtp.ReleaseFTPConnection(ftpIOClass)
                            ftpIOClass = Nothing
                        End Try
                    Next

                Case ActionRequests.FileUtility
                    ProcessFileUtility(m_TaskRequest.FileUtility)

                Case ActionRequests.SqlBackup
                    ProcessSqlBackup()

                Case ActionRequests.SqlRestore
                    ProcessSqlRestore()

                Case ActionRequests.PassThrough
                    ' forward the request; on failure cancel and make sure a response is returned
                    If Not ProcessForwardRequest() Then
                        If cMELRADEXLog.LogIsActive Then cMELRADEXLog.InsertMsg("Unable to forward request. ",
                                            True, True)

                        Me.CancelAction = True

                        If Not IsResponseRequired Then
                            IsResponseRequired = True
                            If m_TaskRequest.FileAction = ActionRequests.WriteFileBlockInfo Then
                                m_TaskRequest.FileAction = ActionRequests.WriteBlockResponse
                            End If
                        End If
                    End If

                Case ActionRequests.RefreshConfig
                    ProcessRefreshConfig()

                Case FileTaskRequest.ActionRequests.ExecuteScript, FileTaskRequest.ActionRequests.ExecuteScriptEx
                    ProcessExecuteScript()

                Case FileTaskRequest.ActionRequests.Delete_Tempfiles
                    ProcessDeleteTempFiles()

                Case Else
                    ' Unrecognized actions become a task exception, and the Finally block then
                    ' marks all busy paths as Skipped.
                    CreateTaskException(New ApplicationException("Unknown FileAction"))

            End Select

        Catch ex As Exception
            ' Any exception from the handlers is attached to the request here, and the Finally
            ' block still completes the request normally.
            CreateTaskException(ex)
        Finally
            Try
                ' The task and job ids are logged first so that the cleanup entries can be matched
                ' to this request.
                If cMELRADEXLog.LogIsActive Then cMELRADEXLog.InsertMsg(String.Format("TaskId={0}, JobState.JobId={1}", TaskId.ToString, JobState.JobId.ToString), True, True)

                ' set it to zero 
                m_ThreadIdForRequest = 0

                ' reset the request's SourceId and ServiceItem
                m_TaskRequest.SourceId = m_ParentSourceId
                ' The values saved at the start are put back so that the response is routed to its
                ' origin.
                m_TaskRequest.ServiceItem = m_ParentSourceAgent
                m_TaskRequest.OriginServiceAccessName = m_ParentAccessName
                m_TaskRequest.OriginComServerName = m_ParentServerName

                ' A cancel never leaves a result below Warning. An existing exception more severe
                ' than ErrDataLoss is lowered to ErrDataLoss; with no exception, a Warning-level
                ' Cancel exception is added. In both cases the block below then runs.
                If CancelAction Then
                    If m_TaskRequest.ex IsNot Nothing Then
                        If m_TaskRequest.ex.EventSeverity > MELRADEXCommon.EventSeverity.ErrDataLoss Then
                            m_TaskRequest.ex.EventSeverity = MELRADEXCommon.EventSeverity.ErrDataLoss
                        End If
                    Else
                        m_TaskRequest.ex = New MELRADEXException(cMELRADEX, Nothing, 0,
                                                "Action canceled due to another error or a user cancel request. ",
                                                MELRADEXCommon.EventSeverity.Warning, MELRADEXCommon.EventCategory.Cancel, "")
                    End If
                End If

                ' if there is an exception, we need to see if the ActionPath is still Busy. If so, then this is the cause 
                '   of the exception bubbling up from another ActionPath which raised it's own exception.
                '   in this case, we need to mark the failed ActionPath with the generic exception.
                If m_TaskRequest.ex IsNot Nothing AndAlso m_TaskRequest.ex.EventSeverity >= MELRADEXCommon.EventSeverity.Warning Then
                    ' PathChanged tells whether the request-level exception was moved onto at
                    ' least one path.
                    Dim PathChanged As Boolean = False
                    If m_TaskRequest.ActionPaths IsNot Nothing Then

                        For Each ap As ActionPath In m_TaskRequest.ActionPaths.Where(Function(p) p IsNot Nothing)

                            With ap
                                ' Busy, Pending and Skipped paths become Skipped, and for
                                ' PassThrough so does every path not in state None. A path keeps
                                ' its own ResultEx unless that one is less severe. For example, a
                                ' path holding an ErrDataLoss keeps it when the request's
                                ' exception is only a Warning.
                                If .ActionResult = ActionPath.ActionResults.Busy OrElse
                                        .ActionResult = ActionPath.ActionResults.Pending OrElse
                                        .ActionResult = ActionPath.ActionResults.Skipped OrElse
                                        (m_TaskRequest.FileAction = FileTaskRequest.ActionRequests.PassThrough AndAlso
                                        .ActionResult <> ActionPath.ActionResults.None) Then

                                    .ActionResult = ActionPath.ActionResults.Skipped

                                    If .ResultEx Is Nothing OrElse .ResultEx.EventSeverity < m_TaskRequest.ex.EventSeverity Then
                                        .ResultEx = m_TaskRequest.ex.Clone
                                    End If
                                    PathChanged = True
                                End If
                            End With
                        Next
                    End If

                    ' Once the exception has been copied to the paths, the request-level exception
                    ' is cleared, so the failure is reported per path. If no path changed, the
                    ' exception stays on the request.
                    If PathChanged Then
                        cMELRADEXLog.InsertMsg("Paths marked with failure exceptions. ", True, True)
                        m_TaskRequest.ex = Nothing
                    End If
                Else
                    ' since we have no exception, we need to mark all the busy paths as pending.
                    MarkAllBusyPathsAction(ActionPath.ActionResults.Pending)
                End If

                ' if we are doing a copyfile action, then decrement the counter AFTER the exception has been set, and queue
                '    any delayed file copies.
                If IsCopyAction Then
                    ' The counter is decremented only after the exception handling above, and only
                    ' then are the delayed copies queued.
                    cFileIOService.NumActiveFileCopiesIncrement(-1)
                    cFileIOService.QueueDelayedFileCopies()
                End If

                ' set the file read paused flag or clear it
                If cFileIOService.NumActiveFileCopies >= cFileIOService.MaxActiveFileCopies Then
                    ' Reads are paused once active copies reach the maximum. For example, with a
                    ' maximum of 4 and 4 active copies, the flag is set; at 3 it is cleared.
                    m_TaskRequest.Flags = m_TaskRequest.Flags Or RequestFlags.ReceiveFileBlock_Paused
                Else
                    m_TaskRequest.Flags = m_TaskRequest.Flags And Not RequestFlags.ReceiveFileBlock_Paused
                End If
                If m_TaskRequest.IsCopyAction Then
                    Dim removedValue As String = ""
                    ' This matches the TryAdd made at the start. TryRemove simply returns False if
                    ' the entry is missing.
                    JobState.BusyCopyActions.TryRemove(m_TaskRequest.RequestId, removedValue)
                End If
                ' If there is an error in the request (ex) and the log is active
                '   we will dump the current log. 
                If cMELRADEXLog.LogIsActive AndAlso (m_TaskRequest.Flags And RequestFlags.DisableExceptionLogging) = 0 AndAlso Not cMELRADEXLog.LogIsOpen() Then

                    ' The log is dumped when the request's exception is ErrDataLoss or worse. It
                    ' is also dumped when any path holds such an exception and its result is not
                    ' Completed, NotCopyRequired or NotPerformed. Paths that received the
                    ' request's exception above are now Skipped, so they count here.
                    Dim SeverityFound = False
                    If m_TaskRequest.ex IsNot Nothing AndAlso m_TaskRequest.ex.EventSeverity >= MELRADEXCommon.EventSeverity.ErrDataLoss Then
                        SeverityFound = True
                    Else
                        With m_TaskRequest
                            For Each ap In .ActionPaths.Where(Function(p) p IsNot Nothing)
                                If ap.ResultEx Is Nothing OrElse ap.ResultEx.EventSeverity < MELRADEXCommon.EventSeverity.ErrDataLoss Then Continue For
                                Select Case ap.ActionResult
                                    Case ActionPath.ActionResults.Completed, ActionPath.ActionResults.NotCopyRequired, ActionPath.ActionResults.NotPerformed
                                    Case Else
                                        SeverityFound = True
                                        Exit For
                                End Select
                            Next
                        End With
                    End If
                    If SeverityFound Then

                        ' The request is written to the log before the dump so that the dump shows
                        ' the request's final state.
                        cMELRADEXLog.InsertMsg(m_TaskRequest.ToString, True, True)

                        ' for right now, we will dump the entire log
                        cMELRADEXLog.DumpWrapTrace(False)
                    End If
                End If

                ' The response is sent before the cleanup below, so the receiver can get it while
                ' the queues and threads are still being torn down.
                If IsResponseRequired Then
                    If m_TaskRequest Is Nothing Then
                        If cMELRADEXLog.LogIsActive Then cMELRADEXLog.InsertMsg("Request to return is Nothing.", True, True)

                    Else
                        cFileIOService.FileTaskRequestComplete(m_TaskRequest)
                    End If
                End If

                'completely done with these files that were opened during the file copy
                If CancelAction AndAlso m_TaskRequest IsNot Nothing AndAlso
                        m_TaskRequest.ActionPaths IsNot Nothing Then

                    ' On cancel, the FileIO item of every path with a non-empty guid is disposed,
                    ' whatever that path's result.
                    For Each ap As ActionPath In m_TaskRequest.ActionPaths.Where(Function(p)
                                                                                     Return p IsNot Nothing
                                                                                 End Function)

                        If ap.FileIOGuid <> Guid.Empty Then
                            With ap
                                FileIOItem.DisposeFileIOClass(.FileIOGuid)
                            End With

                        End If
                    Next
                End If

                ' remove the ActionRequests from the Remote syncQueue
                SyncLock m_InterTaskRequestsQueue
                    ' The queue is cleared here and again after the thread join, which also drops
                    ' any items added while the thread was stopping.
                    m_InterTaskRequestsQueue.Clear()
                End SyncLock

                ' The delta queues and the seed and source references are dropped so that nothing
                ' carries over into a later request on this task.
                If m_DeltaNeedsQueue IsNot Nothing Then m_DeltaNeedsQueue.Clear()
                If m_DeltaBufferQueue IsNot Nothing Then
                    SyncLock m_DeltaBufferQueue
                        m_DeltaBufferQueue.Clear()
                    End SyncLock
                End If

                m_CopyDeltaSeed = Nothing
                m_CopyDeltaSource = Nothing

                ' The cancel flag for the background threads is set before the queue thread is
                ' woken and joined.
                m_CancelThreads = True

                m_CopyLocalDest = Nothing

                If m_CopyLocalFileIOItems IsNot Nothing Then
                    m_CopyLocalFileIOItems.Clear()
                    m_CopyLocalFileIOItems = Nothing
                End If

                ' need to remove any waiting response to this request that can't be matched
                '  with the newly expected requests        
                Using New MELRADEXMutexWait(m_LockCopyDests)
                    ' Pause requesters and remote destinations are cleared under the
                    ' m_LockCopyDests mutex. m_RemoteRequestIsBusy is reset only when a remote
                    ' destination list existed.
                    If m_BackgroundDestWriterPauseRequesters IsNot Nothing Then m_BackgroundDestWriterPauseRequesters.Clear()

                    If m_CopyRemoteDests IsNot Nothing Then
                        m_RemoteRequestIsBusy = False
                        m_CopyRemoteDests.Clear()
                        m_CopyRemoteDests = Nothing
                    End If
                End Using

                'Need to release since it is disposable.
                If m_InterTaskQueueThread IsNot Nothing Then
                    If m_InterTaskRequestQueueAvailable IsNot Nothing Then
                        ' Setting the event wakes any wait on it before the join. The join waits
                        ' at most 5000 ms, and the reference is dropped whether or not the thread
                        ' has ended.
                        m_InterTaskRequestQueueAvailable.Set()
                    End If

                    m_InterTaskQueueThread.Join(5000)
                    m_InterTaskQueueThread = Nothing
                End If

                SyncLock m_InterTaskRequestsQueue
                    m_InterTaskRequestsQueue.Clear()
                End SyncLock

                ' this should be the last activity so that copy requests can not be processed out of order
                SyncLock m_LockFileCopyStatus
                    ' The status is cleared under m_LockFileCopyStatus.
                    m_FileCopyStatus = Nothing
                End SyncLock

            Catch ex As Exception
                ' An exception during cleanup is recorded and swallowed, so the steps after the
                ' failing one are skipped but the routine pop still runs.
                MELRADEX_AssertErrAttach(ex, "", "")
            End Try

            ' This pops the routine entry pushed at the start, on every exit path, including the
            ' early Exit Sub returns.
            cMELRADEX.MELRADEX_RoutinePop(RoutineId)
        End Try

    End Sub

End Class
