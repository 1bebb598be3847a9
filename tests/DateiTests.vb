Imports System.Net
Imports DevExpress.Office.Services

''' <summary>Open a mail file, move a mail to a folder, encrypt, pictures for rich text.</summary>
Public Class DateiTests
    ''' <summary>
    ''' Each test first points db.Ticket at the ticket database through Verbinden, because the Sql
    ''' and Wert helpers run against it.
    ''' </summary>
    Public Sub New()
        Verbinden()
    End Sub

    <Fact>
    Public Sub GetMailByFileUndOpenMailFile_LesenDieEml()
        ' GetTempFileName creates an empty file that WriteTo then overwrites; the ".fehlt" path
        ' checked below was never created, so GetMailByFile has to return Nothing for a missing
        ' file.
        Dim Datei = Path.GetTempFileName()
        Dim m = NeueMail("kunde@example.org", "Aus Datei", "")
        m.Body = New MimeKit.TextPart("html") With {.Text = "<p>Inhalt</p>"}
        m.WriteTo(Datei)
        Assert.Equal("Aus Datei", New clSYRINEXMail().GetMailByFile(Datei).Subject)
        ' OpenMailFile returns text that contains the HTML part of the mail unchanged.
        Assert.Contains("<p>Inhalt</p>", New clMailFromFile().OpenMailFile(Datei))
        Assert.Null(New clSYRINEXMail().GetMailByFile(Datei & ".fehlt"))
    End Sub

    <Fact>
    Public Sub MoveMailToFolder_VerschiebtDateiUndArchivPfad()
        Dim Postfach = NeuesPostfach()
        Dim Datei = Path.Combine(Postfach.MailArchiv, "Posteingang", "m.eml")
        Directory.CreateDirectory(Path.GetDirectoryName(Datei))
        File.WriteAllText(Datei, "Subject: x" & vbCrLf & vbCrLf & "x")
        ' The Emails row stores the file's full path, so MoveMailToFolder has to move the file and
        ' rewrite ArchivPfad together. Ordner(2) is the "Spam" folder in the order the mailbox
        ' loads its folders.
        Dim MailID = CInt(Wert("Insert Into Emails (Postfach,ArchivPfad) VALUES (@p0,@p1)", Postfach.ID, Datei))
        Dim Ziel = Path.Combine(Postfach.MailArchiv, "Spam", "m.eml")

        Call New clOrdnerVerwaltung().MoveMailToFolder(Postfach, MailID, Postfach.Ordner(2).ID)
        Assert.False(File.Exists(Datei))
        Assert.True(File.Exists(Ziel))
        Assert.Equal(Ziel, Wert("Select ArchivPfad from Emails where ID=@p0", MailID))

        ' The source file is now gone. A second move to Ordner(3) must then leave ArchivPfad as it
        ' was, so a missing file neither clears nor redirects the stored path.
        File.Delete(Ziel)
        Call New clOrdnerVerwaltung().MoveMailToFolder(Postfach, MailID, Postfach.Ordner(3).ID)
        Assert.Equal(Ziel, Wert("Select ArchivPfad from Emails where ID=@p0", MailID))
    End Sub

    <Fact>
    Public Sub AES_VerUndEntschluesseltTextUndDatei()
        ' A round trip with the same key has to return the text with its umlauts intact.
        Dim AES As New AES_versschlüsseln
        Assert.Equal("Grüße 123", AES.Entschlüsseln(AES.Verschlüsseln("Grüße 123", "Schlüssel"), "Schlüssel"))
        ' Made once with the key "Schlüssel": the wrong key fails its padding.
        Assert.Equal("", AES.Entschlüsseln("dJc3B1HbDxp3gFScCIZe0nFdq4EpVz6nxE3VK4XnJVY=", "falsch"))
        ' The GUID names a directory that does not exist yet, so datei_schreiben has to create it.
        ' The next assertion shows that the file holds no plain text.
        Dim Datei = Path.Combine(Path.GetTempPath, Guid.NewGuid.ToString("N"), "geheim.txt")
        AES.datei_schreiben(Datei, "Zeile 1" & vbCrLf & "Zeile 2")
        Assert.DoesNotContain("Zeile", File.ReadAllText(Datei))
        Assert.Equal("Zeile 1" & vbCrLf & "Zeile 2", AES.datei_lesen(Datei))
    End Sub

    <Fact>
    Public Sub CustomImageStreamProvider_LiefertDieBytesDerUri()
        ' Random.Next excludes its upper bound, so the port lies in 20000–39999. The listener
        ' answers exactly one request with three bytes on a background task.
        Dim Port = New Random().Next(20000, 40000)
        Using Server As New HttpListener
            Server.Prefixes.Add($"http://127.0.0.1:{Port}/")
            Server.Start()
            Dim Antwort = Threading.Tasks.Task.Run(Sub()
                                                    Dim k = Server.GetContext()
                                                    k.Response.OutputStream.Write({7, 8, 9}, 0, 3)
                                                    k.Response.Close()
                                                End Sub)
            Dim Provider As IUriStreamProvider = New CustomImageStreamProvider
            Dim Daten = New MemoryStream
            Provider.GetStream($"http://127.0.0.1:{Port}/bild.png").CopyTo(Daten)
            Assert.Equal(New Byte() {7, 8, 9}, Daten.ToArray)
            ' Waiting for the server task lets the response finish before Using disposes the
            ' listener.
            Antwort.Wait()
        End Using
    End Sub
End Class
