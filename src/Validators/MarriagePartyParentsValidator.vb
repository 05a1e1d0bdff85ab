Namespace Validators

    Public Class MarriagePartyParentsValidator
        Inherits ValidatorBase

        Public Enum Type
            Father = 1
            Mother = 2
        End Enum
    End Class

End Namespace
