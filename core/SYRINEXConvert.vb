''' <summary>Umwandlungen von Datenbankwerten: DBNull und Nothing werden "" bzw. 0.</summary>
Public Class SYRINEXConvert

    Public Shared Function ToStr(value As Object) As String
        If value Is Nothing OrElse value Is DBNull.Value Then Return ""
        Return value.ToString
    End Function

    Public Shared Function ToInt(value As Object) As Integer
        If value Is Nothing OrElse value Is DBNull.Value Then Return 0
        Return CInt(value)
    End Function

End Class
