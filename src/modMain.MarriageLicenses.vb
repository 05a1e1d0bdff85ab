' Converts one marriage-license row read from an ODBC source into destination records: a document
' with its instrument, a marriage license, two parties with their parents, and two witnesses plus
' an officiant. ProcessMarriageLicense drives each row in a fixed order. It inserts the document
' first, hands the new document ID to ProcessMainMarriageValidator for the license fields, stores
' the license and reads back its ID, then passes both IDs to ProcessMarriagePartiesFromMainData.
' That method runs the bride, groom and witness steps in turn. All steps share one ConversionLog
' list and one log template; the list is stamped with the current document ID, stored and cleared
' at several points so no entry is written twice.
Imports System.Data.SqlClient
Imports ConversionStorage.Domain

Partial Module modMain

    ''' <summary>
    ''' Handles one source row and returns licID, which stays Nothing if anything fails before the
    ''' license ID is read back. The caller owns logs and passes it in; this method leaves it empty
    ''' on return because the final flush always clears it. count and total are used only for the
    ''' progress message.
    ''' </summary>
    Public Function ProcessMarriageLicense(ByVal dr As Odbc.OdbcDataReader, ByVal conDest As SqlConnection, count As Integer, total As Integer, logs As List(Of ConversionLog)) As String
        ' This validator takes the license number and recorded date early, but it is replaced
        ' later by the one ProcessMainMarriageValidator builds.
        Dim lic As New MarriageLicensesValidator
        ' Stays 0 until InsertDocRecord returns, so log entries from a failure before the insert
        ' carry document ID 0.
        Dim docID As Integer = 0
        ' Copied from the cleaned license number so the exception handler can still name the
        ' record after the Try block's locals are out of scope; it stays empty if the failure
        ' comes before that copy.
        Dim docNum As String = String.Empty
        ' Set only after the license row is stored; it is the value this method returns and the
        ' key the party and witness rows use.
        Dim licID As Nullable(Of Integer) = Nothing
        ' Shared template handed to every setter that can log. It starts with only the Marriage
        ' section set and gets the license number below, so entries made from it can be traced to
        ' this record.
        Dim logTemplate As New ConversionLog With {.ConversionSection = GlobalMethods.ConversionSections.Marriage.ToString}
        Try


            Dim doc As New DocumentsValidator

            ' The license number is kept as text, not parsed as a number, and cleaned before use;
            ' cleanText receives the log list and template so it can record what it changed.
            Dim licenseNumber As String = GetDataField(dr, "") ' Varchar not numeric
            licenseNumber = cleanText(licenseNumber, logs, logTemplate)
            lic.setLicenseNumber(licenseNumber)

            ' Set before any later setter logs, so every entry made from the template after this
            ' point carries the license number.
            logTemplate.DocNumber = licenseNumber

            ' The same cleaned number serves as the document number, tying the document row to the
            ' license.
            doc.setDocNumber(licenseNumber)
            docNum = licenseNumber

            'Record Date = INDATE
            lic.setRecordedDate(GetDataField(dr, ""), DATE_FORMAT_TIME, DEFAULT_DATE, True, logs, logTemplate)
            ' The document gets its own recording date-time through the same format and fallback
            ' date used for the license.
            doc.setRecordingDateTime(GetDataField(dr, ""), DATE_FORMAT_TIME, DEFAULT_DATE, True, logs, logTemplate)

            'DEPARTMENT
            ' The department is looked up by name in the destination database, so that name must
            ' already exist there.
            Dim deptid = GetDepartmentID(conDest, "Marriage")
            ' The ID from the lookup is passed on as returned, without a check here.
            doc.setDepartmentID(deptid)

            'INSTRUMENT
            doc.setInstrumentName(conDest, "Marriage License", True, logs, logTemplate)
            'BOOK	= BOOK/PAGE BOOK portion
            doc.setBook(GetDataField(dr, ""), logs, logTemplate)
            'PAGE	= BOOK/PAGE PAGE portion
            doc.setPage(GetDataField(dr, ""), logs, logTemplate)
            'VOLUME
            doc.setVolume(GetDataField(dr, ""), logs, logTemplate)

            ' Validate and store the document
            Dim newDoc = doc.Validate(logs)

            ' Increment processed count
            GlobalMethods.UpdateStatus("Converting Marriage License" & newDoc.DocNum, count, total, False)

            ' The document must be inserted before anything else is stored, because its ID is
            ' stamped on the logs and set as both DocID and RecordedDocID of the license.
            docID = InsertDocRecord(conDest, newDoc)
            ' The instrument row is stored only when the insert gave a positive ID. The license
            ' steps below still run when it did not, using that same docID.
            If docID > 0 Then ConversionStorage.DataController.DocumentInstruments.StoreDocumentInstrument(doc.ValidateDocInstrument(docID))

            ' Flushes the document-stage entries with the new docID before the license validator
            ' adds its own, so each batch is stored once under the right ID.
            If logs.Any Then
                For Each logItem In logs
                    logItem.DocID = docID
                Next
                ConversionStorage.DataController.ConversionLogProvider.StoreConversionLogs(logs)
                logs.Clear()
            End If


            ' Finally insert the Marriage License record
            lic = ProcessMainMarriageValidator(dr, docID, conDest, logTemplate, logs)
            ' That validator is a new one: the license number and recorded date read above are set on it again.
            lic.setLicenseNumber(licenseNumber)
            ' Unlike the first call, no log list or template is given here, so this second read of
            ' the date is not tied to the shared log.
            lic.setRecordedDate(GetDataField(dr, ""), DATE_FORMAT_TIME, DEFAULT_DATE, True, Nothing, Nothing)

            ' Validate turns the collected values into the domain object that is stored next.
            Dim newLic As ConversionStorage.Domain.MarriageLicense = lic.Validate

            ConversionStorage.DataController.MarriageLicense.StoreLicenses(newLic)
            ' Read only after the store, because the license row must exist before its ID can key
            ' the parties and witnesses; calling this earlier would attach them to another
            ' license.
            licID = GlobalMethods.GetNewRecordID(conDest, "MarriageLicenses")
            ' The document number is passed on only so the party and witness steps can name the
            ' record in their exception entries.
            ProcessMarriagePartiesFromMainData(dr, conDest, docID, docNum, logTemplate, logs, licID)

        Catch ex As Exception
            'clear object so we dont waste time storing empty record, move to next one
            logTemplate = New ConversionLog
            ' A fresh log replaces the template, so the exception entry does not carry fields left
            ' over from earlier setters. It takes docID and docNum as they stood when the failure
            ' happened. For example, if cleanText throws, the entry holds DocID 0 and an empty
            ' DocNumber.
            logTemplate.DocID = docID
            logTemplate.DocNumber = docNum
            logTemplate.OriginalValue = String.Empty
            logTemplate.NewValue = String.Empty
            logTemplate.Exception = ex.Message
            logTemplate.InnerException = String.Empty
            logTemplate.Comment = "Exception occurred writing marriage license record"
            logTemplate.ConversionSection = GlobalMethods.ConversionSections.Marriage.ToString
            logTemplate.Type = GlobalMethods.EventType.Exception.ToString
            logs.Add(logTemplate)
        End Try

        ' Final flush. It catches the exception entry above and any entries the party, groom and
        ' witness steps added, since those steps only add to the list and never store it. They are
        ' stamped with the document ID (0 if the failure came before the document insert).
        If logs.Any Then
            For Each logItem In logs
                logItem.DocID = docID
            Next
            ConversionStorage.DataController.ConversionLogProvider.StoreConversionLogs(logs)
            logs.Clear()
        End If

        ' licID is Nothing here when the license was never stored, and the function returns that.
        Return licID ' basically the RecordNumber(DocNum) of the recorded document
    End Function
    ''' <summary>
    ''' Builds the license validator from one row's main license columns and ties it to the document
    ''' ID already inserted. Before returning, it stores and clears the entries its setters added,
    ''' stamped with iDocID. The caller only has to validate and store the returned object.
    ''' </summary>
    Public Function ProcessMainMarriageValidator(ByVal dr As Odbc.OdbcDataReader, iDocID As Integer, conDest As SqlConnection, logTemplate As ConversionLog, logs As List(Of ConversionLog)) As MarriageLicensesValidator
        'Main license data
        Dim marriage As New MarriageLicensesValidator

        'RecordNumber - set in new marriage license validator, none here
        marriage.setDocID(iDocID)
        ' Both IDs take the same value, so the license points at the document row for its own
        ' record.
        marriage.setRecordedDocID(iDocID) 'Record Number is marriage license the marriage license document id, and the document id
        'RecordedBy
        marriage.setRecordedBy(GetDataField(dr, ""), conDest, logs, logTemplate)
        'RecordedByTitle
        marriage.setRecordedByTitle(GetDataField(dr, ""), logs, logTemplate)
        'APPYELDATE
        marriage.setApplicationDate(GetDataField(dr, ""), DATE_FORMAT, Nothing, True, logs, logTemplate)
        'MARRIEDDATE
        marriage.setMarrigeDate(GetDataField(dr, ""), DATE_FORMAT, Nothing, True, logs, logTemplate)
        'AUTHORIZEDBY
        marriage.setCeremonyPerformedBy(GetDataField(dr, ""), True, logs, logTemplate)
        'CEREMONYTYPE
        marriage.setCeremonyType(GetDataField(dr, ""), True, logs, logTemplate)
        'CEREMONYCOUNTY
        marriage.setCeremonyCounty(GetDataField(dr, ""), True, logs, logTemplate)
        'CEREMONYCITY
        marriage.setCeremonyCity(GetDataField(dr, ""), True, logs, logTemplate)
        'CEREMONYSTATE
        marriage.setCeremonyState(GetDataField(dr, ""), conDest, logs, logTemplate)
        'MARRIAGETYPE
        marriage.setMarriageType(GetDataField(dr, ""), True, logs, logTemplate)
        'MARRIAGELOCATION
        marriage.setMarriageLocation(GetDataField(dr, ""), True, logs, logTemplate)
        'ISSUEDDATE
        marriage.setIssueDate(GetDataField(dr, ""), DATE_FORMAT, Nothing, True, logs, logTemplate)
        'ISSUEDBY
        marriage.setIssuedBy(GetDataField(dr, ""), conDest, logs, logTemplate)
        'ISSUEDCNTY
        marriage.setIssuedByCounty(GetDataField(dr, ""), True, logs, logTemplate)
        'ISSUEDTITLE
        marriage.setIssuedByTitle(GetDataField(dr, ""), True, logs, logTemplate)
        'RESIDENCESTREET
        marriage.setResidenceStreet(GetDataField(dr, ""), True, logs, logTemplate)
        'RESIDENCECITY
        marriage.setResidenceCity(GetDataField(dr, ""), True, logs, logTemplate)
        'RESIDENCESTATE / PARTY1RESSTATE - This data lives in here
        marriage.setResidenceState(GetDataField(dr, ""), conDest, logs, logTemplate)
        'RESIDENCEZIP
        marriage.setResidenceZip(GetDataField(dr, ""), True, logs, logTemplate)
        'MAILTOSTREET
        marriage.setMailToStreet(GetDataField(dr, ""), True, logs, logTemplate)
        'MAILTOTITLE
        marriage.setMailToCity(GetDataField(dr, ""), True, logs, logTemplate)
        'MAILTOSTATE
        marriage.setMailToState(GetDataField(dr, ""), conDest, logs, logTemplate)
        'MAILTOZIP
        marriage.setMailToZip(GetDataField(dr, ""), True, logs, logTemplate)
        'RETURNEDDATE
        marriage.setReturnedDate(GetDataField(dr, ""), DATE_FORMAT, DEFAULT_DATE, True, logs, logTemplate)
        'RETURNEDBY
        marriage.setReturnedBy(GetDataField(dr, ""), conDest, logs, logTemplate)
        'RETURNEDBYTITLE
        marriage.setReturnedByTitle(GetDataField(dr, ""), True, logs, logTemplate)
        'MARITALSTATUS
        marriage.setMaritalStatus(GetDataField(dr, ""), True, logs, logTemplate)
        'FIVEDAYWAIVER
        marriage.setFiveDayWaiver(GetDataField(dr, ""), logs, logTemplate)
        'HADCOUNCELING
        marriage.setHadCounceling(GetDataField(dr, ""))
        'RELATED
        marriage.setAreApplicantsRelated(GetDataField(dr, ""), logs, logTemplate)
        'RELATEDHOW
        marriage.setHowRelated(GetDataField(dr, ""), True, logs, logTemplate)
        ' Entries are stored here and not left to the caller, so the caller's final flush only
        ' sees what the later steps add.
        If logs.Any Then
            For Each logItem In logs
                logItem.DocID = iDocID
            Next
            ConversionStorage.DataController.ConversionLogProvider.StoreConversionLogs(logs)
            logs.Clear()
        End If

        ' Returned without calling Validate, so the caller can still set more values before
        ' validating.
        Return marriage
    End Function

    ''' <summary>
    ''' Runs the three steps in a fixed order with the same license ID. Each step has its own Try,
    ''' so a failure in the bride step still lets the groom and witness steps run.
    ''' </summary>
    Public Sub ProcessMarriagePartiesFromMainData(ByVal dr As Odbc.OdbcDataReader, conDest As SqlConnection, iDocID As Integer, _
                                                    docNumToLog As String, logTemplate As ConversionLog, logs As List(Of ConversionLog), _
                                                    licenseId As Nullable(Of Integer))

        ' Bride must finish before the groom starts, because each step reads the newest
        ' MarriageParties ID right after its own store to link that party's parents.
        processBridePartyOneData(dr, conDest, iDocID, docNumToLog, logTemplate, logs, licenseId)
        processGroomPartyTwoData(dr, conDest, iDocID, docNumToLog, logTemplate, logs, licenseId)
        processWitnessData(dr, conDest, iDocID, docNumToLog, logTemplate, logs, licenseId)
    End Sub

    ''' <summary>
    ''' Stores the bride as party one, then her father and mother linked to the party ID read back
    ''' after that store. A failure after the party store leaves the party without parents and adds
    ''' one exception entry to logs for the caller to flush.
    ''' </summary>
    Public Sub processBridePartyOneData(ByVal dr As Odbc.OdbcDataReader, _
                                        conDest As SqlConnection, _
                                        iDocID As Integer, _
                                        docNumToLog As String, _
                                        logTemplate As ConversionLog, _
                                        logs As List(Of ConversionLog), licenseId As Nullable(Of Integer))
        ' Any exception below becomes a single log entry instead of reaching
        ' ProcessMarriagePartiesFromMainData.
        Try

            ' marriage parties
            Dim parties As New List(Of MarriageParty)
            ' Marriage Party Parents
            Dim partyParents As New List(Of MarriagePartyParent)

            'Party 1
            Dim vp1 As New MarriagePartiesValidator
            ' licenseId may be Nothing when called this way; it is passed to the validator
            ' unchanged.
            vp1.setLicenseID(licenseId)
            'PARTYTYPE
            vp1.setType(MarriagePartiesValidator.Type.Bride)
            'PARTY1NAME  - Last, First Middle - 
            vp1.setFirstName(GetDataField(dr, ""), True, logs, logTemplate)
            ' First, middle and last name are set one after another from separate reads.
            vp1.setMiddleName(GetDataField(dr, ""), True, logs, logTemplate)
            vp1.setLastName(GetDataField(dr, ""), True, logs, logTemplate)
            'SUFFIX
            vp1.setSuffix(GetDataField(dr, ""), True, logs, logTemplate)
            'PARTY1AKA	
            vp1.setAltFirstName(GetDataField(dr, ""), True, logs, logTemplate)
            ' The alternate names follow the same three-part split as the main name.
            vp1.setAltMiddleName(GetDataField(dr, ""), True, logs, logTemplate)
            vp1.setAltLastName(GetDataField(dr, ""), True, logs, logTemplate)
            'PARTY1SSN9
            vp1.setSSN(GetDataField(dr, ""), True, logs, logTemplate)
            'BIRTHNAME
            vp1.setBirthName(GetDataField(dr, ""), True, logs, logTemplate)
            'MAIDENNAME
            vp1.setMaidenName(GetDataField(dr, ""), True, logs, logTemplate)
            'PARTY1POB	
            vp1.setPOB(GetDataField(dr, ""), True, logs, logTemplate)
            'BIRTHPLACE
            vp1.setBirthplace(GetDataField(dr, ""), True, logs, logTemplate)
            'PARTY1RESSTREET	
            vp1.setStreet(GetDataField(dr, ""), True, logs, logTemplate)
            'PARTY1RESSCITY
            vp1.setCity(GetDataField(dr, ""), True, logs, logTemplate)
            'PARTY1RESSSTATE
            vp1.setState(GetDataField(dr, ""), conDest, True, logs, logTemplate)
            'PARTY1RESSZIP
            vp1.setZip(GetDataField(dr, ""), True, logs, logTemplate)
            'PARTY1RESSCOUNTY
            vp1.setResidenceCounty(GetDataField(dr, ""), True, logs, logTemplate)
            'PARTY1PRVLICENSECITY	
            vp1.setPrevMarriageLocation(GetDataField(dr, ""), True, logs, logTemplate)
            'PARTY1PRVLICENSEDATE
            vp1.setApproximateEndDate(GetDataField(dr, ""), True, logs, logTemplate)
            'PARTY1FELONYLOC	
            vp1.setFelonyLocation(GetDataField(dr, ""), True, logs, logTemplate)
            'PARTY1FELONYCRTTYPE	
            vp1.setCourtType(GetDataField(dr, ""), True, logs, logTemplate)
            'PARTY1FELONYDESC
            vp1.setProofDescription(GetDataField(dr, ""), True, logs, logTemplate)
            'PARTY1DOB	
            vp1.setDOB(GetDataField(dr, ""))

            'PARTY1DATEENDED	
            If Not IsDBNull(dr.Item("")) Then
                ' Set only when the column is not DBNull, so a null end date leaves the field
                ' unset, and the value is converted with getDataFieldAsDateTime.
                vp1.setDateEnded(getDataFieldAsDateTime(dr, ""))
            End If

            ' The party is validated and stored alone in a one-item list, so the ID read right
            ' after refers to this row.
            Dim newParty1 As MarriageParty = vp1.Validate
            parties.Add(newParty1)

            ' This store must come before GetNewRecordID, or the parents would be linked to an
            ' older party.
            ConversionStorage.DataController.MarriageParty.StoreMarriageParties(parties)

            ' store the marriage party parents
            Dim partyID = GetNewRecordID(conDest, "MarriageParties")

            ' father p1 
            Dim partyParent1FatherVal As New MarriagePartyParentsValidator

            ' Both parents share the party ID just read back, which links them to this bride.
            partyParent1FatherVal.setPartyID(partyID)
            ' Father and mother differ only in their type and in the columns they read.
            partyParent1FatherVal.setType(MarriagePartyParentsValidator.Type.Father)
            ' Parent name and place of birth are the only two fields set on each parent.
            partyParent1FatherVal.setFullName(GetDataField(dr, ""), True, logs, logTemplate)
            ' Unlike the name, the place of birth is resolved with the destination connection.
            partyParent1FatherVal.setPOB(GetDataField(dr, ""), conDest, logs, logTemplate)

            ' Validate is called after all four setters, so the parent object holds every value
            ' set above.
            Dim partyParent1Father As MarriagePartyParent = partyParent1FatherVal.Validate
            ' Parents are collected and stored together after both are built, so a failure
            ' building the mother also keeps the father from being stored.
            partyParents.Add(partyParent1Father)

            ' mother p1 
            Dim partyParent1MotherVal As New MarriagePartyParentsValidator

            ' Same party ID as the father.
            partyParent1MotherVal.setPartyID(partyID)
            ' Mother type distinguishes this row from the father row under the same party.
            partyParent1MotherVal.setType(MarriagePartyParentsValidator.Type.Mother)
            ' The mother's name comes from its own column read.
            partyParent1MotherVal.setFullName(GetDataField(dr, ""), True, logs, logTemplate)
            ' Resolved against the destination connection like the father's place of birth.
            partyParent1MotherVal.setPOB(GetDataField(dr, ""), conDest, logs, logTemplate)

            ' Validated only after all of its fields are set.
            Dim partyParent1Mother As MarriagePartyParent = partyParent1MotherVal.Validate
            ' With both parents in the list, the single store call below writes them together.
            partyParents.Add(partyParent1Mother)

            ' Both parents are written in one call.
            If partyParents.Any Then
                ' The stored parents refer to the party ID read back after the bride was stored.
                ConversionStorage.DataController.MarriagePartyParent.StoreMarriagePartyParents(partyParents)
            End If

        Catch ex As Exception
            ' A new log is built instead of using the template, so only the fields set here
            ' describe the failure.
            Dim newLog As New ConversionLog
            ' Carries the document ID passed in, tying the entry to the same document as the
            ' license.
            newLog.DocID = iDocID
            ' The license number passed down, so the entry can be traced to its record.
            newLog.DocNumber = docNumToLog
            ' No original or new value applies to an exception entry, so both are left empty.
            newLog.OriginalValue = String.Empty
            ' Empty for the same reason as OriginalValue.
            newLog.NewValue = String.Empty
            ' Only the exception message is kept; the inner exception is not read.
            newLog.Exception = ex.Message
            ' Left empty because the inner exception is not recorded.
            newLog.InnerException = String.Empty
            ' The comment names the bride step so this entry can be told apart from the groom and
            ' witness failures.
            newLog.Comment = "Exception occurred writing marriage bride/party one record"
            ' Filed under Parties, not Marriage, separating it from license-level failures.
            newLog.ConversionSection = GlobalMethods.ConversionSections.Parties.ToString
            ' Marks the entry as an exception event.
            newLog.Type = GlobalMethods.EventType.Exception.ToString
            ' Only added to the list; ProcessMarriageLicense stores it in its final flush.
            logs.Add(newLog)
        End Try


    End Sub

    ''' <summary>
    ''' Mirrors the bride step for the groom as party two, with its own parents, but several columns
    ''' come from module-level field-name variables instead of literal names.
    ''' </summary>
    Public Sub processGroomPartyTwoData(ByVal dr As Odbc.OdbcDataReader, _
                                        conDest As SqlConnection, _
                                        iDocID As Integer, _
                                        docNumToLog As String, _
                                        logTemplate As ConversionLog, _
                                        logs As List(Of ConversionLog), licenseId As Nullable(Of Integer))
        ' Failures become one log entry, so the witness step still runs after this one.
        Try


            ' marriage parties
            Dim parties As New List(Of MarriageParty)
            ' Marriage Party Parents
            Dim partyParents As New List(Of MarriagePartyParent)
            'Party 2
            Dim vp2 As New MarriagePartiesValidator
            ' Same license ID as the bride, so both parties attach to one license.
            vp2.setLicenseID(licenseId)
            'PARTYTYPE
            vp2.setType(MarriagePartiesValidator.Type.Groom)
            'PARTY1NAME  - Last, First Middle - 
            vp2.setFirstName(GetDataField(dr, marriageParty2FirstNameField), True, logs, logTemplate)
            ' Middle and last name come from the party-two field-name variables.
            vp2.setMiddleName(GetDataField(dr, marriageParty2MiddleNameField), True, logs, logTemplate)
            ' The last name comes from a party-two field-name variable too.
            vp2.setLastName(GetDataField(dr, marriageParty2LastNameField), True, logs, logTemplate)
            'SUFFIX
            vp2.setSuffix(GetDataField(dr, ""), True, logs, logTemplate)
            'PARTY1AKA	
            vp2.setAltFirstName(GetDataField(dr, ""), True, logs, logTemplate)
            ' The alternate names are set from separate reads, like the bride's.
            vp2.setAltMiddleName(GetDataField(dr, ""), True, logs, logTemplate)
            ' The third alternate-name part is read like the first two.
            vp2.setAltLastName(GetDataField(dr, ""), True, logs, logTemplate)
            'PARTY1SSN9
            vp2.setSSN(GetDataField(dr, marriageParty2SSNField), True, logs, logTemplate)
            'BIRTHNAME
            vp2.setBirthName(GetDataField(dr, ""), True, logs, logTemplate)
            'MAIDENNAME
            vp2.setMaidenName(GetDataField(dr, ""), True, logs, logTemplate)
            'PARTY1POB	
            vp2.setPOB(GetDataField(dr, "GROOMBP"), True, logs, logTemplate)
            'BIRTHPLACE
            vp2.setBirthplace(GetDataField(dr, "GROOMBP"), True, logs, logTemplate)
            'PARTY1RESSTREET	
            vp2.setStreet(GetDataField(dr, marriageParty2StreetField), True, logs, logTemplate)
            'PARTY1RESSCITY
            vp2.setCity(GetDataField(dr, marriageParty2CityField), True, logs, logTemplate)
            'PARTY1RESSSTATE
            vp2.setState(GetDataField(dr, marriageParty2StateField), conDest, True, logs, logTemplate)
            'PARTY1RESSZIP
            vp2.setZip(GetDataField(dr, ""), True, logs, logTemplate)
            'PARTY1RESSCOUNTY
            vp2.setResidenceCounty(GetDataField(dr, marriageParty2ResidenceCountyField), True, logs, logTemplate)
            'PARTY1PRVLICENSECITY	
            vp2.setPrevMarriageLocation(GetDataField(dr, ""), True, logs, logTemplate)
            'PARTY1PRVLICENSEDATE
            vp2.setApproximateEndDate(GetDataField(dr, ""), True, logs, logTemplate)
            'PARTY1FELONYLOC	
            vp2.setFelonyLocation(GetDataField(dr, ""), True, logs, logTemplate)
            'PARTY1FELONYCRTTYPE	
            vp2.setCourtType(GetDataField(dr, ""), True, logs, logTemplate)
            'PARTY1FELONYDESC
            vp2.setProofDescription(GetDataField(dr, ""), True, logs, logTemplate)
            'PARTY1DOB	
            vp2.setDOB(GetDataField(dr, marriageParty2DOBField))

            'PARTY1DATEENDED	
            If Not IsDBNull(dr.Item(marriageParty2DateEndedField)) Then
                ' Set only for a non-null column, like the bride's, but the value is passed as
                ' GetDataField returns it, not through getDataFieldAsDateTime.
                vp2.setDateEnded(GetDataField(dr, marriageParty2DateEndedField))
            End If

            ' Validated and stored alone so the ID read back next belongs to the groom.
            Dim newParty2 As MarriageParty = vp2.Validate
            parties.Add(newParty2)

            ' Must run before GetNewRecordID so the parents attach to the groom and not the bride.
            ConversionStorage.DataController.MarriageParty.StoreMarriageParties(parties)

            ' store the marriage party parents
            Dim partyID = GetNewRecordID(conDest, "MarriageParties")

            ' father p2 
            Dim partyParent2FatherVal As New MarriagePartyParentsValidator

            ' Both groom parents take this ID.
            partyParent2FatherVal.setPartyID(partyID)
            ' Typed as father; the mother below differs only in type and columns.
            partyParent2FatherVal.setType(MarriagePartyParentsValidator.Type.Father)
            ' Name read for the groom's father.
            partyParent2FatherVal.setFullName(GetDataField(dr, ""), True, logs, logTemplate)
            ' Place of birth resolved with the destination connection.
            partyParent2FatherVal.setPOB(GetDataField(dr, ""), conDest, logs, logTemplate)

            ' Validated after all four setters.
            Dim partyParent2Father As MarriagePartyParent = partyParent2FatherVal.Validate
            ' Held in the list until the mother is built.
            partyParents.Add(partyParent2Father)

            ' mother p2 
            Dim partyParent2MotherVal As New MarriagePartyParentsValidator

            ' Same party ID as the groom's father.
            partyParent2MotherVal.setPartyID(partyID)
            ' Mother type under the same party.
            partyParent2MotherVal.setType(MarriagePartyParentsValidator.Type.Mother)
            ' Name read for the groom's mother.
            partyParent2MotherVal.setFullName(GetDataField(dr, ""), True, logs, logTemplate)
            ' Resolved like the father's place of birth.
            partyParent2MotherVal.setPOB(GetDataField(dr, ""), conDest, logs, logTemplate)

            ' Validated after all four setters.
            Dim partyParent2Mother As MarriagePartyParent = partyParent2MotherVal.Validate
            ' The second parent, so the list holds both when the store runs.
            partyParents.Add(partyParent2Mother)

            ' Both groom parents are written in one call.
            If partyParents.Any Then
                ' The stored parents refer to the groom's party ID.
                ConversionStorage.DataController.MarriagePartyParent.StoreMarriagePartyParents(partyParents)
            End If

        Catch ex As Exception
            ' Same shape as the bride's exception entry; only the comment differs.
            Dim newLog As New ConversionLog
            ' Stamped with the document ID passed in.
            newLog.DocID = iDocID
            ' Names the record by license number.
            newLog.DocNumber = docNumToLog
            ' No original value applies to an exception entry.
            newLog.OriginalValue = String.Empty
            ' No new value applies to an exception entry.
            newLog.NewValue = String.Empty
            ' Only the exception message is kept.
            newLog.Exception = ex.Message
            ' The inner exception is not recorded.
            newLog.InnerException = String.Empty
            ' Names the groom step in the entry.
            newLog.Comment = "Exception occurred writing marriage groom/party two record"
            ' Filed under Parties.
            newLog.ConversionSection = GlobalMethods.ConversionSections.Parties.ToString
            ' Marks the entry as an exception event.
            newLog.Type = GlobalMethods.EventType.Exception.ToString
            ' Left in the list for the caller's final flush.
            logs.Add(newLog)
        End Try


    End Sub

    ''' <summary>
    ''' Builds up to three witness rows for the license: two plain witnesses typed None and an
    ''' officiant that also carries a title. A validator that returns Nothing is left out, and the
    ''' rest are stored in one call.
    ''' </summary>
    Public Sub processWitnessData(dr As Odbc.OdbcDataReader, conDest As SqlConnection, _
                          iDocID As Integer, _
                          docNumToLog As String, _
                          logTemplate As ConversionLog, _
                          logs As List(Of ConversionLog), licenseId As Nullable(Of Integer))
        ' Failures here become a log entry, which the caller's final flush stores.
        Try

            'Witness data 1 & 2
            Dim witnesses As New List(Of MarriageWitness)

            ' Each witness gets its own validator, so values do not carry over between them.
            Dim witness1 As New MarriageWitnessesValidator()
            witness1.setLicenseID(licenseId)
            'NA
            witness1.setWitnessType(MarriageWitnessesValidator.Type.None)
            'WITNESS1 NAME
            witness1.setFullName(GetDataField(dr, ""), True, logs, logTemplate)
            'WITNESS1STREET
            witness1.setStreet(GetDataField(dr, ""), True, logs, logTemplate)
            'WITNESS1CITY
            witness1.setCity(GetDataField(dr, ""), True, logs, logTemplate)
            'WITNESS1STATE
            witness1.setState(GetDataField(dr, ""), conDest, True, logs, logTemplate)
            'WITNESS1ZIP
            witness1.setZip(GetDataField(dr, ""), True, logs, logTemplate)
            ' A Nothing result from Validate is skipped rather than added as an empty entry.
            Dim newWitness1 As MarriageWitness = witness1.Validate
            ' Only a non-Nothing witness is added to the list.
            If Not IsNothing(newWitness1) Then
                ' Added for the single store at the end.
                witnesses.Add(newWitness1)
            End If

            ' The second witness is built the same way as the first.
            Dim witness2 As New MarriageWitnessesValidator()
            ' Linked to the same license as the first witness.
            witness2.setLicenseID(licenseId)
            'NA
            witness2.setWitnessType(MarriageWitnessesValidator.Type.None)
            'WITNESS2 
            witness2.setFullName(GetDataField(dr, ""), True, logs, logTemplate)
            'WITNESS2STREET
            witness2.setStreet(GetDataField(dr, ""), True, logs, logTemplate)
            'WITNESS2CITY
            witness2.setCity(GetDataField(dr, ""), True, logs, logTemplate)
            'WITNESS2STATE
            witness2.setState(GetDataField(dr, ""), conDest, True, logs, logTemplate)
            'WITNESS2ZIP
            witness2.setZip(GetDataField(dr, ""), True, logs, logTemplate)
            ' Checked for Nothing like the first witness.
            Dim newWitness2 As MarriageWitness = witness2.Validate
            ' Skipped when Validate returned Nothing.
            If Not IsNothing(newWitness2) Then
                ' Added for the single store at the end.
                witnesses.Add(newWitness2)
            End If

            ' The officiant is stored as a witness row, told apart only by its type.
            Dim witness3 As New MarriageWitnessesValidator()
            ' Linked to the same license as the witnesses.
            witness3.setLicenseID(licenseId)
            'OFFICIAL 	null
            witness3.setWitnessType(MarriageWitnessesValidator.Type.Officient)
            'OFFICIALFULLNAME
            witness3.setFullName(GetDataField(dr, ""), True, logs, logTemplate)
            'OFFICIALADDR /Street
            witness3.setStreet(GetDataField(dr, ""), True, logs, logTemplate)
            'OFFICIALCITY
            witness3.setCity(GetDataField(dr, ""), True, logs, logTemplate)
            'OFFICIALSTATE
            witness3.setState(GetDataField(dr, ""), conDest, True, logs, logTemplate)
            'OFFICIALZIP
            witness3.setZip(GetDataField(dr, ""), True, logs, logTemplate)
            'OFFICIALTITLE
            witness3.setTitle(GetDataField(dr, ""), True, logs, logTemplate)
            ' Checked for Nothing like the plain witnesses.
            Dim newWitness3 As MarriageWitness = witness3.Validate
            ' Skipped when Validate returned Nothing.
            If Not IsNothing(newWitness3) Then
                ' Added for the single store at the end.
                witnesses.Add(newWitness3)
            End If

            ' When all three validators return Nothing, nothing is stored.
            If witnesses.Any Then
                ' All kept witnesses are written in one call.
                ConversionStorage.DataController.MarriageWitness.StoreMarriageWitnesses(witnesses)
            End If
        Catch ex As Exception
            ' Same shape as the party exception entries; only the comment differs.
            Dim newLog As New ConversionLog
            ' Stamped with the document ID passed in.
            newLog.DocID = iDocID
            ' Names the record by license number.
            newLog.DocNumber = docNumToLog
            ' No original value applies to an exception entry.
            newLog.OriginalValue = String.Empty
            ' No new value applies to an exception entry.
            newLog.NewValue = String.Empty
            ' Only the exception message is kept.
            newLog.Exception = ex.Message
            ' The inner exception is not recorded.
            newLog.InnerException = String.Empty
            ' Names the witness step in the entry.
            newLog.Comment = "Exception occurred writing marriage witness data"
            ' Filed under Parties like the bride and groom failures.
            newLog.ConversionSection = GlobalMethods.ConversionSections.Parties.ToString
            ' Marks the entry as an exception event.
            newLog.Type = GlobalMethods.EventType.Exception.ToString
            ' Left in the list; stored by ProcessMarriageLicense's final flush.
            logs.Add(newLog)
        End Try
    End Sub
End Module
