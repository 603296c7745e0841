''' <summary>
''' Members are added by the Partial RelationRule declaration in this namespace.
''' </summary>
Partial Public Class RelationRule
End Class
