Imports System.IO

''' <summary>Das Protokoll: jede Meldung eine Zeile (Datum, Typ des Absenders, Text) in der Datei Pfad.</summary>
Public Class SYRINEXLog
    Public Shared Property Pfad As String = Path.Combine(Path.GetTempPath, "SYRINEXLog.txt")

    Public Shared Sub Write(ex As Exception, sender As Object)
        Write(ex.GetType.Name & ": " & ex.Message, sender)
    End Sub

    Public Shared Sub Write(text As String, sender As Object)
        SyncLock GetType(SYRINEXLog)
            File.AppendAllText(Pfad, String.Format("{0}{1}{2}{1}{3}{4}", Date.Now, vbTab, sender?.GetType.FullName, text.Replace(vbCr, " ").Replace(vbLf, " "), Environment.NewLine))
        End SyncLock
    End Sub
End Class
