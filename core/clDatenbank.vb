Imports System.Data.SqlClient
Imports System.Text.RegularExpressions
Imports MySqlConnector

''' <summary>
''' Eine Datenbank des Programms. art "my": MariaDB/MySQL über MySqlConnector, wobei die
''' T-SQL-Schreibweisen der Befehle übersetzt werden ([Name] wird `Name`, Select Top N wird
''' ... LIMIT N); jede andere art: SQL Server. Ein Insert gibt die neue ID in Rows(0)(0) zurück.
''' Fehler werden protokolliert und weitergeworfen.
''' </summary>
Public Class clDatenbank
    Public Property art As String
    Public Property connstr As String

    Public Sub New(art As String, connstr As String)
        Me.art = art
        Me.connstr = connstr
    End Sub

    Public Function SQLausführen(sql As String) As DataTable
        Return SQLausführen(sql, False)
    End Function

    ''' <summary>Protokollieren: der ausgeführte Befehl kommt auch ins SYRINEXLog.</summary>
    Public Function SQLausführen(sql As String, Protokollieren As Boolean) As DataTable
        Dim dt As DataTable = SQLausführen(sql, New SqlParameter() {})
        If Protokollieren Then SYRINEXLog.Write(sql, Me)
        Return dt
    End Function

    Public Function SQLausführen(sql As String, Parameter() As SqlParameter) As DataTable
        Dim dt As New DataTable
        Dim NeueID As Boolean = sql.TrimStart.StartsWith("Insert", StringComparison.OrdinalIgnoreCase)
        Try
            If art = "my" Then
                sql = Regex.Replace(sql, "\[([^\]]+)\]", "`$1`")
                Dim top As Match = Regex.Match(sql, "^(\s*Select\s+)Top\s+(\d+)\s", RegexOptions.IgnoreCase)
                If top.Success Then sql = top.Groups(1).Value & sql.Substring(top.Length) & " LIMIT " & top.Groups(2).Value
                If NeueID Then sql &= ";SELECT LAST_INSERT_ID()"
                Using da As New MySqlDataAdapter(sql, connstr)
                    For Each p In Parameter
                        da.SelectCommand.Parameters.AddWithValue(p.ParameterName, p.Value)
                    Next
                    da.Fill(dt)
                End Using
            Else
                If NeueID Then sql &= ";SELECT SCOPE_IDENTITY()"
                Using da As New SqlDataAdapter(sql, connstr)
                    ' Ein SqlParameter gehört nur zu einer Auflistung: der Aufrufer behält seinen.
                    For Each p In Parameter
                        da.SelectCommand.Parameters.Add(CType(p, ICloneable).Clone)
                    Next
                    da.Fill(dt)
                End Using
            End If
            Return dt
        Catch ex As Exception
            SYRINEXLog.Write(ex.Message & " | " & sql, Me)
            Throw
        End Try
    End Function
End Class
