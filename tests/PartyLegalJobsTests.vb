Imports DocuPro.LegalUtil

''' <summary>
''' The Parties, Legals, Related documents, Fix reject images and Fix image-only documents jobs,
''' each run on destination rows seeded as the Documents job leaves them.
''' </summary>
Public Class PartyLegalJobsTests

    ''' <summary>
    ''' Seeds what the Documents job leaves behind: department Recording (ID 1), instrument 871 and, per
    ''' source InstrID, a Documents row (DocID = its position from 1, DocNumber = the InstrID), its
    ''' Recording ConversionKey and a primary DocInstruments row (instrument 871, empty book).
    ''' </summary>
    Friend Shared Sub SeedConvertedDocuments(h As JobHarness, ParamArray instrIds() As String)
        Dim sql As String = "INSERT INTO Departments (Name) VALUES ('Recording')" & vbLf &
            "INSERT INTO Instruments (InstrumentID, Code, Name, DepartmentID) VALUES (871, 'IMG', 'Image only', 1)"
        For i As Integer = 0 To instrIds.Length - 1
            ' DocIDs are given explicitly as position + 1, so ("1001", "1002") makes 1001 DocID 1
            ' and 1002 DocID 2, matching the ConversionKey rows.
            sql &= String.Format(vbLf & "INSERT INTO Documents (DocID, DocNumber, DepartmentID) VALUES ({0}, '{1}', 1)" & vbLf &
                "INSERT INTO ConversionKey (DocID, DocumentID, Department) VALUES ({0}, '{1}', 'Recording')" & vbLf &
                "INSERT INTO DocInstruments (DocID, InstrumentID, Book, IsPrimary) VALUES ({0}, 871, '', 1)", i + 1, instrIds(i))
        Next
        ' All seed rows go in one batch against Dest.
        h.Sql.RunSql("Dest", sql)
    End Sub

    <Fact>
    Public Sub PartiesJobStoresGrantorsAndGranteesInSourceOrderAndAppendsNotes()
        Using h As New JobHarness()
            SeedConvertedDocuments(h, "1001", "1002")
            h.Sql.RunSql("Dest", "UPDATE Documents SET Notes = 'Old note' WHERE DocID = 2")
            ' GTOR and DTOR rows are expected as PartyType 1, GTEE and SP rows as PartyType 2, and
            ' 'O' rows go to Notes. The 9999 row has no converted document and leaves neither a
            ' party nor a log row.
            h.Sql.RunSql("Src", "CREATE TABLE tblParty (InstrID NVARCHAR(20), TCode NVARCHAR(10), Name NVARCHAR(100), Sequence INT)
                INSERT INTO tblParty VALUES ('1001', 'GTOR', 'SMITH JOHN', 2)
                INSERT INTO tblParty VALUES ('1001', 'DTOR', 'ADAMS  ANN', 1)
                INSERT INTO tblParty VALUES ('1001', 'GTOR', '***', 3)
                INSERT INTO tblParty VALUES ('1001', 'GTOR', 'BAKER BOB', 4)
                INSERT INTO tblParty VALUES ('1001', 'SP', 'FIRST BANK', 2)
                INSERT INTO tblParty VALUES ('1001', 'GTEE', 'JONES MARY', 1)
                INSERT INTO tblParty VALUES ('1002', 'GTEE', 'CITY OF X', 1)
                INSERT INTO tblParty VALUES ('1002', 'O', 'SEE PLAT', 2)
                INSERT INTO tblParty VALUES ('1002', 'O', 'AMENDED', 1)
                INSERT INTO tblParty VALUES ('1001', 'O', 'RE-RECORDED', 5)
                INSERT INTO tblParty VALUES ('9999', 'GTOR', 'NOT CONVERTED', 1)")
            Assert.Contains("Parties: finished", h.Run("Parties"))
            ' SortOrder is renumbered within each type by Sequence. The '***' row (Sequence 3) is
            ' dropped, so the Sequence 4 party gets SortOrder 3.
            Assert.Equal({"1|1|ADAMS ANN|1", "1|1|SMITH JOHN|2", "1|1|BAKER BOB|3", "1|2|JONES MARY|1", "1|2|FIRST BANK|2", "2|2|CITY OF X|1"},
                         h.Rows("SELECT DocID, PartyType, Name, SortOrder FROM Parties ORDER BY DocID, PartyType, SortOrder"))
            ' Notes are added in Sequence order after an existing note, each on a new line:
            ' AMENDED (Sequence 1) comes before SEE PLAT.
            Assert.Equal({"RE-RECORDED", "Old note" & Environment.NewLine & "AMENDED" & Environment.NewLine & "SEE PLAT"},
                         h.Rows("SELECT Notes FROM Documents ORDER BY DocID"))
            ' The double space in a name is collapsed and logged with the original value; '***' is
            ' logged as not a name.
            Assert.Equal({"Cleaned text|ADAMS  ANN", "Name: not a name, party not stored|***"},
                         h.Rows("SELECT Comment, OriginalValue FROM ConversionLog ORDER BY ConversionLogID"))
        End Using
    End Sub

    <Fact>
    Public Sub LegalsJobStoresQuarterCallsAndOneLegalPerPlattedLot()
        Using h As New JobHarness()
            SeedConvertedDocuments(h, "1001", "1002")
            ' DocID 1 already has a legal with LegalSort 1, so new legals continue at 2.
            h.Sql.RunSql("Dest", "INSERT INTO Subdivisions (Code, Name) VALUES ('OAK', 'Oak Hills')
                INSERT INTO Legals (DocID, Legal, LegalSort) VALUES (1, 'existing', 1)")
            h.Sql.RunSql("Src", "CREATE TABLE tblPropUnplat (InstrID NVARCHAR(20), QCode NVARCHAR(10), Section NVARCHAR(5), Township NVARCHAR(5), Range NVARCHAR(5),
                    Quarter NVARCHAR(10), NorthE BIT, NorthW BIT, SouthE BIT, SouthW BIT, GovLot NVARCHAR(10), Parcel NVARCHAR(20), Note NVARCHAR(100),
                    Consider MONEY, Sequence INT, TimeStamp DATETIME)
                CREATE TABLE tblPropPlat (InstrID NVARCHAR(20), PlatCode NVARCHAR(10), Block NVARCHAR(10), LotUnit1 NVARCHAR(10), LotUnit2 NVARCHAR(10),
                    Parcel NVARCHAR(20), Note NVARCHAR(100), Consider MONEY, Sequence INT, TimeStamp DATETIME)
                INSERT INTO tblPropUnplat VALUES ('1001', 'Q', '5', '12N', ' 34W', 'SW', 1, 0, 1, 0, '3', 'P-77', 'by survey', 0, 1, NULL)
                INSERT INTO tblPropUnplat VALUES ('1001', 'Q', '15', '12N', '34W', 'MW', 1, 1, 1, 1, NULL, NULL, NULL, 0, 2, NULL)
                INSERT INTO tblPropUnplat VALUES ('1001', 'Q', '16', '12N', '34W', 'QNE', 0, 0, 0, 1, NULL, NULL, NULL, 0, 3, NULL)
                INSERT INTO tblPropUnplat VALUES ('1001', 'Q', '17', '12N', '34W', 'NE', 0, 0, 0, 0, NULL, NULL, NULL, 0, 4, NULL)
                INSERT INTO tblPropPlat VALUES ('1002', 'OAK', '2', '3', '5', NULL, NULL, 0, 1, NULL)
                INSERT INTO tblPropPlat VALUES ('1002', 'OAK', ' 4', '7', NULL, NULL, NULL, 0, 2, NULL)
                INSERT INTO tblPropPlat VALUES ('1002', 'OAK', '6', '2-A', '2-B', NULL, NULL, 0, 3, NULL)")
            Assert.Contains("Legals: finished", h.Run("Legals"))
            ' Section '5' becomes '05' and Range ' 34W' is trimmed. SW with the NorthE and SouthE
            ' flags becomes "NE4SW4, SE4SW4". GovLot goes into Custom1, and the Note and Parcel go
            ' into Notes. MW and QNE are kept as given, and NE with no flags becomes NE4.
            Assert.Equal({"1|||||existing||1", "1|05|12N|34W|3|NE4SW4, SE4SW4|by survey" & Environment.NewLine & "PARCEL: P-77|2",
                          "1|15|12N|34W||MW||3", "1|16|12N|34W||QNE||4", "1|17|12N|34W||NE4||5"},
                         h.Rows("SELECT DocID, Sec, Twp, Rge, Custom1, Legal, Notes, LegalSort FROM Legals WHERE DocID = 1 ORDER BY LegalSort"))
            ' LegalCompare holds the PatternProvider pattern of the legal text as an Int64.
            Dim key As Long = New PatternProvider(ResolutionModes.Default).GetPattern("NE4SW4, SE4SW4").ToInt64()
            Assert.Equal(key, h.Dest("SELECT LegalCompare FROM Legals WHERE LegalSort = 2").Rows(0)(0))
            ' Lots 3 to 5 give three legals. Block ' 4' is trimmed. For the lot pair '2-A' and
            ' '2-B' only 2-A is stored.
            Assert.Equal({"2|1|2|3|1", "2|1|2|4|2", "2|1|2|5|3", "2|1|4|7|4", "2|1|6|2-A|5"},
                         h.Rows("SELECT DocID, SubdivisionID, Block, Lot, LegalSort FROM Legals WHERE DocID = 2 ORDER BY LegalSort"))
            ' Only values that were trimmed are logged, each with the original and the new value.
            Assert.Equal({"1|1001|Legals|Cleaned text| 34W|34W", "2|1002|Legals|Cleaned text| 4|4"},
                         h.Rows("SELECT DocID, DocNumber, ConversionSection, Comment, OriginalValue, NewValue FROM ConversionLog ORDER BY ConversionLogID"))
        End Using
    End Sub

    <Fact>
    Public Sub RelatedDocumentsJobLinksConvertedDocumentOrKeepsNumber()
        Using h As New JobHarness()
            SeedConvertedDocuments(h, "1001", "1002")
            ' The four rows cover a converted target, an unconverted target, a NULL target and an
            ' unconverted source.
            h.Sql.RunSql("Src", "CREATE TABLE tblReferral (InstrFromID NVARCHAR(20), InstrToID NVARCHAR(20))
                INSERT INTO tblReferral VALUES ('1002', '1001')
                INSERT INTO tblReferral VALUES ('1001', '777')
                INSERT INTO tblReferral VALUES ('1002', NULL)
                INSERT INTO tblReferral VALUES ('888', '1001')")
            Assert.Contains("Related documents: finished", h.Run("Related documents"))
            ' A link to a converted document stores its DocID; a link to an unconverted one keeps
            ' only the number 777.
            Assert.Equal({"2|1|", "1||777"}, h.Rows("SELECT DocID, RelatedDocID, RelatedDocNumber FROM RelatedDocs ORDER BY RelatedDocsID"))
            ' A NULL target is logged under its source document. A source that was never converted
            ' is logged with DocID 0 and the target as the original value.
            Assert.Equal({"2|1002||RelatedDocs", "0|888|1001|RelatedDocs"},
                         h.Rows("SELECT DocID, DocNumber, OriginalValue, ConversionSection FROM ConversionLog WHERE Comment = 'Related document link not stored'"))
        End Using
    End Sub

    <Fact>
    Public Sub FixRejectImagesMovesImagesToCorrectedDocumentAndDeletesRejected()
        Using h As New JobHarness()
            SeedConvertedDocuments(h, "1001", "1002", "1003")
            ' DocID 3's ConversionKey is moved to department Vitals. The assertions show that its
            ' reject row leaves it and its image unchanged.
            h.Sql.RunSql("Dest", "UPDATE ConversionKey SET Department = 'Vitals' WHERE DocID = 3
                INSERT INTO Images (DocID, PageNumber, FileName) VALUES (2, 1, 'a.tif')
                INSERT INTO Images (DocID, PageNumber, FileName) VALUES (3, 1, 'b.tif')
                INSERT INTO CorrectingRejects (DocumentID, CorrectedDocID) VALUES ('1002', 1)
                INSERT INTO CorrectingRejects (DocumentID, CorrectedDocID) VALUES ('1003', 1)")
            Assert.Contains("Fix reject images: finished", h.Run("Fix reject images"))
            ' a.tif now belongs to the corrected DocID 1, and DocID 2 is deleted together with its
            ' instrument row.
            Assert.Equal({"1|a.tif", "3|b.tif"}, h.Rows("SELECT DocID, FileName FROM Images ORDER BY FileName"))
            Assert.Equal({"1", "3"}, h.Rows("SELECT DocID FROM Documents ORDER BY DocID"))
            Assert.Equal({"1", "3"}, h.Rows("SELECT DocID FROM DocInstruments ORDER BY DocID"))
        End Using
    End Sub

    <Fact>
    Public Sub FixImageOnlyDocsTakesNumberBookAndPageFromImageName()
        Using h As New JobHarness()
            SeedConvertedDocuments(h, "1001", "1002")
            ' DocID 2 already has Book B7. The assertions show it keeps its number and book
            ' although its image name has the same shape as DocID 1's.
            h.Sql.RunSql("Dest", "UPDATE DocInstruments SET Book = 'B7' WHERE DocID = 2
                INSERT INTO Images (DocID, PageNumber, FileName) VALUES (1, 1, 'SVQ123_45-0001.tif')
                INSERT INTO Images (DocID, PageNumber, FileName) VALUES (2, 1, 'SVQ9_9-0001.tif')")
            Assert.Contains("Fix image-only documents: finished", h.Run("Fix image-only documents"))
            ' From 'SVQ123_45-0001.tif', DocID 1 gets number SVQ123-45, book SVQ123 and page 45.
            Assert.Equal({"1|SVQ123-45|SVQ123|45", "2|1002|B7|"},
                         h.Rows("SELECT d.DocID, DocNumber, Book, Page FROM Documents d JOIN DocInstruments i ON i.DocID = d.DocID ORDER BY d.DocID"))
        End Using
    End Sub

End Class
