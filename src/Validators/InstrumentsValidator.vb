Namespace Validators

    Public Class InstrumentsValidator
        Inherits ValidatorBase

    End Class

End Namespace
