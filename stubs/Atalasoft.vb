' Stand-in for the Atalasoft imaging and annotation libraries: only what ZENRATOR.ImageRedactions calls.

Namespace Global.Atalasoft.Imaging
    Public Class AtalaImage
    End Class
End Namespace
Namespace Global.Atalasoft.Imaging.Codec
    Public Class TiffEncoder
    End Class
    Public Enum TiffCompression
        None = 1
    End Enum
End Namespace
Namespace Global.Atalasoft.Annotate
    Public Class AnnotationBrush
    End Class
    Public Class AnnotationPen
    End Class
    Public Class LayerAnnotation
    End Class
    Public Class RectangleAnnotation
    End Class
    Namespace Formatters
        Public Class XmpFormatter
        End Class
    End Namespace
End Namespace
Namespace Global.Atalasoft.Annotate.UI
    Public Class AnnotationController
    End Class
    Public Class AnnotateViewer
    End Class
End Namespace
