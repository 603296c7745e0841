Imports System.Windows
Imports System.Windows.Interop

''' <summary>
''' A display as WPF sees it: its working area (the screen less the task bar) in device-independent
''' units, found for the primary display or for the display that holds an element's window.
''' </summary>
Public Class WPFScreen
    Private ReadOnly m_Screen As System.Windows.Forms.Screen

    Private Sub New(Screen As System.Windows.Forms.Screen)
        m_Screen = Screen
    End Sub

    Public Shared ReadOnly Property Primary As WPFScreen
        Get
            Return New WPFScreen(System.Windows.Forms.Screen.PrimaryScreen)
        End Get
    End Property

    ''' <summary>The display that holds most of the element's window; the primary one when the element has no window yet.</summary>
    Public Shared Function GetScreenFromElement(Element As DependencyObject) As WPFScreen
        Dim Win As Window = If(TryCast(Element, Window), Window.GetWindow(Element))
        If Win Is Nothing Then Return Primary
        Dim Handle As IntPtr = New WindowInteropHelper(Win).Handle
        If Handle = IntPtr.Zero Then Return Primary
        Return New WPFScreen(System.Windows.Forms.Screen.FromHandle(Handle))
    End Function

    Public ReadOnly Property WorkingArea As Rect
        Get
            Dim a As System.Drawing.Rectangle = m_Screen.WorkingArea
            ' WPF works in units of 1/96 inch; the display reports pixels.
            Dim Scale As Double = 96.0 / System.Drawing.Graphics.FromHwnd(IntPtr.Zero).DpiX
            Return New Rect(a.Left * Scale, a.Top * Scale, a.Width * Scale, a.Height * Scale)
        End Get
    End Property

    ''' <summary>
    ''' After a window changed size, moves it back inside the working area of its display, and
    ''' shrinks it where it is larger than that area.
    ''' </summary>
    Public Shared Sub FitOntoScreen(Win As Window, Optional e As SizeChangedEventArgs = Nothing)
        Dim Area As Rect = GetScreenFromElement(Win).WorkingArea
        If Win.ActualWidth > Area.Width Then Win.Width = Area.Width
        If Win.ActualHeight > Area.Height Then Win.Height = Area.Height
        If Win.Left + Win.ActualWidth > Area.Right Then Win.Left = Math.Max(Area.Left, Area.Right - Win.ActualWidth)
        If Win.Top + Win.ActualHeight > Area.Bottom Then Win.Top = Math.Max(Area.Top, Area.Bottom - Win.ActualHeight)
        If Win.Left < Area.Left Then Win.Left = Area.Left
        If Win.Top < Area.Top Then Win.Top = Area.Top
    End Sub
End Class
