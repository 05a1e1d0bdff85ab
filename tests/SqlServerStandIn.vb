' Test support: runs the SQL Server stand-in (stubs/SqlServer, referenced as a project) in-process on a
' free loopback port with a fresh temporary data folder; Dispose stops it and deletes the folder.
'   Using sql As New SqlServerStandIn()
'       sql.CreateCatalog("Dest", "src/Destination.sql")
'       sql.RunSql("Src", "CREATE TABLE tblCode (CodeType NVARCHAR(20), Code NVARCHAR(20)) INSERT INTO tblCode VALUES ('INSTR', 'WD')")
'       sql.WriteTextFile("Text", "Instrument Mapping.csv", "OldCode,NewCode" & vbLf & "WD,DEED")
'       ... point the settings at sql.Server / sql.OdbcConnectionString() and run the job ...
'       Dim rows = sql.Query("Dest", "SELECT * FROM Instruments")
'   End Using
Imports System.Data
Imports System.Data.SqlClient
Imports System.IO
Imports Microsoft.VisualBasic

Public Class SqlServerStandIn
    Implements IDisposable
    Private ReadOnly Instance As TdsServer
    Public ReadOnly Property DataFolder As String
    Public ReadOnly Property Port As Integer

    Public Sub New()
        DataFolder = Path.Combine(Path.GetTempPath(), "sqlstandin-" & Guid.NewGuid().ToString("N"))
        Instance = New TdsServer(0, DataFolder)
        Instance.Start()
        Port = Instance.Port
    End Sub

    ''' <summary>The value for a server box / Data Source: "127.0.0.1,port".</summary>
    Public ReadOnly Property Server As String
        Get
            Return "127.0.0.1," & Port
        End Get
    End Property

    Public Function SqlConnectionString(catalog As String) As String
        Return "Data Source=" & Server & ";Initial Catalog=" & catalog & ";User ID=conv;Password=conv"
    End Function

    Public Function OleDbConnectionString(catalog As String) As String
        Return "Provider=SQLOLEDB;" & SqlConnectionString(catalog)
    End Function

    ''' <summary>An open connection of the program's OleDb stand-in (stubs/OleDb.vb), typed Object because
    ''' the test project cannot name that type: System.Data has one of the same name.</summary>
    Public Function OpenOleDb(catalog As String) As Object
        Dim t = Reflection.Assembly.Load("WelvoVio").GetType("System.Data.OleDb.OleDbConnection", True)
        Dim con = Activator.CreateInstance(t, OleDbConnectionString(catalog))
        CallByName(con, "Open", CallType.Method)
        Return con
    End Function

    ''' <summary>The ODBC (FreeTDS) connection string for a catalog, by default the text catalog "Text".</summary>
    Public Function OdbcConnectionString(Optional catalog As String = "Text") As String
        Return "Driver=FreeTDS;Server=127.0.0.1;Port=" & Port & ";Database=" & catalog & ";UID=conv;PWD=conv;TDS_Version=7.4"
    End Function

    ''' <summary>Runs a T-SQL script file (GO lines separate batches) in a catalog, e.g. src/Destination.sql.</summary>
    Public Sub CreateCatalog(catalog As String, scriptFile As String)
        TdsServer.LoadScript(DataFolder, catalog, scriptFile)
    End Sub

    ''' <summary>Runs T-SQL text (statements, GO lines allowed) in a catalog; throws on the first error.</summary>
    Public Sub RunSql(catalog As String, sql As String)
        TdsServer.RunScript(DataFolder, catalog, sql)
    End Sub

    ''' <summary>Writes a table file of the text catalog folder (first line = column names); returns its path.</summary>
    Public Function WriteTextFile(catalog As String, fileName As String, content As String) As String
        Dim folder = Path.Combine(DataFolder, catalog)
        Directory.CreateDirectory(folder)
        File.WriteAllText(Path.Combine(folder, fileName), content)
        Return Path.Combine(folder, fileName)
    End Function

    ''' <summary>Reads a query's rows through SqlClient, as the program would see them.</summary>
    Public Function Query(catalog As String, sql As String) As DataTable
        Dim table As New DataTable
        Using a As New SqlDataAdapter(sql, SqlConnectionString(catalog))
            a.Fill(table)
        End Using
        Return table
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Instance.Stop()
        SqlConnection.ClearAllPools()
        Try
            Directory.Delete(DataFolder, True)
        Catch ex As IOException
        End Try
    End Sub
End Class
