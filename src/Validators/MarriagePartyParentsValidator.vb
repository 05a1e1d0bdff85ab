Imports System.Data.SqlClient
Imports ConversionStorage.Domain

Namespace Validators

    ''' <summary>Collects and checks the father or mother of a marriage party.</summary>
    Public Class MarriagePartyParentsValidator
        Inherits ValidatorBase

        ''' <summary>
        ''' setType stores the chosen member in ParentType, so the numbers given here, 1 for Father
        ''' and 2 for Mother, are the values the parent object carries.
        ''' </summary>
        Public Enum Type
            Father = 1
            Mother = 2
        End Enum

        ''' <summary>
        ''' Every setter writes into this one object and Validate hands the same object back, so one
        ''' validator instance collects exactly one parent.
        ''' </summary>
        Private ReadOnly parent As New MarriagePartyParent

        Public Sub setPartyID(value As Integer)
            parent.PartyID = value
        End Sub

        Public Sub setType(value As Type)
            parent.ParentType = value
        End Sub

        ''' <summary>
        ''' CleanString runs the text through Cleaner.cleanText and then cuts it to 255 characters,
        ''' logging the cut. For example, a 300-character name is stored as its first 255
        ''' characters, with one log row. An empty result is logged as a missing required value only
        ''' when allowEmpty is False, but it is still stored as empty.
        ''' </summary>
        Public Sub setFullName(value As String, allowEmpty As Boolean, logs As List(Of ConversionLog), logTemplate As ConversionLog)
            parent.FullName = CleanString("FullName", value, 255, allowEmpty, logs, logTemplate)
        End Sub

        ''' <summary>
        ''' The name parts are limited to 100 characters, while the full name allows 255.
        ''' </summary>
        Public Sub setFirstName(value As String, allowEmpty As Boolean, logs As List(Of ConversionLog), logTemplate As ConversionLog)
            parent.FirstName = CleanString("FirstName", value, 100, allowEmpty, logs, logTemplate)
        End Sub

        Public Sub setMiddleName(value As String, allowEmpty As Boolean, logs As List(Of ConversionLog), logTemplate As ConversionLog)
            parent.MiddleName = CleanString("MiddleName", value, 100, allowEmpty, logs, logTemplate)
        End Sub

        Public Sub setLastName(value As String, allowEmpty As Boolean, logs As List(Of ConversionLog), logTemplate As ConversionLog)
            parent.LastName = CleanString("LastName", value, 100, allowEmpty, logs, logTemplate)
        End Sub

        Public Sub setMaidenName(value As String, allowEmpty As Boolean, logs As List(Of ConversionLog), logTemplate As ConversionLog)
            parent.MaidenName = CleanString("MaidenName", value, 100, allowEmpty, logs, logTemplate)
        End Sub

        ''' <summary>Place of birth, stored as cleaned text (no lookup table exists).</summary>
        Public Sub setPOB(value As String, conDest As SqlConnection, logs As List(Of ConversionLog), logTemplate As ConversionLog)
            ' allowEmpty is always True here, so an empty place of birth is stored as empty and
            ' never logged as a missing required value.
            parent.POB = CleanString("POB", value, 255, True, logs, logTemplate)
        End Sub

        Public Sub setLocation(value As String, allowEmpty As Boolean, logs As List(Of ConversionLog), logTemplate As ConversionLog)
            parent.Location = CleanString("Location", value, 255, allowEmpty, logs, logTemplate)
        End Sub

        Public Sub setAddress(value As String, allowEmpty As Boolean, logs As List(Of ConversionLog), logTemplate As ConversionLog)
            parent.Address = CleanString("Address", value, 255, allowEmpty, logs, logTemplate)
        End Sub

        Public Sub setCity(value As String, allowEmpty As Boolean, logs As List(Of ConversionLog), logTemplate As ConversionLog)
            parent.City = CleanString("City", value, 100, allowEmpty, logs, logTemplate)
        End Sub

        Public Sub setState(value As String, conDest As SqlConnection, allowEmpty As Boolean, logs As List(Of ConversionLog), logTemplate As ConversionLog)
            ' State is cut to 50 characters. A short value such as "Texas" passes through
            ' unchanged.
            parent.State = CleanString("State", value, 50, allowEmpty, logs, logTemplate)
        End Sub

        Public Sub setZip(value As String, allowEmpty As Boolean, logs As List(Of ConversionLog), logTemplate As ConversionLog)
            ' Zip is kept as text of up to 20 characters, so leading zeros and ZIP+4 forms are not
            ' changed.
            parent.Zip = CleanString("Zip", value, 20, allowEmpty, logs, logTemplate)
        End Sub

        Public Function Validate() As MarriagePartyParent
            ' No check is made here: the parent is returned even when every name is empty. The
            ' witness validator, by contrast, drops a witness that has no name.
            Return parent
        End Function

    End Class

End Namespace
