Namespace Validators

    Public Class SubdivisionsValidator
        Inherits ValidatorBase

    End Class

End Namespace
