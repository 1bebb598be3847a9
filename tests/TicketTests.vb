Imports MimeKit
Imports DevExpress.XtraRichEdit

''' <summary>Mail to ticket, mail from a ticket, answer and new mail texts.</summary>
Public Class TicketTests
    Private ReadOnly Mail As New clSYRINEXMail

    Public Sub New()
        Verbinden()
    End Sub

    ''' <summary>
    ''' RichEditDocumentServer renders the RTF to plain text, so assertions compare visible text
    ''' instead of RTF markup.
    ''' </summary>
    Private Shared Function Text(Rtf As String) As String
        Return New RichEditDocumentServer With {.RtfText = Rtf}.Text
    End Function

    ''' <summary>An .eml from the sender with one attachment, archived with its Emails row, read as the ticket program reads it.</summary>
    Private Function MailVon(Absender As String) As cl_SYRINEXMail_Inhalt
        ' Cc and a multipart body with the attachment rechnung.pdf (bytes 1, 2, 3) are added, so
        ' tests can check CC and attachment handling.
        Dim m = NeueMail(Absender, "Rechnung falsch", "Die Rechnung stimmt nicht.")
        m.Cc.Add(MailboxAddress.Parse("chef@firma.test"))
        Dim Teile As New BodyBuilder With {.TextBody = "Die Rechnung stimmt nicht."}
        Teile.Attachments.Add("rechnung.pdf", {1, 2, 3})
        m.Body = Teile.ToMessageBody()
        Dim Datei = Path.GetTempFileName()
        m.WriteTo(Datei)
        ' The file is read back and converted the way incoming mail is. DBID then links the result
        ' to an Emails row that holds the archive path.
        Dim Eingang = New clMailsConverter().MailtoSYRINEXMail(Mail.GetMailByFile(Datei), "1")
        Eingang.DBID = CInt(Wert("Insert Into Emails (Art,ArchivPfad) VALUES (0,@p0)", Datei))
        Return Eingang
    End Function

    <Fact>
    Public Sub MailZuTicket_FuelltDieVorlageUndSpeichertTicketTextUndAnhang()
        ' A unique sender address makes the adressen lookup match only this row.
        Dim Absender = Guid.NewGuid.ToString("N") & "@example.org"
        Dim AdresseID = CInt(Wert("Insert Into adressen (Art,Name,EMail) VALUES (0,'Muster',@p0)", Absender))
        Dim Ticket As New clTemplateTicket
        ' The two-argument MailZuTicket fills the template object. The subject becomes
        ' Bezeichnung, and the sender's address selects AdresseID.
        Mail.MailZuTicket(Ticket, MailVon("Erika Muster <" & Absender & ">"))
        Assert.Equal({"Rechnung falsch", AdresseID.ToString}, {Ticket.Bezeichnung, Ticket.AdresseID.ToString})
        Dim Eintrag = Ticket.Unterticket.Single.Texte.Single
        ' The single text starts with a "Von:" header that carries the full From value, display
        ' name included.
        Assert.Contains("Von:", Eintrag.PlainText)
        Assert.Contains("Erika Muster <" & Absender & ">", Eintrag.PlainText)
        Assert.Contains("Die Rechnung stimmt nicht.", Eintrag.PlainText)
        Assert.Equal("rechnung.pdf", Ticket.Unterticket(0).Anhaenge.Single.Bezeichnung)

        ' The one-argument overload stores the filled object and returns the ticket ID.
        Dim id = Mail.MailZuTicket(Ticket)
        Assert.Equal("Rechnung falsch", Wert("Select Bezeichnung from ticket where ID=@p0", id))
        Dim TicketsID = Wert("Select ID from tickets where TICKETID=@p0", id)
        ' The sub-ticket row gets the bare sender address as recipient, the Cc address, the text
        ' and the attachment bytes.
        Assert.Equal(Absender, Wert("Select Email_empfaenger from tickets where ID=@p0", TicketsID))
        Assert.Equal("chef@firma.test", Wert("Select Email_CC from tickets where ID=@p0", TicketsID))
        Assert.Contains("Die Rechnung stimmt nicht.", Wert("Select PlainText from TicketTexte where TicketsID=@p0", TicketsID).ToString)
        Assert.Equal(New Byte() {1, 2, 3}, Wert("Select Data from Ticket_Anhaenge where Tickets_ID=@p0", TicketsID))
    End Sub

    <Fact>
    Public Sub MailZuTicket_AdresseAusManagerOderNachRegelAdressenAnlegen()
        ' The sender exists only in the Manager database, where the address column is `E-Mail`.
        ' MailZuTicket has to find it there and use a local adressen row whose Fremd_ID points
        ' back to it.
        Verbinden(MitManager:=True)
        Dim Absender = Guid.NewGuid.ToString("N") & "@example.org"
        Dim Fremd = CInt(db.Fremd.SQLausführen("Insert Into adressen (Name1,`E-Mail`) VALUES ('Manager GmbH',@EMail)", {New SqlClient.SqlParameter("@EMail", Absender)}).Rows(0)(0))
        Dim Ticket As New clTemplateTicket
        Mail.MailZuTicket(Ticket, MailVon(Absender))
        Assert.Equal(Ticket.AdresseID, CInt(Wert("Select ID from adressen where Fremd_ID=@p0", Fremd)))

        ' Reconnecting without the Manager sets db.Fremd to Nothing. With the AdressenAnlegen
        ' rule, PrüfeMail has to create an adressen row named after the sender's display name and
        ' link the ticket to it.
        Verbinden()
        Dim Postfach = NeuesPostfach()
        Postfach.AutoImport = True
        RegelSetzen(Postfach, cl_Mail_Postfach.RegelNamen.AdressenAnlegen)
        Absender = Guid.NewGuid.ToString("N") & "@example.org"
        Call New clMailzuTicket().PrüfeMail(Postfach, MailVon("Neu Kunde <" & Absender & ">"))
        Assert.Equal("Neu Kunde", Wert("Select a.Name from adressen a inner join ticket t on t.AdresseID=a.ID where a.EMail=@p0", Absender))
    End Sub

    ''' <summary>A ticket with a sub-ticket, employee, contact, status, times, texts and file attachments.</summary>
    Private Function NeuesUnterticket() As Integer
        ' The fixture has ticket 4711 with sub-ticket 2 and two time entries of 01:30 and 00:45.
        ' It also holds two texts and two attachments.
        Dim Status = Wert("Insert Into Ticket_Status (Bezeichnung) VALUES ('In Arbeit')")
        Dim Mitarbeiter = Wert("Insert Into mitarbeiter (Vorname,Name,E_Mail) VALUES ('Max','Mustermann','max@example.org')")
        Dim Ansprechpartner = Wert("Insert Into Ansprechpartner (adresse,Anrede,Vorname,Name,Abteilung,EMail) VALUES (1,'Frau','Erika','Muster','Einkauf','erika@example.org')")
        Dim TicketID = Wert("Insert Into ticket (TicketNr,Bezeichnung,GUID,Status_ID) VALUES (4711,'Drucker defekt','0123456789abcdef0123456789abcdef',@p0)", Status)
        Dim TicketsID = CInt(Wert("Insert Into tickets (TICKETID,Nr,Bezeichnung,Bearbeiter,ansprechpartner,Email_empfaenger,Email_CC,Bemerkung) VALUES (@p0,2,'Toner',@p1,@p2,'erika@example.org','chef@example.org',@p3)", TicketID, Mitarbeiter, Ansprechpartner, "{\rtf1 Toner ist bestellt.}"))
        Sql("Insert Into ticket_bearbeiter (Tickets,Mitarbeiter) VALUES (@p0,@p1)", TicketsID, Mitarbeiter)
        Sql("Insert Into ticket_zeiten (Ticket_ID,Tickets_ID,Datum_von,Datum_bis,Dauer) VALUES (@p0,@p1,'2026-12-01 08:00','2026-12-01 09:30','01:30:00'),(@p0,@p1,'2026-12-02 10:00','2026-12-02 10:45','00:45:00')", TicketID, TicketsID)
        Sql("Insert Into TicketTexte (TicketID,TicketsID,Datum,VonHeader,PlainText) VALUES (@p0,@p1,'2026-12-01 08:00','Erika','Drucker druckt nicht.'),(@p0,@p1,'2026-12-02 10:00','Max','Toner fehlt.')", TicketID, TicketsID)
        Dim Datei = Path.GetTempFileName()
        ' The first attachment is an existing temporary file. The second names a path that does
        ' not exist, so it has to end up in AnhaengeNichtVerfuegbar.
        Sql("Insert Into Ticket_Anhaenge (Tickets_ID,Bezeichnung,Identifikation) VALUES (@p0,'Datei',@p1),(@p0,'Datei','/nicht/da.pdf')", TicketsID, Datei)
        Return TicketsID
    End Function

    <Fact>
    Public Sub MailErstellen_FuelltEmpfaengerBetreffPlatzhalterUndAnhaenge()
        Dim TicketsID = NeuesUnterticket()
        Dim Vorlage = Wert("Insert Into Mail_Vorlagen (Inhalt) VALUES (@p0)",
            "{\rtf1 [Ticketnummer]-[SUBTICKETNR] [TICKETBETREFF]/[Arbeitsschritt_Bezeichnung] [Mitarbeiter_Name] [STATUS] [ZEITSUBTICKET] [ZEITGESAMT] [TicketStartDatum]\par [ZEITLISTE][AP_Anrede] [AP_Vorname] [AP_Name] [AP_Abteilung] [TicketGUID]\par A:[Problem_Beschreibung]\par V:[KompletterVerlaufMitHeader]}")
        Dim Ergebnis = New clTicketzuMail().MailErstellen(TicketsID, Vorlage, False, True)
        ' The subject is built as "[TicketNr." + ticket number + "-" + sub-ticket Nr + "] " +
        ' ticket title, so 4711 and 2 give "[TicketNr.4711-2] Drucker defekt".
        Assert.Equal({"erika@example.org", "chef@example.org", "[TicketNr.4711-2] Drucker defekt"}, {Ergebnis.Empfaenger, Ergebnis.CC, Ergebnis.Bezeichnung})
        Dim Inhalt = Text(Ergebnis.RTFInhalt)
        ' [ZEITSUBTICKET] is 01:30 + 00:45 = 02:15, shown as hh:mm. [ZEITGESAMT] is the same sum
        ' with seconds because the ticket has only this sub-ticket. [TicketStartDatum] is the day
        ' of the earliest entry.
        Assert.Contains("4711-2 Drucker defekt/Toner Max Mustermann In Arbeit 02:15 02:15:00 01.12.2026", Inhalt)
        ' [ZEITLISTE] writes one line per time entry: the day, the from and to times, and the
        ' duration.
        Assert.Contains("01.12.2026 08:00 - 09:30 01:30:00", Inhalt)
        Assert.Contains("Frau Erika Muster Einkauf TicketGUID:0123456789abcdef0123456789abcdef", Inhalt)
        ' [Problem_Beschreibung] is the oldest text. [KompletterVerlaufMitHeader] lists the texts
        ' newest first, each after its VonHeader. Line feeds are replaced so the pattern can span
        ' lines.
        Assert.Matches("A:Drucker druckt nicht\.\s+V:.*Max\s+Toner fehlt\.\s+.*Erika\s+Drucker druckt nicht\.", Inhalt.Replace(vbLf, " "))
        ' Only the existing file is attached.
        Assert.Equal(1, Ergebnis.Anhaenge.Length)
        Assert.Equal({"/nicht/da.pdf"}, Ergebnis.AnhaengeNichtVerfuegbar)
        ' [KompletterVerlauf_OhneEigeneEmails] lists the same texts newest first, without headers.
        Assert.Equal("V:Toner fehlt." & vbLf & "Drucker druckt nicht.", Text(New clTicketzuMail().buildMailBody(TicketsID, "{\rtf1 V:[KompletterVerlauf_OhneEigeneEmails]}")).Replace(vbCr, "").Trim)
    End Sub

    <Fact>
    Public Sub MailErstellenFuerMail_NimmtDenGewaehltenTextUndDieAntwort()
        Dim TicketsID = NeuesUnterticket()
        ' When the template has its own Betreff, the subject comes from it, with [Ticketnummer]
        ' filled, instead of the bracketed tag.
        Dim Vorlage = Wert("Insert Into Mail_Vorlagen (Inhalt,Betreff) VALUES (@p0,@p1)", "{\rtf1 [Mitarbeiter_Antwort]\par [Problem_Beschreibung]}", "Ticket [Ticketnummer]")
        ' Max(ID) picks the newer text "Toner fehlt.", which fills [Problem_Beschreibung].
        ' [Mitarbeiter_Antwort] comes from the sub-ticket's Bemerkung RTF.
        Dim TextID = Wert("Select Max(ID) from TicketTexte where TicketsID=@p0", TicketsID)
        Dim Ergebnis = New clTicketzuMail().MailErstellenFürMail(TicketsID, Vorlage, TextID, False)
        Assert.Equal("Ticket 4711", Ergebnis.Bezeichnung)
        Assert.Equal("Toner ist bestellt." & vbLf & "Toner fehlt.", Text(Ergebnis.RTFInhalt).Replace(vbCr, ""))
    End Sub

    <Fact>
    Public Sub GetNewMailUndGetEMailAnswere_FuellenDieVorlage()
        Dim Vorlage = CInt(Wert("Insert Into Mail_Vorlagen (Inhalt) VALUES (@p0)", "{\rtf1 Hallo,\par [Mitarbeiter_Antwort]\par [Problem_Beschreibung]\par [Mitarbeiter_Name]}"))
        Dim TicketMail As New clTicketzuMail
        ' GetNewMail leaves the answer and problem placeholders empty, which leaves blank lines;
        ' only the name is filled.
        Assert.Equal("Hallo," & vbLf & vbLf & vbLf & "Max", Text(TicketMail.GetNewMail(Vorlage, "Max")).Replace(vbCr, ""))
        ' GetEMailAnswere fills [Problem_Beschreibung] with the given RTF's text, while
        ' [Mitarbeiter_Antwort] stays empty.
        Assert.Equal("Hallo," & vbLf & vbLf & "Frage" & vbLf & "Max", Text(TicketMail.GetEMailAnswere(Vorlage, "{\rtf1 Frage}", "Max")).Replace(vbCr, ""))
        ' The template can also be passed as an RTF string instead of a template ID.
        Assert.Equal("Danke Max: Frage", Text(TicketMail.GetEMailAnswere("{\rtf1 Danke [Mitarbeiter_Name]: [Problem_Beschreibung]}", "{\rtf1 Frage}", "Max")))
        ' With an empty template, the result is two blank lines, then "Ursprüngliche Nachricht:"
        ' and the original text.
        Assert.Equal(vbLf & vbLf & "Ursprüngliche Nachricht:" & vbLf & "Frage", Text(TicketMail.GetEMailAnswere("", "{\rtf1 Frage}", "Max")).Replace(vbCr, ""))
    End Sub
End Class
