Imports Limilabs.Mail
Imports Limilabs.Mail.Headers
Public Class clMailsConverter
    ''' <summary>
    ''' Flattens a parsed IMail into cl_SYRINEXMail_Inhalt. It copies the subject (or "leer"), the
    ''' From addresses and rendered To/CC lists joined by ";", the message ID, an attachment flag
    ''' and the date. The full IMail is kept in GesamteEmail.
    ''' </summary>
    Public Function MailtoSYRINEXMail(ByVal email As Limilabs.Mail.IMail, ByVal UID As String) As cl_SYRINEXMail_Inhalt
        Dim SYRINEXMail As New cl_SYRINEXMail_Inhalt
        SYRINEXMail.UID = UID
        If email.Subject IsNot Nothing Then
            SYRINEXMail.Bezeichnung = email.Subject
        Else
            SYRINEXMail.Bezeichnung = "leer"
        End If

        If email.From IsNot Nothing Then
            For Each e In email.From

                SYRINEXMail.absender &= e.Address & ";"

            Next
        Else
            SYRINEXMail.absender = ""
        End If
        If SYRINEXMail.absender.Length > 3 AndAlso SYRINEXMail.absender.Substring(SYRINEXMail.absender.Length - 1) = ";" Then SYRINEXMail.absender = SYRINEXMail.absender.Remove(SYRINEXMail.absender.Length - 1)
        ' When there are no From addresses, the rendered Sender header is used instead.
        If SYRINEXMail.absender = "" Then
            SYRINEXMail.absender = email.Sender.Render
        End If
        ' Render keeps display names, unlike the bare Address used for From above.
        If email.To IsNot Nothing AndAlso email.To.Count > 0 Then
            For i As Integer = 0 To email.To.Count - 1
                SYRINEXMail.Empfaenger &= email.To(i).Render & ";"
            Next
            If SYRINEXMail.Empfaenger.Substring(SYRINEXMail.Empfaenger.Length - 1) = ";" Then SYRINEXMail.Empfaenger = SYRINEXMail.Empfaenger.Remove(SYRINEXMail.Empfaenger.Length - 1)
        End If
        If email.Cc IsNot Nothing AndAlso email.Cc.Count > 0 Then SYRINEXMail.CC = String.Join(";", email.Cc.Select(Function(a) a.Render))
        If email.MessageID IsNot Nothing Then
            SYRINEXMail.MessageID = email.MessageID
        End If


        ' NonVisuals are the non-inline parts, so only real attachments set HatAnhaenge.
        If email.NonVisuals.Count > 0 Then SYRINEXMail.HatAnhaenge = True
        If email.Date.HasValue Then SYRINEXMail.EmpfangenAm = email.Date.Value
        SYRINEXMail.GesamteEmail = email
        Return SYRINEXMail
    End Function
    ''' <summary>
    ''' Builds an outgoing IMail. If BeantworteteEmail is set, the builder comes from that mail's
    ''' Reply so it carries the reply context; otherwise the sender is the account address and name.
    ''' The result is also written back into the ByRef Mail.GesamteEmail.
    ''' </summary>
    Public Function SYRINEXMailToiMail(ByRef Mail As cl_SYRINEXMail_Inhalt, Von As String, VonEmail As String) As Limilabs.Mail.IMail
        Dim builder As New MailBuilder

        If Not Mail.BeantworteteEmail Is Nothing Then
            builder = Mail.BeantworteteEmail.Reply.Reply(VonEmail)

        Else
            builder.From.Add(New MailBox(VonEmail, Von))

        End If
        Dim ListeEmpfaenger() As String = Mail.Empfaenger.Split(New String() {";"}, StringSplitOptions.RemoveEmptyEntries)
        ' Cleared because a reply builder arrives with recipients already filled in. The lists are
        ' then rebuilt only from the ";"-separated Empfaenger and CC strings.
        builder.To.Clear()
        For Each e In ListeEmpfaenger
            If e <> "" Then builder.To.Add(New MailBox(e.Trim))
        Next
        builder.CC.Clear()
        If Not Mail.CC Is Nothing Then
            For Each e In Mail.CC.Split(New String() {";"}, StringSplitOptions.RemoveEmptyEntries)
                If e <> "" Then builder.Cc.Add(New MailBox(e.Trim))
            Next
        End If

        builder.Subject = Mail.Bezeichnung
        builder.Html = Mail.HTMLInhalt

        For Each e In Mail.Visuals
            Dim visu As Limilabs.Mail.MIME.MimeData = builder.AddVisual(e)
            ' The Content-ID is the bare file name, so the HTML can refer to it. For example,
            ' "C:\bilder\logo.png" gets the ID "logo.png".
            visu.ContentId = IO.Path.GetFileName(e)

        Next

        If Not Mail.Anhaenge Is Nothing Then
            For Each e In Mail.Anhaenge
                builder.AddAttachment(e)
            Next
        End If


        Dim email As Limilabs.Mail.IMail = builder.Create()

        Mail.GesamteEmail = email

        Return email
    End Function
End Class
