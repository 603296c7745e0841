' An Entity Framework DbContext that gives one DbSet per entity type of the SureSync database,
' with the model taken from mapping metadata rather than built from code. Either constructor picks
' the connection, and two read-only aliases hand back existing sets under other names.
Option Strict Off
Option Explicit On

Imports System.Data.Entity
Imports System.Data.Entity.Infrastructure

''' <summary>
''' Entity Framework applies this DbConfiguration class to the context.
''' </summary>
<DbConfigurationType(GetType(WelreRix.MELRADEXEntityConfiguration))>
Public Class SureSyncEntities
    Inherits DbContext

    Public Sub New()
        ' The "name=" form makes Entity Framework read the connection string from application
        ' configuration, and construction fails if that entry is missing.
        MyBase.New("name=SureSyncEntities")
    End Sub

    Public Sub New(ByVal ConnectionString As String)
        ' The argument may be a full connection string or a "name=" key, but it must carry model
        ' metadata, or model building falls through to OnModelCreating and throws.
        MyBase.New(ConnectionString)
    End Sub

    Protected Overrides Sub OnModelCreating(modelBuilder As DbModelBuilder)
        ' This runs only when Entity Framework would infer a model from code, so throwing stops a
        ' plain database connection string from silently producing a wrong model.
        Throw New UnintentionalCodeFirstException()
    End Sub

    ''' <summary>
    ''' DbContext fills these settable sets when it is constructed, and Overridable lets tests
    ''' substitute them.
    ''' </summary>
    Public Overridable Property AgentAdapters() As DbSet(Of AgentAdapter)
    Public Overridable Property AgentConfigs() As DbSet(Of AgentConfig)
    Public Overridable Property AgentConnections() As DbSet(Of AgentConnection)
    Public Overridable Property AlertDefns() As DbSet(Of AlertDefn)
    Public Overridable Property AlertFilters() As DbSet(Of AlertFilter)
    Public Overridable Property Alerts() As DbSet(Of Alert)
    Public Overridable Property ArchiveRuleIntervals() As DbSet(Of ArchiveRuleInterval)
    Public Overridable Property ArchiveRules() As DbSet(Of ArchiveRule)
    Public Overridable Property DesktopFolders() As DbSet(Of DesktopFolder)
    Public Overridable Property FileActions() As DbSet(Of FileAction)
    Public Overridable Property FileHistories() As DbSet(Of FileHistory)
    Public Overridable Property FtpProfiles() As DbSet(Of FtpProfile)
    Public Overridable Property JobDefinitions() As DbSet(Of JobDefinition)
    Public Overridable Property JobLogs() As DbSet(Of JobLog)
    Public Overridable Property Licenses() As DbSet(Of License)
    Public Overridable Property MonitorIntervals() As DbSet(Of MonitorInterval)
    Public Overridable Property Nodes() As DbSet(Of Node)
    Public Overridable Property Previews() As DbSet(Of Preview)
    Public Overridable Property PriorityDefinitions() As DbSet(Of PriorityDefinition)
    Public Overridable Property Queues() As DbSet(Of Queue)
    Public Overridable Property RelationRulePaths() As DbSet(Of RelationRulePath)
    Public Overridable Property RelationRules() As DbSet(Of RelationRule)
    Public Overridable Property RootPaths() As DbSet(Of RootPath)
    Public Overridable Property Securities() As DbSet(Of Security)
    Public Overridable Property Servers() As DbSet(Of Server)
    Public Overridable Property SmtpProfiles() As DbSet(Of SmtpProfile)
    Public Overridable Property MELRADEX_Controls() As DbSet(Of MELRADEX_Control)
    Public Overridable Property RelationRoots() As DbSet(Of RelationRoot)
    Public Overridable Property Schedules() As DbSet(Of Schedule)
    Public Overridable Property JobStatistics() As DbSet(Of JobStatistic)
    Public Overridable Property RootCheckpoints() As DbSet(Of RootCheckpoint)
    Public Overridable Property QueuedScans() As DbSet(Of QueuedScan)

    ''' <summary>
    ''' Older names of two of the sets above: the control values and the jobs (relation roots).
    ''' </summary>
    Public ReadOnly Property SPI_Controls() As DbSet(Of MELRADEX_Control)
        Get
            ' Returns the same set instance, so queries and tracked changes made through either
            ' name share one table and one change tracker.
            Return MELRADEX_Controls
        End Get
    End Property
    Public ReadOnly Property RelationJobs() As DbSet(Of RelationRoot)
        Get
            ' Works like SPI_Controls: both names reach the same set.
            Return RelationRoots
        End Get
    End Property

End Class
