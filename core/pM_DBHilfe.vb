''' <summary>Felder aus DataRows lesen: DBNull und Nothing geben den Vorgabewert.</summary>
Public Module pM_DBHilfe

    Public Function GetValueString(value As Object, StandardWert As String) As String
        If value Is Nothing OrElse value Is DBNull.Value Then Return StandardWert
        Return value.ToString
    End Function

    Public Function GetValueInteger(value As Object, StandardWert As Integer) As Integer
        If value Is Nothing OrElse value Is DBNull.Value Then Return StandardWert
        Return CInt(value)
    End Function

    ''' <summary>Flags kommen als Boolean oder als Zahl (TINYINT/BIT): ungleich 0 ist wahr.</summary>
    Public Function GetValueBoolean(value As Object, StandardWert As Boolean) As Boolean
        If value Is Nothing OrElse value Is DBNull.Value Then Return StandardWert
        Return CBool(value)
    End Function

End Module
