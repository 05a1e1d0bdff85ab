Imports System.Data.Odbc
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.IO

''' <summary>
''' This main form keeps the connection and folder settings in text boxes. It runs the conversions
''' checked in lstConversions on the UI thread and reports each one to the on-screen log and the log
''' file.
''' </summary>
Public Class frmMain

    ' Connections tried in the current run: name -> Nothing when open, else why it could not be opened.
    Private openState As New Dictionary(Of String, String)

    ''' <summary>
    ''' This single map drives both LoadSettings and SaveSettings. Each key must match a My.Settings
    ''' property name, so adding a setting needs only one entry here.
    ''' </summary>
    Private Function SettingBoxes() As Dictionary(Of String, TextBox)
        Return New Dictionary(Of String, TextBox) From {
            {"SourceServer", txtSourceServer}, {"SourceData", txtSourceData}, {"SourceImageServer", txtSourceImageServer},
            {"SourceImageData", txtSourceImageData}, {"SourceText", txtSourceText}, {"DestServer", txtDestServer},
            {"DestDatabase", txtDestDatabase}, {"LogFolder", txtLogFolder}, {"ImageLocation", txtSrcImages},
            {"ImageDest", txtImageDest}, {"SplitTiffsInAdvance", txtTiffsSplit}}
    End Function

    Private Function DestConnectionString() As String
        ' Only the server and catalog are given. The same string feeds the SqlConnection, the OLE
        ' DB destination (with a provider prefix) and ConversionStorage.Database.
        Return "Data Source=" & My.Settings.DestServer & ";Initial Catalog=" & My.Settings.DestDatabase
    End Function

    ''' <summary>Fills the boxes from My.Settings and the department list from the destination's Departments table.</summary>
    Public Sub LoadSettings()
        For Each p In SettingBoxes()
            ' Appending "" turns a setting that is Nothing into empty text for the box.
            p.Value.Text = My.Settings(p.Key) & ""
        Next
        cboDepartments.Items.Clear()
        ' Without a destination server the department query is skipped, and the list is left
        ' empty.
        If String.IsNullOrEmpty(My.Settings.DestServer) Then Exit Sub
        Try
            Using con As New SqlConnection(DestConnectionString()), cmd As New SqlCommand("SELECT Name FROM Departments ORDER BY Name", con)
                con.Open()
                Using dr As SqlDataReader = cmd.ExecuteReader()
                    While dr.Read()
                        cboDepartments.Items.Add(dr(0) & "")
                    End While
                End Using
            End Using
        Catch ex As Exception
            ' The list stays empty; a department can still be typed.
        End Try
    End Sub

    ''' <summary>Stores the boxes in My.Settings (saved to disk at exit).</summary>
    Public Sub SaveSettings()
        For Each p In SettingBoxes()
            My.Settings(p.Key) = p.Value.Text
        Next
    End Sub

    Private Sub frmMain_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        LoadSettings()
    End Sub

    Private Sub frmMain_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        SaveSettings()
    End Sub

    ''' <summary>Appends a timed line to the on-screen log and, when LogFolder is set, to LogFolder\WelvoVio.log.</summary>
    Public Sub WriteLogEntry(message As String)
        Dim line As String = Now.ToString("yyyy-MM-dd HH:mm:ss") & "  " & message & Environment.NewLine
        txtLog.AppendText(line)
        ' Conversions run on the UI thread, so the box is repainted explicitly; otherwise nothing
        ' would show until the run ends.
        txtLog.Refresh()
        If String.IsNullOrEmpty(My.Settings.LogFolder) Then Exit Sub
        Try
            Directory.CreateDirectory(My.Settings.LogFolder)
            File.AppendAllText(Path.Combine(My.Settings.LogFolder, "WelvoVio.log"), line)
        Catch ex As Exception
            ' A file failure is written to the screen only, not through WriteLogEntry, so it
            ' cannot loop.
            txtLog.AppendText("(log file not written: " & ex.Message & ")" & Environment.NewLine)
        End Try
    End Sub

    ''' <summary>Shows a status line and, when total > 0, the progress current of total.</summary>
    Public Sub SetStatus(message As String, current As Integer, total As Integer)
        lblStatus.Text = message
        ' A total of 0 leaves the bar as it is. The value is clamped to 0..total: for example,
        ' current 15 of total 10 shows 10, and -3 shows 0.
        If total > 0 Then
            prgStatus.Maximum = total
            prgStatus.Value = Math.Max(0, Math.Min(current, total))
        End If
        lblStatus.Refresh()
        prgStatus.Refresh()
    End Sub

    Private Sub btnConvert_Click(sender As Object, e As EventArgs) Handles btnConvert.Click
        RunConversions()
    End Sub

    ' Opens a connection the first time a conversion of this run asks for it; a failure is kept for the run.
    Private Function Opened(Of T)(what As String, server As String, open As Action, con As T) As T
        ' The first request for a connection name tries to open it and records either Nothing
        ' (opened) or the error text. ContainsKey separates "not tried yet" from "tried and open".
        If Not openState.ContainsKey(what) Then
            Try
                If String.IsNullOrEmpty(server) Then Throw New ApplicationException("no server or connection string is set")
                open()
                openState(what) = Nothing
            Catch ex As Exception
                openState(what) = "cannot open the " & what & " connection: " & ex.Message
            End Try
        End If
        ' Later requests for a connection that failed throw the stored message again without
        ' retrying. Every conversion needing that connection then fails, while conversions that do
        ' not need it still run.
        If openState(what) IsNot Nothing Then Throw New ApplicationException(openState(what))
        Return con
    End Function

    ''' <summary>Runs the checked conversions in list order; a failure is logged and the next one runs.</summary>
    Public Sub RunConversions()
        ' Settings are saved first, so the connection strings below use what is currently in the
        ' boxes.
        SaveSettings()
        Dim s = My.Settings
        Dim conSrc As OleDbConnection = Nothing, conImg As OleDbConnection = Nothing, conDestOle As OleDbConnection = Nothing
        Dim conText As OdbcConnection = Nothing, conDest As SqlConnection = Nothing
        ' Clearing the state lets connections that failed in an earlier run be tried again.
        openState.Clear()
        btnConvert.Enabled = False
        Try
            conSrc = New OleDbConnection("Provider=SQLOLEDB;Data Source=" & s.SourceServer & ";Initial Catalog=" & s.SourceData)
            conImg = New OleDbConnection("Provider=SQLOLEDB;Data Source=" & s.SourceImageServer & ";Initial Catalog=" & s.SourceImageData)
            conText = New OdbcConnection(s.SourceText)
            conDest = New SqlConnection(DestConnectionString())
            conDestOle = New OleDbConnection("Provider=SQLOLEDB;" & DestConnectionString())
            ' This is set before any conversion runs, so the storage layer writes to the same
            ' destination.
            ConversionStorage.Database.ConnectionString = conDest.ConnectionString
            ' These functions defer opening: a connection is opened only when a checked conversion
            ' first asks for it.
            Dim src = Function() Opened("source", s.SourceServer, Sub() conSrc.Open(), conSrc)
            Dim img = Function() Opened("source image", s.SourceImageServer, Sub() conImg.Open(), conImg)
            ' When USE_SOURCE_TEXT_FILE is False, conText is handed back unopened and is not
            ' recorded in openState.
            Dim txt = Function() If(USE_SOURCE_TEXT_FILE, Opened("source text", s.SourceText, Sub() conText.Open(), conText), conText)
            Dim dest = Function() Opened("destination", s.DestServer, Sub() conDest.Open(), conDest)
            Dim destOle = Function() Opened("destination (OLE DB)", s.DestServer, Sub() conDestOle.Open(), conDestOle)
            If lstConversions.CheckedItems.Count = 0 Then WriteLogEntry("No conversion is checked.")
            ' Conversions run in list order, not in the order they were checked.
            For i As Integer = 0 To lstConversions.Items.Count - 1
                If Not lstConversions.GetItemChecked(i) Then Continue For
                Dim name As String = lstConversions.Items(i).ToString()
                WriteLogEntry(name & ": started")
                SetStatus(name, 0, 0)
                Try
                    ' Names must match the item text exactly. An item that matches no Case is
                    ' still logged as started and finished, with nothing done.
                    Select Case name
                        ' The connection arguments are evaluated before the call, so a connection
                        ' that cannot open throws here and is logged as this conversion's failure.
                        Case "Instruments" : ConvertInstruments(src(), dest())
                        Case "Subdivisions" : ConvertSubdivisions(src(), dest())
                        Case "Customers" : ConvertCustomers(src(), dest())
                        Case "Documents" : ConvertDocuments(src(), txt(), dest())
                        Case "Parties" : ConvertParties(src(), dest())
                        Case "Legals" : ConvertLegals(src(), dest())
                        Case "Related documents" : ConvertRelatedDocs(src(), dest())
                        Case "NIB documents" : ConvertNIBDocs(src(), dest(), img())
                        Case "Historical index" : ConvertHistoricalIndex(src(), dest())
                        Case "Split multi-page TIFFs in advance" : ProcessMultipageTiffsInAdvance(img(), dest())
                        Case "Split TIFFs from export list" : SplitTiffsInAdvance(txt(), dest())
                        Case "Images" : ConvertImages(img(), dest())
                        Case "Redactions" : AddRedactions(img(), dest())
                        Case "Births" : ConvertBirth(txt(), dest())
                        Case "Deaths" : ConvertDeath(txt(), dest())
                        Case "Births and deaths" : ConvertBirthAndDeath(txt(), dest())
                        Case "Marriage licenses" : ConvertMarriageLicenses(txt(), dest())
                        Case "Fix reject images" : FixRejectImages(destOle(), dest())
                        Case "Fix image-only documents" : FixImageOnlyDocs(destOle(), dest())
                        Case "Mortgage registration numbers" : UpdateMortgageReg(src(), dest())
                        Case "Documents from image-only" : UpdateDocsFromImageOnly(src(), txt(), dest())
                        Case "Changed documents' modified date" : UpdateChangedDocsForModDate(src(), txt(), dest())
                        Case "Missing state tax liens" : UpdateMissingStateTaxLiens(src(), txt(), dest())
                    End Select
                    WriteLogEntry(name & ": finished")
                Catch ex As Exception
                    WriteLogEntry(name & " failed: " & ex.Message)
                End Try
            Next
        Catch ex As Exception
            ' This catch is reached only by errors outside the per-conversion Try, such as a
            ' connection string that cannot be parsed when a connection is created.
            WriteLogEntry("The connection settings are not usable: " & ex.Message)
        Finally
            ' Every connection that was created is closed, opened or not. The status is then reset
            ' and the button re-enabled, even after an error.
            If conSrc IsNot Nothing Then conSrc.Close()
            If conImg IsNot Nothing Then conImg.Close()
            If conText IsNot Nothing Then conText.Close()
            If conDest IsNot Nothing Then conDest.Close()
            If conDestOle IsNot Nothing Then conDestOle.Close()
            SetStatus("Ready", 0, 0)
            btnConvert.Enabled = True
        End Try
    End Sub

End Class
