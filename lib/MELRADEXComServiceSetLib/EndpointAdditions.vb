''' <summary>
''' The endpoint window's (024) name: an agent found on the network (nothing here discovers agents
''' yet, so nothing raises it).
''' </summary>
Partial Public Class ComServiceSet
    Public Event AgentDiscovered(ServiceItem As ComServiceItem)
End Class
