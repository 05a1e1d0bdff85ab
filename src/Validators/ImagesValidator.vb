Namespace Validators

    Public Class ImagesValidator
        Inherits ValidatorBase

    End Class

End Namespace
