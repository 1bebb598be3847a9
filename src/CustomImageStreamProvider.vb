Imports DevExpress.Office.Services

Public Class CustomImageStreamProvider
    Implements IUriStreamProvider

    Private Function IUriStreamProvider_GetStream(ByVal uri As String) As System.IO.Stream Implements IUriStreamProvider.GetStream
        ' Downloads the image file from the uri directory and 
        ' returns the image file as a System.IO.Stream object.
        ' Note: make sure to set webRequest.Credentials for this provider
        ' if the corporate web server uses NTLM or Digest authentication.
        Dim webRequest As System.Net.HttpWebRequest = CType(System.Net.HttpWebRequest.Create(uri), System.Net.HttpWebRequest)
        webRequest.UserAgent = "RichEditDocument"
        Dim webResponse As System.Net.WebResponse = webRequest.GetResponse()
        Dim stream As IO.Stream = webResponse.GetResponseStream()
        Dim memStream As New IO.MemoryStream(CInt(Math.Max(webResponse.ContentLength, 0)))
        stream.CopyTo(memStream)
        webResponse.Close()
        ' Position the cursor to the beginning of the stream for it to be 
        ' properly read at its destination (PictureEdit, RichEditDocumentServer, etc.).
        memStream.Seek(0, IO.SeekOrigin.Begin)
        Return memStream
    End Function
End Class
