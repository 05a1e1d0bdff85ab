Imports ConversionStorage.Domain

Namespace Validators

    ''' <summary>An instrument code and its name (the source's description).</summary>
    Public Class InstrumentsValidator
        Inherits ValidatorBase

        Private ReadOnly instrument As New Instrument
        Private ReadOnly logTemplate As New ConversionLog With {.ConversionSection = GlobalMethods.ConversionSections.Instruments.ToString()}

        Public Sub setInstrumentName(value As String, logs As List(Of ConversionLog))
            instrument.Name = CleanString("Name", value, 100, True, logs, logTemplate)
        End Sub

        ''' <summary>Sets the code; an instrument without a description is named by its code, and that is logged.</summary>
        Public Sub setCode(value As String, name As String, logs As List(Of ConversionLog))
            logTemplate.DocNumber = Trim(value & String.Empty)
            instrument.Code = CleanString("Code", value, 20, False, logs, logTemplate)
            If String.IsNullOrEmpty(instrument.Name) Then
                instrument.Name = CleanString("Name", instrument.Code, 100, True, logs, logTemplate)
                AddLog(logs, logTemplate, "Name", name & String.Empty, instrument.Name, "empty description, the code is used as the name")
            End If
        End Sub

        Public Function Validate() As Instrument
            Return instrument
        End Function
    End Class

End Namespace
