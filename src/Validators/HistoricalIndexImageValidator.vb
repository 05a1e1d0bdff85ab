Namespace Validators

    Public Class HistoricalIndexImageValidator
        Inherits ValidatorBase

    End Class

End Namespace
