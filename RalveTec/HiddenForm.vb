' Listens to operating system power and session notifications and re-raises selected ones as this
' form's own events. The SystemEvents subscriptions are added when the form loads and removed when
' it closes. Each handler switches the tracing task id to the one saved on the shared ServiceBus
' instance. On resume and suspend it also stamps a time on that instance, and in Finally it
' restores the caller's task id.
Option Strict Off
Option Explicit On

Imports Microsoft.Win32

Public Class HiddenForm

    Private Const ModuleName As String = "HiddenForm"

    Public Event HiddenSessionEnding(ByVal e As Microsoft.Win32.SessionEndingEventArgs)
    Public Event HiddenPowerModeChanged(ByVal e As Microsoft.Win32.PowerModeChangedEventArgs)

    ''' <summary>
    ''' SystemEvents events are static, so unhooking here stops them from holding delegates that
    ''' keep this form alive and keep calling it after close.
    ''' </summary>
    Private Sub HiddenForm_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        Dim lCallId As Integer
        ' The caller's task id is captured before the Try so that Finally can put it back even if
        ' switching or pushing fails.
        Dim WasTaskId As String = cMELRADEX.LogTaskId

        Try
            cMELRADEX.LogTaskId = ServiceBus.cServiceBus.ServiceLogTaskId
            lCallId = cMELRADEX.MELRADEX_RoutinePush("HiddenForm.HiddenForm_FormClosing", -2)

            RemoveHandler Microsoft.Win32.SystemEvents.PowerModeChanged, AddressOf PowerModeChangedEventHandler
            RemoveHandler Microsoft.Win32.SystemEvents.SessionEnding, AddressOf SessionEndingEventHandler

        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex, "", "")

        Finally
            cMELRADEX.MELRADEX_RoutinePop(lCallId)
            cMELRADEX.LogTaskId = WasTaskId
        End Try
    End Sub

    ''' <summary>
    ''' Unlike the other handlers, Load does not switch the task id, so its trace entry is logged
    ''' under whatever task id is current.
    ''' </summary>
    Private Sub HiddenForm_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim lCallId As Integer

        Try
            lCallId = cMELRADEX.MELRADEX_RoutinePush("HiddenForm.HiddenForm_Load", -2)

            AddHandler Microsoft.Win32.SystemEvents.PowerModeChanged, AddressOf PowerModeChangedEventHandler
            AddHandler Microsoft.Win32.SystemEvents.SessionEnding, AddressOf SessionEndingEventHandler

        Catch ex As Exception
            'Signal Error, and then Handle it.
            MELRADEX_AssertNotify(ex, "", "")

        Finally
            cMELRADEX.MELRADEX_RoutinePop(lCallId)
        End Try
    End Sub

    ''' <summary>
    ''' Only Resume and Suspend are acted on; any other mode falls through the Select with no
    ''' timestamp and no event. Each UTC timestamp is written before the event is raised, so
    ''' subscribers already see the updated LastWakeTime or LastSleepTime.
    ''' </summary>
    Private Sub PowerModeChangedEventHandler(ByVal sender As Object, ByVal e As PowerModeChangedEventArgs)
        Dim lCallId As Integer
        Dim WasTaskId As String = cMELRADEX.LogTaskId

        Try
            cMELRADEX.LogTaskId = ServiceBus.cServiceBus.ServiceLogTaskId
            ' The numeric mode is appended to the routine name so the trace shows which transition
            ' arrived.
            lCallId = cMELRADEX.MELRADEX_RoutinePush("HiddenForm.PowerModeChangedEventHandler " & _
                                           "Mode=" & CInt(e.Mode), -2)

            Select Case e.Mode
                Case PowerModes.Resume
                    ServiceBus.cServiceBus.LastWakeTime = Date.UtcNow
                    RaiseEvent HiddenPowerModeChanged(e)

                Case PowerModes.Suspend
                    ServiceBus.cServiceBus.LastSleepTime = Date.UtcNow
                    RaiseEvent HiddenPowerModeChanged(e)

            End Select

        Catch ex As Exception
            'Signal Error, and then handle it
            MELRADEX_AssertErrAttach(ex, "", "")

        Finally
            cMELRADEX.MELRADEX_RoutinePop(lCallId)
            cMELRADEX.LogTaskId = WasTaskId
        End Try
    End Sub

    ''' <summary>
    ''' Only a system shutdown is forwarded, and a logoff reason passes the Select silently. The
    ''' args object is passed on unchanged, so a subscriber can set its Cancel flag.
    ''' </summary>
    Private Sub SessionEndingEventHandler(ByVal sender As Object, ByVal e As SessionEndingEventArgs)
        Dim lCallId As Integer
        Dim WasTaskId As String = cMELRADEX.LogTaskId

        Try
            cMELRADEX.LogTaskId = ServiceBus.cServiceBus.ServiceLogTaskId
            lCallId = cMELRADEX.MELRADEX_RoutinePush("HiddenForm.SessionEndingEventHandler " & _
                                           "Reason=" & CInt(e.Reason), -2)

            Select Case e.Reason
                Case SessionEndReasons.SystemShutdown
                    RaiseEvent HiddenSessionEnding(e)

            End Select

        Catch ex As Exception
            'Signal error...
            MELRADEX_AssertErrAttach(ex, "", "")

        Finally
            cMELRADEX.MELRADEX_RoutinePop(lCallId)
            cMELRADEX.LogTaskId = WasTaskId
        End Try
    End Sub

End Class
