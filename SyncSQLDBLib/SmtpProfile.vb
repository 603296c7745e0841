' Holds one SMTP sending profile as plain properties: server address and port, sender and reply
' identities, flags and audit fields, with no behavior of its own.
Imports WelreRix

Public Class SmtpProfile
    Sub New()

    End Sub

    Property AlterDate As Date
    Property AlterUser As String
    Property Flags As Integer
    Property ProfileName As String
    Property ReplyAddress As String
    Property SenderAddress As String
    Property SenderName As String
    Property SmtpAddress As String
    Property SmtpPort As Integer
    Property SMTPProfileId As String
    Property SmtpRegister1 As String
    Property SmtpRegister2 As String

End Class
