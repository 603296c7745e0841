Imports System.IO

''' <summary>
''' The copy that the in-process buses make of a request (Clone): the same trip through the
''' DataContractSerializer that a WCF channel makes, so a bus caller and a channel caller get alike objects.
''' </summary>
Public Module ContractCopy
    Public Function DeepCopy(Of T)(Item As T) As T
        If Item Is Nothing Then Return Nothing
        Dim Serializer As New DataContractSerializer(Item.GetType())
        Using Buffer As New MemoryStream()
            Serializer.WriteObject(Buffer, Item)
            Buffer.Position = 0
            Return CType(Serializer.ReadObject(Buffer), T)
        End Using
    End Function
End Module
