' Converts recorded-document data from an OLE DB source into a SQL Server destination, and
' rebuilds Document objects from query results. ConvertDocuments first loads an old-to-new
' instrument code map from a CSV file read over ODBC. It then streams every source instrument row,
' joined with its per-receipt fee and mortgage totals, into ProcessDocumentRecords, along with a
' running index, the total row count, the map and a shared log list. UpdateMissingStateTaxLiens
' reruns the L.STL part of that query and points each matching destination document at the L.STL
' instrument. getExistingDocument turns the first row of a DataTable into a Document, putting
' defaults in place of database nulls.
Imports ConversionStorage.Sql
Imports ConversionStorage.Domain
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports WelvoVio.GlobalMethods
Imports System.Data.Odbc
Imports ConversionStorage.Sqlite
Imports ConversionStorage
Imports DocuPro.LegalUtil.Adapters

Partial Module modMain

    ''' <summary>
    ''' Builds a Document from the first row only, because the Return inside the loop exits on the
    ''' first pass; later rows are ignored and an empty table yields Nothing. DocID and DocNumber
    ''' are read without a DBNull check, so they must be present; every other column falls back to
    ''' 0, "", False or an empty Date? when null.
    ''' </summary>
    Public Function getExistingDocument(ByVal dr As DataTable) As Document
        For Each r As DataRow In dr.Rows
            Dim DocID As Integer
            Dim DocNum As String = ""
            Dim DocDate As Date?
            Dim Charged As Boolean = False
            Dim DeptID As Integer = 0
            Dim RecDateTime As Date?
            Dim CustID As Integer = 0
            Dim ReceiptID As Integer = 0
            Dim ReceivedFrom As String = ""
            Dim ReturnTo As String = ""
            Dim Address1 As String = ""
            Dim Address2 As String = ""
            Dim Pages As Integer = 0
            Dim City As String = ""
            Dim State As String = ""
            Dim ZipCode As String = ""
            Dim Notes As String = ""
            Dim UCCDesc As String = ""
            Dim ReleasedBy As String = ""
            Dim FileNumber As String = ""
            Dim Exempt As Boolean = False
            Dim TitleNum As String = ""
            Dim CreateDateTime As Date?
            Dim CreateID As Integer = 0
            Dim Consideration As Decimal = 0
            Dim DateReturned As Date?
            Dim DateModified As Date?
            Dim ModifiedID As Integer = 0
            Dim ValidatedDate As Date?
            Dim ExpDate As Date?
            Dim MortAmount As Decimal = 0
            Dim Paid As Decimal = 0
            Dim EVendorID As Integer = 0
            Dim oldDocNum As String = ""

            DocID = r.Item("DocID")
            DocNum = r.Item("DocNumber")
            DocDate = Nothing
            If Not IsDBNull(r.Item("DocumentDate")) Then DocDate = r.Item("DocumentDate")
            If Not IsDBNull(r.Item("DepartmentID")) Then DeptID = r.Item("DepartmentID")
            If Not IsDBNull(r.Item("RecordDateTime")) Then RecDateTime = r.Item("RecordDateTime")
            If Not IsDBNull(r.Item("CustomerID")) Then CustID = r.Item("CustomerID")
            If Not IsDBNull(r.Item("ReceiptID")) Then ReceiptID = r.Item("ReceiptID")
            If Not IsDBNull(r.Item("ReceivedFrom")) Then ReceivedFrom = r.Item("ReceivedFrom")
            If Not IsDBNull(r.Item("ReturnTo")) Then ReturnTo = r.Item("ReturnTo")
            If Not IsDBNull(r.Item("ReturnAdd1")) Then Address1 = r.Item("ReturnAdd1")
            If Not IsDBNull(r.Item("ReturnAdd2")) Then Address2 = r.Item("ReturnAdd2")
            ' Val reads only the leading number of the text, so "12 pp" gives 12 and non-numeric
            ' text gives 0. CInt then rounds a fraction to even, so 2.5 becomes 2. The column name
            ' comes from pagesField rather than a literal.
            If Not IsDBNull(r.Item(pagesField)) Then Pages = CInt(Val(r.Item(pagesField) & ""))
            If Not IsDBNull(r.Item("ReturnCity")) Then City = r.Item("ReturnCity")
            If Not IsDBNull(r.Item("ReturnState")) Then State = r.Item("ReturnState")
            If Not IsDBNull(r.Item("ReturnZip")) Then ZipCode = r.Item("ReturnZip")
            If Not IsDBNull(r.Item("Notes")) Then Notes = r.Item("Notes")
            If Not IsDBNull(r.Item("UCCDesc")) Then UCCDesc = r.Item("UCCDesc")
            If Not IsDBNull(r.Item("ReleasedBy")) Then ReleasedBy = r.Item("ReleasedBy")
            If Not IsDBNull(r.Item("FileNumber")) Then FileNumber = r.Item("FileNumber")
            If Not IsDBNull(r.Item("Exempt")) Then Exempt = r.Item("Exempt")
            If Not IsDBNull(r.Item("Charged")) Then Charged = r.Item("Charged")
            If Not IsDBNull(r.Item("TitleNumber")) Then TitleNum = r.Item("TitleNumber")
            If Not IsDBNull(r.Item("CreateDateTime")) Then CreateDateTime = r.Item("CreateDateTime")
            ' Parsed the same way as Pages, so a non-numeric creator value becomes 0 instead of
            ' throwing.
            If Not IsDBNull(r.Item("CreatorID")) Then CreateID = CInt(Val(r.Item("CreatorID") & ""))
            If Not IsDBNull(r.Item("Consideration")) Then Consideration = r.Item("Consideration")
            If Not IsDBNull(r.Item("DateReturned")) Then DateReturned = r.Item("DateReturned")
            If Not IsDBNull(r.Item("LastModDateTime")) Then DateModified = r.Item("LastModDateTime")
            If Not IsDBNull(r.Item("LastModID")) Then ModifiedID = r.Item("LastModID")
            If Not IsDBNull(r.Item("ValidatedDate")) Then ValidatedDate = r.Item("ValidatedDate")
            If Not IsDBNull(r.Item("ExpirationDate")) Then ExpDate = r.Item("ExpirationDate")
            ' The column name is held in mortgageAmountField, like pagesField; a null amount stays
            ' 0.
            If Not IsDBNull(r.Item(mortgageAmountField)) Then MortAmount = r.Item(mortgageAmountField)
            If Not IsDBNull(r.Item("Paid")) Then Paid = r.Item("Paid")
            If Not IsDBNull(r.Item("eVendorID")) Then EVendorID = r.Item("eVendorID")
            If Not IsDBNull(r.Item("OldDocNumber")) Then oldDocNum = r.Item("OldDocNumber")

            Return New Document() With _
            {.DocID = DocID, .DocNum = DocNum, .DocDate = DocDate, .DeptID = DeptID, .RecDateTime = RecDateTime, .CustID = CustID, _
             .ReceiptID = ReceiptID, .ReceivedFrom = ReceivedFrom, .ReturnTo = ReturnTo, .ReturnAddress1 = Address1, .ReturnAddress2 = Address2, _
             .Pages = Pages, .ReturnCity = City, .ReturnState = State, .ReturnZip = ZipCode, .Notes = Notes, .UCCDesc = UCCDesc, .ReleasedBy = ReleasedBy, _
             .FileNumber = FileNumber, .Exempt = Exempt, .Charged = Charged, .TitleNumber = TitleNum, .DateCreated = CreateDateTime, .CreatorID = CreateID, _
             .Consideration = Consideration, .DateReturned = DateReturned, .DateModified = DateModified, .LastModID = ModifiedID, .DateValidated = ValidatedDate, _
             .ExpirationDate = ExpDate, .MortgageAmount = MortAmount, .Paid = Paid, .eVendorID = EVendorID, .OldDocNumber = oldDocNum}
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Fills only DocID and DocNumber. Appending "" turns a null DocNumber into an empty string,
    ''' but DocID has no such guard and must be present.
    ''' </summary>
    Private Function loadDocumentFromReader(reader As IDataReader) As Document
        Dim retVal As New Document
        retVal.DocID = reader("DocID")
        retVal.DocNum = reader("DocNumber") & ""
        Return retVal
    End Function

    ''' <summary>
    ''' Sets the instrument of every destination document that came from a source L.STL row to the
    ''' destination instrument for code L.STL.
    ''' </summary>
    Public Sub UpdateMissingStateTaxLiens(conSrc As OleDbConnection, conText As Odbc.OdbcConnection, conDest As SqlConnection)
        Dim cmdSrc As New OleDbCommand
        Dim cmdDest As New SqlCommand
        Dim cmdText As New Odbc.OdbcCommand
        Dim i As Integer
        Dim rdr As OleDbDataReader
        Dim query As String
        Dim oda As New OleDbDataAdapter()
        Dim dt = New DataTable()

        Dim maxRowCount As Integer
        Dim docID As Integer
        Dim instrID As Integer

        cmdSrc.Connection = conSrc
        cmdDest.Connection = conDest
        cmdText.Connection = conText

        ' Same as the first branch of the ConvertDocuments query, limited to TCode L.STL. Fees are
        ' summed per instrument and receipt with the MAMTC fee left out, and a null MortAmount
        ' counts as 0. An instrument with several receipts appears once per receipt; one with no
        ' receipt details appears once with null totals.
        query = "SELECT tblInstr.*, CashReceipts.TotalFees, Receipts.CustomerName, Receipts.ReceiptID, MortgageAmount, CovNumber FROM tblInstr LEFT JOIN (SELECT tblCshReceiptDetails.InstrID, tblCshReceiptDetails.ReceiptID, SUM(tblCshReceiptDetails.TotalFee) AS TotalFees, SUM(CASE WHEN tblCshReceiptDetails.MortAmount IS NULL THEN 0 ELSE tblCshReceiptDetails.MortAmount END) AS MortgageAmount FROM tblCshReceiptDetails WHERE tblCshReceiptDetails.FeeID <> 'MAMTC' GROUP BY tblCshReceiptDetails.InstrID, tblCshReceiptDetails.ReceiptID) AS CashReceipts ON tblInstr.InstrID = CashReceipts.InstrID LEFT JOIN (SELECT tblCshReceipts.[Name] AS CustomerName, tblCshReceipts.ReceiptID FROM tblCshReceipts) AS Receipts ON CashReceipts.ReceiptID = Receipts.ReceiptID LEFT JOIN tblSalesInstr ON tblInstr.InstrID = tblSalesInstr.InstrID WHERE tblInstr.InstrID NOT LIKE '%M%' AND tblInstr.TCode = 'L.STL'"

        cmdSrc.CommandText = query
        oda.SelectCommand = cmdSrc
        ' Fill runs the query once only to count rows; ExecuteReader below runs it a second time
        ' for the actual pass.
        oda.Fill(dt)
        maxRowCount = dt.Rows.Count
        i = 0

        rdr = cmdSrc.ExecuteReader()
        ' Looked up once before the loop because every row receives the same instrument ID.
        instrID = GetInstIDByCode(conDest, "L.STL")
        While rdr.Read()
            ' Maps the source InstrID to its destination DocID through GetKeyId with the
            ' "Recording" key type.
            docID = GetKeyId(conDest, rdr("InstrID"), "Recording")
            query = "UPDATE DocInstruments SET InstrumentID = @InstrumentID WHERE DocID = @DocID"

            cmdDest.CommandText = query
            ' The command is reused for every row, so the previous parameters are cleared before
            ' new ones are added. Because of the per-receipt rows, the same DocID can be updated
            ' several times with the same value.
            cmdDest.Parameters.Clear()
            cmdDest.Parameters.AddWithValue("@InstrumentID", instrID)
            cmdDest.Parameters.AddWithValue("@DocID", docID)
            cmdDest.ExecuteNonQuery()
        End While

        rdr.Close()
        cmdDest.Dispose()
        cmdSrc.Dispose()
        cmdText.Dispose()

    End Sub

    Public Sub ConvertDocuments(conSrc As OleDbConnection, conText As Odbc.OdbcConnection, conDest As SqlConnection)
        Dim cmdSrc As New OleDbCommand
        Dim cmdDest As New SqlCommand
        Dim cmdText As New Odbc.OdbcCommand
        Dim i As Integer
        Dim odaText As New Odbc.OdbcDataAdapter
        Dim rdr As OleDbDataReader
        Dim rdrText As Odbc.OdbcDataReader
        Dim dt As New DataTable
        Dim dtText As New DataTable
        Dim query As String
        Dim oda As New OleDbDataAdapter()

        Dim maxRowCount As Integer
        Dim conversionLogs As New List(Of ConversionLog)

        cmdSrc.Connection = conSrc
        cmdDest.Connection = conDest
        cmdText.Connection = conText

        ' Keyed by old instrument code. Dictionary.Add throws ArgumentException if the CSV repeats
        ' an OldCode, which stops the conversion before any document is read.
        Dim dirInstrMap = New Dictionary(Of String, String)
        'using reader because oda was having problems
        query = "SELECT OldCode, NewCode FROM [Instrument Mapping.csv] where OldCode IS NOT NULL"
        ' The ODBC text driver exposes the CSV file as a table named after the file. The WHERE
        ' clause drops rows with a null OldCode, so no dictionary key is null.
        cmdText.CommandText = query
        odaText.SelectCommand = cmdText
        odaText.Fill(dtText)
        rdrText = cmdText.ExecuteReader()
        i = 0
        While rdrText.Read()
            ' Here i only counts mapping rows; it is reset to 0 before the document loop reuses
            ' it.
            i += 1
            Dim oldCode As String = ""
            Dim newCode As String = ""
            oldCode = rdrText("OldCode")
            ' An empty NewCode maps the old code to no instrument, which the validator logs.
            newCode = rdrText("NewCode") & ""
            dirInstrMap.Add(oldCode, newCode)
        End While

        rdrText.Close()

        ' Three UNION ALL branches, ordered by InstrID as a whole. The first takes InstrIDs
        ' without an M. The second takes InstrIDs with an M recorded on or after the cutoff, and
        ' both of these leave the MAMTC fee out of the totals. The third takes InstrIDs with an M
        ' recorded before the cutoff, and its totals include every fee. An M InstrID with a null
        ' RecDateTime passes neither date test and is not loaded.
        query = "SELECT tblInstr.*, CashReceipts.TotalFees, Receipts.CustomerName, Receipts.ReceiptID, MortgageAmount, CovNumber FROM tblInstr LEFT JOIN (SELECT tblCshReceiptDetails.InstrID, tblCshReceiptDetails.ReceiptID, SUM(tblCshReceiptDetails.TotalFee) AS TotalFees, SUM(CASE WHEN tblCshReceiptDetails.MortAmount IS NULL THEN 0 ELSE tblCshReceiptDetails.MortAmount END) AS MortgageAmount FROM tblCshReceiptDetails WHERE tblCshReceiptDetails.FeeID <> 'MAMTC' GROUP BY tblCshReceiptDetails.InstrID, tblCshReceiptDetails.ReceiptID) AS CashReceipts ON tblInstr.InstrID = CashReceipts.InstrID LEFT JOIN (SELECT tblCshReceipts.[Name] AS CustomerName, tblCshReceipts.ReceiptID FROM tblCshReceipts) AS Receipts ON CashReceipts.ReceiptID = Receipts.ReceiptID LEFT JOIN tblSalesInstr ON tblInstr.InstrID = tblSalesInstr.InstrID WHERE tblInstr.InstrID NOT LIKE '%M%' UNION ALL SELECT tblInstr.*, CashReceipts.TotalFees, Receipts.CustomerName, Receipts.ReceiptID, MortgageAmount, CovNumber FROM tblInstr LEFT JOIN (SELECT tblCshReceiptDetails.InstrID, tblCshReceiptDetails.ReceiptID, SUM(tblCshReceiptDetails.TotalFee) AS TotalFees, SUM(CASE WHEN tblCshReceiptDetails.MortAmount IS NULL THEN 0 ELSE tblCshReceiptDetails.MortAmount END) AS MortgageAmount FROM tblCshReceiptDetails WHERE tblCshReceiptDetails.FeeID <> 'MAMTC' GROUP BY tblCshReceiptDetails.InstrID, tblCshReceiptDetails.ReceiptID) AS CashReceipts ON tblInstr.InstrID = CashReceipts.InstrID LEFT JOIN (SELECT tblCshReceipts.[Name] AS CustomerName, tblCshReceipts.ReceiptID FROM tblCshReceipts) AS Receipts ON CashReceipts.ReceiptID = Receipts.ReceiptID LEFT JOIN tblSalesInstr ON tblInstr.InstrID = tblSalesInstr.InstrID WHERE tblInstr.InstrID LIKE '%M%' AND RecDateTime >= '5/1/2000' UNION ALL SELECT tblInstr.*, CashReceipts.TotalFees, Receipts.CustomerName, Receipts.ReceiptID, MortgageAmount, CovNumber FROM tblInstr LEFT JOIN (SELECT tblCshReceiptDetails.InstrID, tblCshReceiptDetails.ReceiptID, SUM(tblCshReceiptDetails.TotalFee) AS TotalFees, SUM(CASE WHEN tblCshReceiptDetails.MortAmount IS NULL THEN 0 ELSE tblCshReceiptDetails.MortAmount END) AS MortgageAmount FROM tblCshReceiptDetails GROUP BY tblCshReceiptDetails.InstrID, tblCshReceiptDetails.ReceiptID) AS CashReceipts ON tblInstr.InstrID = CashReceipts.InstrID LEFT JOIN (SELECT tblCshReceipts.[Name] AS CustomerName, tblCshReceipts.ReceiptID FROM tblCshReceipts) AS Receipts ON CashReceipts.ReceiptID = Receipts.ReceiptID LEFT JOIN tblSalesInstr ON tblInstr.InstrID = tblSalesInstr.InstrID WHERE tblInstr.InstrID LIKE '%M%' AND RecDateTime < '5/1/2000' ORDER BY tblInstr.InstrID"

        cmdSrc.CommandText = query
        oda.SelectCommand = cmdSrc
        oda.Fill(dt)
        ' Taken from the Fill run, so it is only the total if the source does not change before
        ' the reader runs the query again.
        maxRowCount = dt.Rows.Count
        i = 0

        rdr = cmdSrc.ExecuteReader()

        'load the document records
        While rdr.Read()
            ' Incremented before the call, so the first row passes 1 and the last passes the row
            ' count, giving ProcessDocumentRecords a 1-based position out of maxRowCount.
            i += 1

            ' conversionLogs and dirInstrMap are the same objects for every row, so entries
            ' ProcessDocumentRecords adds to the log list accumulate across the whole run.
            ProcessDocumentRecords(rdr, conDest, cmdDest, i, maxRowCount, conversionLogs, dirInstrMap)
        End While

        rdr.Close()

        cmdSrc.Dispose()
        cmdDest.Dispose()
    End Sub

End Module
