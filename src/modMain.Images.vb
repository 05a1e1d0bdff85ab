' Moves or copies scanned TIFF pages for recorded documents into the destination image store,
' records each page as an image row, and writes redaction rectangles onto the placed files.
' ProcessImages takes one source reader row and finds its destination document, or creates one
' with its conversion key and instrument. It then builds Image records and hands them to
' SetAndMoveImages, which places each file and stores its row and page count. AddRedactions
' applies redactions afterwards, grouped by page. ProcessMultipageTiffsInAdvance and
' SplitTiffsInAdvance split multi-page TIFFs beforehand; the first sets the SplitTiffsInAdvance
' setting to "Yes" when bSplitFailed is false. Setting that flag, or typing "Yes" in
' frmMain.txtTiffsSplit, switches ProcessImages to reading pre-split pages from a per-document
' subfolder.
Imports System.IO
Imports System.Data.SqlClient
Imports System.Windows.Forms
Imports System.Collections.Generic
Imports ConversionStorage.DataController
Imports System.Drawing.Imaging
Imports ConversionStorage.Domain
Imports ConversionReview
Imports DocuPro.LegalUtil
Imports WelvoVio.Cleaner
Imports WelvoVio.ZENRATOR
Imports Atalasoft.Imaging
Imports ConversionStorage

Partial Module modMain


    ''' <summary>
    ''' Handles one source image row: it resolves or creates the destination DocID, works out the
    ''' relative folder, builds the Image list, places the files and writes any redactions. Any
    ''' exception in the body is caught and logged through ConversionLogWriter rather than raised to
    ''' the caller.
    ''' </summary>
    Sub ProcessImages(ByVal dr As OleDb.OleDbDataReader, ByVal conSrc As OleDb.OleDbConnection, ByVal conDest As SqlClient.SqlConnection, ByVal cmdDest As SqlClient.SqlCommand, ByVal srcPath As String, ByVal destPath As String, ByVal cpymv As GlobalMethods.CopyOrMoveImage, ByVal currentCount As Integer, ByVal totalCount As Integer, ByVal logs As List(Of ConversionStorage.Domain.ConversionLog))
        Dim sql As String = String.Empty
        Dim log As New ConversionStorage.Domain.ConversionLog
        Dim images As New ImagesValidator
        Dim cmdSrc As New OleDb.OleDbCommand
        Dim imgList As New List(Of ConversionStorage.Domain.Image)

        cmdSrc.Connection = conSrc
        Dim docID As Integer
        Dim recDate As Date
        Try
            Dim sLoc1 As String = frmMain.txtSrcImages.Text
            Dim sLoc2 As String
            Dim imgDocID, imgDocTypeID, attachmentID As String
            Dim deptID As Integer
            ' The image root text box wins, and the row's own location field is used only when the
            ' box is empty.
            If String.IsNullOrEmpty(sLoc1) Then sLoc1 = dr(sImagelocation1Field)
            If Not sLoc1.EndsWith("\") Then sLoc1 &= "\"
            imgDocTypeID = dr("DocTypeID")
            sLoc1 &= imgDocTypeID & "\"
            recDate = dr("AcquireDate")
            ' The backslashes are escaped literal separators, so an AcquireDate of 7 March 2005
            ' yields "2005\3\7\", with no leading zeros in month or day.
            sLoc2 = Format(recDate, "yyyy\\M\\d") & "\"
            sLoc1 &= sLoc2
            imgDocID = String.Empty
            docID = 0
            attachmentID = String.Empty
            If Not String.IsNullOrEmpty(sImageDocumentNumField) Then
                imgDocID = GetDataField(dr, sImageDocumentNumField)
                ' RODSVQ rows are looked up by number inside the SVQ department, and Val strips
                ' leading zeros first, so "00123" is searched as "123". Other types go through the
                ' "Recording" conversion key.
                If imgDocTypeID = "RODSVQ" Then
                    deptID = GetDepartmentID(conDest, "SVQ")
                    docID = GetDocID(conDest, Val(imgDocID & "").ToString, deptID)
                Else
                    docID = GetKeyId(conDest, imgDocID, "Recording")
                End If
            End If
            ' In pre-split mode the pages sit in a subfolder named after the document number, with
            ' "/" turned into "-" so it is a valid folder name. Otherwise attachmentID is the raw
            ' image file field.
            If My.Settings.SplitTiffsInAdvance = "Yes" Or frmMain.txtTiffsSplit.Text = "Yes" Then
                If imgDocID.Contains("/") Then
                    attachmentID = imgDocID.Replace("/", "-")
                Else
                    attachmentID = imgDocID
                End If

                sLoc1 &= attachmentID & "\"
            Else
                attachmentID = dr(sImageFileField)
            End If


            Dim instrument As String = ""
            Dim deptname As String
            Dim recordDate As String = defaultRecordDate
            Dim docNumber As String = ""

            Dim bk As String = ""
            Dim pg As String = ""


            Dim instrumentid As Integer
            ' A zero docID means no destination document was found, so one is created from book
            ' and page slices of the source number.
            If docID = 0 Then

                ' Book is the first five characters and page the last five, each with leading
                ' zeros stripped. "D001200034" gives bk "D0012" and pg "34", so docNumber is
                ' "D0012-34". IDs of five to nine characters give overlapping slices. A slice of
                ' all zeros becomes empty. Shorter IDs leave both slices empty.
                If imgDocID.Length >= 5 Then
                    bk = Left(imgDocID, 5)
                    pg = Right(imgDocID, 5)

                    While bk.StartsWith("0")
                        bk = bk.Substring(1, bk.Length - 1)
                    End While

                    While pg.StartsWith("0")
                        pg = pg.Substring(1, pg.Length - 1)
                    End While

                    docNumber = bk & "-" & pg
                End If

                'used in case of releases
                If bk.Contains("D") Then
                    ' Only the book slice is tested, and the first matching letter wins in the
                    ' order D, M, S, O, P. "D0012" is therefore a Deed, and a book with no such
                    ' letter gets "Image Only".
                    instrument = "Deed"
                ElseIf bk.Contains("M") Then
                    instrument = "Mortgage"
                ElseIf bk.Contains("S") Then
                    instrument = "MISC"
                ElseIf bk.Contains("O") Then
                    instrument = "Oil & Gas Lease"
                ElseIf bk.Contains("P") Then
                    instrument = "Plat"
                Else
                    instrument = "Image Only"
                End If

                instrumentid = GetInstID(conDest, instrument)

                Dim instDeptID As Integer = GetDepartmentIDFromInstrument(conDest, instrumentid)
                deptname = GetDeptName(conDest, instDeptID)
                Dim docu As New Document
                docu.DocNum = docNumber
                ' The record date is defaultRecordDate, not the row's AcquireDate. If that string
                ' cannot convert to a Date, CType throws and the outer Catch logs the row.
                docu.RecDateTime = CType(recordDate, Date)
                docu.DeptID = instDeptID
                docu.CreatorID = 1
                docu.DateCreated = Now()
                docu.DateModified = Now()
                ' The new DocID is read back only when the insert reports rows. Otherwise docID
                ' stays 0 and the later queries run against DocID 0.
                If InsertDocRecord(conDest, docu) > 0 Then
                    docID = GetNewRecordID(conDest, "Documents")

                    ' The key maps the source document number to the new DocID with an empty
                    ' attachment.
                    Dim key As New ConversionKey
                    key.DocID = docID
                    key.DocumentID = imgDocID
                    key.Department = deptname
                    key.AttachmentID = ""
                    ConversionKeyProvider.StoreConversionKey(key)

                    Dim di As New DocumentInstrument
                    di.DocumentId = docID
                    di.InstrumentId = instrumentid
                    di.Book = bk
                    di.Page = pg
                    di.IsPrimary = True
                    DocumentInstruments.StoreDocumentInstrument(di)
                    InsertEventLogs(conDest, docID, imgDocID, 1, 0)
                End If
            Else
                instrumentid = GetInstIDFromDoc(conDest, docID)
            End If
            ' The department is re-read from the stored document on both paths, so the destination
            ' folder follows the database rather than the instrument chosen above.
            sql = "SELECT DepartmentID FROM Documents WHERE DocID = " & docID
            cmdDest.CommandText = sql
            deptID = Val(cmdDest.ExecuteScalar & "")
            Dim deptFolder As String = GetDeptName(conDest, deptID)

            recDate = GetRecordDate(conDest, docID)
            ' The destination date comes from the stored document, not from AcquireDate. A record
            ' dated 7 March 2005 gives "<dept>\2005\Mar\07", and the month abbreviation follows
            ' the current culture.
            Dim lRelPath As String = deptFolder & "\" & Format(recDate, "yyyy\\MMM\\dd")
            images.setRelativePath(lRelPath)

            log.DocID = docID
            log.DocNumber = imgDocID
            log.ConversionSection = ConversionSections.Images.ToString
            images.setDocID(docID)


            Dim pageCount As Integer = Val(dr(sImagePageNumberField) & "")
            Dim fileName As String = String.Empty

            ' In normal mode a single Image is built for the row's file, numbered one past the
            ' document's existing pages. The file name is cut to the part after its last
            ' backslash, so "scans\a\001.tif" becomes "001.tif".
            If Not (My.Settings.SplitTiffsInAdvance = "Yes" Or frmMain.txtTiffsSplit.Text = "Yes") Then
                If Not String.IsNullOrEmpty(sImageFileField) Then
                    fileName = GetDataField(dr, sImageFileField)
                    fileName = cleanText(fileName, logs, log)
                    If fileName.Contains("\") Then
                        fileName = fileName.Substring(fileName.LastIndexOf("\") + 1, fileName.Length - (fileName.LastIndexOf("\") + 1))
                    End If
                    images.setFileName(fileName)
                    images.setPageNumber(GetDocPages(conDest, docID) + 1)
                    images.setRestrictedFlag(IsRestrictedInstrument(conDest, instrumentid))
                    imgList.Add(images.Validate)
                End If
            Else
                ' In pre-split mode one Image is made per file in the folder, numbered from 1 in
                ' GetFiles order. Its name is generated as attachmentID-0001.tif, -0002.tif and so
                ' on, not taken from the files found.
                Dim pgnumber As Integer = 0
                Dim dir As New DirectoryInfo(sLoc1)
                For Each fi As FileInfo In dir.GetFiles()
                    pgnumber += 1
                    Dim img As New ConversionStorage.Domain.Image
                    img.DocID = docID
                    img.PageNumber = pgnumber
                    img.RelativePath = lRelPath
                    img.IsRestricted = IsRestrictedInstrument(conDest, instrumentid)
                    img.FileName = attachmentID & "-" & pgnumber.ToString.PadLeft(4, "0") & ".tif"
                    imgList.Add(img)
                Next
            End If

            Dim src As String = sLoc1
            UpdateStatus("Converting images for doc " & imgDocID, currentCount, totalCount, False)
            Dim dir2 As New DirectoryInfo(src)
            ' In pre-split mode fileName is empty, so this tests the folder path as a file, which
            ' File.Exists reports as false. Those rows always take the Else branch.
            If File.Exists(src & fileName) Then
                If My.Settings.SplitTiffsInAdvance <> "Yes" And frmMain.txtTiffsSplit.Text <> "Yes" Then
                    Dim fs As FileStream = File.OpenRead(src & fileName)
                    Dim tiff As Bitmap = Bitmap.FromStream(fs)
                    ' The frame count is read, then the bitmap and stream are disposed before the
                    ' split opens the same file.
                    Dim totalFrames As Integer = tiff.GetFrameCount(FrameDimension.Page)
                    tiff.Dispose() : fs.Dispose()
                    If totalFrames > 1 Then
                        Dim t As New ZENRATORImaging.TIFFUtility
                        ' Split pages continue after the existing pages: a document with 2 pages
                        ' and a 3-frame TIFF expects imgDocID-0003.tif through imgDocID-0005.tif
                        ' in src.
                        Dim startPage As Integer = GetDocPages(conDest, docID) + 1
                        t.SplitMultiPageTiff(src & fileName, imgDocID, startPage, src)

                        For index As Integer = startPage To startPage + (totalFrames - 1)
                            Dim imgFileName As String = imgDocID & "-" & index.ToString.PadLeft(4, "0") & ".tif"
                            Dim redacted As Integer = 0
                            If IsRestrictedInstrument(conDest, instrumentid) Then redacted = 1
                            Dim pageValidator As New ImagesValidator
                            pageValidator.setDocID(docID)
                            pageValidator.setFileName(imgFileName)
                            pageValidator.setPageNumber(index)
                            pageValidator.setRelativePath(lRelPath)
                            pageValidator.setRestrictedFlag(redacted)
                            Dim pageImage As Domain.Image = pageValidator.Validate
                            ' A page whose validation returns Nothing is skipped and never placed.
                            If Not IsNothing(pageImage) Then _
                                SetAndMoveImages(pageImage, src, destPath & lRelPath, conDest, cpymv)
                        Next

                        ' The multi-page original is deleted only in Move mode, after every page
                        ' has been handed on.
                        If cpymv = CopyOrMoveImage.Move Then File.Delete(src & fileName)
                    Else
                        ' A single-frame file goes through the list built above, and the source
                        ' folder is removed once it holds no files.
                        SetAndMoveImages(imgList, src, destPath & lRelPath, conDest, cpymv)
                        If dir2.GetFiles.Count = 0 Then dir2.Delete()
                    End If
                End If
            Else
                SetAndMoveImages(imgList, src & fileName, destPath & lRelPath, conDest, cpymv)

                ' Redactions are matched by source IndexID and by the destination page number of
                ' each Image. That number is one past the existing pages in normal mode and the
                ' folder order in pre-split mode.
                For Each i As Domain.Image In imgList
                    sql = "SELECT * FROM tblRedaction WHERE IndexID = ? AND Page = " & i.PageNumber
                    cmdSrc.CommandText = sql
                    cmdSrc.Parameters.Clear()
                    cmdSrc.Parameters.AddWithValue("@IndexID", imgDocID)
                    ' The reader is closed before the next page because the same command and
                    ' connection are reused on each pass.
                    Dim drR As OleDb.OleDbDataReader = cmdSrc.ExecuteReader

                    Dim dt As New DataTable
                    dt.Columns.Add("X1")
                    dt.Columns.Add("X2")
                    dt.Columns.Add("Y1")
                    dt.Columns.Add("Y2")
                    Dim imgName As String = String.Empty
                    Dim imgRdt As New ImageRedactions

                    While drR.Read
                        ' imgName is set only when a rectangle row is read, and the write below
                        ' runs only when rows were collected.
                        imgName = destPath & lRelPath & "\" & i.FileName
                        Dim r As DataRow = dt.NewRow
                        r("X1") = drR("X1")
                        r("X2") = drR("X2")
                        r("Y1") = drR("Y1")
                        r("Y2") = drR("Y2")
                        dt.Rows.Add(r)
                    End While

                    drR.Close()

                    If dt.Rows.Count > 0 Then imgRdt.WriteRedactions(imgName, dt)
                Next

                If dir2.GetFiles.Count = 0 Then dir2.Delete()
            End If
        Catch ex As Exception
            ConversionLogWriter.LogException(docID, GetDataField(dr, sImageDocumentNumField), ConversionSections.Images, "Exception occurred converting images", ex, EventType.Exception)
        End Try

    End Sub

    ''' <summary>
    ''' Reads every RODDOCS and RODSVQ redaction rectangle sorted by type, document and page. It
    ''' collects consecutive rows that share a document-page key and writes each group onto that
    ''' page's placed image file. The query runs twice: once into a table for the progress total and
    ''' once as a streaming reader.
    ''' </summary>
    Sub AddRedactions(ByVal conSrc As OleDb.OleDbConnection, ByVal conDest As SqlClient.SqlConnection)
        Dim cmdSrc As New OleDb.OleDbCommand
        Dim cmdDest As New SqlClient.SqlCommand
        cmdSrc.Connection = conSrc
        cmdDest.Connection = conDest
        Dim adpt As New OleDb.OleDbDataAdapter
        Dim dr As OleDb.OleDbDataReader
        Dim dt As New DataTable
        Dim totalCount As Integer
        Dim currentCount As Integer = 0
        Dim sql As String
        Dim res As New ImageRedactions
        mWarning = False
        Dim srcPath As String = frmMain.txtSrcImages.Text & String.Empty
        Dim srcApp As String = If(String.IsNullOrEmpty(srcPath) OrElse srcPath.EndsWith("\"), vbNullString, "\")
        If srcApp = "\" Then srcPath &= "\"
        sql = "SELECT OptionValue FROM Options WHERE OptionKey = 'resource_path'"
        cmdDest.CommandText = sql
        ' Image files are found under the resource_path option value plus "\Images\".
        Dim imagesPath As String = cmdDest.ExecuteScalar & "\Images\"
        sql = "SELECT  * FROM tblRedaction WHERE DocTypeID IN ('RODDOCS','RODSVQ') ORDER BY DocTypeID, IndexID, Page"
        cmdSrc.CommandText = sql
        adpt.SelectCommand = cmdSrc
        adpt.Fill(dt)
        totalCount = dt.Rows.Count
        currentCount = 0
        dr = cmdSrc.ExecuteReader
        Dim indID As String = String.Empty
        Dim docID As Integer = 0
        Dim origDocNumber As String
        Dim pageKey As String = String.Empty
        Dim lastPageKey As String = String.Empty
        Dim page As Integer
        Dim relPath As String
        Dim nImgDT As New DataTable
        nImgDT.Columns.Add("X1")
        nImgDT.Columns.Add("X2")
        nImgDT.Columns.Add("Y1")
        nImgDT.Columns.Add("Y2")
        Dim fileName As String = String.Empty
        Do While dr.Read
            currentCount += 1
            origDocNumber = dr(sImageDocumentNumField)
            docID = GetKeyId(conDest, origDocNumber)
            page = Val(dr("Page") & "")
            ' The key is document number plus page, so "A100" page 2 becomes "A100-2", and it
            ' marks group boundaries.
            pageKey = origDocNumber & "-" & page.ToString
            Try
                If docID > 0 Then
                    UpdateStatus("Adding redactions for doc " & origDocNumber, currentCount, totalCount, False)
                    ' When the key changes, the rectangles collected so far go to the previous
                    ' page's fileName before it is overwritten below. Rows A-1, A-1, A-2 write
                    ' nothing on the first two, then write both A-1 rectangles when A-2 arrives.
                    If Not (lastPageKey = pageKey OrElse String.IsNullOrEmpty(fileName)) Then res.WriteRedactions(fileName, nImgDT) : nImgDT.Clear()
                    relPath = String.Empty
                    sql = "SELECT TOP 1 RelativePath FROM Images WHERE DocID = " & docID & " ORDER BY ImageID"
                    cmdDest.CommandText = sql
                    relPath = cmdDest.ExecuteScalar & ""
                    fileName = String.Empty
                    sql = "SELECT FileName FROM Images WHERE DocID = " & docID & " AND PageNumber = " & page
                    cmdDest.CommandText = sql
                    fileName = cmdDest.ExecuteScalar & ""
                    ' The full path is the image root, then the document's first image folder,
                    ' then the file for this page. A missing row gives an empty name that still
                    ' ends in "\".
                    fileName = imagesPath & relPath & "\" & fileName
                    Dim nRow As DataRow = nImgDT.NewRow
                    nRow("X1") = dr("X1")
                    nRow("X2") = dr("X2")
                    nRow("Y1") = dr("Y1")
                    nRow("Y2") = dr("Y2")
                    nImgDT.Rows.Add(nRow)
                Else
                    ' A missing document is logged once per run of consecutive rows with the same
                    ' source number, not once per rectangle.
                    If Not indID = origDocNumber Then WriteConversionLog(0, origDocNumber, String.Empty, String.Empty, String.Empty, String.Empty, "No document found for redaction on " & origDocNumber, "Redactions", EventType.Exception.ToString)
                    indID = origDocNumber
                End If
                lastPageKey = pageKey
            Catch ex As Exception
                WriteConversionLog(docID, origDocNumber, String.Empty, String.Empty, ex.Message, String.Empty, "Exception occurred writing redactions", "Redactions", EventType.Exception.ToString)
            End Try

        Loop
        ' The last group has no following key change, so it is flushed here.
        If Not String.IsNullOrEmpty(fileName) Then res.WriteRedactions(fileName, nImgDT)
        dr.Close()
        cmdDest.Dispose()
        cmdSrc.Dispose()
    End Sub

    ''' <summary>
    ''' Selects source documents from RODDOCS, RODNIB and RODSVQ, optionally after a start document
    ''' or date, and passes each row to TIFFUtility.ProcessMultipageFilesInAdvance. The row count is
    ''' taken first for progress reporting.
    ''' </summary>
    Sub ProcessMultipageTiffsInAdvance(ByVal conSrc As OleDb.OleDbConnection, ByVal conDest As SqlClient.SqlConnection)
        Dim cmdSrc As New OleDb.OleDbCommand
        Dim cmdDest As New SqlClient.SqlCommand
        Dim dr As OleDb.OleDbDataReader
        Dim src As String = frmMain.txtSrcImages.Text
        Dim dest As String = frmMain.txtImageDest.Text
        Dim TiffUtil As New ZENRATORImaging.TIFFUtility
        Dim adpt As New OleDb.OleDbDataAdapter
        Dim dt As New DataTable

        cmdSrc.Connection = conSrc
        cmdDest.Connection = conDest
        Dim department As String = frmMain.cboDepartments.Text & String.Empty
        Dim deptID As Integer
        If Not String.IsNullOrEmpty(department) Then
            deptID = GetDepartmentID(conDest, department)
        Else
            ' Without a chosen department, department 1 is passed on.
            deptID = 1
        End If

        Dim where As String = String.Empty
        Dim startDoc As String = frmMain.txtStartDoc.Text
        Dim startDate As String = frmMain.txtDate.Text
        ' The date box is normalised to a midnight timestamp, so a date of 7 March 2005 becomes
        ' "2005-03-07 00:00:00". A text that DateValue cannot parse throws here.
        If Not String.IsNullOrEmpty(startDate) Then startDate = Format(DateValue(startDate), "yyyy-MM-dd") & " 00:00:00"
        ' A start document takes precedence, and the date filter applies only when no start
        ' document is given.
        If Not String.IsNullOrEmpty(startDoc) Then
            where = " AND DocNumber > ?"
            cmdSrc.Parameters.AddWithValue("@DocNumber", startDoc)
        ElseIf Not String.IsNullOrEmpty(startDate) Then
            where = " AND filedate > ?"
            cmdSrc.Parameters.AddWithValue("@filedate", startDate)
        End If
        Dim sql As String = "SELECT tblDocuments.*, ImageFolder FROM tblDocuments INNER JOIN tblDocType ON tblDocuments.DocTypeID = tblDocType.DocTypeID  WHERE tblDocuments.DocTypeID IN('RODDOCS','RODNIB','RODSVQ')" & where & " ORDER BY IndexID"
        cmdSrc.CommandText = sql
        adpt.SelectCommand = cmdSrc
        adpt.Fill(dt)
        Dim rowCount As Integer = dt.Rows.Count
        Dim count As Integer = 0
        dr = cmdSrc.ExecuteReader

        Do While dr.Read
            count += 1
            TiffUtil.ProcessMultipageFilesInAdvance(dr, conDest, src, dest, department, deptID, count, rowCount)
        Loop

        ' The pre-split flag is set only when bSplitFailed is false. That switches later
        ' ProcessImages calls to reading split pages from subfolders.
        If Not bSplitFailed Then
            My.Settings.SplitTiffsInAdvance = "Yes"
            frmMain.txtTiffsSplit.Text = My.Settings.SplitTiffsInAdvance
        End If
        dr.Close()
        cmdSrc.Dispose()
        cmdDest.Dispose()
    End Sub

    ''' <summary>
    ''' Reads the exported CSV through ODBC and splits each listed multi-page TIFF into per-page
    ''' files. The pages go into a subfolder named after the document number and are numbered after
    ''' the pages the destination document already has.
    ''' </summary>
    Sub SplitTiffsInAdvance(ByVal conSrc As Odbc.OdbcConnection, ByVal conDest As SqlClient.SqlConnection)

        Dim src As String = frmMain.txtSrcImages.Text
        If Not src.EndsWith("\") Then src &= "\"
        Dim cmdSrc As New Odbc.OdbcCommand
        Dim cmdDest As New SqlClient.SqlCommand
        Dim dr As Odbc.OdbcDataReader
        Dim TiffUtil As New ZENRATORImaging.TIFFUtility
        Dim adpt As New Odbc.OdbcDataAdapter
        Dim dt As New DataTable

        cmdSrc.Connection = conSrc
        cmdDest.Connection = conDest
        Dim department As String = frmMain.cboDepartments.Text & String.Empty
        Dim deptID As Integer
        If Not String.IsNullOrEmpty(department) Then
            deptID = GetDepartmentID(conDest, department)
        Else
            deptID = 1
        End If

        Dim where As String = String.Empty
        Dim startDoc As String = frmMain.txtStartDoc.Text
        If Not String.IsNullOrEmpty(startDoc) Then where = " WHERE DocNumber > ?" : cmdSrc.Parameters.AddWithValue("@DocNumber", startDoc)
        Dim sql As String = "SELECT publicid, instrumentnumber, bookreel, pageframe, pages, imagedirectory FROM [publicexport.csv]" & where

        cmdSrc.CommandText = sql
        adpt.SelectCommand = cmdSrc
        adpt.Fill(dt)
        Dim rowCount As Integer = dt.Rows.Count
        dr = cmdSrc.ExecuteReader

        Do While dr.Read

            Dim imageFileName As String = String.Empty
            Dim imageFile As String = String.Empty

            Dim docID As Integer = 0

            Dim startPage As Integer = 0

            Dim documentNumber As String = String.Empty

            Dim id As String = GetDataField(dr, "publicid")     'field name
            Dim instrnum As String = GetDataField(dr, "instrumentnumber")    'field name
            Dim bookreel As String = GetDataField(dr, "bookreel")     'field name
            Dim pageframe As String = GetDataField(dr, "pageframe")    'field name
            Dim pages As Integer = Val(GetDataField(dr, "pages") & "")         'field name

            Dim imagedirectory As String = GetDataField(dr, "imagedirectory")     'field name

            ' The document number joins instrument number and book before a dash and the page
            ' after it: "M", "12" and "34" give "M12-34".
            documentNumber = $"{instrnum}{bookreel}-{pageframe}"

            docID = GetDocID(conDest, documentNumber, deptID)
            ' For a document not found, numbering starts from GetDocPages of whatever GetDocID
            ' returned.
            startPage = GetDocPages(conDest, docID) + 1

            imageFileName = id & ".tif"
            ' The network share prefix of the exported directory is replaced by the source image
            ' root.
            imageFile = imagedirectory.Replace("\\192.168.1.5\", src)

            ' Everything from the last backslash on is dropped, so a trailing "\" is removed. A
            ' path with no backslash makes Substring throw, and this method has no handler.
            imageFile = imageFile.Substring(0, imageFile.LastIndexOf("\"))

            ' The target subfolder is created before the split writes into it.
            If Not Directory.Exists(imageFile & "\" & documentNumber) Then Directory.CreateDirectory(imageFile & "\" & documentNumber)

            UpdateStatus("Splitting multi-page image files for doc " & documentNumber, False)

            If File.Exists(imageFile & "\" & imageFileName) Then
                TiffUtil.SplitMultiPageTiff(imageFile & "\" & imageFileName, documentNumber, startPage, imageFile & "\" & documentNumber)

                ' The multipage original is deleted only when the box is checked, and only after
                ' the split wrote its first page (an image it cannot open is only logged).
                If frmMain.chkDeleteMultipage.Checked AndAlso File.Exists(imageFile & "\" & documentNumber & "\" & documentNumber & "-" & startPage.ToString.PadLeft(4, "0"c) & ".tif") Then
                    File.Delete(imageFile & "\" & imageFileName)
                End If
            End If

        Loop

        dr.Close()
        cmdSrc.Dispose()
        cmdDest.Dispose()
    End Sub

    ''' <summary>
    ''' Places one image file from src into dest under the same name and then stores its image row.
    ''' Move moves the file, CopySkip copies without overwriting, and any other mode copies with
    ''' overwrite. When the source file is missing, nothing is placed and no row is stored, although
    ''' dest is still created.
    ''' </summary>
    Sub SetAndMoveImages(ByVal img As ConversionStorage.Domain.Image, ByVal src As String, ByVal dest As String, ByVal con As SqlClient.SqlConnection, ByVal cpymv As GlobalMethods.CopyOrMoveImage)
        Dim origFileName As String = img.FileName
        Dim docID As Integer = img.DocID
        Dim pageNum As Integer = img.PageNumber
        Dim newFile As String = img.FileName

        If Not Directory.Exists(dest) Then Directory.CreateDirectory(dest)
        If Not src.EndsWith("\") Then src &= "\"
        If File.Exists(src & origFileName) Then
            If cpymv = CopyOrMoveImage.Move Then

                Try
                    ' If the move fails because the target already exists, the source file stays
                    ' where it is. The case is logged and the code goes on to the row check below.
                    File.Move(src & origFileName, dest & "\" & newFile)
                Catch ex As Exception
                    ' Any other failure leaves no file at the destination: it is logged with its
                    ' cause and no image row is stored.
                    If Not File.Exists(dest & "\" & newFile) Then
                        frmMain.WriteLogEntry(newFile & " image file not placed: " & ex.Message)
                        Exit Sub
                    End If
                    frmMain.WriteLogEntry(newFile & " image file already exists")
                End Try

            ElseIf cpymv = CopyOrMoveImage.CopySkip Then
                Try
                    ' With overwrite off, an existing target makes Copy throw. That is logged as
                    ' already existing and still reaches the row check.
                    File.Copy(src & origFileName, dest & "\" & newFile, False)
                Catch ex As Exception
                    If Not File.Exists(dest & "\" & newFile) Then
                        frmMain.WriteLogEntry(newFile & " image file not placed: " & ex.Message)
                        Exit Sub
                    End If
                    frmMain.WriteLogEntry(newFile & " image file already exists")
                End Try
            Else
                ' In overwrite mode a failed overwrite is only logged, and the row check still
                ' runs.
                If File.Exists(dest & "\" & newFile) Then
                    Try
                        File.Copy(src & origFileName, dest & "\" & newFile, True)
                    Catch ex As Exception
                        frmMain.WriteLogEntry("Overwriting file " & newFile)
                    End Try
                Else
                    File.Copy(src & origFileName, dest & "\" & newFile, True)
                End If
            End If
            ' The image row is stored and the page count recalculated only when no row exists for
            ' this DocID and page, so reruns add no duplicate pages. This step runs even when the
            ' move or copy above was caught because the target already existed.
            If Not ImageExists(con, docID, pageNum) Then
                ConversionStorage.DataController.Images.StoreImage(img)
                ' The page count is recalculated from the stored rows after the new row is added.
                UpdateDocPages(con, docID, GetDocPages(con, docID))
            End If
        End If
    End Sub


End Module
