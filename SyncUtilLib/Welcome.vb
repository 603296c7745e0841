Imports System.Windows
Imports System.Windows.Controls

''' <summary>
''' The progress window of a database copy or upgrade (its XAML is not in the repo): it shows the
''' step the background worker is on and the record count, and closes when the worker reports the
''' task complete. The worker sets the messages from its own thread.
''' </summary>
Public Class Welcome
    Inherits Window

    Private ReadOnly m_Message As New TextBlock With {.Margin = New Thickness(12), .MinWidth = 320, .TextWrapping = TextWrapping.Wrap}
    Private ReadOnly m_Progress As New TextBlock With {.Margin = New Thickness(12, 0, 12, 12)}

    Public Sub New()
        Title = "Database"
        SizeToContent = SizeToContent.WidthAndHeight
        ResizeMode = ResizeMode.NoResize
        ShowInTaskbar = False
        Dim panel As New StackPanel
        panel.Children.Add(m_Message)
        panel.Children.Add(m_Progress)
        Content = panel
    End Sub

    Public Property WelcomeMessage As String
        Get
            Return Dispatcher.Invoke(Function() m_Message.Text)
        End Get
        Set(value As String)
            Dispatcher.Invoke(Sub() m_Message.Text = value)
        End Set
    End Property

    Public Property ProgressMessage As String
        Get
            Return Dispatcher.Invoke(Function() m_Progress.Text)
        End Get
        Set(value As String)
            Dispatcher.Invoke(Sub() m_Progress.Text = value)
        End Set
    End Property

    Public Sub SetMessage(Message As String)
        WelcomeMessage = Message
    End Sub

    ''' <summary>Closes the window shown by ShowDialog, with the task's result.</summary>
    Public Sub SetTaskComplete(Succeeded As Boolean)
        Dispatcher.Invoke(Sub()
                              If IsVisible Then DialogResult = Succeeded Else Close()
                          End Sub)
    End Sub
End Class
