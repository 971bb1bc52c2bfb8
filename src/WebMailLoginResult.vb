''' <summary>
''' Holds public fields that callers set and read, each starting as False, an empty string or zero;
''' it has no behaviour of its own.
''' </summary>
Public Class WebMailLoginResult
    Public bReportLoginFailure As Boolean = False
    Public bPromptForKey As Boolean = False
    Public KeyProvider As String = ""
    Public bKeyRequiresReset As Boolean = False
    Public sFailureDescription As String = ""
    Public AuthenticationResult As Long = 0
    Public SystemDescription As String = ""
    Public TOTPCode As String = ""
    Public QRCodeURL As String = ""
End Class
