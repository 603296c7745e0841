Imports MELRADEXLicenseLib4
Imports Xunit

Public Class CryptoTests

    ' The key numbers the callers use: 0 (group lists), 1 (user ids), 2 (passwords),
    ' 3 (server security), 4 (SymmetricKeyTypes.ChangeJournal).
    <Theory>
    <InlineData(0)>
    <InlineData(1)>
    <InlineData(2)>
    <InlineData(3)>
    <InlineData(4)>
    Public Sub RegistrationStringComesBackOnlyUnderItsOwnKey(keyNumber As Integer)
        Const Secret As String = "sa|Pässwörd 1"
        Dim stored As String = MELRADEXCrypto.Symmetric.TranslateTo(Secret, keyNumber)
        Assert.StartsWith("*6", stored)
        Assert.DoesNotContain(Secret, stored)
        Assert.Equal(Secret, MELRADEXCrypto.Symmetric.TranslateFrom(stored, keyNumber))
        For other As Integer = 0 To 4
            If other <> keyNumber Then Assert.Equal("", MELRADEXCrypto.Symmetric.TranslateFrom(stored, other))
        Next
    End Sub

    ' The setters of the stored registrations keep a value only when it translates back.
    <Theory>
    <InlineData("plain text")>
    <InlineData("*6not base64!")>
    <InlineData("")>
    Public Sub ValueNotTranslatedHereReadsBackEmpty(value As String)
        Assert.Equal("", MELRADEXCrypto.Symmetric.TranslateFrom(value, 1))
    End Sub

    ' The older spellings reach the same translation.
    <Fact>
    Public Sub OlderSpellingsShareTheTranslation()
        Dim stored As String = SPILicenseLib4.SPICrypto.Symmetric.TranslateTo("server1", SPILicenseLib4.SPISecurityKeys.British1984)
        Assert.Equal("server1", SPILicenseLib.SPICrypto.Symmetric.TranslateFrom(stored, 3))
    End Sub

    ' The file-IO service caches connections by the encrypted credentials: with the default
    ' vector, the same text and key give the same bytes, and they decrypt back.
    <Fact>
    Public Sub SymmetricEncryptIsRepeatableAndDecrypts()
        Using s As New MELRADEXCrypto.Symmetric(MELRADEXCrypto.Symmetric.Provider.RijndaelManaged, True)
            s.Key = New MELRADEXCrypto.Data("a key")
            Dim e1 As String = s.Encrypt(New MELRADEXCrypto.Data("user")).ToBase64
            Assert.Equal(e1, s.Encrypt(New MELRADEXCrypto.Data("user")).ToBase64)
            Assert.Equal("user", s.Decrypt(New MELRADEXCrypto.Data With {.Base64 = e1}).ToString)
        End Using
    End Sub

    ' Block hashes as the file copy computes them: the standard check values of "123456789".
    <Theory>
    <InlineData(MELRADEXCrypto.Hash.Provider.CRC16, "BB-3D")>
    <InlineData(MELRADEXCrypto.Hash.Provider.CRC64, "99-5D-C9-BB-DF-19-39-FA")>
    <InlineData(MELRADEXCrypto.Hash.Provider.SHA256, "15-E2-B0-D3-C3-38-91-EB-B0-F1-EF-60-9E-C4-19-42-0C-20-E3-20-CE-94-C6-5F-BC-8C-33-12-44-8E-B2-25")>
    Public Sub HashOverBlocksGivesCheckValue(provider As MELRADEXCrypto.Hash.Provider, expected As String)
        Dim b As Byte() = Text.Encoding.ASCII.GetBytes("123456789")
        Dim h As New MELRADEXCrypto.Hash(provider)
        h.CalculateBlock(b, 0, 4)
        h.CalculateFinalBlock(b, 4, 5)
        Assert.Equal(expected, BitConverter.ToString(h.Value.Bytes))
    End Sub
End Class
