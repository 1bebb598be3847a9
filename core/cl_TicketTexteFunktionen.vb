Imports DevExpress.XtraRichEdit

''' <summary>Baut aus den Texten (TicketTexte) eines Untertickets den Verlauf als ein RTF.</summary>
Public Class cl_TicketTexteFunktionen

    ''' <summary>
    ''' KompletterVerlauf: alle Texte, der neueste zuerst; sonst der älteste zuerst, und mit
    ''' NurErsterText nur dieser. MitHeader: über jedem Text eine Zeile "Datum VonHeader" (der
    ''' GruppenNameHeader, wenn gesetzt, an Stelle von VonHeader). OhneEigeneEmails: Texte zu von
    ''' hier gesendeten E-Mails (Emails.Gesendet = 1) fallen weg. RtfText, wenn gesetzt, sonst PlainText.
    ''' </summary>
    Public Function AllesNeuAufBauen(TicketsID As Integer, KompletterVerlauf As Boolean, MitHeader As Boolean, OhneEigeneEmails As Boolean, GruppenNameHeader As String, NurErsterText As Boolean) As String
        Dim sql As String = "Select " & If(NurErsterText, "Top 1 ", "") & "Datum, VonHeader, PlainText, RtfText from TicketTexte where TicketsID=" & TicketsID
        If OhneEigeneEmails Then sql &= " and (MailID is null or MailID not in (Select ID from Emails where Gesendet = 1))"
        sql &= If(KompletterVerlauf, " Order By Datum Desc, ID Desc", " Order By Datum, ID")

        Dim server As New RichEditDocumentServer
        For Each r As DataRow In db.Ticket.SQLausführen(sql).Rows
            If MitHeader Then server.Document.AppendText(String.Format("{0} {1}", r("Datum"), If(GruppenNameHeader <> "", GruppenNameHeader, r("VonHeader"))) & vbCrLf)
            If SYRINEXConvert.ToStr(r("RtfText")) <> "" Then
                server.Document.AppendRtfText(r("RtfText"))
            Else
                server.Document.AppendText(SYRINEXConvert.ToStr(r("PlainText")))
            End If
            server.Document.AppendText(vbCrLf)
        Next
        Return server.RtfText
    End Function

End Class
