Imports Limilabs.Client
Imports Limilabs.Client.SMTP
Imports Limilabs.Mail
Public Class cl_MailSMTP
    ''' <summary>
    ''' Uses the account's Bezeichnung as the sender's display name and Emailadresse as the sender
    ''' address. Through ByRef, mail afterwards holds the built IMail in GesamteEmail.
    ''' </summary>
    Public Function EmailSenden(Anmeldung As cl_Mail_Postfach, ByRef mail As cl_SYRINEXMail_Inhalt) As String
        Dim Convert As New clMailsConverter
        Dim imail As Limilabs.Mail.IMail = Convert.SYRINEXMailToiMail(mail, Anmeldung.Bezeichnung, Anmeldung.Emailadresse)
        Return SendMail(Anmeldung, imail)
    End Function
    Public Function SendMailFormFile(Anmeldung As cl_Mail_Postfach, ByRef Mailpfad As String) As String
        Dim Convert As New clMailFromFile
        Dim imail As Limilabs.Mail.IMail = Convert.GetMailByFile(Mailpfad)
        Return SendMail(Anmeldung, imail)
    End Function
    ''' <summary>
    ''' Returns "Gesendet" on success, otherwise the exception's message text. Callers can only tell
    ''' the two apart by comparing against that literal. The port and SSL handling match the
    ''' receivers, with a port of 0 or less meaning the default.
    ''' </summary>
    Private Function SendMail(Anmeldung As cl_Mail_Postfach, ByRef email As Limilabs.Mail.IMail) As String
        Try


            Using smtp = New Smtp()
                If Anmeldung.Postausgang.SSL = True Then
                    If Anmeldung.Postausgang.Port > 0 Then smtp.ConnectSSL(Anmeldung.Postausgang.Server, Anmeldung.Postausgang.Port) Else smtp.ConnectSSL(Anmeldung.Postausgang.Server)
                Else
                    If Anmeldung.Postausgang.Port > 0 Then smtp.Connect(Anmeldung.Postausgang.Server, Anmeldung.Postausgang.Port) Else smtp.Connect(Anmeldung.Postausgang.Server)
                End If
                If Anmeldung.Posteingang.STARTTLS Then
                    AddHandler smtp.ServerCertificateValidate, AddressOf Validate
                    smtp.StartTLS()
                End If
                smtp.UseBestLogin(Anmeldung.Postausgang.Benutzer, Anmeldung.Postausgang.Passwort)

                smtp.SendMessage(email)
                smtp.Close()
            End Using
            Return "Gesendet"
        Catch ex As Exception
            Return ex.Message
        End Try


    End Function
    ''' <summary>
    ''' Accepts the server certificate only when there are no SSL policy errors; otherwise the
    ''' library closes the connection.
    ''' </summary>
    Private Sub Validate(ByVal sender As Object, ByVal e As ServerCertificateValidateEventArgs)
        If e.SslPolicyErrors = System.Net.Security.SslPolicyErrors.None Then
            e.IsValid = True 'remember to set this when everything is fine with the certificate
        Else
            e.IsValid = False 'this will close socket connection
        End If
    End Sub
End Class
