''' <summary>Writes exception entries of a conversion section to the ConversionLog table.</summary>
Public Class ConversionLogWriter

    Public ReadOnly Property Section As GlobalMethods.ConversionSections

    Public Sub New(section As GlobalMethods.ConversionSections)
        Me.Section = section
    End Sub

    ''' <summary>Stores one ConversionLog row for ex (its message, and its inner exception when there is one).</summary>
    Public Shared Sub LogException(docID As Integer, docNumber As String, section As GlobalMethods.ConversionSections,
                                   comment As String, ex As Exception, type As GlobalMethods.EventType)
        GlobalMethods.WriteConversionLog(docID, docNumber, String.Empty, String.Empty, ex.Message,
                                         If(ex.InnerException Is Nothing, String.Empty, ex.InnerException.ToString()),
                                         comment, section.ToString(), type.ToString())
    End Sub

End Class
