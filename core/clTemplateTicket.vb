''' <summary>
''' Ein Ticket zum Speichern mit clTicketSpeichern. ID = 0: neues Ticket; nach dem Speichern steht
''' hier die neue ID.
''' </summary>
Public Class clTemplateTicket
    Public Property ID As Integer
    Public Property Bezeichnung As String
    Public Property Datum As Date
    Public Property AdresseID As Integer
    Public Property Unterticket As clTemplateUnterticket()
End Class
