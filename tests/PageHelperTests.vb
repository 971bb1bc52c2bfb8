Imports System.Web

Public Class PageHelperTests
    ' A request for a page of an application at sApp, with a user agent.
    Private Class Request
        Inherits Hosting.SimpleWorkerRequest
        Private ReadOnly sAgent As String
        Public Sub New(ByVal sApp As String, ByVal sPage As String, ByVal sUserAgent As String)
            MyBase.New(sApp, Path.GetTempPath(), sPage, "", New StringWriter())
            sAgent = sUserAgent
        End Sub
        Public Overrides Function GetKnownRequestHeader(ByVal index As Integer) As String
            If index = HeaderUserAgent Then Return sAgent
            Return MyBase.GetKnownRequestHeader(index)
        End Function
    End Class

    Private Function NewRequest(ByVal sApp As String, ByVal sPage As String, Optional ByVal sAgent As String = "") As HttpRequest
        Return New HttpContext(New Request(sApp, sPage, sAgent)).Request
    End Function

    <Fact>
    Public Sub CssAttributeIsReadFromTheClassLine()
        Dim sFile As String = Path.GetTempFileName()
        File.WriteAllText(sFile, ".ME_Tabbar {" & vbCrLf & "  color: red;" & vbCrLf & "  width: 10px ;" & vbCrLf & "}" & vbCrLf & ".last { height: 5px;")
        Dim oCss As New CylaTia.CSS.CSS()
        Assert.Equal("", oCss.GetAttribute("ME_Tabbar", "color"))
        oCss.Load(sFile)
        Assert.Equal("red", oCss.GetAttribute("ME_Tabbar", "color"))
        Assert.Equal("10px", oCss.GetAttribute(".ME_Tabbar", "width"))
        Assert.Equal("", oCss.GetAttribute("ME_Tabbar", "margin"))
        Assert.Equal("", oCss.GetAttribute("nosuchclass", "color"))
        Assert.Equal("", oCss.GetAttribute("last", "height"))
        oCss.Load(sFile & ".missing")
        Assert.Equal("red", oCss.GetAttribute("ME_Tabbar", "color"))
    End Sub

    <Fact>
    Public Sub TabBarMarksTheSelectedTab()
        Dim oBar As New CylaTia.TabBar With {.SelectedIndex = 2, .TabOnStartGraphic = "onstart.gif", .TabOffStartGraphic = "offstart.gif", .TabOffToOnGraphic = "offon.gif", .TabOnToOffGraphic = "onoff.gif", .TabOffToOffGraphic = "offoff.gif", .TabOnEndGraphic = "onend.gif", .TabOffEndGraphic = "offend.gif"}
        Assert.Equal(1, oBar.AddNode("Mail", "mail.aspx"))
        oBar.AddNode("Contacts", "contacts.aspx")
        oBar.AddNode("Calendar", "calendar.aspx")
        Dim sHtml As String = oBar.Show()
        Assert.Contains("<IMG SRC='offstart.gif'></TD>", sHtml)
        Assert.Contains("<a class=ME_Nolink href=""mail.aspx"">Mail</a>", sHtml)
        Assert.Contains("<IMG SRC=""offon.gif""></TD><TD NOWRAP background="""" class=ME_TabOn ALIGN=""middle""><a href='#' class=ME_Nolink><B>Contacts</B></a>", sHtml)
        Assert.Contains("<IMG SRC=""onoff.gif""></TD>", sHtml)
        Assert.Contains("background='offend.gif'", sHtml)
        Assert.DoesNotContain("offoff.gif", sHtml)
        Assert.Contains("onclick=""SubmitToPage('calendar.aspx');return false;""", oBar.Show(True))
        Assert.Throws(Of ArgumentException)(Sub() oBar.AddNode("MAIL", "other.aspx"))
        oBar.SelectedIndex = 0
        sHtml = oBar.Show()
        Assert.DoesNotContain("ME_TabOn", sHtml)
        Assert.Contains("offoff.gif", sHtml)
    End Sub

    <Fact>
    Public Sub ReconnectScriptFiresFiveMinutesBeforeTimeout()
        Dim oReconnect As New CylaTia.Reconnect()
        Dim sScript As String = oReconnect.GetReconnectScript(20, "keep.aspx", "Stay signed in?", "beep.wav")
        Assert.Contains("counter = window.setInterval(""Reconnect()"", 900000);", sScript)
        Assert.Contains("img.src = 'keep.aspx';", sScript)
        Assert.Contains("refresh = confirm(""Stay signed in?"");", sScript)
        Assert.Contains(".src='beep.wav';", sScript)
        Dim oPage As New UI.Page()
        oReconnect.KeepAlive(oPage, 20, "keep.aspx", "Stay?", "beep.wav")
        Assert.True(oPage.ClientScript.IsClientScriptBlockRegistered(oPage.GetType(), "Reconnect"))
    End Sub

    <Fact>
    Public Sub RandomColoursStayInTheirRanges()
        Dim oColor As New CylaTia.RandomColor()
        For i As Integer = 1 To 200
            Dim sLight As String = oColor.GetRandomLightColor(), sDark As String = oColor.GetRandomDarkColor()
            Assert.Equal(6, sLight.Length)
            Assert.Equal(6, sDark.Length)
            For n As Integer = 0 To 4 Step 2
                Assert.InRange(Convert.ToInt32(sLight.Substring(n, 2), 16), 160, 199)
                Assert.InRange(Convert.ToInt32(sDark.Substring(n, 2), 16), 0, 79)
            Next
        Next
    End Sub

    <Fact>
    Public Sub WebPathsComeFromTheRequest()
        Dim oRequest As HttpRequest = NewRequest("/webmail", "en/Forms/x.aspx")
        Dim oPath As New CylaTia.WebPath()
        Assert.Equal("/webmail/en/Forms/", oPath.GetFormsWebPath(oRequest))
        Assert.Equal("/webmail/en/", oPath.GetLanguageRootPath(oRequest))
        Assert.Equal("/webmail", CylaTia.WebPath.GetVirtualDirectoryName(oRequest))
        oRequest = NewRequest("/", "en/inbox.aspx")
        Assert.Null(oPath.GetFormsWebPath(oRequest))
        Assert.Equal(".", oPath.GetLanguageRootPath(oRequest))
        Assert.Equal("", CylaTia.WebPath.GetVirtualDirectoryName(oRequest))
    End Sub

    <Fact>
    Public Sub ParentPathsAreRefused()
        Dim oOut As New StringWriter()
        Dim oResponse As New HttpResponse(oOut)
        CylaTia.WebPath.PreventParentPath(oResponse, "en/Forms")
        CylaTia.WebPath.PreventParentPath(oResponse, Nothing)
        Assert.Equal("", oOut.ToString())
        Assert.False(CylaTia.WebPath.IllegalParentPath("en/Forms"))
        Assert.False(CylaTia.WebPath.IllegalParentPath(""))
        Assert.True(CylaTia.WebPath.IllegalParentPath(Nothing))
        Assert.True(CylaTia.WebPath.IllegalParentPath("en/../x"))
        CylaTia.WebPath.PreventParentPath(oResponse, "..\x")
        oResponse.Flush()
        Assert.Equal("Invalid Path Supplied", oOut.ToString())
    End Sub

    <Fact>
    Public Sub DevicesAreToldApartByTheirAgent()
        Assert.True(New CylaTia.DeviceCapabilities(NewRequest("/", "a.aspx", "Mozilla/5.0 (Windows NT 10.0; Win64; x64) Firefox/128.0")).IsDesktop)
        Assert.False(New CylaTia.DeviceCapabilities(NewRequest("/", "a.aspx", "Mozilla/5.0 (iPhone; CPU iPhone OS 17_0 like Mac OS X) Mobile/15E148")).IsDesktop)
        Assert.False(New CylaTia.DeviceCapabilities(NewRequest("/", "a.aspx", "Mozilla/5.0 (Linux; Android 14; Pixel 8)")).IsDesktop)
        Assert.True(New CylaTia.DeviceCapabilities(NewRequest("/", "a.aspx", "")).IsDesktop)
    End Sub
End Class
