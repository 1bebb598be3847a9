Imports MimeKit

''' <summary>Loading new mails, with the rules it rests on; a mail's body from the server.</summary>
Public Class EmpfangenTests
    ''' <summary>
    ''' xUnit builds a new class instance for each test, so handlers that one test adds to
    ''' WorkEvents do not carry over into another test.
    ''' </summary>
    Private ReadOnly Mail As New clSYRINEXMail

    Public Sub New()
        Verbinden()
    End Sub

    ''' <summary>
    ''' Counting rows per mailbox shows whether a repeated load inserted anything.
    ''' </summary>
    Private Function Anzahl(Postfach As cl_Mail_Postfach) As Integer
        Return CInt(Wert("Select count(*) from Emails where Postfach=@p0", Postfach.ID))
    End Function

    <Fact>
    Public Sub LoadNewMailsV2_ArchiviertSpeichertSortiertMachtTicketsUndLaedtNichtsDoppelt()
        Dim Postfach = NeuesPostfach()
        ' A subject filter "Werbung" on the Spam folder has to catch the subject "Werbung:
        ' Angebot", so the filter matches part of a subject and not only the whole subject.
        Sql("Insert Into Emailordner_Filter (EmailordnerID,Betreff) VALUES (@p0,'Werbung')", Postfach.Ordner(2).ID)
        ' The mailbox is reloaded so that the new filter row belongs to its folders. AutoImport is
        ' set on the reloaded object, because the earlier object is replaced here.
        Postfach = Mail.GetPostfach(Postfach.ID)
        Postfach.AutoImport = True
        Posteingang(NeueMail("Erika Muster <kunde@example.org>", "Drucker defekt", "Bitte helfen"), NeueMail("info@example.org", "Werbung: Angebot", "Kaufen"))
        Dim Ereignisse As New List(Of String)
        AddHandler Mail.WorkEvents, Sub(i) Ereignisse.Add(i)

        Mail.LoadNewMailsV2(Postfach)

        Dim Mails = Sql("Select * from Emails where Postfach=@p0 Order by ID", Postfach.ID).Rows
        Assert.Equal(2, Mails.Count)
        ' Absender keeps only the address, without the display name given in From.
        Assert.Equal({"kunde@example.org", "Drucker defekt", "Bitte helfen"}, {Mails(0)("Absender"), Mails(0)("Betreff"), Mails(0)("Inhalt").ToString.Trim})
        ' The plain mail lands in Ordner(0) (Posteingang). The advertising mail lands in Ordner(2)
        ' (Spam) through the filter.
        Assert.Equal({Postfach.Ordner(0).ID, Postfach.Ordner(2).ID}, {CInt(Mails(0)("Ordner")), CInt(Mails(1)("Ordner"))})
        Assert.Equal(Path.Combine(Postfach.MailArchiv, "Posteingang"), Path.GetDirectoryName(Mails(0)("ArchivPfad")))
        Assert.Equal("Drucker defekt", Mail.GetMailByFile(Mails(0)("ArchivPfad")).Subject)
        ' The ticket is found through TicketTexte.MailID, which links the stored text back to the
        ' first mail's row.
        Dim Ticket = Sql("Select t.Bezeichnung, tt.TicketsID, tt.PlainText from ticket t inner join TicketTexte tt on tt.TicketID=t.ID where tt.MailID=@p0", Mails(0)("ID")).Rows(0)
        Assert.Equal("Drucker defekt", Ticket("Bezeichnung"))
        Assert.Contains("Bitte helfen", Ticket("PlainText").ToString)
        ' Employees 1 and 2 come from AutoImport_Mitarbeiter '1;2', which NeuesPostfachID writes
        ' into every test mailbox.
        Assert.Equal({1, 2}, Sql("Select Mitarbeiter from ticket_bearbeiter where Tickets=@p0 Order by Mitarbeiter", Ticket("TicketsID")).Rows.Cast(Of DataRow).Select(Function(r) CInt(r(0))))
        Assert.Contains("2 neue E-Mails geladen", Ereignisse.Last)

        ' The inbox still holds both mails, so the second run has to skip them and leave the count
        ' at 2.
        Mail.LoadNewMailsV2(Postfach)
        Assert.Equal(2, Anzahl(Postfach))
    End Sub

    <Fact>
    Public Sub LoadNewMailsV2_Pop3LaedtJedeMailEinmal()
        ' POP3 reads the same inbox that Posteingang fills over IMAP. Loading twice must store the
        ' mail only once.
        Dim Postfach = NeuesPostfach("POP3")
        Posteingang(NeueMail("kunde@example.org", "Über POP3", "Hallo"))
        Mail.LoadNewMailsV2(Postfach)
        Mail.LoadNewMailsV2(Postfach)
        Assert.Equal("Über POP3", Wert("Select Betreff from Emails where Postfach=@p0", Postfach.ID))
        Assert.Equal(1, Anzahl(Postfach))
    End Sub

    <Fact>
    Public Sub LoadNewMailsV2_ExchangeModeUeberspringtGespeicherteMessageID()
        Dim Postfach = NeuesPostfach()
        ' With ExchangeMode the loader skips a Message-ID it already stored. Two mails that share
        ' one id therefore give one row.
        RegelSetzen(Postfach, cl_Mail_Postfach.RegelNamen.ExchangeMode)
        Dim a = NeueMail("kunde@example.org", "Einmal", "a")
        Dim b = NeueMail("kunde@example.org", "Einmal", "a")
        b.MessageId = a.MessageId
        Posteingang(a, b)
        Mail.LoadNewMailsV2(Postfach)
        Assert.Equal(1, Anzahl(Postfach))
    End Sub

    <Fact>
    Public Sub LoadNewMailsV2_EmailsLoeschenLeertDenServer()
        ' A new mailbox is made for each protocol, so each pass counts exactly one row. The
        ' emptied inbox is checked over IMAP because both protocols share it.
        For Each Protokoll In {"IMAP", "POP3"}
            Dim Postfach = NeuesPostfach(Protokoll)
            RegelSetzen(Postfach, cl_Mail_Postfach.RegelNamen.EmailsLöschen)
            Posteingang(NeueMail("kunde@example.org", "Weg damit", "a"))
            Mail.LoadNewMailsV2(Postfach)
            Assert.Equal(1, Anzahl(Postfach))
            Using c = ImapVerbindung()
                c.Inbox.Open(MailKit.FolderAccess.ReadOnly)
                Assert.Equal(0, c.Inbox.Count)
            End Using
        Next
    End Sub

    <Fact>
    Public Sub LoadNewMailsV2_AntwortGehtNachTicketNrOderTicketGUIDInsTicket()
        Dim Postfach = NeuesPostfach()
        Postfach.AutoImport = True
        Posteingang(NeueMail("kunde@example.org", "Neu", "Erste"))
        Mail.LoadNewMailsV2(Postfach)
        Dim Ticket = Sql("Select t.ID, t.TicketNr, t.GUID from ticket t inner join TicketTexte tt on tt.TicketID=t.ID inner join Emails e on tt.MailID=e.ID where e.Postfach=@p0", Postfach.ID).Rows(0)
        ' The ticket's GUID is stored as 32 characters; the third mail later quotes it after
        ' "TicketGUID:".
        Assert.Equal(32, Ticket("GUID").ToString.Length)

        ' Two ways back into an existing ticket are tested: the subject tag [TicketNr.N-1] and a
        ' body line "TicketGUID:". With both working, the ticket holds 3 texts but still only one
        ' sub-ticket row.
        Posteingang(NeueMail("kunde@example.org", $"AW: [TicketNr.{Ticket("TicketNr")}-1] Neu", "Zweite"),
                    NeueMail("kunde@example.org", "Nachtrag", $"Dritte{vbCrLf}TicketGUID:{Ticket("GUID")}{vbCrLf}"))
        Mail.LoadNewMailsV2(Postfach)
        Assert.Equal(3, CInt(Wert("Select count(*) from TicketTexte where TicketID=@p0", Ticket("ID"))))
        Assert.Equal(1, CInt(Wert("Select count(*) from tickets where TICKETID=@p0", Ticket("ID"))))
    End Sub

    <Fact>
    Public Sub SSchnellBeenden_HaeltDieSchleifeAn()
        Dim Postfach = NeuesPostfach()
        Posteingang(NeueMail("kunde@example.org", "Eins", "1"), NeueMail("kunde@example.org", "Zwei", "2"))
        ' The handler stops the loop once the event for the first mail appears, so one row is
        ' stored. It stays attached for the second run, and that run must still bring the total to
        ' 2.
        AddHandler Mail.WorkEvents, Sub(i) If i.StartsWith("E-Mail 1 ") Then Mail.sSchnellBeenden()
        Mail.LoadNewMailsV2(Postfach)
        Assert.Equal(1, Anzahl(Postfach))
        Mail.LoadNewMailsV2(Postfach)
        Assert.Equal(2, Anzahl(Postfach))
    End Sub

    <Fact>
    Public Sub GetMailBody_HtmlTeilSonstTextTeil()
        Dim Html = NeueMail("kunde@example.org", "Html", "")
        ' A multipart/alternative body with a plain and an HTML part; GetMailBody is expected to
        ' return the HTML part.
        Html.Body = New Multipart("alternative") From {New TextPart("plain") With {.Text = "als Text"}, New TextPart("html") With {.Text = "<p>als Html</p>"}}
        Posteingang(Html, NeueMail("kunde@example.org", "Text", "nur Text"))
        Dim UIDs As IList(Of MailKit.UniqueId)
        Using c = ImapVerbindung()
            c.Inbox.Open(MailKit.FolderAccess.ReadOnly)
            ' UIDs(0) belongs to the HTML mail because Posteingang appended it first.
            UIDs = c.Inbox.Search(MailKit.Search.SearchQuery.All)
        End Using
        Dim Imap As New cl_MailIMAP
        Assert.Equal("<p>als Html</p>", Imap.GetMailBody(NeuesPostfach(), UIDs(0).Id).Trim)
        Assert.Equal("nur Text", Imap.GetMailBody(NeuesPostfach(), UIDs(1).Id).Trim)
        ' A mailbox with a wrong password makes GetMailBody return an empty string instead of a
        ' body.
        Assert.Equal("", Imap.GetMailBody(Mail.GetPostfach(NeuesPostfachID(PostfachPasswort:="falsch")), UIDs(1).Id))
    End Sub
End Class
