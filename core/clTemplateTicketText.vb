Imports DevExpress.XtraRichEdit

''' <summary>Ein Text eines Untertickets (Zeile in TicketTexte). MailID = 0: stammt aus keiner Mail.</summary>
Public Class clTemplateTicketText
    Public Property Datum As Date
    Public Property VonHeader As String
    Public Property PlainText As String
    Public Property RtfText As String
    Public Property MailID As Integer

    ''' <summary>Setzt RtfText und PlainText aus HTML, über die Rich-Text-Engine.</summary>
    Public Sub SetHTMLText(html As String)
        Dim server As New RichEditDocumentServer
        server.HtmlText = html
        RtfText = server.RtfText
        PlainText = server.Text
    End Sub
End Class
