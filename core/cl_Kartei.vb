''' <summary>
''' Kartei (Kontaktverlauf) einer Adresse. Hier nur die Kontaktarten, mit denen ein Unterticket
''' den Kunden erreicht; der Wert wird als Zahl in tickets.Kontaktart gespeichert.
''' </summary>
Public Class cl_Kartei

    Public Enum kontaktart
        Keine = 0
        EMailAusgang = 1
    End Enum

End Class
