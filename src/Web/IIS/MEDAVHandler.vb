' Serves PUT and GET by forwarding them through PassThruProxy to the address that
' GetTargetURLMapping finds for the XMPP service URL and "http-bind", and answers any other verb,
' or a blank mapping, with 403. Before dispatch it builds a NetworkCredential from the session's
' AUTH_USERNAME, AUTH_PASSWORD and AUTH_ACCOUNT, and the proxy receives Nothing when these are
' absent. Debug messages go to the Application event log only while DebugHandlerStatus returns 1.
' That value is read from the registry once and kept in a shared field.
Imports System.Web
Imports CylaTia.Administration

Namespace Web.IIS

Public Class MEDAVHandler
    Implements IHttpHandler, System.Web.SessionState.IReadOnlySessionState

    ''' <summary>
    ''' -1 means the registry has not been read yet. The field is shared by all requests, so later
    ''' registry changes are not seen until the process restarts.
    ''' </summary>
    Private Shared _DebugHandler As Integer = -1

    ''' <summary>
    ''' The Get body is empty, so it returns the Boolean default False and ASP.NET does not reuse a
    ''' handler instance.
    ''' </summary>
    Public ReadOnly Property IsReusable As Boolean Implements System.Web.IHttpHandler.IsReusable
        Get

        End Get
    End Property

    ''' <summary>
    ''' Sets only the status; callers still complete and end the response themselves.
    ''' </summary>
    Sub ForbiddenResponse(oResponse As HttpResponse)

        oResponse.StatusCode = System.Net.HttpStatusCode.Forbidden
        oResponse.StatusDescription = "Forbidden"

    End Sub

#Region "Debugging and logging"

    'Debug handler
    ''' <summary>
    ''' The debug handler is under registry control.  
    ''' 
    ''' How to control the debug handler:
    ''' SOFTWARE\CylaTia\CylaTia\Services\XMPP\Debug Handler = 1
    ''' 
    ''' </summary>
    ''' <returns>
    ''' 1 = Debug level is on, log to Windows Application Log
    ''' 
    ''' 0 = Debug level is off, do not log anyting.  Very Fast.
    ''' 
    ''' </returns>
    Shared Function DebugHandlerStatus() As Integer

        Try

            If _DebugHandler = -1 Then

                _DebugHandler = RegistryAccess.GetRegistryLong("SOFTWARE\CylaTia\CylaTia\Services\XMPP", "Debug Handler", 0, "")
            End If

        Catch ex As Exception
            _DebugHandler = 1 ' Turn on the debug handler, as something is seriously wrong
        End Try

        Return _DebugHandler


    End Function


    ''' <summary>
    ''' Writes only when the "CylaTia" event source already exists; it never creates it, and every
    ''' failure is swallowed so logging cannot break a request.
    ''' </summary>
    Shared Sub WriteDebug(sEvent As String)

        Try

            ' Only Source is used below, and the creation data itself is never registered.
            Dim oDebugLogEvent As EventSourceCreationData = New System.Diagnostics.EventSourceCreationData("MEDAVHandler", "Application")
            oDebugLogEvent.MachineName = "."
            oDebugLogEvent.Source = "CylaTia"

            Dim bDebugEventExists As Boolean = False

            Try
                bDebugEventExists = EventLog.SourceExists(oDebugLogEvent.Source)
            Catch ex As Exception
                bDebugEventExists = False
            End Try

            If bDebugEventExists Then
                Try
                    EventLog.WriteEntry(oDebugLogEvent.Source, sEvent, EventLogEntryType.Information)
                Catch ex As Exception
                End Try

            End If

        Catch ex As Exception
        End Try

    End Sub

#End Region

    Sub ProcessRequest(context As HttpContext) Implements System.Web.IHttpHandler.ProcessRequest

        If context Is Nothing Then
            Return
        End If

        Dim req As HttpRequest = context.Request
        Dim resp As HttpResponse = context.Response

        Dim validatedCredential As System.Net.NetworkCredential = Nothing

        ' With no session the credential stays Nothing and the proxy is called without one.
        If (context.Session IsNot Nothing) Then

            Try

                Dim sUsername As String = context.Session("AUTH_USERNAME")

                If Not String.IsNullOrEmpty(sUsername) Then

                    Dim sClearPassword As String = context.Session("AUTH_PASSWORD")

                    If Not String.IsNullOrEmpty(sClearPassword) Then

                        Dim sDomain As String = context.Session("AUTH_ACCOUNT")

                        ' An account is appended after an "@" only when the username has none, so
                        ' a username that already holds "@" is kept as is.
                        If (Not sUsername.Contains("@")) AndAlso Not String.IsNullOrEmpty(sDomain) Then

                            sUsername = sUsername & "@" & sDomain

                        End If

                        validatedCredential = New System.Net.NetworkCredential(sUsername, sClearPassword)

                    Else

                        ' Logged only when a username is present but the password is empty; an
                        ' empty username logs nothing.
                        If DebugHandlerStatus() = 1 Then
                            WriteDebug("Unable to detect user credentials for method: " & req.HttpMethod)
                        End If

                    End If

                End If

            Catch ex As Exception

                If DebugHandlerStatus() = 1 Then
                    WriteDebug("Exception occurred fetching credentials: " & req.HttpMethod)
                End If

            End Try

        End If

        ' The log call is wrapped so a failure while logging cannot stop the request.
        Try

            If DebugHandlerStatus() = 1 Then
                WriteDebug("Handler was activated with verb: " & req.HttpMethod & " " & req.Url.AbsolutePath)
            End If

        Catch ex As Exception


        End Try


        ' Lower-casing makes the verb match regardless of case, so "PUT" and "put" both take the
        ' first branch.
        Select Case req.HttpMethod.ToLower

            Case "put"

                ' Added before the proxy call, so this header stays on the response even when a
                ' 403 follows.
                resp.AddHeader("X-ONH", "put")

                Dim sReverseProxyAddress As String = PassThruProxy.GetTargetURLMapping(req, PassThruProxy.GetXMPPServiceURL, "http-bind")

                If Not String.IsNullOrEmpty(sReverseProxyAddress) Then

                    Try

                        If DebugHandlerStatus() = 1 Then
                            WriteDebug("Handler calling passthrough proxy for: " & req.HttpMethod & " " & sReverseProxyAddress)
                        End If

                    Catch ex As Exception

                    End Try

                    Try

                        ' A proxy failure on PUT is answered 403 and logged, unlike GET where it
                        ' propagates.
                        PassThruProxy.ProcessRequest(req, resp, sReverseProxyAddress, validatedCredential)

                    Catch ex As Exception

                        Try

                            If DebugHandlerStatus() = 1 Then
                                WriteDebug("Exception occurred with passthrough proxy: " & ex.Message)
                            End If

                        Catch ex2 As Exception

                        End Try

                        ForbiddenResponse(resp)

                    End Try

                Else

                    ForbiddenResponse(resp)

                    Try

                        If DebugHandlerStatus() = 1 Then
                            WriteDebug("Forbidden: Handler received a blank URL for verb: " & req.HttpMethod)
                        End If

                    Catch ex As Exception

                    End Try


                End If

                ' CompleteRequest skips the rest of the pipeline, and End then flushes and stops
                ' the response.
                context.ApplicationInstance.CompleteRequest()
                resp.End()
                Return

            Case "get"

                Dim sReverseProxyAddress As String = PassThruProxy.GetTargetURLMapping(req, PassThruProxy.GetXMPPServiceURL, "http-bind")

                If Not String.IsNullOrEmpty(sReverseProxyAddress) Then

                    PassThruProxy.ProcessRequest(req, resp, sReverseProxyAddress, validatedCredential)

                Else

                    ForbiddenResponse(resp)

                End If

                context.ApplicationInstance.CompleteRequest()
                resp.End()
                Return

        End Select

        ' Reached only for verbs other than PUT and GET, since both of those cases return above.
        resp.Write("Invalid verb for MEDAVHandler")

        context.ApplicationInstance.CompleteRequest()
        ForbiddenResponse(resp)
        resp.End()
    End Sub
End Class

End Namespace
