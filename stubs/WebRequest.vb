' Stand-in for the mail server's .NET API, written from the callers in src/: XML answers of
' the webmail's requests and session keys.
Namespace CylaTia.Administration

    Public Class WebRequest
        Public Enum RequestResult
            Failure = 0
            Success = 1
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
            Public Shared Function Header(ByVal sName As String, ByVal sType As String, ByVal sAttributes As String) As String
                Throw New NotImplementedException()
            End Function
        End Class

        Public Shared Function CDATA(ByVal sValue As String) As String
            Throw New NotImplementedException()
        End Function

        Public Shared Sub SendResponse(ByVal oResponse As System.Web.HttpResponse, ByVal Result As RequestResult, ByVal sDescription As String, ByVal sData As String)
            Throw New NotImplementedException()
        End Sub

        Public Shared Function SerializeException(ByVal ex As Exception) As String
            Throw New NotImplementedException()
        End Function

        ' Writes the key as the ME_SID cookie of the response.
        Public Shared Sub SetSessionKey(ByVal oRequest As System.Web.HttpRequest, ByVal oResponse As System.Web.HttpResponse, ByVal sKey As String)
            oResponse.Cookies.Set(New System.Web.HttpCookie("ME_SID", sKey))
        End Sub
    End Class

End Namespace
