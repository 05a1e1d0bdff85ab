Imports System.Globalization
Imports ConversionStorage.Domain

Namespace Validators

    ''' <summary>
    ''' Shared checks of the validators. The conventions every setter follows:
    ''' - allowEmpty (the Boolean after the value): True lets an empty value through as empty;
    '''   False logs an empty value as rejected.
    ''' - dates take the value, its format (DATE_FORMAT or DATE_FORMAT_TIME), then an optional
    '''   default that stands in for an empty or unreadable value.
    ''' - logs and logTemplate: a changed or rejected value adds a copy of the row's template,
    '''   with the original and new values, to logs (nothing is logged when logs is Nothing).
    ''' </summary>
    Public MustInherit Class ValidatorBase

        Protected Shared Sub AddLog(logs As List(Of ConversionLog), logTemplate As ConversionLog, field As String,
                                    originalValue As String, newValue As String, comment As String)
            If logs Is Nothing Then Return
            Dim t As ConversionLog = If(logTemplate, New ConversionLog)
            logs.Add(New ConversionLog With {.DocID = t.DocID, .DocNumber = t.DocNumber,
                     .ConversionSection = t.ConversionSection, .OriginalValue = originalValue,
                     .NewValue = newValue, .Exception = String.Empty, .InnerException = String.Empty,
                     .Comment = field & ": " & comment, .Type = GlobalMethods.EventType.Validation.ToString()})
        End Sub

        ''' <summary>Cleans a text value and cuts it to maxLength.</summary>
        Protected Shared Function CleanString(field As String, value As String, maxLength As Integer, allowEmpty As Boolean,
                                              logs As List(Of ConversionLog), logTemplate As ConversionLog) As String
            Dim result As String = Cleaner.cleanText(value & String.Empty, logs, logTemplate)
            If result.Length > maxLength Then
                AddLog(logs, logTemplate, field, result, result.Substring(0, maxLength), "value cut to " & maxLength & " characters")
                result = result.Substring(0, maxLength)
            End If
            If result.Length = 0 AndAlso Not allowEmpty Then AddLog(logs, logTemplate, field, value, String.Empty, "required value is empty")
            Return result
        End Function

        ''' <summary>
        ''' Reads a date in the given format (or any US date form); an empty or unreadable value gives
        ''' defaultValue, or Nothing when there is none.
        ''' </summary>
        Protected Shared Function ParseDate(field As String, value As String, format As String, defaultValue As String, allowEmpty As Boolean,
                                            logs As List(Of ConversionLog), logTemplate As ConversionLog) As Date?
            Dim text As String = Trim(value & String.Empty)
            Dim parsed As Date
            Dim us As CultureInfo = CultureInfo.GetCultureInfo("en-US")
            If text.Length > 0 Then
                If Date.TryParseExact(text, format, us, DateTimeStyles.AllowWhiteSpaces, parsed) OrElse
                   Date.TryParse(text, us, DateTimeStyles.AllowWhiteSpaces, parsed) Then Return parsed
                AddLog(logs, logTemplate, field, text, defaultValue & String.Empty, "not a date")
            ElseIf Not allowEmpty Then
                AddLog(logs, logTemplate, field, text, defaultValue & String.Empty, "required date is empty")
            End If
            If String.IsNullOrEmpty(defaultValue) Then Return Nothing
            Return Date.Parse(defaultValue, us)
        End Function

        ''' <summary>Reads a number; text that is not one gives 0 and is logged.</summary>
        Protected Shared Function ParseDecimal(field As String, value As String, logs As List(Of ConversionLog), logTemplate As ConversionLog) As Decimal
            Dim text As String = Trim(value & String.Empty)
            Dim parsed As Decimal
            If text.Length = 0 Then Return 0
            If Decimal.TryParse(text, NumberStyles.Any, CultureInfo.GetCultureInfo("en-US"), parsed) Then Return parsed
            AddLog(logs, logTemplate, field, text, "0", "not a number")
            Return 0
        End Function

        ''' <summary>Trims a value that comes without logs and cuts it to the column size.</summary>
        Protected Shared Function Fit(value As String, maxLength As Integer) As String
            Dim text As String = Trim(value & String.Empty)
            If text.Length > maxLength Then Return text.Substring(0, maxLength)
            Return text
        End Function

        ''' <summary>Runs a one-value query (parameter @value) on con; the first column of the first row as an ID, 0 when there is none.</summary>
        Protected Shared Function LookupID(con As SqlClient.SqlConnection, sql As String, value As String) As Integer
            Using cmd As New SqlClient.SqlCommand(sql, con)
                cmd.Parameters.AddWithValue("@value", value)
                Dim result As Object = cmd.ExecuteScalar()
                If result Is Nothing OrElse IsDBNull(result) Then Return 0
                Return CInt(result)
            End Using
        End Function

        ''' <summary>text with line added as a new line (an empty line adds nothing).</summary>
        Protected Shared Function AddLine(text As String, line As String) As String
            If String.IsNullOrEmpty(line) Then Return text
            If String.IsNullOrEmpty(text) Then Return line
            Return text & Environment.NewLine & line
        End Function

    End Class

End Namespace
