' Gathers helpers for the web pages: script versions read once from the registry and cached,
' service status, storage filenames and message uploads, user time zones, charset choices,
' touch-client detection, and the skin and toolbar choices. Touch detection is layered: the
' context and request overloads find a user agent, preferring one stored in session by
' SetUserAgent over the request header. The string overload then does the matching, and
' UseSummaryToolBar builds on it. The three version fields are shared by every caller in the
' process and stay empty until first read.
Imports System.Web
Imports CylaTia.Store
Imports CylaTia.MIME
Imports CylaTia.Administration
Imports System.ServiceProcess
Imports Newtonsoft.Json
Imports System.Web.UI
Imports System.Web.UI.WebControls

Namespace Web
Public Class Utilities

    ''' <summary>
    ''' Each of these three fields caches one registry value; an empty string means "not read yet",
    ''' so a blank registry value is read again on every call.
    ''' </summary>
    Private Shared _MobileSiteJQueryVersion As String = ""
    Private Shared _MobileSiteJQueryMigrateVersion As String = ""
    Private Shared _JQueryMobileVersion As String = ""

    ''' <summary>
    ''' Returns the cached value and reads the registry only while the cache is empty.
    ''' </summary>
    Public Shared Function MobileSiteJQueryVersion() As String

        If String.IsNullOrEmpty(_MobileSiteJQueryVersion) Then
            _MobileSiteJQueryVersion = CylaTia.Administration.RegistryAccess.GetRegistryString("SOFTWARE\CylaTia\CylaTia\Services\Mobile\Options", "JQueryVersion", "3.6.0", "")
        End If

        Return _MobileSiteJQueryVersion
    End Function

    ''' <summary>
    ''' Same caching pattern as MobileSiteJQueryVersion, on its own field.
    ''' </summary>
    Public Shared Function MobileSiteJQueryMigrateVersion() As String

        If String.IsNullOrEmpty(_MobileSiteJQueryMigrateVersion) Then
            _MobileSiteJQueryMigrateVersion = CylaTia.Administration.RegistryAccess.GetRegistryString("SOFTWARE\CylaTia\CylaTia\Services\Mobile\Options", "JQueryMigrateVersion", "3.3.2", "")
        End If

        Return _MobileSiteJQueryMigrateVersion
    End Function

    ''' <summary>
    ''' Only a jQuery version starting with "3" gets the migrate script tag, built from
    ''' MobileSiteJQueryMigrateVersion. A version starting with any other character yields an empty
    ''' string.
    ''' </summary>
    Public Shared Function MobileSiteQueryMigrateInclude() As String
        Dim sMigrateName As String = MobileSiteJQueryVersion()
        If sMigrateName.StartsWith("3") Then
            Return "<script src=""Scripts/jquery-migrate-" + MobileSiteJQueryMigrateVersion() + ".min.js""></script>"
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Same caching pattern as MobileSiteJQueryVersion, on its own field.
    ''' </summary>
    Public Shared Function JQueryMobileVersion() As String

        If String.IsNullOrEmpty(_JQueryMobileVersion) Then
            _JQueryMobileVersion = CylaTia.Administration.RegistryAccess.GetRegistryString("SOFTWARE\CylaTia\CylaTia\Services\Mobile\Options", "JQueryMobileVersion", "1.4.5", "")
        End If

        Return _JQueryMobileVersion
    End Function

    ''' <summary>
    ''' Any exception while creating the controller or reading its status, such as a name not
    ''' installed on the machine, returns bDefaultState, which is True unless the caller passes
    ''' otherwise. A stopped, paused or pending service returns False.
    ''' </summary>
    Public Shared Function ServiceIsRunning(ByVal sServiceName As String, Optional ByVal bDefaultState As Boolean = True) As Boolean
        Dim oServiceController As ServiceController

        Try
            oServiceController = New ServiceController(sServiceName)
            Using oServiceController
                Return (oServiceController.Status = ServiceControllerStatus.Running)
            End Using

        Catch ex As Exception
            Return bDefaultState
        End Try
    End Function

    ''' <summary>
    ''' Delegates to the shared encoder, passing a double quote as its second argument.
    ''' </summary>
    Public Shared Function EncodeJsString(s As String) As String
        Return PriraTo.TransferEncoding.EncodeJsString(s, """")
    End Function

    ''' <summary>
    ''' Keeps the extension and sanitises the stem. It then cuts the stem so that stem plus
    ''' extension stays below maxLen, and picks a numbered variant if the name already exists in
    ''' path. With the default 64 and ".pdf", maxLen drops to 60 and the stem is cut to 59
    ''' characters.
    ''' </summary>
    Public Function ConvertFileStorageFilename(ByVal filename As String, ByVal path As String, Optional ByVal maxLen As Integer = 64) As String

        ' This function creates a valid, unique filename which may be used for file storage
        Dim fn As String = ""
        Dim c As Char
        Dim ext As String
        Dim newfn As String
        Dim fc As Integer
        Dim i As Integer
        Dim stripped As String

        ' Take the file extension first so we always have it
        ext = If(filename.Contains("."), filename.Substring(filename.LastIndexOf(".")), "")
        maxLen = maxLen - ext.Length

        ' Strip out any illegal characters
        stripped = filename.Substring(0, filename.Length - ext.Length)

        ' Char.IsLetterOrDigit also accepts non-ASCII letters, so they are kept. Dots, slashes and
        ' other punctuation each become one "_", which leaves the stem length unchanged.
        For i = 0 To stripped.Length - 1
            c = stripped(i)
            If Char.IsLetterOrDigit(c) Or c = " " Then
                fn = fn + c
            Else
                fn = fn + "_"
            End If
        Next

        ' trim filename to the maximum allowed length
        If maxLen - 1 < fn.Length Then
            fn = fn.Substring(0, maxLen - 1)
        End If

        ' Existence is tested by joining path and name with a backslash, so path is expected
        ' without a trailing separator.
        If System.IO.File.Exists(path & "\" & fn & ext) Then
            ' our stripped file name is already in use, we need to make up a new name
            fc = 0
            Do
                fc = fc + 1
                ' Each pass rebuilds from the original fn and overwrites its last 1+digits
                ' characters with "_" and the counter, so the name keeps its length:
                ' "report_final" with ".pdf" gives "report_fin_1.pdf", and at ten
                ' "report_fi_10.pdf". A stem no longer than that is replaced whole: "a" gives "_1".
                newfn = fn.Remove(Math.Max(0, fn.Length - 1 - fc.ToString.Length)) + "_" + CStr(fc) + ext
            Loop While System.IO.File.Exists(path & "\" & newfn)
            fn = newfn
        Else
            fn = fn + ext
        End If
        Return fn

    End Function

    ''' <summary>
    ''' Uploads a posted file into a mailbox folder. A MailMessage built from the arguments serves
    ''' only to validate the folder names; the file is then saved in the folder's physical path and
    ''' the index cache is told of the new item. Returns False when validation or FileSave fails.
    ''' Password is used only for the index update.
    ''' </summary>
    Public Function UploadItem(ByRef oFileUploader As System.Web.UI.HtmlControls.HtmlInputFile, ByVal Postoffice As String, ByVal UserName As String, ByVal Password As String, ByVal RelativeFolderPath As String, ByVal MessageID As String) As Boolean

        ' This subroutine uploads a message item
        Dim MAIFileName As String
        Dim RootPath As String = Common.GetPostofficeRoot(Postoffice)

        Dim Msg = New CylaTia.Messages.MailMessage With {
                    .MessageID = MessageID,
                    .Postoffice = Postoffice,
                    .UserName = UserName,
                    .RelativeFolderPath = RelativeFolderPath,
                    .PostofficeRootPath = RootPath
                }
        If Msg.ValidFolderNames() Then
            ' FileName keeps the client's original name, while InternalFileName gets a fresh value
            ' from getGUID between "_" and ".MAI".
            Dim oFileUpload As New FileUpload With {
                .FileName = oFileUploader.PostedFile.FileName,
                .InternalFileName = "_" & getGUID() & ".MAI"
            }
            Dim StoreFolders As New Store.StoreFolders()
            oFileUpload.Path = StoreFolders.GetPhysicalPath(RelativeFolderPath, UserName, Postoffice)
            MAIFileName = ""
            If (oFileUpload.FileSave(oFileUploader, oFileUpload, MAIFileName)) Then
                ' The index cache is updated only after a successful save, under the name held in
                ' MAIFileName once FileSave returns.
                Store.UpdateIndexCache(Postoffice, UserName, Password, RelativeFolderPath, "ITEM-ADD", MAIFileName, "", "WEBMAIL")
                Return True
            End If
        End If

        Return False
    End Function

    ''' <summary>
    ''' Returns Nothing when the mailbox has no stored time zone; otherwise the ID is resolved
    ''' through GetTimeZonebyID. Using disposes the Mailbox on both paths, including the early
    ''' Return.
    ''' </summary>
    Public Shared Function GetUserTimeZone(ByVal sMailbox As String, ByVal sPostoffice As String) As CylaTia.Administration.InteropTimeZoneInfo
        Using oMbox As New Mailbox()
            GetUserTimeZone = Nothing
            oMbox.Postoffice = sPostoffice
            oMbox.Mailbox = sMailbox
            Dim sTimeZone = oMbox.GetTimeZone()
            If Not String.IsNullOrEmpty(sTimeZone) Then
                Return CylaTia.Administration.GetTimeZonebyID(sTimeZone)
            End If
        End Using
    End Function

    ''' <summary>
    ''' Appends to whatever items the list already holds, so calling it twice on one control
    ''' duplicates every entry. Each item's text is the label shown and its value is the charset
    ''' name.
    ''' </summary>
    Public Function FillCharsetList(ByRef dlCharSet As System.Web.UI.WebControls.DropDownList) As Long

        dlCharSet.Items.Add(New ListItem("ASCII", "US-ASCII"))
        dlCharSet.Items.Add(New ListItem("UTF-8", "UTF-8"))

        dlCharSet.Items.Add(New ListItem("Traditional Chinese (Big-5)", "Big5"))
        dlCharSet.Items.Add(New ListItem("Chinese (Simplified GB)", "GB2312"))
        dlCharSet.Items.Add(New ListItem("CNS 11643 plane 1", "x-cns11643-1"))
        dlCharSet.Items.Add(New ListItem("CNS 11643 plane 2", "x-cns11643-2"))

        dlCharSet.Items.Add(New ListItem("CP 1250 (Windows Latin-2)", "windows-1250"))
        dlCharSet.Items.Add(New ListItem("CP 1251 (Windows Cyrillic)", "windows-1251"))
        dlCharSet.Items.Add(New ListItem("CP 1252 (Windows Latin-1)", "windows-1252"))
        dlCharSet.Items.Add(New ListItem("CP 1257 (Windows BalticRim)", "windows-1257"))
        dlCharSet.Items.Add(New ListItem("CP 1258 (Windows Vietnamese)", "windows-1258"))

        dlCharSet.Items.Add(New ListItem("CP 437", "cp437"))
        dlCharSet.Items.Add(New ListItem("CP 850 (DOS Latin-1)", "cp850"))
        dlCharSet.Items.Add(New ListItem("CP 864 (DOS Arabic)", "cp864"))
        dlCharSet.Items.Add(New ListItem("CP 866", "cp866"))
        dlCharSet.Items.Add(New ListItem("CP 874", "cp874"))

        dlCharSet.Items.Add(New ListItem("EUC-JP", "EUC-JP"))
        dlCharSet.Items.Add(New ListItem("EUC-KR", "EUC-KR"))
        dlCharSet.Items.Add(New ListItem("EUC-TW", "X-EUC-TW"))

        dlCharSet.Items.Add(New ListItem("Greek CCITT", "greek-ccitt"))

        dlCharSet.Items.Add(New ListItem("HZ", "HZ-GB-2312"))
        dlCharSet.Items.Add(New ListItem("ISO 2022-JP (""JIS"")", "ISO-2022-JP"))
        dlCharSet.Items.Add(New ListItem("ISO 2022-KR (""KSC"")", "ISO-2022-KR"))
        dlCharSet.Items.Add(New ListItem("ISO 5428", "ISO_5428"))

        dlCharSet.Items.Add(New ListItem("ISO 8859-1 (Latin-1)", "ISO-8859-1"))
        dlCharSet.Items.Add(New ListItem("ISO 8859-2 (Latin-2)", "ISO-8859-2"))
        dlCharSet.Items.Add(New ListItem("ISO 8859-3 (Latin-3)", "ISO-8859-3"))
        dlCharSet.Items.Add(New ListItem("ISO 8859-4 (Latin-4)", "ISO-8859-4"))
        dlCharSet.Items.Add(New ListItem("ISO 8859-5 (Cyrillic)", "ISO-8859-5"))
        dlCharSet.Items.Add(New ListItem("ISO 8859-6 (arabic)", "ISO-8859-6"))
        dlCharSet.Items.Add(New ListItem("ISO 8859-7 (Greek)", "ISO-8859-7"))
        dlCharSet.Items.Add(New ListItem("ISO 8859-8 (Hebrew)", "ISO-8859-8"))
        dlCharSet.Items.Add(New ListItem("ISO 8859-9 (Latin-5)", "ISO-8859-9"))
        dlCharSet.Items.Add(New ListItem("ISO-8859-15 (Latin 9)", "ISO-8859-15"))

        dlCharSet.Items.Add(New ListItem("KOI8-R", "KOI8-R"))

        dlCharSet.Items.Add(New ListItem("Mac OS Arabic", "x-mac-arabic"))
        dlCharSet.Items.Add(New ListItem("Mac OS Croatian", "x-mac-croatian"))
        dlCharSet.Items.Add(New ListItem("Mac OS Cyrillic", "x-mac-cyrillic"))
        dlCharSet.Items.Add(New ListItem("Mac OS Farsi", "x-mac-farsi"))
        dlCharSet.Items.Add(New ListItem("Mac OS Greek", "x-mac-greek"))
        dlCharSet.Items.Add(New ListItem("Mac OS Hebrew", "x-mac-hebrew"))
        dlCharSet.Items.Add(New ListItem("Mac OS Icelandic", "x-mac-icelandic"))
        dlCharSet.Items.Add(New ListItem("Mac OS Latin-1", "x-mac-latin1"))
        dlCharSet.Items.Add(New ListItem("Mac OS Roman", "mac"))
        dlCharSet.Items.Add(New ListItem("Mac OS Romanian", "x-mac-romanian"))
        dlCharSet.Items.Add(New ListItem("Mac OS Thai", "x-mac-thai"))
        dlCharSet.Items.Add(New ListItem("Mac OS Turkish", "x-mac-turkish"))
        dlCharSet.Items.Add(New ListItem("Mac OS Ukrainian", "x-mac-ukrainian"))
        dlCharSet.Items.Add(New ListItem("Mac Romanian", "x-mac-centraleurroman"))

        dlCharSet.Items.Add(New ListItem("Shift-JIS", "Shift_JIS"))
        dlCharSet.Items.Add(New ListItem("Thai", "tis-620"))
        dlCharSet.Items.Add(New ListItem("VISCII", "VISCII"))
        dlCharSet.Items.Add(New ListItem("Windows Arabic", "windows-1256"))
        dlCharSet.Items.Add(New ListItem("Windows Greek", "windows-1253"))
        dlCharSet.Items.Add(New ListItem("Windows Hebrew", "windows-1255"))
        dlCharSet.Items.Add(New ListItem("Windows Thai", "windows-874"))
        dlCharSet.Items.Add(New ListItem("Windows Turkish", "windows-1254"))


    End Function

    ''' <summary>
    ''' Goes through the request/session overload, so a user agent stored in session wins over the
    ''' request header.
    ''' </summary>
    Public Shared Function IsTouchClient(ByVal Context As System.Web.HttpContext) As Boolean
        Return IsTouchClient(Context.Request, Context.Session)
    End Function

    Public Shared Function IsTouchClient(sUserAgent As String) As Boolean

        ' Upper-casing makes the substring checks case-insensitive, so any agent containing one of
        ' these tokens counts as touch. No agent at all counts as none of them.
        sUserAgent = If(sUserAgent, "").ToUpperInvariant()

        If sUserAgent.Contains("IPHONE") Then
            Return True
        End If

        If sUserAgent.Contains("IPOD") Then
            Return True
        End If

        If sUserAgent.Contains("IPAD") Then
            Return True
        End If

        If sUserAgent.Contains("ANDROID") Then
            Return True
        End If

        If sUserAgent.Contains("WINDOWS PHONE OS") Then
            Return True
        End If

        If sUserAgent.Contains("XBOX") Then
            Return True
        End If
        Return False

    End Function
    ''' <summary>
    ''' Stores the override read by the request/session overload. Storing Nothing or an empty string
    ''' makes detection fall back to the request's own header.
    ''' </summary>
    Public Shared Sub SetUserAgent(Session As System.Web.SessionState.HttpSessionState, sUserAgent As String)
        Session("USER_AGENT") = sUserAgent
    End Sub

    Public Shared Function IsTouchClient(ByVal Request As System.Web.HttpRequest, ByVal Session As System.Web.SessionState.HttpSessionState) As Boolean

        Dim sUserAgent As String = Session("USER_AGENT")
        If Not String.IsNullOrEmpty(sUserAgent) Then
            Return IsTouchClient(sUserAgent)
        End If
        Return IsTouchClient(Request)

    End Function

    Public Shared Function IsTouchClient(ByVal Request As System.Web.HttpRequest) As Boolean
        Return IsTouchClient(Request.ServerVariables("HTTP_USER_AGENT"))
    End Function

    ''' <summary>
    ''' Session "skin" holds a folder path ending in "/", and "me.css" is appended to test the
    ''' stylesheet. The skin is reset when that path lacks "/&lt;sBaseName&gt;/" (compared
    ''' upper-case) or the file is missing on disk. With "/webmail" and the default base, it becomes
    ''' "/webmail/Mondo/skins/Mondo/". A missing session value gives just "me.css", which fails the
    ''' first test.
    ''' </summary>
    Public Shared Sub EnsureValidSkin(ByRef oContext As HttpContext, sVirtualDirName As String, Optional sBaseName As String = "Mondo")

        Dim oStoreUtils As New Store.StoreUtilities()

        Dim sCurrentSkin As String = oContext.Session("skin") & "me.css"


        ' Or, not OrElse, evaluates both sides, so MapPath and the file check run even when the
        ' name test already failed.
        If Not UCase(sCurrentSkin).Contains("/" & sBaseName.ToUpper & "/") Or Not oStoreUtils.FileExists(oContext.Server.MapPath(sCurrentSkin)) Then
            oContext.Session("skin") = sVirtualDirName & "/" & sBaseName & "/skins/" & sBaseName & "/"
        End If

    End Sub

    ''' <summary>
    ''' Touch clients always get the summary toolbar. Otherwise a product version above 9 reads the
    ''' SmallButtons registry mode, and older versions use mode 3. Mode 0 means never and 1 means
    ''' always. Mode 2 follows the WebMail-SmallButtons option of the session's AUTH_ACCOUNT, where
    ''' "1" means yes, and 3 follows touch detection. Any other mode leaves the Select without a
    ''' Return, giving False.
    ''' </summary>
    Public Shared Function UseSummaryToolBar(ByVal Request As HttpRequest, ByVal oSession As System.Web.SessionState.HttpSessionState) As Boolean

        If IsTouchClient(Request, oSession) Then
            Return True
        End If

        Dim iAlwaysSmall As Integer = 0

        If CylaTia.Administration.Licensing.GetProductVersion("") > 9 Then
            iAlwaysSmall = RegistryAccess.GetRegistryLong("SOFTWARE\CylaTia\CylaTia\Services\WebMail\Options", "SmallButtons", 1, "")
        Else
            iAlwaysSmall = 3
        End If

        Select Case iAlwaysSmall
            Case 0
                Return False
            Case 1
                Return True
            Case 2
                Return CylaTia.Administration.SystemOption.GetSystemOption("1", oSession("AUTH_ACCOUNT"), "WebMail-SmallButtons", "1", "", Nothing) = "1"
            Case 3
                Return IsTouchClient(Request, oSession)
        End Select

    End Function


End Class
End Namespace
