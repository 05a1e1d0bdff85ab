Imports System.Data.SqlClient
Imports ConversionStorage.Domain

Namespace Validators

    ''' <summary>
    ''' Collects and checks the license data of a marriage record. The setters that take conDest
    ''' (states, recorded/issued/returned by) clean and store the text as it is; the destination
    ''' has no lookup table for them.
    ''' </summary>
    Public Class MarriageLicensesValidator
        Inherits ValidatorBase

        ''' <summary>
        ''' There is one license per validator instance. The setters fill it in place, and Validate
        ''' returns this same object.
        ''' </summary>
        Private ReadOnly lic As New MarriageLicense

        Public Sub setDocID(value As Integer)
            lic.DocID = value
        End Sub

        Public Sub setRecordedDocID(value As Integer)
            lic.RecordedDocID = value
        End Sub

        Public Sub setLicenseNumber(value As String)
            ' No log list or template is passed, and empty is always allowed. Any problem
            ' CleanString finds with the license number therefore cannot reach the caller's logs.
            lic.LicenseNumber = CleanString("LicenseNumber", value, 50, True, Nothing, Nothing)
        End Sub

        Public Sub setRecordedDate(value As String, format As String, defaultValue As String, allowEmpty As Boolean, logs As List(Of ConversionLog), logTemplate As ConversionLog)
            ' Every date setter here (recorded, application, marriage, issue and returned) has the
            ' same shape: the field name, the raw text, the caller's format and default text, and
            ' the caller's allowEmpty go to ParseDate, whose result is stored.
            lic.RecordedDate = ParseDate("RecordedDate", value, format, defaultValue, allowEmpty, logs, logTemplate)
        End Sub

        Public Sub setRecordedBy(value As String, conDest As SqlConnection, logs As List(Of ConversionLog), logTemplate As ConversionLog)
            ' allowEmpty is fixed to True, so a blank RecordedBy is accepted whatever the caller
            ' wants. The same holds for the title, the state fields, IssuedBy and ReturnedBy.
            lic.RecordedBy = CleanString("RecordedBy", value, 255, True, logs, logTemplate)
        End Sub

        Public Sub setRecordedByTitle(value As String, logs As List(Of ConversionLog), logTemplate As ConversionLog)
            ' This setter has no allowEmpty parameter, so the choice is made here rather than by
            ' the caller.
            lic.RecordedByTitle = CleanString("RecordedByTitle", value, 100, True, logs, logTemplate)
        End Sub

        Public Sub setApplicationDate(value As String, format As String, defaultValue As String, allowEmpty As Boolean, logs As List(Of ConversionLog), logTemplate As ConversionLog)
            lic.ApplicationDate = ParseDate("ApplicationDate", value, format, defaultValue, allowEmpty, logs, logTemplate)
        End Sub

        ''' <summary>Sets MarriageDate (the name keeps the callers' spelling).</summary>
        Public Sub setMarrigeDate(value As String, format As String, defaultValue As String, allowEmpty As Boolean, logs As List(Of ConversionLog), logTemplate As ConversionLog)
            ' The value is stored in MarriageDate and logged under "MarriageDate", whatever the
            ' method name says.
            lic.MarriageDate = ParseDate("MarriageDate", value, format, defaultValue, allowEmpty, logs, logTemplate)
        End Sub

        Public Sub setCeremonyPerformedBy(value As String, allowEmpty As Boolean, logs As List(Of ConversionLog), logTemplate As ConversionLog)
            ' The ceremony fields have different limits: performed-by takes 255, the type takes
            ' 50, and the county and city take 100 each.
            lic.CeremonyPerformedBy = CleanString("CeremonyPerformedBy", value, 255, allowEmpty, logs, logTemplate)
        End Sub

        Public Sub setCeremonyType(value As String, allowEmpty As Boolean, logs As List(Of ConversionLog), logTemplate As ConversionLog)
            lic.CeremonyType = CleanString("CeremonyType", value, 50, allowEmpty, logs, logTemplate)
        End Sub

        Public Sub setCeremonyCounty(value As String, allowEmpty As Boolean, logs As List(Of ConversionLog), logTemplate As ConversionLog)
            lic.CeremonyCounty = CleanString("CeremonyCounty", value, 100, allowEmpty, logs, logTemplate)
        End Sub

        Public Sub setCeremonyCity(value As String, allowEmpty As Boolean, logs As List(Of ConversionLog), logTemplate As ConversionLog)
            lic.CeremonyCity = CleanString("CeremonyCity", value, 100, allowEmpty, logs, logTemplate)
        End Sub

        Public Sub setCeremonyState(value As String, conDest As SqlConnection, logs As List(Of ConversionLog), logTemplate As ConversionLog)
            ' The state is cleaned with a limit of 50 and empty always allowed. The text is stored
            ' as it is, not matched against any list of states.
            lic.CeremonyState = CleanString("CeremonyState", value, 50, True, logs, logTemplate)
        End Sub

        Public Sub setMarriageType(value As String, allowEmpty As Boolean, logs As List(Of ConversionLog), logTemplate As ConversionLog)
            ' MarriageType takes up to 50 characters and MarriageLocation up to 255. Both leave
            ' the empty rule to the caller.
            lic.MarriageType = CleanString("MarriageType", value, 50, allowEmpty, logs, logTemplate)
        End Sub

        Public Sub setMarriageLocation(value As String, allowEmpty As Boolean, logs As List(Of ConversionLog), logTemplate As ConversionLog)
            lic.MarriageLocation = CleanString("MarriageLocation", value, 255, allowEmpty, logs, logTemplate)
        End Sub

        Public Sub setIssueDate(value As String, format As String, defaultValue As String, allowEmpty As Boolean, logs As List(Of ConversionLog), logTemplate As ConversionLog)
            lic.IssueDate = ParseDate("IssueDate", value, format, defaultValue, allowEmpty, logs, logTemplate)
        End Sub

        Public Sub setIssuedBy(value As String, conDest As SqlConnection, logs As List(Of ConversionLog), logTemplate As ConversionLog)
            ' IssuedBy, like RecordedBy and ReturnedBy, has a limit of 255 and always accepts
            ' empty.
            lic.IssuedBy = CleanString("IssuedBy", value, 255, True, logs, logTemplate)
        End Sub

        Public Sub setIssuedByCounty(value As String, allowEmpty As Boolean, logs As List(Of ConversionLog), logTemplate As ConversionLog)
            ' The county and title of the issuer each take up to 100 characters, with the empty
            ' rule from the caller.
            lic.IssuedByCounty = CleanString("IssuedByCounty", value, 100, allowEmpty, logs, logTemplate)
        End Sub

        Public Sub setIssuedByTitle(value As String, allowEmpty As Boolean, logs As List(Of ConversionLog), logTemplate As ConversionLog)
            lic.IssuedByTitle = CleanString("IssuedByTitle", value, 100, allowEmpty, logs, logTemplate)
        End Sub

        Public Sub setResidenceStreet(value As String, allowEmpty As Boolean, logs As List(Of ConversionLog), logTemplate As ConversionLog)
            ' Residence and mail-to addresses follow one pattern: the street takes 255, the city
            ' 100, the state 50 (always allowing empty) and the zip 20.
            lic.ResidenceStreet = CleanString("ResidenceStreet", value, 255, allowEmpty, logs, logTemplate)
        End Sub

        Public Sub setResidenceCity(value As String, allowEmpty As Boolean, logs As List(Of ConversionLog), logTemplate As ConversionLog)
            lic.ResidenceCity = CleanString("ResidenceCity", value, 100, allowEmpty, logs, logTemplate)
        End Sub

        Public Sub setResidenceState(value As String, conDest As SqlConnection, logs As List(Of ConversionLog), logTemplate As ConversionLog)
            ' Like the other state setters, this one ignores the caller's empty preference because
            ' allowEmpty is fixed to True.
            lic.ResidenceState = CleanString("ResidenceState", value, 50, True, logs, logTemplate)
        End Sub

        Public Sub setResidenceZip(value As String, allowEmpty As Boolean, logs As List(Of ConversionLog), logTemplate As ConversionLog)
            lic.ResidenceZip = CleanString("ResidenceZip", value, 20, allowEmpty, logs, logTemplate)
        End Sub

        Public Sub setMailToStreet(value As String, allowEmpty As Boolean, logs As List(Of ConversionLog), logTemplate As ConversionLog)
            lic.MailToStreet = CleanString("MailToStreet", value, 255, allowEmpty, logs, logTemplate)
        End Sub

        Public Sub setMailToCity(value As String, allowEmpty As Boolean, logs As List(Of ConversionLog), logTemplate As ConversionLog)
            lic.MailToCity = CleanString("MailToCity", value, 100, allowEmpty, logs, logTemplate)
        End Sub

        Public Sub setMailToState(value As String, conDest As SqlConnection, logs As List(Of ConversionLog), logTemplate As ConversionLog)
            ' The mail-to state follows the same rule as the residence state: a limit of 50, empty
            ' always accepted, and the text stored as given.
            lic.MailToState = CleanString("MailToState", value, 50, True, logs, logTemplate)
        End Sub

        Public Sub setMailToZip(value As String, allowEmpty As Boolean, logs As List(Of ConversionLog), logTemplate As ConversionLog)
            lic.MailToZip = CleanString("MailToZip", value, 20, allowEmpty, logs, logTemplate)
        End Sub

        Public Sub setReturnedDate(value As String, format As String, defaultValue As String, allowEmpty As Boolean, logs As List(Of ConversionLog), logTemplate As ConversionLog)
            lic.ReturnedDate = ParseDate("ReturnedDate", value, format, defaultValue, allowEmpty, logs, logTemplate)
        End Sub

        Public Sub setReturnedBy(value As String, conDest As SqlConnection, logs As List(Of ConversionLog), logTemplate As ConversionLog)
            ' ReturnedBy matches RecordedBy and IssuedBy: a limit of 255, with empty always
            ' allowed.
            lic.ReturnedBy = CleanString("ReturnedBy", value, 255, True, logs, logTemplate)
        End Sub

        Public Sub setReturnedByTitle(value As String, allowEmpty As Boolean, logs As List(Of ConversionLog), logTemplate As ConversionLog)
            lic.ReturnedByTitle = CleanString("ReturnedByTitle", value, 100, allowEmpty, logs, logTemplate)
        End Sub

        Public Sub setMaritalStatus(value As String, allowEmpty As Boolean, logs As List(Of ConversionLog), logTemplate As ConversionLog)
            ' MaritalStatus is kept as free text up to 50 characters, not turned into a code.
            lic.MaritalStatus = CleanString("MaritalStatus", value, 50, allowEmpty, logs, logTemplate)
        End Sub

        Public Sub setFiveDayWaiver(value As String, logs As List(Of ConversionLog), logTemplate As ConversionLog)
            ' An unrecognised answer is written to the caller's logs and stored as False (see
            ' ParseYesNo).
            lic.FiveDayWaiver = ParseYesNo("FiveDayWaiver", value, logs, logTemplate)
        End Sub

        Public Sub setHadCounceling(value As String)
            ' With no log list or template, an unrecognised answer for this field still becomes
            ' False but leaves no entry in the caller's logs.
            lic.HadCounceling = ParseYesNo("HadCounceling", value, Nothing, Nothing)
        End Sub

        Public Sub setAreApplicantsRelated(value As String, logs As List(Of ConversionLog), logTemplate As ConversionLog)
            ' AreApplicantsRelated is logged on bad input just like FiveDayWaiver. HowRelated
            ' below is separate free text, and nothing ties the two together.
            lic.AreApplicantsRelated = ParseYesNo("AreApplicantsRelated", value, logs, logTemplate)
        End Sub

        Public Sub setHowRelated(value As String, allowEmpty As Boolean, logs As List(Of ConversionLog), logTemplate As ConversionLog)
            lic.HowRelated = CleanString("HowRelated", value, 255, allowEmpty, logs, logTemplate)
        End Sub

        Public Function Validate() As MarriageLicense
            ' No checks are made here. Whatever the setters stored, including unset fields, is
            ' returned as is.
            Return lic
        End Function

        ''' <summary>Y, Yes, T, True and 1 read as True; N, No, F, False, 0 and empty as False; anything else is logged and read as False.</summary>
        Private Shared Function ParseYesNo(field As String, value As String, logs As List(Of ConversionLog), logTemplate As ConversionLog) As Boolean
            ' Appending String.Empty turns Nothing into "", and the trim and upper-casing make
            ' case and padding irrelevant. For example, " yes " becomes "YES" and reads as True,
            ' and "n" becomes "N" and reads as False.
            Dim text As String = Trim(value & String.Empty).ToUpperInvariant()
            Select Case text
                Case "Y", "YES", "T", "TRUE", "1"
                    Return True
                ' The empty string is listed explicitly so that a blank or missing answer reads as
                ' False without producing a log entry.
                Case "", "N", "NO", "F", "FALSE", "0"
                    Return False
            End Select
            ' The entry records the original untrimmed value alongside the "False" that was
            ' stored. Something like "maybe" or "2" ends up here.
            AddLog(logs, logTemplate, field, value, "False", "not a yes/no value")
            Return False
        End Function

    End Class

End Namespace
