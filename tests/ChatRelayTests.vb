Imports System.Net
Imports CylaTia.Web
Imports CylaTia.Web.IIS
Imports System.Web

' The chat relay, MEDAVHandler and PassThruProxy: through the running site and the chat service
' stand-in, then their rules with real requests in this process.
<Collection("Site")>
Public Class ChatRelayTests
    ''' <summary>
    ''' Given by xUnit for the "Site" collection, so the running site and chat service are shared
    ''' with the other tests there.
    ''' </summary>
    Private ReadOnly oSite As SiteFixture

    Public Sub New(ByVal oSite As SiteFixture)
        Me.oSite = oSite
    End Sub

    <Fact>
    Public Sub RelaysGetPutAndPostThroughTheSiteAnd503WhenTheServiceIsDown()
        Dim oAnswer = oSite.Send("GET", "/http-bind/g/h?a=1")
        Assert.Equal(HttpStatusCode.OK, oAnswer.StatusCode)
        ' The relay's answer starts with the method and the path with query it received, so the
        ' site passes them on unchanged.
        Assert.StartsWith("GET /http-bind/g/h?a=1" & vbLf, SiteFixture.Body(oAnswer))

        oAnswer = oSite.Send("PUT", "/http-bind/p?b=2", "<body rid='1'/>")
        Assert.Equal(HttpStatusCode.OK, oAnswer.StatusCode)
        ' Without a session the User line is empty; the content type is set to XML in UTF-8 and
        ' the body passes through as sent.
        Assert.Equal("PUT /http-bind/p?b=2" & vbLf & "User: " & vbLf & "Content-Type: text/xml; charset=utf-8" & vbLf & vbLf & "<body rid='1'/>", SiteFixture.Body(oAnswer))

        oAnswer = oSite.Send("DELETE", "/http-bind/d")
        ' DELETE is not relayed: the handler answers 403 with its own text.
        Assert.Equal(HttpStatusCode.Forbidden, oAnswer.StatusCode)
        Assert.Equal("Invalid verb for MEDAVHandler", SiteFixture.Body(oAnswer))

        ' MEDAVHandler refuses POST: its answer comes from the BeginRequest relay, each giving back
        ' its connection to the chat service (the host has two).
        For i As Integer = 1 To 3
            ' Three posts over two connections succeed only if each relay gives its connection
            ' back after answering.
            oAnswer = oSite.Send("POST", "/http-bind/q?c=" & i, "<body rid='2'/>")
            Assert.Equal(HttpStatusCode.OK, oAnswer.StatusCode)
            Assert.EndsWith("text/xml; charset=utf-8" & vbLf & vbLf & "<body rid='2'/>", SiteFixture.Body(oAnswer))
            Assert.StartsWith("POST /http-bind/q?c=" & i, SiteFixture.Body(oAnswer))
        Next

        ' With the service stopped, both the handler path (GET) and the BeginRequest relay (POST)
        ' answer 503 and add X-MEStatus.
        oSite.StopChatService()
        For Each sMethod As String In {"GET", "POST"}
            oAnswer = oSite.Send(sMethod, "/http-bind/down")
            Assert.Equal(HttpStatusCode.ServiceUnavailable, oAnswer.StatusCode)
            Assert.True(oAnswer.Headers.Contains("X-MEStatus"))
        Next
    End Sub

    Private Shared Function Request(ByVal sAppPath As String, ByVal sPage As String, ByVal sQuery As String) As HttpRequest
        ' Only the URL parts are read, so the output goes to TextWriter.Null.
        Return New HttpContext(New HostedRequest(sAppPath, "GET", sPage, sQuery, TextWriter.Null)).Request
    End Function

    <Fact>
    Public Sub GetTargetURLMappingKeepsPathAndQueryUnderHttpBindOnly()
        Const sTarget As String = "http://127.0.0.1:8801/http-bind"
        ' The path from http-bind on and its query are kept, whatever the application path.
        Assert.Equal("http://127.0.0.1:8801/http-bind/x?y=1", PassThruProxy.GetTargetURLMapping(Request("/", "http-bind/x", "y=1"), sTarget))
        Assert.Equal("http://127.0.0.1:8801/http-bind/x?y=1", PassThruProxy.GetTargetURLMapping(Request("/webmail", "http-bind/x", "y=1"), sTarget))
        ' Only scheme and host of the target are kept; its own path is replaced by the request's.
        Assert.Equal("http://127.0.0.1/http-bind/x", PassThruProxy.GetTargetURLMapping(Request("/", "http-bind/x", ""), "http://127.0.0.1/chat"))
        ' Paths outside http-bind, and paths containing "..", map to "".
        Assert.Equal("", PassThruProxy.GetTargetURLMapping(Request("/", "other/x", ""), sTarget))
        Assert.Equal("", PassThruProxy.GetTargetURLMapping(Request("/", "http-bind/a..b", ""), sTarget))
    End Sub

    ' The session's values as ProcessLogin leaves them go to the chat service as Basic authorization.
    Private Function Relay(ByVal sUser As String, ByVal sAccount As String, ByVal sPassword As String) As String
        Dim oOutput As New StringWriter
        ' Context supplies the session the handler reads credentials from.
        Dim oContext = HostedRequest.Context(New HostedRequest("/", "GET", "http-bind/auth", "", oOutput))
        oContext.Session("AUTH_USERNAME") = sUser : oContext.Session("AUTH_ACCOUNT") = sAccount : oContext.Session("AUTH_PASSWORD") = sPassword
        ' Called directly, without the site, so the output is exactly what the handler builds.
        Call New MEDAVHandler().ProcessRequest(oContext)
        ' Flush pushes the buffered response into oOutput before it is read.
        oContext.Response.Flush()
        Return oOutput.ToString()
    End Function

    <Fact>
    Public Sub HandlerSendsSessionCredentialsAndLogsWhenDebugIsOn()
        Dim sLog As String = Path.Combine(oSite.Install, "eventlog")
        ' Mono's event log is pointed at a folder under the installation, so entries can be read
        ' back without a system log.
        Environment.SetEnvironmentVariable("MONO_EVENTLOG_TYPE", "local:" & sLog)
        ' The source has to exist before entries can be written to it; it is created only the
        ' first time.
        If Not EventLog.SourceExists("CylaTia") Then EventLog.CreateEventSource("CylaTia", "Application")

        ' A plain user name gets "@" and the account; a name with "@" is sent as given; an empty
        ' password gives an empty User line.
        Assert.Contains("GET /http-bind/auth" & vbLf & "User: jo@example" & vbLf, Relay("jo", "example", "pw"))
        Assert.Contains("User: jo@other" & vbLf, Relay("jo@other", "example", "pw"))
        Assert.Contains("User: " & vbLf, Relay("jo", "example", ""))

        ' Entries from the relays above include an activation message and a missing-credentials
        ' message.
        Dim aEntries = New EventLog("Application").Entries.Cast(Of EventLogEntry)().Select(Function(e) e.Message).ToList()
        Assert.Contains("Handler was activated with verb: GET /http-bind/auth", aEntries)
        Assert.Contains("Unable to detect user credentials for method: GET", aEntries)
    End Sub
End Class
