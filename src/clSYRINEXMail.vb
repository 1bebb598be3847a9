''' <summary>
''' Acts as the single entry point for mail work: account lookup, connection tests, receiving,
''' sending, folder listing and turning mails into tickets. Each call is forwarded to a helper
''' object. One account manager, one receiver and one sender live as long as the instance; the other
''' helpers are created per call. Progress messages from the receiver are re-raised as WorkEvents.
''' sSchnellBeenden only sets the shared mPublic flag.
''' </summary>
Public Class clSYRINEXMail
    Public Event WorkEvents(Info As String)
    Private PostfachManager As New clPostfachManager
    ''' <summary>
    ''' WithEvents is required for the Handles clause on MailsEmpfangen_WorkEvents.
    ''' </summary>
    Private WithEvents MailsEmpfangen As New clMailsEmpfangen
    Private MailsSenden As New clMailsSenden
    Public Sub sSchnellBeenden()
        mPublic.SchnellBeenden = True
    End Sub
    Public Function GetPostfach(ID As Integer) As cl_Mail_Postfach
        Return PostfachManager.GetPostfach(ID)
    End Function
    Public Function GetAllAccounts(Mitarbeiter As Integer, Optional AuchGlobale As Boolean = False, Optional PostfachID As Integer = 0) As cl_Mail_Postfach()
        Return PostfachManager.GetAllAccounts(Mitarbeiter, AuchGlobale, PostfachID)
    End Function
    Public Function GetRegelXML(Regeln As clRegel()) As String
        Return PostfachManager.GetRegelnAsXML(Regeln)
    End Function
    Public Function VerbindungTesten(Anmeldung As cl_Mail_Postfach) As Boolean
        Return PostfachManager.VerbindungTesten(Anmeldung)
    End Function
    Public Function MailZuTicket(ByRef Ticket As TelviMex.Core.clTemplateTicket, Mail As cl_SYRINEXMail_Inhalt) As TelviMex.Core.clTemplateTicket
        Dim convert As New clMailzuTicket
        ' Passes Nothing as the third argument of the converter.
        Return convert.MailZuTicket(Ticket, Mail, Nothing)
    End Function
    Public Function MailZuTicket(Ticket As TelviMex.Core.clTemplateTicket) As Integer
        Dim convert As New clMailzuTicket
        Return convert.MailZuTicket(Ticket)
    End Function
    ''' <summary>
    ''' #12:00:00 AM# is a Date with zero ticks, which the IMAP receiver's GetUIDS treats as "no
    ''' date filter".
    ''' </summary>
    Public Sub LoadNewMailsV2(Anmeldung As cl_Mail_Postfach, Optional Startdatum As Date = #12:00:00 AM#, Optional ManuelleAuswahl As Boolean = False)
        MailsEmpfangen.LoadNewMails(Anmeldung, Startdatum, ManuelleAuswahl)
    End Sub
    Public Function GetMailByFile(pfad As String) As Limilabs.Mail.IMail
        Dim convert As New clMailFromFile
        Return convert.GetMailByFile(pfad)
    End Function
    Public Function SendMail(Anmeldung As cl_Mail_Postfach, Mail As cl_SYRINEXMail_Inhalt) As String
        Return MailsSenden.SendMail(Anmeldung, Mail)
    End Function
    Public Sub SendMailFromServer(Anmeldung As cl_Mail_Postfach)
        MailsSenden.SendMailFromServer(Anmeldung)
    End Sub
    Public Function TestPostfaecher(Postfach As cl_Mail_Postfach) As String
        Dim Ordner As New clOrdnerVerwaltung
        Return Ordner.GetFolders(Postfach)
    End Function
    Private Sub MailsEmpfangen_WorkEvents(Info As String) Handles MailsEmpfangen.WorkEvents
        RaiseEvent WorkEvents(Info)
    End Sub
End Class
