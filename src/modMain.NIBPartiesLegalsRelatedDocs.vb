' Converts records from source databases into destination SQL Server tables through the domain
' stores: NIB unplatted index rows become documents with an instrument, a legal and split TIFF
' pages, then parties, legals and related-document links are attached, and marriage licenses
' follow the same pattern over ODBC. Each Convert method runs a source query, counts its rows for
' progress, and hands each row of a fresh reader to a Process method that builds a domain object,
' validates it and stores it. The Process methods turn source instrument numbers into destination
' document ids with GetKeyId. They share module fields (the field-name settings, legals,
' relatedDocs, defaultRecordDate) and read options from frmMain controls. Failures are logged per
' row so one bad row does not stop a whole pass.
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports ConversionStorage.Domain
Imports ConversionStorage.DataController
Imports DocuPro.LegalUtil
Imports System.Data.Odbc
Imports WelvoVio.ZENRATORImaging
Imports ConversionReview.Domain

Partial Module modMain
#Region "Constants"
#End Region

#Region "Conversion Methodsd"


#Region "NIB Conversion Methods"


    ''' <summary>
    ''' Handles one source index row (dr): it fetches that index's NIB image rows from the image
    ''' connection and, for each one, creates a numbered document, its instrument link, an event
    ''' log, one legal and the page images. Department and instrument ids are looked up once per
    ''' call; the document number is recounted per image row.
    ''' </summary>
    Public Sub ProcessNIBUnplatDocs(dr As System.Data.OleDb.OleDbDataReader, conDest As SqlConnection, conSrcImg As OleDbConnection, currentCount As Integer, totalCount As Integer, logs As List(Of ConversionLog))

        Dim cmdSrcDocuments As New OleDbCommand
        Dim cmdDestination As New SqlCommand
        cmdDestination.Connection = conDest
        cmdSrcDocuments.Connection = conSrcImg
        Dim deptID As Integer
        Dim docCount As Integer = 0
        deptID = GlobalMethods.GetDepartmentID(conDest, "NIB")
        Dim instrumentID As Integer = GlobalMethods.GetInstID(conDest, "NIB")
        Dim qry As String
        Dim newDocName As String = String.Empty
        Dim description As String
        Dim legalSec As String
        Dim numPages As Integer
        Dim recordDate As Date
        Dim docImage As ConversionStorage.Domain.Image
        Dim fileName As String
        Dim legalTwp As String
        Dim legalRge As String
        Dim sSrcFolder As String
        Dim legal As ConversionStorage.Domain.Legal
        Dim newDoc As Document
        Dim newDocInst As DocumentInstrument
        Dim resourcePath As String
        Dim dirInfo As IO.DirectoryInfo
        Dim copyOrMove As GlobalMethods.CopyOrMoveImage
        Dim tiff As TIFFUtility
        ' The radio buttons pick how SetAndMoveImages handles each page: Move when radMove is
        ' checked, CopySkip when radCopySkip is, and CopyOverwrite in every other case.
        If frmMain.radMove.Checked Then
            copyOrMove = GlobalMethods.CopyOrMoveImage.Move
        ElseIf frmMain.radCopySkip.Checked Then
            copyOrMove = GlobalMethods.CopyOrMoveImage.CopySkip
        Else
            copyOrMove = GlobalMethods.CopyOrMoveImage.CopyOverwrite
        End If
        ' An exception is logged; one in an image row ends only that row.
        Try
            Dim unplatIndex As String = dr("UnplatIndex").ToString() & ""

            ' Image rows are keyed by the unplat index with a "U-" prefix, so an UnplatIndex of 17
            ' matches IndexID "U-17".
            Dim indexID As String = "U-" & unplatIndex

            Dim drImages As OleDbDataReader
            Dim newDocID As Integer
            ' Sec, Twp and Rge are read once from the index row and are shared by the legal of
            ' every document that row produces.
            legalSec = dr(legalSecField) & ""
            legalTwp = dr(legalTwpField) & ""
            legalRge = dr(legalRgeField) & ""

            ' Township and range are cut to their first 7 characters, so "123456789" is stored as
            ' "1234567".
            If legalTwp.Length > 7 Then
                legalTwp = legalTwp.Substring(0, 7)
            End If
            If legalRge.Length > 7 Then
                legalRge = legalRge.Substring(0, 7)
            End If
            ' A non-empty section of at most two characters is left-padded with zeros, so "5"
            ' becomes "05"; longer values and empty ones are left unchanged.
            If Not String.IsNullOrEmpty(legalSec) Then
                If legalSec.Length <= 2 Then
                    legalSec = legalSec.PadLeft(2, "0"c)
                End If
            End If

            ' Only RODNIB rows of this index are converted, in Sequence order, so the NIB numbers
            ' follow that order.
            qry = "SELECT * FROM tblDocuments WHERE DocTypeID = 'RODNIB' AND IndexID = ? ORDER BY Sequence"


            cmdSrcDocuments.CommandText = qry
            ' OleDb binds "?" placeholders by position, so this single parameter fills the only
            ' placeholder and its name is ignored.
            cmdSrcDocuments.Parameters.AddWithValue("@IndexID", indexID)


            drImages = cmdSrcDocuments.ExecuteReader


            Do While drImages.Read
                Try
                    newDocID = 0
                    ' The next NIB number is one more than the count of NIB documents already stored.
                    ' It is recomputed for every row, after the previous insert, so 41 existing
                    ' documents give docCount 42 and the name "NIB0000042".
                    qry = "SELECT COUNT(*) FROM Documents WHERE DocNumber LIKE 'NIB%'"

                    cmdDestination.CommandText = qry
                    docCount = Val(cmdDestination.ExecuteScalar & "") + 1
                    newDocName = docCount.ToString()
                    ' The count is zero-padded to seven digits after the prefix, giving a
                    ' ten-character number.
                    newDocName = "NIB" & newDocName.PadLeft(7, "0"c)
                    description = drImages("Description") & ""

                    'Insert Document Record
                    GlobalMethods.UpdateStatus("Converting NIB Unplat Doc " & newDocName, False)

                    newDoc = New Document
                    newDoc.DocNum = newDocName
                    ' The record date comes from defaultRecordDate, not from the image row's
                    ' AcquireDate, which is used only to find the source folder.
                    newDoc.RecDateTime = defaultRecordDate
                    newDoc.DeptID = deptID
                    newDoc.DateCreated = Now()
                    newDoc.CreatorID = 1
                    newDoc.DateModified = Now()

                    ' The instrument, legal and images are written only when the insert reports an
                    ' affected row; if it does not, the image row produces nothing and nothing is
                    ' logged.
                    If InsertDocRecord(conDest, newDoc) > 0 Then
                        ' The id is fetched right after the insert so the children below are tied
                        ' to the document just created.
                        newDocID = GlobalMethods.GetNewRecordID(conDest, "Documents")
                        'Insert Document Instrument Record

                        newDocInst = New DocumentInstrument
                        newDocInst.DocumentId = newDocID
                        newDocInst.InstrumentId = instrumentID
                        newDocInst.Book = String.Empty
                        newDocInst.Page = String.Empty
                        newDocInst.IsPrimary = True

                        DocumentInstruments.StoreDocumentInstrument(newDocInst)

                        GlobalMethods.InsertEventLogs(conDest, newDocID, newDocName, 1, 0)
                        'Insert Legal Record
                        legal = New ConversionStorage.Domain.Legal
                        legal.DocID = newDocID
                        legal.Sec = legalSec
                        legal.Twp = legalTwp
                        legal.Rge = legalRge
                        ' Each NIB document has exactly one legal, so its sort is fixed at 1; the
                        ' image row's Description becomes the legal's notes.
                        legal.LegalSort = 1
                        legal.Notes = description
                        legals.StoreLegal(legal)
                        'Insert Images

                        tiff = New ZENRATORImaging.TIFFUtility


                        'Reset path
                        sSrcFolder = frmMain.txtSrcImages.Text
                        ' sSrcFolder is rebuilt from the text box on every row because the date
                        ' folder is appended to it below.
                        If Not sSrcFolder.EndsWith("\") Then
                            sSrcFolder &= "\"
                        End If

                        fileName = drImages(sImageFileField) & ""
                        recordDate = drImages("AcquireDate")
                        numPages = Val(drImages(sImagePageNumberField) & "")

                        ' In this .NET date pattern each doubled backslash is a literal path
                        ' separator and single M and d give no leading zeros, so month 3 and day 7
                        ' add subfolders "\3\7" under the year folder.
                        sSrcFolder &= Format(recordDate, "yyyy\\M\\d")


                        ' The multipage TIFF is split into a subfolder named after the new
                        ' document number, with page files prefixed by that number starting at
                        ' page 1; the page loop below expects those names.
                        tiff.SplitMultiPageTiff(sSrcFolder & "\" & fileName, newDocName, 1, sSrcFolder & "\" & newDocName)

                        ' The multipage source is deleted only when the checkbox is set, and only
                        ' after the split has finished without throwing.
                        If frmMain.chkDeleteMultipage.Checked Then
                            IO.File.Delete(sSrcFolder & "\" & fileName)
                        End If

                        qry = "SELECT OptionValue FROM Options WHERE OptionKey = 'resource_path'"

                        cmdDestination.CommandText = qry


                        ' The resource_path option value plus "\Images\" is the destination root;
                        ' the page's RelativePath is appended to it for each move.
                        resourcePath = cmdDestination.ExecuteScalar & "\Images\"
                        dirInfo = New IO.DirectoryInfo(sSrcFolder & "\" & newDocName)

                        'Move/Copy the images

                        For i = 1 To numPages
                            docImage = New ConversionStorage.Domain.Image
                            ' Page file names carry a four-digit page number, so page 3 of
                            ' NIB0000042 is "NIB0000042-0003.tif".
                            docImage.FileName = newDocName & "-" & i.ToString.PadLeft(4, "0"c) & ".tif"
                            docImage.PageNumber = i
                            docImage.DocID = newDocID
                            ' Every NIB page goes under the same fixed relative folder, whatever
                            ' the document's date.
                            docImage.RelativePath = "NIB\1800\1\1"

                            SetAndMoveImages(docImage, sSrcFolder & "\" & newDocName, resourcePath & docImage.RelativePath, conDest, copyOrMove)
                            ' Once SetAndMoveImages has taken every file out of the split folder,
                            ' the folder itself is removed.
                            If dirInfo.GetFiles.Count = 0 Then
                                dirInfo.Delete()
                            End If
                        Next
                    End If
                Catch ex As Exception
                    ' A failing image row is logged, and the index's next image rows are still converted.
                    ConversionLogWriter.LogException(newDocID, newDocName, GlobalMethods.ConversionSections.Documents, "Exception occurred converting NIB unplat document", ex, GlobalMethods.EventType.Exception)
                End Try
            Loop
            ' The image reader is closed only on the normal path; an exception from the outer
            ' block skips the close and goes straight to the logger.
            drImages.Close()

        Catch ex As Exception
            ' Reaching here means the index row itself failed (reading its fields, the query or
            ' the reader), so no document id or number is logged.
            ConversionLogWriter.LogException(0, String.Empty, GlobalMethods.ConversionSections.Documents, "Exception occurred converting NIB unplat index", ex, GlobalMethods.EventType.Exception)
        End Try

    End Sub


#End Region


#Region "Party Conversion Methods"


    ''' <summary>
    ''' Converts the party table in three passes over conSrc: grantors (GTOR, DTOR) with type 1,
    ''' grantees (GTEE, SP) with type 2, then 'O' rows, which are appended to the document's notes
    ''' instead of becoming parties.
    ''' </summary>
    Public Sub ConvertParties(conSrc As OleDbConnection, conDest As SqlConnection)
        Dim cmdSrc As New OleDbCommand
        Dim cmdDestin As New SqlCommand
        Dim qry As String
        Dim rowCnt As Integer
        Dim adapter As New OleDbDataAdapter
        Dim rsParsedName As OleDbDataReader
        Dim ds As New DataTable
        Dim logs As New List(Of ConversionLog)

        cmdSrc.Connection = conSrc
        cmdDestin.Connection = conDest

        'Process Grantors
        qry = "SELECT * FROM tblParty Where TCode IN('GTOR', 'DTOR') ORDER BY InstrID, Sequence"

        cmdSrc.CommandText = qry
        adapter.SelectCommand = cmdSrc
        ' Each pass fills a DataTable only to get the row count for the progress display, then
        ' runs the same command again as a reader. conSrc must already be open: Fill leaves the
        ' connection as it found it, and ExecuteReader needs an open one.
        adapter.Fill(ds)
        Dim itemCount As Integer = ds.Rows.Count
        rowCnt = 0
        rsParsedName = cmdSrc.ExecuteReader

        Do While rsParsedName.Read
            rowCnt += 1
            ' One log list is shared across all rows; ProcessParties stores and clears it after
            ' each row.
            ProcessParties(rsParsedName, conDest, PartiesValidator.PartyType.Grantor, rowCnt, itemCount, 1, logs)
        Loop
        rsParsedName.Close()

        'Process Grantees
        ds = New DataTable
        ' A new DataTable is made for each pass so its row count is not added to the previous
        ' pass's rows.
        qry = "SELECT * FROM tblParty WHERE TCode IN('GTEE', 'SP') ORDER BY InstrID, Sequence"

        cmdSrc.CommandText = qry
        adapter.SelectCommand = cmdSrc
        adapter.Fill(ds)
        itemCount = ds.Rows.Count
        rowCnt = 0
        rsParsedName = cmdSrc.ExecuteReader

        Do While rsParsedName.Read
            rowCnt += 1
            ProcessParties(rsParsedName, conDest, PartiesValidator.PartyType.Grantee, rowCnt, itemCount, 2, logs)
        Loop
        rsParsedName.Close()

        'Process Notes
        ds = New DataTable

        ' 'O' rows carry note text in Name; they go through no validator and produce no party
        ' record.
        qry = "SELECT * FROM tblParty WHERE TCode = 'O' ORDER BY InstrID, Sequence"

        cmdSrc.CommandText = qry
        adapter.SelectCommand = cmdSrc
        adapter.Fill(ds)
        itemCount = ds.Rows.Count
        rowCnt = 0
        rsParsedName = cmdSrc.ExecuteReader

        Dim docId As Integer
        Dim docNumber As String
        Dim partyName As String
        Dim docNotes As String

        Do While rsParsedName.Read
            rowCnt += 1
            docNumber = rsParsedName("InstrID")
            docId = GlobalMethods.GetKeyId(conDest, docNumber)
            docNotes = GlobalMethods.GetDocNotes(conDest, docId)
            partyName = rsParsedName("Name")
            ' The name is appended on a new line to existing notes, so notes "A" plus name "B"
            ' become "A" and "B" on two lines; with no notes the name alone is stored.
            If Not String.IsNullOrEmpty(docNotes) Then
                docNotes = docNotes & Environment.NewLine & partyName
            Else
                docNotes &= partyName
            End If
            ' The notes are reread from the destination for each row, so several 'O' rows for one
            ' instrument all build up in order.
            GlobalMethods.UpdateDocNotes(conDest, docId, docNotes)
        Loop

        rsParsedName.Close()

        cmdSrc.Dispose()
        cmdDestin.Dispose()
    End Sub

    ''' <summary>
    ''' Builds one party from a party-table row: the instrument number is resolved to a destination
    ''' document id, and the name, next sort order, party type and doc id go through
    ''' PartiesValidator. A non-null result is stored. Validation messages and exceptions collect in
    ''' logs, which is flushed at the end of every call.
    ''' </summary>
    Public Sub ProcessParties(dr As System.Data.OleDb.OleDbDataReader, conDest As SqlConnection, typ As PartiesValidator.PartyType, currentCount As Integer, totalCount As Integer, type As Integer, logs As List(Of ConversionLog))
        Dim pv As New PartiesValidator
        Dim recId As Integer
        Dim instrNum As String
        Dim sortOrder As Integer
        Dim party As Party
        Dim additionalNames As String
        Dim origNames As String
        Dim exceptionLog As ConversionLog
        Dim conversionLog As New ConversionLog()
        conversionLog.ConversionSection = GlobalMethods.ConversionSections.Parties.ToString()
        Try
            instrNum = String.Empty
            If Not String.IsNullOrEmpty("InstrID") Then
                instrNum = Trim(dr("InstrID"))
                recId = GlobalMethods.GetKeyId(conDest, instrNum)
                conversionLog.DocNumber = instrNum
            End If
            additionalNames = String.Empty
            origNames = String.Empty
            ' The validator may add entries to logs using conversionLog as a template, which
            ' already carries the section and document number.
            pv.setPartyName(GlobalMethods.GetDataField(dr, "Name"), True, logs, conversionLog)
            ' The sort is one more than the value GetPartySort returns for this document and party
            ' type, read after earlier rows were stored; with rows ordered by InstrID then
            ' Sequence, parties of one type keep their source order.
            sortOrder = GlobalMethods.GetPartySort(conDest, recId, typ) + 1
            pv.setSortOrder(sortOrder)
            pv.setPartyType(typ)
            pv.setDocID(recId)
            party = pv.Validate()
            GlobalMethods.UpdateStatus("Converting " & typ.ToString() & " parties for doc " & instrNum, currentCount, totalCount, False)
            ' Validate can return Nothing; no party is stored then, and any reason is left in logs
            ' by the validator.
            If Not party Is Nothing Then
                Parties.StoreParty(party)

            End If
        Catch ex As Exception
            ' Exceptions are recorded as a log entry in the shared list, not written directly, so
            ' they are stored by the flush below with any validation entries.
            exceptionLog = New ConversionLog
            exceptionLog.DocID = recId
            exceptionLog.DocNumber = conversionLog.DocNumber
            exceptionLog.OriginalValue = String.Empty
            exceptionLog.NewValue = String.Empty
            exceptionLog.Exception = ex.Message
            exceptionLog.InnerException = String.Empty
            exceptionLog.Comment = "Exception occurred writing party record"
            exceptionLog.ConversionSection = GlobalMethods.ConversionSections.Parties.ToString()
            exceptionLog.Type = GlobalMethods.EventType.Exception.ToString()
            logs.Add(exceptionLog)
        End Try

        ' Flushing after every row keeps the shared list from growing across the whole pass.
        If logs.Any Then
            ConversionLogProvider.StoreConversionLogs(logs)
            logs.Clear()
        End If
    End Sub

#End Region


#Region "Legal Conversion Methods"


    ''' <summary>
    ''' Converts platted and unplatted legals in one pass. The union gives both tables the same
    ''' columns, blanking the ones a type lacks, and tags rows 'U' or 'P'. Ordering by InstrID,
    ''' TypeCode, Sequence and TimeStamp puts each document's unplatted legals before its platted
    ''' ones.
    ''' </summary>
    Public Sub ConvertLegals(conSrc As System.Data.OleDb.OleDbConnection, conDest As System.Data.SqlClient.SqlConnection)
        Dim cmdSrc As New OleDbCommand
        Dim cmdDestin As New SqlCommand
        Dim qry As String
        Dim rowCnt As Integer
        Dim adapter As New OleDbDataAdapter
        Dim rs As OleDbDataReader
        Dim ds As New DataTable
        Dim itemCount As Integer = 0

        rowCnt = 0
        cmdSrc.Connection = conSrc
        cmdDestin.Connection = conDest
        'This query combines the unplatted and the platted legals into one result set

        qry = "SELECT [InstrID], [QCode] AS Code, [Section], [Township], [Range], '' AS [Block], '' AS [LotFrom], '' AS LotTo, [Quarter], [NorthE], [NorthW], [SouthE], [SouthW], [GovLot], [Parcel], [Note], [Consider], [Sequence], [TimeStamp], 'U' " &
              "AS [TypeCode] FROM tblPropUnPlat UNION ALL SELECT [InstrID], [PlatCode] AS Code, '' AS [Section], '' AS [Township], '' AS [Range], [Block], [LotUnit1] AS [LotFrom], [LotUnit2] AS [LotTo], '' AS [Quarter], '' AS [NorthE], '' AS [NorthW], '' AS [SouthE], '' AS [SouthW], '' AS [GovLot], [Parcel], [Note], " &
              "[Consider], [Sequence], [TimeStamp], 'P' AS [TypeCode] FROM tblPropPlat ORDER BY [InstrID], [TypeCode], [Sequence], [TimeStamp]"

        cmdSrc.CommandText = qry
        adapter.SelectCommand = cmdSrc
        adapter.Fill(ds)
        itemCount = ds.Rows.Count

        ' As in ConvertParties, the Fill is only for the row count, and conSrc must already be
        ' open for the reader.
        rs = cmdSrc.ExecuteReader

        Do While rs.Read
            rowCnt += 1
            ProcessLegalRecords(rs, conDest, rowCnt, itemCount)
        Loop
        rs.Close()

        cmdSrc.Dispose()
        cmdDestin.Dispose()

    End Sub

    ''' <summary>
    ''' Turns one legal row into one or more legal records: a lot range is expanded into a legal per
    ''' lot, each sharing the row's subdivision, block, township, range, section, quarter text,
    ''' custom fields and notes. Logs are kept per call and flushed after all lots. An exception
    ''' ends the remaining lots of this row only.
    ''' </summary>
    Public Sub ProcessLegalRecords(dr As System.Data.OleDb.OleDbDataReader, conDest As System.Data.SqlClient.SqlConnection, currentCount As Integer, totalCount As Integer)
        Dim newDocId As Integer = 0
        Dim instrNum As String = String.Empty
        Dim lotFrom As String
        Dim lotTo As String
        Dim lotsList As List(Of String)
        Dim legalValidator As LegalsValidator
        Dim legalSort As Integer
        Dim legalsList As List(Of ConversionStorage.Domain.Legal)
        Dim logger As ConversionLogWriter
        Dim logs As List(Of ConversionLog)
        Dim conversionLog As ConversionLog
        conversionLog = New ConversionLog()
        conversionLog.ConversionSection = GlobalMethods.ConversionSections.Legals.ToString()
        logs = New List(Of ConversionLog)()
        logger = New ConversionLogWriter(GlobalMethods.ConversionSections.Documents)
        legalsList = New List(Of ConversionStorage.Domain.Legal)
        Dim lotUtil As New Util
        Dim lot As String
        Dim parcel As String
        Try
            lotFrom = String.Empty
            lotTo = String.Empty
            ' Dashes are removed before the range is expanded, so " 1-A " is passed on as "1A".
            If Not IsDBNull(dr("LotFrom")) Then
                lotFrom = Trim(dr("LotFrom"))
                lotFrom = lotFrom.Replace("-", "")
            End If
            ' A missing LotTo makes the range a single lot, equal to LotFrom.
            If Not IsDBNull(dr("LotTo")) Then
                lotTo = Trim(dr("LotTo"))
                lotTo = lotTo.Replace("-", "")
            Else
                lotTo = lotFrom
            End If

            lotsList = lotUtil.GetLotRange(lotFrom, lotTo)
            ' A lot range gives one legal per lot; a row without one gives one legal with its raw lot.
            If lotsList.Count = 0 Then lotsList.Add(Nothing)
            For Each rangeLot As String In lotsList

                legalValidator = New LegalsValidator
                instrNum = GlobalMethods.GetDataField(dr, "InstrID")
                ' The document id is looked up with the "Recording" argument, and again for each
                ' lot even though the instrument number does not change within a row.
                newDocId = GlobalMethods.GetKeyId(conDest, instrNum, "Recording")
                legalValidator.setDocID(newDocId)
                conversionLog.DocID = newDocId
                conversionLog.DocNumber = instrNum
                lot = ""

                ' Without a lot range, the stored lot is the raw LotFrom value with its dashes kept.
                If Not IsDBNull(dr("LotFrom")) Then
                    lot = GlobalMethods.GetDataField(dr, "LotFrom")
                End If
                ' A lot from the expanded range replaces the raw value, so each legal in a range
                ' gets its own lot.
                If rangeLot IsNot Nothing Then lot = rangeLot

                legalValidator.setSubdivisionID(GlobalMethods.GetSubIDByCode(conDest, GlobalMethods.GetDataField(dr, legalSubdivisionField)))
                legalValidator.setBlock(GlobalMethods.GetDataField(dr, legalBlockField), True, logs, conversionLog)
                legalValidator.setLot(lot, True, logs, conversionLog)
                legalValidator.setTwp(GlobalMethods.GetDataField(dr, legalTwpField), True, logs, conversionLog)
                legalValidator.setRge(GlobalMethods.GetDataField(dr, legalRgeField), True, logs, conversionLog)
                legalValidator.setSec(GlobalMethods.GetDataField(dr, legalSecField), True, logs, conversionLog)
                Dim qrt As String = String.Empty
                Dim nw As String
                Dim ne As String
                Dim sw As String
                Dim se As String
                Dim legalstr As String
                ' The quarter legal string and its compare key are set only when Quarter is not
                ' null; platted rows have '' there from the union, so they still take this branch
                ' with an empty quarter.
                If Not IsDBNull(dr("Quarter")) Then
                    nw = String.Empty
                    ne = String.Empty
                    sw = String.Empty
                    se = String.Empty
                    legalstr = String.Empty

                    qrt = Trim(dr("Quarter"))
                    If Not String.IsNullOrEmpty(qrt) Then
                        ' For other quarter codes the corner flags are gathered and "4" is
                        ' appended, so code "S2" becomes "S24"; "MW" and codes with a Q are used
                        ' as they stand with no flags.
                        If Not qrt = "MW" AndAlso Not qrt.Contains("Q") Then
                            'This condition qrt = "MW" appears in some of the data (Must be a way for the conversion to figure this out
                            If dr("NorthE") = True Then ne = "NE4"
                            If dr("NorthW") = True Then nw = "NW4"
                            If dr("SouthE") = True Then se = "SE4"
                            If dr("SouthW") = True Then sw = "SW4"
                            qrt = qrt & "4"
                        End If
                        ' With no corner flags the legal is the quarter code alone; otherwise each
                        ' set corner is prefixed to it. NorthE and SouthW set with "S2" give
                        ' "NE4S24, SW4S24", always in NE, NW, SE, SW order, with the last ", "
                        ' trimmed.
                        If ne + nw + se + sw = "" Then
                            legalstr = qrt
                        Else
                            If Not ne = "" Then legalstr = legalstr & ne & qrt & ", "
                            If Not nw = "" Then legalstr = legalstr & nw & qrt & ", "
                            If Not se = "" Then legalstr = legalstr & se & qrt & ", "
                            If Not sw = "" Then legalstr = legalstr & sw & qrt & ", "
                            If legalstr.EndsWith(", ") Then
                                legalstr = legalstr.Substring(0, legalstr.Length - 2)
                            End If
                        End If
                    End If

                    Dim patternProvider As New PatternProvider(ResolutionModes.Default)

                    'Generating the unique key for the legal
                    Dim key As Long = patternProvider.GetPattern(legalstr).ToInt64()
                    ' The key is built from the same string that is stored as the legal, so both
                    ' are set together, including when that string is empty.
                    legalValidator.setLegal(legalstr, True, logs, conversionLog)
                    legalValidator.setLegalCompare(key)
                End If
                legalValidator.setCustom1(GlobalMethods.GetDataField(dr, legal1Field), True, logs, conversionLog)
                ' Custom2 and Custom3 are read with an empty field name rather than a column from
                ' the row.
                legalValidator.setCustom2(GlobalMethods.GetDataField(dr, ""), True, logs, conversionLog)
                legalValidator.setCustom3(GlobalMethods.GetDataField(dr, ""), True, logs, conversionLog)
                legalValidator.setNotes(GlobalMethods.GetDataField(dr, legalNotesField))

                parcel = String.Empty
                If Not IsDBNull(dr("Parcel")) Then
                    parcel = Trim(dr("Parcel"))
                    If Not String.IsNullOrEmpty(parcel) Then
                        ' A non-blank parcel is passed to setNotes as "PARCEL: " plus the trimmed
                        ' value, after the notes field was set, so " 12 " becomes "PARCEL: 12".
                        parcel = "PARCEL: " & parcel
                        legalValidator.setNotes(parcel)
                    End If
                End If

                ' The sort is one more than the value getLegalSort returns for the document, read
                ' after the previous lot was stored, so lots of one range are queried afresh each
                ' time.
                legalSort = GlobalMethods.getLegalSort(conDest, newDocId) + 1
                legalValidator.setLegalSort(legalSort)

                GlobalMethods.UpdateStatus("Converting legals for doc " & instrNum, currentCount, totalCount, False)
                Dim legalRecord = legalValidator.Validate()
                If Not IsNothing(legalRecord) Then
                    legals.StoreLegal(legalRecord)
                End If
            Next
            ' Logs are flushed only after the loop; an exception skips the flush, so its logs are
            ' not stored.
            If logs.Any Then
                ConversionLogProvider.StoreConversionLogs(logs)
                logs.Clear()
            End If
        Catch ex As Exception
            ConversionLogWriter.LogException(newDocId, instrNum, GlobalMethods.ConversionSections.Legals, "Exception occurred while writing legal record", ex, GlobalMethods.EventType.Exception)
        End Try
    End Sub


#End Region


#Region "ReleatedDocs Conversion Methods"


    ''' <summary>
    ''' Converts the referral table: each row is handed to ProcessRelatedDocs with no log list, and
    ''' that method stores or logs the link itself.
    ''' </summary>
    Public Sub ConvertRelatedDocs(conSrc As OleDbConnection, conDest As SqlConnection)
        Dim cmdSrc As New OleDbCommand
        Dim cmdDestin As New SqlCommand
        Dim rowCnt As Integer
        Dim adapter As New OleDbDataAdapter
        Dim rsDR As OleDbDataReader
        Dim ds As New DataTable
        rowCnt = 0
        Dim qry As String
        Dim itemCount As Integer = 0


        cmdSrc.Connection = conSrc
        cmdDestin.Connection = conDest
        qry = "SELECT * FROM tblReferral"

        cmdSrc.CommandText = qry
        adapter.SelectCommand = cmdSrc
        adapter.Fill(ds)
        itemCount = ds.Rows.Count
        rsDR = cmdSrc.ExecuteReader

        Do While rsDR.Read
            rowCnt += 1
            ProcessRelatedDocs(rsDR, conDest, rowCnt, itemCount, Nothing)

        Loop
        rsDR.Close()

        cmdDestin.Dispose()
        cmdSrc.Dispose()
    End Sub

    ''' <summary>
    ''' Stores a link between two documents, taking the source document from relatedDocField and the
    ''' related number from relatedDocIdField, the reverse of ProcessRelatedDocs.
    ''' </summary>
    Public Sub ProcessRelatedToDocs(dr As OleDbDataReader, con As System.Data.SqlClient.SqlConnection, cntr As Integer, ttl As Integer, logs As List(Of ConversionStorage.Domain.ConversionLog))
        Dim instrNum As String
        Dim newDocId As Integer = 0
        Dim relDocId As Integer = 0
        Dim relatedDocValidator As RelatedDocsValidator
        Dim relatedDoc As ConversionStorage.Domain.RelatedDocument
        relatedDocValidator = New RelatedDocsValidator
        Try
            ' The source document's destination id comes from this field; the other field provides
            ' the number the link points to.
            instrNum = GlobalMethods.GetDataField(dr, relatedDocField)
            newDocId = GlobalMethods.GetKeyId(con, instrNum)
            'Setting the new Doc Id into the related documents validator
            relatedDocValidator.setDocID(newDocId)
            'Looking for the related doc number in the destination database
            relatedDocValidator.setRelatedDocNumber(GlobalMethods.GetDataField(dr, relatedDocIdField))
            relatedDoc = relatedDocValidator.Validate
            ' A link from no converted document or to no number is not stored; it is logged.
            If relatedDoc Is Nothing Then
                GlobalMethods.WriteConversionLog(newDocId, instrNum, GlobalMethods.GetDataField(dr, relatedDocIdField), String.Empty, String.Empty, String.Empty, "Related document link not stored", GlobalMethods.ConversionSections.RelatedDocs.ToString(), GlobalMethods.EventType.Validation.ToString())
                Return
            End If
            ' The target is resolved by its document number; when found, the link keeps the id and
            ' drops the number, and when not found, it keeps the number alone.
            relDocId = GlobalMethods.GetKeyId(con, relatedDoc.RelatedDocNumber)
            If relDocId > 0 Then
                relatedDoc.RelatedDocID = relDocId
                relatedDoc.RelatedDocNumber = String.Empty
            End If
            GlobalMethods.UpdateStatus("Converting related documents for " & instrNum, cntr, ttl, False)
            relatedDocs.StoreRelatedDoc(relatedDoc)
        Catch ex As Exception
            ConversionLogWriter.LogException(newDocId, instrNum, GlobalMethods.ConversionSections.RelatedDocs, "Exception occurred writing related document", ex, GlobalMethods.EventType.Exception)
        End Try
    End Sub

    ''' <summary>
    ''' Stores a link between two documents, taking the source document from relatedDocIdField and
    ''' the related number from relatedDocField. Validate decides whether the pair is usable; when
    ''' it returns Nothing the pair is logged and skipped. Otherwise the target number is resolved
    ''' to an id when that document exists in the destination.
    ''' </summary>
    Public Sub ProcessRelatedDocs(dr As OleDbDataReader, con As System.Data.SqlClient.SqlConnection, cntr As Integer, ttl As Integer, logs As List(Of ConversionStorage.Domain.ConversionLog))
        Dim instrNum As String
        Dim newDocId As Integer = 0
        Dim relDocId As Integer = 0
        Dim relatedDocValidator As RelatedDocsValidator
        Dim relatedDoc As ConversionStorage.Domain.RelatedDocument
        relatedDocValidator = New RelatedDocsValidator
        Try
            ' The source document is resolved from relatedDocIdField here, and the target number
            ' comes from relatedDocField.
            instrNum = GlobalMethods.GetDataField(dr, relatedDocIdField)
            newDocId = GlobalMethods.GetKeyId(con, instrNum)
            'Setting the new Doc Id into the related documents validator
            relatedDocValidator.setDocID(newDocId)
            'Looking for the related doc number in the destination database
            relatedDocValidator.setRelatedDocNumber(GlobalMethods.GetDataField(dr, relatedDocField))
            relatedDoc = relatedDocValidator.Validate
            ' A link from no converted document or to no number is not stored; it is logged.
            If relatedDoc Is Nothing Then
                GlobalMethods.WriteConversionLog(newDocId, instrNum, GlobalMethods.GetDataField(dr, relatedDocField), String.Empty, String.Empty, String.Empty, "Related document link not stored", GlobalMethods.ConversionSections.RelatedDocs.ToString(), GlobalMethods.EventType.Validation.ToString())
                Return
            End If
            ' With a positive id the link points to the converted document and the number is
            ' cleared; with zero it keeps only the source number as text.
            relDocId = GlobalMethods.GetKeyId(con, relatedDoc.RelatedDocNumber)
            If relDocId > 0 Then
                relatedDoc.RelatedDocID = relDocId
                relatedDoc.RelatedDocNumber = String.Empty
            End If
            GlobalMethods.UpdateStatus("Converting related documents for " & instrNum, cntr, ttl, False)
            relatedDocs.StoreRelatedDoc(relatedDoc)
        Catch ex As Exception
            ConversionLogWriter.LogException(newDocId, instrNum, GlobalMethods.ConversionSections.RelatedDocs, "Exception occurred writing related document", ex, GlobalMethods.EventType.Exception)
        End Try
    End Sub

#End Region


#Region "Marriage Conversion Methods"

    ''' <summary>
    ''' Converts marriage licenses from an ODBC source in the same way as the other passes: count
    ''' the rows with a Fill, then send each reader row with the shared log list to
    ''' ProcessMarriageLicense.
    ''' </summary>
    Public Sub ConvertMarriageLicenses(conSrc As OdbcConnection, conDest As SqlConnection)
        Dim cmdSrc As New Odbc.OdbcCommand
        Dim cmdDestin As New SqlCommand
        Dim qry As String
        Dim rowCnt As Integer
        Dim adapter As New OdbcDataAdapter
        Dim rs As OdbcDataReader
        Dim ds As New DataTable
        Dim logs As New List(Of ConversionLog)

        cmdSrc.Connection = conSrc
        cmdDestin.Connection = conDest

        qry = "SELECT * FROM "


        cmdSrc.CommandText = qry
        adapter.SelectCommand = cmdSrc
        adapter.Fill(ds)
        Dim itemCount As Integer = ds.Rows.Count
        rowCnt = 0
        ' conSrc must already be open for the reader, since the Fill before it leaves the
        ' connection as it found it.
        rs = cmdSrc.ExecuteReader

        Do While rs.Read
            rowCnt += 1
            ProcessMarriageLicense(rs, conDest, rowCnt, itemCount, logs)
        Loop
        rs.Close()
        cmdSrc.Dispose()

        cmdDestin.Dispose()

    End Sub


#End Region


#End Region
End Module
