' Holds a mail user's mailbox, postoffice and login details, builds a network credential from
' them, and writes per-user request logs. Credentials and GetPassword read the same private name
' and password fields that SetCredentials and the properties write. LogTransaction is shared and
' takes the user as an argument. It builds a per-user folder under the debug log directory and
' checks both the folder and the file path with IsWithinFolder before writing.
Imports System.Web
Namespace Clients.Web
<Serializable()> _
Public Class User
    Private _Mailbox As String
    Private _Password As String
    Private _UserName As String
    Private _Postoffice As String


    Public Enum AuthenticatedSources
        Internal
        Facebook
    End Enum
    ''' <summary>
    ''' Credentials reads this to decide whether an empty password is acceptable; only Internal
    ''' users need one.
    ''' </summary>
    Public AuthenticatedSource As AuthenticatedSources = AuthenticatedSources.Internal

    <System.Xml.Serialization.XmlIgnore()> _
    Public ReadOnly Property Credentials() As System.Net.NetworkCredential
        Get
            ' Example: UserName "u1" with an empty password gives Nothing for an Internal user but
            ' a credential with an empty password for a Facebook user.
            If String.IsNullOrEmpty(_UserName) Then Return Nothing
            If String.IsNullOrEmpty(_Password) And AuthenticatedSource = User.AuthenticatedSources.Internal Then Return Nothing
            Return New System.Net.NetworkCredential(_UserName, Password)
        End Get
    End Property

    Public Sub New()

    End Sub

    Public Sub New(sMailbox As String, sPostoffice As String)
        Mailbox = sMailbox
        Postoffice = sPostoffice
    End Sub

    Public Function SetCredentials(sUserName As String, sPassword As String) As Boolean
        _UserName = sUserName
        _Password = sPassword
        Return True
    End Function

    Public Property Mailbox() As String
        Set(ByVal Value As String)
            _Mailbox = Value
        End Set
        Get
            Return _Mailbox
        End Get
    End Property

    Public Property Password() As String
        Set(ByVal Value As String)
            _Password = Value
        End Set
        Get
            Return _Password
        End Get
    End Property
    Public Property UserName() As String
        Set(ByVal Value As String)
            _UserName = Value
        End Set
        Get
            Return _UserName
        End Get
    End Property

    Public Property Postoffice() As String
        Set(ByVal Value As String)
            _Postoffice = Value
        End Set
        Get
            Return _Postoffice
        End Get
    End Property

    Public Function GetPassword() As String
        Dim sPassword As String = ""
        ' Credentials is Nothing when the user name is missing or an Internal user has no
        ' password, so in those cases the Password property is returned directly.
        If Not Me.Credentials Is Nothing Then
            sPassword = Me.Credentials.Password
        Else
            sPassword = Me.Password
        End If

        Return sPassword
    End Function


    Public Shared Sub LogTransaction(sOut As String, Optional oUser As User = Nothing, Optional sRequestId As String = "", Optional sActivity As String = "Request", Optional FileExtension As String = ".xml", Optional bLogUserInFileName As Boolean = True)
        ' Logging runs only when the option is exactly 1 and a user is given; any failure below,
        ' including a missing user name, is swallowed so the caller never sees a logging error.
        If Options.GetRequestLogging <> 1 OrElse oUser Is Nothing Then Exit Sub
        Try
            Dim sPath As String = Options.GetDebugLogDirectory
            sPath = sPath & "\WebMail"
            System.IO.Directory.CreateDirectory(sPath)
            Dim sLogRoot As String = sPath

            Dim sFolderName As String = oUser.UserName
            If Not sFolderName.Contains("@") AndAlso Not String.IsNullOrEmpty(oUser.Postoffice) Then sPath &= "\" & oUser.UserName & "@" & oUser.Postoffice Else sPath &= "\" & oUser.UserName

            If Not IsWithinFolder(sLogRoot, sPath) Then Exit Sub
            System.IO.Directory.CreateDirectory(sPath)


            ' Names follow RequestId-Mailbox-Activity plus the extension, e.g.
            ' "42-box-Request.xml"; calls with the same parts append to one file.
            Dim sFilename As String = sRequestId & "-"
            If bLogUserInFileName Then sFilename &= oUser.Mailbox & "-"
            sFilename &= sActivity & FileExtension
            If Not IsWithinFolder(sPath, sPath & "\" & sFilename) Then Exit Sub
            System.IO.File.AppendAllText(sPath & "\" & sFilename, sOut)

        Catch ex As Exception
        End Try
    End Sub

    Private Shared Function IsWithinFolder(sFolder As String, sTarget As String) As Boolean
        ' The trailing separator (\, or / under Mono) stops a sibling such as WebMail2 from passing
        ' as a prefix of WebMail. Case is ignored, as in Windows paths.
        Dim sBase As String = System.IO.Path.GetFullPath(sFolder).TrimEnd(System.IO.Path.DirectorySeparatorChar) & System.IO.Path.DirectorySeparatorChar
        ' GetFullPath resolves ".." first, so a user name such as "..\x" lands outside the root
        ' and fails the check.
        Return System.IO.Path.GetFullPath(sTarget).StartsWith(sBase, StringComparison.OrdinalIgnoreCase)
    End Function
End Class
End Namespace
