Imports System.IO
Imports System.Security.Cryptography.X509Certificates
Imports MELRADEXFileIOShared
Imports MELRADEXLicenseLib4
Imports MELRADEXThrottleLib

''' <summary>
''' The FTP/SFTP connections of the file-IO service (used by FileIOItem, FileTask and
''' MELRADEXFileCatalyst): a pool of
''' connections per server and login (GetFTPConnection, ReleaseFTPConnection), the bandwidth a
''' transfer may use (TargetBandWidth), and on a connection the file operations, the check of the
''' server's temp folder, and the stream of one transfer (OpenFile, then PrepareForCopy). FTP and
''' FTPS run on FluentFTP, SFTP on SSH.NET. An FTPS server certificate is checked by the
''' service's RebexCertificateVerifier.
''' </summary>
Friend Class MELRADEXFtp
    Implements IDisposable

    ''' <summary>
    ''' Prefix of the names passed to MELRADEX_RoutinePush by each routine here, e.g.
    ''' "MELRADEXFtp.Connect"; the id returned is popped again in that routine's Finally.
    ''' </summary>
    Private Const ModuleName As String = "MELRADEXFtp"

    ''' <summary>FtpConnectionType of the profile: the plain (FTP) connection is 0, as the database has it; SFTP's value is ours.</summary>
    Friend Enum FtpConnectionTypes As Integer
        ''' <summary>
        ''' IsSftp tests only for Sftp, so this value and any other number in FtpConnectionType run
        ''' over FluentFTP.
        ''' </summary>
        Standard = 0
        Sftp = 1
    End Enum

    ''' <summary>FtpSecurityType of the profile: none is 0, as the database has it; the TLS values are ours.</summary>
    Friend Enum FtpSecurityTypes As Integer
        ''' <summary>
        ''' EnsureConnected maps ExplicitTls and ImplicitTls to FluentFTP encryption modes; this
        ''' value and any unknown number give an unencrypted connection.
        ''' </summary>
        NoSecurity = 0
        ExplicitTls = 1
        ImplicitTls = 2
    End Enum

    ''' <summary>Idle connections by server and login (user and password); locked on itself.</summary>
    Private Shared ReadOnly s_Pool As New Dictionary(Of String, Stack(Of MELRADEXFtp))(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Cap on idle connections per pool key; ReleaseFTPConnection disposes a logged-in connection
    ''' rather than push it onto a stack that already holds this many.
    ''' </summary>
    Private Const MaxIdlePerServer As Integer = 4

    ''' <summary>
    ''' A pooled connection keeps the properties object of the caller that created it: a later
    ''' GetFTPConnection with an equal key gets this object back, not its own, along with any
    ''' UseTempFolder set on it.
    ''' </summary>
    Private ReadOnly m_Properties As MELRADEXFtpProperties
    ''' <summary>
    ''' Fixed at construction to the key GetFTPConnection looked up, so ReleaseFTPConnection puts
    ''' the connection back on the stack it came from.
    ''' </summary>
    Private ReadOnly m_PoolKey As String
    ''' <summary>
    ''' At most one of the two clients is set at a time: EnsureConnected closes both before making
    ''' the one that the connection type calls for.
    ''' </summary>
    Private m_Ftp As FluentFTP.FtpClient
    Private m_Sftp As Renci.SshNet.SftpClient
    ''' <summary>
    ''' Kilobytes per second from TargetBandWidth, set on each Connect; in this class it is only
    ''' written to the log.
    ''' </summary>
    Private m_TargetBandWidth As Integer
    ''' <summary>The file of the transfer that OpenFile set up.</summary>
    Private m_FilePath As String
    ''' <summary>
    ''' Server form of the destination (the file path itself when OpenFile gets no destination);
    ''' ReleaseFTPConnection clears it with m_FilePath.
    ''' </summary>
    Private m_DestinationPath As String
    ''' <summary>
    ''' Flags from OpenFile; PrepareForCopy tests only GENERIC_WRITE to choose between writing and
    ''' reading.
    ''' </summary>
    Private m_Access As PelneVex.MELRADEXEnums.AccessFlags
    ''' <summary>
    ''' Set by Dispose(Boolean) so the clients are closed only on the first call.
    ''' </summary>
    Private disposedValue As Boolean

    ''' <summary>
    ''' Private, so connections come only from GetFTPConnection and each one carries the pool key it
    ''' is released under.
    ''' </summary>
    Private Sub New(Properties As MELRADEXFtpProperties, PoolKey As String)
        m_Properties = Properties
        m_PoolKey = PoolKey
    End Sub

#Region "Pool"

    ''' <summary>A connection to the server of the properties (an idle one when there is one); it connects on first use.</summary>
    Public Shared Function GetFTPConnection(ByVal Properties As MELRADEXFtpProperties) As MELRADEXFtp
        If Properties Is Nothing Then Throw New ArgumentNullException(NameOf(Properties))
        ' The key joins every field that decides where and how the login is made; e.g. host "srv",
        ' port 21, user "u", password "p", type 0, security 1 give "srv|21|u|p|0|1". The pool's
        ' comparer makes the lookup ignore case.
        Dim Key As String = String.Join("|", Properties.HostName, Properties.PortNumber, Properties.UserName, Properties.UserPassword, Properties.FtpConnectionType, Properties.FtpSecurityType)
        ' Only the lookup and pop are locked; neither path connects here, since the first
        ' operation's EnsureConnected does that.
        SyncLock s_Pool
            Dim Idle As Stack(Of MELRADEXFtp) = Nothing
            ' A popped connection may have dropped while idle; every operation calls
            ' EnsureConnected, which then reconnects it.
            If s_Pool.TryGetValue(Key, Idle) AndAlso Idle.Count > 0 Then Return Idle.Pop()
        End SyncLock
        ' A new connection is not in the pool until it is released.
        Return New MELRADEXFtp(Properties, Key)
    End Function

    ''' <summary>Gives a connection back: a logged-in one waits for the next caller, others are closed.</summary>
    Public Shared Sub ReleaseFTPConnection(ByVal Connection As MELRADEXFtp)
        If Connection Is Nothing Then Return
        ' Cleared so the next caller does not inherit the last transfer's file; m_Access stays
        ' until the next OpenFile sets it.
        Connection.m_FilePath = Nothing
        Connection.m_DestinationPath = Nothing
        ' Only a connected SFTP client or a logged-in FTP client is kept; any other connection
        ' falls through to Dispose.
        If Connection.IsConnected Then
            SyncLock s_Pool
                Dim Idle As Stack(Of MELRADEXFtp) = Nothing
                If Not s_Pool.TryGetValue(Connection.m_PoolKey, Idle) Then
                    Idle = New Stack(Of MELRADEXFtp)
                    s_Pool.Add(Connection.m_PoolKey, Idle)
                End If
                ' The Contains check stops a connection released twice from sitting twice on the
                ' stack, where two callers could pop the same object.
                If Idle.Count < MaxIdlePerServer AndAlso Not Idle.Contains(Connection) Then
                    Idle.Push(Connection)
                    ' Return inside SyncLock still releases the lock, and it skips the Dispose
                    ' below.
                    Return
                End If
            End SyncLock
        End If
        ' Reached for every connection that was not pushed onto the stack above.
        Connection.Dispose()
    End Sub

    ''' <summary>
    ''' The rate, in kilobytes per second, that a transfer between the two computers may use: the
    ''' lower of the limits of their connections (0: no limit known).
    ''' </summary>
    Public Shared Function TargetBandWidth(ByVal Properties As MELRADEXFtpProperties, ByVal JobState As JobStateItem,
                                           ByVal SourceComServerName As String, ByVal DestComServerName As String) As Integer
        ' 0 means no limit seen yet; a positive endpoint figure replaces it only when it is lower.
        Dim Lowest As Double = 0
        ' An empty or Nothing name is skipped; with both skipped the result comes from
        ' PeakBandwidth alone.
        For Each ServerName In {SourceComServerName, DestComServerName}
            If String.IsNullOrEmpty(ServerName) Then Continue For
            Dim Coef As Double, MaxBytesPerMS As Double
            ' Names are passed upper-case, whatever case the caller used.
            MELRADEXThrottle.cMELRADEXThrottle.StatisticsForEndpoint(ServerName.ToUpperInvariant(), Coef, MaxBytesPerMS)
            ' An endpoint that reports 0 or less is ignored; e.g. source 2.048 and destination 0.5
            ' bytes per millisecond leave 0.5.
            If MaxBytesPerMS > 0 AndAlso (Lowest = 0 OrElse MaxBytesPerMS < Lowest) Then Lowest = MaxBytesPerMS
        Next
        ' Bytes per millisecond are 1000 bytes per second.
        Dim KBytesPerSecond As Integer = CInt(Lowest * 1000 / 1024)
        ' The job's peak figure is used only when the throttle gave no limit or one that rounds to
        ' 0 KB/s.
        If KBytesPerSecond = 0 AndAlso JobState IsNot Nothing AndAlso JobState.PeakBandwidth > 0 Then KBytesPerSecond = JobState.PeakBandwidth
        Return KBytesPerSecond
    End Function

#End Region

#Region "Connection"

    ''' <summary>The server's settings; CheckTempPathUse sets UseTempFolder.</summary>
    Public ReadOnly Property Properties As MELRADEXFtpProperties
        Get
            Return m_Properties
        End Get
    End Property

    Private ReadOnly Property IsSftp As Boolean
        Get
            Return m_Properties.FtpConnectionType = FtpConnectionTypes.Sftp
        End Get
    End Property

    Private ReadOnly Property IsConnected As Boolean
        Get
            ' The SFTP client is checked first; for FTP a client that is connected but not logged
            ' in counts as not connected.
            If m_Sftp IsNot Nothing Then Return m_Sftp.IsConnected
            If m_Ftp IsNot Nothing Then Return m_Ftp.IsAuthenticated
            Return False
        End Get
    End Property

    ''' <summary>Connects (when not connected yet) and notes the bandwidth that the two computers' connections allow.</summary>
    Public Sub Connect(ByVal JobState As JobStateItem, ByVal LocalComServerName As String, ByVal DestComServerName As String)
        Dim RoutineId As Integer
        Try
            RoutineId = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".Connect")
            ' Worked out on every call, before connecting, even when the connection is already up.
            m_TargetBandWidth = TargetBandWidth(m_Properties, JobState, LocalComServerName, DestComServerName)
            ' Errors from the client's Connect are not caught here; they reach the caller after
            ' the Finally pops the routine.
            EnsureConnected()
            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Connected to {0}:{1}, Sftp={2}, Security={3}, TargetBandWidth={4:n0} KB/s",
                                                               m_Properties.HostName, m_Properties.PortNumber, IsSftp, m_Properties.FtpSecurityType, m_TargetBandWidth), True, True)
            End If
        Finally
            ' In Finally so the push is undone on an exception too; RoutineId is still 0 if the
            ' push itself threw.
            cMELRADEX.MELRADEX_RoutinePop(RoutineId)
        End Try
    End Sub

    Private Sub EnsureConnected()
        ' Every operation calls this first, so a connection that dropped is rebuilt on the next
        ' use.
        If IsConnected Then Return
        ' The old clients are disposed before new ones are made, so a half-open or failed client
        ' of either kind is never reused.
        CloseClients()

        ' The credentials are worked out from the stored values on each connect and kept only in
        ' locals; the stored forms stay in the properties and the pool key.
        Dim UserName As String = MELRADEXCrypto.Symmetric.TranslateFrom(FileIOService.cFileIOService.ProcessValue(m_Properties.UserName), 1)
        Dim Password As String = MELRADEXCrypto.Symmetric.TranslateFrom(FileIOService.cFileIOService.ProcessValue(m_Properties.UserPassword), 2)

        If IsSftp Then
            ' A port of 0 or less means the SFTP default, 22.
            Dim Port As Integer = If(m_Properties.PortNumber > 0, m_Properties.PortNumber, 22)
            m_Sftp = New Renci.SshNet.SftpClient(m_Properties.HostName, Port, UserName, Password)
            m_Sftp.Connect()
            ' Returns before the FTP settings, so FtpSecurityType and UsePassive have no effect on
            ' an SFTP connection.
            Return
        End If

        Dim Config As New FluentFTP.FtpConfig
        ' An out-of-range number still converts and lands in Case Else, giving no encryption.
        Select Case CType(m_Properties.FtpSecurityType, FtpSecurityTypes)
            Case FtpSecurityTypes.ExplicitTls : Config.EncryptionMode = FluentFTP.FtpEncryptionMode.Explicit
            Case FtpSecurityTypes.ImplicitTls : Config.EncryptionMode = FluentFTP.FtpEncryptionMode.Implicit
            Case Else : Config.EncryptionMode = FluentFTP.FtpEncryptionMode.None
        End Select
        ' The Auto modes let FluentFTP pick among the passive or active variants the server
        ' supports.
        Config.DataConnectionType = If(m_Properties.UsePassive, FluentFTP.FtpDataConnectionType.AutoPassive, FluentFTP.FtpDataConnectionType.AutoActive)
        ' Implicit TLS starts encrypted on its own port, 990; plain and explicit TLS use 21,
        ' explicit TLS upgrading after connecting.
        Dim DefaultPort As Integer = If(Config.EncryptionMode = FluentFTP.FtpEncryptionMode.Implicit, 990, 21)
        m_Ftp = New FluentFTP.FtpClient(m_Properties.HostName, UserName, Password, If(m_Properties.PortNumber > 0, m_Properties.PortNumber, DefaultPort), Config)
        ' Attached before Connect, because the TLS handshake during Connect raises
        ' ValidateCertificate.
        AddHandler m_Ftp.ValidateCertificate, AddressOf ValidateCertificate
        m_Ftp.Connect()
    End Sub

    ''' <summary>The FTPS server's certificate, checked by the service's verifier (which honours IgnoreCertificateErrors).</summary>
    Private Sub ValidateCertificate(Control As FluentFTP.Client.BaseClient.BaseFtpClient, e As FluentFTP.FtpSslValidationEventArgs)
        ' The whole chain is passed when there is one so the verifier sees intermediate
        ' certificates; otherwise the server's certificate alone.
        Dim Certificates As New List(Of X509Certificate2)
        If e.Chain IsNot Nothing AndAlso e.Chain.ChainElements.Count > 0 Then
            For Each Element As X509ChainElement In e.Chain.ChainElements
                Certificates.Add(Element.Certificate)
            Next
        ElseIf e.Certificate IsNot Nothing Then
            ' e.Certificate is an X509Certificate, wrapped because the list holds
            ' X509Certificate2.
            Certificates.Add(New X509Certificate2(e.Certificate))
        End If
        Dim Verifier As New RebexCertificateVerifier(cMELRADEX, m_Properties.IgnoreCertificateErrors)
        Dim Chain As New Rebex.Security.Certificates.CertificateChain(Certificates)
        ' Any answer from the verifier other than Accept rejects the certificate and the TLS
        ' handshake fails.
        e.Accept = (Verifier.Verify(Nothing, m_Properties.HostName, Chain) = Rebex.Net.TlsCertificateAcceptance.Accept)
    End Sub

    ''' <summary>The path on the server: scheme and host taken off an ftp://, ftps:// or sftp:// path, "/" between names.</summary>
    Private Function RemotePath(ByVal Path As String) As String
        ' Nothing is treated as an empty path.
        Dim Remote As String = If(Path, "")
        Dim Scheme As Integer = Remote.IndexOf("://", StringComparison.Ordinal)
        If Scheme >= 0 Then
            Remote = Remote.Substring(Scheme + 3)
            Dim HostEnd As Integer = Remote.IndexOfAny({"/"c, "\"c})
            Remote = If(HostEnd < 0, "", Remote.Substring(HostEnd))
        End If
        ' E.g. "\dir\\a" becomes "/dir//a" and then "/dir/a"; the loop is needed since one Replace
        ' turns "///" into "//".
        Remote = Remote.Replace("\"c, "/"c)
        Do While Remote.Contains("//")
            Remote = Remote.Replace("//", "/")
        Loop
        ' Absolute: "dir/a.txt" becomes "/dir/a.txt"; otherwise "/dir/a.txt" becomes "dir/a.txt",
        ' relative to the folder the session starts in.
        If m_Properties.FtpPathIsAbsolute Then
            If Not Remote.StartsWith("/") Then Remote = "/" & Remote
        Else
            Remote = Remote.TrimStart("/"c)
        End If
        Return Remote
    End Function

    Private Shared Function ParentOf(ByVal RemotePath As String) As String
        ' A trailing slash is ignored: "/a/b/" gives "/a", "/a" gives "/", "a" gives "", and "a/b"
        ' gives "a".
        Dim Slash As Integer = RemotePath.TrimEnd("/"c).LastIndexOf("/"c)
        Return If(Slash <= 0, If(RemotePath.StartsWith("/"), "/", ""), RemotePath.Substring(0, Slash))
    End Function

#End Region

#Region "File operations"

    Public Function FileExists(ByVal Path As String, ByVal JobState As JobStateItem) As Boolean
        EnsureConnected()
        Dim Remote As String = RemotePath(Path)
        ' A folder of that name gives False; Exists comes first so GetAttributes is never called
        ' on a missing path.
        If IsSftp Then Return m_Sftp.Exists(Remote) AndAlso Not m_Sftp.GetAttributes(Remote).IsDirectory
        Return m_Ftp.FileExists(Remote)
    End Function

    Public Function FolderExists(ByVal Path As String, ByVal JobState As JobStateItem) As Boolean
        EnsureConnected()
        Dim Remote As String = RemotePath(Path)
        If IsSftp Then Return m_Sftp.Exists(Remote) AndAlso m_Sftp.GetAttributes(Remote).IsDirectory
        Return m_Ftp.DirectoryExists(Remote)
    End Function

    ''' <summary>Deletes a file; the server's refusal is logged and thrown.</summary>
    Public Function DeleteFile(ByVal Path As String, ByVal CopyStats As CopyStats, ByVal JobState As JobStateItem) As Boolean
        Dim RoutineId As Integer
        Try
            RoutineId = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".DeleteFile")
            EnsureConnected()
            Dim Remote As String = RemotePath(Path)
            ' The file is counted only after the delete returned without an exception.
            If IsSftp Then m_Sftp.DeleteFile(Remote) Else m_Ftp.DeleteFile(Remote)
            If CopyStats IsNot Nothing Then CopyStats.NumFiles += 1
            Return True
        Catch ex As Exception When TypeOf ex Is FluentFTP.Exceptions.FtpException OrElse TypeOf ex Is Renci.SshNet.Common.SshException
            If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg($"Delete of {Path} failed: {ex.Message}", True, True)
            ' Unlike RemoveDirectory and RenameFile, a failed delete is rethrown rather than
            ' returned as False.
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(RoutineId)
        End Try
    End Function

    ''' <summary>Removes a folder; Truncate removes what it holds too.</summary>
    Public Function RemoveDirectory(ByVal Path As String, ByVal Truncate As Boolean, ByVal CopyStats As CopyStats, ByVal JobState As JobStateItem) As Boolean
        Dim RoutineId As Integer
        Try
            RoutineId = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".RemoveDirectory")
            EnsureConnected()
            Dim Remote As String = RemotePath(Path)
            If IsSftp Then
                ' An SFTP folder is removed only when empty, so its contents are deleted first,
                ' each one counted in CopyStats.
                If Truncate Then EmptySftpFolder(Remote, CopyStats)
                m_Sftp.DeleteDirectory(Remote)
            ElseIf Truncate Then
                ' FluentFTP's DeleteDirectory removes the contents as well; the files and folders
                ' inside are not counted, only the folder itself below.
                m_Ftp.DeleteDirectory(Remote)
            Else
                ' An FTP RMD refuses a folder that is not empty.
                If Not m_Ftp.Execute("RMD " & Remote).Success Then Return False
            End If
            ' Counts the removed folder itself, on every branch that got here.
            If CopyStats IsNot Nothing Then CopyStats.NumFolders += 1
            Return True
        Catch ex As Exception When TypeOf ex Is FluentFTP.Exceptions.FtpException OrElse TypeOf ex Is Renci.SshNet.Common.SshException
            If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg($"Removal of {Path} failed: {ex.Message}", True, True)
            ' Any FTP or SSH failure is logged and turned into False, so callers check the result
            ' rather than catch.
            Return False
        Finally
            cMELRADEX.MELRADEX_RoutinePop(RoutineId)
        End Try
    End Function

    Private Sub EmptySftpFolder(ByVal Remote As String, ByVal CopyStats As CopyStats)
        ' Depth first: each subfolder is emptied, then deleted. "." and ".." are skipped, or the
        ' recursion would revisit the folder and its parent.
        For Each Entry In m_Sftp.ListDirectory(Remote).Where(Function(f) f.Name <> "." AndAlso f.Name <> "..")
            If Entry.IsDirectory Then
                EmptySftpFolder(Entry.FullName, CopyStats)
                m_Sftp.DeleteDirectory(Entry.FullName)
                ' Nested folders are counted here; the top folder is counted by RemoveDirectory.
                If CopyStats IsNot Nothing Then CopyStats.NumFolders += 1
            Else
                m_Sftp.DeleteFile(Entry.FullName)
                If CopyStats IsNot Nothing Then CopyStats.NumFiles += 1
            End If
        Next
    End Sub

    Public Function RenameFile(ByVal ExistingName As String, ByVal NewName As String, ByVal JobState As JobStateItem) As Boolean
        Dim RoutineId As Integer
        Try
            RoutineId = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".RenameFile")
            EnsureConnected()
            Dim FromPath As String = RemotePath(ExistingName), ToPath As String = RemotePath(NewName)
            If IsSftp Then
                ' An existing file at the target is deleted first so the rename replaces it; a
                ' folder at the target is left in place.
                If m_Sftp.Exists(ToPath) AndAlso Not m_Sftp.GetAttributes(ToPath).IsDirectory Then m_Sftp.DeleteFile(ToPath)
                m_Sftp.RenameFile(FromPath, ToPath)
            Else
                ' Delete and rename are two steps, so between them the target name is absent on
                ' the server.
                If m_Ftp.FileExists(ToPath) Then m_Ftp.DeleteFile(ToPath)
                m_Ftp.Rename(FromPath, ToPath)
            End If
            Return True
        Catch ex As Exception When TypeOf ex Is FluentFTP.Exceptions.FtpException OrElse TypeOf ex Is Renci.SshNet.Common.SshException
            If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg($"Rename of {ExistingName} to {NewName} failed: {ex.Message}", True, True)
            ' A failure after the delete leaves the target gone and the source under its old name.
            Return False
        Finally
            cMELRADEX.MELRADEX_RoutinePop(RoutineId)
        End Try
    End Function

    Public Sub SetLastWriteTime(ByVal Path As String, ByVal LastWriteTimeUtc As Date)
        EnsureConnected()
        If IsSftp Then m_Sftp.SetLastWriteTimeUtc(RemotePath(Path), LastWriteTimeUtc) Else m_Ftp.SetModifiedTime(RemotePath(Path), LastWriteTimeUtc)
    End Sub

    ''' <summary>
    ''' Whether the server takes uploads to this service's temp folder under Folder: a small file
    ''' is put there and deleted again. Sets Properties.UseTempFolder.
    ''' </summary>
    Public Sub CheckTempPathUse(ByVal Folder As String)
        Dim RoutineId As Integer
        Try
            RoutineId = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".CheckTempPathUse")
            EnsureConnected()
            Dim TempFolder As String = RemotePath(Folder).TrimEnd("/"c) & "/" & FileIOService.SureSyncTempFolder
            ' The GUID in "N" form is 32 hex digits, so probes from checks running at once do not
            ' collide.
            Dim TestFile As String = TempFolder & "/" & Guid.NewGuid().ToString("N") & ".tmp"
            Try
                If IsSftp Then
                    ' SSH.NET's CreateDirectory makes one level, so Folder must exist; the FTP
                    ' call passes True, which also makes missing parents.
                    If Not m_Sftp.Exists(TempFolder) Then m_Sftp.CreateDirectory(TempFolder)
                    Using Test As Stream = m_Sftp.OpenWrite(TestFile)
                        ' One byte is written; Using closes the handle before the delete.
                        Test.WriteByte(0)
                    End Using
                    m_Sftp.DeleteFile(TestFile)
                Else
                    m_Ftp.CreateDirectory(TempFolder, True)
                    m_Ftp.UploadBytes({0}, TestFile)
                    m_Ftp.DeleteFile(TestFile)
                End If
                ' Reached only when creating, writing and deleting all succeeded; a failed delete
                ' alone also sets False.
                m_Properties.UseTempFolder = True
            Catch ex As Exception When TypeOf ex Is FluentFTP.Exceptions.FtpException OrElse TypeOf ex Is Renci.SshNet.Common.SshException
                m_Properties.UseTempFolder = False
                If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg($"Temp folder {TempFolder} cannot be used: {ex.Message}", True, True)
            End Try
        Finally
            cMELRADEX.MELRADEX_RoutinePop(RoutineId)
        End Try
    End Sub

    ''' <summary>The entries of a folder (a trailing "*" mask is dropped), or the one entry that a file path names.</summary>
    Public Function GetListing(ByVal Path As String, ByVal JobState As JobStateItem) As List(Of MELRADEXFindDataMember)
        EnsureConnected()
        Dim Remote As String = RemotePath(Path)
        If Remote.Contains("*") Then Remote = ParentOf(Remote)
        Dim Entries As New List(Of MELRADEXFindDataMember)

        If IsSftp Then
            ' A missing path gives an empty list, not an exception.
            If Not m_Sftp.Exists(Remote) Then Return Entries
            Dim Found As Renci.SshNet.Sftp.ISftpFile = m_Sftp.Get(Remote)
            ' A file path yields itself as the single entry.
            Dim Files As IEnumerable(Of Renci.SshNet.Sftp.ISftpFile) = If(Found.IsDirectory, m_Sftp.ListDirectory(Remote, Nothing), {Found})
            For Each File In Files.Where(Function(f) f.Name <> "." AndAlso f.Name <> "..")
                ' SSH.NET reports no creation time here, so the last write time stands in for
                ' Created.
                Entries.Add(NewMember(File.Name, File.Length, File.IsDirectory, File.LastWriteTimeUtc, File.LastAccessTimeUtc, File.LastWriteTimeUtc))
            Next
        Else
            ' A path that is neither a file nor a folder leaves the list empty; a Nothing from
            ' GetObjectInfo does too.
            If m_Ftp.FileExists(Remote) Then
                Dim Item As FluentFTP.FtpListItem = m_Ftp.GetObjectInfo(Remote)
                If Item IsNot Nothing Then Entries.Add(FromFtpItem(Item))
            ElseIf m_Ftp.DirectoryExists(Remote) Then
                For Each Item In m_Ftp.GetListing(Remote)
                    Entries.Add(FromFtpItem(Item))
                Next
            End If
        End If
        Return Entries
    End Function

    Private Shared Function FromFtpItem(ByVal Item As FluentFTP.FtpListItem) As MELRADEXFindDataMember
        ' A server that reports no creation time leaves Date.MinValue; the modification time
        ' stands in.
        Dim Created As Date = If(Item.Created = Date.MinValue, Item.Modified, Item.Created)
        ' FTP listings carry no access time, so Modified is used for Accessed as well.
        Return NewMember(Item.Name, Item.Size, Item.Type = FluentFTP.FtpObjectType.Directory, Item.Modified, Item.Modified, Created)
    End Function

    Private Shared Function NewMember(ByVal Name As String, ByVal Size As Long, ByVal IsFolder As Boolean, ByVal Modified As Date, ByVal Accessed As Date, ByVal Created As Date) As MELRADEXFindDataMember
        Dim Member As New MELRADEXFindDataMember With {
            .FileName = Name,
            .FileSize = If(IsFolder, 0, Size),
            .Created = Created,
            .Modified = Modified,
            .Accessed = Accessed,
            .dwFileAttributes = If(IsFolder, CInt(IO.FileAttributes.Directory), CInt(IO.FileAttributes.Normal))}
        ' ToFileTimeUtc throws for Date.MinValue, so an unknown time leaves the file-time field
        ' unset.
        If Modified > Date.MinValue Then Member.ftLastWriteTime = Modified.ToFileTimeUtc()
        If Accessed > Date.MinValue Then Member.ftLastAccessTime = Accessed.ToFileTimeUtc()
        Return Member
    End Function

#End Region

#Region "Transfer"

    ''' <summary>
    ''' Sets up the transfer of one file (FilePath: the name written, a temp name where one is
    ''' used). For a write, RecoveredFileSize and LastWriteTime return the size and time of a file
    ''' already there, which a resumed copy appends to.
    ''' </summary>
    Public Sub OpenFile(ByVal FilePath As MELRADEXPathInfo, ByVal DesiredAccess As PelneVex.MELRADEXEnums.AccessFlags, ByVal DestinationPath As MELRADEXPathInfo,
                        ByRef RecoveredFileSize As Long, ByRef LastWriteTime As Long)
        Dim RoutineId As Integer
        Try
            RoutineId = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".OpenFile")
            EnsureConnected()
            ' Kept in server form; m_FilePath is the file PrepareForCopy opens next.
            m_FilePath = RemotePath(FilePath.FullPath)
            ' With no destination given, the file path itself is used.
            m_DestinationPath = RemotePath(If(DestinationPath, FilePath).FullPath)
            m_Access = DesiredAccess
            ' Stays 0 unless an existing file is found; LastWriteTime keeps the caller's value in
            ' that case and when the server gives no time.
            RecoveredFileSize = 0

            ' Any flag set that includes GENERIC_WRITE counts as a write, even with read flags
            ' too.
            If (DesiredAccess And PelneVex.MELRADEXEnums.AccessFlags.GENERIC_WRITE) <> 0 Then
                ' A file not there yet is made now: an empty source writes no block (017's PrepareFtpForCopy).
                If IsSftp Then
                    ' An existing file is left as it is; its size and time go back so the caller
                    ' can decide whether to resume.
                    If m_Sftp.Exists(m_FilePath) Then
                        Dim Attributes = m_Sftp.GetAttributes(m_FilePath)
                        RecoveredFileSize = Attributes.Size
                        LastWriteTime = Attributes.LastWriteTimeUtc.ToFileTimeUtc()
                    Else
                        m_Sftp.WriteAllBytes(m_FilePath, {})
                    End If
                ElseIf m_Ftp.FileExists(m_FilePath) Then
                    RecoveredFileSize = m_Ftp.GetFileSize(m_FilePath)
                    Dim Modified As Date = m_Ftp.GetModifiedTime(m_FilePath)
                    ' Date.MinValue means the server gave no time, and LastWriteTime is then left
                    ' alone.
                    If Modified > Date.MinValue Then LastWriteTime = Modified.ToFileTimeUtc()
                Else
                    m_Ftp.UploadBytes({}, m_FilePath)
                End If
            ElseIf Not FileExists(FilePath.FullPath, Nothing) Then
                Throw New FileNotFoundException("The file is not on the FTP server.", FilePath.FullPath)
            End If
            If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg($"Path={m_FilePath}, Access={DesiredAccess}, RecoveredFileSize={RecoveredFileSize:n0}", True, True)
        Finally
            cMELRADEX.MELRADEX_RoutinePop(RoutineId)
        End Try
    End Sub

    ''' <summary>The stream of the transfer that OpenFile set up: read from, or written to (appended from ResumeOffset).</summary>
    Public Function PrepareForCopy(ByVal ResumeOffset As Long) As Stream
        Dim RoutineId As Integer
        Try
            RoutineId = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".PrepareForCopy")
            EnsureConnected()
            ' Same test as OpenFile, which must run first: m_FilePath is Nothing after a release
            ' until OpenFile sets it again.
            Dim IsWrite As Boolean = (m_Access And PelneVex.MELRADEXEnums.AccessFlags.GENERIC_WRITE) <> 0
            If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg($"Path={m_FilePath}, Write={IsWrite}, ResumeOffset={ResumeOffset:n0}", True, True)

            If IsSftp Then
                ' A resumed write opens with OpenOrCreate, keeping the existing bytes; a fresh
                ' write uses Create, which truncates; a read uses Open, which needs the file.
                Dim Stream As Stream = m_Sftp.Open(m_FilePath, If(IsWrite, If(ResumeOffset > 0, FileMode.OpenOrCreate, FileMode.Create), FileMode.Open),
                                                   If(IsWrite, FileAccess.Write, FileAccess.Read))
                ' Applies to both directions; e.g. an offset of 1,048,576 reads or writes from the
                ' first byte past 1 MiB.
                If ResumeOffset > 0 Then Stream.Seek(ResumeOffset, SeekOrigin.Begin)
                Return Stream
            End If

            Dim DataStream As Stream
            If IsWrite Then
                ' The FTP append writes at the server's end of file; ResumeOffset only decides
                ' append over a fresh write.
                DataStream = If(ResumeOffset > 0, m_Ftp.OpenAppend(m_FilePath, FluentFTP.FtpDataType.Binary, True), m_Ftp.OpenWrite(m_FilePath, FluentFTP.FtpDataType.Binary, True))
            Else
                ' A read starts at ResumeOffset, 0 meaning the beginning.
                DataStream = m_Ftp.OpenRead(m_FilePath, FluentFTP.FtpDataType.Binary, ResumeOffset, True)
            End If
            ' Wrapped so that closing the stream also reads the server's reply to the transfer.
            Return New FtpTransferStream(DataStream, m_Ftp)
        Finally
            cMELRADEX.MELRADEX_RoutinePop(RoutineId)
        End Try
    End Function

    ''' <summary>An FTP data stream: closing it reads the server's reply to the transfer.</summary>
    Private Class FtpTransferStream
        Inherits Stream

        ''' <summary>
        ''' The data connection's stream; every read and write goes straight to it.
        ''' </summary>
        Private ReadOnly m_Inner As Stream
        ''' <summary>
        ''' The client whose control connection carries the reply that Dispose reads.
        ''' </summary>
        Private ReadOnly m_Client As FluentFTP.FtpClient
        ''' <summary>
        ''' Stops a second Dispose from closing again and waiting for another reply.
        ''' </summary>
        Private m_Closed As Boolean

        Public Sub New(Inner As Stream, Client As FluentFTP.FtpClient)
            m_Inner = Inner
            m_Client = Client
        End Sub

        Public Overrides ReadOnly Property CanRead As Boolean
            Get
                Return m_Inner.CanRead
            End Get
        End Property
        Public Overrides ReadOnly Property CanSeek As Boolean
            Get
                ' Not seekable, so a copy must go through the data in order; Seek, SetLength and
                ' setting Position throw.
                Return False
            End Get
        End Property
        Public Overrides ReadOnly Property CanWrite As Boolean
            Get
                Return m_Inner.CanWrite
            End Get
        End Property
        Public Overrides ReadOnly Property Length As Long
            Get
                ' Passed through as the data stream reports it.
                Return m_Inner.Length
            End Get
        End Property
        Public Overrides Property Position As Long
            Get
                Return m_Inner.Position
            End Get
            Set(value As Long)
                Throw New NotSupportedException()
            End Set
        End Property
        Public Overrides Sub Flush()
            m_Inner.Flush()
        End Sub
        Public Overrides Function Read(buffer() As Byte, offset As Integer, count As Integer) As Integer
            Return m_Inner.Read(buffer, offset, count)
        End Function
        Public Overrides Function Seek(offset As Long, origin As SeekOrigin) As Long
            Throw New NotSupportedException()
        End Function
        Public Overrides Sub SetLength(value As Long)
            Throw New NotSupportedException()
        End Sub
        Public Overrides Sub Write(buffer() As Byte, offset As Integer, count As Integer)
            m_Inner.Write(buffer, offset, count)
        End Sub
        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing AndAlso Not m_Closed Then
                m_Closed = True
                ' The data stream is closed first; an FTP server sends its final transfer reply
                ' only after the data connection closes.
                m_Inner.Dispose()
                ' Waits on the control connection for the reply that ends this transfer.
                Dim Reply As FluentFTP.FtpReply = m_Client.GetReply()
                ' A refusal throws from Dispose, so a Using around the stream reports it at End
                ' Using; m_Closed is already set, so the reply is not read twice.
                If Not Reply.Success Then Throw New IOException($"The FTP server refused the transfer: {Reply.Code} {Reply.Message}")
            End If
            MyBase.Dispose(disposing)
        End Sub
    End Class

#End Region

    ''' <summary>
    ''' Each client is disposed and cleared when present, so calling this with none open does
    ''' nothing.
    ''' </summary>
    Private Sub CloseClients()
        If m_Ftp IsNot Nothing Then
            m_Ftp.Dispose()
            m_Ftp = Nothing
        End If
        If m_Sftp IsNot Nothing Then
            m_Sftp.Dispose()
            m_Sftp = Nothing
        End If
    End Sub

    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not disposedValue Then
            If disposing Then
                Try
                    ' Exceptions from closing are passed to MELRADEX_AssertErrAttach and not
                    ' rethrown.
                    CloseClients()
                Catch ex As Exception
                    MELRADEX_AssertErrAttach(ex)
                End Try
            End If
            ' Set even when closing failed, so a second Dispose does nothing.
            disposedValue = True
        End If
    End Sub

    ''' <summary>
    ''' The clients are closed only through this call, e.g. from ReleaseFTPConnection for a
    ''' connection it does not keep.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
    End Sub
End Class
