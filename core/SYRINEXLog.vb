Imports System.IO
Imports System.Reflection

''' <summary>
''' Das Fehler- und Ereignisprotokoll: jede Meldung wird als eine Zeile (Datum, Typname des
''' Absenders, Text) an die Protokolldatei angehängt. Das Schreiben wirft nie, damit ein Fehler im
''' Protokoll nicht den eigentlichen Ablauf abbricht.
''' </summary>
Public NotInheritable Class SYRINEXLog

    Private Shared ReadOnly Sperre As New Object
    Private Shared _Pfad As String = ""

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Pfad der Protokolldatei. Leer oder nie gesetzt: SYRINEXLog.txt neben der TelviMex.Core.dll,
    ''' wenn dort geschrieben werden darf, sonst im Temp-Verzeichnis.
    ''' </summary>
    Public Shared Property Pfad As String
        Get
            If _Pfad = "" Then _Pfad = StandardPfad()
            Return _Pfad
        End Get
        Set(value As String)
            If value Is Nothing Then value = ""
            _Pfad = value
        End Set
    End Property

    Public Shared Sub Write(ex As Exception, sender As Object)
        If ex Is Nothing Then
            Write("(keine Ausnahme angegeben)", sender)
            Exit Sub
        End If
        Dim text As String = ex.GetType.Name & ": " & ex.Message
        ' Innere Ausnahmen gehören zur Ursache, daher in dieselbe Zeile.
        Dim inner As Exception = ex.InnerException
        While inner IsNot Nothing
            text &= " --> " & inner.GetType.Name & ": " & inner.Message
            inner = inner.InnerException
        End While
        Write(text, sender)
    End Sub

    Public Shared Sub Write(text As String, sender As Object)
        If text Is Nothing Then text = ""
        ' Eine Meldung ist immer genau eine Zeile.
        text = text.Replace(vbCrLf, " ").Replace(vbCr, " ").Replace(vbLf, " ")
        Dim zeile As String = String.Format("{0:yyyy-MM-dd HH:mm:ss}" & vbTab & "{1}" & vbTab & "{2}", Date.Now, AbsenderName(sender), text)
        SyncLock Sperre
            Try
                Schreiben(Pfad, zeile)
            Catch
                ' Nicht beschreibbar: ins Temp-Verzeichnis ausweichen und dort bleiben.
                Try
                    Dim ersatz As String = Path.Combine(Path.GetTempPath, "SYRINEXLog.txt")
                    If ersatz <> _Pfad Then
                        Schreiben(ersatz, zeile)
                        _Pfad = ersatz
                    End If
                Catch
                End Try
            End Try
        End SyncLock
    End Sub

    Private Shared Sub Schreiben(datei As String, zeile As String)
        Dim ordner As String = Path.GetDirectoryName(datei)
        If ordner <> "" AndAlso Directory.Exists(ordner) = False Then Directory.CreateDirectory(ordner)
        File.AppendAllText(datei, zeile & Environment.NewLine, System.Text.Encoding.UTF8)
    End Sub

    Private Shared Function AbsenderName(sender As Object) As String
        If sender Is Nothing Then Return "-"
        If TypeOf sender Is Type Then Return CType(sender, Type).FullName
        If TypeOf sender Is String Then Return CStr(sender)
        Return sender.GetType.FullName
    End Function

    Private Shared Function StandardPfad() As String
        Try
            Dim ordner As String = Path.GetDirectoryName(GetType(SYRINEXLog).Assembly.Location)
            If ordner <> "" Then
                Dim datei As String = Path.Combine(ordner, "SYRINEXLog.txt")
                ' Schreibprobe: die Datei anlegen bzw. öffnen, ohne etwas zu schreiben.
                Using fs As New FileStream(datei, FileMode.Append, FileAccess.Write, FileShare.ReadWrite)
                End Using
                Return datei
            End If
        Catch
        End Try
        Return Path.Combine(Path.GetTempPath, "SYRINEXLog.txt")
    End Function

End Class
