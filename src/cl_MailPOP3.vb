Imports Limilabs.Mail
Imports Limilabs.Client
Imports TelviMex.Core
Public Class cl_MailPOP3
    Inherits clMailsConverter
    ''' <summary>
    ''' Success means GetPOP3 returned a connected client; Using then disposes it.
    ''' </summary>
    Public Function VerbindungTesten(ByVal Anmeldung As cl_Mail_Postfach) As Boolean

        Using pop3 As Limilabs.Client.POP3.Pop3 = GetPOP3(Anmeldung)
            Return pop3 IsNot Nothing
        End Using
    End Function
    ''' <summary>
    ''' Connects over SSL or plain text, with a port of 0 or less meaning the library default. There
    ''' is no STARTTLS step here. It returns a logged-in client, or Nothing if it is not connected
    ''' or an exception occurs, disposing the client after an exception.
    ''' </summary>
    Private Function GetPOP3(ByVal anmeldung As cl_Mail_Postfach) As Limilabs.Client.POP3.Pop3
        Dim pop3 As Limilabs.Client.POP3.Pop3 = Nothing
        Try
            pop3 = New Limilabs.Client.POP3.Pop3()
            If anmeldung.Posteingang.SSL = True Then
                If anmeldung.Posteingang.Port > 0 Then pop3.ConnectSSL(anmeldung.Posteingang.Server, anmeldung.Posteingang.Port) Else pop3.ConnectSSL(anmeldung.Posteingang.Server)
            Else

                If anmeldung.Posteingang.Port > 0 Then pop3.Connect(anmeldung.Posteingang.Server, anmeldung.Posteingang.Port) Else pop3.Connect(anmeldung.Posteingang.Server)
            End If

            pop3.UseBestLogin(anmeldung.Posteingang.Benutzer, anmeldung.Posteingang.Passwort)
            If pop3.Connected = True Then
                GetPOP3 = pop3
            Else
                GetPOP3 = Nothing
            End If

        Catch ex As Exception
            SYRINEXLog.Write(ex, Me)
            If pop3 IsNot Nothing Then pop3.Dispose()
            GoTo Ende
        End Try
        Exit Function
Ende:
        GetPOP3 = Nothing
    End Function
    ''' <summary>
    ''' Downloads every message still on the server, using POP3 string UIDs, and converts each one.
    ''' Without a connection, pop3 is Nothing, so GetAll fails inside the Try and the method returns
    ''' Nothing. Any error discards all results.
    ''' </summary>
    Public Function GetMails(ByVal anmeldung As cl_Mail_Postfach) As cl_SYRINEXMail_Inhalt()
        Try
            Dim Mails As New List(Of cl_SYRINEXMail_Inhalt)
            Using pop3 As Limilabs.Client.POP3.Pop3 = GetPOP3(anmeldung)
                For Each uid As String In pop3.GetAll
                    Dim msg As Byte() = pop3.GetMessageByUID(uid)
                    Dim builder As IMailBuilder = New MailBuilder()
                    Dim email As Limilabs.Mail.IMail = builder.CreateFromEml(msg)
                    Mails.Add(MailtoSYRINEXMail(email, uid))
                Next

            End Using
            Return Mails.ToArray
        Catch ex As Exception
            SYRINEXLog.Write(ex, Me)
            GoTo Ende
        End Try
Ende:


        Return Nothing
    End Function
    ''' <summary>
    ''' Does nothing when no connection could be made.
    ''' </summary>
    Public Sub DeleteMails(anmeldung As cl_Mail_Postfach, UIDS() As String)
        Using pop3 As Limilabs.Client.POP3.Pop3 = GetPOP3(anmeldung)
            If pop3 IsNot Nothing Then
                For Each uid As String In UIDS
                    pop3.DeleteMessageByUID(uid)
                Next
            End If
        End Using
    End Sub
End Class
