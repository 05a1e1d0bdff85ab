Public Class AddressParser
    Public Class Address
    End Class
End Class
