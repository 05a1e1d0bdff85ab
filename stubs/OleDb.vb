' Stand-in for System.Data.OleDb (the OLE DB provider is Windows-only; under Mono every member throws).
' Only the members the conversion routines call, handed on to System.Data.SqlClient: the connection
' string loses its Provider= part (and keys SqlClient does not know), "?" placeholders are bound by
' position as @p0, @p1..., and a reader opened while another reader is open on the same connection
' gets a SqlConnection of its own (as OLE DB does), closed with that reader.
Imports System.Collections
Imports System.Collections.Generic
Imports System.Data.Common
Imports System.Data.SqlClient

Namespace Global.System.Data.OleDb

    Public Class OleDbConnection
        Implements IDisposable
        Public Property ConnectionString As String
        Friend Sql As SqlConnection, Busy As OleDbDataReader

        Public Sub New(Optional connectionString As String = Nothing)
            Me.ConnectionString = connectionString
        End Sub

        Public ReadOnly Property State As ConnectionState
            Get
                Return If(Sql Is Nothing, ConnectionState.Closed, Sql.State)
            End Get
        End Property

        Friend Function SqlConnectionString() As String
            Dim src As New DbConnectionStringBuilder With {.ConnectionString = ConnectionString}, b As New SqlConnectionStringBuilder
            For Each k As String In src.Keys
                ' Integrated security and trusted_connection are dropped even though SqlClient
                ' accepts them, so the SqlConnection falls back to the User ID and Password in the
                ' string. A real OleDbConnection would hand these keys to the provider and use
                ' Windows authentication.
                If {"provider", "integrated security", "trusted_connection"}.Contains(k.ToLowerInvariant()) Then Continue For
                Try
                    b(k) = src(k)
                Catch ex As ArgumentException ' an OLE DB-only key
                End Try
            Next
            Return b.ConnectionString
        End Function

        Public Sub Open()
            ' Calling Open while already open replaces Sql with a new connection and does not
            ' dispose the old one. The real OleDbConnection throws InvalidOperationException in
            ' that case.
            Sql = New SqlConnection(SqlConnectionString())
            Sql.Open()
        End Sub

        Public Sub Close()
            If Sql IsNot Nothing Then Sql.Dispose()
            Sql = Nothing : Busy = Nothing
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Close()
        End Sub

        ''' <summary>Runs f on the open connection, or on one of its own when a reader holds that one (or it
        ''' is closed); with keep the own connection stays open (a reader closes it).</summary>
        Friend Function Run(Of T)(f As Func(Of SqlConnection, T), Optional keep As Boolean = False) As T
            ' When the connection is closed, commands and adapters still run here on a connection
            ' of their own. The real OleDbCommand throws InvalidOperationException unless its
            ' connection is open. A command with no Connection fails here with
            ' NullReferenceException rather than the library's InvalidOperationException.
            If Sql IsNot Nothing AndAlso Sql.State = ConnectionState.Open AndAlso (Busy Is Nothing OrElse Busy.IsClosed) Then Return f(Sql)
            Dim c As New SqlConnection(SqlConnectionString()), ok = False
            Try
                c.Open()
                Dim r = f(c)
                ok = True
                Return r
            Finally
                If Not (ok AndAlso keep) Then c.Dispose()
            End Try
        End Function
    End Class

    Public Class OleDbParameter
        Public Property ParameterName As String
        Public Property Value As Object
    End Class

    Public Class OleDbParameterCollection
        Inherits List(Of OleDbParameter)
        Public Function AddWithValue(name As String, value As Object) As OleDbParameter
            Dim p As New OleDbParameter With {.ParameterName = name, .Value = value}
            Add(p)
            Return p
        End Function
    End Class

    Public Class OleDbCommand
        Implements IDisposable
        Public Property CommandText As String
        Public Property Connection As OleDbConnection
        Public Property CommandTimeout As Integer = 30
        Public ReadOnly Property Parameters As New OleDbParameterCollection

        Public Sub New(Optional cmdText As String = Nothing, Optional connection As OleDbConnection = Nothing)
            CommandText = cmdText : Me.Connection = connection
        End Sub

        ''' <summary>The SqlCommand for this command on con: "?" (outside quotes) becomes @p0, @p1, ...</summary>
        Friend Function ToSql(con As SqlConnection) As SqlCommand
            Dim sb As New Text.StringBuilder, n = 0, quote As Char = Nothing
            For Each c In If(CommandText, "")
                If quote <> Nothing Then
                    If c = quote Then quote = Nothing
                ElseIf c = "'"c OrElse c = """"c OrElse c = "["c Then
                    quote = If(c = "["c, "]"c, c)
                ElseIf c = "?"c Then
                    sb.Append("@p" & n) : n += 1 : Continue For
                End If
                sb.Append(c)
            Next
            Dim cmd As New SqlCommand(sb.ToString(), con) With {.CommandTimeout = CommandTimeout}
            For i = 0 To Parameters.Count - 1
                Dim name = If(n > 0, "@p" & i, Parameters(i).ParameterName)
                cmd.Parameters.AddWithValue(If(name.StartsWith("@"), name, "@" & name), If(Parameters(i).Value, DBNull.Value))
            Next
            Return cmd
        End Function

        Public Function ExecuteReader(Optional behavior As CommandBehavior = CommandBehavior.Default) As OleDbDataReader
            Return Connection.Run(Function(c)
                                      Dim own = c IsNot Connection.Sql
                                      Dim r As New OleDbDataReader(ToSql(c).ExecuteReader(If(own, behavior Or CommandBehavior.CloseConnection, behavior)))
                                      If Not own Then Connection.Busy = r
                                      Return r
                                  End Function, True)
        End Function

        Public Function ExecuteScalar() As Object
            Return Connection.Run(Function(c) ToSql(c).ExecuteScalar())
        End Function

        Public Function ExecuteNonQuery() As Integer
            Return Connection.Run(Function(c) ToSql(c).ExecuteNonQuery())
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class OleDbDataAdapter
        Implements IDisposable
        Public Property SelectCommand As OleDbCommand

        Public Sub New(Optional selectCommand As OleDbCommand = Nothing)
            Me.SelectCommand = selectCommand
        End Sub

        Public Function Fill(dataTable As DataTable) As Integer
            Return SelectCommand.Connection.Run(Function(c) New SqlDataAdapter(SelectCommand.ToSql(c)).Fill(dataTable))
        End Function

        Public Function Fill(dataSet As DataSet) As Integer
            Return SelectCommand.Connection.Run(Function(c) New SqlDataAdapter(SelectCommand.ToSql(c)).Fill(dataSet))
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    ''' <summary>A SqlDataReader seen as an OleDbDataReader (IDataReader, indexers, "!" access).</summary>
    Public Class OleDbDataReader
        Inherits DbDataReader
        Private ReadOnly R As SqlDataReader

        Friend Sub New(reader As SqlDataReader)
            R = reader
        End Sub

        Public Overrides Sub Close()
            R.Close()
        End Sub
        Default Public Overrides ReadOnly Property Item(name As String) As Object
            Get
                Return R(name)
            End Get
        End Property
        Default Public Overrides ReadOnly Property Item(i As Integer) As Object
            Get
                Return R(i)
            End Get
        End Property
        Public Overrides ReadOnly Property Depth As Integer
            Get
                Return R.Depth
            End Get
        End Property
        Public Overrides ReadOnly Property FieldCount As Integer
            Get
                Return R.FieldCount
            End Get
        End Property
        Public Overrides ReadOnly Property HasRows As Boolean
            Get
                Return R.HasRows
            End Get
        End Property
        Public Overrides ReadOnly Property IsClosed As Boolean
            Get
                Return R.IsClosed
            End Get
        End Property
        Public Overrides ReadOnly Property RecordsAffected As Integer
            Get
                Return R.RecordsAffected
            End Get
        End Property
        Public Overrides Function Read() As Boolean
            Return R.Read()
        End Function
        Public Overrides Function NextResult() As Boolean
            Return R.NextResult()
        End Function
        Public Overrides Function GetName(i As Integer) As String
            Return R.GetName(i)
        End Function
        Public Overrides Function GetOrdinal(name As String) As Integer
            Return R.GetOrdinal(name)
        End Function
        Public Overrides Function GetDataTypeName(i As Integer) As String
            Return R.GetDataTypeName(i)
        End Function
        Public Overrides Function GetFieldType(i As Integer) As Type
            Return R.GetFieldType(i)
        End Function
        Public Overrides Function GetValue(i As Integer) As Object
            Return R.GetValue(i)
        End Function
        Public Overrides Function GetValues(v() As Object) As Integer
            Return R.GetValues(v)
        End Function
        Public Overrides Function IsDBNull(i As Integer) As Boolean
            Return R.IsDBNull(i)
        End Function
        Public Overrides Function GetBoolean(i As Integer) As Boolean
            Return R.GetBoolean(i)
        End Function
        Public Overrides Function GetByte(i As Integer) As Byte
            Return R.GetByte(i)
        End Function
        Public Overrides Function GetBytes(i As Integer, o As Long, b() As Byte, bo As Integer, n As Integer) As Long
            Return R.GetBytes(i, o, b, bo, n)
        End Function
        Public Overrides Function GetChar(i As Integer) As Char
            Return R.GetChar(i)
        End Function
        Public Overrides Function GetChars(i As Integer, o As Long, b() As Char, bo As Integer, n As Integer) As Long
            Return R.GetChars(i, o, b, bo, n)
        End Function
        Public Overrides Function GetDateTime(i As Integer) As Date
            Return R.GetDateTime(i)
        End Function
        Public Overrides Function GetDecimal(i As Integer) As Decimal
            Return R.GetDecimal(i)
        End Function
        Public Overrides Function GetDouble(i As Integer) As Double
            Return R.GetDouble(i)
        End Function
        Public Overrides Function GetFloat(i As Integer) As Single
            Return R.GetFloat(i)
        End Function
        Public Overrides Function GetGuid(i As Integer) As Guid
            Return R.GetGuid(i)
        End Function
        Public Overrides Function GetInt16(i As Integer) As Short
            Return R.GetInt16(i)
        End Function
        Public Overrides Function GetInt32(i As Integer) As Integer
            Return R.GetInt32(i)
        End Function
        Public Overrides Function GetInt64(i As Integer) As Long
            Return R.GetInt64(i)
        End Function
        Public Overrides Function GetString(i As Integer) As String
            Return R.GetString(i)
        End Function
        Public Overrides Function GetEnumerator() As IEnumerator
            Return CType(R, IEnumerable).GetEnumerator()
        End Function
    End Class
End Namespace
