' Stand-in for the ConversionStorage library: the vital-record entities (births, deaths, marriage licenses) (see ConversionStorage.vb).

Namespace Global.ConversionStorage
    Namespace Domain
        ''' <summary>A row of BirthAndDeath; RecordType is "Birth" or "Death".</summary>
        Public Class BirthAndDeath
            Public Property DocID As Integer
            Public Property RecordType As String
            Public Property LastName As String
            Public Property FirstName As String
            Public Property MiddleName As String
            Public Property FatherName As String
            Public Property MotherName As String
            Public Property Gender As String
            Public Property SSN As String
            Public Property BirthDate As Date?
            Public Property DeathDate As Date?
            Public Property City As String
            Public Property County As String
            Public Property PlaceOfDeath As String
            Public Property Cemetery As String
            Public Property Plot As String
            Public Property Informant As String
        End Class

        Public Class MarriageLicense
            Public Property DocID As Integer
            Public Property RecordedDocID As Integer?
            Public Property LicenseNumber As String
            Public Property RecordedDate As Date?
            Public Property RecordedBy As String
            Public Property RecordedByTitle As String
            Public Property ApplicationDate As Date?
            Public Property MarriageDate As Date?
            Public Property CeremonyPerformedBy As String
            Public Property CeremonyType As String
            Public Property CeremonyCounty As String
            Public Property CeremonyCity As String
            Public Property CeremonyState As String
            Public Property MarriageType As String
            Public Property MarriageLocation As String
            Public Property IssueDate As Date?
            Public Property IssuedBy As String
            Public Property IssuedByCounty As String
            Public Property IssuedByTitle As String
            Public Property ResidenceStreet As String
            Public Property ResidenceCity As String
            Public Property ResidenceState As String
            Public Property ResidenceZip As String
            Public Property MailToStreet As String
            Public Property MailToCity As String
            Public Property MailToState As String
            Public Property MailToZip As String
            Public Property ReturnedDate As Date?
            Public Property ReturnedBy As String
            Public Property ReturnedByTitle As String
            Public Property MaritalStatus As String
            Public Property FiveDayWaiver As Boolean
            Public Property HadCounceling As Boolean
            Public Property AreApplicantsRelated As Boolean
            Public Property HowRelated As String
        End Class

        ''' <summary>A bride or groom; PartyType holds MarriagePartiesValidator.Type.</summary>
        Public Class MarriageParty
            Public Property LicenseID As Integer?
            Public Property PartyType As Integer
            Public Property FirstName As String
            Public Property MiddleName As String
            Public Property LastName As String
            Public Property Suffix As String
            Public Property AltFirstName As String
            Public Property AltMiddleName As String
            Public Property AltLastName As String
            Public Property SSN As String
            Public Property BirthName As String
            Public Property MaidenName As String
            Public Property POB As String
            Public Property Birthplace As String
            Public Property Street As String
            Public Property City As String
            Public Property State As String
            Public Property Zip As String
            Public Property ResidenceCounty As String
            Public Property PrevMarriageLocation As String
            Public Property ApproximateEndDate As String
            Public Property FelonyLocation As String
            Public Property CourtType As String
            Public Property ProofDescription As String
            Public Property BirthCounty As String
            Public Property BirthCity As String
            Public Property TelephoneNumber As String
            Public Property EmailAddress As String
            Public Property PreviousPartner As String
            Public Property ProofTypeID As Integer?
            Public Property RaceID As Integer?
            Public Property EndReasonID As Integer?
            Public Property MarriageCount As Integer?
            Public Property College As Integer?
            Public Property Education As Integer?
            Public Property Gender As String
            Public Property ProofAge As String
            Public Property Classification As String
            Public Property DOB As Date?
            Public Property DateEnded As Date?
            Public Property HasFelonyConviction As Boolean
            Public Property IsFirstMarriage As Boolean
            Public Property OtherNotMarried As Boolean
            Public Property VoluntaryContribution As Boolean
            Public Property EitherMarried As Boolean
            Public Property RelatedToApplicant As Boolean
            Public Property DelinquentSupport As Boolean
            Public Property DivorcedLast30 As Boolean
        End Class

        ''' <summary>A party's father or mother; ParentType holds MarriagePartyParentsValidator.Type.</summary>
        Public Class MarriagePartyParent
            Public Property PartyID As Integer
            Public Property ParentType As Integer
            Public Property FullName As String
            Public Property FirstName As String
            Public Property MiddleName As String
            Public Property LastName As String
            Public Property MaidenName As String
            Public Property POB As String
            Public Property Location As String
            Public Property Address As String
            Public Property City As String
            Public Property State As String
            Public Property Zip As String
        End Class

        ''' <summary>A witness or the officiant; WitnessType holds MarriageWitnessesValidator.Type.</summary>
        Public Class MarriageWitness
            Public Property LicenseID As Integer?
            Public Property WitnessType As Integer
            Public Property FullName As String
            Public Property Street As String
            Public Property City As String
            Public Property State As String
            Public Property Zip As String
            Public Property Title As String
        End Class
    End Namespace

    Namespace DataController
        Public NotInheritable Class BirthAndDeath
            Public Shared Sub StoreBirthAndDeath(bd As Domain.BirthAndDeath)
                If bd Is Nothing Then Return
                Database.Insert("BirthAndDeath", "DocID", bd.DocID, "RecordType", bd.RecordType,
                                "LastName", bd.LastName, "FirstName", bd.FirstName, "MiddleName", bd.MiddleName,
                                "FatherName", bd.FatherName, "MotherName", bd.MotherName, "Gender", bd.Gender,
                                "SSN", bd.SSN, "BirthDate", bd.BirthDate, "DeathDate", bd.DeathDate,
                                "City", bd.City, "County", bd.County, "PlaceOfDeath", bd.PlaceOfDeath,
                                "Cemetery", bd.Cemetery, "Plot", bd.Plot, "Informant", bd.Informant)
            End Sub
        End Class

        Public NotInheritable Class MarriageLicense
            Public Shared Sub StoreLicenses(lic As Domain.MarriageLicense)
                If lic Is Nothing Then Return
                Database.Insert("MarriageLicenses", "DocID", lic.DocID, "RecordedDocID", lic.RecordedDocID,
                                "LicenseNumber", lic.LicenseNumber, "RecordedDate", lic.RecordedDate,
                                "RecordedBy", lic.RecordedBy, "RecordedByTitle", lic.RecordedByTitle,
                                "ApplicationDate", lic.ApplicationDate, "MarriageDate", lic.MarriageDate,
                                "CeremonyPerformedBy", lic.CeremonyPerformedBy, "CeremonyType", lic.CeremonyType,
                                "CeremonyCounty", lic.CeremonyCounty, "CeremonyCity", lic.CeremonyCity,
                                "CeremonyState", lic.CeremonyState, "MarriageType", lic.MarriageType,
                                "MarriageLocation", lic.MarriageLocation, "IssueDate", lic.IssueDate,
                                "IssuedBy", lic.IssuedBy, "IssuedByCounty", lic.IssuedByCounty,
                                "IssuedByTitle", lic.IssuedByTitle, "ResidenceStreet", lic.ResidenceStreet,
                                "ResidenceCity", lic.ResidenceCity, "ResidenceState", lic.ResidenceState,
                                "ResidenceZip", lic.ResidenceZip, "MailToStreet", lic.MailToStreet,
                                "MailToCity", lic.MailToCity, "MailToState", lic.MailToState,
                                "MailToZip", lic.MailToZip, "ReturnedDate", lic.ReturnedDate,
                                "ReturnedBy", lic.ReturnedBy, "ReturnedByTitle", lic.ReturnedByTitle,
                                "MaritalStatus", lic.MaritalStatus, "FiveDayWaiver", lic.FiveDayWaiver,
                                "HadCounceling", lic.HadCounceling, "AreApplicantsRelated", lic.AreApplicantsRelated,
                                "HowRelated", lic.HowRelated)
            End Sub
        End Class

        Public NotInheritable Class MarriageParty
            Public Shared Sub StoreMarriageParties(parties As List(Of Domain.MarriageParty))
                If parties Is Nothing Then Return
                For Each p As Domain.MarriageParty In parties
                    If p Is Nothing Then Continue For
                    Database.Insert("MarriageParties", "LicenseID", p.LicenseID, "PartyType", p.PartyType,
                                    "FirstName", p.FirstName, "MiddleName", p.MiddleName, "LastName", p.LastName,
                                    "Suffix", p.Suffix, "AltFirstName", p.AltFirstName, "AltMiddleName", p.AltMiddleName,
                                    "AltLastName", p.AltLastName, "SSN", p.SSN, "BirthName", p.BirthName,
                                    "MaidenName", p.MaidenName, "POB", p.POB, "Birthplace", p.Birthplace,
                                    "Street", p.Street, "City", p.City, "State", p.State, "Zip", p.Zip,
                                    "ResidenceCounty", p.ResidenceCounty, "PrevMarriageLocation", p.PrevMarriageLocation,
                                    "ApproximateEndDate", p.ApproximateEndDate, "FelonyLocation", p.FelonyLocation,
                                    "CourtType", p.CourtType, "ProofDescription", p.ProofDescription,
                                    "BirthCounty", p.BirthCounty, "BirthCity", p.BirthCity,
                                    "TelephoneNumber", p.TelephoneNumber, "EmailAddress", p.EmailAddress,
                                    "PreviousPartner", p.PreviousPartner, "ProofTypeID", p.ProofTypeID,
                                    "RaceID", p.RaceID, "EndReasonID", p.EndReasonID, "MarriageCount", p.MarriageCount,
                                    "College", p.College, "Education", p.Education, "Gender", p.Gender,
                                    "ProofAge", p.ProofAge, "Classification", p.Classification, "DOB", p.DOB,
                                    "DateEnded", p.DateEnded, "HasFelonyConviction", p.HasFelonyConviction,
                                    "IsFirstMarriage", p.IsFirstMarriage, "OtherNotMarried", p.OtherNotMarried,
                                    "VoluntaryContribution", p.VoluntaryContribution, "EitherMarried", p.EitherMarried,
                                    "RelatedToApplicant", p.RelatedToApplicant, "DelinquentSupport", p.DelinquentSupport,
                                    "DivorcedLast30", p.DivorcedLast30)
                Next
            End Sub
        End Class

        Public NotInheritable Class MarriagePartyParent
            Public Shared Sub StoreMarriagePartyParents(parents As List(Of Domain.MarriagePartyParent))
                If parents Is Nothing Then Return
                For Each p As Domain.MarriagePartyParent In parents
                    If p Is Nothing Then Continue For
                    Database.Insert("MarriagePartyParents", "PartyID", p.PartyID, "ParentType", p.ParentType,
                                    "FullName", p.FullName, "FirstName", p.FirstName, "MiddleName", p.MiddleName,
                                    "LastName", p.LastName, "MaidenName", p.MaidenName, "POB", p.POB,
                                    "Location", p.Location, "Address", p.Address, "City", p.City,
                                    "State", p.State, "Zip", p.Zip)
                Next
            End Sub
        End Class

        Public NotInheritable Class MarriageWitness
            Public Shared Sub StoreMarriageWitnesses(witnesses As List(Of Domain.MarriageWitness))
                If witnesses Is Nothing Then Return
                For Each w As Domain.MarriageWitness In witnesses
                    If w Is Nothing Then Continue For
                    Database.Insert("MarriageWitnesses", "LicenseID", w.LicenseID, "WitnessType", w.WitnessType,
                                    "FullName", w.FullName, "Street", w.Street, "City", w.City,
                                    "State", w.State, "Zip", w.Zip, "Title", w.Title)
                Next
            End Sub
        End Class
    End Namespace
End Namespace
