Option Strict On
Imports System.Net.Sockets
Imports PelneVex4
Imports Rebex.Net
Imports System.Text
Imports DorleTra
Imports MELRADEXLicenseLib4
''' <summary>
''' Rebex calls Verify during the TLS handshake, and the returned acceptance value decides whether
''' the connection goes on. A chain that fails validation can still be accepted through the
''' IgnoreCertErrors flag or by the user pressing OK in a message box.
''' </summary>
Public Class RebexCertificateVerifier
    Implements Rebex.Net.ICertificateVerifier
    ' Performs custom validation of an SSL/TLS certificate.
    Private m_cspi As MELRADEXCommon = Nothing
    Private m_IgnoreCertErrors As Boolean = False
    ''' <summary>
    ''' cspi must not be Nothing, because Verify reads its log and NoUserInterface on every call,
    ''' including in the Finally block.
    ''' </summary>
    Public Sub New(ByRef cspi As MELRADEXCommon, IgnoreCertErrors As Boolean)
        m_cspi = cspi
        m_IgnoreCertErrors = IgnoreCertErrors
    End Sub
    ' Verifies a certificate.
    Function Verify(socket As Rebex.Net.TlsSocket, commonName As String, certificateChain As Rebex.Security.Certificates.CertificateChain) As TlsCertificateAcceptance Implements ICertificateVerifier.Verify
        ' Bad stays the result if Validate or any later step throws, because the Catch block sets
        ' it back.
        Dim RetVal As TlsCertificateAcceptance = TlsCertificateAcceptance.Bad ' Default.

        Try
            ' Validation is run against commonName, so a host name mismatch shows up as the
            ' CnNotMatch flag below.
            Dim result As Rebex.Security.Certificates.ValidationResult = certificateChain.Validate(commonName, Rebex.Security.Certificates.ValidationOptions.None)

            If result.Valid = True Then
                ' Certificate is valid, accept the connection.
                RetVal = TlsCertificateAcceptance.Accept
                ' The early return skips the report and the prompt, but the Finally block still
                ' logs the returned value.
                Return RetVal
            End If

            Dim status As Rebex.Security.Certificates.ValidationStatus = result.Status
            ' Status is a flags value, so every enum member is tested against it. A chain with
            ' several problems gets one message line per set flag.
            Dim validationStatuses As Rebex.Security.Certificates.ValidationStatus() = CType([Enum].GetValues(GetType(Rebex.Security.Certificates.ValidationStatus)), Rebex.Security.Certificates.ValidationStatus())
            Dim sb As New StringBuilder
            Dim ErrMsg As String = ""

            ' Process each ValidationStatus one at a time.
            Dim cert As Rebex.Security.Certificates.Certificate = certificateChain(0)
            ' The report describes only the first certificate in the chain: its subject, issuer
            ' and validity period.
            sb.AppendFormat("{0}" + Environment.NewLine + vbLf, MELRADEXCommonSource.MELRADEX_Msg(4185))
            sb.AppendFormat("{0} {1}" + Environment.NewLine, "Subject: ", cert.GetSubjectName())
            sb.AppendFormat("{0} {1}" + Environment.NewLine, MELRADEXCommonSource.MELRADEX_Msg(4186), cert.GetIssuerName())
            sb.AppendFormat("{0} {1} - {2}" + Environment.NewLine + vbLf, MELRADEXCommonSource.MELRADEX_Msg(4187), cert.GetEffectiveDate().ToString(), cert.GetExpirationDate().ToString())
            sb.AppendFormat("{0}" + Environment.NewLine, MELRADEXCommonSource.MELRADEX_Msg(4188))
            For Each validationStatus As Rebex.Security.Certificates.ValidationStatus In validationStatuses
                If (status And validationStatus) <> 0 Then
                    ' When several flags are set, RetVal keeps the value of whichever matching
                    ' member comes last in GetValues order. For example, with Revoked and
                    ' CnNotMatch both set, the later of the two decides the result.
                    Select Case validationStatus
                        Case Rebex.Security.Certificates.ValidationStatus.TimeNotValid
                            ErrMsg = MELRADEXCommonSource.MELRADEX_Msg(4189)
                            RetVal = TlsCertificateAcceptance.Expired

                        Case Rebex.Security.Certificates.ValidationStatus.Revoked
                            ErrMsg = MELRADEXCommonSource.MELRADEX_Msg(4190)
                            RetVal = TlsCertificateAcceptance.Revoked
                        Case Rebex.Security.Certificates.ValidationStatus.RootNotTrusted
                            ErrMsg = MELRADEXCommonSource.MELRADEX_Msg(4192)
                            RetVal = TlsCertificateAcceptance.UnknownAuthority
                        Case Rebex.Security.Certificates.ValidationStatus.IncompleteChain
                            ErrMsg = MELRADEXCommonSource.MELRADEX_Msg(4193)
                            RetVal = TlsCertificateAcceptance.UnknownAuthority
                        Case Rebex.Security.Certificates.ValidationStatus.CnNotMatch
                            ErrMsg = MELRADEXCommonSource.MELRADEX_Msg(4194)
                            RetVal = TlsCertificateAcceptance.Unknown
                        Case Rebex.Security.Certificates.ValidationStatus.Malformed
                            ErrMsg = MELRADEXCommonSource.MELRADEX_Msg(4195)
                            RetVal = TlsCertificateAcceptance.Other
                        Case Rebex.Security.Certificates.ValidationStatus.UnknownError
                            ErrMsg = String.Format(MELRADEXCommonSource.MELRADEX_Msg(4196), result.NativeErrorCode) ' Native Error (check Result.NativeErrorCode for details)
                            RetVal = TlsCertificateAcceptance.Unknown
                        Case Else
                            ' Flags without their own case add their name to the text but leave
                            ' RetVal unchanged, so the result can remain Bad.
                            ErrMsg = validationStatus.ToString() ' Else, just append the status text.

                    End Select
                    sb.AppendFormat("{0}" + Environment.NewLine, ErrMsg)
                End If
            Next
            ' Certificate validation failed. Requesting treat as trusted.
            sb.AppendFormat(vbLf + "{0}", MELRADEXCommonSource.MELRADEX_Msg(4197))
            ' The log receives the full report before either override below is applied.
            If m_cspi.cMELRADEXLog.LogIsActive Then
                m_cspi.cMELRADEXLog.InsertMsg(String.Format("Invalid Certificate: {0}", sb.ToString()), True, True)
            End If
            ' This accepts the certificate without asking. When a user interface is allowed, the
            ' message box below still appears, and pressing Cancel there does not undo this
            ' acceptance.
            If m_IgnoreCertErrors Then
                RetVal = TlsCertificateAcceptance.Accept
            End If
            If m_cspi.NoUserInterface = False Then
                ' Cancel is the default button. Only OK changes the result, so Cancel after an
                ' expired certificate keeps Expired.
                If MsgBox(sb.ToString(), vbCritical Or vbOKCancel Or vbDefaultButton2, MELRADEXCommonSource.MELRADEX_Msg(4198)) = vbOK Then
                    RetVal = TlsCertificateAcceptance.Accept
                    If m_cspi.cMELRADEXLog.LogIsActive Then
                        m_cspi.cMELRADEXLog.InsertMsg("Invalid certificate was approved by the user.", True, True)
                    End If
                End If
            End If

        Catch e As Exception
            ' Any exception, including one from logging or the message box, rejects the
            ' certificate and overrides an Accept that was already set.
            RetVal = TlsCertificateAcceptance.Bad
        Finally
            ' The final outcome is logged on every path, including the early Accept return.
            If m_cspi.cMELRADEXLog.LogIsActive Then
                m_cspi.cMELRADEXLog.InsertMsg(String.Format("Validation returning with {0}", RetVal.ToString()), True, True)
            End If
        End Try
        Return RetVal

    End Function
End Class
