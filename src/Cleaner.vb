Imports System.Text
Imports ConversionStorage.Domain

''' <summary>Cleans source text before it is validated and stored.</summary>
Public Module Cleaner

    ''' <summary>
    ''' Removes control and format (invisible) characters, folds runs of white space into one
    ''' space and trims the ends (Nothing gives ""). When that changes the text, a copy of
    ''' logTemplate with the original and new values is added to logs.
    ''' </summary>
    Public Function cleanText(text As String, logs As List(Of ConversionLog), logTemplate As ConversionLog) As String
        Dim original As String = text & String.Empty
        Dim sb As New StringBuilder(original.Length)
        For Each c As Char In original
            If Char.IsWhiteSpace(c) Then
                If sb.Length > 0 AndAlso sb(sb.Length - 1) <> " "c Then sb.Append(" "c)
            ElseIf Not Char.IsControl(c) AndAlso Char.GetUnicodeCategory(c) <> Globalization.UnicodeCategory.Format Then
                sb.Append(c)
            End If
        Next
        Dim result As String = sb.ToString().TrimEnd(" "c)
        If result <> original AndAlso logs IsNot Nothing Then
            Dim t As ConversionLog = If(logTemplate, New ConversionLog)
            logs.Add(New ConversionLog With {.DocID = t.DocID, .DocNumber = t.DocNumber, .ConversionSection = t.ConversionSection,
                     .OriginalValue = original, .NewValue = result, .Exception = String.Empty, .InnerException = String.Empty,
                     .Comment = "Cleaned text", .Type = GlobalMethods.EventType.Validation.ToString()})
        End If
        Return result
    End Function

End Module
