' Stand-in for Microsoft SQL Server: the databases (catalogs) behind the TDS front end, kept in SQLite
' (Mono.Data.Sqlite). <data>\<name>.db is a catalog; a sub-folder <data>\<name> is a text catalog whose
' .txt/.csv files (first line = column names, empty field = NULL) are loaded into an in-memory database.
' One SQLite connection per catalog, shared by all clients; statements run one at a time under a lock
' and their results are read whole and typed as SQL Server would type them.
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports Mono.Data.Sqlite

Friend Enum SqlKind
    Int
    BigInt
    Bit
    Float
    Dec
    DateTime
    NVarChar
    VarBinary
End Enum

Friend Class Column
    Public Name As String, Kind As SqlKind, Scale As Integer, IsLong As Boolean
End Class

Friend Class Result
    Public Columns As Column()          ' Nothing when the statement returns no rows
    Public Rows As New List(Of Object())
    Public Count As Integer = -1        ' rows affected (DML) or returned (SELECT); -1 = none
End Class

<SqliteFunction(Name:="sqlserver_len", Arguments:=1, FuncType:=FunctionType.Scalar)>
Friend Class LenFunction
    Inherits SqliteFunction
    Public Overrides Function Invoke(args() As Object) As Object
        If args(0) Is Nothing OrElse args(0) Is DBNull.Value Then Return DBNull.Value
        Return CLng(Convert.ToString(args(0), CultureInfo.InvariantCulture).TrimEnd(" "c).Length)
    End Function
End Class

Friend Class Catalog
    Private Shared ReadOnly Catalogs As New Dictionary(Of String, Catalog)(StringComparer.OrdinalIgnoreCase)
    ' declared type (part) -> SQL Server type, first match wins
    Private Shared ReadOnly Map As String() = "BIGINT:BigInt INT:Int BIT:Bit BOOL:Bit MONEY:Dec DEC:Dec NUMERIC:Dec FLOA:Float REAL:Float DOUB:Float DATE:DateTime TIME:DateTime CHAR:NVarChar TEXT:NVarChar CLOB:NVarChar BLOB:VarBinary BINARY:VarBinary IMAGE:VarBinary".Split(" "c)
    Private Shared ReadOnly IsoRx As New RegularExpressions.Regex("^\d{4}-\d\d-\d\d \d\d:\d\d:\d\d\.\d{3}$")
    Public ReadOnly Name As String, Folder As String
    Private Con As SqliteConnection, Stamp As String

    Shared Sub New()
        SqliteFunction.RegisterFunction(GetType(LenFunction))
    End Sub

    Private Sub New(key As String, name As String)
        Me.Name = name
        If Directory.Exists(key) Then
            Folder = key : LoadText()
        Else
            Con = New SqliteConnection("Data Source=" & key & ".db;Version=3") : Con.Open()
        End If
    End Sub

    ''' <summary>The catalog called name in dataFolder, opened (and created empty) on first use.</summary>
    Public Shared Function Open(dataFolder As String, name As String) As Catalog
        For Each c In Path.GetInvalidFileNameChars()
            name = name.Replace(c, "_"c)
        Next
        ' A name not seen before becomes a new, empty catalog here, whereas SQL Server refuses a
        ' login to a database that does not exist. Names that differ only in characters invalid in
        ' a file name also end up sharing one catalog.
        Directory.CreateDirectory(dataFolder)
        Dim key = Path.Combine(Path.GetFullPath(dataFolder), name), cat As Catalog = Nothing
        SyncLock Catalogs
            If Not Catalogs.TryGetValue(key, cat) OrElse (cat.Folder Is Nothing AndAlso Directory.Exists(key)) Then cat = New Catalog(key, name) : Catalogs(key) = cat
        End SyncLock
        Return cat
    End Function

    ''' <summary>Closes every open catalog of dataFolder (so its files can be deleted).</summary>
    Public Shared Sub CloseAll(dataFolder As String)
        SyncLock Catalogs
            For Each k In Catalogs.Keys.ToList()
                If Path.GetDirectoryName(k) = Path.GetFullPath(dataFolder).TrimEnd(Path.DirectorySeparatorChar) Then
                    SyncLock Catalogs(k)
                        Catalogs(k).Con.Dispose()
                    End SyncLock
                    Catalogs.Remove(k)
                End If
            Next
        End SyncLock
        SqliteConnection.ClearAllPools()
    End Sub

    Private Function TextFiles() As String()
        Return Directory.GetFiles(Folder).Where(Function(f) f.EndsWith(".txt", StringComparison.OrdinalIgnoreCase) OrElse f.EndsWith(".csv", StringComparison.OrdinalIgnoreCase)).OrderBy(Function(f) f).ToArray()
    End Function

    Private Function FilesStamp() As String
        Return String.Join("|", TextFiles().Select(Function(f) f & File.GetLastWriteTimeUtc(f).Ticks & ":" & New FileInfo(f).Length))
    End Function

    Private Sub LoadText()
        If Con IsNot Nothing Then Con.Dispose()
        Con = New SqliteConnection("Data Source=:memory:;Version=3") : Con.Open()
        Stamp = FilesStamp()
        Dim q = Function(s As String) """" & s.Replace("""", """""") & """"
        For Each f In TextFiles()
            Using p As New FileIO.TextFieldParser(f) With {.HasFieldsEnclosedInQuotes = True, .TrimWhiteSpace = False}, tx = Con.BeginTransaction(), cmd = Con.CreateCommand()
                p.SetDelimiters(",")
                If p.EndOfData Then Continue For
                Dim names As New List(Of String)
                For Each n In p.ReadFields().Select(Function(x) x.Trim())
                    names.Add(If(n = "" OrElse names.Contains(n, StringComparer.OrdinalIgnoreCase), "F" & (names.Count + 1), n))
                Next
                cmd.CommandText = "CREATE TABLE " & q(Path.GetFileName(f)) & " (" & String.Join(", ", names.Select(Function(n) q(n) & " TEXT COLLATE NOCASE")) & ")"
                cmd.ExecuteNonQuery()
                cmd.CommandText = "INSERT INTO " & q(Path.GetFileName(f)) & " VALUES (" & String.Join(", ", names.Select(Function(n, i) "@c" & i)) & ")"
                While Not p.EndOfData
                    Dim row = p.ReadFields()
                    cmd.Parameters.Clear()
                    For i = 0 To names.Count - 1 ' an empty or missing field is NULL
                        cmd.Parameters.Add(New SqliteParameter("@c" & i, If(i < row.Length AndAlso row(i) <> "", CObj(row(i)), DBNull.Value)))
                    Next
                    cmd.ExecuteNonQuery()
                End While
                tx.Commit()
            End Using
        Next
    End Sub

    ''' <summary>Runs one SQLite statement; parameters are keyed "@name" in lower case.</summary>
    Public Function Run(sql As String, prms As IDictionary(Of String, Object)) As Result
        SyncLock Me
            If Folder IsNot Nothing AndAlso FilesStamp() <> Stamp Then LoadText()
            Using cmd = Con.CreateCommand()
                cmd.CommandText = sql
                If prms IsNot Nothing Then
                    For Each p In prms
                        If sql.IndexOf(p.Key, StringComparison.Ordinal) >= 0 Then cmd.Parameters.Add(New SqliteParameter(p.Key, p.Value))
                    Next
                End If
                Using r = cmd.ExecuteReader()
                    Dim res As New Result
                    If r.FieldCount = 0 Then
                        r.Close() : res.Count = r.RecordsAffected : Return res
                    End If
                    Dim n = r.FieldCount, decl(n - 1) As String
                    ReDim res.Columns(n - 1)
                    For i = 0 To n - 1
                        res.Columns(i) = New Column With {.Name = r.GetName(i)} : decl(i) = r.GetDataTypeName(i)
                    Next
                    While r.Read()
                        Dim row(n - 1) As Object
                        For i = 0 To n - 1
                            Try
                                row(i) = r.GetValue(i)
                            Catch ex As FormatException
                                row(i) = r.GetString(i)
                            End Try
                        Next
                        res.Rows.Add(row)
                    End While
                    For i = 0 To n - 1
                        Shape(res.Columns(i), decl(i), res.Rows, i)
                    Next
                    res.Count = res.Rows.Count
                    Return res
                End Using
            End Using
        End SyncLock
    End Function

    ''' <summary>Gives a result column its SQL Server type and converts its values to match.</summary>
    Private Shared Sub Shape(c As Column, decl As String, rows As List(Of Object()), i As Integer)
        Dim d = If(decl, "").ToUpperInvariant(), m = Map.FirstOrDefault(Function(x) d.Contains(x.Split(":"c)(0)))
        If m IsNot Nothing Then
            c.Kind = CType([Enum].Parse(GetType(SqlKind), m.Split(":"c)(1)), SqlKind)
            If d.Contains("MONEY") Then c.Scale = 4
            Dim p = d.IndexOf(","c)
            If c.Kind = SqlKind.Dec AndAlso p > 0 Then Integer.TryParse(d.Substring(p + 1).Trim(")"c, " "c), c.Scale)
        Else ' an expression: from its values (ISO text is a datetime, e.g. MAX of a datetime column)
            Dim kinds = rows.Select(Function(r) r(i)).Where(Function(v) v IsNot DBNull.Value).Select(AddressOf KindOf).Distinct().ToList()
            ' A column whose expression gave only NULLs or no rows is typed Int here when SQLite
            ' reports no declared type, and NVarChar otherwise, while SQL Server types it from the
            ' expression itself.
            c.Kind = If(kinds.Count = 0, If(d = "", SqlKind.Int, SqlKind.NVarChar), If(kinds.Count = 1, kinds(0),
                     If(kinds.All(Function(x) x = SqlKind.Int OrElse x = SqlKind.BigInt OrElse x = SqlKind.Float), kinds.Max(), SqlKind.NVarChar)))
        End If
        Dim conv As List(Of Object)
        Try
            conv = rows.Select(Function(r) Convert(r(i), c.Kind, c.Scale)).ToList()
        Catch ex As Exception
            c.Kind = SqlKind.NVarChar : conv = rows.Select(Function(r) Convert(r(i), c.Kind, 0)).ToList()
        End Try
        For k = 0 To rows.Count - 1
            rows(k)(i) = conv(k)
            ' Whether a column counts as long is judged here from the lengths of the values
            ' returned. SQL Server's column metadata follows the declared type instead, so an
            ' nvarchar(max) column holding short text is long there.
            If TypeOf conv(k) Is String Then c.IsLong = c.IsLong OrElse CStr(conv(k)).Length > 4000
            If TypeOf conv(k) Is Byte() Then c.IsLong = c.IsLong OrElse CType(conv(k), Byte()).Length > 8000
        Next
    End Sub

    Private Shared Function KindOf(v As Object) As SqlKind
        If TypeOf v Is Long Then Return If(CLng(v) >= Integer.MinValue AndAlso CLng(v) <= Integer.MaxValue, SqlKind.Int, SqlKind.BigInt)
        If TypeOf v Is Double Then Return SqlKind.Float
        If TypeOf v Is Byte() Then Return SqlKind.VarBinary
        Return If(TypeOf v Is String AndAlso IsoRx.IsMatch(CStr(v)), SqlKind.DateTime, SqlKind.NVarChar)
    End Function

    Private Shared Function Convert(v As Object, kind As SqlKind, scale As Integer) As Object
        Dim inv = CultureInfo.InvariantCulture
        If v Is Nothing OrElse v Is DBNull.Value Then Return DBNull.Value
        Select Case kind
            Case SqlKind.Int : Return System.Convert.ToInt32(v, inv)
            Case SqlKind.BigInt : Return System.Convert.ToInt64(v, inv)
            Case SqlKind.Float : Return System.Convert.ToDouble(v, inv)
            ' Math.Round rounds halves to even here, so 2.345 at scale 2 gives 2.34, and the scale
            ' is capped at 28. SQL Server rounds halves away from zero, giving 2.35, and allows
            ' scales up to 38.
            Case SqlKind.Dec : Return Math.Round(System.Convert.ToDecimal(v, inv), Math.Min(scale, 28))
            Case SqlKind.Bit
                If TypeOf v IsNot String Then Return System.Convert.ToBoolean(v, inv)
                Dim s = CStr(v).Trim()
                Return If(s = "1", True, If(s = "0", False, Boolean.Parse(s)))
            Case SqlKind.DateTime
                If TypeOf v Is Date Then Return v
                Return Date.Parse(CStr(v), inv)
            Case SqlKind.VarBinary
                Return If(TypeOf v Is Byte(), v, Encoding.UTF8.GetBytes(System.Convert.ToString(v, inv)))
            Case Else
                If TypeOf v Is Date Then Return TSql.IsoDate(CDate(v))
                If TypeOf v Is Byte() Then Return Encoding.UTF8.GetString(CType(v, Byte()))
                If TypeOf v Is Double Then Return CDbl(v).ToString("R", inv)
                Return System.Convert.ToString(v, inv)
        End Select
    End Function
End Class
