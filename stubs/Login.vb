' Stand-in for the mail server's .NET API, written from the callers in src/: logins, two-factor
' keys, audit and action logs, sessions and language tokens.
Namespace CylaTia.Administration

    Public Enum LogEntryType
        Information = 12
        SystemLogin = 20
    End Enum

    Public Enum LoginResultCodes
        ME_LOGIN_OK = 0
    End Enum

    Public Class LoginResult
        Public bPromptForKey As Boolean
        Public FailureCode As LoginResultCodes = LoginResultCodes.ME_LOGIN_OK
        Public SystemDescription As String = ""
        Public KeyProvider As String = ""
        Public bKeyRequiresReset As Boolean
        Public TOTPCode As String = ""
        Public QRCodeURL As String = ""
    End Class

    ' LOGINS.TAB: user name, password, account, rights, description, status, last successful
    ' login, login attempts.
    Public Class Login
        Implements IDisposable

        Public Enum AuthResult
            Failed = 0
            Authenticated = 1
            RequiresTwoFactor = 2
        End Enum

        Public UserName As String = ""
        Public Password As String = ""
        Public Account As String = ""
        Public Description As String = ""
        Public Rights As String = ""
        Public Status As Long = -1
        Public LastSuccessfulLogin As String = ""
        Public LoginAttempts As Long = -1

        Public Function ValidateLogin() As Long
            Throw New NotImplementedException()
        End Function

        Public Function GetLogin() As Long
            Throw New NotImplementedException()
        End Function

        Public Function FindFirstLogin() As Long
            Throw New NotImplementedException()
        End Function

        Public Function FindNextLogin() As Long
            Throw New NotImplementedException()
        End Function

        Public Function AddLogin() As Long
            Throw New NotImplementedException()
        End Function

        Public Function RemoveLogin() As Long
            Throw New NotImplementedException()
        End Function

        Public Function EditLogin(ByVal sUserName As String, ByVal sPassword As String, ByVal sAccount As String, ByVal sRights As String, ByVal sDescription As String, ByVal lStatus As Long, ByVal a As Object, ByVal b As Object, ByVal c As Object) As Long
            Throw New NotImplementedException()
        End Function

        Public Shared Function RequireTwoFactorKey(ByVal sMailbox As String, ByVal sPostoffice As String, ByVal sKey As String, ByVal sCountry As String, ByVal sIPAddress As String, ByVal oResult As LoginResult, ByVal x As Object) As Boolean
            Throw New NotImplementedException()
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Module modLogin
        Public Function GenerateLoginKey(ByVal sMailbox As String, ByVal sPostoffice As String, ByVal bSend As Boolean) As Long
            Throw New NotImplementedException()
        End Function

        Public Function GetMailboxID(ByVal sUserName As String) As String
            Throw New NotImplementedException()
        End Function

        ' Appends a line to ACTIONS.LOG in the configuration directory.
        Public Sub LogAction(ByVal EntryType As LogEntryType, ByVal sAction As String, ByVal sAccount As String, ByVal sUser As String, ByVal sDescription As String, ByVal n1 As Long, ByVal n2 As Long)
            Dim sLine As String = String.Join(ControlChars.Tab, {Now.ToString("s"), CStr(CInt(EntryType)), sAction, sAccount, sUser, sDescription})
            Try
                File.AppendAllText(Path.Combine(GetMailConfigDirectory(""), "ACTIONS.LOG"), sLine & vbCrLf)
            Catch ex As IOException
            End Try
        End Sub
    End Module

    Public Module modAudit
        Public Sub RecordEntry(ByVal sAccount As String, ByVal sMailbox As String, ByVal sCountry As String, ByVal sIPAddress As String, ByVal sService As String)
            Throw New NotImplementedException()
        End Sub

        Public Sub AuditEntry(ByVal lType As Long, ByVal sAccount As String, ByVal sMailbox As String, ByVal sDescription As String, ByVal a As Long, ByVal b As Long)
            Throw New NotImplementedException()
        End Sub
    End Module

    Public Class LanguageTokens
        Public LanguageManager As Object
        Public sCurrentLanguage As String = ""

        Public Sub New(ByVal sFile As String, ByVal bFlag As Boolean)
            Throw New NotImplementedException()
        End Sub

        Public Sub New(ByVal sApplication As String, ByVal sLanguage As String, ByVal bFlag As Boolean)
            Throw New NotImplementedException()
        End Sub

        Public Function GetTokenValue(ByVal sToken As String, ByVal bUseDefault As Boolean) As String
            Throw New NotImplementedException()
        End Function
    End Class

    Public Class SessionValidation
        Public Enum ArgumentShape
            Generic
            Username
            Password
            Numeric
            Alpha0To9
        End Enum

        Public Shared Function ParseArgument(ByVal sValue As String, ByVal Shape As ArgumentShape, ByVal sDefault As String, ByVal bFlag As Boolean) As String
            Throw New NotImplementedException()
        End Function

        Public Shared Function ParseArgument(ByVal oRequest As System.Web.HttpRequest, ByVal sName As String, ByVal Shape As ArgumentShape, ByVal sDefault As String, ByVal bFlag As Boolean) As String
            Throw New NotImplementedException()
        End Function
    End Class

    Public Class MailFolders
        Public PostofficeRootPath As String = ""

        Public Function InitialiseFolders(ByVal sPostoffice As String, ByVal sMailbox As String, ByVal sPassword As String) As Long
            Throw New NotImplementedException()
        End Function
    End Class

    Public Class Licensing
        Public Shared Function GetProductVersion(ByVal sHost As String) As Long
            Throw New NotImplementedException()
        End Function
    End Class

End Namespace

Namespace CylaTia.Administration.Web
    Public Class IISManagement
        Public Shared Function RegenerateID(ByVal oContext As System.Web.HttpContext) As String
            Throw New NotImplementedException()
        End Function
    End Class
End Namespace
