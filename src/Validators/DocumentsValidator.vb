Imports System.Data.SqlClient
Imports ConversionStorage.Domain

Namespace Validators

    ''' <summary>
    ''' A recorded document and its primary instrument (book, page, volume, instrument). Notes
    ''' setters append: each non-empty value becomes one more line of the notes.
    ''' </summary>
    Public Class DocumentsValidator
        Inherits ValidatorBase

        ''' <summary>
        ''' Collects the document-level values; Validate fills its missing dates before returning
        ''' it.
        ''' </summary>
        Private ReadOnly doc As New Document
        ''' <summary>
        ''' Created with IsPrimary already True, so the row from ValidateDocInstrument is marked
        ''' primary. The book, page, volume and instrument setters write here, not into doc.
        ''' </summary>
        Private ReadOnly docInstrument As New DocumentInstrument With {.IsPrimary = True}

        ''' <summary>
        ''' Goes through Fit, not CleanString, so it takes no logs. An empty number is reported only
        ''' later, by Validate.
        ''' </summary>
        Public Sub setDocNumber(value As String)
            doc.DocNum = Fit(value, 50)
        End Sub

        Public Sub setDepartmentID(value As Integer)
            doc.DeptID = value
        End Sub

        ''' <summary>
        ''' Book, Page and Volume always pass True for allowEmpty, so an empty value is accepted for
        ''' each.
        ''' </summary>
        Public Sub setBook(value As String, logs As List(Of ConversionLog), logTemplate As ConversionLog)
            docInstrument.Book = CleanString("Book", value, 20, True, logs, logTemplate)
        End Sub

        Public Sub setPage(value As String, logs As List(Of ConversionLog), logTemplate As ConversionLog)
            docInstrument.Page = CleanString("Page", value, 20, True, logs, logTemplate)
        End Sub

        Public Sub setVolume(value As String, logs As List(Of ConversionLog), logTemplate As ConversionLog)
            docInstrument.Volume = CleanString("Volume", value, 20, True, logs, logTemplate)
        End Sub

        ''' <summary>Looks the instrument up by name in the destination's Instruments; an unknown name is logged.</summary>
        Public Sub setInstrumentName(con As SqlConnection, value As String, Optional allowEmpty As Boolean = True, Optional logs As List(Of ConversionLog) = Nothing, Optional logTemplate As ConversionLog = Nothing)
            ' An empty cleaned name skips the query and gives ID 0. Otherwise GetInstID returns
            ' the lowest InstrumentID with exactly that name, or 0 when there is none.
            Dim name As String = CleanString("Instrument", value, 100, allowEmpty, logs, logTemplate)
            SetInstrument(If(name.Length = 0, 0, GlobalMethods.GetInstID(con, name)), "Instrument", name, logs, logTemplate)
        End Sub

        ''' <summary>Looks the instrument up by code in the destination's Instruments; an unknown code is logged.</summary>
        Public Sub setInstrumentCode(con As SqlConnection, value As String, allowEmpty As Boolean, logs As List(Of ConversionLog), logTemplate As ConversionLog)
            ' Works like the name lookup but uses GetInstIDByCode and a size of 20. Whichever of
            ' the two setters runs last decides the instrument.
            Dim code As String = CleanString("InstrumentCode", value, 20, allowEmpty, logs, logTemplate)
            SetInstrument(If(code.Length = 0, 0, GlobalMethods.GetInstIDByCode(con, code)), "InstrumentCode", code, logs, logTemplate)
        End Sub

        Private Sub SetInstrument(instrumentID As Integer, field As String, value As String, logs As List(Of ConversionLog), logTemplate As ConversionLog)
            docInstrument.InstrumentId = instrumentID
            ' Only a non-empty value that found no row is logged. For example, "DEED" with no
            ' match logs field "Instrument", original "DEED", new value empty and comment "unknown
            ' instrument". An empty value leaves ID 0 with no entry.
            If instrumentID = 0 AndAlso value.Length > 0 Then AddLog(logs, logTemplate, field, value, String.Empty, "unknown instrument")
        End Sub

        ''' <summary>
        ''' The only date setter that hands a caller's defaultValue to ParseDate; the others pass
        ''' Nothing.
        ''' </summary>
        Public Sub setRecordingDateTime(value As String, format As String, defaultValue As String, Optional allowEmpty As Boolean = True, Optional logs As List(Of ConversionLog) = Nothing, Optional logTemplate As ConversionLog = Nothing)
            doc.RecDateTime = ParseDate("RecordDateTime", value, format, defaultValue, allowEmpty, logs, logTemplate)
        End Sub

        Public Sub setDocumentDate(value As String, format As String, allowEmpty As Boolean, logs As List(Of ConversionLog), logTemplate As ConversionLog)
            doc.DocDate = ParseDate("DocumentDate", value, format, Nothing, allowEmpty, logs, logTemplate)
        End Sub

        Public Sub setValidationDate(value As String, format As String, allowEmpty As Boolean, logs As List(Of ConversionLog), logTemplate As ConversionLog)
            ' Logged under the label "ValidatedDate", not the property name.
            doc.DateValidated = ParseDate("ValidatedDate", value, format, Nothing, allowEmpty, logs, logTemplate)
        End Sub

        Public Sub setDateReturned(value As String, format As String, allowEmpty As Boolean, logs As List(Of ConversionLog), logTemplate As ConversionLog)
            doc.DateReturned = ParseDate("DateReturned", value, format, Nothing, allowEmpty, logs, logTemplate)
        End Sub

        Public Sub setCreateDateTime(value As String, format As String, allowEmpty As Boolean, logs As List(Of ConversionLog), logTemplate As ConversionLog)
            ' When the created and modified dates are left unset, Validate fills them with the
            ' current time.
            doc.DateCreated = ParseDate("CreateDateTime", value, format, Nothing, allowEmpty, logs, logTemplate)
        End Sub

        Public Sub setLastModDateTime(value As String, format As String, allowEmpty As Boolean, logs As List(Of ConversionLog), logTemplate As ConversionLog)
            doc.DateModified = ParseDate("LastModDateTime", value, format, Nothing, allowEmpty, logs, logTemplate)
        End Sub

        Public Sub setFileNumber(value As String, logs As List(Of ConversionLog), logTemplate As ConversionLog)
            ' Always passes True for allowEmpty, like Book and Page.
            doc.FileNumber = CleanString("FileNumber", value, 100, True, logs, logTemplate)
        End Sub

        Public Sub setExempt(value As Boolean, Optional allowEmpty As Boolean = True, Optional logs As List(Of ConversionLog) = Nothing, Optional logTemplate As ConversionLog = Nothing)
            ' Exempt and Charged are stored as given, with no cleaning or logging.
            doc.Exempt = value
        End Sub

        Public Sub setCharged(value As Boolean, Optional allowEmpty As Boolean = True, Optional logs As List(Of ConversionLog) = Nothing, Optional logTemplate As ConversionLog = Nothing)
            doc.Charged = value
        End Sub

        ''' <summary>Adds a line to the notes (an empty value adds nothing).</summary>
        Public Sub setNotes(value As String, logs As List(Of ConversionLog), logTemplate As ConversionLog)
            ' Integer.MaxValue is passed as the size, and AddLine joins the cleaned value onto the
            ' existing notes. Calling it with "A" and then "B" leaves two lines, in call order.
            doc.Notes = AddLine(doc.Notes, CleanString("Notes", value, Integer.MaxValue, True, logs, logTemplate))
        End Sub

        Public Sub setReceivedFrom(value As String, allowEmpty As Boolean, logs As List(Of ConversionLog), logTemplate As ConversionLog)
            ' The return address fields use 255 for names and street lines, 100 for the city, 50
            ' for the state and 20 for the zip.
            doc.ReceivedFrom = CleanString("ReceivedFrom", value, 255, allowEmpty, logs, logTemplate)
        End Sub

        Public Sub setReturnTo(value As String, allowEmpty As Boolean, logs As List(Of ConversionLog), logTemplate As ConversionLog)
            doc.ReturnTo = CleanString("ReturnTo", value, 255, allowEmpty, logs, logTemplate)
        End Sub

        Public Sub setReturnAdd1(value As String, allowEmpty As Boolean, logs As List(Of ConversionLog), logTemplate As ConversionLog)
            doc.ReturnAddress1 = CleanString("ReturnAdd1", value, 255, allowEmpty, logs, logTemplate)
        End Sub

        Public Sub setReturnAdd2(value As String, allowEmpty As Boolean, logs As List(Of ConversionLog), logTemplate As ConversionLog)
            doc.ReturnAddress2 = CleanString("ReturnAdd2", value, 255, allowEmpty, logs, logTemplate)
        End Sub

        Public Sub setReturnCity(value As String, allowEmpty As Boolean, logs As List(Of ConversionLog), logTemplate As ConversionLog)
            doc.ReturnCity = CleanString("ReturnCity", value, 100, allowEmpty, logs, logTemplate)
        End Sub

        Public Sub setReturnState(value As String, allowEmpty As Boolean, logs As List(Of ConversionLog), logTemplate As ConversionLog)
            doc.ReturnState = CleanString("ReturnState", value, 50, allowEmpty, logs, logTemplate)
        End Sub

        Public Sub setReturnZip(value As String, allowEmpty As Boolean, logs As List(Of ConversionLog), logTemplate As ConversionLog)
            doc.ReturnZip = CleanString("ReturnZip", value, 20, allowEmpty, logs, logTemplate)
        End Sub

        Public Sub setUCCDesc(value As String, allowEmpty As Boolean, logs As List(Of ConversionLog), logTemplate As ConversionLog)
            ' Also passed Integer.MaxValue like the notes, but each call replaces the text rather
            ' than appending.
            doc.UCCDesc = CleanString("UCCDesc", value, Integer.MaxValue, allowEmpty, logs, logTemplate)
        End Sub

        Public Sub setTitleNumber(value As String, allowEmpty As Boolean, logs As List(Of ConversionLog), logTemplate As ConversionLog)
            doc.TitleNumber = CleanString("TitleNumber", value, 100, allowEmpty, logs, logTemplate)
        End Sub

        Public Sub setReleasedBy(value As String, allowEmpty As Boolean, logs As List(Of ConversionLog), logTemplate As ConversionLog)
            doc.ReleasedBy = CleanString("ReleasedBy", value, 255, allowEmpty, logs, logTemplate)
        End Sub

        ''' <summary>The page count, a whole number (text that is not one gives 0 and is logged).</summary>
        Public Sub setPages(value As String, allowEmpty As Boolean, logs As List(Of ConversionLog), logTemplate As ConversionLog)
            ' An empty value with allowEmpty False is logged with new value "0", yet parsing still
            ' runs. Math.Truncate drops the fraction toward zero, so a parsed 3.7 becomes 3 and
            ' -2.5 becomes -2.
            If Trim(value & String.Empty).Length = 0 AndAlso Not allowEmpty Then AddLog(logs, logTemplate, "Pages", String.Empty, "0", "required value is empty")
            doc.Pages = CInt(Math.Truncate(ParseDecimal("Pages", value, logs, logTemplate)))
        End Sub

        ''' <summary>The fees paid for recording (Document.Paid).</summary>
        Public Sub setFilingFee(value As String, logs As List(Of ConversionLog), logTemplate As ConversionLog)
            ' The amount is parsed by ParseDecimal, which also handles any logging, and the setter
            ' takes no allowEmpty.
            doc.Paid = ParseDecimal("Paid", value, logs, logTemplate)
        End Sub

        Public Sub setConsideration(value As String, allowEmpty As Boolean, logs As List(Of ConversionLog), logTemplate As ConversionLog)
            ' The value goes to ParseDecimal with only the label, value and logs.
            doc.Consideration = ParseDecimal("Consideration", value, logs, logTemplate)
        End Sub

        Public Sub setMortgageAmount(value As String, logs As List(Of ConversionLog), logTemplate As ConversionLog)
            doc.MortgageAmount = ParseDecimal("MortgageAmount", value, logs, logTemplate)
        End Sub

        ''' <summary>Finds the customer by name in the destination's Customers (an empty value sets none); an unknown name is logged.</summary>
        Public Sub setCustomerID(value As String, con As SqlConnection, logs As List(Of ConversionLog), logTemplate As ConversionLog)
            ' Cleaned with allowEmpty True, so an empty customer name is accepted.
            Dim name As String = CleanString("CustomerID", value, 255, True, logs, logTemplate)
            ' Reset first so that an ID from an earlier call does not linger when this value is
            ' empty or unknown.
            doc.CustID = 0
            If name.Length = 0 Then Return
            ' Matches Customers.Name exactly; the check below treats 0 as no match.
            doc.CustID = LookupID(con, "SELECT CustomerID FROM Customers WHERE Name = @value", name)
            If doc.CustID = 0 Then AddLog(logs, logTemplate, "CustomerID", name, String.Empty, "unknown customer")
        End Sub

        ''' <summary>
        ''' Returns the document: an unset recording date becomes 1/1/1800 (DEFAULT_DATE), unset
        ''' created and modified dates become now; an empty document number is logged.
        ''' </summary>
        Public Function Validate(logs As List(Of ConversionLog)) As Document
            ' The entry uses a new template that carries only the Documents section, not the
            ' caller's logTemplate. It reports the problem without stopping, and the document is
            ' still returned.
            If String.IsNullOrEmpty(doc.DocNum) Then
                AddLog(logs, New ConversionLog With {.ConversionSection = GlobalMethods.ConversionSections.Documents.ToString()},
                       "DocNumber", String.Empty, String.Empty, "required value is empty")
            End If
            ' A document with no recording date gets the fixed early date built here.
            If Not doc.RecDateTime.HasValue Then doc.RecDateTime = New Date(1800, 1, 1)
            ' Now is read separately for each of the two dates, so created and modified may differ
            ' slightly.
            If Not doc.DateCreated.HasValue Then doc.DateCreated = Now
            If Not doc.DateModified.HasValue Then doc.DateModified = Now
            Return doc
        End Function

        ''' <summary>The document's primary instrument row for the stored document docID.</summary>
        Public Function ValidateDocInstrument(docID As Integer) As DocumentInstrument
            ' Call this only once the stored document's DocID is known. It sets the ID on the same
            ' instance the setters filled and returns that instance.
            docInstrument.DocumentId = docID
            Return docInstrument
        End Function
    End Class

End Namespace
