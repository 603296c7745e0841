Imports SPIComConfigLib

''' <summary>
''' What the endpoint's start leaves for the rest of the program: this computer's service
''' configuration (from the ComConfig XML), whose trace settings, trace folder and flags the window
''' shows and changes. It is the local agent's configuration as the service set holds it now, so a
''' reload of the configuration (the trace commands reload it) is seen at once.
''' </summary>
Friend NotInheritable Class AppInitUtil
    Friend Shared ReadOnly Property LocalServiceConfig As ServiceConfig
        Get
            Return ServiceSet.LocalServiceItem.ComputerConfig
        End Get
    End Property
End Class
