Imports System.Threading
Imports DorleTra
Imports MELRADEXComServiceSetLib
Imports MELRADEXFileIOShared

' The service's entry points that its programs call (beside the private FileIORequest that
' UdpFileIORequest forwards to, the bus relays of 006's SPIIOBus, the browse items of
' FileIOService.NestedTypes and 010's browse, and the copy status FileTask keeps):
' file tasks, copy progress and SQL browse.
Partial Public Class FileIOService

    ''' <summary>A program's file task, queued as the UDP endpoint's are; the completed request goes back through FileIOResponse.</summary>
    Public Sub FileIORequest(Request As FileTaskRequest) Implements IFileIOService.FileIORequest
        FileIORequest(Request, True)
    End Sub

    ''' <summary>As FileIORequest; the reply tells only that the request was taken (Nothing), as FileIOResponseViaServiceWithReply's does.</summary>
    Public Function FileIORequestWithReply(Request As FileTaskRequest) As FileTaskRequestReply Implements IFileIOService.FileIORequestWithReply
        Dim FileRequestReply As FileTaskRequestReply = Nothing
        FileIORequest(Request, False)
        Return FileRequestReply
    End Function

    ''' <summary>
    ''' The progress of the copies the service's file tasks are running (each task's FileCopyStatus,
    ''' as copies), of the job CopyProgressRequest names or, for Guid.Empty, of all jobs.
    ''' </summary>
    Public Function GetCopyProgress(CopyProgressRequest As CopyProgressRequest) As FileActionStatus() Implements IFileIOService.GetCopyProgress
        Dim RoutineId As Integer
        Dim Progress As New List(Of FileActionStatus)
        Try
            cMELRADEX.LogTaskId = ServiceLogTaskId
            RoutineId = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".GetCopyProgress", -2)
            SyncLock LockFileTaskPool
                For Each Task As FileTask In m_FileTaskPool.Values
                    If CopyProgressRequest.JobId <> Guid.Empty AndAlso Task.JobState.JobId <> CopyProgressRequest.JobId Then Continue For
                    Dim Status As FileActionStatus = Task.FileCopyStatus
                    If Status IsNot Nothing Then Progress.Add(Status.Clone)
                Next
            End SyncLock
            If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg($"GetCopyProgress JobId={CopyProgressRequest.JobId}, Copies={Progress.Count:n0}", True, True)
        Catch ex As Exception
            MELRADEX_AssertNotify(ex, "", "")
        Finally
            cMELRADEX.MELRADEX_RoutinePop(RoutineId)
        End Try
        Return Progress.ToArray
    End Function

    ''' <summary>
    ''' A SQL browse (servers, a server's databases, a staging path): run by the browse item of the
    ''' request's RequestId (010's MELRADEXSql) on a pool thread; its result goes back to the caller
    ''' through BrowseResponse, and a failure to start it as the result's ExceptionData.
    ''' </summary>
    Public Sub Browse(BrowseRequest As BrowseRequest) Implements IFileIOService.Browse
        Dim RoutineId As Integer
        Dim SourceId As Guid
        Dim SessionId As String = ""
        Dim SourceMachine As String = ""
        Dim ServiceItem As ComServiceItem = Nothing
        Try
            cMELRADEX.LogTaskId = ServiceLogTaskId
            RoutineId = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".Browse", -2)
            ServiceItem = ExtractHeaderValues(SourceId, SessionId, SourceMachine)
            If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg($"SourceMachine={SourceMachine}, SourceId={SourceId}, SessionId={SessionId}, RequestId={BrowseRequest.RequestId}, RequestType={BrowseRequest.RequestType}", True, True)

            Dim Item As BrowseItem = Nothing
            SyncLock m_BrowseItems
                If Not m_BrowseItems.TryGetValue(BrowseRequest.RequestId, Item) Then
                    Item = New BrowseItem
                    m_BrowseItems.Add(BrowseRequest.RequestId, Item)
                End If
            End SyncLock
            If Item.SQLCls Is Nothing Then
                Dim ReturnTo As ComServiceItem = ServiceItem
                Dim ReturnId As Guid = SourceId
                Item.SQLCls = New FenraLia.MELRADEXSql(cMELRADEX, Sub(Result) BrowseComplete(Result, ReturnTo, ReturnId))
            End If
            ThreadPool.QueueUserWorkItem(AddressOf Item.SQLCls.ProcessBrowseRequest, BrowseRequest)
        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex, "", "")
            BrowseRequest.ExceptionData = New MELRADEXExceptionData(ex)
            BrowseComplete(BrowseRequest, ServiceItem, SourceId)
        Finally
            cMELRADEX.MELRADEX_RoutinePop(RoutineId)
        End Try
    End Sub

    ''' <summary>
    ''' Returns a browse result to its caller. A browse that ended (its Close request, its last
    ''' item, or an error) gives up its browse item.
    ''' </summary>
    Private Sub BrowseComplete(Result As BrowseRequest, ServiceItem As ComServiceItem, SourceId As Guid)
        Try
            Dim Ended As Boolean = Result.ExceptionData IsNot Nothing OrElse (Result.Flags And BrowseRequest.BrowseFlags.LastItemInDirectory) <> 0
            Select Case Result.RequestType
                Case BrowseRequest.RequestTypes.SQLServerBrowseClose, BrowseRequest.RequestTypes.SQLDBBrowseClose, BrowseRequest.RequestTypes.SQLStagingBrowseClose
                    Ended = True
            End Select
            If Ended Then
                SyncLock m_BrowseItems
                    m_BrowseItems.Remove(Result.RequestId)
                End SyncLock
            End If
            ServiceItem.BrowseResponse(Result, SourceId)
        Catch ex As Exception
            ' The caller's wait ends at its own timeout.
            MELRADEX_AssertNotify(ex, "", "")
        End Try
    End Sub
End Class
