Imports System.Net
Imports System.Net.Http

' Page sign-in and persistent login tokens through the running site: Default.aspx (a MobilePage)
' and its sign-in.
<Collection("Site")>
Public Class SiteTests
    Private ReadOnly oSite As SiteFixture

    ''' <summary>
    ''' xUnit passes in the collection's shared SiteFixture.
    ''' </summary>
    Public Sub New(ByVal oSite As SiteFixture)
        Me.oSite = oSite
    End Sub

    ''' <summary>
    ''' Posts a url-encoded form to Default.aspx. In the forms used, %40 encodes the "@" between
    ''' mailbox and postoffice.
    ''' </summary>
    Private Function SignIn(ByVal sForm As String) As HttpResponseMessage
        Return oSite.Send("POST", "/Default.aspx", sForm, "application/x-www-form-urlencoded")
    End Function

    <Fact>
    Public Sub SignsInWithPasswordTokenCookieOrAuthKey()
        Dim oAnswer = oSite.Send("GET", "/Default.aspx")
        ' Without a session cookie the page redirects to the login page with the SessionExpired
        ' event.
        Assert.Equal(HttpStatusCode.Found, oAnswer.StatusCode)
        Assert.Equal("/Login.aspx?Event=SessionExpired", oAnswer.Headers.Location.OriginalString)

        Assert.Contains("You are signed in.", SiteFixture.Body(SignIn("Username=jo%40ExamplePO&Password=secret")))
        ' A wrong password answers with a redirect (302) instead of the signed-in page.
        Assert.Equal(HttpStatusCode.Found, SignIn("Username=jo%40ExamplePO&Password=wrong").StatusCode)

        ' A new session carrying only the token cookie is signed in; a wrong token, or another user's
        ' name with it, is not.
        oAnswer = SignIn("Username=jo%40ExamplePO&Password=secret&PersistentLogin=on")
        ' Keeps only the name=value part of the AuthenticationToken cookie, dropping attributes
        ' after the first ";", so it can be sent back as a Cookie header.
        Dim sCookie As String = oAnswer.Headers.GetValues("Set-Cookie").First(Function(c) c.StartsWith("AuthenticationToken=")).Split(";"c)(0)
        Assert.Contains("You are signed in.", SiteFixture.Body(oSite.Send("GET", "/Default.aspx", sCookie:=sCookie)))
        ' Replacing the token's last four characters with "0000" gives a token that no longer
        ' signs in.
        Assert.Equal(HttpStatusCode.Found, oSite.Send("GET", "/Default.aspx", sCookie:=sCookie.Remove(sCookie.Length - 4) & "0000").StatusCode)
        ' The cookie value holds the user name, so swapping it for another user while keeping the
        ' token must fail.
        Assert.Equal(HttpStatusCode.Found, oSite.Send("GET", "/Default.aspx", sCookie:=sCookie.Replace("Username=jo@", "Username=max@")).StatusCode)

        Dim sKey As String = Convert.ToBase64String(Text.Encoding.UTF8.GetBytes("jo@ExamplePO:secret"))
        ' The AuthKey is base64 of "mailbox@postoffice:password". It is escaped because base64 can
        ' hold "+", "/" and "=", which would change meaning in a query string.
        Assert.Contains("You are signed in.", SiteFixture.Body(oSite.Send("GET", "/Default.aspx?AuthKey=" & Uri.EscapeDataString(sKey))))
        sKey = Convert.ToBase64String(Text.Encoding.UTF8.GetBytes("jo@ExamplePO:wrong"))
        Assert.Equal(HttpStatusCode.Found, oSite.Send("GET", "/Default.aspx?AuthKey=" & Uri.EscapeDataString(sKey)).StatusCode)
    End Sub
End Class
