''' <summary>
''' Runs the Instruments, Subdivisions and Customers conversion jobs end to end against seeded
''' source tables, then checks the destination rows and the ConversionLog entries each job writes.
''' Each test seeds the Src catalog through the harness's Sql, runs one job by its entry name, and
''' expects "&lt;job&gt;: finished" in the returned log text before reading the destination back. In
''' the expected strings the selected columns are joined by '|', and a NULL or empty value leaves
''' nothing between the bars. The theory drops the job's own destination table so that every write
''' fails, which shows each failure is logged and the job still finishes.
''' </summary>
Public Class ReferenceDataTests

    <Fact>
    Public Sub InstrumentsJobStoresOneInstrumentPerCode()
        Using h As New JobHarness()
            ' Only INSTR rows are instruments, so the PAY row must be ignored; the doubled space
            ' in 'Warranty  Deed' tests text cleaning and the NULL description tests the fallback
            ' to the code.
            h.Sql.RunSql("Src", "CREATE TABLE tblCode (CodeType NVARCHAR(20), TCode NVARCHAR(20), Description NVARCHAR(100))
                INSERT INTO tblCode VALUES ('INSTR', 'WD', 'Warranty  Deed')
                INSERT INTO tblCode VALUES ('INSTR', 'MTG', 'Mortgage')
                INSERT INTO tblCode VALUES ('INSTR', 'QC', NULL)
                INSERT INTO tblCode VALUES ('PAY', 'CA', 'Cash')")
            Dim log As String = h.Run("Instruments")
            Assert.Contains("Instruments: finished", log)
            ' Three INSTR codes give three rows, sorted by code: WD's name collapses to a single
            ' space, QC takes its own code as its name, and CA, typed PAY, is absent.
            Assert.Equal({"MTG|Mortgage", "QC|QC", "WD|Warranty Deed"}, h.Rows("SELECT Code, Name FROM Instruments ORDER BY Code"))
            ' The cleaned name and the empty description (named by its code) are logged.
            Assert.Equal({"|Warranty  Deed|Warranty Deed|Cleaned text", "QC||QC|Name: empty description, the code is used as the name"},
                         h.Rows("SELECT DocNumber, OriginalValue, NewValue, Comment FROM ConversionLog WHERE ConversionSection = 'Instruments' ORDER BY ConversionLogID"))
        End Using
    End Sub

    <Fact>
    Public Sub SubdivisionsJobStoresPropertyCodesAndPlatCodesNotAmongThem()
        Using h As New JobHarness()
            ' OAK is in both tables, so the plat row for OAK must not add a second subdivision;
            ' only PINE comes from the plat index, and ' Elm Park ' tests trimming.
            h.Sql.RunSql("Src", "CREATE TABLE tblPropertyCodes (PropertyID NVARCHAR(20), Description NVARCHAR(100))
                CREATE TABLE tblNIBPlatIndex (PlatIndex INT, PlatCode NVARCHAR(20), Description NVARCHAR(100))
                INSERT INTO tblPropertyCodes VALUES ('OAK', 'Oak Hills')
                INSERT INTO tblPropertyCodes VALUES ('ELM', ' Elm Park ')
                INSERT INTO tblNIBPlatIndex VALUES (1, 'OAK', 'Oak Hills Plat')
                INSERT INTO tblNIBPlatIndex VALUES (2, 'PINE', 'Pine Acres')")
            Assert.Contains("Subdivisions: finished", h.Run("Subdivisions"))
            ' OAK keeps the property-code name 'Oak Hills', not the plat's 'Oak Hills Plat', so a
            ' property code takes precedence over a plat code with the same value.
            Assert.Equal({"ELM|Elm Park", "OAK|Oak Hills", "PINE|Pine Acres"}, h.Rows("SELECT Code, Name FROM Subdivisions ORDER BY Code"))
        End Using
    End Sub

    <Fact>
    Public Sub CustomersJobCleansEachFieldAndGoesOnAfterAFailingRow()
        Using h As New JobHarness()
            ' The second payee's name is only blanks, which makes its row fail; the third has a
            ' trailing space in its city and ChargeAccount '0'.
            h.Sql.RunSql("Src", "CREATE TABLE tblCshPayees (Name NVARCHAR(100), MailAddress1 NVARCHAR(100), MailAddress2 NVARCHAR(100), MailCity NVARCHAR(50),
                  MailState NVARCHAR(20), MailPostalCode NVARCHAR(20), Telephone NVARCHAR(30), FaxNumber NVARCHAR(30), EMail NVARCHAR(100),
                  ChargeAccount NVARCHAR(10), AltName NVARCHAR(50))
                INSERT INTO tblCshPayees VALUES ('Abc  Title', '1 Main St', 'Suite 2', 'Salem', 'OR', '97301', '555-1234', '555-9999', 'a@b.c', 'Y', 'ABC')
                INSERT INTO tblCshPayees VALUES ('  ', '2 Oak St', NULL, NULL, NULL, NULL, NULL, NULL, NULL, 'N', NULL)
                INSERT INTO tblCshPayees VALUES ('Bob Roe', NULL, NULL, 'Eugene ', NULL, NULL, NULL, NULL, NULL, '0', 'BR')")
            Assert.Contains("Customers: finished", h.Run("Customers"))
            ' Only two customers are stored because the blank-named row fails; ChargeAccount 'Y'
            ' gives Credit True and '0' gives False, Debit is False for both, Contact is empty and
            ' AltName becomes ExternalID.
            Assert.Equal({"Abc Title|1 Main St|Suite 2|Salem|OR|97301|555-1234|555-9999|a@b.c||True|False|ABC", "Bob Roe|||Eugene|||||||False|False|BR"},
                         h.Rows("SELECT Name, Address1, Address2, City, State, Zip, Phone, Fax, Email, Contact, Credit, Debit, ExternalID FROM Customers ORDER BY CustomerID"))
            Dim logs As String() = h.Rows("SELECT OriginalValue, NewValue, Comment, Type FROM ConversionLog WHERE ConversionSection = 'Customers' ORDER BY ConversionLogID")
            Assert.Contains("Abc  Title|Abc Title|Cleaned text|Validation", logs)
            Assert.Contains("Eugene |Eugene|Cleaned text|Validation", logs)
            ' The failing row logs an Exception with empty original and new values, and its
            ' comment ends with the raw two-space name.
            Assert.Contains("||Exception occurred processing customer record for   |Exception", logs)
        End Using
    End Sub

    ''' <summary>A store that fails (here: the destination lacks the table) is logged under the job's section and the rows go on.</summary>
    <Theory>
    <InlineData("Instruments", "CREATE TABLE tblCode (CodeType NVARCHAR(20), TCode NVARCHAR(20), Description NVARCHAR(100)) INSERT INTO tblCode VALUES ('INSTR', 'WD', 'Deed') INSERT INTO tblCode VALUES ('INSTR', 'MTG', 'Mortgage')")>
    <InlineData("Subdivisions", "CREATE TABLE tblPropertyCodes (PropertyID NVARCHAR(20), Description NVARCHAR(100)) CREATE TABLE tblNIBPlatIndex (PlatCode NVARCHAR(20), Description NVARCHAR(100)) INSERT INTO tblPropertyCodes VALUES ('OAK', 'Oak') INSERT INTO tblPropertyCodes VALUES ('ELM', 'Elm')")>
    <InlineData("Customers", "CREATE TABLE tblCshPayees (Name NVARCHAR(100), MailAddress1 NVARCHAR(100), MailAddress2 NVARCHAR(100), MailCity NVARCHAR(50), MailState NVARCHAR(20), MailPostalCode NVARCHAR(20), Telephone NVARCHAR(30), FaxNumber NVARCHAR(30), EMail NVARCHAR(100), ChargeAccount NVARCHAR(10), AltName NVARCHAR(50)) INSERT INTO tblCshPayees (Name) VALUES ('Ann') INSERT INTO tblCshPayees (Name) VALUES ('Bob')")>
    Public Sub StoreFailureIsLoggedUnderTheJobsSection(job As String, source As String)
        Using h As New JobHarness()
            h.Sql.RunSql("Src", source)
            ' The destination table has the same name as the job, so dropping it makes the write
            ' of each of the two seeded source rows fail; in Subdivisions the plat index is empty,
            ' which leaves only OAK and ELM.
            h.Sql.RunSql("Dest", "DROP TABLE " & job)
            Assert.Contains(job & ": finished", h.Run(job))
            ' Two entries are expected because each case seeds exactly two rows and each row's
            ' failed write is logged once.
            Assert.Equal(2, h.Dest("SELECT * FROM ConversionLog WHERE Type = 'Exception' AND ConversionSection = '" & job & "' AND Comment LIKE 'Exception occurred writing%'").Rows.Count)
        End Using
    End Sub

End Class
