' Creates an invisible form that receives system power and session notifications and republishes
' them as this object's own events. The constructor stores the latest instance in a shared
' property. The form's handlers read that property for the saved task id and to record sleep and
' wake times.
Option Strict Off
Option Explicit On

Imports Microsoft.Win32
Imports RalveTec.ServiceBus

Public Class ServiceBus
    Private Const ModuleName As String = "ServiceBus"

    Public Event SessionEnding(ByVal e As Microsoft.Win32.SessionEndingEventArgs)
    Public Event PowerModeChanged(ByVal e As Microsoft.Win32.PowerModeChangedEventArgs)

    Public Shared DefaultBufferedLinesMax As Integer = 30

    ''' <summary>
    ''' These stay at their initializer value until the hidden form sees the first suspend or
    ''' resume, and are then set in UTC.
    ''' </summary>
    Public LastSleepTime As Date = #1/1/1900#
    Public LastWakeTime As Date = #1/1/1900#

    ''' <summary>
    ''' This keeps the caller's task id from construction so that event handlers running later log
    ''' under it.
    ''' </summary>
    Public Property ServiceLogTaskId As String  'saved from constructor

    Private WithEvents m_Hidden As HiddenForm

    ''' <summary>
    ''' Each construction overwrites this field, so cServiceBus returns the most recently built
    ''' instance.
    ''' </summary>
    Shared Private _cServiceBus As ServiceBus
    Public Shared ReadOnly Property cServiceBus() As ServiceBus
        Get
            Return (_cServiceBus)
        End Get
    End Property

    Sub New(ByVal clsMELRADEX As DorleTra.MELRADEXCommon)
        cMELRADEX = clsMELRADEX
        Dim lCallId As Integer
        Try
            ServiceLogTaskId = cMELRADEX.LogTaskId
            lCallId = cMELRADEX.MELRADEX_RoutinePush("ServiceBus.New", -2)

            cMELRADEX.TraceDLLVersion()

            ' The instance is published before the form is built so that the form's handlers can
            ' reach it.
            _cServiceBus = Me
            m_Hidden = New HiddenForm
            ' Zero opacity and no taskbar button keep the form unseen; it only hosts the
            ' SystemEvents subscriptions.
            m_Hidden.Opacity = 0
            m_Hidden.ShowInTaskbar = False
            m_Hidden.Hide()

        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex, "", "")
            Throw

        Finally
            cMELRADEX.MELRADEX_RoutinePop(lCallId)
        End Try
    End Sub

    ''' <summary>
    ''' These relay handlers are wired through WithEvents on m_Hidden and pass the original args to
    ''' this object's subscribers.
    ''' </summary>
    Private Sub m_Hidden_HiddenPowerModeChanged(ByVal e As Microsoft.Win32.PowerModeChangedEventArgs) Handles m_Hidden.HiddenPowerModeChanged
        RaiseEvent PowerModeChanged(e)
    End Sub

    Private Sub m_Hidden_HiddenSessionEnding(ByVal e As Microsoft.Win32.SessionEndingEventArgs) Handles m_Hidden.HiddenSessionEnding
        RaiseEvent SessionEnding(e)
    End Sub

End Class
