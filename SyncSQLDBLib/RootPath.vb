''' <summary>
''' Properties come from the Partial RootPath declaration sharing this namespace.
''' </summary>
Partial Public Class RootPath
End Class
