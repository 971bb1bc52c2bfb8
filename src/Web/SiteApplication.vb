Imports System.Web

Namespace Web
''' <summary>
''' The site's application class (web/Global.asax names it): POSTs to the chat service's
''' "http-bind" paths are relayed by PassThruProxy in the asynchronous BeginRequest event.
''' </summary>
Public Class SiteApplication
    Inherits HttpApplication

    Public Overrides Sub Init()
        MyBase.Init()
        AddOnBeginRequestAsync(AddressOf PassThruProxy.BeginAsyncRequest, AddressOf PassThruProxy.EndAsyncRequest)
    End Sub
End Class
End Namespace
