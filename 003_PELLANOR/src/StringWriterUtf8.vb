' A StringWriter that reports UTF-8 as its encoding, so an XmlSerializer or XmlWriter writing into it
' declares encoding="utf-8" in the XML declaration instead of the StringWriter's UTF-16.
Public Class StringWriterUtf8
    Inherits IO.StringWriter

    Public Overrides ReadOnly Property Encoding As Text.Encoding
        Get
            Return Text.Encoding.UTF8
        End Get
    End Property
End Class
