Imports System.Reflection
Imports WelvoVio

' Tests share My.Settings and the stand-in's port range, so they run one at a time.
<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs conversions the way the Convert button does: a SQL Server stand-in with the destination
''' made from src/Destination.sql, the settings pointed at it, the chosen list entries checked on
''' frmMain and RunConversions. Folder is a temporary folder for images and the resource_path.
''' </summary>
Public Class JobHarness
    Implements IDisposable

    Public ReadOnly Sql As New SqlServerStandIn()
    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "welvovio-" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        Directory.CreateDirectory(Folder)
        Sql.CreateCatalog("Dest", RepoFile("src/Destination.sql"))
        Sql.RunSql("Src", "CREATE TABLE Placeholder (ID INT)")
        Dim s = Global.WelvoVio.My.MySettings.Default
        s.SourceServer = Sql.Server & ";User ID=conv;Password=conv"
        s.SourceData = "Src"
        s.SourceImageServer = s.SourceServer
        s.SourceImageData = "Src"
        s.SourceText = Sql.OdbcConnectionString()
        s.DestServer = s.SourceServer
        s.DestDatabase = "Dest"
        s.LogFolder = String.Empty
        s.ImageLocation = Path.Combine(Folder, "source")
        s.ImageDest = String.Empty
        s.SplitTiffsInAdvance = String.Empty
    End Sub

    ''' <summary>A file of the repository, found from the test assembly's folder upwards.</summary>
    Public Shared Function RepoFile(relativePath As String) As String
        Dim dir As String = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location)
        While Not File.Exists(Path.Combine(dir, relativePath))
            dir = Path.GetDirectoryName(dir)
        End While
        Return Path.Combine(dir, relativePath)
    End Function

    Public ReadOnly Property Form As frmMain
        Get
            Return Global.WelvoVio.My.MyProject.Forms.frmMain
        End Get
    End Property

    ''' <summary>Loads the settings into the form, checks the named entries, runs them; returns the on-screen log.</summary>
    Public Function Run(ParamArray entries() As String) As String
        Form.LoadSettings()
        For i As Integer = 0 To Form.lstConversions.Items.Count - 1
            Form.lstConversions.SetItemChecked(i, entries.Contains(Form.lstConversions.Items(i).ToString()))
        Next
        Form.txtLog.Clear()
        Form.RunConversions()
        Return Form.txtLog.Text
    End Function

    Public Function Dest(query As String) As DataTable
        Return Sql.Query("Dest", query)
    End Function

    ''' <summary>A destination query's rows, each as its values joined by "|".</summary>
    Public Function Rows(query As String) As String()
        Return Dest(query).Rows.Cast(Of DataRow).Select(Function(r) String.Join("|", r.ItemArray.Select(Function(v) v.ToString()))).ToArray()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Sql.Dispose()
        Try
            Directory.Delete(Folder, True)
        Catch ex As IOException
        End Try
    End Sub

End Class
