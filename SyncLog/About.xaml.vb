Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Navigation
Imports DorleTra
Imports GalbeTec

Partial Public Class About

    Public Sub DisplayAbout(ByRef ProdName As String, ByRef ProdDesc As String, ByRef CopyrightYears As String, ByRef Version As String, ByRef CustName As String, ByRef OrgId As String, ByRef Expiration As String)
        Try
            MainGroup.Header = ProdName
            ' Replace edits the XAML template text in place, so a second call on the same instance
            ' finds no %Ver% left to substitute.
            txtVersion.Text = Replace(txtVersion.Text, "%Ver%", Version)
            txtDescription.Text = ProdDesc
            txtCopyright.Text = Replace(txtCopyright.Text, "%Years%", CopyrightYears)
            txtCustName.Text = CustName
            ' An empty OrgId clears the line rather than leaving the raw %OrgId% template visible.
            If Len(OrgId) > 0 Then
                txtOrgId.Text = Replace(txtOrgId.Text, "%OrgId%", OrgId)
            Else
                txtOrgId.Text = String.Empty
            End If
            txtExpiration.Text = Expiration
            ' The license group hides only when both customer name and expiration are empty;
            ' either one alone keeps it shown.
            If Len(txtCustName.Text) = 0 AndAlso Len(txtExpiration.Text) = 0 Then
                GroupLicense.Visibility = System.Windows.Visibility.Collapsed
            End If

            Dim ContactPath = "Support@vendor.example"
            ' Clearing first drops any design-time text so only the address shows.
            hlSupport.Inlines.Clear()
            hlSupport.Inlines.Add(ContactPath)
            If String.IsNullOrEmpty(ContactPath) Then txtSupport.Visibility = Visibility.Collapsed

            ContactPath = "Sales@vendor.example"
            hlSales.Inlines.Clear()
            hlSales.Inlines.Add(ContactPath)
            If String.IsNullOrEmpty(ContactPath) Then txtSales.Visibility = Visibility.Collapsed

            ContactPath = "www.vendor.example"
            hlWebsite.Inlines.Clear()
            hlWebsite.Inlines.Add(ContactPath)
            If String.IsNullOrEmpty(ContactPath) Then txtSales.Visibility = Visibility.Collapsed

            txtPhone.Text = "+1-555-010-0100"

            Me.ShowDialog()
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Nothing, "", "")
        End Try
    End Sub

    Private Sub ContactNavigation_Requested(sender As Object, e As RequestNavigateEventArgs)
        If e.Uri IsNot Nothing Then
            ' send email. although the scheme is mailto, the Uri class cannot recognize this as an absolute uri.
            '  therefore uri.ToString() is the only valid string to pass into Process.Start(
            System.Diagnostics.Process.Start(e.Uri.ToString())
        End If
    End Sub

    Public Sub New(clsspi As SPICommon)
        Me.InitializeComponent()
        ' Binding to itself lets XAML bindings resolve against this window's own members.
        Me.DataContext = Me
    End Sub

    Private Sub About_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        g_WPFThemes.SetWindowToTheme(Me)
        GalbeTec.WPFScreen.FitOntoScreen(Me)
    End Sub

End Class
