Imports System.IO
Imports DorleTra
Imports PelneVex.MFTEnums
Imports FenraLia
Imports MELRADEXComConfigLib
Imports JaldaVia
Imports MELRADEXFileIOShared
Imports Microsoft.WindowsAzure.Storage
Imports Microsoft.WindowsAzure.Storage.Blob

Partial Friend Class FileTask : Implements IDisposable

    ''' <summary>
    ''' Summary: Rename a file as a single action. This is called for both same server rename and new name rename.
    ''' </summary>
    ''' <param name="ExistingName"></param>
    ''' <param name="NewName"></param>
    ''' <param name="ActnPath"></param>
    ''' <returns></returns>
    Private Async Function ProcessAzureBlobRename(ByVal ExistingName As MELRADEXPathInfo, ByVal NewName As MELRADEXPathInfo, ByVal ActnPath As ActionPath) As Threading.Tasks.Task(Of Boolean)
        ' Azure has no blob rename, so the blob is copied to the new name and the original is
        ' deleted along with its snapshots. The function returns False when the container cannot
        ' be parsed, when the copy status is not Success, or when any exception occurs.
        Dim RoutineId As Integer
        Dim RetVal As Boolean = False
        Try
            RoutineId = cMELRADEX.MELRADEX_RoutinePush(Me.ModuleName & "." & System.Reflection.MethodBase.GetCurrentMethod.Name, -2)
            'Get the source file access information
            Dim AccountInfo As New AzureStorageAccountProfile
            AccountInfo.AccessName = ActnPath.ServerName
            AccountInfo.AccountName = ""                        ' there is only one Azure storage account for each machine
            AccountInfo.AccountType = AzureStorageAccountProfile.eAccountType.Blob
            AccountInfo.Reg1 = FileIOService.cFileIOService.ProcessValue(ActnPath.PathUserId)
            AccountInfo.Reg2 = FileIOService.cFileIOService.ProcessValue(ActnPath.PathPassword)
            Dim CloudAcct As New AzureBlobStorage(cMELRADEX, AccountInfo)
            'Get the file item we are going to create, and the container/blob to delete
            Dim ContainerEndPos As Integer = ActnPath.RootPath.IndexOf(":")
            If ContainerEndPos = -1 Then
                If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg($"Unable to parse out container name. ", True, True)
                Exit Try
            End If
            Dim ContainerName As String = ActnPath.RootPath.Substring(0, ContainerEndPos)
            Dim BlobName As String = ExistingName.FullPath.Substring(ContainerEndPos + 1).TrimStart("\"c)
            Dim FileName As String = NewName.FullPath.Substring(ContainerEndPos + 1).TrimStart("\"c)
            Dim BlobFileRef As CloudBlockBlob = CloudAcct.GetBlockBlobReference(ContainerName, BlobName)
            Dim CopyFileRef As CloudBlockBlob = CloudAcct.GetBlockBlobReference(ContainerName, FileName)

            If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg($"Copying Azure blob from '{BlobName}' to {FileName}", True, True)

            'Copy the source to the destination
            Dim BlobResult As String = Await CopyFileRef.StartCopyAsync(BlobFileRef)
            ' A server-side copy can still be pending when StartCopyAsync returns. The status is
            ' read once after refreshing attributes, and any status other than Success leaves the
            ' original blob in place.
            Await CopyFileRef.FetchAttributesAsync
            If CopyFileRef.CopyState.Status <> CopyStatus.Success Then Exit Try
            'Then delete the original
            Await BlobFileRef.DeleteAsync(DeleteSnapshotsOption.IncludeSnapshots, Nothing, Nothing, Nothing)
            'Return our final status
            RetVal = True
        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex, "", "")
        Finally
            cMELRADEX.MELRADEX_RoutinePop(RoutineId)
        End Try
        Return RetVal
    End Function

End Class
