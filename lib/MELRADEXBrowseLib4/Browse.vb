''' <summary>One browse session of the file-IO service (FileIOService's BrowseItem holds it).</summary>
Public Class Browse
End Class
