Partial Public Class SyncEndpointWindow
    ''' <summary>
    ''' After new job definitions arrived: the monitored jobs and their statuses as the local
    ''' database now holds them, and the Jobs grid's list shown anew.
    ''' </summary>
    Friend Sub UpdateJobStatusesAndRoot()
        Dim RoutineId As Integer

        Try
            RoutineId = cSPI.SPI_RoutinePush(ModuleName & ".UpdateJobStatusesAndRoot")
            CreateMonitorJobs()
            MonitorGridView.Items.Refresh()
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me)
        Finally
            cSPI.SPI_RoutinePop(RoutineId)
        End Try
    End Sub
End Class
