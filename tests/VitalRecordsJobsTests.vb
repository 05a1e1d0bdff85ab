Imports System.Data.Odbc
Imports System.Data.SqlClient
Imports ConversionStorage.Domain
Imports WelvoVio
Imports WelvoVio.Validators

Public Class VitalRecordsJobsTests

    ''' <summary>
    ''' The instruments' DepartmentID values 2, 3 and 4 assume the departments take identity values
    ''' in insertion order from 1, so that Birth, Death and Marriage line up with BC, DC and ML.
    ''' </summary>
    Private Shared Sub SeedVitalReferenceRows(h As JobHarness)
        h.Sql.RunSql("Dest", "INSERT INTO Departments (Name) VALUES ('Recording')
            INSERT INTO Departments (Name) VALUES ('Birth')
            INSERT INTO Departments (Name) VALUES ('Death')
            INSERT INTO Departments (Name) VALUES ('Marriage')
            INSERT INTO Instruments (Code, Name, DepartmentID) VALUES ('BC', 'BIRTH CERTIFICATE', 2)
            INSERT INTO Instruments (Code, Name, DepartmentID) VALUES ('DC', 'DEATH CERTIFICATE', 3)
            INSERT INTO Instruments (Code, Name, DepartmentID) VALUES ('ML', 'Marriage License', 4)")
    End Sub

    ' The program maps no birth/death source column, so only the Key filter and the row count
    ' reach the destination: per row a certificate document, its key, instrument, event and person row.
    ' Deaths queries Death.txt and Births and deaths DEATH.txt; one file serves both.
    <Theory>
    <InlineData("Births", 2, 0)>
    <InlineData("Deaths", 0, 1)>
    <InlineData("Births and deaths", 2, 1)>
    Public Sub BirthAndDeathJobsStoreOneCertificatePerRowSkippingKeyRows(entry As String, births As Integer, deaths As Integer)
        Using h As New JobHarness()
            SeedVitalReferenceRows(h)
            ' The literal 'KEY' rows are the ones the jobs skip: BIRTH.txt yields B1 and B2 and
            ' DEATH.txt yields only D1, which matches the counts 2 and 1 in the InlineData.
            h.Sql.WriteTextFile("Text", "BIRTH.txt", "Key" & vbLf & "KEY" & vbLf & "B1" & vbLf & "B2" & vbLf)
            h.Sql.WriteTextFile("Text", "DEATH.txt", "Key" & vbLf & "D1" & vbLf & "KEY" & vbLf)
            Dim log As String = h.Run(entry)
            Assert.Contains(entry & ": finished", log)
            ' Inner joins to the department, instrument, ConversionKey and BirthAndDeath rows mean
            ' that a document missing any of them drops out of the list; each row also counts its
            ' type-1 events and its own log entries.
            Dim rows = h.Dest("SELECT d.DocID, dep.Name AS Dept, i.Name AS Inst, di.IsPrimary, k.Department AS KeyDept,
                    bd.RecordType, bd.LastName, (SELECT COUNT(*) FROM EventLogs e WHERE e.DocID = d.DocID AND e.EventType = 1) AS Events,
                    (SELECT COUNT(*) FROM ConversionLog c WHERE c.DocID = d.DocID) AS Logs
                FROM Documents d JOIN Departments dep ON dep.DepartmentID = d.DepartmentID
                JOIN DocInstruments di ON di.DocID = d.DocID JOIN Instruments i ON i.InstrumentID = di.InstrumentID
                JOIN ConversionKey k ON k.DocID = d.DocID JOIN BirthAndDeath bd ON bd.DocID = d.DocID ORDER BY d.DocID").Rows.Cast(Of DataRow).ToList()
            ' Births are expected before deaths in DocID order, for example 2 births and 1 death
            ' give Birth, Birth, Death; the same list must match the department, the key's
            ' department and the record type.
            Dim expected = Enumerable.Repeat("Birth", births).Concat(Enumerable.Repeat("Death", deaths)).ToList()
            Assert.Equal(expected, rows.Select(Function(r) r("Dept").ToString()))
            Assert.Equal(expected, rows.Select(Function(r) r("KeyDept").ToString()))
            Assert.Equal(expected, rows.Select(Function(r) r("RecordType").ToString()))
            ' The instrument name is derived from the department, for example 'Birth' gives 'BIRTH
            ' CERTIFICATE', which matches the seeded BC and DC names.
            Assert.Equal(expected.Select(Function(t) t.ToUpperInvariant() & " CERTIFICATE"), rows.Select(Function(r) r("Inst").ToString()))
            Assert.All(rows, Sub(r)
                                 Assert.True(CBool(r("IsPrimary")))
                                 Assert.Equal(1, CInt(r("Events")))
                                 ' No name column is mapped, so the last name must be NULL or
                                 ' empty.
                                 Assert.True(IsDBNull(r("LastName")) OrElse r("LastName").ToString() = "")
                                 ' each row's own logs (its empty document number at least), stamped with its DocID
                                 Assert.True(CInt(r("Logs")) > 0)
                             End Sub)
            ' Together with the joined list above, an equal total proves that no document was
            ' stored without its key, instrument or BirthAndDeath row.
            Assert.Equal(births + deaths, CInt(h.Dest("SELECT COUNT(*) FROM Documents").Rows(0)(0)))
            ' Every log entry these jobs write must be stamped with a real DocID, never NULL or 0.
            Assert.Equal(0, CInt(h.Dest("SELECT COUNT(*) FROM ConversionLog WHERE DocID IS NULL OR DocID = 0").Rows(0)(0)))
        End Using
    End Sub

    ' The given SQL names no table: the job fails with the driver's message and the run goes on.
    <Fact>
    Public Sub MarriageLicensesJobFailsReadablyAndTheNextConversionRuns()
        Using h As New JobHarness()
            ' The text file exists, so the failure must come from the job's SQL and not from a
            ' missing file.
            h.Sql.WriteTextFile("Text", "MARRIAGE.txt", "GROOMLAST" & vbLf & "Doe" & vbLf)
            ' Two entries run in one call, so the second shows that a failing job does not stop
            ' the run.
            Dim log As String = h.Run("Marriage licenses", "Fix reject images")
            ' Single requires exactly one failure line for this job; splitting on both CRLF and LF
            ' accepts either line ending.
            Dim failure As String = log.Split({vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries).Single(Function(l) l.Contains("Marriage licenses failed: "))
            ' The message must be the driver's own text, which is recognised by its '[SQL Server]'
            ' marker.
            Assert.Contains("[SQL Server]", failure)
            Assert.Contains("Fix reject images: finished", log)
            ' The failed job stores no document.
            Assert.Equal(0, CInt(h.Dest("SELECT COUNT(*) FROM Documents").Rows(0)(0)))
        End Using
    End Sub

    ' Witnesses and the officiant are stored only when named; party dates take a Date or US text, and
    ' an unreadable one is left empty rather than failing the party.
    <Fact>
    Public Sub MarriageValidatorsKeepOnlyNamedWitnessesAndReadPartyDatesLeniently()
        Dim logs As New List(Of ConversionLog)
        Dim officiant As New MarriageWitnessesValidator()
        officiant.setWitnessType(MarriageWitnessesValidator.Type.Officient)
        ' A name of only whitespace counts as no name, so Validate returns Nothing even though a
        ' title is set.
        officiant.setFullName(" " & vbTab, True, logs, Nothing)
        officiant.setTitle("Pastor", True, logs, Nothing)
        Assert.Null(officiant.Validate())
        ' Once named, the officiant validates, and the double space in the name is collapsed.
        officiant.setFullName("Ann  Lee", True, logs, Nothing)
        Assert.Equal("Ann Lee", officiant.Validate().FullName)
        Dim party As New MarriagePartiesValidator()
        party.setDOB(New Date(1970, 5, 1))
        ' A date given as text is read as US month/day/year, so '3/15/1999' is March 15.
        party.setDateEnded("3/15/1999")
        Assert.Equal(New Date(1970, 5, 1), party.Validate().DOB.Value)
        Assert.Equal(New Date(1999, 3, 15), party.Validate().DateEnded.Value)
        ' Unreadable text gives no date instead of an exception, and it also replaces the date set
        ' earlier.
        party.setDateEnded("unknown")
        Assert.Null(party.Validate().DateEnded)
    End Sub

    ' The per-row work on a text-catalog row with the GROOM* columns modMain names.
    <Fact>
    Public Sub ProcessMarriageLicenseStoresDocumentLicenseGroomAndHisParents()
        Using h As New JobHarness()
            SeedVitalReferenceRows(h)
            ' Only GROOM columns exist, so the bride, witness and officiant fields stay unmapped.
            h.Sql.WriteTextFile("Text", "MARRIAGE.txt",
                "GROOMFIRST,GROOMMIDDLE,GROOMLAST,GROOMSSN,GROOMRACE,GROOMDOB,GROOMBP,GROOMMNUMBER,GROOMPMEDATE,GROOMADDRESS,GROOMCITY,GROOMSTATE,GROOMCOUNTY" & vbLf &
                "John,Quincy,Doe,123-45-6789,W,5/1/1970,Springfield IL,2,3/15/1999,12 Elm St,Shelbyville,IN,Shelby" & vbLf)
            ' ProcessMarriageLicense is called directly here, outside a job run, so the storage
            ' library's shared connection string is set to the destination catalog first.
            ConversionStorage.Database.ConnectionString = h.Sql.SqlConnectionString("Dest")
            Dim logs As New List(Of ConversionLog)
            Dim licID As String
            Using conText As New OdbcConnection(h.Sql.OdbcConnectionString()), conDest As New SqlConnection(h.Sql.SqlConnectionString("Dest"))
                conText.Open()
                conDest.Open()
                ' The text catalog is read through ODBC, as the jobs read it, and the reader is
                ' moved onto the single data row before the call.
                Using cmd As New OdbcCommand("SELECT * FROM MARRIAGE.txt", conText), dr As OdbcDataReader = cmd.ExecuteReader()
                    Assert.True(dr.Read())
                    ' It returns the new license's ID as text, which is compared with LicenseID
                    ' below.
                    licID = modMain.ProcessMarriageLicense(dr, conDest, 1, 1, logs)
                End Using
            End Using
            ' The in-memory list stays empty; the bride failure checked below goes to the
            ' ConversionLog table instead.
            Assert.Empty(logs)
            Dim doc = h.Dest("SELECT d.DocID, d.DocNumber, d.RecordDateTime, dep.Name AS Dept, i.Name AS Inst FROM Documents d JOIN Departments dep ON dep.DepartmentID = d.DepartmentID
                LEFT JOIN DocInstruments di ON di.DocID = d.DocID LEFT JOIN Instruments i ON i.InstrumentID = di.InstrumentID").Rows.Cast(Of DataRow).Single()
            Assert.Equal("Marriage", doc("Dept").ToString())
            Assert.Equal("Marriage License", doc("Inst").ToString())
            Dim lic = h.Dest("SELECT LicenseID, DocID, RecordedDocID, LicenseNumber, RecordedDate FROM MarriageLicenses").Rows.Cast(Of DataRow).Single()
            ' The license number is text (none mapped: empty, not "0"); the license keeps it and the document's date.
            Assert.Equal("", doc("DocNumber").ToString())
            ' The license copies the document's number and its record date.
            Assert.Equal({doc("DocNumber").ToString(), doc("RecordDateTime")}, {lic("LicenseNumber").ToString(), lic("RecordedDate")})
            Assert.Equal(CInt(licID), CInt(lic("LicenseID")))
            Assert.Equal(CInt(doc("DocID")), CInt(lic("DocID")))
            ' DocID and RecordedDocID both point to the single new document.
            Assert.Equal(CInt(doc("DocID")), CInt(lic("RecordedDocID")))
            ' The bride's columns are unmapped: only the groom is stored.
            Dim groom = h.Dest("SELECT * FROM MarriageParties").Rows.Cast(Of DataRow).Single()
            Assert.Equal(CInt(licID), CInt(groom("LicenseID")))
            Assert.Equal(CInt(MarriagePartiesValidator.Type.Groom), CInt(groom("PartyType")))
            ' GROOMBP fills both POB and Birthplace.
            Assert.Equal({"John", "Quincy", "Doe", "123-45-6789", "Springfield IL", "Springfield IL", "12 Elm St", "Shelbyville", "IN", "Shelby"},
                         {"FirstName", "MiddleName", "LastName", "SSN", "POB", "Birthplace", "Street", "City", "State", "ResidenceCounty"}.Select(Function(c) groom(c).ToString()))
            Assert.Equal(New Date(1970, 5, 1), CDate(groom("DOB")))
            ' GROOMPMEDATE '3/15/1999' becomes DateEnded and GROOMDOB '5/1/1970' becomes DOB, both
            ' read as US text.
            Assert.Equal(New Date(1999, 3, 15), CDate(groom("DateEnded")))
            Dim parents = h.Dest("SELECT PartyID, ParentType FROM MarriagePartyParents ORDER BY ParentType").Rows.Cast(Of DataRow).ToList()
            ' Two parent rows, of types 1 and 2, are created for the groom even though no parent
            ' columns exist.
            Assert.Equal({1, 2}, parents.Select(Function(p) CInt(p("ParentType"))))
            Assert.All(parents, Sub(p) Assert.Equal(CInt(groom("PartyID")), CInt(p("PartyID"))))
            ' No witness or officiant name is mapped, so none validates.
            Assert.Equal(0, CInt(h.Dest("SELECT COUNT(*) FROM MarriageWitnesses").Rows(0)(0)))
            Dim logged = h.Dest("SELECT DocID, Comment, Type FROM ConversionLog").Rows.Cast(Of DataRow).ToList()
            ' The bride, who has no columns, fails to write and is logged as an Exception under
            ' this document's DocID, while the groom and the witnesses log nothing.
            Assert.Contains(logged, Function(l) l("Comment").ToString() = "Exception occurred writing marriage bride/party one record" AndAlso
                                                 l("Type").ToString() = "Exception" AndAlso CInt(l("DocID")) = CInt(doc("DocID")))
            Assert.DoesNotContain(logged, Function(l) l("Comment").ToString().Contains("groom") OrElse l("Comment").ToString().Contains("witness"))
        End Using
    End Sub

End Class
