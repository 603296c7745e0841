''' <summary>
''' One network adapter of an agent, a row of AgentAdapters.
''' </summary>
Public Class AgentAdapter
    Public Property AdapterId As String
    Public Property AdapterName As String
    Public Property AgentAdapterId As String
    Public Property AgentId As Integer
    Public Property NetworkInterfaceType As Integer
End Class
