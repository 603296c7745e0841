' Runs a modal WPF dialog that imports a license file: the user picks a file, a background worker
' checks that the license covers the running product, copies the current "PL" and "TL" license
' rows into rows whose serials end in "-1", and then passes the license text to
' SyncLicense.GetLicenses. DisplayLicenseImport is the entry point. It stores the SyncLicense
' object before ShowDialog and returns m_LicMsgs through its ByRef argument after the dialog
' closes. ImportLicense_Click validates the path and starts the worker. DoWork does the reading,
' checking and database work and reports success in e.Result. RunWorkerCompleted closes the dialog
' on success or returns focus to the path box.
Imports System.ComponentModel
Imports System.Windows
Imports DorleTra.MELRADEXCommon
Imports PelneVex.MELRADEXCommonEnum
Imports SyncLicenseLib.SyncLicense

Public Class ImportLicenseForm
    ''' <summary>
    ''' Prefix for the routine names pushed onto the trace stack.
    ''' </summary>
    Const ModuleName = "ImportLicenseForm"
    ''' <summary>
    ''' Messages gathered by the worker. Any non-empty value before the database step stops the
    ''' import, and the final value is handed back to the caller.
    ''' </summary>
    Private m_LicMsgs As String
    Private m_cSyncLicense As SyncLicense
    ''' <summary>
    ''' WithEvents lets the Handles clauses below bind to whichever worker instance is currently
    ''' assigned, including the new one created on each import click.
    ''' </summary>
    Private WithEvents m_ImportBackgroundTask As BackgroundWorker

    ''' <summary>
    ''' ShowDialog blocks until DialogResult is set, so LicMsgs is read only after the import
    ''' finishes or the dialog is cancelled. m_cSyncLicense must be set first because the worker
    ''' uses it.
    ''' </summary>
    Public Sub DisplayLicenseImport(ParentForm As Window, clsSyncLicense As SyncLicense, ByRef LicMsgs As String)
        m_cSyncLicense = clsSyncLicense
        Owner = ParentForm
        ShowDialog()
        LicMsgs = m_LicMsgs
    End Sub

    Private Sub Cancel_Click(sender As Object, e As RoutedEventArgs)
        ' Setting DialogResult on a modal window closes it, which lets ShowDialog in
        ' DisplayLicenseImport return.
        DialogResult = False
    End Sub

    Private Sub Browse_Click(sender As Object, e As RoutedEventArgs)
        Try
            Dim Dialog As New Microsoft.Win32.OpenFileDialog
            'do the windows dialog
            Dialog.Title = MELRADEX_Msg(4161)
            ' The trimmed text seeds the dialog's folder and file name only when something other
            ' than blanks was typed.
            txtPath.Text = Trim(txtPath.Text)
            If Len(txtPath.Text) > 0 Then
                Dialog.InitialDirectory = cMELRADEX.MELRADEX_GetDirFromPath(txtPath.Text)
                Dialog.FileName = cMELRADEX.MELRADEX_GetFileFromPath(txtPath.Text)
            End If
            Dialog.DefaultExt = ".lic"
            Dialog.Filter = "License Files (*.lic)|*.lic|All Files (*.*)|*.*"
            Dialog.FilterIndex = 0
            Dialog.CheckFileExists = True
            Dialog.CheckPathExists = True
            ' ShowDialog returns a nullable Boolean, so a cancelled dialog leaves the current path
            ' untouched.
            If Dialog.ShowDialog(Me) = True Then
                txtPath.Text = Dialog.FileName
            End If
            Dialog = Nothing
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me)
        End Try
    End Sub

    Private Sub ImportLicense_Click(sender As Object, e As RoutedEventArgs)
        Const RoutineName As String = ModuleName & ".ImportLicense_Click"
        Dim iStackPointer As Integer

        Try
            ' The returned pointer is popped in Finally, so every exit path pops it, including the
            ' early validation returns.
            iStackPointer = cMELRADEX.MELRADEX_RoutinePush(RoutineName, TraceLevel.Verbose)
            ' A path made only of blanks passes this length check but then fails File.Exists
            ' below.
            If Len(txtPath.Text) = 0 Then
                g_WPFThemes.DisplayAlert(MELRADEX_Msg(4162), Me)
                txtPath.Focus()
                Return

            ElseIf Not IO.File.Exists(txtPath.Text) Then
                g_WPFThemes.DisplayAlert(MELRADEX_Msg(4163), Me)
                txtPath.SelectAll()
                txtPath.Focus()
                Return
            End If

            ' The indicator stays on until RunWorkerCompleted clears it, whatever the outcome.
            BusyIndicator.IsBusy = True
            m_ImportBackgroundTask = New BackgroundWorker
            ' The trimmed path arrives in DoWork as e.Argument.
            m_ImportBackgroundTask.RunWorkerAsync(Trim(txtPath.Text))
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me)
        Finally
            cMELRADEX.MELRADEX_RoutinePop(iStackPointer)
        End Try
    End Sub

    Private Sub ImportBackgroundTask_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles m_ImportBackgroundTask.DoWork
        Dim LicenseFileName As String = e.Argument

        Try
            Dim strLicense As String
            Dim drSystem, dr As SyncDBLib.DBTables.LicensesRow

            ' Cleared so that messages from an earlier attempt cannot block this one.
            m_LicMsgs = ""
            strLicense = IO.File.ReadAllText(LicenseFileName)
            ' The license must be XML text starting with "<?". If the default read does not match,
            ' the file is read again as UTF-16 little-endian. For example, a UTF-16 file without a
            ' byte order mark first decodes with interleaved nulls, fails this check, and then
            ' passes on the second read.
            If Not strLicense.StartsWith("<?") Then
                strLicense = IO.File.ReadAllText(LicenseFileName, System.Text.UnicodeEncoding.Unicode)
            End If
            If Not strLicense.StartsWith("<?") Then
                g_WPFThemes.DisplayAlert(MELRADEX_Msg(4171), Me)
                e.Result = False
                Return
            End If

            'Make sure that license matches our product id
            Try
                Dim cLicense As New MELRADEXLicenseLib4.MELRADEXLicense(cMELRADEX)
                cLicense.LoadLicenseString(strLicense)
                ' Further checks run only when the license grants zero servers and zero
                ' workstations for the current product id. Any count above zero accepts it as is.
                If cLicense.LicenseSummary(cMELRADEX.MELRADEX_ProductId).Servers = 0 AndAlso cLicense.LicenseSummary(cMELRADEX.MELRADEX_ProductId).Workstations = 0 Then
                    ' For these four categories, a license without base-product counts is still
                    ' accepted if the eight plus-module counts add up to at least one. For
                    ' example, 0+0+0+0+1+0+0+0 = 1 passes.
                    If cMELRADEX.ProductCategory = ProductCategories.ServeredPlus OrElse cMELRADEX.ProductCategory = ProductCategories.ServeredNetworkPlus OrElse
                        cMELRADEX.ProductCategory = ProductCategories.ServeredLocalPlus OrElse cMELRADEX.ProductCategory = ProductCategories.CloudPlus Then
                        'Ensure the license has a valid ProductID and at least one of the plus modules
                        Dim iTotal = cLicense.LicenseSummary(ProductIds.ADMCEnhacedExtenderQB).Servers + cLicense.LicenseSummary(ProductIds.ADMCEnhacedExtenderQB).Workstations +
                            cLicense.LicenseSummary(ProductIds.DistributionEnhacedExtenderQB).Servers + cLicense.LicenseSummary(ProductIds.DistributionEnhacedExtenderQB).Workstations +
                            cLicense.LicenseSummary(ProductIds.FileSysEnhacedExtenderQB).Servers + cLicense.LicenseSummary(ProductIds.FileSysEnhacedExtenderQB).Workstations +
                            cLicense.LicenseSummary(ProductIds.ProdIntelEnhacedExtenderQB).Servers + cLicense.LicenseSummary(ProductIds.ProdIntelEnhacedExtenderQB).Workstations
                        ' The message names the current product, adds the license's primary
                        ' product when one is set, and ends after a blank line.
                        If iTotal = 0 Then
                            m_LicMsgs = String.Format(MELRADEX_Msg(6441), cMELRADEX.MELRADEX_ProductNameAndVersionFromId(cMELRADEX.MELRADEX_ProductId))
                            If cLicense.PrimaryProductId <> ProductIds.NoSet Then m_LicMsgs &= String.Format(MELRADEX_Msg(6442), cMELRADEX.MELRADEX_ProductNameAndVersionFromId(cLicense.PrimaryProductId))
                            m_LicMsgs &= vbCrLf & vbCrLf & MELRADEX_Msg(6443)
                        End If
                    Else
                        m_LicMsgs = String.Format(MELRADEX_Msg(6441), cMELRADEX.MELRADEX_ProductNameAndVersionFromId(cMELRADEX.MELRADEX_ProductId))
                        If cLicense.PrimaryProductId <> ProductIds.NoSet Then m_LicMsgs &= String.Format(MELRADEX_Msg(6442), cMELRADEX.MELRADEX_ProductNameAndVersionFromId(cLicense.PrimaryProductId))
                        m_LicMsgs &= vbCrLf & vbCrLf & MELRADEX_Msg(6443)
                    End If
                End If
            Catch ex As Exception
                ' A failure to load or summarise the license becomes a message, so it stops the
                ' import below instead of reaching the outer Catch.
                m_LicMsgs = MELRADEX_Msg(6444) & vbCrLf & DorleTra.MELRADEXException.MELRADEX_ExceptionMessage(ex)
            End Try
            ' Stops before any database change. A False result keeps the dialog open.
            If Len(m_LicMsgs) > 0 Then
                g_WPFThemes.DisplayAlert(m_LicMsgs)
                e.Result = False
                Return
            End If

            ' Reloads the Licenses table so that the FindBySerial lookups see current rows. Edits
            ' are written back by DataAdapterUpdate further down.
            cSyncDBAccess.DataAdapterFill(cSyncDBAccess.Tables.Licenses)
            ' The "PL" row is copied into "PL-1", which is created with serial "PL" & "-1" if
            ' missing and overwritten in place otherwise. The copy reads fields from the "PL" row,
            ' so that row must exist.
            drSystem = cSyncDBAccess.Tables.Licenses.FindBySerial("PL")
            dr = cSyncDBAccess.Tables.Licenses.FindBySerial("PL-1")
            If dr Is Nothing Then
                dr = cSyncDBAccess.Tables.Licenses.NewLicensesRow
                dr.Flags = drSystem.Flags
                dr.AlterDate = DateTime.UtcNow
                dr.AlterUser = Environment.UserDomainName & "\" & Environment.UserName
                dr.License = drSystem.License
                dr.Serial = drSystem.Serial & "-1"
                cSyncDBAccess.Tables.Licenses.AddLicensesRow(dr)
            Else
                dr.Flags = drSystem.Flags
                dr.AlterDate = DateTime.UtcNow
                dr.AlterUser = Environment.UserDomainName & "\" & Environment.UserName
                dr.License = drSystem.License
            End If

            ' The same copy is made from "TL" into "TL-1".
            drSystem = cSyncDBAccess.Tables.Licenses.FindBySerial("TL")
            dr = cSyncDBAccess.Tables.Licenses.FindBySerial("TL-1")
            If dr Is Nothing Then
                dr = cSyncDBAccess.Tables.Licenses.NewLicensesRow
                dr.Flags = drSystem.Flags
                dr.AlterDate = DateTime.UtcNow
                dr.AlterUser = Environment.UserDomainName & "\" & Environment.UserName
                dr.License = drSystem.License
                dr.Serial = drSystem.Serial & "-1"
                cSyncDBAccess.Tables.Licenses.AddLicensesRow(dr)
            Else
                dr.Flags = drSystem.Flags
                dr.AlterDate = DateTime.UtcNow
                dr.AlterUser = Environment.UserDomainName & "\" & Environment.UserName
                dr.License = drSystem.License
            End If
            ' Both rows are saved in one update after both edits.
            cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.Licenses)

            Dim bLoadSystem As Int32
            With cSyncDBAccess
                ' GetLicenses receives the connection settings and the license text and writes any
                ' messages into m_LicMsgs.
                m_cSyncLicense.GetLicenses(False, False, .cADONet.JetPath, .cADONet.SQLServerName,
                    .cADONet.SQLFailoverPartner, .cADONet.SQLDBName, .cADONet.Register1, .cADONet.Register2, bLoadSystem,
                    True, Nothing, strLicense, m_LicMsgs)
            End With

            'Note: Check for errors at the caller after the task is completed
            If String.IsNullOrEmpty(m_LicMsgs) Then
                ' Both branches report True, so messages from GetLicenses are shown but do not
                ' keep the dialog open. They still reach the caller through m_LicMsgs.
                g_WPFThemes.DisplayAlert(MELRADEX_Msg(4164), Me)
                e.Result = True
            Else
                g_WPFThemes.DisplayAlert(String.Format(MELRADEX_Msg(5350), m_LicMsgs), Me)
                e.Result = True
            End If
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)
            ' False keeps the dialog open for another attempt.
            e.Result = False
        End Try
    End Sub

    Private Sub ImportBackgroundTask_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles m_ImportBackgroundTask.RunWorkerCompleted
        ' Cleared first so the form becomes usable on every outcome.
        BusyIndicator.IsBusy = False

        'First check for error by the framework
        If e.Error IsNot Nothing Then
            ' Reading e.Result when e.Error is set throws, so this check must come first. An
            ' exception escaping DoWork closes the dialog as failed.
            DialogResult = False
            Return
        End If

        'Check result from importing
        If e.Result Then
            DialogResult = True
            ' After a successful import, the local service's status is requested with the
            ' GetLicense flag.
            ServiceSet.LocalServiceItem.StatusGetServiceStatus(MELRADEXFileIOShared.StatusServiceStatus.Status_Flags.GetLicense)
        Else
            ' On failure the path is selected so the user can type over it.
            txtPath.SelectAll()
            txtPath.Focus()
        End If
    End Sub

    Private Sub ImportLicenseForm_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded
        g_WPFThemes.SetWindowToTheme(Me)
        g_WPFThemes.SetPanelToTheme(panelPage)
    End Sub

    Private Sub CmdHelp_Executed(sender As Object, e As Input.ExecutedRoutedEventArgs)
        cSyncCommon.DisplayHelpTopic("305")
    End Sub

    Private Sub ImportLicenseForm_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles Me.SizeChanged
        ' Keeps the window on screen as its size changes.
        GalbeTec.WPFScreen.FitOntoScreen(Me, e)
    End Sub

End Class
