' Stands in for DevExpress.XtraRichEdit.API.Native (Document, DocumentRange, DocumentPosition,
' SearchOptions) of the DevExpress rich-text engine.
' A plain stand-in, not a word processor: the document is its plain text only. Formatting and
' pictures are not kept. All reading and writing of RTF and HTML happens in this file:
' RTF is read through RtfPipe to HTML, HTML is read by dropping its tags, and both are written
' plainly from the text. Line breaks in the text are always vbCrLf.
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions
Imports RtfPipe

Namespace DevExpress.XtraRichEdit.API.Native

    Public Enum SearchOptions
        None = 0
    End Enum

    ''' <summary>An offset in the document's text.</summary>
    Public Class DocumentPosition
        Friend ReadOnly Offset As Integer

        Friend Sub New(offset As Integer)
            Me.Offset = offset
        End Sub
    End Class

    ''' <summary>A stretch of the text. Start stays a plain offset, so it can still be used after
    ''' the range was deleted.</summary>
    Public Class DocumentRange
        Public ReadOnly Property Start As DocumentPosition
        Public ReadOnly Property Length As Integer

        Friend Sub New(start As Integer, length As Integer)
            Me.Start = New DocumentPosition(start)
            Me.Length = length
        End Sub
    End Class

    Public Class Document
        ''' <summary>The whole model: the document's plain text.</summary>
        Friend Inhalt As String = ""
        Private caret As New DocumentPosition(0)

        Public Property CaretPosition As DocumentPosition
            Get
                Return caret
            End Get
            Set(value As DocumentPosition)
                caret = CreatePosition(value.Offset)
            End Set
        End Property

        Public ReadOnly Property RtfText As String
            Get
                Return TextZuRtf(Inhalt)
            End Get
        End Property

        Public Function CreatePosition(position As Integer) As DocumentPosition
            If position < 0 Or position > Inhalt.Length Then Throw New ArgumentOutOfRangeException(NameOf(position))
            Return New DocumentPosition(position)
        End Function

        ''' <summary>Every occurrence, ordinal (case-sensitive), not overlapping.</summary>
        Public Function FindAll(text As String, options As SearchOptions) As DocumentRange()
            Dim orte As New List(Of DocumentRange)
            If String.IsNullOrEmpty(text) Then Return orte.ToArray
            Dim i As Integer = Inhalt.IndexOf(text, StringComparison.Ordinal)
            While i >= 0
                orte.Add(New DocumentRange(i, text.Length))
                i = Inhalt.IndexOf(text, i + text.Length, StringComparison.Ordinal)
            End While
            Return orte.ToArray
        End Function

        Public Sub Delete(range As DocumentRange)
            Inhalt = Inhalt.Remove(range.Start.Offset, range.Length)
        End Sub

        Public Sub InsertText(pos As DocumentPosition, text As String)
            Inhalt = Inhalt.Insert(pos.Offset, Zeilen(text))
        End Sub

        Public Sub InsertRtfText(pos As DocumentPosition, rtf As String)
            Inhalt = Inhalt.Insert(pos.Offset, RtfZuText(rtf))
        End Sub

        ''' <summary>An inserted HTML piece keeps its trailing line breaks, so that e.g. a header
        ''' ending in &lt;br/&gt; stays apart from the text after it.</summary>
        Public Sub InsertHtmlText(pos As DocumentPosition, html As String)
            Inhalt = Inhalt.Insert(pos.Offset, HtmlZuText(html, False))
        End Sub

        Public Sub AppendText(text As String)
            Inhalt &= Zeilen(text)
        End Sub

        Public Sub AppendRtfText(rtf As String)
            Inhalt &= RtfZuText(rtf)
        End Sub

        Public Sub ReplaceAll(find As String, replace As String, options As SearchOptions)
            If String.IsNullOrEmpty(find) Then Return
            Inhalt = Inhalt.Replace(find, Zeilen(replace))
        End Sub

        ' ---- the conversions ----

        ''' <summary>Any line break (CRLF, CR, LF) becomes vbCrLf.</summary>
        Friend Shared Function Zeilen(text As String) As String
            If text Is Nothing Then Return ""
            Return Regex.Replace(text, "\r\n|\r|\n", vbCrLf)
        End Function

        ''' <summary>RTF through RtfPipe to HTML, then that HTML to text. A string that is not RTF
        ''' at all is taken as plain text.</summary>
        Friend Shared Function RtfZuText(rtf As String) As String
            If String.IsNullOrWhiteSpace(rtf) Then Return ""
            If Not rtf.TrimStart().StartsWith("{\rtf") Then Return Zeilen(rtf)
            Dim settings As New RtfHtmlSettings With {.ImageUriGetter = Function(p) ""}
            Return HtmlZuText(RtfPipe.Rtf.ToHtml(New RtfSource(New StringReader(rtf)), settings), True)
        End Function

        ''' <summary>Tags dropped; line breaks for &lt;br&gt;, &lt;/p&gt;, &lt;/div&gt;,
        ''' &lt;/tr&gt;; head, style and script dropped with their contents; whitespace
        ''' collapsed as a browser does; entities decoded.</summary>
        Friend Shared Function HtmlZuText(html As String, schlussUmbruecheWeg As Boolean) As String
            If String.IsNullOrEmpty(html) Then Return ""
            Dim t As String = Regex.Replace(html, "<!--.*?-->|<(head|style|script)\b[^>]*>.*?</\1\s*>", "", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            t = Regex.Replace(t, "[ \t\r\n\f]+", " ")
            ' A block end (marked by ChrW(1) first) breaks the line as a browser does: nested block
            ' ends give one break, and none right after a <br>, so RtfPipe's empty paragraph
            ' <p><br></p> is one empty line. RtfPipe's tab stop span becomes a tab.
            t = Regex.Replace(t, "<br\b[^>]*>", vbLf, RegexOptions.IgnoreCase)
            t = Regex.Replace(t, "</(p|div|tr)\s*>", ChrW(1), RegexOptions.IgnoreCase)
            t = Regex.Replace(t, "<span\b[^>]*display:\s*inline-block[^>]*>\s*</span>", vbTab, RegexOptions.IgnoreCase)
            t = Regex.Replace(t, "<[^>]*>", "")
            t = Regex.Replace(t, "\x01( ?\x01)+", ChrW(1))
            t = Regex.Replace(t, "\n ?\x01", vbLf).Replace(ChrW(1), vbLf)
            t = WebUtility.HtmlDecode(t).Replace(ChrW(160), " ")
            t = Regex.Replace(t, " *\n *", vbLf).Trim(" "c)
            If schlussUmbruecheWeg Then t = t.TrimEnd(vbLf(0))
            Return t.Replace(vbLf, vbCrLf)
        End Function

        ''' <summary>The text written plainly as RTF: \ { } escaped, \par for line breaks,
        ''' \tab for tabs, non-ASCII as \uN?.</summary>
        Friend Shared Function TextZuRtf(text As String) As String
            Dim sb As New StringBuilder("{\rtf1\ansi\deff0{\fonttbl{\f0 Arial;}}\f0 ")
            For Each c As Char In Zeilen(text).Replace(vbCrLf, vbLf)
                Select Case c
                    Case "\"c, "{"c, "}"c : sb.Append("\"c).Append(c)
                    Case ChrW(10) : sb.Append("\par" & vbCrLf)
                    Case ChrW(9) : sb.Append("\tab ")
                    Case Else
                        Dim n As Integer = AscW(c)
                        If n < 128 Then
                            sb.Append(c)
                        Else
                            sb.Append("\u").Append(If(n > 32767, n - 65536, n)).Append("?"c)
                        End If
                End Select
            Next
            Return sb.Append("}").ToString
        End Function

        ''' <summary>The text HTML-encoded, &lt;br&gt; for line breaks, in &lt;html&gt;&lt;body&gt;.</summary>
        Friend Shared Function TextZuHtml(text As String) As String
            Dim teile() As String = Zeilen(text).Split({vbCrLf}, StringSplitOptions.None)
            Return "<html><body>" & String.Join("<br>", teile.Select(Function(z) WebUtility.HtmlEncode(z))) & "</body></html>"
        End Function
    End Class

End Namespace
