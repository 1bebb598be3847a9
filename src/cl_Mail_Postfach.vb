Imports TelviMex.Core
Public Class cl_Mail_Postfach

    Public Enum MailVerbindungsProtokoll
        IMAP = 0
        POP3 = 1
    End Enum

    Public Enum RegelNamen
        EmailsLöschen = 0
        JedeEmailAlsNeuesTicket = 1
        AdressenAnlegen = 2
        ExchangeMode = 3
        BeimSendenInManagerKontakt = 4
        EmailsNurVonServerSenden = 5
    End Enum

    Public Enum SpecialFolders
        Posteingang = 0
        Postausgang = 1
        Spam = 2
        Gelöscht = 3
    End Enum

    ''' <summary>
    ''' Set from the Posteingang_Protokoll column; clPostfachManager picks the receiver class by it.
    ''' </summary>
    Public Property PosteingangProtokoll As MailVerbindungsProtokoll
    Public Property ID As Integer
    Public Property MailArchiv As String

    ''' <summary>
    ''' Both server logins are created with the object and cannot be replaced; only their fields can
    ''' be changed.
    ''' </summary>
    Public ReadOnly Property Postausgang As New cl_Mail_Serveranmeldung()
    Public ReadOnly Property Posteingang As New cl_Mail_Serveranmeldung()
    Public Property Bezeichnung As String
    Public Property Emailadresse As String
    Public Property StandardEmailvorlage As Integer

    Public Property Regeln As clRegel()

    ''' <summary>
    ''' The constructor stores each rule's Name as the enum value converted to text, so CInt turns
    ''' it back for the comparison. A rule that is not present returns False.
    ''' </summary>
    Public Function Regel(Name As RegelNamen) As Boolean
        For Each r In Regeln
            If CInt(r.Name) = Name Then Return r.Checked
        Next
        Return False
    End Function

    'AutoImport als Ticket
    Public Property AutoImport As Boolean
    Public Property AutoImport_Gruppen As Integer()
    Public Property AutoImport_Mitarbeiter As Integer()

    'AutoResponse
    Public Property AutoResponseSenden As Boolean
    Public Property AutoResponseVorlageID As Integer

    Public Property Ordner As cl_Mail_Postfach_Ordner()

    ''' <summary>
    ''' Matches folders by caption against the enum member name, so SpecialFolders.Gelöscht finds
    ''' the folder named "Gelöscht" that clPostfachManager creates. Returns 0 when no folder has
    ''' that caption.
    ''' </summary>
    Public Function GetSpecialFolderID(Welchen As SpecialFolders) As Integer
        For Each o As cl_Mail_Postfach_Ordner In _Ordner
            If o.Bezeichnung = Welchen.ToString Then
                Return o.ID
            End If
        Next
        Return 0
    End Function

    ''' <summary>
    ''' Returns an empty string when no folder has the given ID.
    ''' </summary>
    Public Function GetFolderCaption(ID As Integer) As String
        For Each o As cl_Mail_Postfach_Ordner In _Ordner
            If o.ID = ID Then
                Return o.Bezeichnung
            End If
        Next
        Return ""
    End Function

    ''' <summary>
    ''' Every new instance starts with the six rules, all unchecked. clPostfachManager.GetRegeln
    ''' uses a fresh instance as the template for the stored flags.
    ''' </summary>
    Public Sub New()
        Dim lstRegeln As New List(Of clRegel)
        '0
        lstRegeln.Add(New clRegel With {.Name = RegelNamen.EmailsLöschen, .Bezeichnung = "E-Mails nach Bearbeitung von Server löschen", .Checked = False})
        '1
        lstRegeln.Add(New clRegel With {.Name = RegelNamen.JedeEmailAlsNeuesTicket, .Bezeichnung = "Für jede E-Mail ein neues Ticket anlegen.", .Checked = False})
        '2
        lstRegeln.Add(New clRegel With {.Name = RegelNamen.AdressenAnlegen, .Bezeichnung = "Adresse anlegen wenn nicht gefunden (Vorsicht Duplikate)", .Checked = False})
        '3
        lstRegeln.Add(New clRegel With {.Name = RegelNamen.ExchangeMode, .Bezeichnung = "ExchangeMode (nur wenn E-Mails doppelt)", .Checked = False})
        '4
        lstRegeln.Add(New clRegel With {.Name = RegelNamen.BeimSendenInManagerKontakt, .Bezeichnung = "E-Mails beim Senden in Manager Kontakte eintragen", .Checked = False})
        '5
        lstRegeln.Add(New clRegel With {.Name = RegelNamen.EmailsNurVonServerSenden, .Bezeichnung = "E-Mails werden vom Server versendet, nicht von den Clients.", .Checked = False})

        _Regeln = lstRegeln.ToArray
    End Sub
End Class
