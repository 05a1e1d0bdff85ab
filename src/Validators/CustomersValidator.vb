Namespace Validators

    Public Class CustomersValidator
        Inherits ValidatorBase

    End Class

End Namespace
