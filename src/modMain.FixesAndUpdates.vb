' Moves scanned TIFF images into a dated folder tree and repairs or rebuilds converted records in
' a SQL Server database from legacy source rows. ProcessBDImages counts frames in each source
' TIFF, splits multipage files into numbered page files, builds an Image model per page and hands
' it to SetAndMoveImages. Each Fix/Update routine reads its driving rows from an OLE DB source or
' from a text file read over ODBC, then runs UPDATE or DELETE statements, or calls helpers, per
' row against the SqlConnection passed in. ProcessDocumentUpdate turns one source reader row into
' a document with its receipt, conversion key, instrument link, event log and fees. The callers
' must pass open connections, and shared module fields such as recordDateField and feeField must
' name columns that exist in the reader handed to ProcessDocumentUpdate.
Imports System.IO
Imports Microsoft.VisualBasic.FileIO.FileSystem
Imports System.Text.RegularExpressions
Imports System.Data.SqlClient
Imports ConversionStorage
Imports ConversionStorage.Domain
Imports Atalasoft.Imaging.Codec
Imports Atalasoft.Imaging
Imports WelvoVio.ZENRATORImaging

Partial Module modMain

#Region "Process BD Images"
    ''' <summary>
    ''' Imports the TIFFs named in srcFile (base names without extension) from srcFolder, which lies
    ''' under the root typed in frmMain.txtSrcImages. The text after the first backslash of
    ''' srcFolder becomes the base of every page file name. For example, srcFolder "BD\12345" with
    ''' three stored pages gives a next page named "12345-0004.tif".
    ''' </summary>
    Public Sub ProcessBDImages(ByVal con As SqlConnection, _
                               ByVal doc As Integer, ByVal srcFolder As String, _
                               ByVal srcFile As String())
        Dim cmd As New SqlCommand
        cmd.Connection = con
        ' Concatenating String.Empty guarantees a non-Nothing string for the empty and
        ' trailing-slash tests below.
        Dim srcCleansed As String = frmMain.txtSrcImages.Text & String.Empty
        Dim noslash As Integer
        ' A trailing backslash is added only to a non-empty root that lacks one, so "C:\Scans" and
        ' "C:\Scans\" both end up as "C:\Scans\". An empty root stays empty, which leaves the
        ' source path relative to srcFolder.
        If (String.IsNullOrEmpty(srcCleansed) OrElse srcCleansed.EndsWith("\")) Then
            noslash = 0
        Else
            noslash = 1
        End If
        Dim action As GlobalMethods.CopyOrMoveImage
        Dim recDate As Date
        Dim deptID As Integer
        Dim imgList As List(Of Image)

        Dim sQuery As String
        Dim deptName As String
        Dim destFolder As String
        Dim destPath As String

        If (noslash <> 0) Then
            srcCleansed &= "\"
        End If

        ' The user's choice of move, copy-skip or copy-overwrite applies only to single-frame
        ' files. Pages split from a multipage file are always moved (see the loop below).
        If (frmMain.radMove.Checked) Then
            action = GlobalMethods.CopyOrMoveImage.Move
        ElseIf (frmMain.radCopySkip.Checked) Then
            action = GlobalMethods.CopyOrMoveImage.CopySkip
        Else
            action = GlobalMethods.CopyOrMoveImage.CopyOverwrite
        End If

        sQuery = "SELECT OptionValue FROM Options WHERE OptionKey = 'resource_path'"
        cmd.CommandText = sQuery
        ' The destination root comes from the resource_path option. If no such row exists,
        ' ExecuteScalar returns Nothing and the concatenation yields just "\Images\".
        destFolder = cmd.ExecuteScalar & "\Images\"

        sQuery = "SELECT DepartmentID FROM Documents WHERE DocID = " & doc

        cmd.CommandText = sQuery
        imgList = New List(Of Image)

        ' Val of an empty string is 0, so a document with no department row ends up with
        ' department ID 0.
        deptID = Val(cmd.ExecuteScalar & "")
        deptName = GlobalMethods.GetDeptName(con, deptID)

        recDate = GlobalMethods.GetRecordDate(con, doc)

        ' image server - Department/YYYY/MMM/DD
        destPath = deptName & "\" & Format(recDate, "yyyy\\MMM\\dd")

        ' In the Format pattern, "\\" is an escaped backslash that becomes a literal separator in
        ' destPath. The month part is the culture's abbreviated month name.
        For Each sFile As String In srcFile
            Dim iPages As Integer
            Dim imgName As String
            Dim sSourceFolder As String
            ' The next page number is one past the document's page count from GetDocPages. The
            ' count is fetched again for each file in srcFile, not once before the loop. A
            ' document with 3 pages starts this file at page 4.
            iPages = GlobalMethods.GetDocPages(con, doc)
            imgName = sFile & ".TIF"
            iPages += 1
            Dim tu As New ZENRATORImaging.TIFFUtility
            sSourceFolder = srcCleansed & srcFolder & "\"
            ' A file missing from the source folder is skipped without a status message or log
            ' entry.
            If (File.Exists(sSourceFolder & imgName)) Then
                Dim frmImg As Bitmap
                ' The stream is opened only to read the frame count. Both the bitmap and the
                ' stream are disposed before SplitMultiPageTiff runs, so this code no longer holds
                ' the file open.
                Dim fs As FileStream = File.OpenRead(srcCleansed & srcFolder & "\" & imgName)
                frmImg = Bitmap.FromStream(fs)
                Dim iFrames As Integer = frmImg.GetFrameCount(System.Drawing.Imaging.FrameDimension.Page)
                frmImg.Dispose() : fs.Dispose()
                If (iFrames > 1) Then
                    ' The split is given the base name, the first page number and the source
                    ' folder as output location. The loop after it looks for files named
                    ' base-NNNN.tif there, numbered from iPages to iPages + iFrames - 1. For
                    ' example, 3 frames starting at page 4 give 0004, 0005 and 0006.
                    tu.SplitMultiPageTiff(sSourceFolder & imgName, srcFolder.Substring(srcFolder.IndexOf("\") + 1), iPages, sSourceFolder)
                    For i As Integer = iPages To iPages + (iFrames - 1)
                        ' If srcFolder has no backslash, IndexOf returns -1 and the start index
                        ' becomes 0, so the whole srcFolder is used as the base name.
                        Dim imgBaseName As String = srcFolder.Substring(srcFolder.IndexOf("\") + 1, srcFolder.Length - (srcFolder.IndexOf("\") + 1))
                        Dim iName As String = imgBaseName & "-" & i.ToString.PadLeft(4, "0"c) & ".tif"
                        Dim imgval As New ImagesValidator()
                        imgval.setDocID(doc)
                        imgval.setPageNumber(i)
                        imgval.setFileName(iName)
                        imgval.setRelativePath(destPath)
                        Dim imgModel As Image = imgval.Validate()
                        ' A page record is built for every frame, but SetAndMoveImages is called
                        ' only for page files that the split actually left on disk. For split
                        ' pages, the source argument is the folder, whereas the single-frame
                        ' branch passes the full file path.
                        If (File.Exists(sSourceFolder & iName)) Then
                            SetAndMoveImages(imgModel, sSourceFolder, destFolder & destPath, con, GlobalMethods.CopyOrMoveImage.Move)
                        End If

                    Next i
                Else
                    Dim imgBaseName As String = srcFolder.Substring(srcFolder.IndexOf("\") + 1, srcFolder.Length - (srcFolder.IndexOf("\") + 1))
                    Dim iName As String = imgBaseName & "-" & iPages.ToString.PadLeft(4, "0"c) & ".tif"
                    Dim imgval As New ImagesValidator()
                    imgval.setDocID(doc)
                    imgval.setPageNumber(iPages)
                    imgval.setFileName(iName)
                    imgval.setRelativePath(destPath)
                    Dim imgModel As Image = imgval.Validate()
                    ' A single-frame file keeps its own name as the source file but is recorded
                    ' under the page-numbered name iName, and it honours the user's copy/move
                    ' choice.
                    SetAndMoveImages(imgModel, (sSourceFolder & imgName), destFolder & destPath, con, action)
                End If
            End If
        Next
    End Sub
#End Region

    ''' <summary>
    ''' Repoints images from rejected Recording documents to their corrected DocID, then deletes the
    ''' rejected document's instrument rows and its Documents row. The rejected and corrected IDs
    ''' come from ConversionKey joined with CorrectingRejects on the source connection.
    ''' </summary>
    Public Sub FixRejectImages(ByVal conSrc As OleDb.OleDbConnection, ByVal conDest As SqlConnection)
        Dim cmdSource As New OleDb.OleDbCommand
        Dim cmdDest As New SqlCommand
        Dim adp As New OleDb.OleDbDataAdapter
        Dim rdr As OleDb.OleDbDataReader
        Dim sQuery As String
        Dim dt As New DataTable
        Dim wrongDoc As Integer
        Dim iDoc As Integer

        cmdSource.Connection = conSrc
        cmdDest.Connection = conDest
        sQuery = "SELECT DocID as IncorrectDocID, CorrectedDocID FROM ConversionKey INNER JOIN dbo.CorrectingRejects ON ConversionKey.DocumentID = dbo.CorrectingRejects.DocumentID WHERE ConversionKey.Department = 'Recording'"
        cmdSource.CommandText = sQuery
        adp.SelectCommand = cmdSource
        adp.Fill(dt)
        rdr = cmdSource.ExecuteReader()
        While (rdr.Read)
            ' Val turns a NULL id into 0, in which case the three statements below target DocID 0.
            wrongDoc = Val(rdr!IncorrectDocID & "")
            iDoc = Val(rdr!CorrectedDocID & "")
            GlobalMethods.UpdateStatus("Correcting Image links for Rejected documents", False)
            ' Images are moved to the corrected document before any delete runs, and
            ' DocInstruments rows go before the Documents row, so no image or instrument row is
            ' left pointing at the removed document.
            sQuery = "UPDATE Images SET DocID = " & iDoc & " WHERE DocID = " & wrongDoc
            cmdDest.CommandText = sQuery
            cmdDest.ExecuteNonQuery()
            sQuery = "DELETE FROM DocInstruments WHERE DocID = " & wrongDoc
            cmdDest.CommandText = sQuery
            cmdDest.ExecuteNonQuery()
            sQuery = "DELETE FROM Documents WHERE DocID = " & wrongDoc
            cmdDest.CommandText = sQuery
            cmdDest.ExecuteNonQuery()
        End While
        rdr.Close()
        cmdDest.Dispose()
        cmdSource.Dispose()
    End Sub

    ''' <summary>
    ''' Fills in book, page and document number for documents whose instrument 871 row has an empty
    ''' book and whose image file name starts with "SVQ". All three values are derived from the
    ''' image file name.
    ''' </summary>
    Public Sub FixImageOnlyDocs(ByVal conSrc As OleDb.OleDbConnection, ByVal conDest As SqlConnection)
        Dim cmdSource As New OleDb.OleDbCommand
        Dim cmdDest As New SqlCommand
        Dim adp As New OleDb.OleDbDataAdapter
        Dim rdr As OleDb.OleDbDataReader
        Dim sQuery As String
        Dim dt As New DataTable
        Dim iDoc As Integer

        cmdSource.Connection = conSrc
        cmdDest.Connection = conDest
        sQuery = "SELECT DocId, FileName FROM Images WHERE DocID IN (SELECT DocID FROM DocInstruments WHERE InstrumentID = 871 and book = '') and FileName like 'SVQ%'"
        cmdSource.CommandText = sQuery
        adp.SelectCommand = cmdSource
        adp.Fill(dt)
        rdr = cmdSource.ExecuteReader()
        While (rdr.Read)
            Dim book As String = String.Empty
            Dim strImgFile As String
            Dim page As String = String.Empty
            Dim docNumber As String = String.Empty
            iDoc = Val(rdr!DocID & "")
            ' sImageFileField must name a column of the query above, or this lookup fails.
            strImgFile = rdr.Item(sImageFileField)
            ' The text after the last "-" (the page suffix) is cut off, and the rest splits at the
            ' first "_". For example, "SVQ12_345-0001.tif" gives book "SVQ12", page "345" and
            ' DocNumber "SVQ12-345". A name with no "-" or no "_" makes Substring throw, which
            ' ends the whole routine.
            strImgFile = strImgFile.Substring(0, strImgFile.LastIndexOf("-"))
            book = strImgFile.Substring(0, strImgFile.IndexOf("_"))
            ' The page is everything after the first underscore, so any further underscores stay
            ' in the page value.
            page = strImgFile.Substring(strImgFile.IndexOf("_") + 1, strImgFile.Length - (strImgFile.IndexOf("_") + 1))
            docNumber = book & "-" & page
            sQuery = "UPDATE Documents SET DocNumber = '" & GlobalMethods.SqlSafe(docNumber) & "' WHERE DocID = " & iDoc
            cmdDest.CommandText = sQuery
            cmdDest.ExecuteNonQuery()
            sQuery = "UPDATE DocInstruments SET Book = '" & GlobalMethods.SqlSafe(book) & "', Page = '" & GlobalMethods.SqlSafe(page) & "' WHERE DocID = " & iDoc
            cmdDest.CommandText = sQuery
            cmdDest.ExecuteNonQuery()
        End While
        rdr.Close()
        cmdDest.Dispose()
        cmdSource.Dispose()
    End Sub

    ''' <summary>
    ''' Copies each mortgage registration reference (fee MAMTC, reference longer than one character)
    ''' into the FileNumber of the Recording document that GetKeyId finds for the reference's
    ''' InstrID. Each change is written to the conversion log.
    ''' </summary>
    Public Sub UpdateMortgageReg(ByVal conSrc As OleDb.OleDbConnection, ByVal conDest As SqlConnection)
        Dim cmdSource As New OleDb.OleDbCommand
        Dim cmdDest As New SqlCommand
        Dim rdr As OleDb.OleDbDataReader
        Dim sQuery As String
        Dim iDoc As Integer
        Dim adapter As New OleDb.OleDbDataAdapter()
        Dim dtRegistrations As New DataTable()

        cmdSource.Connection = conSrc
        cmdDest.Connection = conDest
        sQuery = "SELECT Reference AS RefNo, InstrID, FeeID, ReceiptID FROM dbo.tblCshReceiptDetails WHERE (NOT (Reference IS NULL)) AND (LEN(Reference) > 1) AND (FeeID = N'MAMTC')"
        cmdSource.CommandText = sQuery
        adapter.SelectCommand = cmdSource
        adapter.Fill(dtRegistrations)
        Dim finalCount As Integer = dtRegistrations.Rows.Count()
        Dim currentCount As Integer = 0
        rdr = cmdSource.ExecuteReader()
        While (rdr.Read)
            ' The query does not exclude NULL InstrID values, and assigning DBNull to a String
            ' throws, ending the routine at that row.
            Dim sInstrID As String = rdr!InstrID
            Dim regNumber As String
            iDoc = GlobalMethods.GetKeyId(conDest, sInstrID, "Recording")
            regNumber = rdr!RefNo
            ' Trim removes leading and trailing spaces, so the stored FileNumber and the logged
            ' value are the same text.
            regNumber = Trim(regNumber)

            sQuery = "UPDATE Documents SET FileNumber = '" & GlobalMethods.SqlSafe(regNumber) & "' WHERE DocID = " & iDoc
            cmdDest.CommandText = sQuery
            cmdDest.ExecuteNonQuery()
            GlobalMethods.WriteConversionLog(iDoc, sInstrID, String.Empty, regNumber, String.Empty, String.Empty, "Updated record with new mortgage registration number", "Documents", "Update")

        End While
        rdr.Close()
        cmdDest.Dispose()
        cmdSource.Dispose()
    End Sub

    ''' <summary>
    ''' Builds an old-to-new instrument code map from a CSV file, then walks source instruments
    ''' whose InstrID has no "M" and whose AltInstrID is longer than 20 characters. For each, it
    ''' passes every referral row pointing at that instrument to ProcessRelatedDocs, along with
    ''' running progress counts.
    ''' </summary>
    Public Sub UpdateDocsFromImageOnly(ByVal conSrc As OleDb.OleDbConnection, ByVal conText As Odbc.OdbcConnection, ByVal conDest As SqlConnection)
        Dim cmdSource As New OleDb.OleDbCommand
        Dim cmdDest As New SqlCommand
        Dim cmdText As New Odbc.OdbcCommand
        Dim adp As OleDb.OleDbDataAdapter
        Dim adpText As New Odbc.OdbcDataAdapter()
        Dim rdr As OleDb.OleDbDataReader
        Dim rdrText As Odbc.OdbcDataReader
        Dim sQuery As String
        Dim dt As New DataTable
        Dim currentCount As Integer
        Dim dtInstruments As New DataTable()
        Dim newCodes As Dictionary(Of String, String)
        Dim finalCount As Integer
        Dim cmdRef As OleDb.OleDbCommand
        Dim rdrRef As OleDb.OleDbDataReader

        cmdSource.Connection = conSrc
        cmdDest.Connection = conDest
        cmdText.Connection = conText

        newCodes = New Dictionary(Of String, String)

        ' Get original instrument code
        sQuery = "SELECT OldCode, NewCode FROM [Instrument Mapping.csv] where OldCode IS NOT NULL"
        cmdText.CommandText = sQuery
        adpText.SelectCommand = cmdText
        adpText.Fill(dtInstruments)
        rdrText = cmdText.ExecuteReader()
        currentCount = 0
        While rdrText.Read()
            currentCount += 1
            Dim oldCode As String = ""
            Dim newCode As String = ""
            oldCode = rdrText("OldCode")
            newCode = rdrText("NewCode") & ""
            ' Dictionary.Add throws on a repeated OldCode, so the mapping file must list each old
            ' code once. A NULL NewCode maps the old code to an empty one.
            newCodes.Add(oldCode, newCode)
        End While
        rdrText.Close()

        ' get cash fees and mortgage amount for each doc
        sQuery = "SELECT tblInstr.*, CashReceipts.TotalFees, Receipts.CustomerName, Receipts.ReceiptID, " & _
                 "MortgageAmount, CovNumber " & _
                 "FROM tblInstr LEFT JOIN (SELECT tblCshReceiptDetails.InstrID, " & _
                 "tblCshReceiptDetails.ReceiptID, SUM(tblCshReceiptDetails.TotalFee) AS TotalFees, " & _
                 "SUM(CASE WHEN tblCshReceiptDetails.MortAmount IS NULL THEN 0 ELSE tblCshReceiptDetails.MortAmount END) AS MortgageAmount " & _
                 "FROM tblCshReceiptDetails " & _
                 "WHERE tblCshReceiptDetails.FeeID <> 'MAMTC' " & _
                 "GROUP BY tblCshReceiptDetails.InstrID, tblCshReceiptDetails.ReceiptID) AS CashReceipts " & _
                 "ON tblInstr.InstrID = CashReceipts.InstrID LEFT JOIN (SELECT tblCshReceipts.[Name] AS CustomerName, " & _
                 "tblCshReceipts.ReceiptID FROM tblCshReceipts) AS Receipts ON CashReceipts.ReceiptID = Receipts.ReceiptID " & _
                 "LEFT JOIN tblSalesInstr ON tblInstr.InstrID = tblSalesInstr.InstrID " & _
                 "WHERE tblInstr.InstrID NOT LIKE '%M%' AND LEN(AltInstrID) > 20"
        ' The subquery sums TotalFee and MortAmount (NULL counted as 0) per InstrID and ReceiptID,
        ' leaving out MAMTC fee rows. An instrument paid on two receipts therefore appears twice,
        ' and the LEFT JOINs keep instruments with no receipt, with NULL totals.
        cmdSource.CommandText = sQuery
        adp = New OleDb.OleDbDataAdapter
        adp.SelectCommand = cmdSource
        adp.Fill(dt)
        finalCount = dt.Rows.Count
        currentCount = 0
        rdr = cmdSource.ExecuteReader()
        While (rdr.Read)
            ' A new command is made for each instrument because AddWithValue appends to the
            ' command's parameter list. OLE DB binds "?" placeholders by position, so the
            ' "@instrtoid" name only labels the single parameter.
            cmdRef = New OleDb.OleDbCommand
            cmdRef.Connection = conSrc
            Dim sInstrID As String
            Dim iDoc As Integer
            sInstrID = rdr!Instrid
            iDoc = GlobalMethods.GetKeyId(conDest, sInstrID, "Recording")
            currentCount += 1
            ' A fresh table per instrument makes dt.Rows.Count reflect only that instrument's
            ' referrals. The adapter is pointed at cmdRef before the fill.
            dt = New DataTable
            sQuery = "SELECT * FROM tblReferral where instrtoid = ?"
            cmdRef.CommandText = sQuery
            cmdRef.Parameters.AddWithValue("@instrtoid", sInstrID)
            adp.SelectCommand = cmdRef
            adp.Fill(dt)
            rdrRef = cmdRef.ExecuteReader()
            If (dt.Rows.Count > 0) Then
                While (rdrRef.Read)
                    ' finalCount is the row count of the instrument query, including the repeated
                    ' rows per receipt, and serves only as the progress total passed along.
                    ProcessRelatedDocs(rdrRef, conDest, currentCount, finalCount, Nothing)
                End While
            End If
            rdrRef.Close()

        End While
        rdr.Close()

        cmdDest.Dispose()
        cmdSource.Dispose()
    End Sub

    ''' <summary>
    ''' Reads distinct document numbers from DocNumbersToUpdate.txt and sets DateModified to the
    ''' current local time on each matching destination document, saving it through
    ''' DataController.Documents.UpdateDocument.
    ''' </summary>
    Sub UpdateChangedDocsForModDate(ByVal conSrc As OleDb.OleDbConnection, ByVal conText As Odbc.OdbcConnection, ByVal conDest As SqlConnection)
        Dim cmdSource As New OleDb.OleDbCommand
        Dim cmdDest As New SqlCommand
        Dim cmdText As New Odbc.OdbcCommand
        Dim adpText As New Odbc.OdbcDataAdapter()
        Dim rdrText As Odbc.OdbcDataReader
        Dim sQuery As String
        Dim dt As New DataTable

        cmdSource.Connection = conSrc
        cmdDest.Connection = conDest
        cmdText.Connection = conText
        sQuery = "SELECT DISTINCT DocNumber FROM [DocNumbersToUpdate.txt]"
        cmdText.CommandText = sQuery
        adpText.SelectCommand = cmdText
        adpText.Fill(dt)
        rdrText = cmdText.ExecuteReader()
        While rdrText.Read
            Dim adp_Doc As New SqlClient.SqlDataAdapter
            Dim dt_Doc As New DataTable
            ' A NULL DocNumber in the text file cannot be assigned to a String and throws, ending
            ' the routine.
            Dim docNum As String = rdrText!DocNumber
            Dim doc As Document

            sQuery = "SELECT * FROM Documents WHERE DocNumber = @DocNumber"
            cmdDest.CommandText = sQuery
            ' cmdDest is reused on every pass, so its parameters are cleared first. Without this,
            ' a second @DocNumber would be added on the next row.
            cmdDest.Parameters.Clear()
            cmdDest.Parameters.AddWithValue("@DocNumber", docNum)
            adp_Doc.SelectCommand = cmdDest
            adp_Doc.Fill(dt_Doc)
            doc = getExistingDocument(dt_Doc)
            ' When getExistingDocument returns Nothing, the number is skipped without any log
            ' entry.
            If (Not IsNothing(doc)) Then
                doc.DateModified = Now
                DataController.Documents.UpdateDocument(doc)
            End If

        End While
        rdrText.Close()
        cmdDest.Dispose()
        cmdSource.Dispose()
        cmdText.Dispose()
    End Sub

    ''' <summary>
    ''' Converts one source row into a destination document through DocumentsValidator. It derives
    ''' the number, book and page from InstrID, splits the return address into lines, maps TCode
    ''' through instMap, and takes the department from the instrument. A receipt is stored when the
    ''' document is paid, and follow-up rows are written only after the document insert succeeds.
    ''' iDocID is passed ByVal, so the new ID assigned inside never reaches the caller.
    ''' </summary>
    Public Sub ProcessDocumentUpdate(ByVal dr As OleDb.OleDbDataReader, ByVal conDest As SqlClient.SqlConnection, _
                                     ByVal cmdDest As SqlClient.SqlCommand, ByVal currentCount As Integer, ByVal totalCount As Integer, _
                                     ByVal logs As List(Of ConversionLog), ByVal instMap As Dictionary(Of String, String), _
                                     ByVal iDocID As Integer)

        Dim docVal As New DocumentsValidator
        Dim docModel As Document
        Dim instCode As String = String.Empty
        Dim oldCode As String = String.Empty
        Dim deptID As Integer
        Dim instrID As Integer
        Dim receiptID As Integer
        Dim deptName As String
        Dim totalPaid As Decimal
        Dim bkBook As String
        Dim bkPage As String
        Dim objLog As New ConversionLog
        Dim oName As String
        Dim oAdd1 As String
        Dim oAdd2 As String
        Dim oCity As String
        Dim oState As String
        Dim oZip As String
        Dim paid As Boolean = False
        Dim sAltDocNum As String = String.Empty

        ' "Unknown" stands in the log until the document number is known, so a failure before that
        ' point still logs a usable row.
        objLog.DocNumber = "Unknown"
        objLog.ConversionSection = GlobalMethods.ConversionSections.Documents.ToString

        Try

            Dim sDocID As String
            Dim sInstrID As String
            sInstrID = GlobalMethods.GetDataField(dr, "InstrID")
            sDocID = sInstrID
            bkBook = String.Empty
            bkPage = String.Empty
            ' Only a 10-character InstrID is split into a 5-character book and a 5-character page,
            ' with leading zeros stripped. For example, "0001200045" gives book "12", page "45"
            ' and DocNumber "12-45". An all-zero half becomes an empty string. Any other length
            ' keeps InstrID as the number, with empty book and page.
            If (Not (String.IsNullOrEmpty(sDocID)) AndAlso sDocID.Length = 10) Then
                bkBook = Left(sDocID, 5)
                bkPage = Right(sDocID, 5)
                If bkBook.StartsWith("0") Then
                    While bkBook.StartsWith("0")
                        bkBook = bkBook.Substring(1, bkBook.Length - 1)
                    End While
                End If
                If bkPage.StartsWith("0") Then
                    While bkPage.StartsWith("0")
                        bkPage = bkPage.Substring(1, bkPage.Length - 1)
                    End While
                End If
                sDocID = bkBook & "-" & bkPage
            End If

            objLog.DocNumber = sDocID
            docVal.setDocNumber(sDocID)
            docVal.setBook(bkBook, logs, objLog)
            docVal.setPage(bkPage, logs, objLog)
            docVal.setRecordingDateTime(GetDataField(dr, recordDateField), DATE_FORMAT_TIME, DEFAULT_DATE, True, logs, objLog)
            docVal.setDocumentDate(GetDataField(dr, documentDateField), DATE_FORMAT, True, logs, objLog)
            docVal.setValidationDate(GetDataField(dr, ""), DATE_FORMAT, True, logs, objLog)
            docVal.setReceivedFrom(GetDataField(dr, receiveFromField), True, logs, objLog)
            docVal.setDateReturned(GetDataField(dr, returnDateField), DATE_FORMAT, True, logs, objLog)

            Dim rAddress As String = GetDataField(dr, returnToField)

            oName = String.Empty
            oAdd1 = String.Empty
            oAdd2 = String.Empty
            oCity = String.Empty
            oState = String.Empty
            oZip = String.Empty

            ' Lines are split on CRLF: the first is the name, the second address 1, the third
            ' address 2, and the last the city. State and zip are never filled. "A|B" (lines)
            ' gives name A and city B, "A|B|C" gives city C with no address 2, and "A|B|C|D|E"
            ' gives address 2 "C D" and city "E". Note that VB Trim removes only spaces, not line
            ' breaks.
            If (Not String.IsNullOrEmpty(rAddress)) Then
                If (rAddress.Contains(vbCrLf)) Then
                    oName = rAddress.Substring(0, rAddress.IndexOf(vbCrLf))
                    rAddress = Trim(rAddress.Substring(rAddress.IndexOf(vbCrLf) + 2, rAddress.Length - (rAddress.IndexOf(vbCrLf) + 2)))
                End If
                If (rAddress.Contains(vbCrLf)) Then
                    oAdd1 = Trim(rAddress.Substring(0, rAddress.IndexOf(vbCrLf)))
                    rAddress = Trim(rAddress.Substring(rAddress.IndexOf(vbCrLf) + 2, rAddress.Length - (rAddress.IndexOf(vbCrLf) + 2)))
                    If oAdd1.Contains(vbCrLf) Then
                        oAdd1 = oAdd1.Replace(vbCrLf, "")
                    End If
                End If
                If (rAddress.Contains(vbCrLf)) Then
                    oAdd2 = Trim(rAddress.Substring(0, rAddress.IndexOf(vbCrLf)))
                    oCity = Trim(rAddress.Substring(rAddress.IndexOf(vbCrLf) + 2, rAddress.Length - (rAddress.IndexOf(vbCrLf) + 2)))
                    If oAdd2.Contains(vbCrLf) Then
                        oAdd2 = oAdd2.Replace(vbCrLf, "")
                    End If
                    If oCity.Contains(vbCrLf) Then
                        oAdd2 = String.Concat(oAdd2, " ", oCity.Substring(0, oCity.IndexOf(vbCrLf)))
                        ' Here oCity still begins with the CRLF it was cut at, so the Replace
                        ' below removes it. With more than five lines, the remaining lines run
                        ' together in the city field.
                        oCity = oCity.Substring(oCity.IndexOf(vbCrLf), oCity.Length - oCity.IndexOf(vbCrLf))
                        If (oCity.Contains(vbCrLf)) Then
                            oCity = oCity.Replace(vbCrLf, "")
                        End If
                    End If
                Else
                    oAdd2 = ""
                    oCity = rAddress
                End If
            End If

            docVal.setReturnTo(Trim(oName), True, logs, objLog)
            docVal.setReturnAdd1(Trim(oAdd1), True, logs, objLog)
            docVal.setReturnAdd2(Trim(oAdd2), True, logs, objLog)
            docVal.setReturnCity(Trim(oCity), True, logs, objLog)
            docVal.setReturnState(Trim(oState), True, logs, objLog)
            docVal.setReturnZip(Trim(oZip), True, logs, objLog)
            docVal.setPages(GetDataField(dr, pagesField), False, logs, objLog)

            ' An empty feeField name or a NULL value leaves the filing fee unset.
            If (Not String.IsNullOrEmpty(feeField)) Then
                If (Not IsDBNull(dr.Item(feeField))) Then
                    docVal.setFilingFee(GetDataField(dr, feeField), logs, objLog)
                End If
            End If
            If (Not String.IsNullOrEmpty("")) Then
                If (Not IsDBNull(dr.Item(""))) Then
                    docVal.setConsideration(GetDataField(dr, ""), True, logs, objLog)
                End If
            End If
            docVal.setCreateDateTime(GetDataField(dr, ""), DATE_FORMAT_TIME, True, logs, objLog)
            docVal.setLastModDateTime(GetDataField(dr, ""), DATE_FORMAT_TIME, True, logs, objLog)
            If (Not String.IsNullOrEmpty("TCode")) Then
                oldCode = Cleaner.cleanText(GetDataField(dr, "TCode"), logs, objLog)
                ' Any TCode missing from the mapping throws here, and the Catch below logs it and
                ' ends this document with no insert. Receipt rows already stored before a later
                ' failure stay in place.
                instCode = instMap.Item(oldCode)
                ' The mapped code selects the instrument, whose ID then gives the department ID
                ' and name. That name is stored on the ConversionKey below.
                docVal.setInstrumentCode(conDest, instCode, False, logs, objLog)
            End If
            instrID = GetInstIDByCode(conDest, instCode)
            docVal.setNotes(GetDataField(dr, docNotesField), logs, objLog)
            deptID = GetDepartmentIDFromInstrument(conDest, instrID)
            deptName = GetDeptName(conDest, deptID)
            ' A CovNumber becomes the file number. Without one, the legacy file number field goes
            ' into the notes with a label instead.
            If (Not IsDBNull(dr.Item("CovNumber"))) Then
                Dim sCov As String = GetDataField(dr, "CovNumber")
                sAltDocNum = sCov
                docVal.setFileNumber(sCov, logs, objLog)
                paid = True
            Else
                If (Not IsDBNull(dr.Item(fileNumberField))) Then
                    docVal.setNotes("Mortgage Registration Number: " & GetDataField(dr, fileNumberField), logs, objLog)
                End If
            End If

            docVal.setDepartmentID(deptID)
            docVal.setCustomerID(GetDataField(dr, ""), conDest, logs, objLog)
            docVal.setUCCDesc(GetDataField(dr, ""), True, logs, objLog)
            docVal.setTitleNumber(GetDataField(dr, ""), True, logs, objLog)
            docVal.setReleasedBy(GetDataField(dr, ""), True, logs, objLog)

            If (Not String.IsNullOrEmpty(mortgageAmountField)) Then
                If (Not IsDBNull(dr.Item(mortgageAmountField))) Then
                    docVal.setMortgageAmount(GetDataField(dr, mortgageAmountField), logs, objLog)
                End If
            End If

            ' totalPaid is read from the validated model, and only a positive amount creates a
            ' receipt.
            docModel = docVal.Validate(logs)
            totalPaid = docModel.Paid
            receiptID = 0
            Dim sReceiptNumber As String = String.Empty

            If (totalPaid > 0) Then
                Dim new_num As Integer
                Dim receiptModel As Receipt
                ' Receipt numbers are "CO" plus the current receipt count + 1, zero-padded to six
                ' digits. For example, 41 existing receipts give "CO000042".
                new_num = GetReceiptCount(conDest) + 1
                sReceiptNumber = "CO" & new_num.ToString.PadLeft(6, "0"c)
                receiptModel = New Receipt()
                receiptModel.ReceiptNumber = sReceiptNumber
                receiptModel.ReceiptDateTime = docModel.RecDateTime
                receiptModel.Amount = totalPaid
                DataController.receipt.StoreReceipt(receiptModel)
                ' The new receipt ID is read back from Receipts right after StoreReceipt, so
                ' nothing else may insert a receipt on conDest between these two calls.
                receiptID = GetNewRecordID(conDest, "Receipts")
                docModel.ReceiptID = receiptID
            End If

            UpdateStatus("Converting doc " & docModel.DocNum, currentCount, totalCount, False)
            ' The conversion key, instrument link, event log and fee rows are written only when
            ' InsertDocRecord reports a positive result. The new DocID is read back from Documents
            ' the same way the receipt ID is.
            If (InsertDocRecord(conDest, docModel) > 0) Then
                Dim convertModel As ConversionKey
                iDocID = GetNewRecordID(conDest, "Documents")
                convertModel = New ConversionKey()
                convertModel.DocID = iDocID
                convertModel.DocumentID = sInstrID
                convertModel.Department = deptName
                convertModel.AttachmentID = String.Empty
                DataController.ConversionKeyProvider.StoreConversionKey(convertModel)
                Dim docInstModel As DocumentInstrument
                docInstModel = docVal.ValidateDocInstrument(iDocID)
                DataController.DocumentInstruments.StoreDocumentInstrument(docInstModel)
                InsertEventLogs(conDest, iDocID, objLog.DocNumber, 1, 0)
                If (totalPaid > 0) Then
                    ' A fee row is added only when a receipt was created above, linking that
                    ' receipt to the new document with the full paid amount.
                    InsertFees(conDest, receiptID, iDocID, 1, totalPaid)
                End If
            End If

        Catch ex As Exception
            ' The exception is logged with the document number, the old and mapped codes, and any
            ' inner exception, and it is not rethrown. The caller therefore carries on with its
            ' next row, and anything already written for this document stays.
            WriteConversionLog(iDocID, objLog.DocNumber, oldCode, instCode, ex.Message, If(ex.InnerException Is Nothing, String.Empty, ex.InnerException.ToString()), "Exception occurred creating document record", GlobalMethods.ConversionSections.Documents.ToString(), GlobalMethods.EventType.Exception.ToString())
        End Try
    End Sub

End Module
