Imports System.Data.SqlClient

''' <summary>
''' Speichert ein clTemplateTicket: legt Ticket und Untertickets mit ID = 0 an und ergänzt Texte und
''' Anhänge. Alle Werte gehen als Parameter hinein, daher läuft es auf beiden Datenbankarten.
''' </summary>
Public Class clTicketSpeichern

    ''' <summary>
    ''' ticket.ID = 0: neues Ticket (TicketNr = höchste + 1, neue GUID ohne Bindestriche);
    ''' ticket.ID &gt; 0: das bestehende Ticket wird ergänzt. Neue IDs werden in die Vorlagen
    ''' zurückgeschrieben (Ticket, Untertickets, Texte, Anhänge). Gibt die Ticket-ID zurück.
    ''' </summary>
    Public Function TicketSpeichern(ticket As clTemplateTicket) As Integer
        If ticket Is Nothing Then Throw New ArgumentNullException(NameOf(ticket))
        Try
            If ticket.ID = 0 Then
                Dim TicketNr As Integer = SYRINEXConvert.ToInt(db.Ticket.SQLausführen("Select Max(TicketNr) from ticket").Rows(0)(0)) + 1
                Dim dt As DataTable = db.Ticket.SQLausführen("Insert Into ticket (TicketNr,GUID,Bezeichnung,Datum,AdresseID) VALUES (@TicketNr,@GUID,@Bezeichnung,@Datum,@AdresseID)",
                    {Para("@TicketNr", TicketNr),
                     Para("@GUID", Guid.NewGuid.ToString("N")),
                     Para("@Bezeichnung", ticket.Bezeichnung),
                     Para("@Datum", DatumOderJetzt(ticket.Datum)),
                     Para("@AdresseID", IDoderNull(ticket.AdresseID))})
                ticket.ID = SYRINEXConvert.ToInt(dt.Rows(0)(0))
            End If

            If ticket.Unterticket IsNot Nothing Then
                For Each ut As clTemplateUnterticket In ticket.Unterticket
                    If ut Is Nothing Then Continue For
                    UnterticketSpeichern(ticket.ID, ut)
                Next
            End If
            Return ticket.ID
        Catch ex As Exception
            SYRINEXLog.Write(ex, Me)
            Throw
        End Try
    End Function

    Private Sub UnterticketSpeichern(TicketID As Integer, ut As clTemplateUnterticket)
        If ut.ID = 0 Then
            ' Nr zählt je Ticket hoch: 1, 2, 3 ...
            Dim Nr As Integer = SYRINEXConvert.ToInt(db.Ticket.SQLausführen("Select Max(Nr) from tickets where TICKETID=@TicketID",
                {Para("@TicketID", TicketID)}).Rows(0)(0)) + 1
            Dim dt As DataTable = db.Ticket.SQLausführen("Insert Into tickets (TICKETID,Nr,Adresse,Email_empfaenger,Email_CC,Kontaktart) VALUES (@TicketID,@Nr,@Adresse,@Email_empfaenger,@Email_CC,@Kontaktart)",
                {Para("@TicketID", TicketID),
                 Para("@Nr", Nr),
                 Para("@Adresse", IDoderNull(ut.Adresse)),
                 Para("@Email_empfaenger", ut.EmailEmpfaenger),
                 Para("@Email_CC", ut.EmailCC),
                 Para("@Kontaktart", CInt(ut.Kontaktart))})
            ut.ID = SYRINEXConvert.ToInt(dt.Rows(0)(0))

            If ut.Mitarbeiter IsNot Nothing Then
                For Each m As Integer In ut.Mitarbeiter.Distinct
                    If m <= 0 Then Continue For
                    db.Ticket.SQLausführen("Insert Into ticket_bearbeiter (Tickets,Mitarbeiter) VALUES (@Tickets,@Mitarbeiter)",
                        {Para("@Tickets", ut.ID), Para("@Mitarbeiter", m)})
                Next
            End If
            If ut.Gruppen IsNot Nothing Then
                For Each g As Integer In ut.Gruppen.Distinct
                    If g <= 0 Then Continue For
                    db.Ticket.SQLausführen("Insert Into ticket_bearbeiter (Tickets,Gruppe) VALUES (@Tickets,@Gruppe)",
                        {Para("@Tickets", ut.ID), Para("@Gruppe", g)})
                Next
            End If
        End If

        ' Die Mail, aus der die Anhänge stammen: der erste Text dieses Untertickets mit MailID.
        Dim MailID As Integer = 0
        If ut.Texte IsNot Nothing Then
            For Each t As clTemplateTicketText In ut.Texte
                If t Is Nothing Then Continue For
                If MailID = 0 AndAlso t.MailID > 0 Then MailID = t.MailID
                Dim dt As DataTable = db.Ticket.SQLausführen("Insert Into TicketTexte (TicketID,TicketsID,Datum,VonHeader,PlainText,RtfText,MailID) VALUES (@TicketID,@TicketsID,@Datum,@VonHeader,@PlainText,@RtfText,@MailID)",
                    {Para("@TicketID", TicketID),
                     Para("@TicketsID", ut.ID),
                     Para("@Datum", DatumOderJetzt(t.Datum)),
                     Para("@VonHeader", t.VonHeader),
                     Para("@PlainText", t.PlainText),
                     Para("@RtfText", t.RtfText),
                     Para("@MailID", IDoderNull(t.MailID))})
                t.ID = SYRINEXConvert.ToInt(dt.Rows(0)(0))
            Next
        End If

        If ut.Anhaenge IsNot Nothing Then
            For Each a As clTemplateTicketsAnhang In ut.Anhaenge
                If a Is Nothing Then Continue For
                Dim pData As SqlParameter = Para("@Data", a.Data)
                ' Ohne Typ würde SQL Server ein NULL als nvarchar schicken, das nicht in varbinary passt.
                pData.SqlDbType = SqlDbType.VarBinary
                pData.Size = -1
                Dim dt As DataTable = db.Ticket.SQLausführen("Insert Into Ticket_Anhaenge (Tickets_ID,Bezeichnung,Identifikation,Data,Mail_EntryID) VALUES (@Tickets_ID,@Bezeichnung,@Identifikation,@Data,@Mail_EntryID)",
                    {Para("@Tickets_ID", ut.ID),
                     Para("@Bezeichnung", a.Bezeichnung),
                     Para("@Identifikation", a.Identifikation),
                     pData,
                     Para("@Mail_EntryID", IDoderNull(MailID))})
                a.ID = SYRINEXConvert.ToInt(dt.Rows(0)(0))
            Next
        End If
    End Sub

    ''' <summary>Nothing wird NULL.</summary>
    Private Function Para(Name As String, Wert As Object) As SqlParameter
        Return New SqlParameter With {.ParameterName = Name, .Value = If(Wert, DBNull.Value)}
    End Function

    ''' <summary>0 (kein Bezug) wird NULL.</summary>
    Private Function IDoderNull(ID As Integer) As Object
        If ID > 0 Then Return ID
        Return DBNull.Value
    End Function

    ''' <summary>Ein nicht gesetztes Datum wird der Zeitpunkt des Speicherns.</summary>
    Private Function DatumOderJetzt(Datum As Date) As Date
        If Datum = Date.MinValue Then Return Date.Now
        Return Datum
    End Function

End Class
