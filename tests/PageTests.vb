Imports System.Web
Imports CylaTia.Administration
Imports CylaTia.Clients.Web

' Page sign-in, persistent login tokens and page user settings on a real page with a real request
' and session, and the token repository's rules.
Public Class PageTests
    Private ReadOnly sConfig As String = SampleInstallation.Fresh()
    ''' <summary>
    ''' jo's mailbox folder is where his persistent-login tokens are kept, under Tokens.
    ''' </summary>
    Private ReadOnly sMailboxDir As String = Path.Combine(sConfig, "Postoffices", "ExamplePO", "mailboxes", "jo")
    ''' <summary>
    ''' NewPage replaces both fields on every call, so assertions always see the most recent page's
    ''' context and output.
    ''' </summary>
    Private oOutput As StringWriter, oContext As HttpContext

    ' The page a site's .aspx file makes of Page: DefaultSender is for its own code.
    Private Class SettingsPage
        Inherits CylaTia.Clients.Web.Page
        ''' <summary>
        ''' Setting Sender saves the mailbox's DefaultAddress option, so a later page reads it back.
        ''' </summary>
        Public Property Sender As String
            Get
                Return DefaultSender
            End Get
            Set(ByVal value As String)
                DefaultSender = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Builds a GET for Default.aspx in the root application with the given query and optional
    ''' Cookie header. ProcessRequest then runs the page lifecycle against it, so the query's
    ''' Username and Password fields take part in sign-in.
    ''' </summary>
    Private Function NewPage(Optional ByVal sQuery As String = "", Optional ByVal sCookie As String = Nothing) As SettingsPage
        NewPage = New SettingsPage
        oOutput = New StringWriter
        oContext = HostedRequest.Context(New HostedRequest("/", "GET", "Default.aspx", sQuery, oOutput, sCookie:=sCookie))
        NewPage.ProcessRequest(oContext)
    End Function

    Private Function SignedIn() As SettingsPage
        ' %40 is the URL-encoded @.
        SignedIn = NewPage("Username=jo%40ExamplePO&Password=secret")
        Assert.Equal("jo", SignedIn.AuthenticatedUser.Mailbox)
    End Function

    <Fact>
    Public Sub PromptsForKeyWhenTwoFactorIsOn()
        Dim oPage = NewPage()
        ' Without two-factor the page signs in directly and PromptForKey is false.
        Assert.Equal(Login.AuthResult.Authenticated, oPage.Authenticate("jo@ExamplePO", "secret"))
        Assert.False(oPage.PromptForKey())

        SystemOption.SetSystemOption(2, "ExamplePO/jo", "TwoFactorLogin", "1", "")
        oPage = NewPage()
        Assert.Equal(Login.AuthResult.RequiresTwoFactor, oPage.Authenticate("jo@ExamplePO", "secret"))
        Assert.True(oPage.PromptForKey())
        ' A sign-in waiting for its key leaves no AuthenticatedUser in the session.
        Assert.Null(oContext.Session("AuthenticatedUser"))
    End Sub

    <Fact>
    Public Sub LogoffDiscardsTheTokenAndClearsTheUser()
        Dim oPage = NewPage("Username=jo%40ExamplePO&Password=secret&PersistentLogin=on")
        ' With no arguments, Authenticate reads the credentials from the request.
        ' PersistentLogin=on also issues a token and sets it in the AuthenticationToken cookie.
        Assert.Equal(Login.AuthResult.Authenticated, oPage.Authenticate())
        Dim oCookie As HttpCookie = oContext.Response.Cookies("AuthenticationToken")
        ' Each token is stored as <token>.xml in the mailbox's Tokens folder.
        Dim sTokenFile As String = Path.Combine(sMailboxDir, "Tokens", oCookie("Token") & ".xml")
        Assert.True(File.Exists(sTokenFile))

        ' Logoff deletes the token file, removes the session user and expires the same cookie
        ' object.
        oPage.Logoff()
        Assert.False(File.Exists(sTokenFile))
        Assert.Null(oContext.Session("AuthenticatedUser"))
        Assert.True(oCookie.Expires <= Date.Now)
    End Sub

    <Fact>
    Public Sub WritesTheSessionsValidationFields()
        NewPage()
        oContext.Session("ME_SID") = "S1" : oContext.Session("ME_VALIDATIONTOKEN") = "T1"
        ' One hidden input is written for each of ME_SID and ME_VALIDATIONTOKEN, using the
        ' session's values.
        MobilePage.WriteFormValidationField(oContext)
        oContext.Session.Clear()
        ' After Session.Clear the inputs are still written, with empty values.
        MobilePage.WriteFormValidationField(oContext)
        oContext.Response.Flush()
        Assert.EndsWith("<input name=""ME_SID"" type=""hidden"" value=""S1""/><input name=""ME_VALIDATIONTOKEN"" type=""hidden"" value=""T1""/>" &
                        "<input name=""ME_SID"" type=""hidden"" value=""""/><input name=""ME_VALIDATIONTOKEN"" type=""hidden"" value=""""/>", oOutput.ToString())
    End Sub

    <Fact>
    Public Sub DefaultSenderIsTheOptionElseTheDefaultIdentity()
        ' With no DefaultAddress option set, the sender is the mailbox's default identity.
        Assert.Equal("jo@example.com", SignedIn().Sender)

        ' Each SignedIn call is a new page and request, so the value read at the end must come
        ' from the stored option, not from page state.
        SignedIn().Sender = "sales@example.com"
        Assert.Equal("sales@example.com", SystemOption.GetSystemOption(2, "ExamplePO/jo", "DefaultAddress", "", "", Nothing))
        Assert.Equal("sales@example.com", SignedIn().Sender)
    End Sub

    <Fact>
    Public Sub TimeZoneAndOffsetComeFromTheMailbox()
        Dim oPage = SignedIn()
        Assert.Equal("Europe/London", oPage.MailboxTimeZoneName)
        ' The offset is minutes to add to local time to reach UTC, so it is negative east of UTC.
        ' Tokyo at UTC+9 gives -540.
        Assert.Equal(CInt(-TimeZoneInfo.FindSystemTimeZoneById("Europe/London").GetUtcOffset(Date.UtcNow).TotalMinutes), oPage.UserUtcOffset)

        ' The zone is saved on the mailbox and read back by the next signed-in page.
        oPage.MailboxTimeZoneName = "Asia/Tokyo"
        oPage = SignedIn()
        Assert.Equal("Asia/Tokyo", oPage.UserTimeZoneName)
        Assert.Equal(-540, oPage.UserUtcOffset)

        ' A zone the system does not know gives no adjustment; none at all gives the server's zone.
        oPage.MailboxTimeZoneName = "Nowhere/Zone"
        Assert.Equal(0, SignedIn().UserUtcOffset)
        oPage.MailboxTimeZoneName = ""
        oPage = SignedIn()
        ' With no mailbox zone, the name and offset are the server's own.
        Assert.Equal(TimeZone.CurrentTimeZone.StandardName, oPage.UserTimeZoneName)
        Assert.Equal(CInt(-TimeZone.CurrentTimeZone.GetUtcOffset(Date.Now).TotalMinutes), oPage.UserUtcOffset)
    End Sub

    <Fact>
    Public Sub AuthKeyPasswordMayHoldAColon()
        Using oLogin As New Global.CylaTia.Login With {.UserName = "jo@ExamplePO"}
            ' Only the password changes. The -1 and empty arguments leave the other fields alone.
            Assert.Equal(1L, oLogin.EditLogin("", -1, "se:cret", "", "", -1, -1, -1, ""))
        End Using
        ' The key is Base64 of "user:password". Splitting at the first colon only gives the user
        ' "jo@ExamplePO" and the password "se:cret". EscapeDataString keeps Base64's +, / and =
        ' intact in the query.
        Dim sKey As String = Convert.ToBase64String(Text.Encoding.UTF8.GetBytes("jo@ExamplePO:se:cret"))
        Assert.Equal(Login.AuthResult.Authenticated, NewPage("AuthKey=" & Uri.EscapeDataString(sKey)).Authenticate())
    End Sub

    <Fact>
    Public Sub RememberedBareNameSignsInANewSession()
        Assert.Equal(Login.AuthResult.Authenticated, NewPage("Username=jo&Password=secret&PersistentLogin=on").Authenticate())
        ' The token cookie's value is sent back as a Cookie header on a new request with a new
        ' session.
        Dim sCookie As String = "AuthenticationToken=" & oContext.Response.Cookies("AuthenticationToken").Value
        Dim oPage = NewPage(sCookie:=sCookie)
        ' The remembered bare name "jo" is resolved to the ExamplePO postoffice without any
        ' password.
        Assert.Equal("jo", oPage.AuthenticatedUser.Mailbox)
        Assert.Equal("ExamplePO", oPage.AuthenticatedUser.Postoffice)
    End Sub

    <Fact>
    Public Sub GivenZoneWinsOverTheMailboxZone()
        Dim oPage = SignedIn()
        ' A zone passed in here overrides the mailbox's own zone for the offset.
        oPage.UpdateUserUtcOffset("America/New_York")
        Assert.Equal(CInt(-TimeZoneInfo.FindSystemTimeZoneById("America/New_York").GetUtcOffset(Date.UtcNow).TotalMinutes), oPage.UserUtcOffset)
    End Sub

    <Fact>
    Public Sub GetTextReadsTheSessionsLanguage()
        Dim oPage = NewPage()
        ' Bracketed ME_TXT tokens are looked up in the map for the session's language, which is
        ' "en" here.
        Assert.Equal("Unknown or disabled user", oPage.GetText("[ME_TXT-UnknownorDisabledUser!]"))
        Assert.Equal("en", oContext.Session("lang"))
        ' An unknown token gives an empty string, and so does French, which has no map.
        Assert.Equal("", oPage.GetText("[ME_TXT-NoSuchToken]"))
        oContext.Session("lang") = "fr"
        Assert.Equal("", oPage.GetText("[ME_TXT-UnknownorDisabledUser!]"))
    End Sub

    <Fact>
    Public Sub TokensHoldOnlyForTheirAddressAndFourteenDays()
        Dim oTokens As New WebSecurityTokenRepository
        ' A token is bound to a mailbox, a postoffice and a client address, and must match all
        ' three. A ".." mailbox is refused both when issuing and when checking.
        Dim sToken As String = oTokens.IssueToken("jo", "ExamplePO", "127.0.0.1")
        Assert.True(oTokens.ValidateToken(sToken, "jo", "ExamplePO", "127.0.0.1"))
        Assert.False(oTokens.ValidateToken(sToken, "jo", "ExamplePO", "10.0.0.2"))
        Assert.False(oTokens.ValidateToken(sToken, "max", "ExamplePO", "127.0.0.1"))
        Assert.False(oTokens.ValidateToken(sToken, "..", "ExamplePO", "127.0.0.1"))
        Assert.Throws(Of ArgumentException)(Sub() oTokens.IssueToken("..", "ExamplePO", "127.0.0.1"))

        Dim sFile As String = Path.Combine(sMailboxDir, "Tokens", sToken & ".xml")
        ' Age is judged by the file's last write time. Thirteen days is still valid, while at
        ' fifteen days the token fails and its file is deleted.
        File.SetLastWriteTime(sFile, Date.Now.AddDays(-13))
        Assert.True(oTokens.ValidateToken(sToken, "jo", "ExamplePO", "127.0.0.1"))
        File.SetLastWriteTime(sFile, Date.Now.AddDays(-15))
        Assert.False(oTokens.ValidateToken(sToken, "jo", "ExamplePO", "127.0.0.1"))
        Assert.False(File.Exists(sFile))

        sToken = oTokens.IssueToken("jo", "ExamplePO", "127.0.0.1")
        ' DiscardToken returns 1 after deleting, 2 when the token is already gone, and 0 for a
        ' refused mailbox name.
        Assert.Equal(1, WebSecurityTokenRepository.DiscardToken(sToken, "jo", "ExamplePO"))
        Assert.Equal(2, WebSecurityTokenRepository.DiscardToken(sToken, "jo", "ExamplePO"))
        Assert.Equal(0, WebSecurityTokenRepository.DiscardToken(sToken, "..", "ExamplePO"))
    End Sub

    <Fact>
    Public Sub TokenValuesHoldingABackslashAreRefused()
        Dim oTokens As New WebSecurityTokenRepository
        Assert.Throws(Of ArgumentException)(Sub() oTokens.IssueToken("x\..\..\..\..\outside", "ExamplePO", "127.0.0.1"))
        Assert.False(oTokens.ValidateToken("t", "jo\..\..\..\..\outside", "ExamplePO", "127.0.0.1"))
        ' The refused names create nothing outside the installation's folders.
        Assert.False(Directory.Exists(Path.Combine(sConfig, "outside")))
    End Sub
End Class
