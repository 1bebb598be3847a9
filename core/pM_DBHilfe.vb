''' <summary>
''' Lesen von Feldern aus DataRows mit Vorgabewert: DBNull und Nothing geben den Vorgabewert.
''' </summary>
Public Module pM_DBHilfe

    Public Function GetValueString(value As Object, StandardWert As String) As String
        If value Is Nothing OrElse value Is DBNull.Value Then Return StandardWert
        Return value.ToString
    End Function

    ''' <summary>Ein Wert, der keine Zahl ist, gibt ebenfalls den Vorgabewert.</summary>
    Public Function GetValueInteger(value As Object, StandardWert As Integer) As Integer
        If value Is Nothing OrElse value Is DBNull.Value Then Return StandardWert
        If TypeOf value Is String Then
            Dim i As Integer
            If Integer.TryParse(CStr(value).Trim, i) Then Return i
            Return StandardWert
        End If
        Try
            Return SYRINEXConvert.ToInt(value)
        Catch
            Return StandardWert
        End Try
    End Function

    ''' <summary>
    ''' Boolean wird übernommen, Zahlen (TINYINT/BIT) sind wahr, wenn ungleich 0. Text "True"/"False"
    ''' oder eine Zahl als Text wird ebenso gelesen; alles andere gibt den Vorgabewert.
    ''' </summary>
    Public Function GetValueBoolean(value As Object, StandardWert As Boolean) As Boolean
        If value Is Nothing OrElse value Is DBNull.Value Then Return StandardWert
        If TypeOf value Is Boolean Then Return CBool(value)
        Select Case Type.GetTypeCode(value.GetType)
            Case TypeCode.Byte, TypeCode.SByte, TypeCode.Int16, TypeCode.UInt16, TypeCode.Int32,
                 TypeCode.UInt32, TypeCode.Int64, TypeCode.UInt64, TypeCode.Single, TypeCode.Double, TypeCode.Decimal
                Return Convert.ToDecimal(value) <> 0
        End Select
        If TypeOf value Is Byte() Then
            ' BIT-Spalten kommen bei manchen Treibern als Byte-Array.
            Dim b() As Byte = CType(value, Byte())
            Return b.Any(Function(x) x <> 0)
        End If
        Dim s As String = value.ToString.Trim
        Dim bo As Boolean
        If Boolean.TryParse(s, bo) Then Return bo
        Dim d As Decimal
        If Decimal.TryParse(s, d) Then Return d <> 0
        Return StandardWert
    End Function

End Module
