' Stands in for Limilabs Mail.dll (over MailKit/MimeKit): SMTP client over MailKit.Net.Smtp.SmtpClient.
Imports Limilabs.Mail
Imports MailKit.Net.Smtp

Namespace Limilabs.Client.SMTP

    Public Class Smtp
        Inherits ClientBase(Of SmtpClient)

        Public Sub New()
            MyBase.New(New SmtpClient())
        End Sub

        ''' <summary>Logs in only where the server offers AUTH.</summary>
        Public Overrides Sub UseBestLogin(user As String, password As String)
            If Service.Capabilities.HasFlag(SmtpCapabilities.Authentication) Then MyBase.UseBestLogin(user, password)
        End Sub

        Public Sub SendMessage(mail As IMail)
            Service.Send(DirectCast(mail, MimeMail).Message)
        End Sub
    End Class

End Namespace
