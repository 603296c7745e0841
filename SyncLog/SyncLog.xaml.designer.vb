Imports System.Windows
Imports System.Windows.Controls
Imports Telerik.Windows.Controls

<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class SyncLog
    Implements System.Windows.Markup.IComponentConnector, System.Windows.Markup.IStyleConnector

    Friend WithEvents DetailLogBusyIndicator As Telerik.Windows.Controls.RadBusyIndicator
    Friend WithEvents lblBusyTaskMessage As System.Windows.Controls.TextBlock
    Friend WithEvents lblBusyProgressMessage As System.Windows.Controls.TextBlock
    Friend WithEvents RibbonBar As Telerik.Windows.Controls.RadRibbonView
    Friend WithEvents panelRecentDB As System.Windows.Controls.StackPanel
    Friend WithEvents lbMRUList As Telerik.Windows.Controls.RadListBox
    Friend WithEvents menuSwitchDB As Telerik.Windows.Controls.RadRibbonBackstageItem
    Friend WithEvents rrbWebSite As Telerik.Windows.Controls.RadRibbonButton
    Friend WithEvents menuExit As Telerik.Windows.Controls.RadRibbonBackstageItem
    Friend WithEvents tabMain As Telerik.Windows.Controls.RadRibbonTab
    Friend WithEvents tabGroupJob As Telerik.Windows.Controls.RadRibbonGroup
    Friend WithEvents rcbJobs As Telerik.Windows.Controls.RadRibbonComboBox
    Friend WithEvents rddbFilterJobs As Telerik.Windows.Controls.RadRibbonDropDownButton
    Friend WithEvents panelFilterJobs As System.Windows.Controls.StackPanel
    Friend WithEvents cmbJobNameFilter As Telerik.Windows.Controls.RadComboBox
    Friend WithEvents cmbRelationNameFilter As Telerik.Windows.Controls.RadComboBox
    Friend WithEvents rdtJobStartTime As Telerik.Windows.Controls.RadDateTimePicker
    Friend WithEvents rdtJobEndTime As Telerik.Windows.Controls.RadDateTimePicker
    Friend WithEvents rddbFilterDetails As Telerik.Windows.Controls.RadRibbonDropDownButton
    Friend WithEvents panelFilterDetails As System.Windows.Controls.StackPanel
    Friend WithEvents rcbJobFilter As Telerik.Windows.Controls.RadComboBox
    Friend WithEvents panelEndpointFilter As System.Windows.Controls.StackPanel
    Friend WithEvents rcbEndpointFilter As Telerik.Windows.Controls.RadComboBox
    Friend WithEvents rdtLogStartDate As Telerik.Windows.Controls.RadDateTimePicker
    Friend WithEvents rdtLogEndDate As Telerik.Windows.Controls.RadDateTimePicker
    Friend WithEvents txtFileFilter As System.Windows.Controls.TextBox
    Friend WithEvents grpDetailLevel As System.Windows.Controls.GroupBox
    Friend WithEvents lbLevelOfDetails As System.Windows.Controls.ListBox
    Friend WithEvents panelEvents As System.Windows.Controls.StackPanel
    Friend WithEvents chkAdds As System.Windows.Controls.CheckBox
    Friend WithEvents chkReplaces As System.Windows.Controls.CheckBox
    Friend WithEvents chkDeletes As System.Windows.Controls.CheckBox
    Friend WithEvents chkAlters As System.Windows.Controls.CheckBox
    Friend WithEvents menuExport As Telerik.Windows.Controls.RadRibbonButton
    Friend WithEvents rddDeleteLogs As Telerik.Windows.Controls.RadRibbonDropDownButton
    Friend WithEvents panelLogMaint As System.Windows.Controls.StackPanel
    Friend WithEvents rbDeleteJob As System.Windows.Controls.RadioButton
    Friend WithEvents rbDeleteAll As System.Windows.Controls.RadioButton
    Friend WithEvents rbDeleteByAge As System.Windows.Controls.RadioButton
    Friend WithEvents chkDontDeleteUncsheduled As System.Windows.Controls.CheckBox
    Friend WithEvents rcbLevelToDelete As Telerik.Windows.Controls.RadComboBox
    Friend WithEvents ContentArea As System.Windows.Controls.Grid
    Friend WithEvents rgvLog As Telerik.Windows.Controls.RadGridView
    Friend WithEvents menuCopy As System.Windows.Controls.MenuItem

    Private _contentLoaded As Boolean

    <System.Diagnostics.DebuggerNonUserCodeAttribute(),
     System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")>
    Public Sub InitializeComponent() Implements System.Windows.Markup.IComponentConnector.InitializeComponent
        If _contentLoaded Then
            Return
        End If
        _contentLoaded = True
        Dim resourceLocater As System.Uri = New System.Uri("/SyncLog;component/synclog.xaml", System.UriKind.Relative)
        System.Windows.Application.LoadComponent(Me, resourceLocater)
    End Sub

    <System.Diagnostics.DebuggerNonUserCodeAttribute(),
     System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0"),
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)>
    Public Sub Connect(ByVal connectionId As Integer, ByVal target As Object) Implements System.Windows.Markup.IComponentConnector.Connect
        If (connectionId = 1) Then
            AddHandler CType(target, System.Windows.Input.CommandBinding).Executed, AddressOf Me.CmdHelp_Executed
            Return
        End If
        If (connectionId = 2) Then
            AddHandler CType(target, System.Windows.Input.CommandBinding).Executed, AddressOf Me.menuCopyDetails_Executed
            Return
        End If
        If (connectionId = 3) Then
            AddHandler CType(target, System.Windows.Input.CommandBinding).Executed, AddressOf Me.RefreshCommand_Executed
            Return
        End If
        If (connectionId = 4) Then
            AddHandler CType(target, System.Windows.Input.CommandBinding).Executed, AddressOf Me.SwitchDatabase_Executed
            Return
        End If
        If (connectionId = 5) Then
            Me.DetailLogBusyIndicator = CType(target, Telerik.Windows.Controls.RadBusyIndicator)
            Return
        End If
        If (connectionId = 6) Then
            Me.lblBusyTaskMessage = CType(target, System.Windows.Controls.TextBlock)
            Return
        End If
        If (connectionId = 7) Then
            Me.lblBusyProgressMessage = CType(target, System.Windows.Controls.TextBlock)
            Return
        End If
        If (connectionId = 8) Then
            Me.RibbonBar = CType(target, Telerik.Windows.Controls.RadRibbonView)
            AddHandler Me.RibbonBar.HelpRequested, AddressOf Me.HelpRequested
            Return
        End If
        If (connectionId = 9) Then
            Me.panelRecentDB = CType(target, System.Windows.Controls.StackPanel)
            Return
        End If
        If (connectionId = 10) Then
            Me.lbMRUList = CType(target, Telerik.Windows.Controls.RadListBox)
            Return
        End If
        If (connectionId = 11) Then
            Me.menuSwitchDB = CType(target, Telerik.Windows.Controls.RadRibbonBackstageItem)
            Return
        End If
        If (connectionId = 12) Then
            AddHandler CType(target, Telerik.Windows.Controls.RadRibbonButton).Click, AddressOf Me.Help_Click
            Return
        End If
        If (connectionId = 13) Then
            AddHandler CType(target, Telerik.Windows.Controls.RadRibbonButton).Click, AddressOf Me.About_Click
            Return
        End If
        If (connectionId = 14) Then
            Me.rrbWebSite = CType(target, Telerik.Windows.Controls.RadRibbonButton)
            AddHandler Me.rrbWebSite.Click, AddressOf Me.Website_Click
            Return
        End If
        If (connectionId = 15) Then
            Me.menuExit = CType(target, Telerik.Windows.Controls.RadRibbonBackstageItem)
            Return
        End If
        If (connectionId = 16) Then
            Me.tabMain = CType(target, Telerik.Windows.Controls.RadRibbonTab)
            Return
        End If
        If (connectionId = 17) Then
            Me.tabGroupJob = CType(target, Telerik.Windows.Controls.RadRibbonGroup)
            Return
        End If
        If (connectionId = 18) Then
            Me.rcbJobs = CType(target, Telerik.Windows.Controls.RadRibbonComboBox)
            AddHandler Me.rcbJobs.SelectionChanged, AddressOf Me.JobSelectionChanged
            Return
        End If
        If (connectionId = 19) Then
            Me.rddbFilterJobs = CType(target, Telerik.Windows.Controls.RadRibbonDropDownButton)
            Return
        End If
        If (connectionId = 20) Then
            Me.panelFilterJobs = CType(target, System.Windows.Controls.StackPanel)
            Return
        End If
        If (connectionId = 21) Then
            Me.cmbJobNameFilter = CType(target, Telerik.Windows.Controls.RadComboBox)
            AddHandler Me.cmbJobNameFilter.SelectionChanged, AddressOf Me.CancelSelection
            Return
        End If
        If (connectionId = 22) Then
            Me.cmbRelationNameFilter = CType(target, Telerik.Windows.Controls.RadComboBox)
            AddHandler Me.cmbRelationNameFilter.SelectionChanged, AddressOf Me.CancelSelection
            Return
        End If
        If (connectionId = 23) Then
            Me.rdtJobStartTime = CType(target, Telerik.Windows.Controls.RadDateTimePicker)
            Return
        End If
        If (connectionId = 24) Then
            Me.rdtJobEndTime = CType(target, Telerik.Windows.Controls.RadDateTimePicker)
            Return
        End If
        If (connectionId = 25) Then
            AddHandler CType(target, Telerik.Windows.Controls.RadButton).Click, AddressOf Me.ClearJobFilters_Click
            Return
        End If
        If (connectionId = 26) Then
            AddHandler CType(target, Telerik.Windows.Controls.RadButton).Click, AddressOf Me.SetJobFilter
            Return
        End If
        If (connectionId = 27) Then
            Me.rddbFilterDetails = CType(target, Telerik.Windows.Controls.RadRibbonDropDownButton)
            Return
        End If
        If (connectionId = 28) Then
            Me.panelFilterDetails = CType(target, System.Windows.Controls.StackPanel)
            Return
        End If
        If (connectionId = 29) Then
            Me.rcbJobFilter = CType(target, Telerik.Windows.Controls.RadComboBox)
            AddHandler Me.rcbJobFilter.SelectionChanged, AddressOf Me.CancelSelection
            Return
        End If
        If (connectionId = 30) Then
            Me.panelEndpointFilter = CType(target, System.Windows.Controls.StackPanel)
            Return
        End If
        If (connectionId = 31) Then
            Me.rcbEndpointFilter = CType(target, Telerik.Windows.Controls.RadComboBox)
            AddHandler Me.rcbEndpointFilter.SelectionChanged, AddressOf Me.CancelSelection
            Return
        End If
        If (connectionId = 32) Then
            Me.rdtLogStartDate = CType(target, Telerik.Windows.Controls.RadDateTimePicker)
            Return
        End If
        If (connectionId = 33) Then
            Me.rdtLogEndDate = CType(target, Telerik.Windows.Controls.RadDateTimePicker)
            Return
        End If
        If (connectionId = 34) Then
            Me.txtFileFilter = CType(target, System.Windows.Controls.TextBox)
            Return
        End If
        If (connectionId = 35) Then
            Me.grpDetailLevel = CType(target, System.Windows.Controls.GroupBox)
            Return
        End If
        If (connectionId = 36) Then
            Me.lbLevelOfDetails = CType(target, System.Windows.Controls.ListBox)
            AddHandler Me.lbLevelOfDetails.SelectionChanged, AddressOf Me.CancelSelection
            Return
        End If
        If (connectionId = 37) Then
            Me.panelEvents = CType(target, System.Windows.Controls.StackPanel)
            Return
        End If
        If (connectionId = 38) Then
            Me.chkAdds = CType(target, System.Windows.Controls.CheckBox)
            Return
        End If
        If (connectionId = 39) Then
            Me.chkReplaces = CType(target, System.Windows.Controls.CheckBox)
            Return
        End If
        If (connectionId = 40) Then
            Me.chkDeletes = CType(target, System.Windows.Controls.CheckBox)
            Return
        End If
        If (connectionId = 41) Then
            Me.chkAlters = CType(target, System.Windows.Controls.CheckBox)
            Return
        End If
        If (connectionId = 42) Then
            AddHandler CType(target, Telerik.Windows.Controls.RadButton).Click, AddressOf Me.ClearDetailFilters_Click
            Return
        End If
        If (connectionId = 43) Then
            AddHandler CType(target, Telerik.Windows.Controls.RadButton).Click, AddressOf Me.SetLogDetailsFilter
            Return
        End If
        If (connectionId = 44) Then
            Me.menuExport = CType(target, Telerik.Windows.Controls.RadRibbonButton)
            Return
        End If
        If (connectionId = 45) Then
            Me.rddDeleteLogs = CType(target, Telerik.Windows.Controls.RadRibbonDropDownButton)
            Return
        End If
        If (connectionId = 46) Then
            Me.panelLogMaint = CType(target, System.Windows.Controls.StackPanel)
            Return
        End If
        If (connectionId = 47) Then
            Me.rbDeleteJob = CType(target, System.Windows.Controls.RadioButton)
            Return
        End If
        If (connectionId = 48) Then
            Me.rbDeleteAll = CType(target, System.Windows.Controls.RadioButton)
            Return
        End If
        If (connectionId = 49) Then
            Me.rbDeleteByAge = CType(target, System.Windows.Controls.RadioButton)
            Return
        End If
        If (connectionId = 50) Then
            Me.chkDontDeleteUncsheduled = CType(target, System.Windows.Controls.CheckBox)
            Return
        End If
        If (connectionId = 51) Then
            Me.rcbLevelToDelete = CType(target, Telerik.Windows.Controls.RadComboBox)
            AddHandler Me.rcbLevelToDelete.SelectionChanged, AddressOf Me.CancelSelection
            Return
        End If
        If (connectionId = 52) Then
            AddHandler CType(target, Telerik.Windows.Controls.RadButton).Click, AddressOf Me.DeleteLogEntries_Click
            Return
        End If
        If (connectionId = 53) Then
            Me.ContentArea = CType(target, System.Windows.Controls.Grid)
            Return
        End If
        If (connectionId = 54) Then
            Me.rgvLog = CType(target, Telerik.Windows.Controls.RadGridView)
            AddHandler Me.rgvLog.Sorting, AddressOf Me.rgvLog_sorting
            Return
        End If
        If (connectionId = 55) Then
            Me.menuCopy = CType(target, System.Windows.Controls.MenuItem)
            Return
        End If
        Me._contentLoaded = True
    End Sub

    <System.Diagnostics.DebuggerNonUserCodeAttribute(),
     System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0"),
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)>
    Public Sub System_Windows_Markup_IStyleConnector_Connect(ByVal connectionId As Integer, ByVal target As Object) Implements System.Windows.Markup.IStyleConnector.Connect
        If (connectionId = 56) Then
            AddHandler CType(target, Telerik.Windows.Controls.RadButton).Click, AddressOf Me.btnCopyDetails_Click
        End If
    End Sub
End Class
