Namespace Validators

    Public Class DocumentsValidator
        Inherits ValidatorBase

    End Class

End Namespace
