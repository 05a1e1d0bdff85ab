''' <summary>
''' Seeds a source database, a destination database and an instrument map file through JobHarness,
''' then runs conversion jobs by name and checks the destination rows and ConversionLog entries they
''' leave. SeedDocuments has to run before any job, and every other job here runs after Documents,
''' on the documents Documents created. Rows come back as column values joined by "|", with NULL as
''' empty text.
''' </summary>
Public Class DocumentJobsTests

    ''' <summary>
    ''' Source and destination rows for the document jobs: departments Recording (1) and SVQ (2);
    ''' instruments WD (1), SVQ (2), LIEN (3), L.STL (4); the map D -> WD, L.STL -> lien, Z -> (empty); tblInstr
    ''' 0001200034 (fee 25 on receipt 1), 0001200035 (fee 10 on receipt 2, covenant 1234),
    ''' 0001200036 (TCode XX, not in the map), 0000500007 (L.STL) and the mortgage M000123 of 1999
    ''' (fee 5 and MAMTC fee 2 with registration "  REG-77 " on receipt 3); empty tblReferral. "lien"
    ''' finds LIEN: the destination compares text without regard to case, as SQL Server does.
    ''' </summary>
    Public Shared Sub SeedDocuments(h As JobHarness)
        h.Sql.RunSql("Dest", "INSERT INTO Departments (Name) VALUES ('Recording')
            INSERT INTO Departments (Name) VALUES ('SVQ')
            INSERT INTO Instruments (Code, Name, DepartmentID) VALUES ('WD', 'Warranty Deed', 1)
            INSERT INTO Instruments (Code, Name, DepartmentID) VALUES ('SVQ', 'Survey', 2)
            INSERT INTO Instruments (Code, Name, DepartmentID) VALUES ('LIEN', 'Lien', 1)
            INSERT INTO Instruments (Code, Name, DepartmentID) VALUES ('L.STL', 'State Tax Lien', 1)")
        ' The source rows have no keys; the expected DocIDs follow InstrID order, so 0000500007
        ' gets DocID 1 and M000123, sorting after the digit IDs, gets DocID 5.
        h.Sql.RunSql("Src", "CREATE TABLE tblInstr (InstrID NVARCHAR(20), TCode NVARCHAR(20), RecDateTime DATETIME, DocDateTime DATETIME,
                MailDateTime DATETIME, ReturnAddress NVARCHAR(500), Pages INT, AltInstrID NVARCHAR(50), Comment NVARCHAR(500))
            CREATE TABLE tblCshReceiptDetails (InstrID NVARCHAR(20), ReceiptID INT, FeeID NVARCHAR(20), TotalFee MONEY, MortAmount MONEY, Reference NVARCHAR(50))
            CREATE TABLE tblCshReceipts (ReceiptID INT, Name NVARCHAR(100))
            CREATE TABLE tblSalesInstr (InstrID NVARCHAR(20), CovNumber NVARCHAR(20))
            CREATE TABLE tblReferral (InstrFromID NVARCHAR(50), InstrToID NVARCHAR(50))
            INSERT INTO tblInstr VALUES ('0001200034', 'D', '3/5/2001 10:15:00', '3/1/2001', NULL, 'Ann Lee" & vbCrLf & "1 Main St" & vbCrLf & "Salem', 2, NULL, 'First  deed')
            INSERT INTO tblInstr VALUES ('0001200035', 'D', '3/6/2001', NULL, NULL, NULL, 1, NULL, NULL)
            INSERT INTO tblInstr VALUES ('0001200036', 'XX', '3/7/2001', NULL, NULL, NULL, 1, NULL, NULL)
            INSERT INTO tblInstr VALUES ('0000500007', 'L.STL', '3/8/2001', NULL, NULL, NULL, 1, NULL, NULL)
            INSERT INTO tblInstr VALUES ('M000123', 'D', '6/1/1999', NULL, NULL, NULL, 3, NULL, NULL)
            INSERT INTO tblCshReceipts VALUES (1, 'Abc Title')
            INSERT INTO tblCshReceipts VALUES (2, 'Bob Roe')
            INSERT INTO tblCshReceipts VALUES (3, 'First Bank')
            INSERT INTO tblCshReceiptDetails VALUES ('0001200034', 1, 'REC', 20, NULL, NULL)
            INSERT INTO tblCshReceiptDetails VALUES ('0001200034', 1, 'COPY', 5, NULL, NULL)
            INSERT INTO tblCshReceiptDetails VALUES ('0001200035', 2, 'REC', 10, NULL, NULL)
            INSERT INTO tblCshReceiptDetails VALUES ('M000123', 3, 'REC', 5, 90000, NULL)
            INSERT INTO tblCshReceiptDetails VALUES ('M000123', 3, 'MAMTC', 2, NULL, '  REG-77 ')
            INSERT INTO tblSalesInstr VALUES ('0001200035', '1234')")
        ' After the header, each line is OldCode,NewCode; no source row uses Z.
        h.Sql.WriteTextFile("Text", "Instrument Mapping.csv", "OldCode,NewCode" & vbLf & "D,WD" & vbLf & "L.STL,lien" & vbLf & "Z," & vbLf)
    End Sub

    Private Const DocInstrumentsQuery As String = "SELECT d.DocNumber, i.Code, di.Book, di.Page FROM DocInstruments di JOIN Documents d ON d.DocID = di.DocID JOIN Instruments i ON i.InstrumentID = di.InstrumentID ORDER BY di.DocID"

    <Fact>
    Public Sub DocumentsJobStoresDocumentsKeysReceiptsAndCovenantCopies()
        Using h As New JobHarness()
            SeedDocuments(h)
            Assert.Contains("Documents: finished", h.Run("Documents"))
            ' A ten-digit InstrID splits into two five-digit halves with leading zeros dropped:
            ' 00012|00034 gives 12-34 and 00005|00007 gives 5-7, while M000123 keeps its ID. The
            ' covenant 1234 adds its own SVQ document with 12-35's date and receipt name but no
            ' ReceiptID, and 12-35 stores 1234 as its FileNumber. The three CRLF lines fill
            ' ReturnTo, ReturnAdd1 and ReturnCity, and Notes loses the double space.
            Assert.Equal({"5-7|1|3/8/2001 12:00:00 AM|||||||", "12-34|1|3/5/2001 10:15:00 AM|Abc Title|Ann Lee|1 Main St|Salem|First deed||1",
                          "12-35|1|3/6/2001 12:00:00 AM|Bob Roe|||||1234|2", "1234|2|3/6/2001 12:00:00 AM|Bob Roe||||||",
                          "M000123|1|6/1/1999 12:00:00 AM|First Bank||||||3"},
                         h.Rows("SELECT DocNumber, DepartmentID, RecordDateTime, ReceivedFrom, ReturnTo, ReturnAdd1, ReturnCity, Notes, FileNumber, ReceiptID FROM Documents ORDER BY DocID"))
            ' The covenant copy takes SVQ with the Book and Page of the instrument it came from,
            ' and M000123 has neither.
            Assert.Equal({"5-7|LIEN|5|7", "12-34|WD|12|34", "12-35|WD|12|35", "1234|SVQ|12|35", "M000123|WD||"}, h.Rows(DocInstrumentsQuery))
            ' The covenant copy's key is 1234 left-padded with zeros to ten digits.
            Assert.Equal({"5-7|0000500007|Recording", "12-34|0001200034|Recording", "12-35|0001200035|Recording", "1234|0000001234|SVQ", "M000123|M000123|Recording"},
                         h.Rows("SELECT d.DocNumber, k.DocumentID, k.Department FROM ConversionKey k JOIN Documents d ON d.DocID = k.DocID ORDER BY k.DocID"))
            ' The covenant copy (DocID 4) is logged under 12-35, the number of its source
            ' instrument.
            Assert.Equal({"1|5-7", "2|12-34", "3|12-35", "4|12-35", "5|M000123"}, h.Rows("SELECT DocID, DocNumber FROM EventLogs ORDER BY DocID"))
            ' Fees per receipt; the mortgage of 1999 (before the 5/1/2000 cutoff) counts its MAMTC fee too.
            Assert.Equal({"CO000001|25.0000|12-34", "CO000002|10.0000|12-35", "CO000003|7.0000|M000123"},
                         h.Rows("SELECT r.ReceiptNumber, f.Amount, d.DocNumber FROM Fees f JOIN Receipts r ON r.ReceiptID = f.ReceiptID JOIN Documents d ON d.DocID = f.DocID ORDER BY f.FeeID"))
            Assert.Equal({"12-35|1234"}, h.Rows("SELECT d.DocNumber, r.DocNumber FROM RelatedDocs x JOIN Documents d ON d.DocID = x.DocID JOIN Documents r ON r.DocID = x.RelatedDocID"))
            ' Because XX is not in the map, 0001200036 becomes no document, only this log entry
            ' under its would-be number 12-36; that is why DocIDs run 1 to 5 without a gap.
            Assert.Equal({"12-36|XX|Exception occurred creating document record"}, h.Rows("SELECT DocNumber, OriginalValue, Comment FROM ConversionLog WHERE Type = 'Exception'"))
            ' The address lines split on CRLF need no cleaning.
            Assert.Equal({"First  deed"}, h.Rows("SELECT OriginalValue FROM ConversionLog WHERE Comment = 'Cleaned text'"))
        End Using
    End Sub

    <Fact>
    Public Sub MissingStateTaxLiensJobGivesConvertedLiensTheStlInstrument()
        Using h As New JobHarness()
            SeedDocuments(h)
            h.Run("Documents")
            ' Only the lien row is expected to change, from the mapped LIEN to L.STL, the
            ' instrument named by its source TCode.
            Assert.Contains("5-7|LIEN|5|7", h.Rows(DocInstrumentsQuery))
            Assert.Contains("Missing state tax liens: finished", h.Run("Missing state tax liens"))
            Assert.Equal({"5-7|L.STL|5|7", "12-34|WD|12|34", "12-35|WD|12|35", "1234|SVQ|12|35", "M000123|WD||"}, h.Rows(DocInstrumentsQuery))
        End Using
    End Sub

    <Fact>
    Public Sub MortgageRegistrationJobSetsFileNumberAndLogsIt()
        Using h As New JobHarness()
            SeedDocuments(h)
            Assert.Contains("Mortgage registration numbers: finished", h.Run("Documents", "Mortgage registration numbers"))
            ' 12-35 keeps the covenant number set by Documents, and M000123 gets its MAMTC
            ' Reference with the surrounding spaces trimmed.
            Assert.Equal({"12-34|", "12-35|1234", "M000123|REG-77"}, h.Rows("SELECT DocNumber, FileNumber FROM Documents WHERE DepartmentID = 1 AND DocNumber <> '5-7' ORDER BY DocID"))
            Assert.Equal({"5|M000123|REG-77|Documents|Update"},
                         h.Rows("SELECT DocID, DocNumber, NewValue, ConversionSection, Type FROM ConversionLog WHERE Comment = 'Updated record with new mortgage registration number'"))
        End Using
    End Sub

    <Fact>
    Public Sub DocumentsFromImageOnlyJobLinksReferralsOfLongAltInstrIDs()
        Using h As New JobHarness()
            SeedDocuments(h)
            ' Both referrals start at 0001200035; only 0001200034 gets a long AltInstrID.
            h.Sql.RunSql("Src", "UPDATE tblInstr SET AltInstrID = 'IMG-2001-0000000000042' WHERE InstrID = '0001200034'
                INSERT INTO tblReferral VALUES ('0001200035', '0001200034')
                INSERT INTO tblReferral VALUES ('0001200035', '0000500007')")
            h.Run("Documents")
            Assert.Contains("Documents from image-only: finished", h.Run("Documents from image-only"))
            ' The covenant link of the Documents job, then the referral to the long-AltInstrID instrument (5-7 has none).
            Assert.Equal({"12-35|1234", "12-35|12-34"}, h.Rows("SELECT d.DocNumber, r.DocNumber FROM RelatedDocs x JOIN Documents d ON d.DocID = x.DocID JOIN Documents r ON r.DocID = x.RelatedDocID ORDER BY x.RelatedDocsID"))
        End Using
    End Sub

    <Fact>
    Public Sub ChangedDocsJobResavesListedDocumentsWithModifiedDateNow()
        Using h As New JobHarness()
            SeedDocuments(h)
            ' The list repeats 12-34 and names 99-99, which matches no document; the job is still
            ' expected to finish.
            h.Sql.WriteTextFile("Text", "DocNumbersToUpdate.txt", "DocNumber" & vbLf & "12-34" & vbLf & "99-99" & vbLf & "12-34" & vbLf)
            h.Run("Documents")
            h.Sql.RunSql("Dest", "UPDATE Documents SET LastModDateTime = '1/1/2010'")
            Dim before As DataRow = h.Dest("SELECT * FROM Documents WHERE DocNumber = '12-34'").Rows(0)
            ' The one-second margin on each side keeps clock resolution from failing the range
            ' check.
            Dim started As Date = Now.AddSeconds(-1)
            Assert.Contains("Changed documents' modified date: finished", h.Run("Changed documents' modified date"))
            Dim after As DataRow = h.Dest("SELECT * FROM Documents WHERE DocNumber = '12-34'").Rows(0)
            Assert.InRange(CDate(after("LastModDateTime")), started, Now.AddSeconds(1))
            ' Everything else is kept (the notes too; a NULL text comes back empty); the other documents are left alone.
            after("LastModDateTime") = before("LastModDateTime")
            ' Copying the old stamp into the new row leaves LastModDateTime out of the
            ' column-by-column comparison.
            Assert.Equal(before.ItemArray.Select(Function(o) o.ToString()), after.ItemArray.Select(Function(o) o.ToString()))
            ' Four documents keep the 2010 stamp, so only 12-34 was resaved.
            Assert.Equal(4, h.Dest("SELECT * FROM Documents WHERE LastModDateTime = '1/1/2010'").Rows.Count)
        End Using
    End Sub

    ''' <summary>The document rules the jobs rest on: an unknown instrument, unreadable values and an empty number are logged.</summary>
    <Fact>
    Public Sub DocumentsValidatorLogsWhatItRejects()
        ' The validator looks instrument codes up through this open Dest connection, so the seed
        ' has to be in place first.
        Using h As New JobHarness(), con As New SqlClient.SqlConnection(h.Sql.SqlConnectionString("Dest"))
            SeedDocuments(h)
            con.Open()
            Dim logs As New List(Of ConversionStorage.Domain.ConversionLog)
            ' The setters copy this template into each log they write, hence 7-7 in the first
            ' three expected entries.
            Dim template As New ConversionStorage.Domain.ConversionLog With {.DocNumber = "7-7"}
            Dim v As New WelvoVio.Validators.DocumentsValidator()
            v.setInstrumentCode(con, "zz", False, logs, template)
            ' 13/45/2001 is no valid M/d/yyyy date, so the fallback 01/01/1800 is used and the
            ' failure is still logged.
            v.setRecordingDateTime("13/45/2001", "M/d/yyyy h:mm:ss tt", "01/01/1800", True, logs, template)
            v.setPages("two", False, logs, template)
            ' $1,250.50 parses to 1250.5 and adds no log entry.
            v.setFilingFee("$1,250.50", logs, template)
            Dim doc = v.Validate(logs)
            Assert.Equal(0, v.ValidateDocInstrument(9).InstrumentId)
            Assert.Equal(New Date(1800, 1, 1), doc.RecDateTime.Value)
            Assert.Equal(0, doc.Pages)
            Assert.Equal(1250.5D, doc.Paid)
            ' The last entry carries no DocNumber, because none was set before Validate ran.
            Assert.Equal({"7-7|InstrumentCode: unknown instrument", "7-7|RecordDateTime: not a date", "7-7|Pages: not a number", "|DocNumber: required value is empty"},
                         logs.Select(Function(l) l.DocNumber & "|" & l.Comment).ToArray())
        End Using
    End Sub

End Class
