' Stand-in for the ConversionStorage library: the recording entities (documents, instruments, parties, legals, images, historical index) (see ConversionStorage.vb).
' Each DataController method writes its entity into the src/Destination.sql table of the same
' meaning; an ID of 0 for an optional link (customer, receipt, subdivision, related document,
' parent listing) is stored as NULL.

Namespace Global.ConversionStorage
    Namespace Domain
        Public Class Instrument
            Public Property Code As String
            Public Property Name As String
        End Class
        Public Class Subdivision
            Public Property Code As String
            Public Property Name As String
        End Class
        Public Class Customer
            Public Property CustName As String
            Public Property Address1 As String
            Public Property Address2 As String
            Public Property City As String
            Public Property State As String
            Public Property Zip As String
            Public Property Phone As String
            Public Property Fax As String
            Public Property Email As String
            Public Property Contact As String
            Public Property Credit As Boolean
            Public Property Debit As Boolean
            Public Property ExternalID As String
        End Class
        Public Class Document
            Public Property DocID As Integer
            Public Property DocNum As String
            Public Property DocDate As Date?
            Public Property DeptID As Integer
            Public Property RecDateTime As Date?
            Public Property CustID As Integer
            Public Property ReceiptID As Integer
            Public Property ReceivedFrom As String
            Public Property ReturnTo As String
            Public Property ReturnAddress1 As String
            Public Property ReturnAddress2 As String
            Public Property ReturnCity As String
            Public Property ReturnState As String
            Public Property ReturnZip As String
            Public Property Pages As Integer
            Public Property Notes As String
            Public Property UCCDesc As String
            Public Property ReleasedBy As String
            Public Property FileNumber As String
            Public Property Exempt As Boolean
            Public Property Charged As Boolean
            Public Property TitleNumber As String
            Public Property DateCreated As Date?
            Public Property CreatorID As Integer
            Public Property Consideration As Decimal
            Public Property DateReturned As Date?
            Public Property DateModified As Date?
            Public Property LastModID As Integer
            Public Property DateValidated As Date?
            Public Property ExpirationDate As Date?
            Public Property MortgageAmount As Decimal
            Public Property Paid As Decimal
            Public Property eVendorID As Integer
            Public Property OldDocNumber As String
        End Class
        Public Class DocumentInstrument
            Public Property DocumentId As Integer
            Public Property InstrumentId As Integer
            Public Property Book As String
            Public Property Page As String
            Public Property Volume As String
            Public Property IsPrimary As Boolean
        End Class
        Public Class Receipt
            Public Property ReceiptNumber As String
            Public Property ReceiptDateTime As Date?
            Public Property Amount As Decimal
        End Class
        Public Class Image
            Public Property DocID As Integer
            Public Property PageNumber As Integer
            Public Property FileName As String
            Public Property RelativePath As String
            Public Property IsRestricted As Boolean
        End Class
        Public Class Party
            Public Property DocID As Integer
            ''' <summary>The number of WelvoVio's PartiesValidator.PartyType (1 grantor, 2 grantee).</summary>
            Public Property PartyType As Integer
            Public Property Name As String
            Public Property SortOrder As Integer
        End Class
        Public Class Legal
            Public Property DocID As Integer
            Public Property SubdivisionID As Integer
            Public Property Block As String
            Public Property Lot As String
            Public Property Sec As String
            Public Property Twp As String
            Public Property Rge As String
            ''' <summary>The legal description text (column Legal).</summary>
            Public Property LegalText As String
            Public Property LegalCompare As Long
            Public Property Custom1 As String
            Public Property Custom2 As String
            Public Property Custom3 As String
            Public Property Notes As String
            Public Property LegalSort As Integer
        End Class
        Public Class RelatedDocument
            Public Property DocID As Integer
            Public Property RelatedDocID As Integer
            Public Property RelatedDocNumber As String
        End Class
        Public Class ConversionKey
            Public Property DocID As Integer
            ''' <summary>The document's key in the source system.</summary>
            Public Property DocumentID As String
            Public Property Department As String
            Public Property AttachmentID As String
        End Class
        Public Class HistoricalIndexListing
            Public Property Name As String
            Public Property ParentID As Integer
        End Class
        Public Class HistoricalIndexImage
            Public Property IndexListingID As Integer
            Public Property FileName As String
            Public Property RelativePath As String
            Public Property PageNumber As Integer
        End Class
    End Namespace
    Namespace DataController
        Friend Module StoreHelpers
            ''' <summary>An optional link: 0 means none and is stored as NULL.</summary>
            Friend Function IdOrNull(id As Integer) As Object
                If id = 0 Then Return Nothing
                Return id
            End Function
        End Module
        Public NotInheritable Class Instruments
            Public Shared Sub StoreInstrument(i As Domain.Instrument)
                Database.Insert("Instruments", "Code", i.Code, "Name", i.Name)
            End Sub
        End Class
        Public NotInheritable Class Subdivisions
            Public Shared Sub StoreSubdivision(s As Domain.Subdivision)
                Database.Insert("Subdivisions", "Code", s.Code, "Name", s.Name)
            End Sub
        End Class
        Public NotInheritable Class Customers
            Public Shared Sub StoreCustomer(c As Domain.Customer)
                Database.Insert("Customers", "Name", c.CustName, "Address1", c.Address1, "Address2", c.Address2,
                                "City", c.City, "State", c.State, "Zip", c.Zip, "Phone", c.Phone, "Fax", c.Fax,
                                "Email", c.Email, "Contact", c.Contact, "Credit", c.Credit, "Debit", c.Debit,
                                "ExternalID", c.ExternalID)
            End Sub
        End Class
        Public NotInheritable Class Documents
            Public Shared Sub StoreDocument(d As Domain.Document)
                Database.Insert("Documents", Columns(d))
            End Sub

            ''' <summary>Writes every column of the document row d.DocID.</summary>
            Public Shared Sub UpdateDocument(d As Domain.Document)
                Dim pairs() As Object = Columns(d)
                Dim sets As New List(Of String)
                Dim args As New List(Of Object)
                For i As Integer = 0 To pairs.Length - 2 Step 2
                    sets.Add(pairs(i) & " = @" & pairs(i))
                    args.Add("@" & pairs(i))
                    args.Add(pairs(i + 1))
                Next
                args.Add("@DocID")
                args.Add(d.DocID)
                Database.Execute("UPDATE Documents SET " & String.Join(", ", sets) & " WHERE DocID = @DocID", args.ToArray())
            End Sub

            ''' <summary>Column names and values of a document, in pairs.</summary>
            Private Shared Function Columns(d As Domain.Document) As Object()
                Return New Object() {"DocNumber", d.DocNum, "DocumentDate", d.DocDate, "DepartmentID", d.DeptID,
                    "RecordDateTime", d.RecDateTime, "CustomerID", IdOrNull(d.CustID), "ReceiptID", IdOrNull(d.ReceiptID),
                    "ReceivedFrom", d.ReceivedFrom, "ReturnTo", d.ReturnTo, "ReturnAdd1", d.ReturnAddress1,
                    "ReturnAdd2", d.ReturnAddress2, "ReturnCity", d.ReturnCity, "ReturnState", d.ReturnState,
                    "ReturnZip", d.ReturnZip, "Pages", d.Pages, "Notes", d.Notes, "UCCDesc", d.UCCDesc,
                    "ReleasedBy", d.ReleasedBy, "FileNumber", d.FileNumber, "Exempt", d.Exempt, "Charged", d.Charged,
                    "TitleNumber", d.TitleNumber, "CreateDateTime", d.DateCreated, "CreatorID", d.CreatorID,
                    "Consideration", d.Consideration, "DateReturned", d.DateReturned, "LastModDateTime", d.DateModified,
                    "LastModID", d.LastModID, "ValidatedDate", d.DateValidated, "ExpirationDate", d.ExpirationDate,
                    "MortgageAmount", d.MortgageAmount, "Paid", d.Paid, "eVendorID", d.eVendorID, "OldDocNumber", d.OldDocNumber}
            End Function
        End Class
        Public NotInheritable Class DocumentInstruments
            Public Shared Sub StoreDocumentInstrument(di As Domain.DocumentInstrument)
                Database.Insert("DocInstruments", "DocID", di.DocumentId, "InstrumentID", di.InstrumentId,
                                "Book", di.Book, "Page", di.Page, "Volume", di.Volume, "IsPrimary", di.IsPrimary)
            End Sub
        End Class
        Public NotInheritable Class Receipt
            Public Shared Sub StoreReceipt(r As Domain.Receipt)
                Database.Insert("Receipts", "ReceiptNumber", r.ReceiptNumber, "ReceiptDateTime", r.ReceiptDateTime, "Amount", r.Amount)
            End Sub
        End Class
        Public NotInheritable Class Images
            Public Shared Sub StoreImage(i As Domain.Image)
                Database.Insert("Images", "DocID", i.DocID, "PageNumber", i.PageNumber, "FileName", i.FileName,
                                "RelativePath", i.RelativePath, "IsRestricted", i.IsRestricted)
            End Sub
        End Class
        Public NotInheritable Class Parties
            Public Shared Sub StoreParty(p As Domain.Party)
                Database.Insert("Parties", "DocID", p.DocID, "PartyType", p.PartyType, "Name", p.Name, "SortOrder", p.SortOrder)
            End Sub
        End Class
        Public NotInheritable Class Legals
            Public Shared Sub StoreLegal(l As Domain.Legal)
                Database.Insert("Legals", "DocID", l.DocID, "SubdivisionID", IdOrNull(l.SubdivisionID), "Block", l.Block,
                                "Lot", l.Lot, "Sec", l.Sec, "Twp", l.Twp, "Rge", l.Rge, "Legal", l.LegalText,
                                "LegalCompare", l.LegalCompare, "Custom1", l.Custom1, "Custom2", l.Custom2,
                                "Custom3", l.Custom3, "Notes", l.Notes, "LegalSort", l.LegalSort)
            End Sub
        End Class
        Public NotInheritable Class RelatedDocs
            Public Shared Sub StoreRelatedDoc(r As Domain.RelatedDocument)
                Database.Insert("RelatedDocs", "DocID", r.DocID, "RelatedDocID", IdOrNull(r.RelatedDocID), "RelatedDocNumber", r.RelatedDocNumber)
            End Sub
        End Class
        Public NotInheritable Class ConversionKeyProvider
            Public Shared Sub StoreConversionKey(k As Domain.ConversionKey)
                Database.Insert("ConversionKey", "DocID", k.DocID, "DocumentID", k.DocumentID,
                                "Department", k.Department, "AttachmentID", k.AttachmentID)
            End Sub
        End Class
        Public NotInheritable Class HistoricalIndexListings
            Public Shared Sub StoreHistoricalIndexListing(l As Domain.HistoricalIndexListing)
                Database.Insert("HistoricalIndexListings", "Name", l.Name, "ParentID", IdOrNull(l.ParentID))
            End Sub
        End Class
        Public NotInheritable Class HistoricalIndexImages
            Public Shared Sub StoreHistoricalIndexImage(i As Domain.HistoricalIndexImage)
                Database.Insert("HistoricalIndexImages", "IndexListingID", i.IndexListingID, "FileName", i.FileName,
                                "RelativePath", i.RelativePath, "PageNumber", i.PageNumber)
            End Sub
        End Class
    End Namespace
End Namespace
