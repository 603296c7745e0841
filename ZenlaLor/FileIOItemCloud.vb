Imports System.Runtime.InteropServices
Imports PelneVex
Imports PelneVex.WinAPIs
Imports MELRADEXFileIOShared
Imports MELRADEXLicenseLib4

' FileIOItem's cloud paths (used by FileTask and the item's own files): an Azure blob or an S3
' object opened as the item's stream, and its close.
' Where a destination cannot keep a file's streams (a blob, an object, an FTP file), its archive
' attributes (security descriptor and archive dates) go into its data as MELRADEX_SimStream
' records, as SetSecurityDescriptor does for a cloud path. The Azure calls are JaldaVia's
' AzureBlobStorage (which makes no Azure connection as written); S3 is JaldaVia's AmazonS3.
Partial Friend Class FileIOItem

  ''' <summary>
  ''' Adds what Azure told of a failed request (HTTP status, error code and message) to the
  ''' exception. True when there was something to add; the caller then throws that exception.
  ''' </summary>
  Private Function AddAzureStorageExceptionData(ByVal StorageEx As Microsoft.WindowsAzure.Storage.StorageException, ByVal MelradexEx As MELRADEXException) As Boolean
    If StorageEx Is Nothing OrElse MelradexEx Is Nothing OrElse StorageEx.RequestInformation Is Nothing Then Return False
    With StorageEx.RequestInformation
      Dim Details As New Text.StringBuilder
      Details.AppendFormat(" Azure HttpStatusCode={0} {1}", .HttpStatusCode, .HttpStatusMessage)
      If .ExtendedErrorInformation IsNot Nothing Then
        Details.AppendFormat(", ErrorCode={0}, ErrorMessage={1}", .ExtendedErrorInformation.ErrorCode, .ExtendedErrorInformation.ErrorMessage)
      End If
      If Not String.IsNullOrEmpty(.ServiceRequestID) Then Details.AppendFormat(", RequestId={0}", .ServiceRequestID)
      MelradexEx.Suffix &= Details.ToString()
    End With
    If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("Azure storage error." & MelradexEx.Suffix, True, True)
    Return True
  End Function

#Region "Open"

  ''' <summary>Opens the path's blob as the item's stream: read for a source path, written otherwise.</summary>
  Public Function OpenAzureBlob(ByVal TaskRequest As FileTaskRequest, ByVal IdxPath As Integer, ByVal CopyStats As CopyStats, ByVal DestFilePath As MELRADEXPathInfo,
                                ByVal DataBlockSize As Integer, ByVal HashProvider As MELRADEXCrypto.Hash.Provider, ByVal ThreadPriority As Threading.ThreadPriority) As Boolean
    Dim RoutineId As Integer
    Dim Success As Boolean = False

    Try
      RoutineId = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".OpenAzureBlob")
      Dim ActnPath As ActionPath = TaskRequest.ActionPaths(IdxPath)
      Dim Access As MELRADEXEnums.AccessFlags = StartCloudOpen(ActnPath, DestFilePath, CopyStats)

      Dim Profile As New JaldaVia.AzureStorageAccountProfile With {
        .AccessName = ActnPath.ServerName,
        .AccountName = "",
        .AccountType = JaldaVia.AzureStorageAccountProfile.eAccountType.Blob,
        .Reg1 = FileIOService.cFileIOService.ProcessValue(ActnPath.PathUserId),
        .Reg2 = FileIOService.cFileIOService.ProcessValue(ActnPath.PathPassword)}
      Dim Storage As New JaldaVia.AzureBlobStorage(cMELRADEX, Profile)

      ' The container is the path's first part: the text before the first colon, else the root up to its first backslash.
      Dim FullPath As String = TaskRequest.FullPath(IdxPath)
      Dim ContainerEnd As Integer = FullPath.IndexOf(":"c)
      Dim Container As String = If(ContainerEnd > 0, FullPath.Substring(0, ContainerEnd), FirstPart(ActnPath.RootPath))
      Dim BlobName As String = JaldaVia.AzureBlobStorage.BlobFileName(ActnPath, TaskRequest.Subfolder, If(String.IsNullOrEmpty(ActnPath.FileName), TaskRequest.PrimaryFileName, ActnPath.FileName))
      If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg($"Container={Container}, Blob={BlobName}, Access={Access}", True, True)

      m_FileStream = Storage.GetBlobStream(Container, BlobName, JaldaVia.AzureBlobStorage.BlobType.dummy, Access, DataBlockSize)
      Success = True

    Catch ex As Microsoft.WindowsAzure.Storage.StorageException
      MELRADEX_AssertErrAttach(ex)
      m_LastException = cMELRADEX.MELRADEXErr_LastException
      If AddAzureStorageExceptionData(ex, m_LastException) Then Throw m_LastException
      Throw
    Catch ex As Exception
      If Not disposedValue Then
        MELRADEX_AssertErrAttach(ex)
        m_LastException = cMELRADEX.MELRADEXErr_LastException
        Throw
      End If
    Finally
      cMELRADEX.MELRADEX_RoutinePop(RoutineId)
    End Try

    Return Success
  End Function

  ''' <summary>Opens the path's S3 object as the item's stream: read for a source path, written (put when closed) otherwise.</summary>
  Public Function OpenAmazonS3(ByVal TaskRequest As FileTaskRequest, ByVal IdxPath As Integer, ByVal CopyStats As CopyStats, ByVal DestFilePath As MELRADEXPathInfo,
                               ByVal HashProvider As MELRADEXCrypto.Hash.Provider, ByVal ThreadPriority As Threading.ThreadPriority) As Boolean
    Dim RoutineId As Integer
    Dim Success As Boolean = False

    Try
      RoutineId = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".OpenAmazonS3")
      Dim ActnPath As ActionPath = TaskRequest.ActionPaths(IdxPath)
      Dim Access As MELRADEXEnums.AccessFlags = StartCloudOpen(ActnPath, DestFilePath, CopyStats)

      Dim Profile As New JaldaVia.AmazonS3Profile With {
        .AccessKey = FileIOService.cFileIOService.ProcessValue(ActnPath.PathPassword),
        .AccessKeyId = FileIOService.cFileIOService.ProcessValue(ActnPath.PathUserId),
        .RegionName = ActnPath.AmazonRegionName}
      Dim S3 As New JaldaVia.AmazonS3(Profile, cMELRADEX)
      Dim Bucket As String = FirstPart(ActnPath.RootPath)
      Dim Key As String = JaldaVia.AmazonS3.S3FileName(ActnPath, TaskRequest.Subfolder, If(String.IsNullOrEmpty(ActnPath.FileName), TaskRequest.PrimaryFileName, ActnPath.FileName))
      If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg($"Bucket={Bucket}, Key={Key}, Access={Access}", True, True)

      If (Access And MELRADEXEnums.AccessFlags.GENERIC_WRITE) <> 0 Then
        m_FileStream = S3.OpenWrite(Bucket, Key)
      Else
        m_FileStream = S3.OpenRead(Bucket, Key)
      End If
      Success = True

    Catch ex As Exception
      If Not disposedValue Then
        MELRADEX_AssertErrAttach(ex)
        m_LastException = cMELRADEX.MELRADEXErr_LastException
        Throw
      End If
    Finally
      cMELRADEX.MELRADEX_RoutinePop(RoutineId)
    End Try

    Return Success
  End Function

  ''' <summary>Readies the item for a cloud stream (closing what it had open); returns the access the path needs.</summary>
  Private Function StartCloudOpen(ByVal ActnPath As ActionPath, ByVal DestFilePath As MELRADEXPathInfo, ByVal CopyStats As CopyStats) As MELRADEXEnums.AccessFlags
    CloseFile(CopyStats, False)
    m_LastError = APIErrors.ERROR_SUCCESS
    m_LastException = Nothing
    m_FilePathInfo = DestFilePath
    m_DestinationPathInfo = DestFilePath
    m_FilePathInfo_PreVSS = DestFilePath
    m_DeltaPath = DestFilePath
    m_FileRequest2 = ActnPath.SuperOpenParams
    m_IsArchiveSource = ActnPath.IsSourcePath AndAlso (ActnPath.Flags And 32) <> 0
    m_OpenDesiredAccess = If(ActnPath.IsSourcePath, MELRADEXEnums.AccessFlags.GENERIC_READ, MELRADEXEnums.AccessFlags.GENERIC_WRITE)
    m_TimeOfOpen = MELRADEXCommon.HighResTimer()
    m_NumIOs = 0
    m_TotalReads = 0
    m_TotalWrites = 0
    m_TotalReadBytes = 0
    m_DataStreamBytesWritten = 0
    m_AllStreamsBytesWritten = 0
    m_PrimaryStream = True
    m_SecurityStreamWritten = False
    EOF = False
    CalculateCRC = False
    m_clsHash = Nothing
    Return m_OpenDesiredAccess
  End Function

  Private Shared Function FirstPart(ByVal Root As String) As String
    Dim Value As String = If(Root, "")
    Dim Slash As Integer = Value.IndexOf("\"c)
    Return If(Slash < 0, Value, Value.Substring(0, Slash))
  End Function

#End Region

#Region "Close"

  Public Function CloseAzureBlob(ByVal IsArchiveSource As Boolean, ByVal RequestInfo As MELRADEXFileUtility, ByVal CopyStats As CopyStats,
                                 ByVal TaskRequest As FileTaskRequest, ByVal ActnPath As ActionPath, ByVal WriteOnlyArchAttr As Boolean) As Boolean
    Return CloseCloudStream(RequestInfo, CopyStats, ActnPath, WriteOnlyArchAttr, "CloseAzureBlob")
  End Function

  Public Function CloseAmazon(ByVal IsArchiveSource As Boolean, ByVal RequestInfo As MELRADEXFileUtility, ByVal CopyStats As CopyStats,
                              ByVal TaskRequest As FileTaskRequest, ByVal ActnPath As ActionPath, ByVal WriteOnlyArchAttr As Boolean) As Boolean
    Return CloseCloudStream(RequestInfo, CopyStats, ActnPath, WriteOnlyArchAttr, "CloseAmazon")
  End Function

  Public Function FTPArchiveClose(ByVal RequestInfo As MELRADEXFileUtility, ByVal CopyStats As CopyStats,
                                  ByVal TaskRequest As FileTaskRequest, ByVal ActnPath As ActionPath, ByVal WriteOnlyArchAttr As Boolean) As Boolean
    Return CloseCloudStream(RequestInfo, CopyStats, ActnPath, WriteOnlyArchAttr, "FTPArchiveClose")
  End Function

  ''' <summary>
  ''' Closes a blob, object or FTP file (closing its stream is what stores it). With
  ''' WriteOnlyArchAttr the path's archive attributes are added to the data first.
  ''' </summary>
  Private Function CloseCloudStream(ByVal RequestInfo As MELRADEXFileUtility, ByVal CopyStats As CopyStats, ByVal ActnPath As ActionPath,
                                    ByVal WriteOnlyArchAttr As Boolean, ByVal RoutineName As String) As Boolean
    Dim RoutineId As Integer

    Try
      RoutineId = cMELRADEX.MELRADEX_RoutinePush(ModuleName & "." & RoutineName)
      m_LastError = APIErrors.ERROR_SUCCESS
      If WriteOnlyArchAttr AndAlso m_FileStream IsNot Nothing AndAlso m_FileStream.CanWrite AndAlso ActnPath IsNot Nothing Then
        WriteArchiveAttributeRecords(ActnPath)
      End If
      CloseFile(CopyStats, RequestInfo IsNot Nothing AndAlso (RequestInfo.Flags And MELRADEX_File_Flags.MELRADEX_DELETETARGETONFAILURE) <> 0, RequestInfo)

    Catch ex As Microsoft.WindowsAzure.Storage.StorageException
      MELRADEX_AssertErrAttach(ex)
      m_LastException = cMELRADEX.MELRADEXErr_LastException
      m_LastError = APIErrors.ERROR_CANCELLED
      If AddAzureStorageExceptionData(ex, m_LastException) Then Throw m_LastException
      Throw
    Catch ex As Exception
      m_LastError = APIErrors.ERROR_CANCELLED
      If Not disposedValue Then
        MELRADEX_AssertErrAttach(ex)
        m_LastException = cMELRADEX.MELRADEXErr_LastException
        Throw
      End If
    Finally
      If RequestInfo IsNot Nothing Then RequestInfo.ErrorCode = CInt(m_LastError)
      cMELRADEX.MELRADEX_RoutinePop(RoutineId)
    End Try

    Return m_LastError = APIErrors.ERROR_SUCCESS
  End Function

  ''' <summary>The path's security descriptor and archive dates as MELRADEX_SimStream records in the item's stream.</summary>
  Private Sub WriteArchiveAttributeRecords(ByVal ActnPath As ActionPath)
    Dim Request2 As MELRADEXFileRequest2 = ActnPath.SuperOpenParams
    If Request2 Is Nothing Then Return

    If Request2.SecurityDescriptor IsNot Nothing AndAlso Request2.SecurityDescriptor.Length > 0 Then
      WriteSimStream(MELRADEXEnums.MELRADEX_SimStreamTypes.MELRADEX_SECURITY_STREAM, Request2.SecurityDescriptor)
      m_SecurityStreamWritten = True
    End If

    Dim Dates As New MELRADEX_ArchiveDates
    If Request2.NewCreateDate > NoDate Then Dates.CreateDate = Request2.NewCreateDate.ToFileTimeUtc()
    Dates.ArchiveDate = If(Request2.NewEventDate > NoDate, Request2.NewEventDate, Date.UtcNow).ToFileTimeUtc()
    WriteSimStream(MELRADEXEnums.MELRADEX_SimStreamTypes.MELRADEX_ArchiveDates, StructureBytes(Dates))
    If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg($"Archive attributes written: security={m_SecurityStreamWritten}, dates={Dates.CreateDate}/{Dates.ArchiveDate}", True, True)
  End Sub

  Private Sub WriteSimStream(ByVal RecordType As MELRADEXEnums.MELRADEX_SimStreamTypes, ByVal Data As Byte())
    Dim Header As New MELRADEX_SimStream With {.Type = RecordType, .Flags = 0, .NameLength = 0, .DataLength = Data.Length}
    Dim HeaderBytes As Byte() = StructureBytes(Header)
    m_FileStream.Write(HeaderBytes, 0, HeaderBytes.Length)
    m_FileStream.Write(Data, 0, Data.Length)
    m_AllStreamsBytesWritten += HeaderBytes.Length + Data.Length
  End Sub

#End Region

End Class
