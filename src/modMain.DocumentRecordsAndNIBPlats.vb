' Converts source rows into destination document records. ProcessDocumentRecords reads one OleDb
' row, turns the instrument ID into a book-page number, splits the multi-line return address, and
' passes the fields to a DocumentsValidator. It then stores the built document with an optional
' receipt and fees, and for covenant rows it also stores a linked SVQ copy. InsertDocRecord stores
' a document and returns the newest Documents ID, or 0 on failure, and callers use that as their
' success test. ConvertNIBDocs walks the plat and unplatted index tables and hands each row to a
' per-row routine. ProcessNIBPlatDocs creates one NIB document for each matching image row, with
' an instrument, a legal and split TIFF pages.
Option Explicit On

Imports ConversionStorage.DataController
Imports ConversionStorage.Domain
Imports System.Collections.Generic
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports DocuPro.LegalUtil.LegalDescriptionUtility
Imports WelvoVio.ZENRATORImaging

Partial Module modMain

    ' Document Table Fields

    ' Legal table fields

    'Image Table Fields

    Public Sub ProcessDocumentRecords(dr As OleDbDataReader, conDest As SqlConnection, cmdDest As SqlCommand,
                        currentCount As Integer, totalCount As Integer, logs As List(Of ConversionLog), instMap As Dictionary(Of String, String))
        ' Stays 0 unless the main document is stored; it stamps every collected log at the end and
        ' gates the covenant copy.
        Dim docID As Integer
        Dim validator As New DocumentsValidator()
        Dim hasCovenant As Boolean 'Set when the row has a covenant number: its copy is made and linked
        Dim cloneDocNum As String 'Doc number of the covenant copy
        Dim instrument As String = String.Empty
        Dim instCode As String = String.Empty
        Dim conKey As ConversionKey
        ' Starts as "Unknown" so an exception raised before the doc number is derived still logs
        ' under a placeholder.
        Dim clog As New ConversionLog() With {.DocNumber = "Unknown",
                                              .ConversionSection = ConversionSections.Documents.ToString()}
        hasCovenant = False
        cloneDocNum = String.Empty
        Try

            ' InstrID is kept raw in docNum for the conversion key, while bkNum becomes the
            ' display number.
            Dim docNum As String = GetDataField(dr, "InstrID")
            Dim bkNum As String = docNum
            Dim bk As String = String.Empty
            Dim pg As String = String.Empty

            ' Only a 10-character InstrID is split, into a 5-character book and a 5-character
            ' page; e.g. "0001200034" gives book "12", page "34" and number "12-34". Other lengths
            ' keep InstrID as the number and leave book and page empty.
            If Not String.IsNullOrEmpty(bkNum) AndAlso bkNum.Length = 10 Then
                bk = Left(bkNum, 5)
                pg = Right(bkNum, 5)
                'Remove leading zero
                While bk.StartsWith("0")
                    bk = bk.Substring(1, bk.Length - 1)
                End While
                While pg.StartsWith("0")
                    pg = pg.Substring(1, pg.Length - 1)
                End While


                bkNum = bk & "-" & pg
            End If

            ' Every later log entry and event log for this row, including the covenant copy's,
            ' uses this number.
            clog.DocNumber = bkNum
            validator.setDocNumber(bkNum)
            validator.setBook(bk, logs, clog)
            validator.setPage(pg, logs, clog)

            validator.setRecordingDateTime(GetDataField(dr, recordDateField), DATE_FORMAT_TIME, DEFAULT_DATE, True, logs, clog)
            validator.setDocumentDate(GetDataField(dr, documentDateField), DATE_FORMAT, True, logs, clog)
            validator.setValidationDate(GetDataField(dr, ""), DATE_FORMAT, True, logs, clog)

            validator.setReceivedFrom(GetDataField(dr, receiveFromField), True, logs, clog)

            validator.setDateReturned(GetDataField(dr, returnDateField), DATE_FORMAT, True, logs, clog)

            Dim returnAddress As String = GetDataField(dr, returnToField)
            Dim returnTo As String = String.Empty
            Dim returnAdd1 As String = String.Empty
            Dim returnAdd2 As String = String.Empty
            Dim returnCity As String = String.Empty
            Dim returnState As String = String.Empty
            Dim returnZip As String = String.Empty

            ' Lines split on CRLF fill ReturnTo, Add1, Add2 and City in order; e.g. "A/B/C/D"
            ' gives To "A", Add1 "B", Add2 "C", City "D", and a fifth line "E" turns Add2 into "C
            ' D" and City into "E". One line alone goes to City, and two lines give To and City.
            If Not String.IsNullOrEmpty(returnAddress) Then
                If returnAddress.Contains(vbCrLf) Then
                    returnTo = returnAddress.Substring(0, returnAddress.IndexOf(vbCrLf))
                    ' The +2 skips the two characters of the CRLF, and the rest of the text is
                    ' kept for the next split.
                    returnAddress = Trim(returnAddress.Substring(returnAddress.IndexOf(vbCrLf) + 2, returnAddress.Length - (returnAddress.IndexOf(vbCrLf) + 2)))
                End If
                If returnAddress.Contains(vbCrLf) Then
                    returnAdd1 = Trim(returnAddress.Substring(0, returnAddress.IndexOf(vbCrLf)))
                    returnAddress = Trim(returnAddress.Substring(returnAddress.IndexOf(vbCrLf) + 2, returnAddress.Length - (returnAddress.IndexOf(vbCrLf) + 2)))
                    If returnAdd1.Contains(vbCrLf) Then
                        returnAdd1 = returnAdd1.Replace(vbCrLf, "")
                    End If
                End If
                If returnAddress.Contains(vbCrLf) Then
                    returnAdd2 = Trim(returnAddress.Substring(0, returnAddress.IndexOf(vbCrLf)))
                    returnCity = Trim(returnAddress.Substring(returnAddress.IndexOf(vbCrLf) + 2, returnAddress.Length - (returnAddress.IndexOf(vbCrLf) + 2)))
                    If returnAdd2.Contains(vbCrLf) Then
                        returnAdd2 = returnAdd2.Replace(vbCrLf, "")
                    End If
                    If returnCity.Contains(vbCrLf) Then
                        returnAdd2 &= " " & returnCity.Substring(0, returnCity.IndexOf(vbCrLf))
                        ' Keeps the text from the break onward; the Replace below then removes the
                        ' break itself.
                        returnCity = returnCity.Substring(returnCity.IndexOf(vbCrLf), returnCity.Length - returnCity.IndexOf(vbCrLf))
                        If returnCity.Contains(vbCrLf) Then
                            returnCity = returnCity.Replace(vbCrLf, "")
                        End If
                    End If
                Else
                    returnAdd2 = ""
                    returnCity = returnAddress

                End If
            End If

            validator.setReturnTo(Trim(returnTo), True, logs, clog)
            validator.setReturnAdd1(Trim(returnAdd1), True, logs, clog)
            validator.setReturnAdd2(Trim(returnAdd2), True, logs, clog)
            validator.setReturnCity(Trim(returnCity), True, logs, clog)
            ' State and zip are never parsed from the address, so both are always passed as empty.
            validator.setReturnState(Trim(returnState), True, logs, clog)
            validator.setReturnZip(Trim(returnZip), True, logs, clog)

            validator.setPages(GetDataField(dr, pagesField), False, logs, clog)

            ' The fee is read only when a fee column is configured and the row's value is not
            ' DBNull.
            If Not String.IsNullOrEmpty(feeField) AndAlso Not IsDBNull(dr.Item(feeField)) Then
                validator.setFilingFee(GetDataField(dr, feeField), logs, clog)
            End If

            'Consideration
            If Not String.IsNullOrEmpty("") AndAlso Not IsDBNull(dr.Item("")) Then
                validator.setConsideration(GetDataField(dr, ""), True, logs, clog)
            End If

            validator.setCreateDateTime(GetDataField(dr, ""), DATE_FORMAT_TIME, True, logs, clog)
            validator.setLastModDateTime(GetDataField(dr, ""), DATE_FORMAT_TIME, True, logs, clog)

            If Not String.IsNullOrEmpty("TCode") Then
                instCode = Cleaner.cleanText(GetDataField(dr, "TCode"), logs, clog)
                ' instMap turns the source TCode into the destination instrument code; a code
                ' missing from the map throws here, and the Catch logs it, so the record is not
                ' stored.
                instrument = instMap.Item(instCode)
                validator.setInstrumentCode(conDest, instrument, False, logs, clog)
            End If

            'Figure out the departmentID
            Dim instID As Integer = GetInstIDByCode(conDest, instrument)
            Dim deptID As Integer = GetDepartmentIDFromInstrument(conDest, instID)
            Dim deptName As String = GetDeptName(conDest, deptID)

            'Figure FileNumber/Covenant Number
            'Covenant is always processed first
            'Doc FileNumber does not matter here since all need to be NULL for covenant processing
            If Not IsDBNull(dr.Item("CovNumber")) Then
                'Process covenant here
                Dim covNumber As String = GetDataField(dr, "CovNumber")
                ' A covenant number wins over the row's own file number because of the ElseIf, and
                ' it becomes the copy's doc number.
                cloneDocNum = covNumber
                validator.setFileNumber(covNumber, logs, clog)
                hasCovenant = True
            ElseIf Not IsDBNull(dr.Item(fileNumberField)) Then
                ' Appending "" keeps fileNumber a string even when GetDataField gives Nothing.
                Dim fileNumber As String = GetDataField(dr, fileNumberField) & ""
                validator.setFileNumber(fileNumber, logs, clog)
            End If

            validator.setDepartmentID(deptID)
            'Process notes
            validator.setNotes(GetDataField(dr, docNotesField), logs, clog)

            'Customer ID
            validator.setCustomerID(GetDataField(dr, ""), conDest, logs, clog)

            'UCCDesc - UCC Description
            validator.setUCCDesc(GetDataField(dr, ""), True, logs, clog)

            'TitleNumber - Registered Land Cert Number
            validator.setTitleNumber(GetDataField(dr, ""), True, logs, clog)

            'Release - Release Property/County
            validator.setReleasedBy(GetDataField(dr, ""), True, logs, clog)

            'Mortgage Amount
            If Not String.IsNullOrEmpty(mortgageAmountField) AndAlso Not IsDBNull(dr.Item(mortgageAmountField)) Then
                validator.setMortgageAmount(GetDataField(dr, mortgageAmountField), logs, clog)
            End If

            ' Builds the document from every value set above, so all setters must run before this
            ' call.
            Dim doc As ConversionStorage.Domain.Document = validator.Validate(logs)

            Dim totalFee As Decimal = doc.Paid
            Dim receiptID As Integer = 0
            Dim receiptNumber As String = String.Empty

            ' The receipt number is the existing count plus one, padded to six digits after "CO";
            ' e.g. a count of 41 gives "CO000042". The receipt is stored before the document so
            ' its ID can be put on the document.
            If totalFee > 0 Then
                Dim receiptCount As Integer = GetReceiptCount(conDest)
                receiptCount += 1
                receiptNumber = String.Concat("CO", receiptCount.ToString().PadLeft(6, "0"c))


                Dim receipt As ConversionStorage.Domain.Receipt = New ConversionStorage.Domain.Receipt() With {.ReceiptNumber = receiptNumber, .ReceiptDateTime = doc.RecDateTime, .Amount = totalFee}

                ConversionStorage.DataController.receipt.StoreReceipt(receipt)

                ' The ID is read back right after storing, so it must run before any other
                ' Receipts insert.
                receiptID = GetNewRecordID(conDest, "Receipts")

                doc.ReceiptID = receiptID

            End If

            UpdateStatus("Converting doc " & doc.DocNum, currentCount, totalCount, False)

            ' A positive result means the document was stored; otherwise no key, instrument, event
            ' log or fee is written and docID stays 0.
            If InsertDocRecord(conDest, doc) > 0 Then

                docID = GetNewRecordID(conDest, "Documents")

                ' The key maps the new DocID to the raw InstrID rather than the book-page form,
                ' together with the department name.
                conKey = New ConversionKey With {.DocID = docID, .DocumentID = docNum, .Department = deptName, .AttachmentID = String.Empty}
                ConversionKeyProvider.StoreConversionKey(conKey)

                Dim docInst As DocumentInstrument = validator.ValidateDocInstrument(docID)
                ConversionStorage.DataController.DocumentInstruments.StoreDocumentInstrument(docInst)


                InsertEventLogs(conDest, docID, clog.DocNumber, 1, 0)

                'Create corresponding receipt
                If totalFee > 0 Then
                    ' Fees link the receipt made above to the new document for the whole paid
                    ' amount.
                    InsertFees(conDest, receiptID, docID, 1, totalFee)
                End If
            End If
            ' The covenant copy reuses the original's dates, parties and amounts. It goes under
            ' the SVQ department with no receipt and an empty file number, so the fee is not
            ' counted twice. It is made only when the original was stored, as it links to it.
            Dim cloneDoc As ConversionStorage.Domain.Document
            If hasCovenant AndAlso docID > 0 Then
                cloneDoc = New ConversionStorage.Domain.Document With
                            {.DocNum = cloneDocNum,
                             .RecDateTime = doc.RecDateTime,
                             .DocDate = doc.DocDate,
                             .Charged = doc.Charged,
                             .Consideration = doc.Consideration,
                             .CreatorID = doc.CreatorID,
                             .CustID = doc.CustID,
                             .DateCreated = doc.DateCreated,
                             .DateModified = doc.DateModified,
                             .DateReturned = doc.DateReturned,
                             .DateValidated = doc.DateValidated,
                             .DeptID = GetDepartmentID(conDest, "SVQ"),
                             .eVendorID = doc.eVendorID,
                             .Exempt = doc.Exempt,
                             .ExpirationDate = doc.ExpirationDate,
                             .FileNumber = String.Empty,
                             .LastModID = doc.LastModID,
                             .MortgageAmount = doc.MortgageAmount,
                             .Notes = doc.Notes,
                             .Pages = doc.Pages,
                             .Paid = doc.Paid,
                             .ReceiptID = 0,
                             .ReceivedFrom = doc.ReceivedFrom,
                             .ReleasedBy = doc.ReleasedBy,
                             .ReturnAddress1 = doc.ReturnAddress1,
                             .ReturnAddress2 = doc.ReturnAddress2,
                             .ReturnCity = doc.ReturnCity,
                             .ReturnState = doc.ReturnState,
                             .ReturnTo = doc.ReturnTo,
                             .ReturnZip = doc.ReturnZip}

                ' The copy gets its own ID, read back the same way as the original's.
                If InsertDocRecord(conDest, cloneDoc) > 0 Then
                    Dim newCloneDocID As Integer = GetNewRecordID(conDest, "Documents")

                    ' The covenant number is zero-padded to ten characters for the key; e.g.
                    ' "1234" becomes "0000001234".
                    conKey = New ConversionKey With {.DocID = newCloneDocID, .DocumentID = cloneDocNum.PadLeft(10, "0"c), .Department = "SVQ", .AttachmentID = String.Empty}
                    ConversionKeyProvider.StoreConversionKey(conKey)

                    Dim coveredInst As New DocumentInstrument
                    coveredInst.DocumentId = newCloneDocID
                    ' The copy's instrument reuses the original's book and page but uses the SVQ
                    ' instrument.
                    coveredInst.Book = bk
                    coveredInst.Page = pg
                    coveredInst.InstrumentId = GetInstIDByCode(conDest, "SVQ")

                    ConversionStorage.DataController.DocumentInstruments.StoreDocumentInstrument(coveredInst)


                    ' The event log carries the original's doc number, not the covenant number.
                    InsertEventLogs(conDest, newCloneDocID, clog.DocNumber, 1, 0)

                    ' Links the original (DocID) to its covenant copy (RelatedDocID).
                    Dim newRelatedDoc = New RelatedDocument()
                    newRelatedDoc.DocID = docID
                    newRelatedDoc.RelatedDocID = newCloneDocID

                    ConversionStorage.DataController.relatedDocs.StoreRelatedDoc(newRelatedDoc)

                End If
            End If

        Catch ex As Exception
            ' docID can already be set here if the failure happened after the main insert, so the
            ' log ties to the stored document.
            WriteConversionLog(docID, clog.DocNumber, instCode, instrument, ex.Message, If(ex.InnerException Is Nothing, String.Empty, ex.InnerException.ToString()), "Exception occurred creating document record", ConversionSections.Documents.ToString(), EventType.Exception.ToString())
        End Try

        ' All logs collected for this record are stamped with the main document's ID (0 if it was
        ' not stored), also after an exception. The list is then cleared so the next record starts
        ' empty.
        If logs.Any() Then
            For Each log As ConversionLog In logs
                log.DocID = docID
            Next

            ConversionLogProvider.StoreConversionLogs(logs)
            logs.Clear()
        End If
    End Sub

    ''' <summary>
    ''' Stores the document, then reads back the newest Documents ID as the result. Any exception is
    ''' logged with ID 0 and the function returns 0, which every caller in this module treats as
    ''' failure.
    ''' </summary>
    Public Function InsertDocRecord(con As SqlConnection, d As ConversionStorage.Domain.Document) As Integer

        Try
            ConversionStorage.DataController.Documents.StoreDocument(d)
            InsertDocRecord = GetNewRecordID(con, "Documents")

        Catch ex As Exception
            WriteConversionLog(0, d.DocNum, String.Empty, String.Empty, ex.Message, If(ex.InnerException IsNot Nothing, ex.InnerException.ToString(), String.Empty), "Exception occurred writing document record", ConversionSections.Documents.ToString(), EventType.Exception.ToString())
            Return 0
        End Try

    End Function

    ''' <summary>
    ''' The plat table is converted before the unplatted one, each row by row through its own
    ''' per-row routine. The DataTable fill only gives the row count for progress, and the reader
    ''' then runs the same SELECT again.
    ''' </summary>
    Public Sub ConvertNIBDocs(conSrc As OleDbConnection, conDest As SqlConnection, conImg As OleDbConnection)

        Dim cmdSrc As New OleDbCommand
        Dim cmdDest As New SqlCommand
        Dim cmdSrcImg As New OleDbCommand
        Dim sqlStmt As String
        Dim dr As OleDbDataReader
        Dim currentCount As Integer

        cmdDest.Connection = conDest
        cmdSrc.Connection = conSrc

        'Convert Plat Docs First
        sqlStmt = "SELECT * FROM tblNIBPlatIndex"
        cmdSrc.CommandText = sqlStmt
        Dim da As New OleDbDataAdapter
        da.SelectCommand = cmdSrc
        Dim dt As New DataTable
        da.Fill(dt)
        dr = cmdSrc.ExecuteReader()
        Dim totalCount As Integer = dt.Rows.Count

        currentCount = 0
        While dr.Read
            currentCount += 1
            ' Nothing is passed for logs; the plat routine does not touch that list.
            ProcessNIBPlatDocs(dr, conDest, conImg, currentCount, totalCount, Nothing)
        End While
        dr.Close()

        ' Counters are reset so progress for the unplatted table starts from zero.
        totalCount = 0
        currentCount = 0
        'Unplatted Docs
        dt = New DataTable
        sqlStmt = "SELECT * FROM tblNIBUnplatIndex"
        cmdSrc.CommandText = sqlStmt
        da.SelectCommand = cmdSrc
        da.Fill(dt)
        dr = cmdSrc.ExecuteReader()

        While dr.Read
            currentCount += 1
            ProcessNIBUnplatDocs(dr, conDest, conImg, currentCount, totalCount, Nothing)
        End While
        dr.Close()

        cmdSrc.Dispose()
        cmdDest.Dispose()
        cmdSrcImg.Dispose()

    End Sub

    ''' <summary>
    ''' Handles one plat index row. It finds that plat's image rows and, for each one, stores a NIB
    ''' document with its instrument, event log and legal. It then splits the image's multi-page
    ''' TIFF and moves the pages into the destination image store.
    ''' </summary>
    Public Sub ProcessNIBPlatDocs(dr As OleDbDataReader, conDest As SqlConnection, conSrcImg As OleDbConnection, currentCount As Integer, totalCount As Integer, logs As List(Of ConversionLog))

        Dim cmdSrcImg As New OleDbCommand
        Dim cmdDest As New SqlCommand
        Dim importAction As CopyOrMoveImage
        Dim sStatement As String

        cmdDest.Connection = conDest
        cmdSrcImg.Connection = conSrcImg

        Dim docCount As Integer = 0
        ' Department and instrument are both looked up by the code "NIB", once per plat row.
        Dim deptID As Integer = GetDepartmentID(conDest, "NIB")
        Dim instID As Integer = GetInstID(conDest, "NIB")
        Dim subdivisionID As Integer

        ' The form's radio buttons pick Move or CopySkip; any other choice falls back to
        ' CopyOverwrite.
        If frmMain.radMove.Checked Then
            importAction = CopyOrMoveImage.Move
        ElseIf frmMain.radCopySkip.Checked Then
            importAction = CopyOrMoveImage.CopySkip
        Else
            importAction = CopyOrMoveImage.CopyOverwrite
        End If

        Try


            ' Appending "" turns a null column into an empty string.
            Dim plat As String = dr.Item("PlatIndex").ToString() & ""
            Dim platCode As String = dr.Item("PlatCode") & ""

            'Make sure subdivision exists in the DB
            subdivisionID = GetSubIDByCode(conDest, platCode)

            Dim block As String = dr.Item(legalBlockField) & ""
            ' The block is cut to its first 7 characters; e.g. "12345678" becomes "1234567".
            If block.Length > 7 Then
                block = block.Substring(0, 7)
            End If
            ' Image rows are keyed by "P-" plus the plat index; e.g. plat "15" gives "P-15".
            Dim indexID As String = "P-" & plat

            'Check the doc index
            sStatement = "SELECT * FROM tblDocuments WHERE DocTypeID = 'RODNIB' AND IndexID = ? ORDER BY Sequence"
            cmdSrcImg.CommandText = sStatement
            cmdSrcImg.Parameters.Clear()
            cmdSrcImg.Parameters.AddWithValue("@IndexID", indexID)
            Dim drImg As OleDbDataReader = cmdSrcImg.ExecuteReader()
            Dim docID As Integer
            Dim docNum As String = String.Empty
            Dim legDesc As String
            While drImg.Read
                Try
                    docID = 0
                    ' The next NIB number is the count of existing NIB documents plus one, padded
                    ' to seven digits; e.g. 41 existing gives "NIB0000042". It is recounted for
                    ' each image row, so it relies on the previous row's insert being stored.
                    sStatement = "SELECT COUNT(*) FROM Documents WHERE DocNumber LIKE 'NIB%'"
                    cmdDest.CommandText = sStatement
                    ' Val of an empty result is 0, so the first document becomes NIB0000001.
                    docCount = Val(cmdDest.ExecuteScalar() & "") + 1
                    docNum = docCount.ToString()
                    docNum = "NIB" & docNum.PadLeft(7, "0"c)

                    legDesc = drImg("Description") & ""
                    UpdateStatus("Converting NIB Plat Doc " & docNum, False)


                    Dim doc As New ConversionStorage.Domain.Document
                    doc.DocNum = docNum
                    ' These documents have no book or page, and they take defaultRecordDate as
                    ' their recording date.
                    doc.RecDateTime = defaultRecordDate
                    doc.DeptID = deptID
                    doc.DateCreated = Now
                    doc.CreatorID = 1
                    doc.DateModified = Now


                    If InsertDocRecord(conDest, doc) > 0 Then

                        docID = GetNewRecordID(conDest, "Documents")

                        'Create Document Instrument
                        Dim instrument As New DocumentInstrument

                        instrument.DocumentId = docID
                        instrument.InstrumentId = instID
                        instrument.Book = String.Empty
                        instrument.Page = String.Empty
                        instrument.IsPrimary = True
                        ConversionStorage.DataController.DocumentInstruments.StoreDocumentInstrument(instrument)

                        InsertEventLogs(conDest, docID, docNum, 1, 0)

                        'Create legal
                        Dim legal As New Legal
                        ' The legal ties the document to the plat's subdivision and block, and
                        ' keeps the image row's description in Notes.
                        legal.DocID = docID
                        legal.SubdivisionID = subdivisionID
                        legal.Block = block
                        legal.LegalSort = 1
                        legal.Notes = legDesc
                        ConversionStorage.DataController.legals.StoreLegal(legal)

                        'Start importing the images
                        Dim zenratorTIFFUtil As New TIFFUtility()

                        Dim imgSubFolder As String

                        Dim imageFolder As String = frmMain.txtSrcImages.Text

                        If Not imageFolder.EndsWith("\") Then imageFolder &= "\"

                        Dim multiPageFile As String = drImg(sImageFileField) & ""
                        ' A null AcquireDate fails this image row's conversion; it is logged below.
                        Dim DocDate As Date = drImg("AcquireDate")
                        Dim iDocPageCount As Integer = Val(drImg(sImagePageNumberField) & "")

                        ' The format yields year, month and day folders separated by backslashes,
                        ' with month and day not zero-padded.
                        imgSubFolder = Format(DocDate, "yyyy\\M\\d")
                        imageFolder = imageFolder & imgSubFolder

                        ' The multi-page file in the dated folder is split into a subfolder named
                        ' after the doc number, with page numbering starting at 1.
                        zenratorTIFFUtil.SplitMultiPageTiff(imageFolder & "\" & multiPageFile,
                                                    docNum, 1, imageFolder & "\" & docNum)
                        ' The original multi-page file is deleted only when the form's checkbox
                        ' asks for it.
                        If frmMain.chkDeleteMultipage.Checked Then System.IO.File.Delete(imageFolder & "\" & multiPageFile)

                        sStatement = "SELECT OptionValue FROM Options WHERE OptionKey = 'resource_path'"
                        cmdDest.CommandText = sStatement
                        ' The destination root is the Options resource_path followed by
                        ' "\Images\".
                        Dim destFolder As String = cmdDest.ExecuteScalar() & "\Images\"

                        Dim DocDir As New System.IO.DirectoryInfo(imageFolder & "\" & docNum)

                        ' The page count comes from the image row, and file names follow the split
                        ' naming; e.g. page 3 of NIB0000042 is "NIB0000042-0003.tif".
                        For i As Integer = 1 To iDocPageCount
                            Dim image As New ConversionStorage.Domain.Image
                            image.FileName = docNum & "-" & i.ToString().PadLeft(4, "0"c) & ".tif"
                            image.PageNumber = i
                            image.DocID = docID
                            ' Every page goes under the same fixed relative path inside the
                            ' destination image root.
                            image.RelativePath = "NIB\1800\1\1"
                            SetAndMoveImages(image, imageFolder & "\" & docNum, destFolder & image.RelativePath, conDest, importAction)

                            ' Checked after each page, so the split folder is removed once all its
                            ' files have been moved out.
                            If DocDir.GetFiles().Count = 0 Then
                                DocDir.Delete()
                            End If
                        Next

                    End If
                Catch ex As Exception
                    ' A failing image row is logged, and the plat's next image rows are still converted.
                    WriteConversionLog(docID, docNum, String.Empty, String.Empty, ex.Message, If(ex.InnerException Is Nothing, String.Empty, ex.InnerException.ToString()), "Exception occurred converting NIB plat document", ConversionSections.Documents.ToString(), EventType.Exception.ToString())
                End Try
            End While
            ' Reached only when the loop ends normally; a failure before it jumps to the outer
            ' Catch.
            drImg.Close()

        Catch ex As Exception
            ' A failure outside the per-image loop, such as the subdivision lookup or the image
            ' query, is logged with no doc number and skips this plat row.
            WriteConversionLog(0, String.Empty, String.Empty, String.Empty, ex.Message, If(ex.InnerException Is Nothing, String.Empty, ex.InnerException.ToString()), "Exception occurred converting NIB plat index", ConversionSections.Documents.ToString(), EventType.Exception.ToString())
        End Try

    End Sub


End Module
