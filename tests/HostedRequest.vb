Imports System.Web
Imports System.Web.Hosting
Imports System.Web.SessionState

' A request as the host hands it over to the library: application path, method, page and query,
' body and cookie, from 127.0.0.1 to localhost; the response's headers are kept.
Public Class HostedRequest
    Inherits SimpleWorkerRequest
    ''' <summary>
    ''' Held for the overrides below, which the runtime calls while reading the request.
    ''' </summary>
    Private ReadOnly sMethod As String, aBody As Byte(), sContentType As String, sCookie As String
    ''' <summary>
    ''' Each response header the runtime sends is kept here by name, looked up without regard to
    ''' case.
    ''' </summary>
    Public ReadOnly Headers As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    ' Further request headers the client sends (name, value).
    Public RequestHeaders As String()() = {}

    Public Sub New(ByVal sAppPath As String, ByVal sMethod As String, ByVal sPage As String, ByVal sQuery As String, ByVal oOutput As TextWriter, Optional ByVal sBody As String = "", Optional ByVal sContentType As String = "", Optional ByVal sCookie As String = Nothing)
        ' A text body is encoded as UTF-8 before being held.
        Me.New(sAppPath, sMethod, sPage, sQuery, oOutput, Text.Encoding.UTF8.GetBytes(sBody), sContentType, sCookie)
    End Sub

    Public Sub New(ByVal sAppPath As String, ByVal sMethod As String, ByVal sPage As String, ByVal sQuery As String, ByVal oOutput As TextWriter, ByVal aBody As Byte(), ByVal sContentType As String, Optional ByVal sCookie As String = Nothing)
        ' The base class gets application path, page and query; the physical folder is the test
        ' run's base directory.
        MyBase.New(sAppPath, AppDomain.CurrentDomain.BaseDirectory, sPage, sQuery, oOutput)
        Me.sMethod = sMethod : Me.aBody = aBody : Me.sContentType = sContentType : Me.sCookie = sCookie
    End Sub

    ' A form posted to a page.
    Public Shared Function Form(ByVal sAppPath As String, ByVal sPage As String, ByVal sQuery As String, ByVal sForm As String, Optional ByVal oOutput As TextWriter = Nothing) As HostedRequest
        ' A URL-encoded POST; output defaults to TextWriter.Null.
        Return New HostedRequest(sAppPath, "POST", sPage, sQuery, If(oOutput, TextWriter.Null), sForm, "application/x-www-form-urlencoded")
    End Function

    ' Files (client file name, content type, bytes) posted as the fields File1, File2, ...
    Public Shared Function Files(ByVal ParamArray oFiles As Tuple(Of String, String, Byte())()) As HostedRequest
        ' Each part opens with the boundary and names its field File1, File2 and so on with the
        ' client file name and type, then raw bytes and CRLF; a boundary ending in "--" closes the
        ' body.
        Const Boundary As String = "xBOUNDARYx"
        Dim ms As New MemoryStream()
        ' Strings are written as UTF-8, while file bytes are written raw.
        Dim Write = Sub(s As String) ms.Write(Text.Encoding.UTF8.GetBytes(s), 0, Text.Encoding.UTF8.GetByteCount(s))
        For i As Integer = 0 To oFiles.Length - 1
            Write("--" & Boundary & vbCrLf & "Content-Disposition: form-data; name=""File" & (i + 1) & """; filename=""" & oFiles(i).Item1 & """" & vbCrLf & "Content-Type: " & oFiles(i).Item2 & vbCrLf & vbCrLf)
            ms.Write(oFiles(i).Item3, 0, oFiles(i).Item3.Length)
            Write(vbCrLf)
        Next
        Write("--" & Boundary & "--" & vbCrLf)
        Return New HostedRequest("/", "POST", "upload.aspx", "", TextWriter.Null, ms.ToArray(), "multipart/form-data; boundary=" & Boundary)
    End Function

    ' A context of the request with an application and a new session.
    Public Shared Function Context(ByVal oRequest As HostedRequest) As HttpContext
        ' Assigning to the function name sets the result: the context gets an application, then a
        ' session.
        Context = New HttpContext(oRequest) With {.ApplicationInstance = New HttpApplication}
        ' A new in-process, cookie-based, writable session with a fresh id and a 20-minute
        ' timeout.
        SessionStateUtility.AddHttpSessionStateToContext(Context, New HttpSessionStateContainer(Guid.NewGuid().ToString("N"), New SessionStateItemCollection, New HttpStaticObjectsCollection, 20, True, HttpCookieMode.UseCookies, SessionStateMode.InProc, False))
    End Function

    Public Overrides Function GetHttpVerbName() As String
        Return sMethod
    End Function

    Public Overrides Function GetRemoteAddress() As String
        Return "127.0.0.1"
    End Function

    Public Overrides Function GetKnownRequestHeader(ByVal index As Integer) As String
        Select Case index
            ' Host is always localhost; content type, length and cookie come from the constructor,
            ' and other headers fall to the base class.
            Case HeaderHost : Return "localhost"
            Case HeaderContentType : Return sContentType
            ' Matches GetTotalEntityBodyLength, both taken from the preloaded body.
            Case HeaderContentLength : Return CStr(aBody.Length)
            Case HeaderCookie : Return sCookie
        End Select
        Return MyBase.GetKnownRequestHeader(index)
    End Function

    Public Overrides Function GetUnknownRequestHeaders() As String()()
        Return RequestHeaders
    End Function

    Public Overrides Function GetPreloadedEntityBody() As Byte()
        Return aBody
    End Function

    ''' <summary>
    ''' True makes the runtime take the whole body from GetPreloadedEntityBody.
    ''' </summary>
    Public Overrides Function IsEntireEntityBodyIsPreloaded() As Boolean
        Return True
    End Function

    Public Overrides Function GetTotalEntityBodyLength() As Integer
        Return aBody.Length
    End Function

    Public Overrides Sub SendKnownResponseHeader(ByVal index As Integer, ByVal value As String)
        ' Known headers are stored under their standard names, so both kinds are found by name in
        ' Headers.
        Headers(GetKnownResponseHeaderName(index)) = value
    End Sub

    Public Overrides Sub SendUnknownResponseHeader(ByVal name As String, ByVal value As String)
        Headers(name) = value
    End Sub
End Class
