' Converts reference data and index records from an OLE DB source database into the destination
' conversion store: instrument codes, subdivisions, customers and the historical index. Each
' Convert method selects its rows through the source connection, walks an OleDbDataReader and
' hands the reader, positioned on one row, to a matching Process method. That method reads columns
' by name through GetDataField and feeds the values to a validator; customer text first passes
' through Cleaner.cleanText. The validated object goes to an Insert method, which stores it
' through ConversionStorage.DataController and writes a conversion log entry instead of rethrowing
' when storage fails. Log entries gathered in lists are saved in batches through
' ConversionLogProvider, and the constants map field roles to source column names, many of them
' empty strings that name no column.
Imports WelvoVio.GlobalMethods
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports ConversionStorage.Domain
Imports WelvoVio.KSConversionCommonUtils

Partial Module modMain

#Region "common constants"

    Public Const USE_SOURCE_TEXT_FILE As Boolean = True
    Public Const USE_SOURCE_DATABASE As Boolean = False

    ''' <summary>
    ''' A custom .NET format with no zero padding of month or day. Formatting the first day of 1800
    ''' with it gives "1/1/1800", which is the text of defaultRecordDate and not the zero-padded
    ''' DEFAULT_DATE below.
    ''' </summary>
    Public Const DATE_FORMAT As String = "M/d/yyyy"

    ''' <summary>
    ''' Holds the same day as defaultRecordDate but with two-digit month and day. A plain string
    ''' comparison between the two constants therefore does not match, even though both parse to the
    ''' same date.
    ''' </summary>
    Public Const DEFAULT_DATE As String = "01/01/1800"

#End Region
#Region "constants: table names"
    'common
    Private Const instrumentsTable As String = "tblCode"
    ''' <summary>
    ''' ConvertSubdivisions spells its table names out in its own query text, so changing this
    ''' constant alone does not change what it reads. The same holds for customersTable and
    ''' tblCshPayees in ConvertCustomers, and for instrumentsTable and tblCode in
    ''' ConvertInstruments.
    ''' </summary>
    Private Const subdivisionsTable As String = "tblPropertyCodes"
    Private Const customersTable As String = "tblCshPayees"

    'documents
    Private Const documentsTable As String = "tblInstr"

    'parties
    Private Const partiesTable As String = "tblParty"
    ''' <summary>
    ''' Grantor and grantee have no table names of their own. In the tblParty region below,
    ''' sGrantorNameField and sGranteeNameField both map to the same column, Name.
    ''' </summary>
    Private Const grantorsTable As String = ""
    Private Const granteesTable As String = ""

    'legals/parcels
    Private Const plattedLegalsTable As String = "tblPropPlat"
    Private Const unplattedLegalsTable As String = "tblPropUnplat"
    Private Const legalsTable As String = ""
    Private Const parcelsTable As String = ""

    'related docs
    Private Const relatedDocsTable As String = "tblReferral"

    'marriage
    Private Const marriageLicensesTable As String = ""
    Private Const marriageBrideTable As String = ""
    Private Const marriageGroomTable As String = ""
    'other

    Private Const birthTable As String = ""
    Private Const deathTable As String = ""

    Private Const imagesTable As String = ""
    Private Const militaryDischargeTable As String = ""
    Private Const titlesTable As String = ""

#End Region

#Region "constants: tblCode"

    'common
    Private Const instrumentCodeField As String = "TCode"
    ''' <summary>
    ''' ProcessInstruments reads Description as the instrument name and TCode (instrumentCodeField)
    ''' as the code from each tblCode row. TCode is also the value of DocTypeCodeField and
    ''' docInstCodeField in the document region.
    ''' </summary>
    Private Const instrumentNameField As String = "Description"

#End Region
#Region "constants: tblPropertyCodes"


    'common
    Private Const subdivNameField As String = "Description"
    ''' <summary>
    ''' The plat-index half of the ConvertSubdivisions query renames PlatCode to PropertyID. This
    ''' one column name therefore reads the code from rows of either source table.
    ''' </summary>
    Private Const subdivCodeField As String = "PropertyID"
    Private Const subdivDescField As String = ""
    Private Const defaultRecordDate As String = "1/1/1800"

#End Region

#Region "constants: tblInstr (DOCUMENT fields)"

    'document
    Private Const sDocNumberField As String = "InstrID"
    Private Const DocTypeCodeField As String = "TCode"
    Private Const DocTypeNameField As String = ""
    Private Const docCustomerIdField As String = ""
    Private Const documentDateField As String = "DocDateTime"
    Private Const createDateTimeField As String = ""
    Private Const modifiedDateTimeField As String = ""
    Private Const recordDateField As String = "RecDateTime"
    Private Const recordTimeField As String = ""
    Private Const recordTimeAorP As String = ""
    Private Const receiveFromField As String = "CustomerName"
    Private Const returnToField As String = "ReturnAddress"
    Private Const returnAdd1Field As String = ""
    Private Const returnAdd2Field As String = ""
    Private Const returnAdd3Field As String = ""
    Private Const returnCityField As String = ""
    Private Const returnStateField As String = ""
    Private Const returnZipField As String = ""

    Private Const returnDateField As String = "MailDateTime"
    Private Const uccDescField As String = ""
    Private Const fileNumberField As String = "AltInstrID"
    Private Const docTitleNumberField As String = ""
    Private Const releasedByField As String = ""
    Private Const expirationDateField As String = ""
    Private Const mortgageAmountField As String = "MortgageAmount"
    Private Const validatedDateField As String = ""
    Private Const createByField As String = ""
    Private Const considerationField As String = ""
    Private Const docNotesField As String = "Comment"
    Private Const docNote1Field As String = ""
    Private Const docNote2Field As String = ""
    Private Const docNote3Field As String = ""
    Private Const pagesField As String = "Pages"
    Private Const voidField As String = ""
    Private Const feeField As String = "TotalFees"
    Private Const eRecordedField As String = ""
    Private Const docInstNameField As String = ""
    Private Const docInstCodeField As String = "TCode"
    Private Const docBookField As String = ""
    Private Const docPageField As String = ""
    Private Const docVolField As String = ""

#End Region
#Region "constants: tblParty (name fields), tblPartyPrevname, etc."

    ''' <summary>
    ''' Grantor and grantee names both map to the Name column, so the column alone does not tell the
    ''' two roles apart.
    ''' </summary>
    Private Const sGrantorNameField As String = "Name"
    Private Const sGrantorAddress1Field As String = ""
    Private Const sGrantorAddress2Field As String = ""
    Private Const sGrantorAddress3Field As String = ""
    Private Const sGrantorCityField As String = ""
    Private Const sGrantorStateField As String = ""
    Private Const sGrantorZipField As String = ""

    Private Const sGranteeNameField As String = "Name"
    Private Const sGranteeAddress1Field As String = ""
    Private Const sGranteeAddress2Field As String = ""
    Private Const sGranteeAddress3Field As String = ""
    Private Const sGranteeCityField As String = ""
    Private Const sGranteeStateField As String = ""
    Private Const sGranteeZipField As String = ""

#End Region
#Region "constants: tblLegal, tblLot tblBlock fields"

    Private Const legalDocNumField As String = "InstrID"
    Private Const legalCityField As String = ""
    Private Const legalSubdivisionField As String = "Code"
    Private Const legalBlockField As String = "Block"
    Private Const legalLotField As String = ""
    ''' <summary>
    ''' The lot is mapped across two columns, LotUnit1 and LotUnit2, while the single-lot
    ''' legalLotField is empty.
    ''' </summary>
    Private Const legalLotFromField As String = "LotUnit1"
    Private Const legalLotToField As String = "LotUnit2"
    Private Const legalTwpField As String = "Township"
    Private Const legalRgeField As String = "Range"
    Private Const legalSecField As String = "Section"
    Private Const legalNotesField As String = "Note"
    Private Const legal1Field As String = "GovLot"
    Private Const legal2Field As String = ""
    Private Const legal3Field As String = ""
    Private Const legalPageField As String = ""
    Private Const legalAbstractNumberField As String = ""
    Private Const legalSurveyNameField As String = ""
    Private Const legalSortOrderField As String = ""

#End Region

#Region "constants: tblReferral fields"

    ''' <summary>
    ''' Only these two tblReferral columns are mapped, InstrFromID and InstrToID; every book, page
    ''' and volume constant in this region is an empty string.
    ''' </summary>
    Private Const relatedDocIdField As String = "InstrFromID"
    Private Const relatedDocField As String = "InstrToID"

    Private Const relatedBook1Field As String = ""
    Private Const relatedBook2Field As String = ""
    Private Const relatedBook3Field As String = ""
    Private Const relatedPage1Field As String = ""
    Private Const relatedPage2Field As String = ""
    Private Const relatedPage3Field As String = ""
    Private Const relatedVolField As String = ""

#End Region
#Region "constants: tblImages fields"

    Private Const sImageDocumentNumField As String = "IndexID"
    Private Const sImageBookField As String = ""
    Private Const sImagePageField As String = ""
    Private Const sImagelocation1Field As String = "ImageFolder"
    Private Const sImageFileField As String = "FileName"
    Private Const sImagePageNumberField As String = "PageCount"

#End Region
#Region "constants: tblMarriageLicense, tblMarriageCeremony, tblMarriageParty fields"

    '================= marriage constants ======================
    Private Const marriageDocBookField As String = ""
    Private Const marriageDocPageField As String = ""
    Private Const marriageDocVolField As String = ""

    Private Const marriageLicenseNumberField As String = ""
    Private Const marriageAppDateField As String = ""
    Private Const marriageDateField As String = ""
    Private Const marriageCeremonyTypeField As String = ""
    Private Const marriageStatusField As String = ""

    Private Const marriageCeremonyCityField As String = ""
    Private Const marriageCeremonyCountyField As String = ""
    Private Const marriageCeremonyStateField As String = ""
    Private Const marriageReturnedDateField As String = ""
    Private Const marriageRetunedByField As String = ""
    Private Const marriageRetunedByTitleField As String = ""
    Private Const marriageResidenceStreetField As String = ""
    Private Const marriageResidenceCityField As String = ""
    Private Const marriageResidenceStateField As String = ""
    Private Const marriageResidenceZipField As String = ""
    Private Const marriageIssuedDateField As String = ""
    Private Const marriageIssuedByField As String = ""
    Private Const marriageIssuedByCountyField As String = ""
    Private Const marriageIssuedByTitleField As String = ""
    Private Const marriageLocationField As String = ""
    Private Const marriageRecordedDateField As String = ""
    Private Const marriageRecordedByField As String = ""
    Private Const marriageRecordedByTitleField As String = ""
    Private Const marriageMailtoStreetField As String = ""
    Private Const marriageMailToCityField As String = ""
    Private Const marriageMailToStateField As String = ""
    Private Const marriageMailToZipField As String = ""

    Private Const marriagePerformedByField As String = ""


    Private Const marriageTypeField As String = ""
    Private Const marriageFiveDayWaiverField As String = ""
    Private Const marriageHadCouncelingField As String = ""
    Private Const marriageAreApplicantsRelatedField As String = ""
    Private Const marriageHowRelatedField As String = ""



    Private Const marriagePartyFirstNameField As String = ""
    Private Const marriagePartyMiddleNameField As String = ""
    Private Const marriagePartyLastNameField As String = ""
    Private Const marriagePartySuffixNameField As String = ""
    Private Const marriagePartyAltFirstNameField As String = ""
    Private Const marriagePartyAltMiddleNameField As String = ""
    Private Const marriagePartyAltLastNameField As String = ""
    Private Const marriagePartySSNField As String = ""
    Private Const marriagePartyProofTypeIDField As String = ""
    Private Const marriagePartyProofDescriptionField As String = ""
    Private Const marriagePartyRaceIDField As String = ""
    Private Const marriagePartyDOBField As String = ""
    Private Const marriagePartyBirthNameField As String = ""
    Private Const marriagePartyMaidenNameField As String = ""
    Private Const marriagePartyPOBField As String = ""
    Private Const marriagePartyBirthplaceField As String = ""
    Private Const marriagePartyMarriageCountField As String = ""
    Private Const marriagePartyPrevMarriageLocationField As String = ""
    Private Const marriagePartyDateEndedField As String = ""
    Private Const marriagePartyApproximateEndDateField As String = ""
    Private Const marriagePartyEndReasonIDField As String = ""
    Private Const marriagePartyStreetField As String = ""
    Private Const marriagePartyCityField As String = ""
    Private Const marriagePartyStateField As String = ""
    Private Const marriagePartyZipField As String = ""
    Private Const marriagePartyResidenceCountyField As String = ""
    Private Const marriagePartyCollegeField As String = ""
    Private Const marriagePartyEducationField As String = ""
    Private Const marriagePartyHasFelonyConvictionField As String = ""
    Private Const marriagePartyFelonyLocationField As String = ""
    Private Const marriagePartyCourtTypeField As String = ""
    Private Const marriagePartyPreviousPartnerField As String = ""
    Private Const marriagePartyClassificationField As String = ""
    Private Const marriagePartyGenderField As String = ""
    Private Const marriagePartyProofAgeField As String = ""
    Private Const marriagePartyRelatedToApplicantField As String = ""
    Private Const marriagePartyDelinquentSupportField As String = ""
    Private Const marriagePartyDivorcedLast30Field As String = ""
    Private Const marriagePartyEmailAddressField As String = ""
    Private Const marriagePartyTelephoneField As String = ""
    Private Const marriagePartyBirthCountyField As String = ""
    Private Const marriagePartyBirthCityField As String = ""
    Private Const marriagePartyEitherMarriedField As String = ""
    Private Const marriagePartyVoluntaryContributionField As String = ""
    Private Const marriagePartyOtherMarriedField As String = ""
    Private Const marriagePartyIsFirstMarriageField As String = ""
    Private Const marriagePartyMotherFullNameField As String = ""
    Private Const marriagePartyMotherFirstNameField As String = ""
    Private Const marriagePartyMotherMiddleNameField As String = ""
    Private Const marriagePartyMotherLastNameField As String = ""
    Private Const marriagePartyMotherMaidenNameField As String = ""
    Private Const marriagePartyMotherPOBField As String = ""
    Private Const marriagePartyMotherLocationField As String = ""
    Private Const marriagePartyMotherAddressField As String = ""
    Private Const marriagePartyMotherCityField As String = ""
    Private Const marriagePartyMotherStateField As String = ""
    Private Const marriagePartyMotherZipField As String = ""
    Private Const marriagePartyFatherFullNameField As String = ""
    Private Const marriagePartyFatherFirstNameField As String = ""
    Private Const marriagePartyFatherMiddleNameField As String = ""
    Private Const marriagePartyFatherLastNameField As String = ""
    Private Const marriagePartyFatherMaidenNameField As String = ""
    Private Const marriagePartyFatherPOBField As String = ""
    Private Const marriagePartyFatherLocationField As String = ""
    Private Const marriagePartyFatherAddressField As String = ""
    Private Const marriagePartyFatherCityField As String = ""
    Private Const marriagePartyFatherStateField As String = ""
    Private Const marriagePartyFatherZipField As String = ""

    'info for second party
    Private Const marriageParty2FirstNameField As String = "GROOMFIRST"
    ''' <summary>
    ''' In the marriage region only the second party has mapped columns, all with GROOM-prefixed
    ''' names. Every first-party, witness, officiant and marriage document constant is empty.
    ''' </summary>
    Private Const marriageParty2MiddleNameField As String = "GROOMMIDDLE"
    Private Const marriageParty2LastNameField As String = "GROOMLAST"
    Private Const marriageParty2SuffixNameField As String = ""
    Private Const marriageParty2AltFirstNameField As String = ""
    Private Const marriageParty2AltMiddleNameField As String = ""
    Private Const marriageParty2AltLastNameField As String = ""
    Private Const marriageParty2SSNField As String = "GROOMSSN"
    Private Const marriageParty2ProofTypeIDField As String = ""
    Private Const marriageParty2ProofDescriptionField As String = ""
    Private Const marriageParty2RaceIDField As String = "GROOMRACE"
    Private Const marriageParty2DOBField As String = "GROOMDOB"
    Private Const marriageParty2BirthNameField As String = ""
    Private Const marriageParty2MaidenNameField As String = ""
    Private Const marriageParty2POBField As String = "GROOMBP"
    ''' <summary>
    ''' Birthplace and POB both map to GROOMBP, so the two roles read one and the same column.
    ''' </summary>
    Private Const marriageParty2BirthplaceField As String = "GROOMBP"
    Private Const marriageParty2MarriageCountField As String = "GROOMMNUMBER"
    Private Const marriageParty2PrevMarriageLocationField As String = ""
    Private Const marriageParty2DateEndedField As String = "GROOMPMEDATE"
    Private Const marriageParty2ApproximateEndDateField As String = ""
    Private Const marriageParty2EndReasonIDField As String = ""
    Private Const marriageParty2StreetField As String = "GROOMADDRESS"
    Private Const marriageParty2CityField As String = "GROOMCITY"
    Private Const marriageParty2StateField As String = "GROOMSTATE"
    Private Const marriageParty2ZipField As String = ""
    Private Const marriageParty2ResidenceCountyField As String = "GROOMCOUNTY"
    Private Const marriageParty2CollegeField As String = ""
    Private Const marriageParty2EducationField As String = ""


    Private Const MarriageParty2HasFelonyConvictionField As String = ""
    Private Const MarriageParty2FelonyLocationField As String = ""
    Private Const MarriageParty2CourtTypeField As String = ""

    Private Const marriageParty2MotherFullNameField As String = ""
    Private Const marriageParty2MotherFirstNameField As String = ""
    Private Const marriageParty2MotherMiddleNameField As String = ""
    Private Const marriageParty2MotherLastNameField As String = ""
    Private Const marriageParty2MotherMaidenNameField As String = ""
    Private Const marriageParty2MotherPOBField As String = ""
    Private Const marriageParty2MotherLocationField As String = ""
    Private Const marriageParty2MotherAddressField As String = ""
    Private Const marriageParty2MotherCityField As String = ""
    Private Const marriageParty2MotherStateField As String = ""
    Private Const marriageParty2MotherZipField As String = ""
    Private Const marriageParty2FatherFullNameField As String = ""
    Private Const marriageParty2FatherFirstNameField As String = ""
    Private Const marriageParty2FatherMiddleNameField As String = ""
    Private Const marriageParty2FatherLastNameField As String = ""
    Private Const marriageParty2FatherMaidenNameField As String = ""
    Private Const marriageParty2FatherPOBField As String = ""
    Private Const marriageParty2FatherLocationField As String = ""
    Private Const marriageParty2FatherAddressField As String = ""
    Private Const marriageParty2FatherCityField As String = ""
    Private Const marriageParty2FatherStateField As String = ""
    Private Const marriageParty2FatherZipField As String = ""


    'info for witness 1
    Private Const marriageWitness1NameField As String = ""
    Private Const marriageWitness1FirstNameField As String = ""
    Private Const marriageWitness1LastNameField As String = ""
    Private Const marriageWitness1AddressField As String = ""
    Private Const marriageWitness1CityField As String = ""
    Private Const marriageWitness1CountyField As String = ""
    Private Const marriageWitness1StateField As String = ""
    Private Const marriageWitness1ZipField As String = ""
    Private Const marriageWitness1PhoneField As String = ""

    'info for witness 2
    Private Const marriageWitness2NameField As String = ""
    Private Const marriageWitness2FirstNameField As String = ""
    Private Const marriageWitness2LastNameField As String = ""
    Private Const marriageWitness2AddressField As String = ""
    Private Const marriageWitness2CityField As String = ""
    Private Const marriageWitness2CountyField As String = ""
    Private Const marriageWitness2StateField As String = ""
    Private Const marriageWitness2ZipField As String = ""
    Private Const marriageWitness2PhoneField As String = ""

    'info for officiant
    Private Const marriageOfficientNameField As String = ""
    Private Const marriageOfficientFirstNameField As String = ""
    Private Const marriageOfficientLastNameField As String = ""
    Private Const marriageOfficientTitleField As String = ""
    Private Const marriageOfficientAddressField As String = ""
    Private Const marriageOfficientCityField As String = ""
    Private Const marriageOfficientCountyField As String = ""
    Private Const marriageOfficientStateField As String = ""
    Private Const marriageOfficientZipField As String = ""
    Private Const marriageOfficientCredentialsField As String = ""
    Private Const marriageOfficientPhoneField As String = ""

#End Region
#Region "constants: index_historical fields"

    ''' <summary>
    ''' Every historical-index column constant here is empty. ConvertHistoricalIndex names its
    ''' source table, tblNewIndex, directly in its own query.
    ''' </summary>
    Private Const sHIListingNameFromField As String = ""
    Private Const sHIListingNameToField As String = ""
    Private Const sHIImagePathField As String = ""
    Private Const sHIFileNameField As String = ""
    Private Const sHIPageNumberField As String = ""
    Private Const sHIParentField As String = ""

#End Region
#Region "constants: birth and death fields"

    'birth
    Private Const birthKeyField As String = ""
    ''' <summary>
    ''' All birth and death column constants are empty strings, as are birthTable and deathTable.
    ''' </summary>
    Private Const birthLastNameField As String = ""
    Private Const birthFirstNameField As String = ""
    Private Const birthMiddleNameField As String = ""
    Private Const birthDOBField As String = ""
    Private Const birthFatherNameField As String = ""
    Private Const birthMotherNameField As String = ""
    Private Const birthSexField As String = ""
    Private Const birthRaceField As String = ""
    Private Const birthBookField As String = ""
    Private Const birthPageField As String = ""
    Private Const birthVolCertField As String = ""
    Private Const birthAmendmentField As String = ""
    Private Const birthDateEnteredField As String = ""
    Private Const birthImageKeyField As String = ""
    Private Const birthDODField As String = ""
    Private Const birthCommentsField As String = ""
    Private Const birthPrintCountField As String = ""
    Private Const birthStolenField As String = ""
    Private Const birthDocTypeField As String = ""
    Private Const birthImageFlagField As String = ""
    Private Const birthRecNumField As String = ""
    Private Const birthCertNumField As String = ""
    Private Const birthCountyField As String = ""
    Private Const birthCityField As String = ""
    Private Const birthAlertField As String = ""
    Private Const birthAlertMsgField As String = ""

    'death
    Private Const deathKeyField As String = ""
    Private Const deathLastNameField As String = ""
    Private Const deathFirstNameField As String = ""
    Private Const deathMiddleNameField As String = ""
    Private Const deathDateEnteredField As String = ""
    Private Const deathSexField As String = ""
    Private Const deathRaceField As String = ""
    Private Const deathFatherNameField As String = ""
    Private Const deathMotherNameField As String = ""
    Private Const deathBookField As String = ""
    Private Const deathPageField As String = ""
    Private Const deathVolCertField As String = ""
    Private Const deathImageKeyField As String = ""
    Private Const deathAmendmentField As String = ""
    Private Const deathDODField As String = ""
    Private Const deathSSNField As String = ""
    Private Const deathDOBField As String = ""
    Private Const deathCertNumField As String = ""
    Private Const deathCommentsField As String = ""
    Private Const deathFullNameField As String = ""
    Private Const deathDocTypeField As String = ""
    Private Const deathImageFlgField As String = ""
    Private Const deathDisinterDateField As String = ""
    Private Const deathImageFlg2Field As String = ""
    Private Const deathImageKey2Field As String = ""
    Private Const deathYearsField As String = ""
    Private Const deathMonthsField As String = ""
    Private Const deathHrsField As String = ""
    Private Const deathMinsField As String = ""
    Private Const deathCityField As String = ""
    Private Const deathPlaceField As String = ""
    Private Const deathCountyField As String = ""
    Private Const deathCemetaryField As String = ""
    Private Const deathPlotField As String = ""
    Private Const deathOccupationField As String = ""
    Private Const deathAddressField As String = ""
    Private Const deathInformantField As String = ""
    Private Const deathMaidenNameField As String = ""

#End Region

#Region "INSTRUMENT module variables"

    'variables used by incremental ID update
    Public bSplitFailed As Boolean = False

#End Region

    ''' <summary>
    ''' Converts each instrument code row of tblCode. conSrc has to be open before the call, because
    ''' ExecuteReader needs an open connection. Rows are handed one at a time to ProcessInstruments
    ''' while the reader is positioned on them. Only storage failures are caught, inside
    ''' InsertInstrument; an exception from reading or validating a row propagates out of this
    ''' method and ends the loop.
    ''' </summary>
    Public Sub ConvertInstruments(ByVal conSrc As OleDbConnection, ByVal conDest As SqlConnection)

        Dim oleConsrc As New OleDbCommand
        Dim cmdDest As New SqlCommand
        Dim dAdp As New OleDbDataAdapter
        Dim dr As OleDbDataReader
        Dim dt As New DataTable

        oleConsrc.Connection = conSrc
        cmdDest.Connection = conDest

        ' The CodeType filter keeps only rows of kind INSTR, so any other code kinds held in
        ' tblCode are left out of this pass.
        Dim sSQL As String = "SELECT * FROM tblCode WHERE CodeType = 'INSTR'"        ' change the CodeType to 'INSTRUCTION' to convert MISC instruments
        oleConsrc.CommandText = sSQL
        dAdp.SelectCommand = oleConsrc
        ' Fill opens conSrc itself when it is closed and returns it to its earlier state
        ' afterwards. It therefore works on a closed connection, while the ExecuteReader call
        ' below does not.
        dAdp.Fill(dt)

        ' Runs the same query again as a forward-only reader. The reader must stay open while
        ' ProcessInstruments reads its current row, and it is only closed after the loop.
        dr = oleConsrc.ExecuteReader

        ' process all the instrument codes and insert them into the destination

        While dr.Read

            ' process the current instrument
            ProcessInstruments(dr, conDest)
        End While

        dr.Close()
        cmdDest.Dispose()
        oleConsrc.Dispose()
    End Sub
    ''' <summary>
    ''' Builds one Instrument from the reader's current row and stores it. The name is read and
    ''' checked before the code because setCode takes the name as well. Both setters receive the
    ''' same logs list, which is new and empty for each row and is saved in one batch after the
    ''' insert attempt. Validate returns the Instrument passed to InsertInstrument.
    ''' </summary>
    Private Sub ProcessInstruments(ByVal dr As OleDb.OleDbDataReader, ByVal conDest As SqlConnection)

        Dim logs As New List(Of ConversionStorage.Domain.ConversionLog)
        ' set all values retrieved from the database into variables
        Dim sInstrumentCode As String                           ' (TCode in tblCode)
        Dim sInstrumentName As String                           ' (Description in tblCode)

        'current instrument and cleaned data fields
        Dim instrumentsValidator As New InstrumentsValidator
        ' Each row gets its own validator and result, so no values set for one row carry into the
        ' next.
        Dim sImportedInstrument As Instrument


        ' chk to see if instrument name exists
        sInstrumentName = GetDataField(dr, instrumentNameField)

        ' chk to see if the instrument name is valid
        instrumentsValidator.setInstrumentName(sInstrumentName, logs)

        'get instrument type code
        sInstrumentCode = GetDataField(dr, instrumentCodeField)

        ' Needs sInstrumentName already read, since the code check is given the name alongside the
        ' code.
        instrumentsValidator.setCode(sInstrumentCode, sInstrumentName, logs)

        'validate
        sImportedInstrument = instrumentsValidator.Validate()

        'insert
        InsertInstrument(sImportedInstrument)

        'batch insert
        If logs.Any() Then
            ' The logs are saved only when a validator call added entries, so rows with nothing to
            ' report make no log storage call.
            ConversionStorage.DataController.ConversionLogProvider.StoreConversionLogs(logs)
        End If

    End Sub
    ''' <summary>
    ''' Stores one instrument through the data controller. On failure it writes a conversion log
    ''' with id 0, the exception message, the inner exception text (or an empty string when there is
    ''' none) and the Instruments section. It does not rethrow, so the calling loop goes on with the
    ''' next row while this instrument stays unstored.
    ''' </summary>
    Public Sub InsertInstrument(ByVal i As Instrument)
        Try

            ConversionStorage.DataController.Instruments.StoreInstrument(i)

        Catch ex As Exception
            WriteConversionLog(0, String.Empty, String.Empty, String.Empty, ex.Message, _
                               If((ex.InnerException IsNot Nothing), ex.InnerException.ToString(), String.Empty), _
                                "Exception occurred writing instrument", _
                                ConversionSections.Instruments.ToString(), EventType.Exception.ToString())

        End Try

    End Sub
    ''' <summary>
    ''' Converts subdivision codes from two source tables into Subdivision records, with one
    ''' ProcessSubdivisions call per reader row. Like ConvertInstruments, it needs conSrc open for
    ''' ExecuteReader, because Fill does not leave a closed connection open.
    ''' </summary>
    Public Sub ConvertSubdivisions(ByVal conSrc As OleDbConnection, ByVal conDest As SqlConnection)

        Dim oleConsrc As New OleDbCommand
        Dim cmdDest As New SqlCommand
        Dim dAdp As New OleDbDataAdapter
        Dim dr As OleDbDataReader
        Dim dt As New DataTable

        oleConsrc.Connection = conSrc
        cmdDest.Connection = conDest
        Dim sSQL As String

        ' The UNION merges property codes with plat-index codes, taking a plat code only when no
        ' PropertyID already has that value. For example, with PropertyID A1 in tblPropertyCodes
        ' and PlatCodes A1 and B2 in tblNIBPlatIndex, the result holds A1 with its
        ' tblPropertyCodes description and B2 with its plat-index description. UNION, unlike UNION
        ' ALL, also drops rows that are equal in both columns.
        sSQL = "SELECT PropertyID, Description FROM tblPropertyCodes UNION SELECT PlatCode as PropertyID, Description FROM tblNIBPlatIndex WHERE PlatCode NOT IN (SELECT PropertyID FROM TblPropertyCodes)"

        oleConsrc.CommandText = sSQL
        dAdp.SelectCommand = oleConsrc
        dAdp.Fill(dt)
        dr = oleConsrc.ExecuteReader


        While dr.Read
            ProcessSubdivisions(dr, conDest)
        End While

        dr.Close()
        cmdDest.Dispose()
        oleConsrc.Dispose()

    End Sub
    ''' <summary>
    ''' Reads the name and then the code of the current row and hands each to SubdivisionsValidator.
    ''' It then stores the Subdivision that Validate returns through InsertSubdivision. Unlike the
    ''' instrument setters, the subdivision setters are given no log list.
    ''' </summary>
    Public Sub ProcessSubdivisions(ByVal dr As OleDb.OleDbDataReader, ByVal conDest As SqlConnection)

        Dim logs As New List(Of ConversionStorage.Domain.ConversionLog)

        Dim sSubdivisionCode As String                      ' (PropertyID in tblPropertyCodes)
        Dim sSubdivisionName As String                      ' (Description in tblPropertyCodes)

        ' A new validator per row keeps one subdivision's name and code from carrying into the
        ' next row.
        Dim subdivisionsValidator As New SubdivisionsValidator
        Dim sImportedSubdivision As Subdivision


        'get Subdivision name
        sSubdivisionName = GetDataField(dr, subdivNameField)

        ' chk to see if subdivison name exists and is valid
        subdivisionsValidator.setSubdivisionName(sSubdivisionName)

        'get the subdivision code 
        sSubdivisionCode = GetDataField(dr, subdivCodeField)

        'chk to see if subdivision code exists and is valid
        subdivisionsValidator.setSubdivisionCode(sSubdivisionCode)

        'validate
        sImportedSubdivision = subdivisionsValidator.Validate()

        'insert
        InsertSubdivision(sImportedSubdivision)

        'batch insert
        If logs.Any() Then
            ConversionStorage.DataController.ConversionLogProvider.StoreConversionLogs(logs)
        End If

    End Sub
    ''' <summary>
    ''' Stores one subdivision. On failure it logs the exception under the Subdivisions section with
    ''' id 0 and does not rethrow, so the loop in ConvertSubdivisions continues with the next row.
    ''' </summary>
    Public Sub InsertSubdivision(ByVal s As Subdivision)
        Try

            ConversionStorage.DataController.Subdivisions.StoreSubdivision(s)

        Catch ex As Exception
            WriteConversionLog(0, String.Empty, String.Empty, String.Empty, ex.Message, _
                               If((ex.InnerException IsNot Nothing), ex.InnerException.ToString(), String.Empty), _
                                "Exception occurred writing subdivision", _
                                ConversionSections.Subdivisions.ToString(), EventType.Exception.ToString())
        End Try

    End Sub
    ''' <summary>
    ''' Converts every tblCshPayees row into a Customer and reports progress as the running row
    ''' number over the row count. One logs list lives across the whole loop and is passed into each
    ''' ProcessCustomers call. A row that completes stores and clears that list, but a row that
    ''' throws leaves its entries in it, so they are saved with the next completing row's batch.
    ''' </summary>
    Public Sub ConvertCustomers(ByVal conSrc As OleDbConnection, ByVal conDest As SqlConnection)

        Dim oleConsrc As New OleDbCommand
        Dim cmdDest As New SqlCommand

        Dim dAdp As New OleDbDataAdapter
        Dim dr As OleDbDataReader
        Dim dt As New DataTable


        ' keep track of actual number of customers updated vs total customers
        Dim current As Integer
        Dim total As Integer

        'placeholder for conversion log that occur when processing customers
        Dim logs As New List(Of ConversionStorage.Domain.ConversionLog)

        oleConsrc.Connection = conSrc
        cmdDest.Connection = conDest

        ' Every column of tblCshPayees comes back. ProcessCustomers picks its columns by names
        ' written in its own code, such as MailAddress1 and Telephone, not through the field
        ' constants above.
        Dim sSQL = "SELECT * FROM tblCshPayees"

        oleConsrc.CommandText = sSQL
        dAdp.SelectCommand = oleConsrc
        dAdp.Fill(dt)

        ' The row count from Fill is the progress total. With 250 rows, the reader loop passes
        ' current values 1 through 250 against a total of 250.
        total = dt.Rows.Count
        current = 0

        dr = oleConsrc.ExecuteReader

        While dr.Read

            ' Counted before the call, so the first row is reported as 1 rather than 0.
            current += 1

            ' process the current customer
            ProcessCustomers(dr, conDest, current, total, logs)
        End While
        ' Entries left by failing last rows have no later row to store them.
        If logs.Any() Then ConversionStorage.DataController.ConversionLogProvider.StoreConversionLogs(logs)

        dr.Close()
        oleConsrc.Dispose()
        cmdDest.Dispose()

    End Sub
    ''' <summary>
    ''' Reads one payee row column by column, cleans each text value and feeds it to
    ''' CustomersValidator, then validates, reports status and inserts. Any exception in these steps
    ''' is caught below and written as one conversion log naming the raw customer name, so one bad
    ''' row does not stop ConvertCustomers. curr and ttl are used only for UpdateStatus.
    ''' </summary>
    Public Sub ProcessCustomers(ByVal dr As OleDb.OleDbDataReader, ByVal con As SqlConnection, ByVal curr As Integer, ByVal ttl As Integer, _
                                ByVal logs As List(Of ConversionStorage.Domain.ConversionLog))
        Dim cConversionLog As ConversionStorage.Domain.ConversionLog
        Dim sCompany As String
        Dim sAddress1 As String
        Dim sAddress2 As String
        Dim sCity As String
        Dim sState As String
        Dim sZip As String
        Dim sPhone As String
        Dim sFax As String
        Dim sEmail As String
        Dim sContact As String
        Dim sCredit As String
        Dim sDebit As String
        Dim sExternalId As String
        Dim sCustomerName As String

        Dim cCustomer As Customer
        ' A new validator per row keeps one customer's fields from carrying into the next row.
        Dim CustomersValidator As New CustomersValidator

        'keep track of original customer name that gets cleaned before inserting into new database
        sCustomerName = String.Empty

        Try

            sCompany = GetDataField(dr, "Name")
            ' The raw name is kept before cleaning so that the catch message shows the value as it
            ' was in the source. It is set to empty above, so that message still builds when
            ' GetDataField throws before this line.
            sCustomerName = sCompany

            'clean the customer name of unwanted chars and standardize name
            cConversionLog = New ConversionLog With {.ConversionSection = ConversionSections.Customers.ToString()}
            ' Each cleanText call gets a new ConversionLog tagged with the Customers section,
            ' along with the shared logs list. No two fields share one ConversionLog instance.
            sCompany = Cleaner.cleanText(sCompany, logs, cConversionLog)

            ' chk to see if customer name exists and is valid
            CustomersValidator.setName(sCompany)

            'get address fields

            sAddress1 = GetDataField(dr, "MailAddress1")
            cConversionLog = New ConversionLog With {.ConversionSection = ConversionSections.Customers.ToString()}
            sAddress1 = Cleaner.cleanText(sAddress1, logs, cConversionLog)

            CustomersValidator.setAddress1(sAddress1)

            sAddress2 = GetDataField(dr, "MailAddress2")
            cConversionLog = New ConversionLog With {.ConversionSection = ConversionSections.Customers.ToString()}
            sAddress2 = Cleaner.cleanText(sAddress2, logs, cConversionLog)

            CustomersValidator.setAddress2(sAddress2)

            sCity = GetDataField(dr, "MailCity")
            cConversionLog = New ConversionLog With {.ConversionSection = ConversionSections.Customers.ToString()}
            sCity = Cleaner.cleanText(sCity, logs, cConversionLog)

            CustomersValidator.setCity(sCity)

            sState = GetDataField(dr, "MailState")
            cConversionLog = New ConversionLog With {.ConversionSection = ConversionSections.Customers.ToString()}
            sState = Cleaner.cleanText(sState, logs, cConversionLog)

            CustomersValidator.setState(sState)

            sZip = GetDataField(dr, "MailPostalCode")
            cConversionLog = New ConversionLog With {.ConversionSection = ConversionSections.Customers.ToString()}
            sZip = Cleaner.cleanText(sZip, logs, cConversionLog)

            CustomersValidator.setZip(sZip)

            sPhone = GetDataField(dr, "Telephone")
            cConversionLog = New ConversionLog With {.ConversionSection = ConversionSections.Customers.ToString()}
            sPhone = Cleaner.cleanText(sPhone, logs, cConversionLog)

            CustomersValidator.setPhone(sPhone)

            sFax = GetDataField(dr, "FaxNumber")
            cConversionLog = New ConversionLog With {.ConversionSection = ConversionSections.Customers.ToString()}
            sFax = Cleaner.cleanText(sFax, logs, cConversionLog)

            CustomersValidator.setFax(sFax)

            sEmail = GetDataField(dr, "EMail")
            cConversionLog = New ConversionLog With {.ConversionSection = ConversionSections.Customers.ToString()}
            sEmail = Cleaner.cleanText(sEmail, logs, cConversionLog)

            CustomersValidator.setEMail(sEmail)

            ' The contact has no source column. An empty string still goes through cleanText and
            ' setContact, just like the fields that are read.
            sContact = String.Empty
            cConversionLog = New ConversionLog With {.ConversionSection = ConversionSections.Customers.ToString()}
            sContact = Cleaner.cleanText(sContact, logs, cConversionLog)

            CustomersValidator.setContact(sContact)

            ' ChargeAccount is passed to setCredit as read, without going through cleanText.
            sCredit = GetDataField(dr, "ChargeAccount")
            CustomersValidator.setCredit(sCredit)

            sDebit = "0"
            ' CStr(False) gives the text "False", which is the value setDebit receives.
            CustomersValidator.setDebit(CStr(False))


            ' AltName goes through the same cleaning as the other text fields and becomes the
            ' external ID.
            sExternalId = GetDataField(dr, "AltName")
            cConversionLog = New ConversionLog With {.ConversionSection = ConversionSections.Customers.ToString()}
            sExternalId = Cleaner.cleanText(sExternalId, logs, cConversionLog)

            CustomersValidator.setExternalID(sExternalId)

            'validate
            cCustomer = CustomersValidator.Validate(con, logs)

            ' Validate, called just above, received the destination connection and the logs list
            ' along with the fields set earlier. The CustName of its result is the name shown in
            ' the status line.
            Dim msg As String = "Converting customer " & cCustomer.CustName
            ' PadRight makes the text at least 75 characters long without cutting longer text.
            ' "Converting customer ACME" is 24 characters, so 51 spaces are added.
            UpdateStatus(msg.PadRight(75, " "c), curr, ttl, False)

            'insert into dst
            InsertCustomer(con, cCustomer)

            'store conversion logs
            If logs.Any() Then
                ' Saving and then clearing here means a later row does not store these same
                ' entries a second time.
                ConversionStorage.DataController.ConversionLogProvider.StoreConversionLogs(logs)
                logs.Clear()
            End If

        Catch ex As Exception

            ' Log error message
            WriteConversionLog(0, String.Empty, String.Empty, String.Empty, ex.Message, _
                               If((ex.InnerException IsNot Nothing), ex.InnerException.ToString(), String.Empty), _
                                "Exception occurred processing customer record for " & sCustomerName, _
                                 ConversionSections.Customers.ToString(), EventType.Exception.ToString())

        End Try

    End Sub

    ''' <summary>
    ''' Stores one customer and returns the value GetNewRecordID reports for the Customers table on
    ''' con, read after the store. A storage failure is logged under the Customers section and
    ''' becomes a return value of 0 rather than an exception. ProcessCustomers therefore goes on to
    ''' save its log entries.
    ''' </summary>
    Public Function InsertCustomer(ByVal con As SqlConnection, ByVal c As Customer) As Integer
        'call function to insert customer into database and return record id 
        Try

            ConversionStorage.DataController.Customers.StoreCustomer(c)

            Return GetNewRecordID(con, "Customers")

        Catch ex As Exception
            WriteConversionLog(0, String.Empty, String.Empty, String.Empty, ex.Message, If((ex.InnerException IsNot Nothing), ex.InnerException.ToString(), String.Empty), "Exception occurred writing customer record", ConversionSections.Customers.ToString(), EventType.Exception.ToString)
            Return 0
        End Try

    End Function
    ''' <summary>
    ''' Reads every tblNewIndex row and passes it to ProcessHistoricalIndex. Each call also gets the
    ''' destination connection and command, the progress position and total, a running number and
    ''' the shared logs list. The running number restarts whenever the row counter reaches a
    ''' multiple of 1000.
    ''' </summary>
    Public Sub ConvertHistoricalIndex(ByVal conSrc As OleDbConnection, ByVal conDest As SqlConnection)

        Dim oleConsrc As New OleDbCommand
        Dim cmdDest As New SqlCommand
        Dim dAdp As New OleDbDataAdapter
        Dim dr As OleDbDataReader
        Dim dt As New DataTable

        ' keep track of actual number of documents updated vs total documents
        Dim current As Integer
        Dim total As Integer

        ' Starts at 0 and is incremented before every call, so ProcessHistoricalIndex first sees
        ' 1.
        Dim currDoc As Integer = 0

        Dim logs As New List(Of ConversionStorage.Domain.ConversionLog)


        oleConsrc.Connection = conSrc
        cmdDest.Connection = conDest

        ' SELECT * returns every column, so ProcessHistoricalIndex can read any column of
        ' tblNewIndex by name from the reader.
        Dim sSQL As String = "SELECT * FROM tblNewIndex"

        oleConsrc.CommandText = sSQL
        dAdp.SelectCommand = oleConsrc
        dAdp.Fill(dt)

        total = dt.Rows.Count
        current = 0

        dr = oleConsrc.ExecuteReader

        While dr.Read

            current += 1

            'reset running index at 0 for every 1000 books
            If current Mod 1000 = 0 Then
                ' The reset happens before the increment. Rows 1 to 999 get 1 to 999, row 1000
                ' gets 1, row 1999 gets 1000 and row 2000 gets 1 again. Only the first block has
                ' 999 numbers; each later block has 1000.
                currDoc = 0
            End If

            currDoc += 1

            ' process the current document
            ProcessHistoricalIndex(dr, conDest, cmdDest, current, total, currDoc, logs)


        End While

        dr.Close()
        oleConsrc.Dispose()
        cmdDest.Dispose()

    End Sub

End Module
