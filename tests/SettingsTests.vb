Imports System.Web
Imports System.Web.SessionState
Imports Microsoft.Win32
Imports CylaTia.Administration

' Site, feature and mailbox settings, the webmail's registry reads and request logging, on a
' fresh copy of the sample installation.
Public Class SettingsTests
    ''' <summary>
    ''' Registry key under HKLM that several tests overwrite and then restore in Finally blocks; the
    ''' values written back there (Max Contacts 50, SmallButtons 2) are the sample installation's
    ''' own, so later tests start from the same state.
    ''' </summary>
    Private Const WebMailOptions As String = "SOFTWARE\CylaTia\CylaTia\Services\WebMail\Options"

    ''' <summary>
    ''' CreateSubKey opens the key or creates it if absent, so this works even when the sample
    ''' registry lacks the key. The Using closes the handle right after the single write, so no key
    ''' stays open between tests.
    ''' </summary>
    Private Shared Sub SetRegistry(ByVal sKey As String, ByVal sName As String, ByVal oValue As Object)
        Using oKey As RegistryKey = Registry.LocalMachine.CreateSubKey(sKey)
            oKey.SetValue(sName, oValue)
        End Using
    End Sub

    ''' <summary>
    ''' Builds an HttpContext with an in-process session (id s1, 20-minute timeout, cookie mode) for
    ''' the code that reads Session. The request host matches the sample site. Without
    ''' AddHttpSessionStateToContext, oContext.Session would be Nothing and the two writes below
    ''' would fail.
    ''' </summary>
    Private Shared Function NewSession(ByVal sUserAgent As String, ByVal sAccount As String) As HttpContext
        Dim oContext As New HttpContext(New HttpRequest("", "http://mail.example.com/", ""), New HttpResponse(TextWriter.Null))
        SessionStateUtility.AddHttpSessionStateToContext(oContext, New HttpSessionStateContainer("s1", New SessionStateItemCollection(), New HttpStaticObjectsCollection(), 20, True, HttpCookieMode.UseCookies, SessionStateMode.InProc, False))
        ' The request built above carries no User-Agent header of its own, so the agent reaches
        ' the code under test only through this session entry.
        CylaTia.Web.Utilities.SetUserAgent(oContext.Session, sUserAgent)
        ' In these tests AUTH_ACCOUNT holds a postoffice name such as ExamplePO or ClosedPO, or
        ' Nothing, not a mailbox.
        oContext.Session("AUTH_ACCOUNT") = sAccount
        Return oContext
    End Function

    <Fact>
    Public Sub SiteAndFeatureSettingsComeFromTablesAndRegistry()
        ' Fresh returns the configuration path. Its parent folder holds the "app" folder that
        ' GetDLLDirectory is expected to return below.
        Dim sConfig As String = SampleInstallation.Fresh()
        Dim oFeatures As New CylaTia.Features
        ' The port suffix ":8080" must not stop the lookup; the bare host gives the same
        ' postoffice.
        Assert.Equal("ExamplePO", CylaTia.Features.GetSitePostoffice("mail.example.com:8080"))
        Assert.Equal("Mondo", oFeatures.GetSiteBaseName("mail.example.com"))
        Assert.Equal("blue", oFeatures.GetSiteSkinName("mail.example.com", "Mondo"))
        ' Skins are keyed by host and base name together, so the same host with an unknown base
        ' gives an empty string.
        Assert.Equal("", oFeatures.GetSiteSkinName("mail.example.com", "Other"))
        ' Empty postoffice and mailbox arguments ask for the system-wide setting, which the sample
        ' enables for Calendar and not for Chat.
        Assert.True(CylaTia.Features.Enabled("Calendar", "", ""))
        Assert.False(CylaTia.Features.Enabled("Chat", "", ""))
        Assert.True(CylaTia.Features.GetAccountFeatureStatus("ExamplePO", "Calendar"))
        ' GetLangFullName looks up a code in the table that GetAvailableLangData returns and gives
        ' its display name.
        Assert.Equal("French", CylaTia.Features.GetLangFullName(CylaTia.Features.GetAvailableLangData(), "fr"))
        Assert.Equal(Path.Combine(Path.GetDirectoryName(sConfig), "app"), CylaTia.WebMail.Configuration.GetDLLDirectory())
    End Sub

    <Fact>
    Public Sub LanguagesOfABaseAreThoseWithItsTokenMap()
        Dim sApp As String = Path.Combine(Path.GetDirectoryName(SampleInstallation.Fresh()), "app")
        ' Language keys come from token map files named Webmail-<base>.net-tokens-<code>.map in
        ' the app folder. The sample has only the "en" map for this base.
        Assert.Equal({"en"}, CylaTia.Features.GetAvailableLangData(sApp, "Mondo").Keys.Cast(Of String)())
        ' An empty file is enough, so only the file's presence counts. The new code then follows
        ' "en" in the keys.
        File.WriteAllText(Path.Combine(sApp, "Webmail-Mondo.net-tokens-fr.map"), "")
        Assert.Equal({"en", "fr"}, CylaTia.Features.GetAvailableLangData(sApp, "Mondo").Keys.Cast(Of String)())
    End Sub

    <Fact>
    Public Sub HasAccessToServiceDefersToTheMailboxOnTwo()
        SampleInstallation.Fresh()
        ' Chat is "2" for the postoffice and "1" for jo.
        Assert.True(CylaTia.Features.HasAccessToService("ExamplePO", "jo", "Chat", False))
        Assert.True(CylaTia.Features.HasAccessToService("ExamplePO", "sam", "Chat", True))
        Assert.False(CylaTia.Features.HasAccessToService("ExamplePO", "sam", "Chat", False))
        ' Level 2 with "postoffice/mailbox" sets a mailbox option; level 1 with the postoffice
        ' name sets a postoffice option, as used throughout these tests.
        SystemOption.SetSystemOption(2, "ExamplePO/jo", "Chat", "0", "")
        ' A mailbox "0" under a postoffice "2" denies access even when the default argument is
        ' True.
        Assert.False(CylaTia.Features.HasAccessToService("ExamplePO", "jo", "Chat", True))
        ' Without "2" the postoffice decides alone; no option gives the default.
        SystemOption.SetSystemOption(1, "ExamplePO", "Chat", "1", "")
        Assert.True(CylaTia.Features.HasAccessToService("ExamplePO", "jo", "Chat", False))
        ' Fax has no option at either level, so the default argument (False) is returned.
        Assert.False(CylaTia.Features.HasAccessToService("ExamplePO", "jo", "Fax", False))
    End Sub

    <Fact>
    Public Sub GetServiceStatusChecksPostofficeThenMailbox()
        SampleInstallation.Fresh()
        Dim oFeatures As New CylaTia.Features
        ' GetServiceStatus returns 1 or 0. A closed postoffice and an unknown one both give 0.
        Assert.Equal(1, oFeatures.GetServiceStatus("ExamplePO", "jo"))
        Assert.Equal(0, oFeatures.GetServiceStatus("ClosedPO", "jo"))
        Assert.Equal(0, oFeatures.GetServiceStatus("NoSuchPO", "jo"))
        ' A mailbox without the option may use it; a mailbox "0" may not.
        Assert.Equal(1, oFeatures.GetServiceStatus("ExamplePO", "sam"))
        SystemOption.SetSystemOption(2, "ExamplePO/jo", "WebMail", "0", "")
        Assert.Equal(0, oFeatures.GetServiceStatus("ExamplePO", "jo"))
        SystemOption.SetSystemOption(1, "ExamplePO", "WebMail", "0", "")
        Assert.Equal(0, oFeatures.GetServiceStatus("ExamplePO", "sam"))
    End Sub

    <Fact>
    Public Sub GetSiteLanguageFallsBackToDefaultLineThenEN()
        Dim sConfig As String = SampleInstallation.Fresh()
        Dim oFeatures As New CylaTia.Features
        ' Matching ignores case and the port, so the upper-case host with ":443" finds the table's
        ' FR line.
        Assert.Equal("FR", oFeatures.GetSiteLanguage("MAIL.example.com:443"))
        ' A host that only begins with a listed name does not match it, so the table's default
        ' line gives DE.
        Assert.Equal("DE", oFeatures.GetSiteLanguage("mail.example.com.au"))
        ' WriteAllText replaces the whole table with one line and drops the default line. An
        ' unknown host then gets EN, and an empty host gets an empty string.
        File.WriteAllText(Path.Combine(sConfig, "SITE-LANGUAGE.TAB"), "mail.example.com" & vbTab & "FR" & vbLf)
        Assert.Equal("EN", oFeatures.GetSiteLanguage("other.example.com"))
        Assert.Equal("", oFeatures.GetSiteLanguage(""))
    End Sub

    <Fact>
    Public Sub MailboxOptionsReadOptionsTable()
        SampleInstallation.Fresh()
        ' One mailbox has size 14 in the options table. The other has no entry and gets 12.
        Assert.Equal(14, CylaTia.Options.GetEditorFontSize("ExamplePO", "jo"))
        Assert.Equal("Verdana", CylaTia.Options.GetEditorFont("ExamplePO", "jo"))
        Assert.Equal(12, CylaTia.Options.GetEditorFontSize("ExamplePO", "sam"))
        Assert.True(CylaTia.Options.CanSend("ExamplePO", "jo"))
        Assert.True(CylaTia.Options.UseDeletedItemsFolder("ExamplePO", "jo"))
        Assert.True(CylaTia.Options.UserCanConfigureGreyListing("ExamplePO", "jo"))
    End Sub

    <Fact>
    Public Sub GetReplyAddressUsesOptionThenAddressMapThenBadMailSender()
        SampleInstallation.Fresh()
        Assert.Equal("jo@example.com", CylaTia.Options.GetReplyAddress("ExamplePO", "jo"))
        Assert.Equal("postmaster@example.com", CylaTia.Options.GetReplyAddress("ExamplePO", "sam"))
        SystemOption.SetSystemOption(2, "ExamplePO/jo", "ReplyAddress", "replies@example.com", "")
        Assert.Equal("replies@example.com", CylaTia.Options.GetReplyAddress("ExamplePO", "jo"))
    End Sub

    <Fact>
    Public Sub WebMailRegistryReads()
        SampleInstallation.Fresh()
        Assert.Equal(50, CylaTia.WebMail.Configuration.GetMaxContacts())
        Assert.True(CylaTia.WebMail.Configuration.IsRTL("AR"))
        ' Or evaluates both calls, unlike OrElse, so neither check is skipped.
        Assert.False(CylaTia.WebMail.Configuration.IsRTL("fr") Or CylaTia.WebMail.Configuration.IsRTL(""))
        ' A unique temp folder holds a single language file, so the lookup sees nothing else.
        Dim sLangs As String = Path.Combine(Path.GetTempPath(), "langs-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(sLangs)
        File.WriteAllText(Path.Combine(sLangs, "fr_FR.js"), "")
        ' The two-letter code is matched to the stem of a .js file in the folder ("fr" finds
        ' fr_FR.js). A code with no file gives an empty string.
        Assert.Equal("fr_FR", CylaTia.WebMail.Configuration.Editor_TinyMCE_GetLangageCode("fr", sLangs))
        Assert.Equal("", CylaTia.WebMail.Configuration.Editor_TinyMCE_GetLangageCode("de", sLangs))
    End Sub

    <Fact>
    Public Sub MaxContactsOfTenOrLessGivesThousand()
        SampleInstallation.Fresh()
        Assert.Equal(1000, CylaTia.WebMail.Configuration.GetMaxImportContacts())
        Try
            ' A stored maximum of 10 or less is replaced by 1000, while 11 is returned as stored.
            ' Finally puts back the sample's 50.
            SetRegistry(WebMailOptions, "Max Contacts", 10)
            Assert.Equal(1000, CylaTia.WebMail.Configuration.GetMaxContacts())
            SetRegistry(WebMailOptions, "Max Contacts", 11)
            Assert.Equal(11, CylaTia.WebMail.Configuration.GetMaxContacts())
        Finally
            SetRegistry(WebMailOptions, "Max Contacts", 50)
        End Try
    End Sub

    <Fact>
    Public Sub BannerReadsCampaignFile()
        SampleInstallation.Fresh()
        Dim oBanner As New CylaTia.Banner With {.Postoffice = "ExamplePO", .Mailbox = "jo"}
        ' With no campaign option, the default campaign file supplies the welcome banner.
        Assert.Contains("<BANNER NAME=""welcome""", oBanner.FetchDefaultCampaignAsXMLString())
        SystemOption.SetSystemOption(1, "ExamplePO", "BannerCampaign", "spring", "")
        ' The postoffice now names a campaign with no banners, so the result is an empty BANNERS
        ' element.
        Assert.Equal("<BANNERS></BANNERS>", oBanner.FetchDefaultCampaignAsXMLString())
    End Sub

    <Fact>
    Public Sub WebUtilitiesReadRegistryAndMailbox()
        SampleInstallation.Fresh()
        Assert.Equal("<script src=""Scripts/jquery-migrate-3.4.1.min.js""></script>", CylaTia.Web.Utilities.MobileSiteQueryMigrateInclude())
        Assert.Equal("1.4.5", CylaTia.Web.Utilities.JQueryMobileVersion())
        ' EncodeJsString escapes a double quote with a backslash.
        Assert.Equal("a\""b", CylaTia.Web.Utilities.EncodeJsString("a""b"))
        Assert.NotNull(CylaTia.Web.Utilities.GetUserTimeZone("jo", "ExamplePO"))
        ' One mailbox has a time zone stored and the other has none, which gives Nothing.
        Assert.Null(CylaTia.Web.Utilities.GetUserTimeZone("sam", "ExamplePO"))
        Dim oContext As HttpContext = NewSession("Mozilla/5.0 (iPhone)", "ExamplePO")
        Assert.True(CylaTia.Web.Utilities.IsTouchClient(oContext))
    End Sub

    <Fact>
    Public Sub UseSummaryToolBarFollowsSmallButtons()
        SampleInstallation.Fresh()
        Dim sDesktop As String = "Mozilla/5.0 (X11; Linux x86_64)"
        ' Each call builds a new session, so no assertion depends on state left by another.
        Dim Summary = Function(sAgent As String, sAccount As String)
                          Dim oContext As HttpContext = NewSession(sAgent, sAccount)
                          Return CylaTia.Web.Utilities.UseSummaryToolBar(oContext.Request, oContext.Session)
                      End Function
        Try
            ' SmallButtons 2: the account's option, "1" when it has none.
            Assert.True(Summary("Android", "ExamplePO"))
            Assert.False(Summary(sDesktop, "ExamplePO"))
            Assert.True(Summary(sDesktop, "ClosedPO") And Summary(sDesktop, Nothing))
            SetRegistry(WebMailOptions, "SmallButtons", 0)
            Assert.False(Summary(sDesktop, "ClosedPO"))
            SetRegistry(WebMailOptions, "SmallButtons", 1)
            Assert.True(Summary(sDesktop, "ExamplePO"))
            ' Versions up to 9 use mode 3: touch clients only.
            SetRegistry("SOFTWARE\CylaTia\CylaTia", "Version", "9.4")
            Assert.False(Summary(sDesktop, "ClosedPO"))
        Finally
            ' Restores the sample's mode 2 and product version so later tests read the original
            ' values.
            SetRegistry(WebMailOptions, "SmallButtons", 2)
            SetRegistry("SOFTWARE\CylaTia\CylaTia", "Version", "10.2.1")
        End Try
    End Sub

    <Fact>
    Public Sub LogTransactionWritesUnderLogFolderOnly()
        Dim sRoot As String = Path.GetDirectoryName(SampleInstallation.Fresh())
        Dim sLogs As String = Path.Combine(sRoot, "logs")
        ' Turns request logging on and points the debug log folder at a folder inside the fresh
        ' installation.
        SetRegistry("SOFTWARE\CylaTia\CylaTia\Services\Webmail", "Request Logging", 1)
        SetRegistry("SOFTWARE\CylaTia\CylaTia", "Debug Log File Directory", sLogs)
        ' Clears the two static fields that hold the logging flag and folder, so the registry
        ' values just written are used instead of any left from an earlier test.
        CylaTia.Options._RequestLogging = -1 : CylaTia.Options._DebugLogDirectory = ""
        Try
            Dim oUser As New CylaTia.Clients.Web.User("inbox", "ExamplePO") With {.UserName = "jo"}
            oUser.SetCredentials("jo", "secret")
            ' SetCredentials then GetPassword gives back the password unchanged.
            Assert.Equal("secret", oUser.GetPassword())
            CylaTia.Clients.Web.User.LogTransaction("<a/>", oUser, "42")
            CylaTia.Clients.Web.User.LogTransaction("<b/>", oUser, "42")
            ' Both calls with the same transaction id append to one file,
            ' <logs>\WebMail\<user>@<postoffice>\<id>-<folder>-Request.xml, with no separator
            ' between entries.
            Assert.Equal("<a/><b/>", File.ReadAllText(Path.Combine(sLogs, "WebMail", "jo@ExamplePO", "42-inbox-Request.xml")))
            ' Joined as the log path, logs\WebMail\..\..\evil@ExamplePO would resolve to the
            ' installation root itself. The assertion requires that no folder appears there.
            oUser.UserName = "..\..\evil"
            CylaTia.Clients.Web.User.LogTransaction("<c/>", oUser, "43")
            Assert.False(Directory.Exists(Path.Combine(sRoot, "evil@ExamplePO")))
        Finally
            ' Turns logging off and clears the static fields again, whatever the outcome of the
            ' test.
            SetRegistry("SOFTWARE\CylaTia\CylaTia\Services\Webmail", "Request Logging", 0)
            CylaTia.Options._RequestLogging = -1 : CylaTia.Options._DebugLogDirectory = ""
        End Try
    End Sub
End Class
