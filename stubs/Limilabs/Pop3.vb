' Stands in for Limilabs Mail.dll (over MailKit/MimeKit): POP3 client over MailKit.Net.Pop3.Pop3Client.
Imports System.IO
Imports MailKit.Net.Pop3

Namespace Limilabs.Client.POP3

    Public Class Pop3
        Inherits ClientBase(Of Pop3Client)

        Private _uids As IList(Of String)

        Public Sub New()
            MyBase.New(New Pop3Client())
            AddHandler Service.Connected, Sub(sender, e) _uids = Nothing
        End Sub

        ''' <summary>The UIDL list.</summary>
        Public Function GetAll() As List(Of String)
            _uids = Service.GetMessageUids()
            Return _uids.ToList()
        End Function

        Public Function GetMessageByUID(uid As String) As Byte()
            Return ReadToEnd(Service.GetStream(IndexOf(uid)))
        End Function

        ''' <summary>Marks the message for deletion; the server deletes it at QUIT (Close/Dispose).</summary>
        Public Sub DeleteMessageByUID(uid As String)
            Service.DeleteMessage(IndexOf(uid))
        End Sub

        Private Function IndexOf(uid As String) As Integer
            If _uids Is Nothing OrElse Not _uids.Contains(uid) Then _uids = Service.GetMessageUids()
            Dim index As Integer = _uids.IndexOf(uid)
            If index < 0 Then Throw New ArgumentException("No message with UID " & uid & ".", NameOf(uid))
            Return index
        End Function
    End Class

End Namespace
