Imports ConversionStorage.Domain

Namespace Validators

    ''' <summary>A page image of the historical index, stored under its listing (folder).</summary>
    Public Class HistoricalIndexImageValidator
        Inherits ValidatorBase

        ''' <summary>
        ''' The setters fill this one image in place and Validate hands back the same object, so
        ''' each validator instance describes a single image.
        ''' </summary>
        Private ReadOnly image As New HistoricalIndexImage

        Public Sub setIndexListingID(value As Integer)
            image.IndexListingID = value
        End Sub

        Public Sub setFileName(value As String)
            ' The file name gets a limit of 255 from Fit, and the relative path gets 500.
            image.FileName = Fit(value, 255)
        End Sub

        Public Sub setRelativePath(value As String)
            image.RelativePath = Fit(value, 500)
        End Sub

        Public Sub setPageNumber(value As Integer)
            image.PageNumber = value
        End Sub

        Public Function Validate() As HistoricalIndexImage
            ' Unlike ImagesValidator.Validate, this performs no check, so an image whose fields
            ' were never set is still returned.
            Return image
        End Function
    End Class

End Namespace
