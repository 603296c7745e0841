Imports System.Windows
Imports DorleTra.MELRADEXCommon
Imports MELRADEXLicenseLib4
Imports SyncLicenseLib
Imports Xunit
Imports Machine = MELRADEXLicenseLib4.MELRADEXLicense.SPI_ActiveMachine
Imports Flags = MELRADEXLicenseLib4.MELRADEXLicense.Activations_Flags

''' <summary>025: the licence counts of the activation and licence screens.</summary>
<Collection("cMELRADEX")>
Public Class CountingTests

    ' Primary activations with a count are activated, deactivated ones only counted as such;
    ' temporary ones need activation when the client licence is asked for and not over the
    ' count, except workstations whose stray-service check waives it.
    <Fact>
    Public Sub NumActivated_CountsActivatedNeededAndDeactivated()
        Init()
        Dim Lic = CType(Runtime.Serialization.FormatterServices.GetUninitializedObject(GetType(SyncLicense)), SyncLicense)
        Dim Summary = Lic.cSPILicense.LicenseSummary(ProductIds.SyncPlus)
        Summary.ActiveMachines = New Dictionary(Of String, Machine) From {
            {"A", New Machine With {.FromPrimaryLicense = True, .IsLicensed = True, .ServerCount = 1}},
            {"B", New Machine With {.FromPrimaryLicense = True, .IsLicensed = False, .ServerCount = 1}},
            {"C", New Machine With {.FromTempLicense = True, .Flags = Flags.ClientLic, .ServerCount = 1}},
            {"D", New Machine With {.FromTempLicense = True, .Flags = Flags.ClientLic Or Flags.NetUsed, .ServerCount = 1}},
            {"E", New Machine With {.FromTempLicense = True, .Flags = Flags.ClientLic Or Flags.CheckSStraySvc, .WorkstationCount = 1}},
            {"F", New Machine With {.FromTempLicense = True, .Flags = Flags.ClientLic Or Flags.CheckSStraySvc, .ServerCount = 1}},
            {"G", New Machine With {.FromPrimaryLicense = True, .IsLicensed = True}}}
        Dim Args As Object() = {ProductIds.SyncPlus, 0, 0}
        Dim Activated = GetType(SyncLicense).GetMethod("NumActivated", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(Lic, Args)
        Assert.Equal({1, 2, 1}, {CInt(Activated), CInt(Args(1)), CInt(Args(2))})
    End Sub

    ' With workstation licences and no server licence, two servers are licensed for SyncPlus and
    ' the third is not; each is recorded as an activation over the count.
    <Fact>
    Public Sub CountUsage_LicensesTwoServersWithoutServerLicences()
        Init()
        Dim Name As String = NewModelDatabase()
        Try
            Dim Unused = New QuaroTo.MELRADEXServerSet(cMELRADEX, New MELRADEXComServiceSetLib.ComServiceSet(cMELRADEX, New MELRADEXComConfigLib.MELRADEXComConfig(cMELRADEX)), NewDBAccess(Name).cADONet)
        Catch ex As Exception
        End Try
        ' The set as its constructor registered it before its signature check.
        Dim ServerSet = CType(GetType(QuaroTo.MELRADEXServerSet).GetField("g_ServerSet", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).GetValue(Nothing), QuaroTo.MELRADEXServerSet)
        Dim Lic = CType(Runtime.Serialization.FormatterServices.GetUninitializedObject(GetType(SyncLicense)), SyncLicense)
        Dim Summary = Lic.cSPILicense.LicenseSummary(ProductIds.SyncPlus)
        Summary.Workstations = 1
        Dim CountUsage = GetType(SyncLicense).GetMethod("CountUsage", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
        Dim Licensed As New List(Of Boolean)
        For Each ServerName In {"S1", "S2", "S3"}
            Dim Item = ServerSet.FindOrAddServer(ServerName, 0, "", IsFTP:=True)
            CountUsage.Invoke(Lic, {Item, ProductIds.SyncPlus, QuaroTo.MELRADEXServerItem.ProductFlags.SureSync})
            Licensed.Add((Item.LicensedUse And QuaroTo.MELRADEXServerItem.ProductFlags.SureSync) <> 0)
        Next
        Assert.Equal({True, True, False}, Licensed)
        Assert.Equal(3, Summary.UsedServers)
        Assert.All(Summary.ActiveMachines.Values, Sub(m) Assert.NotEqual(0, m.Flags And Flags.NetUsed))
    End Sub

    ' Activation is offered for a machine not yet activated, of known type or on the primary
    ' licence, without a pending approval; product 38 also keeps a workstation awaiting
    ' deletion authorisation from it.
    <Theory>
    <InlineData(False, "Server", False, 0, 38, True)>
    <InlineData(True, "Server", False, 0, 38, False)>
    <InlineData(False, "Unknown Type", False, 0, 38, False)>
    <InlineData(False, "Unknown Type", True, 0, 38, True)>
    <InlineData(False, "Server", False, 16, 38, False)>
    <InlineData(False, "Workstation", False, 32, 38, False)>
    <InlineData(False, "Workstation", False, 32, 1, True)>
    Public Sub AllowActivate_FollowsTheActivationRules(Activated As Boolean, Type As String, Primary As Boolean, ActFlags As Integer, Product As Integer, Expected As Boolean)
        Dim Item As New ServerActivationItem(Nothing) With {.IsActivated = Activated, .Type = Type, .FromPrimaryLicense = Primary,
            .ActivationFlags = CType(ActFlags, Flags), .ProductId = CType(Product, ProductIds)}
        Assert.Equal(Expected, Item.AllowActivate)
    End Sub

    ' The licence grid tints a row when more are used than licensed: beyond the two free servers
    ' when none are left, and for ICM only when nothing is left.
    <Theory>
    <InlineData(0, 2, 0, 0, ProductIds.SyncPlus, False)>
    <InlineData(0, 3, 0, 0, ProductIds.SyncPlus, True)>
    <InlineData(1, 2, 0, 0, ProductIds.SyncPlus, True)>
    <InlineData(2, 2, 5, 6, ProductIds.SyncPlus, True)>
    <InlineData(2, 2, 5, 6, ProductIds.ICMFully, False)>
    <InlineData(0, 0, 5, 6, ProductIds.ICMFully, True)>
    Public Sub RowBackground_TintsOverUsedProducts(Left As Integer, LicensedOver As Integer, Licensed As Integer, AvailOver As Integer, Product As ProductIds, Tinted As Boolean)
        Dim Brush = New LicenseGridRowBackgroundConverter().Convert({Left.ToString, LicensedOver.ToString, Licensed.ToString, AvailOver.ToString, Product}, GetType(Object), Nothing, Nothing)
        Assert.Equal(Tinted, Brush IsNot Nothing)
    End Sub
End Class
