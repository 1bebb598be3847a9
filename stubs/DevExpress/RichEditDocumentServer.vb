' Stands in for DevExpress.XtraRichEdit.RichEditDocumentServer and RichEditControl of the
' DevExpress rich-text engine: a plain stand-in whose document is its plain text only, with no
' formatting and no pictures (see Document.vb for how RTF and HTML are read and written).
Imports DevExpress.XtraRichEdit.API.Native

Namespace DevExpress.XtraRichEdit

    Public Class RichEditDocumentServer
        Public ReadOnly Property Document As New Document

        Public Property Text As String
            Get
                Return Document.Inhalt
            End Get
            Set(value As String)
                Document.Inhalt = Document.Zeilen(value)
            End Set
        End Property

        Public Property RtfText As String
            Get
                Return Document.RtfText
            End Get
            Set(value As String)
                Document.Inhalt = Document.RtfZuText(value)
            End Set
        End Property

        Public Property HtmlText As String
            Get
                Return Document.TextZuHtml(Document.Inhalt)
            End Get
            Set(value As String)
                Document.Inhalt = Document.HtmlZuText(value, True)
            End Set
        End Property
    End Class

    ''' <summary>Stands in for the editor control; here it is the same plain document.</summary>
    Public Class RichEditControl
        Inherits RichEditDocumentServer
    End Class

End Namespace
