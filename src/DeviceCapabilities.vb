' Classifies a request as desktop or not once, at construction.
Imports System.Web
Imports System.Text.RegularExpressions

Public Class DeviceCapabilities

    Private _IsDesktop As Boolean = True

    Public ReadOnly Property IsDesktop() As Boolean
        Get
            Return _IsDesktop
        End Get
    End Property


    Public Sub New(ByVal Request As System.Web.HttpRequest)
        If Not String.IsNullOrEmpty(Request.UserAgent) Then
            ' A request is mobile if the browser capabilities say so or if the user agent contains
            ' Mobile, Android or BlackBerry; a missing user agent counts as desktop.
            _IsDesktop = Not (Request.Browser.IsMobileDevice OrElse Regex.IsMatch(Request.UserAgent, "Mobile|Android|BlackBerry"))
        Else
            _IsDesktop = True
        End If
    End Sub
End Class
