Imports Limilabs.Client
Imports Limilabs.Mail
Imports Limilabs.Client.IMAP
Imports TelviMex.Core
Imports System.Net.Security
Public Class cl_MailIMAP
    Inherits clMailsConverter
    Implements iSYRINEXMailReceiver
    ''' <summary>
    ''' Connects over SSL or plain text, with a port of 0 or less meaning the library default. It
    ''' optionally upgrades with STARTTLS, then logs in. Any exception is logged and the function
    ''' returns its default value, False.
    ''' </summary>
    Public Function VerbindungTesten(ByVal Anmeldung As cl_Mail_Postfach) As Boolean Implements iSYRINEXMailReceiver.VerbindungTesten
        Try
            Using Imap As New Limilabs.Client.IMAP.Imap
                If Not Anmeldung.Posteingang.SSL Then
                    If Anmeldung.Posteingang.Port > 0 Then
                        Imap.Connect(Anmeldung.Posteingang.Server, Anmeldung.Posteingang.Port)
                    Else
                        Imap.Connect(Anmeldung.Posteingang.Server)
                    End If

                Else
                    If Anmeldung.Posteingang.Port > 0 Then
                        Imap.ConnectSSL(Anmeldung.Posteingang.Server, Anmeldung.Posteingang.Port)
                    Else
                        Imap.ConnectSSL(Anmeldung.Posteingang.Server)
                    End If

                End If
                If Anmeldung.Posteingang.STARTTLS Then
                    ' The certificate check is attached only for the STARTTLS upgrade. It accepts
                    ' the certificate only when there are no policy errors.
                    AddHandler Imap.ServerCertificateValidate, AddressOf Validate
                    Imap.StartTLS()
                End If
                Imap.UseBestLogin(Anmeldung.Posteingang.Benutzer, Anmeldung.Posteingang.Passwort)
                VerbindungTesten = Imap.Connected
                Imap.Close()

            End Using
        Catch ex As Exception
            SYRINEXLog.Write(ex, Me)

        End Try
        Return VerbindungTesten


    End Function
    ''' <summary>
    ''' Shared by both connect paths. Setting IsValid to False makes the library close the socket.
    ''' </summary>
    Private Sub Validate(ByVal sender As Object, ByVal e As ServerCertificateValidateEventArgs)
        If e.SslPolicyErrors = System.Net.Security.SslPolicyErrors.None Then
            e.IsValid = True 'remember to set this when everything is fine with the certificate
        Else
            e.IsValid = False 'this will close socket connection
        End If
    End Sub
    ''' <summary>
    ''' Uses the same connect and login steps as VerbindungTesten, then selects INBOX. It returns a
    ''' connected client owned by the caller, which every caller wraps in Using, or Nothing. On an
    ''' exception the half-open client is disposed first.
    ''' </summary>
    Private Function GetImap(ByVal anmeldung As cl_Mail_Postfach) As Limilabs.Client.IMAP.Imap
        Dim imap As Limilabs.Client.IMAP.Imap = Nothing
        Try

            imap = New Limilabs.Client.IMAP.Imap()
            If anmeldung.Posteingang.SSL = True Then
                If anmeldung.Posteingang.Port > 0 Then
                    imap.ConnectSSL(anmeldung.Posteingang.Server, anmeldung.Posteingang.Port)
                Else
                    imap.ConnectSSL(anmeldung.Posteingang.Server)
                End If

            Else
                If anmeldung.Posteingang.Port > 0 Then
                    imap.Connect(anmeldung.Posteingang.Server, anmeldung.Posteingang.Port)
                Else
                    imap.Connect(anmeldung.Posteingang.Server)
                End If
            End If
            If anmeldung.Posteingang.STARTTLS Then
                AddHandler imap.ServerCertificateValidate, AddressOf Validate
                imap.StartTLS()
            End If
            imap.UseBestLogin(anmeldung.Posteingang.Benutzer, anmeldung.Posteingang.Passwort)
            If imap.Connected = True Then
                imap.SelectInbox()
                GetImap = imap
            Else
                SYRINEXLog.Write(anmeldung.Posteingang.Server & " --IMAP Anmeldung nicht möglich", Me)
                GetImap = Nothing
            End If

        Catch ex As Exception
            SYRINEXLog.Write(ex, Me)
            If imap IsNot Nothing Then imap.Dispose()
            ' Jumping to Ende returns Nothing; the success path leaves through Exit Function
            ' before the label.
            GoTo Ende
        End Try
        Exit Function
Ende:
        GetImap = Nothing
    End Function

    ''' <summary>
    ''' LastUID 0 means a first import: all UIDs, or those sent since Startdatum. Otherwise the
    ''' search is inclusive from LastUID, so LastUID itself is removed. For example, with server
    ''' UIDs 118, 120, 121 and 125 and LastUID 120, the result is 121 and 125. A failed connection
    ''' gives an empty array; any exception, including a non-numeric _LastUID, gives Nothing.
    ''' </summary>
    Public Function GetUIDS(ByVal anmeldung As cl_Mail_Postfach, _LastUID As String, Optional Startdatum As Date = #12:00:00 AM#) As String() Implements iSYRINEXMailReceiver.GetUIDS
        Try

            Dim LastUID As Integer = Integer.Parse(_LastUID)
            Dim UIDS As New List(Of Long)
            Using imap = GetImap(anmeldung)
                If imap IsNot Nothing Then
                    If LastUID = 0 Then
                        If Startdatum.Ticks = 0 Then
                            UIDS = imap.GetAll
                        Else
                            UIDS = imap.Search.Where(Expression.SentSince(Startdatum))
                        End If
                    Else
                        UIDS = imap.Search.Where(Expression.UID(Range.From(LastUID)))
                        UIDS.Remove(LastUID)
                    End If

                End If
            End Using
            Dim UIDString As New List(Of String)
            For Each uid As Long In UIDS
                UIDString.Add(uid.ToString)
            Next
            GetUIDS = UIDString.ToArray
        Catch ex As Exception
            SYRINEXLog.Write(ex, Me)
            GoTo Ende
        End Try
        Exit Function
Ende:
        Return Nothing
    End Function

    ''' <summary>
    ''' Fetches each UID's raw message, parses it and converts it. Unparseable mails are logged and
    ''' skipped. A failed connection gives an empty array, while any exception discards the whole
    ''' batch and returns Nothing.
    ''' </summary>
    Public Function GetMails(ByVal anmeldung As cl_Mail_Postfach, ByVal UIDS() As String) As cl_SYRINEXMail_Inhalt() Implements iSYRINEXMailReceiver.GetMails
        Try
            Dim Mails As New List(Of cl_SYRINEXMail_Inhalt)

            Using imap = GetImap(anmeldung)
                If imap IsNot Nothing Then
                    For Each uid As String In UIDS
                        Dim msg As Byte() = imap.GetMessageByUID(Long.Parse(uid))
                        Dim builder As IMailBuilder = New MailBuilder()

                        Dim email = builder.CreateFromEml(msg)
                        If email Is Nothing Then
                            SYRINEXLog.Write(String.Format("E-Mail konnte nicht geladen werden UID:'{0}'!", uid), Me)
                        Else
                            Mails.Add(MailtoSYRINEXMail(email, uid.ToString))
                        End If
                    Next
                End If
            End Using
            GetMails = Mails.ToArray
        Catch ex As Exception
            SYRINEXLog.Write(ex, Me)
            GoTo Ende
        End Try
        Exit Function
Ende:


        Return Nothing
    End Function
    ''' <summary>
    ''' Prefers the HTML part and falls back to plain text only when the HTML is absent or empty. It
    ''' returns "" without a connection; other exceptions propagate to the caller.
    ''' </summary>
    Public Function GetMailBody(anmeldung As cl_Mail_Postfach, UID As Long) As String Implements iSYRINEXMailReceiver.GetMailBody
        GetMailBody = ""
        Using Imap = GetImap(anmeldung)
            If Imap Is Nothing Then Return ""

            Dim _bodyStructure = Imap.GetBodyStructureByUID(UID)
            If _bodyStructure.Html IsNot Nothing Then
                GetMailBody = Imap.GetTextByUID(_bodyStructure.Html)
            End If
            If _bodyStructure.Text IsNot Nothing And GetMailBody = "" Then
                GetMailBody = Imap.GetTextByUID(_bodyStructure.Text)
            End If
            Imap.Dispose()
        End Using
    End Function
    Public Sub DeleteMails(anmeldung As cl_Mail_Postfach, UIDS() As String)
        Using imap = GetImap(anmeldung)
            If imap IsNot Nothing Then
                For Each uid As String In UIDS
                    imap.DeleteMessageByUID(Long.Parse(uid))
                Next
            End If
        End Using
    End Sub
    ''' <summary>
    ''' Joins the string form of each folder with ";", or returns "" without a connection.
    ''' </summary>
    Public Function GetFolders(anmeldung As cl_Mail_Postfach) As String
        Using imap = GetImap(anmeldung)
            If imap Is Nothing Then Return ""
            Return String.Join(";", imap.GetFolders)
        End Using

    End Function
End Class
