''' <summary>
''' Properties come from the Partial RootPath declaration sharing this namespace.
''' </summary>
Public Class RootPath
End Class
