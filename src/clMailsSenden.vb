' Sends an outgoing mail and archives it. It either sends directly over SMTP or leaves the message
' in a queue folder under Postausgang\Offen, for a later server run to send. SendMail first
' converts RTF-only content to HTML. It then picks the route from the mailbox rule
' EmailsNurVonServerSenden, saves the full .eml and updates the mail's Emails row. It can also
' write a contact-history document into the external database. SendMailFromServer later works
' through the queue: a sent file moves up into Postausgang and its row is repointed, while a
' failed file gets one retry and then a ticket note. Both methods find database rows by
' ArchivPfad, so they must agree on folder layout and on the stored path form.
Imports Limilabs.Mail
Imports Limilabs.Mail.Headers
Imports DevExpress.XtraRichEdit
Imports DevExpress.Office.Utils
Imports System.IO
Imports System.Data.SqlClient
Imports TelviMex.Core

Public Class clMailsSenden

    ''' <summary>
    ''' Returns the status string. Only "Gesendet" leads to archiving and the database updates. Any
    ''' other result from EmailSenden is returned unchanged and leaves no file or row change.
    ''' </summary>
    Public Function SendMail(Anmeldung As cl_Mail_Postfach, Mail As cl_SYRINEXMail_Inhalt) As String
        Dim smtp As New cl_MailSMTP()
        Dim r As String

        'ANPASSEN FÜR HTML
        If Mail.HTMLInhalt = "" And Mail.RTFInhalt <> "" Then
            Dim embeddedimages As New List(Of String)
            Dim base64data As String = ""
            Dim mailConverter = New clRTFMail2HTML(Mail.RTFInhalt, base64data, embeddedimages)
            mailConverter.Export()

            Mail.HTMLInhalt = mailConverter.html
            Mail.Visuals = embeddedimages.ToArray
        End If

        Dim SendetÜberMailserver As Boolean = False
        ' With the server-only rule, no SMTP call is made here. The mail is handed to
        ' clMailsConverter.SYRINEXMailToiMail with the mailbox name and address, and r is set to
        ' "Gesendet" so that the archive step below runs. Delivery happens later in
        ' SendMailFromServer.
        If Anmeldung.Regel(cl_Mail_Postfach.RegelNamen.EmailsNurVonServerSenden) Then
            r = "Gesendet"
            Dim mc As New clMailsConverter
            mc.SYRINEXMailToiMail(Mail, Anmeldung.Bezeichnung, Anmeldung.Emailadresse)
            SendetÜberMailserver = True
        Else
            r = smtp.EmailSenden(Anmeldung, Mail)
        End If

        If r = "Gesendet" Then
            'Datei im Archiv Postausgang ablegen!
            Dim archivordner As String = Path.Combine(Anmeldung.MailArchiv, "Postausgang")
            ' The Offen subfolder is exactly the folder SendMailFromServer scans. Files saved
            ' anywhere else are never sent by the server route.
            If SendetÜberMailserver Then archivordner = Path.Combine(archivordner, "Offen")
            If Directory.Exists(archivordner) = False Then Directory.CreateDirectory(archivordner)
            ' The file name is the current time as text, with dots removed, colons removed and
            ' spaces turned into "_", followed by "_", the mail's DBID and ".eml". The exact text
            ' depends on the culture's date format.
            Dim Zielpfad As String = Path.Combine(archivordner, Date.Now.ToString.Replace(".", "").Replace(":", "").Replace(" ", "_") & "_" & Mail.DBID & ".eml")
            Mail.GesamteEmail.Save(Zielpfad)
            ' The doubling happens after Save, so the file is written to the real path and only
            ' the stored string is altered. SendMailFromServer applies the same doubling before it
            ' matches ArchivPfad.
            If Core.db.Ticket.art = "my" Then Zielpfad = Zielpfad.Replace("\", "\\")
            Dim SpecialFolderID_gesendet As Integer = Anmeldung.GetSpecialFolderID(cl_Mail_Postfach.SpecialFolders.Postausgang)

            Dim sql As New List(Of SqlParameter)
            sql.Add(New SqlParameter With {.ParameterName = "@Empfangen", .Value = Date.Now})
            sql.Add(New SqlParameter With {.ParameterName = "@ArchivPfad", .Value = Zielpfad})
            sql.Add(New SqlParameter With {.ParameterName = "@Gesendet", .Value = 1})
            sql.Add(New SqlParameter With {.ParameterName = "@Ordner", .Value = SpecialFolderID_gesendet})
            ' Marks the mail's row as sent and sets its received time to now, its archive path and
            ' its folder to the Postausgang special folder.
            db.Ticket.SQLausführen("Update Emails set Empfangen=@Empfangen,ArchivPfad=@ArchivPfad,Gesendet=@Gesendet,Ordner=@Ordner where ID=" & Mail.DBID.ToString, sql.ToArray)

            'Manager ContaktVerlauf
            If Anmeldung.Regel(cl_Mail_Postfach.RegelNamen.BeimSendenInManagerKontakt) AndAlso db.Fremd.connstr <> "" Then
                ' This runs only when the mailbox rule is set and the external connection string
                ' is non-empty. It reads back the row just updated, joined to mitarbeiter and
                ' adressen, to get their Fremd_ID values for the external insert.
                Dim dt As DataTable = db.Ticket.SQLausführen("Select ad.Fremd_ID as AdresseFremd, mb.Fremd_ID as MitarbeiterFremd, em.Betreff,em.ArchivPfad,em.Empfangen,em.Inhalt from Emails em Left Outer Join mitarbeiter mb on em.MitarbeiterID = mb.ID Left Outer Join adressen ad on em.AdresseID = ad.ID where em.ID=" & Mail.DBID.ToString)
                If dt.Rows.Count > 0 Then
                    Dim dr As DataRow = dt.Rows(0)
                    Dim AdresseFremd As Integer = SYRINEXConvert.ToInt(dr("AdresseFremd"))
                    ' No document is written when the converted external address ID is not
                    ' positive.
                    If AdresseFremd > 0 Then
                        ' Art is fixed at 4. Erfasst and Uhrzeit both receive the row's Empfangen
                        ' value, and Dateiname receives the stored (possibly doubled) path.
                        Dim sqlinsert As String = "Insert Into Dokument (Adresse, Mitarbeiter, Titel,Dateiname,Erfasst,Uhrzeit,Bemerkung,Art) " & " VALUES " & " (@Adresse, @Mitarbeiter, @Titel, @Dateiname, @Erfasst,@Uhrzeit,@Bemerkung,4)"
                        Dim sqlinsertp As New List(Of SqlParameter)
                        sqlinsertp.Add(New SqlParameter With {.ParameterName = "@Adresse", .Value = AdresseFremd})
                        sqlinsertp.Add(New SqlParameter With {.ParameterName = "@Mitarbeiter", .Value = dr("MitarbeiterFremd")})
                        sqlinsertp.Add(New SqlParameter With {.ParameterName = "@Titel", .Value = dr("Betreff")})
                        sqlinsertp.Add(New SqlParameter With {.ParameterName = "@Dateiname", .Value = Zielpfad})
                        sqlinsertp.Add(New SqlParameter With {.ParameterName = "@Erfasst", .Value = dr("Empfangen")})
                        sqlinsertp.Add(New SqlParameter With {.ParameterName = "@Uhrzeit", .Value = dr("Empfangen")})
                        sqlinsertp.Add(New SqlParameter With {.ParameterName = "@Bemerkung", .Value = dr("Inhalt")})
                        db.Fremd.SQLausführen(sqlinsert, sqlinsertp.ToArray)
                    End If
                End If
            End If
        End If

        Return r
    End Function

    ''' <summary>
    ''' Does nothing unless the server-only rule is set and the Offen folder exists. Each .eml file
    ''' in it gets one send attempt per call.
    ''' </summary>
    Public Sub SendMailFromServer(Anmeldung As cl_Mail_Postfach)
        If Anmeldung.Regel(cl_Mail_Postfach.RegelNamen.EmailsNurVonServerSenden) Then
            Dim smtp As New cl_MailSMTP()
            Dim archivordner As String = Path.Combine(Anmeldung.MailArchiv, "Postausgang")
            Dim archivordneroffen As String = Path.Combine(archivordner, "Offen")
            If Directory.Exists(archivordneroffen) = False Then
                Exit Sub
            End If

            For Each datei In Directory.GetFiles(archivordneroffen)
                If datei.EndsWith(".eml") Then
                    Dim rr As String = smtp.SendMailFormFile(Anmeldung, datei)


                    Dim zielordner As String = Path.GetDirectoryName(datei)
                    Dim dateiname_selbes_wie_offener_ordner As String = Path.GetFileName(datei)
                    Dim dateiname As String = Path.GetFileNameWithoutExtension(datei)

                    ' Copy plus Delete stands in for a move. File.Copy without overwrite throws
                    ' when a file of that name already exists in Postausgang.
                    If rr = "Gesendet" Then
                        'Datei im Archiv Postausgang ganz nach oben verschieben!
                        Dim zielpfad_ziel As String = Path.Combine(archivordner, dateiname_selbes_wie_offener_ordner)
                        File.Copy(datei, zielpfad_ziel)
                        File.Delete(datei)
                        ' A file renamed after a failed first attempt is stored under its name
                        ' without "Versuch1".
                        datei = Path.Combine(zielordner, dateiname.Replace("Versuch1", "") & ".eml")
                        ' Both paths are doubled the same way SendMail stored them, so the WHERE
                        ' comparison can match.
                        If core.db.Ticket.art = "my" Then
                            datei = datei.Replace("\", "\\")
                            zielpfad_ziel = zielpfad_ziel.Replace("\", "\\")
                        End If
                        ' Rename leaves the row untouched, so the row still holds the original
                        ' Offen path. Example: Offen\T_12Versuch1.eml is copied to
                        ' Postausgang\T_12Versuch1.eml, the lookup uses Offen\T_12.eml, and that
                        ' row is repointed to the Postausgang path.
                        core.db.Ticket.SQLausführen("Update Emails set ArchivPfad =@ArchivPfadNeu where ArchivPfad=@ArchivPfadAlt",
                                                    {New SqlParameter With {.ParameterName = "@ArchivPfadNeu", .Value = zielpfad_ziel},
                                                     New SqlParameter With {.ParameterName = "@ArchivPfadAlt", .Value = datei}})
                    Else
                        ' A name that already contains "Versuch1" means this was the second failed
                        ' attempt. The file is deleted rather than retried again.
                        If dateiname.Contains("Versuch1") Then
                            Dim check As String = datei
                            If core.db.Ticket.art = "my" Then
                                check = check.Replace("\", "\\")
                            End If
                            ' Removing "Versuch1" gives the path as it was first stored in Emails,
                            ' which is needed to find the ticket text linked to this mail.
                            check = check.Replace("Versuch1", "")

                            '2. versuch fehlgeschlagen
                            Dim dt = core.db.Ticket.SQLausführen("Select tt.TicketID, tt.TicketsID " &
                                                      " from TicketTexte tt INNER JOIN Emails e on tt.MailID = e.ID " &
                                                         "Where e.ArchivPfad = @ArchivPfad",
                                                         {New SqlParameter With {.ParameterName = "@ArchivPfad", .Value = check}})
                            If dt.Rows.Count > 0 Then
                                ' Only the first matching row is used. No note is written when its
                                ' TicketID is null.
                                If dt.Rows(0)(0) IsNot DBNull.Value Then
                                    Dim TicketID As Integer = SYRINEXConvert.ToInt(dt.Rows(0)("TicketID"))
                                    Dim TicketsID As Integer = SYRINEXConvert.ToInt(dt.Rows(0)("TicketsID"))

                                    ' Builds a minimal ticket that carries only the existing
                                    ' ticket and subticket IDs, plus one text holding the SMTP
                                    ' error string. This is passed to
                                    ' clTicketSpeichern.TicketSpeichern.
                                    Dim nt As New clTicketSpeichern

                                    Dim t As New clTemplateTicket
                                    t.ID = TicketID
                                    Dim ut As New clTemplateUnterticket
                                    ut.ID = TicketsID

                                    Dim tt As New clTemplateTicketText
                                    tt.Datum = Date.Now
                                    tt.VonHeader = "SYRINEX-Mailserver fehler beim senden"
                                    tt.PlainText = "Der Mailserver konnte die E-Mail nicht versenden!" + Environment.NewLine + rr
                                    ut.Texte = {tt}
                                    t.Unterticket = {ut}
                                    nt.TicketSpeichern(t)

                                End If
                            End If
                            'Datei löschen
                            File.Delete(datei)
                        Else
                            'Mail wird einmal neu gesendet, falls eine temporärer fehler vorhanden, evtl.Mailserver überlastet
                            Dim dateinameneu As String = dateiname & "Versuch1.eml"
                            ' RenameFile takes a new name, not a path, so the file stays in Offen,
                            ' for example T_12.eml becomes T_12Versuch1.eml, and is retried on the
                            ' next call.
                            My.Computer.FileSystem.RenameFile(datei, dateinameneu)
                        End If
                    End If
                End If
            Next
        End If
    End Sub

End Class
