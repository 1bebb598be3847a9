''' <summary>
''' Ein Anhang eines Untertickets (Zeile in Ticket_Anhaenge). ID wird beim Speichern gesetzt.
''' </summary>
Public Class clTemplateTicketsAnhang
    Public Property ID As Integer
    Public Property Bezeichnung As String
    Public Property Identifikation As String
    Public Property Data As Byte()
End Class
