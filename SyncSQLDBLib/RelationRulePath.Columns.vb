' Stores one rule path's column values as auto-properties with no logic. RelationRoot alone is
' Overridable, and it is not kept in step with RelationId.
Partial Public Class RelationRulePath

    Public Property Action As Byte
    Public Property AlterDate As Date
    Public Property AlterUser As String
    Public Property Flags As Integer
    Public Property RelationId As Integer
    Public Property RootNumber As Short
    Public Property RootPathId As Guid
    Public Property RuleNumber As Short
    Public Overridable Property RelationRoot As RelationRoot

End Class
