Imports DorleTra
Imports MELRADEXComServiceSetLib

''' <summary>
''' What the alerts windows of a program share: its common instance, the set of agents it reaches,
''' the user's groups (for the permissions of its requests), the watermark image and the theme.
''' </summary>
Public Class AlertsManager
    Public ReadOnly Property Common As MELRADEXCommon
    Public ReadOnly Property ServiceSet As ComServiceSet
    Public ReadOnly Property UserGroups As String
    Public ReadOnly Property Watermark As ImageSource
    Public ReadOnly Property Theme As GalbeTec.WPFTheme

    Public Sub New(Common As MELRADEXCommon, ServiceSet As ComServiceSet, UserGroups As String, Watermark As ImageSource, Theme As GalbeTec.WPFTheme)
        Me.Common = Common
        Me.ServiceSet = ServiceSet
        Me.UserGroups = UserGroups
        Me.Watermark = Watermark
        Me.Theme = Theme
    End Sub
End Class
