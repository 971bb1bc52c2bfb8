' Stand-in for the mail server's chat service, written from the callers in src/ (PassThruProxy and
' MEDAVHandler relay to its http-bind address). It is no chat server: it listens on the loopback
' port it is given (ChatService.exe <port>) and answers each request with a body made from what it
' received: method, path and query, the Basic user name if any, the content type and the body.
Module ChatService

    Sub Main(ByVal args As String())
        Dim oListener As New HttpListener
        oListener.Prefixes.Add("http://127.0.0.1:" & CInt(args(0)) & "/")
        oListener.Start()
        Console.WriteLine("Chat service stand-in listening on " & oListener.Prefixes.First())
        Do
            ' Mono's listener answers some requests itself (411 to a POST without a length) and still
            ' hands them on, closed; those, and clients gone before their answer, are left alone.
            Try
                Answer(oListener.GetContext())
            Catch ex As ObjectDisposedException
            Catch ex As HttpListenerException
            End Try
        Loop
    End Sub

    Private Sub Answer(ByVal oContext As HttpListenerContext)
        Dim oRequest As HttpListenerRequest = oContext.Request
        Dim sUser As String = ""
        Dim sAuthorization As String = oRequest.Headers("Authorization")
        If sAuthorization IsNot Nothing AndAlso sAuthorization.StartsWith("Basic ") Then
            sUser = Encoding.UTF8.GetString(Convert.FromBase64String(sAuthorization.Substring(6))).Split(":"c)(0)
        End If

        Dim sBody As String
        Using oReader As New StreamReader(oRequest.InputStream, Encoding.UTF8)
            sBody = oReader.ReadToEnd()
        End Using

        Dim aAnswer As Byte() = Encoding.UTF8.GetBytes(oRequest.HttpMethod & " " & oRequest.RawUrl & vbLf &
                                                       "User: " & sUser & vbLf &
                                                       "Content-Type: " & oRequest.ContentType & vbLf & vbLf & sBody)
        ' Each answer closes its connection, so a stopped stand-in is seen as refused at once.
        oContext.Response.KeepAlive = False
        oContext.Response.ContentType = "text/plain; charset=utf-8"
        oContext.Response.ContentLength64 = aAnswer.Length
        oContext.Response.OutputStream.Write(aAnswer, 0, aAnswer.Length)
        oContext.Response.Close()
    End Sub

End Module
