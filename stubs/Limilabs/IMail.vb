' Stands in for Limilabs Mail.dll (over MailKit/MimeKit): a parsed or built mail, wrapping a MimeKit.MimeMessage.
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions
Imports Limilabs.Mail.Headers
Imports Limilabs.Mail.MIME
Imports MimeKit

Namespace Limilabs.Mail

    Public Interface IMail
        ReadOnly Property Subject As String
        ReadOnly Property [From] As List(Of MailBox)
        ReadOnly Property Sender As MailBox
        ReadOnly Property [To] As List(Of MailAddress)
        ReadOnly Property Cc As List(Of MailAddress)
        ReadOnly Property MessageID As String
        ReadOnly Property NonVisuals As List(Of MimeData)
        Property [Date] As Date?
        ReadOnly Property IsHtml As Boolean
        ReadOnly Property IsRtf As Boolean
        ReadOnly Property Rtf As String
        ReadOnly Property Text As String
        Function GetBodyAsHtml(createFromText As Boolean) As String
        Function GetBodyAsText() As String
        Sub Save(path As String)
        Function Reply() As ReplyBuilder
    End Interface

    Friend Class MimeMail
        Implements IMail

        Friend ReadOnly Message As MimeMessage

        Friend Sub New(message As MimeMessage)
            Me.Message = message
        End Sub

        Public ReadOnly Property Subject As String Implements IMail.Subject
            Get
                Return Message.Subject
            End Get
        End Property

        Public ReadOnly Property [From] As List(Of MailBox) Implements IMail.From
            Get
                Return Message.From.Mailboxes.Select(AddressOf MailAddress.FromMimeKit).ToList()
            End Get
        End Property

        ''' <summary>The Sender header, else the first From mailbox, else Nothing.</summary>
        Public ReadOnly Property Sender As MailBox Implements IMail.Sender
            Get
                Dim mailbox As MailboxAddress = If(Message.Sender, Message.From.Mailboxes.FirstOrDefault())
                Return If(mailbox Is Nothing, Nothing, MailAddress.FromMimeKit(mailbox))
            End Get
        End Property

        Public ReadOnly Property [To] As List(Of MailAddress) Implements IMail.To
            Get
                Return Message.To.Mailboxes.Select(Function(m) CType(MailAddress.FromMimeKit(m), MailAddress)).ToList()
            End Get
        End Property

        Public ReadOnly Property Cc As List(Of MailAddress) Implements IMail.Cc
            Get
                Return Message.Cc.Mailboxes.Select(Function(m) CType(MailAddress.FromMimeKit(m), MailAddress)).ToList()
            End Get
        End Property

        Public ReadOnly Property MessageID As String Implements IMail.MessageID
            Get
                Return Message.MessageId
            End Get
        End Property

        ''' <summary>Parts marked as attachment, attached mails, and non-text parts outside a multipart/related.</summary>
        Public ReadOnly Property NonVisuals As List(Of MimeData) Implements IMail.NonVisuals
            Get
                Dim list As New List(Of MimeData)
                CollectNonVisuals(Message.Body, False, list)
                Return list
            End Get
        End Property

        Private Shared Sub CollectNonVisuals(entity As MimeEntity, isVisual As Boolean, list As List(Of MimeData))
            If TypeOf entity Is Multipart Then
                Dim related As MultipartRelated = TryCast(entity, MultipartRelated)
                For Each child As MimeEntity In DirectCast(entity, Multipart)
                    ' In a multipart/related everything but the root (the body) is a visual.
                    CollectNonVisuals(child, isVisual OrElse (related IsNot Nothing AndAlso child IsNot related.Root), list)
                Next
            ElseIf TypeOf entity Is MessagePart Then
                list.Add(New MimeData(entity))
            ElseIf TypeOf entity Is MimePart Then
                If entity.IsAttachment OrElse Not (isVisual OrElse TypeOf entity Is TextPart OrElse IsRtfPart(entity)) Then list.Add(New MimeData(entity))
            End If
        End Sub

        ''' <summary>Nothing when the mail has no Date header; setting Nothing removes it.</summary>
        Public Property [Date] As Date? Implements IMail.Date
            Get
                If Not Message.Headers.Contains(HeaderId.Date) OrElse Message.Date = DateTimeOffset.MinValue Then Return Nothing
                Return Message.Date.LocalDateTime
            End Get
            Set(value As Date?)
                If value.HasValue Then
                    Message.Date = New DateTimeOffset(value.Value)
                Else
                    Message.Headers.Remove(HeaderId.Date)
                End If
            End Set
        End Property

        Public ReadOnly Property IsHtml As Boolean Implements IMail.IsHtml
            Get
                Return Message.HtmlBody IsNot Nothing
            End Get
        End Property

        Public ReadOnly Property IsRtf As Boolean Implements IMail.IsRtf
            Get
                Return RtfPart IsNot Nothing
            End Get
        End Property

        Public ReadOnly Property Rtf As String Implements IMail.Rtf
            Get
                Dim part As MimePart = RtfPart
                If part Is Nothing Then Return Nothing
                If TypeOf part Is TextPart Then Return DirectCast(part, TextPart).Text
                Using stream As New MemoryStream()
                    part.Content.DecodeTo(stream)
                    Return Encoding.GetEncoding(28591).GetString(stream.ToArray())
                End Using
            End Get
        End Property

        ''' <summary>The first text/rtf or application/rtf part that is not an attachment.</summary>
        Private ReadOnly Property RtfPart As MimePart
            Get
                Return Message.BodyParts.OfType(Of MimePart)().FirstOrDefault(Function(p) Not p.IsAttachment AndAlso IsRtfPart(p))
            End Get
        End Property

        Private Shared Function IsRtfPart(entity As MimeEntity) As Boolean
            Return entity.ContentType.IsMimeType("text", "rtf") OrElse entity.ContentType.IsMimeType("application", "rtf")
        End Function

        Public ReadOnly Property Text As String Implements IMail.Text
            Get
                Return If(Message.TextBody, "")
            End Get
        End Property

        ''' <summary>The HTML body; without one and with createFromText, the text body HTML-escaped with &lt;br&gt; line breaks.</summary>
        Public Function GetBodyAsHtml(createFromText As Boolean) As String Implements IMail.GetBodyAsHtml
            If Message.HtmlBody IsNot Nothing Then Return Message.HtmlBody
            If Not createFromText OrElse Message.TextBody Is Nothing Then Return ""
            Return WebUtility.HtmlEncode(Message.TextBody).Replace(vbCrLf, "<br>").Replace(vbLf, "<br>").Replace(vbCr, "<br>")
        End Function

        ''' <summary>The text body, else the HTML body with its tags stripped, else "".</summary>
        Public Function GetBodyAsText() As String Implements IMail.GetBodyAsText
            If Message.TextBody IsNot Nothing Then Return Message.TextBody
            If Message.HtmlBody Is Nothing Then Return ""
            Dim html As String = Regex.Replace(Message.HtmlBody, "<(head|script|style)\b.*?</\1\s*>", "", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            html = Regex.Replace(html, "<br\b[^>]*>|</p\s*>|</div\s*>|</tr\s*>", vbCrLf, RegexOptions.IgnoreCase)
            html = Regex.Replace(html, "<[^>]*>", "")
            Return WebUtility.HtmlDecode(html).Trim()
        End Function

        Public Sub Save(path As String) Implements IMail.Save
            Message.WriteTo(path)
        End Sub

        Public Function Reply() As ReplyBuilder Implements IMail.Reply
            Return New ReplyBuilder(Message)
        End Function
    End Class

    ''' <summary>Makes a MailBuilder prefilled as a reply to a mail.</summary>
    Public Class ReplyBuilder
        Private ReadOnly _original As MimeMessage

        Friend Sub New(original As MimeMessage)
            _original = original
        End Sub

        ''' <summary>From = fromAddress, To = the original Reply-To or From, Subject "Re: ...", In-Reply-To and References set.</summary>
        Public Function Reply(fromAddress As String) As MailBuilder
            ' Mail.dll's ReplyBuilder also quotes the original body into the reply through its
            ' reply templates. This stub fills in only From, To, Subject, In-Reply-To and
            ' References, so the Html of the returned builder stays unset.
            Dim builder As New MailBuilder()
            builder.From.Add(New MailBox(fromAddress))
            Dim recipients = If(_original.ReplyTo.Mailboxes.Any(), _original.ReplyTo.Mailboxes, _original.From.Mailboxes)
            builder.To.AddRange(recipients.Select(Function(m) CType(MailAddress.FromMimeKit(m), MailAddress)))
            Dim subject As String = If(_original.Subject, "")
            builder.Subject = If(subject.StartsWith("Re:", StringComparison.OrdinalIgnoreCase), subject, "Re: " & subject)
            If _original.MessageId IsNot Nothing Then
                builder.InReplyTo = _original.MessageId
                builder.References.AddRange(_original.References)
                builder.References.Add(_original.MessageId)
            End If
            Return builder
        End Function
    End Class

End Namespace
