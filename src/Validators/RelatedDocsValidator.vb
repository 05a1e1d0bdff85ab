Imports ConversionStorage.Domain

Namespace Validators

    ''' <summary>A link from a document to another, by ID or (when that one was not converted) by number.</summary>
    Public Class RelatedDocsValidator
        Inherits ValidatorBase

        Private ReadOnly related As New RelatedDocument

        Public Sub setDocID(value As Integer)
            related.DocID = value
        End Sub

        Public Sub setRelatedDocNumber(value As String)
            related.RelatedDocNumber = Fit(value, 50)
        End Sub

        ''' <summary>
        ''' The link, or Nothing when it starts at no converted document (DocID 0) or names no
        ''' document to link to (the caller finds the target's ID from the number).
        ''' </summary>
        Public Function Validate() As RelatedDocument
            If related.DocID = 0 OrElse String.IsNullOrEmpty(related.RelatedDocNumber) Then Return Nothing
            Return related
        End Function
    End Class

End Namespace
