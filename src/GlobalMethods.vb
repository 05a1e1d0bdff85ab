Public Module GlobalMethods

    Public Enum ConversionSections
        Instruments
        Subdivisions
        Customers
        Documents
        Parties
        Legals
        RelatedDocs
        Images
        Redactions
        HistoricalIndex
        Birth
        Death
        Marriage
    End Enum

    Public Enum EventType
        Exception
        Update
        Validation
    End Enum

    Public Enum CopyOrMoveImage
        CopyOverwrite
        CopySkip
        Move
    End Enum

End Module
