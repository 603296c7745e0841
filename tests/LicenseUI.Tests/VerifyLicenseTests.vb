Imports DorleTra
Imports SyncCommonLib
Imports Xunit

''' <summary>025: SyncLicense.VerifyLicense with no licence present (the licence library refuses every licence).</summary>
<Collection("cMELRADEX")>
Public Class VerifyLicenseTests

    ' A program without a user interface may not run unlicensed; it says so through its status.
    <Fact>
    Public Sub HeadlessProgramWithoutLicence_IsRefused()
        Dim Common As SyncCommon = Nothing
        Dim Lic = NewSyncLicense(Common)
        cMELRADEX.NoUserInterface = True
        Assert.False(Lic.VerifyLicense(False, "", "", "", "", "", "", False))
        Assert.Equal(SyncCommon.SyncStsTypes.UserLicenseFileAlert, Common.SyncStatus)
    End Sub

    ' An offered licence that the licence library refuses is reported, and neither the primary
    ' row nor the licence file is written.
    <Fact>
    Public Sub RefusedLicence_IsReportedAndNotStored()
        Dim Common As SyncCommon = Nothing
        Dim Lic = NewSyncLicense(Common)
        cMELRADEX.NoUserInterface = True
        Dim Msgs As String = ""
        Lic.GetLicenses(False, False, "", "", "", "", "", "", 0, False, Nothing, "<?xml version=""1.0""?><License/>", Msgs)
        Assert.Contains("The license is not valid.", Msgs)
        Dim Rows As Object = Nothing
        Common.cADONet.ExecuteCmd("select count(*) from Licenses", CommandType.Text, 600, Nothing, Nothing, Rows, True)
        Assert.Equal(0, CInt(Rows))
        Assert.False(IO.File.Exists(cMELRADEX.SharedDataFolderForProductVersion & "SPILicense.lic"))
    End Sub
End Class
