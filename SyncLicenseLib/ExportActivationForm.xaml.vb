' Modal dialog that exports the stored license text to a file in a folder the user picks.
' DisplayExport sets the owner and shows the window. Export_Click checks the typed folder, then
' passes it to a background worker. The worker reloads the Licenses table, finds the row with
' serial "TL" and writes its License field to SPIActivationRequest.lic in that folder. The
' completion handler reports the outcome and closes the dialog through DialogResult.
Option Explicit On

Imports System.ComponentModel
Imports System.IO
Imports System.Windows
Imports System.Windows.Forms
Imports GalbeTec
Imports Telerik.Windows.Controls
Imports Telerik.Windows.Controls.ColumnSorting
Imports Telerik.Windows.Controls.GridView

Public Class ExportActivationForm

    Const ModuleName As String = "ExportActivationForm"

#Region "Class Level Variables"

    ''' <summary>
    ''' A new worker is created for each export; WithEvents lets the Handles clauses below attach to
    ''' whichever instance is current.
    ''' </summary>
    Private WithEvents m_ExportBackgroundTask As BackgroundWorker

    Private m_cSyncLicense As SyncLicense

#End Region

    ''' <summary>
    ''' Blocks until the dialog closes, because ShowDialog is modal; Owner must be set before it so
    ''' owner-centred alerts have a window to centre on.
    ''' </summary>
    Public Sub DisplayExport(ParentForm As Window, clsSyncLicense As SyncLicense)

        Dim RoutineId As Integer

        Try
            RoutineId = cSPI.SPI_RoutinePush("ExportActivationForm.DisplayExport", -2)

            m_cSyncLicense = clsSyncLicense

            Me.Owner = ParentForm

            Me.ShowDialog()

        Catch ex As Exception
            SyncLicense.g_WPFThemes.DebugNotify(ex, Me, "", "")
        Finally
            ' Pops the id returned by the push in the Try, so each push is matched even when an
            ' exception is thrown.
            cSPI.SPI_RoutinePop(RoutineId)
        End Try

    End Sub
    Private Sub Cancel_Click(sender As Object, e As RoutedEventArgs)

        ' Setting DialogResult on a window opened with ShowDialog closes it, and ShowDialog
        ' returns False.
        Me.DialogResult = New Nullable(Of Boolean)(False)
    End Sub
    Private Sub Export_Click(sender As Object, e As RoutedEventArgs)

        Dim RoutineId As Integer

        Try
            RoutineId = cSPI.SPI_RoutinePush("ExportActivationForm.cmdExport_Click", -2)
            ' The busy indicator is raised before validation, so each early exit below must clear
            ' it again or the form stays blocked.
            Me.BusyIndicator.IsBusy = True

            Me.txtPath.Text = Trim(Me.txtPath.Text)
            If Len(Me.txtPath.Text) = 0 Then
                SyncLicense.g_WPFThemes.DisplayAlert(SPI_Msg(4156), Me, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
                Me.BusyIndicator.IsBusy = False
                Me.txtPath.Focus()
                Exit Sub
            End If

            ' DoWork appends the file name with no separator, so this path must end in a
            ' backslash, e.g. "C:\Out\" giving "C:\Out\SPIActivationRequest.lic".
            Me.txtPath.Text = cSPI.MELRADEX_BackslashAtEnd(Me.txtPath.Text, "\")
            If Directory.Exists(Me.txtPath.Text) = False Then
                SyncLicense.g_WPFThemes.DisplayAlert(SPI_Msg(4157), Me, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
                Me.BusyIndicator.IsBusy = False
                Me.txtPath.Focus()
                Exit Sub
            End If

            m_ExportBackgroundTask = New BackgroundWorker
            ' The path is passed as the argument because DoWork runs off the UI thread; the
            ' indicator stays busy until RunWorkerCompleted clears it.
            m_ExportBackgroundTask.RunWorkerAsync(Me.txtPath.Text)

        Catch ex As Exception
            SyncLicense.g_WPFThemes.DebugNotify(ex, Me, "", "")
            Me.DialogResult = New Nullable(Of Boolean)(False)
        Finally
            cSPI.SPI_RoutinePop(RoutineId)
        End Try

    End Sub
    Private Sub Browse_Click(sender As Object, e As RoutedEventArgs)

        Try

            Dim fbd As New FolderBrowserDialog
            With fbd
                .Description = SPI_Msg(4155)

                Me.txtPath.Text = Trim(Me.txtPath.Text)
                ' The trimmed text seeds the dialog's starting folder; txtPath changes only if the
                ' user confirms with OK.
                .SelectedPath = Me.txtPath.Text
                .ShowNewFolderButton = True
                If .ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                    Me.txtPath.Text = .SelectedPath
                End If
            End With

            fbd.Dispose()
            fbd = Nothing

        Catch ex As Exception
            SyncLicense.cSyncCommon.DebugNotify("", MsgBoxStyle.OkOnly, True, "", "", ex)
        End Try

    End Sub

#Region "Export backgroundWorker tasks"

    Private Sub m_ExportBackgroundTask_DoWork(sender As Object, e As DoWorkEventArgs) Handles m_ExportBackgroundTask.DoWork

        Try

            ' WriteAllText replaces any file of this name already in the folder.
            Dim sFilename As String = CType(e.Argument, String) & "SPIActivationRequest.lic"
            SyncLicense.cSyncDBAccess.DataAdapterFill(SyncLicense.cSyncDBAccess.Tables.Licenses, False, 0)
            ' If no row has serial "TL", this yields Nothing and reading License throws, which the
            ' Catch turns into a False result.
            Dim TheRowSelected As SyncDBLib.DBTables.LicensesRow = SyncLicense.cSyncDBAccess.Tables.Licenses.FindBySerial("TL")
            File.WriteAllText(sFilename, TheRowSelected.License)

            e.Result = True

        Catch ex As Exception
            SyncLicense.g_WPFThemes.DebugNotify(ex, Nothing, "", "")
            e.Result = False
        End Try

    End Sub
    Private Sub m_ExportBackgroundTask_RunWorkerCompleted(sender As Object, e As RunWorkerCompletedEventArgs) Handles m_ExportBackgroundTask.RunWorkerCompleted

        Try
            ' DoWork catches its own exceptions, so failures there mostly arrive as a False
            ' result, not through e.Error.
            If Not (e.Error Is Nothing) Then
                Me.DialogResult = New Nullable(Of Boolean)(False)
            ElseIf CBool(e.Result) = True Then
                SyncLicense.g_WPFThemes.DisplayAlert(SPI_Msg(4158) & SPI_Msg(4159) & SPI_Msg(4160), Me, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
                Me.DialogResult = New Nullable(Of Boolean)(True)
            Else
                Me.DialogResult = New Nullable(Of Boolean)(False)
            End If

        Catch ex As Exception
            SyncLicense.g_WPFThemes.DebugNotify(ex, Nothing, "", "")
        Finally
            ' Runs on every path, so the indicator is cleared whether the export succeeded, failed
            ' or threw.
            Me.BusyIndicator.IsBusy = False
        End Try

    End Sub

#End Region

#Region "Form displayed/closing functions"

    Private Sub ExportActivationForm_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        SyncLicense.g_WPFThemes.SetWindowToTheme(Me)
        SyncLicense.g_WPFThemes.SetPanelToTheme(Me.panelPage, Nothing, Nothing, Nothing, True, True, False)
    End Sub
    Private Sub ExportActivationForm_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles Me.SizeChanged
        ' Runs on every resize, keeping the window within the screen.
        WPFScreen.FitOntoScreen(Me, e)
    End Sub

#End Region
End Class
