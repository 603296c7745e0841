Imports MELRADEXFileIOShared
Imports RalveTec
Imports Xunit

' The in-process buses hand a call to the handler that the host registered, as a copy.
Public Class BusTests
    <Fact>
    Public Sub JournalBusForwardsACopyToTheRegisteredHandler()
        Common()
        Dim Received As RequestTrace = Nothing
        MELRADEXJrnlBus.ptrExecuteRequest = Function(r)
                                                Received = r
                                                Return Nothing
                                            End Function
        Dim Request As New RequestTrace With {.RequestId = Guid.NewGuid}
        MELRADEXJrnlBus.ExecuteRequest(Request)
        Assert.NotNull(Received)
        Assert.NotSame(Request, Received)
        Assert.Equal(Request.RequestId, Received.RequestId)
    End Sub

    <Fact>
    Public Sub BusesReportAMissingHandler()
        MELRADEXStatusBus.ptrSubscribe = Nothing
        Assert.Throws(Of NullReferenceException)(Sub() MELRADEXStatusBus.Subscribe(New SubscribeRequest))
        ' the one relay that tolerates no handler answers Nothing
        MELRADEXJrnlBus.ptrGetJournalOperationContext = Nothing
        Assert.Null(MELRADEXJrnlBus.GetJournalOperationContext("X"))
    End Sub
End Class
