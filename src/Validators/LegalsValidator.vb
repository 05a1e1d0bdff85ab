Imports ConversionStorage.Domain

Namespace Validators

    ''' <summary>A legal description of a document: platted (subdivision, block, lot) or unplatted (section, township, range).</summary>
    Public Class LegalsValidator
        Inherits ValidatorBase

        ''' <summary>
        ''' There is one Legal per validator instance. Every setter writes into it, and Validate
        ''' returns this same object, so reusing an instance carries earlier values forward.
        ''' </summary>
        Private ReadOnly legal As New Legal

        Public Sub setDocID(value As Integer)
            legal.DocID = value
        End Sub

        Public Sub setSubdivisionID(value As Integer)
            legal.SubdivisionID = value
        End Sub

        Public Sub setBlock(value As String, allowEmpty As Boolean, logs As List(Of ConversionLog), logTemplate As ConversionLog)
            ' Block, Lot, Twp and Rge all use a limit of 20. The caller's allowEmpty, logs and
            ' logTemplate pass straight to CleanString, so the caller decides whether an empty
            ' value counts as a problem to report.
            legal.Block = CleanString("Block", value, 20, allowEmpty, logs, logTemplate)
        End Sub

        Public Sub setLot(value As String, allowEmpty As Boolean, logs As List(Of ConversionLog), logTemplate As ConversionLog)
            legal.Lot = CleanString("Lot", value, 20, allowEmpty, logs, logTemplate)
        End Sub

        ''' <summary>The section; a single digit is padded to two ("5" gives "05").</summary>
        Public Sub setSec(value As String, allowEmpty As Boolean, logs As List(Of ConversionLog), logTemplate As ConversionLog)
            legal.Sec = CleanString("Sec", value, 20, allowEmpty, logs, logTemplate)
            ' The padding looks at the cleaned text, not the raw input: "5" becomes "05", while
            ' "12", "A" and "5A" stay as they are.
            If legal.Sec.Length = 1 AndAlso Char.IsDigit(legal.Sec(0)) Then legal.Sec = "0" & legal.Sec
        End Sub

        Public Sub setTwp(value As String, allowEmpty As Boolean, logs As List(Of ConversionLog), logTemplate As ConversionLog)
            legal.Twp = CleanString("Twp", value, 20, allowEmpty, logs, logTemplate)
        End Sub

        Public Sub setRge(value As String, allowEmpty As Boolean, logs As List(Of ConversionLog), logTemplate As ConversionLog)
            legal.Rge = CleanString("Rge", value, 20, allowEmpty, logs, logTemplate)
        End Sub

        ''' <summary>The legal description text (e.g. the quarter calls).</summary>
        Public Sub setLegal(value As String, allowEmpty As Boolean, logs As List(Of ConversionLog), logTemplate As ConversionLog)
            ' Integer.MaxValue as the limit means the legal text has no practical length cap,
            ' unlike the other text fields.
            legal.LegalText = CleanString("Legal", value, Integer.MaxValue, allowEmpty, logs, logTemplate)
        End Sub

        ''' <summary>The comparison key of the legal text.</summary>
        Public Sub setLegalCompare(value As Long)
            legal.LegalCompare = value
        End Sub

        Public Sub setCustom1(value As String, allowEmpty As Boolean, logs As List(Of ConversionLog), logTemplate As ConversionLog)
            ' Custom1, Custom2 and Custom3 share the same 255 limit and the same pass-through of
            ' allowEmpty and logging.
            legal.Custom1 = CleanString("Custom1", value, 255, allowEmpty, logs, logTemplate)
        End Sub

        Public Sub setCustom2(value As String, allowEmpty As Boolean, logs As List(Of ConversionLog), logTemplate As ConversionLog)
            legal.Custom2 = CleanString("Custom2", value, 255, allowEmpty, logs, logTemplate)
        End Sub

        Public Sub setCustom3(value As String, allowEmpty As Boolean, logs As List(Of ConversionLog), logTemplate As ConversionLog)
            legal.Custom3 = CleanString("Custom3", value, 255, allowEmpty, logs, logTemplate)
        End Sub

        ''' <summary>Adds a line to the notes (an empty value adds nothing).</summary>
        Public Sub setNotes(value As String)
            ' Each call appends to the notes rather than replacing them, so repeated calls build
            ' up several lines. Appending a String.Empty turns Nothing into text before the trim.
            legal.Notes = AddLine(legal.Notes, Trim(value & String.Empty))
        End Sub

        Public Sub setLegalSort(value As Integer)
            legal.LegalSort = value
        End Sub

        ''' <summary>The legal, or Nothing when it belongs to no converted document (DocID 0).</summary>
        Public Function Validate() As Legal
            ' DocID is still 0 when setDocID was never called, so forgetting that call also makes
            ' Validate return Nothing.
            If legal.DocID = 0 Then Return Nothing
            Return legal
        End Function
    End Class

End Namespace
