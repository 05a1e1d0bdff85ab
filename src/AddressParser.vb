Imports System.Text.RegularExpressions

''' <summary>Splits an address held in up to four source fields into street, city, state and zip.</summary>
Public Class AddressParser

    Public Class Address
        Public Property Address As String = String.Empty
        Public Property City As String = String.Empty
        Public Property State As String = String.Empty
        Public Property Zip As String = String.Empty
    End Class

    ' US states, DC and Puerto Rico: two-letter codes and names.
    Private Const STATES As String = "|AL|Alabama|AK|Alaska|AZ|Arizona|AR|Arkansas|CA|California|CO|Colorado|CT|Connecticut|" &
        "DE|Delaware|DC|District of Columbia|FL|Florida|GA|Georgia|HI|Hawaii|ID|Idaho|IL|Illinois|IN|Indiana|IA|Iowa|" &
        "KS|Kansas|KY|Kentucky|LA|Louisiana|ME|Maine|MD|Maryland|MA|Massachusetts|MI|Michigan|MN|Minnesota|MS|Mississippi|" &
        "MO|Missouri|MT|Montana|NE|Nebraska|NV|Nevada|NH|New Hampshire|NJ|New Jersey|NM|New Mexico|NY|New York|" &
        "NC|North Carolina|ND|North Dakota|OH|Ohio|OK|Oklahoma|OR|Oregon|PA|Pennsylvania|PR|Puerto Rico|RI|Rhode Island|" &
        "SC|South Carolina|SD|South Dakota|TN|Tennessee|TX|Texas|UT|Utah|VT|Vermont|VA|Virginia|WA|Washington|" &
        "WV|West Virginia|WI|Wisconsin|WY|Wyoming|"

    ''' <summary>
    ''' The last non-empty field holds "city[,] state[,] zip" (each part may be missing; states as
    ''' code or name, zips of 5 or 9 digits). When it has no city, the fields before it that hold no
    ''' digits are taken into it ("Denver" / "Colorado 80401"). Fields left before it form Address.
    ''' </summary>
    Public Shared Function ParseAddress(field1 As String, field2 As String, field3 As String, field4 As String) As Address
        Dim lines As New List(Of String)
        For Each f As String In {field1, field2, field3, field4}
            If Trim(f) <> String.Empty Then lines.Add(Trim(f))
        Next
        Dim result As New Address
        Dim lastLine As String = String.Empty
        Do While lines.Count > 0
            lastLine = If(lastLine = String.Empty, lines(lines.Count - 1), lines(lines.Count - 1) & ", " & lastLine)
            lines.RemoveAt(lines.Count - 1)
            result = ParseLastLine(lastLine)
            If result.City <> String.Empty OrElse lines.Count = 0 OrElse lines(lines.Count - 1).Any(AddressOf Char.IsDigit) Then Exit Do
        Loop
        result.Address = String.Join(", ", lines)
        Return result
    End Function

    Private Shared Function ParseLastLine(line As String) As Address
        Dim result As New Address
        ' Commas become words of their own, so that a state is never matched across one.
        Dim words As List(Of String) = line.Replace(",", " , ").Split({" "c}, StringSplitOptions.RemoveEmptyEntries).ToList()
        If words.Count > 0 AndAlso Regex.IsMatch(words(words.Count - 1), "^\d{5}(-?\d{4})?$") Then
            result.Zip = words(words.Count - 1)
            words.RemoveAt(words.Count - 1)
        End If
        DropTrailingCommas(words)
        ' The longest state name (up to three words) that ends the line.
        For n As Integer = Math.Min(3, words.Count) To 1 Step -1
            Dim candidate As List(Of String) = words.GetRange(words.Count - n, n)
            If Not candidate.Contains(",") AndAlso STATES.IndexOf("|" & String.Join(" ", candidate) & "|", StringComparison.OrdinalIgnoreCase) >= 0 Then
                result.State = String.Join(" ", candidate)
                words.RemoveRange(words.Count - n, n)
                Exit For
            End If
        Next
        DropTrailingCommas(words)
        result.City = String.Join(" ", words).Replace(" ,", ",")
        Return result
    End Function

    Private Shared Sub DropTrailingCommas(words As List(Of String))
        Do While words.Count > 0 AndAlso words(words.Count - 1) = ","
            words.RemoveAt(words.Count - 1)
        Loop
    End Sub

End Class
