' Stand-in for the mail server's .NET API, written from the callers in src/: logins, two-factor
' keys, audit and action logs, sessions and language tokens.
Namespace CylaTia.Administration

    Public Enum LogEntryType
        Information = 12
        SystemLogin = 20
    End Enum

    Public Enum LoginResultCodes
        ME_LOGIN_OK = 0
        ME_LOGIN_KEY_REQUIRED = 1
        ME_LOGIN_KEY_INVALID = 2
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
        Public LastSuccessfulLogin As Long = -1
        Public LoginAttempts As Long = -1

        ' The search of FindFirstLogin and the row FindNextLogin goes on after.
        Private oSearch As String()
        Private nNext As Integer

        ' 1 when an enabled row has this user name (case aside) and exactly this password.
        Public Function ValidateLogin() As Long
            Dim oRow As String() = FindRow("LOGINS", UserName)
            If oRow Is Nothing OrElse Col(oRow, 1) <> Password OrElse Col(oRow, 5) <> "1" Then Return 0
            Fill(oRow)
            Return 1
        End Function

        ' 1 when a row has this user name; no password check.
        Public Function GetLogin() As Long
            Dim oRow As String() = FindRow("LOGINS", UserName)
            If oRow Is Nothing Then Return 0
            Fill(oRow)
            Return 1
        End Function

        ' The first row matching the fields that are set ("" and -1 match any value).
        Public Function FindFirstLogin() As Long
            oSearch = {TableRecord.Key(UserName), TableRecord.Key(Password), TableRecord.Key(Account), TableRecord.Key(Rights),
                       TableRecord.Key(Description), TableRecord.Key(Status), TableRecord.Key(LastSuccessfulLogin), TableRecord.Key(LoginAttempts)}
            nNext = 0
            Return FindNextLogin()
        End Function

        Public Function FindNextLogin() As Long
            If oSearch Is Nothing Then Return 0
            Dim oRows As List(Of String()) = ReadRows("LOGINS")
            For i As Integer = nNext To oRows.Count - 1
                If Matches(oRows(i), oSearch) Then
                    nNext = i + 1
                    Fill(oRows(i))
                    Return 1
                End If
            Next
            nNext = oRows.Count
            Return 0
        End Function

        ' 0 when the user name is empty or already taken.
        Public Function AddLogin() As Long
            If String.IsNullOrEmpty(UserName) OrElse FindRow("LOGINS", UserName) IsNot Nothing Then Return 0
            Dim oRows As List(Of String()) = ReadRows("LOGINS")
            oRows.Add({UserName, Password, Account, Rights, Description, CStr(Status), CStr(LastSuccessfulLogin), CStr(LoginAttempts)})
            WriteRows("LOGINS", oRows)
            Return 1
        End Function

        Public Function RemoveLogin() As Long
            Dim oRows As List(Of String()) = ReadRows("LOGINS")
            If oRows.RemoveAll(Function(r) Matches(r, {UserName})) = 0 Then Return 0
            WriteRows("LOGINS", oRows)
            Return 1
        End Function

        ' Changes the row of UserName; an empty string or -1 keeps a column. The table keeps no
        ' time of the last attempt.
        Public Function EditLogin(ByVal NewUserName As String, ByVal NewStatus As Long, ByVal NewPassword As String, ByVal NewAccount As String, ByVal NewDescription As String, ByVal NewLoginAttempts As Long, ByVal NewLastAttempt As Long, ByVal NewLastSuccessfulLogin As Long, ByVal NewRights As String) As Long
            Dim oRows As List(Of String()) = ReadRows("LOGINS")
            Dim n As Integer = oRows.FindIndex(Function(r) Matches(r, {UserName}))
            If n < 0 Then Return 0
            Dim oRow As String() = oRows(n)
            ReDim Preserve oRow(7)
            Dim oNew As Object() = {NewUserName, NewPassword, NewAccount, NewRights, NewDescription, NewStatus, NewLastSuccessfulLogin, NewLoginAttempts}
            For i As Integer = 0 To 7
                If oNew(i) IsNot Nothing AndAlso CStr(oNew(i)) <> "" AndAlso CStr(oNew(i)) <> "-1" Then oRow(i) = CStr(oNew(i))
                If oRow(i) Is Nothing Then oRow(i) = ""
            Next
            oRows(n) = oRow
            WriteRows("LOGINS", oRows)
            Fill(oRow)
            Return 1
        End Function

        Private Sub Fill(ByVal oRow As String())
            UserName = Col(oRow, 0) : Password = Col(oRow, 1) : Account = Col(oRow, 2) : Rights = Col(oRow, 3)
            Description = Col(oRow, 4) : Status = Val(Col(oRow, 5)) : LastSuccessfulLogin = Val(Col(oRow, 6)) : LoginAttempts = Val(Col(oRow, 7))
        End Sub

        ' Two-factor sign-in is on when the mailbox option TwoFactorLogin is "1". While it is on, a
        ' key is needed (True, with the prompt and a failure code) until the key given equals the
        ' one GenerateLoginKey kept; that key is then used up.
        Public Shared Function RequireTwoFactorKey(ByVal sMailbox As String, ByVal sPostoffice As String, ByVal sKey As String, ByVal sCountry As String, ByVal sIPAddress As String, ByVal oResult As LoginResult, ByVal x As Object) As Boolean
            If oResult Is Nothing Then oResult = New LoginResult()
            oResult.bPromptForKey = False
            oResult.FailureCode = LoginResultCodes.ME_LOGIN_OK
            If Trim(SystemOption.GetSystemOption(2, sPostoffice & "/" & sMailbox, "TwoFactorLogin", "", "", Nothing)) <> "1" Then Return False

            Dim sKeyFile As String = LoginKeyFile(sMailbox, sPostoffice)
            If Not String.IsNullOrEmpty(sKey) AndAlso File.Exists(sKeyFile) AndAlso File.ReadAllText(sKeyFile).Trim() = sKey.Trim() Then
                File.Delete(sKeyFile)
                Return False
            End If

            oResult.bPromptForKey = True
            oResult.FailureCode = If(String.IsNullOrEmpty(sKey), LoginResultCodes.ME_LOGIN_KEY_REQUIRED, LoginResultCodes.ME_LOGIN_KEY_INVALID)
            Return True
        End Function

        ' LOGIN.KEY in the mailbox's folder.
        Friend Shared Function LoginKeyFile(ByVal sMailbox As String, ByVal sPostoffice As String) As String
            Return Common.GetFolderPath(Common.GetPostofficeRoot(sPostoffice), sMailbox, "LOGIN.KEY")
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Module modLogin
        ' Makes a new six-digit key and keeps it in the mailbox's folder (sending it is the mail
        ' server's part).
        Public Function GenerateLoginKey(ByVal sMailbox As String, ByVal sPostoffice As String, ByVal bSend As Boolean) As Long
            Dim oBytes(3) As Byte
            Using oRandom As New System.Security.Cryptography.RNGCryptoServiceProvider()
                oRandom.GetBytes(oBytes)
            End Using
            Dim sKeyFile As String = Login.LoginKeyFile(sMailbox, sPostoffice)
            Directory.CreateDirectory(Path.GetDirectoryName(sKeyFile))
            File.WriteAllText(sKeyFile, (BitConverter.ToUInt32(oBytes, 0) Mod 1000000UI).ToString("000000"))
            Return 1
        End Function

        ' "jo@ExamplePO" gives "jo".
        Public Function GetMailboxID(ByVal sUserName As String) As String
            Return sUserName.Split("@"c)(0)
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
        ' A line in ACCESS.LOG of the configuration directory.
        Public Sub RecordEntry(ByVal sAccount As String, ByVal sMailbox As String, ByVal sCountry As String, ByVal sIPAddress As String, ByVal sService As String)
            AppendLog("ACCESS.LOG", {sAccount, sMailbox, sCountry, sIPAddress, sService})
        End Sub

        ' A line in AUDIT.LOG of the configuration directory.
        Public Sub AuditEntry(ByVal lType As Long, ByVal sAccount As String, ByVal sMailbox As String, ByVal sDescription As String, ByVal a As Long, ByVal b As Long)
            AppendLog("AUDIT.LOG", {CStr(lType), sAccount, sMailbox, sDescription, CStr(a), CStr(b)})
        End Sub

        Private Sub AppendLog(ByVal sFile As String, ByVal sFields As String())
            File.AppendAllText(Path.Combine(GetMailConfigDirectory(""), sFile), Now.ToString("s") & ControlChars.Tab & String.Join(ControlChars.Tab, sFields) & vbCrLf)
        End Sub
    End Module

    ' A token map: a "token TAB text" line per token. The (application, language) form names
    ' <Application Directory>\<application>-Mondo.net-tokens-<language>.map, and a change of
    ' sCurrentLanguage loads that language's map.
    Public Class LanguageTokens
        Public LanguageManager As Object
        Public sCurrentLanguage As String = ""

        Private sApplication As String
        Private sLoadedLanguage As String
        Private oTokens As New Dictionary(Of String, String)

        Public Sub New(ByVal sFile As String, ByVal bFlag As Boolean)
            Load(sFile)
        End Sub

        Public Sub New(ByVal sApplication As String, ByVal sLanguage As String, ByVal bFlag As Boolean)
            Me.sApplication = sApplication
            sCurrentLanguage = sLanguage
            LoadLanguage()
        End Sub

        Private Sub LoadLanguage()
            sLoadedLanguage = sCurrentLanguage
            Load(RegistryAccess.GetRegistryString(regkey_CylaTia, regkey_ApplicationDirectory, "", "") & "\" & sApplication & "-Mondo.net-tokens-" & sCurrentLanguage & ".map")
        End Sub

        Private Sub Load(ByVal sFile As String)
            oTokens.Clear()
            If Not File.Exists(sFile) Then Return
            For Each sLine As String In File.ReadAllLines(sFile)
                Dim n As Integer = sLine.IndexOf(ControlChars.Tab)
                If n > 0 Then oTokens(sLine.Substring(0, n)) = sLine.Substring(n + 1)
            Next
        End Sub

        ' "" for a token the map lacks.
        Public Function GetTokenValue(ByVal sToken As String, ByVal bUseDefault As Boolean) As String
            If sApplication IsNot Nothing AndAlso sCurrentLanguage <> sLoadedLanguage Then LoadLanguage()
            Dim sValue As String = Nothing
            If sToken IsNot Nothing AndAlso oTokens.TryGetValue(sToken, sValue) Then Return sValue
            Return ""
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

        ' The value when it fits the shape (any value is a generic one or a password), else the
        ' default; a missing or empty value fits none.
        Public Shared Function ParseArgument(ByVal sValue As String, ByVal Shape As ArgumentShape, ByVal sDefault As String, ByVal bFlag As Boolean) As String
            If String.IsNullOrEmpty(sValue) Then Return sDefault
            Dim sPattern As String
            Select Case Shape
                Case ArgumentShape.Username : sPattern = "^[\w.@+-]+$"
                Case ArgumentShape.Numeric : sPattern = "^-?\d+(\.\d+)?$"
                Case ArgumentShape.Alpha0To9 : sPattern = "^[A-Za-z0-9]+$"
                Case Else : Return sValue
            End Select
            If System.Text.RegularExpressions.Regex.IsMatch(sValue, sPattern) Then Return sValue
            Return sDefault
        End Function

        ' The request's argument of that name (query string, form, cookies or server variables).
        Public Shared Function ParseArgument(ByVal oRequest As System.Web.HttpRequest, ByVal sName As String, ByVal Shape As ArgumentShape, ByVal sDefault As String, ByVal bFlag As Boolean) As String
            Return ParseArgument(oRequest(sName), Shape, sDefault, bFlag)
        End Function
    End Class

    Public Class MailFolders
        Public PostofficeRootPath As String = ""

        ' Creates the mailbox's folders that are missing under the postoffice root.
        Public Function InitialiseFolders(ByVal sPostoffice As String, ByVal sMailbox As String, ByVal sPassword As String) As Long
            PostofficeRootPath = Common.GetPostofficeRoot(sPostoffice)
            For Each sFolder As String In {"Inbox", "Drafts", "Sent Items", "Deleted Items", "Calendar", "Contacts"}
                Directory.CreateDirectory(Common.GetFolderPath(PostofficeRootPath, sMailbox, sFolder))
            Next
            Return 1
        End Function
    End Class

End Namespace

Namespace CylaTia.Administration.Web
    Public Class IISManagement
        ' A new session key, made by ASP.NET's session id manager.
        Public Shared Function RegenerateID(ByVal oContext As System.Web.HttpContext) As String
            Return New System.Web.SessionState.SessionIDManager().CreateSessionID(oContext)
        End Function
    End Class
End Namespace
