' Builds the content of an outgoing ticket mail from the ticket tables and a stored mail template:
' recipients, CC, subject, RTF body, sender and attachment paths. MailErstellen loads the work
' step row (table tickets) and its parent row (table ticket) into the class fields, chooses
' recipients, then runs the template subject and body through buildMailBody. buildMailBody swaps
' bracketed markers such as [Problem_Beschreibung] or [ZEITGESAMT] inside a DevExpress rich-edit
' document. MailErstellenFürMail sets NeueEmail and TicketTextID before delegating, and
' buildMailBody reads them, so they must be set before the body is built and they stay on the
' instance for later calls. The GetEMailAnswere overloads build a reply from a template without
' touching the ticket fields, and GetNewMail reuses them with an empty message.
Imports System.IO
Imports System.Windows.Forms
Imports TelviMex.Core
Imports DevExpress.XtraRichEdit.API.Native

Public Class clTicketzuMail

    Dim Betreff As String = ""
    ''' <summary>
    ''' Work step row loaded by MailErstellen; dt_ticket below holds its parent ticket row, and both
    ''' are read as Rows(0).
    ''' </summary>
    Dim dt_tickets As DataTable
    ''' <summary>
    ''' buildMailBody loads this only while it is Nothing, so once set it is reused as it is until
    ''' MailErstellen reloads it.
    ''' </summary>
    Dim dt_ticket As DataTable
    ''' <summary>
    ''' When True, buildMailBody leaves the [Mitarbeiter_Antwort] marker in the document instead of
    ''' filling it with the work step's Bemerkung.
    ''' </summary>
    Dim NeueEmail As Boolean = False
    ''' <summary>
    ''' A value above 0 makes buildMailBody fill [Problem_Beschreibung] from that TicketTexte row
    ''' instead of rebuilding the whole text.
    ''' </summary>
    Dim TicketTextID As Integer = 0
    ''' <summary>
    ''' Holds the rich-edit control of the most recent buildMailBody call.
    ''' </summary>
    Dim bmREC As DevExpress.XtraRichEdit.RichEditControl

    ''' <summary>
    ''' Stores the two flags for buildMailBody, then asks for recipients from the work step's own
    ''' fields and takes existing attachments without prompting (AnhängeImmer True).
    ''' </summary>
    Public Function MailErstellenFürMail(unterticket As Integer, MailVorlageID As Integer, TicketText As Integer, _NeueMail As Boolean) As cl_SYRINEXMail_Inhalt
        NeueEmail = _NeueMail
        TicketTextID = TicketText

        Return MailErstellen(unterticket, MailVorlageID, False, True, False)

    End Function


    ''' <summary>
    ''' Expects both the work step and its parent ticket to exist, because Rows(0) on an empty
    ''' result raises an exception before any mail data is built.
    ''' </summary>
    Public Function MailErstellen(unterticket As Integer, MailVorlageID As Integer, Optional AnBearbeiter As Boolean = False, Optional AnhängeImmer As Boolean = False, Optional AnhängeNie As Boolean = False) As cl_SYRINEXMail_Inhalt

        dt_tickets = db.Ticket.SQLausführen("Select * from tickets where ID=" & unterticket, False)
        dt_ticket = db.Ticket.SQLausführen(String.Format("Select * from ticket where ID={0}", dt_tickets.Rows(0).Item("TICKETID")), False)

        Dim res As New cl_SYRINEXMail_Inhalt

        If AnBearbeiter Then
            ' An alle Bearbeiter senden
            Dim dt_bearbeiter As DataTable = db.Ticket.SQLausführen("select mb.E_Mail from ticket_bearbeiter tb inner join mitarbeiter mb on tb.Mitarbeiter = mb.ID where Tickets = " & unterticket, False)
            For i As Integer = 0 To dt_bearbeiter.Rows.Count - 1
                ' Null addresses are skipped; any other value is kept only if it contains both "@"
                ' and ".".
                If IsDBNull(dt_bearbeiter.Rows(i).Item(0)) Then Continue For
                Dim m As String = dt_bearbeiter.Rows(i).Item(0).ToString
                If m.Contains("@") And m.Contains(".") Then
                    res.Empfaenger &= m & ";"
                End If
            Next
        Else

            ' Otherwise recipient and CC come from the work step; a null column leaves the result
            ' object's own value untouched.
            If Not IsDBNull(dt_tickets.Rows(0).Item("Email_empfaenger")) Then
                res.Empfaenger = dt_tickets.Rows(0).Item("Email_empfaenger")
            End If
            If Not IsDBNull(dt_tickets.Rows(0).Item("Email_CC")) Then
                res.CC = dt_tickets.Rows(0).Item("Email_CC")
            End If

        End If

        ' The template row must exist, since Rows(0) is read without checking the row count.
        Dim dt_vorlage As DataTable = db.Ticket.SQLausführen("Select * from Mail_Vorlagen where ID=" & MailVorlageID.ToString, False)

        Dim Vorlage As String = ""
        If Not IsDBNull(dt_vorlage.Rows(0).Item("Inhalt")) Then
            Vorlage = dt_vorlage.Rows(0).Item("Inhalt").ToString
        End If

        ' Default subject, e.g. TicketNr 1234, Nr 2 and Bezeichnung "Drucker" give
        ' "[TicketNr.1234-2] Drucker".
        Dim MailBetreff As String = String.Format("[TicketNr.{0}-{1}] {2}", dt_ticket.Rows(0).Item("TicketNr"), dt_tickets.Rows(0).Item("Nr"), dt_ticket.Rows(0).Item("Bezeichnung"))
        ' A template subject replaces the default completely and goes through buildMailBody with
        ' as_txt True, so its markers are filled and plain text comes back.
        If SYRINEXConvert.ToStr(dt_vorlage.Rows(0).Item("Betreff")) <> "" Then
            MailBetreff = dt_vorlage.Rows(0).Item("Betreff").ToString
            MailBetreff = buildMailBody(unterticket, MailBetreff, True)
        End If

        res.Bezeichnung = MailBetreff

        ' The sender stays empty unless the template has a non-null, non-empty Absender.
        Dim absender As String = ""
        If Not IsDBNull(dt_vorlage.Rows(0).Item("Absender")) Then
            If dt_vorlage.Rows(0).Item("Absender").ToString <> "" Then
                absender = dt_vorlage.Rows(0).Item("Absender").ToString
            End If
        End If

        ' The body is built with as_txt False, so the template is read as RTF and RTF is returned.
        Dim Body As String = buildMailBody(unterticket, Vorlage)

        res.RTFInhalt = Body

        ' Only file attachments of this work step that did not come from a mail are offered;
        ' Identifikation holds the file path.
        Dim dt_Anhaenge As DataTable = db.Ticket.SQLausführen("Select * from Ticket_Anhaenge where Tickets_ID=" & unterticket & " and Mail_EntryID is null and Bezeichnung ='Datei'", False)

        Dim lst As New List(Of String)
        Dim lstNA As New List(Of String)
        ' AnhängeNie suppresses all attachments, AnhängeImmer takes them without asking, and
        ' otherwise a Yes/No box decides; with no matching rows nothing is asked.
        If dt_Anhaenge.Rows.Count > 0 And AnhängeNie = False Then
            If AnhängeImmer Then
                For i As Integer = 0 To dt_Anhaenge.Rows.Count - 1
                    Dim pfad As String = dt_Anhaenge.Rows(i).Item("Identifikation")
                    If System.IO.File.Exists(pfad) Then
                        lst.Add(dt_Anhaenge.Rows(i).Item("Identifikation"))
                    Else
                        ' Paths whose file no longer exists go to a separate list so the caller
                        ' can report them instead of attaching them.
                        lstNA.Add(pfad)
                    End If
                Next
            Else
                If DevExpress.XtraEditors.XtraMessageBox.Show("Sollen die Anhänge aus dem Ticket übernommen werden?", "Anhänge übernehmen", MessageBoxButtons.YesNo) = DialogResult.Yes Then
                    For i As Integer = 0 To dt_Anhaenge.Rows.Count - 1
                        Dim pfad As String = dt_Anhaenge.Rows(i).Item("Identifikation")
                        If System.IO.File.Exists(pfad) Then
                            lst.Add(dt_Anhaenge.Rows(i).Item("Identifikation"))
                        Else
                            lstNA.Add(pfad)
                        End If
                    Next
                End If
            End If
        End If
        ' Both arrays are empty when nothing was taken, never Nothing.
        res.Anhaenge = lst.ToArray
        res.AnhaengeNichtVerfuegbar = lstNA.ToArray
        res.absender = absender

        Return res
    End Function

    ''' <summary>
    ''' Fills markers in a template for one work step and returns RTF, or plain text when as_txt is
    ''' True; returns "" if the work step does not exist. Block markers are inserted first and field
    ''' markers replaced afterwards, so field markers inside inserted text are filled too.
    ''' </summary>
    Public Function buildMailBody(unterticket As Integer, vorlage_rtf As String, Optional as_txt As Boolean = False) As String

        ' Receives the work step's Bemerkung as RTF; it is the text put at [Mitarbeiter_Antwort].
        Dim bm As New DevExpress.XtraRichEdit.RichEditControl
        Dim dt_unterticket As DataTable = db.Ticket.SQLausführen("Select * from tickets where ID=" & unterticket, False)

        If dt_unterticket.Rows.Count = 0 Then Return ""

        If dt_ticket Is Nothing Then dt_ticket = db.Ticket.SQLausführen(String.Format("Select * from ticket where ID={0}", dt_unterticket.Rows(0).Item("TICKETID")), False)

        If Not IsDBNull(dt_unterticket.Rows(0).Item("Bemerkung")) Then
            bm.RtfText = dt_unterticket.Rows(0).Item("Bemerkung").ToString
        End If

        Dim RecV As New DevExpress.XtraRichEdit.RichEditControl
        ' With as_txt False the template is always parsed as RTF; with as_txt True it is parsed as
        ' RTF only when it starts with "{\rtf1", otherwise loaded as plain text.
        If as_txt = False Or vorlage_rtf.StartsWith("{\rtf1") Then
            RecV.RtfText = vorlage_rtf
        Else
            RecV.Text = vorlage_rtf
        End If

        Dim doc As Document = RecV.Document

        ' Only the first occurrence of a block marker is filled: the range is deleted and new
        ' content inserted at its saved start, and further occurrences stay as literal text.
        Dim orte() As DevExpress.XtraRichEdit.API.Native.DocumentRange = doc.FindAll("[Problem_Beschreibung]", SearchOptions.None)
        If orte.Length > 0 Then
            doc.Delete(orte(0))
            ' RtfText is preferred over PlainText, and the string is inserted as RTF only if it
            ' contains "rtf"; if the TicketTexte row is missing the marker is just removed.
            If TicketTextID > 0 Then
                Dim dt_ttext As DataTable = db.Ticket.SQLausführen(String.Format("Select * from TicketTexte where ID={0}", TicketTextID), False)
                If dt_ttext.Rows.Count > 0 Then
                    Dim rtf As String = ""
                    If dt_ttext.Rows(0).Item("RtfText") IsNot DBNull.Value Then
                        rtf = dt_ttext.Rows(0).Item("RtfText").ToString
                    ElseIf dt_ttext.Rows(0).Item("PlainText") IsNot DBNull.Value Then
                        rtf = dt_ttext.Rows(0).Item("PlainText").ToString
                    End If
                    If rtf.Contains("rtf") Then
                        doc.InsertRtfText(orte(0).Start, rtf)
                    Else
                        doc.InsertText(orte(0).Start, rtf)
                    End If
                End If
            Else
                ' Without a chosen text, the complete text is rebuilt by AllesNeuAufBauen for this
                ' work step and inserted as RTF.
                Dim TexteFunktionen As New cl_TicketTexteFunktionen
                Dim AktRTF As String = TexteFunktionen.AllesNeuAufBauen(unterticket, False, False, False, "", True)
                doc.InsertRtfText(orte(0).Start, AktRTF)
            End If
        End If

        ' For a new mail the marker is left for GetEMailAnswere-style handling; otherwise the
        ' Bemerkung RTF takes its place.
        If Not NeueEmail Then
            orte = doc.FindAll("[Mitarbeiter_Antwort]", SearchOptions.None)
            If orte.Length > 0 Then
                doc.Delete(orte(0))
                doc.InsertRtfText(orte(0).Start, bm.RtfText)
            End If
        End If

        '' NEU: Markierkennzeichen:
        If doc.FindAll("[KompletterVerlauf]", SearchOptions.None).Length > 0 Or doc.FindAll("[KompletterVerlaufMitHeader]", SearchOptions.None).Length > 0 _
          Or doc.FindAll("[KompletterVerlauf_OhneEigeneEmails]", SearchOptions.None).Length > 0 Or doc.FindAll("[KompletterVerlaufMitHeader_OhneEigeneEmails]", SearchOptions.None).Length > 0 _
            Or doc.FindAll("[KVMGruppenHeader_OhneEigeneEmails]", SearchOptions.None).Length > 0 Then

            ' Only one history marker is handled per call, tried in this order:
            ' [KompletterVerlauf], ...MitHeader, ..._OhneEigeneEmails,
            ' ...MitHeader_OhneEigeneEmails, [KVMGruppenHeader_OhneEigeneEmails].
            Dim MitHeader As Boolean = False
            Dim OhneExterne As Boolean = False
            Dim GruppenNameHeader As String = ""
            orte = doc.FindAll("[KompletterVerlauf]", SearchOptions.None)
            If orte.Length = 0 Then
                orte = doc.FindAll("[KompletterVerlaufMitHeader]", SearchOptions.None)
                ' E.g. a template holding only [KompletterVerlaufMitHeader] leaves MitHeader True
                ' and OhneExterne False.
                MitHeader = orte.Length > 0
            End If
            If orte.Length = 0 Then
                orte = doc.FindAll("[KompletterVerlauf_OhneEigeneEmails]", SearchOptions.None)
                If orte.Length > 0 Then
                    OhneExterne = True
                Else
                    orte = doc.FindAll("[KompletterVerlaufMitHeader_OhneEigeneEmails]", SearchOptions.None)
                    If orte.Length > 0 Then
                        MitHeader = True
                        OhneExterne = True
                    Else
                        orte = doc.FindAll("[KVMGruppenHeader_OhneEigeneEmails]", SearchOptions.None)
                        If orte.Length > 0 Then
                            MitHeader = True
                            OhneExterne = True
                            ' For the group variant the header name is the first group found among
                            ' the work step's assignments, or "" if there is none.
                            Dim dtGruppe As DataTable = db.Ticket.SQLausführen("select g.Bezeichnung from ticket_bearbeiter tb Inner join gruppen g on tb.Gruppe = g.ID where tb.Gruppe is not null and tb.Tickets=" & unterticket.ToString, False)
                            If dtGruppe.Rows.Count > 0 Then
                                GruppenNameHeader = SYRINEXConvert.ToStr(dtGruppe.Rows(0).Item("Bezeichnung"))
                            End If
                        End If
                    End If
                End If

            End If
            If orte.Length > 0 Then
                doc.Delete(orte(0))
                ' With unterticket 0 or below the marker is removed and nothing is inserted.
                If unterticket > 0 Then
                    Dim TexteFunktionen As New cl_TicketTexteFunktionen
                    Dim AktRTF As String = TexteFunktionen.AllesNeuAufBauen(unterticket, True, MitHeader, OhneExterne, GruppenNameHeader, False)
                    doc.InsertRtfText(orte(0).Start, AktRTF)
                End If
            End If
        End If


        '[KompletterTicketVerlauf]
        If doc.FindAll("[KompletterTicketVerlauf]", SearchOptions.None).Length > 0 Or doc.FindAll("[KompletterTicketVerlaufMitHeader]", SearchOptions.None).Length > 0 Then

            ' Ticket-wide history: every work step of the parent ticket, highest ID first, is
            ' rebuilt and appended with a line break into a scratch control, whose RTF is then
            ' inserted in one piece.
            Dim MitHeader As Boolean = False

            orte = doc.FindAll("[KompletterTicketVerlauf]", SearchOptions.None)
            If orte.Length = 0 Then
                orte = doc.FindAll("[KompletterTicketVerlaufMitHeader]", SearchOptions.None)
                ' MitHeader is set here even before knowing whether this marker exists; the Length
                ' check below keeps that from having any effect when neither is found.
                MitHeader = True
            End If
            If orte.Length > 0 Then
                Dim dt_ttext As DataTable = db.Ticket.SQLausführen(String.Format("Select ID from Tickets where TicketID= {0} Order By ID Desc", dt_unterticket.Rows(0).Item("TicketID")), False)
                Dim dtTtext As New DevExpress.XtraRichEdit.RichEditControl
                For Each r As DataRow In dt_ttext.Rows

                    Dim TexteFunktionen As New cl_TicketTexteFunktionen
                    Dim AktRTF As String = TexteFunktionen.AllesNeuAufBauen(CInt(r("ID")), True, MitHeader, False, "", False)

                    dtTtext.Document.AppendRtfText(AktRTF)
                    dtTtext.Document.AppendText(Environment.NewLine)
                Next

                doc.Delete(orte(0))
                doc.InsertRtfText(orte(0).Start, dtTtext.RtfText)
            End If
        End If


        ' ticketnr, unternr, ticketbetreff, unterbetreff,
        Dim Mitarbeiter As String = ""
        ' Builds "Vorname Name"; when only Name is set the result starts with a space, and the
        ' employee row must exist because Rows(0) is read unchecked.
        If Not dt_unterticket.Rows(0).Item("Bearbeiter") Is DBNull.Value And dt_unterticket.Rows(0).Item("Bearbeiter").ToString <> "" Then
            Dim MAdt As DataTable = db.Ticket.SQLausführen("Select Vorname,Name from mitarbeiter where ID=" & dt_unterticket.Rows(0).Item("Bearbeiter").ToString, False)
            If MAdt.Rows(0).Item(0) IsNot DBNull.Value Then Mitarbeiter = MAdt.Rows(0).Item(0).ToString
            If MAdt.Rows(0).Item(1) IsNot DBNull.Value Then Mitarbeiter &= " " & MAdt.Rows(0).Item(1).ToString
        End If

        ' Replaced even with "", so the marker disappears when no Bearbeiter is set.
        doc.ReplaceAll("[Mitarbeiter_Name]", Mitarbeiter, SearchOptions.None)

        ' Each field replacement has its own Try, so a missing column or parent row skips only
        ' that marker and leaves it in the text.
        Try
            doc.ReplaceAll("[TICKETID]", dt_ticket.Rows(0).Item("ID").ToString, SearchOptions.None)
        Catch ex As Exception

        End Try
        Try
            doc.ReplaceAll("[Ticketnummer]", dt_ticket.Rows(0).Item("TicketNr").ToString, SearchOptions.None)
        Catch ex As Exception

        End Try

        Try
            doc.ReplaceAll("[TICKETBETREFF]", dt_ticket.Rows(0).Item("Bezeichnung").ToString, SearchOptions.None)
        Catch ex As Exception

        End Try
        Try
            doc.ReplaceAll("[SUBTICKETNR]", dt_unterticket.Rows(0).Item("Nr").ToString, SearchOptions.None)
        Catch ex As Exception

        End Try
        Try
            ' Filled with the same Nr value as [SUBTICKETNR].
            doc.ReplaceAll("[Arbeitsschritt_Nr]", dt_unterticket.Rows(0).Item("Nr").ToString, SearchOptions.None)
        Catch ex As Exception

        End Try
        Try
            ' A null Bezeichnung is overwritten with "" in this local row before the replacement.
            If dt_unterticket.Rows(0).Item("Bezeichnung") Is DBNull.Value Then dt_unterticket.Rows(0).Item("Bezeichnung") = ""
            doc.ReplaceAll("[Arbeitsschritt_Bezeichnung]", dt_unterticket.Rows(0).Item("Bezeichnung").ToString, SearchOptions.None)
        Catch ex As Exception

        End Try
        orte = doc.FindAll("[ZEITSUBTICKET]", SearchOptions.None)
        If orte.Length > 0 Then
            ' TimeSpan text is "hh:mm:ss"; cutting at the last colon drops the seconds, e.g.
            ' 02:35:10 becomes "02:35", while [ZEITGESAMT] keeps them.
            Dim tspZeitGesamt As TimeSpan = get_gesamtzeit(dt_unterticket.Rows(0).Item("ID").ToString, "tickets")
            Dim ZeitGesamt As String = tspZeitGesamt.ToString
            If ZeitGesamt.LastIndexOf(":") > 0 Then ZeitGesamt = ZeitGesamt.Remove(ZeitGesamt.LastIndexOf(":"))
            Try
                doc.ReplaceAll("[ZEITSUBTICKET]", ZeitGesamt, SearchOptions.None)
            Catch ex As Exception

            End Try
        End If

        orte = doc.FindAll("[ZEITGESAMT]", SearchOptions.None)
        If orte.Length > 0 Then
            Dim tspZeitGesamt As TimeSpan = get_gesamtzeit(dt_ticket.Rows(0).Item("ID").ToString, "ticket")
            Try
                doc.ReplaceAll("[ZEITGESAMT]", tspZeitGesamt.ToString, SearchOptions.None)
            Catch ex As Exception

            End Try
        End If

        orte = doc.FindAll("[ZEITLISTE]", SearchOptions.None)
        If orte.Length > 0 Then
            ' One line per time entry of the parent ticket in Datum_von order: date, start time,
            ' end time and the stored Dauer.
            Dim dt_Zeiten As DataTable = db.Ticket.SQLausführen("select * from ticket_zeiten where Ticket_ID = " & dt_ticket.Rows(0).Item("ID").ToString & " order by Datum_von", False)
            Dim Zeitliste As String = ""
            For i As Integer = 0 To dt_Zeiten.Rows.Count - 1
                Dim vonD As Date = dt_Zeiten.Rows(i).Item("Datum_von")
                Dim bisD As Date = dt_Zeiten.Rows(i).Item("Datum_bis")
                Zeitliste &= vonD.ToShortDateString & " " & vonD.ToShortTimeString & " - " & bisD.ToShortTimeString & " " & dt_Zeiten.Rows(i).Item("Dauer").ToString & vbNewLine
            Next
            Try
                doc.ReplaceAll("[ZEITLISTE]", Zeitliste, SearchOptions.None)
            Catch ex As Exception

            End Try
        End If

        orte = doc.FindAll("[TicketStartDatum]", SearchOptions.None)
        If orte.Length > 0 Then
            ' The earliest Datum_von of the parent ticket gives the start date; with no time rows
            ' the marker becomes "".
            Dim dt_Zeiten As DataTable = db.Ticket.SQLausführen("select * from ticket_zeiten where Ticket_ID = " & dt_ticket.Rows(0).Item("ID").ToString & " order by Datum_von", False)
            Dim TsD As String = ""
            If dt_Zeiten.Rows.Count > 0 Then
                Dim vonD As Date = dt_Zeiten.Rows(0).Item("Datum_von")
                TsD = vonD.ToShortDateString
            End If
            Try
                doc.ReplaceAll("[TicketStartDatum]", TsD, SearchOptions.None)
            Catch ex As Exception

            End Try
        End If

        orte = doc.FindAll("[FORTSCHRITT]", SearchOptions.None)
        If orte.Length > 0 Then
            Try
                ' [FORTSCHRITT] gets the work step's raw Status value, whereas [STATUS] below
                ' shows the Ticket_Status name of the parent's Status_ID.
                doc.ReplaceAll("[FORTSCHRITT]", dt_unterticket.Rows(0).Item("Status").ToString, SearchOptions.None)
            Catch ex As Exception

            End Try
        End If

        orte = doc.FindAll("[STATUS]", SearchOptions.None)
        If orte.Length > 0 Then
            Try
                ' A null Status_ID or an unknown status leaves the [STATUS] marker in the text.
                If Not IsDBNull(dt_ticket.Rows(0).Item("Status_ID")) Then
                    Dim Status_ID As Integer = dt_ticket.Rows(0).Item("Status_ID")
                    Dim Status_T As DataTable = db.Ticket.SQLausführen("Select Bezeichnung from Ticket_Status where ID =" & Status_ID, False)
                    If Status_T.Rows.Count > 0 Then
                        doc.ReplaceAll("[STATUS]", Status_T.Rows(0).Item(0).ToString, SearchOptions.None)
                    End If
                End If
            Catch ex As Exception

            End Try
        End If


        orte = doc.FindAll("[TERMIN]", SearchOptions.None)
        If orte.Length > 0 Then
            Try
                doc.ReplaceAll("[TERMIN]", dt_unterticket.Rows(0).Item("Erinnerung").ToString, SearchOptions.None)
            Catch ex As Exception

            End Try
        End If

        Dim tguid As String
        orte = doc.FindAll("[TicketGUID]", SearchOptions.None)
        If orte.Length > 0 Then
            ' The marker becomes "TicketGUID:" followed by the parent ticket's GUID text.
            tguid = SYRINEXConvert.ToStr(dt_ticket.Rows(0).Item("GUID"))
            tguid = "TicketGUID:" & tguid
            doc.ReplaceAll("[TicketGUID]", tguid, SearchOptions.None)
        End If

        ' The contact is queried only when some "[AP_" marker exists; the left outer join returns
        ' a row for an existing work step even without a contact, with null columns then.
        orte = doc.FindAll("[AP_", SearchOptions.None)
        If orte.Length > 0 Then
            Dim dt_ap As DataTable = db.Ticket.SQLausführen("Select ap.* from tickets ts left outer Join Ansprechpartner ap on ts.ansprechpartner = ap.ID Where ts.ID=" & unterticket.ToString, False)

            orte = doc.FindAll("[AP_Anrede]", SearchOptions.None)
            If orte.Length > 0 Then
                doc.ReplaceAll("[AP_Anrede]", SYRINEXConvert.ToStr(dt_ap.Rows(0).Item("Anrede")), SearchOptions.None)
            End If

            orte = doc.FindAll("[AP_Vorname]", SearchOptions.None)
            If orte.Length > 0 Then
                doc.ReplaceAll("[AP_Vorname]", SYRINEXConvert.ToStr(dt_ap.Rows(0).Item("Vorname")), SearchOptions.None)
            End If

            orte = doc.FindAll("[AP_Name]", SearchOptions.None)
            If orte.Length > 0 Then
                doc.ReplaceAll("[AP_Name]", SYRINEXConvert.ToStr(dt_ap.Rows(0).Item("Name")), SearchOptions.None)
            End If

            orte = doc.FindAll("[AP_Abteilung]", SearchOptions.None)
            If orte.Length > 0 Then
                doc.ReplaceAll("[AP_Abteilung]", SYRINEXConvert.ToStr(dt_ap.Rows(0).Item("Abteilung")), SearchOptions.None)
            End If
        End If


        ' Keeps this call's control on the instance.
        Me.bmREC = RecV

        If Not as_txt Then Return RecV.RtfText Else Return RecV.Text

    End Function

    ''' <summary>
    ''' Sums the Dauer values of all time entries, by Ticket_ID when art is "ticket" and by
    ''' Tickets_ID for any other value; Dauer is read as "h:m:s" text with anything after a "."
    ''' removed.
    ''' </summary>
    Private Function get_gesamtzeit(id As String, art As String) As TimeSpan
        Try
            Dim dt_Zeiten As DataTable
            If art = "ticket" Then
                dt_Zeiten = db.Ticket.SQLausführen("select Dauer from ticket_zeiten where Ticket_ID = " & id, False)
            Else
                dt_Zeiten = db.Ticket.SQLausführen("select Dauer from ticket_zeiten where Tickets_ID = " & id, False)
            End If

            Dim tspZeitGesamt As New TimeSpan
            For i As Integer = 0 To dt_Zeiten.Rows.Count - 1

                If Not IsDBNull(dt_Zeiten.Rows(i).Item(0)) Then

                    Dim t As String = dt_Zeiten.Rows(i).Item(0).ToString
                    If t.Contains(".") Then
                        t = t.Split(".")(0)
                    End If
                    Dim teile() As String = t.Split(":")
                    ' E.g. "01:30:00" plus "00:45:00.500" (trimmed to "00:45:00") sum to 02:15:00;
                    ' hours above 23 are accepted by this constructor.
                    Dim tspZeitAdd As New TimeSpan(CInt(teile(0)), CInt(teile(1)), CInt(teile(2)))

                    tspZeitGesamt = tspZeitGesamt.Add(tspZeitAdd)
                End If


            Next

            Return tspZeitGesamt
        Catch ex As Exception
            ' Any query or parse error makes the whole sum zero rather than a partial total.
            Return New TimeSpan
        End Try
    End Function

    ''' <summary>
    ''' Passes an empty message, so [Problem_Beschreibung] gets empty content; the template row must
    ''' exist.
    ''' </summary>
    Public Function GetNewMail(TemplateID As Integer, MitarbeiterName As String) As String
        Dim MV As DataTable = db.Ticket.SQLausführen("Select * from Mail_Vorlagen where ID=" & TemplateID.ToString, False)
        Dim Template As String = ""
        If Not IsDBNull(MV.Rows(0).Item("Inhalt")) Then
            Template = MV.Rows(0).Item("Inhalt").ToString
        End If

        Return GetEMailAnswere(Template, "", MitarbeiterName)

    End Function

    ''' <summary>
    ''' Loads the template text by ID and hands it to the string overload.
    ''' </summary>
    Public Function GetEMailAnswere(TemplateID As Integer, rtfNachricht As String, MitarbeiterName As String) As String
        Dim MV As DataTable = db.Ticket.SQLausführen("Select * from Mail_Vorlagen where ID=" & TemplateID.ToString, False)
        Dim Template As String = ""
        If Not IsDBNull(MV.Rows(0).Item("Inhalt")) Then
            Template = MV.Rows(0).Item("Inhalt").ToString
        End If

        Return GetEMailAnswere(Template, rtfNachricht, MitarbeiterName)

    End Function

    ''' <summary>
    ''' Builds a reply from a template: the original message goes at [Problem_Beschreibung], the
    ''' employee name at [Mitarbeiter_Name], and [Mitarbeiter_Antwort] is removed; on any error the
    ''' exception message is returned in place of the RTF.
    ''' </summary>
    Public Function GetEMailAnswere(Template As String, rtfNachricht As String, MitarbeiterName As String) As String
        Try

            Dim recN As New DevExpress.XtraRichEdit.RichEditControl

            If Template = "" Then
                ' An empty template gets a default plain-text layout holding both markers.
                Template = "[Mitarbeiter_Antwort]" & vbNewLine & vbNewLine & "Ursprüngliche Nachricht:" & vbNewLine & "[Problem_Beschreibung]"
                recN.Text = Template
            Else
                recN.RtfText = Template
            End If

            Dim docN As Document = recN.Document
            Dim orte() As DevExpress.XtraRichEdit.API.Native.DocumentRange = docN.FindAll("[Problem_Beschreibung]", SearchOptions.None)
            If orte.Length > 0 Then
                docN.Delete(orte(0))
                docN.InsertRtfText(orte(0).Start, rtfNachricht)
            End If
            ' Unlike the block markers, every occurrence of the name marker is replaced.
            recN.Document.ReplaceAll("[Mitarbeiter_Name]", MitarbeiterName, SearchOptions.None)

            orte = docN.FindAll("[Mitarbeiter_Antwort]", SearchOptions.None)
            If orte.Length > 0 Then
                docN.Delete(orte(0))
                ' The caret is moved to where the reply marker was, but only the RTF text is
                ' returned.
                docN.CaretPosition = orte(0).Start
            End If

            Return docN.RtfText
        Catch ex As Exception
            Return ex.Message
        End Try

    End Function

End Class
