''' <summary>Ein Anhang eines Untertickets (Zeile in Ticket_Anhaenge).</summary>
Public Class clTemplateTicketsAnhang
    Public Property Bezeichnung As String
    Public Property Identifikation As String
    Public Property Data As Byte()
End Class
