Imports System.Data.SqlClient
Imports DevExpress.XtraRichEdit

''' <summary>
''' Baut aus den Texten (TicketTexte) eines Untertickets den Verlauf als ein RTF-Dokument.
''' </summary>
Public Class cl_TicketTexteFunktionen

    ''' <summary>
    ''' Die Texte des Untertickets TicketsID als ein RTF.
    ''' NurErsterText: nur der erste (älteste) Text. Sonst KompletterVerlauf: alle Texte, der neueste
    ''' zuerst, je durch eine Leerzeile getrennt; ohne KompletterVerlauf nur der neueste Text.
    ''' MitHeader: über jedem Text eine Zeile "Datum VonHeader", mit GruppenNameHeader (wenn nicht
    ''' leer) anstelle von VonHeader. OhneEigeneEmails: Texte, deren MailID eine von hier gesendete
    ''' E-Mail ist (Emails.Gesendet = 1), fallen weg. Von jedem Text wird RtfText genommen, wenn
    ''' gesetzt, sonst PlainText. Ohne Texte ein leeres RTF-Dokument.
    ''' </summary>
    Public Function AllesNeuAufBauen(TicketsID As Integer, KompletterVerlauf As Boolean, MitHeader As Boolean, OhneEigeneEmails As Boolean, GruppenNameHeader As String, NurErsterText As Boolean) As String
        Try
            Dim sql As String = "Select tt.ID,tt.Datum,tt.VonHeader,tt.PlainText,tt.RtfText,tt.MailID from TicketTexte tt where tt.TicketsID=@TicketsID"
            If OhneEigeneEmails Then
                sql &= " and (tt.MailID is null or tt.MailID not in (Select e.ID from Emails e where e.Gesendet = 1))"
            End If
            If NurErsterText Or Not KompletterVerlauf Then
                ' Ein einzelner Text: der älteste (NurErsterText) bzw. der neueste.
                If NurErsterText Then
                    sql = sql.Replace("Select tt.ID", "Select Top 1 tt.ID") & " Order By tt.Datum,tt.ID"
                Else
                    sql = sql.Replace("Select tt.ID", "Select Top 1 tt.ID") & " Order By tt.Datum Desc,tt.ID Desc"
                End If
            Else
                sql &= " Order By tt.Datum Desc,tt.ID Desc"
            End If
            Dim dt As DataTable = db.Ticket.SQLausführen(sql, {New SqlParameter With {.ParameterName = "@TicketsID", .Value = TicketsID}})

            Dim server As New RichEditDocumentServer
            Dim erster As Boolean = True
            For Each r As DataRow In dt.Rows
                If Not erster Then server.Document.AppendText(vbCrLf)
                erster = False
                If MitHeader Then
                    Dim kopf As String = SYRINEXConvert.ToStr(r("VonHeader"))
                    If If(GruppenNameHeader, "") <> "" Then kopf = GruppenNameHeader
                    Dim datum As String = ""
                    If r("Datum") IsNot DBNull.Value Then datum = CDate(r("Datum")).ToString("dd.MM.yyyy HH:mm")
                    server.Document.AppendText((datum & " " & kopf).Trim & vbCrLf)
                End If
                Dim rtf As String = SYRINEXConvert.ToStr(r("RtfText"))
                If rtf.TrimStart.StartsWith("{\rtf") Then
                    server.Document.AppendRtfText(rtf)
                ElseIf rtf.Trim <> "" Then
                    ' Ein RtfText, der kein RTF ist, wird als Text genommen.
                    server.Document.AppendText(rtf)
                Else
                    server.Document.AppendText(SYRINEXConvert.ToStr(r("PlainText")))
                End If
                server.Document.AppendText(vbCrLf)
            Next
            Return server.RtfText
        Catch ex As Exception
            SYRINEXLog.Write(ex, Me)
            Throw
        End Try
    End Function

End Class
