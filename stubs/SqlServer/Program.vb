' Stand-in for Microsoft SQL Server: a TDS 7.4 listener on 127.0.0.1 backed by SQLite.
' Usage: mono SqlServer.exe [--port N] [--data DIR] [--load CATALOG FILE]... [--init CATALOG FILE]... [--no-serve]
'   --port N       TCP port on 127.0.0.1 (default 14330; 0 = any free port, printed at start)
'   --data DIR     data folder (default ./data): <catalog>.db files, sub-folders are text catalogs
'   --load C F     run the SQL script F (batches separated by lines that are just GO) in catalog C
'   --init C F     the same, but only when catalog C has no .db file yet (creating a destination once)
'   --no-serve     exit after the scripts instead of serving
' Any login is accepted; the database named in the login is the catalog (created empty if new).
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text.RegularExpressions
Imports System.Threading

Public Class TdsServer
    Private ReadOnly Folder As String, Wanted As Integer
    Private Listener As TcpListener
    Private ReadOnly Clients As New List(Of TcpClient)

    Public Sub New(port As Integer, dataFolder As String)
        Wanted = port : Folder = Path.GetFullPath(dataFolder)
    End Sub

    ''' <summary>The port listened on (the actual one when 0 was asked for).</summary>
    Public ReadOnly Property Port As Integer
        Get
            Return If(Listener Is Nothing, Wanted, CType(Listener.LocalEndpoint, IPEndPoint).Port)
        End Get
    End Property

    Public Sub Start()
        Directory.CreateDirectory(Folder)
        Listener = New TcpListener(IPAddress.Loopback, Wanted)
        Listener.Start()
        Dim t As New Thread(AddressOf Accept) With {.IsBackground = True}
        t.Start()
    End Sub

    Private Sub Accept()
        Try
            Do
                Dim c = Listener.AcceptTcpClient()
                c.NoDelay = True
                SyncLock Clients
                    Clients.Add(c)
                End SyncLock
                Dim t As New Thread(AddressOf New TdsSession(c, Folder).Run) With {.IsBackground = True}
                t.Start()
            Loop
        Catch ex As SocketException
        Catch ex As ObjectDisposedException
        Catch ex As InvalidOperationException
        End Try
    End Sub

    ''' <summary>Stops listening, drops the clients and closes the catalogs of the data folder.</summary>
    Public Sub [Stop]()
        If Listener IsNot Nothing Then Listener.Stop()
        SyncLock Clients
            For Each c In Clients
                c.Close()
            Next
            Clients.Clear()
        End SyncLock
        Catalog.CloseAll(Folder)
    End Sub

    ''' <summary>Runs a T-SQL script (batches split on lines that are just GO) in a catalog; throws on the first error.</summary>
    Public Shared Sub LoadScript(dataFolder As String, catalog As String, file As String)
        RunScript(dataFolder, catalog, IO.File.ReadAllText(file))
    End Sub

    ''' <summary>Runs T-SQL text (batches split on lines that are just GO) in a catalog; throws on the first error.</summary>
    Public Shared Sub RunScript(dataFolder As String, catalog As String, sql As String)
        Dim s As New TdsSession(Nothing, dataFolder, catalog)
        For Each batch In Regex.Split(sql, "^\s*GO\s*$", RegexOptions.Multiline Or RegexOptions.IgnoreCase)
            For Each st In TSql.Split(TSql.Tokenize(batch))
                Try
                    s.Exec(st, Nothing)
                Catch ex As Exception
                    Throw New InvalidOperationException(TdsSession.Clean(ex.Message) & " in: " & String.Join(" ", st), ex)
                End Try
            Next
        Next
    End Sub
End Class

Public Module Program
    Public Function Main(args As String()) As Integer
        Dim port = 14330, data = "data", serve = True, loads As New List(Of String())
        Dim i = 0
        Try
            While i < args.Length
                Select Case args(i)
                    Case "--port" : port = Integer.Parse(args(i + 1)) : i += 1
                    Case "--data" : data = args(i + 1) : i += 1
                    Case "--load", "--init" : loads.Add({args(i), args(i + 1), args(i + 2)}) : i += 2
                    Case "--no-serve" : serve = False
                    Case Else : Throw New ArgumentException("unknown argument " & args(i))
                End Select
                i += 1
            End While
            For Each l In loads
                If l(0) = "--init" AndAlso File.Exists(Path.Combine(data, l(1) & ".db")) Then Continue For
                TdsServer.LoadScript(data, l(1), l(2))
                Console.WriteLine("loaded " & l(2) & " into " & l(1))
            Next
            Catalog.CloseAll(data)
        Catch ex As Exception
            Console.Error.WriteLine("SqlServer stand-in: " & ex.Message)
            Return 1
        End Try
        If Not serve Then Return 0
        Dim server As New TdsServer(port, data)
        server.Start()
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1," & server.Port & ", data in " & Path.GetFullPath(data))
        Thread.Sleep(Timeout.Infinite)
        Return 0
    End Function
End Module
