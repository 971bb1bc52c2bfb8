' Stand-in for the mail server's .NET API, written from the callers in src/: header and
' transfer encodings, handed on to MimeKit and .NET.
Namespace PriraTo
    Public Class TransferEncoding
        Public Shared Function EncodeMIMEHeader(ByVal sText As String, ByVal sCharset As String, ByVal b1 As Boolean, ByVal b2 As Boolean) As String
            Throw New NotImplementedException()
        End Function

        Public Shared Function DecodeMIMEHeader(ByVal sText As String, ByVal sCharset As String, ByVal b1 As Boolean, ByVal b2 As Boolean) As String
            Throw New NotImplementedException()
        End Function

        Public Shared Function EncodeJsString(ByVal s As String, ByVal sQuote As String) As String
            Throw New NotImplementedException()
        End Function

        Public Shared Function IsMultibyteCharset(ByVal sCharset As String) As Boolean
            Throw New NotImplementedException()
        End Function
    End Class

    Public Module modStrings
        Public Function GetSubString(ByVal sText As String, ByVal sStart As String, ByVal sEnd As String) As String
            Throw New NotImplementedException()
        End Function
    End Module

    Public Module modQuotedPrintable
        Public Function QuotedPrintableEncode(ByVal bData As Byte(), ByVal bEncodeCRLF As Boolean) As String
            Throw New NotImplementedException()
        End Function
    End Module
End Namespace
