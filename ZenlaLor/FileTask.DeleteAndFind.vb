Imports DorleTra
Imports JaldaVia
Imports ActionPathResults = MELRADEXFileIOShared.ActionPath.ActionResults

Partial Friend Class FileTask : Implements IDisposable

#Region "FileAction Methods"

   Private Sub InvalidateFileCopy(ActnPath As MELRADEXFileIOShared.ActionPath, Optional MsgText As String = "", Optional CopyException As DorleTra.MELRADEXException = Nothing)
      'Purpose:     Handles errors encountered when calling DoCopy.
      'Parameters:  ActnPath - pass if copy operation is within an ActionPath
      '             MsgText - additional detail to be appended to MELRADEXException message.
      '             CopyException - pass to handle error from previous altering of file attributes.
      Try
         ' The path's own exception is preferred. Failing that, a copy of the last global
         ' exception is taken, so a later MELRADEX_ErrClear does not empty the exception being
         ' reported.
         If CopyException Is Nothing Then
            If ActnPath.ResultEx IsNot Nothing Then
               CopyException = ActnPath.ResultEx
            ElseIf cMELRADEX.MELRADEXErr_LastException IsNot Nothing Then
               CopyException = cMELRADEX.MELRADEXErr_LastException.Clone()
            Else
               CopyException = New MELRADEXException(cMELRADEX, Nothing, 0, MsgText, 50, 133, "")
            End If
         End If
         ' ErrNumber holds system error codes as negative values, so negating maps -5 to case 5.
         ' The -1023 case therefore matches an ErrNumber of +1023.
         Select Case 0 - CopyException.ErrNumber
            Case 5    'Access Denied
               ' CreatePathEvent sets ActionResult from the severity. Cases that assign
               ' ActionResult afterwards override it, so each such assignment must stay after its
               ' CreatePathEvent call.
               CreatePathEvent(ActnPath, 50, 31, MsgText & MELRADEX_Msg(508), CopyException)
            Case 32, 33    'File in use.
               CreatePathEvent(ActnPath, 30, 42, MsgText, CopyException)
            Case 995, 996, 997    'Timed out, Operation aborted
               CreatePathEvent(ActnPath, 50, 14, MsgText & MELRADEX_Msg(512), CopyException)
               ActnPath.ActionResult = ActionPathResults.Timeout_WillRetry
            Case 1727 'The remote procedure call failed.
               ' Clearing the global error here does not lose the report, because CopyException
               ' was captured above.
               cMELRADEX.MELRADEX_ErrClear()
               CreatePathEvent(ActnPath, 50, 14, MsgText & MELRADEX_Msg(4969), CopyException)
               ActnPath.ActionResult = ActionPathResults.Timeout_WillRetry
            Case 2, 3
               ' A missing source file is logged and the path counted as Complete rather than
               ' failed. A missing target keeps the result chosen by its event.
               If ActnPath.IsSourcePath Then
                  CreatePathEvent(ActnPath, 6, 23, MsgText, CopyException)
                  ActnPath.ActionResult = ActionPathResults.Complete
               Else
                  CreatePathEvent(ActnPath, 50, 23, MsgText, CopyException)
               End If
            Case 6    'Bad File handle.  Occurs when temporary lost connection to network drive.
               cMELRADEX.MELRADEX_ErrClear()
               CreatePathEvent(ActnPath, 50, 14, MsgText & MELRADEX_Msg(513), CopyException)
               ActnPath.ActionResult = ActionPathResults.Timeout_WillRetry
            Case 1223 'The operation was canceled by the user.
               ' Every other busy path is also marked UserCancel, so no target is retried after a
               ' cancel.
               CreatePathEvent(ActnPath, 6, 72, "The action was canceled by the user. ", CopyException)
               ActnPath.ActionResult = ActionPathResults.UserCancel
               'Mark ActionPaths of all other Targets as Failed. Do not retry.
               MarkAllBusyPathsAction(ActionPathResults.UserCancel)
            Case -1023
               CreatePathEvent(ActnPath, 50, 122, MsgText, CopyException)
               ActnPath.ActionResult = ActionPathResults.Fatal
            Case 1816 'Not enough quota is available to process this command.
               ' No result is assigned here. Quota and disk-full errors keep the severity-based
               ' result, and CreatePathEvent excludes 1816 and 112 from its retry downgrade.
               CreatePathEvent(ActnPath, 70, 12, MsgText, CopyException)
            Case 0
               CreatePathEvent(ActnPath, 50, 23, MsgText, CopyException)
            Case 19    'The media is write protected.
               CreatePathEvent(ActnPath, 50, 46, MsgText, CopyException)
               ActnPath.ActionResult = ActionPathResults.Fatal
            Case 21    'The device is not ready.
               CreatePathEvent(ActnPath, 50, 46, MsgText, CopyException)
               ActnPath.ActionResult = ActionPathResults.Fatal
            Case 39, 112    'The disk is full.
               CreatePathEvent(ActnPath, 50, 33, MsgText, CopyException)
            Case Else
               ' Only network-path errors 53, 64 and 67 are forced to Fatal. Other codes keep what
               ' CreatePathEvent chose.
               CreatePathEvent(ActnPath, 50, 23, MsgText, CopyException)
               Select Case 0 - CopyException.ErrNumber
                  Case 53, 64, 67    'The network path/name was not found.
                     ActnPath.ActionResult = ActionPathResults.Fatal
               End Select
         End Select
      Catch ex As Exception
         ' Failures while classifying the error are recorded on the task and not rethrown.
         CreateTaskException(ex)
      End Try
   End Sub

   Private Sub ProcessDelete()
      'Purpose:     Delete all specified files and folders.
      'Input:       m_TaskRequest - Contains list of Files and folders to be deleted.
      '             m_TaskRequest.FileActnFlags - specify if file is to be deleted using truncate-delete.
      '             m_TaskRequest.IsFolder - identifies if TaskRequest is for folders.
      'Output:      Action Paths marked as Complete if files and folders are deleted.
      '             Action Paths marked as Fatal or Failed if delete fails.
      '             Events are stored in FileIOEvent Queue.
      Dim RoutineId As Integer
      Dim Msg As String
      Try
         RoutineId = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".ProcessDelete", -2)
         'Loop thru all Action Paths in Task Request.
         For Loop1Indx As Integer = 0 To m_TaskRequest.ActionPaths.Length - 1
            ' The current path is kept in m_CurActionPath for the calls below and cleared in
            ' Finally.
            m_CurActionPath = m_TaskRequest.ActionPaths(Loop1Indx)
            If m_CurActionPath Is Nothing Then
               Continue For
            End If
            With m_CurActionPath
               If .ActionResult = ActionPathResults.Pending Then
                  ' An event is created here only when RemoveDirectory returns True.
                  If m_TaskRequest.IsFolder Then   'Only delete is Target is an empty Folder
                     If RemoveDirectory() Then
                        Msg = MELRADEX_Msg(441)
                        ' Bit 8192 of FileActnFlags adds message 4970 and takes precedence over
                        ' the folder-truncate bit 64 of the path.
                        If (m_TaskRequest.FileActnFlags And m_MinDataBlksize) <> 0 Then
                           Msg &= MELRADEX_Msg(4970)
                        ElseIf (m_CurActionPath.Flags And 64) <> 0 Then
                           Msg &= "Folder truncate delete used. "
                        End If
                        CreatePathEvent(m_CurActionPath, 10, 3, Msg)
                     End If
                  Else
                        ' Attributes are reset to normal unless the path is FTP with StorageType
                        ' 0, and only when the open attributes are unknown or include ReadOnly. A
                        ' not-found failure (-2 or -3) is discarded so DeleteFile reports its own
                        ' error. Any other failure skips the delete, and the path keeps the
                        ' attribute error with message 4289 prefixed.
                        If Not (.IsFTP AndAlso .StorageType = 0) AndAlso      'Do not call Alter attributes if FTP File is STORFILE.;
                              (.SuperOpenParams Is Nothing OrElse (.SuperOpenParams.CurIOAttributes And IO.FileAttributes.ReadOnly) <> 0) AndAlso     'Is file READONLY?
                           Not AlterFileAttributes(New MELRADEXFileIOShared.MELRADEXPathInfo(FullPath(m_TaskRequest.ActionPaths(Loop1Indx))), 0, m_CurActionPath) Then   'try to change to normal attributes before delete.
                           'A Logged message indicating that attributes could not be changed to normal was previously done.
                           'If attributes FileNotFound, then let delete provide actual error.
                           If .ResultEx.ErrNumber = -2 OrElse   'File Not Found
                                 .ResultEx.ErrNumber = -3 Then
                              'Attributes not changed because of FileNotFound.  Let delete provide actual error.
                              .ResultEx = Nothing
                           Else
                              .ResultEx.AddMessagePrefix(MELRADEX_Msg(4289))
                              Continue For   'Attributes Cannot be changed to normal.  Fail delete operation.
                           End If
                        End If
                        If DeleteFile(m_CurActionPath) Then
                           ' Names ending in .~~A get a message naming the archive file.
                           If m_CurActionPath.FileName.EndsWith(".~~A") Then
                              Msg = String.Format("Deleted archive file {0}. ", m_CurActionPath.FileName)
                           Else
                              Msg = "File deleted. "
                           End If
                           If (m_TaskRequest.FileActnFlags And m_MinDataBlksize) <> 0 Then Msg &= MELRADEX_Msg(4970)
                           CreatePathEvent(m_CurActionPath, 10, 3, Msg)
                        End If
                  End If
               End If
            End With
         Next Loop1Indx
      Catch ex As Exception
         CreateTaskException(ex)
      Finally
         ' Cleared here so no path remains current after the loop, including after an exception.
         m_CurActionPath = Nothing
         cMELRADEX.MELRADEX_RoutinePop(RoutineId)
      End Try
   End Sub

#End Region

#Region "FileIO Methods"

   Private Sub ProcessFindFirst(FindData As MELRADEXFileIOShared.MELRADEXFindData)
      'Purpose:      Get first file or directory that matches the input search criteria.
      '              Starts a find search session and returns the first file handle and information.
      'Parameters:   FindData.Search - Search criteria. May contain wildcards.
      '              FindData.FindFileMembers - List of files or directories found, up to the maximum
      '                 that can fit into a returned message.
      'Returns:      m_TaskRequest.ErrorCode - returns 0 if file data returned. Non-zero if file 
      '                 or directory not found or errors from open.
      Dim RoutineId As Integer
      Dim CurItem As FileIOItem = Nothing
      Dim FileSet As Queue(Of MELRADEXFileIOShared.MELRADEXFindDataMember)
      Dim MaxMessageSize As Integer
      Dim FoundLastMember As Boolean
      Try
         RoutineId = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".ProcessFindFirst",-2)
         ' An existing FileIOItem is reused by its guid. Otherwise a new one is created, and its
         ' guid is written back so FindNext, GetFindData and FindClose can locate it.
         CurItem = FileIOItem.GetFileIOClass(FindData.FileIOGuid, ThreadPoolClass)
         If CurItem Is Nothing Then
            CurItem = FileIOItem.CreateFileIOItem(JobState, m_TaskId, DataBlockSize, ThreadPoolClass)   'Create new class.
         End If
         CurItem.TraceLogId = m_TaskRequest.JobDisplayId
         CurItem.PathServerName = FindData.ServerName
         FindData.FileIOGuid = CurItem.FileIOGuid  'Set the GUID into FileTask item so that it can be used in subsequent calls.
         'Start a new FileSet container that will be routed back to caller
         FileSet = New Queue(Of MELRADEXFileIOShared.MELRADEXFindDataMember)
         'ClassSize calculation = Class Without Data Members + byte - 1 for last member in Set 
         MaxMessageSize = DataBlockSize - MELRADEXFileIOShared.FileTaskRequest.SerializedOverheadSize - FindData.ClassSizeWithoutDataMembers
         ' On failure the search is closed at once, so the FileIOItem is disposed rather than left
         ' registered.
         If Not CurItem.FindFirstFile(FindData, FileSet, MaxMessageSize, FoundLastMember) Then
            ProcessFindClose(FindData)
            Return
         End If
         ' Members are copied from FileSet only for StorageType 0, 1 and 8; other storage types
         ' keep whatever FindFirstFile placed in FindData. The search is closed when the last
         ' member arrived or none came back.
         If FileSet IsNot Nothing AndAlso (FindData.StorageType = 0 OrElse FindData.StorageType = 1 OrElse FindData.StorageType = 8) Then FindData.FindDataMembers = FileSet.ToArray
         'FindClose if either last member was found during FindFirst or FindFirst did not return any data members.
         If FoundLastMember OrElse FindData.FindDataMembers Is Nothing OrElse FindData.FindDataMembers.Count = 0 Then ProcessFindClose(FindData)
      Catch ex As Exception
         CreateTaskException(ex)
         ' The search is also closed on an exception, so the item is not left open.
         ProcessFindClose(FindData)
      Finally
         cMELRADEX.MELRADEX_RoutinePop(RoutineId)
      End Try
   End Sub

   Private Sub ProcessGetFindData(ByRef FindData As MELRADEXFileIOShared.MELRADEXFindData)
      'Purpose:     Return current file data for currently open file.
      '             Returns file size, attributes, created date, last changed date.
      Dim RoutineId As Integer
      Dim CurItem As FileIOItem = Nothing
      Try
         RoutineId = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".ProcessGetFindData", -2)
         CurItem = FileIOItem.GetFileIOClass(FindData.FileIOGuid, ThreadPoolClass)
         If CurItem Is Nothing Then CurItem = FileIOItem.CreateFileIOItem(JobState, m_TaskId, DataBlockSize, ThreadPoolClass) 'Create new class.
         CurItem.TraceLogId = m_TaskRequest.JobDisplayId
         CurItem.PathServerName = FindData.ServerName
         FindData.FileIOGuid = CurItem.FileIOGuid  'Set the GUID into FileTask item so that it can be used in subsequent calls.
         CurItem.GetFindData(FindData)
      Catch ex As Exception
         CreateTaskException(ex)
      Finally
         ' The item is always disposed and the guid cleared, even on success, so each call stands
         ' alone. ByRef lets the caller see the cleared guid.
         FileIOItem.DisposeFileIOClass(FindData.FileIOGuid)
         FindData.FileIOGuid = Nothing
         cMELRADEX.MELRADEX_RoutinePop(RoutineId)
      End Try
   End Sub

   Private Sub ProcessFindNext(ByRef FindData As MELRADEXFileIOShared.MELRADEXFindData)
      'Purpose:   Return next file and information about the file after a call to FindFirst.
      Dim RoutineId As Integer
      Dim CurItem As FileIOItem = Nothing
      Dim FileSet As Queue(Of MELRADEXFileIOShared.MELRADEXFindDataMember)
      Dim MaxMessageSize As Integer
      Dim FoundLastMember As Boolean
      Try
         RoutineId = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".ProcessFindNext", -2)
         ' Without a guid there is no search to continue, and the error is stored on the task
         ' request.
         If FindData.FileIOGuid = Nothing Then
            m_TaskRequest.ex = New MELRADEXException(cMELRADEX, New ArgumentNullException("FileIOGuid"), 0, "Unable to process FindClose.  No FileIO guid passed in request.", 50, 30)
            Return
         End If
         CurItem = FileIOItem.GetFileIOClass(FindData.FileIOGuid, ThreadPoolClass)
         ' A missing item is returned as an empty batch with ErrorCode 0, which the caller reads
         ' as end of listing. This covers a search already closed after its last batch.
         If CurItem Is Nothing Then
            If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("FileIO class no longer exists. Returning EOF."))
            FindData.FindDataMembers = {}
            FindData.ErrorCode = 0
            Return
         End If
         CurItem.PathServerName = FindData.ServerName
         'Start a new FileSet container that will be routed back to caller
         FileSet = New Queue(Of MELRADEXFileIOShared.MELRADEXFindDataMember)
         'ClassSize calculation = Class Without Data Members + byte - 1 for last member in Set 
         MaxMessageSize = DataBlockSize - MELRADEXFileIOShared.FileTaskRequest.SerializedOverheadSize - FindData.ClassSizeWithoutDataMembers
         ' The message budget is the same as in FindFirst. A False result returns without closing,
         ' so the item stays registered.
         If Not CurItem.FindNextFile(FindData, FileSet, MaxMessageSize, FoundLastMember) Then Return
         If FileSet IsNot Nothing AndAlso (FindData.StorageType = 0 OrElse FindData.StorageType = 1 OrElse FindData.StorageType = 8) Then FindData.FindDataMembers = FileSet.ToArray
         'FindClose if either last member was found during FindFirst or FindFirst did not return any data members.
         If FoundLastMember OrElse FindData.FindDataMembers Is Nothing OrElse FindData.FindDataMembers.Count = 0 Then ProcessFindClose(FindData)
      Catch ex As Exception
         CreateTaskException(ex)
      Finally
         cMELRADEX.MELRADEX_RoutinePop(RoutineId)
      End Try
   End Sub

   Private Sub ProcessFindClose(FindData As MELRADEXFileIOShared.MELRADEXFindData)
      'Purpose:   Close all resources and release any file handles so that other opens can be done.
      Dim RoutineId As Integer
      Dim CurItem As FileIOItem = Nothing
      Try
         RoutineId = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".ProcessFindClose", -2)
         ' There is nothing to release when no search was started.
         If FindData.FileIOGuid = Nothing Then Return
         CurItem = FileIOItem.GetFileIOClass(FindData.FileIOGuid, Nothing)
         If CurItem Is Nothing Then
            m_TaskRequest.ex = New MELRADEXException(cMELRADEX, Nothing, 0, "FindClose failed because FileIOItem was not found. ", 50, 30)
            Return
         End If
         CurItem.PathServerName = FindData.ServerName
         If Not CurItem.FindClose(FindData) Then
            m_TaskRequest.ex = New MELRADEXException(cMELRADEX, Nothing, 0, "FindClose failed.", 50, 30)
         End If
      Catch ex As Exception
         CreateTaskException(ex)
      Finally
         ' The item is disposed even when FindClose failed or threw. The guid is cleared only when
         ' an item was found.
         If CurItem IsNot Nothing Then
            FileIOItem.DisposeFileIOClass(CurItem)
            FindData.FileIOGuid = Nothing
         End If
         cMELRADEX.MELRADEX_RoutinePop(RoutineId)
      End Try
   End Sub

   Private Sub ProcessFileExists()
      'Purpose:   Returns True if file existence was validated and result set to Complete action.
      'Notes:     FileExists is a different method than calling DirExists or GetFileInfo.   It does
      '           additional processing in the case of existing items that are not "found" while listing folders.  The
      '           additional processing includes calling FindFirst without a search which is required for loaded folders
      '           on some cloud servers (Amazon S3).
      Dim RoutineId As Integer
      Dim LocalFtp As MELRADEXFtp = Nothing
      Try
         RoutineId = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".ProcessFileExists", -2)
         For Each CurActionPath In m_TaskRequest.ActionPaths.Where(Function(ap) ap IsNot Nothing)
            With CurActionPath
               If .ActionResult = ActionPathResults.Pending Then
                  Dim CurPathInfo As New MELRADEXFileIOShared.MELRADEXPathInfo(FullPath(CurActionPath))
                  If .IsFTP Then
                     LocalFtp = MELRADEXFtp.GetFTPConnection(.FtpProperties)
                     ' FTP paths are decided entirely here and never reach the FileIOItem check
                     ' below.
                     If LocalFtp.FileExists(FullPath(CurActionPath), JobState) Then
                        .ActionResult = ActionPathResults.Complete_True
                     Else
                        .ActionResult = ActionPathResults.Fatal_FTPError
                        .ResultExData = New MELRADEXExceptionData(0, MELRADEX_Msg(4971), 30, 53)
                     End If
                     MELRADEXFtp.ReleaseFTPConnection(LocalFtp)
                     LocalFtp = Nothing
                     Continue For
                  End If
                  Dim FileIOItem As FileIOItem = Nothing
                  Try
                     FileIOItem = FileIOItem.CreateFileIOItem(JobState, m_TaskId, DataBlockSize)
                     If FileIOItem.FileExists(CurPathInfo) Then
                        .ActionResult = ActionPathResults.Complete_True
                     Else
                        .ActionResult = ActionPathResults.Fatal_FTPError
                        ' File-not-found and path-not-found leave ResultExData unset, so a missing
                        ' file reports Fatal_FTPError without error details. Other errors carry
                        ' the negated LastError.
                        Select Case FileIOItem.LastError
                           Case MELRADEXException.MELRADEXErrNumbers.FileNotFound, CInt(MELRADEXException.MELRADEXErrNumbers.PathNotFound)
                           Case Else
                              .ResultExData = New MELRADEXExceptionData(0 - FileIOItem.LastError, MELRADEX_Msg(4971), 30, 53)
                        End Select
                     End If
                  Catch ex As Exception
                     ' The exception is rethrown so the outer handler records it and marks all
                     ' busy paths Fatal_FTPError, after Finally disposes the item.
                     Throw
                  Finally
                     FileIOItem.DisposeFileIOClass(FileIOItem)
                  End Try
               End If
            End With
         Next CurActionPath
      Catch ex As Exception
         CreateTaskException(ex)
         MarkAllBusyPathsAction(ActionPathResults.Fatal_FTPError)
      Finally
         If LocalFtp IsNot Nothing Then MELRADEXFtp.ReleaseFTPConnection(LocalFtp)
         cMELRADEX.MELRADEX_RoutinePop(RoutineId)
      End Try
   End Sub

    Private Sub ProcessFolderExists()
        'Purpose:   Returns True if folder existence was validated and result set to Complete action.
        'Notes:     FolderExists is a different method than calling DirExists which supports operation "does parent folder exist"
        Dim RoutineId As Integer
        Dim CurPathInfo As MELRADEXFileIOShared.MELRADEXPathInfo
        Try
            RoutineId = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".ProcessFolderExists", -2)
            For Each CurActionPath In m_TaskRequest.ActionPaths.Where(Function(ap) ap IsNot Nothing)
                With CurActionPath
                    If .ActionResult = ActionPathResults.Pending Then
                        ' For Azure and S3 the path's FileName is the container or bucket name. A
                        ' thrown exception becomes a severity-50 event, which sets the result
                        ' through CreatePathEvent.
                        If .StorageType = 2 Then   'Azure Blob Storage
                            Dim LocalProfile As New AzureStorageAccountProfile
                            LocalProfile.AccessName = .ServerName
                            LocalProfile.AccountName = ""
                            LocalProfile.AccountType = 0
                            LocalProfile.Reg1 = cFileIOService.ProcessValue(.PathUserId)
                            LocalProfile.Reg2 = cFileIOService.ProcessValue(.PathPassword)
                            Dim LocalAzure As New AzureBlobStorage(cMELRADEX, LocalProfile)
                            Try
                                'If the container does not exist, an exception will be thrown.
                                If LocalAzure.ValidateContainer(.FileName) Then
                                    .ActionResult = ActionPathResults.Complete_True
                                Else
                                    .ActionResult = ActionPathResults.Fatal_FTPError
                                End If
                            Catch ex As Exception
                                CreatePathEvent(CurActionPath, 50, 133, "", ex)
                            End Try
                            ' Exit For ends the whole loop, so paths after the first Azure path
                            ' are not checked.
                            Exit For
                        End If
                        If .StorageType = 6 Then   'Amazon S3
                            Dim s3Profile As New AmazonS3Profile
                            s3Profile.AccessKey = cFileIOService.ProcessValue(.PathPassword)
                            s3Profile.AccessKeyId = cFileIOService.ProcessValue(.PathUserId)
                            s3Profile.RegionName = .AmazonRegionName
                            Dim amazonS3 As New JaldaVia.AmazonS3(s3Profile, cMELRADEX)
                            Try
                                'If bucket does not exist, an exception will be thrown. Otherwise, success if returned.
                                If amazonS3.BucketExists(.FileName) Then
                                    .ActionResult = ActionPathResults.Complete_True
                                Else
                                    .ActionResult = ActionPathResults.Fatal_FTPError
                                End If
                            Catch ex As Exception
                                CreatePathEvent(CurActionPath, 50, 133, "", ex)
                            End Try
                            ' Exit For ends the whole loop here too, so paths after the first S3
                            ' path are not checked.
                            Exit For
                        End If
                        CurPathInfo = New MELRADEXFileIOShared.MELRADEXPathInfo(FullPath(CurActionPath))
                        If FolderExists(CurPathInfo, CurActionPath) Then
                            .ActionResult = ActionPathResults.Complete_True
                        Else
                            .ActionResult = ActionPathResults.Fatal_FTPError
                        End If
                    End If
                End With
            Next CurActionPath
        Catch ex As Exception
            CreateTaskException(ex)
            MarkAllBusyPathsAction(ActionPathResults.Fatal_FTPError)
        Finally
            cMELRADEX.MELRADEX_RoutinePop(RoutineId)
        End Try
    End Sub

#End Region

#Region "Properties"

   Private Sub CreatePathEvent(ActionPath As MELRADEXFileIOShared.ActionPath, EventSeverity As MELRADEXCommon.EventSeverity, EventCategory As MELRADEXCommon.EventCategory, Optional Desc As String = "",
                      Optional Exception As Exception = Nothing, Optional ErrorNumber As Integer = Integer.MinValue)
      'Purpose:    Add MELRADEXException to Action Path.
      'If Exception already exists.  Then add a new one under it using input parameters.
      If ActionPath.ResultEx Is Nothing Then
         If TypeOf Exception Is MELRADEXException Then
            ActionPath.ResultEx = Exception
            If Len(Desc) > 0 Then ActionPath.ResultEx.AddMessage(Desc)
         Else
            ActionPath.ResultEx = New MELRADEXException(cMELRADEX, False, Exception, ErrorNumber, Desc, EventSeverity, EventCategory, "")
         End If   'Do not log 
      ElseIf ActionPath.ResultEx Is Exception Then
         If Len(Desc) > 0 Then ActionPath.ResultEx.AddMessage(Desc)
      Else
         ActionPath.ResultEx.AddNew(Exception, 0, Desc, EventSeverity, EventCategory, "")
      End If
      With ActionPath.ResultEx
         ' Severity and category are filled only while still None, so the first recorded values
         ' win. A None severity with a None argument defaults to Errors.
         If .EventSeverity = MELRADEXCommon.EventSeverity.None Then
            .EventSeverity = EventSeverity
            If .EventSeverity = MELRADEXCommon.EventSeverity.None Then .EventSeverity = MELRADEXCommon.EventSeverity.Errors
         End If
         If .EventCategory = MELRADEXCommon.EventCategory.None Then .EventCategory = EventCategory
         ' A stack trace is captured only for Warning or worse, and only when no source is set
         ' yet.
         If Len(.Source) = 0 AndAlso .EventSeverity >= MELRADEXCommon.EventSeverity.Warning Then .Source = MELRADEXCommon.StackTrace(cMELRADEX.DebugMode, 2)
         ' Severities not listed here leave ActionResult unchanged.
         Select Case .EventSeverity
            Case MELRADEXCommon.EventSeverity.Info
               ActionPath.ActionResult = ActionPathResults.Complete_True
               ' FileRetriesAttempted takes precedence. Open retries are reported only when there
               ' were no file retries.
               If m_TaskRequest.FileRetriesAttempted > 0 Then
                  .AddMessage(String.Format("Retries={0:n0}. ", m_TaskRequest.FileRetriesAttempted))
               ElseIf m_TaskRequest.OpenRetriesAttempted > 0 Then
                  .AddMessage(String.Format("Open Retries={0:n0}. ", m_TaskRequest.OpenRetriesAttempted))
               End If
            Case MELRADEXCommon.EventSeverity.Warning
               ActionPath.ActionResult = ActionPathResults.Fatal_FTPError
            Case MELRADEXCommon.EventSeverity.Errors, MELRADEXCommon.EventSeverity.ErrSuspect, MELRADEXCommon.EventSeverity.Critical
               ActionPath.ActionResult = ActionPathResults.Fatal_FTPError
         End Select
         ' A fatal DeadObject error becomes Failed_WillRetry unless its code is one of the listed
         ' logon, access, network, disk-full, quota or device errors. The Relaunch and
         ' ConnectionLost categories become UserCancel instead.
         If ActionPath.ActionResult = ActionPathResults.Fatal_FTPError Then
            If ActionPath.ResultEx.EventCategory = MELRADEXCommon.EventCategory.DeadObject AndAlso
                  (0 - ActionPath.ResultEx.ErrNumber <> MELRADEXException.MELRADEXErrNumbers.Err_1314_LogonTimeRestricted AndAlso   'Account logged on at time restricted.
               0 - ActionPath.ResultEx.ErrNumber <> MELRADEXException.MELRADEXErrNumbers.AccessDenied AndAlso
               0 - ActionPath.ResultEx.ErrNumber <> MELRADEXException.MELRADEXErrNumbers.Err_53_NetworkPathNotFound AndAlso
               0 - ActionPath.ResultEx.ErrNumber <> 112 AndAlso
               0 - ActionPath.ResultEx.ErrNumber <> MELRADEXException.MELRADEXErrNumbers.Err_64_NetPathNameNotFound AndAlso
               0 - ActionPath.ResultEx.ErrNumber <> MELRADEXException.MELRADEXErrNumbers.Err_1816_NotEnoughQuota AndAlso
               0 - ActionPath.ResultEx.ErrNumber <> MELRADEXException.MELRADEXErrNumbers.Err_21_DeviceNotReady AndAlso
               0 - ActionPath.ResultEx.ErrNumber <> 67) Then
               ActionPath.ActionResult = ActionPathResults.Failed_WillRetry 'Next retry will have less file size and fewer files for target.
            ElseIf ActionPath.ResultEx.EventCategory = MELRADEXCommon.EventCategory.Relaunch OrElse   'This is a relaunchable fatal error
            ActionPath.ResultEx.EventCategory = MELRADEXCommon.EventCategory.ConnectionLost Then
               ActionPath.ActionResult = ActionPathResults.UserCancel 'Retain ActionPath status but and kill process and thread so it should be restarted (relaunch).
            End If
         End If
         ' Only Errors and worse are attached to the global error state.
         If .EventSeverity >= MELRADEXCommon.EventSeverity.Errors Then cMELRADEX.MELRADEX_ErrAttach(Exception:=ActionPath.ResultEx)
      End With
   End Sub

#End Region

End Class
