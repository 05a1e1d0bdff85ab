' Stand-in for the DocuPro.LegalUtil library (lot ranges and legal-description keys): only what
' ProcessLegalRecords calls.
Imports System.Text.RegularExpressions

Namespace Global.DocuPro.LegalUtil
    Public Class Util
        ''' <summary>The lots from lotFrom to lotTo, both included, when both are whole numbers; else an empty list.</summary>
        Public Function GetLotRange(lotFrom As String, lotTo As String) As List(Of String)
            Dim lots As New List(Of String)
            Dim a, b As Integer
            If Not (Integer.TryParse(lotFrom, Globalization.NumberStyles.None, Nothing, a) AndAlso
                    Integer.TryParse(lotTo, Globalization.NumberStyles.None, Nothing, b)) Then Return lots
            For i As Integer = a To b Step If(b < a, -1, 1)
                lots.Add(i.ToString())
            Next
            Return lots
        End Function
    End Class

    Public Enum ResolutionModes
        [Default]
    End Enum

    ''' <summary>The key of a legal description (see PatternProvider.GetPattern).</summary>
    Public Class LegalPattern
        Private ReadOnly _key As Long
        Friend Sub New(key As Long)
            _key = key
        End Sub
        Public Function ToInt64() As Long
            Return _key
        End Function
    End Class

    Public Class PatternProvider
        ''' <summary>The mode is not used: there is only the default one.</summary>
        Public Sub New(mode As ResolutionModes)
        End Sub

        ''' <summary>
        ''' The key of the land the quarter calls describe. Each call ("NE4SW4", "N2", "NE 1/4 SW 1/4";
        ''' calls are separated by "," ";" "&amp;" or "AND") marks its cells of the section, cut into an
        ''' 8 by 8 grid (bit row * 8 + column, row 0 south, column 0 west); the key is the bitmask of all
        ''' cells, so order, spacing and punctuation do not matter. Text with anything else in it (e.g.
        ''' "MW") gets the first 8 bytes of the MD5 of its upper-cased letters and digits.
        ''' </summary>
        Public Function GetPattern(legal As String) As LegalPattern
            Dim upper As String = (legal & "").ToUpperInvariant().Replace("1/4", "4").Replace("1/2", "2")
            Dim mask As Long = 0
            For Each call1 As String In Regex.Split(upper, "[,;&]|\bAND\b")
                call1 = Regex.Replace(call1, "[^A-Z0-9]", "")
                If Not Regex.IsMatch(call1, "^((NE|NW|SE|SW)4|[NSEW]2)+$") Then mask = 0 : Exit For
                ' The last part is the largest: NE4SW4 is the NE quarter of the SW quarter. Parts
                ' finer than a 64th of the section are not cut further.
                Dim x0 As Integer = 0, y0 As Integer = 0, wide As Integer = 8, high As Integer = 8
                For Each part As Match In Regex.Matches(call1, "(NE|NW|SE|SW)4|[NSEW]2", RegexOptions.RightToLeft)
                    Dim p As String = part.Value
                    If high > 1 AndAlso (p.Length = 3 OrElse p(0) = "N"c OrElse p(0) = "S"c) Then
                        high \= 2
                        If p(0) = "N"c Then y0 += high
                    End If
                    If wide > 1 AndAlso (p.Length = 3 OrElse p(0) = "E"c OrElse p(0) = "W"c) Then
                        wide \= 2
                        If p(p.Length - 2) = "E"c Then x0 += wide
                    End If
                Next
                For y As Integer = y0 To y0 + high - 1
                    For x As Integer = x0 To x0 + wide - 1
                        mask = mask Or (1L << (y * 8 + x))
                    Next
                Next
            Next
            If mask <> 0 Then Return New LegalPattern(mask)
            Dim bytes As Byte() = Text.Encoding.UTF8.GetBytes(Regex.Replace(upper, "[^A-Z0-9]", ""))
            Using md5 As Security.Cryptography.MD5 = Security.Cryptography.MD5.Create()
                Return New LegalPattern(BitConverter.ToInt64(md5.ComputeHash(bytes), 0))
            End Using
        End Function
    End Class
End Namespace
