#Region " Imports "

Imports System.IO
Imports System.Data.SqlClient
Imports System.Runtime.InteropServices

Imports PelneVex.WinAPIs
Imports MELRADEXBrowseLib4.FileBrowse
Imports DorleTra.MELRADEXCommon
Imports DorleTra.SPIException
Imports MELRADEXLicenseLib4.SPILicense
Imports JaldaVia.Azure

Imports MELRADEXThrottleLib

#End Region

Partial Friend Class FileTask
    Implements IDisposable

#Region " Fields "

#End Region


#Region " State based Processing Methods "

#Region " ProcessRename "

    ''' <summary>Processes a file rename request. </summary>
    Private Sub ProcessRename()

        Dim intEntryID As Integer
        Dim DestPath As MELRADEXFileIOShared.MELRADEXPathInfo, SrcPath As MELRADEXFileIOShared.MELRADEXPathInfo

        ' Once set, this stays True for every later path in the same call, so those paths also
        ' skip the existence checks below.
        Dim SurrogatePathExist As Boolean = False
        Dim ioItem As FileIOItem = Nothing

        Try

            'Log Entry 
            intEntryID = cSPI.SPI_RoutinePush(ModuleName & ".ProcessRename")

            ioItem = FileIOItem.CreateFileIOItem(JobState, m_TaskId, DataBlockSize)

            'Process each path that was changed. 
            For intPathIdx As Integer = 0 To m_TaskRequest.ActionPaths.Length - 1

                m_CurActionPath = m_TaskRequest.ActionPaths(intPathIdx)
                ' Only non-null, non-source paths still NotProcessed are handled, so a second pass
                ' skips finished paths.
                If m_CurActionPath Is Nothing OrElse m_CurActionPath.ActionResult <> SPIFileIOShared.ActionPath.ActionResults.NotProcessed OrElse
                   m_CurActionPath.IsSourcePath Then Continue For

                'Build the path info objects. 
                SrcPath = New MELRADEXFileIOShared.MELRADEXPathInfo(FullPath(m_CurActionPath), False, False, 0, False)
                DestPath = New MELRADEXFileIOShared.MELRADEXPathInfo(m_CurActionPath.RootPath & m_CurActionPath.NewFileName, False, False, 0, False)

                'Check if file not renamed due to being part of surrogate file 
                If String.Compare(SrcPath.FullPath, DestPath.FullPath, True) = 0 Then
                    SurrogatePathExist = True
                End If

                'Check for invalid path 
                If String.IsNullOrEmpty(SrcPath.FullPath) Then
                    CreatePathEvent(m_CurActionPath, EventSeverity.Error, EventCategory.Data,
                                    SPI_Msg(msgEnum.DomainError_FILEPATHREQUIRED))
                    Continue For
                End If

                'Rename the object. Handle directory and files appropriately. 
                If m_CurActionPath.IsFTP Then  'Make the call to the FTP Server to Rename the existing file/folder. 

                    ' On FTP the rename goes ahead only when the old and new file names match
                    ' ignoring case; any other name change is reported as an error and the path
                    ' skipped.
                    If String.Compare(SrcPath.FileNameAndExt, DestPath.FileNameAndExt, True) <> 0 Then
                        CreatePathEvent(m_CurActionPath, EventSeverity.Error, EventCategory.Data,
                                        SPI_Msg(msgEnum.InvalidFTPRenameCmd0) & SPI_Msg(msgEnum.InvalidFTPRenameCmd1))
                        Continue For
                    End If

                Else
                    'Azure blobs skip the existence and read-only checks.
                    If m_CurActionPath.StorageType <> SPIFileIOShared.SPIStorageType.AzureDirectory AndAlso
                       m_CurActionPath.StorageType <> SPIFileIOShared.SPIStorageType.AzureBlobFile Then

                        'Make sure that the new name does not already exist as either a file or a folder. 
                        If SurrogatePathExist = False AndAlso m_TaskRequest.TaskQueueTime.AddSeconds(10) < DateTime.UtcNow Then
                            If m_TaskRequest.IsFolder Then

                                'Check if new folder already exists
                                If ioItem.FolderExists(DestPath) Then

                                    'Check if old folder exists
                                    If ioItem.FolderExists(SrcPath) Then
                                        CreatePathEvent(m_CurActionPath, EventSeverity.Warning, EventCategory.FileSystem,
                                                        String.Format("Unable to rename folder because the New folder name already exists. Path={0}", DestPath.FullPath))
                                        m_CurActionPath.ActionResult = SPIFileIOShared.ActionPath.ActionResults.Warning
                                    End If
                                    Continue For

                                End If
                            Else

                                'Check if new file already exists
                                If ioItem.FileExists(DestPath) Then
                                    If ioItem.FileExists(SrcPath) Then
                                        CreatePathEvent(m_CurActionPath, EventSeverity.Warning, EventCategory.FileSystem,
                                                        String.Format("Unable to rename file because the New file name already exists. Path={0}", DestPath.FullPath))
                                        'Preserve the result here because synchronization jobs may replace the file with the correct file. 
                                        m_CurActionPath.ActionResult = SPIFileIOShared.ActionPath.ActionResults.Warning
                                    End If
                                    Continue For
                                End If
                            End If
                        End If

                        ' The masked value is nonzero only when ReadOnly is set; the rename is
                        ' skipped if clearing it fails.
                        If (m_CurActionPath.SuperOpenParams.CurIOAttributes And IO.FileAttributes.ReadOnly) Then
                            'If the file is Read-Only, turn off the read-only attribute
                            If Not AlterFileAttributes(SrcPath, m_CurActionPath.SuperOpenParams.CurIOAttributes And (Not IO.FileAttributes.ReadOnly), m_CurActionPath) Then
                                m_CurActionPath.ResultEx.AddMessagePrefix(SPI_Msg(msgEnum.FilePermissionFormatStr, DestPath.FullPath))
                                Continue For
                            End If
                        End If

                    End If

                End If

                ' RenameFile raises its own failure events; only success is reported here.
                If RenameFile(SrcPath, DestPath, m_CurActionPath) Then  'RenameFile logs any errors. 

                    If m_TaskRequest.IsFolder Then
                        CreatePathEvent(m_CurActionPath, EventSeverity.Info, EventCategory.FileSystem,
                                         String.Format(SPI_Msg(msgEnum.FolderRenamedPath), DestPath.FullPath))

                    Else
                        CreatePathEvent(m_CurActionPath, EventSeverity.Info, EventCategory.FileSystem,
                                         String.Format(SPI_Msg(msgEnum.FileRenamedPath), DestPath.FullPath))
                    End If

                    ' CurIOAttributes is never modified in this method, so the full original set,
                    ' read-only included, is written back to the new name.
                    If (m_CurActionPath.SuperOpenParams.CurIOAttributes And IO.FileAttributes.ReadOnly) Then
                        'Restore the original attributes, including read-only, on the renamed object
                        If Not AlterFileAttributes(DestPath, m_CurActionPath.SuperOpenParams.CurIOAttributes, m_CurActionPath) Then
                            m_CurActionPath.ResultEx.AddMessagePrefix(String.Format(SPI_Msg(msgEnum.InvalidFilePermissions0), DestPath))
                        End If
                    End If

                End If   'Rename File

            Next   'Next Path 

        Catch ex As Exception
            ' An exception stops the remaining paths; the event is attached to whichever path was
            ' current.
            CreatePathEvent(m_CurActionPath, EventSeverity.Error, EventCategory.InternalError, "", ex)
        Finally
            FileIOItem.DisposeFileIOClass(ioItem)
            cSPI.SPI_RoutinePop(intEntryID)
        End Try

    End Sub

    ''' <summary>Rename the object to a specified name.</summary>
    ''' <param name="ExistingName">The full path to the object to rename</param>
    ''' <param name="NewName">The new path to use for the object</param>
    ''' <param name="ActnPath">The action path of the object being renamed.</param>
    ''' <returns>Returns true if the rename succeeds</returns>
    Private Function RenameFile(ByVal ExistingName As MELRADEXFileIOShared.MELRADEXPathInfo, ByVal NewName As MELRADEXFileIOShared.MELRADEXPathInfo,
                                ByVal ActnPath As SPIFileIOShared.ActionPath) As Boolean
        Dim intEntryID As Integer

        Dim ftpClient As SPIFtp = Nothing
        Dim tstSourceFileExists As Boolean
        Dim tstDestFileExists As Boolean

        ' Every Exit Try leaves the result False; only reaching the end of the Try sets True.
        RenameFile = False
        Try

            intEntryID = cSPI.SPI_RoutinePush(ModuleName & ".RenameFile")

            ' Created on demand because the file-system rename fills these statistics.
            If ActnPath.CopyStats Is Nothing Then ActnPath.CopyStats = New SPIFileIOShared.CopyStats()

            If ActnPath.IsFTP Then
                'Rename object on the FTP Server. 
                ftpClient = SPIFtp.GetFTPConnection(ActnPath.FtpProperties)
                With ftpClient
                    ' Success falls through; only failure logs and leaves.
                    If .RenameFile(ExistingName.FullPath, NewName.FullPath, JobState) Then
                    Else
                        CreatePathEvent(ActnPath, EventSeverity.Error, EventCategory.FTP, SPI_Msg(msgEnum.FileRenameFailed))
                        Exit Try
                    End If
                End With

            ElseIf ActnPath.StorageType = SPIFileIOShared.SPIStorageType.AzureDirectory Then
                Dim Renamed As Boolean = False
                Dim TaskLogId = cSPI.LogTaskId

                'Azure blob is a rename to a copy and a delete so run it asynchonously
                Using tsk As System.Threading.Tasks.Task = System.Threading.Tasks.Task.Run(
                    Async Function()
                        ' The caller's log id is copied onto the worker so log entries written
                        ' during the rename carry the same id.
                        cSPI.LogTaskId = TaskLogId
                        Renamed = Await ProcessAzureBlobRename(ExistingName, NewName, ActnPath)
                    End Function)
                    tsk.Wait()
                End Using

                If Not Renamed Then
                    CreatePathEvent(ActnPath, EventSeverity.Error, EventCategory.FTP, "Rename of Azure blob failed. ")
                    Exit Try
                End If

            Else   'Local file system path

                Dim ioItem As FileIOItem = Nothing
                Dim LogEvent As Boolean = False

                Try
                    ioItem = FileIOItem.CreateFileIOItem(JobState, m_TaskId, DataBlockSize)
                    With ioItem
                        If Not .RenameFile(ExistingName, NewName, MoveFileOptions.ReplaceExisting, False, True,
                                           ActnPath.CopyStats,
                                           Nothing, ActnPath.FRN, tstSourceFileExists, ActnPath.SuperOpenParams.BkupFileCreateDate, tstDestFileExists) Then
                            cSPI.SPI_ErrAttach(0, "", True, False, .LastError, False, EventSeverity.Unknown, EventCategory.Unknown, Nothing, "")
                            If cSPI.MELRADEXErr_Number = SPIErrors.BasicCommonException Then
                                Dim SpiEx As SPIException = cSPI.SPIErr_LastException
                                If m_TaskRequest.IsFolder Then
                                    'Possible the folder got renamed by an external app or our returned error code when there was as successful rename. (It happens.)
                                    If Not .FolderExists(ExistingName) AndAlso .FolderExists(NewName) Then
                                        cSPI.cSPILog.InsertMsg("Ignoring error on rename because the folder appears to already have been renamed. ")
                                        ' This Exit Try leaves only the inner Try. LogEvent is
                                        ' still False, so RenameFile goes on to return True,
                                        ' treating the earlier rename as a success.
                                        Exit Try
                                    End If
                                Else
                                    'Very rare but may be an A/V app running or the redirector stack is slow moving on Win2008. Check the overall redirector stack 
                                    If (Not .FileExists(ExistingName)) AndAlso .FileExists(NewName) Then
                                        cSPI.cSPILog.InsertMsg("Ignoring error on rename because the folder appears to already have been renamed. ")
                                        Exit Try
                                    End If
                                End If

                                ' Re-attach the saved exception so the classification below sees
                                ' the original rename error, not state left by the existence
                                ' checks.
                                cSPI.SPI_ErrAttach(0, "", True, False, -1, False, EventSeverity.Unknown, EventCategory.Unknown, SpiEx, "")
                            End If

                            ' These errors do not fail the task: the path is marked Ignored so
                            ' later paths still run.
                            If cSPI.MELRADEXErr_Number = SPIErrors.RenameFailableErrors OrElse cSPI.MELRADEXErr_Number = SPIErrors.InvalidRename Then
                                'The error can be ignored. Log a warning.
                                CreatePathEvent(ActnPath, EventSeverity.Warning, EventCategory.AccessDenied, SPI_Msg(msgEnum.DeniedAccessIgnoreContinue), cSPI.SPIErr_LastException)
                                'Preserve the result here because synchronization jobs may replace the file with the correct file. 
                                'Don't change result to fatal so other tasks can continue.
                                ActnPath.ActionResult = SPIFileIOShared.ActionPath.ActionResults.Ignored
                            ElseIf cSPI.MELRADEXErr_Number = SPIErrors.SharingViolation Then
                                CreatePathEvent(ActnPath, EventSeverity.Error, EventCategory.InternalError, SPI_Msg(msgEnum.RenameFileFailSharingViolation), cSPI.SPIErr_LastException)
                            Else
                                CreatePathEvent(ActnPath, EventSeverity.Error, EventCategory.InternalError, "", cSPI.SPIErr_LastException)
                            End If

                            ' Any unrecovered failure sets this so the outer Try is left with
                            ' RenameFile still False.
                            LogEvent = True

                        End If
                    End With
                Catch ex As Exception
                    ' Rethrow keeps the stack; the inner Finally still disposes the FileIOItem
                    ' before the outer Catch logs it.
                    Throw
                Finally
                    FileIOItem.DisposeFileIOClass(ioItem)
                End Try

                If LogEvent Then Exit Try   ' LogEvent is true on an error condition so leave.

            End If

            'All renames succeeded. 
            RenameFile = True

        Catch ex As Exception
            CreatePathEvent(ActnPath, EventSeverity.Error, EventCategory.InternalError, "", ex)
        Finally

            ' Runs on every exit so the pooled FTP connection is always returned.
            If ftpClient IsNot Nothing Then SPIFtp.ReleaseFTPConnection(ftpClient)

            cSPI.SPI_RoutinePop(intEntryID)
        End Try

    End Function

#End Region

#Region " ProcessAlter "

    ''' <summary>Alters the name, attributes, security, or dates for the objects of the task.</summary>
    Private Sub ProcessAlter()

        Dim intEntryID As Integer
        Dim ObjectPathInfo As MELRADEXFileIOShared.MELRADEXPathInfo
        Dim ioItem As FileIOItem = Nothing

        Try

            'Log Entry
            intEntryID = cSPI.SPI_RoutinePush(ModuleName & ".ProcessAlter")

            'Process each command path.
            For intPathIdx As Integer = 0 To m_TaskRequest.ActionPaths.Length - 1

                m_CurActionPath = m_TaskRequest.ActionPaths(intPathIdx)
                If m_CurActionPath Is Nothing OrElse
                   m_CurActionPath.IsSourcePath OrElse
                   m_CurActionPath.ActionResult <> SPIFileIOShared.ActionPath.ActionResults.NotProcessed Then Continue For

                'Get the full object path.
                ObjectPathInfo = New MELRADEXFileIOShared.MELRADEXPathInfo(FullPath(m_CurActionPath), False, False, 0, False)

                If m_CurActionPath.IsFTP Then
                    ' With no new name, the FTP path is marked OK without contacting the server.
                    If String.IsNullOrEmpty(m_CurActionPath.NewFileName) Then
                        'We arrive here when a re-transmit due to a conditional copy or time stamp different is requested 
                        'by the user. The transmit attribute tells the transmit module to send the object. 
                        m_CurActionPath.ActionResult = SPIFileIOShared.ActionPath.ActionResults.OK

                    Else
                        'Rename FTP object
                        If RenameFile(ObjectPathInfo,
                                      New MELRADEXFileIOShared.MELRADEXPathInfo(m_CurActionPath.RootPath & m_CurActionPath.NewFileName, False, False, 0, False), m_CurActionPath) Then
                            If m_TaskRequest.IsFolder Then
                                CreatePathEvent(m_CurActionPath, EventSeverity.Info, EventCategory.FileSystem,
                                                String.Format(SPI_Msg(msgEnum.FolderRenamed), cSPI.SPI_GetFileFromPath(m_CurActionPath.NewFileName)))
                            Else
                                CreatePathEvent(m_CurActionPath, EventSeverity.Info, EventCategory.FileSystem,
                                                String.Format(SPI_Msg(msgEnum.FileRenamed), cSPI.SPI_GetFileFromPath(m_CurActionPath.NewFileName)))
                            End If
                        End If
                    End If

                Else  'Not an FTP object path. A Windows file system path or a cloud object. 
                    Dim sbDetails As New System.Text.StringBuilder(256)

                    ' Case-sensitive suffix test; only the message changes for these files.
                    If m_CurActionPath.FileName.EndsWith(".~~A") Then
                        sbDetails.AppendFormat("Altered archive file {0}. ", m_CurActionPath.FileName)
                    End If

                    ' Captured before any step can clear ReadOnly from CurIOAttributes, so the
                    ' final message compares against the true starting attributes.
                    Dim strOriginalAttrs As String = SPI_FormatFileAttr(m_CurActionPath.SuperOpenParams.CurIOAttributes)

                    If Not String.IsNullOrEmpty(m_CurActionPath.NewFileName) Then
                        'The object is a file, and the name is being changed. 
                        If (m_CurActionPath.SuperOpenParams.CurIOAttributes And IO.FileAttributes.ReadOnly) Then
                            'If the object is Read-Only, turn off the read-only attribute so the rename will work.
                            If Not AlterFileAttributes(New MELRADEXFileIOShared.MELRADEXPathInfo(m_CurActionPath.NewFileName, False, False, 0, False),
                                                       m_CurActionPath.SuperOpenParams.CurIOAttributes And (Not IO.FileAttributes.ReadOnly), m_CurActionPath) Then
                                m_CurActionPath.ResultEx.AddMessagePrefix(SPI_Msg(msgEnum.FilePermissionFormatStr, m_CurActionPath.NewFileName))
                                Continue For
                            End If
                            'Turn off read only attr on CurIOAttributes so that rename does not fail
                            m_CurActionPath.SuperOpenParams.CurIOAttributes = m_CurActionPath.SuperOpenParams.CurIOAttributes And (Not IO.FileAttributes.ReadOnly)
                        End If

                        If Not RenameFile(New MELRADEXFileIOShared.MELRADEXPathInfo(FullPath(m_CurActionPath), False, False, 0, False),
                                          New MELRADEXFileIOShared.MELRADEXPathInfo(m_CurActionPath.RootPath & m_CurActionPath.NewFileName, False, False, 0, False), m_CurActionPath) Then
                            'File could not be renamed. RenameFile will log the error. This one is serious.
                            m_CurActionPath.ResultEx.AddMessagePrefix(String.Format(SPI_Msg(msgEnum.RenameFailedDestinationPath0), m_CurActionPath.NewFileName))
                            Continue For
                        Else
                            ' After a successful rename, the security, attribute and time steps
                            ' all target the new name.
                            ObjectPathInfo = New MELRADEXFileIOShared.MELRADEXPathInfo(m_CurActionPath.RootPath & m_CurActionPath.NewFileName, False, False, 0, False)
                            If m_TaskRequest.IsFolder Then
                                sbDetails.Append(String.Format(SPI_Msg(msgEnum.FolderRenamed), cSPI.SPI_GetFileFromPath(m_CurActionPath.NewFileName)))
                            Else
                                sbDetails.Append(String.Format(SPI_Msg(msgEnum.FileRenamed), cSPI.SPI_GetFileFromPath(m_CurActionPath.NewFileName)))
                            End If
                        End If
                    End If

                    ' Security is written only when the overwrite flag is set and a descriptor is
                    ' present.
                    If (m_CurActionPath.Flags And SPIFileIOShared.ActionPath.FlagValues.OverwriteSecurity) AndAlso
                       m_CurActionPath.SuperOpenParams.SecurityDescriptor IsNot Nothing Then

                        If (m_CurActionPath.SuperOpenParams.CurIOAttributes And IO.FileAttributes.ReadOnly) Then
                            'If the object is Read-Only, turn off the read-only attribute so the security can be set.
                            If Not AlterFileAttributes(ObjectPathInfo,
                                (m_CurActionPath.SuperOpenParams.CurIOAttributes And (Not IO.FileAttributes.ReadOnly)), m_CurActionPath) Then
                                m_CurActionPath.ResultEx.AddMessagePrefix(String.Format(SPI_Msg(msgEnum.InvalidFilePermission1), ObjectPathInfo))
                                Continue For
                            End If
                            'Turn off read only attr on CurIOAttributes
                            m_CurActionPath.SuperOpenParams.CurIOAttributes = m_CurActionPath.SuperOpenParams.CurIOAttributes And (Not IO.FileAttributes.ReadOnly)
                        End If

                        If Not SetFileSecurity(ObjectPathInfo, m_CurActionPath.SuperOpenParams.SecInfo,
                                               m_CurActionPath.SuperOpenParams.SecurityDescriptor,
                                               m_CurActionPath.SuperOpenParams.SecFlags, m_CurActionPath) Then    'SetFileSecurity will log the error.
                            Continue For

                        End If

                        sbDetails.Append(SPI_Msg(msgEnum.OverwriteSecurity))

                    ElseIf cSPI.IsMFT Then
                        'We are checking for security settings on new files but not overwriting them. 
                        'Save them as a property in the IOAttributes member. The MFT rollup will write these as attributes. 
                        'Security is stored as a property on the file. The core of the file will have to be located from the MFT. 
                        GetFileSecurity(ObjectPathInfo,
                                        SECURITY_INFORMATION.OWNER_SECURITY_INFORMATION Or SECURITY_INFORMATION.DACL_SECURITY_INFORMATION Or SECURITY_INFORMATION.SACL_SECURITY_INFORMATION,
                                        m_CurActionPath.SuperOpenParams.SecurityDescriptor, m_CurActionPath.SuperOpenParams.SecFlags, m_CurActionPath)
                    End If

                    ' The NotContentIndexed bit (8192) is copied from the parent folder: a parent
                    ' that has it adds it to NewIOAttributes, one without it clears it. A path
                    ' whose directory is the root is left as requested.
                    If (m_CurActionPath.SuperOpenParams.Flags And OpenFileFlags.FILE_ATTRIBUTE_NOT_CONTENT_INDEXED) AndAlso
                       Not (ObjectPathInfo.Directory = "\") Then
                        'Set the NOT_CONTENT_INDEXED flag based on the directory rather than processing each single file and 
                        '(possibly) resetting the flag during a SetFileTime call. 
                        'Uses Win32 API GetFileAttributes and sets the high bit of the dwFlagsAndAttributes word. 
                        'The exception is on Win2000 Workstation, where indexing is not enabled at all. 
                        'Turning off the attribute on Win2000 Workstation (Sys mgr locked the index off) would take this test in a 
                        'CreateDir if leg. But checking the directory tends to slow down the process, so we get the resident attributes of the 
                        'object and then determine if the object is in a folder that is content indexed. 
                        Dim DirAttr As IO.FileAttributes = CType(PelneVex.WinAPIs.GetFileAttributes(cSPI.SPI_GetDirFromPath(ObjectPathInfo.InternalPath(False), False)),
                                                              System.IO.FileAttributes)
                        m_CurActionPath.SuperOpenParams.NewIOAttributes = (m_CurActionPath.SuperOpenParams.NewIOAttributes And (Not IO.FileAttributes.NotContentIndexed)) Or
                                                                          (DirAttr And IO.FileAttributes.NotContentIndexed)

                    End If

                    'Change the attributes on the object in the file system if the object needs to be changed.
                    If m_CurActionPath.SuperOpenParams.CurIOAttributes <> m_CurActionPath.SuperOpenParams.NewIOAttributes Then
                        'transmit archive bit is added within AlterFileAttributes
                        If Not AlterFileAttributes(ObjectPathInfo, m_CurActionPath.SuperOpenParams.NewIOAttributes, m_CurActionPath,
                                                   ((m_CurActionPath.Flags And SPIFileIOShared.ActionPath.FlagValues.SkipTransmitArchiveBit) <> 0)) Then
                            m_CurActionPath.ResultEx.AddMessagePrefix(SPI_Msg(msgEnum.FileAlterFailed) & " " & sbDetails.ToString())
                            Continue For
                        End If
                        Dim tstAttrs As String = SPI_FormatFileAttr(m_CurActionPath.SuperOpenParams.NewIOAttributes)
                        If tstAttrs <> strOriginalAttrs Then
                            sbDetails.Append(String.Format(SPI_Msg(msgEnum.FileAttributesAltered), strOriginalAttrs, tstAttrs))
                        End If
                    End If

                    'Change the file times if needed.
                    If (m_CurActionPath.SuperOpenParams.NewCreateDate <> #1/1/1900#) OrElse
                       (m_CurActionPath.SuperOpenParams.CurModificationDate <> m_CurActionPath.SuperOpenParams.NewModificationDate) Then
                        ' A FileIOItem is created here for each path that needs a time change, after
                        ' the previous path's is disposed; the Finally disposes the one held when the loop ends.
                        FileIOItem.DisposeFileIOClass(ioItem)
                        ioItem = FileIOItem.CreateFileIOItem(JobState, m_TaskId, DataBlockSize)
                        Dim er As Integer = ioItem.SetFileTimes(ObjectPathInfo, m_CurActionPath.SuperOpenParams)
                        If er <> 0 Then
                            cSPI.SPI_ErrAttach(0, "", True, False, er)
                            CreatePathEvent(m_CurActionPath, EventSeverity.Error, EventCategory.InvalidOperation, "", cSPI.SPIErr_LastException)
                            Continue For
                        End If
                        ' Each date is reported separately, so the message states exactly which
                        ' times changed.
                        If m_CurActionPath.SuperOpenParams.NewCreateDate <> #1/1/1900# Then
                            sbDetails.Append("Create date altered. ")
                        End If
                        If m_CurActionPath.SuperOpenParams.CurModificationDate <> m_CurActionPath.SuperOpenParams.NewModificationDate Then
                            sbDetails.Append("Modification date altered. ")
                        End If
                    End If

                    ' An Info event is raised even when no step added details.
                    CreatePathEvent(m_CurActionPath, EventSeverity.Info, EventCategory.FileSystem, sbDetails.ToString())

                End If   'End - If ActnPath.IsFTP Then

            Next   'Next action Path

            Exit Try

        Catch ex As Exception
            ' An exception ends the loop, leaving later paths unprocessed, and is reported at task
            ' level rather than against the current path.
            CreateTaskException(ex) 'Handles logging the error.

        Finally
            FileIOItem.DisposeFileIOClass(ioItem)

            cSPI.SPI_RoutinePop(intEntryID)

        End Try

    End Sub

#End Region

#Region " FolderExists "

    ''' <summary>Checks if a file system or FTP folder exists.</summary>
    ''' <param name="FolderPath">The directory or folder to check for existance.</param>
    ''' <param name="ActnPath"></param>
    ''' <returns>True if the directory exists.</returns>
    Private Function FolderExists(ByVal FolderPath As MELRADEXFileIOShared.MELRADEXPathInfo, ByVal ActnPath As SPIFileIOShared.ActionPath) As Boolean
        'Special purpose function which queries if the incoming string represents a valid 
        'file object.  Captures errors if they occur - typically path format for the error.

        Dim intEntryID As Integer
        Dim ftpClient As SPIFtp = Nothing

        ' Any exception returns False; other errors keep whatever the check returned, plus an
        ' event.
        FolderExists = False    'Assume the absolute worst case that the Folder does not exist. 
        Try

            ' Sets the log id before the routine entry so that entry carries this job's id.
            cSPI.LogTaskId = m_TaskRequest.JobDisplayId
            intEntryID = cSPI.SPI_RoutinePush(ModuleName & ".FolderExists")

            If ActnPath.IsFTP Then 'Make the call to the FTP Server to determine if the directory exists. 
                ftpClient = SPIFtp.GetFTPConnection(ActnPath.FtpProperties)
                FolderExists = ftpClient.FolderExists(FolderPath.FullPath, JobState)

            Else    'If file system request. 
                'While this implimentation obviates the need to synchronize against Assure threads, other
                'system services can create a file in that path prior to both tests which would cause the result
                'to be invalid. (Tough luck, kids.)  
                Dim FileJobState As FileIOItem = Nothing

                Try

                    FileJobState = FileIOItem.CreateFileIOItem(JobState, m_TaskId, DataBlockSize)
                    With FileJobState
                        FolderExists = .FolderExists(FolderPath)

                        ' Not found and invalid name are normal "does not exist" answers and are
                        ' not logged.
                        If .LastError = 0 OrElse .LastError = ERROR_FILE_NOT_FOUND OrElse .LastError = ERROR_PATH_NOT_FOUND OrElse
                           .LastError = ERROR_INVALID_NAME Then     'ERROR_INVALID_NAME is FTP return. 

                        Else   'Some other error occured, log it. 
                            cSPI.SPI_ErrAttach(0, "", True, False, .LastError)
                            CreatePathEvent(ActnPath, EventSeverity.Error, EventCategory.ObjectMissing, SPI_Msg(msgEnum.ErrorCheckingObject) & "ErrorCode=" & .LastError)
                            Exit Try
                        End If

                    End With

                Catch ex As Exception
                    Throw

                Finally
                    FileIOItem.DisposeFileIOClass(FileJobState) 'Free the FileIOItem object.

                End Try

            End If

        Catch ex As Exception
            CreatePathEvent(ActnPath, EventSeverity.Error, EventCategory.InternalError, "", ex)
        Finally
            If ftpClient IsNot Nothing Then SPIFtp.ReleaseFTPConnection(ftpClient)

            cSPI.SPI_RoutinePop(intEntryID)

        End Try
    End Function

#End Region


#End Region


End Class
