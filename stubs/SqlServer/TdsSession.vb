' Stand-in for Microsoft SQL Server: one client connection speaking TDS 7.4 as Mono's SqlClient and
' FreeTDS do (PRELOGIN without encryption, LOGIN7 with any login, SQL batches, RPC sp_executesql,
' attention). Every statement goes through TSql to the Catalog; errors go back as ERROR tokens.
Imports System.IO
Imports System.Net.Sockets
Imports System.Text

''' <summary>
''' Built without a client, it only opens the catalog so that Exec can be called directly. With a
''' client, Run reads request messages until the client goes away, gathers each answer in Out and
''' sends it as reply packets.
''' </summary>
Friend Class TdsSession
    Private ReadOnly Client As TcpClient, S As Stream, Data As String
    Private Cat As Catalog, PacketSize As Integer = 4096
    Private ReadOnly Out As New MemoryStream, W As BinaryWriter
    Private Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}
    Private Shared ReadOnly Cmp As String() = {"=", "<>", "!=", "<", ">", "<=", ">=", "BETWEEN", "AND"}

    Public Sub New(client As TcpClient, dataFolder As String, Optional catalogName As String = "master")
        Me.Client = client : Data = dataFolder : W = New BinaryWriter(Out, Encoding.Unicode)
        If client IsNot Nothing Then S = client.GetStream() Else Cat = Catalog.Open(dataFolder, catalogName)
    End Sub

    ''' <summary>Runs one statement (tokens) in the current catalog; Nothing for one that is only accepted.</summary>
    Public Function Exec(st As List(Of String), prms As Dictionary(Of String, Object)) As Result
        Dim u = Function(i As Integer) If(i < st.Count, st(i).ToUpperInvariant(), "")
        Select Case u(0)
            Case "SET"
                Return Nothing
            Case "USE"
                Cat = Catalog.Open(Data, st(1).Trim("["c, "]"c, """"c))
                If S IsNot Nothing Then EnvChange(1, Cat.Name, "master")
                Return Nothing
            ' These statements are accepted and do nothing, where SQL Server would run them; an
            ' ALTER naming a CONSTRAINT is skipped the same way.
            Case "GO", "PRINT", "DECLARE", "EXEC", "EXECUTE", "DBCC"
                Return Nothing
            Case "ALTER"
                If st.Exists(Function(x) x.ToUpperInvariant() = "CONSTRAINT") Then Return Nothing
        End Select
        If prms IsNot Nothing Then ' a string parameter compared with a date column: read it as a date
            For i = 1 To st.Count - 1
                Dim key = st(i).ToLowerInvariant(), v As Object = Nothing
                If prms.TryGetValue(key, v) AndAlso TypeOf v Is String AndAlso Array.IndexOf(Cmp, u(i - 1)) >= 0 AndAlso TSql.AsDate(CStr(v)) IsNot Nothing Then
                    prms = New Dictionary(Of String, Object)(prms) : prms(key) = TSql.AsDate(CStr(v))
                End If
            Next
        End If
        Dim r = Cat.Run(TSql.ToSqlite(st), prms)
        If r.Columns Is Nothing AndAlso u(0) <> "INSERT" AndAlso u(0) <> "UPDATE" AndAlso u(0) <> "DELETE" Then r.Count = -1
        Return r
    End Function

    ''' <summary>Runs a batch and writes its tokens (DONE, or DONEINPROC inside a procedure call).</summary>
    Private Function Batch(sql As String, prms As Dictionary(Of String, Object), inProc As Boolean) As Boolean
        Dim stmts = TSql.Split(TSql.Tokenize(sql))
        If stmts.Count = 0 Then stmts.Add(New List(Of String) From {"GO"})
        For i = 0 To stmts.Count - 1
            Dim more As Short = If(inProc OrElse i < stmts.Count - 1, 1S, 0S), tok = CByte(If(inProc, &HFF, &HFD))
            Try
                Dim r = Exec(stmts(i), prms)
                If r IsNot Nothing AndAlso r.Columns IsNot Nothing Then WriteRows(r)
                If r Is Nothing OrElse r.Count < 0 Then
                    Done(tok, more, 0, 0)
                Else
                    Done(tok, more Or &H10S, If(r.Columns IsNot Nothing, &HC1S, &HC3S), r.Count)
                End If
            Catch ex As Exception
                ErrorToken(Clean(ex.Message))
                Done(tok, If(inProc, 3S, 2S), 0, 0)
                Return False
            End Try
        Next
        Return True
    End Function

    Public Shared Function Clean(msg As String) As String
        Return msg.Replace("SQLite error", "").Trim()
    End Function

    Public Sub Run()
        Try
            Dim type As Byte
            Do
                Dim msg = ReadMessage(type)
                If msg Is Nothing Then Exit Do
                Try
                    Select Case type
                        Case &H12 : Prelogin()
                        Case &H10 : Login(msg)
                        Case &H1
                            Dim h = Headers(msg)
                            Batch(Encoding.Unicode.GetString(msg, h, msg.Length - h), Nothing, False)
                        Case &H3 : Rpc(msg)
                        Case &H6 : Done(&HFD, &H20, 0, 0)
                        Case Else : Throw New NotSupportedException("Request type " & type & " is not supported by the stand-in")
                    End Select
                Catch ex As Exception When TypeOf ex IsNot IOException
                    Out.SetLength(0) : ErrorToken(Clean(ex.Message)) : Done(&HFD, 2, 0, 0)
                End Try
                Send()
            Loop
        Catch ex As Exception ' the client went away (or worse): drop the connection, keep serving
        Finally
            Client.Close()
        End Try
    End Sub

    Private Function ReadMessage(ByRef type As Byte) As Byte()
        Dim ms As New MemoryStream, h(7) As Byte
        Do
            If Not ReadFull(h) Then Return Nothing
            type = h(0)
            Dim body((h(2) * 256 + h(3)) - 9) As Byte
            If Not ReadFull(body) Then Return Nothing
            ms.Write(body, 0, body.Length)
            If (h(1) And 1) = 1 Then Return ms.ToArray()
        Loop
    End Function

    Private Function ReadFull(b As Byte()) As Boolean
        Dim n = 0
        While n < b.Length
            Dim k = S.Read(b, n, b.Length - n)
            If k <= 0 Then Return False
            n += k
        End While
        Return True
    End Function

    Private Sub Send()
        Dim d = Out.ToArray(), pos = 0, id = 1
        Out.SetLength(0)
        Do
            Dim n = Math.Min(PacketSize - 8, d.Length - pos), p(n + 7) As Byte
            p(0) = 4 : p(1) = If(pos + n >= d.Length, 1, 0) : p(2) = CByte((n + 8) >> 8) : p(3) = CByte((n + 8) And 255) : p(6) = CByte(id And 255)
            Buffer.BlockCopy(d, pos, p, 8, n)
            S.Write(p, 0, p.Length)
            pos += n : id += 1
        Loop While pos < d.Length
        S.Flush()
    End Sub

    Private Shared Function Headers(msg As Byte()) As Integer
        Dim n = If(msg.Length >= 4, BitConverter.ToInt32(msg, 0), 0)
        Return If(n >= 4 AndAlso n <= msg.Length AndAlso n < 4096, n, 0)
    End Function

    Private Sub Prelogin()
        ' VERSION, ENCRYPTION (not supported), INSTOPT, THREADID, MARS
        Dim lens = {6, 1, 1, 4, 1}, off = 26
        For i = 0 To 4
            W.Write(CByte(i)) : W.Write(CByte(off >> 8)) : W.Write(CByte(off And 255)) : W.Write(CByte(0)) : W.Write(CByte(lens(i)))
            off += lens(i)
        Next
        W.Write(CByte(&HFF))
        W.Write(New Byte() {11, 0, 8, &H98, 0, 0, 2, 0, 0, 0, 0, 0, 0})
    End Sub

    Private Sub Login(msg As Byte())
        Dim ps = BitConverter.ToInt32(msg, 8)
        PacketSize = If(ps < 512, 4096, Math.Min(ps, 32767))
        Dim db = Encoding.Unicode.GetString(msg, BitConverter.ToUInt16(msg, 68), BitConverter.ToUInt16(msg, 70) * 2)
        Cat = Catalog.Open(Data, If(db = "", "master", db))
        EnvChange(1, Cat.Name, "master")
        Dim p = Begin(&HE3) : W.Write(CByte(7)) : W.Write(CByte(5)) : W.Write(Collation) : W.Write(CByte(0)) : Finish(p)
        EnvChange(2, "us_english", "")
        p = Begin(&HAD) : W.Write(CByte(1)) : W.Write(New Byte() {&H74, 0, 0, 4}) : BVar("Microsoft SQL Server") : W.Write(New Byte() {11, 0, 8, &H98}) : Finish(p)
        EnvChange(4, PacketSize.ToString(), "4096")
        Done(&HFD, 0, 0, 0)
    End Sub

    Private Sub Rpc(msg As Byte())
        Dim rd As New BinaryReader(New MemoryStream(msg), Encoding.Unicode), name As String
        rd.BaseStream.Position = Headers(msg)
        Dim len = rd.ReadUInt16()
        name = If(len = &HFFFF, "#" & rd.ReadUInt16(), New String(rd.ReadChars(len)))
        rd.ReadUInt16()
        Dim names As New List(Of String), vals As New List(Of Object)
        While rd.BaseStream.Position < msg.Length AndAlso msg(CInt(rd.BaseStream.Position)) < &H80
            names.Add(New String(rd.ReadChars(rd.ReadByte())).ToLowerInvariant()) : rd.ReadByte()
            vals.Add(TdsValue.Read(rd))
        End While
        ' sp_executesql: statement, parameter declarations, values (other procedures are accepted and do nothing)
        Dim ok = True, defs = If(vals.Count > 1 AndAlso vals(1) IsNot DBNull.Value, CStr(vals(1)), "")
        If (name = "#10" OrElse name.ToLowerInvariant().EndsWith("sp_executesql")) AndAlso vals.Count > 0 Then
            Dim prms As New Dictionary(Of String, Object)
            Dim declared = TSql.Split(TSql.Tokenize(defs.Replace(",", " ; "))).Select(Function(x) x(0).ToLowerInvariant()).ToList()
            For i = 2 To vals.Count - 1
                Dim k = If(names(i) <> "", names(i), If(i - 2 < declared.Count, declared(i - 2), "@p" & (i - 2)))
                prms(If(k.StartsWith("@"), k, "@" & k)) = TdsValue.ForSqlite(vals(i))
            Next
            ok = Batch(CStr(vals(0)), prms, True)
        End If
        W.Write(CByte(&H79)) : W.Write(If(ok, 0, 1))
        Done(&HFE, If(ok, 0S, 2S), &HE0, 0)
    End Sub

    Private Function Begin(token As Byte) As Long
        W.Write(token) : W.Write(0US) : Return Out.Position
    End Function

    Private Sub Finish(start As Long)
        Dim e = Out.Position : Out.Position = start - 2 : W.Write(CUShort(e - start)) : Out.Position = e
    End Sub

    Private Sub BVar(s As String)
        W.Write(CByte(s.Length)) : W.Write(Encoding.Unicode.GetBytes(s))
    End Sub

    Private Sub EnvChange(type As Byte, value As String, old As String)
        Dim p = Begin(&HE3) : W.Write(type) : BVar(value) : BVar(old) : Finish(p)
    End Sub

    Private Sub Done(token As Byte, status As Short, cmd As Short, count As Long)
        W.Write(token) : W.Write(status) : W.Write(cmd) : W.Write(count)
    End Sub

    Private Sub ErrorToken(text As String)
        ' Every error goes out as number 50000, state 1 and severity 16 from server SQLSTANDIN,
        ' where SQL Server sends the number and severity of the actual error.
        Dim p = Begin(&HAA) : W.Write(50000) : W.Write(CByte(1)) : W.Write(CByte(16))
        W.Write(CUShort(text.Length)) : W.Write(Encoding.Unicode.GetBytes(text)) : BVar("SQLSTANDIN") : BVar("") : W.Write(1) : Finish(p)
    End Sub

    Private Sub WriteRows(r As Result)
        W.Write(CByte(&H81)) : W.Write(CUShort(r.Columns.Length))
        For Each c In r.Columns
            W.Write(0) : W.Write(1US)
            TdsValue.WriteType(W, c, Collation)
            BVar(c.Name)
        Next
        For Each row In r.Rows
            W.Write(CByte(&HD1))
            For i = 0 To row.Length - 1
                TdsValue.WriteValue(W, r.Columns(i), row(i))
            Next
        Next
    End Sub
End Class
