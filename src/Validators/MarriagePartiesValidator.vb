Imports System.Data.SqlClient
Imports ConversionStorage.Domain

Namespace Validators

    ''' <summary>Collects and checks one bride or groom of a marriage license.</summary>
    Public Class MarriagePartiesValidator
        Inherits ValidatorBase

        ''' <summary>
        ''' These values become PartyType through setType. Inside this class, an unqualified Type
        ''' refers to this enum rather than System.Type.
        ''' </summary>
        Public Enum Type
            Bride = 1
            Groom = 2
        End Enum

        ''' <summary>
        ''' There is one bride or groom per validator instance. The setters fill it in place, and
        ''' Validate returns this same object.
        ''' </summary>
        Private ReadOnly party As New MarriageParty

        Public Sub setLicenseID(value As Integer?)
            ' The parameter is nullable, so LicenseID can be cleared to Nothing, for example while
            ' the license row has no ID yet.
            party.LicenseID = value
        End Sub

        Public Sub setType(value As Type)
            ' The enum value is stored directly, so the party type holds 1 for a bride and 2 for a
            ' groom.
            party.PartyType = value
        End Sub

        Public Sub setFirstName(value As String, allowEmpty As Boolean, logs As List(Of ConversionLog), logTemplate As ConversionLog)
            ' First, middle and last names each take up to 100 characters, with the caller
            ' deciding whether empty is acceptable.
            party.FirstName = CleanString("FirstName", value, 100, allowEmpty, logs, logTemplate)
        End Sub

        Public Sub setMiddleName(value As String, allowEmpty As Boolean, logs As List(Of ConversionLog), logTemplate As ConversionLog)
            party.MiddleName = CleanString("MiddleName", value, 100, allowEmpty, logs, logTemplate)
        End Sub

        Public Sub setLastName(value As String, allowEmpty As Boolean, logs As List(Of ConversionLog), logTemplate As ConversionLog)
            party.LastName = CleanString("LastName", value, 100, allowEmpty, logs, logTemplate)
        End Sub

        Public Sub setSuffix(value As String, allowEmpty As Boolean, logs As List(Of ConversionLog), logTemplate As ConversionLog)
            ' Suffix is cut much shorter than the name fields, at 20 characters.
            party.Suffix = CleanString("Suffix", value, 20, allowEmpty, logs, logTemplate)
        End Sub

        Public Sub setAltFirstName(value As String, allowEmpty As Boolean, logs As List(Of ConversionLog), logTemplate As ConversionLog)
            ' The alternate names mirror the main names with the same 100-character limit. They
            ' are cleaned independently, and nothing requires them to differ.
            party.AltFirstName = CleanString("AltFirstName", value, 100, allowEmpty, logs, logTemplate)
        End Sub

        Public Sub setAltMiddleName(value As String, allowEmpty As Boolean, logs As List(Of ConversionLog), logTemplate As ConversionLog)
            party.AltMiddleName = CleanString("AltMiddleName", value, 100, allowEmpty, logs, logTemplate)
        End Sub

        Public Sub setAltLastName(value As String, allowEmpty As Boolean, logs As List(Of ConversionLog), logTemplate As ConversionLog)
            party.AltLastName = CleanString("AltLastName", value, 100, allowEmpty, logs, logTemplate)
        End Sub

        Public Sub setSSN(value As String, allowEmpty As Boolean, logs As List(Of ConversionLog), logTemplate As ConversionLog)
            ' The limit of 11 fits a number written as 123-45-6789 (nine digits and two dashes).
            party.SSN = CleanString("SSN", value, 11, allowEmpty, logs, logTemplate)
        End Sub

        Public Sub setBirthName(value As String, allowEmpty As Boolean, logs As List(Of ConversionLog), logTemplate As ConversionLog)
            ' BirthName takes up to 255 characters, while MaidenName below takes 100.
            party.BirthName = CleanString("BirthName", value, 255, allowEmpty, logs, logTemplate)
        End Sub

        Public Sub setMaidenName(value As String, allowEmpty As Boolean, logs As List(Of ConversionLog), logTemplate As ConversionLog)
            party.MaidenName = CleanString("MaidenName", value, 100, allowEmpty, logs, logTemplate)
        End Sub

        Public Sub setPOB(value As String, allowEmpty As Boolean, logs As List(Of ConversionLog), logTemplate As ConversionLog)
            ' POB and Birthplace are two separate fields, each cleaned with a limit of 255. One
            ' does not fill the other.
            party.POB = CleanString("POB", value, 255, allowEmpty, logs, logTemplate)
        End Sub

        Public Sub setBirthplace(value As String, allowEmpty As Boolean, logs As List(Of ConversionLog), logTemplate As ConversionLog)
            party.Birthplace = CleanString("Birthplace", value, 255, allowEmpty, logs, logTemplate)
        End Sub

        Public Sub setStreet(value As String, allowEmpty As Boolean, logs As List(Of ConversionLog), logTemplate As ConversionLog)
            party.Street = CleanString("Street", value, 255, allowEmpty, logs, logTemplate)
        End Sub

        Public Sub setCity(value As String, allowEmpty As Boolean, logs As List(Of ConversionLog), logTemplate As ConversionLog)
            ' The party's address uses the same limits as the license addresses: the city takes
            ' 100 and the zip 20.
            party.City = CleanString("City", value, 100, allowEmpty, logs, logTemplate)
        End Sub

        Public Sub setState(value As String, conDest As SqlConnection, allowEmpty As Boolean, logs As List(Of ConversionLog), logTemplate As ConversionLog)
            ' Unlike the license state setters, this one takes allowEmpty from the caller, so a
            ' blank state can be flagged here. The text is still stored as cleaned, not looked up.
            party.State = CleanString("State", value, 50, allowEmpty, logs, logTemplate)
        End Sub

        Public Sub setZip(value As String, allowEmpty As Boolean, logs As List(Of ConversionLog), logTemplate As ConversionLog)
            party.Zip = CleanString("Zip", value, 20, allowEmpty, logs, logTemplate)
        End Sub

        Public Sub setResidenceCounty(value As String, allowEmpty As Boolean, logs As List(Of ConversionLog), logTemplate As ConversionLog)
            ' ResidenceCounty is kept apart from City and State and takes up to 100 characters.
            party.ResidenceCounty = CleanString("ResidenceCounty", value, 100, allowEmpty, logs, logTemplate)
        End Sub

        Public Sub setPrevMarriageLocation(value As String, allowEmpty As Boolean, logs As List(Of ConversionLog), logTemplate As ConversionLog)
            party.PrevMarriageLocation = CleanString("PrevMarriageLocation", value, 255, allowEmpty, logs, logTemplate)
        End Sub

        Public Sub setApproximateEndDate(value As String, allowEmpty As Boolean, logs As List(Of ConversionLog), logTemplate As ConversionLog)
            ' This is cleaned as text (limit 50), not sent through ParseDate, so it is never
            ' checked as a date. Compare setDateEnded, which does parse.
            party.ApproximateEndDate = CleanString("ApproximateEndDate", value, 50, allowEmpty, logs, logTemplate)
        End Sub

        Public Sub setFelonyLocation(value As String, allowEmpty As Boolean, logs As List(Of ConversionLog), logTemplate As ConversionLog)
            ' FelonyLocation is free text up to 255 characters. It is not tied to
            ' HasFelonyConviction.
            party.FelonyLocation = CleanString("FelonyLocation", value, 255, allowEmpty, logs, logTemplate)
        End Sub

        Public Sub setCourtType(value As String, allowEmpty As Boolean, logs As List(Of ConversionLog), logTemplate As ConversionLog)
            party.CourtType = CleanString("CourtType", value, 100, allowEmpty, logs, logTemplate)
        End Sub

        Public Sub setProofDescription(value As String, allowEmpty As Boolean, logs As List(Of ConversionLog), logTemplate As ConversionLog)
            party.ProofDescription = CleanString("ProofDescription", value, 255, allowEmpty, logs, logTemplate)
        End Sub

        Public Sub setBirthCounty(value As String, allowEmpty As Boolean, logs As List(Of ConversionLog), logTemplate As ConversionLog)
            ' Birth county and birth city take up to 100 characters each, matching the residence
            ' county.
            party.BirthCounty = CleanString("BirthCounty", value, 100, allowEmpty, logs, logTemplate)
        End Sub

        Public Sub setBirthCity(value As String, allowEmpty As Boolean, logs As List(Of ConversionLog), logTemplate As ConversionLog)
            party.BirthCity = CleanString("BirthCity", value, 100, allowEmpty, logs, logTemplate)
        End Sub

        Public Sub setTelephoneNumber(value As String, allowEmpty As Boolean, logs As List(Of ConversionLog), logTemplate As ConversionLog)
            ' The telephone number is stored as cleaned text up to 30 characters, not reduced to
            ' digits here.
            party.TelephoneNumber = CleanString("TelephoneNumber", value, 30, allowEmpty, logs, logTemplate)
        End Sub

        Public Sub setEmailAddress(value As String, allowEmpty As Boolean, logs As List(Of ConversionLog), logTemplate As ConversionLog)
            ' The email address is cleaned like any other text field, with a limit of 255. Its
            ' format is not checked.
            party.EmailAddress = CleanString("EmailAddress", value, 255, allowEmpty, logs, logTemplate)
        End Sub

        Public Sub setPreviousPartner(value As String, allowEmpty As Boolean, logs As List(Of ConversionLog), logTemplate As ConversionLog)
            party.PreviousPartner = CleanString("PreviousPartner", value, 255, allowEmpty, logs, logTemplate)
        End Sub

        Public Sub setGender(value As String, allowEmpty As Boolean, logs As List(Of ConversionLog), logTemplate As ConversionLog)
            ' Gender is free text up to 10 characters, separate from the Type enum set through
            ' setType.
            party.Gender = CleanString("Gender", value, 10, allowEmpty, logs, logTemplate)
        End Sub

        Public Sub setProofAge(value As String, allowEmpty As Boolean, logs As List(Of ConversionLog), logTemplate As ConversionLog)
            party.ProofAge = CleanString("ProofAge", value, 100, allowEmpty, logs, logTemplate)
        End Sub

        Public Sub setClassification(value As String, allowEmpty As Boolean, logs As List(Of ConversionLog), logTemplate As ConversionLog)
            party.Classification = CleanString("Classification", value, 100, allowEmpty, logs, logTemplate)
        End Sub

        Public Sub setProofTypeID(value As Integer)
            ' The numeric setters from here to setEducation store the caller's value unchanged,
            ' with no range check, so 0 or a negative value is kept as given.
            party.ProofTypeID = value
        End Sub

        Public Sub setRaceID(value As Integer)
            party.RaceID = value
        End Sub

        Public Sub setEndReasonID(value As Integer)
            party.EndReasonID = value
        End Sub

        Public Sub setMarriageCount(value As Integer)
            party.MarriageCount = value
        End Sub

        Public Sub setCollege(value As Integer)
            party.College = value
        End Sub

        Public Sub setEducation(value As Integer)
            party.Education = value
        End Sub

        ''' <summary>Takes a Date or date text (DATE_FORMAT or any US form).</summary>
        Public Sub setDOB(value As Object)
            ' DOB is converted through ToDate, so both Date values and date text are accepted.
            party.DOB = ToDate("DOB", value)
        End Sub

        ''' <summary>Takes a Date or date text (DATE_FORMAT or any US form).</summary>
        Public Sub setDateEnded(value As Object)
            ' DateEnded is parsed the same way as DOB. An unreadable value produces no entry in
            ' the caller's logs because ToDate passes none.
            party.DateEnded = ToDate("DateEnded", value)
        End Sub

        Public Sub setHasFelonyConviction(value As Boolean)
            party.HasFelonyConviction = value
        End Sub

        Public Sub setIsFirstMarriage(value As Boolean, allowEmpty As Boolean, logs As List(Of ConversionLog), logTemplate As ConversionLog)
            ' This setter and those down to setDivorcedLast30 store the Boolean exactly as given.
            ' No conversion or logging happens for these flags.
            party.IsFirstMarriage = value
        End Sub

        Public Sub setOtherNotMarried(value As Boolean, allowEmpty As Boolean, logs As List(Of ConversionLog), logTemplate As ConversionLog)
            party.OtherNotMarried = value
        End Sub

        Public Sub setVoluntaryContribution(value As Boolean, allowEmpty As Boolean, logs As List(Of ConversionLog), logTemplate As ConversionLog)
            party.VoluntaryContribution = value
        End Sub

        Public Sub setEitherMarried(value As Boolean, allowEmpty As Boolean, logs As List(Of ConversionLog), logTemplate As ConversionLog)
            party.EitherMarried = value
        End Sub

        Public Sub setRelatedToApplicant(value As Boolean, allowEmpty As Boolean, logs As List(Of ConversionLog), logTemplate As ConversionLog)
            party.RelatedToApplicant = value
        End Sub

        Public Sub setDelinquentSupport(value As Boolean, allowEmpty As Boolean, logs As List(Of ConversionLog), logTemplate As ConversionLog)
            party.DelinquentSupport = value
        End Sub

        Public Sub setDivorcedLast30(value As Boolean, allowEmpty As Boolean, logs As List(Of ConversionLog), logTemplate As ConversionLog)
            party.DivorcedLast30 = value
        End Sub

        Public Function Validate() As MarriageParty
            ' No checks are made here. The party is returned even if no name or LicenseID was set.
            Return party
        End Function

        Private Shared Function ToDate(field As String, value As Object) As Date?
            ' A boxed Date is returned as is, skipping text parsing entirely.
            If TypeOf value Is Date Then Return DirectCast(value, Date)
            ' Convert.ToString turns Nothing and DBNull into "". Parsing then uses DATE_FORMAT
            ' with no default, allows empty, and passes no logs, so a blank or unreadable date
            ' goes unrecorded in the caller's logs.
            Return ParseDate(field, Convert.ToString(value), DATE_FORMAT, Nothing, True, Nothing, Nothing)
        End Function

    End Class

End Namespace
