Imports SPIFileIOShared
Imports SPIStdBaseLib.SPIBase
Imports SPIStdEnumLib
Imports System.Runtime.InteropServices
Imports WelreRix.ModelHelpers
Imports WelreRix.DataEntityBindHelper

Namespace SyncFilesRoot
Partial Module SyncFiles

#Region "SharePaths Migrate support"

    Friend Sub MigrateNeededShares()
        Dim EnterId As Integer
        Dim SharesMigrated As Integer

        Try
            EnterId = cSPI.SPIEnter("SyncFiles.MigrateNeededShares")

            For Each SharePath As RootPathItem In ActnRuleItem.DestRootsForRule
                If Not SharePath.IsValid Then
                    Continue For
                End If

                ' MigrateShare runs only when the MigrateShares flag is set, because AndAlso
                ' short-circuits. The attribute step below runs for every valid root, whether or
                ' not its share was migrated.
                If (ActnRuleItem.Flags2 And ArchJobEntity.ArchJobFlags2.MigrateShares) <> 0 AndAlso
                    MigratePro.MigrateShare(SourceRootPathForFile.Server, SourceRootPathForFile.ComService,
                                            SharePath.Server, SharePath.ComService,
                                            SourceRootPathForFile.PathFromRoot(True, True, False),
                                            SharePath.PathFromRoot(True, True, False),
                                            ActnRuleItem) Then
                    SharesMigrated += 1
                End If

                Dim SetAttributes As WinAPIs.FileAttributes = Nothing
                Dim DoSetAttributes As Boolean = False

                ' Only the compressed bit of the source root's attributes is examined here.
                Dim SourceAttributes As Boolean = ((SourceRootPathForFile.RootFileHist.Attr And WinAPIs.FileAttributes.FILE_ATTRIBUTE_COMPRESSED) <> 0)
                Dim DestAttributes As Boolean = ((SharePath.RootFileHist.Attr And WinAPIs.FileAttributes.FILE_ATTRIBUTE_COMPRESSED) <> 0)

                ' In this mode, a compressed source leaves DoSetAttributes False, so the
                ' destination is not touched. An uncompressed source makes the destination
                ' compressed.
                If (ActnRuleItem.Flags2 And ArchJobEntity.ArchJobFlags2.MigrateInprodManagementSecurity) <> 0 Then
                    If Not SourceAttributes Then
                        SetAttributes = WinAPIs.FileAttributes.FILE_ATTRIBUTE_COMPRESSED
                        DoSetAttributes = True
                    End If
                ElseIf (ActnRuleItem.Flags2 And ArchJobEntity.ArchJobFlags2.MigrateAttributes) <> 0 Then
                    SetAttributes = SourceRootPathForFile.RootFileHist.Attr
                    DoSetAttributes = True
                ElseIf (ActnRuleItem.Flags2 And ArchJobEntity.ArchJobFlags2.NoMigrateSecurity) <> 0 Then
                    DoSetAttributes = False
                Else        ' migrate source folder attributes and security to destination (if supported) for the root folder only (Share Path, Sync Source or Sync Destination)
                    ' SetAttributes stays zero in this case. The call below still runs with the
                    ' true last argument.
                    DoSetAttributes = True
                End If
                ' A failure is logged for this root only, and the loop goes on to the next
                ' destination.
                If DoSetAttributes AndAlso Not SharePath.SetFileAttributes(SharePath.PathFromRoot(True, True, False), SetAttributes, Nothing, True) Then
                    cSyncCommon.LogEvent(SPIBase.EventSeverity.Error,
                            SPIBase.EventCategory.SecurityGroup,
                            SPI_Msg(4506),
                            Nothing, SharePath.PathFromRoot(True, True, False),
                            False, SharePath.ComService.DisplayName,
                            False, 0, 0,
                            CurJobItem.RelationId, False, True, Nothing, SharePath.RootPathId,
                            CurJobItem.CurrentNodeItem.FolderId,
                             DisplayPath:="[" & SharePath.ComService.DisplayName & "]" & SharePath.PathFromRoot(True, True, False))
                End If
            Next

            If (ActnRuleItem.Flags2 And ArchJobEntity.ArchJobFlags2.DeleteSource) <> 0 Then
                ' Deletion needs every root in DestRootsForRule to have migrated. Invalid roots
                ' are skipped above but still counted, so a single invalid root blocks deletion.
                ' With no roots at all, SharesMigrated is 0 and deletion is bypassed.
                If SharesMigrated <> 0 AndAlso SharesMigrated = ActnRuleItem.DestRootsForRule.Count Then
                    MigratePro.DeleteShares(SourceRootPathForFile.Server, SourceRootPathForFile.ComService, SourceRootPathForFile.PathFromRoot(True, True, False))
                Else
                    cSPI.cSPILog.InsertMsg(String.Format("Source share deletion bypassed. Shares migrated:{0:n0}, Destinations={1:n0}", SharesMigrated, DestinationRootsForFile.Count))
                End If
            End If

        Catch ex As Exception
            ' The exception is reported and not rethrown. A failure inside the loop skips the
            ' remaining roots and the source deletion.
            SPI_AssertNotify(ex)
        Finally
            cSPI.SPIExit(EnterId)
        End Try

    End Sub

#End Region

    ''' <summary>
    ''' If the request has an entry for each Destination type (ie: No Encrypt/No Compress, Encrypt Only,
    ''' Compress Only and Encrypt/Compress) then save the request as is. Otherwise, start a loop to 
    ''' remove the Destination items not required and create a new request, until all Destination types
    ''' have one entry now have (at most) one Destination per request. 
    ''' Such splits makes it easier to manage task completion, and especially for FTP
    ''' </summary>
    ''' <param name="ftRequest"></param>
    ''' <returns>True if request could be queued, false otherwise</returns>
    ''' <remarks></remarks>
    Friend Function SplitAndQueueRequest(ftRequest As FileTaskRequest) As Boolean
        Dim EnterId As Integer
        Dim RequestQueued As Boolean = False

        Try
            EnterId = cSPI.SPIEnter("SyncFiles.SplitAndQueueRequest")
            Dim DestCount As Integer
            Dim HasAnFTP As Boolean

            'Enumerate the valid destinations
            Dim NonSourceActionPaths As List(Of ActionPath) = (From a In ftRequest.ActionPaths
                                                               Where (a.ActionResult = ActionPath.ActionResults.Valid AndAlso Not a.IsSourcePath)
                                                               Select a).ToList

            'Most of the time we will have only one destination remaining, especially when re-building COLD Sync Dest index
            If NonSourceActionPaths.Count = 1 Then
                ' A request with exactly one valid destination is queued unchanged and never
                ' split.
                QueueFileTaskRequest(ftRequest)
                RequestQueued = True
                Return RequestQueued
            End If

            ' Get a list of destination types found (ie: No encrypt/no compression, Encrypt, Compress and both)
            Dim DestTypeCounts As New List(Of String)
            Dim DestTypeFlag As Integer
            Dim DestTypeCountFlag As String
            For Each ActionPath In NonSourceActionPaths
                ' Reset before OR-ing, so a path checked twice does not keep bits from an earlier
                ' pass.
                ActionPath.DestinationTypeFlag = CType(0, ActionPath.DestinationTypeFlags)
                If (ActionPath.OpenFlags And ActionPath.OpenFlagsEnum.ToDestEncrypt) <> 0 Then
                    ActionPath.DestinationTypeFlag = ActionPath.DestinationTypeFlag Or ActionPath.DestinationTypeFlags.EncryptFlag
                End If
                If (ActionPath.OpenFlags And ActionPath.OpenFlagsEnum.ToDestZip) <> 0 Then
                    ActionPath.DestinationTypeFlag = ActionPath.DestinationTypeFlag Or ActionPath.DestinationTypeFlags.CompressFlag
                End If
                ' Any nonzero agent compress level gives every destination both the encrypt and
                ' compress bits. Those destinations then differ only by the archive bit.
                If ftRequest.AgentCompressLevel <> 0 Then
                    ActionPath.DestinationTypeFlag = ActionPath.DestinationTypeFlag Or ActionPath.DestinationTypeFlags.EncryptFlag Or ActionPath.DestinationTypeFlags.CompressFlag
                End If
                If ActionPath.ArchiveVersion <> 0 Then
                    ActionPath.DestinationTypeFlag = ActionPath.DestinationTypeFlag Or ActionPath.DestinationTypeFlags.ArchiveFlag
                End If
                DestTypeFlag = ActionPath.DestinationTypeFlag
                DestTypeCountFlag = DestTypeFlag.ToString
                If Not DestTypeCounts.Contains(DestTypeCountFlag) Then
                    'Get a list of Destination types
                    DestTypeCounts.Add(DestTypeCountFlag)
                End If
            Next

            ' Each pass moves one destination, or one destination type, out of ftRequest into a
            ' clone and queues that clone. The moved paths get result 0 in ftRequest, so the next
            ' count no longer sees them as Valid. Example: three valid LAN paths, two plain and
            ' one encrypted, give two keys. If the plain key comes first, pass one queues a clone
            ' with both plain paths. Pass two then counts 1 and exits, and ftRequest is queued
            ' holding the encrypted path.
            Do
                'Enumerate the No Encrypt/NoCompress Destinations 
                DestCount = 0
                HasAnFTP = False
                'Check for at least one FTP destination. It will be processed differently than LAN destinations
                'Copy LAN destinations to Job Q and return FTP-only request to original request
                For Each ActionPath In ftRequest.ActionPaths
                    'Skip unless destination request is still Valid
                    If Not ActionPath.IsSourcePath AndAlso ActionPath.ActionResult = ActionPath.ActionResults.Valid Then
                        'Count the number of valid destinations selected (ie: did not complete successfully previously)
                        DestCount += 1
                        'Check for at least one FTP target
                        If ActionPath.IsFTP Then
                            HasAnFTP = True
                        End If
                    End If
                Next
                'If just one destination remains (to Delete or Sync a Deletion in destination) 
                'then we do not need to further split the request
                If DestCount = 1 Then
                    Exit Do
                    'If no destinations remaining then we are done
                ElseIf DestCount = 0 Then
                    ' This also happens on the first pass when no valid destination exists. True
                    ' is returned without queuing ftRequest.
                    RequestQueued = True
                    Return RequestQueued
                    'If the Source is an FTP and at least one destination is a FTP then split the LAN Destinations into a new request)
                ElseIf ftRequest.SourcePathIdx >= 0 AndAlso ftRequest.ActionPaths(ftRequest.SourcePathIdx).IsFTP Then
                    ftRequest.Flags = ftRequest.Flags Or FileTaskRequest.RequestFlags.NoRequestAutoSplit

                    'Clone the Request into LAN request
                    Dim ftLANRequest As FileTaskRequest = ftRequest.Clone(False, True, False)
                    'If coming from the Retry Queue... then set the Request Row
                    ftLANRequest.FileActionsRow = ftRequest.FileActionsRow
                    ftLANRequest.ParentRequestId = Nothing

                    'Loop thru the destinations
                    For Each ActionPath In ftLANRequest.ActionPaths
                        'For valid LAN destinations leave active (after clone)
                        If Not ActionPath.IsSourcePath AndAlso
                            ActionPath.ActionResult = ActionPath.ActionResults.Valid Then
                            'Skip single destination request
                            For LoopInx = 0 To ftLANRequest.ActionPaths.Count - 1
                                ' The source path is never changed, so both requests keep it.
                                If LoopInx = ftRequest.SourcePathIdx Then
                                    Continue For
                                End If
                                'Only restore the single destination used to create the split request
                                If ActionPath.IdxPath = LoopInx Then
                                    ' The history row moves to the clone and is cleared in
                                    ' ftRequest, so only one request holds it.
                                    ActionPath.FileHistoryRow = ftRequest.ActionPaths(LoopInx).FileHistoryRow
                                    ftRequest.ActionPaths(LoopInx).FileHistoryRow = Nothing
                                    ftRequest.ActionPaths(LoopInx).ActionResult = CType(0, ActionPath.ActionResults)
                                Else
                                    ' Every other non-source path in the clone is set to 0, so the
                                    ' clone carries just one destination.
                                    ftLANRequest.ActionPaths(LoopInx).ActionResult = CType(0, ActionPath.ActionResults)
                                End If
                            Next

                            ' Only the first valid destination is taken per pass. The Do loop
                            ' handles the rest.
                            Exit For    'Only one LAN target will be processed at a time for a request.
                        End If
                    Next
                    QueueFileTaskRequest(ftLANRequest)
                    'If the Source is a LAN and the target is a FTP then split the FTP target into 
                    'another FTP request)
                ElseIf HasAnFTP Then
                    ftRequest.Flags = ftRequest.Flags Or FileTaskRequest.RequestFlags.NoRequestAutoSplit

                    'Clone the Request into FTP request
                    Dim ftFTPRequest As FileTaskRequest = ftRequest.Clone(False, True, False)
                    ftFTPRequest.FileActionsRow = ftRequest.FileActionsRow
                    ftFTPRequest.ParentRequestId = Nothing

                    'Loop thru the destinations
                    For Each ActionPath In ftFTPRequest.ActionPaths
                        'For valid FTP destinations leave active (after clone)
                        If Not ActionPath.IsSourcePath AndAlso
                            ActionPath.IsFTP AndAlso
                            ActionPath.ActionResult = ActionPath.ActionResults.Valid Then
                            'Skip single destination request
                            For LoopInx = 0 To ftFTPRequest.ActionPaths.Count - 1
                                If LoopInx = ftRequest.SourcePathIdx Then
                                    Continue For
                                End If
                                'Only restore the single destination used to create the split request
                                If ActionPath.IdxPath = LoopInx Then
                                    ActionPath.FileHistoryRow = ftRequest.ActionPaths(LoopInx).FileHistoryRow
                                    ftRequest.ActionPaths(LoopInx).FileHistoryRow = Nothing
                                    ftRequest.ActionPaths(LoopInx).ActionResult = CType(0, ActionPath.ActionResults)
                                Else
                                    ftFTPRequest.ActionPaths(LoopInx).ActionResult = CType(0, ActionPath.ActionResults)
                                End If
                            Next

                            Exit For    'Only one FTP target will be processed at a time for a request.
                        End If
                    Next
                    QueueFileTaskRequest(ftFTPRequest)
                    'Additional destination types found then remove the current destination type and splitting request
                ElseIf DestTypeCounts.Count <> 1 Then

                    If cSPI.cSPILog.LogIsActive Then
                        cSPI.cSPILog.InsertMsg(String.Format("Splitting request. DestTypeCounts={0:n0}", DestTypeCounts.Count))
                    End If


                    ' Types are removed in the order they were first seen. All valid destinations
                    ' of this type move together, unlike the FTP branches.
                    Dim DestTypeToRemove As String = DestTypeCounts(0)
                    'Remove the current destination type
                    DestTypeCounts.RemoveAt(0)
                    ftRequest.Flags = ftRequest.Flags Or FileTaskRequest.RequestFlags.NoRequestAutoSplit

                    'Clone the Request into different destination type
                    Dim ftDestTypeRequest As FileTaskRequest = ftRequest.Clone(False, True, False)
                    ftDestTypeRequest.FileActionsRow = ftRequest.FileActionsRow
                    ftDestTypeRequest.ParentRequestId = Nothing

                    'Loop thru the destinations
                    Dim LoopCount As Integer = ftDestTypeRequest.ActionPaths.Count - 1
                    For LoopInx As Integer = 0 To LoopCount
                        Dim ActionPath = ftDestTypeRequest.ActionPaths(LoopInx)
                        Dim CheckDestTypeCountFlag As String = CInt(ActionPath.DestinationTypeFlag).ToString
                        'Keep all destinations for a single destination type.
                        If Not ActionPath.IsSourcePath Then
                            ' Destinations already not Valid are zeroed in the clone, so the clone
                            ' does not act on them.
                            If ActionPath.ActionResult <> ActionPath.ActionResults.Valid Then
                                ActionPath.ActionResult = CType(0, ActionPath.ActionResults)
                            ElseIf CheckDestTypeCountFlag = DestTypeToRemove Then
                                ActionPath.FileHistoryRow = ftRequest.ActionPaths(LoopInx).FileHistoryRow
                                ftRequest.ActionPaths(LoopInx).FileHistoryRow = Nothing
                                ftRequest.ActionPaths(LoopInx).ActionResult = CType(0, ActionPath.ActionResults)
                            Else
                                ' Destinations of other types stay active only in ftRequest.
                                ActionPath.ActionResult = CType(0, ActionPath.ActionResults)
                            End If
                        End If
                    Next
                    QueueFileTaskRequest(ftDestTypeRequest)
                Else
                    'If only one destination type then just queue the original request
                    Exit Do
                End If
            Loop
            ' ftRequest is queued last, with whatever destinations the splits left Valid.
            QueueFileTaskRequest(ftRequest)
            RequestQueued = True

        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            ' Unlike MigrateNeededShares, the exception is rethrown after being attached, so the
            ' caller sees the failure.
            Throw
        Finally
            cSPI.SPIExit(EnterId)
        End Try
        Return RequestQueued
    End Function

End Module
End Namespace
