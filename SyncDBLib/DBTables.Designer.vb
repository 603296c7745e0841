Partial Public Class DBTables
    Inherits Global.System.Data.DataSet
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
    Protected Overrides Sub ReadXmlSerializable(ByVal reader As Global.System.Xml.XmlReader)
        If (Me.DetermineSchemaSerializationMode(reader) = Global.System.Data.SchemaSerializationMode.IncludeSchema) Then
            Me.Reset
            Dim ds As Global.System.Data.DataSet = New Global.System.Data.DataSet()
            ds.ReadXml(reader)
            If (Not (ds.Tables("AgentAdapters")) Is Nothing) Then
                MyBase.Tables.Add(New AgentAdaptersDataTable(ds.Tables("AgentAdapters")))
            End If
            If (Not (ds.Tables("MELRADEX_Control")) Is Nothing) Then
                MyBase.Tables.Add(New MELRADEX_ControlDataTable(ds.Tables("MELRADEX_Control")))
            End If
            If (Not (ds.Tables("AgentConfigs")) Is Nothing) Then
                MyBase.Tables.Add(New AgentConfigsDataTable(ds.Tables("AgentConfigs")))
            End If
            If (Not (ds.Tables("AgentConnections")) Is Nothing) Then
                MyBase.Tables.Add(New AgentConnectionsDataTable(ds.Tables("AgentConnections")))
            End If
            If (Not (ds.Tables("AlertDefns")) Is Nothing) Then
                MyBase.Tables.Add(New AlertDefnsDataTable(ds.Tables("AlertDefns")))
            End If
            If (Not (ds.Tables("ArchiveRuleIntervals")) Is Nothing) Then
                MyBase.Tables.Add(New ArchiveRuleIntervalsDataTable(ds.Tables("ArchiveRuleIntervals")))
            End If
            If (Not (ds.Tables("ArchiveRules")) Is Nothing) Then
                MyBase.Tables.Add(New ArchiveRulesDataTable(ds.Tables("ArchiveRules")))
            End If
            If (Not (ds.Tables("DesktopFolders")) Is Nothing) Then
                MyBase.Tables.Add(New DesktopFoldersDataTable(ds.Tables("DesktopFolders")))
            End If
            If (Not (ds.Tables("FileActions")) Is Nothing) Then
                MyBase.Tables.Add(New FileActionsDataTable(ds.Tables("FileActions")))
            End If
            If (Not (ds.Tables("FileHistory")) Is Nothing) Then
                MyBase.Tables.Add(New FileHistoryDataTable(ds.Tables("FileHistory")))
            End If
            If (Not (ds.Tables("JobDefinitions")) Is Nothing) Then
                MyBase.Tables.Add(New JobDefinitionsDataTable(ds.Tables("JobDefinitions")))
            End If
            If (Not (ds.Tables("JobStatistics")) Is Nothing) Then
                MyBase.Tables.Add(New JobStatisticsDataTable(ds.Tables("JobStatistics")))
            End If
            If (Not (ds.Tables("Licenses")) Is Nothing) Then
                MyBase.Tables.Add(New LicensesDataTable(ds.Tables("Licenses")))
            End If
            If (Not (ds.Tables("MonitorIntervals")) Is Nothing) Then
                MyBase.Tables.Add(New MonitorIntervalsDataTable(ds.Tables("MonitorIntervals")))
            End If
            If (Not (ds.Tables("Nodes")) Is Nothing) Then
                MyBase.Tables.Add(New NodesDataTable(ds.Tables("Nodes")))
            End If
            If (Not (ds.Tables("Preview")) Is Nothing) Then
                MyBase.Tables.Add(New PreviewDataTable(ds.Tables("Preview")))
            End If
            If (Not (ds.Tables("PriorityDefinitions")) Is Nothing) Then
                MyBase.Tables.Add(New PriorityDefinitionsDataTable(ds.Tables("PriorityDefinitions")))
            End If
            If (Not (ds.Tables("Queue")) Is Nothing) Then
                MyBase.Tables.Add(New QueueDataTable(ds.Tables("Queue")))
            End If
            If (Not (ds.Tables("RelationRoots")) Is Nothing) Then
                MyBase.Tables.Add(New RelationRootsDataTable(ds.Tables("RelationRoots")))
            End If
            If (Not (ds.Tables("RelationRulePaths")) Is Nothing) Then
                MyBase.Tables.Add(New RelationRulePathsDataTable(ds.Tables("RelationRulePaths")))
            End If
            If (Not (ds.Tables("RelationRules")) Is Nothing) Then
                MyBase.Tables.Add(New RelationRulesDataTable(ds.Tables("RelationRules")))
            End If
            If (Not (ds.Tables("Security")) Is Nothing) Then
                MyBase.Tables.Add(New SecurityDataTable(ds.Tables("Security")))
            End If
            If (Not (ds.Tables("Servers")) Is Nothing) Then
                MyBase.Tables.Add(New ServersDataTable(ds.Tables("Servers")))
            End If
            If (Not (ds.Tables("SmtpProfiles")) Is Nothing) Then
                MyBase.Tables.Add(New SmtpProfilesDataTable(ds.Tables("SmtpProfiles")))
            End If
            If (Not (ds.Tables("JobLog")) Is Nothing) Then
                MyBase.Tables.Add(New JobLogDataTable(ds.Tables("JobLog")))
            End If
            If (Not (ds.Tables("FtpProfiles")) Is Nothing) Then
                MyBase.Tables.Add(New FtpProfilesDataTable(ds.Tables("FtpProfiles")))
            End If
            If (Not (ds.Tables("Alerts")) Is Nothing) Then
                MyBase.Tables.Add(New AlertsDataTable(ds.Tables("Alerts")))
            End If
            If (Not (ds.Tables("AlertFilters")) Is Nothing) Then
                MyBase.Tables.Add(New AlertFiltersDataTable(ds.Tables("AlertFilters")))
            End If
            If (Not (ds.Tables("Schedules")) Is Nothing) Then
                MyBase.Tables.Add(New SchedulesDataTable(ds.Tables("Schedules")))
            End If
            If (Not (ds.Tables("RootPaths")) Is Nothing) Then
                MyBase.Tables.Add(New RootPathsDataTable(ds.Tables("RootPaths")))
            End If
            Me.DataSetName = ds.DataSetName
            Me.Prefix = ds.Prefix
            Me.Namespace = ds.Namespace
            Me.Locale = ds.Locale
            Me.CaseSensitive = ds.CaseSensitive
            Me.EnforceConstraints = ds.EnforceConstraints
            Me.Merge(ds, false, Global.System.Data.MissingSchemaAction.Add)
            Me.InitVars
        Else
            Me.ReadXml(reader)
            Me.InitVars
        End If
    End Sub
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
    Protected Overrides Function GetSchemaSerializable() As Global.System.Xml.Schema.XmlSchema
        Dim stream As Global.System.IO.MemoryStream = New Global.System.IO.MemoryStream()
        Me.WriteXmlSchema(New Global.System.Xml.XmlTextWriter(stream, Nothing))
        stream.Position = 0
        Return Global.System.Xml.Schema.XmlSchema.Read(New Global.System.Xml.XmlTextReader(stream), Nothing)
    End Function
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
    Friend Overloads Sub InitVars()
        Me.InitVars(true)
    End Sub
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
    Friend Overloads Sub InitVars(ByVal initTable As Boolean)
        Me.tableAgentAdapters = CType(MyBase.Tables("AgentAdapters"),AgentAdaptersDataTable)
        If (initTable = true) Then
            If (Not (Me.tableAgentAdapters) Is Nothing) Then
                Me.tableAgentAdapters.InitVars
            End If
        End If
        Me.tableMELRADEX_Control = CType(MyBase.Tables("MELRADEX_Control"),MELRADEX_ControlDataTable)
        If (initTable = true) Then
            If (Not (Me.tableMELRADEX_Control) Is Nothing) Then
                Me.tableMELRADEX_Control.InitVars
            End If
        End If
        Me.tableAgentConfigs = CType(MyBase.Tables("AgentConfigs"),AgentConfigsDataTable)
        If (initTable = true) Then
            If (Not (Me.tableAgentConfigs) Is Nothing) Then
                Me.tableAgentConfigs.InitVars
            End If
        End If
        Me.tableAgentConnections = CType(MyBase.Tables("AgentConnections"),AgentConnectionsDataTable)
        If (initTable = true) Then
            If (Not (Me.tableAgentConnections) Is Nothing) Then
                Me.tableAgentConnections.InitVars
            End If
        End If
        Me.tableAlertDefns = CType(MyBase.Tables("AlertDefns"),AlertDefnsDataTable)
        If (initTable = true) Then
            If (Not (Me.tableAlertDefns) Is Nothing) Then
                Me.tableAlertDefns.InitVars
            End If
        End If
        Me.tableArchiveRuleIntervals = CType(MyBase.Tables("ArchiveRuleIntervals"),ArchiveRuleIntervalsDataTable)
        If (initTable = true) Then
            If (Not (Me.tableArchiveRuleIntervals) Is Nothing) Then
                Me.tableArchiveRuleIntervals.InitVars
            End If
        End If
        Me.tableArchiveRules = CType(MyBase.Tables("ArchiveRules"),ArchiveRulesDataTable)
        If (initTable = true) Then
            If (Not (Me.tableArchiveRules) Is Nothing) Then
                Me.tableArchiveRules.InitVars
            End If
        End If
        Me.tableDesktopFolders = CType(MyBase.Tables("DesktopFolders"),DesktopFoldersDataTable)
        If (initTable = true) Then
            If (Not (Me.tableDesktopFolders) Is Nothing) Then
                Me.tableDesktopFolders.InitVars
            End If
        End If
        Me.tableFileActions = CType(MyBase.Tables("FileActions"),FileActionsDataTable)
        If (initTable = true) Then
            If (Not (Me.tableFileActions) Is Nothing) Then
                Me.tableFileActions.InitVars
            End If
        End If
        Me.tableFileHistory = CType(MyBase.Tables("FileHistory"),FileHistoryDataTable)
        If (initTable = true) Then
            If (Not (Me.tableFileHistory) Is Nothing) Then
                Me.tableFileHistory.InitVars
            End If
        End If
        Me.tableJobDefinitions = CType(MyBase.Tables("JobDefinitions"),JobDefinitionsDataTable)
        If (initTable = true) Then
            If (Not (Me.tableJobDefinitions) Is Nothing) Then
                Me.tableJobDefinitions.InitVars
            End If
        End If
        Me.tableJobStatistics = CType(MyBase.Tables("JobStatistics"),JobStatisticsDataTable)
        If (initTable = true) Then
            If (Not (Me.tableJobStatistics) Is Nothing) Then
                Me.tableJobStatistics.InitVars
            End If
        End If
        Me.tableLicenses = CType(MyBase.Tables("Licenses"),LicensesDataTable)
        If (initTable = true) Then
            If (Not (Me.tableLicenses) Is Nothing) Then
                Me.tableLicenses.InitVars
            End If
        End If
        Me.tableMonitorIntervals = CType(MyBase.Tables("MonitorIntervals"),MonitorIntervalsDataTable)
        If (initTable = true) Then
            If (Not (Me.tableMonitorIntervals) Is Nothing) Then
                Me.tableMonitorIntervals.InitVars
            End If
        End If
        Me.tableNodes = CType(MyBase.Tables("Nodes"),NodesDataTable)
        If (initTable = true) Then
            If (Not (Me.tableNodes) Is Nothing) Then
                Me.tableNodes.InitVars
            End If
        End If
        Me.tablePreview = CType(MyBase.Tables("Preview"),PreviewDataTable)
        If (initTable = true) Then
            If (Not (Me.tablePreview) Is Nothing) Then
                Me.tablePreview.InitVars
            End If
        End If
        Me.tablePriorityDefinitions = CType(MyBase.Tables("PriorityDefinitions"),PriorityDefinitionsDataTable)
        If (initTable = true) Then
            If (Not (Me.tablePriorityDefinitions) Is Nothing) Then
                Me.tablePriorityDefinitions.InitVars
            End If
        End If
        Me.tableQueue = CType(MyBase.Tables("Queue"),QueueDataTable)
        If (initTable = true) Then
            If (Not (Me.tableQueue) Is Nothing) Then
                Me.tableQueue.InitVars
            End If
        End If
        Me.tableRelationRoots = CType(MyBase.Tables("RelationRoots"),RelationRootsDataTable)
        If (initTable = true) Then
            If (Not (Me.tableRelationRoots) Is Nothing) Then
                Me.tableRelationRoots.InitVars
            End If
        End If
        Me.tableRelationRulePaths = CType(MyBase.Tables("RelationRulePaths"),RelationRulePathsDataTable)
        If (initTable = true) Then
            If (Not (Me.tableRelationRulePaths) Is Nothing) Then
                Me.tableRelationRulePaths.InitVars
            End If
        End If
        Me.tableRelationRules = CType(MyBase.Tables("RelationRules"),RelationRulesDataTable)
        If (initTable = true) Then
            If (Not (Me.tableRelationRules) Is Nothing) Then
                Me.tableRelationRules.InitVars
            End If
        End If
        Me.tableSecurity = CType(MyBase.Tables("Security"),SecurityDataTable)
        If (initTable = true) Then
            If (Not (Me.tableSecurity) Is Nothing) Then
                Me.tableSecurity.InitVars
            End If
        End If
        Me.tableServers = CType(MyBase.Tables("Servers"),ServersDataTable)
        If (initTable = true) Then
            If (Not (Me.tableServers) Is Nothing) Then
                Me.tableServers.InitVars
            End If
        End If
        Me.tableSmtpProfiles = CType(MyBase.Tables("SmtpProfiles"),SmtpProfilesDataTable)
        If (initTable = true) Then
            If (Not (Me.tableSmtpProfiles) Is Nothing) Then
                Me.tableSmtpProfiles.InitVars
            End If
        End If
        Me.tableJobLog = CType(MyBase.Tables("JobLog"),JobLogDataTable)
        If (initTable = true) Then
            If (Not (Me.tableJobLog) Is Nothing) Then
                Me.tableJobLog.InitVars
            End If
        End If
        Me.tableFtpProfiles = CType(MyBase.Tables("FtpProfiles"),FtpProfilesDataTable)
        If (initTable = true) Then
            If (Not (Me.tableFtpProfiles) Is Nothing) Then
                Me.tableFtpProfiles.InitVars
            End If
        End If
        Me.tableAlerts = CType(MyBase.Tables("Alerts"),AlertsDataTable)
        If (initTable = true) Then
            If (Not (Me.tableAlerts) Is Nothing) Then
                Me.tableAlerts.InitVars
            End If
        End If
        Me.tableAlertFilters = CType(MyBase.Tables("AlertFilters"),AlertFiltersDataTable)
        If (initTable = true) Then
            If (Not (Me.tableAlertFilters) Is Nothing) Then
                Me.tableAlertFilters.InitVars
            End If
        End If
        Me.tableSchedules = CType(MyBase.Tables("Schedules"),SchedulesDataTable)
        If (initTable = true) Then
            If (Not (Me.tableSchedules) Is Nothing) Then
                Me.tableSchedules.InitVars
            End If
        End If
        Me.tableRootPaths = CType(MyBase.Tables("RootPaths"),RootPathsDataTable)
        If (initTable = true) Then
            If (Not (Me.tableRootPaths) Is Nothing) Then
                Me.tableRootPaths.InitVars
            End If
        End If
        Me.relationServersAgentConfigs = Me.Relations("ServersAgentConfigs")
        Me.relationArchiveRulesArchiveRuleIntervals = Me.Relations("ArchiveRulesArchiveRuleIntervals")
        Me._relation_58229F12_ACF9_11D3_9BE8_0050DA6BFA5E_ = Me.Relations("{58229F12-ACF9-11D3-9BE8-0050DA6BFA5E}")
        Me._relation_58229F13_ACF9_11D3_9BE8_0050DA6BFA5E_ = Me.Relations("{58229F13-ACF9-11D3-9BE8-0050DA6BFA5E}")
        Me._relation_58229F14_ACF9_11D3_9BE8_0050DA6BFA5E_ = Me.Relations("{58229F14-ACF9-11D3-9BE8-0050DA6BFA5E}")
        Me.relationRelationRoots_RootPaths = Me.Relations("RelationRoots_RootPaths")
    End Sub
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
    Private Sub InitClass()
        Me.DataSetName = "DBTables"
        Me.Prefix = ""
        Me.Namespace = "http://tempuri.org/DBTables.xsd"
        Me.EnforceConstraints = true
        Me.SchemaSerializationMode = Global.System.Data.SchemaSerializationMode.IncludeSchema
        Me.tableAgentAdapters = New AgentAdaptersDataTable()
        MyBase.Tables.Add(Me.tableAgentAdapters)
        Me.tableMELRADEX_Control = New MELRADEX_ControlDataTable()
        MyBase.Tables.Add(Me.tableMELRADEX_Control)
        Me.tableAgentConfigs = New AgentConfigsDataTable()
        MyBase.Tables.Add(Me.tableAgentConfigs)
        Me.tableAgentConnections = New AgentConnectionsDataTable()
        MyBase.Tables.Add(Me.tableAgentConnections)
        Me.tableAlertDefns = New AlertDefnsDataTable()
        MyBase.Tables.Add(Me.tableAlertDefns)
        Me.tableArchiveRuleIntervals = New ArchiveRuleIntervalsDataTable()
        MyBase.Tables.Add(Me.tableArchiveRuleIntervals)
        Me.tableArchiveRules = New ArchiveRulesDataTable()
        MyBase.Tables.Add(Me.tableArchiveRules)
        Me.tableDesktopFolders = New DesktopFoldersDataTable()
        MyBase.Tables.Add(Me.tableDesktopFolders)
        Me.tableFileActions = New FileActionsDataTable()
        MyBase.Tables.Add(Me.tableFileActions)
        Me.tableFileHistory = New FileHistoryDataTable()
        MyBase.Tables.Add(Me.tableFileHistory)
        Me.tableJobDefinitions = New JobDefinitionsDataTable()
        MyBase.Tables.Add(Me.tableJobDefinitions)
        Me.tableJobStatistics = New JobStatisticsDataTable()
        MyBase.Tables.Add(Me.tableJobStatistics)
        Me.tableLicenses = New LicensesDataTable()
        MyBase.Tables.Add(Me.tableLicenses)
        Me.tableMonitorIntervals = New MonitorIntervalsDataTable()
        MyBase.Tables.Add(Me.tableMonitorIntervals)
        Me.tableNodes = New NodesDataTable()
        MyBase.Tables.Add(Me.tableNodes)
        Me.tablePreview = New PreviewDataTable()
        MyBase.Tables.Add(Me.tablePreview)
        Me.tablePriorityDefinitions = New PriorityDefinitionsDataTable()
        MyBase.Tables.Add(Me.tablePriorityDefinitions)
        Me.tableQueue = New QueueDataTable()
        MyBase.Tables.Add(Me.tableQueue)
        Me.tableRelationRoots = New RelationRootsDataTable()
        MyBase.Tables.Add(Me.tableRelationRoots)
        Me.tableRelationRulePaths = New RelationRulePathsDataTable()
        MyBase.Tables.Add(Me.tableRelationRulePaths)
        Me.tableRelationRules = New RelationRulesDataTable()
        MyBase.Tables.Add(Me.tableRelationRules)
        Me.tableSecurity = New SecurityDataTable()
        MyBase.Tables.Add(Me.tableSecurity)
        Me.tableServers = New ServersDataTable()
        MyBase.Tables.Add(Me.tableServers)
        Me.tableSmtpProfiles = New SmtpProfilesDataTable()
        MyBase.Tables.Add(Me.tableSmtpProfiles)
        Me.tableJobLog = New JobLogDataTable()
        MyBase.Tables.Add(Me.tableJobLog)
        Me.tableFtpProfiles = New FtpProfilesDataTable()
        MyBase.Tables.Add(Me.tableFtpProfiles)
        Me.tableAlerts = New AlertsDataTable()
        MyBase.Tables.Add(Me.tableAlerts)
        Me.tableAlertFilters = New AlertFiltersDataTable()
        MyBase.Tables.Add(Me.tableAlertFilters)
        Me.tableSchedules = New SchedulesDataTable()
        MyBase.Tables.Add(Me.tableSchedules)
        Me.tableRootPaths = New RootPathsDataTable()
        MyBase.Tables.Add(Me.tableRootPaths)
        Me.relationServersAgentConfigs = New Global.System.Data.DataRelation("ServersAgentConfigs", New Global.System.Data.DataColumn() {Me.tableServers.ServerIdColumn}, New Global.System.Data.DataColumn() {Me.tableAgentConfigs.AgentIdColumn}, false)
        Me.Relations.Add(Me.relationServersAgentConfigs)
        Me.relationArchiveRulesArchiveRuleIntervals = New Global.System.Data.DataRelation("ArchiveRulesArchiveRuleIntervals", New Global.System.Data.DataColumn() {Me.tableArchiveRules.ArchiveRuleIdColumn}, New Global.System.Data.DataColumn() {Me.tableArchiveRuleIntervals.ArchiveRuleIdColumn}, false)
        Me.Relations.Add(Me.relationArchiveRulesArchiveRuleIntervals)
        Me._relation_58229F12_ACF9_11D3_9BE8_0050DA6BFA5E_ = New Global.System.Data.DataRelation("{58229F12-ACF9-11D3-9BE8-0050DA6BFA5E}", New Global.System.Data.DataColumn() {Me.tableRelationRoots.RelationIdColumn}, New Global.System.Data.DataColumn() {Me.tableJobDefinitions.RelationIdColumn}, false)
        Me.Relations.Add(Me._relation_58229F12_ACF9_11D3_9BE8_0050DA6BFA5E_)
        Me._relation_58229F13_ACF9_11D3_9BE8_0050DA6BFA5E_ = New Global.System.Data.DataRelation("{58229F13-ACF9-11D3-9BE8-0050DA6BFA5E}", New Global.System.Data.DataColumn() {Me.tableRelationRoots.RelationIdColumn}, New Global.System.Data.DataColumn() {Me.tableRelationRulePaths.RelationIdColumn}, false)
        Me.Relations.Add(Me._relation_58229F13_ACF9_11D3_9BE8_0050DA6BFA5E_)
        Me._relation_58229F14_ACF9_11D3_9BE8_0050DA6BFA5E_ = New Global.System.Data.DataRelation("{58229F14-ACF9-11D3-9BE8-0050DA6BFA5E}", New Global.System.Data.DataColumn() {Me.tableRelationRoots.RelationIdColumn}, New Global.System.Data.DataColumn() {Me.tableRelationRules.RelationIdColumn}, false)
        Me.Relations.Add(Me._relation_58229F14_ACF9_11D3_9BE8_0050DA6BFA5E_)
        Me.relationRelationRoots_RootPaths = New Global.System.Data.DataRelation("RelationRoots_RootPaths", New Global.System.Data.DataColumn() {Me.tableRelationRoots.RelationIdColumn}, New Global.System.Data.DataColumn() {Me.tableRootPaths.RelationIdColumn}, false)
        Me.Relations.Add(Me.relationRelationRoots_RootPaths)
    End Sub
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
    Private Function ShouldSerializeAgentAdapters() As Boolean
        Return false
    End Function
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
    Private Function ShouldSerializeMELRADEX_Control() As Boolean
        Return false
    End Function
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
    Private Function ShouldSerializeAgentConfigs() As Boolean
        Return false
    End Function
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
    Private Function ShouldSerializeAgentConnections() As Boolean
        Return false
    End Function
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
    Private Function ShouldSerializeAlertDefns() As Boolean
        Return false
    End Function
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
    Private Function ShouldSerializeArchiveRuleIntervals() As Boolean
        Return false
    End Function
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
    Private Function ShouldSerializeArchiveRules() As Boolean
        Return false
    End Function
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
    Private Function ShouldSerializeDesktopFolders() As Boolean
        Return false
    End Function
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
    Private Function ShouldSerializeFileActions() As Boolean
        Return false
    End Function
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
    Private Function ShouldSerializeFileHistory() As Boolean
        Return false
    End Function
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
    Private Function ShouldSerializeJobDefinitions() As Boolean
        Return false
    End Function
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
    Private Function ShouldSerializeJobStatistics() As Boolean
        Return false
    End Function
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
    Private Function ShouldSerializeLicenses() As Boolean
        Return false
    End Function
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
    Private Function ShouldSerializeMonitorIntervals() As Boolean
        Return false
    End Function
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
    Private Function ShouldSerializeNodes() As Boolean
        Return false
    End Function
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
    Private Function ShouldSerializePreview() As Boolean
        Return false
    End Function
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
    Private Function ShouldSerializePriorityDefinitions() As Boolean
        Return false
    End Function
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
    Private Function ShouldSerializeQueue() As Boolean
        Return false
    End Function
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
    Private Function ShouldSerializeRelationRoots() As Boolean
        Return false
    End Function
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
    Private Function ShouldSerializeRelationRulePaths() As Boolean
        Return false
    End Function
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
    Private Function ShouldSerializeRelationRules() As Boolean
        Return false
    End Function
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
    Private Function ShouldSerializeSecurity() As Boolean
        Return false
    End Function
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
    Private Function ShouldSerializeServers() As Boolean
        Return false
    End Function
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
    Private Function ShouldSerializeSmtpProfiles() As Boolean
        Return false
    End Function
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
    Private Function ShouldSerializeJobLog() As Boolean
        Return false
    End Function
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
    Private Function ShouldSerializeFtpProfiles() As Boolean
        Return false
    End Function
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
    Private Function ShouldSerializeAlerts() As Boolean
        Return false
    End Function
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
    Private Function ShouldSerializeAlertFilters() As Boolean
        Return false
    End Function
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
    Private Function ShouldSerializeSchedules() As Boolean
        Return false
    End Function
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
    Private Function ShouldSerializeRootPaths() As Boolean
        Return false
    End Function
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
    Private Sub SchemaChanged(ByVal sender As Object, ByVal e As Global.System.ComponentModel.CollectionChangeEventArgs)
        If (e.Action = Global.System.ComponentModel.CollectionChangeAction.Remove) Then
            Me.InitVars
        End If
    End Sub
    
End Class
