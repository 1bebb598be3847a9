Imports TelviMex.Core
Imports System.IO
Imports System.Xml.Serialization
Imports System.Text

Public Class clPostfachManager
    Public SYRINEXMailReceiver As iSYRINEXMailReceiver

    ''' <summary>
    ''' Only the IMAP protocol assigns a receiver here. For POP3 the field keeps whatever it held
    ''' before, which is why VerbindungTesten handles POP3 on its own before calling this.
    ''' </summary>
    Public Sub SetInterface(Anmeldung As cl_Mail_Postfach)
        Select Case Anmeldung.PosteingangProtokoll
            Case cl_Mail_Postfach.MailVerbindungsProtokoll.IMAP
                SYRINEXMailReceiver = New cl_MailIMAP
        End Select
    End Sub

    Public Function VerbindungTesten(Anmeldung As cl_Mail_Postfach) As Boolean
        ' POP3 is tested with a fresh cl_MailPOP3 and returns early, so SYRINEXMailReceiver is
        ' neither set nor used for it.
        If Anmeldung.PosteingangProtokoll = cl_Mail_Postfach.MailVerbindungsProtokoll.POP3 Then Return New cl_MailPOP3().VerbindungTesten(Anmeldung)
        SetInterface(Anmeldung)
        Return SYRINEXMailReceiver.VerbindungTesten(Anmeldung)
    End Function

    Public Function GetPostfach(ID As Integer) As cl_Mail_Postfach
        ' Passing the ID makes GetAllAccounts ignore the employee and global arguments. The result
        ' is empty when no row has that ID or the row is soft-deleted, and Nothing is returned
        ' then.
        Dim Postfach() As cl_Mail_Postfach = GetAllAccounts(0, False, ID)
        If Postfach.Length > 0 Then
            Return Postfach(0)
        Else
            Return Nothing
        End If
    End Function

    Public Function GetAllAccounts(Mitarbeiter As Integer, Optional AuchGlobale As Boolean = False, Optional PostfachID As Integer = 0) As cl_Mail_Postfach()
        ' Soft-deleted accounts (Geloescht = 1) are excluded in every case, and a null Geloescht
        ' counts as not deleted.
        Dim Where As String = " where (pos.Geloescht is Null or pos.Geloescht = 0)"
        ' With an ID, only that account matches. Mitarbeiter 0 without globals gives accounts with
        ' no owner, and Mitarbeiter 7 without globals gives accounts owned by 7. Mitarbeiter 7
        ' with globals also adds accounts linked to 7 directly or through a group in
        ' Postfaecher2Mitarbeiter, plus accounts with no link rows at all. Mitarbeiter 0 with
        ' globals, or a negative Mitarbeiter, adds no filter and returns every non-deleted
        ' account.
        If PostfachID = 0 Then
            If Mitarbeiter = 0 And AuchGlobale = False Then
                Where &= " and (pos.Mitarbeiter is Null or pos.Mitarbeiter=0)"
            ElseIf Mitarbeiter > 0 And AuchGlobale = False Then
                Where &= " and pos.Mitarbeiter =" & Mitarbeiter.ToString

            ElseIf Mitarbeiter > 0 And AuchGlobale = True Then
                Where &= String.Format(" and ((pos.Mitarbeiter={0}) or (pos.ID in (Select p2m.Postfach from Postfaecher2Mitarbeiter p2m where p2m.Mitarbeiter={0})) or (pos.ID in (Select p2m.Postfach from Postfaecher2Mitarbeiter p2m Inner Join gruppen_mitarbeiter mg on p2m.Gruppe=mg.Gruppe where mg.Mitarbeiter={0}))or NOT EXISTS (Select * from Postfaecher2Mitarbeiter where Postfach=pos.ID))", Mitarbeiter)
            End If
        Else
            Where &= " and pos.ID=" & PostfachID.ToString
        End If
        Dim t As DataTable = db.Ticket.SQLausführen("Select pos.* from Postfaecher pos" & Where, False)
        Dim lst As New List(Of cl_Mail_Postfach)
        ' One decryptor instance is reused for both passwords of every row.
        Dim AES As New AES_versschlüsseln
        For cnt = 0 To t.Rows.Count - 1
            Dim Postfach As New cl_Mail_Postfach
            With Postfach
                .ID = t.Rows(cnt)("ID")
                .Bezeichnung = pM_DBHilfe.GetValueString(t.Rows(cnt)("Bezeichnung"), "")
                .MailArchiv = pM_DBHilfe.GetValueString(t.Rows(cnt)("MailArchiv"), "")
                If Not t.Rows(cnt)("Emailadresse") Is DBNull.Value Then
                    .Emailadresse = t.Rows(cnt)("Emailadresse").ToString
                Else
                    .Emailadresse = ""
                End If

                ' A null protocol column is read as IMAP. Any text other than "IMAP" or "POP3"
                ' leaves the property at its default, which is also IMAP because that enum member
                ' is 0.
                Dim ReceiverProtokoll As String = pM_DBHilfe.GetValueString(t.Rows(cnt)("Posteingang_Protokoll"), "IMAP")
                Select Case ReceiverProtokoll
                    Case "IMAP"
                        .PosteingangProtokoll = cl_Mail_Postfach.MailVerbindungsProtokoll.IMAP
                    Case "POP3"
                        .PosteingangProtokoll = cl_Mail_Postfach.MailVerbindungsProtokoll.POP3
                End Select
                'Posteingang
                .Posteingang.Server = pM_DBHilfe.GetValueString(t.Rows(cnt)("Posteingang_Server"), "")
                .Posteingang.Benutzer = pM_DBHilfe.GetValueString(t.Rows(cnt)("Posteingang_Benutzer"), "")
                ' Stored passwords are decrypted here, so the returned objects carry the plain
                ' passwords used by the receivers.
                .Posteingang.Passwort = AES.Entschlüsseln(pM_DBHilfe.GetValueString(t.Rows(cnt)("Posteingang_Passwort"), ""), "<MAIL_PASSWORT_SCHLUESSEL>")
                .Posteingang.Port = pM_DBHilfe.GetValueInteger(t.Rows(cnt)("Posteingang_Port"), 0)
                .Posteingang.SSL = pM_DBHilfe.GetValueBoolean(t.Rows(cnt)("Posteingang_SSLAktiviert"), False)
                .Posteingang.STARTTLS = pM_DBHilfe.GetValueBoolean(t.Rows(cnt)("Posteingang_STARTSSL"), False)

                'Postausgang
                .Postausgang.Server = pM_DBHilfe.GetValueString(t.Rows(cnt)("Postausgang_Server"), "")
                .Postausgang.Benutzer = pM_DBHilfe.GetValueString(t.Rows(cnt)("Postausgang_Benutzer"), "")
                .Postausgang.Passwort = AES.Entschlüsseln(pM_DBHilfe.GetValueString(t.Rows(cnt)("Postausgang_Passwort"), ""), "<MAIL_PASSWORT_SCHLUESSEL>")
                .Postausgang.Port = pM_DBHilfe.GetValueInteger(t.Rows(cnt)("Postausgang_Port"), 0)
                .Postausgang.SSL = pM_DBHilfe.GetValueBoolean(t.Rows(cnt)("Postausgang_SSLAktiviert"), False)

                'Regeln
                .Regeln = GetRegeln(pM_DBHilfe.GetValueString(t.Rows(cnt)("Regeln"), ""))
                .StandardEmailvorlage = pM_DBHilfe.GetValueInteger(t.Rows(cnt)("Emailvorlage"), 0)

                'AutoImport
                .AutoImport = pM_DBHilfe.GetValueBoolean(t.Rows(cnt)("AutoImport"), False)
                ' The AutoImport group and employee lists are stored as semicolon-separated ID
                ' text and parsed by StringToArray.
                .AutoImport_Gruppen = StringToArray(pM_DBHilfe.GetValueString(t.Rows(cnt)("AutoImport_Gruppen"), ""))
                .AutoImport_Mitarbeiter = StringToArray(pM_DBHilfe.GetValueString(t.Rows(cnt)("AutoImport_Mitarbeiter"), ""))

                'AutoResponse
                .AutoResponseSenden = pM_DBHilfe.GetValueBoolean(t.Rows(cnt)("AutoResponseSenden"), False)
                .AutoResponseVorlageID = pM_DBHilfe.GetValueInteger(t.Rows(cnt)("AutoResponseVorlageID"), 0)


                'Ordner
                Dim Befehl As String = "Select * from Emailordner "
                Befehl &= String.Format("where PostfachID={0} Order by sort,ID", Postfach.ID)
                Dim t_Ordner As DataTable = db.Ticket.SQLausführen(Befehl, False)
                ' An account without any folder rows gets the four standard folders, created with
                ' sort 1 to 4, and its existing mails are moved into them. The folder table is
                ' then read again so the loop below sees the new rows.
                If t_Ordner.Rows.Count = 0 Then
                    'Postfachordner anlegen
                    Dim OrdnerIDNeu As Integer = CreatePostfachOrdner(Postfach.ID, "Posteingang", 1)
                    Dim OrdnerIDNeuGesendet As Integer = CreatePostfachOrdner(Postfach.ID, "Postausgang", 2)
                    Dim OrdnerIDNeuSpam As Integer = CreatePostfachOrdner(Postfach.ID, "Spam", 3)
                    Dim OrdnerIDNeuDeleted As Integer = CreatePostfachOrdner(Postfach.ID, "Gelöscht", 4)

                    ' Existing mails are assigned by Art: 0 goes to Posteingang, 1 to Postausgang
                    ' and 2 to Spam.
                    db.Ticket.SQLausführen(String.Format("Update Emails set Ordner={0} ", OrdnerIDNeu) &
                                             String.Format("where Postfach={0} and Art = 0", Postfach.ID), False)
                    db.Ticket.SQLausführen(String.Format("Update Emails set Ordner={0} ", OrdnerIDNeuGesendet) &
                                             String.Format("where Postfach={0} and Art = 1", Postfach.ID), False)
                    db.Ticket.SQLausführen(String.Format("Update Emails set Ordner={0} ", OrdnerIDNeuSpam) &
                                         String.Format("where Postfach={0} and Art = 2", Postfach.ID), False)
                    ' This update runs last, so a mail with Geloescht = 1 ends in Gelöscht even if
                    ' one of the Art updates placed it elsewhere first.
                    db.Ticket.SQLausführen(String.Format("Update Emails set Ordner={0} ", OrdnerIDNeuDeleted) &
                                         String.Format("where Postfach={0} and Geloescht = 1", Postfach.ID), False)
                    t_Ordner = db.Ticket.SQLausführen(Befehl, False)
                End If
                Dim lstOrdner As New List(Of cl_Mail_Postfach_Ordner)
                ' Each folder issues its own query for its filter rows, so loading an account
                ' costs one extra query per folder.
                For Each r As DataRow In t_Ordner.Rows
                    Dim neuerOrdner As New cl_Mail_Postfach_Ordner
                    neuerOrdner.ID = r("ID")
                    neuerOrdner.Bezeichnung = SYRINEXConvert.ToStr(r("Bezeichnung"))
                    neuerOrdner.Sort = SYRINEXConvert.ToInt(r("Sort"))


                    'EmailFilter
                    Dim t_Adressen As DataTable = db.Ticket.SQLausführen("Select * from Emailordner_Filter " &
                                                                         String.Format("where EmailordnerID={0}", neuerOrdner.ID), False)
                    Dim lstAdressen As New List(Of cl_Mail_Postfach_Ordner_FilterAdressen)
                    For Each a As DataRow In t_Adressen.Rows
                        Dim neueAdresse As New cl_Mail_Postfach_Ordner_FilterAdressen
                        neueAdresse.ID = SYRINEXConvert.ToInt(a("ID"))
                        neueAdresse.Emailadresse = SYRINEXConvert.ToStr(a("Absender"))
                        neueAdresse.Betreff = SYRINEXConvert.ToStr(a("Betreff"))
                        lstAdressen.Add(neueAdresse)
                    Next
                    ' A folder with no filter rows gets an empty array, not Nothing.
                    neuerOrdner.E_Mail_Filter = lstAdressen.ToArray
                    lstOrdner.Add(neuerOrdner)
                Next
                .Ordner = lstOrdner.ToArray

            End With
            lst.Add(Postfach)
        Next
        Return lst.ToArray
    End Function

    Private Function CreatePostfachOrdner(PostfachID As Integer, Bezeichnung As String, Optional Sort As Integer = 0) As Integer
        ' Sort 0 means append: the new folder gets the current folder count plus one, so three
        ' existing folders give Sort 4.
        If Sort = 0 Then
            Sort = CInt(db.Ticket.SQLausführen("Select Count(*) from Emailordner " &
                                               String.Format("where PostfachID={0}", PostfachID), False).Rows(0)(0)) + 1
        End If
        Dim Befehl As String = "Insert Into Emailordner (PostfachID,Sort,Bezeichnung) VALUES "
        Befehl &= String.Format("({0},{1},'{2}')", PostfachID, Sort, Bezeichnung.Replace("'", "''"))
        ' The first cell of the result returned for the insert is taken as the new folder's ID,
        ' which GetAllAccounts writes into the Ordner column of mails.
        Return SYRINEXConvert.ToInt(db.Ticket.SQLausführen(Befehl, False).Rows(0)(0))
    End Function


    ''' <summary>
    ''' Starts from the six default rules of a fresh cl_Mail_Postfach and copies only the Checked
    ''' flag of stored rules whose Name matches one of them. Stored rules with unknown names are
    ''' dropped, and defaults missing from the XML stay unchecked. The stored Bezeichnung is never
    ''' used, so descriptions always come from the constructor.
    ''' </summary>
    Private Function GetRegeln(Regeln As String) As clRegel()
        Dim dummy As New cl_Mail_Postfach
        If Regeln = "" Then
            Return dummy.Regeln
        Else
            Dim t() As clRegel = DeserializeRegeln(Regeln)
            For Each r As clRegel In t
                For RegelCount = 0 To dummy.Regeln.Count - 1
                    If dummy.Regeln(RegelCount).Name = r.Name Then
                        dummy.Regeln(RegelCount).Checked = r.Checked
                    End If
                Next
            Next
            Return dummy.Regeln.ToArray
        End If
    End Function

    ''' <summary>
    ''' Serializes the rule array with XmlSerializer into UTF-8 text. DeserializeRegeln reads the
    ''' same format back from the Regeln column.
    ''' </summary>
    Public Function GetRegelnAsXML(rechte() As clRegel) As String
        Dim memstr As New MemoryStream()
        Dim xs As New XmlSerializer(rechte.GetType)
        xs.Serialize(memstr, rechte)
        Dim s As String = Encoding.UTF8.GetString(memstr.ToArray())
        memstr.Close()
        Return s
    End Function

    Private Function DeserializeRegeln(xml As String) As clRegel()
        ' The one-element array only supplies the clRegel() type to the serializer, and its
        ' content is discarded.
        Dim obj(0) As clRegel
        Dim xs As New XmlSerializer(obj.GetType)
        Dim memstr As New MemoryStream(Encoding.UTF8.GetBytes(xml))
        Dim retObj = CType(xs.Deserialize(memstr), clRegel())
        memstr.Close()
        Return retObj
    End Function

    ''' <summary>
    ''' Splits on semicolons and drops empty parts, so "3;;5;" gives {3, 5} and an empty string
    ''' gives an empty array. A non-numeric part makes CInt throw.
    ''' </summary>
    Private Function StringToArray(str As String) As Integer()
        Dim Teile() As String = str.Split(New Char() {";"c}, System.StringSplitOptions.RemoveEmptyEntries)
        Return Array.ConvertAll(Teile, New Converter(Of String, Integer)(AddressOf StringToInteger))
    End Function

    Public Function StringToInteger(st As String) As Integer
        Return CInt(st)
    End Function

End Class
