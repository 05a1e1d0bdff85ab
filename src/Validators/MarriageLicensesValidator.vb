Namespace Validators

    Public Class MarriageLicensesValidator
        Inherits ValidatorBase

    End Class

End Namespace
