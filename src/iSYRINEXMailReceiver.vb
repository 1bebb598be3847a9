Imports Limilabs.Client
Imports Limilabs.Mail
Imports Limilabs.Client.IMAP
Public Interface iSYRINEXMailReceiver
    Function VerbindungTesten(Anmeldung As cl_Mail_Postfach) As Boolean
    ''' <summary>
    ''' A LastUID of "0" requests a first full or date-limited import; in the IMAP implementation, a
    ''' Startdatum with zero ticks means no date filter.
    ''' </summary>
    Function GetUIDS(anmeldung As cl_Mail_Postfach, LastUID As String, Optional Startdatum As Date = #12:00:00 AM#) As String()
    Function GetMails(anmeldung As cl_Mail_Postfach, UIDS() As String) As cl_SYRINEXMail_Inhalt()
    Function GetMailBody(anmeldung As cl_Mail_Postfach, UID As Long) As String
    ''' <summary>
    ''' Pairs a server UID string with an integer DBID.
    ''' </summary>
    Structure MailimportList
        Dim UID As String
        Dim DBID As Integer
    End Structure
End Interface
