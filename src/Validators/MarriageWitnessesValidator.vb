Imports System.Data.SqlClient
Imports ConversionStorage.Domain

Namespace Validators

    ''' <summary>Collects and checks a witness or the officiant of a marriage license.</summary>
    Public Class MarriageWitnessesValidator
        Inherits ValidatorBase

        ''' <summary>
        ''' setWitnessType stores the chosen member in WitnessType, so an ordinary witness is kept
        ''' as 0 and Officient as 1.
        ''' </summary>
        Public Enum Type
            None = 0
            Officient = 1
        End Enum

        ''' <summary>
        ''' This one object is filled by every setter and is what Validate returns, so each
        ''' validator instance describes a single witness or officiant.
        ''' </summary>
        Private ReadOnly witness As New MarriageWitness

        ''' <summary>
        ''' The license ID is nullable and is stored exactly as passed, Nothing included.
        ''' </summary>
        Public Sub setLicenseID(value As Integer?)
            witness.LicenseID = value
        End Sub

        Public Sub setWitnessType(value As Type)
            witness.WitnessType = value
        End Sub

        Public Sub setFullName(value As String, allowEmpty As Boolean, logs As List(Of ConversionLog), logTemplate As ConversionLog)
            ' The cleaned full name decides whether the witness is kept at all: if cleaning leaves
            ' it empty, Validate returns Nothing.
            witness.FullName = CleanString("FullName", value, 255, allowEmpty, logs, logTemplate)
        End Sub

        Public Sub setStreet(value As String, allowEmpty As Boolean, logs As List(Of ConversionLog), logTemplate As ConversionLog)
            witness.Street = CleanString("Street", value, 255, allowEmpty, logs, logTemplate)
        End Sub

        Public Sub setCity(value As String, allowEmpty As Boolean, logs As List(Of ConversionLog), logTemplate As ConversionLog)
            witness.City = CleanString("City", value, 100, allowEmpty, logs, logTemplate)
        End Sub

        Public Sub setState(value As String, conDest As SqlConnection, allowEmpty As Boolean, logs As List(Of ConversionLog), logTemplate As ConversionLog)
            ' State is cut to 50 characters, and the cut is logged by CleanString.
            witness.State = CleanString("State", value, 50, allowEmpty, logs, logTemplate)
        End Sub

        Public Sub setZip(value As String, allowEmpty As Boolean, logs As List(Of ConversionLog), logTemplate As ConversionLog)
            witness.Zip = CleanString("Zip", value, 20, allowEmpty, logs, logTemplate)
        End Sub

        Public Sub setTitle(value As String, allowEmpty As Boolean, logs As List(Of ConversionLog), logTemplate As ConversionLog)
            witness.Title = CleanString("Title", value, 100, allowEmpty, logs, logTemplate)
        End Sub

        ''' <summary>The witness, or Nothing when it has no name (no row is written for it).</summary>
        Public Function Validate() As MarriageWitness
            ' A witness with no name is dropped whole, so any street, city, state, zip or title
            ' set on it is discarded along with it.
            If String.IsNullOrEmpty(witness.FullName) Then Return Nothing
            Return witness
        End Function

    End Class

End Namespace
