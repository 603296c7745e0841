Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Threading

''' <summary>
''' One notice of the endpoint, shown for a few seconds in a small window at the bottom right of the
''' screen (above the tray). A tip of a kind other than General replaces the earlier tip of the
''' same kind and key that still shows.
''' </summary>
Public Class BalloonTip
    Inherits Window

    Public Enum TipTypes As Integer
        General = 0
        ''' <summary>A scheduler connected, was lost, or refused the endpoint (value is ours).</summary>
        ConnectStateChanged = 1
    End Enum

    Public ReadOnly Property TipType As TipTypes
    Public ReadOnly Property TipKey As String

    Public Sub New(TipType As TipTypes, TipKey As String, Title As String, Message As String, TipIcon As Forms.ToolTipIcon, Seconds As Integer)
        _TipType = TipType
        _TipKey = If(TipKey, "")
        Me.Title = Title
        WindowStyle = WindowStyle.ToolWindow
        ResizeMode = ResizeMode.NoResize
        ShowInTaskbar = False
        ShowActivated = False
        Topmost = True
        SizeToContent = SizeToContent.WidthAndHeight
        MaxWidth = 400

        Dim Panel As New DockPanel With {.Margin = New Thickness(8)}
        Dim SystemIcon As System.Drawing.Icon = Nothing
        Select Case TipIcon
            Case Forms.ToolTipIcon.Info : SystemIcon = System.Drawing.SystemIcons.Information
            Case Forms.ToolTipIcon.Warning : SystemIcon = System.Drawing.SystemIcons.Warning
            Case Forms.ToolTipIcon.Error : SystemIcon = System.Drawing.SystemIcons.Error
        End Select
        If SystemIcon IsNot Nothing Then
            Dim Picture As New Image With {.Width = 32, .Height = 32, .Margin = New Thickness(0, 0, 8, 0), .VerticalAlignment = VerticalAlignment.Top,
                                           .Source = Interop.Imaging.CreateBitmapSourceFromHIcon(SystemIcon.Handle, Int32Rect.Empty, Imaging.BitmapSizeOptions.FromEmptyOptions)}
            DockPanel.SetDock(Picture, Dock.Left)
            Panel.Children.Add(Picture)
        End If
        Panel.Children.Add(New TextBlock With {.Text = Message, .TextWrapping = TextWrapping.Wrap})
        Content = Panel

        ' Closes by itself after the display time (at least one second).
        Dim Timer As New DispatcherTimer With {.Interval = TimeSpan.FromSeconds(Math.Max(Seconds, 1))}
        AddHandler Timer.Tick, Sub()
                                   Timer.Stop()
                                   Close()
                               End Sub
        AddHandler Loaded, Sub()
                               Left = SystemParameters.WorkArea.Right - ActualWidth - 8
                               Top = SystemParameters.WorkArea.Bottom - ActualHeight - 8
                               Timer.Start()
                           End Sub
        AddHandler MouseLeftButtonUp, Sub() Close()
    End Sub
End Class
