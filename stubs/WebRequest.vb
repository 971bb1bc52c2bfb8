' Stand-in for the mail server's .NET API, written from the callers in src/: XML answers of
' the webmail's requests and session keys.
Namespace CylaTia.Administration

    Public Class WebRequest
        Public Enum RequestResult
            Failure = 0
        End Enum

        Public Structure SessionDetails
            Public Postoffice As String
            Public Username As String
            Public GMT_Offset As String
            Public PostofficeRootPath As String
            Public Language As String
            Public SkinName As String
            Public TimeOut As Double
            Public MsgSearchCriteria As String
            Public MsgSearchField As String
            Public SortOrder As String
            Public ValidationToken As String
        End Structure

        Public Class BaseElement
            ' Opens an answer's BASEELEMENT; the caller writes its content and </BASEELEMENT>.
            Public Shared Function Header(ByVal sName As String, ByVal sType As String, ByVal sAttributes As String) As String
                Return "<?xml version=""1.0"" encoding=""utf-8""?><BASEELEMENT schema=""" & System.Security.SecurityElement.Escape(sName) & """ method=""" & System.Security.SecurityElement.Escape(sType) & """" & If(String.IsNullOrEmpty(sAttributes), "", " " & sAttributes) & ">"
            End Function
        End Class

        ' A "]]>" in the value is split over two sections.
        Public Shared Function CDATA(ByVal sValue As String) As String
            Return "<![CDATA[" & If(sValue, "").Replace("]]>", "]]]]><![CDATA[>") & "]]>"
        End Function

        ' Writes a whole XML answer: the result's number, its description and data.
        Public Shared Sub SendResponse(ByVal oResponse As System.Web.HttpResponse, ByVal Result As RequestResult, ByVal sDescription As String, ByVal sData As String)
            oResponse.ContentType = "text/xml"
            oResponse.Write(BaseElement.Header("RESPONSE", "RESULT", "") & "<RESULT>" & CInt(Result) & "</RESULT><DESCRIPTION>" & CDATA(sDescription) & "</DESCRIPTION><DATA>" & CDATA(sData) & "</DATA></BASEELEMENT>")
        End Sub

        Public Shared Function SerializeException(ByVal ex As Exception) As String
            Return BaseElement.Header("EXCEPTION", "RESULT", "") & "<TYPE>" & CDATA(ex.GetType().FullName) & "</TYPE><MESSAGE>" & CDATA(ex.Message) & "</MESSAGE></BASEELEMENT>"
        End Function

        ' Writes the key as the ME_SID cookie of the response.
        Public Shared Sub SetSessionKey(ByVal oRequest As System.Web.HttpRequest, ByVal oResponse As System.Web.HttpResponse, ByVal sKey As String)
            oResponse.Cookies.Set(New System.Web.HttpCookie("ME_SID", sKey))
        End Sub
    End Class

End Namespace
