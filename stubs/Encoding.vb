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

        ' True when .NET's encoding of that name writes some characters in more than one byte;
        ' False for a single-byte or an unknown charset.
        Public Shared Function IsMultibyteCharset(ByVal sCharset As String) As Boolean
            Try
                Return Not System.Text.Encoding.GetEncoding(sCharset).IsSingleByte
            Catch ex As ArgumentException
                Return False
            End Try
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
        ' MimeKit's quoted-printable encoder, its line breaks written as CRLF and without the soft
        ' break it adds after an unterminated last line. With bEncodeCRLF, CR and LF bytes are
        ' written as =0D and =0A instead of line breaks.
        Public Function QuotedPrintableEncode(ByVal bData As Byte(), ByVal bEncodeCRLF As Boolean) As String
            If Not bEncodeCRLF Then Return EncodeLines(bData)
            Dim sResult As New System.Text.StringBuilder()
            Dim nStart As Integer = 0
            For i As Integer = 0 To bData.Length
                If i = bData.Length OrElse bData(i) = 13 OrElse bData(i) = 10 Then
                    sResult.Append(EncodeLines(bData.Skip(nStart).Take(i - nStart).ToArray()))
                    If i < bData.Length Then sResult.Append(If(bData(i) = 13, "=0D", "=0A"))
                    nStart = i + 1
                End If
            Next
            Return sResult.ToString()
        End Function

        Private Function EncodeLines(ByVal bData As Byte()) As String
            Dim oEncoder As New MimeKit.Encodings.QuotedPrintableEncoder()
            Dim bOutput(oEncoder.EstimateOutputLength(bData.Length) - 1) As Byte
            Dim sText As String = System.Text.Encoding.ASCII.GetString(bOutput, 0, oEncoder.Flush(bData, 0, bData.Length, bOutput))
            If sText.EndsWith("=" & vbLf) Then sText = sText.Substring(0, sText.Length - 2)
            Return sText.Replace(vbLf, vbCrLf)
        End Function
    End Module
End Namespace
