' Builds and sends e-mail through MimeKit and MailKit. Callers set address, subject, body and
' server fields through properties or through SendEmail's optional arguments. SendEmail normalises
' and checks addresses with FixEMailAddress and IsValidEMailFormat, assembles a MimeMessage body
' and hands the message to SendBatch. SendBatch connects, authenticates when the decoded Register1
' and Register2 values are present, splits recipients into messages of at most MaxRecipientsPerMsg
' and raises MsgSendStatus after each send. LoadMessageBody is a separate path that turns inline
' Base64 images in HTML into linked resources. Every public routine brackets its work with
' RoutinePush and RoutinePop on the shared MELRADEXCommonSource.cMELRADEX object, which the
' constructor sets.
Imports System.Text
Imports MimeKit
Imports MailKit
Imports MailKit.Search
Imports MailKit.Security
Imports MailKit.Net.Smtp
Imports System.IO
Imports System.Threading
Imports DorleTra
Imports MELRADEXLicenseLib4

''' <summary>
''' SendEmail writes its non-empty arguments into the same fields the properties use, so values from
''' an earlier call or property set carry into later sends unless they are replaced.
''' </summary>
Public Class SendEMail
    Implements IDisposable


#Region " Module members"

    Const ModuleName As String = "SendEMail"

    Private m_SMTPServer As String = ""
    ''' <summary>
    ''' The default of 25 also serves as the "not given" marker in SendEmail, which overwrites this
    ''' field only when its SMTPPort argument differs from 25.
    ''' </summary>
    Private m_SMTPPort As Integer = 25
    Private m_MsgFrom As String = ""
    Private m_MsgFromName As String = ""
    Private m_MsgTo As String = ""
    Private m_MsgToName As String = ""
    Private m_MsgBCC As String = ""
    Private m_MsgReplyTo As String = ""
    Private m_MsgSubject As String = ""
    Private m_MsgText As String = ""
    Private m_HTMLText As String = ""
    Private m_IsBodyHtml As Boolean = False
    ''' <summary>
    ''' Kept in the form it was set in; only the private getters translate it.
    ''' </summary>
    Private m_Register1 As String = ""
    Private m_Register2 As String = ""
    ''' <summary>
    ''' Shared by all instances: RemoteCertificateValidationCallback consults it when the server
    ''' certificate has errors, and SendBatch uses it to turn off revocation checking.
    ''' </summary>
    Public Shared Property IgnoreCertificateErrors As Boolean
    ''' <summary>
    ''' Shared by all instances; when the certificate's hash string equals this value, a certificate
    ''' that failed validation is accepted.
    ''' </summary>
    Public Shared Property KnownCertThumbprint As String

    Private disposedValue As Boolean

#End Region

#Region "Constructor(s)"

    Public Sub New(ByVal clsMELRADEX As DorleTra.MELRADEXCommon)
        ' The common object is reached through the type name rather than through Me, so the most
        ' recently constructed instance decides which object all instances log through.
        MELRADEXCommonSource.cMELRADEX = clsMELRADEX
        Dim RoutineId As Integer
        Try

            RoutineId = MELRADEXCommonSource.cMELRADEX.MELRADEX_RoutinePush(ModuleName & "." & System.Reflection.MethodInfo.GetCurrentMethod.Name)

            MELRADEXCommonSource.cMELRADEX.TraceDLLVersion()

            MELRADEX_MsgToken(4565311075909209814L, True)

        Catch ex As System.Exception
            ' The exception is rethrown after it is attached, so a failed construction still
            ' reaches the caller, and the Finally pop keeps the routine stack balanced either way.
            MELRADEX_AssertErrAttach(ex)
            Throw
        Finally
            MELRADEXCommonSource.cMELRADEX.MELRADEX_RoutinePop(RoutineId)

        End Try
    End Sub

#End Region

#Region "Messaging Properties"

    ''' <summary>
    ''' Raised by SendBatch after each successful send with the running count of recipients
    ''' delivered so far and the total of To plus Bcc recipients being processed; the sender copy is
    ''' not counted.
    ''' </summary>
    Public Event MsgSendStatus(ByVal NumSent As Integer, ByVal NumMessages As Integer)
    ''' <summary>
    ''' Milliseconds, copied into the SmtpClient's Timeout in SendBatch; 180000 is three minutes.
    ''' </summary>
    Property Timeout As Integer = 180000

    ReadOnly Property MaxRecipientsPerMsg As Integer
        Get
            ' SendBatch puts at most this many addresses into one message's To list (To batches)
            ' or Bcc list (Bcc batches); 200 To recipients go out as 90, 90 and 20.
            Return 90
        End Get
    End Property

    ''' <summary>
    ''' SendEmail applies this before setting the subject. Nothing becomes an empty string through
    ''' the concatenation, angle brackets become square brackets, the "&amp;#" pair becomes two
    ''' underscores, and the result is cut to 255 characters; for example " &lt;Order&gt; &amp;#169;
    ''' " becomes "[Order] __169;".
    ''' </summary>
    Shared Function ValidSubject(ByVal Subject As String) As String

        Dim sbSubject As StringBuilder = New StringBuilder(Trim(Subject & ""))
        sbSubject.Replace("<"c, "["c)
        sbSubject.Replace(">"c, "]"c)
        sbSubject.Replace("&#", "__")
        If (sbSubject.Length > 255) Then
            sbSubject.Length = 255
        End If

        Return sbSubject.ToString
    End Function

    ''' <summary>
    ''' Read once by SendBatch; when True, the reply-to address gets its own copy unless it is one
    ''' of the three fixed generic addresses.
    ''' </summary>
    Property CopyToSender As Boolean = True
    ''' <summary>
    ''' SendBatch writes this onto every message it sends, which overrides any priority already set
    ''' on a message passed in.
    ''' </summary>
    Property MsgPriority As MessagePriority = MessagePriority.Normal
    ''' <summary>
    ''' In SendBatch, True selects SecureSocketOptions.Auto and installs the certificate callback;
    ''' False connects with SecureSocketOptions.None.
    ''' </summary>
    Property EnableSsl As Boolean
    Property SMTPServer() As String
        Get
            Return Me.m_SMTPServer
        End Get

        Set(ByVal Value As String)
            Me.m_SMTPServer = Value
        End Set
    End Property

    Property SMTPPort() As Integer
        Get
            Return Me.m_SMTPPort
        End Get

        Set(ByVal Value As Integer)
            Me.m_SMTPPort = Value
        End Set
    End Property

    Public Property MsgFrom() As String
        Get
            Return Me.m_MsgFrom
        End Get

        Set(ByVal Value As String)
            Me.m_MsgFrom = Value
        End Set
    End Property

    Public Property MsgFromName() As String
        Get
            Return Me.m_MsgFromName
        End Get

        Set(ByVal Value As String)
            Me.m_MsgFromName = Value
        End Set
    End Property
    Property MsgTo() As String
        Get
            Return Me.m_MsgTo
        End Get

        Set(ByVal Value As String)
            Me.m_MsgTo = Value
            If (LCase(Left(Me.m_MsgTo, 5)) = "smtp:") Then
                Me.m_MsgTo = Mid(Me.m_MsgTo, 6)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Holds display names separated by ";", which SendEmail pairs by position with the addresses
    ''' in MsgTo.
    ''' </summary>
    Property MsgToName() As String
        Get
            Return Me.m_MsgToName
        End Get

        Set(ByVal Value As String)
            Me.m_MsgToName = Value
        End Set
    End Property
    Property MsgBCC() As String
        Get
            Return (Me.m_MsgBCC)
        End Get

        Set(ByVal Value As String)
            Me.m_MsgBCC = Value
            If (LCase(Left(Me.m_MsgBCC, 5)) = "smtp:") Then
                Me.m_MsgBCC = Mid(Me.m_MsgBCC, 6)
            End If
        End Set
    End Property

    Property MsgReplyTo() As String
        Get
            Return (Me.m_MsgReplyTo)
        End Get

        Set(ByVal Value As String)
            Me.m_MsgReplyTo = Value
            If (LCase(Left(Me.m_MsgReplyTo, 5)) = "smtp:") Then
                Me.m_MsgReplyTo = Mid(Me.m_MsgReplyTo, 6)
            End If
        End Set
    End Property

    Public Property MsgSubject() As String
        Get
            Return Me.m_MsgSubject
        End Get

        Set(ByVal Value As String)
            Me.m_MsgSubject = Value
        End Set
    End Property

    ''' <summary>
    ''' Sent as plain text, or as HTML when MsgIsBodyHtml is True and HTMLText is empty; the body
    ''' choice is made in SendEmail.
    ''' </summary>
    Property MsgText() As String
        Get
            Return Me.m_MsgText
        End Get

        Set(ByVal Value As String)
            Me.m_MsgText = Value
        End Set
    End Property

    Property HTMLText() As String
        Get
            Return Me.m_HTMLText
        End Get

        Set(ByVal Value As String)
            Me.m_HTMLText = Value
        End Set
    End Property

    Property MsgIsBodyHtml() As Boolean
        Get
            Return Me.m_IsBodyHtml
        End Get

        Set(ByVal Value As Boolean)
            Me.m_IsBodyHtml = Value
        End Set
    End Property

    ''' <summary>
    ''' Only this class can read the value, and reading returns it after
    ''' MELRADEXCrypto.Symmetric.TranslateFrom; the setter stores what it is given. SendBatch
    ''' uses Register1 as the user name and Register2 as the password.
    ''' </summary>
    Public Property Register1() As String
        Private Get
            Dim str1 As String = MELRADEXCrypto.Symmetric.TranslateFrom(Me.m_Register1, 1)
            Return str1
        End Get
        Set(ByVal value As String)
            Me.m_Register1 = value
        End Set
    End Property

    ''' <summary>
    ''' SendBatch builds a credential only when this and Register1 both translate to non-empty text;
    ''' otherwise it connects without authenticating.
    ''' </summary>
    Public Property Register2() As String
        Private Get
            Dim str1 As String = MELRADEXCrypto.Symmetric.TranslateFrom(Me.m_Register2, 2)
            Return str1
        End Get
        Set(ByVal value As String)
            Me.m_Register2 = value
        End Set
    End Property

#End Region

#Region "Methods"
    ''' <summary>
    ''' Optional arguments overwrite the matching fields only when non-empty (the port only when it
    ''' is not 25), so omitted values fall back to what earlier calls or property sets left. The
    ''' result is True only when ErrorMessage stays empty: a message whose invalid recipients were
    ''' skipped is still sent but reports False. NumMsgsSent counts recipients that SendBatch
    ''' reached, not messages.
    ''' </summary>
    Public Function SendEmail(ByRef ErrorMessage As String,
                              Optional ByVal MsgText As String = Nothing,
                              Optional ByVal MsgTo As String = Nothing,
                              Optional ByVal MsgToName As String = Nothing,
                              Optional ByVal MsgSubject As String = Nothing,
                              Optional ByVal MsgFrom As String = Nothing,
                              Optional ByVal MsgFromName As String = Nothing,
                              Optional ByVal MsgReplyTo As String = Nothing,
                              Optional ByVal SMTPServer As String = Nothing,
                              Optional ByVal Register1 As String = Nothing,
                              Optional ByVal Register2 As String = Nothing,
                              Optional ByVal SMTPPort As Integer = 25,
                              Optional ByVal MsgBCC As String = "",
                              Optional ByRef NumMsgsSent As Integer = Nothing) As Boolean

        Dim RoutineId As Integer
        Dim blnReturn As Boolean
        Dim strAddress As String = ""
        Dim strDisplayName As String = ""
        Dim EmailMsg As MimeMessage = New MimeMessage

        ' Every exit path, including the early validation exits, passes through Finally, which
        ' logs, clears queued attachments and pops the routine.
        Try

            RoutineId = MELRADEXCommonSource.cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".SendEmail")

            ErrorMessage = ""
            blnReturn = False
            NumMsgsSent = 0


            If Len(MsgText) > 0 Then
                Me.m_MsgText = MsgText
            End If

            If Len(MsgTo) > 0 Then
                ' To, BCC and Reply-To go through their property setters, which strip a leading
                ' "smtp:"; the other fields are written directly.
                Me.MsgTo = MsgTo
            End If

            If Len(MsgToName) > 0 Then
                Me.m_MsgToName = MsgToName
            End If
            If Len(MsgBCC) > 0 Then
                Me.MsgBCC = MsgBCC
            End If
            If Len(MsgReplyTo) > 0 Then
                Me.MsgReplyTo = MsgReplyTo
            End If
            If Len(MsgSubject) > 0 Then
                Me.m_MsgSubject = MsgSubject
            End If

            If Len(MsgFrom) > 0 Then
                Me.MsgFrom = MsgFrom
            End If
            If Len(MsgFromName) > 0 Then
                Me.m_MsgFromName = MsgFromName
            End If
            If Len(SMTPServer) > 0 Then
                Me.m_SMTPServer = SMTPServer
            End If

            ' This argument cannot switch the port back to 25 once the field holds another value;
            ' set the SMTPPort property for that.
            If SMTPPort <> 25 Then
                Me.m_SMTPPort = SMTPPort
            End If

            If Len(Register1) > 0 Then
                Me.m_Register1 = Register1
            End If
            If Len(Register2) > 0 Then
                Me.m_Register2 = Register2
            End If

            If Len(Me.m_MsgTo) = 0 Then
                ' EVENT: Send Email: Missing [Send Email To].
                ErrorMessage = MELRADEX_Msg(4416)
                Exit Function
            End If

            If Len(Me.m_MsgFrom) = 0 Then
                ErrorMessage = MELRADEX_Msg(4417)
                Exit Function
            End If

            ' The from-name field is passed by reference, so a "Name <addr>" value in MsgFrom
            ' moves the name into m_MsgFromName and leaves only the address.
            Me.m_MsgFrom = FixEMailAddress(Me.m_MsgFrom, Me.m_MsgFromName)

            If Not IsValidEMailFormat(Me.m_MsgFrom) Then
                ' EVENT: Send Email: Send-From E-Mail Address is not valid
                ErrorMessage = MELRADEX_Msg(4418)
                Exit Function
            End If

            With EmailMsg
                .From.Add(New MailboxAddress(Me.m_MsgFromName, Me.m_MsgFrom))
            End With

            ' Iterate through the to, cc and bcc elements of the record 
            ' searching for valid e-mail addresses.

            ' Replace the current ";" delimiters with ","s
            Me.m_MsgTo = Replace(Me.m_MsgTo, ";", ",")


            Do

                strAddress = MELRADEXCommonSource.cMELRADEX.MELRADEX_ParseDelimitedString(Me.m_MsgTo, ",")
                strAddress.Trim()

                strDisplayName = MELRADEXCommonSource.cMELRADEX.MELRADEX_ParseDelimitedString(Me.m_MsgToName, ";")
                strAddress = FixEMailAddress(strAddress, strDisplayName)

                If strAddress.Length <= 0 Then Exit Do

                If Not IsValidEMailFormat(strAddress) Then
                    ' EVENT: Send Email: Send-To e-mail address is not valid.
                    ' Send-To Email address: "{0}" for Person: "{1}", is not valid.
                    ErrorMessage = ErrorMessage & String.Format(MELRADEX_Msg(4419), strAddress, strDisplayName) & vbNewLine
                Else
                    Try


                        If strDisplayName.Length > 0 Then
                            With EmailMsg
                                .To.Add(New MailboxAddress(strDisplayName, strAddress))
                            End With
                        Else
                            With EmailMsg
                                .To.Add(New MailboxAddress("", strAddress))
                            End With

                        End If

                    Catch ex As System.Exception
                        ' EVENT: Send Email: Failed to add Send-To Person: "{0}"
                        MELRADEXCommonSource.cMELRADEX.MELRADEX_ErrAttach(Exception:=ex)
                        ErrorMessage = ErrorMessage & String.Format(MELRADEX_Msg(4420), strAddress) & vbNewLine
                    End Try
                End If
            Loop

            Me.m_MsgBCC = Replace(Me.m_MsgBCC, ";", ",")

            ' Bcc entries never carry display names; the same skip-and-report rule as the To loop
            ' applies.
            Do
                strAddress = MELRADEXCommonSource.cMELRADEX.MELRADEX_ParseDelimitedString(Me.m_MsgBCC, ",")
                strAddress.Trim()
                strDisplayName = ""
                strAddress = FixEMailAddress(strAddress, strDisplayName)

                If strAddress.Length <= 0 Then Exit Do

                If Not IsValidEMailFormat(strAddress) Then
                    ' EVENT: Send Email: Send-To e-mail address is not valid.
                    ' Send-To Email address: "{0}" for Person: "{1}", is not valid.
                    ErrorMessage = ErrorMessage & String.Format(MELRADEX_Msg(4419), strAddress, strDisplayName) & vbNewLine
                Else
                    Try
                        With EmailMsg
                            .Bcc.Add(New MailboxAddress("", strAddress))
                        End With

                    Catch ex As System.Exception
                        MELRADEXCommonSource.cMELRADEX.cMELRADEXLog.InsertMsg("Recipient exception caught", True)
                        ' EVENT: Send Email: Failed to add Send-To Person: "{0}"
                        MELRADEXCommonSource.cMELRADEX.MELRADEX_ErrAttach(Exception:=ex)
                        ErrorMessage = ErrorMessage & String.Format(MELRADEX_Msg(4420), strAddress) & vbNewLine
                    End Try
                End If

            Loop

            ' At least one valid To or Bcc recipient is required; with none, the call ends with
            ' the accumulated per-address errors plus this message.
            If EmailMsg.To.Count = 0 AndAlso EmailMsg.Bcc.Count = 0 Then
                'No To And No BCC
                ' EVENT: Send Email: There are no valid recipients
                ErrorMessage = ErrorMessage & MELRADEX_Msg(4415)

                Exit Function
            End If

            ' An invalid reply-to is reported but does not stop the send; SendBatch then uses the
            ' From address as the reply-to.
            If Len(Me.m_MsgReplyTo) > 0 Then
                Me.m_MsgReplyTo = Me.FixEMailAddress(Me.m_MsgReplyTo)

                If Not IsValidEMailFormat(Me.m_MsgReplyTo) Then
                    ' EVENT: Send Email: Send-Reply-To e-mail address is not valid.
                    ' Send-Reply-to Email address: "{0}", is not valid.
                    ErrorMessage = ErrorMessage & String.Format(MELRADEX_Msg(4421), Me.m_MsgReplyTo) & vbNewLine
                Else
                    With EmailMsg
                        .ReplyTo.Clear()
                        .ReplyTo.Add(New MailboxAddress("", Me.m_MsgReplyTo))
                    End With
                End If

            End If

            'Set the priority and the subject of the message.
            EmailMsg.Priority = MsgPriority

            If MELRADEXCommonSource.cMELRADEX.cMELRADEXLog.LogIsActive Then
                MELRADEXCommonSource.cMELRADEX.cMELRADEXLog.InsertMsg(TraceMsgRecipients(EmailMsg))
            End If

            ' The cleaned subject is written back to the field, so it persists into later calls.
            Me.m_MsgSubject = ValidSubject(Me.m_MsgSubject)

            EmailMsg.Subject = m_MsgSubject
            MELRADEXCommonSource.cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Subject: {0}", Me.m_MsgSubject))

            'Create the body builder instance, and populate the body.
            'The body builder takes care of matching the body content
            'with related elements such as embedded pictures.
            'Set up the body builder and its components.

            Dim Builder As BodyBuilder = Nothing

            ' The body comes from HTMLText and MsgText. If HTMLText is empty, MsgText is used
            ' alone, as HTML when MsgIsBodyHtml is set and as plain text otherwise. If MsgText is
            ' empty, HTMLText is the HTML body. If both are set, the message gets a plain text
            ' part and an HTML part. Every branch creates a Builder.
            If Len(HTMLText) = 0 Then

                If Builder Is Nothing Then
                    Builder = New BodyBuilder()
                End If

                'HTML is setup as MsgText
                If Me.m_IsBodyHtml Then
                    'HTML will come from MsgText
                    Builder.HtmlBody = Me.m_MsgText
                Else

                    Dim sb As New StringBuilder(Me.m_MsgText)

                    ' Typographic single quotes become apostrophes and the left double quote
                    ' becomes a straight double quote before the text is sent as plain text.
                    sb.Replace("‘"c, "'"c)
                    sb.Replace("’"c, "'"c)
                    sb.Replace(ChrW(&H201C), ControlChars.Quote)
                    sb.Replace(ChrW(&H201D), "'"c)

                    'Not HMTLText, so it must be plain text.
                    Builder.TextBody = sb.ToString

                    sb = Nothing

                End If

            ElseIf Len(Me.m_MsgText) = 0 Then

                'MsgText is empty, so HTMLText must be "the" Text

                If Builder Is Nothing Then
                    Builder = New BodyBuilder()
                End If

                Builder.HtmlBody = HTMLText

            Else
                ' Message contains text and and HTML, so MsgText is plain text and HTMLText is HTML
                If Builder Is Nothing Then
                    Builder = New BodyBuilder()
                End If

                Dim sb As New StringBuilder(Me.m_MsgText)

                sb.Replace("‘"c, "'"c)
                sb.Replace("’"c, "'"c)
                sb.Replace(ChrW(&H201C), ControlChars.Quote)
                sb.Replace(ChrW(&H201D), "'"c)
                Builder.TextBody = sb.ToString
                sb = Nothing

                Builder.HtmlBody = HTMLText

            End If

            ' Attachments are added by file path, so the files are read here; a missing or locked
            ' file throws and is reported through the outer Catch.
            If Me.m_Attachments IsNot Nothing Then
                For Each atch As String In Me.m_Attachments
                    Call Builder.Attachments.Add(atch)
                Next
            End If

            ' set the Builder into the message
            If Builder IsNot Nothing Then
                EmailMsg.Body = Builder.ToMessageBody()
            End If

            Dim ErrMsgs As String = ""
            ' SendBatch gets an empty ToDescription, so Bcc-only batches go to the sender copy or
            ' to a NoReply address without an overriding display name.
            NumMsgsSent = SendBatch(EmailMsg, "", ErrMsgs)
            ErrorMessage &= ErrMsgs

            blnReturn = (Len(ErrorMessage) = 0)

        Catch ex As System.Exception
            MELRADEX_AssertErrAttach(ex)
            ErrorMessage &= MELRADEXException.MELRADEX_ExceptionMessage(ex)
        Finally
            If MELRADEXCommonSource.cMELRADEX.cMELRADEXLog.LogIsActive Then
                MELRADEXCommonSource.cMELRADEX.cMELRADEXLog.InsertMsg($"Message sent to {NumMsgsSent} recipients. " & ErrorMessage)
            End If
            ' Because the list is cleared here, queued attachments serve one SendEmail call only,
            ' even when that call exits early on validation.
            Me.m_Attachments = Nothing
            If EmailMsg IsNot Nothing Then
                EmailMsg = Nothing
            End If
            MELRADEXCommonSource.cMELRADEX.MELRADEX_RoutinePop(RoutineId)
        End Try

        Return blnReturn

    End Function

    ''' <summary>
    ''' SendBatch installs this callback only when EnableSsl is set. A certificate without errors is
    ''' accepted at once. Otherwise, when logging is on, it logs the policy errors, subject, issuer,
    ''' validity dates, hash and chain statuses, and then accepts the certificate only if the hash
    ''' matches KnownCertThumbprint or IgnoreCertificateErrors is set.
    ''' </summary>
    Private Function RemoteCertificateValidationCallback(sender As Object, certificate As System.Security.Cryptography.X509Certificates.X509Certificate, chain As System.Security.Cryptography.X509Certificates.X509Chain, sslPolicyErrors As System.Net.Security.SslPolicyErrors) As Boolean

        If sslPolicyErrors = System.Net.Security.SslPolicyErrors.None Then
            'No certificate errors to deal with. Return True so no errors are reported.
            Return True
        End If

        If MELRADEXCommonSource.cMELRADEX.cMELRADEXLog.LogIsActive Then
            'Trace info about the problem.
            Dim sb As New System.Text.StringBuilder(4096)
            sb.AppendFormat("RemoteCertificateValidationCallback Certificate is not valid. sslPolicyErrors={0}", sslPolicyErrors.ToString)
            sb.Append(Environment.NewLine)
            sb.AppendFormat("Certificate Subject={0}", certificate.Subject)
            sb.AppendFormat(", Issuer={0}", certificate.Issuer)
            sb.Append(Environment.NewLine)
            sb.AppendFormat("    EffectiveDate={0}", certificate.GetEffectiveDateString)
            sb.AppendFormat(", ExpirationDate={0}", certificate.GetExpirationDateString)
            sb.Append(Environment.NewLine)
            sb.AppendFormat("    CertHash={0}", certificate.GetCertHashString)

            If chain IsNot Nothing AndAlso chain.ChainStatus IsNot Nothing Then
                For Each status As System.Security.Cryptography.X509Certificates.X509ChainStatus In chain.ChainStatus
                    sb.Append(Environment.NewLine)
                    sb.AppendFormat("    ChainStatus={0}", status.StatusInformation)
                Next
            End If

            'Log info about the problem
            MELRADEXCommonSource.cMELRADEX.cMELRADEXLog.InsertMsg(sb.ToString)
            sb = Nothing
        End If

        'Check to see if we have a hard-coded cert thumbprint.
        If KnownCertThumbprint & "" = certificate.GetCertHashString Then
            'We have a hard-coded cert thumbprint and it matched this cert. Ignore the errors.
            MELRADEXCommonSource.cMELRADEX.cMELRADEXLog.InsertMsg("Ignoring SSL certificate error because it matches a known thumbprint.")
            ' Reached only on an exact, case-sensitive string match with the hex text from
            ' GetCertHashString, so the configured thumbprint must use the same format.
            Return True
        End If

        'Check to see if we are configured to ignore all certificate errors.
        If IgnoreCertificateErrors Then
            'Log an error
            MELRADEXCommonSource.cMELRADEX.cMELRADEXLog.InsertMsg("Ignore SSL certificate error.")
            Return True
        End If

        Return False

    End Function

#End Region

#Region "Support Functions for encoding, name parsing, file copy, etc"

    Shared Function FixEMailAddress(ByVal EMailAddress As String, Optional ByRef DisplayName As String = "") As String

        FixEMailAddress = Trim(EMailAddress)

        ' First, remove any SMTP: header

        If UCase(Left(FixEMailAddress, 5)) = "SMTP:" Then
            FixEMailAddress = Mid(FixEMailAddress, 6)
        End If
        ' Now remove any MAILTO: header

        If UCase(Left(FixEMailAddress, 7)) = "MAILTO:" Then
            FixEMailAddress = Mid(FixEMailAddress, 8)
        End If


        Dim intFirstBracket As Integer = 0
        Dim intSecondBracket As Integer = 0

        ' Remove the address from between the <> brackets
        intFirstBracket = FixEMailAddress.IndexOf("<"c)

        If intFirstBracket <> -1 Then
            ' When ">" is missing or comes before "<", the text is left as it is apart from
            ' trimming and quote removal.
            intSecondBracket = FixEMailAddress.IndexOf(">"c)
            If intSecondBracket > intFirstBracket Then


                If intFirstBracket > 0 Then
                    DisplayName = FixEMailAddress.Substring(0, intFirstBracket)
                End If


                FixEMailAddress = FixEMailAddress.Substring(intFirstBracket + 1, intSecondBracket - intFirstBracket - 1)


            End If
        End If

        'Now fix-up the DisplayName.
        DisplayName = DisplayName.Trim()

        If DisplayName.StartsWith(ControlChars.Quote) AndAlso DisplayName.EndsWith(ControlChars.Quote) Then
            DisplayName = Trim(DisplayName.Substring(1, DisplayName.Length - 2))
        End If

        If DisplayName.StartsWith("'"c) AndAlso DisplayName.EndsWith("'"c) Then
            DisplayName = Trim(DisplayName.Substring(1, DisplayName.Length - 2))
        End If

        'Make sure the DisplayName is not too long.
        If (Len(DisplayName) > 150) Then
            ' Long names are cut to 150 characters plus "...", which gives at most 153.
            DisplayName = DisplayName.Substring(0, 150) & "..."
        End If

        ' Also remove any extra information
        ' before the address than may be surrounded in quotes
        FixEMailAddress = Trim(FixEMailAddress)

        If FixEMailAddress.StartsWith(ControlChars.Quote) AndAlso FixEMailAddress.EndsWith(ControlChars.Quote) Then
            FixEMailAddress = Trim(FixEMailAddress.Substring(1, FixEMailAddress.Length - 2))
        End If

        If FixEMailAddress.StartsWith("'"c) AndAlso FixEMailAddress.EndsWith("'"c) Then
            FixEMailAddress = Trim(FixEMailAddress.Substring(1, FixEMailAddress.Length - 2))
        End If

    End Function

    ''' <summary>
    ''' File paths queued by AddAttachment; SendEmail adds them to the body and then sets the list
    ''' to Nothing.
    ''' </summary>
    Private m_Attachments As List(Of String)

    ''' <summary>
    ''' Always returns True; the path is not checked until SendEmail reads the file.
    ''' </summary>
    Public Function AddAttachment(ByVal AttachmentPath As String) As Boolean

        Dim RoutineId As Integer = MELRADEXCommonSource.cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".AddAttachment")
        Dim boolReturn As Boolean = False
        If Me.m_Attachments Is Nothing Then
            Me.m_Attachments = New List(Of String)
        End If
        Me.m_Attachments.Add(AttachmentPath)
        boolReturn = True
        MELRADEXCommonSource.cMELRADEX.MELRADEX_RoutinePop(RoutineId)
        Return boolReturn
    End Function

    Shared Function IsValidEMailFormat(ByVal EmailAddress As String) As Boolean

        Dim blnResult As Boolean = False

        Try
            If Len(EmailAddress) = 0 Then
                Exit Try
            End If

            If EmailAddress.IndexOf(" "c) >= 0 Then
                Exit Try
            End If

            If EmailAddress.IndexOf("..") >= 0 Then
                Exit Try
            End If

            Dim mailAddress As System.Net.Mail.MailAddress = New System.Net.Mail.MailAddress(EmailAddress)
            If EmailAddress.Split("@"c).Length <> 2 Then
                Exit Try
            End If
            blnResult = True

        Catch ex As Exception

        End Try

        Return blnResult
    End Function

    ''' <summary>
    ''' Builds multi-line log text of From, Reply-To, To, Bcc, subject and attachment count, writing
    ''' each address as "Name&lt;address&gt;" or as the bare address.
    ''' </summary>
    Shared Function TraceMsgRecipients(ByVal EMailMsg As MimeMessage) As String
        Dim sb As New StringBuilder(2048)

        If EMailMsg.From IsNot Nothing Then
            For Each addr As MailboxAddress In EMailMsg.From
                If Len(addr.Name) > 0 Then
                    sb.AppendFormat("From: {0}<{1}>", addr.Name, addr.Address)
                Else
                    sb.AppendFormat("From: {0}", addr.Address)
                End If
                sb.Append(ControlChars.NewLine)
            Next
        End If

        If EMailMsg.ReplyTo IsNot Nothing AndAlso EMailMsg.ReplyTo.Count > 0 Then
            sb.Append("ReplyTo: ")
            For Each addr As MailboxAddress In EMailMsg.ReplyTo
                If Len(addr.Name) > 0 Then
                    sb.AppendFormat("{0}<{1}>, ", addr.Name, addr.Address)
                Else
                    sb.AppendFormat("{0}, ", addr.Address)
                End If
            Next
            ' Removes the trailing ", " left by the loop; the Count > 0 guard ensures that at
            ' least one entry was appended.
            sb.Length -= 2
            sb.Append(ControlChars.NewLine)
        End If

        If EMailMsg.To IsNot Nothing AndAlso EMailMsg.To.Count > 0 Then
            sb.Append("To: ")
            For Each addr As MailboxAddress In EMailMsg.To
                If Len(addr.Name) > 0 Then
                    sb.AppendFormat("{0}<{1}>, ", addr.Name, addr.Address)
                Else
                    sb.AppendFormat("{0}, ", addr.Address)
                End If
            Next
            sb.Length -= 2
            sb.Append(ControlChars.NewLine)
        End If
        If EMailMsg.Bcc IsNot Nothing AndAlso EMailMsg.Bcc.Count > 0 Then
            sb.Append("Bcc: ")
            For Each addr As MailboxAddress In EMailMsg.Bcc
                If Len(addr.Name) > 0 Then
                    sb.AppendFormat("{0}<{1}>, ", addr.Name, addr.Address)
                Else
                    sb.AppendFormat("{0}, ", addr.Address)
                End If
            Next
            sb.Length -= 2
            sb.Append(ControlChars.NewLine)
        End If

        'subject
        sb.Append("Subject: ")
        sb.Append(EMailMsg.Subject)
        sb.Append(ControlChars.NewLine)

        'attachments
        If EMailMsg.Attachments.Count > 0 Then
            sb.AppendFormat("Attachments.Count={0:n0}", EMailMsg.Attachments.Count)
            sb.Append(ControlChars.NewLine)
        End If

        Return sb.ToString

    End Function
    ''' <summary>
    ''' Sends EmailMessage in batches over one SMTP connection and returns the number of To and Bcc
    ''' recipients sent so far. On an exception it stops, stores the error text in ErrorMessages and
    ''' still returns that partial count. The message's To, Bcc, ReplyTo and Priority are rewritten,
    ''' so on return To and Bcc hold only the last batch.
    ''' </summary>
    Public Function SendBatch(ByVal EmailMessage As MimeMessage, ByVal ToDescription As String, ByRef ErrorMessages As String, Optional MailClient As SmtpClient = Nothing) As Integer
        Dim RoutineId As Integer
        ErrorMessages = ""
        Dim NumMessagesSentOK As Integer = 0
        Dim NeedsSingleUseConnection As Boolean
        Dim intMsgPtr As Integer
        Dim intBccPtr As Integer

        Try
            RoutineId = MELRADEXCommonSource.cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".SendBatch")


            If EmailMessage Is Nothing Then
                Throw New ArgumentException("Missing e-mail message. ", "EmailMessage")
            End If
            If EmailMessage.From Is Nothing Then
                Throw New ArgumentException("E-Mail message is missing the sender's e-mail address. ", "EmailMessage.From")
            End If

            ' Reply-To defaults to From, and the address at ReplyTo(0) decides the sender copy
            ' below.
            If EmailMessage.ReplyTo.Count = 0 Then
                EmailMessage.ReplyTo.AddRange(EmailMessage.From)
            End If

            EmailMessage.Priority = MsgPriority

            If MailClient Is Nothing Then
                NeedsSingleUseConnection = True
                MailClient = New SmtpClient
            End If

            If EnableSsl Then
                MailClient.ServerCertificateValidationCallback = AddressOf RemoteCertificateValidationCallback
                'Check certificate revocation unless we are ignoring any kind of certificate error.
                MailClient.CheckCertificateRevocation = Not IgnoreCertificateErrors
            End If

            MailClient.Timeout = Timeout
            Dim cred As System.Net.NetworkCredential = Nothing
            Dim opts As SecureSocketOptions = SecureSocketOptions.Auto

            If Not EnableSsl Then
                opts = SecureSocketOptions.None
            End If

            ' Reading Register1 and Register2 runs their translation; both results must be
            ' non-empty for the client to authenticate.
            If Len(Register1) > 0 AndAlso Len(Register2) > 0 Then
                cred = New System.Net.NetworkCredential(Register1, Register2)
            End If

            If MELRADEXCommonSource.cMELRADEX.cMELRADEXLog.LogIsActive Then
                MELRADEXCommonSource.cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Sending e-mail to: {0}", ToDescription) & ControlChars.NewLine & String.Format("Timeout={0:n0}, Options={1} To.Count={2:n0}, Bcc.Count={3:n0}", MailClient.Timeout, opts, EmailMessage.To.Count, EmailMessage.Bcc.Count) & ControlChars.NewLine & String.Format("NumAttachments={0:n0}", If(EmailMessage.Attachments Is Nothing, 0, EmailMessage.Attachments.Count)))
            End If

            Dim intConnTry As Integer = 0
            ' Makes up to four connection attempts with three seconds between them; the fourth
            ' failure rethrows to the outer Catch.
            Do
                intConnTry = intConnTry + 1
                ' EVENT: SendBatch: Connect to the SMTP host.
                Try
                    MailClient.Connect(m_SMTPServer, m_SMTPPort, opts)
                    Exit Do
                Catch ex As Exception
                    If intConnTry > 3 Then Throw
                    MELRADEXCommonSource.cMELRADEX.MELRADEX_ErrAttach(0, "Attempt to connect failed. Retrying connection. ", Exception:=ex)
                    Thread.Sleep(3000)
                End Try
            Loop
            If cred IsNot Nothing Then
                MailClient.Authenticate(cred)
            End If

            ' Make a copy of the To and Bcc and CopyToSender to 
            ' make reognizing repeated batches MUCH easier.
            Dim tos As New List(Of MailboxAddress)(EmailMessage.To.Cast(Of MailboxAddress))
            ' Working copies of the recipients are needed because the message's own lists are
            ' cleared and refilled for each batch.
            Dim bccs As New List(Of MailboxAddress)(EmailMessage.Bcc.Cast(Of MailboxAddress))
            Dim blnCopyFrom As Boolean = Me.CopyToSender

            ' Make sure there's a ReplyTo
            If EmailMessage.ReplyTo.Count = 0 Then
                EmailMessage.ReplyTo.AddRange(EmailMessage.From)
            End If
            ' strReplyToName holds the lowercased reply-to address and strReplyTo holds its
            ' display name; both carry the sender copy through the rest of the method.
            Dim strReplyToName As String = DirectCast(EmailMessage.ReplyTo(0), MailboxAddress).Address.ToLower
            Dim strReplyTo As String = DirectCast(EmailMessage.ReplyTo(0), MailboxAddress).Name

            'Do not send a copy to the sender when the reply-to is one of the generic support addresses.

            If strReplyToName = "support@mailvendor.example" OrElse strReplyToName = "noreply@mailvendor.example" OrElse strReplyToName = "support@othervendor.example" Then
                ' A reply-to equal to one of the three fixed generic addresses gets no copy.
                blnCopyFrom = False
            End If

            ' The reply-to is removed from both working lists (first match only, compared
            ' case-insensitively) so it is not mailed or counted twice; if that empties both
            ' lists, it becomes the single To recipient and no separate copy is sent.
            If blnCopyFrom Then
                'remove reply-to from the To List.
                For Each addr As MailboxAddress In tos
                    If addr.Address.ToLower = strReplyToName Then
                        tos.Remove(addr)
                        Exit For
                    End If
                Next
                'remove reply-to from the BCC List.
                For Each addr As MailboxAddress In bccs
                    If addr.Address.ToLower = strReplyToName Then
                        bccs.Remove(addr)
                        Exit For
                    End If
                Next
                'If after removing thje reply-to there are no more To's or BCC's
                '  then Send a copy to the reply-to as a To
                If blnCopyFrom AndAlso tos.Count = 0 AndAlso bccs.Count = 0 Then
                    'add the reply-to to To so the message is delivered to the sender.
                    tos.Add(New MailboxAddress(strReplyTo, strReplyToName))
                    blnCopyFrom = False
                End If
            End If

            ' Each pass clears the message lists and fills To with up to MaxRecipientsPerMsg
            ' entries from tos. With no Bcc recipients, the pending sender copy rides as Bcc on
            ' the first batch. For example, 200 tos and no bccs send three messages with 90, 90
            ' and 20 To recipients, the first also Bcc'd to the reply-to, and NumMessagesSentOK
            ' ends at 200.
            Do While intMsgPtr < tos.Count

                Dim intLoops As Integer = 0
                EmailMessage.To.Clear()
                EmailMessage.Bcc.Clear()

                If intMsgPtr = 0 AndAlso bccs.Count = 0 Then
                    If blnCopyFrom Then
                        ' There are no BCCs, so send the copy to the sender
                        ' as a BCC with the first "To" block.
                        EmailMessage.Bcc.Add(New MailboxAddress(strReplyTo, strReplyToName))
                        blnCopyFrom = False
                    End If
                End If

                Dim intLimit As Integer = intMsgPtr + MaxRecipientsPerMsg
                While intMsgPtr < intLimit

                    If intMsgPtr >= tos.Count Then Exit While

                    EmailMessage.To.Add(tos.Item(intMsgPtr))
                    intLoops = intLoops + 1
                    intMsgPtr = intMsgPtr + 1
                End While
                If MELRADEXCommonSource.cMELRADEX.cMELRADEXLog.LogIsActive Then
                    MELRADEXCommonSource.cMELRADEX.cMELRADEXLog.InsertMsg(TraceMsgRecipients(EmailMessage))
                End If
                'Send the message
                MailClient.Send(EmailMessage)
                ' Counts recipients, not messages, and leaves out the sender copy.
                NumMessagesSentOK = NumMessagesSentOK + intLoops


                RaiseEvent MsgSendStatus(NumMessagesSentOK, tos.Count + bccs.Count)

            Loop


            ' Bcc recipients never see each other. Each message gets up to MaxRecipientsPerMsg Bcc
            ' entries and a single To entry: either the pending sender copy (first batch only) or
            ' "NoReply@" plus the domain of the first From address. For example, 100 bccs with the
            ' copy pending send 90 under the reply-to and 10 under the NoReply address.
            Do While intBccPtr < bccs.Count

                Dim intLoops As Integer = 0
                EmailMessage.To.Clear()
                EmailMessage.Bcc.Clear()

                If blnCopyFrom Then
                    ' Put the reply-to in the To field with the ToDescription as its DisplayName.
                    If Len(ToDescription) = 0 Then
                        EmailMessage.To.Add(New MailboxAddress(strReplyTo, strReplyToName))
                    Else
                        ' A non-empty ToDescription replaces the display name shown on this To
                        ' entry.
                        EmailMessage.To.Add(New MailboxAddress(ToDescription, strReplyToName))
                    End If

                    blnCopyFrom = False

                Else
                    ' Put the generic From e-mail address in the TO and put the BCC's in the BCC.
                    Dim strParts() As String = DirectCast(EmailMessage.From.Item(0), MailboxAddress).Address.Split("@"c)
                    If Len(ToDescription) = 0 Then
                        EmailMessage.To.Add(New MailboxAddress("", "NoReply@" & strParts(1)))
                    Else
                        EmailMessage.To.Add(New MailboxAddress(ToDescription, "NoReply@" & strParts(1)))
                    End If

                End If

                Dim intLimit As Integer = intBccPtr + MaxRecipientsPerMsg
                While intBccPtr < intLimit

                    If intBccPtr >= bccs.Count Then Exit While

                    EmailMessage.Bcc.Add(bccs.Item(intBccPtr))
                    intLoops = intLoops + 1
                    intBccPtr = intBccPtr + 1

                End While
                If MELRADEXCommonSource.cMELRADEX.cMELRADEXLog.LogIsActive Then
                    MELRADEXCommonSource.cMELRADEX.cMELRADEXLog.InsertMsg(TraceMsgRecipients(EmailMessage))
                End If
                MailClient.Send(EmailMessage)
                NumMessagesSentOK = NumMessagesSentOK + intLoops

                RaiseEvent MsgSendStatus(NumMessagesSentOK, tos.Count + bccs.Count)

            Loop

        Catch ex As System.Exception
            MELRADEX_AssertErrAttach(ex)
            ErrorMessages = MELRADEXException.MELRADEX_ExceptionMessage(ex)
        Finally
            ' If this code made a new, one-time connection
            ' to the SMTP server, then close the connection.
            If NeedsSingleUseConnection AndAlso MailClient IsNot Nothing Then
                ' Only a client created in this call is disposed; a client supplied by the caller
                ' stays connected for reuse.
                MailClient.Dispose()
                MailClient = Nothing
            End If
            MELRADEXCommonSource.cMELRADEX.MELRADEX_RoutinePop(RoutineId)
        End Try

        Return NumMessagesSentOK
    End Function
    ''' <summary>
    ''' Replaces each key with its value in the dictionary's enumeration order;
    ''' StringBuilder.Replace matches keys literally and case-sensitively, so a value that contains
    ''' a later key is itself replaced.
    ''' </summary>
    Private Sub ReplaceBodyVariables(ByVal MsgText As StringBuilder, ByVal Variables As Dictionary(Of String, String))

        For Each kvp As KeyValuePair(Of String, String) In Variables
            MsgText.Replace(kvp.Key, kvp.Value)
        Next

    End Sub
    ''' <summary>
    ''' Sets Msg.Body from HTML and plain text, turning inline Base64 PNG or JPEG images in the HTML
    ''' into linked resources referenced by content id and substituting Variables in both parts. A
    ''' Builder that is passed in keeps whatever it already holds, and either part is left unset
    ''' when its text is empty.
    ''' </summary>
    Public Sub LoadMessageBody(ByVal Msg As MimeMessage,
                               ByVal HTMLText As String,
                               ByVal PlainText As String,
                               Optional Variables As Dictionary(Of String, String) = Nothing,
                               Optional Builder As BodyBuilder = Nothing)

        If Builder Is Nothing Then
            Builder = New BodyBuilder
        End If

        If Len(HTMLText) > 0 Then
            'Initialize a string builder that will be used to save the HTML that's passed in
            'The HTML passed in may have Base64 "embedded" images, so we need to extract them,
            '    convert them to LinkedResources and convert the Base64 image to a simiar reference to the LinkedResource
            'We know we have a Base-64 encoded image when we find: src="data:image/
            'The string builder will be created in such a way that there is enough space for an emded image to be saved
            'in place of each Base-64 embedded image.
            Dim sbHTMLText As New System.Text.StringBuilder(Len(HTMLText) + 4096)
            Dim intCid As Integer = 0
            Dim intCopyPtr As Integer = 0
            Dim strBase64Start As String = "src=""data:image/"

            Dim blnTraceHTML As Boolean
            ' intCopyPtr marks the first HTML character not yet copied to sbHTMLText. For each
            ' image found, the text before it is copied, a cid reference is written in place of
            ' the data URI, and scanning resumes after the closing quote.
            Do While intCopyPtr < HTMLText.Length - 1
                Dim intImgSrc As Integer = HTMLText.IndexOf(strBase64Start, intCopyPtr, StringComparison.InvariantCultureIgnoreCase)
                If intImgSrc < 0 OrElse intImgSrc + 26 > HTMLText.Length Then
                    Exit Do
                End If

                'At this point, we have found an image reference that is embedded as Base64 text.
                Dim intStartOfImage As Integer = intImgSrc + strBase64Start.Length
                ' The three characters after "image/" pick the type: "png" stays as it is, while
                ' "jpg" and "jpe" become "jpeg". For "jpe" the start moves one further, so that,
                ' as with the three-letter types, start plus 3 lands on ";base64,"; for
                ' 'src="data:image/jpeg;base64,...' the type is "jpeg".
                Dim strImageType As String = HTMLText.Substring(intStartOfImage, 3).ToLower
                'Adjust the start of the image for the actual extension length, which may differ from the content-type we need to place in the "embedded-image" attachment header.
                If strImageType = "jpe" Then
                    strImageType = "jpeg"
                    intStartOfImage = intStartOfImage + 1
                End If

                If strImageType = "jpg" Then
                    'Set the actual image type.
                    strImageType = "jpeg"
                End If

                ' Any other type, such as gif, stops the scan; the rest of the HTML is copied
                ' unchanged, and when logging is on the whole result is logged.
                If (strImageType <> "png" AndAlso strImageType <> "jpeg") Then
                    'non handled image type
                    blnTraceHTML = True
                    Exit Do
                End If

                ' The 8 characters after the type must be ";base64," exactly, case-sensitive; the
                ' data then starts 11 characters after the type's start, 3 for the type plus 8 for
                ' the marker.
                If HTMLText.Substring(intStartOfImage + 3, 8) <> ";base64," Then
                    'The line after the image type MUST be ";base64,"
                    blnTraceHTML = True
                    Exit Do
                End If

                'Adjust the start of the image
                intStartOfImage = intStartOfImage + 11

                'Now look for the end of the image reference
                Dim intImgEnd As Integer = HTMLText.IndexOf("""", intStartOfImage)
                ' Without a closing quote the scan stops, and the remainder, data URI included, is
                ' copied as it is.
                If intImgEnd < 0 Then
                    'Image reference didn't end.
                    Exit Do
                End If

                'At this point, we have a valid image declaration.
                'Copy anything before the image declaration to our string builder.
                If intImgSrc > intCopyPtr Then
                    sbHTMLText.Append(HTMLText.Substring(intCopyPtr, intImgSrc - intCopyPtr))
                End If

                'Now convert the image to a reference to an image to be embedded in an cid
                intCid = intCid + 1

                'Convert the Base64 img that we located to a MemoryStream.
                Dim bytImage() As Byte = Convert.FromBase64String(HTMLText.Substring(intStartOfImage, intImgEnd - intStartOfImage))
                ' Convert.FromBase64String throws on malformed Base64 and nothing here catches it;
                ' the decoded bytes are wrapped in a MemoryStream for the linked resource.
                Dim ms As New MemoryStream(bytImage, 0, bytImage.Length)

                ' Content ids are numbered from 1 in each call, so the second image becomes
                ' MELRADEXImg_2 and its src becomes "cid:MELRADEXImg_2"; ContentId is set
                ' explicitly so it matches the reference written into the HTML.
                Dim strCid As String = "MELRADEXImg_" & intCid.ToString
                Dim resImage As MimeEntity = Builder.LinkedResources.Add(strCid, ms, New MimeKit.ContentType("image", strImageType))
                resImage.ContentId = strCid

                sbHTMLText.AppendFormat("src=""cid:{0}""", strCid)


                intCopyPtr = intImgEnd + 1

            Loop

            ' Copies whatever follows the last processed image, or the whole HTML if no image was
            ' found.
            If intCopyPtr < HTMLText.Length - 1 Then
                sbHTMLText.Append(HTMLText.Substring(intCopyPtr))
            End If

            If intCid > 0 AndAlso sbHTMLText(sbHTMLText.Length - 1) = """"c Then
                sbHTMLText.Append(">"c)
            End If

            'If te Variables collection was passed in, replace the variables in the "H"tml body.
            If Variables IsNot Nothing Then
                ' Variables are replaced after image conversion, so keys are never searched for
                ' inside the Base64 data.
                ReplaceBodyVariables(sbHTMLText, Variables)
            End If

            'Now store the new HTML body.
            Builder.HtmlBody = sbHTMLText.ToString

            If MELRADEXCommonSource.cMELRADEX.cMELRADEXLog.LogIsActive Then
                If blnTraceHTML Then
                    MELRADEXCommonSource.cMELRADEX.cMELRADEXLog.InsertMsg("sbHTMLText: " & sbHTMLText.ToString)
                End If
            End If
        End If

        ' Plain text gets variable substitution first and quote substitution after, so typographic
        ' quotes inside variable values are converted too.
        If Len(PlainText) > 0 Then
            Dim sb As New StringBuilder(PlainText, Len(PlainText) + 4096)

            If Variables IsNot Nothing Then
                ReplaceBodyVariables(sb, Variables)
            End If

            With sb
                .Replace("‘"c, "'"c)
                .Replace("’"c, "'"c)
                .Replace(ChrW(&H201C), ControlChars.Quote)
                .Replace(ChrW(&H201D), "'"c)
            End With

            Builder.TextBody = sb.ToString
        End If

        ' Runs even when both texts are empty, giving Msg a body from whatever the Builder already
        ' holds.
        Msg.Body = Builder.ToMessageBody()

    End Sub
#End Region

#Region "Disposable Pattern"
    ''' <summary>
    ''' With False, which is the path Dispose() takes, it drops queued attachments inside a routine
    ''' push and pop; with True it only logs. Exceptions are attached and reported rather than
    ''' thrown.
    ''' </summary>
    Protected Overridable Sub Dispose(FromFinalize As Boolean)

        Try
            If FromFinalize Then
                MELRADEXCommonSource.cMELRADEX.cMELRADEXLog.InsertMsg("SendEMail.Finalize called")
            Else
                Dim RoutineId As Integer = MELRADEXCommonSource.cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".Dispose")
                Me.m_Attachments = Nothing
                MELRADEXCommonSource.cMELRADEX.MELRADEX_RoutinePop(RoutineId)
            End If
        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex)
            MELRADEXCommonSource.cMELRADEX.MELRADEX_DebugNotify(, vbCritical)
        End Try
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(False)
        ' Called after cleanup, following the standard IDisposable pattern, so no finalizer runs
        ' for this instance.
        GC.SuppressFinalize(Me)
    End Sub

#End Region

End Class
