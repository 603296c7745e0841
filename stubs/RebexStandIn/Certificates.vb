' Stand-in for Rebex's certificate classes (Rebex can't be had): what 016's
' RebexCertificateVerifier calls, on System.Security.Cryptography.X509Certificates.
Imports System.Security.Cryptography.X509Certificates

Namespace Rebex.Security.Certificates

  Public Enum ValidationOptions
    None = 0
  End Enum

  <Flags()> Public Enum ValidationStatus
    TimeNotValid = &H1
    Revoked = &H2
    RootNotTrusted = &H4
    IncompleteChain = &H8
    CnNotMatch = &H10
    Malformed = &H20
    UnknownError = &H40
  End Enum

  Public Class ValidationResult
    Public ReadOnly Property Status As ValidationStatus
    Public ReadOnly Property NativeErrorCode As Integer
    Public ReadOnly Property Valid As Boolean
      Get
        Return Status = 0
      End Get
    End Property
    Public Sub New(Status As ValidationStatus, NativeErrorCode As Integer)
      Me.Status = Status
      Me.NativeErrorCode = NativeErrorCode
    End Sub
  End Class

  Public Class Certificate
    Private ReadOnly m_Cert As X509Certificate2
    Public Sub New(Cert As X509Certificate2)
      m_Cert = Cert
    End Sub
    Public Function GetSubjectName() As String
      Return m_Cert.Subject
    End Function
    Public Function GetIssuerName() As String
      Return m_Cert.Issuer
    End Function
    Public Function GetEffectiveDate() As DateTime
      Return m_Cert.NotBefore
    End Function
    Public Function GetExpirationDate() As DateTime
      Return m_Cert.NotAfter
    End Function
    Friend ReadOnly Property X509 As X509Certificate2
      Get
        Return m_Cert
      End Get
    End Property
  End Class

  ''' <summary>A server's certificate and the certificates that issued it (leaf first).</summary>
  Public Class CertificateChain
    Private ReadOnly m_Certs As List(Of Certificate)
    Public Sub New(Certs As IEnumerable(Of X509Certificate2))
      m_Certs = Certs.Select(Function(c) New Certificate(c)).ToList()
    End Sub
    Default Public ReadOnly Property Item(Index As Integer) As Certificate
      Get
        Return m_Certs(Index)
      End Get
    End Property

    ''' <summary>Builds the chain with .NET and reports what is wrong with it, and whether the leaf is for CommonName.</summary>
    Public Function Validate(CommonName As String, Options As ValidationOptions) As ValidationResult
      ' This stub never reads Options, so the checks below run whatever it holds, and only
      ' ValidationOptions.None exists. In Rebex, the validation options switch individual checks
      ' off.
      Dim Status As ValidationStatus = 0
      Dim Native As Integer = 0
      Using Chain As New X509Chain()
        For Each Extra In m_Certs.Skip(1)
          Chain.ChainPolicy.ExtraStore.Add(Extra.X509)
        Next
        If Not Chain.Build(m_Certs(0).X509) Then
          For Each S In Chain.ChainStatus
            Select Case S.Status
              Case X509ChainStatusFlags.NotTimeValid, X509ChainStatusFlags.NotTimeNested : Status = Status Or ValidationStatus.TimeNotValid
              Case X509ChainStatusFlags.Revoked : Status = Status Or ValidationStatus.Revoked
              Case X509ChainStatusFlags.UntrustedRoot : Status = Status Or ValidationStatus.RootNotTrusted
              Case X509ChainStatusFlags.PartialChain : Status = Status Or ValidationStatus.IncompleteChain
              Case X509ChainStatusFlags.InvalidExtension, X509ChainStatusFlags.NotSignatureValid : Status = Status Or ValidationStatus.Malformed
              Case X509ChainStatusFlags.NoError
              Case Else
                Status = Status Or ValidationStatus.UnknownError
                Native = CInt(S.Status)
            End Select
          Next
        End If
      End Using
      If Not String.IsNullOrEmpty(CommonName) AndAlso
         Not String.Equals(m_Certs(0).X509.GetNameInfo(X509NameType.DnsName, False), CommonName, StringComparison.OrdinalIgnoreCase) Then
        Status = Status Or ValidationStatus.CnNotMatch
      End If
      Return New ValidationResult(Status, Native)
    End Function
  End Class
End Namespace

Namespace Rebex.Net
  Public Enum TlsCertificateAcceptance
    Accept = 0
    Bad
    Expired
    Revoked
    UnknownAuthority
    Unknown
    Other
  End Enum

  ''' <summary>The TLS connection whose server certificate is being checked.</summary>
  Public Class TlsSocket
  End Class

  ''' <summary>Decides whether a server certificate is accepted.</summary>
  Public Interface ICertificateVerifier
    Function Verify(socket As TlsSocket, commonName As String, certificateChain As Rebex.Security.Certificates.CertificateChain) As TlsCertificateAcceptance
  End Interface
End Namespace
