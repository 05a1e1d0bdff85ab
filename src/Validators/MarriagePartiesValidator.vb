Namespace Validators

    Public Class MarriagePartiesValidator
        Inherits ValidatorBase

        Public Enum Type
            Bride = 1
            Groom = 2
        End Enum
    End Class

End Namespace
