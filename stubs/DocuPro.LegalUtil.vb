' Stand-in for the DocuPro.LegalUtil library (lot ranges and legal-description keys).

Namespace Global.DocuPro.LegalUtil
    Public Class Util
    End Class
    Public Enum ResolutionModes
        [Default]
    End Enum
    Public Class PatternProvider
    End Class
End Namespace
