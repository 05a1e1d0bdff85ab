' Stand-in for the ConversionStorage library (the destination data layer), which cannot be had
' here. The conversion routines hand it Domain objects; the DataController classes write them into
' the destination database through System.Data.SqlClient, with parameters, on the connection
' string that frmMain sets before a run. The entity classes live in ConversionStorage.*.vb beside
' this file.
Imports System.Data.SqlClient

Namespace Global.ConversionStorage

    ''' <summary>The destination connection that every DataController call uses.</summary>
    Public NotInheritable Class Database
        Public Shared Property ConnectionString As String

        ''' <summary>Runs one statement; nameValues holds parameter names and values in pairs.</summary>
        Friend Shared Function Execute(sql As String, ParamArray nameValues() As Object) As Integer
            Using con As New SqlConnection(ConnectionString), cmd As New SqlCommand(sql, con)
                For i As Integer = 0 To nameValues.Length - 2 Step 2
                    cmd.Parameters.AddWithValue(CStr(nameValues(i)), If(nameValues(i + 1), DBNull.Value))
                Next
                con.Open()
                Return cmd.ExecuteNonQuery()
            End Using
        End Function

        ''' <summary>Inserts one row; columnValues holds column names and values in pairs.</summary>
        Friend Shared Sub Insert(table As String, ParamArray columnValues() As Object)
            Dim columns As New List(Of String)
            Dim args As New List(Of Object)
            For i As Integer = 0 To columnValues.Length - 2 Step 2
                columns.Add(CStr(columnValues(i)))
                args.Add("@" & CStr(columnValues(i)))
                args.Add(columnValues(i + 1))
            Next
            Execute("INSERT INTO " & table & " (" & String.Join(", ", columns) & ") VALUES (@" &
                    String.Join(", @", columns) & ")", args.ToArray())
        End Sub
    End Class

    Namespace Domain
        Public Class ConversionLog
            Public Property DocID As Integer
            Public Property DocNumber As String
            Public Property OriginalValue As String
            Public Property NewValue As String
            Public Property Exception As String
            Public Property InnerException As String
            Public Property Comment As String
            Public Property ConversionSection As String
            Public Property Type As String
        End Class
    End Namespace

    Namespace DataController
        Public NotInheritable Class ConversionLogProvider
            Public Shared Sub StoreConversionLogs(logs As List(Of Domain.ConversionLog))
                For Each log As Domain.ConversionLog In logs
                    Database.Insert("ConversionLog", "DocID", log.DocID, "DocNumber", log.DocNumber,
                                    "OriginalValue", log.OriginalValue, "NewValue", log.NewValue,
                                    "Exception", log.Exception, "InnerException", log.InnerException,
                                    "Comment", log.Comment, "ConversionSection", log.ConversionSection,
                                    "Type", log.Type, "LogDateTime", Now)
                Next
            End Sub
        End Class
    End Namespace

End Namespace
