Imports System.Web
Imports CylaTia.Administration

''' <summary>
''' One persisted login token, kept as one XML file per token in the mailbox's Tokens folder.
''' </summary>
Public Class WebSecurityToken

    Public Property Postoffice As String
    Public Property Mailbox As String
    Private _Token As String

    Public Property Token As String

        Get

            ' The token is created on first read, so the value PersistToken uses for the file name
            ' is the same value IssueToken returns.
            If String.IsNullOrEmpty(_Token) Then
                _Token = GenerateUniqueToken(Postoffice, Mailbox, UserHostAddress)
            End If

            Return _Token
        End Get

        Set(value As String)
            _Token = value
        End Set

    End Property

    Public Property UserHostAddress As String

    Public Sub New(Mailbox As String, Postoffice As String, UserHostAddress As String)
        Me.Mailbox = Mailbox
        Me.Postoffice = Postoffice
        Me.UserHostAddress = UserHostAddress
    End Sub

    ''' <summary>
    ''' XmlSerializer needs a public parameterless constructor to rebuild a token from its file in
    ''' GetToken.
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' A GUID in "N" format is 32 hex digits with no hyphens or dots, so it always passes
    ''' IsPathSegment.
    ''' </summary>
    Private Shared Function GenerateUniqueToken(postoffice As String, mailbox As String, UserHostAddress As String) As String
        Return System.Guid.NewGuid.ToString("N")
    End Function

End Class

Public Class WebSecurityTokenRepository


    ''' <summary>
    ''' Issue a new token and store
    ''' </summary>
    Public Function IssueToken(Mailbox As String, Postoffice As String, UserHostAddress As String) As String

        Dim oNewToken As New WebSecurityToken(Mailbox, Postoffice, UserHostAddress)

        PersistToken(oNewToken)

        Return oNewToken.Token

    End Function

    Public Function ValidateToken(Token As String, Mailbox As String, Postoffice As String, UserHostAddress As String) As Boolean

        If Not (IsPathSegment(Token) AndAlso IsPathSegment(Mailbox) AndAlso IsPathSegment(Postoffice)) Then
            Return False
        End If

        ' Expired files are deleted before the lookup, so a token last written more than 336 hours
        ' ago fails even if the browser still sends it.
        HouseKeeping(Mailbox, Postoffice)

        Dim bValid As Boolean = False

        Dim oToken As WebSecurityToken = GetToken(Token, Mailbox, Postoffice)

        ' A stored token is valid only for the exact host address it was issued to.
        If Not oToken Is Nothing Then

            ' validate that the host address is the same
            bValid = oToken.UserHostAddress = UserHostAddress


        End If

        Return bValid

    End Function

    ''' <summary>
    ''' Returns 1 when the delete succeeds, 2 when the token file does not exist and 0 on any failure,
    ''' including ArgumentException for an invalid token, mailbox or postoffice.
    ''' </summary>
    Public Shared Function DiscardToken(Token As String, Mailbox As String, Postoffice As String) As Int32

        DiscardToken = 1 ' Completed

        Try
            ' Get token
            Dim oTokenFile As IO.FileInfo = GetTokenFile(Token, Mailbox, Postoffice)

            ' Delete does nothing for a missing file, so a missing token is told here.
            If Not oTokenFile.Exists Then Return 2
            oTokenFile.Delete()

        Catch NotFound As System.IO.FileNotFoundException
            DiscardToken = 2 ' Not found

        Catch Under As UnauthorizedAccessException
            DiscardToken = 0

        Catch ex As Exception
            DiscardToken = 0

        End Try

    End Function


#Region "Token storage"

    ''' <summary>
    ''' Scan tokens and remove the old ones
    ''' </summary>
    Private Sub HouseKeeping(Mailbox As String, Postoffice As String)

        Dim oTokenDir As IO.DirectoryInfo = GetTokenDirectory(Mailbox, Postoffice)

        If oTokenDir.Exists Then

            Dim files() As IO.FileInfo = oTokenDir.GetFiles

            For Each tokenFile As IO.FileInfo In files

                ' Each file has its own Try, so one locked or unreadable file does not stop the
                ' scan.
                Try

                    Dim fileName As String = tokenFile.FullName
                    Dim lastWrite As Date = IO.File.GetLastWriteTime(fileName)

                    ' 24 * 14 = 336 hours, matching the 14-day cookie. DateDiff counts hour
                    ' boundaries crossed since the last write, which is the issue time because a
                    ' token file is written only when issued.
                    If DateAndTime.DateDiff(DateInterval.Hour, lastWrite, DateAndTime.Now) > 24 * 14 Then

                        Try

                            ' remove expired token 
                            IO.File.Delete(fileName)
                        Catch ex As Exception
                        End Try


                    End If

                Catch ex As Exception

                End Try

            Next

        End If

    End Sub


    Private Function GetToken(Token As String, Mailbox As String, Postoffice As String) As WebSecurityToken

        Dim oToken As WebSecurityToken = Nothing

        Dim x As New System.Xml.Serialization.XmlSerializer(GetType(WebSecurityToken))
        Dim sFile As System.IO.FileInfo = GetTokenFile(Token, Mailbox, Postoffice)

        ' No file gives Nothing; a file that cannot be deserialized throws to the caller.
        If sFile.Exists Then

            Using FS As System.IO.FileStream = sFile.OpenRead
                oToken = x.Deserialize(FS)
            End Using

        End If

        Return oToken

    End Function

    Private Sub PersistToken(oToken As WebSecurityToken)

        Dim xs As New System.Xml.Serialization.XmlSerializer(GetType(WebSecurityToken))
        Dim TokenFileNameInfo As System.IO.FileInfo = GetTokenFile(oToken.Token, oToken.Mailbox, oToken.Postoffice)

        ' The folder must exist before Open; FileMode.Create overwrites a file of the same name.
        TokenFileNameInfo.Directory.Create()
        Using FS As System.IO.FileStream = TokenFileNameInfo.Open(IO.FileMode.Create)

            xs.Serialize(FS, oToken)

        End Using
    End Sub

    ''' <summary>
    ''' Null or empty counts as valid. Names made only of dots and spaces, such as "..", and names
    ''' holding characters invalid in file names, such as "\" (named itself: Mono's list lacks it), are
    ''' rejected so each value stays one folder level.
    ''' </summary>
    Private Shared Function IsPathSegment(Value As String) As Boolean

        If String.IsNullOrEmpty(Value) Then Return True
        If Value.Trim("."c, " "c).Length = 0 Then Return False
        Return Value.IndexOfAny(IO.Path.GetInvalidFileNameChars()) < 0 AndAlso Not Value.Contains("\")

    End Function

    Private Shared Function GetTokenFile(Token As String, Mailbox As String, Postoffice As String) As IO.FileInfo

        If Not IsPathSegment(Token) Then
            Throw New ArgumentException("Invalid token.", "Token")
        End If

        Return New System.IO.FileInfo(String.Format("{0}\{1}.xml", GetTokenDirectory(Mailbox, Postoffice, True).FullName, Token))

    End Function

    Private Shared Function GetTokenDirectory(Mailbox As String, Postoffice As String,
                                               Optional CreateIfRequired As Boolean = True) As IO.DirectoryInfo
        If Not IsPathSegment(Mailbox) Then
            Throw New ArgumentException("Invalid mailbox.", "Mailbox")
        End If

        If Not IsPathSegment(Postoffice) Then
            Throw New ArgumentException("Invalid postoffice.", "Postoffice")
        End If

        ' Gives config directory\Postoffices\<postoffice>\mailboxes\<mailbox>\Tokens.
        Dim sDir As String = String.Format("{0}\Postoffices\{1}\mailboxes\{2}\Tokens", modConfig.GetMailConfigDirectory(""), Postoffice, Mailbox)

        If CreateIfRequired Then
            If Not FileOrDirectoryExists(sDir) Then

                ' Create the directory

                IO.Directory.CreateDirectory(sDir)

            End If

        End If

        Return New System.IO.DirectoryInfo(sDir)

    End Function

#End Region

#Region "Helper functions"


    ''' <summary>
    ''' A function intended to be called after successful authentication
    ''' </summary>
    Public Shared Sub PersistLogin(Context As HttpContext, Username As String, Postoffice As String, Mailbox As String)

        ' Any failure, such as an invalid mailbox, leaves the login working but without a
        ' persistent cookie.
        Try

            ' The cookie holds Username, Postoffice, Mailbox and Token as sub-values; HttpOnly
            ' keeps it out of reach of page script.
            Dim PersistentLoginCookie As New HttpCookie("AuthenticationToken")
            PersistentLoginCookie.HttpOnly = True

            PersistentLoginCookie.Values.Add("Username", Username)
            PersistentLoginCookie.Values.Add("Postoffice", Postoffice)
            PersistentLoginCookie.Values.Add("Mailbox", Mailbox)

            Dim oRepo As New WebSecurityTokenRepository
            Dim sToken As String = oRepo.IssueToken(Mailbox, Postoffice, Context.Request.UserHostAddress)

            PersistentLoginCookie.Values.Add("Token", sToken)

            PersistentLoginCookie.Expires = Date.Now.AddDays(14) ' 2 weeks

            Context.Response.Cookies.Add(PersistentLoginCookie)

        Catch ex As Exception
            ' couldn't persist the cookie!

        End Try

    End Sub

    ''' <summary>
    ''' Only the passed cookie object is changed here; ClearPeristentLogin adds the expired
    ''' replacement to the response.
    ''' </summary>
    Public Shared Sub DiscardSecurityToken(PersistentLoginCookie As HttpCookie)

        If PersistentLoginCookie IsNot Nothing Then

            ' Issue a repository to discard this token

            ' We do not remove the whole folder, as there is likely to be multiple tokens persisted

            DiscardToken(PersistentLoginCookie.Values("Token"),
                         PersistentLoginCookie.Values("Mailbox"),
                         PersistentLoginCookie.Values("Postoffice"))

            ' and we expire the browser cookie, too
            PersistentLoginCookie.Expires = Date.Now

        End If

    End Sub

    Public Shared Sub ClearPeristentLogin(Context As HttpContext, Optional bDiscardToken As Boolean = True)

        If bDiscardToken Then
            ' Attempt to remove the roaming login token from the server
            Dim PersistentLoginCookie As HttpCookie = Context.Request.Cookies("AuthenticationToken")

            If PersistentLoginCookie IsNot Nothing Then

                DiscardSecurityToken(PersistentLoginCookie)

            End If
        End If

        ' delete the old cookie on the user host
        Dim PersistentLoginCookieDelete As New HttpCookie("AuthenticationToken")

        ' The browser drops a cookie of the same name sent with blank values and an expiry of now.
        PersistentLoginCookieDelete.Values.Add("Username", "")
        PersistentLoginCookieDelete.Values.Add("Postoffice", "")
        PersistentLoginCookieDelete.Values.Add("Mailbox", "")

        PersistentLoginCookieDelete.Expires = Date.Now

        Context.Response.Cookies.Add(PersistentLoginCookieDelete)

    End Sub

#End Region

End Class
