' Shows a modal dialog that lists the machine activations reported by the license object for each
' product that allows activation. The user ticks rows to activate or deactivate, and the form then
' either activates them online on a background worker or hands off to an offline export dialog.
' DisplayActivations stores the SyncLicense, builds m_ServersList through FillServersList and only
' then shows the window; its Loaded handler binds the grid to that list and restores the saved
' display filters. Activate_Click and ExportActivation_Click both call PrepareActivationExport
' first, which turns the ticked rows into Add/Delete server-key flags on the shared license
' summaries and saves them. The worker's completion handler totals the results per product, asks
' the local service to refresh licenses and reports the counts.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Resources
Imports System.Text
Imports System.Windows
Imports System.Windows.Input

Imports Telerik.Windows.Controls
Imports Telerik.Windows.Controls.GridView
Imports DorleTra
Imports DorleTra.MELRADEXCommon
Imports SPILicenseLib4
Imports SPILicenseLib4.SPILicense
Imports GalbeTec
Imports SyncDBLib
Imports SyncLicenseLib.SyncLicense

Public Class ActivateServerForm

    ''' <summary>
    ''' License object handed in by DisplayActivations. Every other method reads or changes its
    ''' summaries, so DisplayActivations must run before anything else on this form uses it.
    ''' </summary>
    Dim m_cSyncLicense As SyncLicense
    Const ModuleName As String = "ActivateServerForm"

    ''' <summary>
    ''' Grid rows, one per active machine per product. FillServersList fills it once, and Loaded
    ''' binds it as the grid's DataContext. PrepareActivationExport reads the user's activation and
    ''' deactivation ticks back from these same items.
    ''' </summary>
    Dim m_ServersList As New ObservableCollection(Of ServerActivationItem)

    ''' <summary>
    ''' Declared WithEvents so that assigning a new worker in Activate_Click wires it to the DoWork
    ''' and RunWorkerCompleted handlers through their Handles clauses.
    ''' </summary>
    Dim WithEvents m_ActivateInBackground As BackgroundWorker

    Public Sub DisplayActivations(ParentForm As Windows.Window, clsSyncLicense As SyncLicense)
        Const RoutineName As String = "DisplayActivations"

        Dim RoutineId As Integer

        Try
            RoutineId = cSPI.SPI_RoutinePush(ModuleName & "." & RoutineName, -2)

            'Save reference for drop down lists
            m_cSyncLicense = clsSyncLicense

            ' The list is filled before ShowDialog so that the Loaded handler binds a complete
            ' list. FillServersList catches its own errors, so the dialog still opens with
            ' whatever rows were added before a failure.
            FillServersList()

            Me.Owner = ParentForm
            ' ShowDialog blocks until the window closes, for example when a handler sets
            ' DialogResult. Only after that does the Finally block pop the routine.
            Me.ShowDialog()

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me, "", "")
        Finally
            ' The id returned by the push is popped in Finally, so it is released even when the
            ' body throws.
            cSPI.SPI_RoutinePop(RoutineId)
        End Try

    End Sub

    Private Sub FillServersList()
        Const RoutineName As String = "FillServersList"

        Dim RoutineId = cSPI.SPI_RoutinePush(ModuleName & "." & RoutineName, -2)

        Try

            Dim server As ServerActivationItem
            Dim intTotalLicensed As Integer = 0
            Dim intTotalUnlicensed As Integer = 0
            Dim intTotalDaysExpired As Integer = 0
            Dim intTotalBytesExceeded As Integer = 0

            ' The two counters are handed to SaveLicenseChanges before any row is read. Whatever
            ' values they hold afterwards feed the summary text at the end, together with the
            ' unlicensed increments made in the loop below.
            m_cSyncLicense.SaveLicenseChanges(intTotalLicensed, intTotalUnlicensed, True, False)

            Dim lstProducts = m_cSyncLicense.cSPILicense.ProductsAllowingActivation

            For Each eProductId As ProductIds In lstProducts
                Dim LicenseSummary = m_cSyncLicense.cSPILicense.LicenseSummary(eProductId)

                If LicenseSummary.ActiveMachines IsNot Nothing Then
                    ' Each key/value pair of ActiveMachines becomes one row. The key is kept on
                    ' the row so PrepareActivationExport can find the same machine again through
                    ' LicenseSummary(ProductId).ActiveMachines(Key).
                    For Each activemachine As KeyValuePair(Of String, SPI_ActiveMachine) In LicenseSummary.ActiveMachines
                        server = New ServerActivationItem(m_cSyncLicense)
                        Dim strStatus As New StringBuilder(256)

                        With activemachine.Value
                            ' The first matching case picks the status text: licensed or
                            ' unlicensed primary, approval pending, temporary license (delete
                            ' pending or active), delete pending, otherwise active. Of these
                            ' cases, only the unlicensed-primary one adds to intTotalUnlicensed.
                            If .FromPrimaryLicense Then
                                If .IsLicensed Then
                                    strStatus.Append(SPI_Msg(SPI_Msg_IDs.ks_PrimaryLicense))
                                Else
                                    strStatus.Append(SPI_Msg(SPI_Msg_IDs.ksTRMsgUnlicensedPrimary))
                                    intTotalUnlicensed += 1
                                End If
                            ElseIf (.Flags And Activations_Flags.ActivationApprovalPending) <> Activations_Flags.NoFlags Then
                                strStatus.Append(SPI_Msg(SPI_Msg_IDs.ksTRMsgCannotActivateLicense))
                            ElseIf .FromTempLicense Then
                                If (.Flags And Activations_Flags.ActivationDeleteAuthorization) <> Activations_Flags.NoFlags Then
                                    strStatus.Append(SPI_Msg(SPI_Msg_IDs.ksTRMsgPendingPrimaryDeactivation))
                                Else
                                    strStatus.Append(SPI_Msg(SPI_Msg_IDs.ksTRMsgLicenseActive))
                                End If
                                ' A second status line is added only for a SUREMIG temporary
                                ' activation with no server count. The product summary must also
                                ' report workstations, and the row's computer name must differ
                                ' from the local machine's, compared ignoring case.
                                If eProductId = ProductIds.SUREMIG AndAlso .ServerCount = 0 AndAlso m_cSyncLicense.cSPILicense.LicenseSummary(eProductId).Workstations > 0 AndAlso Not activemachine.Value.ComputerName.Equals(MachineName.LocalMachine.ComputerName, StringComparison.InvariantCultureIgnoreCase) Then
                                    strStatus.Append(vbCrLf)
                                    strStatus.Append(SPI_Msg(SPI_Msg_IDs.ksTRMsgNotActivatedTempMigratePro))
                                End If
                            ElseIf (.Flags And Activations_Flags.ActivationDeleteAuthorization) Then
                                strStatus.Append(SPI_Msg(SPI_Msg_IDs.ksTRMsgPendingDeactivation))
                            Else
                                strStatus.Append(SPI_Msg(SPI_Msg_IDs.ksTRMsgLicenseActive))
                            End If

                            ' The expiry note and the byte-limit note never both appear. A
                            ' licensed machine gets the days-expired note when its expiration is
                            ' not 1/1/1900, is today or earlier, and its product has
                            ' TempActivationDays above zero; only otherwise is the byte limit
                            ' tested. For example, a temporary active row that expired yesterday
                            ' shows the active message, then ", ", then the days-expired message,
                            ' and intTotalDaysExpired rises by one.
                            If .IsLicensed AndAlso .Expiration <> #1/1/1900# AndAlso .Expiration <= Today AndAlso m_cSyncLicense.cSPILicense.LicenseSummary(eProductId).TempActivationDays > 0 Then
                                If strStatus.Length > 0 Then
                                    strStatus.Append(", ")
                                End If
                                strStatus.Append(SPI_Msg(SPI_Msg_IDs.ksTRMsgDaysExpired))
                                intTotalDaysExpired += 1
                            Else
                                ' A Limit1 of zero skips this check. With Limit1 1000 and
                                ' Limit1Current 1000 the limit counts as exceeded, because the
                                ' test is >=.
                                If .IsLicensed AndAlso .Limit1 > 0 AndAlso .Limit1Current >= .Limit1 Then
                                    If strStatus.Length > 0 Then
                                        strStatus.Append(", ")
                                    End If
                                    strStatus.Append(SPI_Msg(SPI_Msg_IDs.ksTRMsgBytesExceeded))
                                    intTotalBytesExceeded += 1
                                End If
                            End If

                            server.ProductId = eProductId
                            server.FromPrimaryLicense = .FromPrimaryLicense
                            server.ActivationFlags = .Flags

                            ' ServerCount wins over WorkstationCount when picking Type. A machine
                            ' with neither gets "Unknown Type".
                            If .ServerCount > 0 Then
                                server.Type = "Server"

                            ElseIf .WorkstationCount > 0 Then
                                server.Type = "Workstation"
                                ' For MIGPRO or SUREMIG workstations flagged OpLicenseNotAllowed,
                                ' the whole status built above is replaced by one message.
                                ' Counters already incremented above for this row stay counted.
                                If (eProductId = ProductIds.MIGPRO OrElse eProductId = ProductIds.SUREMIG) AndAlso (.Flags And Activations_Flags.OpLicenseNotAllowed) <> 0 Then
                                    strStatus.Clear()
                                    strStatus.Append(SPI_Msg(SPI_Msg_IDs.ksTRMsgCannotUseOpLicense))
                                End If
                            Else
                                server.Type = "Unknown Type"
                            End If

                            ' Only a licensed machine from the primary license counts as
                            ' activated. This value decides whether PrepareActivationExport reads
                            ' a tick as a deactivation or an activation, and the display filters
                            ' test it.
                            server.IsActivated = (.FromPrimaryLicense AndAlso .IsLicensed)
                            server.ComputerName = .ComputerName
                            server.Status = strStatus.ToString
                            server.Key = activemachine.Key


                            ' Days remaining is filled only for licensed machines whose expiration
                            ' is not 1/1/1900, on products with TempActivationDays above zero. The
                            ' machine must also have no workstation count, or the product no
                            ' servers. An expiration three days after Today gives 3 in the
                            ' days-until-expiration text.
                            If .IsLicensed AndAlso .Expiration <> #1/1/1900# AndAlso m_cSyncLicense.cSPILicense.LicenseSummary(eProductId).TempActivationDays > 0 Then
                                If .WorkstationCount = 0 OrElse m_cSyncLicense.cSPILicense.LicenseSummary(eProductId).Servers = 0 Then
                                    If .Expiration <= Today Then
                                        server.DaysRemaining = SPI_Msg(SPI_Msg_IDs.ksTRMsgAlreadyExpired)
                                    Else
                                        server.DaysRemaining = String.Format(SPI_Msg(SPI_Msg_IDs.ksTRMsgDaysUntilExpiration), (.Expiration - Today).TotalDays)
                                    End If
                                End If
                            End If

                            ' Any non-zero Limit1 fills BytesRemaining, whatever the days checks
                            ' above decided. For Limit1 5000 and Limit1Current 2000, the remaining
                            ' 3000 is formatted by MELRADEX_ByteCountToString.
                            If .IsLicensed AndAlso .Limit1 <> 0 Then
                                If .Limit1Current >= .Limit1 Then
                                    server.BytesRemaining = SPI_Msg(SPI_Msg_IDs.ksTRMsgBytesExceeded)
                                Else
                                    server.BytesRemaining = cSPI.MELRADEX_ByteCountToString(.Limit1 - .Limit1Current)
                                End If

                            End If
                        End With

                        If server IsNot Nothing Then
                            m_ServersList.Add(server)
                        End If

                    Next
                End If

            Next

            ' The summary text takes four values in order: licensed, unlicensed, days-expired and
            ' bytes-exceeded counts.
            txtActivateInfo.Text = String.Format(SPI_Msg(SPI_Msg_IDs.ksTRMsgOneLicenseAlreadyActivated), intTotalLicensed, intTotalUnlicensed, intTotalDaysExpired, intTotalBytesExceeded)

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me, "", "")
        Finally
            cSPI.SPI_RoutinePop(RoutineId)
        End Try

    End Sub

    Private Sub CmdHelp_Executed(sender As System.Object, e As System.Windows.Input.ExecutedRoutedEventArgs)
        cSyncCommon.DisplayHelpTopic("305")
    End Sub

    Private Sub SelectAll_Click(sender As Object, e As RoutedEventArgs)
        MarkAllRows(True)
    End Sub

    Private Sub ClearAll_Click(sender As Object, e As RoutedEventArgs)
        MarkAllRows(False)
    End Sub

    ''' <summary>
    ''' Shared by Select All and Clear All. Only rows whose AllowActivate is true change, so other
    ''' rows keep their current RequestActivation value.
    ''' </summary>
    Private Sub MarkAllRows(activate As Boolean)
        Const RoutineName As String = "ClearAll_Click"

        Try

            For Each server As ServerActivationItem In ServerGrid.Items
                If server.AllowActivate Then
                    server.RequestActivation = activate
                End If
            Next
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me, "", "")
        End Try
    End Sub

    Private Sub Activate_Click(sender As Object, e As RoutedEventArgs)
        Const RoutineName As String = "Activate_Click"

        Try

            ' The busy indicator stays on until the worker's completion handler clears it in its
            ' Finally block.
            txtActivateInfo.Text = SPI_Msg(SPI_Msg_IDs.ksWhoseLicenses)
            BusyIndicator.BusyContent = SPI_Msg(SPI_Msg_IDs.ksTRMsgActivatingWait)
            BusyIndicator.IsBusy = True

            ' The flags are staged and saved synchronously on the UI thread before the worker
            ' starts.
            PrepareActivationExport()

            ' A new worker is created for each click. The WithEvents assignment attaches both
            ' handlers before RunWorkerAsync is called.
            m_ActivateInBackground = New BackgroundWorker()

            m_ActivateInBackground.RunWorkerAsync()

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Turns the grid's ticks into server-key flags on the license summaries in two passes, first
    ''' clearing and then setting, and saves the result. It returns True only when the whole
    ''' sequence ran without an exception.
    ''' </summary>
    Private Function PrepareActivationExport() As Boolean
        Const RoutineName As String = "PrepareActivationExport"

        Dim boolPrepareActivation As Boolean = False
        Dim RoutineId As Integer

        Try
            RoutineId = cSPI.SPI_RoutinePush(ModuleName & "." & RoutineName, -2)

            ' First set all servers to denied activation  
            For Each LicenseSummary As KeyValuePair(Of ProductIds, SPI_LicenseSummary) In m_cSyncLicense.cSPILicense.LicenseSummaries

                ' Loop thru all servers and reset auth codes to else
                If LicenseSummary.Value.ActiveMachines IsNot Nothing Then
                    For Each activemachine As KeyValuePair(Of String, SPI_ActiveMachine) In LicenseSummary.Value.ActiveMachines

                        With activemachine.Value

                            ' Clear flags
                            If (.Flags And (Activations_Flags.ActivationAddServerKey Or Activations_Flags.ActivationDeleteServerKey)) Then
                                .Flags = .Flags And Not (Activations_Flags.ActivationAddServerKey Or Activations_Flags.ActivationDeleteServerKey)
                                LicenseSummary.Value.UpdatePending = True
                            End If
                        End With


                    Next
                End If

            Next

            Dim intNewActivations As Integer, intNewDeactivations As Integer

            ' The second pass walks the rows. An activated row with RequestDeactivation gets
            ' DeleteServerKey, and a non-activated row with RequestActivation gets AddServerKey. A
            ' tick that does not match the row's IsActivated state therefore sets nothing.
            For Each netserver As ServerActivationItem In m_ServersList
                With netServer
                    If .IsActivated AndAlso .RequestDeactivation Then
                        ' locate the LicenseSumary key of the item and try to get the product
                        With m_cSyncLicense.cSPILicense.LicenseSummary(.ProductId)

                            .UpdatePending = True

                            ' locate the ActiveMachine key of the server item and try to get the server
                            With .ActiveMachines(netServer.Key)

                                ' if we found it then set the flag to true
                                .FromTempLicense = True
                                .Flags = .Flags Or Activations_Flags.ActivationDeleteServerKey

                                ' For MIGPROSERVER and MIGPROWORKSTATION rows, the machine's
                                ' counts are forced to exactly one server or one workstation to
                                ' match the product. Machines of other products keep their counts.
                                If netServer.ProductId = ProductIds.MIGPROSERVER Then
                                    .ServerCount = 1
                                    .WorkstationCount = 0
                                ElseIf netServer.ProductId = ProductIds.MIGPROWORKSTATION Then
                                    .ServerCount = 0
                                    .WorkstationCount = 1
                                End If
                            End With

                        End With
                    End If

                    If Not .IsActivated AndAlso .RequestActivation Then
                        ' locate the LicenseSumary key of the item and try to get the product
                        With m_cSyncLicense.cSPILicense.LicenseSummary(.ProductId)

                            .UpdatePending = True

                            ' locate the ActiveMachine key of the server item and try to get the server
                            With .ActiveMachines(netServer.Key)

                                ' if we found it then set the flag to true
                                .FromTempLicense = True
                                .Flags = .Flags Or Activations_Flags.ActivationAddServerKey

                                If netServer.ProductId = ProductIds.MIGPROSERVER Then
                                    .ServerCount = 1
                                    .WorkstationCount = 0
                                ElseIf netServer.ProductId = ProductIds.MIGPROWORKSTATION Then
                                    .ServerCount = 0
                                    .WorkstationCount = 1
                                End If

                            End With

                        End With
                    End If
                End With
            Next

            ' A single save persists the flags set by both passes.
            m_cSyncLicense.SaveLicenseChanges(intNewActivations, intNewDeactivations, True, False)

            boolPrepareActivation = True

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Nothing, "", "")
        Finally
            cSPI.SPI_RoutinePop(RoutineId)
        End Try

        Return boolPrepareActivation
    End Function
    ''' <summary>
    ''' Runs on a worker thread. It activates from the license object's TempLicenseXML, saves again
    ''' on success, shows the outcome with ResultError appended, and sets e.Result for the
    ''' completion handler. When an exception is caught here, e.Result stays Nothing.
    ''' </summary>
    Private Sub ActivateInBackground_DoWork(sender As Object, e As DoWorkEventArgs) Handles m_ActivateInBackground.DoWork

        Const RoutineName As String = "ActivateInBackground_DoWork"

        Try
            Dim ResultError As String = ""

            If m_cSyncLicense.cSPILicense.ActivateLicenses(m_cSyncLicense.cSPILicense.TempLicenseXML, ResultError) Then
                Dim intNewActivations As Integer, intNewDeactivations As Integer

                m_cSyncLicense.SaveLicenseChanges(intNewActivations, intNewDeactivations, True, False)

                g_WPFThemes.DisplayAlert(SPI_Msg(SPI_Msg_IDs.ksTRMsgActivationSuccessful) & SPI_Msg(SPI_Msg_IDs.ksCheckLicensesAfterPower) & vbCrLf & ResultError, Me, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
                e.Result = True

            Else
                g_WPFThemes.DisplayAlert(SPI_Msg(SPI_Msg_IDs.ksTRMsgActivationFailed) & vbCrLf & ResultError, Me, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
                e.Result = False
            End If

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Nothing, "", "")
        End Try

    End Sub

    Private Sub m_ActivateInBackground_RunWorkerCompleted(sender As Object, e As RunWorkerCompletedEventArgs) Handles m_ActivateInBackground.RunWorkerCompleted
        Const RoutineName As String = "m_ActivateInBackground_RunWorkerCompleted"

        Dim intTotalActivated As Integer = 0
        Dim intTotalFailed As Integer = 0
        Dim intTotalPending As Integer = 0
        Dim intSummaryFailed As Integer = 0
        Dim intSummaryPending As Integer = 0

        Try
            ' A Nothing result converts to False, so only a successful ActivateLicenses sets
            ' DialogResult True, which closes the modal window. After a failure the window stays
            ' open for another try.
            If e.Error Is Nothing AndAlso e.Result Then
                DialogResult = True
            End If

            ' Each product's NumActivated call gets the failed and pending variables. Their values
            ' after the call are added to the totals along with the returned activated count.
            For Each eProduct As ProductIds In m_cSyncLicense.cSPILicense.ProductsAllowingActivation

                ' Get this summary's activated servers count
                Dim intSummaryActivated As Integer = m_cSyncLicense.NumActivated(eProduct, intSummaryFailed, intSummaryPending)

                ' Accumulate totals for this product
                intTotalActivated += intSummaryActivated
                intTotalFailed += intSummaryFailed
                intTotalPending += intSummaryPending

            Next

            ' After activation, the local service item is asked for its status with the
            ' RefreshLicenses flag.
            ServiceSet.LocalServiceItem.StatusGetServiceStatus(SPIFileIOShared.StatusServiceStatus.Status_Flags.RefreshLicenses)

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Nothing, "", "")
        Finally
            ' This runs in Finally, so the totals text is written and the busy indicator cleared
            ' even after an error. The pending-approval sentence is included only when the pending
            ' total is above zero.
            txtActivateInfo.Text = (String.Format(SPI_Msg(SPI_Msg_IDs.ksTRMsgTotalLicensedServersCanRun), intTotalActivated)) + If(intTotalPending > 0, String.Format(SPI_Msg(SPI_Msg_IDs.ksMsgLicensesPendingApproval), intTotalPending), "") + String.Format(SPI_Msg(SPI_Msg_IDs.ksTRMsgTotalUnlicensedServersRemaining), intTotalFailed)
            BusyIndicator.IsBusy = False
        End Try

    End Sub

    Private Sub ExportActivation_Click(sender As Object, e As RoutedEventArgs)
        Const RoutineName As String = "ExportActivation_Click"

        Dim RoutineId As Integer

        Try
            RoutineId = cSPI.SPI_RoutinePush(ModuleName & "." & RoutineName, -2)

            BusyIndicator.BusyContent = SPI_Msg(SPI_Msg_IDs.ksTRMsgPrepareOfflineLicenseActivation)
            BusyIndicator.IsBusy = True

            ' The staged flags are saved before the offline export dialog opens. That dialog's
            ' DialogResult then becomes this window's result.
            PrepareActivationExport()

            Dim DlgExport As New ExportActivationForm()
            DlgExport.DisplayExport(Me, m_cSyncLicense)
            Me.DialogResult = DlgExport.DialogResult
            DlgExport = Nothing

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me, "", "")

        Finally
            BusyIndicator.IsBusy = False
            cSPI.SPI_RoutinePop(RoutineId)

        End Try
    End Sub

    ''' <summary>
    ''' Setting DialogResult on the modal window closes it, and ShowDialog in DisplayActivations
    ''' returns.
    ''' </summary>
    Private Sub Cancel_Click(sender As Object, e As RoutedEventArgs)

        DialogResult = False

    End Sub

    Private Sub ActivateServerForm_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Const RoutineName As String = "ActivateServerForm_Loaded"

        Dim RoutineId As Integer

        Try
            RoutineId = cSPI.SPI_RoutinePush(ModuleName & "." & RoutineName, -2)

            g_WPFThemes.SetWindowToTheme(Me)
            g_WPFThemes.SetRadGridviewTheme(ServerGrid)
            g_WPFThemes.SetPanelToTheme(panelPage, Nothing, Nothing, Nothing, True, True, False)

            Dim MyResMgr As New ResourceManager(System.Reflection.Assembly.GetExecutingAssembly.GetName.Name & ".SPIResources", System.Reflection.Assembly.GetExecutingAssembly)

            If cSPI.ProductCategory = ProductCategories.MigPro Then
                Me.Icon = CType(Windows.Media.Imaging.BitmapFrame.Create(New Uri("pack://application:,,,/SyncLicenseLib;component/MigratePro Icon.ico", UriKind.RelativeOrAbsolute)), Windows.Media.ImageSource)
            Else
                Me.Icon = CType(Windows.Media.Imaging.BitmapFrame.Create(New Uri("pack://application:,,,/SyncLicenseLib;component/SureSyncIcon.ico", UriKind.RelativeOrAbsolute)), Windows.Media.ImageSource)
            End If

            ' Binding happens here, after DisplayActivations has already filled the list.
            ServerGrid.DataContext = m_ServersList

            ' Read stored user options
            Dim eActOptions = CType(cSyncDBAccess.ControlValueGet("LicActOptions", 0), ServerActivationItem.ActivationDisplayOptions)

            ' A stored 0, which is also the default when nothing is saved, equals None and checks
            ' all three boxes. Setting IsChecked does not raise Click, so chkShowActivated_Click
            ' does not run from these lines.
            If eActOptions <> ServerActivationItem.ActivationDisplayOptions.None Then
                chkShowActivated.IsChecked = (eActOptions And ServerActivationItem.ActivationDisplayOptions.Activated) <> 0
                chkShowDeactivated.IsChecked = (eActOptions And ServerActivationItem.ActivationDisplayOptions.Deactivated) <> 0
                chkShowUnactivated.IsChecked = (eActOptions And ServerActivationItem.ActivationDisplayOptions.Unactivated) <> 0
            Else
                ' No options defined, use display all selected options 
                chkShowActivated.IsChecked = True
                chkShowDeactivated.IsChecked = True
                chkShowUnactivated.IsChecked = True
            End If
            WPFScreen.FitOntoScreen(Me)

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Nothing, "", "")
        Finally
            cSPI.SPI_RoutinePop(RoutineId)
        End Try
    End Sub

    Private Sub btnExportExcel_Click(sender As Object, e As RoutedEventArgs) Handles btnExportExcel.Click
        Const RoutineName As String = "btnExportExcel_Click"

        Dim RoutineId As Integer
        ' Days and Bytes column visibility is captured before the Try so the Finally block can put
        ' them back as they were.
        Dim boolDays As Boolean = ServerGrid.Columns("colDays").IsVisible
        Dim boolBytes As Boolean = ServerGrid.Columns("colBytes").IsVisible

        Try
            RoutineId = cSPI.SPI_RoutinePush(ModuleName & "." & RoutineName, -2)

            Dim DefaultExtension As String = "xml"
            Dim dlg As New Microsoft.Win32.SaveFileDialog With {
                .DefaultExt = DefaultExtension,
                .Filter = String.Format("{1} files (*.{0})|*.{0}|All files (*.*)|*.*", DefaultExtension, "Excel Xml"),
                .FilterIndex = 1
            }

            ' Show save file dialog box
            Dim result As Boolean? = dlg.ShowDialog(Me)

            ' Process save file dialog box results
            If result = True Then
                ' The exported sheet omits the tick-box, days and bytes columns and shows
                ' colActivated instead. The Finally block restores the on-screen layout whether
                ' the export succeeded, failed or the save dialog was cancelled.
                ServerGrid.Columns("colAct").IsVisible = False
                ServerGrid.Columns("colDeact").IsVisible = False
                ServerGrid.Columns("colDays").IsVisible = False
                ServerGrid.Columns("colBytes").IsVisible = False
                ServerGrid.Columns("colActivated").IsVisible = True

                ' Save document
                Using stream As System.IO.Stream = dlg.OpenFile()

                    ' ExcelML is written to the stream the save dialog opened. The Using block
                    ' closes that stream before the success alert is shown.
                    ServerGrid.Export(stream, New GridViewExportOptions() With {
                        .Format = ExportFormat.ExcelML,
                        .ShowColumnHeaders = True,
                        .ShowColumnFooters = False,
                        .ShowGroupFooters = False
                    })

                End Using

                g_WPFThemes.DisplayAlert(SPI_Msg(SPI_Msg_IDs.ksTRMsgLicensingReportSavedSuccessfully) & SPI_Msg(SPI_Msg_IDs.ksTRMsgImportSLRReportToExcel), Me, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)

            End If

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me, "", "")
        Finally
            ServerGrid.Columns("colAct").IsVisible = True
            ServerGrid.Columns("colDeact").IsVisible = True
            ServerGrid.Columns("colDays").IsVisible = boolDays
            ServerGrid.Columns("colBytes").IsVisible = boolBytes
            ServerGrid.Columns("colActivated").IsVisible = False

            cSPI.SPI_RoutinePop(RoutineId)
        End Try
    End Sub

    Private Sub ServerGrid_ElementExporting(sender As Object, e As GridViewElementExportingEventArgs) Handles ServerGrid.ElementExporting
        Const RoutineName As String = "ServerGrid_ElementExporting"

        Dim RoutineId As Integer

        Try
            RoutineId = cSPI.SPI_RoutinePush(ModuleName & "." & RoutineName, -2)

            Select Case e.Element

                Case ExportElement.Cell

                Case ExportElement.Row

                Case ExportElement.Table

            End Select

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me, "", "")
        Finally
            cSPI.SPI_RoutinePop(RoutineId)
        End Try

    End Sub

    ''' <summary>
    ''' One handler serves all three check boxes. It rebuilds the grid filter from their current
    ''' states and stores the choice as LicActOptions flags.
    ''' </summary>
    Private Sub chkShowActivated_Click(sender As Object, e As RoutedEventArgs) Handles chkShowDeactivated.Click, chkShowActivated.Click, chkShowUnactivated.Click
        Const RoutineName As String = "chkShowActivated_Click"

        Dim RoutineId As Integer

        Try
            RoutineId = cSPI.SPI_RoutinePush(ModuleName & "." & RoutineName, -2)
            Dim eActOptions As ServerActivationItem.ActivationDisplayOptions

            ' Exit if we are not initialized
            If ServerGrid.FilterDescriptors Is Nothing Then

                Exit Try
            End If

            ' Reset options
            ServerGrid.FilterDescriptors.Clear()

            ' Each checked box ORs its flag into eActOptions, which starts at None. For example,
            ' Activated and Unactivated checked give Activated Or Unactivated. With none or all
            ' three checked, no filter is added.
            If chkShowActivated.IsChecked Then eActOptions = eActOptions Or ServerActivationItem.ActivationDisplayOptions.Activated
            If chkShowDeactivated.IsChecked Then eActOptions = eActOptions Or ServerActivationItem.ActivationDisplayOptions.Deactivated
            If chkShowUnactivated.IsChecked Then eActOptions = eActOptions Or ServerActivationItem.ActivationDisplayOptions.Unactivated

            ' Check if we want to display everything.  To allow for posibility of a 4th
            ' Display option in the future, treat None as display all 
            If eActOptions = ServerActivationItem.ActivationDisplayOptions.None OrElse eActOptions = (ServerActivationItem.ActivationDisplayOptions.Activated Or ServerActivationItem.ActivationDisplayOptions.Deactivated Or ServerActivationItem.ActivationDisplayOptions.Unactivated) Then
                ' Not really a filter
            ElseIf chkShowActivated.IsChecked Then
                ' With Activated checked: Activated alone filters IsActivated = True, Activated
                ' plus Deactivated filters IsUnactivated = False, and Activated plus Unactivated
                ' excludes the unlicensed-primary status text.
                If Not chkShowDeactivated.IsChecked AndAlso Not chkShowUnactivated.IsChecked Then
                    ' Filter on activated only 
                    Dim FilterDesc As New Telerik.Windows.Data.FilterDescriptor()
                    FilterDesc.Member = "IsActivated"
                    FilterDesc.Operator = Telerik.Windows.Data.FilterOperator.IsEqualTo
                    FilterDesc.Value = True
                    FilterDesc.IsCaseSensitive = False

                    ServerGrid.FilterDescriptors.Add(FilterDesc)

                ElseIf Not chkShowUnactivated.IsChecked Then
                    ' Filter on activated and deactivated
                    Dim FilterDesc As New Telerik.Windows.Data.FilterDescriptor
                    FilterDesc.Member = "IsUnactivated"
                    FilterDesc.Operator = Telerik.Windows.Data.FilterOperator.IsEqualTo
                    FilterDesc.Value = False
                    FilterDesc.IsCaseSensitive = False

                    ServerGrid.FilterDescriptors.Add(FilterDesc)

                Else
                    ' Filter on activated and unactivated
                    Dim FilterDesc As New Telerik.Windows.Data.FilterDescriptor
                    ' Deactivated rows are recognized by a Status equal to the unlicensed-primary
                    ' message that FillServersList writes for unlicensed primary machines. The
                    ' comparison therefore depends on that exact text.
                    FilterDesc.Member = "Status"
                    FilterDesc.Operator = Telerik.Windows.Data.FilterOperator.IsNotEqualTo
                    FilterDesc.Value = SPI_Msg(SPI_Msg_IDs.ksTRMsgUnlicensedPrimary)
                    FilterDesc.IsCaseSensitive = False

                    ServerGrid.FilterDescriptors.Add(FilterDesc)
                End If

            ElseIf chkShowDeactivated.IsChecked Then
                ' Without Activated: Deactivated plus Unactivated filters IsActivated = False,
                ' while Deactivated alone matches the unlicensed-primary status text. The final
                ' Else, Unactivated alone, filters IsUnactivated = True.
                If chkShowUnactivated.IsChecked Then
                    ' Filter on not activated only 
                    Dim FilterDesc As New Telerik.Windows.Data.FilterDescriptor
                    FilterDesc.Member = "IsActivated"
                    FilterDesc.Operator = Telerik.Windows.Data.FilterOperator.IsEqualTo
                    FilterDesc.Value = False
                    FilterDesc.IsCaseSensitive = False

                    ServerGrid.FilterDescriptors.Add(FilterDesc)
                Else
                    ' Filter on deactivated only 
                    Dim FilterDesc As New Telerik.Windows.Data.FilterDescriptor
                    FilterDesc.Member = "Status"
                    FilterDesc.Operator = Telerik.Windows.Data.FilterOperator.IsEqualTo
                    FilterDesc.Value = SPI_Msg(SPI_Msg_IDs.ksTRMsgUnlicensedPrimary)
                    FilterDesc.IsCaseSensitive = False

                    ServerGrid.FilterDescriptors.Add(FilterDesc)
                End If

            Else
                ' Filter on unactivated only 
                Dim FilterDesc As New Telerik.Windows.Data.FilterDescriptor
                FilterDesc.Member = "IsUnactivated"
                FilterDesc.Operator = Telerik.Windows.Data.FilterOperator.IsEqualTo
                FilterDesc.Value = True
                FilterDesc.IsCaseSensitive = False

                ServerGrid.FilterDescriptors.Add(FilterDesc)
            End If

            ' A None selection is never stored, so unchecking every box leaves the previously
            ' saved LicActOptions in place for the next Loaded.
            If eActOptions <> ServerActivationItem.ActivationDisplayOptions.None Then
                cSyncDBAccess.ControlValueSet("LicActOptions", eActOptions, Integer.MinValue, "")
            End If

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me, "", "")
        Finally
            cSPI.SPI_RoutinePop(RoutineId)
        End Try
    End Sub

End Class
