Namespace Validators

    Public Class HistoricalIndexListingValidator
        Inherits ValidatorBase

    End Class

End Namespace
