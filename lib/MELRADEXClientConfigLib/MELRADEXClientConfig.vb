Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Threading
Imports DorleTra
Imports MELRADEXComServiceSetLib

''' <summary>
''' The endpoint's client side (SPIClientConfig in 024): its notices (balloon tips, shown on the
''' window's dispatcher whatever thread asks), the dialog in which the user picks the schedulers,
''' and the icon its windows show (the endpoint's state icon).
''' </summary>
Public Class MELRADEXClientConfig
    Implements IDisposable

    Private ReadOnly m_clsMELRADEX As MELRADEXCommon
    Private ReadOnly m_ServiceSet As ComServiceSet
    Private ReadOnly m_Dispatcher As Dispatcher
    Private ReadOnly m_Tips As New List(Of BalloonTip)
    Private m_ConnectionsWindow As Window

    ''' <summary>The icon of the client's windows.</summary>
    Public Property ClientAppIcon As ImageSource

    Public Sub New(clsMELRADEX As MELRADEXCommon, ServiceSet As ComServiceSet, Dispatcher As Dispatcher, ClientAppIcon As ImageSource)
        m_clsMELRADEX = clsMELRADEX
        m_ServiceSet = ServiceSet
        m_Dispatcher = Dispatcher
        Me.ClientAppIcon = ClientAppIcon
    End Sub

    ''' <summary>
    ''' Shows a notice for Seconds seconds. A TipType other than General replaces the notice of the
    ''' same type and TipKey that still shows.
    ''' </summary>
    Public Sub DisplayBalloonTip(Message As String, Seconds As Integer, Title As String, TipIcon As Forms.ToolTipIcon,
                                 Optional TipType As BalloonTip.TipTypes = BalloonTip.TipTypes.General, Optional TipKey As String = "")
        If m_clsMELRADEX.cMELRADEXLog.LogIsActive Then m_clsMELRADEX.cMELRADEXLog.InsertMsg(String.Format("BalloonTip {0}: {1}", Title, Message), True, True)
        m_Dispatcher.BeginInvoke(Sub()
                                     If TipType <> BalloonTip.TipTypes.General Then
                                         For Each Shown In m_Tips.Where(Function(t) t.TipType = TipType AndAlso t.TipKey = If(TipKey, "")).ToList
                                             Shown.Close()
                                         Next
                                     End If
                                     Dim Tip As New BalloonTip(TipType, TipKey, Title, Message, TipIcon, Seconds)
                                     If ClientAppIcon IsNot Nothing Then Tip.Icon = ClientAppIcon
                                     AddHandler Tip.Closed, Sub() m_Tips.Remove(Tip)
                                     m_Tips.Add(Tip)
                                     Tip.Show()
                                 End Sub)
    End Sub

    ''' <summary>The dialog in which the user picks the schedulers (see ConnectionsWindow).</summary>
    Public Sub ConfigureConnections()
        m_ConnectionsWindow = New ConnectionsWindow(m_ServiceSet)
        If ClientAppIcon IsNot Nothing Then m_ConnectionsWindow.Icon = ClientAppIcon
        Try
            m_ConnectionsWindow.ShowDialog()
        Finally
            m_ConnectionsWindow = Nothing
        End Try
    End Sub

    ''' <summary>Gives the open windows of the client (and those it opens later) the icon.</summary>
    Public Sub SetFormsIcons(Icon As ImageSource)
        ClientAppIcon = Icon
        If Icon Is Nothing Then Return
        If m_ConnectionsWindow IsNot Nothing Then m_ConnectionsWindow.Icon = Icon
        For Each Tip In m_Tips
            Tip.Icon = Icon
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each Tip In m_Tips.ToList
            Tip.Close()
        Next
    End Sub
End Class
