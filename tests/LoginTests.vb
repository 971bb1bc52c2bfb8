Imports System.Web
Imports System.Web.Hosting
Imports System.Web.SessionState
Imports CylaTia.Administration

Public Class LoginTests
    ''' <summary>
    ''' xUnit builds a new instance of the class for each test, so every test gets its own fresh
    ''' copy of the sample installation and starts from the same mailboxes and options.
    ''' </summary>
    Private ReadOnly sConfig As String = SampleInstallation.Fresh()

    ''' <summary>
    ''' Each call gives a new context and session for login.aspx under the /webmail application,
    ''' with offset=60 in its request data; that is where the session's offset of "60" and the
    ''' cached GMT_Offset come from.
    ''' </summary>
    Private Shared Function NewContext() As HttpContext
        Return HostedRequest.Context(HostedRequest.Form("/webmail", "login.aspx", "", "offset=60"))
    End Function

    ''' <summary>
    ''' Wraps ProcessLogin with an empty string and False for two fixed arguments and the shared
    ''' HttpRuntime.Cache. The pass/fail outcome comes back through the ByRef bResult. The returned
    ''' result object carries the descriptions and flags. Callers name bResult:= so that they can
    ''' skip the optional arguments in between.
    ''' </summary>
    Private Shared Function SignIn(ByVal oContext As HttpContext, ByVal sUser As String, ByVal sPassword As String, Optional ByVal sKey As String = "",
                                   Optional ByVal sLang As String = "en", Optional ByVal bRemember As Boolean = False, Optional ByRef bResult As Boolean = False) As WebMailLoginResult
        Dim oResult As New WebMailLoginResult
        ' Global. makes the name resolve from the root namespace, so it cannot bind to a
        ' same-named Login from an imported namespace.
        bResult = Global.CylaTia.Login.ProcessLogin(oContext, oResult, sUser, sPassword, sKey, sLang, "", False, bRemember, HttpRuntime.Cache)
        Return oResult
    End Function

    <Fact>
    Public Sub GoodSignInSetsUpTheSession()
        Dim oContext As HttpContext = NewContext()
        Dim bResult As Boolean
        ' The address splits at the @: "jo" becomes AUTH_USERNAME and "ExamplePO" becomes both
        ' AUTH_ACCOUNT and POSTOFFICE, while AUTH_USER keeps the full address.
        Dim oResult As WebMailLoginResult = SignIn(oContext, "jo@ExamplePO", "secret", bResult:=bResult)
        Dim oSession As HttpSessionState = oContext.Session

        Assert.True(bResult)
        Assert.False(oResult.bReportLoginFailure)
        Assert.Equal("jo", oSession("AUTH_USERNAME"))
        Assert.Equal("jo@ExamplePO", oSession("AUTH_USER"))
        Assert.Equal("secret", oSession("AUTH_PASSWORD"))
        Assert.Equal("ExamplePO", oSession("AUTH_ACCOUNT"))
        Assert.Equal("ExamplePO", oSession("POSTOFFICE"))
        Assert.Equal(True, oSession("VALID"))
        ' The skin path is the /webmail application path followed by the skin name Mondo, which
        ' appears twice in the path.
        Assert.Equal("/webmail/Mondo/skins/Mondo/", oSession("skin"))
        Assert.Equal("en", oSession("lang"))
        Assert.Equal("60", oSession("offset"))
        ' The country code is filled in from the client address even when the sign-in succeeds.
        Assert.Equal("GB", oSession("Country_Code"))
        ' POSTOFFICE_ROOT_PATH must lead to the mailbox folder layout, which is
        ' mailboxes/<name>/Inbox.
        Assert.True(Directory.Exists(Path.Combine(oSession("POSTOFFICE_ROOT_PATH"), "mailboxes", "jo", "Inbox")))
        ' The session id is also handed to the browser as an ME_SID cookie with the same value.
        Assert.Equal(CStr(oSession("ME_SID")), oContext.Response.Cookies("ME_SID").Value)

        ' The whole cache is scanned for SessionDetails entries. The one whose ValidationToken
        ' matches the session's token is picked out. Single fails unless exactly one entry
        ' matches, so a sign-in must store one details entry, keyed by nothing the test knows.
        Dim oDetails As WebRequest.SessionDetails = HttpRuntime.Cache.Cast(Of DictionaryEntry)().Select(Function(e) e.Value) _
            .OfType(Of WebRequest.SessionDetails)().Single(Function(d) d.ValidationToken = oSession("ME_VALIDATIONTOKEN"))
        Assert.Equal("ExamplePO", oDetails.Postoffice)
        Assert.Equal("jo", oDetails.Username)
        Assert.Equal("60", oDetails.GMT_Offset)
        Assert.Equal("Mondo", oDetails.SkinName)
        Assert.True(oDetails.TimeOut > 0)
    End Sub

    <Fact>
    Public Sub FailedSignInsClearTheSessionAndSayWhy()
        ' Blank password: no lookup at all.
        Dim oContext As HttpContext = NewContext()
        ' bResult starts as True, so the assertion proves SignIn actually set it to False.
        Dim bResult As Boolean = True
        Dim oResult As WebMailLoginResult = SignIn(oContext, "jo@ExamplePO", "", bResult:=bResult)
        Assert.False(bResult)
        Assert.Equal("Unknown or disabled user", oResult.sFailureDescription)
        ' A failure stores VALID as False rather than leaving it unset.
        Assert.Equal(False, oContext.Session("VALID"))

        ' "Secret" differs from the stored "secret" only in case, so the password check is
        ' case-sensitive. The user still sees only the generic text, while SystemDescription gives
        ' the real reason.
        oResult = SignIn(oContext, "jo@ExamplePO", "Secret", bResult:=bResult)
        Assert.False(bResult)
        Assert.Equal("Authentication Failed - Invalid Username or Password", oResult.SystemDescription)
        Assert.Equal("Unknown or disabled user", oResult.sFailureDescription)

        ' Right password, disabled mailbox.
        oResult = SignIn(oContext, "max@ExamplePO", "secret", bResult:=bResult)
        Assert.False(bResult)
        Assert.True(oResult.bReportLoginFailure)
        Assert.Equal("Mailbox Disabled: [max]", oResult.SystemDescription)
        Assert.Equal("Unknown or disabled user", oResult.sFailureDescription)
        ' NotEqual(True) accepts VALID being either False or absent.
        Assert.NotEqual(True, oContext.Session("VALID"))

        ' 127.0.0.1 is GB in IPCOUNTRY.TAB; the postoffice denies GB.
        SystemOption.SetSystemOption(1, "ExamplePO", "Login-DeniedCountries", "FR, GB", "")
        ' A fresh context keeps the session left by the disabled-mailbox attempt out of this
        ' check.
        oContext = NewContext()
        oResult = SignIn(oContext, "jo@ExamplePO", "secret", bResult:=bResult)
        Assert.False(bResult)
        Assert.True(oResult.bReportLoginFailure)
        Assert.NotEqual(True, oContext.Session("VALID"))
        ' The denial is written to AUDIT.LOG in the configuration directory, together with the
        ' client address and the country found for it.
        Assert.Contains("Access from this region is denied. ClientIP=127.0.0.1, Country=GB", File.ReadAllText(Path.Combine(sConfig, "AUDIT.LOG")))
        ' A forwarded-for header naming an address of no listed country changes nothing.
        Dim oRequest As HostedRequest = HostedRequest.Form("/webmail", "login.aspx", "", "offset=60")
        ' RequestHeaders is an array of name/value pairs for extra headers.
        oRequest.RequestHeaders = {New String() {"X-Forwarded-For", "10.1.2.3"}}
        oContext = HostedRequest.Context(oRequest)
        ' The header reaches the server variables under the CGI-style name HTTP_X_FORWARDED_FOR.
        Assert.Equal("10.1.2.3", oContext.Request.ServerVariables("HTTP_X_FORWARDED_FOR"))
        SignIn(oContext, "jo@ExamplePO", "secret", bResult:=bResult)
        Assert.False(bResult)
        ' The country still comes out as GB from the connecting address, so the postoffice denial
        ' still applies.
        Assert.Equal("GB", oContext.Session("Country_Code"))
        ' The denied-country list is cleared so that the WebMail check below is not refused by
        ' country first.
        SystemOption.SetSystemOption(1, "ExamplePO", "Login-DeniedCountries", "", "")

        ' WebMail off for the mailbox.
        SystemOption.SetSystemOption(2, "ExamplePO/jo", "WebMail", "0", "")
        oResult = SignIn(oContext, "jo@ExamplePO", "secret", bResult:=bResult)
        Assert.False(bResult)
        Assert.Equal("Service is not enabled for this user", oResult.sFailureDescription)
        Assert.Equal(False, oContext.Session("VALID"))
        ' On this failure AUTH_USER is reset to an empty string, not removed.
        Assert.Equal("", oContext.Session("AUTH_USER"))
    End Sub

    <Fact>
    Public Sub TwoFactorSignInAsksForTheKeyUntilItIsGiven()
        ' Two-factor is switched on for the mailbox before its first sign-in in this test.
        SystemOption.SetSystemOption(2, "ExamplePO/jo", "TwoFactorLogin", "1", "")
        Dim oContext As HttpContext = NewContext()
        Dim bResult As Boolean = True
        ' A correct password without a key does not sign in. The result asks for the key instead.
        Dim oResult As WebMailLoginResult = SignIn(oContext, "jo@ExamplePO", "secret", bResult:=bResult)
        Assert.False(bResult)
        Assert.True(oResult.bPromptForKey)
        Assert.Equal("Enter the login key sent to you", oResult.sFailureDescription)
        Assert.Equal("Prompt For Key", oResult.SystemDescription)
        Assert.Equal(False, oContext.Session("VALID"))

        ' No French map: the failure code's name stands in.
        oResult = SignIn(oContext, "jo@ExamplePO", "secret", "000000x", "fr", bResult:=bResult)
        ' The wrong key with the right password still asks for the key.
        Assert.True(oResult.bPromptForKey)
        Assert.Equal("ME_LOGIN_KEY_INVALID", oResult.sFailureDescription)

        ' The expected key is read from LOGIN.KEY in jo's mailbox folder, which is where the key
        ' is kept for the second step.
        Dim sKey As String = File.ReadAllText(Path.Combine(sConfig, "Postoffices", "ExamplePO", "mailboxes", "jo", "LOGIN.KEY"))
        ' The stored key plus the right password completes the sign-in on the same context and
        ' session.
        oResult = SignIn(oContext, "jo@ExamplePO", "secret", sKey, bResult:=bResult)
        Assert.True(bResult)
        Assert.False(oResult.bPromptForKey)
        Assert.Equal(True, oContext.Session("VALID"))
    End Sub

    <Fact>
    Public Sub SiteNameCompletesTheUserAndRememberMeKeepsACookie()
        Dim oContext As HttpContext = NewContext()
        Dim bResult As Boolean
        ' A bare "jo" is completed to jo@ExamplePO. The arguments here are positional: no key,
        ' English, remember-me on, and bResult passed by reference.
        SignIn(oContext, "jo", "secret", "", "en", True, bResult)
        Assert.True(bResult)
        Assert.Equal("jo@ExamplePO", oContext.Session("AUTH_USER"))
        ' The remember-me cookie is named after the skin (MEWebMail-Mondo) and holds the user name
        ' and language as sub-values.
        Dim oCookie As HttpCookie = oContext.Response.Cookies("MEWebMail-Mondo")
        Assert.Equal("jo", oCookie.Values("Username"))
        Assert.Equal("en", oCookie.Values("Language"))
        Assert.True(oCookie.Expires > Now.AddDays(300))

        oContext = NewContext()
        SignIn(oContext, "jo", "secret", bResult:=bResult)
        ' Without remember-me the cookie is still sent, but already expired, so the browser drops
        ' any earlier one.
        Assert.True(oContext.Response.Cookies("MEWebMail-Mondo").Expires <= Now)
    End Sub

    <Fact>
    Public Sub LoginRecordsAreAddedFoundEditedAndRemoved()
        Using oLogin As New Global.CylaTia.Login With {.UserName = "ann@ExamplePO", .Password = "pw1", .Account = "ExamplePO", .Rights = "USER", .Description = "Ann", .Status = 1}
            ' AddLogin returns 1 when the record is added and 0 when the same user name is added
            ' again.
            Assert.Equal(1L, oLogin.AddLogin())
            Assert.Equal(0L, oLogin.AddLogin())
        End Using

        Dim oNames As New List(Of String)
        ' FindFirstLogin and FindNextLogin walk one account's records as a cursor. Each returns 1
        ' while a record is loaded into the object's properties. The order seen is the two sample
        ' records, then the one just added.
        Using oLogin As New Global.CylaTia.Login With {.Account = "ExamplePO"}
            Dim lFound As Long = oLogin.FindFirstLogin()
            While lFound = 1
                oNames.Add(oLogin.UserName)
                lFound = oLogin.FindNextLogin()
            End While
        End Using
        Assert.Equal({"jo@ExamplePO", "max@ExamplePO", "ann@ExamplePO"}, oNames)

        ' The name is given as "ANN" yet GetLogin still finds Ann's record, so the lookup ignores
        ' case.
        Using oLogin As New Global.CylaTia.Login With {.UserName = "ANN@ExamplePO", .Password = "pw2"}
            Assert.Equal(0L, oLogin.ValidateLogin())
            Assert.Equal(1L, oLogin.GetLogin())
            Assert.Equal("Ann", oLogin.Description)
            ' Empty strings and -1 are passed for the fields not being changed. This edit sets the
            ' password to pw2 and the sixth argument to 3, which LoginAttempts reads back.
            Assert.Equal(1L, oLogin.EditLogin("", -1, "pw2", "", "", 3, -1, -1, ""))
            Assert.Equal(1L, oLogin.ValidateLogin())
            Assert.Equal(3L, oLogin.LoginAttempts)
            ' After this edit, with 0 as the second argument, pw2 no longer validates.
            Assert.Equal(1L, oLogin.EditLogin("", 0, "", "", "", -1, -1, -1, ""))
            Assert.Equal(0L, oLogin.ValidateLogin())
            Assert.Equal(1L, oLogin.RemoveLogin())
            ' A second RemoveLogin, and any edit of the removed record, return 0.
            Assert.Equal(0L, oLogin.RemoveLogin())
            Assert.Equal(0L, oLogin.EditLogin("x", -1, "", "", "", -1, -1, -1, ""))
        End Using
    End Sub
End Class
