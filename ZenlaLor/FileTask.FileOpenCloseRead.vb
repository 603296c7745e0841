' Opens, closes and positions reads on a FileTask's action paths, routing each open to Azure blob,
' Amazon S3 or a file request executed through a FileIOItem. OpenFile fills the path's CopyStats
' and FileIO state, and CloseFile later reads that FileIO, records its statistics and always
' disposes it. Both share m_TaskRequest, m_HashProvider and the cMELRADEX routine stack, pushing
' on entry and popping in Finally so log nesting stays balanced. On certain close failures
' CloseFile temporarily swaps m_TaskRequest under the file-task pool lock to run a restore, then
' swaps it back.
Imports Microsoft.Win32.SafeHandles
Imports Microsoft.WindowsAzure.Storage

Imports System.Threading
Imports System.Threading.Tasks
Imports System.IO
Imports System.Linq

Imports DorleTra.MELRADEXCommon
Imports DorleTra.MELRADEXCommon.AccessRights
Imports PelneVex.MELRADEXEnums
Imports MELRADEXCustomEnum

Imports MELRADEXLicenseLib4.MELRADEXCrypto.AES
Imports MELRADEXLicenseLib4.MELRADEXCrypto.Hash


Imports DorleTra
Imports JaldaVia
Imports MELRADEXFileIOShared
Imports MELRADEXFileIOShared.FileTaskRequest
Imports Microsoft.SqlServer.Management 'SQL Server Management Objects (SMO)
Imports Microsoft.SqlServer.Management.Smo.Wmi
Imports MELRADEXFileIOShared.MELRADEXFileRequest
Imports MELRADEXFileIOShared.MELRADEXFileRequest2

Partial Friend Class FileTask
    Implements IDisposable


#Region "Read Methods"


    ''' <summary>
    ''' Returns True only when the underlying open succeeds; errors are reported through
    ''' CreatePathEvent rather than thrown. For local files the ByRef outputs are copied from the
    ''' executed request, while the Azure and S3 branches return straight away and leave them
    ''' unchanged.
    ''' </summary>
    Private Function OpenFile(ByVal FileIO As FileIOItem,
                              ByVal ActionPath As ActionPath, DestFilePath As MELRADEXPathInfo,
                              ByVal dwDesiredAccess As AccessFlags,
                              ByVal hTemplate As IntPtr,
                              Optional dwShareMode As ShareFlags = 0,
                              Optional dwCreationDisposition As CreationFlags = 0,
                              Optional dwFlagsAndAttributes As FileFlags = 0,
                              Optional ByRef Flags As MELRADEXFileRequest.MELRADEX_File_Request_Flags = 0,
                              Optional DeltaFileName As String = "",
                              Optional ByRef FileRecoverSize As Long = 0,
                              Optional ByRef NumStreams As Integer = 0,
                              Optional ByRef HasNonDataStreams As Boolean = False,
                              Optional ByRef EAStreams As Boolean = False,
                              Optional ByRef TotalDataBytes As Long = 0,
                              Optional ByRef FileLastWriteTime As Date = #1/1/1900#,
                              Optional MFTSourceFileId As Long = 0,
                              Optional MFTSourceInstanceId As Long = 0,
                              Optional MFTDestFileId As Long = 0) As Boolean

        Dim idx As Integer
        ' Kept so the Finally block can restore the logger's buffer limit after this call raises
        ' it to the service default.
        Dim saveBufferedLinesMax As Integer = cMELRADEX.cMELRADEXLog.BufferedLinesMax

        OpenFile = False
        Try
            cMELRADEX.cMELRADEXLog.BufferedLinesMax = RalveTec.ServiceBus.DefaultBufferedLinesMax
            idx = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".OpenFile", LogLevel:=MELRADEXCommon.MELRADEXParmLogLevel.LogDefault)
            ' Later calls pass CopyStats by reference to the FileIO layer, so it must exist before
            ' any open.
            If ActionPath.CopyStats Is Nothing Then ActionPath.CopyStats = New CopyStats()
            ' A destination path on a task created less than five seconds ago gets
            ' UseBackupRestore added to its open flags; source paths and older tasks keep their
            ' flags as they are.
            If m_TaskRequest.WhenCreated.AddSeconds(5) > Date.UtcNow AndAlso ActionPath.IsSourcePath = False Then
                ActionPath.SuperOpenParams.Flags = ActionPath.SuperOpenParams.Flags Or MELRADEXFileRequest2.MELRADEX_File_Request_Flags2.UseBackupRestore
            End If

            'User's superset of MELRADEXFileIO - open the file and save "this" filetask
            If ActionPath.StorageType = MELRADEXFileIOShared.ActionPath.StorageTypes.Azure Then
                ' Cloud storage paths skip the request building below and return the FileIO result
                ' directly.
                Return FileIO.OpenAzureBlob(m_TaskRequest, ActionPath.IdxPath, ActionPath.CopyStats, DestFilePath, DataBlockSize, m_HashProvider, m_TaskRequest.ThreadPriority)
            ElseIf ActionPath.StorageType = MELRADEXFileIOShared.ActionPath.StorageTypes.S3 Then
                Return FileIO.OpenAmazonS3(m_TaskRequest, ActionPath.IdxPath, ActionPath.CopyStats, DestFilePath, m_HashProvider, m_TaskRequest.ThreadPriority)
            Else
                Dim TempName As String = ""
                ' The temp name is built only when a destination file id is given; for example ids
                ' 10, 20 and 3 give "10-20-3".
                If MFTDestFileId <> 0 Then
                    TempName = $"{MFTDestFileId}-{MFTSourceFileId}-{MFTSourceInstanceId}"
                End If
                ' ErrorCode, the flags and the file metadata on this request are filled in by
                ' FileIO.OpenFile and read back below.
                Dim request As New MELRADEXFileRequest With {.DeltaPath = New MELRADEXPathInfo(DeltaFileName), .FileAccess = dwDesiredAccess, .FileDisposition = dwCreationDisposition, .FileFlagsAttr = CType(dwFlagsAndAttributes, Integer),
                                            .FileHTemplate = hTemplate, .FileName = DestFilePath, .FileRequest2 = ActionPath.SuperOpenParams, .FileShareMode = dwShareMode, .Flags = Flags, .TempName = TempName, .Version = 0}
                ' The fifth argument is True only for a source path whose Flags have bit 32 set,
                ' and the last is True when the task's action flags include PassThrough.
                Dim opened As Boolean = FileIO.OpenFile(request, ActionPath.FtpProperties, Me, ActionPath.CopyStats, (ActionPath.IsSourcePath AndAlso (ActionPath.Flags And 32) <> 0),
                                           m_HashProvider, m_TaskRequest.ThreadPriority, ((m_TaskRequest.FileActnFlags And FileTaskRequest.ActionFlags.PassThrough) <> 0))
                ' A failed open is turned into one path event, with the severity and category
                ' picked from the request's state after the call.
                If opened = False Then
                    Dim spiex As MELRADEXException
                    ' An Is_MT_Enabled flag on the returned request is checked first, so it takes
                    ' priority over any error code.
                    If (request.Flags And MELRADEXFileRequest.MELRADEX_File_Request_Flags.Is_MT_Enabled) <> 0 Then
                        spiex = New MELRADEXException(cMELRADEX, Nothing, 0, MELRADEX_Msg(5819), EventSeverity.Warning, EventCategory.FileChangeDuringCreate)
                    ElseIf request.ErrorCode = (0 - WinAPIs.ERROR_ALREADY_EXISTS) Then
                        spiex = New MELRADEXException(cMELRADEX, Nothing, (0 - request.ErrorCode), "", EventSeverity.Warning, EventCategory.PrevFileExists)
                    ElseIf request.ErrorCode = (0 - WinAPIs.ERROR_FILE_NOT_FOUND) Then
                        spiex = New MELRADEXException(cMELRADEX, Nothing, (0 - request.ErrorCode), "", EventSeverity.Warning, EventCategory.FileNotFound)
                    Else
                        spiex = New MELRADEXException(cMELRADEX, Nothing, (0 - request.ErrorCode), "", EventSeverity.Error, EventCategory.WinAPI)
                    End If
                    CreatePathEvent(ActionPath, spiex.EventSeverity, spiex.EventCategory, "", spiex)
                ElseIf Not FileIO.LastMELRADEXException Is Nothing Then
                    ActionPath.ResultEx = FileIO.LastMELRADEXException
                End If
                ' If the executed request no longer carries DoNotBackup, that flag is cleared from
                ' the path's open flags too.
                If (request.Flags And MELRADEXFileRequest.MELRADEX_File_Request_Flags.DoNotBackup) = 0 Then ActionPath.OpenFlags = ActionPath.OpenFlags And Not MELRADEXFileRequest.MELRADEX_File_Request_Flags.DoNotBackup
                ' These outputs are copied whether or not the open succeeded.
                TotalDataBytes = request.TotalFileSize
                NumStreams = request.NumStreams
                HasNonDataStreams = request.HasNonDataStreams
                EAStreams = ((request.Flags And MELRADEXFileRequest.MELRADEX_File_Request_Flags.Has_EAStreams) <> 0)
                FileRecoverSize = request.RecoveredFileSize
                ' LastWriteTime holds a Windows file time, which FromFileTime turns into local
                ' time.
                FileLastWriteTime = Date.FromFileTime(request.LastWriteTime)
                Flags = request.Flags
                OpenFile = opened
            End If
        Catch ex As Exception
            ' An exception here leaves the result False.
            CreatePathEvent(ActionPath, EventSeverity.Error, EventCategory.WinAPI, , ex)
        Finally
            ' After a successful write-access open for a Transceive task whose server name differs
            ' from the origin server (compared in upper case), the service is asked to create any
            ' copy-block task needed.
            If OpenFile AndAlso
                (dwDesiredAccess And AccessFlags.WRITE) <> 0 AndAlso
                m_TaskRequest.FileAction = FileTaskRequest.ActionRequests.Transceive AndAlso
                m_TaskRequest.ComServerNameUpper <> m_TaskRequest.OriginComServerName.ToUpperInvariant() Then
                FileIOService.cFileIOService.CreateAnyNeededCopyBlockTask(m_TaskRequest, JobState)
            End If
            cMELRADEX.MELRADEX_RoutinePop(idx)
            cMELRADEX.cMELRADEXLog.BufferedLinesMax = saveBufferedLinesMax
        End Try
    End Function


    ''' <summary>
    ''' Returns True when there is nothing to close or the close completes, and False after a
    ''' reported failure or exception. FileIO is disposed in every case that reaches the Try block.
    ''' </summary>
    Private Function CloseFile(ByRef FileIO As FileIOItem, ByVal ActnPath As ActionPath,
                               Optional ByVal Delete As Boolean = False, Optional ByVal CloseSuccess As Boolean = False) As Boolean

        Dim idx As Integer
        CloseFile = False
        ' A missing FileIO counts as already closed.
        If FileIO Is Nothing Then Return True
        With FileIO
            Try
                cMELRADEX.LogTaskId = m_TaskRequest.JobDisplayId
                idx = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".CloseFile", LogLevel:=MELRADEXCommon.MELRADEXParmLogLevel.LogDefault)
                If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg($"Attempting close on path={m_TaskRequest.FullPath(ActnPath.IdxPath)}{Environment.NewLine}Delete={Delete}, CloseSuccess={CloseSuccess}")

                If ActnPath.CopyStats Is Nothing Then ActnPath.CopyStats = New CopyStats()
                ' The delta class is closed before the main close request so its statistics land
                ' in the same CopyStats.
                If .DeltaClass IsNot Nothing Then .DeltaClass.CloseFile(ActnPath.CopyStats)

                Dim fileUtil As New MELRADEXFileUtility
                ' The close request carries DeleteFile and CloseSuccess from the arguments, and
                ' DeltaFinal whenever the path has a non-zero archive version.
                With fileUtil
                    .Request = MELRADEXFileUtility.MELRADEX_File_Utility_Req.CloseFile
                    If Delete Then .Flags = .Flags Or MELRADEXFileUtility.MELRADEX_File_Utility_Flags.DeleteFile
                    If CloseSuccess Then .Flags = .Flags Or MELRADEXFileUtility.MELRADEX_File_Utility_Flags.CloseSuccess
                    If ActnPath.ArchiveVersion <> 0 Then .Flags = .Flags Or MELRADEXFileUtility.MELRADEX_File_Utility_Flags.DeltaFinal
                End With
                ' ---------------------------------
                ' Close Prev open file...
                ' ---------------------------------
                If Not .ExecuteFileUtility(fileUtil, ActnPath.CopyStats, m_HashProvider, FileCopyStatus, m_TaskRequest, ActnPath) Then
                    ' An EFS file whose close failed with archive-extract code 1 is retried by
                    ' running a restore on a cloned task request instead of failing right away.
                    If .IsEFS AndAlso (fileUtil.EventCategory = EventCategory.ArchiveExtract) AndAlso (fileUtil.ErrorCode = 1) Then
                        ' queue a special restore task (this creates an empty encrypted file)
                        Dim tempReq As FileTaskRequest = m_TaskRequest.Clone()
                        ' Only the failing path is re-run, with encryption cleared and NoFCOpen
                        ' set; every other non-null path is marked Required.
                        For Each curPath In tempReq.ActionPaths.Where(Function(ap As ActionPath) (ap IsNot Nothing))
                            'only retry on a single path.
                            If curPath.IdxPath = ActnPath.IdxPath Then
                                curPath.SuperOpenParams.SecFlags = (curPath.SuperOpenParams.SecFlags And Not MELRADEXSecurityDescriptor.MELRADEX_SecurityDescriptor_Flags.Encrypted)
                                curPath.SuperOpenParams.SecFlags = (curPath.SuperOpenParams.SecFlags Or MELRADEXSecurityDescriptor.MELRADEX_SecurityDescriptor_Flags.NoFCOpen)
                                curPath.ActionResult = ActionPath.ActionResults.Accepted
                            Else
                                curPath.ActionResult = ActionPath.ActionResults.Required
                            End If
                        Next
                        ' ProcessArchiveAlter works on m_TaskRequest, so the clone is installed
                        ' under the pool lock for that call and the original is put back
                        ' afterwards.
                        Dim backupTaskReq As FileTaskRequest = m_TaskRequest
                        SyncLock FileIOService.LockFileTaskPool
                            m_TaskRequest = tempReq
                        End SyncLock
                        Dim actionFlag As ArchInternalTypes = ArchInternalTypes.RestoreTempFile
                        If m_TaskRequest.IsFolder OrElse (m_TaskRequest.FileAction = ActionRequests.SendFolder) Then
                            actionFlag = ArchInternalTypes.RestoreEmptyFolder
                        End If

                        ' On MFT the MT variants replace the plain actions, keeping the
                        ' folder-or-file choice.
                        If cMELRADEX.IsMFT Then
                            actionFlag = ArchInternalTypes.MTRestoreTempFile
                            If m_TaskRequest.IsFolder OrElse (m_TaskRequest.FileAction = ActionRequests.SendFolder) Then
                                actionFlag = ArchInternalTypes.MTRestoreEmptyFolder
                            End If
                        End If

                        ProcessArchiveAlter(actionFlag)
                        SyncLock FileIOService.LockFileTaskPool
                            m_TaskRequest = backupTaskReq
                        End SyncLock
                        ' The clone's entry is read at position IdxPath, which relies on paths
                        ' being stored at their own index. A Created result lets the close go on
                        ' as a success.
                        If tempReq.ActionPaths(ActnPath.IdxPath).ActionResult <> ActionPath.ActionResults.Created Then
                            CreatePathEvent(ActnPath, EventSeverity.Error, EventCategory.ArchiveExtract, MELRADEX_Msg(4997), .LastMELRADEXException)
                            ActnPath.ActionResult = ActionPath.ActionResults.Failure
                            Exit Function
                        End If
                    Else
                        If fileUtil.EventCategory = EventCategory.FileChangeDuringCreate Then
                            ' This branch does not exit, so statistics are still recorded and True
                            ' is returned with the path marked Failure.
                            ActnPath.ResultEx = New MELRADEXException(cMELRADEX,, , "File change detected during file close. Retry is required", EventSeverity.Aborted, fileUtil.EventCategory)
                            ActnPath.ActionResult = ActionPath.ActionResults.Failure
                        Else
                            ' The error is attached from the FileIO's LastError only when no
                            ' exception was recorded and the code is not 996.
                            If fileUtil.ErrorCode <> 996 AndAlso .LastMELRADEXException Is Nothing Then
                                'do not display any error for user cancel
                                cMELRADEX.MELRADEX_ErrAttach(0, "", True, , .LastError)
                                .LastMELRADEXException = cMELRADEX.MELRADEXErr_LastException
                            End If
                            ' Branches test the shared error number set by the attach above or by
                            ' earlier work, not fileUtil.ErrorCode.
                            If cMELRADEX.MELRADEXErr_Number = -5 Then
                                CreatePathEvent(ActnPath, EventSeverity.Error, fileUtil.EventCategory, MELRADEX_Msg(4983), cMELRADEX.MELRADEXErr_LastException)
                            ElseIf cMELRADEX.MELRADEXErr_Number = WinAPIs.ERROR_CANCELLED Then
                                CreatePathEvent(ActnPath, EventSeverity.Aborted, EventCategory.UserAbort, "The action was canceled by the user. ", cMELRADEX.MELRADEXErr_LastException)
                                ActnPath.ActionResult = ActionPath.ActionResults.Failure
                            ElseIf (cMELRADEX.MELRADEXErr_Number = WinAPIs.ERROR_ALREADY_EXISTS) _
                            AndAlso (Len(m_TaskRequest.PrimaryFileName) <= 12 AndAlso Len(m_TaskRequest.PrimaryFileName) >= 8) _
                            AndAlso (m_TaskRequest.PrimaryFileName.Substring(6, 1) = "~") Then
                                ' Reached for names of 8 to 12 characters with "~" at index 6,
                                ' such as "PROGRA~1", where an already-exists error points to an
                                ' 8.3 short-name clash.
                                CreatePathEvent(ActnPath, EventSeverity.Error, fileUtil.EventCategory, "You might have a conflict between short and long file names where this short name conflicts with an existing long file name. ", cMELRADEX.MELRADEXErr_LastException)
                            Else
                                ' The FileIO's own exception is preferred when present; otherwise
                                ' the last shared error is reported.
                                If .LastMELRADEXException Is Nothing Then
                                    CreatePathEvent(ActnPath, EventSeverity.Error, fileUtil.EventCategory, , cMELRADEX.MELRADEXErr_LastException)
                                Else
                                    CreatePathEvent(ActnPath, EventSeverity.Error, fileUtil.EventCategory, , .LastMELRADEXException)
                                End If
                            End If
                            ' Every failure in this branch returns False before any statistics are
                            ' recorded.
                            Exit Function
                        End If
                    End If
                End If
                ' Task totals accumulate across closes, while the path's CopyStats below are
                ' overwritten with this FileIO's counts.
                m_TaskRequest.BlocksTransmitted += .NumberOfIOs
                m_TaskRequest.BytesCopied += .AllStreamsSum
                With ActnPath.CopyStats
                    .BlocksCopied = FileIO.NumberOfIOs
                    .BytesCopied = FileIO.AllStreamsSum
                    .BytesProcessedAllStreams = FileIO.AllStreamsSum
                    .BytesProcessedDataStream = FileIO.DataStreamSum
                End With
                ' For an MFT destination closed successfully as Created without a stored
                ' descriptor, the owner, DACL and SACL are read from the written file into the
                ' path's open parameters.
                If cMELRADEX.IsMFT AndAlso Not ActnPath.IsSourcePath Then
                    If CloseSuccess AndAlso ActnPath.ActionResult = ActionPath.ActionResults.Created Then
                        If ActnPath.SuperOpenParams.SecurityDescriptor Is Nothing Then
                            Dim tmpMELRADEX As New MELRADEXPathInfo(
                                FullPath(ActnPath), WildPath:=False, IsEncrypted:=False, ArchVersion:=0, IsDeltaTemp:=False, ActionNumber:=0, ArdFileSpec:="")
                            If Not GetFileSecurity(tmpMELRADEX,
                                                   PelneVex.WinAPIs.SECURITY_INFORMATION.OWNER_SECURITY_INFORMATION Or PelneVex.WinAPIs.SECURITY_INFORMATION.DACL_SECURITY_INFORMATION Or PelneVex.WinAPIs.SECURITY_INFORMATION.SACL_SECURITY_INFORMATION,
                                                   ActnPath.SuperOpenParams.SecurityDescriptor, ActnPath.SuperOpenParams.SecFlags, ActnPath) Then
                                ' A failed security read does not fail the path: it stays Created
                                ' and any result exception is cleared.
                                ActnPath.ActionResult = ActionPath.ActionResults.Created
                                ActnPath.ResultEx = Nothing
                            End If
                        End If
                    End If
                End If
                Return True
            Catch ex As Exception
                CreatePathEvent(ActnPath, EventSeverity.Error, EventCategory.ComPublicInterface, , ex)
            Finally
                ' Disposal goes through the ByRef FileIO, so the caller's reference is passed to
                ' DisposeFileIOClass.
                FileIOItem.DisposeFileIOClass(FileIO)
                cMELRADEX.MELRADEX_RoutinePop(idx)
            End Try
        End With
    End Function

    ''' <summary>
    ''' Clears the read outputs and moves the file position by the bytes reported; the result starts
    ''' False.
    ''' </summary>
    Private Function ReadFileData(ByRef Buffer As IntPtr, ByRef BufferSize As Integer,
                                  ByVal NumberOfBytesToRead As Integer, ByRef NumberOfBytesRead As Integer, ByRef DataBytesRead As Integer,
                                  ByVal FileSetIdx As Integer, ByRef CurFilePosition As Long,
                                  Optional ByRef BlockOffset As Long = 0, Optional ByRef BlockType As Integer = 0, Optional ByRef DataBytes As Integer = 0) As Boolean

        Dim idx As Integer
        ReadFileData = False
        Try
            idx = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".ReadFileData", LogLevel:=MELRADEXCommon.MELRADEXParmLogLevel.LogDefault)
            NumberOfBytesRead = 0
            DataBytesRead = 0
            BlockType = 0
            ' The block offset is taken from the incoming position, for example 4096.
            BlockOffset = CurFilePosition

            ' DataBytesRead is still zero here, so NumberOfBytesRead and DataBytes become zero and
            ' a position of 4096 stays at 4096.
            NumberOfBytesRead = DataBytesRead
            CurFilePosition = BlockOffset
            DataBytes = NumberOfBytesRead
            CurFilePosition += DataBytes

        Catch ex As Exception
            CreatePathEvent(m_CurActionPath, EventSeverity.Error, EventCategory.ComPublicInterface, , ex)
        Finally
            cMELRADEX.MELRADEX_RoutinePop(idx)
        End Try
    End Function
#End Region

End Class
