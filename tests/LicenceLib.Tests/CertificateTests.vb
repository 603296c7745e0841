Imports System.Security.Cryptography.X509Certificates
Imports MELRADEXLicenseLib4
Imports Xunit

''' <summary>
''' Creates a self-signed certificate in the machine store, reads it back by subject with its
''' private key, then removes both the certificate and its key.
''' </summary>
Public Class CertificateTests

    ' As MELRADEXServiceBase.CreateCert does: create the server's certificate, then find it in
    ' the machine's store with its private key.
    <Fact>
    Public Sub SelfSignedCertificateIsCreatedThenFound()
        ' A new GUID in the common name makes the subject unique, so the search by distinguished
        ' name can match only this certificate.
        Dim subject As String = "CN=LicenceLibTest" & Guid.NewGuid().ToString("N") & ", O=BravaDor"
        Dim created As X509Certificate2 = CertificateCreator.CreateSelfSignCertificate(New X500DistinguishedName(subject),
            DateTime.UtcNow.AddDays(-2), DateTime.UtcNow.AddYears(20), CertificateCreator.CertStoreLocations.LocalMachineP81, "Test SSL")
        Dim found As X509Certificate2Collection = Nothing
        Try
            found = CertificateCreator.FindCerts(StoreLocation.LocalMachine, subject, X509FindType.FindBySubjectDistinguishedName)
            Assert.Equal(1, found.Count)
            Assert.Equal(created.Thumbprint, found(0).Thumbprint)
            ' ToXmlString(True) exports the private parameters, so this fails unless the key found
            ' with the certificate is present and exportable.
            Assert.NotNull(found(0).PrivateKey)
            Assert.NotEmpty(found(0).PrivateKey.ToXmlString(True))
        Finally
            ' Cleanup runs even when an assertion fails, and removing from the LocalMachine My
            ' store needs write access to it.
            Dim store As New X509Store(StoreName.My, StoreLocation.LocalMachine)
            store.Open(OpenFlags.ReadWrite)
            store.Remove(created)
            store.Close()
            ' Mono keeps the private key in a container named by the certificate's hash; drop it too.
            Dim container As String = BitConverter.ToString(New Mono.Security.X509.X509Certificate(created.RawData).Hash).Replace("-", "")
            ' Clearing PersistKeyInCsp on a provider opened over that machine-store container
            ' deletes the container when the provider is disposed.
            Dim csp As New System.Security.Cryptography.CspParameters With {.KeyContainerName = container, .Flags = System.Security.Cryptography.CspProviderFlags.UseMachineKeyStore}
            Using rsa As New System.Security.Cryptography.RSACryptoServiceProvider(csp)
                rsa.PersistKeyInCsp = False
            End Using
        End Try
    End Sub
End Class
