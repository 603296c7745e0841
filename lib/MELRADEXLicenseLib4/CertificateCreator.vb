''' <summary>
''' Finds certificates in a certificate store and makes self-signed ones (RSA 2048, SHA-256).
''' Mono has no CertificateRequest, so the certificate is built with Mono.Security's
''' X509CertificateBuilder and handed to X509Certificate2 as PKCS#12 with its private key.
''' </summary>
Public NotInheritable Class CertificateCreator

    Private Sub New()
    End Sub

    ''' <summary>The store a new certificate goes into.</summary>
    Public Enum CertStoreLocations
        ''' <summary>The local machine's personal ("My") store, the key kept with the machine.</summary>
        LocalMachineP81 = 1
    End Enum

    ''' <summary>The certificates in the personal ("My") store at Location that match.</summary>
    Public Shared Function FindCerts(ByVal Location As StoreLocation, ByVal FindValue As String, ByVal FindType As X509FindType) As X509Certificate2Collection
        Dim store As New X509Store(StoreName.My, Location)
        store.Open(OpenFlags.ReadOnly)
        Try
            Return store.Certificates.Find(FindType, FindValue, False)
        Finally
            store.Close()
        End Try
    End Function

    ''' <summary>
    ''' Makes a self-signed certificate for Subject, valid from StartTime to EndTime, with an
    ''' exportable private key, adds it to the store named by Location and returns it.
    ''' </summary>
    Public Shared Function CreateSelfSignCertificate(ByVal Subject As X500DistinguishedName, ByVal StartTime As DateTime, ByVal EndTime As DateTime,
                                                     ByVal Location As CertStoreLocations, ByVal FriendlyName As String) As X509Certificate2
        ' Mono's PKCS#12 import gives no private key for about one RSA key in a hundred (seen for keys
        ' whose private numbers begin with a zero byte), and its store then finds that certificate
        ' without its key too: such a key is dropped before it is stored, and a new one made.
        Do
            Using rsa As New RSACryptoServiceProvider(2048)
                rsa.PersistKeyInCsp = False
                Dim serial(15) As Byte
                Using rng As RandomNumberGenerator = RandomNumberGenerator.Create()
                    rng.GetBytes(serial)
                End Using
                serial(0) = serial(0) And CByte(&H7F)   ' a positive serial number

                Dim builder As New Mono.Security.X509.X509CertificateBuilder(3)
                builder.SerialNumber = serial
                ' The builder encodes the names in the order written; Decode(None) writes them in
                ' the order of Subject's own encoding.
                Dim name As String = Subject.Decode(X500DistinguishedNameFlags.None)
                builder.IssuerName = name
                builder.SubjectName = name
                builder.NotBefore = StartTime.ToUniversalTime()
                builder.NotAfter = EndTime.ToUniversalTime()
                builder.SubjectPublicKey = rsa
                builder.Hash = "SHA256"
                Dim raw As Byte() = builder.Sign(rsa)

                Dim password As String = Guid.NewGuid().ToString("N")
                Dim p12 As New Mono.Security.X509.PKCS12()
                p12.Password = password
                p12.AddCertificate(New Mono.Security.X509.X509Certificate(raw))
                p12.AddPkcs8ShroudedKeyBag(rsa)

                Dim cert As New X509Certificate2(p12.GetBytes(), password,
                                                 X509KeyStorageFlags.MachineKeySet Or X509KeyStorageFlags.PersistKeySet Or X509KeyStorageFlags.Exportable)
                If Not cert.HasPrivateKey Then Continue Do
                Try
                    cert.FriendlyName = FriendlyName
                Catch ex As PlatformNotSupportedException
                    ' Mono on Unix keeps no friendly names.
                End Try

                ' Mono's X509Store.Add keeps the certificate without its key; Mono.Security's store
                ' keeps the key beside it, where X509Store finds it again.
                Dim stored As New Mono.Security.X509.X509Certificate(raw)
                stored.RSA = rsa
                Mono.Security.X509.X509StoreManager.LocalMachine.Personal.Import(stored)
                Return cert
            End Using
        Loop
    End Function
End Class
