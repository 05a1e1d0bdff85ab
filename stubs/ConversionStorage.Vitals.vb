' Stand-in for the ConversionStorage library: the vital-record entities (births, deaths, marriage licenses) (see ConversionStorage.vb).

Namespace Global.ConversionStorage
    Namespace Domain
        Public Class BirthAndDeath
        End Class
        Public Class MarriageLicense
        End Class
        Public Class MarriageParty
        End Class
        Public Class MarriagePartyParent
        End Class
        Public Class MarriageWitness
        End Class
    End Namespace
    Namespace DataController
        Public NotInheritable Class BirthAndDeath
        End Class
        Public NotInheritable Class MarriageLicense
        End Class
        Public NotInheritable Class MarriageParty
        End Class
        Public NotInheritable Class MarriagePartyParent
        End Class
        Public NotInheritable Class MarriageWitness
        End Class
    End Namespace
End Namespace
