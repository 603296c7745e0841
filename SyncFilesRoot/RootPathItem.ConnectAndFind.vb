Imports SPIFileIOShared
Imports SPIStdBaseLib
Imports SPIStdEnumLib
Imports SPIStdEnumLib.SureSyncEnums
Imports SPILicenseLib

Namespace SyncFilesRoot
Partial Friend Class RootPathItem
  Implements IDisposable

#Region "Variables and Properties"

#End Region

#Region "Public Methods"
  ''' <summary>
  ''' Returns True without calling the com service when the user ID or the password is empty.
  ''' Otherwise it sends a MapAccessName request with the stored credentials. Any failure is logged
  ''' in Finally, and the path is marked for invalidation only when a user ID is still set.
  ''' </summary>
  Public Function ConnectToPath() As Boolean

    Dim CurEnterId     As Integer
    Dim CurException   As SPIException = Nothing
    Dim ConnectSuccess As Boolean

    Try
      CurEnterId = cSPI.SPIEnter(ModuleName & ".ConnectToPath", SPIBase.EnterExitTraceLevels.TrcLevLight)

      ' Both credentials must be non-empty. A path with only one of them is treated as already
      ' connected.
      If (Len(PathUserId) > 0) AndAlso (Len(PathPassword) > 0) Then
        'First we verify that we can connect to this path...
        Dim FileTaskRequest      As New FileTaskRequest(SPIFileIOShared.FileTaskRequest.RequestTypes.File)
        Dim ResultRequest        As FileTaskRequest
        Dim NewActionPath        As ActionPath

        'Create the request to pass to the com service
        With FileTaskRequest
          .RequestId = Guid.NewGuid
          .FileAction = SPIFileIOShared.FileTaskRequest.ActionRequests.MapAccessName

          'Get the request's Action Path and update it
          ' with the user provided information
          NewActionPath = .ActionPaths(0)
          'Mark the action path as in progress
          NewActionPath.ActionResult = ActionPath.ActionResults.InProgress

          'New Setup new action path
          NewActionPath.ComServiceAccessName = ComService.AccessName
          NewActionPath.ComServerName = ComService.ComServerName

          NewActionPath.PathUserId = PathUserId
          NewActionPath.PathPassword = PathPassword
          If UseChangeJournal Then NewActionPath.Flags = NewActionPath.Flags Or ActionPath.ActionPathFlags.UseChangeJournal
          If (Me.Flags And RootPathFlags.ServerIsSnapshotCapable) Then NewActionPath.Flags = NewActionPath.Flags Or ActionPath.ActionPathFlags.SnapshotCapable

          'Figure out the first level path and the file name
          NewActionPath.RootPath = RootPathInfo.DriveOrShare
          ' The empty file name makes the request address only the drive or share root.
          NewActionPath.FileName = ""

          NewActionPath.ActionResult = ActionPath.ActionResults.InProgress
          NewActionPath.IsFTP = IsFtp
          NewActionPath.FtpProperties = FTPInfo
          NewActionPath.RequiredPrivileges = Server.PrivilegesNeeded
          NewActionPath.ServerName = Server.ServerName
          NewActionPath.AgentReg1 = AgentServer.AgentReg1S
          NewActionPath.AgentReg2 = AgentServer.AgentReg2S

          'Send the request to the com service
          ResultRequest = ComService.FileIOFileTaskRequest(FileTaskRequest, True, Integer.MaxValue)

          'Check results
          If Not (ResultRequest.ex Is Nothing) Then
            'Request failed
            CurException = ResultRequest.ex
          ElseIf Not (ResultRequest.exData Is Nothing) Then
            'Request failed
            CurException = ResultRequest.exData.CreateSPIException(cSPI)
          Else
            ' This runs only when the returned request carries neither ex nor exData. The result of
            ' its single action path then decides success.
            If ResultRequest.ActionPaths(0).ActionResult <> ActionPath.ActionResults.Success Then
              CurException = ResultRequest.ActionPaths(0).ResultEx
              ' For these three error numbers on a UNC path, the credentials are cleared. Later
              ' calls then skip the credential check above, and Finally no longer sets
              ' InvalidateRequested, because the user ID is now empty.
              If (CurException.ErrNumber = -5) OrElse (CurException.ErrNumber = -86) OrElse (CurException.ErrNumber = -1326) Then
                If RootPathInfo.IsUNC Then
                  'Clear the path user ID & password so we don't keep using it
                  PathUserId = ""
                  PathPassword = ""
                  'If this is an access denied error then we need to display the path..
                  CurException.AddMessage(String.Format(SPI_Msg(6695) & "Path={0}", PathWithSubstitutions))
                End If
              End If
            Else
              ConnectSuccess = True
            End If
          End If
        End With
      Else
        ConnectSuccess = True
      End If

    Catch myException As SPIException
      CurException = myException
      CurException.AddMessagePrefix(SPI_Msg(6696))

    Catch myException As Exception
      CurException = New SPIException(cSPI, myException, 0, SPI_Msg(6696), SPIBase.EventSeverity.Error, SPIBase.EventCategory.UserInputCorrectableProgramError)

    Finally
      ' ConnectSuccess starts False, so every exception path also reaches this logging.
      If ConnectSuccess = False Then
        'We could not connect to the path to check if it exists...
        If Len(PathUserId) > 0 Then InvalidateRequested = True
        cSyncCommon.LogEvent(CurException, ComServiceName, PathWithSubstitutions, False, 0, 0, RelItem.RelationId, Nothing, Me.RootPathId, 0, Me.IsArchiveRoot, CType(6, MFTEnums.AlertFilter_FilterTypes))
      End If
      cSPI.SPIExit(CurEnterId)
    End Try

    Return ConnectSuccess

  End Function

  ''' <summary>
  ''' Returns Nothing when this is not a SQL protection path and no database name is set. Otherwise
  ''' it lists only the root paths of this database (its instance and name) whose file scan has
  ''' finished and that are not pending deletion.
  ''' </summary>
  Public Function GetSqlDbFiles() As SqlFileItem()
    ' Get the sql file list for this database

    Dim CurEnterId As Integer
    Dim NewFiles   As List(Of SqlFileItem) = Nothing
    Dim SqlFile    As SqlFileItem

    Try
      CurEnterId = cSPI.SPIEnter(ModuleName & ".GetSqlDbFiles", SPIBase.EnterExitTraceLevels.TrcLevLight)

      If (IsSQLProtectionPath = False) AndAlso (String.IsNullOrEmpty(SqlDbName)) Then Exit Function

      ' Using disposes the context even on the Return inside it.
      Using CurDbContext As SyncSQLDBLib.SureSyncEntities = cSyncDBAccess.CreateDBContext(IsolationLevel.ReadCommitted, 0, False)
        With CurDbContext.RootPaths
          'See if this database is loaded yet
          NewFiles = .Where(Function(p) (p.Flags And SureSyncEnums.RootPathFlags.FileScanFinished) <> 0 AndAlso _
                    (p.Flags And SureSyncEnums.RootPathFlags.DeleteRequested) = 0 AndAlso _
                    p.SQLInstance = SqlServerName AndAlso p.SQLDatabase = SqlDbName).Select(Function(p) New SqlFileItem With {.FileName = p.Path, _
                  .Flags = 0, _
                  .GroupName = p.FtpRegister2, _
                  .IsLogFile = ((p.Flags And SureSyncEnums.RootPathFlags.IsLogFile) <> 0), _
                  .LogicalName = p.FtpRegister1, _
                  .RootPathId = p.RootPathId}).ToList

          'Translate the names
          For Each SqlFile In NewFiles
            ' The group and logical names are stored translated in FtpRegister2 and FtpRegister1
            ' under different key types, so each must be read back with its own key type.
            SqlFile.GroupName = SPICrypto.Symmetric.TranslateFrom(SqlFile.GroupName, SPICrypto.Enums.SymmetricKeyTypes.ChangeJournal)
            SqlFile.LogicalName = SPICrypto.Symmetric.TranslateFrom(SqlFile.LogicalName, SPICrypto.Enums.SymmetricKeyTypes.General)
          Next

          'Return the files
          Return NewFiles.ToArray
        End With
      End Using

    Catch myException As Exception
      ' Reports and then rethrows, so the caller still sees the original exception.
      SPI_AssertNotify(myException, "")
      Throw

    Finally
      cSPI.SPIExit(CurEnterId)
    End Try
  End Function

  ''' <summary>
  ''' Starts a new listing of Directory &amp; SearchString after closing any open one. Returns
  ''' Nothing when nothing is found, on an error code that is not retried, or after the third failed
  ''' request; otherwise returns the first member from FindNextElement.
  ''' </summary>
  Private Function FirstFile(ByVal Directory As String, ByVal SearchString As String, ByVal IsFolderScan As Boolean, ByVal FolderBrowse As Boolean) As SPIFindDataMember

    Dim CurEnterId   As Integer
    Dim RetryNbr     As Integer

    Try
      CurEnterId = cSPI.SPIEnter(ModuleName & ".FirstFile", SPIBase.EnterExitTraceLevels.TrcLevLight)

      'First close any find data requests that are in process
      CloseFindHandle()

      ' Kept for the message raised on error 21.
      m_CurSearchDrive = Directory

      'Set it up to perform the find data..
Retry:
      ' Each retry builds a fresh request. RetryNbr is declared above the label, so the count
      ' carries across retries.
      m_SPIFindData = New SPIFindData
      m_FirstFileMask = SearchString
      Dim CurException As SPIException

      With m_SPIFindData
        ' The two parts are joined with nothing in between, so Directory needs its own trailing
        ' separator.
        .SearchPath = New SPIPathInfo(Directory & SearchString)

        .RequestType = SPIFindData.SPIFindData_Requests.First
        .NetType = Server.NetType
        .SecurityToReturn = 0

        'If this rule requires the security then make sure we return it
        If Not (FolderBrowse) Then
          'If we are not browsing source folders then get the action rule set to see if the security is required
          Dim NewPermissionMask As RuleItem.PermissionMaskEnum = Globals.CurJobItem.Rules.SecurityRequired

          ' With archive roots the rule set's mask is replaced. It becomes no security by default,
          ' or all security when any rule has a bit of the tested flag mask set.
          If Globals.CurJobItem.HasArchiveRoots Then
            'Do not need to get the security if we are performing an archive copy to NTFS
            NewPermissionMask = RuleItem.PermissionMaskEnum.RuleCopyNoSecurity

            'Go through the rules to see if Replace (Sharing) or delete (share security) is selected
            For Each CurRule As RuleItem In Globals.CurJobItem.Rules.RulesList
              If (CInt(CurRule.Flags) And 6291456) <> 0 Then
                'Get all security - need the owner for ->SingleUser
                NewPermissionMask = RuleItem.PermissionMaskEnum.RuleCopyAllSecurityObj
                Exit For
              End If
            Next
          End If

          ' A zero mask leaves SecurityToReturn at 0. The auditing, owner and permission bits add
          ' SACL, OWNER and DACL respectively.
          If (NewPermissionMask) Then
            If (NewPermissionMask And RuleItem.PermissionMaskEnum.RuleCopyAuditing) Then .SecurityToReturn = .SecurityToReturn Or WinAPIs.SECURITY_INFORMATION.SACL_SECURITY_INFORMATION
            If (NewPermissionMask And RuleItem.PermissionMaskEnum.RuleCopyOwner) Then .SecurityToReturn = .SecurityToReturn Or WinAPIs.SECURITY_INFORMATION.OWNER_SECURITY_INFORMATION
            If (NewPermissionMask And RuleItem.PermissionMaskEnum.RuleCopyPermissions) Then .SecurityToReturn = .SecurityToReturn Or WinAPIs.SECURITY_INFORMATION.DACL_SECURITY_INFORMATION
          End If
        End If

        ' Up to 70 members come back per request. They are queued below so FindNextElement can
        ' hand them out one at a time.
        .FilesToReturn = 70

        .IsFTPPath = IsFtp
        .Flags = 0
        If Volume.FileSystemType = "UDF" Then .Flags = .Flags Or SPIFindData.SPIFindData_Flags.IsUdf
        If (Me.Flags And RootPathFlags.ServerIsSnapshotCapable) Then .Flags = .Flags Or SPIFindData.SPIFindData_Flags.IsSnapshotCapable
        .RequiredPrivileges = Volume.Server.PrivilegesNeeded
        .IsArchivePath = IsArchiveRoot
        .ServerName = Volume.Server.ServerName

        .FtpProperties = FTPInfo

        .PathUserName = PathUserId
        .PathPassword = PathPassword
      End With

      'Request the first file
      CurException = Nothing
      m_SPIFindData = ComService.FindDataRequest(m_SPIFindData, AgentServer.AgentReg1S, AgentServer.AgentReg2S, CurException)
      If Not (CurException Is Nothing) Then Throw CurException

      'Check the results..
      If m_SPIFindData.ErrorCode Then
        ' The counter rises before the check, so at most three requests are sent: the first and
        ' two retries.
        RetryNbr += 1
        If (RetryNbr > 2) Then Exit Function
        Select Case m_SPIFindData.ErrorCode
          Case 5, 15, 32, 51, 53, 54, 55, 59, 64, 67, 70, 71, 72, 240, _
               12003, 12012, 12017, 12030, 12031, 12111
            ' Waits 3 seconds before retrying a listed code. Any other code ends the search with
            ' Nothing.
            Threading.Thread.Sleep(3000)
            ' A failed reconnect ends the search instead of retrying.
            If (cSPI.MELRADEXErr_Number = -64) AndAlso (Not (ConnectToPath())) Then Exit Function       'If we cannot connect to the path then exit

          Case Else
            Exit Function
        End Select
        'If this produced a network error then retry
        GoTo Retry
      End If

      'No find data return the results
      If (m_SPIFindData.FindDataMembers Is Nothing) OrElse (m_SPIFindData.FindDataMembers.Length = 0) Then
        ' An empty result marks the folder as fully browsed and is not an error.
        _EndOfBrowsedFolder = True
        Return Nothing
      End If

      'Start on the first find data member
      m_FindDataMembers = New Generic.Queue(Of SPIFindDataMember)(m_SPIFindData.FindDataMembers)

      Return FindNextElement(True)

    Catch myException As SPIException
      ' Attaching the exception puts its number in MELRADEXErr_Number. It is negated below so the cases
      ' are positive.
      cSPI.SPI_ErrAttach(0, "", False, -1, False, SPIBase.EventSeverity.Success, SPIBase.EventCategory.NoCategory, myException)

      ' Dropping the listing makes a later CloseFindHandle do nothing for it.
      m_SPIFindData = Nothing

      Select Case -cSPI.MELRADEXErr_Number
        Case 2, 18 'No files, this is not an error
          ' Clearing the error makes FirstFile return Nothing.
          cSPI.SPI_ErrClear()

        Case 3
          'See if this directory exists
          Dim CurException As SPIException = cSPI.MELRADEX_ThreadException.Clone

          ' If the root path still exists, the error is cleared and Nothing is returned. Otherwise
          ' the saved exception is restored before raising, because DirExists rewrites the thread
          ' error state in its Finally.
          If (DirExists(cSPI.SPI_BackslashAtEnd(RootPathInfo.FullPath, "\"))) Then
            cSPI.SPI_ErrClear()
          Else
            'Set back the error
            cSPI.MELRADEX_ThreadException = CurException
            'Return this error...
            cSPI.SPI_ErrRaise()
          End If

        Case 12003
          If (cSPI.MELRADEXErr_Number = -12003) Then
            'Return this error...
            cSPI.SPI_ErrRaise()
          End If

        Case 21
          'Keep looking for file...
          SPI_ApiRaise(21, ModuleName & ".FirstFile", SPI_Msg(391, m_CurSearchDrive), True)

        Case Else
          ' Any code not listed rethrows the original exception.
          Throw
      End Select

    Catch myException As Exception
      cSPI.SPI_ErrAttach(0, "", False, -1, False, SPIBase.EventSeverity.Success, SPIBase.EventCategory.NoCategory, myException)
      Throw

    Finally
      cSPI.SPIExit(CurEnterId)
    End Try
  End Function

  ' -----------------------------------------------------------------------------
  Public Function DirExists(ByVal FolderPath As String) As Boolean
    ' Check if the specified directory exists

    Dim CurEnterId   As Integer
    Dim ResultRequest As SPIFileIOShared.FileTaskRequest
    Dim FileOrFolderExists As Boolean
    Dim ExtendedMsg As String = ""

    Try
      CurEnterId = cSPI.SPIEnter(ModuleName & ".DirExists", SPIBase.EnterExitTraceLevels.TrcLevLight)

      ' Sends a Select_ request for FolderPath as a folder. When it is not found, the method
      ' returns False and leaves an error in the thread state. An exception also logs
      ' NoAccessToPath and invalidates this path through RelItem.
      Dim FileTaskRequest As New FileTaskRequest(SPIFileIOShared.FileTaskRequest.RequestTypes.File)
      With FileTaskRequest
        'Request the select operation
        .RequestId = Guid.NewGuid()
        .FileAction = SPIFileIOShared.FileTaskRequest.ActionRequests.Select_
        .ComServiceAccessName = ComService.AccessName
        .ComServerName = ComService.ComServerName

        'We are checking the existance of the sub-folder
        .Subfolder = String.Empty
        .IsFolder = True

        'Get the action path
        Dim Act1 As ActionPath = .ActionPaths(0)
        Act1.ActionResult = ActionPath.ActionResults.InProgress

        'Add the com service name and server name to the action path
        Act1.ComServiceAccessName = ComService.AccessName
        Act1.ComServerName = ComService.ComServerName

        'Set the path...
        Act1.RootPath = String.Empty
        ' RootPath stays empty and the whole path goes in FileName, unlike ConnectToPath, which
        ' splits root and name.
        Act1.FileName = FolderPath
        If UseChangeJournal Then Act1.Flags = Act1.Flags Or ActionPath.ActionPathFlags.UseChangeJournal
        Act1.IsFTP = IsFtp
        Act1.FtpProperties = FTPInfo
        Act1.RequiredPrivileges = Server.PrivilegesNeeded
        Act1.ServerName = Server.ServerName

        'Set the Agent Register information
        Act1.AgentReg1 = AgentServer.AgentReg1S
        Act1.AgentReg2 = AgentServer.AgentReg2S
        Act1.PathUserId = PathUserId
        Act1.PathPassword = PathPassword

        'Send the request
        ResultRequest = ComService.FileIOFileTaskRequest(FileTaskRequest, True, Integer.MaxValue)
        ' An ex on the returned request goes to the Catch and invalidates the path. A failed
        ' action path only returns False.
        If (ResultRequest.ex Is Nothing) = False Then Throw ResultRequest.ex

        If ResultRequest.ActionPaths(0).ActionResult <> ActionPath.ActionResults.Success Then
          Dim ppt As ActionPath = ResultRequest.ActionPaths(0)
          If (ppt.ResultEx Is Nothing) = False Then
            'Do not return the permission needed message
            If ppt.ResultEx.EventCategory <> SPIBase.EventCategory.SPIPermissionNeeded Then
              ' The service message is appended to the not-found text, except for
              ' permission-needed results.
              ExtendedMsg = " " & SPIException.SPI_ExceptionMessage(ppt.ResultEx)
            End If
          End If
          Exit Function
        End If

        FileOrFolderExists = True

      End With

    Catch myException As Exception
      SPI_AssertErrAttach(myException, "")
      cSyncCommon.LogEvent(SPIBase.EventSeverity.Error, SPIBase.EventCategory.NoAccessToPath, SPI_Msg(4465), Nothing, FolderPath, False, ComServiceName, False, 0, 0, RelItem.RelationId, False, True, Nothing, Me.RootPathId, 0, Me.IsArchiveRoot, CType(8, MFTEnums.AlertFilter_FilterTypes))
      Me.RelItem.InvalidatePath(Me, True)

    Finally
      ' This always logs. On not found, an existing thread error keeps its number and gets the
      ' not-found text put in front of it; otherwise error -2 is attached.
      If FileOrFolderExists = True Then
        cSPI.cSPILog.InsertMsg("Found folder " & FolderPath, True)
      Else
        cSPI.cSPILog.InsertMsg("Folder was not found: " & FolderPath, True)
        If cSPI.MELRADEXErr_Number = 0 Then
          cSPI.SPI_ErrAttach(-2, String.Format(SPI_Msg(3447), FolderPath) & ExtendedMsg)
        Else
          cSPI.MELRADEXErr_Description = String.Format(SPI_Msg(3447), FolderPath) & vbNewLine & cSPI.MELRADEXErr_Description & ExtendedMsg
        End If
      End If
      cSPI.SPIExit(CurEnterId)
    End Try

    Return FileOrFolderExists

  End Function
#End Region

#Region "Private Methods"
  ''' <summary>
  ''' Does nothing when no listing is open or it has no FileIO id. Close errors are swallowed and
  ''' the field is always reset, so this can run before every new search.
  ''' </summary>
  Private Sub CloseFindHandle()
    ' Close the handle for the Find data

    Dim CurEnterId As Integer

    If m_SPIFindData Is Nothing Then Exit Sub
    If m_SPIFindData.FileIOGuid = Guid.Empty Then Exit Sub

    Try
      CurEnterId = cSPI.SPIEnter(ModuleName & ".CloseFindHandle", SPIBase.EnterExitTraceLevels.TrcLevLight)

      m_SPIFindData.RequestType = SPIFindData.SPIFindData_Requests.Close
      m_SPIFindData.Flags = 0
      m_SPIFindData.FindDataMembers = Nothing

      'Tell the com service to close the file io request
      Dim ex As SPIException = Nothing
      m_SPIFindData = ComService.FindDataRequest(m_SPIFindData, AgentServer.AgentReg1S, AgentServer.AgentReg2S, ex)
      If Not (ex Is Nothing) Then Throw ex

    Catch
      'Do not report this error...

    Finally
      m_SPIFindData = Nothing
      cSPI.SPIExit(CurEnterId)
    End Try

  End Sub

  ''' <summary>
  ''' Reads the details of one path. Returns the service error code, or 0 with FindDataMember set.
  ''' Returns 2 when the service reports success but sends no member. Any non-zero result leaves
  ''' FindDataMember as Nothing.
  ''' </summary>
  Friend Function GetFindData(ByVal Path As String, ByRef FindDataMember As SPIFindDataMember, Optional ByVal ReturnSecurity As Boolean = True, Optional ByVal SecurityToReturn As WinAPIs.SECURITY_INFORMATION = Nothing) As Integer

    Dim CurEnterId   As Integer

    GetFindData = 2

    Try
      CurEnterId = cSPI.SPIEnter(ModuleName & ".GetFindData", SPIBase.EnterExitTraceLevels.TrcLevLight)

      FindDataMember = Nothing

      'Set it up to perform the find data..
      Dim NewFindData As New SPIFindData
      Dim CurException As SPIException


      'Reset the path to the full path passed
      With NewFindData
        .RequestType = SPIFindData.SPIFindData_Requests.GetInfo
        .SearchPath = New SPIPathInfo(Path)
        .Flags = 0
        If Volume.FileSystemType = "UDF" Then .Flags = .Flags Or SPIFindData.SPIFindData_Flags.IsUdf
        If (Me.Flags And RootPathFlags.ServerIsSnapshotCapable) Then .Flags = .Flags Or SPIFindData.SPIFindData_Flags.IsSnapshotCapable
        .NetType = Server.NetType
        ' Only one member is needed for a single path.
        .FilesToReturn = 1
        .SecurityToReturn = SecurityToReturn

        'If this rule requires the security then make sure we return it
        If (ReturnSecurity) AndAlso (SecurityToReturn = 0) Then
          If (Globals.ActnRuleItem.PermissionMask And RuleItem.PermissionMaskEnum.RuleCopyAuditing) Then .SecurityToReturn = .SecurityToReturn Or WinAPIs.SECURITY_INFORMATION.SACL_SECURITY_INFORMATION
          If (Globals.ActnRuleItem.PermissionMask And RuleItem.PermissionMaskEnum.RuleCopyOwner) Then .SecurityToReturn = .SecurityToReturn Or WinAPIs.SECURITY_INFORMATION.OWNER_SECURITY_INFORMATION
          If (Globals.ActnRuleItem.PermissionMask And RuleItem.PermissionMaskEnum.RuleCopyPermissions) Then .SecurityToReturn = .SecurityToReturn Or WinAPIs.SECURITY_INFORMATION.DACL_SECURITY_INFORMATION
        End If

        .IsFTPPath = IsFtp
        .IsArchivePath = IsArchiveRoot
        .RequiredPrivileges = Server.PrivilegesNeeded
        .ServerName = Server.ServerName

        .PathUserName = PathUserId
        .PathPassword = PathPassword

      End With
      CurException = Nothing

      'Request the first file
      NewFindData = ComService.FindDataRequest(NewFindData, AgentServer.AgentReg1S, AgentServer.AgentReg2S, CurException)
      If Not (CurException Is Nothing) Then Throw CurException

      'Check the results..
      GetFindData = NewFindData.ErrorCode
      If GetFindData = 0 Then
        If NewFindData.FindDataMembers Is Nothing OrElse NewFindData.FindDataMembers.Count = 0 Then GetFindData = 2 : Exit Function

        'Start on the first find data member
        FindDataMember = NewFindData.FindDataMembers(0)
      End If

    Catch Myexception As Exception
      SPI_AssertErrAttach(Myexception)
      Throw

    Finally
      cSPI.SPIExit(CurEnterId)
    End Try

  End Function

#End Region

End Class
End Namespace
