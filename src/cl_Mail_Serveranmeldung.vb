' Plain data holder for a server address, port, user name, password and SSL/STARTTLS flags,
' without validation.
Imports DevExpress.XtraEditors

Public Class cl_Mail_Serveranmeldung
    Public Property Server As String
    Public Property Benutzer As String
    Public Property Passwort As String
    Public Property SSL As Boolean
    Public Property Port As Integer
    Public Property STARTTLS As Boolean

End Class
