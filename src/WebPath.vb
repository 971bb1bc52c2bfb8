' Cuts the request path at the first "forms" in it, matched case-insensitively anywhere in the
' path. Also supplies the application's virtual directory and checks that reject ".." in a path
' element.
Imports System.Web

Public Class WebPath
    Private Const FORMS_WORD_LEN As Long = 5
    Private Const FORMS_WORD As String = "Forms"

    ''' <summary>
    ''' InStr gives a 1-based position, and adding FORMS_WORD_LEN keeps one character past the word.
    ''' For "/webmail/en/Forms/x.aspx" the match is at 13, and Left of 18 yields
    ''' "/webmail/en/Forms/". No match returns Nothing.
    ''' </summary>
    Public Function GetFormsWebPath(ByVal oRequest As System.Web.HttpRequest) As String
        ' The <language>\Forms in the webmail root dir needs to be correctly set
        ' In order to launch a new window

        Dim WebPath As String
        Dim Index As Integer

        WebPath = oRequest.Path

        Index = InStr(LCase(WebPath), LCase(FORMS_WORD), CompareMethod.Text)

        If Index > 0 Then

            Return Left(WebPath, Index + FORMS_WORD_LEN)
        End If

        Return Nothing

    End Function

    ''' <summary>
    ''' Keeps everything before the match, so the same path yields "/webmail/en/". A match at
    ''' position 1, or none at all, returns ".".
    ''' </summary>
    Public Function GetLanguageRootPath(ByVal oRequest As System.Web.HttpRequest) As String
        ' The <language>\Forms in the webmail root dir needs to be correctly set
        ' In order to launch a new window

        Dim WebPath As String
        Dim Index As Integer

        WebPath = oRequest.Path

        Index = InStr(LCase(WebPath), LCase(FORMS_WORD), CompareMethod.Text)

        If Index >= 2 Then

            Return Left(WebPath, Index - 1)
        End If

        Return "."

    End Function


    Public Shared Function GetVirtualDirectoryName(ByVal oRequest As System.Web.HttpRequest, Optional ByVal BaseName As String = "", Optional ByVal DefaultValue As String = "/dranovan") As String

        ' A root application gives "" rather than "/", so appending "/..." does not double the
        ' slash.
        If oRequest.ApplicationPath = "/" Then
            Return ""
        End If

        Return oRequest.ApplicationPath

    End Function

    Public Shared Sub PreventParentPath(ByRef Response As System.Web.HttpResponse, ByVal sPathElement As String)
        If Not String.IsNullOrEmpty(sPathElement) Then
            If sPathElement.Contains("..") Then
                Response.Write("Invalid Path Supplied")
                Response.End()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Nothing counts as illegal, while an empty string passes. A ".." anywhere is illegal and,
    ''' when a Response is given, also writes a message and ends the response.
    ''' </summary>
    Public Shared Function IllegalParentPath(ByVal sPathElement As String, Optional ByRef Response As System.Web.HttpResponse = Nothing) As Boolean
        IllegalParentPath = False
        If Not sPathElement Is Nothing Then
            If sPathElement.Contains("..") Then
                If Not Response Is Nothing Then
                    Response.Write("Invalid Path Supplied")
                    Response.End()
                End If
                IllegalParentPath = True
            End If
        Else
            IllegalParentPath = True
        End If

    End Function

End Class
