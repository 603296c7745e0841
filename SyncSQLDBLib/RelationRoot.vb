''' <summary>
''' Holds one relation's settings, run statistics and busy-state fields as plain properties, plus
''' five Overridable properties that reference other entity types. The scalar properties carry no
''' logic, and the only state set at construction is the four collections, each starting as an empty
''' HashSet.
''' </summary>
Public Class RelationRoot
    Public Property AlterDate As Date
    Public Property AlterUser As String
    Public Property BusyAgentId As String
    Public Property BusyExecId As Integer
    Public Property BusyMachine As String
    Public Property BusyProcessId As Integer
    Public Property BusyScheduleId As Integer
    Public Property Compression As Integer
    Public Property DesktopFolderId As Integer
    Public Property Encryption As Integer
    Public Property Flags As Integer
    Public Property IsLPJob As Boolean
    Public Property LastBlocksize As Integer
    Public Property LastBytesPerSecond As Double
    ''' <summary>
    ''' LastCompleted and LastFullScanDate can be Nothing for a run that never happened, while
    ''' LastExecuted and ScanSecurDate fall back to Date.MinValue.
    ''' </summary>
    Public Property LastCompleted As Nullable(Of Date)
    Public Property LastDuration As Double
    Public Property LastExecuted As Date
    Public Property LastFullScanDate As Nullable(Of Date)
    Public Property LastFullScanDuration As Double
    Public Property LastFullScanFiles As Integer
    Public Property LastNumFiles As Integer
    Public Property LastNumScanned As Integer
    Public Property LastScheduleId As Integer
    Public Property MaxDeletesCancel As Integer
    Public Property MaxDeletesWarning As Integer
    Public Property NextFileId As Integer
    Public Property NextNodeId As Integer
    Public Property NextSecurityId As Integer
    Public Property PriorityId As Integer
    Public Property RelationDesc As String
    Public Property RelationId As Integer
    Public Property RelationName As String
    Public Property RetryFileCount As Short
    Public Property RetryFileWait As Double
    Public Property ScanSecurDate As Date
    Public Property SchedulerUsed As String
    Public Property UserId As String

    ''' <summary>
    ''' Overridable lets a derived type replace these accessors, and DesktopFolder has no
    ''' initializer, so it stays Nothing until assigned.
    ''' </summary>
    Public Overridable Property DesktopFolder As DesktopFolder
    ''' <summary>
    ''' Each collection is created per instance, so items can be added to a new RelationRoot without
    ''' a null check, and a HashSet keeps one entry per equal item, so adding the same instance
    ''' twice has no effect.
    ''' </summary>
    Public Overridable Property JobDefinitions As ICollection(Of JobDefinition) = New HashSet(Of JobDefinition)
    Public Overridable Property RelationRulePaths As ICollection(Of RelationRulePath) = New HashSet(Of RelationRulePath)
    Public Overridable Property RelationRules As ICollection(Of RelationRule) = New HashSet(Of RelationRule)
    Public Overridable Property RootPaths As ICollection(Of RootPath) = New HashSet(Of RootPath)

End Class
