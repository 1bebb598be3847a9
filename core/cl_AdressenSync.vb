Imports System.Data.SqlClient

''' <summary>
''' Abgleich der Adressen des Managers (db.Fremd) mit den lokalen Adressen der Ticket-Datenbank.
''' </summary>
Public Class cl_AdressenSync

    ''' <summary>
    ''' Übernimmt die Manager-Adresse mit adressen.adresse = FremdAdresse einmalig in die lokale
    ''' Tabelle adressen (Fremd_ID = diese Nummer) und gibt die lokale ID zurück. Gibt es schon eine
    ''' lokale Zeile mit dieser Fremd_ID, wird deren ID zurückgegeben. Suchbegriff: Suchbegriff der
    ''' neuen lokalen Zeile; leer = der des Managers (fehlt der, der Name). 0, wenn die Nummer keine
    ''' Zahl ist, kein Manager eingerichtet ist oder der Manager die Adresse nicht kennt.
    ''' </summary>
    Public Function adresse_uebernehmen(FremdAdresse As String, Suchbegriff As String) As Integer
        Try
            Dim FremdID As Integer
            If Integer.TryParse(If(FremdAdresse, "").Trim, FremdID) = False OrElse FremdID <= 0 Then
                SYRINEXLog.Write(String.Format("adresse_uebernehmen: ungültige Manager-Adresse '{0}'", FremdAdresse), Me)
                Return 0
            End If

            Dim lokal As DataTable = db.Ticket.SQLausführen("Select ID from adressen where Fremd_ID=@Fremd_ID Order By ID",
                {New SqlParameter With {.ParameterName = "@Fremd_ID", .Value = FremdID}})
            If lokal.Rows.Count > 0 Then Return SYRINEXConvert.ToInt(lokal.Rows(0)(0))

            If db.Fremd Is Nothing Then
                SYRINEXLog.Write("adresse_uebernehmen: keine Manager-Datenbank eingerichtet", Me)
                Return 0
            End If
            Dim fremd As DataTable = db.Fremd.SQLausführen("Select adresse,Suchbegriff,Name1,Name2,[E-Mail] from adressen where adresse=@adresse",
                {New SqlParameter With {.ParameterName = "@adresse", .Value = FremdID}})
            If fremd.Rows.Count = 0 Then
                SYRINEXLog.Write(String.Format("adresse_uebernehmen: Manager-Adresse {0} nicht gefunden", FremdID), Me)
                Return 0
            End If

            Dim r As DataRow = fremd.Rows(0)
            Dim Name As String = (SYRINEXConvert.ToStr(r("Name1")).Trim & " " & SYRINEXConvert.ToStr(r("Name2")).Trim).Trim
            Dim EMail As String = SYRINEXConvert.ToStr(r("E-Mail")).Trim
            If If(Suchbegriff, "").Trim = "" Then Suchbegriff = SYRINEXConvert.ToStr(r("Suchbegriff")).Trim
            If Suchbegriff = "" Then Suchbegriff = Name

            Dim neu As DataTable = db.Ticket.SQLausführen("Insert Into adressen (Fremd_ID,Art,Suchbegriff,[Name],EMail) VALUES (@Fremd_ID,0,@Suchbegriff,@Name,@EMail)",
                {New SqlParameter With {.ParameterName = "@Fremd_ID", .Value = FremdID},
                 New SqlParameter With {.ParameterName = "@Suchbegriff", .Value = Leer2Null(Suchbegriff)},
                 New SqlParameter With {.ParameterName = "@Name", .Value = Leer2Null(Name)},
                 New SqlParameter With {.ParameterName = "@EMail", .Value = Leer2Null(EMail)}})
            Return SYRINEXConvert.ToInt(neu.Rows(0)(0))
        Catch ex As Exception
            SYRINEXLog.Write(ex, Me)
            Throw
        End Try
    End Function

    Private Function Leer2Null(text As String) As Object
        If String.IsNullOrEmpty(text) Then Return DBNull.Value
        Return text
    End Function

End Class
