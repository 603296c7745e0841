Imports MELRADEXFileIOShared
Imports MELRADEXLicenseLib4

' FileIOItem's file utility requests (called from FileTask): a close, plain or successful
' (CloseSuccess: the rename over the target, security,
' times and attributes), with the item's statistics (GetStatistics), and a new hash of the file
' (ReReadForCRC). FileUtility is the same request run through AsyncFileUtility.
Partial Friend Class FileIOItem

  ''' <summary>FileUtility run on another thread (BeginInvoke).</summary>
  Friend Delegate Function AsyncFileUtility(ByVal RequestInfo As MELRADEXFileUtility, ByVal CopyStats As CopyStats,
                                            ByVal HashProvider As MELRADEXCrypto.Hash.Provider, ByVal FileCopyStatus As FileActionStatus) As Boolean

  Friend Function FileUtility(ByVal RequestInfo As MELRADEXFileUtility, ByVal CopyStats As CopyStats,
                              ByVal HashProvider As MELRADEXCrypto.Hash.Provider, ByVal FileCopyStatus As FileActionStatus) As Boolean
    Return ExecuteFileUtility(RequestInfo, CopyStats, HashProvider, FileCopyStatus, Nothing, Nothing)
  End Function

  ''' <summary>
  ''' Runs a file utility request on the item's open file. RequestInfo returns the error code, the
  ''' hash and the byte counts.
  ''' </summary>
  Friend Function ExecuteFileUtility(ByVal RequestInfo As MELRADEXFileUtility, ByVal CopyStats As CopyStats,
                                     ByVal HashProvider As MELRADEXCrypto.Hash.Provider, ByVal FileCopyStatus As FileActionStatus,
                                     ByVal FileTask As FileTaskRequest, ByVal ActnPath As ActionPath) As Boolean
    Dim RoutineId As Integer
    Dim Success As Boolean = False

    Try
      If Not String.IsNullOrEmpty(TraceLogId) Then cMELRADEX.LogTaskId = TraceLogId
      RoutineId = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".ExecuteFileUtility")
      If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg($"Request={RequestInfo.Request}, Flags={CInt(RequestInfo.Flags)}, Path={m_FilePathInfo?.FullPath}", True, True)
      m_LastException = Nothing

      Select Case CInt(RequestInfo.Request)
        Case MELRADEXFileUtility.MELRADEX_File_Utility_Req.CloseFile
          If (RequestInfo.Flags And MELRADEXFileUtility.MELRADEX_File_Utility_Flags.CloseSuccess) <> 0 AndAlso ActnPath IsNot Nothing Then
            Success = CloseSuccess(RequestInfo, CopyStats, BackupFolderOf(ActnPath, FileTask), ActnPath, FileTask)
          Else
            Success = CloseFile(CopyStats, (RequestInfo.Flags And MELRADEXFileUtility.MELRADEX_File_Utility_Flags.DeleteFile) <> 0, RequestInfo)
          End If
          If Success Then Success = GetStatistics(RequestInfo)

        Case MELRADEXFileUtility.MELRADEX_File_Utility_Req.HashSpecifyRange, FileUtilityRequests.FU_CalculateFileHash
          If FileCopyStatus Is Nothing Then FileCopyStatus = New FileActionStatus
          Success = ReReadForCRC(RequestInfo, HashProvider, FileCopyStatus)
          RequestInfo.ErrorCode = CInt(m_LastError)

        Case Else
          m_LastError = PelneVex.WinAPIs.APIErrors.ERROR_INVALID_FUNCTION
          RequestInfo.ErrorCode = CInt(m_LastError)
      End Select

    Catch ex As Exception
      MELRADEX_AssertErrAttach(ex)
      m_LastException = cMELRADEX.MELRADEXErr_LastException
      If RequestInfo.ErrorCode = 0 Then RequestInfo.ErrorCode = If(m_LastError <> 0, CInt(m_LastError), CInt(PelneVex.WinAPIs.APIErrors.ERROR_CANCELLED))
      Success = False
    Finally
      cMELRADEX.MELRADEX_RoutinePop(RoutineId)
    End Try

    Return Success
  End Function

  ''' <summary>The path's backup folder (under its root when not a full path), Nothing when it has none.</summary>
  Private Shared Function BackupFolderOf(ByVal ActnPath As ActionPath, ByVal TaskRequest As FileTaskRequest) As MELRADEXPathInfo
    If String.IsNullOrEmpty(ActnPath.BackupFolder) Then Return Nothing
    Dim Folder As String = ActnPath.BackupFolder.TrimEnd("\"c)
    If Not (Folder.StartsWith("\\") OrElse (Folder.Length >= 2 AndAlso Folder(1) = ":"c)) Then
      Folder = If(ActnPath.RootPath, "").TrimEnd("\"c) & "\" & Folder.TrimStart("\"c)
    End If
    If TaskRequest IsNot Nothing AndAlso Not String.IsNullOrEmpty(TaskRequest.Subfolder) Then Folder &= "\" & TaskRequest.Subfolder.Trim("\"c)
    Return New MELRADEXPathInfo(Folder)
  End Function
End Class
