Imports ConversionStorage.Domain

Namespace Validators

    ''' <summary>A folder of the historical index (ParentID 0: a top-level folder). The caller reuses one validator for a chain of folders.</summary>
    Public Class HistoricalIndexListingValidator
        Inherits ValidatorBase

        Private name As String
        Private parentID As Integer

        Public Sub setName(value As String)
            name = Fit(value, 255)
        End Sub

        Public Sub setParentID(value As Integer)
            parentID = value
        End Sub

        ''' <summary>A new listing, or Nothing when the name is empty.</summary>
        Public Function Validate() As HistoricalIndexListing
            If String.IsNullOrEmpty(name) Then Return Nothing
            Return New HistoricalIndexListing With {.Name = name, .ParentID = parentID}
        End Function
    End Class

End Namespace
