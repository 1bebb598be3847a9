Imports Limilabs.Mail.Headers
Imports Limilabs.Mail

''' <summary>
''' Adds the mail body as RTF, HTML and plain text, two Limilabs IMail objects, and CC, BCC, message
''' ID and employee to the overview fields.
''' </summary>
Public Class cl_SYRINEXMail_Inhalt
    Inherits cl_MailOverview

    Public Property RTFInhalt As String
    Public Property HTMLInhalt As String
    Public Property PlainText As String
    Public Property GesamteEmail As IMail
    Public Property BeantworteteEmail As IMail
    Public Property Visuals As String()
    Public Property CC As String
    Public Property BCC As String
    Public Property MessageID As String
    Public Property MitarbeiterID As Integer
End Class
