Imports System.IO
Imports MELRADEXLicenseLib4
Imports MimeKit
Imports RalriVia
Imports Xunit

''' <summary>
''' SendEMail as 022's AlertMessage calls it, against the test SMTP server that the test run starts
''' on 127.0.0.1:2525 (smtp/start-smtp.sh): it accepts the login mailuser/mailpass and writes every
''' message it receives into its spool folder.
''' </summary>
<Collection("cMELRADEX")>
Public Class MailTests
    ''' <summary>
    ''' Port the test SMTP server listens on; SendAlert sends here unless a test passes another
    ''' port.
    ''' </summary>
    Private Const Port As Integer = 2525
    ''' <summary>
    ''' The test server writes each received message as an .eml file into this folder, and Received
    ''' reads them back from it. The environment variable overrides the default path.
    ''' </summary>
    Private Shared ReadOnly Spool As String = If(Environment.GetEnvironmentVariable("MAILSQL_SMTP_SPOOL"), "/tmp/MailSql.smtp")

    ''' <summary>
    ''' Behind.Construct runs the SendEMail constructor with the shared common instance up to its
    ''' signature check, so the object is set up the way a signed build would leave it.
    ''' </summary>
    Private Shared Function NewSendEMail() As SendEMail
        Return Behind.Construct(Of SendEMail)(Behind.Common)
    End Function

    ''' <summary>The call of AlertMessage.SendAlerts, with the stored (encrypted) login.</summary>
    Private Shared Function SendAlert(Mail As SendEMail, ByRef MailStatus As String, Subject As String, Password As String,
                                      Optional SmtpPort As Integer = Port, Optional Bcc As String = "", Optional ByRef NumSent As Integer = 0) As Boolean
        ' The user name is encrypted with key 1 and the password with key 2. The body carries
        ' quotes and a CRLF, and the two To addresses arrive in one semicolon-separated string.
        Return Mail.SendEmail(MailStatus, "Job ""Nightly"" aborted." & vbCrLf & "See the log for additional details. ", "one@dest.example;two@dest.example", Nothing, Subject,
                              "alerts@sender.example", "Alerts", "alerts@sender.example",
                              "127.0.0.1", MELRADEXCrypto.Symmetric.TranslateTo("mailuser", 1), MELRADEXCrypto.Symmetric.TranslateTo(Password, 2), SmtpPort, Bcc, NumSent)
    End Function

    ''' <summary>
    ''' Messages are matched by subject. Each test puts a fresh GUID in its subject, so messages
    ''' left in the shared spool by earlier runs or other tests never match. If the folder does not
    ''' exist yet, the list comes back empty.
    ''' </summary>
    Private Shared Function Received(Subject As String) As List(Of MimeMessage)
        Dim Found As New List(Of MimeMessage)
        If Directory.Exists(Spool) Then
            For Each f As String In Directory.GetFiles(Spool, "*.eml")
                Dim Msg As MimeMessage = MimeMessage.Load(f)
                If Msg.Subject = Subject Then Found.Add(Msg)
            Next
        End If
        Return Found
    End Function

    <Fact>
    Public Sub AlertBatchOfTwoMessagesWithAttachmentArrivesAsSent()
        Dim Subject As String = "Alert: 'Nightly' " & Guid.NewGuid().ToString("N")
        Dim Attachment As String = Path.Combine(Path.GetTempPath(), "alert-" & Guid.NewGuid().ToString("N") & ".txt")
        ' The attachment's text is compared after decoding further down, so it must be known here.
        File.WriteAllText(Attachment, "alert details")
        Dim Status As String = Nothing
        Dim NumSent As Integer
        Using Mail As SendEMail = NewSendEMail()
            Mail.CopyToSender = False
            Assert.True(Mail.AddAttachment(Attachment))
            ' Status is the assert message, so a failure shows the reply SendEmail recorded.
            Assert.True(SendAlert(Mail, Status, Subject, "mailpass", Bcc:="three@dest.example", NumSent:=NumSent), Status)
        End Using
        Assert.Equal("", Status)
        ' NumSent counts recipients, not messages: two To addresses plus one Bcc address make 3,
        ' even though only two messages arrive.
        Assert.Equal(3, NumSent)

        ' The To recipients in one message; the Bcc recipient in its own, addressed to NoReply@.
        Dim Msgs As List(Of MimeMessage) = Received(Subject)
        Assert.Equal(2, Msgs.Count)
        ' X-Envelope-To is added by the test server. Sorting makes the comparison independent of
        ' the order in which the messages were written.
        Dim Envelopes As List(Of String) = Msgs.Select(Function(m) m.Headers("X-Envelope-To")).OrderBy(Function(s) s).ToList()
        ' The Bcc message's envelope holds the NoReply address at the sender's domain beside the
        ' Bcc recipient.
        Assert.Equal({"NoReply@sender.example,three@dest.example", "one@dest.example,two@dest.example"}, Envelopes)
        For Each Msg As MimeMessage In Msgs
            Assert.Equal("alerts@sender.example", Msg.Headers("X-Envelope-From"))
            Assert.Contains("Job ""Nightly"" aborted.", Msg.TextBody)
            ' Exactly one attachment per message shows that the single file added once goes into
            ' both messages.
            Dim Part As MimePart = Assert.IsAssignableFrom(Of MimePart)(Assert.Single(Msg.Attachments))
            Assert.Equal(Path.GetFileName(Attachment), Part.FileName)
            Using ms As New MemoryStream
                ' DecodeTo undoes the transfer encoding, so the bytes can be compared with the
                ' text written to the file.
                Part.Content.DecodeTo(ms)
                Assert.Equal("alert details", System.Text.Encoding.UTF8.GetString(ms.ToArray()))
            End Using
        Next
    End Sub

    <Fact>
    Public Sub RefusedLoginIsReportedInTheStatus()
        Dim Subject As String = "Refused " & Guid.NewGuid().ToString("N")
        Dim Status As String = Nothing
        Using Mail As SendEMail = NewSendEMail()
            Assert.False(SendAlert(Mail, Status, Subject, "wrong"))
        End Using
        ' 535 is the SMTP reply for failed authentication, and the server's reply ends up in
        ' Status.
        Assert.Contains("535", Status)
        Assert.Empty(Received(Subject))
    End Sub

    <Fact>
    Public Sub UnreachableServerIsReportedAfterTheRetries()
        ' Port 0 lets the system pick a free port. Stopping the listener right away leaves a port
        ' on which connections are refused.
        Dim Listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        Listener.Start()
        Dim ClosedPort As Integer = CType(Listener.LocalEndpoint, Net.IPEndPoint).Port
        Listener.Stop()
        Dim Status As String = Nothing
        Dim Watch As Stopwatch = Stopwatch.StartNew()
        Using Mail As SendEMail = NewSendEMail()
            Assert.False(SendAlert(Mail, Status, "Unreachable", "mailpass", SmtpPort:=ClosedPort))
        End Using
        ' The socket's refusal text is compared ignoring case.
        Assert.Contains("refused", Status, StringComparison.OrdinalIgnoreCase)
        ' four tries, three seconds apart
        Assert.True(Watch.Elapsed.TotalSeconds >= 9, Watch.Elapsed.ToString())
    End Sub

    <Fact>
    Public Sub EmbeddedImageIsLinkedUnderTheCidThatTheHtmlNames()
        ' A short byte array turned into Base64 to build a data URI. Only its MIME type and
        ' linkage are checked, not its content.
        Dim Png As String = Convert.ToBase64String(New Byte() {&H89, &H50, &H4E, &H47, 13, 10, 26, 10})
        Dim Msg As New MimeMessage
        Using Mail As SendEMail = NewSendEMail()
            ' LoadMessageBody fills Msg. Per the asserts below, the data URI is replaced by a cid
            ' reference, and the image becomes a body part whose Content-Id ends in _1 for the
            ' first image.
            Mail.LoadMessageBody(Msg, "<p>Chart</p><img src=""data:image/png;base64," & Png & """ alt=""chart"">", "Chart")
        End Using
        Assert.Contains("src=""cid:MELRADEXImg_1""", Msg.HtmlBody)
        Dim Image As MimeEntity = Assert.Single(Msg.BodyParts.Where(Function(p) p.ContentType.MimeType = "image/png"))
        Assert.Equal("MELRADEXImg_1", Image.ContentId)
    End Sub

    ' The rules SendEmail applies before anything is sent: recipients are cleaned of prefixes,
    ' brackets and quotes (a name before "<" becomes the display name), then checked.
    <Theory>
    <InlineData("SMTP:ops@dest.example", "ops@dest.example", "")>
    <InlineData("mailto:'ops@dest.example'", "ops@dest.example", "")>
    <InlineData("""Night Ops"" <ops@dest.example>", "ops@dest.example", "Night Ops")>
    Public Sub AddressIsCleanedBeforeItIsChecked(Given As String, Expected As String, ExpectedName As String)
        ' Name is filled by reference. It stays empty when the address has no display name.
        Dim Name As String = ""
        Assert.Equal(Expected, SendEMail.FixEMailAddress(Given, Name))
        Assert.Equal(ExpectedName, Name)
        ' The cleaned address must then pass the same format check SendEmail applies.
        Assert.True(SendEMail.IsValidEMailFormat(Expected))
    End Sub

    <Theory>
    <InlineData("ops@dest..example")>
    <InlineData("ops at dest.example")>
    <InlineData("ops@dest@example")>
    <InlineData("")>
    Public Sub MalformedAddressIsRefused(Address As String)
        ' The cases are a doubled dot, no at-sign, two at-signs, and an empty string.
        Assert.False(SendEMail.IsValidEMailFormat(Address))
    End Sub

    <Fact>
    Public Sub SubjectLosesMarkupAndIsCutTo255()
        ' Outer spaces are trimmed, angle brackets become square brackets, and both '&' and '#'
        ' become '_', which is how "&#169;" turns into "__169;".
        Assert.Equal("[b]Job[/b] __169;", SendEMail.ValidSubject(" <b>Job</b> &#169; "))
        ' 300 characters are cut to 255.
        Assert.Equal(255, SendEMail.ValidSubject(New String("x"c, 300)).Length)
    End Sub
End Class
