Imports DorleTra
Imports PelneVex
Imports MELRADEXFileIOShared
Imports MELRADEXComServiceSetLib

' Request handlers that FileTask.ProcessRequest dispatches to: archive
' entries, files created, opened and closed for a copy, and what the service finds of a path or a
' server. File work goes through FileIOItem and the task's own helpers, as in the other handlers.
Partial Friend Class FileTask

#Region "Archive Methods"

    ''' <summary>
    ''' ArchiveAppend: each path gets its directory-add entry in the archive (ArchiveAddDir), with
    ''' the security of the source path where the path copies security.
    ''' </summary>
    Private Sub ProcessArchiveAdd()
        Dim Index As Integer

        Try
            Index = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".ProcessArchiveAdd", -2)

            For Each ap As ActionPath In m_TaskRequest.ActionPaths.Where(Function(p) p IsNot Nothing)
                If Not IsPathToProcess(ap) Then Continue For
                m_CurActionPath = ap

                ' ArchiveAddDir reports its own failures on the path.
                If ArchiveAddDir(TaskSourcePath(), ap, ArchInternalTypes.eDirAdd, New MELRADEXPathInfo(FullPath(ap))) Then
                    CreatePathEvent(ap, EventSeverity.Info, EventCategory.ArchAdd, "Archive entry added. ", Nothing, Integer.MinValue)
                    ap.ActionResult = ActionPath.ActionResults.Created
                End If
            Next

        Catch ex As Exception
            CreateTaskException(ex)
        Finally
            m_CurActionPath = Nothing
            cMELRADEX.MELRADEX_RoutinePop(Index)
        End Try
    End Sub

    ''' <summary>
    ''' ArchiveAlter and ArchiveCreate (the Alter_ types): each path gets an archive entry of the
    ''' given type that carries its new attributes, dates and security. CloseFile's restore of an
    ''' encrypted file (the Restore types) creates the empty file or folder at the path itself
    ''' instead; either way a path that succeeds ends as Created.
    ''' </summary>
    Private Sub ProcessArchiveAlter(ByVal ArchType As ArchInternalTypes)
        Dim Index As Integer

        Try
            Index = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".ProcessArchiveAlter " & ArchType.ToString, -2)

            For Each ap As ActionPath In m_TaskRequest.ActionPaths.Where(Function(p) p IsNot Nothing)
                If Not IsPathToProcess(ap) Then Continue For
                m_CurActionPath = ap

                Select Case ArchType
                    Case ArchInternalTypes.RestoreTempFile, ArchInternalTypes.MTRestoreTempFile
                        If Not CreateDestinationFile(ap) Then Continue For
                        CreatePathEvent(ap, EventSeverity.Info, EventCategory.Create, "Empty file created for the restore. ", Nothing, Integer.MinValue)

                    Case ArchInternalTypes.RestoreEmptyFolder, ArchInternalTypes.MTRestoreEmptyFolder
                        Dim MadeDirs As Boolean = False
                        Dim OldDirAttribs As Boolean = False
                        If Not MakeNestedDirs(ap, MadeDirs, OldDirAttribs, Nothing) Then Continue For
                        CreatePathEvent(ap, EventSeverity.Info, EventCategory.Create, "Empty folder created for the restore. ", Nothing, Integer.MinValue)

                    Case Else
                        If Not ArchiveAddDir(TaskSourcePath(), ap, ArchType, New MELRADEXPathInfo(FullPath(ap))) Then Continue For
                        CreatePathEvent(ap, EventSeverity.Info, EventCategory.ArchAttr, "Archive attributes entry added. ", Nothing, Integer.MinValue)
                End Select

                ' Set after the event, which would otherwise set its own result.
                ap.ActionResult = ActionPath.ActionResults.Created
            Next

        Catch ex As Exception
            CreateTaskException(ex)
        Finally
            m_CurActionPath = Nothing
            cMELRADEX.MELRADEX_RoutinePop(Index)
        End Try
    End Sub

    ''' <summary>
    ''' ArchiveDelete and ArchiveDeleteMFT: the item leaves its place and the archive keeps it. An
    ''' item still at its own name is renamed to its archive name of the given delete type (and
    ''' ends as Removed); where nothing is there under its own name any more, only the delete
    ''' entry is added (and the path ends as Created).
    ''' </summary>
    Private Sub ProcessArchiveDelete(ByVal ArchType As ArchInternalTypes)
        Dim Index As Integer
        Dim ioItem As FileIOItem = Nothing

        Try
            Index = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".ProcessArchiveDelete " & ArchType.ToString, -2)

            For Each ap As ActionPath In m_TaskRequest.ActionPaths.Where(Function(p) p IsNot Nothing)
                If Not IsPathToProcess(ap) Then Continue For
                m_CurActionPath = ap

                Dim ItemPath As New MELRADEXPathInfo(FullPath(ap))
                Dim ItemFound As Boolean
                If m_TaskRequest.IsFolder Then
                    ItemFound = FolderExists(ItemPath, ap)
                Else
                    ioItem = FileIOItem.CreateFileIOItem(JobState, m_TaskId, DataBlockSize, ThreadPoolClass)
                    ItemFound = ioItem.FileExists(ItemPath)
                    FileIOItem.DisposeFileIOClass(ioItem)
                    ioItem = Nothing
                End If

                If ItemFound Then
                    Dim ArchVersion As Integer = ap.ArchiveVersion
                    Dim ArchiveName As String = ArchiveBuildUniqueName(ap, ItemPath.FullPath, ArchType, ArchVersion)
                    ' No free archive name: ArchiveBuildUniqueName has reported it on the path.
                    If String.IsNullOrEmpty(ArchiveName) Then Continue For
                    ' RenameFile reports its own failures on the path.
                    If Not RenameFile(ItemPath, New MELRADEXPathInfo(ArchiveName), ap) Then Continue For
                    ap.ArchiveVersion = ArchVersion
                    CreatePathEvent(ap, EventSeverity.Info, EventCategory.ArchDel, String.Format("Moved to the archive as {0}. ", ArchiveName), Nothing, Integer.MinValue)
                    ap.ActionResult = ActionPath.ActionResults.Removed
                Else
                    ' The deleted item has no source to copy security from.
                    If Not ArchiveAddDir(Nothing, ap, ArchType, ItemPath, True) Then Continue For
                    CreatePathEvent(ap, EventSeverity.Info, EventCategory.ArchDel, "Archive delete entry added. ", Nothing, Integer.MinValue)
                    ap.ActionResult = ActionPath.ActionResults.Created
                End If
            Next

        Catch ex As Exception
            CreateTaskException(ex)
        Finally
            FileIOItem.DisposeFileIOClass(ioItem)
            m_CurActionPath = Nothing
            cMELRADEX.MELRADEX_RoutinePop(Index)
        End Try
    End Sub

#End Region

#Region "File Methods"

    ''' <summary>
    ''' Create_File_Dest of a file: each destination path is created as an empty file (its folder
    ''' made where missing), which its close gives the path's attributes, dates and security.
    ''' </summary>
    Private Sub ProcessCreateFile()
        Dim Index As Integer

        Try
            Index = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".ProcessCreateFile", -2)

            For Each ap As ActionPath In m_TaskRequest.ActionPaths.Where(Function(p) p IsNot Nothing)
                If Not IsPathToProcess(ap) Then Continue For
                m_CurActionPath = ap

                If CreateDestinationFile(ap) Then
                    CreatePathEvent(ap, EventSeverity.Info, EventCategory.Create, "File created. ", Nothing, Integer.MinValue)
                    ap.ActionResult = ActionPath.ActionResults.Created
                End If
            Next

        Catch ex As Exception
            CreateTaskException(ex)
            MarkAllBusyPathsAction(ActionPath.ActionResults.AR_Failed)
        Finally
            m_CurActionPath = Nothing
            cMELRADEX.MELRADEX_RoutinePop(Index)
        End Try
    End Sub

    ''' <summary>
    ''' OpenFiles: each destination path is opened for the copy that follows (OpenDestination). Its
    ''' FileIOItem stays open and registered under the path's FileIOGuid, which the answer carries
    ''' back; CopyFile_Request finds it by that guid and CloseFiles closes it. An opened path is
    ''' Started, as the copy's open destinations are.
    ''' </summary>
    Private Sub ProcessOpenFiles()
        Dim Index As Integer

        Try
            Index = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".ProcessOpenFiles", -2)

            ' The items belong to the task that asked for the opens.
            Dim OwnerTaskId As Guid = m_TaskRequest.OriginFileTaskId
            If OwnerTaskId = Guid.Empty Then OwnerTaskId = m_TaskId

            For Each ap As ActionPath In m_TaskRequest.ActionPaths.Where(Function(p) p IsNot Nothing)
                If Not IsPathToProcess(ap) Then Continue For
                m_CurActionPath = ap

                ' OpenDestination reports its own failures on the path.
                If OpenDestination(ap, IntPtr.Zero, OwnerTaskId) Then
                    ap.ActionResult = ActionPath.ActionResults.Started
                End If
            Next

        Catch ex As Exception
            CreateTaskException(ex)
        Finally
            m_CurActionPath = Nothing
            cMELRADEX.MELRADEX_RoutinePop(Index)
        End Try
    End Sub

    ''' <summary>
    ''' CloseFiles and Close_Files: the files that OpenFiles opened are closed by their FileIOGuid.
    ''' The close is a successful one (the file takes its final name, dates, attributes and
    ''' security) unless the request asks for the files to be deleted or the task is cancelled.
    ''' </summary>
    Private Sub ProcessCloseFiles()
        Dim Index As Integer

        Try
            Index = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".ProcessCloseFiles", -2)

            Dim DeleteFiles As Boolean = (m_TaskRequest.Flags And FileTaskRequest.RequestFlags.DeleteFiles) <> 0
            Dim CloseSuccess As Boolean = Not DeleteFiles AndAlso Not CancelAction

            For Each ap As ActionPath In m_TaskRequest.ActionPaths.Where(Function(p) p IsNot Nothing)
                If Not IsPathToProcess(ap) OrElse ap.FileIOGuid = Guid.Empty Then Continue For
                m_CurActionPath = ap

                Dim ioItem As FileIOItem = FileIOItem.GetFileIOClass(ap.FileIOGuid, ThreadPoolClass)
                If ioItem Is Nothing Then
                    CreatePathEvent(ap, EventSeverity.ErrDataLoss, EventCategory.General, "FileIOItem for path not found", Nothing, Integer.MinValue)
                    Continue For
                End If

                ' CloseFile disposes the item and reports a failed close on the path.
                Dim Closed As Boolean = CloseFile(ioItem, ap, DeleteFiles, CloseSuccess)
                ap.FileIOGuid = Guid.Empty
                If Closed Then
                    If CloseSuccess Then ap.CopyStats.NumFiles += 1
                    ap.ActionResult = ActionPath.ActionResults.Completed
                End If
            Next

        Catch ex As Exception
            CreateTaskException(ex)
        Finally
            m_CurActionPath = Nothing
            cMELRADEX.MELRADEX_RoutinePop(Index)
        End Try
    End Sub

#End Region

#Region "Information Methods"

    ''' <summary>
    ''' PathInfo: what the service finds of the request's path (m_TaskRequest.PathInfo), filled in
    ''' the same object: a drive path is named as one of this computer (so that other computers
    ''' reach it over its admin share) and whether it is encrypted is read from its attributes. A
    ''' path that does not exist is answered with a warning on the request.
    ''' </summary>
    Private Sub ProcessPathInfo()
        Dim Index As Integer
        Dim ioItem As FileIOItem = Nothing

        Try
            Index = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".ProcessPathInfo", -2)

            Dim PathInfo As MELRADEXPathInfo = m_TaskRequest.PathInfo
            If PathInfo Is Nothing OrElse String.IsNullOrEmpty(PathInfo.FullPath) Then
                CreateTaskException(New MELRADEXException(cMELRADEX, Nothing, 0, "No path passed in the path information request. ",
                                                          EventSeverity.Error, EventCategory.Arguments, ""))
                Exit Try
            End If

            ' FTP and cloud paths are answered as they came.
            If PathInfo.IsFTP OrElse PathInfo.IsAzureBlob Then Exit Try

            If Not PathInfo.IsUNC Then PathInfo.SetServerName(Environment.MachineName)

            ioItem = FileIOItem.CreateFileIOItem(JobState, m_TaskId, DataBlockSize, ThreadPoolClass)
            ioItem.TraceLogId = m_TaskRequest.JobDisplayId
            Dim Attribs As IO.FileAttributes = ioItem.GetFileAttributes(PathInfo)
            If Attribs <> CType(-1, IO.FileAttributes) Then
                PathInfo.IsEncrypted = (Attribs And IO.FileAttributes.Encrypted) <> 0
            Else
                ' The error number is the negated Win32 code, as the service's other errors carry it.
                If ioItem.LastError = WinAPIs.APIErrors.ERROR_FILE_NOT_FOUND OrElse ioItem.LastError = WinAPIs.APIErrors.ERROR_PATH_NOT_FOUND Then
                    CreateTaskException(New MELRADEXException(cMELRADEX, Nothing, 0 - ioItem.LastError,
                                                              String.Format("Path not found: {0}. ", PathInfo.FullPath), EventSeverity.Warning, EventCategory.FileNotFound, ""))
                Else
                    CreateTaskException(New MELRADEXException(cMELRADEX, Nothing, 0 - ioItem.LastError,
                                                              String.Format("Unable to read the attributes of {0}. ", PathInfo.FullPath), EventSeverity.Error, EventCategory.WinAPI, ""))
                End If
            End If

        Catch ex As Exception
            CreateTaskException(ex)
        Finally
            FileIOItem.DisposeFileIOClass(ioItem)
            cMELRADEX.MELRADEX_RoutinePop(Index)
        End Try
    End Sub

    ''' <summary>
    ''' ServerInfo: what the service knows of the server named in m_TaskRequest.ServerInfo, filled
    ''' in the same structure. Every server is asked whether it runs Windows NT
    ''' (MELRADEXServerInfo); this computer also gives its version, domain and (on Windows) its SID.
    ''' A server whose version stays unknown keeps VersionMajor 0, which the callers take as a stub.
    ''' </summary>
    Private Sub ProcessServerInfo()
        Dim Index As Integer

        Try
            Index = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".ProcessServerInfo", -2)

            Dim ServerName As String = ComServiceSet.MapToLocalMachine(m_TaskRequest.ServerInfo.ServerName)
            Dim IsThisComputer As Boolean = String.Compare(ServerName, Environment.MachineName, True) = 0

            Dim SvrInfo As New MELRADEXServerInfo
            SvrInfo.ServerName = If(IsThisComputer, "", ServerName)

            With m_TaskRequest.ServerInfo
                .ServerName = ServerName
                .Flags = ServerInfo.MELRADEXServerInfoFlags.Server
                .SV_Type = WinAPIs.SV_101_TYPES.SV_TYPE_SERVER
                ' Unknown until the look-up below gives it (the callers read it as a string).
                .SID = ""
                If SvrInfo.IsNt Then .SV_Type = .SV_Type Or WinAPIs.SV_101_TYPES.SV_TYPE_NT
                .ErrorCode = SvrInfo.ErrorCode

                If IsThisComputer Then
                    ' Known here without asking: only the SID look-up (Windows only) can fail.
                    .ErrorCode = 0
                    .SV_Type = .SV_Type Or WinAPIs.SV_101_TYPES.SV_TYPE_WORKSTATION
                    .VersionMajor = Environment.OSVersion.Version.Major
                    .VersionMinor = Environment.OSVersion.Version.Minor
                    .DomainName = Environment.UserDomainName
                    If Environment.OSVersion.Platform = PlatformID.Win32NT Then
                        .PlatformID = 500 ' PLATFORM_ID_NT
                        .SID = cMELRADEX.MELRADEX_GetLocalComputerSID(.ErrorCode)
                        .SIDNameUse = WinAPIs.SID_NAME_USE.SidTypeComputer
                    End If
                End If
            End With

            If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("ServerInfo: Name={0}, SV_Type={1}, Version={2}.{3}, ErrorCode={4}",
                    m_TaskRequest.ServerInfo.ServerName, m_TaskRequest.ServerInfo.SV_Type, m_TaskRequest.ServerInfo.VersionMajor,
                    m_TaskRequest.ServerInfo.VersionMinor, m_TaskRequest.ServerInfo.ErrorCode), True, True)

        Catch ex As Exception
            CreateTaskException(ex)
        Finally
            cMELRADEX.MELRADEX_RoutinePop(Index)
        End Try
    End Sub

#End Region

#Region "Helpers"

    ''' <summary>
    ''' A path these handlers act on: a destination that is Busy (as ProcessRequest counts the paths
    ''' that take part and as a copy marks the paths of its requests to another service), Pending
    ''' (as the worker sends it and the other handlers take it) or Accepted (as CloseFile's restore of
    ''' an encrypted file marks the one path it redoes; the rest are Required).
    ''' </summary>
    Private Function IsPathToProcess(ByVal ap As ActionPath) As Boolean
        Select Case ap.ActionResult
            Case ActionPath.ActionResults.Busy, ActionPath.ActionResults.Pending, ActionPath.ActionResults.Accepted
                Return Not ap.IsSourcePath
        End Select
        Return False
    End Function

    ''' <summary>The request's source path, or Nothing where it has none.</summary>
    Private Function TaskSourcePath() As ActionPath
        If m_TaskRequest.SourcePathIdx < 0 OrElse m_TaskRequest.SourcePathIdx >= m_TaskRequest.ActionPaths.Length Then Return Nothing
        Return m_TaskRequest.ActionPaths(m_TaskRequest.SourcePathIdx)
    End Function

    ''' <summary>
    ''' Creates the path's file empty and closes it as a finished copy, so that it takes the path's
    ''' dates, attributes and security. Returns False after the open or the close has reported its
    ''' failure on the path.
    ''' </summary>
    Private Function CreateDestinationFile(ByVal ap As ActionPath) As Boolean
        Dim ioItem As FileIOItem = Nothing

        Try
            ioItem = FileIOItem.CreateFileIOItem(JobState, m_TaskId, DataBlockSize, ThreadPoolClass)
            ioItem.TraceLogId = m_TaskRequest.JobDisplayId

            ' As for a copy's destination: an existing file is replaced only where the path allows
            ' read-only files to be overwritten.
            Dim OpenFlags As MELRADEXFileRequest.MELRADEX_File_Request_Flags = ap.OpenFlags Or MELRADEXFileRequest.MELRADEX_File_Request_Flags.CopyDest
            If (OpenFlags And MELRADEXFileRequest.MELRADEX_File_Request_Flags.Overwrite_Read_Only_Files) = 0 Then
                OpenFlags = OpenFlags Or MELRADEXFileRequest.MELRADEX_File_Request_Flags.Do_Not_Overwrite_Folder_or_File
            End If
            Dim Attribs As MELRADEXEnums.FileFlags = CType(CInt(ap.SuperOpenParams.NewIOAttributes), MELRADEXEnums.FileFlags)

            ' The file's folder is made where it is missing (MakeNestedDirs reports a failure).
            Dim MadeDirs As Boolean = False
            Dim DirExisted As Boolean = False
            If Not MakeNestedDirs(ap, MadeDirs, DirExisted, Nothing) Then Return False

            If Not OpenFile(ioItem, ap, New MELRADEXPathInfo(FullPath(ap)), MELRADEXEnums.AccessFlags.GENERIC_WRITE, IntPtr.Zero,
                            MELRADEXEnums.ShareFlags.None, MELRADEXEnums.CreationFlags.CREATE_ALWAYS, Attribs, OpenFlags) Then
                Return False
            End If

            ' CloseFile disposes the item, whatever the outcome.
            Dim Closed As Boolean = CloseFile(ioItem, ap, False, True)
            ioItem = Nothing
            Return Closed

        Finally
            FileIOItem.DisposeFileIOClass(ioItem)
        End Try
    End Function

#End Region

End Class
