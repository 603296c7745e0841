''' <summary>
''' Properties come from the Partial RelationRulePath declaration sharing this namespace.
''' </summary>
Public Class RelationRulePath
End Class
