Imports DorleTra

''' <summary>The alerts window of the schedules (runs) a program lists: one row each, over the watermark.</summary>
Public Class AlertsWindow
    Private ReadOnly m_Manager As AlertsManager

    Public Sub New(Icon As ImageSource, Manager As AlertsManager)
        InitializeComponent()
        m_Manager = Manager
        Me.Icon = Icon
        imgWatermark.Source = Manager.Watermark
        Manager.Theme.SetWindowToTheme(Me)
    End Sub

    ''' <summary>
    ''' Shows the window for a schedule on a server (ScheduleId, or the rule set RuleSetId) with the
    ''' runs listed in Schedules.
    ''' </summary>
    Public Sub DisplayWindow(ServerName As String, ScheduleId As Integer, RuleSetId As Guid, Schedules As List(Of ScheduleListItem))
        Dim RoutineId As Integer = m_Manager.Common.MELRADEX_RoutinePush("AlertsWindow.DisplayWindow")
        Try
            Me.Title = String.Format("Alerts: {0} ({1})", ServerName, If(RuleSetId = Guid.Empty, CStr(ScheduleId), RuleSetId.ToString))
            listSchedules.ItemsSource = Schedules
            Me.Show()
        Catch ex As Exception
            m_Manager.Theme.DebugNotify(ex, Me)
        Finally
            m_Manager.Common.MELRADEX_RoutinePop(RoutineId)
        End Try
    End Sub
End Class
