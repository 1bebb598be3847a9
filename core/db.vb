''' <summary>
''' Die Datenbanken des Programms; das Hauptprogramm setzt sie beim Start, z. B.
''' db.Ticket = New clDatenbank("my", connstr). Fremd ist die Datenbank des Managers und bleibt
''' Nothing, wenn keine eingerichtet ist.
''' </summary>
Public Class db
    Public Shared Property Ticket As clDatenbank
    Public Shared Property Fremd As clDatenbank
End Class
