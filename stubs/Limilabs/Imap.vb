' Stands in for Limilabs Mail.dll (over MailKit/MimeKit): IMAP client over MailKit.Net.Imap.ImapClient.
Imports System.IO
Imports MailKit
Imports MailKit.Net.Imap
Imports MailKit.Search
Imports MimeKit

Namespace Limilabs.Client.IMAP

    Public Class Imap
        Inherits ClientBase(Of ImapClient)

        Private _folder As IMailFolder

        Public Sub New()
            MyBase.New(New ImapClient())
        End Sub

        Friend ReadOnly Property Folder As IMailFolder
            Get
                If _folder Is Nothing Then Throw New InvalidOperationException("No folder selected: call SelectInbox first.")
                Return _folder
            End Get
        End Property

        Public Sub SelectInbox()
            Service.Inbox.Open(FolderAccess.ReadWrite)
            _folder = Service.Inbox
        End Sub

        ''' <summary>All UIDs of the selected folder.</summary>
        Public Function GetAll() As List(Of Long)
            Return ToLongs(Folder.Search(SearchQuery.All))
        End Function

        Public ReadOnly Property Search As ImapSearch
            Get
                Return New ImapSearch(Me)
            End Get
        End Property

        ''' <summary>The raw message.</summary>
        Public Function GetMessageByUID(uid As Long) As Byte()
            Return ReadToEnd(Folder.GetStream(ToUid(uid)))
        End Function

        ''' <summary>The HTML and plain text body parts; an unknown UID gives both Nothing.</summary>
        Public Function GetBodyStructureByUID(uid As Long) As BodyStructure
            Dim request As New FetchRequest(MessageSummaryItems.UniqueId Or MessageSummaryItems.BodyStructure)
            Dim summary As IMessageSummary = Folder.Fetch({ToUid(uid)}, request).FirstOrDefault()
            Dim result As New BodyStructure()
            If summary IsNot Nothing Then
                If summary.HtmlBody IsNot Nothing Then result.Html = New MimeStructure(uid, summary.HtmlBody)
                If summary.TextBody IsNot Nothing Then result.Text = New MimeStructure(uid, summary.TextBody)
            End If
            Return result
        End Function

        ''' <summary>The decoded text of a body part.</summary>
        Public Function GetTextByUID(part As MimeStructure) As String
            Dim entity As MimeEntity = Folder.GetBodyPart(ToUid(part.UID), part.Part)
            Return If(TryCast(entity, TextPart)?.Text, "")
        End Function

        ''' <summary>The full names of all folders of the personal namespace, INBOX included.</summary>
        Public Function GetFolders() As List(Of String)
            ' Mail.dll returns FolderInfo objects here. This stub gives only the full-name
            ' strings, and only for the first personal namespace the server reports.
            Dim names As List(Of String) = Service.GetFolders(Service.PersonalNamespaces(0)).Select(Function(f) f.FullName).ToList()
            If Not names.Contains(Service.Inbox.FullName) Then names.Insert(0, Service.Inbox.FullName)
            Return names
        End Function

        ''' <summary>Flags the message \Deleted and expunges it.</summary>
        Public Sub DeleteMessageByUID(uid As Long)
            Dim uids As IList(Of UniqueId) = {ToUid(uid)}
            Folder.AddFlags(uids, MessageFlags.Deleted, True)
            If Service.Capabilities.HasFlag(ImapCapabilities.UidPlus) Then
                Folder.Expunge(uids)
            Else
                Folder.Expunge()
            End If
        End Sub

        Friend Shared Function ToUid(uid As Long) As UniqueId
            Return New UniqueId(CUInt(uid))
        End Function

        Friend Shared Function ToLongs(uids As IEnumerable(Of UniqueId)) As List(Of Long)
            Return uids.Select(Function(u) CLng(u.Id)).ToList()
        End Function
    End Class

    ''' <summary>Imap.Search: runs a search in the selected folder.</summary>
    Public Class ImapSearch
        Private ReadOnly _imap As Imap

        Friend Sub New(imap As Imap)
            _imap = imap
        End Sub

        ''' <summary>The UIDs of the matching messages.</summary>
        Public Function Where(expression As Expression) As List(Of Long)
            Return Imap.ToLongs(_imap.Folder.Search(expression.Query))
        End Function
    End Class

    Public Class Expression
        Friend ReadOnly Query As SearchQuery

        Private Sub New(query As SearchQuery)
            Me.Query = query
        End Sub

        ''' <summary>Messages whose Date header is on or after the day of the date.</summary>
        Public Shared Function SentSince(value As Date) As Expression
            Return New Expression(SearchQuery.SentSince(value))
        End Function

        Public Shared Function UID(range As Range) As Expression
            Return New Expression(SearchQuery.Uids(range.Uids))
        End Function
    End Class

    Public Class Range
        Friend ReadOnly Uids As UniqueIdRange

        Private Sub New(uids As UniqueIdRange)
            Me.Uids = uids
        End Sub

        ''' <summary>From that UID to the last (n:*).</summary>
        Public Shared Function From(uid As Long) As Range
            Return New Range(New UniqueIdRange(Imap.ToUid(uid), UniqueId.MaxValue))
        End Function
    End Class

    Public Class BodyStructure
        Public Property Html As MimeStructure
        Public Property Text As MimeStructure
    End Class

    ''' <summary>A body part of one message.</summary>
    Public Class MimeStructure
        Public ReadOnly Property UID As Long
        Friend ReadOnly Part As BodyPart

        Friend Sub New(uid As Long, part As BodyPart)
            Me.UID = uid
            Me.Part = part
        End Sub
    End Class

End Namespace
