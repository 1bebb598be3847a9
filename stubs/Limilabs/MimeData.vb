' Stands in for Limilabs Mail.dll (over MailKit/MimeKit): one MIME part (attachment or inline picture).
Imports System.IO
Imports MimeKit

Namespace Limilabs.Mail.MIME

    Public Class MimeData
        Private Shared ReadOnly InvalidChars As Char() = Path.GetInvalidFileNameChars().Concat("\/:*?""<>|").ToArray()

        ''' <summary>The wrapped part: a MimePart, or a MessagePart for an attached mail.</summary>
        Friend ReadOnly Entity As MimeEntity

        Friend Sub New(entity As MimeEntity)
            Me.Entity = entity
        End Sub

        ''' <summary>The Content-Id of the real part, kept as written (MimeKit's own setter would drop blanks, e.g. in "Bild 1.png").</summary>
        Public Property ContentId As String
            Get
                Dim header As String = Entity.Headers(HeaderId.ContentId)
                Return If(header Is Nothing, Nothing, header.Trim().TrimStart("<"c).TrimEnd(">"c))
            End Get
            Set(value As String)
                If value Is Nothing Then
                    Entity.Headers.Remove(HeaderId.ContentId)
                Else
                    Entity.Headers(HeaderId.ContentId) = "<" & value & ">"
                End If
            End Set
        End Property

        Public ReadOnly Property FileName As String
            Get
                If Entity.ContentDisposition IsNot Nothing AndAlso Entity.ContentDisposition.FileName IsNot Nothing Then Return Entity.ContentDisposition.FileName
                Return Entity.ContentType.Name
            End Get
        End Property

        ''' <summary>The file name without path and invalid characters; "attachment" plus an extension when there is none.</summary>
        Public ReadOnly Property SafeFileName As String
            Get
                Dim name As String = If(FileName, "")
                name = name.Substring(name.LastIndexOfAny({"\"c, "/"c}) + 1)
                name = New String(name.Where(Function(c) Not InvalidChars.Contains(c)).ToArray()).Trim()
                If name = "" Then
                    Dim extension As String = Nothing
                    name = "attachment"
                    If MimeTypes.TryGetExtension(Entity.ContentType.MimeType, extension) Then name &= extension
                End If
                Return name
            End Get
        End Property

        ''' <summary>The decoded content (an attached mail as its .eml bytes).</summary>
        Public ReadOnly Property Data As Byte()
            Get
                Using stream As New MemoryStream()
                    If TypeOf Entity Is MessagePart Then
                        DirectCast(Entity, MessagePart).Message.WriteTo(stream)
                    ElseIf DirectCast(Entity, MimePart).Content IsNot Nothing Then
                        DirectCast(Entity, MimePart).Content.DecodeTo(stream)
                    End If
                    Return stream.ToArray()
                End Using
            End Get
        End Property
    End Class

End Namespace
