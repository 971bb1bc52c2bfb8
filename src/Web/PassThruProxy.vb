' Relays HTTP requests from an ASP.NET application to another HTTP endpoint and copies the
' target's reply back to the client. GetTargetURLMapping turns the incoming path and query into a
' target URL. PrepareRequest copies the method, referer, body and optional Basic credentials onto
' the outgoing request. Either ProcessRequest sends that request synchronously, or the
' BeginAsyncRequest/EndAsyncRequest pair sends it through the pipeline's asynchronous event model,
' passing an AsyncCaller along as the async state. Registry settings are read lazily into shared
' fields and kept for the life of the application domain.
Imports System.Net
Imports System.Text
Imports System.Web

Namespace Web
Public Class PassThruProxy
    ''' <summary>
    ''' Result handed back when nothing is forwarded, so the pipeline sees a finished operation;
    ''' EndAsyncRequest recognises it by its exact type and does nothing further with it.
    ''' </summary>
    Private Class CIAsyncResult
        Implements IAsyncResult

        Private bIsCompleted As Boolean = False

        ''' <summary>
        ''' bCompleted sets IsCompleted; BeginAsyncRequest passes True.
        ''' </summary>
        Sub New(Optional ByVal bCompleted As Boolean = False)
            Me.bIsCompleted = bCompleted
        End Sub

        ReadOnly Property IsCompleted As Boolean Implements IAsyncResult.IsCompleted
            Get
                Return bIsCompleted
            End Get
        End Property

        ReadOnly Property AsyncState As Object Implements IAsyncResult.AsyncState
            Get
                ' EndAsyncRequest tests the type before reading AsyncState, so this getter is not
                ' reached on that path.
                Throw New NotImplementedException
            End Get
        End Property

        ReadOnly Property CompletedSynchronously As Boolean Implements IAsyncResult.CompletedSynchronously
            Get
                ' Reported as synchronous whatever the constructor argument was.
                Return True
            End Get
        End Property

        ReadOnly Property AsyncWaitHandle As System.Threading.WaitHandle Implements IAsyncResult.AsyncWaitHandle
            Get
                Throw New NotImplementedException
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Empty means the registry has not been read yet; GetXMPPServiceURL fills it.
    ''' </summary>
    Private Shared _XMPPServiceURL As String = ""
    ''' <summary>
    ''' -1 marks not yet read; BeginAsyncRequest forwards only when the value read is 1.
    ''' </summary>
    Private Shared _XMPPServiceURLStatus As Integer = -1
    Private Shared _XMPPProxyThreadModel As Integer = -1

    ''' <summary>
    ''' Carries the pipeline's Begin arguments and the outgoing request from BeginAsyncRequest to
    ''' EndAsyncRequest, travelling as the async state of BeginGetResponse.
    ''' </summary>
    Public Class AsyncCaller
        Public sender As Object
        Public e As EventArgs
        Public cb As AsyncCallback
        Public extraData As Object
        Public ProxyRequest As HttpWebRequest

        Sub New()

        End Sub

        Sub New(sender As Object, e As EventArgs, cb As AsyncCallback, extraData As Object)
            Me.sender = sender
            Me.e = e
            Me.cb = cb
            Me.extraData = extraData
        End Sub
    End Class

    Public Shared Function GetXMPPServiceURL() As String
        If String.IsNullOrEmpty(_XMPPServiceURL) = True Then
            ' The registry value, or its default when absent, is cached; an empty result is read
            ' again on the next call.
            _XMPPServiceURL = CylaTia.Administration.RegistryAccess.GetRegistryString("SOFTWARE\CylaTia\CylaTia\Services\XMPP", "ServiceURL", "http://localhost:8801/http-bind", "")
        End If

        Return _XMPPServiceURL
    End Function

    Public Shared Function XMPPServiceURLStatus() As Integer
        ' A stored -1, whether the initial marker or a value actually read from the registry,
        ' causes a fresh read on every call.
        If _XMPPServiceURLStatus = -1 Then
            _XMPPServiceURLStatus = CylaTia.Administration.RegistryAccess.GetRegistryLong("SOFTWARE\CylaTia\CylaTia\Services\XMPP", "ServiceURLStatus", 0, "")
        End If

        Return _XMPPServiceURLStatus
    End Function

    Public Shared Function XMPPProxyThreadModel() As Integer
        If _XMPPProxyThreadModel = -1 Then
            ' Cached the same way as the status: read once, re-read only while the value is -1.
            _XMPPProxyThreadModel = CylaTia.Administration.RegistryAccess.GetRegistryLong("SOFTWARE\CylaTia\CylaTia\Services\XMPP", "ProxyThreadModel", 0, "")
        End If

        Return _XMPPProxyThreadModel
    End Function

    ''' <summary>
    ''' True for a null or empty path and for any path containing ".." anywhere, such as "/a..b/";
    ''' GetTargetURLMapping yields an empty URL for such paths.
    ''' </summary>
    Public Shared Function IllegalURIPath(ByVal sPath As String) As Boolean
        If String.IsNullOrEmpty(sPath) = False Then
            IllegalURIPath = sPath.Contains("..")
        Else
            IllegalURIPath = True
        End If
    End Function

    Public Shared Function GetTargetURLMapping(oRequest As HttpRequest, ByVal sTargetURI As String, Optional ByVal sBaseCriteria As String = "http-bind") As String
        Dim sTargetURL As String = ""
        Dim sReqPath As String = oRequest.Url.AbsolutePath
        Dim lsPathAndQuery As String

        If IllegalURIPath(sReqPath) = True Then
            'do nothing - it will remain empty
        Else
            ' proxying includes querystring

            If String.IsNullOrEmpty(oRequest.ApplicationPath) = False AndAlso oRequest.ApplicationPath.Length > 1 Then
                ' relative path under subfolder in IIS
                lsPathAndQuery = Mid(oRequest.Url.PathAndQuery, oRequest.ApplicationPath.Length + 1) ' simulate prefix removal
            Else
                ' An application at the site root has ApplicationPath "/", whose length of 1 keeps
                ' the whole path and query.
                lsPathAndQuery = oRequest.Url.PathAndQuery
            End If

            ' sMatchTxt becomes the application path, a slash, sBaseCriteria and a slash: "/app"
            ' gives "/app/http-bind/", and the root "/" gives "/http-bind/".
            Dim sMatchTxt As String = oRequest.ApplicationPath.ToLower()

            If sMatchTxt.EndsWith("/") = False Then
                sMatchTxt = sMatchTxt & "/"
            End If

            sMatchTxt = sMatchTxt & sBaseCriteria & "/"


            ' Only the request path is lowercased for the comparison; a request to exactly
            ' "/app/http-bind" without a trailing slash does not match.
            If sReqPath.ToLower().StartsWith(sMatchTxt) = True AndAlso String.IsNullOrEmpty(sTargetURI) = False Then
                ' an ok request - map the url
                Dim u As New Uri(sTargetURI)

                sTargetURL = u.Scheme & Uri.SchemeDelimiter & u.Host & If(u.IsDefaultPort = True, "", ":" & u.Port) & lsPathAndQuery
            End If
        End If

        ' Empty when the path is rejected or does not match, or when no target URI is given.
        GetTargetURLMapping = sTargetURL
    End Function

    ''' <summary>
    ''' Must run before the response is requested, because writing the body opens the request stream
    ''' and fixes the method and headers.
    ''' </summary>
    Public Shared Function PrepareRequest(ByRef ProxyRequest As HttpWebRequest, ByRef oRequest As HttpRequest, Optional Credentials As NetworkCredential = Nothing) As Boolean
        ' will check response length for upload post data
        Try
            ' assume admin credentials pass
            If Credentials IsNot Nothing Then
                Dim authInfo As String = String.Format("{0}:{1}", Credentials.UserName, Credentials.Password)
                ' Basic scheme: "user:password" is ASCII-encoded and then Base64-encoded;
                ' characters outside ASCII are replaced by "?" during encoding.
                authInfo = Convert.ToBase64String(Encoding.ASCII.GetBytes(authInfo))
                Dim basicAuth As String = String.Format("{0} {1}", "Basic", authInfo)
                ProxyRequest.Headers(HttpRequestHeader.Authorization) = basicAuth
            End If
        Catch ex As Exception
            ' ignore bad credential formats
            If IIS.MEDAVHandler.DebugHandlerStatus() = 1 Then
                Dim sMsg As String = "ProcessRequest:: Exception occured setting credentials for target"
                IIS.MEDAVHandler.WriteDebug(sMsg)
            End If
        End Try


        ProxyRequest.Method = oRequest.HttpMethod
        ' Sends the body at once instead of waiting for a 100 Continue reply; the ServicePoint is
        ' shared per target host, so the setting also applies to other requests to that host.
        ProxyRequest.ServicePoint.Expect100Continue = False
        ProxyRequest.Referer = oRequest.Headers("referer")

        ' The body is copied only when the incoming stream has bytes; the buffer is sized to the
        ' whole body, so the entire upload is held in memory at once.
        If oRequest.InputStream.Length > 0 Then
            Dim byteArr(0 To oRequest.InputStream.Length - 1) As Byte
            Dim sContentType As String

            If IIS.MEDAVHandler.DebugHandlerStatus() = 1 Then
                Dim sMsg As String = "ProcessRequest:: Upload recieved for: " & ProxyRequest.RequestUri.AbsoluteUri & ". InputStream contains " & oRequest.InputStream.Length & " bytes"
                IIS.MEDAVHandler.WriteDebug(sMsg)
            End If

            oRequest.InputStream.Read(byteArr, 0, oRequest.InputStream.Length)
            ' ContentLength is set before GetRequestStream so the body is sent with a fixed
            ' length.
            ProxyRequest.ContentLength = byteArr.Length


            sContentType = oRequest.ContentType
            If String.IsNullOrEmpty(sContentType) = True Then
                ' A missing content type defaults to form encoding.
                ProxyRequest.ContentType = "application/x-www-form-urlencoded"
            Else
                ProxyRequest.ContentType = sContentType
            End If


            Using targetStream As System.IO.Stream = ProxyRequest.GetRequestStream() 'read upload stream data
                targetStream.Write(byteArr, 0, byteArr.Length)
            End Using

        Else
            ' Without a body, only GET, OPTIONS and POST are kept (upper-cased), and any other
            ' verb, such as DELETE, becomes GET. With a body, the incoming method set above is
            ' kept.
            Select Case oRequest.HttpMethod.ToLower
                Case "get" : ProxyRequest.Method = "GET"
                Case "options" : ProxyRequest.Method = "OPTIONS"
                Case "post" : ProxyRequest.Method = "POST"
                Case Else
                    ProxyRequest.Method = "GET"
            End Select
        End If
    End Function

    ''' <summary>
    ''' Begin handler for an asynchronous pipeline event. Forwarding happens only when the status
    ''' setting is 1 and the request is a POST with a mappable path; the result then comes from
    ''' BeginGetResponse, and cb runs when the target replies. Otherwise a completed CIAsyncResult
    ''' is returned after cb has been called directly.
    ''' </summary>
    Public Shared Function BeginAsyncRequest(ByVal sender As Object, ByVal e As EventArgs, ByVal cb As AsyncCallback, ByVal extraData As Object) As IAsyncResult
        Dim http As IAsyncResult = New CIAsyncResult(True)
        Dim oApp As HttpApplication = CType(sender, HttpApplication)
        Dim oCtx As HttpApplication = Nothing
        Dim bProxy As Boolean = False
        Dim sHTTPMethod As String = ""
        Dim sTargetURIMapping As String = ""

        Try
            ' TryCast gives Nothing rather than throwing when sender is not an HttpApplication.
            oCtx = TryCast(sender, HttpApplication)
        Catch ex As Exception
            oCtx = Nothing
        End Try

        Try
            ' Any registry failure leaves proxying off.
            bProxy = (XMPPServiceURLStatus() = 1)
        Catch exPRXST As Exception
            bProxy = False
        End Try

        If bProxy = True Then ' relays to xmpp service
            ' get the URL mapping

            Try
                ' If reading the method fails, the method stays empty, which is not "post", so
                ' nothing is forwarded.
                sHTTPMethod = oCtx.Request.HttpMethod.ToLower
            Catch
            End Try

            ' BEGIN PROXY

            If sHTTPMethod = "post" Then
                ' The default base criteria "http-bind" applies, so only paths under the
                ' application's http-bind folder map to a target.
                sTargetURIMapping = GetTargetURLMapping(oCtx.Request, GetXMPPServiceURL())
                ' get target URI
                ' forward situations

                If String.IsNullOrEmpty(sTargetURIMapping) = False Then

                    ' get target URL
                    ' forward request via AsyncCaller
                    Dim ac As New AsyncCaller(sender, e, cb, extraData)
                    ac.ProxyRequest = CType(WebRequest.Create(sTargetURIMapping), HttpWebRequest)
                    ' No credentials are passed here, so no Authorization header is added.
                    PrepareRequest(ac.ProxyRequest, oCtx.Context.Request)
                    ' Passing ac as the state lets EndAsyncRequest recover both the outgoing
                    ' request and the HttpApplication.
                    http = ac.ProxyRequest.BeginGetResponse(cb, ac)

                    ' end of forwarding sequences
                End If
            End If

        End If ' end of relay to xmpp
        ' Nothing forwarded: the step is complete, and the pipeline is told so through its callback.
        If TypeOf http Is CIAsyncResult AndAlso cb IsNot Nothing Then cb(http)
        BeginAsyncRequest = http
    End Function

    ''' <summary>
    ''' End handler paired with BeginAsyncRequest: it writes the target's reply, or a mapped error,
    ''' to the client and ends the request.
    ''' </summary>
    Public Shared Sub EndAsyncRequest(ByVal ar As IAsyncResult)
        ' The exact type test comes first so AsyncState is never read on a CIAsyncResult, whose
        ' getter throws.
        If ar.GetType() Is GetType(CIAsyncResult) Then
            ' done.

        Else
            If ar.AsyncState Is Nothing Then

            Else
                ' ar.AsyncState.GetType().FullName - IntegratedProcessRequest type is HttpApplication
                Dim oAsyncCaller As AsyncCaller = TryCast(ar.AsyncState, AsyncCaller)


                ' Any other state, such as an HttpApplication, is ignored, and the request carries
                ' on through the pipeline.
                If oAsyncCaller IsNot Nothing Then
                    Dim oCtx As HttpApplication = CType(oAsyncCaller.sender, HttpApplication)

                    Try
                        ' relay
                        Dim response As WebResponse = oAsyncCaller.ProxyRequest.EndGetResponse(ar)
                        ' The whole reply is read as text and written with status 200, so binary
                        ' replies pass through text decoding as well.
                        Dim sr As New System.IO.StreamReader(response.GetResponseStream())
                        Dim responseText As String = sr.ReadToEnd

                        oCtx.Context.Response.ContentType = response.ContentType
                        ' Closing the response gives its connection back; left open, it stays taken,
                        ' and once the host's connection limit is reached every relay waits.
                        response.Close()
                        oCtx.Context.Response.StatusCode = HttpStatusCode.OK
                        oCtx.Context.Response.CacheControl = "no-cache"
                        oCtx.Context.Response.Write(responseText)

                    Catch wex As WebException
                        ' A refused connection becomes 503, any HTTP error status from the target
                        ' becomes 403, and everything else becomes 500 with the status name as its
                        ' description. X-MEStatus repeats the description for client scripts. An
                        ' error status's response is closed too, giving its connection back.
                        If wex.Response IsNot Nothing Then wex.Response.Close()
                        If wex.Status = WebExceptionStatus.ConnectFailure Then
                            oCtx.Context.Response.StatusDescription = "503 Gateway Timeout"
                            oCtx.Context.Response.StatusCode = HttpStatusCode.ServiceUnavailable
                        ElseIf wex.Status = WebExceptionStatus.ProtocolError Then
                            oCtx.Context.Response.StatusDescription = "403 Forbidden"
                            oCtx.Context.Response.StatusCode = HttpStatusCode.Forbidden
                        Else
                            oCtx.Context.Response.StatusCode = HttpStatusCode.InternalServerError
                            oCtx.Context.Response.StatusDescription = wex.Status.ToString()
                        End If

                        oCtx.Context.Response.AddHeader("X-MEStatus", oCtx.Context.Response.StatusDescription)
                        oCtx.Context.Response.Write(wex.Message)
                    End Try

                    ' CompleteRequest skips the remaining pipeline events so no later handler
                    ' writes after the relayed body; it runs after success and after a
                    ' WebException. Exceptions of any other type propagate before reaching this
                    ' line.
                    oCtx.CompleteRequest()
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Synchronous relay to sProxyTargetURI exactly as given, with no path mapping; credentials,
    ''' when given, become a Basic Authorization header.
    ''' </summary>
    Public Shared Sub ProcessRequest(ByRef oRequest As HttpRequest, ByRef oResponse As HttpResponse, ByVal sProxyTargetURI As String, Optional Credentials As NetworkCredential = Nothing)
        Dim ProxyRequest As HttpWebRequest

        ' get target URL
        Try
            ProxyRequest = CType(WebRequest.Create(sProxyTargetURI), HttpWebRequest)
            PrepareRequest(ProxyRequest, oRequest, Credentials)

            ' get target response
            Dim ProxyResponse As WebResponse = Nothing

            Try
                ProxyResponse = ProxyRequest.GetResponse()
            Catch wex As WebException
                ' An error status's response is closed, giving its connection back.
                If wex.Response IsNot Nothing Then wex.Response.Close()
                If wex.Status = WebExceptionStatus.ConnectFailure Then
                    oResponse.StatusDescription = "503 Gateway Timeout"
                    oResponse.StatusCode = HttpStatusCode.ServiceUnavailable
                ElseIf wex.Status = WebExceptionStatus.ProtocolError Then
                    oResponse.StatusDescription = "403 Forbidden"
                    oResponse.StatusCode = HttpStatusCode.Forbidden
                Else
                    oResponse.StatusCode = HttpStatusCode.InternalServerError
                    oResponse.StatusDescription = wex.Status.ToString()
                End If

                oResponse.AddHeader("X-MEStatus", oResponse.StatusDescription)
                oResponse.Write(wex.Message)
                ' Exit Sub skips the body copy, so the status, header and message set above are
                ' the whole reply.
                Exit Sub
            End Try

            Dim sContentDisposition As String

            ' write response

            If ProxyResponse IsNot Nothing Then
                oResponse.ContentType = ProxyResponse.ContentType
                oResponse.StatusCode = HttpStatusCode.OK

                Try
                    ' Besides the content type, Content-Disposition is the only target header
                    ' copied, which keeps download file names.
                    sContentDisposition = ProxyResponse.Headers.Get("Content-Disposition")

                    If String.IsNullOrEmpty(sContentDisposition) = False Then
                        oResponse.AddHeader("Content-Disposition", sContentDisposition)
                    End If
                Catch
                End Try

                Using stream As System.IO.Stream = ProxyResponse.GetResponseStream()
                    Try

                        ' Substring match: "text/html", "application/json" and "application/xml"
                        ' take the string path, while images and other binaries are copied byte
                        ' for byte.
                        If ProxyResponse.ContentType.Contains("text") = True OrElse ProxyResponse.ContentType.Contains("json") = True OrElse ProxyResponse.ContentType.Contains("xml") = True Then
                            Using sr As System.IO.StreamReader = New System.IO.StreamReader(stream)
                                Dim responseText As String = sr.ReadToEnd

                                oResponse.CacheControl = "no-cache"
                                oResponse.Write(responseText)
                            End Using
                        Else
                            Dim arrByte(0 To 4096) As Byte
                            Dim iSize As Integer = 0
                            oResponse.CacheControl = "no-cache"

                            Do
                                ' Copies in chunks of up to 4096 bytes until Read returns 0 at the
                                ' end of the stream.
                                iSize = stream.Read(arrByte, 0, 4096)

                                If iSize > 0 Then
                                    oResponse.CacheControl = "no-cache"
                                    oResponse.OutputStream.Write(arrByte, 0, iSize)
                                End If
                            Loop Until (iSize = 0)
                        End If
                    Catch ex As Exception
                        ' A failure during the copy switches the content type and appends the
                        ' message; the status set above stays 200.
                        oResponse.ContentType = "text/plain"
                        oResponse.Write(ex.Message)
                    End Try

                    ProxyResponse.Close()
                End Using
            End If

        Catch ex As Exception
            ' Any other failure, such as an invalid or non-HTTP target URI rejected while creating
            ' the request, is reported as 403.
            oResponse.StatusCode = HttpStatusCode.Forbidden
            oResponse.StatusDescription = "403 Forbidden"
            oResponse.Write(ex.Message)

            If IIS.MEDAVHandler.DebugHandlerStatus() = 1 Then
                IIS.MEDAVHandler.WriteDebug("ProcessRequest threw exception: " & ex.Message)
            End If
        End Try

    End Sub
End Class
End Namespace
