' Converts legacy historical index rows and birth and death rows into the destination database.
' ProcessHistoricalIndex takes one source row and builds a chain of nested folder listings from
' its image path, reusing listings that already exist. It then copies or moves the page image
' under the resource path and records the image against the deepest folder. ConvertBirth,
' ConvertDeath and ConvertBirthAndDeath read text tables through ODBC, count the rows first for
' progress, then stream each row to ProcessBirth or ProcessDeath. Those insert a document, its
' conversion key and instrument, then a person record and images, all tied to the new document ID.
' One log list is passed through every row and is flushed and cleared per row, so each row's
' entries carry that row's document ID.
Imports System.IO
Imports System.Data.SqlClient
Imports ConversionStorage.Domain
Imports ConversionStorage
Imports System.Data.OleDb
Imports WelvoVio.GlobalMethods
Imports WelvoVio.Validators
Imports ConversionStorage.DataAccess
Imports ConversionStorage.DataController
Imports ConversionStorage.AccessDA
Imports System.Windows.Forms
Imports DocuPro.LegalUtil
Imports Atalasoft.Imaging
Imports Atalasoft.Imaging.Codec
Imports System.Data.Odbc

Partial Module modMain

    ''' <summary>
    ''' Recording date-times must match this pattern; for example "3/7/2001 2:05:09 PM" fits, while
    ''' the birth and death dates below are parsed with DATE_FORMAT instead.
    ''' </summary>
    Public Const DATE_FORMAT_TIME As String = "M/d/yyyy h:mm:ss tt"

    'Main processing methods

#Region "Birth and Death Conversion"

    ''' <summary>
    ''' Handles one index row in order: folder listings first, so the image row can point at the
    ''' deepest folder, then the file transfer and image row. file numbers the stored image, and
    ''' cmdDest must already be bound to the destination connection because it runs a scalar query
    ''' here.
    ''' </summary>
    Public Sub ProcessHistoricalIndex(ByVal dr As OleDbDataReader, ByVal conDest As SqlClient.SqlConnection, ByVal cmdDest As SqlClient.SqlCommand, ByVal currentCount As Integer, ByVal totalCount As Integer, ByVal file As Integer, ByVal logs As List(Of ConversionLog))

        ' The same validator instance is reused for every level stored below, so it keeps whatever
        ' name and parent were set last.
        Dim historicalIndexListingValidator As New HistoricalIndexListingValidator()
        Dim listingNotes As String = String.Empty
        Dim validListing As Domain.HistoricalIndexListing
        Dim imageFolder As String
        Dim parentID As Integer

        Dim indexListingID As Integer

        Dim pageNumber As Integer
        Dim filePath As String
        Dim sql As String

        Dim fileName As String
        Dim startNumber As String
        Dim endNumber As String
        Dim relativePath As String

        Dim historicalIndexImageValidator As HistoricalIndexImageValidator

        Dim copyOrMove As GlobalMethods.CopyOrMoveImage
        Dim folders As List(Of String)
        Dim j As Integer
        Dim remainingPath As String
        Dim levelName As String
        Dim sourceRootFolder As String

        Dim indexRelativePath As String

        'I get these values
        fileName = file.ToString().PadLeft(4, "0"c) & ".tif"

        startNumber = String.Empty
        If Not String.IsNullOrEmpty("StartNo") Then
            ' A missing StartNo or EndNo leaves that number empty; present values are trimmed.
            If Not IsDBNull(dr("StartNo")) Then startNumber = Trim(dr("StartNo"))
        End If
        endNumber = String.Empty
        If Not String.IsNullOrEmpty("EndNo") Then
            If Not IsDBNull(dr("EndNo")) Then endNumber = Trim(dr("EndNo"))
        End If

        ' Equal numbers, including both empty, give the number alone; otherwise both must be
        ' present, so 12 and 40 give "12 - 40", and a single missing number leaves the notes
        ' empty.
        If startNumber = endNumber Then
            listingNotes = startNumber
        Else
            If Not String.IsNullOrEmpty(startNumber) AndAlso Not String.IsNullOrEmpty(endNumber) Then
                listingNotes = startNumber & " - " & endNumber
            End If
        End If

        'This is the relative path
        relativePath = String.Empty
        If Not IsDBNull(dr("ImgPath")) Then relativePath = Trim(dr("ImgPath"))

        ' indexRelativePath is taken before the trailing backslash is added. It is both the folder under
        ' Images and the relative path stored on the image row. For example, ImgPath "1900\Vol1"
        ' gives "Historical Index\1900\Vol1".
        indexRelativePath = "Historical Index\" & relativePath

        ' The trailing backslash makes every level end in a separator, so the split loop below
        ' takes each level, the last one included; an empty ImgPath becomes "\" and yields one
        ' empty folder name.
        If Not relativePath.EndsWith("\") Then relativePath = relativePath & "\"

        'Add folders to the list in order
        folders = New List(Of String)()

        If Not String.IsNullOrEmpty(relativePath) Then

            remainingPath = relativePath

            If remainingPath.Contains("\") Then

                ' Each pass cuts the text up to and including the first backslash off the front,
                ' so "1900\Vol1\" gives "1900" and then "Vol1"; a doubled backslash yields an
                ' empty level.
                While remainingPath.Contains("\")

                    levelName = remainingPath.Substring(0, remainingPath.IndexOf("\") + 1)

                    remainingPath = remainingPath.Substring(levelName.Length, remainingPath.Length - levelName.Length)

                    If levelName.EndsWith("\") Then
                        levelName = levelName.Substring(0, levelName.Length - 1)
                    End If

                    folders.Add(levelName)

                End While

                ' Any text left after the last backslash is kept as the final level.
                If Not String.IsNullOrEmpty(remainingPath) Then
                    folders.Add(remainingPath)
                End If

            End If

        End If

        'Insert the folders
        indexListingID = 0
        ' These two carry the chain: after each pass, indexListingID holds the ID of the level
        ' just found or stored, and the next level uses it as its parent.
        parentID = 0
        j = 0
        UpdateStatus("Converting Historical Index records from " & relativePath, False)
        For Each folder As String In folders
            j += 1

            ' The first level is matched among top-level listings by name alone, so rows that
            ' share a root folder reuse one listing.
            If j = 1 Then
                'Here we need to check for top level folders that already exist
                indexListingID = GetHistoricalFolderID(conDest, folder)

                ' If the top-level name is rejected, indexListingID stays 0, and the next level is
                ' then looked up and stored with parent 0.
                If indexListingID = 0 Then
                    'The first folder will be a top level folder with no parent ID
                    historicalIndexListingValidator.setName(folder)
                    validListing = historicalIndexListingValidator.Validate()
                    If Not IsNothing(validListing) Then
                        'We want to store the historical folder and use the returned new ID to set the
                        'parentID and we'll reuse the same listing validator to save on object creation
                        ConversionStorage.DataController.HistoricalIndexListings.StoreHistoricalIndexListing(validListing)
                        ' The new listing's ID is read back on the destination connection so that
                        ' the next level can use it as its parent.
                        indexListingID = GetNewRecordID(conDest, "HistoricalIndexListings")
                    End If
                End If
            Else
                parentID = indexListingID

                ' Deeper levels match on both name and parent, so "1900\Vol1" and "1901\Vol1"
                ' produce two separate Vol1 listings.
                indexListingID = GetHistoricalFolderID(conDest, folder, parentID)
                If indexListingID = 0 Then

                    historicalIndexListingValidator.setName(folder)

                    historicalIndexListingValidator.setParentID(parentID)
                    validListing = historicalIndexListingValidator.Validate()
                    If Not IsNothing(validListing) Then
                        'We want to store the historical folder and use the returned new ID to set the
                        'parentID and we'll reuse the same listing validator to save on object creation
                        ConversionStorage.DataController.HistoricalIndexListings.StoreHistoricalIndexListing(validListing)
                        indexListingID = GetNewRecordID(conDest, "HistoricalIndexListings")
                    Else
                        ' A rejected (empty) name stores no folder; the chain goes on from the
                        ' level before it.
                        indexListingID = parentID
                    End If
                End If

            End If

        Next

        ' The source root comes from the main form and gets a trailing backslash so it joins
        ' directly with relativePath, which also ends in one.
        sourceRootFolder = frmMain.txtSrcImages.Text

        'Setup the validator
        If Not sourceRootFolder.EndsWith("\") Then sourceRootFolder = sourceRootFolder & "\"

        historicalIndexImageValidator = New HistoricalIndexImageValidator()

        ' The radio buttons choose the transfer: copy and overwrite, copy and skip files that
        ' already exist, or otherwise move.
        If frmMain.radCopy.Checked Then
            copyOrMove = GlobalMethods.CopyOrMoveImage.CopyOverwrite
        ElseIf frmMain.radCopySkip.Checked Then
            copyOrMove = GlobalMethods.CopyOrMoveImage.CopySkip
        Else
            copyOrMove = GlobalMethods.CopyOrMoveImage.Move
        End If

        'We need to get the destination imageFolder so we can check if the historical index image folder exists
        'and copy the file to
        sql = "SELECT OptionValue FROM Options WHERE OptionKey = 'resource_path'"

        cmdDest.CommandText = sql

        ' The destination root is the resource_path option value followed by Images; the index
        ' folder is appended to it below.
        imageFolder = cmdDest.ExecuteScalar() & "\Images\"

        'Next is the file name
        filePath = String.Empty
        If Not IsDBNull(dr("Files")) Then filePath = Trim(dr("Files"))

        'Then we're going to need the page number
        pageNumber = 0
        ' Val reads the leading number, so "12" gives 12, and an empty or non-numeric page gives
        ' 0.
        If Not IsDBNull(dr("Page")) Then pageNumber = Val(dr("Page") & "")

        imageFolder = imageFolder & indexRelativePath
        ' The destination folder is created even when the source image later turns out to be
        ' missing.
        If Not Directory.Exists(imageFolder) Then Directory.CreateDirectory(imageFolder)

        'Now we need to copy the image to the destination based on the user's request
        If System.IO.File.Exists(sourceRootFolder & relativePath & filePath) Then
            ' This runs only when the source file exists, at root plus ImgPath plus Files, for
            ' example "C:\Src\" & "1900\Vol1\" & "p1.tif"; if the file is missing, no image row is
            ' stored, but the listings created above stay.
            StoreHistoricalIndexImage(sourceRootFolder & relativePath & filePath, imageFolder & "\" & fileName, copyOrMove)

            'Now we can set the historical index image values
            historicalIndexImageValidator.setIndexListingID(indexListingID)
            ' The stored name is the file number padded to four digits, so 7 becomes 0007.tif, and
            ' a number above 9999 keeps all of its digits.
            historicalIndexImageValidator.setFileName(fileName)
            ' The relative path is stored without a trailing backslash and matches the folder the
            ' file was placed in under Images.
            historicalIndexImageValidator.setRelativePath(indexRelativePath)
            historicalIndexImageValidator.setPageNumber(pageNumber)

            ' indexListingID here is the deepest level of the chain, or 0 if no level was found or
            ' stored.
            ConversionStorage.DataController.HistoricalIndexImages.StoreHistoricalIndexImage(historicalIndexImageValidator.Validate())

        End If

    End Sub

    ''' <summary>
    ''' Fill runs the query once only to get the row total for progress; ExecuteReader then runs it
    ''' a second time to stream rows. Rows whose Key column holds the text KEY are excluded.
    ''' </summary>
    Public Sub ConvertBirth(ByVal conSrc As OdbcConnection, ByVal conDest As SqlConnection)
        Dim cmdSrc As New OdbcCommand
        Dim cmdDest As New SqlCommand
        Dim da As New OdbcDataAdapter
        Dim dr As OdbcDataReader
        Dim counter As Integer
        Dim sql As String
        Dim totalrecs As Integer = 0
        Dim logs As New List(Of ConversionLog)()
        Dim dt As New DataTable()

        cmdSrc.Connection = conSrc
        cmdDest.Connection = conDest

        counter = 0
        sql = "SELECT * FROM BIRTH.txt WHERE Key <> 'KEY'"

        cmdSrc.CommandText = sql
        da.SelectCommand = cmdSrc
        da.Fill(dt)

        totalrecs = dt.Rows.Count

        dr = cmdSrc.ExecuteReader
        While (dr.Read)
            counter += 1
            ' counter is the 1-based position of the row, and the one logs list is shared by every
            ' row; ProcessBirth empties it before returning.
            ProcessBirth(dr, conDest, counter, totalrecs, logs)
        End While
        dr.Close()
        cmdSrc.Dispose()
        cmdDest.Dispose()
    End Sub

    ''' <summary>
    ''' This works like ConvertBirth but reads the death table and hands each row to ProcessDeath.
    ''' </summary>
    Public Sub ConvertDeath(ByVal conSrc As OdbcConnection, ByVal conDest As SqlConnection)
        Dim cmdSrc As New OdbcCommand
        Dim cmdDest As New SqlCommand
        Dim da As New OdbcDataAdapter
        Dim dr As OdbcDataReader
        Dim counter As Integer
        Dim sql As String
        Dim totalrecs As Integer = 0
        Dim logs As New List(Of ConversionLog)()
        Dim dt As New DataTable()

        cmdSrc.Connection = conSrc
        cmdDest.Connection = conDest

        counter = 0
        sql = "SELECT * FROM Death.txt WHERE Key <> 'KEY'"

        cmdSrc.CommandText = sql
        da.SelectCommand = cmdSrc
        da.Fill(dt)

        totalrecs = dt.Rows.Count

        dr = cmdSrc.ExecuteReader
        While (dr.Read)
            counter += 1
            ProcessDeath(dr, conDest, counter, totalrecs, logs)
        End While
        dr.Close()
        cmdSrc.Dispose()
        cmdDest.Dispose()
    End Sub

    ''' <summary>
    ''' Runs the birth pass and then the death pass over the same commands, adapter and table.
    ''' </summary>
    Public Sub ConvertBirthAndDeath(ByVal conSrc As OdbcConnection, ByVal conDest As SqlConnection)
        Dim cmdSrc As New OdbcCommand
        Dim cmdDest As New SqlCommand
        Dim da As New OdbcDataAdapter
        Dim dr As OdbcDataReader
        Dim counter As Integer
        Dim sql As String
        Dim totalrecs As Integer = 0
        Dim logs As New List(Of ConversionLog)()
        Dim dt As New DataTable()

        cmdSrc.Connection = conSrc
        cmdDest.Connection = conDest

        counter = 0
        sql = "SELECT * FROM BIRTH.txt WHERE Key <> 'KEY'"

        cmdSrc.CommandText = sql
        da.SelectCommand = cmdSrc
        da.Fill(dt)

        totalrecs = dt.Rows.Count

        dr = cmdSrc.ExecuteReader
        While (dr.Read)
            counter += 1
            ProcessBirth(dr, conDest, counter, totalrecs, logs)
        End While
        dr.Close()

        ' dt must be emptied before the second Fill, or Fill would add the death rows to the birth
        ' rows and inflate the total; counter restarts so death progress begins again at 1.
        dt.Clear()
        totalrecs = 0
        counter = 0
        ' The death pass starts with an empty log list, so no birth entries can be saved under a
        ' death document ID.
        logs.Clear()

        sql = "SELECT * FROM DEATH.txt WHERE Key <> 'KEY'"

        cmdSrc.CommandText = sql
        da.SelectCommand = cmdSrc
        da.Fill(dt)

        totalrecs = dt.Rows.Count

        dr = cmdSrc.ExecuteReader
        While (dr.Read)
            counter += 1
            ProcessDeath(dr, conDest, counter, totalrecs, logs)
        End While
        dr.Close()
        cmdSrc.Dispose()
        cmdDest.Dispose()
    End Sub

    ''' <summary>
    ''' Converts one birth row in a fixed order: document, conversion key, instrument, person
    ''' record, then images. An exception skips the remaining steps and is written as a single log
    ''' entry, while validator entries already in logs are still saved after the Try.
    ''' </summary>
    Public Sub ProcessBirth(ByVal dr As OdbcDataReader, _
                           ByVal conDest As SqlConnection, _
                           ByVal currentCount As Integer, _
                           ByVal totalCount As Integer, _
                           ByVal logs As List(Of ConversionLog))

        Dim documentValidator As New DocumentsValidator()
        Dim bdValidator As New BirthAndDeathValidator()

        Dim fileNumber As String
        Dim docnum As String
        Dim bd As Domain.BirthAndDeath
        Dim doc As Domain.Document
        Dim inst As Domain.DocumentInstrument
        Dim docID As Integer = 0
        Dim log As New Domain.ConversionLog()
        Dim images() As String
        Dim imagePath As String

        log.DocNumber = "Unknown"
        log.ConversionSection = ConversionSections.Birth.ToString()

        Dim departmentID As Integer = 0

        Try

            departmentID = GetDepartmentID(conDest, "Birth")
            documentValidator.setDepartmentID(departmentID)

            ' The raw value is kept in fileNumber to name the image folder, while the cleaned
            ' value becomes the document number; cleaning may add entries to logs.
            docnum = GetDataField(dr, "")
            fileNumber = docnum
            log.DocNumber = docnum
            docnum = Cleaner.cleanText(docnum, logs, log)

            'now set the documents data
            documentValidator.setDocNumber(docnum)
            log.DocNumber = docnum

            documentValidator.setRecordingDateTime(GetDataField(dr, ""), DATE_FORMAT_TIME, DEFAULT_DATE, , logs, log)
            documentValidator.setFileNumber(GetDataField(dr, ""), logs, log)

            'For now, set exempt and charged manually
            documentValidator.setExempt(False, , logs, log)
            documentValidator.setCharged(False, , logs, log)

            'For now, document and notes have no destination field.  Just put the value in the notes field.
            documentValidator.setNotes(GetDataField(dr, ""), logs, log)
            documentValidator.setNotes("DOCUMENT: " & GetDataField(dr, ""), logs, log)
            documentValidator.setNotes("CERTIFICATE NUMBER: " & GetDataField(dr, ""), logs, log)

            documentValidator.setInstrumentName(conDest, "BIRTH CERTIFICATE", , logs, log)

            documentValidator.setBook(GetDataField(dr, ""), logs, log)
            documentValidator.setPage(GetDataField(dr, ""), logs, log)
            documentValidator.setVolume(GetDataField(dr, ""), logs, log)
            doc = documentValidator.Validate(logs)

            ' If Validate returns Nothing, reading doc.DocNum throws, and the catch logs the row
            ' with docID 0.
            UpdateStatus("Converting Birth Cerificates " & doc.DocNum, currentCount, totalCount, False)

            ' Only a positive result from InsertDocRecord leads to the key, instrument and event
            ' log; otherwise docID stays 0.
            If InsertDocRecord(conDest, doc) > 0 Then
                docID = GetNewRecordID(conDest, "Documents")

                'Record here
                Dim newKey As New ConversionKey()

                newKey.DocID = docID
                ' The key links the new document ID to the cleaned document number and the
                ' department.
                newKey.DocumentID = log.DocNumber
                newKey.Department = "Birth"
                newKey.AttachmentID = String.Empty

                ConversionStorage.DataController.ConversionKeyProvider.StoreConversionKey(newKey)

                inst = documentValidator.ValidateDocInstrument(docID)

                'store docinst
                ConversionStorage.DataController.DocumentInstruments.StoreDocumentInstrument(inst)
                InsertEventLogs(conDest, docID, log.DocNumber, 1, 0)
            End If

            ' Entries so far are saved with docID before the person record is built, then cleared
            ' so that the flush after the Try saves only new entries.
            If logs.Any() Then
                'iterate the list to update DocID
                For Each logItem As ConversionStorage.Domain.ConversionLog In logs
                    logItem.DocID = docID
                Next
                'If docnum is empty, log values will be all that logs have to save
                'using batch method to store all
                ConversionStorage.DataController.ConversionLogProvider.StoreConversionLogs(logs)
                logs.Clear()
            End If

            ' The person record is stored even when the document insert failed, in which case it
            ' carries DocID 0.
            bdValidator.setDocID(docID)
            'Now set birth and death data
            bdValidator.setRecordType("Birth", , logs, log)

            bdValidator.setLastName(GetDataField(dr, ""), , logs, log)
            bdValidator.setFirstName(GetDataField(dr, ""), , logs, log)
            bdValidator.setMiddleName(GetDataField(dr, ""), , logs, log)
            bdValidator.setFatherName(GetDataField(dr, ""), , logs, log)
            bdValidator.setMotherName(GetDataField(dr, ""), , logs, log)
            bdValidator.setGender(GetDataField(dr, ""), , logs, log)
            bdValidator.setBirthDate(GetDataField(dr, ""), DATE_FORMAT, , , logs, log)
            bdValidator.setDeathDate(GetDataField(dr, ""), DATE_FORMAT, , , logs, log)
            bdValidator.setCity(GetDataField(dr, ""), , logs, log)
            bdValidator.setCounty(GetDataField(dr, ""), , logs, log)

            bd = bdValidator.Validate()
            ConversionStorage.DataController.BirthAndDeath.StoreBirthAndDeath(bd)

            'Now add the images
            imagePath = GetDataField(dr, "")
            If Not String.IsNullOrEmpty(imagePath) Then
                ' The image field holds several names separated by character 253, and the parts
                ' are passed on under "Birth\" plus the raw file number, for example "Birth\123".
                images = imagePath.Split(Chr(253))
                ProcessBDImages(conDest, docID, "Birth\" & fileNumber, images)
            End If

        Catch E As Exception
            ' Logged with the document ID reached so far (0 before the insert) and the document number.
            WriteConversionLog(docID, log.DocNumber, String.Empty, String.Empty, E.Message, If(E.InnerException IsNot Nothing, E.InnerException.ToString, String.Empty), "Exception occurred creating birth record", ConversionSections.Birth.ToString, EventType.Exception.ToString)
        End Try

        ' This flush saves entries added by the person setters and any left behind when an
        ' exception cut the Try short.
        If logs.Any() Then
            For Each tempItem As ConversionStorage.Domain.ConversionLog In logs
                tempItem.DocID = docID
            Next
            ConversionStorage.DataController.ConversionLogProvider.StoreConversionLogs(logs)
            logs.Clear()
        End If
    End Sub


    ''' <summary>
    ''' Works like ProcessBirth, with death-specific optional fields and an SSN, and flushes logs
    ''' the same way.
    ''' </summary>
    Public Sub ProcessDeath(ByVal dr As OdbcDataReader, ByVal conDest As SqlConnection, _
                           ByVal currentCount As Integer, ByVal totalCount As Integer, _
                           ByVal logs As List(Of ConversionLog))

        Dim documentValidator As New DocumentsValidator()
        Dim bdValidator As New BirthAndDeathValidator()

        Dim fileNumber As String
        Dim docnum As String
        Dim bd As Domain.BirthAndDeath
        Dim doc As Domain.Document
        Dim inst As Domain.DocumentInstrument
        Dim docID As Integer = 0
        Dim log As New Domain.ConversionLog()
        Dim images() As String
        Dim imagePath As String

        log.DocNumber = "Unknown"
        log.ConversionSection = ConversionSections.Death.ToString()

        Dim departmentID As Integer = 0
        Try
            departmentID = GetDepartmentID(conDest, "Death")
            documentValidator.setDepartmentID(departmentID)

            docnum = GetDataField(dr, "")
            fileNumber = docnum
            log.DocNumber = docnum
            docnum = Cleaner.cleanText(docnum, logs, log)

            documentValidator.setDocNumber(docnum)
            documentValidator.setRecordingDateTime(GetDataField(dr, ""), DATE_FORMAT_TIME, DEFAULT_DATE, , logs, log)
            documentValidator.setFileNumber(GetDataField(dr, ""), logs, log)

            documentValidator.setNotes(GetDataField(dr, ""), logs, log)
            ' Each optional field is read once to test for a value and again to use it, so a blank
            ' field adds no labeled note.
            If Not String.IsNullOrEmpty(GetDataField(dr, "")) Then documentValidator.setNotes("DOCUMENT: " & GetDataField(dr, ""), logs, log)

            'Find out what we can do with these items
            If Not String.IsNullOrEmpty(GetDataField(dr, "")) Then
                ' Place of death, cemetery, plot and informant go into both the notes and the
                ' person record; occupation, address and maiden name go into the notes only.
                documentValidator.setNotes("Place of Death: " & GetDataField(dr, ""), logs, log)
                ' These person setters run before the document insert, so any entries they log are
                ' saved in the flush that follows the insert.
                bdValidator.setPlaceOfDeath(GetDataField(dr, ""), , logs, log)
            End If
            If Not String.IsNullOrEmpty(GetDataField(dr, "")) Then
                documentValidator.setNotes("Cemetary: " & GetDataField(dr, ""), logs, log)
                bdValidator.setCemetery(GetDataField(dr, ""), , logs, log)
            End If
            If Not String.IsNullOrEmpty(GetDataField(dr, "")) Then
                documentValidator.setNotes("Plot: " & GetDataField(dr, ""), logs, log)
                bdValidator.setPlot(GetDataField(dr, ""), , logs, log)
            End If
            If Not String.IsNullOrEmpty(GetDataField(dr, "")) Then
                documentValidator.setNotes("Occupation: " & GetDataField(dr, ""), logs, log)
            End If
            If Not String.IsNullOrEmpty(GetDataField(dr, "")) Then
                documentValidator.setNotes("Address: " & GetDataField(dr, ""), logs, log)
            End If
            If Not String.IsNullOrEmpty(GetDataField(dr, "")) Then
                documentValidator.setNotes("Informant: " & GetDataField(dr, ""), logs, log)
                bdValidator.setInformant(GetDataField(dr, ""), , logs, log)
            End If
            If Not String.IsNullOrEmpty(GetDataField(dr, "")) Then
                documentValidator.setNotes("Maiden Name: " & GetDataField(dr, ""), logs, log)
            End If

            documentValidator.setInstrumentName(conDest, "DEATH CERTIFICATE", , logs, log)

            documentValidator.setBook(GetDataField(dr, ""), logs, log)
            documentValidator.setPage(GetDataField(dr, ""), logs, log)
            documentValidator.setVolume(GetDataField(dr, ""), logs, log)
            doc = documentValidator.Validate(logs)

            UpdateStatus("Converting Death Certificates" & doc.DocNum, currentCount, totalCount, False)

            ' A failed insert leaves docID at 0, and the death record and logs below are then
            ' stored with 0.
            If InsertDocRecord(conDest, doc) > 0 Then
                docID = GetNewRecordID(conDest, "Documents")
                'Record here
                Dim newKey As New ConversionKey()

                newKey.DocID = docID
                newKey.DocumentID = log.DocNumber
                newKey.Department = "Death"
                newKey.AttachmentID = String.Empty

                ConversionStorage.DataController.ConversionKeyProvider.StoreConversionKey(newKey)

                inst = documentValidator.ValidateDocInstrument(docID)

                'store docinst
                ConversionStorage.DataController.DocumentInstruments.StoreDocumentInstrument(inst)
                InsertEventLogs(conDest, docID, log.DocNumber, 1, 0)
            End If

            If logs.Any() Then
                'iterate the list to update DocID
                For Each logItem As ConversionStorage.Domain.ConversionLog In logs
                    logItem.DocID = docID
                Next
                'If docnum is empty, log values will be all that logs have to save
                'using batch method to store all
                ConversionStorage.DataController.ConversionLogProvider.StoreConversionLogs(logs)
                logs.Clear()
            End If

            bdValidator.setDocID(docID)
            'Now set birth and death data
            bdValidator.setRecordType("Death", , logs, log)
            bdValidator.setLastName(GetDataField(dr, ""), , logs, log)
            bdValidator.setFirstName(GetDataField(dr, ""), , logs, log)
            bdValidator.setMiddleName(GetDataField(dr, ""), , logs, log)
            bdValidator.setFatherName(GetDataField(dr, ""), , logs, log)
            bdValidator.setMotherName(GetDataField(dr, ""), , logs, log)
            bdValidator.setGender(GetDataField(dr, ""), , logs, log)
            ' Death rows set an SSN, which birth rows never do.
            bdValidator.setSSN(GetDataField(dr, ""), , logs, log)
            bdValidator.setBirthDate(GetDataField(dr, ""), DATE_FORMAT, , , logs, log)
            bdValidator.setDeathDate(GetDataField(dr, ""), DATE_FORMAT, , , logs, log)
            bdValidator.setCity(GetDataField(dr, ""), , logs, log)
            bdValidator.setCounty(GetDataField(dr, ""), , logs, log)

            bd = bdValidator.Validate()
            ConversionStorage.DataController.BirthAndDeath.StoreBirthAndDeath(bd)

            'Now add the images
            imagePath = GetDataField(dr, "")
            If Not String.IsNullOrEmpty(imagePath) Then
                images = imagePath.Split(Chr(253))
                ' Images go under "Death\" plus the raw file number, taken before cleaning.
                ProcessBDImages(conDest, docID, "Death\" & fileNumber, images)
            End If

        Catch E As Exception
            WriteConversionLog(docID, log.DocNumber, String.Empty, String.Empty, E.Message, If(E.InnerException IsNot Nothing, E.InnerException.ToString, String.Empty), "Exception occurred creating death record", ConversionSections.Death.ToString, EventType.Exception.ToString)
        End Try

        ' Entries added by the person setters (or before a failure) are saved with this row's docID.
        If logs.Any() Then
            For Each tempItem As ConversionStorage.Domain.ConversionLog In logs
                tempItem.DocID = docID
            Next
            ConversionStorage.DataController.ConversionLogProvider.StoreConversionLogs(logs)
            logs.Clear()
        End If
    End Sub

#End Region
End Module
