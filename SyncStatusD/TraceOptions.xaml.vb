''' <summary>
''' Starts or stops the running job's trace (Start Trace): sends the job an alter-trace command with
''' its trace request through the status service, as the worker takes it (its log, and memory
''' statistics when asked). DetailDisplay's trace command opens it.
''' </summary>
Class TraceOptions

    Private Sub TraceOptions_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        g_WPFThemes.SetWindowToTheme(Me)
    End Sub

    ''' <summary>
    ''' Start always asks for eTrace, and adds eLogMemory only when the memory box is ticked, giving
    ''' eTrace Or eLogMemory.
    ''' </summary>
    Private Sub btnStart_Click(sender As Object, e As RoutedEventArgs)
        Dim Items As LogTraceItems = LogTraceItems.eTrace
        ' Styling is applied on Loaded, so the window is themed before it is first shown.
        If chkMemory.IsChecked = True Then Items = Items Or LogTraceItems.eLogMemory
        SendTraceRequest(SPIFileIOShared.RequestTrace.RequestTypes.eStart, Items)
    End Sub

    Private Sub btnStop_Click(sender As Object, e As RoutedEventArgs)
        ' Stop sends eTrace alone, whatever the memory box shows.
        SendTraceRequest(SPIFileIOShared.RequestTrace.RequestTypes.eStop, LogTraceItems.eTrace)
    End Sub

    Private Sub SendTraceRequest(RequestType As SPIFileIOShared.RequestTrace.RequestTypes, Items As LogTraceItems)
        Dim RoutineId As Integer

        Try
            RoutineId = cSPI.SPI_RoutinePush("TraceOptions.SendTraceRequest")

            Dim commandReq As New CommandRequest
            With commandReq
                .CommandText = ""
                .CommandType = CommandTypes.eAlterTrace
                .DBGuid = g_DBGuid
                .FolderId = 0
                .JobId = g_JobIdForJob
                .PermissionsGranted = 0
                .RelationId = 0
                .RequestorGroups = SecurityUserGroups
                ' Each send gets a new RequestId, and the LogTraceItems flags are cast straight to
                ' LogDetailLevels.
                .RequestTrace = New SPIFileIOShared.RequestTrace With {.RequestId = Guid.NewGuid, .RequestType = RequestType, .JobId = g_JobIdForJob,
                                                       .LogDetailLevel = CType(Items, LogDetailLevels),
                                                       .RequestorMachine = DorleTra.MachineName.LocalMachine.ComputerName}
            End With

            StatusServer.StatusSendCommand(commandReq)

            ' A failure can come back in ExData instead of as an exception. The alert is then
            ' shown and the window stays open for another try.
            If commandReq.ExData IsNot Nothing Then
                g_WPFThemes.DisplayAlert(SPI_Msg(msgs.msg3894_UnableToStartTrace) & vbCrLf & commandReq.ExData.Message, Me)
            Else
                Me.Close()
            End If

        Catch exSPI As SPIException
            ' Other exceptions go to DebugNotify instead of this alert.
            g_WPFThemes.DisplayAlert(SPI_Msg(msgs.msg3894_UnableToStartTrace) & SPIException.MELRADEX_ExceptionMessage(exSPI), Me)

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me)

        Finally
            ' The pop runs on every path, so each push made above is matched.
            cSPI.SPI_RoutinePop(RoutineId)

        End Try
    End Sub

End Class
