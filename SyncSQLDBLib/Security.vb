' Holds one security record's columns as plain properties: a group name, SID and integer
' Permissions, linked to other records by ScheduleId and DesktopFolderId.
Partial Public Class Security
    Public Property AlterDate As Date
    Public Property AlterUser As String
    Public Property DesktopFolderId As Integer
    Public Property Flags As Integer
    Public Property GroupName As String
    Public Property Permissions As Integer
    Public Property RelationId As Integer
    Public Property ScheduleId As Integer
    Public Property SecurityId As Integer
    Public Property SID As String

End Class
