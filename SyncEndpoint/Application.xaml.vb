''' <summary>The program's start: WPF's Application, whose StartupUri opens the endpoint window (the window's constructor sets the program up).</summary>
Class Application
End Class
