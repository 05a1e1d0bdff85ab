Imports ConversionStorage.Domain

Namespace Validators

    ''' <summary>A subdivision (plat) code and its name; the caller cleans nothing, so the values are trimmed and fitted.</summary>
    Public Class SubdivisionsValidator
        Inherits ValidatorBase

        Private ReadOnly subdivision As New Subdivision

        Public Sub setSubdivisionName(value As String)
            subdivision.Name = Fit(value, 255)
        End Sub

        Public Sub setSubdivisionCode(value As String)
            subdivision.Code = Fit(value, 50)
        End Sub

        Public Function Validate() As Subdivision
            Return subdivision
        End Function
    End Class

End Namespace
