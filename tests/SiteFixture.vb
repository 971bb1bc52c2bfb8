Imports System.Net
Imports System.Net.Http
Imports System.Net.Sockets
Imports System.Web
Imports System.Web.Hosting
Imports System.Web.SessionState
Imports Microsoft.Win32

' The site started with the README's start command (web/start.sh) on free loopback ports, with its
' own copy of the sample installation and the chat service stand-in; stopped at the end.
Public Class SiteFixture
    Implements IDisposable

    ''' <summary>
    ''' A fresh temp folder for each fixture, handed to the start script through the INSTALL
    ''' variable, so the site's installation is its own.
    ''' </summary>
    Public ReadOnly Install As String = Path.Combine(Path.GetTempPath(), "cylatia-site-" & Guid.NewGuid().ToString("N"))
    ''' <summary>
    ''' Both ports are picked by FreePort when the fixture is built and passed to web/start.sh as
    ''' arguments.
    ''' </summary>
    Public ReadOnly SitePort As Integer = FreePort(), ChatPort As Integer = FreePort()
    Private ReadOnly oScript, oChat As Process
    ''' <summary>
    ''' With redirects off, tests see the 302 status and its Location. With cookies off, a session
    ''' is carried only by a Cookie header passed to Send, so each call without one starts a new
    ''' session.
    ''' </summary>
    Private ReadOnly oClient As New HttpClient(New HttpClientHandler With {.AllowAutoRedirect = False, .UseCookies = False})

    Public Sub New()
        ' The repository root is taken as two levels above the sample folder; the script and the
        ' chat stub paths are relative to it.
        Dim sRoot As String = Directory.GetParent(SampleInstallation.SampleFolder).Parent.FullName
        Dim oStart As New ProcessStartInfo("bash", String.Format("web/start.sh {0} {1}", SitePort, ChatPort)) With {.UseShellExecute = False, .WorkingDirectory = sRoot}
        oStart.EnvironmentVariables("INSTALL") = Install
        oScript = Process.Start(oStart)

        ' Relays made in this process go to a chat service stand-in of their own, with debug logging on.
        Dim nChatPort As Integer = FreePort()
        ' The stub gets a third port, separate from the script's chat port, so relays from this
        ' test process do not reach the site's chat service.
        oChat = Process.Start("mono", Path.Combine(sRoot, "stubs", "ChatService", "bin", "Debug", "net48", "ChatService.exe") & " " & nChatPort)
        ' The fixture's process needs its own fresh sample installation before its XMPP settings
        ' are written.
        SampleInstallation.Fresh()
        Using oKey As RegistryKey = Registry.LocalMachine.CreateSubKey("SOFTWARE\CylaTia\CylaTia\Services\XMPP")
            oKey.SetValue("ServiceURL", "http://127.0.0.1:" & nChatPort & "/http-bind")
            oKey.SetValue("Debug Handler", 1)
        End Using
        oClient.Timeout = TimeSpan.FromSeconds(100)
        ' Polls Login.aspx up to 60 times, one second apart. Connection errors while the site
        ' starts are swallowed, and the constructor returns after the last try even if the site
        ' never answered.
        For i As Integer = 1 To 60
            Try
                If Send("GET", "/Login.aspx").IsSuccessStatusCode Then Exit For
            Catch ex As Exception
            End Try
            Threading.Thread.Sleep(1000)
        Next
    End Sub

    Private Shared Function FreePort() As Integer
        ' Port 0 makes the OS pick a free loopback port. The listener is stopped at once, and only
        ' the number is kept.
        Dim oListener As New TcpListener(IPAddress.Loopback, 0)
        oListener.Start()
        ' Assigning to the function name sets the return value.
        FreePort = CType(oListener.LocalEndpoint, IPEndPoint).Port
        oListener.Stop()
    End Function

    ''' <summary>
    ''' Sends to the site's loopback port and blocks on the result. A body is sent as UTF-8 with the
    ''' given content type, which defaults to text/xml, and sCookie becomes a raw Cookie header.
    ''' </summary>
    Public Function Send(ByVal sMethod As String, ByVal sPath As String, Optional ByVal sBody As String = Nothing, Optional ByVal sContentType As String = "text/xml", Optional ByVal sCookie As String = Nothing) As HttpResponseMessage
        Dim oRequest As New HttpRequestMessage(New HttpMethod(sMethod), "http://127.0.0.1:" & SitePort & sPath)
        If sBody IsNot Nothing Then oRequest.Content = New StringContent(sBody, Text.Encoding.UTF8, sContentType)
        If sCookie IsNot Nothing Then oRequest.Headers.Add("Cookie", sCookie)
        Return oClient.SendAsync(oRequest).Result
    End Function

    Public Shared Function Body(ByVal oResponse As HttpResponseMessage) As String
        Return oResponse.Content.ReadAsStringAsync().Result
    End Function

    Public Sub StopChatService()
        ' Kills the chat service that the script started, found by the pid file in the install's
        ' run folder, not the stub in oChat. The half-second pause gives the kill time to take
        ' effect.
        Process.GetProcessById(CInt(File.ReadAllText(Path.Combine(Install, "run", "chat.pid")))).Kill()
        Threading.Thread.Sleep(500)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Sends TERM to the script, then waits up to ten seconds for it to exit. The stub is
        ' killed only if it is still running.
        Process.Start("kill", "-TERM " & oScript.Id).WaitForExit()
        oScript.WaitForExit(10000)
        If Not oChat.HasExited Then oChat.Kill()
    End Sub
End Class

''' <summary>
''' Every test class marked with the "Site" collection shares one SiteFixture, so the site starts
''' once for all of them.
''' </summary>
<CollectionDefinition("Site")>
Public Class SiteCollection
    Implements ICollectionFixture(Of SiteFixture)
End Class
