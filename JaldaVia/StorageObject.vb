''' <summary>
''' Abstract base with no members, so only derived classes can be instantiated.
''' </summary>
Public MustInherit Class StorageObject

End Class
