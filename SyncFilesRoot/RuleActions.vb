' One rule outcome: the side each copy, move, delete or stamp step targets, starting at eNone,
' plus a log switch.
Namespace SyncFilesRoot
Class RuleActions
    Public CopyTo As RuleDefinition.DoToTypes
    Public MoveTo As RuleDefinition.DoToTypes
    Public DelFrom As RuleDefinition.DoToTypes
    Public StampAttr As RuleDefinition.DoToTypes
    Public StampCase As RuleDefinition.DoToTypes
    Public StampDate As RuleDefinition.DoToTypes
    Public Log As Boolean

End Class
End Namespace
