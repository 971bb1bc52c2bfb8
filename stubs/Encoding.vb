' Stand-in for the mail server's .NET API, written from the callers in src/: header and
' transfer encodings, handed on to MimeKit and .NET.
Namespace PriraTo
    Public Class TransferEncoding
        ' Plain ASCII stays as it is and Nothing stays Nothing; other text becomes RFC 2047 words.
        Public Shared Function EncodeMIMEHeader(ByVal sText As String, ByVal sCharset As String, ByVal b1 As Boolean, ByVal b2 As Boolean) As String
            If sText Is Nothing OrElse sText.All(Function(c) AscW(c) < 128) Then Return sText
            Return System.Text.Encoding.ASCII.GetString(MimeKit.Utils.Rfc2047.EncodeText(MimeKit.FormatOptions.Default, System.Text.Encoding.GetEncoding(sCharset), sText))
        End Function

        Public Shared Function DecodeMIMEHeader(ByVal sText As String, ByVal sCharset As String, ByVal b1 As Boolean, ByVal b2 As Boolean) As String
            If sText Is Nothing Then Return Nothing
            Return MimeKit.Utils.Rfc2047.DecodeText(System.Text.Encoding.UTF8.GetBytes(sText))
        End Function

        ' Escapes quotes of either kind, so the result fits a string delimited by sQuote.
        Public Shared Function EncodeJsString(ByVal s As String, ByVal sQuote As String) As String
            Return System.Web.HttpUtility.JavaScriptStringEncode(s, False)
        End Function

        Public Shared Function IsMultibyteCharset(ByVal sCharset As String) As Boolean
            Throw New NotImplementedException()
        End Function
    End Class

    Public Module modStrings
        ' The text between the first start marker and the end marker after it (to the end of the
        ' text when there is none); "" when the start marker is missing.
        Public Function GetSubString(ByVal sText As String, ByVal sStart As String, ByVal sEnd As String) As String
            Dim nStart As Integer = sText.IndexOf(sStart, StringComparison.Ordinal)
            If nStart < 0 Then Return ""
            nStart += sStart.Length
            Dim nEnd As Integer = sText.IndexOf(sEnd, nStart, StringComparison.Ordinal)
            If nEnd < 0 Then nEnd = sText.Length
            Return sText.Substring(nStart, nEnd - nStart)
        End Function
    End Module

    Public Module modQuotedPrintable
        Public Function QuotedPrintableEncode(ByVal bData As Byte(), ByVal bEncodeCRLF As Boolean) As String
            Throw New NotImplementedException()
        End Function
    End Module
End Namespace
