' Stands in for Limilabs Mail.dll (over MailKit/MimeKit): builds mails and reads .eml data.
Imports System.IO
Imports Limilabs.Mail.Headers
Imports Limilabs.Mail.MIME
Imports MimeKit
Imports MimeKit.Utils

Namespace Limilabs.Mail

    Public Interface IMailBuilder
        Function CreateFromEml(data As Byte()) As IMail
    End Interface

    Public Class MailBuilder
        Implements IMailBuilder

        Private ReadOnly _body As New BodyBuilder()

        Public ReadOnly Property [From] As New List(Of MailBox)
        Public ReadOnly Property [To] As New List(Of MailAddress)
        Public ReadOnly Property Cc As New List(Of MailAddress)
        Public Property Subject As String
        Public Property Html As String

        ''' <summary>Set by ReplyBuilder.</summary>
        Friend Property InReplyTo As String
        Friend ReadOnly Property References As New List(Of String)

        ''' <summary>Adds an inline picture (a related part of the HTML body); set ContentId on the result to match the HTML.</summary>
        Public Function AddVisual(path As String) As MimeData
            Dim visual As MimeEntity = _body.LinkedResources.Add(path)
            visual.ContentId = MimeUtils.GenerateMessageId()
            Return New MimeData(visual)
        End Function

        Public Function AddAttachment(path As String) As MimeData
            Return New MimeData(_body.Attachments.Add(path))
        End Function

        Public Function Create() As IMail
            Dim message As New MimeMessage()
            message.From.AddRange([From].Select(Function(m) m.ToMimeKit()))
            message.To.AddRange([To].Select(Function(m) m.ToMimeKit()))
            message.Cc.AddRange(Cc.Select(Function(m) m.ToMimeKit()))
            message.Subject = If(Subject, "")
            message.Date = DateTimeOffset.Now
            message.MessageId = MimeUtils.GenerateMessageId()
            If InReplyTo IsNot Nothing Then message.InReplyTo = InReplyTo
            message.References.AddRange(References)
            ' Only an HTML body is built. Mail.dll's MailBuilder also takes a plain-text body
            ' through its Text property, which this stub lacks.
            _body.HtmlBody = Html
            message.Body = _body.ToMessageBody()
            Return New MimeMail(message)
        End Function

        Public Function CreateFromEml(data As Byte()) As IMail Implements IMailBuilder.CreateFromEml
            Using stream As New MemoryStream(data)
                Return New MimeMail(MimeMessage.Load(stream))
            End Using
        End Function

        Public Function CreateFromEmlFile(path As String) As IMail
            Return New MimeMail(MimeMessage.Load(path))
        End Function
    End Class

End Namespace
