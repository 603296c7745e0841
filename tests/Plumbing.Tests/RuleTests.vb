Imports System.IO
Imports DorleTra
Imports MELRADEXComConfigLib
Imports Xunit

' The rules the services rest on: whose requests the configuration accepts, and the pacing of
' a destination's writes.
Public Class RuleTests
    <Fact>
    Public Sub SendersAddressMustBelongToTheNamedComputer()
        MELRADEXComConfig.XMLDatabaseFile = Path.Combine(Path.GetTempPath(), "PlumbingTests", Guid.NewGuid.ToString("N"), "ComConfig.xml")
        Dim Config As New MELRADEXComConfig(Common)
        ' A loopback sender is this computer, and only this computer.
        Config.ValidateSendersIPAddress(MachineName.LocalMachine.ComputerName, "127.0.0.1")
        Assert.Throws(Of MELRADEXException)(Sub() Config.ValidateSendersIPAddress("OTHERPC", "127.0.0.1"))
        Assert.Throws(Of MELRADEXException)(Sub() Config.ValidateSendersIPAddress("OTHERPC", "10.9.8.7"))
        ' A configuration that names the computer's send address (merged from another computer) lets it in.
        Dim Sent As DBAgentConfig = Config.CloneConfigDataset
        Dim Row = Sent.ServiceConfigs.NewServiceConfigsRow
        Row.ServiceConfigId = Guid.NewGuid
        Row.ComputerName = "OTHERPC"
        Row.SendIPAddress = "10.9.8.6, 10.9.8.7"
        Sent.ServiceConfigs.AddServiceConfigsRow(Row)
        Config.MergeConfiguration(Sent, "OTHERPC")
        Config.ValidateSendersIPAddress("otherpc", "10.9.8.7")
        Assert.Throws(Of MELRADEXException)(Sub() Config.ValidateSendersIPAddress("OTHERPC", "10.9.8.8"))
    End Sub

    <Fact>
    Public Sub DestinationWritesKeepToTheLimit()
        Dim Destination As String = Guid.NewGuid.ToString
        Dim Clock = Stopwatch.StartNew
        ' 2,000 bytes at 10 bytes per ms: the first write goes at once, the second waits 200 ms.
        MELRADEXThrottleLib.Throttle.ThrottleDestinationWrites(2000, 10, Destination)
        Assert.True(Clock.ElapsedMilliseconds < 100)
        MELRADEXThrottleLib.Throttle.ThrottleDestinationWrites(2000, 10, Destination)
        Assert.InRange(Clock.ElapsedMilliseconds, 180, 1000)
        ' Another destination and an unlimited connection do not wait.
        Clock.Restart()
        MELRADEXThrottleLib.Throttle.ThrottleDestinationWrites(2000, 10, Guid.NewGuid.ToString)
        MELRADEXThrottleLib.Throttle.ThrottleDestinationWrites(2000, 0, Destination)
        Assert.True(Clock.ElapsedMilliseconds < 100)
    End Sub
End Class
