' Holds the columns of one schedule record as plain auto-properties, together with a linked
' desktop folder and collections of job definitions and monitor intervals. The constructor fills
' both collections with empty HashSets, so callers can add items right after New without a null
' check, while DesktopFolder stays Nothing until something assigns it. The navigation properties
' are Overridable, so a derived type can replace them.
Partial Public Class Schedule
    Public Sub New()
        ' A HashSet ignores an item equal to one it already holds, so adding the same job
        ' definition twice leaves one entry.
        Me.JobDefinitions = New HashSet(Of JobDefinition)()
        Me.MonitorIntervals = New HashSet(Of MonitorInterval)()
    End Sub


    Public Property AlterDate As Date
    Public Property AlterUser As String
    Public Property BusyAgentId As String
    Public Property BusyMachine As String
    Public Property BusyProcessId As Integer
    Public Property [Days] As String
    Public Property [Description] As String
    ''' <summary>
    ''' Nothing in this class links this Id to the DesktopFolder property, so setting one leaves the
    ''' other unchanged.
    ''' </summary>
    Public Property DesktopFolderId As Integer
    Public Property EventLogLevel As Short
    Public Property ExecId As Integer
    Public Property FailCount As Short
    Public Property FilterFileSize As Decimal
    Public Property Flags As Integer
    Public Property JobKey As String
    Public Property LastBytesPerSecond As Double
    Public Property LastCompleted As Date
    Public Property LastDuration As Double
    Public Property LastNumFiles As Integer
    Public Property LastNumFilesScanned As Integer
    Public Property LastStarted As Date
    Public Property LoggingLevel As Short
    Public Property LogPath As String
    Public Property MaxErrorForScript As Short
    Public Property Months As String
    Public Property NextExecution As Date
    Public Property NextSchedExec As Date
    Public Property NextSecurityId As Integer
    Public Property PriorityId As Integer
    ''' <summary>
    ''' This is the only nullable Id, so it can hold Nothing, while the other Integer Ids and all
    ''' Date fields fall back to their type defaults.
    ''' </summary>
    Public Property PrimaryScheduleId As Integer?
    Public Property Repeat As Byte
    Public Property RepeatInterval As Double
    Public Property RepeatUntil As Double
    Public Property RetryCount As Short
    Public Property RetryWait As Double
    Public Property RunTime As Double
    Public Property SchedInterval As Byte
    Public Property SchedServer As String
    Public Property ScheduleId As Integer
    Public Property ScheduleName As String
    Public Property SchedulerUsed As String
    Public Property ScheduleType As Byte
    Public Property ScriptOnFinish As String
    Public Property ScriptOnStart As String
    Public Property ScriptWait As Double
    Public Property StatsResetInterval As Double
    Public Property Status As String
    Public Property Terminate As Date
    Public Property UserId As String
    Public Property Weekdays As String
    Public Property Weeks As String

    Public Overridable Property DesktopFolder As DesktopFolder
    Public Overridable Property JobDefinitions As ICollection(Of JobDefinition)
    Public Overridable Property MonitorIntervals As ICollection(Of MonitorInterval)

End Class
