''' <summary>
''' One sender or subject filter of a mail folder. List shows the address if one is set, else the
''' subject, so an entry with both shows only the address.
''' </summary>
Public Class cl_Mail_Postfach_Ordner_FilterAdressen

    Public Property ID As Integer
    Public Property Emailadresse As String
    Public Property Betreff As String

    Public ReadOnly Property List As String
        Get
            ' In Visual Basic, Nothing compares equal to an empty string here, so unset properties
            ' count as empty.
            If _Emailadresse <> "" Then
                Return "E-Mail: " & _Emailadresse
            ElseIf _Betreff <> "" Then
                Return "Betreff: " & _Betreff
            Else
                Return ""
            End If
        End Get
    End Property

End Class
