Option Explicit On
Imports System.Web
Imports CylaTia.Administration

Public Class Login
    Inherits CylaTia.Administration.Login

#Region "Standard functions for setting and getting properties"

    ''' <summary>
    '''     Validates the present Login 
    '''     using the EMS API.
    ''' </summary>
    ''' <returns>Long - Return Value, 0 indicates failure, 1 indicates success</returns>
    Public Overloads Function ValidateLogin() As Long
        Try
            Return MyBase.ValidateLogin()
        Catch ex As Exception
            ' After logging, the function falls through and returns 0, so callers see an exception
            ' as a failed validation.
            LogAction(LogEntryType.SystemLogin, "SYS-LOGIN-BAD_MEAIAU.DLL:" & ex.Message, Account, UserName, "", 0, 0)
        End Try
    End Function

    ''' <summary>
    '''     Gets the present login information 
    '''     using the information loaded.
    ''' </summary>
    ''' <returns>Long - Return Value, 0 indicates failure, 1 indicates success</returns>
    Public Overloads Function GetLogin() As Long
        Try
            Return MyBase.GetLogin()
        Catch ex As Exception
            ' As in ValidateLogin, an exception is logged and the call returns 0.
            LogAction(LogEntryType.SystemLogin, "SYS-LOGIN-BAD_MEAIAU.DLL:" & ex.Message, Account, UserName, "", 0, 0)
        End Try
    End Function

    ''' <summary>
    '''     Finds the first Login that matches
    '''     the Search criteria
    ''' </summary>
    ''' <returns>Long - Return Value, 0 indicates failure, 1 indicates success</returns>
    Public Overloads Function FindFirstLogin() As Long
        Return MyBase.FindFirstLogin()
    End Function


    ''' <summary>
    '''     Finds the next Login that matches
    '''     the Search criteria
    ''' </summary>
    ''' <returns>Long - Return Value, 0 indicates failure, 1 indicates success</returns>
    Public Overloads Function FindNextLogin() As Long
        Return MyBase.FindNextLogin()
    End Function

    ''' <summary>
    '''     Adds a login 
    '''     using the EMS API.
    ''' </summary>
    ''' <returns>Long - Return Value, 0 indicates failure, 1 indicates success</returns>
    Public Overloads Function AddLogin() As Long
        Return MyBase.AddLogin()
    End Function

    ''' <summary>
    '''     Removes the present login
    '''     using the EMS API.
    ''' </summary>
    ''' <returns>Long - Return Value, 0 indicates failure, 1 indicates success</returns>
    Public Overloads Function RemoveLogin() As Long
        Return MyBase.RemoveLogin()
    End Function

    ''' <summary>
    '''     Edits the present login
    '''     using the EMS API.
    ''' </summary>
    ''' <param name="NewUserName">The new username for this login</param>
    ''' <param name="NewStatus">The new status for this login</param>
    ''' <param name="NewPassword">The new password for this login</param>
    ''' <param name="NewAccount">The new account for this login</param>
    ''' <param name="NewDescription">The new description for this login</param>
    ''' <param name="NewLoginAttempts">The new login attempts for this login</param>
    ''' <param name="NewLastAttempt">The login's last attempt space used</param>
    ''' <param name="NewLastSuccessfulLogin">The login's last successful login space used</param>
    ''' <param name="NewRights">The new Rights for this login</param>
    ''' <returns>Long - Return Value, 0 indicates failure, 1 indicates success</returns>
    Public Overloads Function EditLogin(ByVal NewUserName As String, ByVal NewStatus As Long,
                               ByVal NewPassword As String, ByVal NewAccount As String,
                               ByVal NewDescription As String, ByVal NewLoginAttempts As Long,
                               ByVal NewLastAttempt As Long, ByVal NewLastSuccessfulLogin As Long,
                               ByVal NewRights As String) As Long
        Return MyBase.EditLogin(NewUserName, NewStatus, NewPassword, NewAccount, NewDescription, NewLoginAttempts, NewLastAttempt,
                                NewLastSuccessfulLogin, NewRights)
    End Function

#End Region

#Region "Process and set information into the session"

    ''' <summary>
    ''' Runs on every failed or incomplete sign-in. VALID False marks the session as not signed in,
    ''' and the identity keys are emptied.
    ''' </summary>
    Public Shared Sub ClearSession(ByRef hc As HttpContext)
        hc.Session("AUTH_ACCOUNT") = ""
        hc.Session("POSTOFFICE") = ""
        hc.Session("AUTH_ACCOUNT") = Nothing
        hc.Session("AUTH_RIGHTS") = Nothing
        hc.Session("POSTOFFICE") = ""
        hc.Session("VALID") = False
        hc.Session("AUTH_USERNAME") = ""
        hc.Session("AUTH_USER") = ""
    End Sub

    ''' <summary>
    ''' Checks the status of the service for the postoffice.
    ''' </summary>
    ''' <param name="sPostoffice">The post office.</param>
    ''' <param name="sService">The service ("Webmail").</param>
    Private Shared Function GetServiceStatus(ByRef sPostoffice As String, ByRef sService As String) As Boolean
        ' Any exception while creating or querying Features counts as a disabled service.
        Try
            ' An error left in Err by earlier code on this thread is not this check's.
            Err.Clear()
            Dim oFeatures As New Features

            If Err.Number <> 0 Then Return 0

            ' Only a status of exactly 1 counts as enabled.
            Return (oFeatures.GetServiceStatus(sPostoffice, sService) = 1)

        Catch ex As Exception
            Return 0
        End Try
    End Function

    ''' <summary>
    '''     Returns True when the name has no folder or drive part.
    ''' </summary>
    Private Shared Function IsPlainFileName(ByVal sName As String) As Boolean
        Try
            ' GetFileName drops everything up to the last directory or drive separator, so
            ' "x\y.map" gives "y.map" and fails the match. Only a name with no such part comes
            ' back unchanged.
            Return String.Equals(System.IO.Path.GetFileName(sName), sName, StringComparison.Ordinal)
        Catch ex As ArgumentException
            ' In .NET Framework 4.5 GetFileName throws on invalid path characters, so such names
            ' count as not plain.
            Return False
        End Try
    End Function

    ''' <summary>
    '''     Remember Login
    ''' </summary>
    Public Shared Sub RememberLogin(Response As HttpResponse, sUserName As String, sLangID As String, sSkin As String)
        Try
            ' The cookie name must match the one expired in ProcessLogin, or an unticked "remember
            ' me" would leave the old cookie in place.
            Dim myCookie As New HttpCookie("MEWebMail-Mondo")
            myCookie.Values.Add("Username", sUserName)
            If Not String.IsNullOrEmpty(sLangID) Then
                myCookie.Values.Add("Language", sLangID)
            End If
            If Not String.IsNullOrEmpty(sSkin) Then
                myCookie.Values.Add("Skin", sSkin)
            End If
            ' The cookie lasts one year from this sign-in and is renewed on each remembered login.
            myCookie.Expires = DateAdd(DateInterval.Year, 1, Now)
            Response.Cookies.Add(myCookie)
        Catch ex As Exception
            'just eat error
        End Try
    End Sub

    Public Shared Function ProcessLogin(ByRef hc As HttpContext, ByRef oWebLoginResult As WebMailLoginResult,
                                  ByVal sUsername As String, sPassword As String, sKey As String, sLangID As String, sSkin As String,
                                  bDoRedirect As Boolean, Optional bRemember As Boolean = False, Optional ByRef oCache As System.Web.Caching.Cache = Nothing) As Boolean
        ' Lower-casing keeps one token file name per language whatever case the client sends.
        If Not String.IsNullOrEmpty(sLangID) Then
            sLangID = sLangID.ToLowerInvariant()
            ' Folds language ids carrying a path part, or characters that make the path API throw,
            ' back to "en". An id of "fr" selects Webmail-Mondo.net-tokens-fr.map.
            If Not IsPlainFileName("Webmail-Mondo.net-tokens-" & sLangID & ".map") Then
                sLangID = "en"
            End If
        Else
            sLangID = "en"
        End If
        Dim sTokenMapFile As String =
            RegistryAccess.GetRegistryString("SOFTWARE\CylaTia\CylaTia", "Application Directory", "", "") &
            "\Webmail-Mondo.net-tokens-" & sLangID & ".map"
        Dim oLanguageTokens As LanguageTokens = Nothing

        If (bRemember) Then
            ' Remembers the last login information for the next time the customer visits the portal 
            RememberLogin(hc.Response, sUserName, sLangID, sSkin)
        Else
            ' Expires the login cookie 
            Try
                ' Reading a missing name from Response.Cookies creates that cookie. Giving it a
                ' past-or-now expiry tells the browser to drop any stored copy.
                hc.Response.Cookies.Item("MEWebMail-Mondo").Expires = Now()
            Catch ex As Exception
                'just eat error
            End Try
        End If

        'Validate the login as a session login
        Dim sAccount As String = ""

        ' Blank input is rejected before any lookup or audit entry is made.
        If (String.IsNullOrEmpty(sPassword) Or String.IsNullOrEmpty(sUsername)) Then
            oWebLoginResult.bReportLoginFailure = True
            oWebLoginResult.sFailureDescription = "Authentication Failed - Username and Password cannot be blank"
            oWebLoginResult.SystemDescription = oWebLoginResult.sFailureDescription
            ClearSession(hc)
            If oLanguageTokens Is Nothing Then
                oLanguageTokens = New LanguageTokens(sTokenMapFile, False)
            End If
            oWebLoginResult.sFailureDescription = oLanguageTokens.GetTokenValue("[ME_TXT-UnknownorDisabledUser!]", True)
            Return False 'failure
        End If

        'Lets add the @ sign for the post office to the user's username IF they have not added it themselves
        If (Not sUsername.Contains("@")) Then
            Dim sPostoffice As String = Features.GetSitePostoffice(hc.Request.ServerVariables("HTTP_HOST"))

            If Not String.IsNullOrEmpty(sPostoffice) Then
                sUsername = sUsername & "@" & sPostoffice
            End If
        End If

        Dim MELogin As New Login
        MELogin.UserName = sUsername
        MELogin.Password = sPassword
        MELogin.Description = ""
        MELogin.Account = ""
        ' Account and Rights start empty and are read back after ValidateLogin. Account is used as
        ' the post office and Rights is stored in the session.
        MELogin.Rights = ""
        MELogin.Status = 1

        oWebLoginResult.AuthenticationResult = MELogin.ValidateLogin()
        Dim sMailboxID As String = ""

        ' The country lookup and the access log use the connection's address, as the two-factor
        ' check and the HTTP audit line do: a forwarded header is whatever the client sends.
        Dim sClientIP As String = hc.Request.ServerVariables("REMOTE_ADDR")

        ' Success needs a result of 1 and a Password property that still equals the typed password
        ' after validation.
        If ((oWebLoginResult.AuthenticationResult = 1) And (sPassword = MELogin.Password)) Then
            sMailboxID = GetMailboxID(MELogin.UserName)

            ' Load the mailbox again to check if the mailbox is actually active ...
            Using oMailbox As New Mailbox()

                oMailbox.Host = ""
                oMailbox.SetHost()
                oMailbox.Status = 1
                oMailbox.Postoffice = MELogin.Account
                oMailbox.Mailbox = sMailboxID
                oMailbox.Size = -4
                oMailbox.Limit = -1
                ' A correct password still fails when the mailbox cannot be loaded or its status
                ' is anything but 1.
                If (oMailbox.GetMailbox() = 0) OrElse (Not oMailbox.Status = 1) Then
                    oWebLoginResult.AuthenticationResult = 0
                    oWebLoginResult.bReportLoginFailure = True
                    oWebLoginResult.SystemDescription = "Mailbox Disabled: [" & sMailboxID & "]"
                End If

            End Using

            ' Check if this login attempt is from a geo-restricted location when the option is enabled ...
            If oWebLoginResult.AuthenticationResult = 1 Then

                ' Record the login in our access logs and also get the Country Code
                If Not String.IsNullOrEmpty(sClientIP) Then
                    ' With no client IP, the session keeps any Country_Code it already held.
                    hc.Session("Country_Code") = SystemOption.GetCountryCodeByIPAddress(sClientIP)
                End If

                ' The entry is written before the region check, so denied attempts are also
                ' logged.
                modAudit.RecordEntry(MELogin.Account, sMailboxID, hc.Session("Country_Code"), sClientIP, "Login-WebMail") ' And also Log the login in the access logs

                ' An empty country code skips the region restriction and goes straight to the
                ' two-factor step.
                If (Not String.IsNullOrEmpty(hc.Session("Country_Code"))) AndAlso
                       SystemOption.CountryIsPermitted(hc.Session("Country_Code"), MELogin.Account, sMailboxID, "Login") = 0 Then
                    Dim sErrDesc As String

                    sErrDesc = "WEBMAIL LOGIN-Access from this region is denied. " _
                        & "ClientIP=" & sClientIP _
                        & ", Country=" & hc.Session("Country_Code")

                    modAudit.AuditEntry(27, MELogin.Account, sMailboxID, sErrDesc, 5, 2)

                    oWebLoginResult.AuthenticationResult = 0
                    oWebLoginResult.bReportLoginFailure = True
                    oWebLoginResult.sFailureDescription = "Access from this region is denied"
                Else
                    Dim oLoginResult As New LoginResult()
                    RequireTwoFactorKey(sMailboxID, MELogin.Account, sKey, hc.Session("Country_Code"), hc.Request.ServerVariables("REMOTE_ADDR"), oLoginResult, Nothing)
                    oWebLoginResult.bPromptForKey = oLoginResult.bPromptForKey
                    If (Not oLoginResult.FailureCode = LoginResultCodes.ME_LOGIN_OK) Then
                        If oLanguageTokens Is Nothing Then
                            oLanguageTokens = New LanguageTokens(sTokenMapFile, False)
                        End If
                        ' The token name is built from the failure code's name. If the language
                        ' file has no such token, the code name itself is shown.
                        oWebLoginResult.sFailureDescription = oLanguageTokens.GetTokenValue("[ME_TXT-" & oLoginResult.FailureCode.ToString & "]", True)
                        If String.IsNullOrEmpty(oWebLoginResult.sFailureDescription) Then
                            'could not load session login failure description from language file, general unsupported customer name+password combination condition
                            oWebLoginResult.sFailureDescription = oLoginResult.FailureCode.ToString
                        End If
                    End If
                    oWebLoginResult.SystemDescription = oLoginResult.SystemDescription
                    oWebLoginResult.KeyProvider = oLoginResult.KeyProvider
                    oWebLoginResult.bKeyRequiresReset = oLoginResult.bKeyRequiresReset
                    oWebLoginResult.TOTPCode = oLoginResult.TOTPCode
                    oWebLoginResult.QRCodeURL = oLoginResult.QRCodeURL
                    ' When a key is still needed, no session is set up this request. The session
                    ' is cleared and a fresh login key is generated for the prompt.
                    If (oWebLoginResult.bPromptForKey) Then
                        ClearSession(hc)
                        GenerateLoginKey(sMailboxID, MELogin.Account, True)
                    End If
                End If
            End If

                ' Session setup runs only when no key prompt is pending.
                If Not (oWebLoginResult.bPromptForKey) Then
                    If ((oWebLoginResult.AuthenticationResult = 1) And (sPassword.Length > 0 And sUsername.Length > 0)) Then
                        ' The id returned here is later the cache key for the session details.
                        Dim sSession As String = Administration.Web.IISManagement.RegenerateID(hc)
                        hc.Session("AUTH_USERNAME") = sMailboxID
                        hc.Session("AUTH_USER") = MELogin.UserName
                        hc.Session("AUTH_PASSWORD") = MELogin.Password
                        hc.Session("AUTH_RIGHTS") = MELogin.Rights
                        sAccount = MELogin.Account


                        Dim sDescription As String = "WEBMAIL LOGIN-Authenticated via HTTP. " & "ClientIP=" & hc.Request.ServerVariables("REMOTE_ADDR")
                        modAudit.AuditEntry(27, sAccount, sMailboxID, sDescription, 3, 2)

                        If ((oWebLoginResult.AuthenticationResult = 1) And (sPassword.Length > 0 And sUsername.Length > 0)) Then
                            hc.Session("AUTH_ACCOUNT") = sAccount
                            hc.Session("POSTOFFICE") = sAccount
                            hc.Session("VALID") = True
                            hc.Session("ShownFileStorageInfoPage") = False
                            ' The service check runs after the session values are written. On
                            ' failure they are cleared again and the function returns False.
                            If Not GetServiceStatus(hc.Session("POSTOFFICE"), hc.Session("AUTH_USERNAME")) Then
                                'Service not enabled
                                oWebLoginResult.AuthenticationResult = 0
                                oWebLoginResult.bReportLoginFailure = True
                                oWebLoginResult.sFailureDescription = "Service is not enabled for this user"
                                ClearSession(hc)
                                Return (False)
                            End If


                            'Lets write to the syslog that the login was successful
                            LogAction(LogEntryType.SystemLogin, "SYS-LOGIN", hc.Session("POSTOFFICE"),
                                      hc.Session("AUTH_USERNAME"), hc.Request.ServerVariables("REMOTE_ADDR"), 0, 0)

                            Dim oMF As New MailFolders()
                            oMF.InitialiseFolders(hc.Session("POSTOFFICE"), hc.Session("AUTH_USERNAME"),
                                                  hc.Session("AUTH_PASSWORD"))

                            hc.Session("POSTOFFICE_ROOT_PATH") = oMF.PostofficeRootPath
                            oMF = Nothing

                            If String.IsNullOrEmpty(sSkin) Then
                                sSkin = "Mondo"
                            End If

                            Dim sVirtualPath As String = WebPath.GetVirtualDirectoryName(hc.Request, "Mondo", hc.Application("MEWebPath"))

                            ' With a virtual path "/webmail" and skin "Mondo" this gives
                            ' "/webmail/Mondo/skins/Mondo/".
                            hc.Session("skin") = sVirtualPath & "/Mondo/skins/" & sSkin & "/"
                            hc.Session("SkinName") = sSkin

                            'Capturing the time off set here so it is set globally to ( hopefully ) fix sign in from the login screen
                            Dim sOffset As String = SessionValidation.ParseArgument(hc.Request, "offset", SessionValidation.ArgumentShape.Numeric, "", True)
                            ' A numeric "offset" argument wins. Otherwise the posted form field is
                            ' used, defaulting to 0.
                            If Not String.IsNullOrEmpty(sOffset) Then
                                hc.Session("offset") = sOffset
                            Else
                                hc.Session("offset") = SessionValidation.ParseArgument(hc.Request.Form("offset"), SessionValidation.ArgumentShape.Alpha0To9, 0, True)
                            End If

                            hc.Session("lang") = sLangID

                            ' Two independent GUIDs. MobilePage.WriteFormValidationField echoes
                            ' both into forms, so posted values can be compared with these.
                            hc.Session("ME_VALIDATIONTOKEN") = Guid.NewGuid.ToString()
                            hc.Session("ME_SID") = Guid.NewGuid.ToString()

                            WebRequest.SetSessionKey(hc.Request, hc.Response, hc.Session("ME_SID"))

                            ' Get the section specified by the context, and read the Timeout attribute 
                            Dim section As Object = System.Web.Configuration.WebConfigurationManager.GetSection("system.web/sessionState")

                            Dim oSessionDetails As WebRequest.SessionDetails
                            oSessionDetails.Postoffice = sAccount
                            oSessionDetails.Username = hc.Session("AUTH_USERNAME")
                            oSessionDetails.GMT_Offset = hc.Session("offset")
                            oSessionDetails.PostofficeRootPath = hc.Session("POSTOFFICE_ROOT_PATH")
                            oSessionDetails.Language = sLangID
                            oSessionDetails.SkinName = sSkin
                            ' The session timeout in minutes, e.g. 20, is the cache lifetime set
                            ' below.
                            oSessionDetails.TimeOut = section.Timeout.TotalMinutes
                            oSessionDetails.MsgSearchCriteria = ""
                            oSessionDetails.MsgSearchField = ""
                            oSessionDetails.SortOrder = ""
                            oSessionDetails.ValidationToken = hc.Session("ME_VALIDATIONTOKEN")

                            ' Without a cache the details are not stored and bReportLoginFailure
                            ' keeps its earlier value.
                            If oCache IsNot Nothing Then
                                ' The expiry is absolute (no sliding), so the entry lapses that
                                ' many minutes after sign-in whatever the activity.
                                oCache.Insert(sSession, oSessionDetails, Nothing, DateTime.Now.AddMinutes(oSessionDetails.TimeOut),
                                              System.Web.Caching.Cache.NoSlidingExpiration, System.Web.Caching.CacheItemPriority.Normal, Nothing)
                                oWebLoginResult.bReportLoginFailure = False
                            End If
                            Return True

                        Else
                            oWebLoginResult.bReportLoginFailure = True
                            If oLanguageTokens Is Nothing Then
                                oLanguageTokens = New LanguageTokens(sTokenMapFile, False)
                            End If
                            oWebLoginResult.SystemDescription = "Invalid Username or Password (2)"
                            oWebLoginResult.sFailureDescription = oLanguageTokens.GetTokenValue("[ME_TXT-UnknownorDisabledUser!]", True)
                            ClearSession(hc)
                        End If
                    Else
                        ' Reached after a region denial or other failure that set
                        ' AuthenticationResult to 0 without a key prompt. An earlier
                        ' SystemDescription is kept.
                        oWebLoginResult.bReportLoginFailure = True
                        If String.IsNullOrEmpty(oWebLoginResult.SystemDescription) Then
                            oWebLoginResult.SystemDescription &= "Invalid Username or Password:" & sUsername
                        End If
                        If oLanguageTokens Is Nothing Then
                            oLanguageTokens = New LanguageTokens(sTokenMapFile, False)
                        End If
                        oWebLoginResult.sFailureDescription = oLanguageTokens.GetTokenValue("[ME_TXT-UnknownorDisabledUser!]", True)
                    End If
                Else
                    ' Failure is reported so the caller can show the key prompt, using the key
                    ' fields copied above.
                    oWebLoginResult.bReportLoginFailure = True
                    If (String.IsNullOrEmpty(oWebLoginResult.SystemDescription)) Then
                        oWebLoginResult.SystemDescription = "Prompt For Key"
                    End If
                    ClearSession(hc)
                End If
        Else
            ' Wrong credentials, or a password changed during validation. Any description already
            ' set is kept for the log.
            oWebLoginResult.bReportLoginFailure = True
            If String.IsNullOrEmpty(oWebLoginResult.SystemDescription) Then
                oWebLoginResult.SystemDescription = "Authentication Failed - Invalid Username or Password"
            End If
            ClearSession(hc)
            If oLanguageTokens Is Nothing Then
                oLanguageTokens = New LanguageTokens(sTokenMapFile, False)
            End If
            oWebLoginResult.sFailureDescription = oLanguageTokens.GetTokenValue("[ME_TXT-UnknownorDisabledUser!]", True)
            Exit Function
        End If

    End Function
#End Region

End Class
