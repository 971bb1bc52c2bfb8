' Stand-in for the mail server's .NET API, written from the callers in src/: a domain's
' autodiscover settings, kept in <Configuration Directory>\Autodiscover\<domain>.TAB, a line per
' protocol: protocol name, host, port, SSL (1 = on).
Namespace CylaTia.Enterprise
    Friend Module EnterpriseNamespace
    End Module
End Namespace

Namespace CylaTia.Installation.AutodiscoverCustomisation
    Public Class Protocol
        Public Host As String = ""
        Public Port As Long
        Public UseSSL As Boolean
    End Class

    Public Class AutodiscoverCustomConfiguration
        Public Protocols As New Dictionary(Of String, Protocol)

        Private ReadOnly sDomain As String

        Public Sub New(ByVal sDomain As String, ByVal sPostoffice As String, ByVal bFlag As Boolean)
            Me.sDomain = sDomain
        End Sub

        ' The protocols stored for the domain; none when it has no settings file.
        Public Sub Load()
            Protocols.Clear()
            For Each oRow As String() In Administration.ReadRows(Path.Combine("Autodiscover", sDomain))
                Protocols(oRow(0)) = New Protocol With {.Host = Administration.Col(oRow, 1), .Port = Val(Administration.Col(oRow, 2)), .UseSSL = (Administration.Col(oRow, 3) = "1")}
            Next
        End Sub

        ' Nothing can be probed from this host: the message gets the stored settings it reports,
        ' and no protocol is added. False when nothing is stored for the domain.
        Public Function DetectSettings(ByRef sMessage As String, ByVal bFlag As Boolean) As Boolean
            If Protocols.Count = 0 Then AppendLineToString(sMessage, "No settings are stored for " & sDomain & ".")
            For Each oPair As KeyValuePair(Of String, Protocol) In Protocols
                AppendLineToString(sMessage, oPair.Key & ": " & oPair.Value.Host & ":" & oPair.Value.Port & If(oPair.Value.UseSSL, " (SSL)", ""))
            Next
            Return Protocols.Count > 0
        End Function

        ' Adds the line to s, unless s is Nothing (the caller wants no message).
        Public Shared Sub AppendLineToString(ByRef s As String, ByVal sLine As String)
            If s IsNot Nothing Then s &= sLine & vbCrLf
        End Sub
    End Class
End Namespace
