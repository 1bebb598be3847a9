Imports System.IO
Imports RtfPipe

''' <summary>
''' Turns a mail's RTF body into HTML for sending (see clMailsSenden.SendMail). Each embedded
''' picture is saved as a file under the temp folder; its full path goes into embeddedimages and
''' the HTML names it as "cid:" &amp; its file name, the Content-ID that
''' clMailsConverter.SYRINEXMailToiMail gives each Visual.
''' </summary>
Public Class clRTFMail2HTML

    ''' <summary>The HTML body, set by Export.</summary>
    Public html As String = ""

    Private ReadOnly rtfInhalt As String
    Private ReadOnly bilder As List(Of String)

    ''' <summary>
    ''' base64data is kept for the callers' signature only: pictures go out as files, so it is
    ''' neither read nor written.
    ''' </summary>
    Public Sub New(rtf As String, ByRef base64data As String, embeddedimages As List(Of String))
        rtfInhalt = rtf
        bilder = embeddedimages
    End Sub

    Public Sub Export()
        Dim settings As RtfHtmlSettings = New RtfHtmlSettings().WithFullDocument()
        settings.ImageUriGetter = AddressOf BildSpeichern
        html = Rtf.ToHtml(New RtfSource(New StringReader(rtfInhalt)), settings)
    End Sub

    ''' <summary>
    ''' Writes one picture to a new file in the temp folder and returns the URI the HTML uses.
    ''' </summary>
    Private Function BildSpeichern(bild As Picture) As String
        Dim datei As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & BildEndung(bild.MimeType()))
        File.WriteAllBytes(datei, bild.Bytes)
        If bilder IsNot Nothing Then bilder.Add(datei)
        Return "cid:" & Path.GetFileName(datei)
    End Function

    ''' <summary>
    ''' The file extension for a picture's MIME type, e.g. "image/png" gives ".png".
    ''' </summary>
    Private Shared Function BildEndung(mimeType As String) As String
        Select Case If(mimeType, "").ToLowerInvariant()
            Case "image/jpeg" : Return ".jpg"
            Case "image/png" : Return ".png"
            Case "image/bmp" : Return ".bmp"
            Case "image/gif" : Return ".gif"
            Case "image/x-emf", "image/emf" : Return ".emf"
            Case "windows/metafile", "image/x-wmf", "image/wmf" : Return ".wmf"
            Case "image/x-pict" : Return ".pict"
            Case Else : Return ".bin"
        End Select
    End Function
End Class
