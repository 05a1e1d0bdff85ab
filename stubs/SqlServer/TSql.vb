' Stand-in for Microsoft SQL Server: turns the T-SQL the conversion program sends into SQLite SQL.
' Text is cut into tokens, a batch into statements (on ";" and on statement keywords), and each
' statement is re-written token by token (TOP -> LIMIT, [x] -> "x", N'..' -> '..', dbo. dropped,
' IDENTITY columns -> INTEGER PRIMARY KEY AUTOINCREMENT, m/d/yyyy literals -> ISO text, ...).
Imports System.Globalization
Imports System.Text.RegularExpressions

Friend Module TSql
    Private ReadOnly DateRx As New Regex("^(\d{1,2}/\d{1,2}/\d{4}|\d{4}-\d\d-\d\d)([ T]\d{1,2}:\d\d(:\d\d(\.\d+)?)?( ?[AP]M)?)?$", RegexOptions.IgnoreCase)
    Private ReadOnly Starters As String() = "CREATE DROP ALTER INSERT DELETE UPDATE TRUNCATE DECLARE PRINT EXEC EXECUTE USE GO SET SELECT BEGIN COMMIT ROLLBACK".Split(" "c)
    Private ReadOnly TextTypes As String() = "NVARCHAR VARCHAR NCHAR CHAR TEXT NTEXT SYSNAME".Split(" "c)
    Public Const NowSql As String = "(strftime('%Y-%m-%d %H:%M:%f','now','localtime'))"

    ''' <summary>Canonical text for a date/time: the form datetime values are stored in.</summary>
    Public Function IsoDate(d As DateTime) As String
        Return d.ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture)
    End Function

    ''' <summary>A string that looks like a date (m/d/yyyy or ISO) in canonical form, else Nothing.</summary>
    Public Function AsDate(s As String) As String
        Dim d As DateTime
        If s Is Nothing OrElse Not DateRx.IsMatch(s.Trim()) Then Return Nothing
        If DateTime.TryParse(s.Trim(), CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then Return IsoDate(d)
        Return Nothing
    End Function

    Public Function Tokenize(s As String) As List(Of String)
        Dim t As New List(Of String), i = 0, n = s.Length
        While i < n
            Dim c = s(i), j = i + 1
            If Char.IsWhiteSpace(c) Then i += 1 : Continue While
            If c = "-"c AndAlso j < n AndAlso s(j) = "-"c Then
                i = s.IndexOf(ChrW(10), i) : If i < 0 Then i = n
                Continue While
            End If
            If c = "/"c AndAlso j < n AndAlso s(j) = "*"c Then
                i = s.IndexOf("*/", j + 1, StringComparison.Ordinal) : i = If(i < 0, n, i + 2)
                Continue While
            End If
            If c = "'"c OrElse ((c = "N"c OrElse c = "n"c) AndAlso j < n AndAlso s(j) = "'"c) Then
                If c <> "'"c Then j += 1
                Do While j < n
                    If s(j) = "'"c Then
                        If j + 1 < n AndAlso s(j + 1) = "'"c Then j += 2 : Continue Do
                        j += 1 : Exit Do
                    End If
                    j += 1
                Loop
            ElseIf c = "["c OrElse c = """"c Then
                j = s.IndexOf(If(c = "["c, "]"c, """"c), j) + 1 : If j = 0 Then j = n
            ElseIf Char.IsLetterOrDigit(c) OrElse c = "_"c OrElse c = "@"c OrElse c = "#"c Then
                While j < n AndAlso (Char.IsLetterOrDigit(s(j)) OrElse "_@#$".IndexOf(s(j)) >= 0 OrElse (Char.IsDigit(c) AndAlso s(j) = "."c))
                    j += 1
                End While
            ElseIf "<>!|".IndexOf(c) >= 0 AndAlso j < n AndAlso "=>|".IndexOf(s(j)) >= 0 Then
                j += 1
            End If
            t.Add(s.Substring(i, j - i)) : i = j
        End While
        Return t
    End Function

    ''' <summary>Cuts a token list into statements.</summary>
    Public Function Split(t As List(Of String)) As List(Of List(Of String))
        Dim all As New List(Of List(Of String)), cur As New List(Of String), depth = 0
        For Each tok In t
            Dim u = tok.ToUpperInvariant()
            If tok = ";" AndAlso depth = 0 Then
                If cur.Count > 0 Then all.Add(cur) : cur = New List(Of String)
                Continue For
            End If
            If depth = 0 AndAlso cur.Count > 0 AndAlso Starts(cur, u) Then all.Add(cur) : cur = New List(Of String)
            If tok = "(" Then depth += 1
            If tok = ")" Then depth -= 1
            cur.Add(tok)
        Next
        If cur.Count > 0 Then all.Add(cur)
        Return all
    End Function

    Private Function Starts(cur As List(Of String), u As String) As Boolean
        If Array.IndexOf(Starters, u) < 0 Then Return False
        Dim first = cur(0).ToUpperInvariant(), prev = cur(cur.Count - 1).ToUpperInvariant()
        If prev = "ON" OrElse prev = "DELETE" OrElse prev = "UPDATE" OrElse prev = "(" Then Return False
        If (first = "BEGIN" AndAlso cur.Count = 1) OrElse first = "WITH" Then Return False
        Select Case u
            Case "SET"
                Return Not (first = "UPDATE" AndAlso Not Has(cur, "SET"))
            Case "SELECT"
                If prev = "UNION" OrElse prev = "ALL" OrElse prev = "EXCEPT" OrElse prev = "INTERSECT" OrElse prev = "AS" Then Return False
                Return first <> "INSERT" OrElse Has(cur, "VALUES") OrElse Has(cur, "SELECT")
        End Select
        Return True
    End Function

    Private Function Has(cur As List(Of String), word As String) As Boolean
        Return cur.Exists(Function(x) String.Equals(x, word, StringComparison.OrdinalIgnoreCase))
    End Function

    Private Function Quote(name As String) As String
        Return """" & name.Replace("""", """""") & """"
    End Function

    ''' <summary>Re-writes one statement for SQLite. Parameters come out in lower case.</summary>
    Public Function ToSqlite(t As List(Of String)) As String
        Dim o As New List(Of String), depth = 0
        Dim tops As New Stack(Of KeyValuePair(Of Integer, String))
        Dim create = t.Count > 1 AndAlso t(0).ToUpperInvariant() = "CREATE" AndAlso t(1).ToUpperInvariant() = "TABLE"
        Dim colStart = -1, identCol = False
        Dim k = 0
        Dim nx = Function(d As Integer) If(k + d < t.Count, t(k + d).ToUpperInvariant(), "")
        While k < t.Count
            Dim tok = t(k), u = tok.ToUpperInvariant()
            If create AndAlso depth = 1 AndAlso (o.Count > 0 AndAlso (o(o.Count - 1) = "(" AndAlso colStart < 0 OrElse o(o.Count - 1) = ",")) Then
                colStart = o.Count : identCol = False
            End If
            If (u = "DBO" OrElse u = "[DBO]") AndAlso nx(1) = "." Then
                k += 2 : Continue While
            ElseIf tok.StartsWith("[") Then
                tok = Quote(tok.Trim("["c, "]"c))
            ElseIf tok.StartsWith("N'") OrElse tok.StartsWith("n'") OrElse tok.StartsWith("'") Then
                If Not tok.StartsWith("'") Then tok = tok.Substring(1)
                Dim d = AsDate(tok.Substring(1, Math.Max(0, tok.Length - 2)).Replace("''", "'"))
                If d IsNot Nothing Then tok = "'" & d & "'"
            ElseIf (Char.IsLetter(tok(0)) OrElse tok(0) = """"c) AndAlso nx(1) = "." AndAlso (nx(2) = "TXT" OrElse nx(2) = "CSV") Then
                tok = Quote(tok.Trim(""""c) & "." & t(k + 2)) : k += 2
            ElseIf u = "TOP" AndAlso o.Count > 0 AndAlso (o(o.Count - 1).ToUpperInvariant() = "SELECT" OrElse o(o.Count - 1).ToUpperInvariant() = "DISTINCT") Then
                Dim n = t(k + 1) : k += 2
                If n = "(" Then n = t(k) : k += 2
                ' PERCENT is dropped here, so TOP 10 PERCENT becomes LIMIT 10 rows, whereas SQL
                ' Server returns ten percent of the rows.
                If nx(0) = "PERCENT" Then k += 1
                tops.Push(New KeyValuePair(Of Integer, String)(depth, n))
                Continue While
            ElseIf tok = "(" Then
                depth += 1
            ElseIf tok = ")" Then
                If tops.Count > 0 AndAlso tops.Peek().Key = depth Then o.Add("LIMIT " & tops.Pop().Value)
                depth -= 1
            ElseIf u = "LEN" AndAlso nx(1) = "(" Then
                tok = "sqlserver_len"
            ElseIf u = "ISNULL" AndAlso nx(1) = "(" Then
                tok = "ifnull"
            ElseIf (u = "GETDATE" OrElse u = "SYSDATETIME" OrElse u = "CURRENT_TIMESTAMP") Then
                tok = NowSql : If nx(1) = "(" Then k += 2
            ElseIf u = "IDENT_CURRENT" AndAlso nx(1) = "(" Then
                Dim name = t(k + 2).ToLowerInvariant() ' a parameter or a literal; the seed (1) when nothing was inserted yet
                If Not name.StartsWith("@") Then name = "'" & name.Trim("n"c, "'"c).Replace("'", "''") & "'"
                ' A table that does not exist also gives 1 here, where SQL Server's IDENT_CURRENT
                ' gives NULL.
                tok = "(SELECT ifnull((SELECT seq FROM sqlite_sequence WHERE name = replace(replace(replace(lower(" & name & "), 'dbo.', ''), '[', ''), ']', '') COLLATE NOCASE), 1))"
                k += 3
            ElseIf u = "SCOPE_IDENTITY" OrElse u = "@@IDENTITY" Then
                ' last_insert_rowid() reads the one SQLite connection that every client of the
                ' catalog shares. SQL Server's SCOPE_IDENTITY is kept per session and scope, and
                ' it gives NULL rather than 0 when nothing was inserted.
                tok = "last_insert_rowid()" : If nx(1) = "(" Then k += 2
            ElseIf u.StartsWith("@@") Then
                ' Every other @@ function, such as @@ERROR or @@VERSION, reads as NULL here.
                tok = If(u = "@@ROWCOUNT", "changes()", "NULL")
            ElseIf u.StartsWith("@") Then
                tok = tok.ToLowerInvariant()
            ElseIf u = "CLUSTERED" OrElse u = "NONCLUSTERED" Then
                k += 1 : Continue While
            ElseIf u = "COLLATE" Then
                k += 2 : Continue While
            ElseIf u = "MAX" AndAlso o.Count > 0 AndAlso o(o.Count - 1) = "(" AndAlso nx(1) = ")" Then
                o.RemoveAt(o.Count - 1) : depth -= 1 : k += 2 : Continue While
            ElseIf create AndAlso u = "IDENTITY" Then
                ' The IDENTITY seed and increment are skipped here, so the column starts at 1 and
                ' steps by 1 whatever values SQL Server would have used.
                If nx(1) = "(" Then k += t.IndexOf(")", k) - k
                o(colStart + 1) = "INTEGER"
                While o.Count > colStart + 2 AndAlso o(colStart + 2) = "(" ' drop a (p,s) after the type
                    Dim close = o.IndexOf(")", colStart + 2)
                    o.RemoveRange(colStart + 2, close - colStart - 1)
                End While
                For r = o.Count - 1 To colStart + 2 Step -1
                    If o(r).ToUpperInvariant() = "PRIMARY" OrElse o(r).ToUpperInvariant() = "KEY" Then o.RemoveAt(r)
                Next
                tok = "PRIMARY KEY AUTOINCREMENT" : identCol = True
            ElseIf create AndAlso identCol AndAlso (u = "PRIMARY" OrElse u = "KEY") Then
                k += 1 : Continue While
            ElseIf create AndAlso k > 0 AndAlso o.Count = colStart + 1 AndAlso Array.IndexOf(TextTypes, u.Trim("["c, "]"c)) >= 0 Then
                o.Add(tok) : k += 1
                If nx(0) = "(" Then
                    Dim close = t.IndexOf(")", k)
                    If nx(1) <> "MAX" Then o.AddRange(t.GetRange(k, close - k + 1))
                    k = close + 1
                End If
                o.Add("COLLATE NOCASE") : Continue While
            End If
            o.Add(tok)
            k += 1
        End While
        While tops.Count > 0
            o.Add("LIMIT " & tops.Pop().Value)
        End While
        Return String.Join(" ", o)
    End Function
End Module
