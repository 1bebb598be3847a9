Imports System.Data.SqlClient

''' <summary>
''' Does the ticket program's part and no more: points db.Ticket at the local MariaDB, writes one
''' mailbox row for the local servers when there is none, then works through clSYRINEXMail.
''' Settings as in scripts/servers.sh.
''' </summary>
Module Program
    ''' <summary>
    ''' Returns the environment variable Name, or Standard when it is unset. A variable that is set
    ''' to an empty string gives "", not Standard.
    ''' </summary>
    Function Einstellung(Name As String, Standard As String) As String
        Return If(Environment.GetEnvironmentVariable(Name), Standard)
    End Function

    Sub Main()
        ' UTF8Encoding(False) writes no byte order mark, so umlauts in mailbox names and subjects
        ' print correctly without a stray leading character.
        Console.OutputEncoding = New Text.UTF8Encoding(False)
        ' With art "my", clDatenbank rewrites [Name] and Select Top N into MariaDB syntax. The
        ' port comes from the environment, with 3307 as the default.
        db.Ticket = New clDatenbank("my", $"Server=127.0.0.1;Port={Einstellung("TELVIMEX_DB_PORT", "3307")};Database=telvimex;User ID=telvimex;Password=telvimex")
        ' The mailbox row is matched by its Bezeichnung, so running the program again reuses the
        ' row instead of inserting a second one.
        If db.Ticket.SQLausführen("Select ID from Postfaecher where Bezeichnung='Beispiel'").Rows.Count = 0 Then
            ' The password is stored only in the form that Verschlüsseln returns, never as given.
            Dim Passwort As String = New AES_versschlüsseln().Verschlüsseln(Einstellung("TELVIMEX_MAIL_PASSWORD", "geheim"), "<MAIL_PASSWORT_SCHLUESSEL>")
            ' The order must match @p0 to @p4 in the Insert below: archive folder, IMAP port,
            ' user, encrypted password, SMTP port.
            Dim Werte() As Object = {IO.Path.Combine(IO.Path.GetTempPath, "telvimex-beispiel"), Einstellung("TELVIMEX_IMAP_PORT", "1143"), Einstellung("TELVIMEX_MAIL_USER", "ticket"), Passwort, Einstellung("TELVIMEX_SMTP_PORT", "2525")}
            ' Each value becomes @p plus its index. Because the statement starts with Insert,
            ' clDatenbank also returns the new ID, which is not used here.
            db.Ticket.SQLausführen("Insert Into Postfaecher (Bezeichnung,Emailadresse,MailArchiv,Posteingang_Protokoll,Posteingang_Server,Posteingang_Port,Posteingang_Benutzer,Posteingang_Passwort,Postausgang_Server,Postausgang_Port,AutoImport) VALUES ('Beispiel','support@example.org',@p0,'IMAP','127.0.0.1',@p1,@p2,@p3,'127.0.0.1',@p4,1)",
                                   Werte.Select(Function(w, i) New SqlParameter("@p" & i, w)).ToArray)
        End If

        Dim Mail As New clSYRINEXMail
        AddHandler Mail.WorkEvents, Sub(Info) Console.WriteLine("WorkEvents: " & Info)
        ' Only the mailbox named Beispiel is worked through, even if the table holds others.
        For Each Postfach In Mail.GetAllAccounts(0).Where(Function(p) p.Bezeichnung = "Beispiel")
            Console.WriteLine($"Postfach {Postfach.ID}: {Postfach.Bezeichnung} <{Postfach.Emailadresse}>, IMAP {Postfach.Posteingang.Server}:{Postfach.Posteingang.Port}, Ordner: {String.Join(", ", Postfach.Ordner.Select(Function(o) o.Bezeichnung))}")
            Console.WriteLine("Verbindung: " & Mail.VerbindungTesten(Postfach))
            Mail.LoadNewMailsV2(Postfach)
            Mail.SendMailFromServer(Postfach)
            ' The left joins keep mails that have no ticket text; their TicketNr is DBNull and
            ' prints empty. A mail linked to several texts prints once per text.
            For Each r As DataRow In db.Ticket.SQLausführen("Select Top 3 e.ID, e.Empfangen, e.Absender, e.Betreff, e.ArchivPfad, t.TicketNr from Emails e left join TicketTexte tt on tt.MailID=e.ID left join ticket t on tt.TicketID=t.ID where e.Postfach=" & Postfach.ID & " Order by e.ID desc").Rows
                Console.WriteLine($"E-Mail {r("ID")} vom {r("Empfangen")} von {r("Absender")}: {r("Betreff")} -> {r("ArchivPfad")}, Ticket {r("TicketNr")}")
            Next
        Next
    End Sub
End Module
