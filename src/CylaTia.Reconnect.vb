' Builds a client script that periodically asks the user whether to keep the server session alive
' and, if so, requests a reconnect page. GetReconnectScript produces the script text, and
' KeepAlive registers it on a page.
Imports System.Web.UI

Public Class Reconnect
    Public Function GetReconnectScript(ByVal iSessionTimeout As Integer, ByVal sReconnectPage As String, ByVal sAlertPrompt As String, ByVal sAlertSoundPath As String) As String

        Dim sScript As String = ""
        Dim iInterval As Integer

        ' determine the session scriptout timeout value:
        iInterval = iSessionTimeout * 60000 - 300000        ' 5 minutes before logout time the session is reconnected if required

        sScript = "<script language=""Javascript"" type=""text/javascript"">" & vbCrLf
        sScript &= "<!--" & vbCrLf
        sScript &= "var count=0;" & vbCrLf
        sScript &= "var counter=0;" & vbCrLf
        sScript &= "function Reconnect()" & vbCrLf
        sScript &= vbTab & "{" & vbCrLf
        sScript &= vbTab & "var refresh;" & vbCrLf
        ' The page must contain an element with id BGSOUND_ID, and the values are placed inside
        ' quoted script literals as given.
        sScript &= vbTab & "document.getElementById('BGSOUND_ID').src='" & sAlertSoundPath & "';  // play a sound" & vbCrLf
        sScript &= vbTab & "refresh = confirm(""" & sAlertPrompt & """);" & vbCrLf
        sScript &= vbTab & "var img = new Image(1, 1);" & vbCrLf
        sScript &= vbTab & "if (refresh==true)" & vbCrLf
        sScript &= vbTab & "{" & vbCrLf
        ' Loading the page through a 1x1 image sends a request without leaving the page; choosing
        ' Cancel stops the timer for good.
        sScript &= vbTab & vbTab & "img.src = '" & sReconnectPage & "';" & vbCrLf
        sScript &= vbTab & vbTab & "count++;" & vbCrLf
        sScript &= vbTab & vbTab & "window.status = ""Server Refreshed "" + count.toString() + "" time(s)"";" & vbCrLf
        sScript &= vbTab & "}" & vbCrLf
        sScript &= vbTab & "else" & vbCrLf
        sScript &= vbTab & "{" & vbCrLf
        sScript &= vbTab & vbTab & "clearInterval(counter);" & vbCrLf
        sScript &= vbTab & "}" & vbCrLf
        sScript &= "}" & vbCrLf
        sScript &= "counter = window.setInterval(""Reconnect()""," & " " & iInterval.ToString & ");" & vbCrLf
        sScript &= "// -->" & vbCrLf
        sScript &= "</script>" & vbCrLf

        Return sScript
    End Function

    Public Sub KeepAlive(ByRef Page As System.Web.UI.Page, ByVal iTimeout As Integer, ByVal sReconnectPage As String, ByVal sMessage As String, ByVal sAlertSound As String)
        Dim sScript As String = GetReconnectScript(iTimeout, sReconnectPage, sMessage, sAlertSound)
        ' Because of the fixed key "Reconnect", a second registration for the same page type is
        ' ignored.
        Page.ClientScript.RegisterClientScriptBlock(Page.GetType, "Reconnect", sScript)
    End Sub
End Class
