Imports System.Data.SqlClient
Imports System.IO
Imports ConversionStorage.Domain

''' <summary>
''' Helpers shared by the conversion routines: reading source fields, status and conversion log
''' output, and small lookups and updates on the destination connection the caller passes (open).
''' </summary>
Public Module GlobalMethods

    Public Enum ConversionSections
        Instruments
        Subdivisions
        Customers
        Documents
        Parties
        Legals
        RelatedDocs
        Images
        Redactions
        HistoricalIndex
        Birth
        Death
        Marriage
    End Enum

    Public Enum EventType
        Exception
        Update
        Validation
    End Enum

    Public Enum CopyOrMoveImage
        CopyOverwrite
        CopySkip
        Move
    End Enum

    ''' <summary>Set when a run met something the user should look at.</summary>
    Public mWarning As Boolean

    '----- source fields -----

    ''' <summary>The field as text; an empty field name or NULL gives "".</summary>
    Public Function GetDataField(reader As IDataRecord, fieldName As String) As String
        If String.IsNullOrEmpty(fieldName) Then Return String.Empty
        Dim v As Object = reader(fieldName)
        If v Is Nothing OrElse IsDBNull(v) Then Return String.Empty
        Return v.ToString()
    End Function

    ''' <summary>The field as a whole number; an empty field name, NULL or text that is not a number gives 0.</summary>
    Public Function getDataFieldAsInteger(reader As IDataRecord, fieldName As String) As Integer
        If String.IsNullOrEmpty(fieldName) Then Return 0
        Dim v As Object = reader(fieldName)
        If v Is Nothing OrElse IsDBNull(v) OrElse Not IsNumeric(v) Then Return 0
        Return CInt(v)
    End Function

    ''' <summary>The field as a date; an empty field name, NULL or text that is not a date gives Nothing.</summary>
    Public Function getDataFieldAsDateTime(reader As IDataRecord, fieldName As String) As Date
        If String.IsNullOrEmpty(fieldName) Then Return Nothing
        Dim v As Object = reader(fieldName)
        If v Is Nothing OrElse IsDBNull(v) OrElse Not IsDate(v) Then Return Nothing
        Return CDate(v)
    End Function

    '----- status and logs -----

    ''' <summary>Shows message on the status line; writeLog also puts it in the log.</summary>
    Public Sub UpdateStatus(message As String, writeLog As Boolean)
        UpdateStatus(message, 0, 0, writeLog)
    End Sub

    ''' <summary>Shows message and the progress current of total (0, 0 leaves the bar as it is).</summary>
    Public Sub UpdateStatus(message As String, current As Integer, total As Integer, writeLog As Boolean)
        frmMain.SetStatus(message, current, total)
        If writeLog Then frmMain.WriteLogEntry(message)
        Application.DoEvents()
    End Sub

    ''' <summary>Stores one ConversionLog row.</summary>
    Public Sub WriteConversionLog(docID As Integer, docNumber As String, originalValue As String, newValue As String,
                                  exception As String, innerException As String, comment As String,
                                  section As String, type As String)
        Dim log As New ConversionLog With {.DocID = docID, .DocNumber = docNumber, .OriginalValue = originalValue,
            .NewValue = newValue, .Exception = exception, .InnerException = innerException, .Comment = comment,
            .ConversionSection = section, .Type = type}
        ConversionStorage.DataController.ConversionLogProvider.StoreConversionLogs(New List(Of ConversionLog) From {log})
    End Sub

    '----- destination lookups and updates -----

    ''' <summary>Runs a query with @name parameters (names and values in pairs); NULL or no row gives Nothing.</summary>
    Private Function QueryValue(con As SqlConnection, sql As String, ParamArray nameValues() As Object) As Object
        Using cmd As SqlCommand = NewCommand(con, sql, nameValues)
            Dim v As Object = cmd.ExecuteScalar()
            Return If(IsDBNull(v), Nothing, v)
        End Using
    End Function

    Private Sub RunSql(con As SqlConnection, sql As String, ParamArray nameValues() As Object)
        Using cmd As SqlCommand = NewCommand(con, sql, nameValues)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Private Function NewCommand(con As SqlConnection, sql As String, nameValues() As Object) As SqlCommand
        Dim cmd As New SqlCommand(sql, con)
        For i As Integer = 0 To nameValues.Length - 2 Step 2
            cmd.Parameters.AddWithValue(CStr(nameValues(i)), If(nameValues(i + 1), DBNull.Value))
        Next
        Return cmd
    End Function

    ''' <summary>The table's current identity value (the ID of the row inserted last).</summary>
    Public Function GetNewRecordID(con As SqlConnection, table As String) As Integer
        Return CInt(If(QueryValue(con, "SELECT IDENT_CURRENT(@table)", "@table", table), 0))
    End Function

    ''' <summary>The destination DocID recorded in ConversionKey for a source document ID; 0 when none.</summary>
    Public Function GetKeyId(con As SqlConnection, documentID As String, Optional department As String = Nothing) As Integer
        If department Is Nothing Then
            Return CInt(If(QueryValue(con, "SELECT MAX(DocID) FROM ConversionKey WHERE DocumentID = @id", "@id", documentID), 0))
        End If
        Return CInt(If(QueryValue(con, "SELECT MAX(DocID) FROM ConversionKey WHERE DocumentID = @id AND Department = @dept",
                                  "@id", documentID, "@dept", department), 0))
    End Function

    Public Function GetDepartmentID(con As SqlConnection, name As String) As Integer
        Return CInt(If(QueryValue(con, "SELECT MIN(DepartmentID) FROM Departments WHERE Name = @name", "@name", name), 0))
    End Function

    Public Function GetDeptName(con As SqlConnection, deptID As Integer) As String
        Return CStr(If(QueryValue(con, "SELECT Name FROM Departments WHERE DepartmentID = @id", "@id", deptID), String.Empty))
    End Function

    Public Function GetDepartmentIDFromInstrument(con As SqlConnection, instID As Integer) As Integer
        Return CInt(If(QueryValue(con, "SELECT DepartmentID FROM Instruments WHERE InstrumentID = @id", "@id", instID), 0))
    End Function

    Public Function GetInstID(con As SqlConnection, name As String) As Integer
        Return CInt(If(QueryValue(con, "SELECT MIN(InstrumentID) FROM Instruments WHERE Name = @name", "@name", name), 0))
    End Function

    Public Function GetInstIDByCode(con As SqlConnection, code As String) As Integer
        Return CInt(If(QueryValue(con, "SELECT MIN(InstrumentID) FROM Instruments WHERE Code = @code", "@code", code), 0))
    End Function

    ''' <summary>The instrument of the document's primary DocInstruments row, else its lowest; 0 when none.</summary>
    Public Function GetInstIDFromDoc(con As SqlConnection, docID As Integer) As Integer
        Return CInt(If(QueryValue(con, "SELECT COALESCE(MIN(CASE WHEN IsPrimary = 1 THEN InstrumentID END), MIN(InstrumentID)) FROM DocInstruments WHERE DocID = @doc", "@doc", docID), 0))
    End Function

    Public Function IsRestrictedInstrument(con As SqlConnection, instID As Integer) As Boolean
        Return CBool(If(QueryValue(con, "SELECT IsRestricted FROM Instruments WHERE InstrumentID = @id", "@id", instID), False))
    End Function

    Public Function GetSubIDByCode(con As SqlConnection, code As String) As Integer
        Return CInt(If(QueryValue(con, "SELECT MIN(SubdivisionID) FROM Subdivisions WHERE Code = @code", "@code", code), 0))
    End Function

    Public Function GetDocID(con As SqlConnection, docNumber As String, deptID As Integer) As Integer
        Return CInt(If(QueryValue(con, "SELECT MAX(DocID) FROM Documents WHERE DocNumber = @num AND DepartmentID = @dept",
                                  "@num", docNumber, "@dept", deptID), 0))
    End Function

    ''' <summary>The document's RecordDateTime; Nothing when none.</summary>
    Public Function GetRecordDate(con As SqlConnection, docID As Integer) As Date
        Dim v As Object = QueryValue(con, "SELECT RecordDateTime FROM Documents WHERE DocID = @doc", "@doc", docID)
        If v Is Nothing Then Return Nothing
        Return CDate(v)
    End Function

    ''' <summary>The number of Images rows stored for the document.</summary>
    Public Function GetDocPages(con As SqlConnection, docID As Integer) As Integer
        Return CInt(QueryValue(con, "SELECT COUNT(*) FROM Images WHERE DocID = @doc", "@doc", docID))
    End Function

    Public Sub UpdateDocPages(con As SqlConnection, docID As Integer, pages As Integer)
        RunSql(con, "UPDATE Documents SET Pages = @pages WHERE DocID = @doc", "@pages", pages, "@doc", docID)
    End Sub

    Public Function ImageExists(con As SqlConnection, docID As Integer, page As Integer) As Boolean
        Return CInt(QueryValue(con, "SELECT COUNT(*) FROM Images WHERE DocID = @doc AND PageNumber = @page",
                               "@doc", docID, "@page", page)) > 0
    End Function

    Public Function GetReceiptCount(con As SqlConnection) As Integer
        Return CInt(QueryValue(con, "SELECT COUNT(*) FROM Receipts"))
    End Function

    Public Sub InsertFees(con As SqlConnection, receiptID As Integer, docID As Integer, quantity As Integer, amount As Decimal)
        RunSql(con, "INSERT INTO Fees (ReceiptID, DocID, Quantity, Amount) VALUES (@receipt, @doc, @qty, @amount)",
               "@receipt", receiptID, "@doc", docID, "@qty", quantity, "@amount", amount)
    End Sub

    Public Sub InsertEventLogs(con As SqlConnection, docID As Integer, docNumber As String, eventType As Integer, userID As Integer)
        RunSql(con, "INSERT INTO EventLogs (DocID, DocNumber, EventType, UserID, EventDateTime) VALUES (@doc, @num, @type, @user, @time)",
               "@doc", docID, "@num", docNumber, "@type", eventType, "@user", userID, "@time", Now)
    End Sub

    ''' <summary>The highest SortOrder of the document's parties of that type; 0 when none.</summary>
    Public Function GetPartySort(con As SqlConnection, docID As Integer, partyType As Integer) As Integer
        Return CInt(If(QueryValue(con, "SELECT MAX(SortOrder) FROM Parties WHERE DocID = @doc AND PartyType = @type",
                                  "@doc", docID, "@type", partyType), 0))
    End Function

    ''' <summary>The highest LegalSort of the document's legals; 0 when none.</summary>
    Public Function getLegalSort(con As SqlConnection, docID As Integer) As Integer
        Return CInt(If(QueryValue(con, "SELECT MAX(LegalSort) FROM Legals WHERE DocID = @doc", "@doc", docID), 0))
    End Function

    Public Function GetDocNotes(con As SqlConnection, docID As Integer) As String
        Return CStr(If(QueryValue(con, "SELECT Notes FROM Documents WHERE DocID = @doc", "@doc", docID), String.Empty))
    End Function

    Public Sub UpdateDocNotes(con As SqlConnection, docID As Integer, notes As String)
        RunSql(con, "UPDATE Documents SET Notes = @notes WHERE DocID = @doc", "@notes", notes, "@doc", docID)
    End Sub

    ''' <summary>
    ''' The historical index folder of that name under parentID, or at the top level (no parent)
    ''' when parentID is left out; 0 when none.
    ''' </summary>
    Public Function GetHistoricalFolderID(con As SqlConnection, name As String, Optional parentID As Integer = 0) As Integer
        If parentID = 0 Then
            Return CInt(If(QueryValue(con, "SELECT MIN(IndexListingID) FROM HistoricalIndexListings WHERE Name = @name AND (ParentID IS NULL OR ParentID = 0)",
                                      "@name", name), 0))
        End If
        Return CInt(If(QueryValue(con, "SELECT MIN(IndexListingID) FROM HistoricalIndexListings WHERE Name = @name AND ParentID = @parent",
                                  "@name", name, "@parent", parentID), 0))
    End Function

    ''' <summary>Copies (over an existing target, or leaving it as it is) or moves source to destination.</summary>
    Public Sub StoreHistoricalIndexImage(source As String, destination As String, mode As CopyOrMoveImage)
        Select Case mode
            Case CopyOrMoveImage.CopyOverwrite
                File.Copy(source, destination, True)
            Case CopyOrMoveImage.CopySkip
                If Not File.Exists(destination) Then File.Copy(source, destination)
            Case Else
                If File.Exists(destination) Then File.Delete(destination)
                File.Move(source, destination)
        End Select
    End Sub

    ''' <summary>Text for a quoted SQL literal: single quotes doubled.</summary>
    Public Function SqlSafe(text As String) As String
        Return (text & String.Empty).Replace("'", "''")
    End Function

End Module
