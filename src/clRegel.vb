''' <summary>
''' One named on/off mailbox rule with display text, stored as XML.
''' </summary>
Public Class clRegel

    Public Property Bezeichnung As String
    Public Property Checked As Boolean
    Public Property Name As String

End Class
