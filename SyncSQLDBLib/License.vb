''' <summary>
''' A plain data holder of five settable properties, with no behavior or validation.
''' </summary>
Public Class License
    Public Property AlterDate As DateTime
    Public Property AlterUser As String
    Public Property Flags As Integer
    Public Property License1 As String
    Public Property Serial As String
End Class
