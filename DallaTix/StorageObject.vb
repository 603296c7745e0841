''' <summary>
''' Abstract base with no members; it can only be inherited, never instantiated.
''' </summary>
Public MustInherit Class StorageObject
End Class
