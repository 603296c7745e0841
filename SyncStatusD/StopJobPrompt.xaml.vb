''' <summary>
''' Asks how to stop the job (Stop Job): stop the current step or the whole job, or keep it running,
''' with the reason sent along and whether it stops for good. DetailDisplay's Stop Job command
''' shows it and sends the answer as a Cancel (or CancelJob) command.
''' </summary>
Class StopJobPrompt

    Private m_Response As SyncCancelChoices = SyncCancelChoices.IgnoreRequest

    ''' <summary>Shows the prompt; the answer, with the reason (Msg) and the stop-for-good choice (IsForever).</summary>
    Friend Function GetUserResponse(ByRef Msg As String, ByRef IsForever As Boolean) As SyncCancelChoices
        Dim RoutineId As Integer = cSPI.SPI_RoutinePush("StopJobPrompt.GetUserResponse")
        Try
            g_WPFThemes.SetWindowToTheme(Me)
            Me.ShowDialog()
            Msg = txtMessage.Text
            IsForever = (chkForever.IsChecked = True)
            Return m_Response
        Finally
            cSPI.SPI_RoutinePop(RoutineId)
        End Try
    End Function

    Private Sub btnSkipStep_Click(sender As Object, e As RoutedEventArgs)
        m_Response = SyncCancelChoices.CancelSkipStep
        Me.Close()
    End Sub

    Private Sub btnSkipJob_Click(sender As Object, e As RoutedEventArgs)
        m_Response = SyncCancelChoices.CancelSkipJob
        Me.Close()
    End Sub

End Class
