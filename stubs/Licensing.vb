' Stand-in for the mail server's .NET API, written from the callers in src/: the installed
' product's version.
Namespace CylaTia.Administration

    Public Class Licensing
        ' The major number of the registry's "Version" (e.g. "10.0.3" gives 10); 0 when it is unset.
        Public Shared Function GetProductVersion(ByVal sHost As String) As Long
            Dim sVersion As String = RegistryAccess.GetRegistryString(regkey_CylaTia, "Version", "", sHost)
            Return CLng(Val(Split(sVersion, ".")(0)))
        End Function
    End Class

End Namespace
