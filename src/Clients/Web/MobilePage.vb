Option Explicit On
Imports System.Web
Imports System.Web.UI

Namespace Clients.Web
''' <summary>
'''     Abstract class to help standardise operation for the various mobile pages
''' </summary>
Public MustInherit Class MobilePage
    Inherits Page

#Region "Constructor"
    Protected Sub New()
        ' Pages require a signed-in user by default. A page open to anonymous visitors must set
        ' this False before Load runs.
        _RequiresAuthentication = True
    End Sub

#End Region

#Region "Properties"

    ''' <summary>
    '''     Gets or sets if this control requires logged in user
    '''     in order to be used.
    ''' </summary>
    Protected Property RequiresAuthentication As Boolean

#End Region


#Region "Event Handlers"

    ''' <summary>
    '''     Handles load event 
    ''' </summary>
    Private Sub OnPageLoad(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Response.Redirect with one argument ends the response, so the rest of the page does not
        ' run for expired sessions.
        If (RequiresAuthentication AndAlso AuthenticatedUser Is Nothing) Then
            Response.Redirect("Login.aspx?Event=SessionExpired")
        End If
    End Sub

#End Region

    ''' <summary>
    '''     Emits a form validation field to client
    ''' </summary>
    Public Shared Sub WriteFormValidationField(ByRef oContext As HttpContext)
        ' Values come from ProcessLogin. A session without them writes empty values, since
        ' concatenating Nothing yields an empty string.
        oContext.Response.Write("<input name=""ME_SID"" type=""hidden"" value=""" &
                                oContext.Session("ME_SID") & """/>" &
                                "<input name=""ME_VALIDATIONTOKEN"" type=""hidden"" value=""" &
                                oContext.Session("ME_VALIDATIONTOKEN") & """/>")
    End Sub

    ''' <summary>
    '''     Emits a form validation field to client
    ''' </summary>
    Public Sub WriteFormValidationField()
        ' Uses the current page's context, so pages need not pass it themselves.
        WriteFormValidationField(Context)
    End Sub

End Class
End Namespace
