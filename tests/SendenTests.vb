''' <summary>Send a mail, send the queue; with the rules and error paths they rest on.</summary>
Public Class SendenTests
    Private ReadOnly Mail As New clSYRINEXMail
    ''' <summary>
    ''' These hex bytes go into the \pict group of the RTF below; SendMail has to turn that picture
    ''' into an image part.
    ''' </summary>
    Private Const Bild As String = "89504e470d0a1a0a0000000d4948445200000001000000010802000000907753de0000000c49444154789c63f8cfc0000003010100c9fe92ef0000000049454e44ae426082"

    Public Sub New()
        Verbinden()
    End Sub

    ''' <summary>An RTF mail with a picture, and its Emails row written before SendMail, as the ticket program does.</summary>
    Private Function NeueAusgehendeMail(Postfach As cl_Mail_Postfach, Optional AdresseID As Integer = 0) As cl_SYRINEXMail_Inhalt
        ' The GUID makes the subject unique. Empfangen searches every received file by subject, so
        ' it finds only this mail.
        Dim Betreff = "Antwort " & Guid.NewGuid.ToString("N")
        Return New cl_SYRINEXMail_Inhalt With {
            .DBID = CInt(Wert("Insert Into Emails (Postfach,Art,Betreff,Inhalt,AdresseID) VALUES (@p0,1,@p1,'Guten Tag',@p2)", Postfach.ID, Betreff, AdresseID)),
            .Empfaenger = "kunde@example.org", .Bezeichnung = Betreff,
            .RTFInhalt = "{\rtf1\ansi Guten Tag,\par hier das Bild: {\pict\pngblip\picw1\pich1 " & Bild & "}\par Gr\u252?\'dfe}"}
    End Function

    <Fact>
    Public Sub SendMail_SchicktHtmlMitBildArchiviertUndMarkiertDieZeile()
        Dim Postfach = NeuesPostfach()
        Dim Ausgang = NeueAusgehendeMail(Postfach)
        ' SendMail returns "Gesendet" on success.
        Assert.Equal("Gesendet", Mail.SendMail(Postfach, Ausgang))

        Dim Erhalten = Empfangen(Ausgang.Bezeichnung)
        ' Exactly one image part has to arrive, and the HTML body refers to it through its
        ' Content-ID.
        Dim Bildteil = Erhalten.BodyParts.OfType(Of MimeKit.MimePart).Single(Function(p) p.ContentType.MediaType = "image")
        Assert.Contains("cid:" & Bildteil.ContentId, Erhalten.HtmlBody)
        Assert.Contains("Grüße", Erhalten.HtmlBody)
        Dim Zeile = Sql("Select * from Emails where ID=@p0", Ausgang.DBID).Rows(0)
        ' After sending, the row is marked Gesendet = 1 and moved to the Postausgang folder. Its
        ' archived .eml lies in the Postausgang directory.
        Assert.Equal({1, Postfach.GetSpecialFolderID(cl_Mail_Postfach.SpecialFolders.Postausgang)}, {CInt(Zeile("Gesendet")), CInt(Zeile("Ordner"))})
        Assert.Equal(Path.Combine(Postfach.MailArchiv, "Postausgang"), Path.GetDirectoryName(Zeile("ArchivPfad")))
        Assert.Equal(Ausgang.Bezeichnung, Mail.GetMailByFile(Zeile("ArchivPfad")).Subject)
    End Sub

    <Fact>
    Public Sub SendMail_BeimSendenInManagerKontaktSchreibtDokument()
        ' MitManager also connects db.Fremd. The adressen row links the recipient to that database
        ' through Fremd_ID.
        Verbinden(MitManager:=True)
        Dim Fremd = New Random().Next(100000, 999999)
        Dim Postfach = NeuesPostfach()
        RegelSetzen(Postfach, cl_Mail_Postfach.RegelNamen.BeimSendenInManagerKontakt)
        Dim Ausgang = NeueAusgehendeMail(Postfach, CInt(Wert("Insert Into adressen (Art,Name,EMail,Fremd_ID) VALUES (0,'Muster','kunde@example.org',@p0)", Fremd)))
        Assert.Equal("Gesendet", Mail.SendMail(Postfach, Ausgang))
        Dim Dokument = db.Fremd.SQLausführen("Select Titel, Dateiname, Bemerkung from Dokument where Adresse=" & Fremd).Rows(0)
        ' The document written there uses the subject as Titel and the row's Inhalt as Bemerkung,
        ' and the file it names has to exist.
        Assert.Equal({Ausgang.Bezeichnung, "Guten Tag"}, {Dokument("Titel"), Dokument("Bemerkung")})
        Assert.True(File.Exists(Dokument("Dateiname")))
    End Sub

    <Fact>
    Public Sub SendMailFromServer_SchicktDieWarteschlangeUndZiehtArchivPfadNach()
        Dim Postfach = NeuesPostfach()
        ' EmailsNurVonServerSenden makes SendMail only queue the mail in Postausgang\Offen. It
        ' still returns "Gesendet", but nothing has arrived yet.
        RegelSetzen(Postfach, cl_Mail_Postfach.RegelNamen.EmailsNurVonServerSenden)
        Dim Ausgang = NeueAusgehendeMail(Postfach)
        Assert.Equal("Gesendet", Mail.SendMail(Postfach, Ausgang))
        Dim Offen = Path.Combine(Postfach.MailArchiv, "Postausgang", "Offen")
        Assert.Null(Empfangen(Ausgang.Bezeichnung))
        Assert.Equal(Offen, Path.GetDirectoryName(Wert("Select ArchivPfad from Emails where ID=@p0", Ausgang.DBID)))

        ' SendMailFromServer sends the queue, empties Offen, moves the file into Postausgang and
        ' updates ArchivPfad to the new place.
        Mail.SendMailFromServer(Postfach)
        Assert.NotNull(Empfangen(Ausgang.Bezeichnung))
        Assert.Empty(Directory.GetFiles(Offen))
        Dim Pfad = Wert("Select ArchivPfad from Emails where ID=@p0", Ausgang.DBID)
        Assert.Equal(Path.Combine(Postfach.MailArchiv, "Postausgang"), Path.GetDirectoryName(Pfad))
        Assert.True(File.Exists(Pfad))

        ' The first attempt fails, the second goes out: ArchivPfad follows the renamed file.
        Ausgang = NeueAusgehendeMail(Postfach)
        Mail.SendMail(Postfach, Ausgang)
        ' Port 1 makes the first attempt fail. The change exists only on this object, so
        ' SendMailFromServer has to take the SMTP port from the mailbox passed to it.
        Postfach.Postausgang.Port = 1
        Mail.SendMailFromServer(Postfach)
        Postfach.Postausgang.Port = SmtpPort
        Mail.SendMailFromServer(Postfach)
        Assert.True(File.Exists(Wert("Select ArchivPfad from Emails where ID=@p0", Ausgang.DBID)))
    End Sub

    <Fact>
    Public Sub SendMailFromServer_ZweiFehlversucheSchreibenDenFehlerInsTicket()
        ' SmtpAnPort 1 writes an unusable SMTP port into the row, so a direct SendMail cannot
        ' return "Gesendet".
        Dim Postfach = NeuesPostfach(SmtpAnPort:=1)
        Assert.NotEqual("Gesendet", Mail.SendMail(Postfach, NeueAusgehendeMail(Postfach)))

        RegelSetzen(Postfach, cl_Mail_Postfach.RegelNamen.EmailsNurVonServerSenden)
        Dim Ausgang = NeueAusgehendeMail(Postfach)
        Mail.SendMail(Postfach, Ausgang)
        ' A ticket, sub-ticket and text are linked to the queued mail's DBID, so the send error
        ' has a ticket to go into.
        Dim TicketID = CInt(Wert("Insert Into ticket (TicketNr,Bezeichnung) VALUES (0,'Fehler')"))
        Dim TicketsID = CInt(Wert("Insert Into tickets (TICKETID,Nr) VALUES (@p0,1)", TicketID))
        Sql("Insert Into TicketTexte (TicketID,TicketsID,MailID,PlainText) VALUES (@p0,@p1,@p2,'Antwort')", TicketID, TicketsID, Ausgang.DBID)
        Dim Offen = Path.Combine(Postfach.MailArchiv, "Postausgang", "Offen")

        Mail.SendMailFromServer(Postfach)
        ' After the first failed attempt the queued file is renamed to end in "Versuch1.eml".
        Assert.EndsWith("Versuch1.eml", Directory.GetFiles(Offen).Single)
        ' The second failure takes the file out of Offen and adds the error text as the newest
        ' TicketTexte row of the sub-ticket.
        Mail.SendMailFromServer(Postfach)
        Assert.Empty(Directory.GetFiles(Offen))
        Assert.StartsWith("Der Mailserver konnte die E-Mail nicht versenden!", Wert("Select PlainText from TicketTexte where TicketsID=@p0 Order by ID desc", TicketsID).ToString)
    End Sub

    <Fact>
    Public Sub LoadNewMailsV2_AutoResponseSchicktDieVorlageAnDenAbsender()
        Dim Postfach = NeuesPostfach()
        Postfach.AutoImport = True
        Postfach.AutoResponseSenden = True
        ' The template's [Ticketnummer] placeholder has to be filled with the new ticket's number.
        Postfach.AutoResponseVorlageID = CInt(Wert("Insert Into Mail_Vorlagen (Inhalt) VALUES (@p0)", "{\rtf1 Ihr Ticket [Ticketnummer] ist angelegt.}"))
        Dim Betreff = "Frage " & Guid.NewGuid.ToString("N")
        Posteingang(NeueMail("frager@example.org", Betreff, "Wie geht das?"))
        Mail.LoadNewMailsV2(Postfach)
        Dim TicketNr = Wert("Select t.TicketNr from ticket t inner join TicketTexte tt on tt.TicketID=t.ID inner join Emails e on tt.MailID=e.ID where e.Postfach=@p0", Postfach.ID)
        ' The automatic reply is sent to the original sender. Its subject is the tag
        ' "[TicketNr.N-1] " followed by the original subject.
        Dim Antwort = Empfangen($"[TicketNr.{TicketNr}-1] {Betreff}")
        Assert.Equal("frager@example.org", Antwort.To.Mailboxes.Single.Address)
        Assert.Contains($"Ihr Ticket {TicketNr} ist angelegt.", Antwort.HtmlBody)
    End Sub
End Class
