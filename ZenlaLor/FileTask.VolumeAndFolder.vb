' Serves three kinds of task request: volume size queries, file utility requests for hashing or
' local copy, and the create-folder phase. ProcessVolumeInfo hands the caller's data object to a
' MELRADEXVolumeInfo built from the same path. ProcessFileUtility points m_CopyLocalDest at the
' current request before loading local I/O items and hashing. ProcessCreateFolder walks the
' destination action paths still in the Initial state, creates missing folders, then applies
' security, attributes and dates and records creation times. Each method pushes a routine onto the
' cMELRADEX stack, pops it in Finally, and turns exceptions into task exceptions instead of
' rethrowing.
#Region "Imports"

Imports DorleTra.MELRADEXCommon
Imports MELRADEXFileIOShared.FileUtil
Imports MELRADEXFileIOShared.SecurityIO
Imports PelneVex.WinAPIs
Imports System.Security.AccessControl
Imports MELRADEXBrowseLib4
Imports FenraLia
Imports System.IO
Imports MELRADEXFileIOShared
Imports System.Security.Cryptography
Imports System.Runtime.InteropServices
Imports PelneVex
Imports Microsoft.SqlServer.Management.Smo
Imports Rebex
Imports DorleTra
Imports FileCatalyst
Imports System.ServiceModel

#End Region


Partial Friend Class FileTask

#Region "Member Vars"

    ''' <summary>
    ''' Task identity passed to FileIOItem.CreateFileIOItem when folder times are set during the
    ''' create-folder phase.
    ''' </summary>
    Private m_TaskId As Guid

    ''' <summary>
    ''' Assigned from m_TaskRequest in ProcessFileUtility before GetLocalFileIOItems and
    ''' CalculateFileHash run.
    ''' </summary>
    Private m_CopyLocalDest As FileTaskRequest

#End Region

#Region "Private Methods"

    ''' <summary>
    ''' Retrieve the size information of a volume or a path.
    ''' </summary>
    Private Sub ProcessVolumeInfo(ByRef PassedVolInfoData As MELRADEXVolumeInfoData)
        Dim Index As Integer

        Try
            ' The returned Index is handed to MELRADEX_RoutinePop in Finally, so the routine stack
            ' stays balanced even when an exception is caught.
            Index = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".ProcessVolumeInfo", -2)

            Dim VolInfo As New MELRADEXVolumeInfo With {
                .Path = PassedVolInfoData.Path
            }

            ' The same data object that supplied the path is passed in to receive the volume
            ' information.
            VolInfo.GetVolumeInfo(PassedVolInfoData)

        Catch ex As Exception
            ' Errors are not rethrown; the caller sees them only through the task exception.
            CreateTaskException(ex)
        Finally
            cMELRADEX.MELRADEX_RoutinePop(Index)
        End Try
    End Sub

    ''' <summary>
    ''' ProcessFileUtility()
    ''' </summary>
    ''' <param name="FileUtility"></param>
    Private Sub ProcessFileUtility(ByRef FileUtility As MELRADEXFileUtility)
        Dim Index As Integer

        Try
            Index = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".ProcessFileUtility", -2)

            ' The combined mask makes either flag enough: a request holding only FU_CopyFileLocal
            ' gives a nonzero And, which VB treats as True, so a copy-local request also computes
            ' the hash.
            If FileUtility.Request And (FileUtilityRequests.FU_CalculateFileHash Or FileUtilityRequests.FU_CopyFileLocal) Then
                ' Must be set before the two calls below, which run against this destination.
                m_CopyLocalDest = m_TaskRequest
                GetLocalFileIOItems(False) 'reads can be with or without flags
                CalculateFileHash()
            End If


        Catch ex As Exception
            CreateTaskException(ex)
        Finally
            cMELRADEX.MELRADEX_RoutinePop(Index)
        End Try
    End Sub

    ''' <summary>
    ''' Process a create folder request, during the create folder phase.
    ''' </summary>
    Private Sub ProcessCreateFolder()
        Dim Index As Integer
        Dim ap As ActionPath = Nothing

        Try
            Index = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".ProcessCreateFolder", -2)

            ' A SourcePathIdx of -1 means there is no source path, so ap stays Nothing and
            ' OrigSrcPath is never built.
            If (m_TaskRequest.SourcePathIdx <> -1) Then
                ap = m_TaskRequest.ActionPaths(m_TaskRequest.SourcePathIdx)
            End If

            ' Nothing entries are filtered out, the source path is skipped, and only paths whose
            ' ActionResult is still Initial are processed.
            For Each ActPath As ActionPath In (From p In m_TaskRequest.ActionPaths Where p IsNot Nothing)
                If ActPath.IsSourcePath Then
                    Continue For
                End If

                If ActPath.ActionResult = ActionPath.ActionResults.Initial Then
                    Dim OrigSrcPath As MELRADEXPathInfo = Nothing

                    ' The native source path is given to MakeNestedDirs only when both paths share
                    ' the com server and server name (case-insensitive), neither is FTP, and XTB
                    ' mode is off; otherwise Nothing is passed.
                    If ap IsNot Nothing AndAlso String.Compare(ActPath.ComServerName, ap.ComServerName, True) = 0 AndAlso ActPath.ServerName.ToUpperInvariant() = ap.ServerName.ToUpperInvariant AndAlso Not ap.IsFTP AndAlso Not ActPath.IsFTP AndAlso (ActPath.Flags And FileTaskFlags.TF_XTB_MODE) = 0 Then
                        'convert orig src back to native path
                        OrigSrcPath = New MELRADEXPathInfo(ap.RootPath, False, False)

                    End If

                    Dim MadeDirs As Boolean = False
                    Dim OldDirAttribs As Boolean = False

                    ' MakeNestedDirs reports through MadeDirs whether it created any folder; a
                    ' False return drops this path and moves to the next.
                    If MakeNestedDirs(ActPath, MadeDirs, OldDirAttribs, OrigSrcPath) = False Then
                        Continue For
                    End If

                    If MadeDirs Then
                        ' The informational event is raised only when folders were actually
                        ' created, not when they already existed.
                        CreatePathEvent(ActPath, EventSeverity.ESInformational, EventCategory.ECStates, MELRADEX_Msg(4950), Nothing, Integer.MinValue)
                        Dim PathInfo As New MELRADEXPathInfo(FullPath(ActPath), False, False)

                        'get the creation time
                        If ActPath.SuperOpenParams IsNot Nothing AndAlso (ActPath.SuperOpenParams.Flags And MELRADEX_FILE_ATTRIBUTES_DATA_Flags.AD_NoRetrieveFirst) = 0 Then

                            Dim FileInfo As New WIN32_FILE_ATTRIBUTE_DATA()

                            If GetFileAttributesEx(PathInfo.InternalPath, GET_FILEEX_INFO_LEVELS.GetFileExInfoStandard, FileInfo) Then
                                ' The high part is shifted into the top 32 bits, and the mask
                                ' keeps only the low 32 bits of the low part, so a low part with
                                ' its top bit set cannot sign-extend over the high part.
                                ActPath.SuperOpenParams.NewCreationTime = (CLng(FileInfo.ftCreationTime.dwHighDateTime) << 32) Or (CLng(FileInfo.ftCreationTime.dwLowDateTime) And &HFFFFFFFFL)
                            End If
                        End If

                        'set the folder security if any
                        If (ActPath.Flags And FileTaskFlags.TF_PRESERVE_PRINCIPALS) Then
                            If ActPath.SuperOpenParams IsNot Nothing AndAlso ActPath.SuperOpenParams.SecurityDescriptor IsNot Nothing Then
                                If (ActPath.SuperOpenParams.CurIOAttributes And IO.FileAttributes.ReadOnly) Then
                                    'must turn off readonly attribute before we modify the security
                                    If AlterFileAttributes(PathInfo, ActPath.SuperOpenParams.CurIOAttributes And Not IO.FileAttributes.ReadOnly, ActPath, False) = False Then
                                        ' The failure message is prefixed with the path, and
                                        ' security is not applied to this path.
                                        ActPath.ResultEx.AddMessagePrefix(String.Format(MELRADEX_Msg(4320), PathInfo))
                                        Continue For
                                    End If
                                    ' Keeps CurIOAttributes matching the folder's real state, so
                                    ' the comparison with NewIOAttributes below sees the read-only
                                    ' bit already cleared.
                                    ActPath.SuperOpenParams.CurIOAttributes = ActPath.SuperOpenParams.CurIOAttributes And Not IO.FileAttributes.ReadOnly
                                End If

                                If SetFileSecurity(PathInfo, ActPath.SuperOpenParams.SecInfo, ActPath.SuperOpenParams.SecurityDescriptor, ActPath.SuperOpenParams.SecFlags, ActPath) = False Then
                                    Continue For
                                End If
                            End If
                        End If

                        If ActPath.SuperOpenParams IsNot Nothing Then

                            If (ActPath.SuperOpenParams.Flags And MELRADEX_FILE_ATTRIBUTES_DATA_Flags.AD_Dest_Dir_NOT_CI) AndAlso PathInfo.Directory <> "\" Then
                                'xfer the not content indexed flag from the owner folder
                                Dim Attribs1 = CType(GetFileAttributes(cMELRADEX.MELRADEX_GetDirFromPath(PathInfo.InternalPath)), IO.FileAttributes)
                                ' Only the NotContentIndexed bit is replaced by the parent
                                ' folder's bit and all other new attribute bits are kept; the root
                                ' "\" has no parent and is skipped.
                                ActPath.SuperOpenParams.NewIOAttributes = (ActPath.SuperOpenParams.NewIOAttributes And Not IO.FileAttributes.NotContentIndexed) Or (Attribs1 And IO.FileAttributes.NotContentIndexed)

                            End If

                            ' Attributes are written only when they differ, avoiding a needless
                            ' call.
                            If ActPath.SuperOpenParams.CurIOAttributes <> ActPath.SuperOpenParams.NewIOAttributes Then
                                ' The masked TF_IGNORE_READONLY_ATTRIB value is passed as a
                                ' Boolean, so any nonzero result means True.
                                If AlterFileAttributes(PathInfo, ActPath.SuperOpenParams.NewIOAttributes, ActPath, (ActPath.Flags And FileTaskFlags.TF_IGNORE_READONLY_ATTRIB)) = False Then
                                    ActPath.ResultEx.AddMessagePrefix(MELRADEX_Msg(4321))
                                    Continue For
                                End If
                            End If

                            'if we created the dir then alter the date
                            If ActPath.SuperOpenParams.NewCreateDate <> #1/1/1900# Then

                                'only alter the folder create time if the create date is more than 15 mins old,
                                '  or if the flag is set
                                If ActPath.SuperOpenParams.NewCreateDate < Date.UtcNow.AddMinutes(-15) OrElse (ActPath.SuperOpenParams.Flags And MELRADEX_FILE_ATTRIBUTES_DATA_Flags.AD_Dest_Dir_Exists) Then

                                    If cMELRADEX.cMELRADEXLog.LogIsActive Then
                                        cMELRADEX.cMELRADEXLog.InsertMsg("Altering folder create date.", True, True)
                                    End If
                                    ' A short-lived FileIOItem is used only to set the times and
                                    ' is disposed by Using; a nonzero ErrCode is attached as an
                                    ' error but does not skip the path.
                                    Using xferItem As FileIOItem = FileIOItem.CreateFileIOItem(JobState, m_TaskId, DataBlockSize, Nothing)
                                        Dim ErrCode As Integer = xferItem.SetFileTimes(PathInfo, ActPath.SuperOpenParams)
                                        If ErrCode <> 0 Then
                                            cMELRADEX.MELRADEX_ErrAttach(0, "", True, False, ErrCode)
                                        End If
                                    End Using

                                End If
                            End If
                        End If
                    Else
                        'Get the creation Time of the path that was found
                        If ActPath.SuperOpenParams IsNot Nothing Then

                            ' The folder already existed, so only its creation time is read back
                            ' into NewCreationTime, using the same 64-bit combination as above.
                            Dim PathInfo As New MELRADEXPathInfo(FullPath(ActPath), False, False)
                            Dim FileInfo As New WIN32_FILE_ATTRIBUTE_DATA()

                            If GetFileAttributesEx(PathInfo.InternalPath, GET_FILEEX_INFO_LEVELS.GetFileExInfoStandard, FileInfo) Then
                                ActPath.SuperOpenParams.NewCreationTime = (CLng(FileInfo.ftCreationTime.dwHighDateTime) << 32) Or (CLng(FileInfo.ftCreationTime.dwLowDateTime) And &HFFFFFFFFL)
                            End If

                        End If
                    End If
                End If
            Next

        Catch ex As Exception
            CreateTaskException(ex)
            ' Paths still in progress are marked failed after the exception is recorded, so no
            ' path is left in a busy state.
            MarkAllBusyPathsAction(ActionPath.ActionResults.AR_Failed)

        Finally
            ' Pops the routine pushed at the start, whether the loop finished or failed.
            cMELRADEX.MELRADEX_RoutinePop(Index)
        End Try
    End Sub

#End Region

End Class
