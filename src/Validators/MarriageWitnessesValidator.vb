Namespace Validators

    Public Class MarriageWitnessesValidator
        Inherits ValidatorBase

        Public Enum Type
            None = 0
            Officient = 1
        End Enum
    End Class

End Namespace
