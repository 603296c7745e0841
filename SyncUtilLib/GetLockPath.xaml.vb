' A modal WPF dialog that lets the user choose the lock folder, reads the current value from the
' sync database control setting "LockFolder" and writes it back when the user continues.
' GetLockFolder must be called on a new instance: it sets the title and icon, loads the folder,
' shows the dialog and blocks until it closes. Browse fills the text box from a folder picker, and
' Continue runs LockFolderValidate before saving. The LockFolder field holds the last normalized
' path and is shared by loading, validation and saving.
Option Explicit On
Option Strict On

Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Forms
Imports System.Windows.Media.Imaging
Imports GalbeTec

Public Class GetLockPath
#Region "Global Declarations"
  Const ModuleName As String = "GetLockPath"
  Dim cSyncDB As SyncDBLib.SyncDBAccess
  Dim LockFolder As String
#End Region

  Sub GetLockFolder(ByVal cSyncDB As SyncDBLib.SyncDBAccess)
    Dim RoutineId As Integer : Const ThisMethod As String = ModuleName & "." & "GetLockFolder"

    Try
      RoutineId = cMELRADEX.MELRADEX_RoutinePush(ThisMethod, -2)
      Me.Title = MELRADEX_Msg(5589)
      ' Product category 6 selects the first icon resource, and every other category gets the
      ' second.
      If cMELRADEX.ProductCategory = 6 Then
        Me.Icon = BitmapFrame.Create(New Uri("pack://application:,,,/SyncUtilLib;component/MigratePro Icon.ico", UriKind.RelativeOrAbsolute))
      Else
        Me.Icon = BitmapFrame.Create(New Uri("pack://application:,,,/SyncUtilLib;component/SureSyncIcon.ico", UriKind.RelativeOrAbsolute))
      End If

      Me.cSyncDB = cSyncDB

      'get current lock folder
      If Len(LockFolder) = 0 Then
        LockFolder = cMELRADEX.SharedDataFolderForProductVersion
        LockFolder = cSyncDB.ControlValueGet("LockFolder", LockFolder)
      End If
      txtLockPath.Text = LockFolder

      ' ShowDialog returns once Continue sets DialogResult or the user closes the window.
      Me.ShowDialog()
    Catch ex As Exception
      g_WPFThemes.DebugNotify(ex, Nothing, "", "")
    Finally
      cMELRADEX.MELRADEX_RoutinePop(RoutineId)
    End Try
  End Sub

  Private Sub Browse_Click(sender As Object, e As RoutedEventArgs)
    Try
      Dim FBD As New FolderBrowserDialog
      FBD.Description = MELRADEX_Msg(3282)
      FBD.SelectedPath = txtLockPath.Text
      FBD.ShowNewFolderButton = True
      ' Only OK changes the text box, and the trailing backslash matches the form that
      ' LockFolderValidate produces.
      If FBD.ShowDialog = System.Windows.Forms.DialogResult.OK Then
        txtLockPath.Text = cMELRADEX.MELRADEX_BackslashAtEnd(FBD.SelectedPath, "\")
      End If
      FBD.Dispose()
      FBD = Nothing
    Catch ex As Exception
      g_WPFThemes.DebugNotify(ex, Me, "", "")
    End Try
  End Sub

  Private Sub Continue_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
    Dim bCancel As Boolean

    ' bCancel starts False and becomes True only when the user takes the warning's cancel choice.
    LockFolderValidate(bCancel)
    If Not bCancel Then
      cSyncDB.ControlValueSet("LockFolder", LockFolder, "", "")
      cSyncDB = Nothing
      ' Setting DialogResult to True closes the modal window and ends the ShowDialog call in
      ' GetLockFolder.
      Me.DialogResult = True
    Else
      ' The box is refilled with the normalized path, so the user edits what was actually checked.
      txtLockPath.Text = LockFolder
    End If
  End Sub

  ''' <summary>
  ''' Holds the last non-UNC path the user chose to keep, so the warning is not shown again for that
  ''' path (the match ignores case).
  ''' </summary>
  Private dontAskAgain As String

  Private Sub LockFolderValidate(ByRef Cancel As Boolean)
    Dim Msg As String

    LockFolder = txtLockPath.Text.Trim
    ' For example, "C:\Locks" gets a trailing backslash and then goes through MELRADEX_UNCPath. An
    ' empty entry falls back to the shared data folder without that normalization.
    If Len(LockFolder) > 0 Then
      LockFolder = cMELRADEX.MELRADEX_UNCPath(cMELRADEX.MELRADEX_BackslashAtEnd(LockFolder, "\"))
    Else
      LockFolder = cMELRADEX.SharedDataFolderForProductVersion
    End If
    If Strings.Left(LockFolder, 2) <> "\\" Then
      If LCase(LockFolder) <> LCase(dontAskAgain) Then
        Msg = MELRADEX_Msg(3685)
        Msg &= MELRADEX_Msg(3283)
        Msg &= vbCrLf & vbCrLf & MELRADEX_Msg(3284)
        ' A True result keeps the dialog open with focus on the path, while False accepts the path
        ' and records it in dontAskAgain.
        If g_WPFThemes.DisplayConfirm(Msg, Me, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400, True) Then
          txtLockPath.Focus()
          Cancel = True
        Else
          dontAskAgain = LockFolder
        End If
      End If
    End If
  End Sub

  Private Sub CmdHelp_Executed(sender As Object, e As System.Windows.Input.ExecutedRoutedEventArgs)
    cSyncCommon.DisplayHelpTopic("93")
  End Sub

  Sub New()

    InitializeComponent()
    g_WPFThemes.SetWindowToTheme(Me)
    g_WPFThemes.SetPanelToTheme(panelPage, Nothing, Nothing, Nothing, True, True, False)
  End Sub

	''' <summary>
	''' Refits the window onto the screen each time its size changes.
	''' </summary>
	Private Sub GetLockPath_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles Me.SizeChanged
		WPFScreen.FitOntoScreen(Me, e)
	End Sub
End Class
