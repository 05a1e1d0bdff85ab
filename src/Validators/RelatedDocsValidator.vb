Namespace Validators

    Public Class RelatedDocsValidator
        Inherits ValidatorBase

    End Class

End Namespace
