''' <summary>
''' Properties come from the Partial RelationRulePath declaration sharing this namespace.
''' </summary>
Partial Public Class RelationRulePath
End Class
