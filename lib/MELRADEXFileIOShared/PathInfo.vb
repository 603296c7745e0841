' A path taken apart: drive or share, directory, name and extension, and the forms the file
' calls need (the long-path form for the Windows API, the UNC form for another computer).

<DataContract()> Public Class MELRADEXPathInfo
    <DataMember()> Public Property FullPath As String = ""
    <DataMember()> Public Property WildPath As Boolean
    <DataMember()> Public Property IsEncrypted As Boolean
    <DataMember()> Public Property ArchVersion As Integer
    <DataMember()> Public Property IsDeltaTemp As Boolean
    <DataMember()> Public Property ActionNumber As Integer
    <DataMember()> Public Property ArdFileSpec As String = ""
    <DataMember()> Private m_ServerName As String
    ''' <summary>The kind of network the path lies on, as the file-IO service found it.</summary>
    <DataMember()> Public Property NetType As Integer

    Public Sub New()
    End Sub

    Public Sub New(Path As String, Optional WildPath As Boolean = False, Optional IsEncrypted As Boolean = False,
                   Optional ArchVersion As Integer = 0, Optional IsDeltaTemp As Boolean = False,
                   Optional ActionNumber As Integer = 0, Optional ArdFileSpec As String = "")
        FullPath = If(Path, "")
        Me.WildPath = WildPath
        Me.IsEncrypted = IsEncrypted
        Me.ArchVersion = ArchVersion
        Me.IsDeltaTemp = IsDeltaTemp
        Me.ActionNumber = ActionNumber
        Me.ArdFileSpec = If(ArdFileSpec, "")
    End Sub

    Private Const LongPrefix As String = "\\?\"

    Public ReadOnly Property IsFTP As Boolean
        Get
            Return FullPath.StartsWith("ftp://", StringComparison.OrdinalIgnoreCase) OrElse
                   FullPath.StartsWith("ftps://", StringComparison.OrdinalIgnoreCase) OrElse
                   FullPath.StartsWith("sftp://", StringComparison.OrdinalIgnoreCase)
        End Get
    End Property

    Public ReadOnly Property IsAzureBlob As Boolean
        Get
            Return FullPath.IndexOf(".blob.core.", StringComparison.OrdinalIgnoreCase) >= 0
        End Get
    End Property

    Public ReadOnly Property IsUNC As Boolean
        Get
            Return FullPath.StartsWith("\\") AndAlso Not FullPath.StartsWith(LongPrefix)
        End Get
    End Property

    ''' <summary>"C:" for a drive path, "\\server\share" for a UNC path.</summary>
    Public ReadOnly Property DriveOrShare As String
        Get
            If IsUNC Then
                Dim Parts = FullPath.Substring(2).Split("\"c)
                Return "\\" & Parts(0) & If(Parts.Length > 1, "\" & Parts(1), "")
            End If
            If FullPath.Length >= 2 AndAlso FullPath(1) = ":"c Then Return FullPath.Substring(0, 2)
            Return ""
        End Get
    End Property

    ''' <summary>The root a connection is made to: the drive or the share.</summary>
    Public ReadOnly Property RootPath As String
        Get
            Return DriveOrShare
        End Get
    End Property

    ''' <summary>The folder between the drive or share and the name, with its backslashes: "\Data\Sub\".</summary>
    Public ReadOnly Property Directory As String
        Get
            Dim Rest As String = FullPath.Substring(DriveOrShare.Length)
            Dim LastSlash As Integer = Rest.LastIndexOf("\"c)
            If LastSlash < 0 Then Return "\"
            Dim Dir As String = Rest.Substring(0, LastSlash + 1)
            Return If(Dir.StartsWith("\"), Dir, "\" & Dir)
        End Get
    End Property

    ''' <summary>The last part of the path: name and extension.</summary>
    Public ReadOnly Property FileNameAndExt As String
        Get
            Dim Rest As String = FullPath.Substring(DriveOrShare.Length)
            Return Rest.Substring(Rest.LastIndexOf("\"c) + 1)
        End Get
    End Property

    ''' <summary>The extension with its dot (".txt"), or "".</summary>
    Public ReadOnly Property FileExt As String
        Get
            Dim Name As String = FileNameAndExt
            Dim Dot As Integer = Name.LastIndexOf("."c)
            Return If(Dot < 0, "", Name.Substring(Dot))
        End Get
    End Property

    ''' <summary>The name without its extension.</summary>
    Public ReadOnly Property FileName As String
        Get
            Dim Name As String = FileNameAndExt
            Return Name.Substring(0, Name.Length - FileExt.Length)
        End Get
    End Property

    ''' <summary>The path for the Windows file calls: the long-path form ("\\?\C:\..." or "\\?\UNC\server\share\...").</summary>
    Public Function InternalPath(Optional WithoutLongPathPrefix As Boolean = False) As String
        If WithoutLongPathPrefix OrElse IsFTP OrElse IsAzureBlob OrElse FullPath.StartsWith(LongPrefix) OrElse FullPath.Length = 0 Then Return FullPath
        If IsUNC Then Return LongPrefix & "UNC\" & FullPath.Substring(2)
        Return LongPrefix & FullPath
    End Function

    ''' <summary>The computer that holds the path: the UNC server, the one set by SetServerName, or this computer.</summary>
    Public Function ServerName(Optional Upper As Boolean = False) As String
        Dim Name As String
        If IsUNC Then
            Name = FullPath.Substring(2).Split("\"c)(0)
        ElseIf Not String.IsNullOrEmpty(m_ServerName) Then
            Name = m_ServerName
        Else
            Name = Environment.MachineName
        End If
        Return If(Upper, Name.ToUpperInvariant(), Name)
    End Function

    ''' <summary>Names the computer a drive path lies on, so UNCPath reaches it over its admin share.</summary>
    Public Sub SetServerName(Name As String)
        m_ServerName = Name
    End Sub

    ''' <summary>The path as another computer reaches it: "C:\Data" becomes "\\server\C$\Data".</summary>
    Public ReadOnly Property UNCPath As String
        Get
            If IsUNC OrElse DriveOrShare.Length <> 2 Then Return FullPath
            Return "\\" & ServerName() & "\" & FullPath.Substring(0, 1) & "$" & FullPath.Substring(2)
        End Get
    End Property

    ''' <summary>The path as its own computer reaches it: "\\server\C$\Data" becomes "C:\Data".</summary>
    Public ReadOnly Property LocalPath As String
        Get
            If IsUNC Then
                Dim Parts = FullPath.Substring(2).Split("\"c)
                If Parts.Length > 1 AndAlso Parts(1).Length = 2 AndAlso Parts(1).EndsWith("$") Then
                    Return Parts(1).Substring(0, 1) & ":" & FullPath.Substring(2 + Parts(0).Length + 1 + 2)
                End If
            End If
            Return FullPath
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return FullPath
    End Function
End Class
