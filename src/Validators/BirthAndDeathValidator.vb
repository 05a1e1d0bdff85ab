Imports ConversionStorage.Domain

Namespace Validators

    ''' <summary>Collects and checks the person data of a birth or death certificate.</summary>
    Public Class BirthAndDeathValidator
        Inherits ValidatorBase

        ''' <summary>
        ''' The one record every setter writes into. Validate hands back this same instance, so one
        ''' validator holds one certificate, and a setter called after Validate still changes the
        ''' object already returned.
        ''' </summary>
        Private ReadOnly bd As New BirthAndDeath

        ''' <summary>
        ''' Stored as given: unlike the text setters, it is neither cleaned nor logged.
        ''' </summary>
        Public Sub setDocID(value As Integer)
            bd.DocID = value
        End Sub

        ''' <summary>"Birth" or "Death".</summary>
        Public Sub setRecordType(value As String, Optional allowEmpty As Boolean = True, Optional logs As List(Of ConversionLog) = Nothing, Optional logTemplate As ConversionLog = Nothing)
            ' Each text setter works the same way. The first argument is the field label used in
            ' any log entry, and the number is the size passed for that field. allowEmpty, logs
            ' and logTemplate go on to CleanString unchanged, and logs stays Nothing when the
            ' caller leaves it out.
            bd.RecordType = CleanString("RecordType", value, 10, allowEmpty, logs, logTemplate)
        End Sub

        Public Sub setLastName(value As String, Optional allowEmpty As Boolean = True, Optional logs As List(Of ConversionLog) = Nothing, Optional logTemplate As ConversionLog = Nothing)
            ' The three name parts each get 100, while the parents' names below get 255.
            bd.LastName = CleanString("LastName", value, 100, allowEmpty, logs, logTemplate)
        End Sub

        Public Sub setFirstName(value As String, Optional allowEmpty As Boolean = True, Optional logs As List(Of ConversionLog) = Nothing, Optional logTemplate As ConversionLog = Nothing)
            bd.FirstName = CleanString("FirstName", value, 100, allowEmpty, logs, logTemplate)
        End Sub

        Public Sub setMiddleName(value As String, Optional allowEmpty As Boolean = True, Optional logs As List(Of ConversionLog) = Nothing, Optional logTemplate As ConversionLog = Nothing)
            bd.MiddleName = CleanString("MiddleName", value, 100, allowEmpty, logs, logTemplate)
        End Sub

        Public Sub setFatherName(value As String, Optional allowEmpty As Boolean = True, Optional logs As List(Of ConversionLog) = Nothing, Optional logTemplate As ConversionLog = Nothing)
            ' A parent is held as one full-name string of up to 255, not split into parts like the
            ' person's own name.
            bd.FatherName = CleanString("FatherName", value, 255, allowEmpty, logs, logTemplate)
        End Sub

        Public Sub setMotherName(value As String, Optional allowEmpty As Boolean = True, Optional logs As List(Of ConversionLog) = Nothing, Optional logTemplate As ConversionLog = Nothing)
            bd.MotherName = CleanString("MotherName", value, 255, allowEmpty, logs, logTemplate)
        End Sub

        Public Sub setGender(value As String, Optional allowEmpty As Boolean = True, Optional logs As List(Of ConversionLog) = Nothing, Optional logTemplate As ConversionLog = Nothing)
            ' Gender and RecordType share the smallest size, 10.
            bd.Gender = CleanString("Gender", value, 10, allowEmpty, logs, logTemplate)
        End Sub

        Public Sub setSSN(value As String, Optional allowEmpty As Boolean = True, Optional logs As List(Of ConversionLog) = Nothing, Optional logTemplate As ConversionLog = Nothing)
            ' 11 is just room for a dashed number such as 123-45-6789.
            bd.SSN = CleanString("SSN", value, 11, allowEmpty, logs, logTemplate)
        End Sub

        Public Sub setBirthDate(value As String, format As String, Optional defaultValue As String = Nothing, Optional allowEmpty As Boolean = True, Optional logs As List(Of ConversionLog) = Nothing, Optional logTemplate As ConversionLog = Nothing)
            ' The date setters take format first and defaultValue before allowEmpty, so positional
            ' calls must keep that order. Both the format and the default go on to ParseDate
            ' unchanged.
            bd.BirthDate = ParseDate("BirthDate", value, format, defaultValue, allowEmpty, logs, logTemplate)
        End Sub

        Public Sub setDeathDate(value As String, format As String, Optional defaultValue As String = Nothing, Optional allowEmpty As Boolean = True, Optional logs As List(Of ConversionLog) = Nothing, Optional logTemplate As ConversionLog = Nothing)
            ' The label "DeathDate" is what log entries show for this field.
            bd.DeathDate = ParseDate("DeathDate", value, format, defaultValue, allowEmpty, logs, logTemplate)
        End Sub

        ''' <summary>
        ''' Each label string matches its property name; keep the two in step so that log entries
        ''' point at the right field.
        ''' </summary>
        Public Sub setCity(value As String, Optional allowEmpty As Boolean = True, Optional logs As List(Of ConversionLog) = Nothing, Optional logTemplate As ConversionLog = Nothing)
            bd.City = CleanString("City", value, 100, allowEmpty, logs, logTemplate)
        End Sub

        Public Sub setCounty(value As String, Optional allowEmpty As Boolean = True, Optional logs As List(Of ConversionLog) = Nothing, Optional logTemplate As ConversionLog = Nothing)
            bd.County = CleanString("County", value, 100, allowEmpty, logs, logTemplate)
        End Sub

        Public Sub setPlaceOfDeath(value As String, Optional allowEmpty As Boolean = True, Optional logs As List(Of ConversionLog) = Nothing, Optional logTemplate As ConversionLog = Nothing)
            ' Place of death, cemetery and informant allow 255 each, and city, county and plot
            ' allow 100 each.
            bd.PlaceOfDeath = CleanString("PlaceOfDeath", value, 255, allowEmpty, logs, logTemplate)
        End Sub

        Public Sub setCemetery(value As String, Optional allowEmpty As Boolean = True, Optional logs As List(Of ConversionLog) = Nothing, Optional logTemplate As ConversionLog = Nothing)
            bd.Cemetery = CleanString("Cemetery", value, 255, allowEmpty, logs, logTemplate)
        End Sub

        Public Sub setPlot(value As String, Optional allowEmpty As Boolean = True, Optional logs As List(Of ConversionLog) = Nothing, Optional logTemplate As ConversionLog = Nothing)
            bd.Plot = CleanString("Plot", value, 100, allowEmpty, logs, logTemplate)
        End Sub

        Public Sub setInformant(value As String, Optional allowEmpty As Boolean = True, Optional logs As List(Of ConversionLog) = Nothing, Optional logTemplate As ConversionLog = Nothing)
            bd.Informant = CleanString("Informant", value, 255, allowEmpty, logs, logTemplate)
        End Sub

        ''' <summary>
        ''' Runs no checks of its own, because all cleaning and logging happened in the setters; it
        ''' only returns bd.
        ''' </summary>
        Public Function Validate() As BirthAndDeath
            Return bd
        End Function

    End Class

End Namespace
