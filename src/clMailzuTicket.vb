' Turns an incoming mail into a ticket entry. For mailboxes with AutoImport, PrüfeMail first tries
' to attach the mail to an existing ticket, unless the rule to open a new ticket for every mail is
' set. It matches by a "TicketGUID:" marker in the body or, failing that, by "[TicketNr." in the
' subject. MailZuTicket then fills a ticket template with the sender's address (looked up or
' created), a subticket, an HTML text with a header table and the attachments. The ticket is saved
' only when the mail's archived file can be loaded. New tickets get the mailbox's default staff
' and groups, and can trigger an auto-response through clMailsSenden.
Imports Limilabs.Mail
Imports Limilabs.Mail.Headers
Imports Limilabs.Mail.DSN
Imports Limilabs.Mail.MIME
Imports System.Data.SqlClient
Imports Limilabs.Mail.Tools.Spam
Imports TelviMex.Core
Imports DevExpress.XtraRichEdit

Public Class clMailzuTicket
    Private SpamFilter As New BayesianMailFilter
    ''' <summary>
    ''' Used by MailVorhanden to check that the archived .eml can actually be read.
    ''' </summary>
    Private mff As New clMailFromFile

    Sub PrüfeMail(anmeldung As cl_Mail_Postfach, Mail As cl_SYRINEXMail_Inhalt)
        Try
            ' Nothing happens for mailboxes without AutoImport.
            If anmeldung.AutoImport Then
                Dim ticket As New clTemplateTicket
                Dim unterticket As New clTemplateUnterticket
                If anmeldung.Regel(cl_Mail_Postfach.RegelNamen.JedeEmailAlsNeuesTicket) = False Then
                    Dim existingticketid As String = ""
                    Dim MailText As String = Mail.GesamteEmail.GetBodyAsText()
                    ' The marker is 11 characters long and 43 characters are taken from it,
                    ' leaving the 32 characters that follow. When fewer than 43 characters remain
                    ' from the marker to the end of the body, no lookup is made.
                    If MailText.Contains("TicketGUID:") Then
                        Dim GUID As String = MailText.Substring(MailText.IndexOf("TicketGUID:"))
                        If GUID.Length >= 43 Then
                            GUID = GUID.Substring(0, 43)
                            GUID = GUID.Remove(0, 11)
                            Dim dtt As DataTable = db.Ticket.SQLausführen("Select ID,TicketNr from Ticket where GUID=@GUID", {New SqlParameter With {.ParameterName = "@GUID", .Value = GUID}})
                            If dtt.Rows.Count > 0 Then
                                existingticketid = dtt.Rows(0)(0).ToString
                            End If
                        End If
                    Else
                        ' The subject is checked only when the body has no GUID marker. Example:
                        ' "Re: [TicketNr.1234-2] Hallo" loses everything up to the 10-character
                        ' tag, which gives "1234-2] Hallo". It is cut at "]" to give "1234-2",
                        ' then at "-" to give "1234". A number without "-" is never looked up.
                        If Mail.Bezeichnung.Contains("[TicketNr.") And Mail.Bezeichnung.IndexOf("]", Mail.Bezeichnung.IndexOf("[TicketNr.") + 1) > 0 Then
                            Dim TicketNr As String = Mail.Bezeichnung.Remove(0, Mail.Bezeichnung.IndexOf("[TicketNr.") + 10)
                            TicketNr = TicketNr.Remove(TicketNr.IndexOf("]"))
                            If TicketNr.Contains("-") Then
                                TicketNr = TicketNr.Remove(TicketNr.IndexOf("-"))
                                If TicketNr.Trim <> "" Then
                                    Dim dtt As DataTable = db.Ticket.SQLausführen("Select ID,TicketNr from Ticket where TicketNr=@TicketNr", {New SqlParameter With {.ParameterName = "@TicketNr", .Value = TicketNr}})
                                    If dtt.Rows.Count > 0 Then
                                        existingticketid = dtt.Rows(0)(0).ToString
                                    End If
                                End If
                            End If
                        End If
                    End If
                    Dim TicketID As Integer
                    ' The mail joins an existing ticket only when the ID parses, the Ticket row
                    ' exists and at least one Tickets row exists. The subticket with the highest
                    ' ID is used. Otherwise ticket.ID stays 0 and a new ticket is made.
                    If Integer.TryParse(existingticketid, TicketID) Then
                        If CInt(db.Ticket.SQLausführen("Select count(*) from Ticket where ID=" & TicketID.ToString).Rows(0)(0)) > 0 Then
                            Dim dt = db.Ticket.SQLausführen(String.Format("Select Top 1 ID from Tickets where TICKETID={0} Order By ID desc", existingticketid))
                            If dt.Rows.Count > 0 Then
                                ticket.ID = TicketID
                                unterticket.ID = CInt(dt.Rows(0)(0))
                                If unterticket.ID > 0 Then ticket.Unterticket = {unterticket}
                            End If
                        End If
                    End If
                End If

                ticket = MailZuTicket(ticket, Mail, anmeldung)
                If ticket.ID = 0 Or anmeldung.AutoImport Then
                    'Ticket speichern, Unterticket bekommt Anmeldung als Team Mail
                    If ticket.ID = 0 And ticket.Unterticket IsNot Nothing Then
                        ' Default staff and groups are set only for new tickets, so existing
                        ' subtickets keep their assignment.
                        ticket.Unterticket(0).Mitarbeiter = anmeldung.AutoImport_Mitarbeiter
                        ticket.Unterticket(0).Gruppen = anmeldung.AutoImport_Gruppen
                    End If
                    ' Nothing is saved while the mail's archive file is missing or unreadable.
                    If MailVorhanden(Mail.DBID) Then 'Nur speichern, wenn Mail im Archiv liegt
                        If ticket.ID = 0 Then
                            MailZuTicket(ticket)
                            If anmeldung.AutoResponseSenden Then
                                ' The auto-response is created from ticket.Unterticket(0).ID as it
                                ' stands after the save call, using the mailbox's response
                                ' template, and is sent through the normal SendMail path.
                                Dim mai = (New clTicketzuMail).MailErstellen(ticket.Unterticket(0).ID, anmeldung.AutoResponseVorlageID, False, False, True)
                                Dim ms = New clMailsSenden
                                ms.SendMail(anmeldung, mai)
                            End If
                        Else
                            MailZuTicket(ticket)
                        End If
                    End If
                End If

            End If
        Catch ex As Exception
            ' Errors are logged and swallowed, so one failing mail does not stop the caller.
            SYRINEXLog.Write(ex, Me)
        End Try

    End Sub
    ''' <summary>
    ''' Returns true only when the Emails row exists, its ArchivPfad is not null and
    ''' clMailFromFile.GetMailByFile returns a mail for that path.
    ''' </summary>
    Private Function MailVorhanden(MailID As Integer) As Boolean
        'Prüfen ob Mail im Archiv liegt
        Dim dt As DataTable = db.Ticket.SQLausführen("Select * from Emails where ID=" & MailID.ToString)
        If dt.Rows.Count > 0 AndAlso dt.Rows(0)("ArchivPfad") IsNot DBNull.Value Then
            Dim Archivpfad As String = dt.Rows(0)("ArchivPfad").ToString
            If mff.GetMailByFile(Archivpfad) IsNot Nothing Then
                'OK -> archiviert -> erlaubt speichern
                Return True
            End If
        End If
        Return False
    End Function

    Function MailZuTicket(ByRef Ticket As clTemplateTicket, Mail As cl_SYRINEXMail_Inhalt, Optional anmeldung As cl_Mail_Postfach = Nothing) As clTemplateTicket
        Dim unterticket As clTemplateUnterticket
        Dim uttext As clTemplateTicketText
        Dim anhangliste As List(Of clTemplateTicketsAnhang)

        If Not Mail.GesamteEmail.Date.HasValue Then
            'Wenn null, kann beim ticket eintragen nicht geprüft werden, ob neuerer Text eingetragen wird!
            Mail.GesamteEmail.Date = Date.Now
        End If

        ' Subject and date are copied only for a new ticket. An existing ticket keeps its own.
        If Ticket.ID = 0 Then
            Ticket.Bezeichnung = Mail.Bezeichnung
            Ticket.Datum = Mail.GesamteEmail.Date.Value
        End If
        ' Reuses the subticket that PrüfeMail attached for an existing ticket, otherwise starts a
        ' new one.
        If Ticket.Unterticket Is Nothing Then
            unterticket = New clTemplateUnterticket
        Else
            unterticket = Ticket.Unterticket(0)
        End If

        ' An address is looked up only for a new ticket that has no address yet, and only when the
        ' sender contains "@".
        If Ticket.AdresseID = 0 And Ticket.ID = 0 And Mail.absender.Contains("@") Then
            Dim adt As DataTable
            ' Without an external database, the local adressen table is searched on [EMail] and
            ' returns ID. With one, the external table is searched on [E-Mail] and returns its
            ' adresse number.
            If db.Fremd Is Nothing Then
                adt = db.Ticket.SQLausführen("Select ID from adressen where [EMail] like @EMail", {New SqlParameter With {.ParameterName = "@EMail", .Value = Mail.absender}})
            Else
                adt = db.Fremd.SQLausführen("Select adresse from adressen where [E-Mail] like @EMail", {New SqlParameter With {.ParameterName = "@EMail", .Value = Mail.absender}})
            End If

            ' When the sender is not found as an address, the contact-person table Ansprechpartner
            ' is searched next, in the same database.
            If adt.Rows.Count = 0 Then
                If db.Fremd Is Nothing Then
                    adt = db.Ticket.SQLausführen("Select adresse from Ansprechpartner where EMail like @EMail", {New SqlParameter With {.ParameterName = "@EMail", .Value = Mail.absender}})
                Else
                    adt = db.Fremd.SQLausführen("Select adresse from Ansprechpartner where EMail like @EMail", {New SqlParameter With {.ParameterName = "@EMail", .Value = Mail.absender}})
                End If
            End If


            Dim adr As Integer = 0
            If adt.Rows.Count > 0 Then
                If db.Fremd Is Nothing Then
                    adr = CInt(adt.Rows(0)(0))
                Else
                    ' An external number is passed to cl_AdressenSync.adresse_uebernehmen, and its
                    ' result, cast to Integer, becomes the local address ID.
                    Dim adrs As New cl_AdressenSync
                    adr = CInt(adrs.adresse_uebernehmen(adt.Rows(0)(0).ToString, ""))
                End If

            End If


            If adr > 0 Then
                Ticket.AdresseID = adr
                unterticket.Adresse = adr
            ElseIf anmeldung IsNot Nothing AndAlso anmeldung.Regel(cl_Mail_Postfach.RegelNamen.AdressenAnlegen) AndAlso Mail.GesamteEmail.Sender IsNot Nothing Then
                Dim senderName As String = Mail.GesamteEmail.Sender.Name
                Dim sqlpa(1) As SqlClient.SqlParameter
                ' A missing display name is stored as NULL. The same parameter fills both
                ' Suchbegriff and Name.
                If senderName Is Nothing Then
                    sqlpa(0) = New SqlParameter With {.ParameterName = "@Name", .Value = DBNull.Value}
                Else
                    sqlpa(0) = New SqlParameter With {.ParameterName = "@Name", .Value = senderName}
                End If
                sqlpa(1) = New SqlParameter With {.ParameterName = "@EMail", .Value = Mail.absender}
                Dim idt As DataTable = db.Ticket.SQLausführen("Insert Into adressen (Art,Suchbegriff,[Name],EMail) VALUES (0,@Name,@Name,@EMail)", sqlpa)
                ' The new address ID is read from the first cell of the table returned by the
                ' insert call. When no row comes back, the ticket stays without an address.
                If idt.Rows.Count > 0 Then
                    Dim newadr As Integer = CInt(idt.Rows(0)(0))
                    Ticket.AdresseID = newadr
                    unterticket.Adresse = newadr
                End If
            End If
        End If

        ' The original sender becomes the subticket's e-mail recipient, so that replies go back to
        ' them.
        unterticket.EmailEmpfaenger = Mail.absender
        unterticket.EmailCC = Mail.CC
        unterticket.Kontaktart = Core.cl_Kartei.kontaktart.EMailAusgang
        uttext = New clTemplateTicketText
        uttext.Datum = Mail.EmpfangenAm
        uttext.VonHeader = String.Format("E-Mail / {0} / {1}", Mail.absender, Mail.EmpfangenAm)
        ' Body and header are rendered as HTML. Uses GetMailBodyWithHeader with AlsHTML set to
        ' True.
        uttext.SetHTMLText(GetMailBodyWithHeader(Mail.GesamteEmail, True))
        uttext.MailID = Mail.DBID
        unterticket.Texte = {uttext}
        anhangliste = New List(Of clTemplateTicketsAnhang)
        ' Only NonVisuals become ticket attachments. Inline visuals are not added here.
        For Each ma In Mail.GesamteEmail.NonVisuals
            Dim ta As New clTemplateTicketsAnhang
            ta.Bezeichnung = ma.FileName
            ta.Identifikation = ma.SafeFileName
            ta.Data = ma.Data
            anhangliste.Add(ta)
        Next
        unterticket.Anhaenge = anhangliste.ToArray

        ' The template ends up with exactly this one subticket, replacing any array it had before.
        Ticket.Unterticket = {unterticket}
        Return Ticket
    End Function


    ''' <summary>
    ''' Loads the body into a RichEditDocumentServer, taking HTML first, then RTF, then plain text.
    ''' It puts a Von/An/CC/Betreff table in front and returns the result as HTML or as RTF.
    ''' </summary>
    Function GetMailBodyWithHeader(Mail As Limilabs.Mail.IMail, Optional AlsHTML As Boolean = False) As String
        Dim myRichServer As New RichEditDocumentServer
        If Mail.IsHtml Then
            myRichServer.HtmlText = Mail.GetBodyAsHtml(True)
        ElseIf Mail.IsRtf Then
            myRichServer.RtfText = Mail.Rtf
        Else
            myRichServer.Text = Mail.Text
        End If

        Dim newtext As String = ""

        Try
            'Header
            Dim EmpfaengerListe As New List(Of String)
            Dim EmpfaengerListeCC As New List(Of String)
            If Mail.To IsNot Nothing Then
                For Each Adress As MailAddress In Mail.To
                    ' Addresses render as "Name <addr>". The angle brackets are escaped so that
                    ' the inserted HTML shows them as text instead of reading them as tags.
                    Dim EmpfaengerInfo As String = Adress.Render(HeaderRenderMode.HidePrefix)
                    EmpfaengerInfo = EmpfaengerInfo.Replace("<", "&lt;")
                    EmpfaengerInfo = EmpfaengerInfo.Replace(">", "&gt;")
                    EmpfaengerListe.Add(EmpfaengerInfo)
                Next
            End If
            If Mail.Cc IsNot Nothing Then
                For Each Adress As MailAddress In Mail.Cc
                    Dim EmpfaengerInfo As String = Adress.Render(HeaderRenderMode.HidePrefix)
                    EmpfaengerInfo = EmpfaengerInfo.Replace("<", "&lt;")
                    EmpfaengerInfo = EmpfaengerInfo.Replace(">", "&gt;")
                    EmpfaengerListeCC.Add(EmpfaengerInfo)
                Next
            End If

            Dim betreff As String = ""
            If Mail.Subject IsNot Nothing Then betreff = Mail.Subject

            newtext = String.Format(vbCrLf & "<table>" & vbCrLf &
                "        <tr>" & vbCrLf &
                "            <td style=""width: 200px""><strong>Von:</strong></td>" & vbCrLf &
                "            <td>{0}</td>" & vbCrLf &
                "        </tr>" & vbCrLf &
                "        <tr>" & vbCrLf &
                "            <td style=""width: 200px""><strong>An:</strong></td>" & vbCrLf &
                "            <td>{1}</td>" & vbCrLf &
                "        </tr>" & vbCrLf &
                "        <tr>" & vbCrLf &
                "            <td style=""width: 200px""><strong>CC:</strong></td>" & vbCrLf &
                "            <td>{2}</td>" & vbCrLf &
                "        </tr>" & vbCrLf &
                vbTab & "<tr>" & vbCrLf &
                "            <td style=""width: 200px""><strong>Betreff:</strong></td>" & vbCrLf &
                "            <td>{3}</td>" & vbCrLf &
                "        </tr>" & vbCrLf &
                "    </table><br/><br/>" & vbCrLf, Mail.Sender.Render(HeaderRenderMode.HidePrefix).Replace("<", "&lt;").Replace(">", "&gt;"), String.Join(", ", EmpfaengerListe), String.Join(", ", EmpfaengerListeCC), betreff.Replace("<", "&lt;").Replace(">", "&gt;"))


        Catch ex As Exception

        End Try
        ' When building the header threw (for example with no Sender), newtext is still empty and
        ' the body is returned without a header table.
        myRichServer.Document.InsertHtmlText(myRichServer.Document.CreatePosition(0), newtext)
        If AlsHTML Then
            Return myRichServer.HtmlText
        Else
            Return myRichServer.RtfText
        End If

    End Function

    ''' <summary>
    ''' Saves the template through clTicketSpeichern and returns its integer result. PrüfeMail does
    ''' not use that result.
    ''' </summary>
    Public Function MailZuTicket(ByRef Ticket As clTemplateTicket) As Integer
        Dim ts As New clTicketSpeichern
        Return ts.TicketSpeichern(Ticket)
    End Function

End Class
