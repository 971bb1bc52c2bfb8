Imports System.Configuration
Imports System.Web
Imports System.Web.UI

Namespace Clients.Web
''' <summary>
''' Base page for the web client. It finds the signed-in user from posted credentials, a persistent
''' token cookie or session state, and gives derived pages that user's mailbox, default sender, time
''' zone and UTC offset, plus localized text. Most members read AuthenticatedUser, so touching them
''' can start authentication on the current request.
''' </summary>
Public Class Page
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Token set used by GetText. Load_Default_Language fills it lazily on Load or on the first
    ''' GetText, so a derived page that assigns it before Load keeps its own set.
    ''' </summary>
    Public oLanguageTokens As LanguageTokens

#Region "Authentication"
    ''' <summary>
    ''' Cached token cookie for this page instance. It is Nothing until it is read from the request
    ''' or replaced through the property setter.
    ''' </summary>
    Private _PersistentLoginCookie As System.Web.HttpCookie
    ''' <summary>
    ''' The getter reads the request cookie only while nothing is cached, so once the setter has run
    ''' it returns the new cookie instead. The setter also adds that cookie to the response, and
    ''' PersistLogin then fills its values and expiry on that same object.
    ''' </summary>
    Private Property PersistentLoginCookie() As System.Web.HttpCookie
        Get
            If (_PersistentLoginCookie Is Nothing) Then
                ' With no such cookie in the request this stays Nothing, and the lookup is
                ' repeated on each later read.
                _PersistentLoginCookie = Request.Cookies("AuthenticationToken")
            End If
            Return _PersistentLoginCookie
        End Get
        Set(ByVal value As System.Web.HttpCookie)
            _PersistentLoginCookie = value
            Response.Cookies.Add(_PersistentLoginCookie)
        End Set
    End Property

    ''' <summary>
    ''' Replaces any incoming cookie with an empty one of the same name. It goes through the setter,
    ''' so the cookie is queued in the response before PersistLogin adds values.
    ''' </summary>
    Private Sub CreatePersistentLoginToken()
        Me.PersistentLoginCookie = New HttpCookie("AuthenticationToken")
    End Sub

    ''' <summary>
    ''' Validates any string against the given shape (Generic by default) with an empty default. The
    ''' instance method below does the same for a named request value.
    ''' </summary>
    Public Shared Function ParseArgument(ByVal sArgument As String, Optional ByVal Shape As SessionValidation.ArgumentShape = SessionValidation.ArgumentShape.Generic) As String
        Return SessionValidation.ParseArgument(sArgument, Shape, "", True)
    End Function

    ''' <summary>
    ''' Request(sId) searches the query string, form, cookies and server variables in turn, so a
    ''' value of that name from any of them can be picked up. sDefault is passed through to the
    ''' validator.
    ''' </summary>
    Public Function ParseRequestArgument(ByVal sId As String, Optional ByVal Shape As SessionValidation.ArgumentShape = SessionValidation.ArgumentShape.Generic, Optional ByVal sDefault As String = "") As String
        Return SessionValidation.ParseArgument(Request(sId), Shape, sDefault, True)
    End Function


    ''' <summary>
    ''' Gathers sign-in credentials from the request, with an AuthKey value taking precedence over
    ''' separate Username and Password values. It returns Nothing when neither source gives both a
    ''' name and a password, or when anything throws, so Authenticate then moves on to the token
    ''' cookie.
    ''' </summary>
    Private Function GetAuthenticationCredentials() As System.Net.NetworkCredential
        Dim Result As System.Net.NetworkCredential = Nothing

        Try
            If (Not String.IsNullOrEmpty(ParseRequestArgument("AuthKey"))) Then
                ' A value that is not valid Base64 throws FormatException here and ends in the
                ' Catch with Nothing.
                Dim Bytes() As Byte = Convert.FromBase64String(Request("AuthKey"))
                Dim Credentials() As String
                Dim Key As String = System.Text.Encoding.UTF8.GetString(Bytes)
                ' Only the first colon separates the user name; the password may hold more.
                Credentials = Key.Split(New Char() {":"c}, 2)

                ' A decoded key with no colon, such as "alice", gives a single element and so
                ' yields no credentials.
                If (Credentials.Length = 2) Then
                    Result = New System.Net.NetworkCredential(Credentials(0), Credentials(1))
                End If
            Else
                Dim Username As String
                Dim Password As String

                Username = ParseRequestArgument("Username", SessionValidation.ArgumentShape.Username)
                Password = ParseRequestArgument("Password", SessionValidation.ArgumentShape.Password)

                ' Both values must be non-empty; otherwise Result stays Nothing.
                If (Not String.IsNullOrEmpty(Username) And Not String.IsNullOrEmpty(Password)) Then
                    ' Only the name is trimmed. The password is kept exactly as sent, so spaces in
                    ' it count.
                    Username = Username.Trim()
                    Result = New System.Net.NetworkCredential(Username, Password)
                End If
            End If
        Catch ex As Exception
            ' Any exception in either branch is swallowed and reported as no credentials.
            Result = Nothing
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Returns the repository created with the page instance by the field initializer.
    ''' </summary>
    Private ReadOnly Property SecurityTokens() As WebSecurityTokenRepository
        Get
            Return _SecurityTokens
        End Get
    End Property

    ''' <summary>
    ''' Checks the token cookie once per page instance and caches the answer in
    ''' _ValidSecurityTokenProvided. The cookie's token, mailbox and postoffice go to ValidateToken
    ''' together with the client address, the same set IssueToken received in PersistLogin. On
    ''' failure the cookie is expired in the response so the browser stops sending it.
    ''' </summary>
    Public ReadOnly Property ValidSecurityTokenProvided() As Boolean
        Get
            If (Not _ValidSecurityTokenProvided.HasValue) Then
                _ValidSecurityTokenProvided = False

                If (Not PersistentLoginCookie Is Nothing) Then
                    _ValidSecurityTokenProvided = SecurityTokens.ValidateToken(PersistentLoginCookie("Token"), PersistentLoginCookie("Mailbox"), PersistentLoginCookie("Postoffice"), Request.UserHostAddress)

                    If (Not _ValidSecurityTokenProvided) Then
                        ' An expiry of now makes the browser drop the cookie, and Set replaces any
                        ' cookie of that name already queued in the response.
                        PersistentLoginCookie.Expires = Date.Now
                        Response.Cookies.Set(PersistentLoginCookie)
                    End If
                End If
            End If

            Return _ValidSecurityTokenProvided
        End Get
    End Property

    ''' <summary>
    ''' CreatePersistentLoginToken must run first, so that PersistentLoginCookie is the fresh,
    ''' already-queued cookie rather than the incoming one. The token is issued for the mailbox,
    ''' postoffice and client address that ValidSecurityTokenProvided later checks. The cookie lives
    ''' 14 days from this call unless it is discarded.
    ''' </summary>
    Protected Sub PersistLogin(ByVal Username As String, ByVal Postoffice As String, ByVal Mailbox As String)
        CreatePersistentLoginToken()
        PersistentLoginCookie.Values.Add("Username", Username)
        PersistentLoginCookie.Values.Add("Postoffice", Postoffice)
        PersistentLoginCookie.Values.Add("Mailbox", Mailbox)
        PersistentLoginCookie.Values.Add("Token", SecurityTokens.IssueToken(Mailbox, Postoffice, Request.UserHostAddress))
        PersistentLoginCookie.Expires = Date.Now.AddDays(14)
    End Sub

    ''' <summary>
    ''' Removes the token from the repository and expires the cookie. It does nothing when there is
    ''' no token cookie on this page.
    ''' </summary>
    Protected Sub DiscardSecurityToken()
        If (Not PersistentLoginCookie Is Nothing) Then
            WebSecurityTokenRepository.DiscardToken(PersistentLoginCookie("Token"), PersistentLoginCookie("Mailbox"), PersistentLoginCookie("Postoffice"))
            PersistentLoginCookie.Expires = Date.Now
            Response.Cookies.Set(PersistentLoginCookie)
        End If
    End Sub

    ''' <summary>
    ''' Discards the token before clearing the session user. With the session entry cleared, the
    ''' next AuthenticatedUser read runs Authenticate() again against the current request.
    ''' </summary>
    Public Sub Logoff()
        DiscardSecurityToken()
        Me.AuthenticatedUser = Nothing
    End Sub

    ''' <summary>
    ''' Backed by session state, so a user authenticated once stays signed in for the session. When
    ''' the entry is empty the getter runs Authenticate(), which stores the user through the setter
    ''' on success; on failure the getter returns Nothing, and callers must allow for that.
    ''' </summary>
    Public Property AuthenticatedUser() As User
        Get
            If (Session("AuthenticatedUser") Is Nothing) Then
                Authenticate()
            End If

            Return Session("AuthenticatedUser")
        End Get
        Set(ByVal value As User)
            Session("AuthenticatedUser") = value
        End Set
    End Property

    ''' <summary>
    ''' Outcome of the last credential check in this session. A missing entry is stored as Failed
    ''' first, so the getter never returns an unset value.
    ''' </summary>
    Public Property AutenticatedState() As Administration.Login.AuthResult
        Get
            If (Session("AuthenticatedState") Is Nothing) Then
                Session("AuthenticatedState") = Administration.Login.AuthResult.Failed
            End If
            Return CInt(Session("AuthenticatedState"))
        End Get
        Set(ByVal value As Administration.Login.AuthResult)
            Session("AuthenticatedState") = value
        End Set
    End Property

    ''' <summary>
    ''' True after an attempt that passed the password check but stopped for a second factor. The
    ''' key is then passed as Key to Authenticate.
    ''' </summary>
    Public Function PromptForKey() As Boolean
        Return (AutenticatedState = Administration.Login.AuthResult.RequiresTwoFactor)
    End Function

#Region "Legacy 32-bit Authentication"
    ''' <summary>
    ''' Core check with two modes. With PerformCredentialsCheck set, the password is validated and a
    ''' second factor may be demanded. Without it, the login is only looked up by name and must
    ''' match the mailbox and postoffice stored in the token cookie. Either way a region check runs
    ''' when the client's country is known, and the outcome is written to AutenticatedState.
    ''' </summary>
    Private Function Authenticate(ByVal Username As String, ByVal Password As String, ByVal PerformCredentialsCheck As Boolean, Optional ByVal Key As String = "") As Administration.Login.AuthResult
        Dim Result As Administration.Login.AuthResult

        Result = Administration.Login.AuthResult.Failed

        ' The Login object is disposed when the block ends, on every path.
        Using LoginLib As New Login
            LoginLib.UserName = Username

            ' A bare name gets the site's postoffice appended: "bob" on a host mapped to
            ' postoffice "po1" becomes "bob@po1". With no postoffice for the host, the name is
            ' used as given.
            If (Not Username.Contains("@")) Then
                Dim sPostOffice As String

                ' SiteName is the Host header, so which postoffice applies depends on the name the
                ' browser used to reach the site.
                sPostOffice = Features.GetSitePostoffice(Me.SiteName)

                If (Not String.IsNullOrEmpty(sPostOffice)) Then
                    LoginLib.UserName = Username & "@" & sPostOffice
                End If

            End If


            LoginLib.Password = Password
            LoginLib.Description = ""
            LoginLib.Account = ""
            LoginLib.Rights = ""
            LoginLib.Status = 1
            LoginLib.LastSuccessfulLogin = -1
            LoginLib.LoginAttempts = -1

            ' Without the credentials check (a valid token cookie) the login is loaded by name alone,
            ' and only the login of the mailbox and postoffice the token was issued for.
            If (If(PerformCredentialsCheck, Password.Length > 0 And LoginLib.ValidateLogin = 1, LoginLib.GetLogin = 1 AndAlso String.Equals(LoginLib.UserName, PersistentLoginCookie("Mailbox") & "@" & PersistentLoginCookie("Postoffice"), StringComparison.OrdinalIgnoreCase))) Then
                ' After ValidateLogin succeeds, the password sent must also equal the password
                ' LoginLib then holds. In token mode this comparison is skipped.
                If (PerformCredentialsCheck AndAlso Password <> LoginLib.Password) Then
                    Result = Administration.Login.AuthResult.Failed
                Else

                    Dim sMailbox As String
                    Dim AccessDenied As Boolean = False
                    ' The mailbox is the text before the first "@" of the final login name, so
                    ' "bob@po1" gives "bob".
                    sMailbox = LoginLib.UserName.Split("@")(0)
                    ' REMOTE_ADDR is the connecting address. It feeds the country lookup, the
                    ' audit entry and the two-factor check.
                    Dim clientIp As String = Request.ServerVariables("REMOTE_ADDR")
                    If Not String.IsNullOrEmpty(clientIp) Then
                        ' With no client address, any country stored earlier in the session stays
                        ' in place and is used below.
                        Session("Country_Code") = Administration.SystemOption.GetCountryCodeByIPAddress(clientIp)
                    End If

                    ' Audit this login...
                    Administration.modAudit.RecordEntry(LoginLib.Account, Username, Session("Country_Code"), clientIp, "Login-WebLib")

                    ' With no country code known, the region check is skipped and the login
                    ' continues.
                    If (Not String.IsNullOrEmpty(Session("Country_Code"))) Then

                        '' check if account access is permitted from this region
                        Dim countryPermitted As Integer = Administration.SystemOption.CountryIsPermitted(Session("Country_Code"), LoginLib.Account, sMailbox, "Login")

                        ' The code treats 0 as denied; any other value lets the login go on.
                        If countryPermitted = 0 Then

                            Dim sMessage As String = "WEBMAIL LOGIN-Access from this region is denied. ClientIP=" & clientIp & ", Country=" & Session("Country_Code")
                            Administration.modAudit.AuditEntry(27, LoginLib.Account, sMailbox, sMessage, 5, 2)

                            Result = Administration.Login.AuthResult.Failed
                            ' AccessDenied keeps both the two-factor step and the user assignment
                            ' from running, and Result stays Failed.
                            AccessDenied = True
                        End If

                    End If


                    If (Not AccessDenied) Then
                        ' And does not short-circuit, so RequireTwoFactorKey is called in both
                        ' modes. Its answer only counts when credentials were checked, so token
                        ' logins never reach RequiresTwoFactor.
                        If PerformCredentialsCheck And Administration.Login.RequireTwoFactorKey(sMailbox, LoginLib.Account, Key, Session("Country_Code"), clientIp, Nothing, Nothing) Then
                            ' No user is stored here. PromptForKey reads this state from the
                            ' session.
                            Result = Administration.Login.AuthResult.RequiresTwoFactor
                        Else
                            ' Set the authenticated user
                            Me.AuthenticatedUser = New User
                            ' Each of these reads goes through AuthenticatedUser, which finds the
                            ' user just stored in session and so does not authenticate again. The
                            ' name is kept as typed, possibly without "@", while the postoffice
                            ' and mailbox come from the lookup.
                            Me.AuthenticatedUser.UserName = Username
                            ' In token mode this is the password LoginLib holds after GetLogin,
                            ' since the caller passed an empty one.
                            Me.AuthenticatedUser.Password = LoginLib.Password
                            Me.AuthenticatedUser.Postoffice = LoginLib.Account
                            Me.AuthenticatedUser.Mailbox = sMailbox
                            Result = Administration.Login.AuthResult.Authenticated
                        End If
                    End If
                End If
            End If
        End Using

        ' Written on every path, failures included, so PromptForKey reflects this attempt.
        Me.AutenticatedState = Result
        Return Result
    End Function

    ''' <summary>
    ''' An empty name or password returns Failed at once without calling the core check, so
    ''' AutenticatedState keeps its previous value.
    ''' </summary>
    Public Function Authenticate(ByVal Username As String, ByVal Password As String, Optional ByVal Key As String = "") As Administration.Login.AuthResult
        Dim Result As Administration.Login.AuthResult

        Result = Administration.Login.AuthResult.Failed

        If (Not String.IsNullOrEmpty(Username) And Not String.IsNullOrEmpty(Password)) Then
            Result = Authenticate(Username, Password, True, Key)
        End If

        Return Result
    End Function
#End Region

    ''' <summary>
    ''' Works out the user from the current request, trying explicit credentials first and then a
    ''' valid token cookie. With neither, Failed is returned and AutenticatedState is left
    ''' untouched. The AuthenticatedUser getter calls this when the session has no user.
    ''' </summary>
    Public Function Authenticate() As Administration.Login.AuthResult
        Dim aResult As Administration.Login.AuthResult
        Dim ncCredentials As System.Net.NetworkCredential
        Dim Key As String
        Dim PerformCredentialCheck As Boolean

        aResult = Administration.Login.AuthResult.Failed

        ' Look for explicit credentials (someone signing in)
        ncCredentials = GetAuthenticationCredentials()
        ' The key is passed to both branches, but only the credentials branch can ask for a second
        ' factor.
        Key = Request("Key")
        If (Not ncCredentials Is Nothing) Then
            Dim Username As String = ncCredentials.UserName
            Dim Password As String = ncCredentials.Password

            aResult = Authenticate(Username, Password, Key)

            ' If the login is successful, either issue a new persistent security token
            ' or reset an aging one (Particularly if the user does it manually)
            If (aResult = Administration.Login.AuthResult.Authenticated AndAlso LoginPersistenceRequested) Then


                Dim sPostOffice As String = String.Empty
                Dim sMailbox As String = String.Empty

                ' For "bob@po1", ss(0) "bob" goes to sPostOffice and ss(1) "po1" goes to sMailbox.
                If (ncCredentials.UserName.Contains("@")) Then
                    Dim ss() As String
                    ss = ncCredentials.UserName.Split("@")
                    sPostOffice = ss(0)
                    sMailbox = ss(1)
                Else

                    ' Without "@", the whole name goes to sPostOffice and the registry's default
                    ' account goes to sMailbox.
                    sPostOffice = ncCredentials.UserName
                    sMailbox = Administration.RegistryAccess.GetRegistryString("SOFTWARE\CylaTia\CylaTia\Providers\Authentication", "Default Account", "", "")

                End If


                ' PersistLogin takes (Username, Postoffice, Mailbox), so sMailbox fills Postoffice
                ' and sPostOffice fills Mailbox. "bob@po1" therefore yields cookie Mailbox "bob"
                ' and Postoffice "po1", which the token branch later joins as "bob@po1" to compare
                ' with the login name.
                PersistLogin(ncCredentials.UserName, sMailbox, sPostOffice)
            End If
        ElseIf (Me.ValidSecurityTokenProvided()) Then
            ' Look for a security token (Usually means the guy is returning with a current token)    
            'The token itself validates the account, so the credentials check is left out.
            PerformCredentialCheck = False
            ' The name comes from the cookie and the password is empty. The core check then
            ' requires the login found to equal the cookie's mailbox@postoffice.
            aResult = Authenticate(PersistentLoginCookie("Username"), "", PerformCredentialCheck, Key)

        End If

        Return aResult
    End Function

#End Region

#Region "Configurations"

#Region "Security"
    ''' <summary>
    ''' True only when the PersistentLogin field is "on", the value browsers send for a checked
    ''' checkbox with no value attribute.
    ''' </summary>
    Protected ReadOnly Property LoginPersistenceRequested() As Boolean
        Get
            Return (Request("PersistentLogin") = "on")
        End Get
    End Property

#End Region


#End Region

    ''' <summary>
    ''' Created with each page instance, so every request gets its own repository object.
    ''' </summary>
    Private _SecurityTokens As New WebSecurityTokenRepository
    ''' <summary>
    ''' Nothing until ValidSecurityTokenProvided first runs on this page; after that it holds the
    ''' answer.
    ''' </summary>
    Private _ValidSecurityTokenProvided As Boolean?

    ''' <summary>
    ''' The request's Host header, including a port when the client sent one.
    ''' </summary>
    Protected ReadOnly Property SiteName() As String
        Get
            Return Request.ServerVariables("HTTP_HOST")
        End Get
    End Property

    Private _Mailbox As Mailbox
    ''' <summary>
    ''' Built once per page from AuthenticatedUser. With no signed-in user, reading Postoffice on
    ''' Nothing throws, so it needs an authenticated page.
    ''' </summary>
    Protected ReadOnly Property Mailbox() As Mailbox
        Get
            If (_Mailbox Is Nothing) Then
                _Mailbox = New Mailbox
                _Mailbox.Postoffice = Me.AuthenticatedUser.Postoffice
                _Mailbox.Mailbox = Me.AuthenticatedUser.Mailbox
            End If

            Return _Mailbox
        End Get
    End Property

    Private _DefaultSender As String
    ''' <summary>
    ''' Reads the DefaultAddress option for postoffice/mailbox, then falls back to the email of the
    ''' identity with ID "[DEFAULT]". A found value is cached for the page, but an empty result is
    ''' looked up again on the next read. The setter ignores empty input, so it cannot clear the
    ''' address.
    ''' </summary>
    Protected Property DefaultSender() As String
        Get
            If (String.IsNullOrEmpty(_DefaultSender)) Then
                _DefaultSender = Administration.SystemOption.GetSystemOption(2, Me.AuthenticatedUser.Postoffice & "/" & Me.AuthenticatedUser.Mailbox, "DefaultAddress", "", "", Nothing)

                ' If no default address (from the clients login page), Use the mailbox default address...
                If (String.IsNullOrEmpty(_DefaultSender)) Then
                    Dim oID As Identity = Nothing
                    Dim oIdentities As IdentityCollection
                    Dim oIdentitiesManager As IdentitiesManager
                    oIdentitiesManager = New IdentitiesManager(Me.Mailbox.Postoffice, Me.Mailbox.Mailbox)
                    oIdentities = Nothing
                    ' Identities are only searched when deserialization returns non-zero;
                    ' otherwise oID stays Nothing and the sender stays empty.
                    If (oIdentitiesManager.DeSerializeIdentitiesData(oIdentities) <> 0) Then
                        oID = oIdentities.GetIdentityByID("[DEFAULT]")
                    End If

                    If Not oID Is Nothing Then
                        _DefaultSender = oID.GetEmail
                    End If

                End If
            End If

            Return _DefaultSender
        End Get
        Set(ByVal value As String)
            If (Not String.IsNullOrEmpty(value)) Then
                Administration.SystemOption.SetSystemOption(2, Me.AuthenticatedUser.Postoffice & "/" & Me.AuthenticatedUser.Mailbox, "DefaultAddress", value, "")
                _DefaultSender = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Not cached: each read or write opens a Mailbox for the current user, so a value set here is
    ''' seen by the next read.
    ''' </summary>
    Public Property MailboxTimeZoneName() As String
        Get
            Using oMailbox As New Mailbox
                oMailbox.Postoffice = Me.AuthenticatedUser.Postoffice
                oMailbox.Mailbox = Me.AuthenticatedUser.Mailbox

                Return oMailbox.GetTimeZone
            End Using
        End Get
        Set(ByVal value As String)
            Using oMailbox As New Mailbox
                oMailbox.Postoffice = Me.AuthenticatedUser.Postoffice
                oMailbox.Mailbox = Me.AuthenticatedUser.Mailbox
                oMailbox.SetTimeZone(value)
            End Using
        End Set
    End Property

    ''' <summary>
    ''' Stores the offset in Session("Offset") as minutes with the sign flipped, so UTC+2 is stored
    ''' as -120. A zone GetTimeZonebyID recognizes always overwrites. An unrecognized one keeps an
    ''' existing offset, or else uses the server's offset (no name) or the mailbox's GMT adjustment.
    ''' Without a signed-in user nothing happens.
    ''' </summary>
    Public Sub UpdateUserUtcOffset(Optional ByVal sTimeZoneName As String = Nothing)
        If (Not Me.AuthenticatedUser Is Nothing) Then
            Using oMailbox As New Mailbox
                oMailbox.Postoffice = Me.AuthenticatedUser.Postoffice
                oMailbox.Mailbox = Me.AuthenticatedUser.Mailbox

                Dim oTZ As InteropTimeZoneInfo
                Dim sTimeZone As String = Nothing

                If (String.IsNullOrEmpty(sTimeZoneName)) Then
                    sTimeZone = Me.MailboxTimeZoneName
                Else
                    sTimeZone = sTimeZoneName
                End If

                oTZ = Administration.GetTimeZonebyID(sTimeZone)

                If (oTZ Is Nothing) Then
                    Dim s As String

                    s = Session("Offset")

                    If String.IsNullOrEmpty(s) Then
                        If (String.IsNullOrEmpty(sTimeZone)) Then
                            ' A server at UTC-5 gives 300.
                            Session("Offset") = (-1 * System.TimeZone.CurrentTimeZone.GetUtcOffset(Date.Now).TotalMinutes)
                        Else
                            Session("Offset") = oMailbox.GetGMTAdjustment(sTimeZone)
                        End If
                    End If
                Else
                    ' Evaluated at the current instant, so daylight saving in effect now counts: a
                    ' zone at UTC+1 standard time gives -120 during its summer time.
                    Session("Offset") = -1 * oTZ.GetUtcOffset(Date.Now.ToUniversalTime, DateTimeKind.Utc).TotalMinutes
                End If
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Computed once per session and reused. With no signed-in user nothing is stored, and
    ''' CInt(Nothing) returns 0.
    ''' </summary>
    Public ReadOnly Property UserUtcOffset() As Integer
        Get
            If (Session("Offset") Is Nothing) Then
                UpdateUserUtcOffset()
            End If
            Return CInt(Session("Offset"))
        End Get
    End Property

    ''' <summary>
    ''' Returns the mailbox's zone name, else the server's standard zone name, or empty when no user
    ''' is signed in. It does not check the name against known zones.
    ''' </summary>
    Public ReadOnly Property UserTimeZoneName() As String
        Get
            Dim sTimeZone As String = String.Empty

            If (Not Me.AuthenticatedUser Is Nothing) Then
                Using oMailbox As New Mailbox
                    oMailbox.Postoffice = Me.AuthenticatedUser.Postoffice
                    oMailbox.Mailbox = Me.AuthenticatedUser.Mailbox

                    sTimeZone = oMailbox.GetTimeZone

                    If (String.IsNullOrEmpty(sTimeZone)) Then
                        sTimeZone = System.TimeZone.CurrentTimeZone.StandardName
                    End If
                End Using
            End If

            Return sTimeZone
        End Get
    End Property

    ''' <summary>
    ''' Runs on every page load. It first confirms that web.config's pages/controls section
    ''' registers a tag prefix for System.Web.UI.WebControls, and if not, writes setup instructions
    ''' and ends the response. Only after that does it load the default language and mark the
    ''' response not cacheable.
    ''' </summary>
    Private Sub Page_Load1(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Check to see if we have a pages/Controls tag registered that allows for web controls.
        ' If none, it means that we're likely missing the necessary items to run the app -- 
        ' so redirect the user to installation instructions.

        Dim pagesSection As System.Web.Configuration.PagesSection = TryCast(System.Web.Configuration.WebConfigurationManager.GetSection("system.web/pages"), System.Web.Configuration.PagesSection)

        ' Namespace/required? bool
        Dim namespaceMap As New Dictionary(Of String, Boolean)

        ' Each required namespace starts False (not yet seen), and adding an entry here makes it
        ' required too.
        namespaceMap.Add("System.Web.UI.WebControls", False)

        If (pagesSection IsNot Nothing) Then
            For Each registeredTagPrefix As System.Web.Configuration.TagPrefixInfo In pagesSection.Controls

                ' Registrations for namespaces not in the map are ignored.
                If namespaceMap.ContainsKey(registeredTagPrefix.Namespace) Then
                    namespaceMap(registeredTagPrefix.Namespace) = True
                End If
            Next
        End If


        ' Starts True and is ANDed with each entry, so one unregistered namespace makes it False.
        Dim containsRequiredMappings As Boolean = True

        For Each registrationComplete As Boolean In namespaceMap.Values
            containsRequiredMappings = containsRequiredMappings And registrationComplete
        Next

        If (Not containsRequiredMappings) Then
            Response.Write("<h1>Mobile WebMail Not Configured Correctly</h1>")

            Response.Write("<p>Mobile WebMail requires .NET 3.5. If you don't want to use MobileWebmail, you should disable it in the MMC. Otherwise, you should install .NET 3.5, and add the following to the web.config:</p>")

            Response.Write("<pre>")
            Response.Write("&lt;configuration&gt;" & vbCrLf)
            Response.Write("  &lt;system.web&gt;" & vbCrLf)
            Response.Write("    &lt;pages&gt;" & vbCrLf)
            Response.Write("      &lt;controls&gt;" & vbCrLf)
            Response.Write("        &lt;add tagPrefix=""asp"" namespace=""System.Web.UI.WebControls"" assembly=""System.Web.Extensions, Version=3.5.0.0, Culture=neutral, PublicKeyToken=31BF3856AD364E35""/&gt;" & vbCrLf)
            Response.Write("      &lt;/controls&gt;" & vbCrLf)
            Response.Write("    &lt;/pages&gt;" & vbCrLf)
            Response.Write("  &lt;/system.web&gt;" & vbCrLf)
            Response.Write("&lt;/configuration&gt;" & vbCrLf)
            Response.Write("</pre>")

            ' Response.End stops the page here, so nothing after this point runs for an
            ' unconfigured site.
            Response.End()
        End If

        ' A derived page that already set oLanguageTokens keeps it.
        If (oLanguageTokens Is Nothing) Then
            ' Try loading a default language, this works to try and
            ' load the language from session or cookie
            Load_Default_Language()
        End If

        ' Every response that reaches here is sent with no-cache.
        Response.Cache.SetCacheability(HttpCacheability.NoCache)
    End Sub

    ''' <summary>
    ''' Picks the session's "lang", falling back to "en" when it is Nothing or empty, without
    ''' writing the fallback to session. The language manager comes from application state, which
    ''' all pages share.
    ''' </summary>
    Private Sub Load_Default_Language()
        Dim MyLanguage As String

        MyLanguage = Session("lang")

        ' If the language hasn't been set, default to English
        If (IsNothing(MyLanguage)) Then
            MyLanguage = "en"
        ElseIf (MyLanguage.Length = 0) Then
            MyLanguage = "en"
        End If

        oLanguageTokens = New LanguageTokens("Webmail", MyLanguage, True)
        oLanguageTokens.LanguageManager = Application("LanguageManager")

    End Sub 'Load_Default_Language

    ''' <summary>
    ''' Unlike Load_Default_Language, this writes "en" into the session when no language is set. It
    ''' sets the current language on the token set at every call, so a language changed in session
    ''' applies even with tokens already loaded.
    ''' </summary>
    Function GetText(ByVal sToken As String, Optional ByVal UseDefault As Boolean = True) As String
        Dim sLanguage As String, sResult As String

        sResult = ""
        sLanguage = Session("lang")

        If (String.IsNullOrEmpty(sLanguage)) Then
            Session("lang") = "en"
            sLanguage = "en"
        End If

        If oLanguageTokens Is Nothing Then
            Load_Default_Language()
        End If

        oLanguageTokens.sCurrentLanguage = sLanguage

        sResult = oLanguageTokens.GetTokenValue(sToken, UseDefault)

        Return sResult
    End Function

End Class
End Namespace
