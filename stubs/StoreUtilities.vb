' Stand-in for the mail server's .NET API, written from the callers in src/: store helpers.
Namespace CylaTia.Administration

    Public Class ContactsEx
    End Class

    Public Class StoreUtilities
        Public Shared Function GetHeaderValue(ByVal sContent As String, ByVal sHeader As String) As String
            Throw New NotImplementedException()
        End Function
    End Class

    Public Class ItemPathDetailsBase
        Public RelativePath As String = ""

        Public Sub New(ByVal sResourceID As String)
            Throw New NotImplementedException()
        End Sub
    End Class

End Namespace
