''' <summary>
''' Ein Unterticket (Zeile in tickets). ID = 0: wird neu angelegt, mit Bearbeitern aus Mitarbeiter
''' und Gruppen; ID &gt; 0: nur Texte und Anhänge werden ergänzt.
''' </summary>
Public Class clTemplateUnterticket
    Public Property ID As Integer
    Public Property Adresse As Integer
    Public Property EmailEmpfaenger As String
    Public Property EmailCC As String
    Public Property Kontaktart As cl_Kartei.kontaktart
    Public Property Mitarbeiter As Integer()
    Public Property Gruppen As Integer()
    Public Property Texte As clTemplateTicketText()
    Public Property Anhaenge As clTemplateTicketsAnhang()
End Class
