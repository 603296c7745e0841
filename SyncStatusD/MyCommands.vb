' Defines the window's routed commands. Each is created once in the shared constructor with a
' display text, a name, MyCommands as its owner type and a Ctrl-key gesture. The shared read-only
' properties always hand out those same instances. The runtime runs the shared constructor before
' the first use of any shared member, so the properties never return an unassigned field.
Imports System.Windows
Imports System.Windows.Input

Public Class MyCommands
    Shared ReadOnly Property CmdStop() As RoutedUICommand
        Get
            Return m_CmdStop
        End Get
    End Property

    Shared ReadOnly Property CmdEntStatus() As RoutedUICommand
        Get
            Return m_CmdEntStatus
        End Get
    End Property

    Shared ReadOnly Property CmdJobLog() As RoutedUICommand
        Get
            Return m_CmdJobLog
        End Get
    End Property

    Shared ReadOnly Property CmdFreeze() As RoutedUICommand
        Get
            Return m_CmdFreeze
        End Get
    End Property

    Shared ReadOnly Property CmdTrace() As RoutedUICommand
        Get
            Return m_CmdTrace
        End Get
    End Property

    Shared ReadOnly Property CmdForceScan() As RoutedUICommand
        Get
            Return m_CmdForceScan
        End Get
    End Property

    Shared ReadOnly Property CmdAlerts() As RoutedUICommand
        Get
            Return m_CmdAlerts
        End Get
    End Property

    ''' <summary>
    ''' Each command gets its own InputGestureCollection; the third KeyGesture argument is the text
    ''' shown next to menu items. Some texts and names are literal, and others come from SPI_Msg
    ''' lookups. The letters in use are P, E, J, F, T, R and A, so a new command needs a different
    ''' key to avoid a clash.
    ''' </summary>
    Shared Sub New()
        Dim inputs As New InputGestureCollection
        inputs.Add(New KeyGesture(Key.P, ModifierKeys.Control, "Ctrl+P"))
        m_CmdStop = New RoutedUICommand("Stop Job...", "StopJob", GetType(MyCommands), inputs)

        Dim inputs2 As New InputGestureCollection
        inputs2.Add(New KeyGesture(Key.E, ModifierKeys.Control, "Ctrl+E"))
        m_CmdEntStatus = New RoutedUICommand(SPI_Msg(5573), SPI_Msg(5574), GetType(MyCommands), inputs2)
        Dim inputs3 As New InputGestureCollection
        inputs3.Add(New KeyGesture(Key.J, ModifierKeys.Control, "Ctrl+J"))
        m_CmdJobLog = New RoutedUICommand("Display Log Viewer", "ShowJobLog", GetType(MyCommands), inputs3)
        Dim inputsF As New InputGestureCollection
        inputsF.Add(New KeyGesture(Key.F, ModifierKeys.Control, "Ctrl+F"))
        m_CmdFreeze = New RoutedUICommand(SPI_Msg(5577), SPI_Msg(5578), GetType(MyCommands), inputsF)
        Dim inputsT As New InputGestureCollection
        inputsT.Add(New KeyGesture(Key.T, ModifierKeys.Control, "Ctrl+T"))
        m_CmdTrace = New RoutedUICommand(SPI_Msg(5579), SPI_Msg(5580), GetType(MyCommands), inputsT)
        Dim inputsR As New InputGestureCollection
        inputsR.Add(New KeyGesture(Key.R, ModifierKeys.Control, "Ctrl+R"))
        m_CmdForceScan = New RoutedUICommand(SPI_Msg(5581), SPI_Msg(5582), GetType(MyCommands), inputsR)
        Dim inputsA As New InputGestureCollection
        inputsA.Add(New KeyGesture(Key.A, ModifierKeys.Control, "Ctrl+A"))
        m_CmdAlerts = New RoutedUICommand("Show Alerts", "ShowAlerts", GetType(MyCommands), inputsA)
    End Sub

    ''' <summary>
    ''' Assigned only in Shared Sub New and exposed read-only through the properties above.
    ''' </summary>
    Private Shared m_CmdStop As RoutedUICommand
    Private Shared m_CmdEntStatus As RoutedUICommand
    Private Shared m_CmdJobLog As RoutedUICommand
    Private Shared m_CmdTrace As RoutedUICommand
    Private Shared m_CmdForceScan As RoutedUICommand
    Private Shared m_CmdFreeze As RoutedUICommand
    Private Shared m_CmdAlerts As RoutedUICommand

End Class
