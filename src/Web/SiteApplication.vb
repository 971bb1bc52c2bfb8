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
        AddOnBeginRequestAsync(AddressOf BeginRequestRelay, AddressOf PassThruProxy.EndAsyncRequest)
    End Sub

    ''' <summary>
    ''' Mono's pipeline loses or breaks a request whose asynchronous step completes on another
    ''' thread while that step is returning, so the relay is waited for here and its completion
    ''' handed to the pipeline from this thread.
    ''' </summary>
    Private Shared Function BeginRequestRelay(ByVal sender As Object, ByVal e As EventArgs, ByVal cb As AsyncCallback, ByVal extraData As Object) As IAsyncResult
        Dim oCompleted As IAsyncResult = Nothing
        Using oDone As New Threading.ManualResetEvent(False)
            BeginRequestRelay = PassThruProxy.BeginAsyncRequest(sender, e, Sub(ar)
                                                                              oCompleted = ar
                                                                              oDone.Set()
                                                                          End Sub, extraData)
            oDone.WaitOne()
        End Using
        cb(oCompleted)
    End Function
End Class
End Namespace
