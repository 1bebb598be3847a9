Imports System.Globalization

''' <summary>
''' Umwandlungen von Datenbankwerten: DBNull und Nothing werden zu "" bzw. 0, nie zu einer
''' Ausnahme.
''' </summary>
Public NotInheritable Class SYRINEXConvert

    Private Sub New()
    End Sub

    Public Shared Function ToStr(value As Object) As String
        If value Is Nothing OrElse value Is DBNull.Value Then Return ""
        Return value.ToString
    End Function

    ''' <summary>
    ''' Zahlen werden kaufmännisch gerundet, True wird 1, Text wird als Zahl gelesen (erst
    ''' invariant, dann deutsch). Alles, was keine Zahl ergibt oder nicht in Integer passt, wird 0.
    ''' </summary>
    Public Shared Function ToInt(value As Object) As Integer
        If value Is Nothing OrElse value Is DBNull.Value Then Return 0
        Try
            Select Case Type.GetTypeCode(value.GetType)
                Case TypeCode.Boolean
                    Return If(CBool(value), 1, 0)
                Case TypeCode.Byte, TypeCode.SByte, TypeCode.Int16, TypeCode.UInt16, TypeCode.Int32,
                     TypeCode.UInt32, TypeCode.Int64, TypeCode.UInt64
                    Return Convert.ToInt32(value)
                Case TypeCode.Single, TypeCode.Double, TypeCode.Decimal
                    Return CInt(Math.Round(Convert.ToDecimal(value), MidpointRounding.AwayFromZero))
                Case TypeCode.String, TypeCode.Char
                    Dim s As String = value.ToString.Trim
                    Dim i As Integer
                    If Integer.TryParse(s, NumberStyles.Integer, CultureInfo.InvariantCulture, i) Then Return i
                    Dim d As Decimal
                    If Decimal.TryParse(s, NumberStyles.Number, CultureInfo.InvariantCulture, d) OrElse
                       Decimal.TryParse(s, NumberStyles.Number, CultureInfo.GetCultureInfo("de-DE"), d) Then
                        Return CInt(Math.Round(d, MidpointRounding.AwayFromZero))
                    End If
                    Return 0
                Case Else
                    Return Convert.ToInt32(value)
            End Select
        Catch
            Return 0
        End Try
    End Function

End Class
