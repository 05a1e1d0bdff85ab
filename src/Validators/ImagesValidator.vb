Imports ConversionStorage.Domain

Namespace Validators

    ''' <summary>One page image of a document.</summary>
    Public Class ImagesValidator
        Inherits ValidatorBase

        Private ReadOnly image As New Image

        Public Sub setDocID(value As Integer)
            image.DocID = value
        End Sub

        Public Sub setPageNumber(value As Integer)
            image.PageNumber = value
        End Sub

        Public Sub setFileName(value As String)
            image.FileName = Fit(value, 255)
        End Sub

        Public Sub setRelativePath(value As String)
            image.RelativePath = Fit(value, 500)
        End Sub

        ''' <summary>Non-zero (or True) marks the page restricted.</summary>
        Public Sub setRestrictedFlag(value As Boolean)
            image.IsRestricted = value
        End Sub

        ''' <summary>The image, or Nothing when it has no file name.</summary>
        Public Function Validate() As Image
            If String.IsNullOrEmpty(image.FileName) Then Return Nothing
            Return image
        End Function
    End Class

End Namespace
