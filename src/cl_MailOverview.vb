Imports TelviMex.Core
Imports Limilabs.Mail.Headers
Imports Limilabs.Mail

''' <summary>
''' Summary fields of a stored mail; cl_SYRINEXMail_Inhalt inherits them and adds body and header
''' data.
''' </summary>
Public Class cl_MailOverview
    ''' <summary>
    ''' MailArt covers inbox, outbox and spam only and has no member for deleted mail.
    ''' </summary>
    Public Enum MailArt
        Posteingang
        Postausgang
        Spam
    End Enum

    Public Property DBID As Integer
    Public Property Art As MailArt
    Public Property HatAnhaenge As Boolean
    Public Property EmpfangenAm As DateTime
    Public Property Anhaenge As String()
    Public Property AnhaengeNichtVerfuegbar As String()


    Public Property Empfaenger As String
    Public Property absender As String
    Public Property Bezeichnung As String
    Public Property UID As String

    Public Property AntwortAufMailID As Integer


End Class
