Imports Limilabs.Mail
Imports Limilabs.Mail.Headers
Imports Limilabs.Client.SMTP
Imports System.IO
Public Class clMailFromFile

    ''' <summary>
    ''' Returns Nothing instead of throwing when the path does not exist. SendMailFormFile passes
    ''' the result on unchecked.
    ''' </summary>
    Public Function GetMailByFile(ByVal pfad As String) As Limilabs.Mail.IMail
        If File.Exists(pfad) Then
            Return New MailBuilder().CreateFromEmlFile(pfad)
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Has no existence check, so a missing path surfaces as an exception from the parser.
    ''' </summary>
    Public Function OpenMailFile(ByVal pfad As String) As String
        Dim email As Limilabs.Mail.IMail = New MailBuilder().CreateFromEmlFile(pfad)
        Return email.GetBodyAsHtml(True)
    End Function
End Class
