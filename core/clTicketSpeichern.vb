Imports System.Data.SqlClient

''' <summary>Speichert ein clTemplateTicket mit seinen Untertickets, Texten und Anhängen.</summary>
Public Class clTicketSpeichern

    ''' <summary>
    ''' ticket.ID = 0: neues Ticket (nächste TicketNr, GUID aus 32 Hex-Ziffern); sonst wird das
    ''' Ticket ergänzt. Untertickets mit ID = 0 werden angelegt (Nr zählt je Ticket hoch), mit
    ''' Bearbeitern aus Mitarbeiter und Gruppen. Neue IDs werden in die Vorlagen zurückgeschrieben.
    ''' Gibt die Ticket-ID zurück.
    ''' </summary>
    Public Function TicketSpeichern(ticket As clTemplateTicket) As Integer
        If ticket.ID = 0 Then
            Dim TicketNr As Integer = SYRINEXConvert.ToInt(db.Ticket.SQLausführen("Select Max(TicketNr) from ticket").Rows(0)(0)) + 1
            ticket.ID = Einfügen("Insert Into ticket (TicketNr,GUID,Bezeichnung,Datum,AdresseID) VALUES (@p0,@p1,@p2,@p3,@p4)",
                                 TicketNr, Guid.NewGuid.ToString("N"), ticket.Bezeichnung, ticket.Datum, IDoderNull(ticket.AdresseID))
        End If

        For Each ut As clTemplateUnterticket In If(ticket.Unterticket, {})
            If ut.ID = 0 Then
                Dim Nr As Integer = SYRINEXConvert.ToInt(db.Ticket.SQLausführen("Select Max(Nr) from tickets where TICKETID=" & ticket.ID).Rows(0)(0)) + 1
                ut.ID = Einfügen("Insert Into tickets (TICKETID,Nr,Adresse,Email_empfaenger,Email_CC,Kontaktart) VALUES (@p0,@p1,@p2,@p3,@p4,@p5)",
                                 ticket.ID, Nr, IDoderNull(ut.Adresse), ut.EmailEmpfaenger, ut.EmailCC, CInt(ut.Kontaktart))
                For Each m As Integer In If(ut.Mitarbeiter, {})
                    Einfügen("Insert Into ticket_bearbeiter (Tickets,Mitarbeiter) VALUES (@p0,@p1)", ut.ID, m)
                Next
                For Each g As Integer In If(ut.Gruppen, {})
                    Einfügen("Insert Into ticket_bearbeiter (Tickets,Gruppe) VALUES (@p0,@p1)", ut.ID, g)
                Next
            End If

            ' Anhänge einer Mail verweisen auf die Mail des Textes (Mail_EntryID).
            Dim MailID As Integer = 0
            For Each t As clTemplateTicketText In If(ut.Texte, {})
                If t.MailID > 0 Then MailID = t.MailID
                Einfügen("Insert Into TicketTexte (TicketID,TicketsID,Datum,VonHeader,PlainText,RtfText,MailID) VALUES (@p0,@p1,@p2,@p3,@p4,@p5,@p6)",
                         ticket.ID, ut.ID, t.Datum, t.VonHeader, t.PlainText, t.RtfText, IDoderNull(t.MailID))
            Next
            For Each a As clTemplateTicketsAnhang In If(ut.Anhaenge, {})
                Einfügen("Insert Into Ticket_Anhaenge (Tickets_ID,Bezeichnung,Identifikation,Data,Mail_EntryID) VALUES (@p0,@p1,@p2,@p3,@p4)",
                         ut.ID, a.Bezeichnung, a.Identifikation, a.Data, IDoderNull(MailID))
            Next
        Next
        Return ticket.ID
    End Function

    ''' <summary>Ein Insert mit den Werten als @p0, @p1, ...; gibt die neue ID zurück.</summary>
    Private Function Einfügen(sql As String, ParamArray Werte() As Object) As Integer
        Dim Parameter = Werte.Select(Function(w, i) New SqlParameter With {.ParameterName = "@p" & i, .Value = If(w, DBNull.Value)}).ToArray
        Return SYRINEXConvert.ToInt(db.Ticket.SQLausführen(sql, Parameter).Rows(0)(0))
    End Function

    Private Function IDoderNull(ID As Integer) As Object
        If ID > 0 Then Return ID
        Return DBNull.Value
    End Function

End Class
