''' <summary>
''' Keeps RelationId and ScheduleId beside Overridable RelationRoot and Schedule properties, which a
''' derived class may override. No code here keeps the ids and objects consistent.
''' </summary>
Public Class JobDefinition
    Public Property AlterDate As DateTime
    Public Property AlterUser As String
    Public Property Flags As Int32
    Public Property JobStep As Int16
    Public Property RelationId As Int32
    Public Property ScheduleId As Int32
    Public Overridable Property RelationRoot As RelationRoot
    Public Overridable Property Schedule As Schedule
End Class
