Imports ConversionStorage.Domain

Namespace Validators

    ''' <summary>A grantor or grantee of a document.</summary>
    Public Class PartiesValidator
        Inherits ValidatorBase

        Public Enum PartyType
            Grantor = 1
            Grantee = 2
        End Enum

        Private ReadOnly party As New Party

        ''' <summary>Cleans the name; a name without any letter or digit is rejected (logged, and no party is stored).</summary>
        Public Sub setPartyName(value As String, allowEmpty As Boolean, logs As List(Of ConversionLog), logTemplate As ConversionLog)
            party.Name = CleanString("Name", value, 500, allowEmpty, logs, logTemplate)
            If Not party.Name.Any(AddressOf Char.IsLetterOrDigit) Then
                If Trim(value & String.Empty).Length > 0 Then AddLog(logs, logTemplate, "Name", value, String.Empty, "not a name, party not stored")
                party.Name = String.Empty
            End If
        End Sub

        Public Sub setSortOrder(value As Integer)
            party.SortOrder = value
        End Sub

        Public Sub setPartyType(value As PartyType)
            party.PartyType = value
        End Sub

        Public Sub setDocID(value As Integer)
            party.DocID = value
        End Sub

        ''' <summary>The party, or Nothing when it has no valid name or no converted document (DocID 0).</summary>
        Public Function Validate() As Party
            If String.IsNullOrEmpty(party.Name) OrElse party.DocID = 0 Then Return Nothing
            Return party
        End Function
    End Class

End Namespace
