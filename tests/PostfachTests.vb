''' <summary>Load mailboxes, rules as XML, test the connection, list the server's folders.</summary>
Public Class PostfachTests
    Private ReadOnly Mail As New clSYRINEXMail

    Public Sub New()
        Verbinden()
    End Sub

    <Fact>
    Public Sub GetAllAccounts_LiefertPostfachMitOrdnernFilternUndEntschluesseltemPasswort()
        Dim id = NeuesPostfachID()
        ' Two Emails rows without a folder, with Art 0 and Art 1. Loading the accounts has to give
        ' them Ordner(0) and Ordner(1), as the last assertion of this block checks.
        Sql("Insert Into Emails (Postfach,Art) VALUES (@p0,0),(@p0,1)", id)
        ' GetAllAccounts(0) returns mailboxes whose Mitarbeiter is 0, which NeuesPostfachID writes
        ' by default.
        Dim Postfach = Mail.GetAllAccounts(0).Single(Function(p) p.ID = id)
        ' The password is stored encrypted and has to come back decrypted.
        Assert.Equal(Passwort, Postfach.Posteingang.Passwort)
        Assert.Equal(ImapPort, Postfach.Posteingang.Port)
        Assert.Equal({1, 2}, Postfach.AutoImport_Mitarbeiter)
        Assert.Equal({"Posteingang", "Postausgang", "Spam", "Gelöscht"}, Postfach.Ordner.Select(Function(o) o.Bezeichnung))
        Assert.Equal({Postfach.Ordner(0).ID, Postfach.Ordner(1).ID}, Sql("Select Ordner from Emails where Postfach=@p0 Order by Art", id).Rows.Cast(Of DataRow).Select(Function(r) CInt(r(0))))

        ' A sender filter on the Spam folder is added and the mailbox is reloaded. The filter's
        ' display text becomes "E-Mail: " followed by the address, and the folder count stays at
        ' 4.
        Sql("Insert Into Emailordner_Filter (EmailordnerID,Absender) VALUES (@p0,'kunde@example.org')", Postfach.Ordner(2).ID)
        Postfach = Mail.GetPostfach(id)
        Assert.Equal(4, Postfach.Ordner.Length)
        Assert.Equal("E-Mail: kunde@example.org", Postfach.Ordner(2).E_Mail_Filter.Single.List)
    End Sub

    <Fact>
    Public Sub GetAllAccounts_WaehltNachMitarbeiterGlobalUndGruppe()
        ' A random employee number keeps rows from earlier runs from matching. ma + 1 stands for
        ' another employee.
        Dim ma = New Random().Next(100000, 999999)
        Dim eigenes = NeuesPostfachID(Mitarbeiter:=ma)
        Dim frei = NeuesPostfachID()
        Dim zugeteilt = NeuesPostfachID()
        Dim perGruppe = NeuesPostfachID()
        Dim fremd = NeuesPostfachID()
        ' zugeteilt is assigned to employee ma directly, perGruppe to group ma, and fremd to the
        ' other employee only.
        Sql("Insert Into Postfaecher2Mitarbeiter (Postfach,Mitarbeiter,Gruppe) VALUES (@p0,@p3,NULL),(@p1,NULL,@p3),(@p2,@p4,NULL)", zugeteilt, perGruppe, fremd, ma, ma + 1)
        ' Group number ma gets employee ma as its member, so perGruppe reaches ma through the
        ' group.
        Sql("Insert Into gruppen_mitarbeiter (Gruppe,Mitarbeiter) VALUES (@p0,@p0)", ma)

        ' Without the second argument only the employee's own mailbox is returned.
        Assert.Equal({eigenes}, Mail.GetAllAccounts(ma).Select(Function(p) p.ID))
        Dim mitGlobalen = Mail.GetAllAccounts(ma, True).Select(Function(p) p.ID).ToList
        ' Mailboxes from other tests of this run are also global. Intersect limits the result to
        ' this test's ids and keeps their order, so fremd must be left out.
        Assert.Equal({eigenes, frei, zugeteilt, perGruppe}, mitGlobalen.Intersect({eigenes, frei, zugeteilt, perGruppe, fremd}))
        Dim globale = Mail.GetAllAccounts(0).Select(Function(p) p.ID).ToList
        Assert.Contains(frei, globale)
        ' A mailbox owned by an employee is not among the global ones.
        Assert.DoesNotContain(eigenes, globale)
    End Sub

    <Fact>
    Public Sub GetRegelXML_KommtUeberGetPostfachMitDenHakenZurueck()
        Dim id = NeuesPostfachID()
        ' A fresh cl_Mail_Postfach supplies the default rule list of six entries; entries 3 and 5
        ' are checked.
        Dim Regeln = New cl_Mail_Postfach().Regeln
        Regeln(3).Checked = True
        Regeln(5).Checked = True
        Dim Xml = Mail.GetRegelXML(Regeln)
        ' The XML must not contain a NUL character before it is stored in Regeln. Reading it back
        ' through GetPostfach must restore exactly these checks.
        Assert.DoesNotContain(vbNullChar, Xml)
        Sql("Update Postfaecher set Regeln=@p0 where ID=@p1", Xml, id)
        Assert.Equal({False, False, False, True, False, True}, Mail.GetPostfach(id).Regeln.Select(Function(r) r.Checked))
    End Sub

    <Fact>
    Public Sub VerbindungTesten_WahrMitRichtigemFalschMitFalschemPasswort()
        Assert.True(Mail.VerbindungTesten(Mail.GetPostfach(NeuesPostfachID())))
        Assert.False(Mail.VerbindungTesten(Mail.GetPostfach(NeuesPostfachID(PostfachPasswort:="falsch"))))
        ' Each protocol is tested with a correct and a wrong password; only the login result
        ' decides the outcome.
        Assert.True(Mail.VerbindungTesten(Mail.GetPostfach(NeuesPostfachID("POP3"))))
        Assert.False(Mail.VerbindungTesten(Mail.GetPostfach(NeuesPostfachID("POP3", PostfachPasswort:="falsch"))))
    End Sub

    <Fact>
    Public Sub TestPostfaecher_NenntDieOrdnerDesServers()
        Using c = ImapVerbindung()
            Dim Wurzel = c.GetFolder(c.PersonalNamespaces(0))
            ' The folder is created only when it is missing, because the mail server keeps it
            ' between runs.
            If Not Wurzel.GetSubfolders().Any(Function(f) f.Name = "Rechnungen") Then Wurzel.Create("Rechnungen", True)
        End Using
        ' TestPostfaecher joins the server's folder names with ';'. With a failed login it returns
        ' an empty string.
        Assert.Contains("Rechnungen", Mail.TestPostfaecher(NeuesPostfach()).Split(";"c))
        Assert.Equal("", Mail.TestPostfaecher(Mail.GetPostfach(NeuesPostfachID(PostfachPasswort:="falsch"))))
    End Sub
End Class
