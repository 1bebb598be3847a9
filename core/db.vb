''' <summary>
''' Die Datenbanken des Programms. Das Hauptprogramm setzt sie beim Start, z. B.
''' db.Ticket = New clDatenbank("my", connstr). Fremd ist die Datenbank des Managers und bleibt
''' Nothing, wenn keine eingerichtet ist.
''' </summary>
Public NotInheritable Class db

    Private Sub New()
    End Sub

    ''' <summary>Die Ticket-Datenbank (Postfächer, E-Mails, Tickets, Adressen).</summary>
    Public Shared Property Ticket As clDatenbank

    ''' <summary>Die Datenbank des Managers (Adressen, Ansprechpartner, Dokumente) oder Nothing.</summary>
    Public Shared Property Fremd As clDatenbank

End Class
