Namespace Validators

    Public Class BirthAndDeathValidator
        Inherits ValidatorBase

    End Class

End Namespace
