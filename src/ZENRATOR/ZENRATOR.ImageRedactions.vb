Imports Atalasoft.Annotate
Imports Atalasoft.Imaging
Imports Atalasoft.Annotate.UI
Imports System.Data.OleDb
Imports System.Drawing.Imaging

Namespace ZENRATOR
Public Class ImageRedactions
    Private _connection As OleDbConnection
    Public Property Connection() As OleDbConnection
        Get
            Return _connection
        End Get
        Set(ByVal value As OleDbConnection)
            _connection = value
        End Set
    End Property
    ''' <summary>
    ''' Adds one black box from corner coordinates and stores the annotation layer as an XMP
    ''' property on the bitmap.
    ''' </summary>
    Public Sub EmbedRedactions(ByRef image As Bitmap, ByVal x1 As Integer, ByVal x2 As Integer, ByVal y1 As Integer, ByVal y2 As Integer)
        Dim ctlr As New AnnotationController
        Dim redaction As RectangleAnnotation
        Dim red As New AnnotationBrush(Color.Black)
        Dim xmp As New Formatters.XmpFormatter
        Dim cmd As New OleDbCommand


        cmd.Connection = _connection
        xmp.CreateXmpPacket = True

        'check for layers
        If ctlr.Layers.Count = 0 Then ctlr.Layers.Add(New LayerAnnotation)

        'check for current layer
        If ctlr.CurrentLayer Is Nothing Then ctlr.CurrentLayer = ctlr.Layers.Item(0)


        'mark the redactions
        If x2 > x1 And y2 > y1 Then
            Dim rect As Rectangle
            rect = New Rectangle(x1, y1, x2 - x1, y2 - y1)
            redaction = New RectangleAnnotation(rect, red, Nothing)
            ctlr.CurrentLayer.Items.Add(redaction)
        End If


        ' Reversed or zero-size coordinates add no rectangle, so the image is left unchanged.
        If ctlr.CurrentLayer.Items.Count > 0 Then
            ' PropertyItem has no public constructor, so an existing item is reused as a template;
            ' the image must already carry at least one property item.
            Dim curProp As PropertyItem

            'for now we'll grab the default property
            curProp = image.PropertyItems(0)

            curProp.Id = &H2BC 'property item id for xmp data
            curProp.Type = 1 'ByteType
            curProp.Value = ctlr.Save(xmp)
            ' Len has to match the byte count of the XMP packet just assigned.
            curProp.Len = curProp.Value.Length
            'save the property to the bitmap
            image.SetPropertyItem(curProp)
        End If

        cmd.Dispose()
        ctlr.Dispose()
    End Sub
    Public Sub WriteRedactions(ByVal imagePath As String, ByVal table As DataTable)
        'this approach is a one-time embed
        'the embed is applied once, before the image is sent to storage
        'we cannot change a stored annotation
        'we could, however, store a new version of the map in the db and embed it
        Dim tif As AtalaImage = New AtalaImage(imagePath, 0, Nothing)
        Dim viewer As New AnnotateViewer

        Try
            Dim xmp As New Formatters.XmpFormatter
            Dim encoder As New Atalasoft.Imaging.Codec.TiffEncoder(CType(2, Atalasoft.Imaging.Codec.TiffCompression))

            viewer.Open(imagePath)

            'check for layers
            If viewer.Annotations.Layers.Count = 0 Then viewer.Annotations.Layers.Add(New LayerAnnotation)

            For Each row As Object In table.Rows

                ' Appending "" turns a null field into an empty string, which Val reads as 0.
                Dim x1 As Integer = Val(row("X1") & "")
                Dim x2 As Integer = Val(row("X2") & "")
                Dim y1 As Integer = Val(row("Y1") & "")
                Dim y2 As Integer = Val(row("Y2") & "")


                Dim rectangle As New RectangleAnnotation(New AnnotationBrush(Color.Black), New AnnotationPen(Color.Black, 1))
                ' Example: X1=10, X2=110, Y1=20, Y2=70 gives a 100 by 50 box at (10, 20).
                Dim rectSize As SizeF = New SizeF(x2 - x1, y2 - y1)
                Dim point As New PointF(x1, y1)
                rectangle.Location = point
                rectangle.Size = rectSize
                rectangle.Translucent = False

                viewer.Annotations.Layers(0).Items.Add(rectangle)
            Next
            ' Xmp must be set before Save so the annotation packet is written into the re-encoded
            ' TIFF.
            encoder.Xmp = viewer.Annotations.Save(xmp)
            ' The result replaces the file the image was read from: Create empties it first, so no
            ' bytes of a longer original are left after the new image.
            Using imgStream As New IO.FileStream(imagePath, IO.FileMode.Create, IO.FileAccess.ReadWrite, IO.FileShare.Read)
                encoder.Save(imgStream, viewer.Image, Nothing)
            End Using
        Finally
            If Not viewer Is Nothing Then viewer.Dispose()
            tif.Dispose()
        End Try
    End Sub
End Class
End Namespace
