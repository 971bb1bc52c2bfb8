' Stand-in for the mail server's .NET API, written from the callers in src/: a domain's
' autodiscover settings.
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

        Public Sub New(ByVal sDomain As String, ByVal sPostoffice As String, ByVal bFlag As Boolean)
        End Sub

        Public Sub Load()
            Throw New NotImplementedException()
        End Sub

        Public Function DetectSettings(ByRef sMessage As String, ByVal bFlag As Boolean) As Boolean
            Throw New NotImplementedException()
        End Function

        Public Shared Sub AppendLineToString(ByRef s As String, ByVal sLine As String)
            Throw New NotImplementedException()
        End Sub
    End Class
End Namespace
