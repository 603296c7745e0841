''' <summary>The status window's program: its start opens DetailDisplay (Application.xaml).</summary>
Partial Public Class Application
    Inherits System.Windows.Application

End Class
