Imports System.Drawing
Imports System.Text
Imports System.Xml.Linq
Imports WelvoVio

''' <summary>
''' The image jobs (split in advance, Images, Redactions, split from export list, NIB documents,
''' historical index) and the TIFF and redaction library calls, on TIFFs made at test time.
''' </summary>
Public Class ImageJobsTests

    ''' <summary>A harness with resource_path = Folder/res, departments Recording (1), SVQ (2), NIB (3), their instruments, and the form's image options at their defaults.</summary>
    Private Shared Function NewHarness() As JobHarness
        ' The harness has already pointed the settings at the Dest and Src catalogs and at
        ' Folder/source for source images; this adds only the rows and form options the image jobs
        ' read.
        Dim h As New JobHarness()
        ' Departments are inserted into an empty table, so Recording, SVQ and NIB get IDs 1, 2 and
        ' 3. IO and NIB become instruments 1 and 2, so a later instrument insert gets ID 3, which
        ' the Images tests use for SVQ.
        h.Sql.RunSql("Dest", "INSERT INTO Options (OptionKey, OptionValue) VALUES ('resource_path', '" & h.Folder & "/res')
            INSERT INTO Departments (Name) VALUES ('Recording')
            INSERT INTO Departments (Name) VALUES ('SVQ')
            INSERT INTO Departments (Name) VALUES ('NIB')
            INSERT INTO Instruments (Code, Name, DepartmentID) VALUES ('IO', 'Image Only', 2)
            INSERT INTO Instruments (Code, Name, DepartmentID) VALUES ('NIB', 'NIB', 3)")
        ' Source images are made under Folder/source/<DocTypeID>/year/month/day. tblDocuments has
        ' no DocNumber column here; the split-in-advance test adds one.
        h.Sql.RunSql("Src", "CREATE TABLE tblDocType (DocTypeID NVARCHAR(20), ImageFolder NVARCHAR(200))
            INSERT INTO tblDocType VALUES ('RODDOCS', '\\srv\img\RODDOCS')
            INSERT INTO tblDocType VALUES ('RODSVQ', '\\srv\img\RODSVQ')
            INSERT INTO tblDocType VALUES ('RODNIB', '\\srv\img\RODNIB')
            CREATE TABLE tblDocuments (IndexID NVARCHAR(20), DocTypeID NVARCHAR(20), FileName NVARCHAR(100), PageCount INT,
                AcquireDate DATETIME, Sequence INT, Description NVARCHAR(200))
            CREATE TABLE tblRedaction (IndexID NVARCHAR(20), DocTypeID NVARCHAR(20), Page INT, X1 INT, X2 INT, Y1 INT, Y2 INT)
            CREATE TABLE tblNewIndex (StartNo NVARCHAR(20), EndNo NVARCHAR(20), ImgPath NVARCHAR(200), Files NVARCHAR(100), Page INT)")
        ' Form is the shared My.Forms default instance, so it keeps its options from the previous
        ' test; each harness resets them to copy with overwrite, keep multi-page sources, no
        ' redaction, no date and no start document.
        h.Form.radCopy.Checked = True
        h.Form.chkDeleteMultipage.Checked = False
        h.Form.chkRedact.Checked = False
        h.Form.txtDate.Text = ""
        h.Form.txtStartDoc.Text = ""
        Return h
    End Function

    ''' <summary>A document of department Recording recorded 7 March 2013 with `pages` Images rows, keyed in ConversionKey to indexID.</summary>
    Private Shared Sub ConvertedDoc(h As JobHarness, docNumber As String, indexID As String, Optional pages As Integer = 0)
        ' MAX(DocID) picks the row just inserted, so documents must be added one call at a time,
        ' and DocIDs follow call order. Every document gets record date 2013-03-07, which is why
        ' the Images assertions expect Recording\2013\Mar\07 even for a source dated 2013-03-08.
        h.Sql.RunSql("Dest", "INSERT INTO Documents (DocNumber, DepartmentID, RecordDateTime) VALUES ('" & docNumber & "', 1, '2013-03-07')
            INSERT INTO ConversionKey (DocID, DocumentID, Department) VALUES ((SELECT MAX(DocID) FROM Documents), '" & indexID & "', 'Recording')")
        ' These 'old.tif' rows count as pages already stored, so a job numbers new pages after
        ' them: with pages:=1 the first new page is 0002.
        For p As Integer = 1 To pages
            h.Sql.RunSql("Dest", "INSERT INTO Images (DocID, PageNumber, FileName) VALUES ((SELECT MAX(DocID) FROM Documents), " & p & ", 'old.tif')")
        Next
    End Sub

    ''' <summary>Writes a TIFF of `pages` pages (libgdiplus pages joined by tiffcp); page k has a black bar k*5 pixels wide on its top rows.</summary>
    Private Shared Sub MakeTiff(tiff As String, pages As Integer)
        Directory.CreateDirectory(Path.GetDirectoryName(tiff))
        Dim parts As New List(Of String)
        For k As Integer = 1 To pages
            parts.Add(tiff & "." & k)
            ' Each page is a white 60x20 bitmap with a black bar k*5 pixels wide over the top 3
            ' rows, so Bar reads 5, 10 and 15 for pages 1 to 3 and page order can be checked after
            ' splitting.
            Using b As New Bitmap(60, 20), g As Graphics = Graphics.FromImage(b), fs As New FileStream(parts.Last(), FileMode.Create)
                g.Clear(Color.White)
                g.FillRectangle(Brushes.Black, 0, 0, k * 5, 3)
                b.Save(fs, Imaging.ImageFormat.Tiff)
            End Using
        Next
        ' The part files are named tiff.1, tiff.2 and so on. tiffcp takes them in order, with the
        ' output last. Every path is quoted because the temporary folder may contain spaces.
        Dim psi As New ProcessStartInfo("tiffcp", String.Join(" ", parts.Concat({tiff}).Select(Function(p) """" & p & """"))) With {.UseShellExecute = False}
        ' Waiting for tiffcp means the multi-page file exists before the test goes on; the part
        ' files are then deleted so only that file is left in the folder.
        Process.Start(psi).WaitForExit()
        parts.ForEach(AddressOf File.Delete)
    End Sub

    ''' <summary>The width of the black bar on the first row of a single-page TIFF (which page of MakeTiff's it is, times 5).</summary>
    Private Shared Function Bar(tiff As String) As Integer
        Using fs As FileStream = File.OpenRead(tiff), b As New Bitmap(fs)
            ' Counts the dark pixels (red below 128) on row 0 of the first frame, which is the bar
            ' width: a page-3 bar gives 15.
            Return Enumerable.Range(0, b.Width).Count(Function(x) b.GetPixel(x, 0).R < 128)
        End Using
    End Function

    ''' <summary>The rectangles of the XMP packet in the TIFF's tag 700 as "x,y,width,height" (read from the first IFD).</summary>
    Private Shared Function Rects(tiff As String) As String()
        ' Reads the TIFF structure by hand instead of through GDI+: bytes 4 to 7 give the offset
        ' of the first IFD, read with BitConverter's byte order.
        Dim b As Byte() = File.ReadAllBytes(tiff)
        Dim ifd As Integer = BitConverter.ToInt32(b, 4)
        ' The IFD starts with a 2-byte entry count, and each entry takes 12 bytes: tag (2), type
        ' (2), count (4) and value or offset (4).
        For e As Integer = 0 To BitConverter.ToUInt16(b, ifd) - 1
            Dim at As Integer = ifd + 2 + e * 12
            ' For tag 700, the count at +4 is the packet's byte length and +8 is its offset; those
            ' bytes are decoded as UTF-8 and handed to RectsOf.
            If BitConverter.ToUInt16(b, at) = 700 Then Return RectsOf(Encoding.UTF8.GetString(b, BitConverter.ToInt32(b, at + 8), BitConverter.ToInt32(b, at + 4)))
        Next
        ' A file without tag 700 gives an empty array; the Images test checks this with
        ' Assert.Empty for a page with no redaction.
        Return {}
    End Function

    Private Shared Function RectsOf(xmp As String) As String()
        Dim ann As XNamespace = "urn:welvovio:annotations/"
        ' Each rectangle element's attributes are joined in x, y, width, height order. A source
        ' box X1=10, X2=30, Y1=2, Y2=12 comes out as "10,2,20,10", because width is X2−X1 and
        ' height is Y2−Y1.
        Return XDocument.Parse(xmp).Descendants(ann + "rectangle").Select(Function(r) r.@x & "," & r.@y & "," & r.@width & "," & r.@height).ToArray()
    End Function

    ''' <summary>
    ''' Four source rows cover the cases: a document already converted with one page, a NIB row, a
    ''' document not yet converted, and one that sorts below the start document and has no source
    ''' file.
    ''' </summary>
    <Fact>
    Public Sub SplitInAdvanceWritesDatedIndexFoldersNumberedAfterExistingPages()
        Using h = NewHarness()
            ConvertedDoc(h, "0130000503", "x", pages:=1)
            Dim src As String = h.Folder & "/source/"
            MakeTiff(src & "RODDOCS/2013/3/7/0130000503.tif", 3)
            MakeTiff(src & "RODNIB/2014/12/31/P-1.tif", 2)
            MakeTiff(src & "RODDOCS/2015/1/5/0130000999.tif", 2)
            ' The ALTER and UPDATE give this job a DocNumber column equal to IndexID.
            h.Sql.RunSql("Src", "INSERT INTO tblDocuments VALUES ('0130000503', 'RODDOCS', '0130000503.tif', 3, '2013-03-07', 1, NULL)
                INSERT INTO tblDocuments VALUES ('P-1', 'RODNIB', 'P-1.tif', 2, '2014-12-31', 1, NULL)
                INSERT INTO tblDocuments VALUES ('0130000999', 'RODDOCS', '0130000999.tif', 2, '2015-01-05', 1, NULL)
                INSERT INTO tblDocuments VALUES ('0120000001', 'RODDOCS', '0120000001.tif', 2, '2013-01-02', 1, NULL)
                ALTER TABLE tblDocuments ADD DocNumber NVARCHAR(20)
                UPDATE tblDocuments SET DocNumber = IndexID")
            ' Only IndexIDs from 0130000000 upward are expected to be split; 0120000001 is below
            ' this start.
            h.Form.txtStartDoc.Text = "0130000000"
            Dim log As String = h.Run("Split multi-page TIFFs in advance")
            Assert.Contains("Split multi-page TIFFs in advance: finished", log)
            ' Pages go into a new folder named after the document, beside the multi-page source.
            Dim folder As String = src & "RODDOCS/2013/3/7/0130000503/"
            ' 0130000503 already has one page in Dest, so its three source pages become 0002 to
            ' 0004, not 0001 to 0003.
            Assert.Equal({"0130000503-0002.tif", "0130000503-0003.tif", "0130000503-0004.tif"}, Directory.GetFiles(folder).Select(AddressOf Path.GetFileName).OrderBy(Function(f) f))
            ' Bars 5, 10 and 15 show that source pages 1 to 3 landed on 0002 to 0004 in order.
            Assert.Equal({5, 10, 15}, {2, 3, 4}.Select(Function(p) Bar(folder & "0130000503-000" & p & ".tif")))
            ' P-1 has no converted document, so its pages are numbered from 0001.
            Assert.Equal({"P-1-0001.tif", "P-1-0002.tif"}, Directory.GetFiles(src & "RODNIB/2014/12/31/P-1").Select(AddressOf Path.GetFileName).OrderBy(Function(f) f))
            Assert.Equal(2, Directory.GetFiles(src & "RODDOCS/2015/1/5/0130000999").Length)
            Assert.False(Directory.Exists(src & "RODDOCS/2013/1/2/0120000001"))
            ' The job records that splitting was done, both in My.Settings and on the form. The
            ' Images tests set this setting to "Yes" to choose the split layout.
            Assert.Equal("Yes", Global.WelvoVio.My.MySettings.Default.SplitTiffsInAdvance)
            Assert.Equal("Yes", h.Form.txtTiffsSplit.Text)
        End Using
    End Sub

    ''' <summary>
    ''' With SplitTiffsInAdvance set, the Images job reads pages from per-document folders.
    ''' tblDocuments rows here have a NULL FileName.
    ''' </summary>
    <Fact>
    Public Sub ImagesInSplitLayoutStorePagesUnderTheConvertedOrImageOnlyDocumentWithRedactions()
        Using h = NewHarness()
            Global.WelvoVio.My.MySettings.Default.SplitTiffsInAdvance = "Yes"
            ' These calls create DocIDs 1, 2 and 3.
            ConvertedDoc(h, "2013-100", "0130000503")
            ' A second converted document, and a third whose page folder is missing (logged).
            ConvertedDoc(h, "2013-101", "0130000504")
            ' No page folder is made for 0130000505, so DocID 3 gets a log row and no Images rows.
            ConvertedDoc(h, "2013-102", "0130000505")
            ' This SVQ instrument becomes InstrumentID 3 and is restricted. Making it the primary
            ' instrument of DocID 2 is what turns that document's page IsRestricted True.
            h.Sql.RunSql("Dest", "INSERT INTO Instruments (Code, Name, DepartmentID, IsRestricted) VALUES ('SVQ', 'Covenant', 2, 1)
                INSERT INTO DocInstruments (DocID, InstrumentID, Book, IsPrimary) VALUES (2, 3, '', 1)")
            Dim src As String = h.Folder & "/source/"
            MakeTiff(src & "RODDOCS/2013/3/7/0130000503/0130000503-0001.tif", 1)
            MakeTiff(src & "RODDOCS/2013/3/7/0130000503/0130000503-0002.tif", 1)
            ' The same IndexID also has an RODSVQ row. Its ConversionKey row is only for
            ' Recording, so the job creates a new SVQ document for it (DocID 4).
            MakeTiff(src & "RODSVQ/2014/1/2/0130000503/0130000503-0001.tif", 1)
            MakeTiff(src & "RODDOCS/2013/3/8/0130000504/0130000504-0001.tif", 1)
            ' The one redaction is on page 2 of the RODDOCS document. Once embedded, it appears as
            ' "10,2,20,10" on 0130000503-0002.tif.
            h.Sql.RunSql("Src", "INSERT INTO tblDocuments VALUES ('0130000503', 'RODDOCS', NULL, 2, '2013-03-07', 1, NULL)
                INSERT INTO tblDocuments VALUES ('0130000503', 'RODSVQ', NULL, 1, '2014-01-02', 1, NULL)
                INSERT INTO tblDocuments VALUES ('0130000504', 'RODDOCS', NULL, 1, '2013-03-08', 1, NULL)
                INSERT INTO tblDocuments VALUES ('0130000505', 'RODDOCS', NULL, 1, '2013-03-09', 1, NULL)
                INSERT INTO tblRedaction VALUES ('0130000503', 'RODDOCS', 2, 10, 30, 2, 12)")
            Dim log As String = h.Run("Images")
            Assert.Contains("Images: finished", log)
            ' Pages counts the stored pages: 2 for DocID 1, 1 for DocID 2, empty for DocID 3 whose
            ' folder was missing, and 1 for the new SVQ document DocID 4 numbered 1300-503.
            Assert.Equal({"1|2013-100|1|2", "2|2013-101|1|1", "3|2013-102|1|", "4|1300-503|2|1"}, h.Rows("SELECT DocID, DocNumber, DepartmentID, Pages FROM Documents ORDER BY DocID"))
            ' The new document gets the IO instrument with Book 1300 and Page 503. The SVQ row of
            ' DocID 2 is unchanged.
            Assert.Equal({"2|||SVQ", "4|1300|503|IO"}, h.Rows("SELECT d.DocID, d.Book, d.Page, n.Code FROM DocInstruments d JOIN Instruments n ON n.InstrumentID = d.InstrumentID"))
            ' One IndexID now maps to two documents, told apart by the Department column.
            Assert.Equal({"1|Recording", "4|SVQ"}, h.Rows("SELECT DocID, Department FROM ConversionKey WHERE DocumentID = '0130000503' ORDER BY DocID"))
            ' Stored folders follow the destination document's record date, not AcquireDate. DocID
            ' 4's page goes under SVQ\1800\Jan\01 although its source row is dated 2014-01-02.
            Assert.Equal({"1|1|0130000503-0001.tif|Recording\2013\Mar\07|False", "1|2|0130000503-0002.tif|Recording\2013\Mar\07|False", "2|1|0130000504-0001.tif|Recording\2013\Mar\07|True",
                          "4|1|0130000503-0001.tif|SVQ\1800\Jan\01|False"}, h.Rows("SELECT DocID, PageNumber, FileName, RelativePath, IsRestricted FROM Images ORDER BY ImageID"))
            Assert.Equal({"3|0130000505|Images|Exception occurred converting images"}, h.Rows("SELECT DocID, DocNumber, ConversionSection, Comment FROM ConversionLog"))
            Dim dest As String = h.Folder & "/res/Images/"
            ' Page 1 had no redaction, so its copy carries no tag 700.
            Assert.Empty(Rects(dest & "Recording/2013/Mar/07/0130000503-0001.tif"))
            Assert.Equal({"10,2,20,10"}, Rects(dest & "Recording/2013/Mar/07/0130000503-0002.tif"))
            Assert.True(File.Exists(dest & "SVQ/1800/Jan/01/0130000503-0001.tif"))
        End Using
    End Sub

    ''' <summary>
    ''' SplitTiffsInAdvance is left empty by the harness, so this job reads whole files by FileName
    ''' and splits the multi-page ones itself.
    ''' </summary>
    <Fact>
    Public Sub ImagesOutsideSplitLayoutStoreEveryPageOfMultiAndSinglePageFiles()
        Using h = NewHarness()
            ' DocID 1 already has one page, so new pages start at 0002.
            ConvertedDoc(h, "2013-100", "0130000503", pages:=1)
            ' A covenant copy as the Documents job stores it: SVQ department, its only instrument row not primary.
            h.Sql.RunSql("Dest", "INSERT INTO Instruments (Code, Name, DepartmentID, IsRestricted) VALUES ('SVQ', 'Covenant', 2, 1)
                INSERT INTO Documents (DocNumber, DepartmentID, RecordDateTime) VALUES ('130000503', 2, '2014-01-02')
                INSERT INTO DocInstruments (DocID, InstrumentID, Book, IsPrimary) VALUES (2, 3, '', 0)")
            ' DocID 3 is created after the covenant copy inserted just above, which is DocID 2.
            ConvertedDoc(h, "2013-101", "0130000504")
            Dim src As String = h.Folder & "/source/"
            MakeTiff(src & "RODDOCS/2013/3/7/0130000503.tif", 3)
            MakeTiff(src & "RODDOCS/2013/3/8/0130000504.tif", 2)
            ' The source row names 'scans\svq.tif', but the file is made straight in the date
            ' folder. The stored name is expected to be svq.tif.
            MakeTiff(src & "RODSVQ/2014/1/2/svq.tif", 1)
            MakeTiff(src & "RODSVQ/2014/1/3/cov.tif", 2)
            h.Sql.RunSql("Src", "INSERT INTO tblDocuments VALUES ('0130000503', 'RODDOCS', '0130000503.tif', 3, '2013-03-07', 1, NULL)
                INSERT INTO tblDocuments VALUES ('0130000503', 'RODSVQ', 'scans\svq.tif', 1, '2014-01-02', 1, NULL)
                INSERT INTO tblDocuments VALUES ('0130000503', 'RODSVQ', 'cov.tif', 2, '2014-01-03', 2, NULL)
                INSERT INTO tblDocuments VALUES ('0130000504', 'RODDOCS', '0130000504.tif', 2, '2013-03-08', 1, NULL)")
            Dim log As String = h.Run("Images")
            Assert.Contains("Images: finished", log)
            ' Pages include the existing page: 1+3 = 4 for DocID 1, 1+2 = 3 for the covenant copy
            ' (svq.tif plus two pages of cov.tif), and 2 for DocID 3.
            Assert.Equal({"1|2013-100|4", "2|130000503|3", "3|2013-101|2"}, h.Rows("SELECT DocID, DocNumber, Pages FROM Documents ORDER BY DocID"))
            ' A single-page source keeps its own file name. Pages split from cov.tif are named
            ' after IndexID 0130000503 and continue at 0002. Every page of the covenant copy is
            ' restricted, even though its instrument row is not primary.
            Assert.Equal({"1|2|0130000503-0002.tif|Recording\2013\Mar\07|False", "1|3|0130000503-0003.tif|Recording\2013\Mar\07|False",
                          "1|4|0130000503-0004.tif|Recording\2013\Mar\07|False", "2|1|svq.tif|SVQ\2014\Jan\02|True",
                          "2|2|0130000503-0002.tif|SVQ\2014\Jan\02|True", "2|3|0130000503-0003.tif|SVQ\2014\Jan\02|True",
                          "3|1|0130000504-0001.tif|Recording\2013\Mar\07|False", "3|2|0130000504-0002.tif|Recording\2013\Mar\07|False"},
                         h.Rows("SELECT DocID, PageNumber, FileName, RelativePath, IsRestricted FROM Images WHERE FileName <> 'old.tif' ORDER BY DocID, PageNumber"))
            Dim dest As String = h.Folder & "/res/Images/"
            ' Bars 5, 10 and 15 confirm that pages 0002 to 0004 hold source pages 1 to 3 in order.
            Assert.Equal({5, 10, 15}, {2, 3, 4}.Select(Function(p) Bar(dest & "Recording/2013/Mar/07/0130000503-000" & p & ".tif")))
            Assert.True(File.Exists(dest & "SVQ/2014/Jan/02/svq.tif"))
        End Using
    End Sub

    ''' <summary>
    ''' The copy options on the Images job (split layout) and the historical index: each target but
    ''' one is new, one exists already ("old"). Copy overwrites it, copy-without-overwrite keeps it,
    ''' both keep the sources; move takes the sources away (the Images job keeps a source whose
    ''' target exists and logs it; the historical index replaces the target).
    ''' </summary>
    <Theory>
    <InlineData("radCopy", "new", "new")>
    <InlineData("radCopySkip", "old", "old")>
    <InlineData("radMove", "old", "new")>
    Public Sub CopyOptionsCopyOverwriteCopySkipOrMove(radio As String, imageTarget As String, historicalTarget As String)
        Using h = NewHarness()
            ' The radio is chosen by name so that one theory covers all three copy options.
            Dim chosen = If(radio = "radMove", h.Form.radMove, If(radio = "radCopySkip", h.Form.radCopySkip, h.Form.radCopy))
            chosen.Checked = True
            Global.WelvoVio.My.MySettings.Default.SplitTiffsInAdvance = "Yes"
            ConvertedDoc(h, "2013-100", "0130000503")
            Dim src As String = h.Folder & "/source/", dest As String = h.Folder & "/res/Images/"
            MakeTiff(src & "RODDOCS/2013/3/7/0130000503/0130000503-0001.tif", 1)
            MakeTiff(src & "RODDOCS/2013/3/7/0130000503/0130000503-0002.tif", 1)
            MakeTiff(src & "1900/Vol1/a.tif", 1)
            ' These targets are written as the text "old" before the run, so whether a job
            ' replaced them can be seen afterwards.
            Directory.CreateDirectory(dest & "Recording/2013/Mar/07")
            File.WriteAllText(dest & "Recording/2013/Mar/07/0130000503-0002.tif", "old")
            Directory.CreateDirectory(dest & "Historical Index/1900/Vol1")
            File.WriteAllText(dest & "Historical Index/1900/Vol1/0001.tif", "old")
            h.Sql.RunSql("Src", "INSERT INTO tblDocuments VALUES ('0130000503', 'RODDOCS', NULL, 2, '2013-03-07', 1, NULL)
                INSERT INTO tblNewIndex VALUES ('1', '5', '1900\Vol1', 'a.tif', 1)")
            ' Both jobs run in one conversion, in list order.
            Dim log As String = h.Run("Historical index", "Images")
            Dim moved As Boolean = radio = "radMove"
            ' A target still holding the text "old" was kept; anything else was written by a job.
            Dim content = Function(f As String) If(File.ReadAllText(f) = "old", "old", "new")
            Assert.Equal(imageTarget, content(dest & "Recording/2013/Mar/07/0130000503-0002.tif"))
            Assert.Equal(historicalTarget, content(dest & "Historical Index/1900/Vol1/0001.tif"))
            ' The "already exists" log line appears exactly when the Images target keeps its old
            ' content, that is, under copy-skip and move.
            Assert.Equal(imageTarget = "old", log.Contains("0130000503-0002.tif image file already exists"))
            Assert.True(File.Exists(dest & "Recording/2013/Mar/07/0130000503-0001.tif"))
            ' Page 0002's source survives under every option: copy keeps sources, and move leaves
            ' a source whose target already existed. The other two sources are gone only under
            ' move.
            Assert.Equal({Not moved, True, Not moved}, {"RODDOCS/2013/3/7/0130000503/0130000503-0001.tif", "RODDOCS/2013/3/7/0130000503/0130000503-0002.tif", "1900/Vol1/a.tif"}.Select(Function(f) File.Exists(src & f)))
            ' Images × Documents is a cross join of 2 rows × 1 document, so COUNT is 2 and
            ' MAX(Pages) is 2. The historical index stores one image, page 1, whichever option is
            ' chosen.
            Assert.Equal({"2|2", "1|1"}, h.Rows("SELECT COUNT(*), MAX(Pages) FROM Images, Documents").Concat(h.Rows("SELECT COUNT(*), MAX(PageNumber) FROM HistoricalIndexImages")))
        End Using
    End Sub

    <Fact>
    Public Sub RedactionsWriteEachPagesBoxesIntoItsImageAndLogIndexIDsWithoutDocumentOnce()
        Using h = NewHarness()
            ' 0128200716 has two boxes on page 1 and one on page 2. 0128200762 never gets a
            ' document. 0199999999 gets a document later.
            h.Sql.RunSql("Src", "INSERT INTO tblRedaction VALUES ('0128200716', 'RODDOCS', 1, 10, 30, 2, 12)
                INSERT INTO tblRedaction VALUES ('0128200716', 'RODDOCS', 1, 40, 50, 0, 5)
                INSERT INTO tblRedaction VALUES ('0128200716', 'RODDOCS', 2, 0, 20, 0, 10)
                INSERT INTO tblRedaction VALUES ('0128200762', 'RODDOCS', 1, 0, 9, 0, 9)
                INSERT INTO tblRedaction VALUES ('0128200762', 'RODDOCS', 2, 0, 9, 0, 9)
                INSERT INTO tblRedaction VALUES ('0199999999', 'RODDOCS', 1, 0, 9, 0, 9)")
            ' The first run happens before any document exists, so each of the three IndexIDs is
            ' logged, once each, whatever its number of boxes.
            Dim noDocument As String = h.Run("Redactions")
            ConvertedDoc(h, "2013-200", "0128200716")
            Dim folder As String = h.Folder & "/res/Images/Recording/2013/Mar/07/"
            For p As Integer = 1 To 2
                MakeTiff(folder & "r-000" & p & ".tif", 1)
                h.Sql.RunSql("Dest", "INSERT INTO Images (DocID, PageNumber, FileName, RelativePath) VALUES (1, " & p & ", 'r-000" & p & ".tif', 'Recording\2013\Mar\07')")
            Next
            ConvertedDoc(h, "2013-201", "0199999999")
            MakeTiff(folder & "s-0001.tif", 1)
            h.Sql.RunSql("Dest", "INSERT INTO Images (DocID, PageNumber, FileName, RelativePath) VALUES (2, 1, 's-0001.tif', 'Recording\2013\Mar\07')")
            ' In the second run only 0128200762 has no document; it adds the fourth log row.
            ' Redacted pages are looked up through Images by DocID, PageNumber and RelativePath.
            Dim log As String = h.Run("Redactions")
            Assert.Contains("Redactions: finished", noDocument)
            Assert.Contains("Redactions: finished", log)
            ' Both boxes of page 1 are kept, in source order: (10,30,2,12) becomes 10,2,20,10 and
            ' (40,50,0,5) becomes 40,0,10,5.
            Assert.Equal({"10,2,20,10", "40,0,10,5"}, Rects(folder & "r-0001.tif"))
            Assert.Equal({"0,0,20,10"}, Rects(folder & "r-0002.tif"))
            ' The box 0,0,20,10 covers the bar, yet Bar still reads 5, so the redaction is stored
            ' as XMP metadata and the pixels are left unchanged.
            Assert.Equal(5, Bar(folder & "r-0002.tif"))
            Assert.Equal({"0,0,9,9"}, Rects(folder & "s-0001.tif"))
            Assert.Equal({"0128200716|Redactions|No document found for redaction on 0128200716", "0128200762|Redactions|No document found for redaction on 0128200762",
                          "0199999999|Redactions|No document found for redaction on 0199999999", "0128200762|Redactions|No document found for redaction on 0128200762"},
                         h.Rows("SELECT DocNumber, ConversionSection, Comment FROM ConversionLog ORDER BY ConversionLogID"))
        End Using
    End Sub

    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Public Sub SplitFromExportListWritesPagesBesideTheSourceAndDeletesItOnlyWhenChecked(deleteMultipage As Boolean)
        Using h = NewHarness()
            h.Form.chkDeleteMultipage.Checked = deleteMultipage
            ' Rows whose DocNumber sorts below 201312-33 are skipped; 201312-30 gets no folder.
            h.Form.txtStartDoc.Text = "201312-33"
            ' The CSV is read through the ODBC text source. Its imagedirectory values name a
            ' network share, while the test makes the files under Folder/source/exports/2013,
            ' where the job's output is checked.
            h.Sql.WriteTextFile("Text", "publicexport.csv", "publicid,instrumentnumber,bookreel,pageframe,pages,imagedirectory,DocNumber" & vbLf &
                                "85847,2013,12,34,2,\\192.168.1.5\exports\2013\85847.tif,201312-34" & vbLf & "99999,2013,12,35,2,\\192.168.1.5\exports\2013\99999.tif,201312-35" & vbLf &
                                "85848,2013,12,30,2,\\192.168.1.5\exports\2013\85848.tif,201312-30" & vbLf & "85850,2013,12,36,1,\\192.168.1.5\exports\2013\85850.tif,201312-36")
            ' 201312-34 already has one page, so its split pages start at 0002. 201312-35 has no
            ' document and starts at 0001.
            ConvertedDoc(h, "201312-34", "k", pages:=1)
            Dim folder As String = h.Folder & "/source/exports/2013/"
            MakeTiff(folder & "85847.tif", 2)
            MakeTiff(folder & "99999.tif", 2)
            ' 85850.tif is not a TIFF. The assertion below shows it is left in place even when
            ' deletion is checked.
            File.WriteAllText(folder & "85850.tif", "not an image")
            Assert.Contains("Split TIFFs from export list: finished", h.Run("Split TIFFs from export list"))
            Assert.Equal({"201312-34-0002.tif", "201312-34-0003.tif"}, Directory.GetFiles(folder & "201312-34").Select(AddressOf Path.GetFileName).OrderBy(Function(f) f))
            Assert.Equal({5, 10}, {2, 3}.Select(Function(p) Bar(folder & "201312-34/201312-34-000" & p & ".tif")))
            ' The multi-page source is removed only when chkDeleteMultipage is checked.
            Assert.Equal(Not deleteMultipage, File.Exists(folder & "85847.tif"))
            Assert.Equal(Not deleteMultipage, File.Exists(folder & "99999.tif"))
            Assert.Equal({5, 10}, {1, 2}.Select(Function(p) Bar(folder & "201312-35/201312-35-000" & p & ".tif")))
            Assert.False(Directory.Exists(folder & "201312-30"))
            Assert.True(File.Exists(folder & "85850.tif"))
        End Using
    End Sub

    <Fact>
    Public Sub NibDocumentsAreNumberedWithLegalAndPagesUnderTheFixedNibFolder()
        Using h = NewHarness()
            ' OAK becomes SubdivisionID 1, which the plat legals reference.
            h.Sql.RunSql("Dest", "INSERT INTO Subdivisions (Code, Name) VALUES ('OAK', 'Oak Park')")
            ' Each source row becomes its own document. Documents are numbered plats first, then
            ' unplats, and by Sequence within an IndexID, so Plan A (Sequence 1) becomes DocID 1
            ' though it was inserted after Plan B.
            h.Sql.RunSql("Src", "CREATE TABLE tblNIBPlatIndex (PlatIndex INT, PlatCode NVARCHAR(20), Block NVARCHAR(20))
                INSERT INTO tblNIBPlatIndex VALUES (1, 'OAK', 'BLOCK123')
                INSERT INTO tblNIBPlatIndex VALUES (2, 'OAK', 'B2')
                CREATE TABLE tblNIBUnplatIndex (UnplatIndex INT, Section NVARCHAR(10), Township NVARCHAR(20), [Range] NVARCHAR(20))
                INSERT INTO tblNIBUnplatIndex VALUES (7, '5', 'T12N', 'R3W')
                INSERT INTO tblNIBUnplatIndex VALUES (8, '6', 'T1N', 'R1W')
                INSERT INTO tblDocuments VALUES ('P-1', 'RODNIB', 'plat-b.tif', 1, '2014-01-02', 2, 'Plan B')
                INSERT INTO tblDocuments VALUES ('P-1', 'RODNIB', 'plat-a.tif', 2, '2014-01-02', 1, 'Plan A')
                INSERT INTO tblDocuments VALUES ('U-7', 'RODNIB', 'unplat.tif', 3, '2014-01-02', 1, 'Survey')
                INSERT INTO tblDocuments VALUES ('P-2', 'RODNIB', 'plat-b.tif', 1, NULL, 1, 'No date')
                INSERT INTO tblDocuments VALUES ('P-2', 'RODNIB', 'plat-b.tif', 1, '2014-01-02', 2, 'Plan C')
                INSERT INTO tblDocuments VALUES ('U-8', 'RODNIB', 'gone.tif', 1, '2014-01-02', 1, 'Gone')
                INSERT INTO tblDocuments VALUES ('U-8', 'RODNIB', 'plat-b.tif', 1, '2014-01-02', 2, 'Survey 2')")
            ' NIB source files sit under Folder/source/year/month/day with no DocTypeID level.
            Dim src As String = h.Folder & "/source/2014/1/2/"
            MakeTiff(src & "plat-a.tif", 2)
            MakeTiff(src & "plat-b.tif", 1)
            MakeTiff(src & "unplat.tif", 3)
            Assert.Contains("NIB documents: finished", h.Run("NIB documents"))
            ' Every NIB document gets department 3, the NIB instrument and the fixed date
            ' 1/1/1800. Pages is 0 for the row with no date (DocID 3) and for the row whose file
            ' gone.tif does not exist (DocID 6).
            Assert.Equal({"1|NIB0000001|3|1/1/1800 12:00:00 AM|2|NIB", "2|NIB0000002|3|1/1/1800 12:00:00 AM|1|NIB", "3|NIB0000003|3|1/1/1800 12:00:00 AM|0|NIB",
                          "4|NIB0000004|3|1/1/1800 12:00:00 AM|1|NIB", "5|NIB0000005|3|1/1/1800 12:00:00 AM|3|NIB", "6|NIB0000006|3|1/1/1800 12:00:00 AM|0|NIB",
                          "7|NIB0000007|3|1/1/1800 12:00:00 AM|1|NIB"},
                         h.Rows("SELECT d.DocID, DocNumber, d.DepartmentID, RecordDateTime, Pages, Code FROM Documents d JOIN DocInstruments i ON i.DocID = d.DocID JOIN Instruments n ON n.InstrumentID = i.InstrumentID ORDER BY d.DocID"))
            ' Block 'BLOCK123' is stored as 'BLOCK12', and section '5' as '05'. Each document gets
            ' one legal carrying its source Description as Notes.
            Assert.Equal({"1|1|BLOCK12||||Plan A", "2|1|BLOCK12||||Plan B", "3|1|B2||||No date", "4|1|B2||||Plan C", "5|||05|T12N|R3W|Survey",
                          "6|||06|T1N|R1W|Gone", "7|||06|T1N|R1W|Survey 2"},
                         h.Rows("SELECT DocID, SubdivisionID, Block, Sec, Twp, Rge, Notes FROM Legals ORDER BY DocID"))
            ' 2+1+1+3+1 = 8 pages are stored, all under NIB\1800\1\1. plat-b.tif is copied once
            ' for each of its three documents.
            Assert.Equal(8, h.Dest("SELECT * FROM Images WHERE RelativePath = 'NIB\1800\1\1'").Rows.Count)
            Dim dest As String = h.Folder & "/res/Images/NIB/1800/1/1/"
            ' File names are the DocNumber plus a page suffix: NIB0000005-0003 is page 3 of
            ' unplat.tif, with bar 15.
            Assert.Equal({5, 10, 5, 5, 5, 10, 15, 5}, {"1-0001", "1-0002", "2-0001", "4-0001", "5-0001", "5-0002", "5-0003", "7-0001"}.Select(Function(f) Bar(dest & "NIB000000" & f & ".tif")))
            ' A row without a date or image file is logged and the next row of its index is still converted.
            Assert.Equal({"3|NIB0000003|Exception occurred converting NIB plat document", "6|NIB0000006|Exception occurred converting NIB unplat document"},
                         h.Rows("SELECT DocID, DocNumber, Comment FROM ConversionLog WHERE Type = 'Exception'"))
        End Using
    End Sub

    <Fact>
    Public Sub HistoricalIndexBuildsAndReusesTheFolderChainAndCopiesNumberedImages()
        Using h = NewHarness()
            ' Two rows share the 1900\Vol1 path, and the last path contains an empty level.
            h.Sql.RunSql("Src", "INSERT INTO tblNewIndex VALUES ('1', '5', '1900\Vol1', 'a.tif', 1)
                INSERT INTO tblNewIndex VALUES ('6', '9', '1900\Vol1', 'b.tif', 2)
                INSERT INTO tblNewIndex VALUES ('1', '3', '1900\Vol2', 'c.tif', 1)
                INSERT INTO tblNewIndex VALUES ('1', '2', '1900\\Vol3', 'd.tif', 1)")
            For Each f As String In {"1900/Vol1/a.tif", "1900/Vol1/b.tif", "1900/Vol2/c.tif", "1900/Vol3/d.tif"}
                MakeTiff(h.Folder & "/source/" & f, 1)
            Next
            Assert.Contains("Historical index: finished", h.Run("Historical index"))
            ' The empty level of "1900\\Vol3" is skipped: Vol3 goes under 1900.
            Assert.Equal({"1|1900|", "2|Vol1|1", "3|Vol2|1", "4|Vol3|1"}, h.Rows("SELECT IndexListingID, Name, ParentID FROM HistoricalIndexListings ORDER BY IndexListingID"))
            ' Source file names are replaced by one running number across the whole job (0001,
            ' 0002, …). PageNumber comes from the Page column. Vol1's listing (ID 2) is reused for
            ' b.tif.
            Assert.Equal({"2|0001.tif|Historical Index\1900\Vol1|1", "2|0002.tif|Historical Index\1900\Vol1|2", "3|0003.tif|Historical Index\1900\Vol2|1"},
                         h.Rows("SELECT IndexListingID, FileName, RelativePath, PageNumber FROM HistoricalIndexImages WHERE IndexImageID < 4 ORDER BY IndexImageID"))
            ' The fourth image's RelativePath is not checked here.
            Assert.Equal({"4|0004.tif|1"}, h.Rows("SELECT IndexListingID, FileName, PageNumber FROM HistoricalIndexImages WHERE IndexImageID = 4"))
            Dim dest As String = h.Folder & "/res/Images/Historical Index/1900/"
            Assert.True({"Vol1/0001.tif", "Vol1/0002.tif", "Vol2/0003.tif", "Vol3/0004.tif"}.All(Function(f) File.Exists(dest & f)))
        End Using
    End Sub

    <Fact>
    Public Sub SplitMultiPageTiffNumbersFromStartPageOrOneAndCallsTheHandlerPerPageBeforeSaving()
        ' A unique temporary folder keeps runs apart; it is deleted in Finally.
        Dim dir As String = Path.Combine(Path.GetTempPath(), "h9split-" & Guid.NewGuid().ToString("N"))
        Try
            MakeTiff(dir & "/in.tif", 3)
            Dim t As New ZENRATORImaging.TIFFUtility
            ' With start page 5 and an output folder, the three pages become A12-0005 to A12-0007.
            t.SplitMultiPageTiff(dir & "\in.tif", "A12", 5, dir & "\A12")
            Assert.Equal({5, 10, 15}, {5, 6, 7}.Select(Function(p) Bar(dir & "/A12/A12-000" & p & ".tif")))
            Dim calls As New List(Of String)
            ' This overload writes into dir itself, and numbering starts at 1 when no start page
            ' is given.
            t.SplitMultiPageTiff(dir & "\in.tif", "B7", dir, Sub(ByRef bmp As Bitmap, doc As String, page As Integer)
                                                                 calls.Add(doc & ":" & page)
                                                                 ' Blackening the last pixel of row 0 makes Bar read
                                                                 ' one more, so 6, 11 and 16 show that the handler's
                                                                 ' changes are saved.
                                                                 bmp.SetPixel(59, 0, Color.Black)
                                                             End Sub)
            ' The handler is called once per page, in page order, with the name passed in.
            Assert.Equal({"B7:1", "B7:2", "B7:3"}, calls)
            Assert.Equal({6, 11, 16}, {1, 2, 3}.Select(Function(p) Bar(dir & "/B7-000" & p & ".tif")))
        Finally
            Directory.Delete(dir, True)
        End Try
    End Sub

    <Fact>
    Public Sub EmbedRedactionsSetsTheXmpPropertyOnlyForABoxWithSize()
        Dim tiff As String = Path.Combine(Path.GetTempPath(), "h9embed-" & Guid.NewGuid().ToString("N") & ".tif")
        MakeTiff(tiff, 1)
        Try
            Using fs As FileStream = File.OpenRead(tiff), bmp As New Bitmap(fs)
                Dim r As New ZENRATOR.ImageRedactions
                ' Here X1=110 is greater than X2=10, so no box is written and the bitmap gets no
                ' property &H2BC (tag 700).
                r.EmbedRedactions(bmp, 110, 10, 20, 70)
                Assert.DoesNotContain(&H2BC, bmp.PropertyIdList)
                r.EmbedRedactions(bmp, 10, 110, 20, 70)
                ' The arguments are X1, X2, Y1, Y2: (10,110,20,70) gives x 10, width 100, y 20,
                ' height 50.
                Assert.Equal({"10,20,100,50"}, RectsOf(Encoding.UTF8.GetString(bmp.GetPropertyItem(&H2BC).Value)))
            End Using
        Finally
            File.Delete(tiff)
        End Try
    End Sub

End Class
