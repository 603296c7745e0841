' Shows a modal window that lists license counts, usage, expirations and alerts per product, built
' from the license summaries held by a SyncLicense object. DisplayLicenses6 must run first: it
' stores that object, fills missing machine SIDs from the server set and saves them, then calls
' LoadLicenseDisplay and shows the dialog. LoadLicenseDisplay rebuilds the bound row collection
' and the message and activation text. The import and activation buttons open child forms and then
' call LoadLicenseDisplay again with a refresh, so the grid reflects any change. Double-clicking a
' product row lists that product's activated machines.
Option Strict Off
Option Explicit On
Imports System.Windows
Imports System.ComponentModel
Imports System.Collections.Generic
Imports System.Collections.ObjectModel
Imports System.Text
Imports System.Threading
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Input
Imports System.Windows.Media.Animation
Imports System.Windows.Media.Imaging
Imports System.Windows.Threading
Imports Telerik.Windows.Data
Imports Telerik.Windows.Controls
Imports Telerik.Windows.Controls.GridView

Imports DorleTra.MELRADEXCommon
Imports SPILicenseLib4
Imports DorleTra.SPICommonTools
Imports PelneVex
Imports GalbeTec.DeferredActionTimers
Imports QuaroTo

Partial Public Class LicenseForm
    Inherits Window

#Region "Data Declarations"

    Const ModuleName As String = "LicenseForm" 'Used for error messages

    ''' <summary>
    ''' Set only by DisplayLicenses6; every other method reads it, so it must be assigned before any
    ''' of them runs.
    ''' </summary>
    Private WithEvents m_cSyncLicense As SyncLicenseLib.SyncLicense
    ''' <summary>
    ''' Rows shown in the grid; LoadLicenseDisplay clears and refills it on each load.
    ''' </summary>
    Private m_Licenses As New ObservableCollection(Of LicenseItem)
#End Region

#Region "Load Form"

    Public Sub New()
        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Binds the "LicenseView" view source to the row collection, so Clear and Add in
        ' LoadLicenseDisplay update the grid without rebinding.
        CType(Me.Resources("LicenseView"), CollectionViewSource).Source = m_Licenses

    End Sub

    ''' <summary>
    ''' Entry point. It takes the license object and a message to show above the alerts, repairs
    ''' SIDs, builds the display and blocks in ShowDialog. The parent window argument is not used
    ''' here.
    ''' </summary>
    Public Sub DisplayLicenses6(clsSyncLicense As SyncLicense, ByVal LicMsg As String, ByVal ParentForm As System.Windows.Window)

        Dim RoutineId As Integer

        Try
            ' The matching pop sits after the Try block, so it runs after the dialog closes or
            ' after an error has been reported.
            RoutineId = cSPI.SPI_RoutinePush("LicenseForm.DisplayLicenses6", -2)
            m_cSyncLicense = clsSyncLicense

            If (cSPI.ProductCategory = ProductCategories.MigratePro) Then
                'Set the Icon from the same image as the toolbar
                Me.Icon = BitmapFrame.Create(New Uri("pack://application:,,,/SyncLicenseLib;component/MigratePro Icon.ico", UriKind.RelativeOrAbsolute))
            Else
                Me.Icon = BitmapFrame.Create(New Uri("pack://application:,,,/SyncLicenseLib;component/SureSyncIcon.ico", UriKind.RelativeOrAbsolute))
            End If

            ' Starts from the shared server set, which may be Nothing. UpdateSID receives this
            ' variable ByRef and creates and loads a set on the first machine that needs one.
            Dim localserverset As SPIServerSet = SyncLicense.ServerSet

            For Each localSpiLicenseSummaryKvp In m_cSyncLicense.cSPILicense.LicenseSummaries

                If (localSpiLicenseSummaryKvp.Value.ActiveMachines IsNot Nothing) Then
                    For Each localActiveMachineKvp In localSpiLicenseSummaryKvp.Value.ActiveMachines

                        ' Only machines with an empty SID are looked up. Machines that already
                        ' have one are left alone.
                        If (Len(localActiveMachineKvp.Value.SID) = 0) Then
                            'Add it to the database
                            Me.UpdateSID(localActiveMachineKvp.Value, localserverset)

                            ' UpdateSID may still leave the SID empty, for example when the server
                            ' is not found. The summary is flagged for saving only when the lookup
                            ' actually filled it.
                            If (Len(localActiveMachineKvp.Value.SID) > 0) Then
                                'We fixed one so we will need to save it back to the database
                                localSpiLicenseSummaryKvp.Value.UpdatePending = True
                            End If
                        End If
                    Next
                End If
            Next

            ' Runs whenever a set exists, either the shared one or one created during the loop,
            ' and writes its changes back.
            If (localserverset IsNot Nothing) Then
                localserverset.UpdateDatabase()

                'If the localserverset was not passed in, then doesn't match the instance that was globally created. If this instance started as a localserver set then we need to dispose it.
                If (SyncLicense.ServerSet Is Nothing) Then
                    ' The shared set is Nothing only when the set was created by UpdateSID, so
                    ' only a set created here is disposed. A shared set stays open for its other
                    ' users.
                    localserverset.Dispose()
                End If
                localserverset = Nothing
            End If

            ' No refresh is needed because the caller has already loaded the licenses into the
            ' object.
            LoadLicenseDisplay(LicMsg, False)

            '-------------------------------------------------------------
            '- Display the license form
            '-------------------------------------------------------------
            ShowDialog()
        Catch ex As Exception
            ' display an error if there is a problem reading in the database
            SyncLicense.g_WPFThemes.DebugNotify(ex, Me, "", "")
        End Try

        cSPI.SPI_RoutinePop(RoutineId)
    End Sub

    ''' <summary>
    ''' Rebuilds the grid rows, the alert text and the activation totals from the license summaries.
    ''' When RefreshLicenses is True, it first reloads the licenses from the database. LicMsg is
    ''' placed before any generated alerts.
    ''' </summary>
    Private Sub LoadLicenseDisplay(ByVal LicMsg As String, ByVal RefreshLicenses As Boolean)

        Dim RoutineId As Integer
        Dim Msgs As String = ""
        Dim license As String
        Dim iAlertAvailable As Integer
        Dim ProductType As String = ""
        Dim daysLeft As Int64
        Dim Lic As LicenseItem
        Dim ProductsAllowingActivations As List(Of ProductIds)
        Dim iNumActivations As Integer
        Dim iServersInUse As Integer
        Dim iNumSleepers As Integer
        Dim iProductServersInUse As Integer
        Dim iProductSleepers As Integer

        Try
            RoutineId = cSPI.SPI_RoutinePush("LicenseForm.LoadLicenseDisplay", -2)

            '-------------------------------------------------------------
            '- Re-establish license data for each SPI program
            '-------------------------------------------------------------
            If (RefreshLicenses) Then
                ' Reloads the summaries using the connection settings held by the shared database
                ' access object. The import and activation handlers rely on this reload to show
                ' their changes.
                m_cSyncLicense.GetLicenses(True, False, SyncLicense.cSyncDBAccess.cADONet.JetPath, SyncLicense.cSyncDBAccess.cADONet.SQLServerName, SyncLicense.cSyncDBAccess.cADONet.SQLFailoverPartner, SyncLicense.cSyncDBAccess.cADONet.SQLDBName, SyncLicense.cSyncDBAccess.cADONet.Register1, SyncLicense.cSyncDBAccess.cADONet.Register2, 0, True, Nothing, "", LicMsg)
            End If

            '----------------------------------------------------------------------------------
            '- Display the licensed company and the license group name, if applicable
            '----------------------------------------------------------------------------------
            txtLicensedCompany.Content = String.Format("Organization: {0}", m_cSyncLicense.LicensedCompany)
            txtLicenseGroup.Content = String.Format("License Group: {0}", m_cSyncLicense.cSPILicense.LicensedGroupName)
            txtOrgId.Content = String.Format("Id: {0}", m_cSyncLicense.LicensedOrgId)

            '-------------------------------------------------------------
            '- Clear the grid
            '-------------------------------------------------------------
            m_Licenses.Clear()

            ' This list drives three things: the product name used for rows, which fallback "no
            ' licenses" message is chosen, and which products are summed in the activation totals.
            ProductsAllowingActivations = m_cSyncLicense.cSPILicense.ProductsAllowingActivation

            '----------------------------------------------------------
            '- assign number of licenses to this account
            '----------------------------------------------------------
            If (ProductsAllowingActivations.Contains(ProductIds.ActivationServers)) Then
                m_cSyncLicense.cSPILicense.LicenseSummary(ProductIds.SureSync).Servers += 0
                m_cSyncLicense.cSPILicense.LicenseSummary(ProductIds.ServerSaver).Servers += 0
                m_cSyncLicense.cSPILicense.LicenseSummary(ProductIds.PerformanceMonitor).Servers += 0
                m_cSyncLicense.cSPILicense.LicenseSummary(ProductIds.AutoAlert).Servers += 0
                m_cSyncLicense.cSPILicense.LicenseSummary(ProductIds.SPIShield).Servers += 0
            End If

            '-------------------------------------------------------
            '- Get the alert messages and if we generate any set the alert icon to visible
            '-------------------------------------------------------
            license = ""
            ' Each summary can add one row and several alert lines to license. Alert lines build
            ' up across all products before the text is shown.
            For Each kvp In m_cSyncLicense.cSPILicense.LicenseSummaries

                ' Every summary is written to the log while logging is active, including products
                ' that get no row.
                If (cSPI.cSPILog.LogIsActive) Then
                    cSPI.cSPILog.InsertMsg("Product=" & kvp.Key.ToString & " " & kvp.Value.ToString, True, True)
                End If

                ' Reset for each product, so a key not matched below adds no row.
                Lic = Nothing      'We only want to display a license if we have something

                Select Case kvp.Key
                    ' Only these three product ids produce a grid row or alerts. Every other
                    ' summary is only logged.
                    Case ProductIds.WorkstationUpdate, ProductIds.EndPoint, ProductIds.SureSync
                        'check to see if endpoint activations are available
                        If (ProductsAllowingActivations.Contains(ProductIds.ActivationServers)) Then
                            ' When activation servers are allowed, all three rows take the
                            ' EndPoint name. ProductType also feeds every alert message below.
                            ProductType = cSPI.MELRADEX_ProductNameAndVersionFromId(ProductIds.EndPoint)
                        Else
                            ProductType = cSPI.MELRADEX_ProductNameAndVersionFromId(kvp.Key)
                        End If

                        Lic = New LicenseItem
                        Lic.ProductName = ProductType
                        Lic.ProductId = kvp.Key

                        'Now only set the expiration date if there are licenses of any type that are unexpired
                        If (kvp.Value.Expiration <> Nothing AndAlso kvp.Value.Expiration <> #1/1/9999# AndAlso kvp.Value.Expiration < #1/1/2089#) Then
                            '9999 is no expiration and 2089 is some crazy date with the wrong time zone offset applied
                            If (kvp.Value.Servers + kvp.Value.Workstations > 0) Then
                                ' A date is shown only for owned licenses. For trial-only counts
                                ' the column stays empty, although the trial block below can still
                                ' raise an alert.
                                Lic.Expiration = kvp.Value.Expiration.ToShortDateString
                            End If
                        End If

                        Lic.Servers = String.Format("{0}", kvp.Value.Servers)
                        Lic.TrialServers = String.Format("{0}", kvp.Value.TrialServers)

                        If (kvp.Key = ProductIds.SureSync _
                            AndAlso kvp.Value.Servers = 0 _
                            AndAlso kvp.Value.UsedServers <= 2) Then
                            ' Hides the used count that fits inside the default allowance. With 0
                            ' owned servers, 2 used leaves the cell blank, while 3 used shows "3".
                            Lic.UsedServers = ""
                        Else
                            Lic.UsedServers = String.Format("{0}", kvp.Value.UsedServers)
                        End If

                        Lic.WorkStations = String.Format("{0}", kvp.Value.Workstations)
                        Lic.TrialWorkStations = String.Format("{0}", kvp.Value.TrialWrksta)

                        If (kvp.Key = ProductIds.SureSync _
                            AndAlso kvp.Value.Workstations = 0) Then
                            ' With no owned workstations, the used workstation count is blanked
                            ' for the SureSync id, whatever the usage.
                            Lic.UsedWorkStations = ""
                        Else
                            Lic.UsedWorkStations = String.Format("{0}", kvp.Value.UsedWrksta)
                        End If

                        Lic.UsedUndetermined = String.Format("{0}", kvp.Value.UsedUndetermined)

                        ' A zero Limit1Total means no byte limit and shows a blank cell.
                        ' Otherwise, with a total of 1000 and 400 current, the cell shows 600
                        ' formatted by MELRADEX_ByteCountToString. Current usage at or above the
                        ' total shows message 4137.
                        If (kvp.Value.Limit1Total <> 0) Then
                            If (kvp.Value.Limit1TotalCurrent >= kvp.Value.Limit1Total) Then
                                Lic.BytesLeft = SPI_Msg(4137) 'bytes available
                            Else
                                Lic.BytesLeft = cSPI.MELRADEX_ByteCountToString(kvp.Value.Limit1Total - kvp.Value.Limit1TotalCurrent)
                            End If
                        Else
                            Lic.BytesLeft = ""
                        End If


                        '-------------------------------------------------------
                        '- Check to see if we have used more licenses than we own
                        '-------------------------------------------------------
                        If (kvp.Value.UsedServers > kvp.Value.Servers) Then
                            'We have to consider that they may have loaded an activation code and no server or workstation
                            If (kvp.Value.Servers > 0) Then
                                ' The excess count is the used servers minus the owned servers.
                                ' For example, 5 used against 3 owned reports 2.
                                license &= String.Format(SPI_Msg(3216), ProductType, kvp.Value.UsedServers - kvp.Value.Servers) & vbCrLf
                                Lic.DisplayAlertIcon = True
                            ElseIf (kvp.Value.UsedServers > 2) Then
                                '------------------------------------------------------
                                '- SureSync default license is 2 servers
                                '------------------------------------------------------
                                license &= String.Format(SPI_Msg(3216), ProductType, kvp.Value.UsedServers - 2) & vbCrLf
                                ' When nothing is owned, the excess is measured against the
                                ' 2-server default. So 3 used reports 1, and 2 or fewer adds no
                                ' alert.
                                Lic.DisplayAlertIcon = True
                            End If
                        End If

                        ' Workstation overuse is reported for every key except the SureSync id
                        ' when it owns servers. In that case, extra workstations are allowed.
                        If (kvp.Value.UsedWrksta > kvp.Value.Workstations) Then
                            '------------------------------------------------------------
                            '- Allow workstations if you have SureSync server
                            '------------------------------------------------------------
                            If (kvp.Key <> ProductIds.SureSync _
                                OrElse kvp.Value.Servers = 0) Then
                                ' Reports the used workstations minus the owned workstations,
                                ' formatted with message 3217.
                                license &= String.Format(SPI_Msg(3217), ProductType, kvp.Value.UsedWrksta - kvp.Value.Workstations) & vbCrLf
                                Lic.DisplayAlertIcon = True
                            End If
                        End If
                        '-------------------------------------------------------
                        '- Check to see if the licenses are expiring
                        '-------------------------------------------------------
                        If ((kvp.Value.Servers + kvp.Value.Workstations) > 0) Then
                            ' Uses the same date window as the Expiration column: a real date, not
                            ' 1/1/9999, and before 1/1/2089. Any such date makes the column
                            ' visible and marks the row, even when it is far off.
                            If (kvp.Value.Expiration <> Nothing AndAlso kvp.Value.Expiration <> #1/1/9999# AndAlso kvp.Value.Expiration < #1/1/2089#) Then  '9999 is no expiration and 2089 is a huge date with the wrong time zone offset applied
                                Me.ExpireColumn.IsVisible = True
                                Lic.DisplayAlertIcon = True
                                ' Whole days from today to expiry. A date already passed gives a
                                ' negative number, which takes the under-20 branch.
                                daysLeft = DateDiff(DateInterval.Day, Today, kvp.Value.Expiration)

                                ' For example, an expiry 15 days away uses message 3218 with the
                                ' day count, while 45 days away uses message 3219 with only the
                                ' date.
                                If (daysLeft < 20) Then
                                    license &= String.Format(SPI_Msg(3218), ProductType, daysLeft.ToString, kvp.Value.Expiration.ToShortDateString) & vbCrLf
                                Else
                                    license &= String.Format(SPI_Msg(3219), ProductType, kvp.Value.Expiration.ToShortDateString) & vbCrLf
                                End If
                            End If
                        End If

                        '-------------------------------------------------------
                        '- Check to see if the trial licenses are expiring
                        '-------------------------------------------------------
                        If ((kvp.Value.TrialServers + kvp.Value.TrialWrksta) > 0) Then
                            ' This check runs apart from the owned-license check above, so one
                            ' product with both owned and trial counts can add two expiry lines.
                            If (kvp.Value.Expiration <> Nothing AndAlso kvp.Value.Expiration <> #1/1/9999# AndAlso kvp.Value.Expiration < #1/1/2089#) Then  '9999 is no expiration and 2089 is a huge date with the wrong time zone offset applied
                                Me.ExpireColumn.IsVisible = True
                                Lic.DisplayAlertIcon = True
                                daysLeft = DateDiff(DateInterval.Day, Today, kvp.Value.Expiration)

                                If (daysLeft < 20) Then
                                    license &= String.Format(SPI_Msg(3220), ProductType, daysLeft.ToString, kvp.Value.Expiration.ToShortDateString) & vbCrLf
                                Else
                                    license &= String.Format(SPI_Msg(3221), ProductType, kvp.Value.Expiration.ToShortDateString) & vbCrLf
                                End If
                            End If
                        End If

                End Select

                If (Lic IsNot Nothing) Then
                    ' A row is added only when one of the product cases above created it.
                    m_Licenses.Add(Lic)
                End If

            Next

            ' Only the first matching product in this order is checked. Its fallback message is
            ' used only when no alert was gathered and that product has no owned servers or
            ' workstations.
            If (ProductsAllowingActivations.Contains(ProductIds.SureSync)) Then
                'Sync license expiring 
                With m_cSyncLicense.cSPILicense.LicenseSummary(ProductIds.SureSync)
                    If (Len(license) = 0 AndAlso .Servers + .Workstations = 0) Then
                        license = SPI_Msg(3249)
                    End If
                End With
            ElseIf (ProductsAllowingActivations.Contains(ProductIds.MigratePro)) Then
                With m_cSyncLicense.cSPILicense.LicenseSummary(ProductIds.MigratePro)
                    If (Len(license) = 0 AndAlso .Servers + .Workstations = 0) Then
                        license = SPI_Msg(3991)
                    End If
                End With
            ElseIf (ProductsAllowingActivations.Contains(ProductIds.EndPoint) _
                OrElse ProductsAllowingActivations.Contains(ProductIds.WorkstationUpdate)) Then
                With m_cSyncLicense.cSPILicense.LicenseSummary(ProductIds.EndPoint)
                    If (Len(license) = 0 AndAlso .Servers + .Workstations = 0) Then
                        license = "You have no Endpoint licenses. "
                    End If
                End With
            Else
                'Monitor license expiring 
                With m_cSyncLicense.cSPILicense.LicenseSummary(ProductIds.SPIShield)
                    If (Len(license) = 0 AndAlso .Servers + .Workstations = 0) Then
                        license = SPI_Msg(4167)
                    End If
                End With
            End If

            ' LicMsg is placed first, followed by a line break. The text box is collapsed only
            ' when both the caller's message and the alerts are empty.
            If (Len(license) > 0 OrElse Len(LicMsg) > 0) Then
                license = LicMsg & vbCrLf & license
                txtMsgs.Text = license
            Else
                txtMsgs.Visibility = Visibility.Collapsed
            End If

            '-------------------------------------------------------
            '- Set the form caption
            '-------------------------------------------------------
            Me.Title = cSPI.ProductName & SPI_Msg(3222)

            '------------------------------------------------------------
            '- Display the number of activations
            '------------------------------------------------------------
            For Each ProductId In ProductsAllowingActivations
                ' NumActivated returns the activation count and fills the servers-in-use and
                ' sleeper counts ByRef. These are summed over all activation-enabled products.
                iNumActivations = m_cSyncLicense.NumActivated(ProductId, iProductServersInUse, iProductSleepers)
                iAlertAvailable += iNumActivations
                iServersInUse += iProductServersInUse
                iNumSleepers += iProductSleepers
            Next

            ' The servers-in-use phrase is added only when that total is above zero. The sleeper
            ' count goes on a second line.
            txtActivations.Text = String.Format(SPI_Msg(6436), iAlertAvailable) & If(iServersInUse > 0, String.Format(SPI_Msg(6437), iServersInUse), "") & vbCrLf &
            String.Format(SPI_Msg(6445), iNumSleepers)

        Catch ex As Exception
            ' display an error if there is a problem reading in the database
            SyncLicense.g_WPFThemes.DebugNotify(ex, Me, "", "")
        End Try

        ' Placed after the Try block, so the routine stack is popped even when an error was
        ' reported in the Catch.
        cSPI.SPI_RoutinePop(RoutineId)

    End Sub

    ''' <summary>
    ''' Fills Machine.SID from the server set entry with the same computer name. The caller re-reads
    ''' Machine.SID afterwards to see whether this lookup filled it. LocalServerSet is ByRef so a
    ''' set created here returns to the caller, which then saves and disposes it.
    ''' </summary>
    Private Sub UpdateSID(ByVal Machine As SPILicenseLib4.SPILicense.SPI_ActiveMachine, ByRef LocalServerSet As SPIServerSet)
        Dim RoutineId As Integer

        Try
            RoutineId = cSPI.SPI_RoutinePush("LicenseForm.UpdateSID", -2)

            ' Exit Try still runs the Finally block, so every early exit below still pops the
            ' routine stack.
            If (Len(Machine.SID) > 0) Then
                Exit Try
            End If

            'Create the ServerSet if it doesn't exist
            If (LocalServerSet Is Nothing) Then
                ' Created only once per DisplayLicenses6 call. Later machines reuse it through the
                ' ByRef variable.
                LocalServerSet = New SPIServerSet(cSPI, SyncLicense.ServiceSet, SyncLicense.cSyncDBAccess.cADONet)
                LocalServerSet.InitializeFromDatabase()
            End If

            Dim ServerItem As SPIServerItem = LocalServerSet.FindServer(Machine.ComputerName)

            If (ServerItem Is Nothing) Then
                ' An unknown computer is logged and skipped, leaving its SID empty. The caller
                ' then does not mark the summary as changed.
                cSPI.cSPILog.InsertMsg("Failed to find SPIServerItem for computer=" & Machine.ComputerName, True, True)
                Exit Try
            End If

            If (Len(ServerItem.SID) > 0) Then
                ' Copies an existing SID from the server entry. This is the only path that fills
                ' the machine's SID.
                Machine.SID = ServerItem.SID
                Exit Try
            End If

            Select Case ServerItem.ServerType
                Case 0
                    Exit Try
                Case Else

            End Select

        Catch ex As Exception
            SPI_AssertErrAttach(ex, "", "")
            ' Rethrows after attaching context, so DisplayLicenses6's handler reports it. That
            ' skips the remaining machines, the database update and the dialog.
            Throw

        Finally
            cSPI.SPI_RoutinePop(RoutineId)

        End Try

    End Sub


#End Region

#Region "Form Events"

    Private Sub CmdHelp_Executed(sender As System.Object, e As System.Windows.Input.ExecutedRoutedEventArgs)
        ' Opens help topic "305" through the shared common helper.
        SyncLicense.cSyncCommon.DisplayHelpTopic("305")
    End Sub

    Private Sub LicensesGird_PreviewDoubleClick(sender As Object, e As MouseButtonEventArgs)
        ' Marks the event handled when the double-click did not land inside a grid row, such as on
        ' a header or empty space. This keeps LicensesGrid_DoubleClick from acting on those
        ' clicks.
        e.Handled = (CType(e.OriginalSource, FrameworkElement).ParentOfType(Of GridViewRow)() Is Nothing)
    End Sub

    Private Sub LicensesGrid_DoubleClick(sender As Object, e As MouseButtonEventArgs)
        '- Display the machines activated for this product

        Try
            If (Me.rgvLicenses.SelectedItem Is Nothing) Then
                '- It is possible that they have not selected a product or header 
                '- because they right clicked a header and then looked for activations the context menu
                '- just above it on the mouse right-click.
                Exit Try
            End If

            ' Header rows carry a negative ProductId, which is why a negative value ends the
            ' handler.
            Dim eProductId As DorleTra.MELRADEXCommon.ProductIds = CType(Me.rgvLicenses.SelectedItem, LicenseItem).ProductId
            If (eProductId < 0) Then
                'it is a header
                Exit Try
            End If

            Dim s As New StringBuilder(512)

            s.Append(m_cSyncLicense.MachineList(eProductId, True, True, True, True))

            ' When the machine list comes back empty, message 6181 is shown with the product name,
            ' so the alert is never blank.
            If (s.Length = 0) Then
                s.AppendFormat(SPI_Msg(6181), cSPI.MELRADEX_ProductNameAndVersionFromId(eProductId))
            End If

            SyncLicense.g_WPFThemes.DisplayAlert(s.ToString, Me, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)

        Catch ex As Exception
            ' display an error if there is a problem reading in the database
            SyncLicense.g_WPFThemes.DebugNotify(ex, Me, "", "")
        End Try

    End Sub

    Private Sub ImportLicense_Click(sender As Object, e As RoutedEventArgs)
        Dim RoutineId As Integer

        Try
            RoutineId = cSPI.SPI_RoutinePush("LicenseForm.ImportLicense_Click", -2)

            ' Disables this window while the import form is open. The Finally block re-enables it
            ' even if the import or the refresh fails.
            Me.IsEnabled = False

            Dim LicMsg As String = ""
            Dim ImportLicenseForm As New ImportLicenseForm
            ' The message variable is passed to the import form and then to LoadLicenseDisplay,
            ' which shows it above the alerts.
            ImportLicenseForm.DisplayLicenseImport(Me, m_cSyncLicense, LicMsg)

            ' Refresh is True so the licenses are read again from the database and any imported
            ' license appears.
            LoadLicenseDisplay(LicMsg, True)

        Catch ex As Exception
            ' display an error if there is a problem reading in the database
            SyncLicense.g_WPFThemes.DebugNotify(ex, Me, "", "")

        Finally
            Me.IsEnabled = True

            cSPI.SPI_RoutinePop(RoutineId)
        End Try

    End Sub

    Private Sub Activations_Click(sender As Object, e As RoutedEventArgs)

        Dim RoutineId As Integer

        Try
            RoutineId = cSPI.SPI_RoutinePush("LicenseForm.Activations_Click", -2)

            Me.IsEnabled = False

            Dim ActivateServerForm As New ActivateServerForm
            ' When the activation form returns, the display is rebuilt with a reload so activation
            ' changes show. No extra message is passed.
            ActivateServerForm.DisplayActivations(Me, m_cSyncLicense)

            LoadLicenseDisplay("", True)

        Catch ex As Exception
            ' display an error if there is a problem reading in the database
            SyncLicense.g_WPFThemes.DebugNotify(ex, Me, "", "")

        Finally
            Me.IsEnabled = True

            cSPI.SPI_RoutinePop(RoutineId)
        End Try

    End Sub

    Private Sub LicenseForm_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        '-------------------------------------------------------
        '- Set the Look and Feel of the License form
        '-------------------------------------------------------
        SyncLicense.g_WPFThemes.SetWindowToTheme(Me)
        ' Applies the theme to the grid and the page panel after the window theme, once the window
        ' has loaded.
        SyncLicense.g_WPFThemes.SetRadGridviewTheme(Me.rgvLicenses)
        SyncLicense.g_WPFThemes.SetPanelToTheme(Me.panelPage, Nothing, Nothing, Nothing, True, True, False)

        'Set the column headers
        Me.rgvLicenses.Columns("Servers").Header = "Server" & vbCrLf & "Licenses"
        Me.rgvLicenses.Columns("TrialServers").Header = "Trial" & vbCrLf & "Licenses"
        Me.rgvLicenses.Columns("UsedServers").Header = "Used" & vbCrLf & "Server" & vbCrLf & "Licenses" & "*"
        Me.rgvLicenses.Columns("WorkStations").Header = "Workstation" & vbCrLf & "Licenses"
        Me.rgvLicenses.Columns("TrialWorkStations").Header = "Trial" & vbCrLf & "Workstations"
        Me.rgvLicenses.Columns("UsedWorkStations").Header = "Used" & vbCrLf & "Workstations"
        Me.rgvLicenses.Columns("UsedUndetermined").Header = "Used" & vbCrLf & "Undetermined"
        Me.rgvLicenses.Columns("BytesLeft").Header = "MBytes" & vbCrLf & "Left"

    End Sub

    Private Sub m_cSyncLicense_GettingServerInfo(ByVal ServerName As String) Handles m_cSyncLicense.GettingServerInfo

    End Sub

    Private Sub LicenseForm_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles Me.SizeChanged
        ' On every resize, passes the window and the size change to the screen-fitting helper.
        GalbeTec.WPFScreen.FitOntoScreen(Me, e)
    End Sub

#End Region

End Class
