Public Class ConversionLogWriter
End Class
