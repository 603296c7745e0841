''' <summary>
''' A plain data holder with no logic: StartTime and EndTime are Doubles, and AlterDate is nullable.
''' Schedule is Overridable, so a derived class may replace its accessors.
''' </summary>
Public Class MonitorInterval

    Public Property AlterDate As DateTime?
    Public Property AlterUser As String
    Public Property EndTime As Double
    Public Property FilterFileSize As Decimal
    Public Property Flags As Integer
    Public Property IntervalId As Integer
    Public Property PriorityId As Integer
    Public Property ScheduleId As Integer
    Public Property StartTime As Double
    Public Property Weekdays As String

    Public Overridable Property Schedule As Schedule
End Class
