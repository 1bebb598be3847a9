Imports System.Data.SqlClient

''' <summary>Abgleich der Adressen des Managers (db.Fremd) mit den lokalen Adressen.</summary>
Public Class cl_AdressenSync

    ''' <summary>
    ''' Übernimmt die Manager-Adresse FremdAdresse einmal in die lokale Tabelle adressen (Fremd_ID)
    ''' und gibt die lokale ID zurück. Suchbegriff der neuen Zeile; leer: der Name.
    ''' </summary>
    Public Function adresse_uebernehmen(FremdAdresse As String, Suchbegriff As String) As Integer
        Dim lokal As DataTable = db.Ticket.SQLausführen("Select ID from adressen where Fremd_ID=@Fremd", {New SqlParameter("@Fremd", FremdAdresse)})
        If lokal.Rows.Count > 0 Then Return SYRINEXConvert.ToInt(lokal.Rows(0)(0))
        Dim r As DataRow = db.Fremd.SQLausführen("Select Name1, [E-Mail] from adressen where adresse=@Fremd", {New SqlParameter("@Fremd", FremdAdresse)}).Rows(0)
        Dim Name As String = SYRINEXConvert.ToStr(r("Name1"))
        Return SYRINEXConvert.ToInt(db.Ticket.SQLausführen("Insert Into adressen (Fremd_ID,Art,Suchbegriff,[Name],EMail) VALUES (@Fremd,0,@Suchbegriff,@Name,@EMail)",
            {New SqlParameter("@Fremd", FremdAdresse), New SqlParameter("@Suchbegriff", If(Suchbegriff = "", Name, Suchbegriff)),
             New SqlParameter("@Name", Name), New SqlParameter("@EMail", r("E-Mail"))}).Rows(0)(0))
    End Function

End Class
