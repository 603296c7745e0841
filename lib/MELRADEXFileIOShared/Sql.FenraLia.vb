Imports DorleTra

' Added by the mail/SQL helper (issue 8): what 010 FenraLia (MELRADEXSql) reads here and Sql.vb /
' the contracts core do not hold yet.

Partial Public Class BrowseRequest
    ''' <summary>The SQL login and password (encrypted, keys 1 and 2) used when Flags has UseSQLServerAuth.</summary>
    <DataMember()> Public SQLReg1 As String
    <DataMember()> Public SQLReg2 As String
End Class

''' <summary>
''' A path split into its parts, as the file-IO code passes paths around. Only what 010 reads:
''' InternalPath (the long-path form the Win32 file calls take), DriveOrShare ("C:" or
''' "\\server\share"), Directory (from the root to the last backslash) and FileNameAndExt.
''' </summary>
Public Class MELRADEXPathInfo
    Private ReadOnly m_Path As String

    Public Sub New(ByVal Path As String, Optional ByVal WildPath As Boolean = False, Optional ByVal IsEncrypted As Boolean = False,
                   Optional ByVal ArchVersion As Integer = 0, Optional ByVal IsDeltaTemp As Boolean = False,
                   Optional ByVal ActionNumber As Integer = 0, Optional ByVal ArdFileSpec As String = "")
        m_Path = If(Path, "")
        If m_Path.StartsWith("\\?\UNC\") Then
            m_Path = "\" & m_Path.Substring(7)
        ElseIf m_Path.StartsWith("\\?\") Then
            m_Path = m_Path.Substring(4)
        End If
    End Sub

    Public ReadOnly Property InternalPath As String
        Get
            If m_Path.StartsWith("\\") Then Return "\\?\UNC\" & m_Path.Substring(2)
            If m_Path.Length >= 2 AndAlso m_Path(1) = ":"c Then Return "\\?\" & m_Path
            Return m_Path
        End Get
    End Property

    Public ReadOnly Property DriveOrShare As String
        Get
            If m_Path.StartsWith("\\") Then
                ' "\\server\share\dir" gives "\\server\share".
                Dim Pos As Integer = m_Path.IndexOf("\"c, 2)
                If Pos < 0 Then Return m_Path
                Pos = m_Path.IndexOf("\"c, Pos + 1)
                Return If(Pos < 0, m_Path, m_Path.Substring(0, Pos))
            End If
            If m_Path.Length >= 2 AndAlso m_Path(1) = ":"c Then Return m_Path.Substring(0, 2)
            Return ""
        End Get
    End Property

    Public ReadOnly Property Directory As String
        Get
            Dim Rest As String = m_Path.Substring(DriveOrShare.Length)
            Return Rest.Substring(0, Rest.LastIndexOf("\"c) + 1)
        End Get
    End Property

    Public ReadOnly Property FileNameAndExt As String
        Get
            Return m_Path.Substring(m_Path.LastIndexOf("\"c) + 1)
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return m_Path
    End Function
End Class
