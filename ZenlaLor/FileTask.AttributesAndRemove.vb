' Carries out a file task's per-path attribute, security, archive-folder and removal steps against
' local or network paths, FTP, Azure Blob and Amazon S3 storage. Each routine brackets its work
' with cMELRADEX.MELRADEX_RoutinePush and MELRADEX_RoutinePop, does its I/O through a FileIOItem
' made for that call, and releases that item (or an FTP connection) in its Finally block. Failures
' are attached as an error code with MELRADEX_ErrAttach and then turned into an event on the
' action path with CreatePathEvent, and the Boolean result tells the caller whether to go on.
' ArchiveAddDir calls GetFileSecurity to copy the source's descriptor before it creates the
' archive entry. Several routines read the shared m_CurActionPath and m_TaskRequest rather than
' taking a path argument, so those fields must point at the path being worked on before they are
' called.
Imports PelneVex.MELRADEXEnums
Imports MELRADEXThrottleLib
Imports MELRADEXVssLibInterface
Imports MELRADEXFileIOShared
Imports System.IO
Imports MELRADEXServerPoolService
Imports MELRADEXOracleLib

Imports PelneVex.WinAPIs
Imports System.Security.AccessControl
Imports MELRADEXBrowseLib
Imports PelneVex
Imports FenraLia
Imports Microsoft.SqlServer.Management.Smo.Agent
Imports MELRADEXSharePointOMLib

Partial Friend Class FileTask

#Region "File Attr/Security"

    ''' <summary>
    ''' Applies NewFileAttrs to FilePath through a FileIOItem and returns True when the attribute
    ''' block comes back with ErrorCode 0; CanSetCompression only adds the compression flag to the
    ''' request. FTP paths are skipped and count as success.
    ''' </summary>
    Private Function AlterFileAttributes(
            ByVal FilePath As MELRADEXPathInfo,
            ByVal NewFileAttrs As IO.FileAttributes,
            ByVal ActnPath As ActionPath,
            Optional ByVal CanSetCompression As Boolean = False) _
        As Boolean

        Dim stackInx As Int32
        Dim ioItem As FileIOItem = Nothing
        Dim retStatus As Boolean = False

        Try
            stackInx = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".AlterFileAttributes", MELRADEXErr_StackDetailLevel.eOnlyIfHistoryOnStack)

            ' FTP targets have no attributes to set here, so the step is reported as done without
            ' touching the remote file.
            If ActnPath.IsFTP Then
                retStatus = True
                Exit Try
            End If

            ' Flags starts at 0 so that, when CanSetCompression is False, no flag left over from a
            ' default survives into the request.
            Dim attribs = New MELRADEXAttributes
            With attribs
                .IOAttributes = NewFileAttrs
                .Flags = 0
                If CanSetCompression Then
                    .Flags = MELRADEXAttributes.Attribute_Flags.Attribute_CanSetCompression
                End If
                .FilePath = FilePath
            End With

            ' The item is made per call and always released in the Finally block, including when
            ' SetFileAttributes throws.
            ioItem = FileIOItem.CreateFileIOItem(JobState, m_TaskId, DataBlockSize, Nothing)
            retStatus = ioItem.SetFileAttributes(attribs)

            ' Success is judged by the ErrorCode left on the attribute block, not by the Boolean
            ' from SetFileAttributes; with a non-zero code the method returns whatever
            ' SetFileAttributes returned, and with code 0 it returns True.
            If attribs.ErrorCode <> 0 Then
                ' The code is attached first so that MELRADEXErr_LastException, passed to
                ' CreatePathEvent, carries it. The same order is kept wherever an error code is
                ' reported.
                cMELRADEX.MELRADEX_ErrAttach(0, "", True, False, attribs.ErrorCode, False, 0, 0, Nothing, "")
                CreatePathEvent(ActnPath, EventSeverity.Error_Action_failed, EventCategory.ErrMsgCategory, "", cMELRADEX.MELRADEXErr_LastException, Integer.MinValue)
                ' Codes 2 and 3 are handled as a missing file: the path is downgraded to a
                ' not-found warning and every busy path of the task is marked FileNotFound through
                ' MarkAllBusyPathsAction, not only ActnPath.
                If attribs.ErrorCode = 2 Or attribs.ErrorCode = 3 Then
                    ActnPath.ResultEx.EventSeverity = EventSeverity.Warning_File_not_found
                    ActnPath.ActionResult = ActionPath.ActionResults.FileNotFound
                    MarkAllBusyPathsAction(ActionPath.ActionResults.FileNotFound)
                End If
                Exit Try
            End If

            retStatus = True

        Catch ex As Exception
            CreatePathEvent(ActnPath, EventSeverity.Error_Action_failed, EventCategory.ErrMsgCategory, "", ex, Integer.MinValue)
        Finally
            FileIOItem.DisposeFileIOClass(ioItem)
            cMELRADEX.MELRADEX_RoutinePop(stackInx)
        End Try

        Return retStatus

    End Function


    ''' <summary>
    ''' Fills FindDataStruct with the first find-data entry returned for the full path of
    ''' m_CurActionPath. Returns False, and leaves FindDataStruct as it was, for FTP paths (with no
    ''' event) or when the lookup fails (with an event).
    ''' </summary>
    Private Function GetFileFindData(ByRef FindDataStruct As MELRADEXFindDataMember) As Boolean

        Dim stackInx As Int32
        Dim ioItem As FileIOItem = Nothing
        Dim retStatus As Boolean = False

        Try
            stackInx = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".GetFileFindData", MELRADEXErr_StackDetailLevel.eOnlyIfHistoryOnStack)

            If Not m_CurActionPath.IsFTP Then

                Dim nettype As Int32 = m_CurActionPath.SuperOpenParams.NetType
                ' Only the upper 16 bits are tested: for example &H30005 masks to &H30000 and is
                ' replaced by 0, while &H20005 masks to &H20000 and is passed on unchanged.
                If (nettype And &HFFFF0000) = &H30000 Then
                    nettype = 0 ' Don't want the local option settings for this value.
                End If

                Dim attribs = New MELRADEXFindData
                With attribs
                    ' The search path is rebuilt from FullPath(m_CurActionPath), so the caller's
                    ' current path decides which entry is looked up.
                    .SearchPath = New MELRADEXPathInfo(FullPath(m_CurActionPath), False, False, 0, False, 0, "")
                    .NetType = nettype
                End With

                ioItem = FileIOItem.CreateFileIOItem(JobState, m_TaskId, DataBlockSize, Nothing)
                If Not ioItem.GetFindData(attribs) Then
                    cMELRADEX.MELRADEX_ErrAttach(0, "", True, False, attribs.ErrorCode, False, 0, 0, Nothing, "")
                    CreatePathEvent(m_CurActionPath, EventSeverity.Error_Action_failed, EventCategory.ErrMsgCategory, "", cMELRADEX.MELRADEXErr_LastException, Integer.MinValue)

                    Exit Try
                End If
                ' Only element 0 is used; any further entries the lookup returns are ignored.
                FindDataStruct = attribs.FindDataMembers(0)
                retStatus = True
            End If

        Catch ex As Exception
            CreatePathEvent(m_CurActionPath, EventSeverity.Error_Action_failed, EventCategory.ErrMsgCategory, "", ex, Integer.MinValue)
        Finally
            FileIOItem.DisposeFileIOClass(ioItem)
            cMELRADEX.MELRADEX_RoutinePop(stackInx)
        End Try

        Return retStatus
    End Function


    ''' <summary>
    ''' Reads the security descriptor of FilePath and hands it back as a byte array in
    ''' SecurityDescriptor, which is redimensioned to the descriptor's exact length. NetType and
    ''' failure events come from m_CurActionPath, and m_TaskRequest.IsFolder tells the reader
    ''' whether the object is a folder.
    ''' </summary>
    Private Function GetFileSecurity(ByVal FilePath As MELRADEXPathInfo,
                                     ByVal CopySecurityFlags As WinAPIs.SECURITY_INFORMATION,
                                     ByRef SecurityDescriptor() As Byte,
                                     ByVal SDFlags As MELRADEXSecurityDescriptor.MELRADEX_SecurityDescriptor_Flags, actnPath As ActionPath) As Boolean

        Dim stackInx As Int32
        Dim ioItem As FileIOItem = Nothing
        Dim retStatus As Boolean = False

        Try
            stackInx = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".GetFileSecurity", MELRADEXErr_StackDetailLevel.eOnlyIfHistoryOnStack)

            Dim secDescriptor As New MELRADEXSecurityDescriptor
            With secDescriptor
                .FilePath = FilePath
                .Flags = SDFlags
                .SecInfo = CopySecurityFlags
                ' NetType is taken as it stands here, without the high-word clearing done in
                ' GetFileFindData.
                .NetType = m_CurActionPath.SuperOpenParams.NetType
            End With

            ioItem = FileIOItem.CreateFileIOItem(JobState, m_TaskId, DataBlockSize, Nothing)
            If Not ioItem.GetSecurityDescriptor(secDescriptor, m_TaskRequest.IsFolder, True) Then
                cMELRADEX.MELRADEX_ErrAttach(0, "", True, False, secDescriptor.ErrorCode, False, 0, 0, Nothing, "")
                CreatePathEvent(m_CurActionPath, EventSeverity.Error_Action_failed, EventCategory.ErrMsgCategory, "", cMELRADEX.MELRADEXErr_LastException, Integer.MinValue)
                Exit Try
            End If

            ' BinaryLength - 1 is the upper bound, so a 120-byte descriptor gives a 120-element
            ' array that GetBinaryForm fills from offset 0.
            ReDim SecurityDescriptor(secDescriptor.SecurityDescriptor.BinaryLength - 1)
            secDescriptor.SecurityDescriptor.GetBinaryForm(SecurityDescriptor, 0)

            retStatus = True

        Catch ex As Exception
            CreatePathEvent(m_CurActionPath, EventSeverity.Error_Action_failed, EventCategory.ErrMsgCategory, "", ex, Integer.MinValue)
        Finally
            FileIOItem.DisposeFileIOClass(ioItem)
            cMELRADEX.MELRADEX_RoutinePop(stackInx)
        End Try

        Return retStatus

    End Function

    ''' <summary>
    ''' Writes a binary security descriptor to FilePath for SecInfo parts named by
    ''' CopySecurityFlags. FTP paths are skipped as success; a failure whose recorded error number
    ''' is 2 or 3 is downgraded to a not-found warning and still returns True, while any other
    ''' failure returns False.
    ''' </summary>
    Private Function SetFileSecurity(ByVal FilePath As MELRADEXPathInfo,
                                     ByVal CopySecurityFlags As WinAPIs.SECURITY_INFORMATION,
                                     ByVal SecurityDescriptor() As Byte,
                                     ByVal SDFlags As MELRADEXSecurityDescriptor.MELRADEX_SecurityDescriptor_Flags, ActnPath As ActionPath) As Boolean

        Dim stackInx As Int32
        Dim ioItem As FileIOItem = Nothing
        Dim retStatus As Boolean = False

        Try
            stackInx = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".SetFileSecurity", MELRADEXErr_StackDetailLevel.eOnlyIfHistoryOnStack)


            If ActnPath.IsFTP Then
                retStatus = True
                Exit Try
            End If


            Dim secDescriptor As New MELRADEXSecurityDescriptor
            With secDescriptor
                .FilePath = FilePath
                .Flags = SDFlags
                ' NetType is forced to 0 for the write, unlike GetFileSecurity which passes the
                ' current path's NetType.
                .NetType = 0
                .SecInfo = CopySecurityFlags
                ' The byte array is parsed here with offset 0 and IsDS False; a malformed array
                ' throws at this point and is reported by the Catch block with the
                ' security-not-set message.
                .SecurityDescriptor = New System.Security.AccessControl.CommonSecurityDescriptor(m_TaskRequest.IsFolder, False, SecurityDescriptor, 0)
            End With

            ioItem = FileIOItem.CreateFileIOItem(JobState, m_TaskId, DataBlockSize, Nothing)

            Dim isFolder As Boolean = m_TaskRequest.IsFolder
            ' For an archived version whose extract type is one of the two custom per-file or
            ' per-folder types, the target is written as a folder even when the task request is
            ' for a file.
            If ActnPath.ArchiveVersion <> 0 Then
                Dim archType As ArchInternalTypes
                archType = FileIOItem.ArchiveExtractType(ActnPath.FileName)
                If archType = ArchInternalTypes.Obnetra_Custom_Per_File Or
                                    archType = ArchInternalTypes.Obnetra_Custom_Per_Folder Then
                    isFolder = True
                End If
            End If

            ' The third argument is True only for Azure Blob, Amazon S3 and Azure File storage, so
            ' the descriptor write is told when the target lives in cloud storage.
            If Not ioItem.SetSecurityDescriptor(secDescriptor, isFolder, ActnPath.StorageType = eStorageType.Azure_Blob OrElse ActnPath.StorageType = eStorageType.Amazon_S3 OrElse ActnPath.StorageType = eStorageType.Azure_File, FilePath) Then
                cMELRADEX.MELRADEX_ErrAttach(0, "", True, False, secDescriptor.ErrorCode, False, 0, 0, Nothing, "")
                CreatePathEvent(ActnPath, EventSeverity.Error_Action_failed, EventCategory.CopyCategory, MELRADEX_Msg(MELRADEXMsg.eAction_File_Security) & MELRADEX_Msg(MELRADEXMsg.eNTFS_security_not_set_due_to_file_problem), cMELRADEX.MELRADEXErr_LastException, Integer.MinValue)

                ' The error number read here is the one recorded on ActnPath.ResultEx after the
                ' event above; only codes 2 and 3 fall through to retStatus = True.
                If ActnPath.ResultEx.ErrNumber = 2 Or ActnPath.ResultEx.ErrNumber = 3 Then
                    ActnPath.ResultEx.EventSeverity = EventSeverity.Warning_File_not_found
                Else
                    Exit Try
                End If
            End If

            retStatus = True

        Catch ex As Exception
            CreatePathEvent(ActnPath, EventSeverity.Error_Action_failed, EventCategory.ErrMsgCategory, MELRADEX_Msg(MELRADEXMsg.eAction_File_Security) & MELRADEX_Msg(MELRADEXMsg.eNTFS_security_not_set_due_to_file_problem), ex, Integer.MinValue)
        Finally
            FileIOItem.DisposeFileIOClass(ioItem)
            cMELRADEX.MELRADEX_RoutinePop(stackInx)
        End Try

        Return retStatus

    End Function

    ''' <summary>
    ''' Creates the archive entry that stands for a directory: it builds a unique archive name,
    ''' settles dates and security on ActnPath.SuperOpenParams, makes the parent folders, then
    ''' creates and closes an empty file at that name. Returns False when the name comes back empty,
    ''' when the open fails, or on an exception.
    ''' </summary>
    Private Function ArchiveAddDir(ByVal SourceActionPath As ActionPath,
                                   ByVal ActnPath As ActionPath,
                                   ByVal DirArchType As ArchInternalTypes,
                                   ByVal FilePath As MELRADEXPathInfo,
                                   Optional ByVal BypassSettingSecurity As Boolean = False) As Boolean

        Dim stackInx As Int32
        Dim ioItem As FileIOItem = Nothing
        Dim archivedirPath As MELRADEXPathInfo
        Dim SecurityBLOB(0) As Byte
        Dim retStatus As Boolean = False

        Try
            stackInx = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".ArchiveAddDir", MELRADEXErr_StackDetailLevel.eOnlyIfHistoryOnStack)

            ' The root length passed to MELRADEXPathInfo marks where ActnPath.RootPath ends inside
            ' the built name.
            Dim archivedirName As String = ArchiveBuildUniqueName(ActnPath, FilePath.FullPath, DirArchType, ActnPath.ArchiveVersion)
            archivedirPath = New MELRADEXPathInfo(archivedirName, False, False, ActnPath.RootPath.Length, False, 0, "")

            ' An empty name means no archive entry can be made, so the method returns False
            ' without an event.
            If String.IsNullOrEmpty(archivedirPath.FullPath) Then
                Exit Try
            End If

            ' #1/1/1900# is the "no date set" value, so an unset creation date becomes the current
            ' UTC time before it is copied below.
            If ActnPath.SuperOpenParams.NewCreateDate = #1/1/1900# Then
                ActnPath.SuperOpenParams.NewCreateDate = DateTime.UtcNow
            End If

            With ActnPath

                ' All three timestamps of the archive entry are given the creation date, so the
                ' new entry shows one consistent time.
                .SuperOpenParams.NewLastAccessDate = .SuperOpenParams.NewCreateDate
                .SuperOpenParams.NewModificationDate = .SuperOpenParams.NewCreateDate

                ' Security is copied only when the path asks for it, no descriptor is already on
                ' the open parameters, and the caller did not bypass it; an existing descriptor is
                ' never replaced.
                If (.Flags And ActionPath.eAction_Flags.CopySecurity) Then
                    If (.SuperOpenParams.SecurityDescriptor Is Nothing) AndAlso (Not BypassSettingSecurity) Then
                        If SourceActionPath IsNot Nothing Then
                            ' The source's descriptor is read with the target's SecInfo but the
                            ' source's own SecFlags; on failure the entry is still created, only
                            ' with a warning prefix on the result.
                            If Not GetFileSecurity(New MELRADEXPathInfo(FullPath(SourceActionPath), False, False, 0, False, 0, ""), .SuperOpenParams.SecInfo,
                                                    SecurityBLOB, SourceActionPath.SuperOpenParams.SecFlags, SourceActionPath) Then
                                .ResultEx.EventSeverity = EventSeverity.Warning_setting_value_to_default
                                .ResultEx.EventCategory = EventCategory.CopyCategory
                                .ResultEx.AddMessagePrefix(MELRADEX_Msg(MELRADEXMsg.eArchFileSecurityNotChanged))
                            Else
                                .SuperOpenParams.SecurityDescriptor = SecurityBLOB
                            End If
                        Else
                            ' Without a source path there is nothing to read security from, so a
                            ' warning is raised and creation goes on with default security.
                            CreatePathEvent(ActnPath, EventSeverity.Warning_setting_value_to_default, EventCategory.CopyCategory, MELRADEX_Msg(MELRADEXMsg.eNTFS_SecurityPermission_are_not_copied) & MELRADEX_Msg(MELRADEXMsg.eUnknownSourceReadFailure), Nothing, Integer.MinValue)
                        End If
                    End If
                End If

                Dim existingFolderFound As Boolean = False
                Dim existingDirFound As Boolean = False
                ' Failing to make the parent folders only raises a warning; the open below is
                ' still tried and reports its own failure if the folder is missing.
                If Not MakeNestedDirs(ActnPath, existingFolderFound, existingDirFound, Nothing) Then
                    CreatePathEvent(ActnPath, EventSeverity.Warning_File_not_found, EventCategory.Directory, String.Format(MELRADEX_Msg(MELRADEXMsg.eFolderCreationFailed), FullPath(ActnPath)), Nothing, Integer.MinValue)
                End If
            End With

            'Create File here
            ioItem = FileIOItem.CreateFileIOItem(JobState, m_TaskId, DataBlockSize, Nothing)

            Dim bRet As Boolean

            ' CREATE_ALWAYS with GENERIC_WRITE makes a new empty entry or truncates one already at
            ' that name; the request flags and the trailing dates and sizes are passed as given.
            bRet = OpenFile(ioItem, ActnPath, archivedirPath, AccessFlags.GENERIC_WRITE,
                            IntPtr.Zero, 0, CreationFlags.CREATE_ALWAYS, 0,
                            CType(&H400200, MELRADEXFileRequest.MELRADEX_File_Request_Flags), "", 0, 0, False, False, 0, #1/1/1900#, 0,
                            ActnPath.InstanceId, ActnPath.FileId)

            If Not bRet Then
                ActnPath.ResultEx.EventCategory = EventCategory.Create
                ActnPath.ResultEx.AddMessagePrefix(MELRADEX_Msg(MELRADEXMsg.eArchiveDirectoryCreation))
                Exit Try
            End If
            ' The entry needs no content, so it is closed right after a successful open.
            CloseFile(ioItem, ActnPath, False, True)


            retStatus = True

        Catch ex As Exception
            CreatePathEvent(ActnPath, EventSeverity.Error_Action_failed, EventCategory.ErrMsgCategory, "", ex, Integer.MinValue)
        Finally
            ' CloseFile runs here whenever an item was created, so the open item is also closed on
            ' the failure and exception paths.
            If ioItem IsNot Nothing Then CloseFile(ioItem, ActnPath, False, False)
            cMELRADEX.MELRADEX_RoutinePop(stackInx)
        End Try

        Return retStatus

    End Function

#End Region

#Region "Remove"

    ''' <summary>
    ''' Removes one file for ActnPath by the means its storage calls for: an FTP connection, an
    ''' Azure blob delete, an Amazon S3 delete, or a FileIOItem for local and network paths. For the
    ''' last kind a set BackupFolder moves the file there instead of deleting it; a missing file
    ''' counts as removed and returns True, while a file in use or any other error returns False.
    ''' </summary>
    Private Function DeleteFile(ByVal ActnPath As ActionPath, Optional ByVal FileName As MELRADEXPathInfo = Nothing) As Boolean

        Dim stackInx As Int32
        Dim deleteState As Boolean
        Dim ftpLocal As MELRADEXFtp = Nothing
        Dim retStatus As Boolean = False

        Try
            stackInx = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".DeleteFile", MELRADEXErr_StackDetailLevel.eOnlyIfHistoryOnStack)

            ' When no name is given the path's own full path is deleted.
            If FileName Is Nothing Then FileName = New MELRADEXPathInfo(FullPath(ActnPath), False, False, 0, False, 0, "")
            ' CopyStats is made here because every branch below hands it on to collect counts.
            If ActnPath.CopyStats Is Nothing Then ActnPath.CopyStats = New CopyStats

            If ActnPath.IsFTP Then

                ' The FTP connection is kept in ftpLocal so the outer Finally can give it back to
                ' the pool even if DeleteFile throws.
                ftpLocal = MELRADEXFtp.GetFTPConnection(ActnPath.FtpProperties)
                ftpLocal.DeleteFile(FileName.FullPath, ActnPath.CopyStats, JobState)
            ElseIf ActnPath.StorageType = eStorageType.Azure_Blob Then
                ' The account profile takes the access name from ServerName and the two
                ' credentials from PathUserId and PathPassword after cFileIOService.ProcessValue.
                Dim azureStorageTaskProfile As New JaldaVia.AzureStorageAccountProfile
                azureStorageTaskProfile.AccessName = ActnPath.ServerName
                azureStorageTaskProfile.AccountName = ""
                azureStorageTaskProfile.AccountType = JaldaVia.AzureStorageAccountProfile.eAccountType.Blob
                azureStorageTaskProfile.Reg1 = cFileIOService.ProcessValue(ActnPath.PathUserId)
                azureStorageTaskProfile.Reg2 = cFileIOService.ProcessValue(ActnPath.PathPassword)

                Dim azureStorageTask As JaldaVia.AzureBlobStorage = New JaldaVia.AzureBlobStorage(cMELRADEX, azureStorageTaskProfile)

                Dim azureContainer As String = ""
                Dim azureBLOB As String = ""
                Dim taskFullPath As String = m_TaskRequest.FullPath(ActnPath.IdxPath, True)
                ' The container is cut from the task's full path ahead of its first backslash;
                ' without a backslash both the container and the blob name stay empty strings.
                Dim ndxSlash As Integer = taskFullPath.IndexOf("\")
                If ndxSlash <> -1 Then
                    azureContainer = taskFullPath.Substring(0, ndxSlash - 1)
                    azureBLOB = JaldaVia.AzureBlobStorage.BlobFileName(ActnPath, m_TaskRequest.Subfolder, "")
                End If

                If cMELRADEX.cMELRADEXLog.LogIsActive Then
                    cMELRADEX.cMELRADEXLog.InsertMsg($"Deleting Azure file FullPath={taskFullPath}{Environment.NewLine}" &
                                           $"    container={azureContainer}, blob={azureBLOB}", True, True)

                End If

                azureStorageTask.DeleteBlob(azureContainer, azureBLOB)

            ElseIf ActnPath.StorageType = eStorageType.Amazon_S3 Then
                ' The key id comes from PathUserId and the key from PathPassword, both through
                ' ProcessValue.
                Dim amazonS3tpAccount As New JaldaVia.AmazonS3Profile
                amazonS3tpAccount.AccessKey = cFileIOService.ProcessValue(ActnPath.PathPassword)
                amazonS3tpAccount.AccessKeyId = cFileIOService.ProcessValue(ActnPath.PathUserId)
                amazonS3tpAccount.RegionName = ActnPath.AmazonRegionName
                Dim s3Client As New JaldaVia.AmazonS3(amazonS3tpAccount, cMELRADEX)

                Dim taskFullPath As String = m_TaskRequest.FullPath(ActnPath.IdxPath, True)
                Dim bucketName As String = ""
                ' The bucket is RootPath up to its first backslash, so "data\in" gives "data", and
                ' a root with no backslash is used whole.
                Dim ndxSlash As Integer = ActnPath.RootPath.IndexOf("\"c)
                If ndxSlash = -1 Then
                    bucketName = ActnPath.RootPath
                Else
                    bucketName = ActnPath.RootPath.Substring(0, ndxSlash)
                End If
                Dim s3FileName = JaldaVia.AmazonS3.S3FileName(ActnPath, m_TaskRequest.Subfolder, ActnPath.FileName)


                If cMELRADEX.cMELRADEXLog.LogIsActive Then
                    cMELRADEX.cMELRADEXLog.InsertMsg($"Deleting Amazon file FullPath={taskFullPath} BucketName={bucketName}, FileName={s3FileName}", True, True)

                End If
                s3Client.DeleteFile(bucketName, s3FileName)

            Else
                Dim ioItem As FileIOItem = Nothing
                Dim failureEncountered As Boolean = False

                Try
                    ioItem = FileIOItem.CreateFileIOItem(JobState, m_TaskId, DataBlockSize, Nothing)
                    ' With a backup folder set, a successful move replaces the delete and leaves
                    ' the inner Try with success; a failed move only warns and the file is then
                    ' deleted as usual.
                    If Len(ActnPath.BackupFolder) > 0 Then

                        If ioItem.MoveToBackupFolder(ActnPath, m_TaskRequest) = False Then
                            CreatePathEvent(ActnPath, EventSeverity.Warning_File_not_found,
                                 EventCategory.DeleteCategory,
                                "Unable to save the original file to the backup folder. ", Nothing, Integer.MinValue)
                        Else
                            retStatus = True
                            Exit Try
                        End If
                    End If

                    ' DeleteFile reports through its return value and LastError; deleteState is
                    ' passed by reference and not read afterwards.
                    If Not ioItem.DeleteFile(FileName, ActnPath.CopyStats, deleteState) Then
                        ' Codes 2 and 3 mean the file is already gone, so the path is marked
                        ' Removed and retStatus stays True even though failureEncountered is set.
                        If ioItem.LastError = 2 Or ioItem.LastError = 3 Then
                            retStatus = True
                            cMELRADEX.MELRADEX_ErrAttach(0, "", True, False, ioItem.LastError, False, 0, 0, Nothing, "")
                            CreatePathEvent(ActnPath, EventSeverity.Warning_File_not_found, EventCategory.FileFolderDelete, MELRADEX_Msg(MELRADEXMsg.eDeleteFailed_FileNotFound), cMELRADEX.MELRADEXErr_LastException, Integer.MinValue)
                            ActnPath.ActionResult = ActionPath.ActionResults.Removed
                        ElseIf ioItem.LastError = 32 Then
                            cMELRADEX.MELRADEX_ErrAttach(0, "", True, False, ioItem.LastError, False, 0, 0, Nothing, "")
                            CreatePathEvent(ActnPath, EventSeverity.Warning_setting_value_to_default, EventCategory.TargetFileAccess, "", cMELRADEX.MELRADEXErr_LastException, Integer.MinValue)
                            ActnPath.ActionResult = ActionPath.ActionResults.FileInUse
                        Else
                            cMELRADEX.MELRADEX_ErrAttach(0, "", True, False, ioItem.LastError, False, 0, 0, Nothing, "")
                            CreatePathEvent(ActnPath, EventSeverity.Error_Action_failed, EventCategory.ErrMsgCategory, "", cMELRADEX.MELRADEXErr_LastException, Integer.MinValue)
                        End If
                        failureEncountered = True
                    End If
                Catch ex As Exception
                    ' The inner Try exists only so its Finally releases ioItem; exceptions go on
                    ' to the outer Catch, which reports them.
                    Throw
                Finally
                    FileIOItem.DisposeFileIOClass(ioItem)
                End Try

                ' Leaves before the final retStatus = True, so the value already set for each
                ' failure kind is what gets returned.
                If failureEncountered Then
                    Exit Try
                End If
            End If

            retStatus = True

        Catch ex As Exception
            CreatePathEvent(ActnPath, EventSeverity.Error_Action_failed, EventCategory.ErrMsgCategory, "", ex, Integer.MinValue)
        Finally
            ' The FTP connection goes back to the pool here on every exit path.
            If ftpLocal IsNot Nothing Then MELRADEXFtp.ReleaseFTPConnection(ftpLocal)
            cMELRADEX.MELRADEX_RoutinePop(stackInx)
        End Try

        Return retStatus

    End Function

    ''' <summary>
    ''' Removes the directory of m_CurActionPath, emptying it first when the TruncateDelete flag is
    ''' set, through FTP, Amazon S3, Azure Blob or a FileIOItem. Local and network removal stops
    ''' after a five-minute budget and reports an interrupted truncate as failure.
    ''' </summary>
    Private Function RemoveDirectory() As Boolean

        Dim stackInx As Int32
        Dim ioItem As FileIOItem = Nothing
        Dim retStatus As Boolean = False
        Dim ftpLocal As MELRADEXFtp = Nothing

        Dim dirPath As MELRADEXPathInfo

        Try
            stackInx = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".RemoveDirectory", MELRADEXErr_StackDetailLevel.eOnlyIfHistoryOnStack)

            ' The item is made before the storage type is known, so it is also created and
            ' released on the FTP and cloud branches where it is not used.
            ioItem = FileIOItem.CreateFileIOItem(JobState, m_TaskId, DataBlockSize, Nothing)

            dirPath = New MELRADEXPathInfo(FullPath(m_CurActionPath), False, False, 0, False, 0, "")


            If m_CurActionPath.CopyStats Is Nothing Then m_CurActionPath.CopyStats = New CopyStats

            If m_CurActionPath.IsFTP Then
                ftpLocal = MELRADEXFtp.GetFTPConnection(m_CurActionPath.FtpProperties)
                ' The FTP branch sets ActionResult to Removed or NotRemoved from the connection's
                ' own result.
                If ftpLocal.RemoveDirectory(FullPath(m_CurActionPath), (m_CurActionPath.Flags And ActionPath.eAction_Flags.TruncateDelete) <> 0, m_CurActionPath.CopyStats, JobState) Then
                    m_CurActionPath.ActionResult = ActionPath.ActionResults.Removed
                    retStatus = True
                Else
                    m_CurActionPath.ActionResult = ActionPath.ActionResults.NotRemoved
                End If

            ElseIf m_CurActionPath.StorageType = eStorageType.Amazon_S3 Then

                Dim amazonS3tpAccount As New JaldaVia.AmazonS3Profile
                amazonS3tpAccount.AccessKey = cFileIOService.ProcessValue(m_CurActionPath.PathPassword)
                amazonS3tpAccount.AccessKeyId = cFileIOService.ProcessValue(m_CurActionPath.PathUserId)
                amazonS3tpAccount.RegionName = m_CurActionPath.AmazonRegionName
                Dim s3Client As New JaldaVia.AmazonS3(amazonS3tpAccount, cMELRADEX)

                Dim bucketName As String = ""
                Dim ndxSlash As Integer = m_CurActionPath.RootPath.IndexOf("\"c)
                If ndxSlash = -1 Then
                    bucketName = m_CurActionPath.RootPath
                Else
                    bucketName = m_CurActionPath.RootPath.Substring(0, ndxSlash)
                End If

                ' The S3 folder is named by the path's FileId, not by its name, and this branch
                ' returns True unless DeleteFolder throws.
                s3Client.DeleteFolder(bucketName, m_CurActionPath.FileId.ToString(), (m_CurActionPath.Flags And ActionPath.eAction_Flags.TruncateDelete) <> 0)
                retStatus = True

            ElseIf m_CurActionPath.StorageType = eStorageType.Azure_Blob Then
                Dim azureStorageTaskProfile As New JaldaVia.AzureStorageAccountProfile
                azureStorageTaskProfile.AccessName = m_CurActionPath.ServerName
                azureStorageTaskProfile.AccountName = ""
                azureStorageTaskProfile.AccountType = JaldaVia.AzureStorageAccountProfile.eAccountType.Blob
                azureStorageTaskProfile.Reg1 = cFileIOService.ProcessValue(m_CurActionPath.PathUserId)
                azureStorageTaskProfile.Reg2 = cFileIOService.ProcessValue(m_CurActionPath.PathPassword)

                Dim azureStorageTask As JaldaVia.AzureBlobStorage = New JaldaVia.AzureBlobStorage(cMELRADEX, azureStorageTaskProfile)

                Dim azureContainer As String = ""
                ' The container is cut from RootPath: up to the first backslash when one exists,
                ' otherwise the whole root less its last character.
                Dim ndxSlash As Integer = m_CurActionPath.RootPath.IndexOf("\"c)
                If ndxSlash = -1 Then
                    azureContainer = m_CurActionPath.RootPath.Substring(0, m_CurActionPath.RootPath.Length - 1)
                Else
                    azureContainer = m_CurActionPath.RootPath.Substring(0, ndxSlash - 1)
                End If

                Dim azureTruncatedRun As Boolean = False
                ' azureTruncatedRun is set by the delete when it stopped before all blobs in the
                ' subfolder were removed.
                azureStorageTask.DeleteBlobsInFolder(azureContainer, m_TaskRequest.Subfolder, azureTruncatedRun)
                If azureTruncatedRun Then
                    CreatePathEvent(m_CurActionPath, EventSeverity.Warning_File_not_found, EventCategory.TruncateCategory, "Truncate delete interrupted due to long duration. ", Nothing, Integer.MinValue)
                    retStatus = False
                    m_CurActionPath.ActionResult = ActionPath.ActionResults.Failed
                Else
                    retStatus = True
                End If

            Else    'Not FTP or azure or aws
                Dim truncatedRun As Boolean = False
                ' The deadline is fixed once, five minutes after the call starts, and
                ' RemoveDirectory checks it while truncating.
                Dim TruncateEndTime As DateTime = DateTime.UtcNow.AddMinutes(5)

                ' The two purge flags come from the task request's FileActnFlags; when a truncate
                ' runs out of time, truncatedRun comes back True.
                retStatus = ioItem.RemoveDirectory(dirPath, (m_CurActionPath.Flags And ActionPath.eAction_Flags.TruncateDelete) <> 0,
                                       m_CurActionPath.CopyStats, truncatedRun, TruncateEndTime,
                                       (m_TaskRequest.FileActnFlags And FileTaskRequest.MELRADEX_Action_Request_Flags.eMELRADEX_SourceDirPurgeEnabled) <> 0,
                                       (m_TaskRequest.FileActnFlags And FileTaskRequest.MELRADEX_Action_Request_Flags.eMELRADEX_SourceDirPurgeIfOriginalEntry) <> 0, False)

                ' An interrupted truncate is checked first and reported as Failed, whatever
                ' retStatus the removal returned.
                If truncatedRun Then
                    CreatePathEvent(m_CurActionPath, EventSeverity.Warning_File_not_found, EventCategory.TruncateCategory, "Truncate delete interrupted due to long duration. ", Nothing, Integer.MinValue)
                    retStatus = False
                    m_CurActionPath.ActionResult = ActionPath.ActionResults.Failed
                    Exit Try
                End If

                If Not retStatus Then
                    ' A missing directory is marked Removed in ActionResult yet the method still
                    ' returns False, so callers must read ActionResult to tell it from a real
                    ' failure.
                    If ioItem.LastError = 2 Or ioItem.LastError = 3 Then
                        cMELRADEX.MELRADEX_ErrAttach(0, "", True, False, ioItem.LastError, False, 0, 0, Nothing, "")
                        CreatePathEvent(m_CurActionPath, EventSeverity.Warning_File_not_found, EventCategory.FileFolderDelete, MELRADEX_Msg(MELRADEXMsg.eFailureWhileFolderDelete_SourcePathNotFound), cMELRADEX.MELRADEXErr_LastException, Integer.MinValue)
                        retStatus = False
                        m_CurActionPath.ActionResult = ActionPath.ActionResults.Removed
                    Else
                        ' Code 145 gets the directory-not-empty message; every other code is
                        ' reported as an inaccessible path, and both are recorded as Failed.
                        If ioItem.LastError = 145 Then
                            cMELRADEX.MELRADEX_ErrAttach(0, MELRADEX_Msg(MELRADEXMsg.eSOURCE_DIR_NOT_EMPTY), True, False,
                                           ioItem.LastError, False, 0, 0, Nothing, "")
                        Else
                            cMELRADEX.MELRADEX_ErrAttach(0, MELRADEX_Msg(MELRADEXMsg.eFailureWhileFolderDelete_SourcePathNotAccessible), True, False,
                                           ioItem.LastError, False, 0, 0, Nothing, "")
                        End If
                        CreatePathEvent(m_CurActionPath, EventSeverity.Warning_setting_value_to_default, EventCategory.DirectoryDelete, "", cMELRADEX.MELRADEXErr_LastException, Integer.MinValue)
                        retStatus = False
                        m_CurActionPath.ActionResult = ActionPath.ActionResults.Failed
                    End If

                    Exit Try
                End If
            End If


        Catch ex As Exception
            ' Exceptions from any branch are reported as an action failure on m_CurActionPath, and
            ' retStatus keeps whatever value it had when the exception was thrown.
            CreatePathEvent(m_CurActionPath, EventSeverity.Error_Action_failed, EventCategory.ErrMsgCategory, "", ex, Integer.MinValue)
        Finally
            If ftpLocal IsNot Nothing Then
                MELRADEXFtp.ReleaseFTPConnection(ftpLocal)
            End If
            FileIOItem.DisposeFileIOClass(ioItem)
            cMELRADEX.MELRADEX_RoutinePop(stackInx)
        End Try

        Return retStatus

    End Function

#End Region

End Class
