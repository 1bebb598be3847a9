Imports System.Data.SqlClient
Imports MailKit
Imports MailKit.Net.Imap
Imports MimeKit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The local servers of scripts/servers.sh (same settings and defaults), and the rows and mails a
''' test puts in place as the ticket program or a mail sender would.
''' </summary>
Public Module Umgebung
    Public ReadOnly Run As String = Einstellung("TELVIMEX_RUN", "/tmp/telvimex")
    Public ReadOnly ImapPort As Integer = CInt(Einstellung("TELVIMEX_IMAP_PORT", "1143"))
    Public ReadOnly Pop3Port As Integer = CInt(Einstellung("TELVIMEX_POP3_PORT", "1110"))
    Public ReadOnly SmtpPort As Integer = CInt(Einstellung("TELVIMEX_SMTP_PORT", "2525"))
    Public ReadOnly Benutzer As String = Einstellung("TELVIMEX_MAIL_USER", "ticket")
    Public ReadOnly Passwort As String = Einstellung("TELVIMEX_MAIL_PASSWORD", "geheim")
    Private ReadOnly DbPort As String = Einstellung("TELVIMEX_DB_PORT", "3307")
    Private Aufgeraeumt As Boolean

    Private Function Einstellung(Name As String, Standard As String) As String
        Return If(Environment.GetEnvironmentVariable(Name), Standard)
    End Function

    ''' <summary>Points db.Ticket at the ticket database; db.Fremd at the Manager stand-in when asked.</summary>
    Public Sub Verbinden(Optional MitManager As Boolean = False)
        db.Ticket = New clDatenbank("my", $"Server=127.0.0.1;Port={DbPort};Database=telvimex;User ID=telvimex;Password=telvimex")
        db.Fremd = If(MitManager, New clDatenbank("my", $"Server=127.0.0.1;Port={DbPort};Database=telvimex_manager;User ID=telvimex;Password=telvimex"), Nothing)
        ' Mailboxes of earlier runs are marked deleted once, so that GetAllAccounts loads only this run's.
        If Not Aufgeraeumt Then Sql("Update Postfaecher set Geloescht=1 where Bezeichnung='Support'")
        Aufgeraeumt = True
    End Sub

    ''' <summary>Runs SQL with the values as @p0, @p1, ...</summary>
    Public Function Sql(Befehl As String, ParamArray Werte() As Object) As DataTable
        Return db.Ticket.SQLausführen(Befehl, Werte.Select(Function(w, i) New SqlParameter With {.ParameterName = "@p" & i, .Value = If(w, DBNull.Value)}).ToArray)
    End Function

    Public Function Wert(Befehl As String, ParamArray Werte() As Object) As Object
        Return Sql(Befehl, Werte).Rows(0)(0)
    End Function

    ''' <summary>A Postfaecher row for the local servers, its password encrypted as clPostfachManager reads it.</summary>
    Public Function NeuesPostfachID(Optional Protokoll As String = "IMAP", Optional Mitarbeiter As Integer = 0, Optional PostfachPasswort As String = Nothing, Optional SmtpAnPort As Integer = 0) As Integer
        Dim verschluesselt As String = New AES_versschlüsseln().Verschlüsseln(If(PostfachPasswort, Passwort), "<MAIL_PASSWORT_SCHLUESSEL>")
        Dim archiv As String = Path.Combine(Path.GetTempPath, "telvimex-test", Guid.NewGuid.ToString("N"))
        Return CInt(Wert("Insert Into Postfaecher (Bezeichnung,Emailadresse,MailArchiv,Mitarbeiter,Posteingang_Protokoll,Posteingang_Server,Posteingang_Port,Posteingang_Benutzer,Posteingang_Passwort,Postausgang_Server,Postausgang_Port,Postausgang_Passwort,AutoImport_Mitarbeiter) VALUES ('Support',@p0,@p1,@p2,@p3,'127.0.0.1',@p4,@p5,@p6,'127.0.0.1',@p7,@p6,'1;2')",
                         "support@example.org", archiv, Mitarbeiter, Protokoll, If(Protokoll = "POP3", Pop3Port, ImapPort), Benutzer, verschluesselt, If(SmtpAnPort > 0, SmtpAnPort, SmtpPort)))
    End Function

    Public Function NeuesPostfach(Optional Protokoll As String = "IMAP", Optional SmtpAnPort As Integer = 0) As cl_Mail_Postfach
        Return New clSYRINEXMail().GetPostfach(NeuesPostfachID(Protokoll, SmtpAnPort:=SmtpAnPort))
    End Function

    Public Sub RegelSetzen(Postfach As cl_Mail_Postfach, Name As cl_Mail_Postfach.RegelNamen)
        Postfach.Regeln.First(Function(r) CInt(r.Name) = Name).Checked = True
    End Sub

    Public Function NeueMail(Von As String, Betreff As String, Text As String) As MimeMessage
        Dim m As New MimeMessage
        m.From.Add(MailboxAddress.Parse(Von))
        m.To.Add(MailboxAddress.Parse("support@example.org"))
        m.Subject = Betreff
        m.Body = New TextPart("plain") With {.Text = Text}
        Return m
    End Function

    ''' <summary>Empties the dovecot inbox (IMAP and POP3 share it), then puts the mails into it.</summary>
    Public Sub Posteingang(ParamArray Mails() As MimeMessage)
        Using c = ImapVerbindung()
            c.Inbox.Open(FolderAccess.ReadWrite)
            If c.Inbox.Count > 0 Then
                c.Inbox.AddFlags(UniqueIdRange.All, MessageFlags.Deleted, True)
                c.Inbox.Expunge()
            End If
            For Each m In Mails
                c.Inbox.Append(m)
            Next
        End Using
    End Sub

    Public Function ImapVerbindung() As ImapClient
        Dim c As New ImapClient
        c.Connect("127.0.0.1", ImapPort, Security.SecureSocketOptions.None)
        c.Authenticate(Benutzer, Passwort)
        Return c
    End Function

    ''' <summary>The mail the SMTP receiver got with this subject, or Nothing.</summary>
    Public Function Empfangen(Betreff As String) As MimeMessage
        For Each f In Directory.GetFiles(Path.Combine(Run, "smtp", "new"))
            Dim m = MimeMessage.Load(f)
            If m.Subject = Betreff Then Return m
        Next
        Return Nothing
    End Function
End Module
