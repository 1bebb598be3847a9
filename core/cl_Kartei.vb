''' <summary>Kartei (Kontaktverlauf): die Kontaktart eines Untertickets, als Zahl in tickets.Kontaktart.</summary>
Public Class cl_Kartei

    Public Enum kontaktart
        EMailAusgang = 1
    End Enum

End Class
