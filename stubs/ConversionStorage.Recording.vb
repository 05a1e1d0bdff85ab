' Stand-in for the ConversionStorage library: the recording entities (documents, instruments, parties, legals, images, historical index) (see ConversionStorage.vb).

Namespace Global.ConversionStorage
    Namespace Domain
        Public Class Instrument
        End Class
        Public Class Subdivision
        End Class
        Public Class Customer
        End Class
        Public Class Document
        End Class
        Public Class DocumentInstrument
        End Class
        Public Class Receipt
        End Class
        Public Class Image
        End Class
        Public Class Party
        End Class
        Public Class Legal
        End Class
        Public Class RelatedDocument
        End Class
        Public Class ConversionKey
        End Class
        Public Class HistoricalIndexListing
        End Class
        Public Class HistoricalIndexImage
        End Class
    End Namespace
    Namespace DataController
        Public NotInheritable Class Instruments
        End Class
        Public NotInheritable Class Subdivisions
        End Class
        Public NotInheritable Class Customers
        End Class
        Public NotInheritable Class Documents
        End Class
        Public NotInheritable Class DocumentInstruments
        End Class
        Public NotInheritable Class Receipt
        End Class
        Public NotInheritable Class Images
        End Class
        Public NotInheritable Class Parties
        End Class
        Public NotInheritable Class Legals
        End Class
        Public NotInheritable Class RelatedDocs
        End Class
        Public NotInheritable Class ConversionKeyProvider
        End Class
        Public NotInheritable Class HistoricalIndexListings
        End Class
        Public NotInheritable Class HistoricalIndexImages
        End Class
    End Namespace
End Namespace
