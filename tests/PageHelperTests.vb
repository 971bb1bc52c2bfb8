Imports System.Web

Public Class PageHelperTests
    ' A request for a page of the application at sApp, from a user agent.
    Private Class Request
        Inherits Hosting.SimpleWorkerRequest
        Private ReadOnly sAgent As String
        Public Sub New(sApp As String, sPage As String, sAgent As String)
            ' The temp directory stands in as the physical application folder. Output goes to a
            ' throwaway StringWriter, and the query string is empty.
            MyBase.New(sApp, Path.GetTempPath(), sPage, "", New StringWriter())
            Me.sAgent = sAgent
        End Sub
        Public Overrides Function GetKnownRequestHeader(i As Integer) As String
            ' HeaderUserAgent is HttpWorkerRequest's index for User-Agent. Every other known
            ' header falls through to the base request.
            Return If(i = HeaderUserAgent, sAgent, MyBase.GetKnownRequestHeader(i))
        End Function
    End Class

    Private Function NewRequest(ByVal sApp As String, ByVal sPage As String, Optional ByVal sAgent As String = "") As HttpRequest
        Return New HttpContext(New Request(sApp, sPage, sAgent)).Request
    End Function

    <Fact>
    Public Sub CssAttributeIsReadFromTheClassLine()
        Dim sFile As String = Path.GetTempFileName()
        ' The class line opens a block of one attribute per line. Spaces around a value are
        ' trimmed ("10px ;" gives "10px"), and the last line needs no semicolon. Attributes
        ' written on the class line itself, as for .last, are not picked up.
        File.WriteAllText(sFile, ".bar {" & vbCrLf & " color: red;" & vbCrLf & " width: 10px ;" & vbCrLf & " top: 3px" & vbCrLf & "}" & vbCrLf & ".last { height: 5px;")
        Dim oCss As New CSS.CSS()
        oCss.Load(sFile)
        ' Loading a missing file does not throw and keeps what was already loaded.
        oCss.Load(sFile & ".missing")
        ' The class name is accepted with or without the leading dot.
        Assert.Equal("red", oCss.GetAttribute("bar", "color"))
        Assert.Equal("10px", oCss.GetAttribute(".bar", "width"))
        Assert.Equal("3px", oCss.GetAttribute(".bar", "top"))
        Assert.Equal("", oCss.GetAttribute("bar", "margin"))
        Assert.Equal("", oCss.GetAttribute("last", "height"))
    End Sub

    <Fact>
    Public Sub TabBarMarksTheSelectedTab()
        ' Tab numbers start at 1, as AddNode shows, so index 2 is Contacts. The separator before
        ' it is off-to-on (fo.gif) and the one after it is on-to-off (of.gif). With three tabs
        ' there is no off-off pair, so ff.gif never appears.
        Dim oBar As New TabBar With {.SelectedIndex = 2, .TabOffToOnGraphic = "fo.gif", .TabOnToOffGraphic = "of.gif", .TabOffToOffGraphic = "ff.gif"}
        Assert.Equal(1, oBar.AddNode("Mail", "mail.aspx"))
        oBar.AddNode("Contacts", "contacts.aspx")
        oBar.AddNode("Calendar", "calendar.aspx")
        Dim sHtml As String = oBar.Show()
        Assert.Contains("<a class=ME_Nolink href=""mail.aspx"">Mail</a>", sHtml)
        Assert.Contains("<IMG SRC=""fo.gif""></TD><TD NOWRAP background="""" class=ME_TabOn ALIGN=""middle""><a href='#' class=ME_Nolink><B>Contacts</B>", sHtml)
        Assert.Contains("<IMG SRC=""of.gif"">", sHtml)
        Assert.DoesNotContain("ff.gif", sHtml)
        ' Show(True) turns each link into a SubmitToPage call that posts to the tab's page.
        Assert.Contains("onclick=""SubmitToPage('calendar.aspx');return false;""", oBar.Show(True))
        ' A caption differing only in case counts as a duplicate.
        Assert.Throws(Of ArgumentException)(Sub() oBar.AddNode("MAIL", "other.aspx"))
        ' Index 0 matches no tab, so nothing is drawn as selected.
        oBar.SelectedIndex = 0
        Assert.DoesNotContain("ME_TabOn", oBar.Show())
    End Sub

    <Fact>
    Public Sub ReconnectScriptFiresFiveMinutesBeforeTimeout()
        Dim oReconnect As New Reconnect()
        Dim sScript As String = oReconnect.GetReconnectScript(20, "keep.aspx", "Stay?", "beep.wav")
        ' The interval is the 20-minute timeout less five minutes: 15 × 60 × 1000 = 900000 ms.
        Assert.Contains("window.setInterval(""Reconnect()"", 900000);", sScript)
        Assert.Contains("img.src = 'keep.aspx';", sScript)
        Dim oPage As New UI.Page()
        oReconnect.KeepAlive(oPage, 20, "keep.aspx", "Stay?", "beep.wav")
        ' KeepAlive registers the same script as a client script block keyed "Reconnect" on the
        ' page's type.
        Assert.True(oPage.ClientScript.IsClientScriptBlockRegistered(oPage.GetType(), "Reconnect"))
    End Sub

    <Fact>
    Public Sub RandomColoursStayInTheirRanges()
        Dim oColor As New RandomColor()
        For i As Integer = 1 To 200
            Dim sLight As String = oColor.GetRandomLightColor(), sDark As String = oColor.GetRandomDarkColor()
            ' Each colour is six hex digits, so two colours make 12 characters.
            Assert.Equal(12, (sLight & sDark).Length)
            ' n takes 0, 2 and 4, picking out the three two-digit components. Light parts lie in
            ' A0–C7 (160–199) and dark parts in 00–4F (0–79).
            For n As Integer = 0 To 4 Step 2
                Assert.InRange(Convert.ToInt32(sLight.Substring(n, 2), 16), 160, 199)
                Assert.InRange(Convert.ToInt32(sDark.Substring(n, 2), 16), 0, 79)
            Next
        Next
    End Sub

    <Fact>
    Public Sub WebPathsComeFromTheRequestAndRefuseParents()
        Dim oRequest As HttpRequest = NewRequest("/webmail", "en/Forms/x.aspx"), oPath As New WebPath()
        ' For /webmail with page en/Forms/x.aspx, the forms path is /webmail/en/Forms/ and the
        ' language root is /webmail/en/.
        Assert.Equal("/webmail/en/Forms/", oPath.GetFormsWebPath(oRequest))
        Assert.Equal("/webmail/en/", oPath.GetLanguageRootPath(oRequest))
        Assert.Equal("/webmail", WebPath.GetVirtualDirectoryName(oRequest))
        oRequest = NewRequest("/", "en/inbox.aspx")
        ' Under the root application a page outside any Forms folder gets no forms path, the
        ' language root is ".", and the directory name is empty.
        Assert.Null(oPath.GetFormsWebPath(oRequest))
        Assert.Equal(".", oPath.GetLanguageRootPath(oRequest))
        Assert.Equal("", WebPath.GetVirtualDirectoryName(oRequest))
        Dim oOut As New StringWriter(), oResponse As New HttpResponse(oOut)
        WebPath.PreventParentPath(oResponse, "en/Forms")
        WebPath.PreventParentPath(oResponse, Nothing)
        ' And and Or do not short-circuit, so every call runs. A Nothing path or one with a ".."
        ' segment is illegal, while an empty path and a plain path are not.
        Assert.True(WebPath.IllegalParentPath(Nothing) And WebPath.IllegalParentPath("en/../x"))
        Assert.False(WebPath.IllegalParentPath("") Or WebPath.IllegalParentPath("en/Forms", oResponse))
        ' Nothing was written for the plain path or the Nothing path.
        Assert.Equal("", oOut.ToString())
        ' The backslash form "..\x" is caught too. The message only reaches the writer once the
        ' response is flushed.
        WebPath.PreventParentPath(oResponse, "..\x")
        oResponse.Flush()
        Assert.Equal("Invalid Path Supplied", oOut.ToString())
    End Sub

    <Fact>
    Public Sub DevicesAreToldApartByTheirAgent()
        Assert.True(New DeviceCapabilities(NewRequest("/", "a.aspx", "Mozilla/5.0 (Windows NT 10.0) Firefox/128.0")).IsDesktop)
        Assert.False(New DeviceCapabilities(NewRequest("/", "a.aspx", "Mozilla/5.0 (iPhone) Mobile/15E148")).IsDesktop)
        Assert.False(New DeviceCapabilities(NewRequest("/", "a.aspx", "Mozilla/5.0 (Linux; Android 14)")).IsDesktop)
        ' An agent naming iPhone, Mobile or Android is not a desktop, and an empty agent counts as
        ' a desktop.
        Assert.True(New DeviceCapabilities(NewRequest("/", "a.aspx", "")).IsDesktop)
    End Sub
End Class
