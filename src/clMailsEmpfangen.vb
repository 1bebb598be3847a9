Imports TelviMex.Core
Imports System.IO
Imports System.Data.SqlClient

''' <summary>
''' Loads the new mails of a mailbox: archives each as .eml under Posteingang, stores it in Emails,
''' sorts it into the folder whose filter matches and hands it to clMailzuTicket.PrüfeMail.
''' </summary>
Public Class clMailsEmpfangen
    ''' <summary>
    ''' Carries progress and error text. No exception leaves LoadNewMails, so a listener is the only
    ''' way a caller learns of a failure.
    ''' </summary>
    Public Event WorkEvents(Info As String)
    ''' <summary>
    ''' Kept for the object's lifetime. SetInterface points it at the mailbox before each IMAP
    ''' fetch.
    ''' </summary>
    Private PostfachManager As New clPostfachManager

    ''' <summary>
    ''' IMAP loads from the highest UID stored for the mailbox on, or with ManuelleAuswahl from
    ''' Startdatum on; POP3 loads every mail on the server. UIDs already stored are skipped. The loop
    ''' stops when mPublic.SchnellBeenden is set; the flag is cleared at the end.
    ''' </summary>
    Public Sub LoadNewMails(Anmeldung As cl_Mail_Postfach, Optional Startdatum As Date = #12:00:00 AM#, Optional ManuelleAuswahl As Boolean = False)
        ' Any exception is logged and reported through WorkEvents instead of being rethrown.
        Try
            RaiseEvent WorkEvents(String.Format("Postfach {0}: neue E-Mails werden gesucht", Anmeldung.Bezeichnung))
            ' Both lists hold every mail stored for this mailbox, so a mail already in Emails is
            ' never stored twice.
            Dim gespeicherteUIDs As New List(Of String)
            Dim gespeicherteMessageIDs As New List(Of String)
            Dim LastUID As Long = 0
            For Each r As DataRow In db.Ticket.SQLausführen("Select UID, MessageID from Emails where Postfach=@Postfach", {New SqlParameter With {.ParameterName = "@Postfach", .Value = Anmeldung.ID}}).Rows
                Dim uid As String = SYRINEXConvert.ToStr(r("UID"))
                Dim uidZahl As Long
                gespeicherteUIDs.Add(uid)
                gespeicherteMessageIDs.Add(SYRINEXConvert.ToStr(r("MessageID")))
                ' Only numeric UIDs count toward LastUID. For example, stored UIDs "17", "42" and
                ' "abc" give LastUID = 42.
                If Long.TryParse(uid, uidZahl) AndAlso uidZahl > LastUID Then LastUID = uidZahl
            Next

            Dim Mails() As cl_SYRINEXMail_Inhalt
            If Anmeldung.PosteingangProtokoll = cl_Mail_Postfach.MailVerbindungsProtokoll.IMAP Then
                PostfachManager.SetInterface(Anmeldung)
                ' The stored UIDs are still filtered out below, so a manual rerun does not create
                ' duplicate rows.
                If ManuelleAuswahl Then LastUID = 0
                Dim UIDS() As String = PostfachManager.SYRINEXMailReceiver.GetUIDS(Anmeldung, LastUID.ToString, Startdatum)
                ' A Nothing result becomes an empty array so that the Where below cannot fail.
                If UIDS Is Nothing Then UIDS = {}
                ' Filtering before GetMails means only unknown UIDs are downloaded.
                Mails = PostfachManager.SYRINEXMailReceiver.GetMails(Anmeldung, UIDS.Where(Function(u) Not gespeicherteUIDs.Contains(u)).ToArray)
            Else
                Mails = (New cl_MailPOP3).GetMails(Anmeldung)
            End If
            ' Guards both branches, so the loop never runs over Nothing.
            If Mails Is Nothing Then Mails = {}

            Dim archivordner As String = Path.Combine(Anmeldung.MailArchiv, "Posteingang")
            If Directory.Exists(archivordner) = False Then Directory.CreateDirectory(archivordner)
            Dim Importiert As New List(Of iSYRINEXMailReceiver.MailimportList)
            For Each Mail As cl_SYRINEXMail_Inhalt In Mails
                ' Mails handled before the stop stay stored and may still be deleted from the
                ' server below.
                If mPublic.SchnellBeenden Then Exit For
                ' POP3 returns every mail on the server, so known UIDs are dropped here.
                If gespeicherteUIDs.Contains(Mail.UID) Then Continue For
                If Anmeldung.Regel(cl_Mail_Postfach.RegelNamen.ExchangeMode) AndAlso Mail.MessageID <> "" AndAlso gespeicherteMessageIDs.Contains(Mail.MessageID) Then Continue For
                RaiseEvent WorkEvents(String.Format("E-Mail {0} von {1}: {2}", Importiert.Count + 1, Mail.absender, Mail.Bezeichnung))

                ' The file name is the current time in the culture's format, with dots and colons
                ' removed and spaces turned into underscores, followed by the UID.
                Dim Zielpfad As String = Path.Combine(archivordner, Date.Now.ToString.Replace(".", "").Replace(":", "").Replace(" ", "_") & "_" & Mail.UID & ".eml")
                Mail.GesamteEmail.Save(Zielpfad)
                ' The backslashes are doubled only in the path stored in the database; the file
                ' itself was already saved under the single-backslash path.
                If db.Ticket.art = "my" Then Zielpfad = Zielpfad.Replace("\", "\\")

                ' SqlParameter is used for both back ends; clDatenbank copies their names and
                ' values into MySqlConnector parameters.
                Dim sql As New List(Of SqlParameter)
                sql.Add(New SqlParameter With {.ParameterName = "@Postfach", .Value = Anmeldung.ID})
                sql.Add(New SqlParameter With {.ParameterName = "@UID", .Value = Mail.UID})
                sql.Add(New SqlParameter With {.ParameterName = "@MessageID", .Value = SYRINEXConvert.ToStr(Mail.MessageID)})
                sql.Add(New SqlParameter With {.ParameterName = "@Betreff", .Value = Mail.Bezeichnung})
                sql.Add(New SqlParameter With {.ParameterName = "@Absender", .Value = Mail.absender})
                sql.Add(New SqlParameter With {.ParameterName = "@Empfangen", .Value = Mail.EmpfangenAm})
                sql.Add(New SqlParameter With {.ParameterName = "@Inhalt", .Value = Mail.GesamteEmail.GetBodyAsText()})
                sql.Add(New SqlParameter With {.ParameterName = "@ArchivPfad", .Value = Zielpfad})
                sql.Add(New SqlParameter With {.ParameterName = "@Ordner", .Value = GetOrdner(Anmeldung, Mail)})
                ' Art is fixed at 0. Because the statement is an Insert, Rows(0)(0) holds the new
                ' ID.
                Dim dt As DataTable = db.Ticket.SQLausführen("Insert Into Emails (Postfach,UID,MessageID,Art,Betreff,Absender,Empfangen,Inhalt,ArchivPfad,Ordner) VALUES (@Postfach,@UID,@MessageID,0,@Betreff,@Absender,@Empfangen,@Inhalt,@ArchivPfad,@Ordner)", sql.ToArray)
                ' DBID is set before the mail is handed to PrüfeMail.
                Mail.DBID = SYRINEXConvert.ToInt(dt.Rows(0)(0))
                Importiert.Add(New iSYRINEXMailReceiver.MailimportList With {.UID = Mail.UID, .DBID = Mail.DBID})
                gespeicherteMessageIDs.Add(SYRINEXConvert.ToStr(Mail.MessageID))

                Dim MailzuTicket As New clMailzuTicket
                MailzuTicket.PrüfeMail(Anmeldung, Mail)
            Next

            ' Only mails imported in this run are deleted, and only after the loop. An exception
            ' jumps to Catch, so no deletion happens.
            If Anmeldung.Regel(cl_Mail_Postfach.RegelNamen.EmailsLöschen) AndAlso Importiert.Count > 0 Then
                Dim UIDS() As String = Importiert.Select(Function(m) m.UID).ToArray
                If Anmeldung.PosteingangProtokoll = cl_Mail_Postfach.MailVerbindungsProtokoll.IMAP Then
                    Call (New cl_MailIMAP).DeleteMails(Anmeldung, UIDS)
                Else
                    Call (New cl_MailPOP3).DeleteMails(Anmeldung, UIDS)
                End If
                RaiseEvent WorkEvents(String.Format("{0} E-Mails vom Server gelöscht", UIDS.Length))
            End If
            RaiseEvent WorkEvents(String.Format("Postfach {0}: {1} neue E-Mails geladen", Anmeldung.Bezeichnung, Importiert.Count))
        Catch ex As Exception
            SYRINEXLog.Write(ex, Me)
            RaiseEvent WorkEvents("Fehler beim Laden der E-Mails: " & ex.Message)
        Finally
            ' Runs after success and failure alike, so a stop request never carries over into the
            ' next run.
            mPublic.SchnellBeenden = False
        End Try
    End Sub

    ''' <summary>
    ''' The first folder with a filter on the sender address or on a part of the subject, else the
    ''' Posteingang special folder.
    ''' </summary>
    Private Function GetOrdner(Anmeldung As cl_Mail_Postfach, Mail As cl_SYRINEXMail_Inhalt) As Integer
        ' Folders and their filters are checked in order, and the first match wins. Empty filter
        ' fields are skipped.
        For Each o As cl_Mail_Postfach_Ordner In Anmeldung.Ordner
            For Each f As cl_Mail_Postfach_Ordner_FilterAdressen In o.E_Mail_Filter
                ' The sender must equal the filter address as a whole, ignoring case.
                If f.Emailadresse <> "" AndAlso String.Equals(f.Emailadresse, Mail.absender, StringComparison.OrdinalIgnoreCase) Then Return o.ID
                ' The subject only needs to contain the filter text: "rechnung" matches "Ihre
                ' Rechnung 12".
                If f.Betreff <> "" AndAlso Mail.Bezeichnung.IndexOf(f.Betreff, StringComparison.OrdinalIgnoreCase) >= 0 Then Return o.ID
            Next
        Next
        Return Anmeldung.GetSpecialFolderID(cl_Mail_Postfach.SpecialFolders.Posteingang)
    End Function
End Class
