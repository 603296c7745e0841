Imports MELRADEXLicenseLib4
Imports Xunit
Imports ProductIds = DorleTra.MELRADEXCommon.ProductIds

Public Class LicenseTests

    ' Every licence string is refused through the exception that the callers catch, and the
    ' summaries hold no licensed product afterwards.
    <Theory>
    <InlineData("<?xml version=""1.0"" encoding=""utf-8""?><License><Product Id=""38"" Servers=""10"" Workstations=""10"" /></License>", False)>
    <InlineData("<?xml version=""1.0""?><TempLicense />", True)>
    <InlineData("not a licence", False)>
    Public Sub LicenceStringIsRefusedAndNothingIsLicensed(licence As String, isTemporary As Boolean)
        ' Each case uses a new licence object, disposed by Using, so nothing loaded in one case
        ' carries into the next.
        Using lic As New SPILicenseLib4.SPILicense(Nothing)
            ' A product licence, a temporary licence and text that is not XML must all end in
            ' ApplicationException.
            Assert.Throws(Of ApplicationException)(Sub() lic.LoadLicenseString(licence, isTemporary))
            Assert.Empty(lic.LicenseSummaries)
            Assert.Empty(lic.ProductsAllowingActivation)
            ' A product's summary is still returned after the refusal, and its server and
            ' workstation counts must add up to zero.
            Assert.Equal(0, lic.LicenseSummary(ProductIds.SureSync8).Servers + lic.LicenseSummary(ProductIds.SureSync8).Workstations)
            Dim pending As Boolean
            Assert.False(lic.SaveLicenseChanges(pending, 0, 0))
        End Using
    End Sub
End Class
