Namespace Validators

    Public Class LegalsValidator
        Inherits ValidatorBase

    End Class

End Namespace
