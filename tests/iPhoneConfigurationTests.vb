Imports System.Web
Imports System.Web.Hosting
Imports System.Xml
Imports Microsoft.Win32

''' <summary>
''' Builds device configuration payloads and the web form from the sample's autodiscover tables and
''' registry switches, and checks what is included, dropped or refused.
''' </summary>
Public Class iPhoneConfigurationTests
    ''' <summary>
    ''' Set by tests that edit the configuration folder; WithoutCardDAV needs it set first.
    ''' </summary>
    Private sConfig As String

    Private Shared Function Picked(ParamArray sProtocols As String()) As Dictionary(Of String, Boolean)
        Return sProtocols.ToDictionary(Function(s) s, Function(s) False)
    End Function

    ' The element after <key>sKey</key>: its text, or its name for <true/> and <false/>.
    Private Shared Function PlistValue(ByVal oDoc As XmlDocument, ByVal sKey As String) As String
        ' The first element after the matching key. The key is placed inside a quoted XPath
        ' literal, so keys passed in must not contain an apostrophe.
        Dim oNode As XmlNode = oDoc.SelectSingleNode("//key[.='" & sKey & "']/following-sibling::*[1]")
        If oNode Is Nothing Then Return Nothing
        ' <true/> and <false/> have no children, so their element name stands in for the value.
        Return If(oNode.HasChildNodes, oNode.InnerText, oNode.Name)
    End Function

    Private Shared Function Parse(ByVal sPayload As String) As XmlDocument
        ' With no resolver, any external DTD the payload refers to is not fetched while parsing.
        Dim oDoc As New XmlDocument With {.XmlResolver = Nothing}
        oDoc.LoadXml(sPayload)
        Return oDoc
    End Function

    ' Sets a registry value for the test's duration (the registry is kept for the whole run).
    Private Shared Sub WithValue(ByVal sKey As String, ByVal sName As String, ByVal lValue As Integer, ByVal oBody As Action)
        Using oKey As RegistryKey = Registry.LocalMachine.CreateSubKey(sKey)
            ' The previous value is read first so that Finally can put it back after the body
            ' runs, even if an assertion in it fails.
            Dim oOld As Object = oKey.GetValue(sName)
            oKey.SetValue(sName, lValue)
            Try
                oBody()
            Finally
                oKey.SetValue(sName, oOld)
            End Try
        End Using
    End Sub

    Private Sub WithoutCardDAV()
        Dim sFile As String = Path.Combine(sConfig, "Autodiscover", "example.com.TAB")
        ' Drops every line of the domain's autodiscover table that starts with CardDAV and leaves
        ' the rest in order.
        File.WriteAllLines(sFile, File.ReadAllLines(sFile).Where(Function(s) Not s.StartsWith("CardDAV")))
    End Sub

    <Fact>
    Public Sub ConfigurationHoldsAllPickedServices()
        SampleInstallation.Fresh()
        Dim oPicked = Picked("ActiveSync", "IMAP", "CalDAV", "CardDAV")
        ' The host, port and SSL flag passed in differ from the values expected below, which come
        ' from the domain's stored settings. The password holds "&" and "<" to check that it is
        ' escaped in the XML and parsed back unchanged.
        Dim sPayload As String = iPhoneConfiguration.GetConfiguration("jo@example.com", "s3&cr<t", oPicked, "localhost", 80, False)
        Dim oDoc As XmlDocument = Parse(sPayload)
        Assert.Equal(4, oDoc.SelectNodes("/plist/dict/array/dict").Count)
        Assert.True(oPicked.Values.All(Function(b) b))
        ' No "{...}" placeholders and no "protocol=" lines from the template may remain in the
        ' payload.
        Assert.DoesNotContain("{", sPayload)
        Assert.DoesNotContain("protocol=", sPayload)
        Assert.Equal("mail.example.com", PlistValue(oDoc, "Host"))
        Assert.Equal("443", PlistValue(oDoc, "Port"))
        Assert.Equal("true", PlistValue(oDoc, "SSL"))
        Assert.Equal("993", PlistValue(oDoc, "IncomingMailServerPortNumber"))
        Assert.Equal("587", PlistValue(oDoc, "OutgoingMailServerPortNumber"))
        Assert.Equal("false", PlistValue(oDoc, "OutgoingMailServerUseSSL"))
        Assert.Equal("8443", PlistValue(oDoc, "CardDAVPort"))
        Assert.Equal("jo@example.com", PlistValue(oDoc, "EmailAddress"))
        Assert.Equal("jo", PlistValue(oDoc, "CalDAVUsername"))
        Assert.Equal("s3&cr<t", PlistValue(oDoc, "IncomingPassword"))
        ' The organization is the postoffice that serves the domain.
        Assert.Equal("ExamplePO", PlistValue(oDoc, "PayloadOrganization"))
        ' LoadFromFile returns the raw template, placeholders still in place.
        Assert.Contains("<string>{Mailbox}</string>", iPhoneConfiguration.LoadFromFile("example.com"))
    End Sub

    <Fact>
    Public Sub ConfigurationRules()
        sConfig = SampleInstallation.Fresh()
        ' Only ActiveSync picked: the other dicts are dropped.
        Dim sPayload As String = iPhoneConfiguration.GetConfiguration("jo@example.com", "pw", Picked("ActiveSync"), "localhost", 80, False)
        Assert.Equal(1, Parse(sPayload).SelectNodes("/plist/dict/array/dict").Count)
        ' Only the ActiveSync dict is kept, so no IMAP keys appear.
        Assert.DoesNotContain("IncomingMailServerHostName", sPayload)
        ' An address map names the mailbox.
        Dim oDoc As XmlDocument = Parse(iPhoneConfiguration.GetConfiguration("info@example.com", "pw", Picked("ActiveSync"), "localhost", 80, False))
        Assert.Equal("info@example.com", PlistValue(oDoc, "EmailAddress"))
        Assert.Equal("jo", PlistValue(oDoc, "UserName"))
        ' A later service alone, and an address holding "&".
        oDoc = Parse(iPhoneConfiguration.GetConfiguration("j&o@example.com", "pw", Picked("CalDAV"), "localhost", 80, False))
        ' The "&" is escaped in the payload and parsed back, so the user name keeps it.
        Assert.Equal("j&o", PlistValue(oDoc, "CalDAVUsername"))
        Assert.Equal(1, oDoc.SelectNodes("/plist/dict/array/dict").Count)
        ' A domain not served here, and one with no settings stored.
        Dim sMessage As String = ""
        ' An unserved domain gives an empty payload, and the reason comes back through the
        ' optional message argument.
        Assert.Equal("", iPhoneConfiguration.GetConfiguration("jo@elsewhere.example", "pw", Picked("ActiveSync"), "localhost", 80, False, sMessage))
        Assert.Contains("This domain is not serviced by this host.", sMessage)
        ' Adds a domain served by the sample postoffice but with no autodiscover table, which
        ' gives the second message.
        File.AppendAllText(Path.Combine(sConfig, "DOMAINS.TAB"), "example.net" & vbTab & "1" & vbTab & "ExamplePO" & vbTab & "0" & vbLf)
        sMessage = ""
        Assert.Equal("", iPhoneConfiguration.GetConfiguration("jo@example.net", "pw", Picked("ActiveSync"), "localhost", 80, False, sMessage))
        Assert.Contains("No configurable services detected for this domain.", sMessage)
        ' Without CardDAV stored the IMAP group is not offered.
        WithoutCardDAV()
        Dim oPicked = Picked("ActiveSync", "IMAP", "CalDAV", "CardDAV")
        Assert.Equal(1, Parse(iPhoneConfiguration.GetConfiguration("jo@example.com", "pw", oPicked, "localhost", 80, False)).SelectNodes("/plist/dict/array/dict").Count)
        ' Only ActiveSync was included. The dictionary's values follow insertion order, so the
        ' array lines up with the picked list.
        Assert.Equal({True, False, False, False}, oPicked.Values.ToArray())
        ' AutoDetection off: the stored settings alone, and the message says so.
        WithValue("SOFTWARE\CylaTia\CylaTia", "iPhone Automatic Configuration AutoDetection Enabled", 0,
            Sub()
                sMessage = ""
                ' With detection off, the stored settings still produce a payload, and the message
                ' reports the switch.
                Assert.NotEqual("", iPhoneConfiguration.GetConfiguration("jo@example.com", "pw", Picked("ActiveSync"), "localhost", 80, False, sMessage))
                Assert.Equal("AutoDetection has been disabled by the system administrator.", sMessage)
            End Sub)
    End Sub

    <Fact>
    Public Sub WebFormOffersEnabledServicesWithTemplates()
        sConfig = SampleInstallation.Fresh()
        ' Configuration is reported enabled for the sample registry.
        Assert.True(iPhoneConfiguration.iPhoneConfigurationEnabled)
        Dim sForm As String = iPhoneConfiguration.GetWebForm("/icons", "jo@example.com")
        Assert.Contains("name=""ActiveSync""", sForm)
        ' IMAP, CalDAV and CardDAV share one checkbox named after all three, and the address given
        ' is filled in as the value.
        Assert.Contains("name=""IMAP,CalDAV,CardDAV""", sForm)
        Assert.Contains("value=""jo@example.com""", sForm)
        WithValue("SOFTWARE\CylaTia\CylaTia\Services\HTTPMAIL", "CalDAV Status", 0,
            Sub()
                Assert.DoesNotContain("name=""IMAP,CalDAV,CardDAV""", iPhoneConfiguration.GetWebForm("/icons"))
                ' Nested inside the CalDAV switch, so both CalDAV and ActiveSync are off when the
                ' enabled flag is read False.
                WithValue("SOFTWARE\CylaTia\CylaTia", "ActiveSync", 0, Sub() Assert.False(iPhoneConfiguration.iPhoneConfigurationEnabled))
            End Sub)
        ' Deleting the ActiveSync template removes that service's checkbox from the form.
        File.Delete(Path.Combine(sConfig, "iPhoneConfig", "Templates", "Mail", "activesync", "template.txt"))
        Assert.DoesNotContain("name=""ActiveSync""", iPhoneConfiguration.GetWebForm("/icons"))
    End Sub

    ''' <summary>
    ''' Posts the form to the handler and returns the written body. The response headers are read
    ''' from the hosted request and handed back through oHeaders.
    ''' </summary>
    Private Shared Function PostBack(ByVal sQuery As String, ByVal sBody As String, Optional ByRef oHeaders As Dictionary(Of String, String) = Nothing) As String
        Dim oOutput As New StringWriter
        Dim oRequest As HostedRequest = HostedRequest.Form("/", "iphone.aspx", sQuery, sBody, oOutput)
        Dim oContext As New HttpContext(oRequest)
        Try
            iPhoneConfiguration.HandleWebFormPostBack("/icons", oContext.Request, oContext.Response)
        Catch ex As Threading.ThreadAbortException
            Threading.Thread.ResetAbort()
        End Try
        ' Flush pushes any buffered output and headers into the writer before they are read.
        oContext.Response.Flush()
        oHeaders = oRequest.Headers
        Return oOutput.ToString()
    End Function

    <Fact>
    Public Sub PostBackAnswersPayloadFormOrError()
        sConfig = SampleInstallation.Fresh()
        Dim oHeaders As Dictionary(Of String, String) = Nothing
        Dim sBody As String = PostBack("", "email=jo%40example.com&password=pw&ActiveSync=on", oHeaders)
        Assert.Contains("<plist", sBody)
        Assert.StartsWith("text/xml", oHeaders("Content-Type"))
        ' The payload comes as a text/xml attachment named payload.mobileconfig.
        Assert.Equal("attachment; filename=""payload.mobileconfig""", oHeaders("Content-Disposition"))
        ' Services the domain cannot configure: the form again, then the payload when forced.
        WithoutCardDAV()
        Dim sAll As String = "email=jo%40example.com&password=pw&ActiveSync=on&IMAP%2CCalDAV%2CCardDAV=on"
        sBody = PostBack("", sAll)
        ' The form comes back posting to "?force=true" and lists CardDAV as the service that
        ' cannot be set up. Posting again with force=true returns the payload.
        Assert.Contains("action=""?force=true""", sBody)
        Assert.Contains("<li>CardDAV</li>", sBody)
        Assert.Contains("<plist", PostBack("force=true", sAll))
        sBody = PostBack("", "email=jo%40elsewhere.example&password=pw&ActiveSync=on")
        ' A domain not served here gets a page naming the user and giving the same reason that
        ' GetConfiguration returns.
        Assert.Contains("Unable to automatically detect configuration settings for user: jo@elsewhere.example", sBody)
        Assert.Contains("This domain is not serviced by this host.", sBody)
    End Sub
End Class
