''' <summary>
''' Holds one profile's connection settings in auto-implemented properties with no validation or
''' behavior, so any range or consistency check must happen in the code that fills or reads it. The
''' certificate and proxy passwords are ordinary String values. Flags2 and both congestion-control
''' settings are Nullable Int32 and may be Nothing, while Flags, the ports and the TLS and proxy
''' type fields are plain Int32 that default to zero.
''' </summary>
Public Class FtpProfile
    Public Property AlterDate As DateTime
    Public Property AlterUser As String
    Public Property CertificateHash As String
    Public Property CertificatePassword As String
    Public Property CertificatePath As String
    Public Property CertificateStoreLocation As Int32
    Public Property CertificateStoreName As Int32
    Public Property ClientIdentifier As String
    Public Property CongestionControlAggression As Int32?
    Public Property CongestionControlStrategy As Int32?
    Public Property ConnectionType As Int32
    Public Property Flags As Int32
    Public Property Flags2 As Int32?
    Public Property FtpProfileID As Int32
    Public Property FtpSecurity As Int32
    Public Property HostName As String
    Public Property LocalWorkingDirectory As String
    Public Property Passive As Boolean
    Public Property Port As Int32
    Public Property ProfileName As String
    Public Property ProxyBypass As String
    Public Property ProxyName As String
    Public Property ProxyPassword As String
    Public Property ProxyPort As Int32
    Public Property ProxyType As Int32
    Public Property ProxyUserName As String
    Public Property SSHFingerPrint As String
    Public Property TlsCipherSuites As Int32
    Public Property TlsProtocols As Int32
    Public Property UseClearCommandChannel As Boolean
End Class
