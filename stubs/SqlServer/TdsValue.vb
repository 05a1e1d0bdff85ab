' Stand-in for Microsoft SQL Server: TDS data types - RPC parameter values in, result columns out.
Imports System.IO
Imports System.Text

''' <summary>
''' Turns RPC parameter bytes into .NET values and writes result column types and row values,
''' covering fewer types than SQL Server in both directions; an unknown incoming type throws
''' NotSupportedException, and a column kind outside WriteType's cases gets no type bytes at all.
''' </summary>
Friend Module TdsValue
    Private ReadOnly Base1900 As New DateTime(1900, 1, 1)

    ''' <summary>Reads TYPE_INFO and value of an RPC parameter (the nullable types SqlClient and FreeTDS send); NULL is DBNull.</summary>
    Public Function Read(rd As BinaryReader) As Object
        Dim t = rd.ReadByte(), n As Integer
        Select Case t
            Case &H26, &H68, &H6D, &H6E, &H6F, &H24 ' INTN BITN FLTN MONEYN DATETIMN GUID
                rd.ReadByte() : n = rd.ReadByte()
                If n = 0 Then Return DBNull.Value
                Select Case t
                    Case &H26
                        If n = 8 Then Return rd.ReadInt64()
                        Return If(n = 1, CInt(rd.ReadByte()), If(n = 2, CInt(rd.ReadInt16()), rd.ReadInt32()))
                    Case &H68 : Return rd.ReadByte() <> 0
                    Case &H6D : Return If(n = 4, CDbl(rd.ReadSingle()), rd.ReadDouble())
                    Case &H6E : Return Money(rd, n)
                    Case &H6F : Return DateValue(rd, n)
                    Case Else : Return New Guid(rd.ReadBytes(16)).ToString()
                End Select
            Case &H6A, &H6C ' DECIMALN NUMERICN
                rd.ReadByte() : rd.ReadByte()
                Dim scale = rd.ReadByte(), b(15) As Byte
                n = rd.ReadByte()
                If n = 0 Then Return DBNull.Value
                Dim neg = rd.ReadByte() = 0
                rd.Read(b, 0, n - 1)
                Return New Decimal(BitConverter.ToInt32(b, 0), BitConverter.ToInt32(b, 4), BitConverter.ToInt32(b, 8), neg, scale)
            Case &H28 ' DATE
                Return If(rd.ReadByte() = 0, DBNull.Value, CObj(DayOf(rd)))
            Case &H29, &H2A, &H2B ' TIME DATETIME2 DATETIMEOFFSET
                Dim scale = rd.ReadByte(), tb(7) As Byte
                n = rd.ReadByte()
                If n = 0 Then Return DBNull.Value
                rd.Read(tb, 0, If(scale <= 2, 3, If(scale <= 4, 4, 5)))
                Dim ticks = BitConverter.ToInt64(tb, 0) * CLng(Math.Pow(10, 7 - scale))
                If t = &H29 Then Return New TimeSpan(ticks).ToString()
                Dim d = DayOf(rd).AddTicks(ticks)
                Return If(t = &H2B, d.AddMinutes(rd.ReadInt16()), d)
            Case &HE7, &HEF, &HA7, &HAF, &HA5, &HAD ' (N)VARCHAR (N)CHAR VARBINARY BINARY
                Dim max = rd.ReadUInt16()
                If t <> &HA5 AndAlso t <> &HAD Then rd.ReadBytes(5)
                If max = &HFFFF Then Return Bytes(t, Plp(rd))
                n = rd.ReadUInt16()
                Return Bytes(t, If(n = &HFFFF, Nothing, rd.ReadBytes(n)))
            Case &H63, &H23, &H22 ' NTEXT TEXT IMAGE
                rd.ReadInt32()
                If t <> &H22 Then rd.ReadBytes(5)
                n = rd.ReadInt32()
                Return Bytes(t, If(n = -1, Nothing, rd.ReadBytes(n)))
        End Select
        Throw New NotSupportedException("TDS type 0x" & t.ToString("X2") & " is not supported by the stand-in")
    End Function

    Private Function Plp(rd As BinaryReader) As Byte()
        If rd.ReadUInt64() = &HFFFFFFFFFFFFFFFFUL Then Return Nothing
        Dim ms As New MemoryStream
        Do
            Dim n = rd.ReadInt32()
            If n = 0 Then Return ms.ToArray()
            ms.Write(rd.ReadBytes(n), 0, n)
        Loop
    End Function

    Private Function Bytes(t As Byte, b As Byte()) As Object
        If b Is Nothing Then Return DBNull.Value
        If t = &HE7 OrElse t = &HEF OrElse t = &H63 Then Return Encoding.Unicode.GetString(b)
        If t = &HA7 OrElse t = &HAF OrElse t = &H23 Then Return Encoding.GetEncoding(1252).GetString(b)
        Return b
    End Function

    Private Function Money(rd As BinaryReader, n As Integer) As Decimal
        If n = 4 Then Return rd.ReadInt32() / 10000D
        Dim hi As Long = rd.ReadInt32()
        Return ((hi << 32) Or rd.ReadUInt32()) / 10000D
    End Function

    Private Function DateValue(rd As BinaryReader, n As Integer) As Date
        If n = 4 Then Return Base1900.AddDays(rd.ReadUInt16()).AddMinutes(rd.ReadUInt16())
        Return Base1900.AddDays(rd.ReadInt32()).AddTicks(rd.ReadUInt32() * 100000L \ 3)
    End Function

    Private Function DayOf(rd As BinaryReader) As Date
        Dim b = rd.ReadBytes(3)
        Return New Date(1, 1, 1).AddDays(b(0) Or (CInt(b(1)) << 8) Or (CInt(b(2)) << 16))
    End Function

    ''' <summary>A parameter value as it is bound to SQLite (dates as ISO text, bits as 0/1).</summary>
    Public Function ForSqlite(v As Object) As Object
        If TypeOf v Is Boolean Then Return If(CBool(v), 1L, 0L)
        If TypeOf v Is Integer OrElse TypeOf v Is Long Then Return CLng(v)
        If TypeOf v Is Decimal Then Return CDbl(v)
        If TypeOf v Is Date Then Return TSql.IsoDate(CDate(v))
        Return v
    End Function

    Public Sub WriteType(w As BinaryWriter, c As Column, collation As Byte())
        Select Case c.Kind
            Case SqlKind.Int : w.Write(New Byte() {&H26, 4})
            Case SqlKind.BigInt : w.Write(New Byte() {&H26, 8})
            Case SqlKind.Bit : w.Write(New Byte() {&H68, 1})
            Case SqlKind.Float : w.Write(New Byte() {&H6D, 8})
            ' Decimal columns always go out as precision 38 with the scale capped at 28, where SQL
            ' Server reports each column's declared precision and scale.
            Case SqlKind.Dec : w.Write(New Byte() {&H6A, 17, 38, CByte(Math.Min(c.Scale, 28))})
            Case SqlKind.DateTime : w.Write(New Byte() {&H6F, 8})
            Case SqlKind.NVarChar : w.Write(CByte(&HE7)) : w.Write(If(c.IsLong, &HFFFFUS, 8000US)) : w.Write(collation)
            Case SqlKind.VarBinary : w.Write(CByte(&HA5)) : w.Write(If(c.IsLong, &HFFFFUS, 8000US))
        End Select
    End Sub

    Public Sub WriteValue(w As BinaryWriter, c As Column, v As Object)
        Dim null = v Is DBNull.Value
        Select Case c.Kind
            Case SqlKind.NVarChar, SqlKind.VarBinary
                Dim b = If(null, Nothing, If(c.Kind = SqlKind.NVarChar, Encoding.Unicode.GetBytes(CStr(v)), CType(v, Byte())))
                If Not c.IsLong Then
                    w.Write(If(null, &HFFFFUS, CUShort(b.Length)))
                ElseIf null Then
                    w.Write(&HFFFFFFFFFFFFFFFFUL)
                Else
                    w.Write(CULng(b.Length))
                    If b.Length > 0 Then w.Write(b.Length)
                End If
                If b IsNot Nothing Then w.Write(b)
                If c.IsLong AndAlso Not null Then w.Write(0)
                Return
        End Select
        If null Then w.Write(CByte(0)) : Return
        Select Case c.Kind
            Case SqlKind.Int : w.Write(CByte(4)) : w.Write(CInt(v))
            Case SqlKind.BigInt : w.Write(CByte(8)) : w.Write(CLng(v))
            Case SqlKind.Bit : w.Write(CByte(1)) : w.Write(CByte(If(CBool(v), 1, 0)))
            Case SqlKind.Float : w.Write(CByte(8)) : w.Write(CDbl(v))
            Case SqlKind.Dec
                Dim m = CDec(v), bits = Decimal.GetBits(Decimal.Truncate(Math.Abs(m) * CDec(Math.Pow(10, Math.Min(c.Scale, 28)))))
                w.Write(CByte(17)) : w.Write(CByte(If(m < 0, 0, 1))) : w.Write(bits(0)) : w.Write(bits(1)) : w.Write(bits(2)) : w.Write(0)
            Case SqlKind.DateTime
                Dim d = CDate(v), days = (d.Date - Base1900).Days, t = CLng(Math.Round(d.TimeOfDay.Ticks * 3 / 100000.0))
                If t >= 25920000 Then days += 1 : t = 0
                w.Write(CByte(8)) : w.Write(days) : w.Write(CUInt(t))
        End Select
    End Sub
End Module
