' Stand-in for the mail server's .NET API, written from the callers in src/: store helpers.
Namespace CylaTia.Administration

    Public Class ContactsEx
    End Class

    Public Class StoreUtilities
        ' The value of the first "Name: value" line of the headers (name case aside), "" when there
        ' is none.
        Public Function GetHeaderValue(ByVal sContent As String, ByVal sHeader As String) As String
            For Each sLine As String In Split(sContent, vbLf)
                sLine = sLine.TrimEnd(ControlChars.Cr)
                If sLine = "" Then Exit For
                If sLine.StartsWith(sHeader & ":", StringComparison.OrdinalIgnoreCase) Then Return sLine.Substring(sHeader.Length + 1).TrimStart()
            Next
            Return ""
        End Function
    End Class

    Public Class ItemPathDetailsBase
        Public RelativePath As String = ""

        ' The folder part of a resource id: "Calendar/Work/ID.ics" gives "Calendar/Work", an id
        ' without a folder "".
        Public Sub New(ByVal sResourceID As String)
            Dim sPath As String = sResourceID.Replace("\", "/").Trim("/"c)
            If sPath.Contains("/") Then RelativePath = sPath.Substring(0, sPath.LastIndexOf("/"c))
        End Sub
    End Class

End Namespace
