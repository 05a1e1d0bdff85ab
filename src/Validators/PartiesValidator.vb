Namespace Validators

    Public Class PartiesValidator
        Inherits ValidatorBase

        Public Enum PartyType
            Grantor = 1
            Grantee = 2
        End Enum
    End Class

End Namespace
