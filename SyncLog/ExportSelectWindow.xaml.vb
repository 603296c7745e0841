' Runs a modal dialog where the user picks an export folder, an export scope (all, new or single
' execution) and whether to delete logs, then hands those choices back to the caller.
' DisplayExportSelect shows the window and, once it closes, reads the controls; the folder path is
' returned only when btnExport_Click has validated everything and set m_Saving before closing.
' Closing any other way leaves m_Saving False, so the caller gets an empty string. Every handler
' pushes its routine name with cSPI.SPI_RoutinePush and pops it in Finally, so early Exit Try and
' Exit Sub paths still unwind the stack.
Imports DorleTra.SPICommon
Imports GalbeTec.WPFUtilities
Imports Telerik.Windows.Controls
Imports System.IO
Imports System.Windows

Public Class ExportSelectWindow
   Private Const ModuleName As String = "ExportSelectWindow"
   ''' <summary>
   ''' Set only by btnExport_Click after all validation passes; DisplayExportSelect treats False as
   ''' a cancelled export.
   ''' </summary>
   Private m_Saving As Boolean

   Private Sub btnBrowse_Click(sender As Object, e As RoutedEventArgs) Handles btnBrowse.Click
      Const ProcName As String = "btnBrowse_Click"
      Dim curPush As Integer     'Routine name we're currently in
      Try 'Main Try
         curPush = cSPI.SPI_RoutinePush(ModuleName & "." & ProcName, -2)

         Using folderDialog As New System.Windows.Forms.FolderBrowserDialog
            With folderDialog
               .RootFolder = Environment.SpecialFolder.Desktop
               ' Seeding SelectedPath with the typed text opens the browser at the folder already
               ' chosen; cancelling leaves the text box unchanged.
               .SelectedPath = txtExportFolder.Text
               .Description = "Select an export folder to receive your exported logs. "
               .ShowNewFolderButton = True

               If .ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                  txtExportFolder.Text = .SelectedPath
                  txtExportFolder.Focus()
               End If
            End With
         End Using
#Region "Error Handling"
      Catch ex As Exception             'catch any errors
         g_WPFThemes.DebugNotify(ex, Me, "", "")
#End Region
      Finally
         cSPI.SPI_RoutinePop(curPush)
      End Try
   End Sub

   Private Sub ExportSelectWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
      Const ProcName As String = "ExportSelectWindow_Loaded"
      Dim curPush As Integer     'Routine name we're currently in
      Try 'Main Try
         curPush = cSPI.SPI_RoutinePush(ModuleName & "." & ProcName, -2)

         g_WPFThemes.SetWindowToTheme(Me)
         g_WPFThemes.SetPanelToTheme(panelExportOptions, Nothing, Nothing, Nothing, True, True, False)

         ' Reads the stored date of the last export, falling back to the 1900-01-01 sentinel when
         ' nothing has been stored.
         Dim dtePrevious As Date = cAdoNet.ControlValueGet("LastLogExportDate", #1900-01-01#)
         'Display the previous export date, if available. 
         If dtePrevious = #1900-01-01# Then  'If we get 1/1/1900 then we've never set the key yet. It's the first export. 
            lblLastExport.Text = "This is the first time you are exporting logs. "
         Else
            ' ToLocalTime treats a value whose Kind is not Local as UTC, so the label shows the
            ' stored time shifted into the user's zone.
            lblLastExport.Text = $"Your latest previously exported record was from {dtePrevious.ToLocalTime:f}. "
         End If

         'Disable Export Single radiobutton if there's no current exec. 
         radioExportSingle.IsEnabled = (g_ExecId <> 0)

#Region "Error Handling"
      Catch ex As Exception             'catch any errors
         g_WPFThemes.DebugNotify(ex, Me, "", "")
#End Region
      Finally
         cSPI.SPI_RoutinePop(curPush)
      End Try
   End Sub

   Public Function DisplayExportSelect(ByRef ExportAll As Boolean, ByRef ExportSingle As Boolean, ByRef DeleteLogs As Boolean) As String
      Const ProcName As String = "DisplayExportSelect"
      Dim curPush As Integer     'Routine name we're currently in
      Dim strReturn As String = ""

      ExportAll = False
      ExportSingle = False
      Try 'Main Try
         curPush = cSPI.SPI_RoutinePush(ModuleName & "." & ProcName, -2)

         ' ShowDialog blocks until a button handler or the user closes the window, so the reads
         ' below see the final control states.
         Me.ShowDialog()   'Display window - ok does not return false. 

         ' No flag is returned for radioExportNew; a caller can tell that choice only when
         ' ExportAll and ExportSingle are both False and a path was returned.
         ExportAll = radioExportAll.IsChecked
         ExportSingle = radioExportSingle.IsChecked
         DeleteLogs = chkDeleteLogs.IsChecked
         ' Without m_Saving the return stays "", even if a folder was typed, which is how Cancel
         ' or the window's close box is reported.
         If m_Saving Then
            strReturn = txtExportFolder.Text
         End If
#Region "Error Handling"
      Catch ex As Exception             'catch any errors
         g_WPFThemes.DebugNotify(ex, Me, "", "")
#End Region
      Finally
         cSPI.SPI_RoutinePop(curPush)
      End Try
      Return strReturn
   End Function

   Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
      Const ProcName As String = "btnCancel_Click"
      Dim curPush As Integer     'Routine name we're currently in
      Try 'Main Try
         curPush = cSPI.SPI_RoutinePush(ModuleName & "." & ProcName, -2)
         ' Closing without setting m_Saving makes DisplayExportSelect return an empty path.
         Me.Close()

#Region "Error Handling"
      Catch ex As Exception             'catch any errors
         g_WPFThemes.DebugNotify(ex, Me, "", "")
#End Region
      Finally
         cSPI.SPI_RoutinePop(curPush)
      End Try
   End Sub

   Private Sub btnExport_Click(sender As Object, e As RoutedEventArgs) Handles btnExport.Click
      Const ProcName As String = "btnExport_Click"
      Dim curPush As Integer     'Routine name we're currently in
      Try 'Main Try
         curPush = cSPI.SPI_RoutinePush(ModuleName & "." & ProcName, -2)

#Region "Validation"
         ' Appending "" turns a Nothing text into an empty string before Trim, and writing it back
         ' stores the trimmed path the caller will receive.
         txtExportFolder.Text = Trim(txtExportFolder.Text & "")
         If Len(txtExportFolder.Text) = 0 Then
            g_WPFThemes.DisplayAlert("You must specify a folder to hold your exported files. ", Nothing, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
            txtExportFolder.Focus()
            ' Each failed check exits the Try so the window stays open for correction; Finally
            ' still pops the routine name.
            Exit Try
         ElseIf txtExportFolder.Text.IndexOfAny(IO.Path.GetInvalidPathChars) >= 0 Then
            g_WPFThemes.DisplayAlert("Your folder path contains invalid characters. ", Nothing, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
            txtExportFolder.Focus()
            Exit Try
         ElseIf Not (radioExportAll.IsChecked OrElse radioExportNew.IsChecked OrElse radioExportSingle.IsChecked) Then
            g_WPFThemes.DisplayAlert("You must specify an export option. ", Nothing, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
            radioExportNew.Focus()
            Exit Try
         End If
         ' A missing folder is created only after the user confirms; declining leaves the dialog
         ' open.
         If Not Directory.Exists(txtExportFolder.Text) Then
            'Output folder doesn't exist. Confirm creation. 
            If Not g_WPFThemes.DisplayConfirm($"Your output folder, ""{txtExportFolder.Text}"", does not exist. " & vbCrLf & vbCrLf &
                                              "Do you want this folder created for you? ", Me, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400, True) Then
               Exit Try
            End If

            Try
               Directory.CreateDirectory(txtExportFolder.Text)
            Catch ex As Exception
               cSPI.MELRADEXMsgBox("Unable to create the requested export folder: " & txtExportFolder.Text & ". " & ex.Message, MsgBoxStyle.OkOnly, "", MsgBoxResult.Cancel)
               ' Exit Sub from inside the outer Try still runs its Finally, so the routine stack
               ' stays balanced and the window remains open.
               Exit Sub
            End Try
         End If
#End Region

         m_Saving = True   'Everything on-screen is valid and correct. 
         Me.Close()

#Region "Error Handling"
      Catch ex As Exception             'catch any errors
         g_WPFThemes.DebugNotify(ex, Me, "", "")
#End Region
      Finally
         cSPI.SPI_RoutinePop(curPush)
      End Try
   End Sub

End Class
