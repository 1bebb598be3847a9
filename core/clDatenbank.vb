Imports System.Data.SqlClient
Imports System.Text
Imports System.Text.RegularExpressions
Imports MySqlConnector

''' <summary>
''' Eine Datenbankverbindung. art "my": MariaDB/MySQL über MySqlConnector; jede andere art: SQL
''' Server über System.Data.SqlClient. Die Befehle werden in der T-SQL-Schreibweise übergeben
''' ([Name], Select Top N, @Parameter als SqlParameter) und für "my" vor dem Ausführen übersetzt.
''' Jeder Aufruf öffnet eine eigene Verbindung (aus dem Pool des Treibers) und schließt sie wieder.
''' </summary>
Public Class clDatenbank

    ''' <summary>"my" für MariaDB/MySQL, sonst SQL Server (z. B. "ms").</summary>
    Public Property art As String
    Public Property connstr As String

    Public Sub New(art As String, connstr As String)
        Me.art = If(art, "")
        Me.connstr = If(connstr, "")
    End Sub

    Private ReadOnly Property IstMySql As Boolean
        Get
            Return String.Equals(If(art, "").Trim, "my", StringComparison.OrdinalIgnoreCase)
        End Get
    End Property

    Public Function SQLausführen(sql As String) As DataTable
        Return Ausführen(sql, Nothing, False)
    End Function

    ''' <summary>
    ''' Protokollieren = True schreibt den ausgeführten (übersetzten) Befehl mit seiner Dauer und
    ''' Zeilenzahl ins SYRINEXLog.
    ''' </summary>
    Public Function SQLausführen(sql As String, Protokollieren As Boolean) As DataTable
        Return Ausführen(sql, Nothing, Protokollieren)
    End Function

    ''' <summary>Die Parameter werden nicht verändert; für die Ausführung werden Kopien benutzt.</summary>
    Public Function SQLausführen(sql As String, Parameter() As SqlParameter) As DataTable
        Return Ausführen(sql, Parameter, False)
    End Function

    ''' <summary>
    ''' Füllt die Tabelle mit einem DataAdapter: keine Schlüssel oder Einschränkungen, alle Spalten
    ''' beschreibbar. Ein Insert gibt eine Tabelle zurück, deren Rows(0)(0) die neue ID ist; andere
    ''' Befehle ihr Ergebnis oder eine leere Tabelle. Fehler werden protokolliert und weitergeworfen.
    ''' </summary>
    Private Function Ausführen(sql As String, Parameter() As SqlParameter, Protokollieren As Boolean) As DataTable
        If sql Is Nothing Then sql = ""
        Dim befehl As String = sql
        Dim start As Date = Date.Now
        Try
            Dim IstInsert As Boolean = Regex.IsMatch(sql, "^\s*insert\b", RegexOptions.IgnoreCase) AndAlso
                Regex.IsMatch(sql, "LAST_INSERT_ID|SCOPE_IDENTITY|@@IDENTITY", RegexOptions.IgnoreCase) = False
            Dim dt As New DataTable
            If IstMySql Then
                befehl = SqlFürMySql(sql)
                If IstInsert Then befehl = befehl.TrimEnd.TrimEnd(";"c) & ";SELECT LAST_INSERT_ID()"
                Using con As New MySqlConnection(connstr)
                    Using cmd As New MySqlCommand(befehl, con)
                        If Parameter IsNot Nothing Then
                            For Each p As SqlParameter In Parameter
                                If p Is Nothing Then Continue For
                                cmd.Parameters.Add(New MySqlParameter(p.ParameterName, If(p.Value, DBNull.Value)))
                            Next
                        End If
                        Using da As New MySqlDataAdapter(cmd)
                            da.Fill(dt)
                        End Using
                    End Using
                End Using
            Else
                If IstInsert Then befehl = befehl.TrimEnd.TrimEnd(";"c) & ";SELECT SCOPE_IDENTITY()"
                Using con As New SqlConnection(connstr)
                    Using cmd As New SqlCommand(befehl, con)
                        If Parameter IsNot Nothing Then
                            For Each p As SqlParameter In Parameter
                                If p Is Nothing Then Continue For
                                ' Ein SqlParameter gehört immer nur zu einer Collection, also eine Kopie.
                                Dim kopie As SqlParameter = CType(CType(p, ICloneable).Clone, SqlParameter)
                                If kopie.Value Is Nothing Then kopie.Value = DBNull.Value
                                cmd.Parameters.Add(kopie)
                            Next
                        End If
                        Using da As New SqlDataAdapter(cmd)
                            da.Fill(dt)
                        End Using
                    End Using
                End Using
            End If
            If Protokollieren Then
                SYRINEXLog.Write(String.Format("SQL ({0} ms, {1} Zeilen): {2}", CInt((Date.Now - start).TotalMilliseconds), dt.Rows.Count, befehl), Me)
            End If
            Return dt
        Catch ex As Exception
            SYRINEXLog.Write(ex.GetType.Name & ": " & ex.Message & " | SQL: " & befehl, Me)
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Übersetzt T-SQL-Schreibweisen nach MySQL: [Name] wird `Name`, "Select Top N ..." wird
    ''' "Select ... LIMIT N" (je Anweisung, nur das Top direkt nach dem ersten Select), und ein
    ''' Backslash in einem '...'-Literal wird verdoppelt (in T-SQL ist er ein gewöhnliches Zeichen,
    ''' in MySQL ein Escape). Der Inhalt von Literalen bleibt sonst unverändert.
    ''' </summary>
    Friend Shared Function SqlFürMySql(sql As String) As String
        If String.IsNullOrEmpty(sql) Then Return ""
        Dim anweisungen As New List(Of String)
        Dim sb As New StringBuilder
        Dim i As Integer = 0
        While i < sql.Length
            Dim c As Char = sql(i)
            Select Case c
                Case "'"c
                    ' Literal bis zum schließenden ' ('' ist ein ' im Literal).
                    sb.Append(c)
                    i += 1
                    While i < sql.Length
                        Dim z As Char = sql(i)
                        If z = "'"c Then
                            If i + 1 < sql.Length AndAlso sql(i + 1) = "'"c Then
                                sb.Append("''")
                                i += 2
                                Continue While
                            End If
                            Exit While
                        ElseIf z = "\"c Then
                            sb.Append("\\")
                        Else
                            sb.Append(z)
                        End If
                        i += 1
                    End While
                    If i < sql.Length Then sb.Append("'"c)
                    i += 1
                Case "`"c, """"c
                    ' Schon in MySQL-Schreibweise bzw. in Anführungszeichen: unverändert übernehmen.
                    Dim ende As Integer = sql.IndexOf(c, i + 1)
                    If ende < 0 Then ende = sql.Length - 1
                    sb.Append(sql, i, ende - i + 1)
                    i = ende + 1
                Case "["c
                    ' [Name] -> `Name`; ]] ist ein ] im Namen.
                    Dim name As New StringBuilder
                    i += 1
                    While i < sql.Length
                        If sql(i) = "]"c Then
                            If i + 1 < sql.Length AndAlso sql(i + 1) = "]"c Then
                                name.Append("]"c)
                                i += 2
                                Continue While
                            End If
                            Exit While
                        End If
                        name.Append(sql(i))
                        i += 1
                    End While
                    sb.Append("`"c).Append(name.ToString.Replace("`", "``")).Append("`"c)
                    i += 1
                Case ";"c
                    anweisungen.Add(sb.ToString)
                    sb.Clear()
                    i += 1
                Case Else
                    sb.Append(c)
                    i += 1
            End Select
        End While
        anweisungen.Add(sb.ToString)

        Dim topMuster As New Regex("^(\s*select\s+(?:distinct\s+)?)top\s*(?:\(\s*(\d+)\s*\)|(\d+))\s+", RegexOptions.IgnoreCase)
        For n As Integer = 0 To anweisungen.Count - 1
            Dim m As Match = topMuster.Match(anweisungen(n))
            If m.Success Then
                Dim anzahl As String = If(m.Groups(2).Success, m.Groups(2).Value, m.Groups(3).Value)
                Dim rest As String = anweisungen(n).Substring(m.Length)
                Dim hinten As String = rest.Substring(rest.TrimEnd.Length)
                anweisungen(n) = m.Groups(1).Value & rest.TrimEnd & " LIMIT " & anzahl & hinten
            End If
        Next
        Return String.Join(";", anweisungen)
    End Function

End Class
