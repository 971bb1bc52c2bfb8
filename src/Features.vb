' Works out which webmail features, languages, skins, bases and postoffices apply to a site,
' account or mailbox. Most lookups read a tab-separated .TAB file from the mail config directory,
' the application directory or a caller-given path, take the first line that starts with the key,
' and return the text after its first tab. The rest read values under the registry Options key or
' SystemOption settings, at postoffice scope (1) and mailbox scope (2). Site lookups first strip
' any ":port" with RemovePortFromSiteName, so "host" and "host:8080" share one entry. Most public
' methods log START and COMPLETED through LogAction, and on an error they log it and return an
' empty or False result instead of raising.
Imports CylaTia.Administration
Imports System.IO
Imports PriraTo

''' <summary>
''' Shared helpers sit beside instance methods such as AvailableSkins, SkinExists and
''' GetServiceStatus; the class has no fields, so an instance carries no state between calls.
''' </summary>
Public Class Features

    Private Const ForWriting As Short = 2
    Private Const ForReading As Short = 1

    ''' <summary>
    ''' Turns each UTF-16 code unit of strSourceString into its UTF-8 bytes in baDestBuffer, which
    ''' is replaced, and returns the byte count. Each surrogate half is encoded on its own as three
    ''' bytes.
    ''' </summary>
    Private Shared Function ConvertString(ByRef strSourceString As String, _
         ByRef baDestBuffer() As Byte) As Integer

        Dim nLength As Integer
        Dim nCharIndex As Integer
        Dim nCharCode As Integer
        Dim nDestIndex As Integer

        nLength = Len(strSourceString)
        ' An empty string empties the buffer too, so no earlier string's bytes are left in it.
        If (nLength = 0) Then baDestBuffer = New Byte() {} : Return 0

        ReDim baDestBuffer(nLength * 3 - 1)
        nDestIndex = 0

        For nCharIndex = 1 To nLength
            ' The mask keeps the code within 0 to &HFFFF, and the three Case ranges together cover
            ' that whole range.
            nCharCode = AscW(Mid$(strSourceString, nCharIndex, 1)) And &HFFFF
            Select Case nCharCode
                Case 0 To &H7F
                    baDestBuffer(nDestIndex) = nCharCode
                    nDestIndex = nDestIndex + 1
                Case &H80 To &H7FF
                    ' Two-byte form: U+00E9 gives &HE9 \ 64 = 3, Or &HC0 = &HC3, then &HE9 And
                    ' &H3F = &H29, Or &H80 = &HA9, so the bytes are C3 A9.
                    baDestBuffer(nDestIndex) = ((nCharCode \ 64) Or &HC0)
                    baDestBuffer(nDestIndex + 1) = (nCharCode And &H3F) Or &H80
                    nDestIndex = nDestIndex + 2
                Case &H800 To &HFFFF
                    ' Three-byte form: U+20AC gives 2 Or &HE0 = &HE2, then (&H20AC And &HFC0) \ 64
                    ' = 2, Or &H80 = &H82, then &H2C Or &H80 = &HAC, so the bytes are E2 82 AC.
                    baDestBuffer(nDestIndex) = ((nCharCode \ 4096) Or &HE0)
                    baDestBuffer(nDestIndex + 1) = ((nCharCode And &HFC0) \ 64) Or &H80
                    baDestBuffer(nDestIndex + 2) = (nCharCode And &H3F) Or &H80
                    nDestIndex = nDestIndex + 3
            End Select
        Next

        ' Any non-empty input writes at least one byte, so this branch always runs for it,
        ' trimming the buffer to the exact length and returning that count.
        If nDestIndex Then
            ReDim Preserve baDestBuffer(nDestIndex - 1)
            ConvertString = nDestIndex
        End If

    End Function

    ''' <summary>
    ''' Makes one character per byte with Chr, so each multi-byte UTF-8 sequence from ConvertString
    ''' becomes two or three characters; the C3 A9 for U+00E9 comes back as two. Chr maps bytes 128
    ''' to 255 through the current ANSI code page.
    ''' </summary>
    Private Shared Function ConvertBytes(b() As Byte) As String

        Dim n As Integer
        Dim s As String

        s = ""
        ' Errors here are ignored, so a failed conversion is never raised to the caller.
        On Error Resume Next

        For n = 0 To UBound(b)
            s = s & Chr(b(n))
        Next
        ConvertBytes = s

    End Function

    Public Shared Function Enabled(ByVal FeatureName As String, ByVal Account As String, ByVal User As String) As Boolean
        ' Answers whether this feature can be available for the account/user

        Dim nResult As Long

        ' A missing value reads as 0. Only exactly 1 turns the feature on, so a stored 2 gives
        ' False.
        nResult = RegistryAccess.GetRegistryLong("SOFTWARE\cylatia\cylatia\Services\webmail\Options", FeatureName, 0, "")
        If nResult = 1 Then
            Enabled = True
        Else
            Enabled = False
        End If

    End Function

    ''' <summary>
    ''' Builds HTML OPTION elements for a language dropdown from Path\LANGUAGES.TAB, or returns ""
    ''' when the file is absent or cannot be opened.
    ''' </summary>
    Public Overloads Shared Function AvailableLanguages(ByVal HostName As String, ByVal Path As String) As String

        Dim NextLine As String
        Dim steTranslateLine As IO.StreamReader
        Dim nLen As Long
        Dim sOut As String
        Dim sFlagFile As String
        Dim bInclude As Boolean
        Dim sValue As String = ""

        ' defaults
        sOut = "" : NextLine = ""
        sFlagFile = "" : sValue = ""
        Dim b() As Byte = Nothing

        On Error GoTo errorh

        Call LogAction(LogEntryType.Information, "START", "SYSTEM", "NONE", "AvailableLanguages", 0, 0)

        If (File.Exists(Path & "\LANGUAGES.TAB")) Then
            ' From here on errors are skipped, not sent to errorh, so a bad line inside the loop
            ' does not stop the list; only failures before this point reach the handler.
            On Error Resume Next

            steTranslateLine = File.OpenText(Path & "\LANGUAGES.TAB")
            ' A failed OpenText leaves Err set, and the method then returns "" without reading.
            If Err.Number = 0 Then

                Do While steTranslateLine.Peek <> -1
                    NextLine = steTranslateLine.ReadLine
                    ' Item 1 of the tab-split line names the language's folder and item 2 is the
                    ' text shown to the user.
                    sFlagFile = GetListItem(NextLine, vbTab, 1)
                    sValue = GetListItem(NextLine, vbTab, 2)

                    ' b is reused from line to line; an empty second column gives an empty name.
                    nLen = ConvertString(sValue, b)
                    ' After the round trip, each UTF-8 byte of the display name is one character
                    ' in the option text.
                    sValue = ConvertBytes(b)

                    ' validate
                    bInclude = True
                    ' A line is kept only when Path has a subfolder with the same name as its
                    ' first column.
                    If Not Directory.Exists(Path & "\" & sFlagFile) Then
                        bInclude = False
                    End If

                    ' does the file map to a values directory
                    If bInclude Then
                        ' The first kept line is marked SELECTED. For lines "en<TAB>English" and
                        ' "fr<TAB>French" with both folders present, the result is <OPTION
                        ' SELECTED VALUE='en'>English</OPTION><OPTION VALUE='fr'>French</OPTION>.
                        If Len(sOut) > 0 Then
                            sOut = sOut & "<OPTION VALUE='" & sFlagFile & "'>" & sValue & "</OPTION>"
                        Else
                            sOut = "<OPTION SELECTED VALUE='" & sFlagFile & "'>" & sValue & "</OPTION>"
                        End If
                    End If
                Loop
                steTranslateLine.Close()
                AvailableLanguages = sOut
            Else
                AvailableLanguages = ""
            End If
            steTranslateLine = Nothing
        Else
            AvailableLanguages = ""
        End If
        Call LogAction(LogEntryType.Information, "COMPLETED", "SYSTEM", "NONE", "AvailableLanguages", 0, 0)
        Exit Function
errorh:
        ' Errors that occur before the file is opened end up here and give an empty list.
        LogAction("11", "ERROR", "SYSTEM", "NONE", "AvailableLanguages:: (" & Err.Number & ") " & Err.Description, 0, 0)
        On Error Resume Next

        AvailableLanguages = ""

    End Function

    ''' <summary>
    ''' Returns a SortedList of language code to display name read from LANGUAGES.TAB in the
    ''' registry's application directory, or Nothing when that file is missing or cannot be opened.
    ''' </summary>
    Public Overloads Shared Function GetAvailableLangData(Optional ByVal sLangRoot As String = "", Optional ByVal BaseName As String = "") As SortedList

        Dim source As String
        Dim Dest As String
        Dim NextLine As String
        Dim steTranslateLine As IO.StreamReader
        Dim bInclude As Boolean
        Dim nDestIndex As Integer
        Dim sStartup As String = ""
        Dim DataList As SortedList

        Dim baDest() As Byte = Nothing

        ' defaults
        source = "" : Dest = ""
        NextLine = ""
        ' LANGUAGES.TAB and the token maps are always looked up here, whatever sLangRoot is.
        sStartup = RegistryAccess.GetRegistryString("SOFTWARE\CylaTia\CylaTia", "Application Directory", "", "")

        If File.Exists(sStartup & "\LANGUAGES.TAB") Then
            On Error Resume Next

            steTranslateLine = File.OpenText(sStartup & "\LANGUAGES.TAB")
            If Err.Number = 0 And Not steTranslateLine Is Nothing Then

                DataList = New SortedList

                Do While steTranslateLine.Peek <> -1
                    NextLine = steTranslateLine.ReadLine

                    source = GetListItem(NextLine, vbTab, 1)
                    Dest = GetListItem(NextLine, vbTab, 2)

                    ' validate
                    bInclude = True
                    ' With no sLangRoot every line is kept. With a BaseName, the language must
                    ' have a token map, e.g. base "default" and code "en" need
                    ' Webmail-default.net-tokens-en.map.
                    If Len(sLangRoot) > 0 Then
                        ' With a root and no BaseName, the language must have a folder under
                        ' sLangRoot named like its first column.
                        If BaseName = "" Then
                            If Not Directory.Exists(sLangRoot & "\" & source) Then
                                bInclude = False
                            End If
                        Else
                            If Not File.Exists(sStartup & "\Webmail-" & BaseName & ".net-tokens-" & source & ".map") Then
                                bInclude = False
                            End If
                        End If
                    End If

                    If bInclude Then
                        ' Both columns go through the same byte round trip; the key is then
                        ' lowercased, so "EN" is stored as "en".
                        nDestIndex = ConvertString(Dest, baDest)
                        Dest = ConvertBytes(baDest)

                        nDestIndex = ConvertString(source, baDest)
                        source = LCase(ConvertBytes(baDest))

                        ' A code that repeats after lowercasing makes Add throw; On Error Resume
                        ' Next skips it, so the first line for each code wins.
                        DataList.Add(source, Dest)
                    End If
                Loop
                steTranslateLine.Close()
                Return DataList

            End If
        End If

        Return Nothing

    End Function

    ''' <summary>
    ''' Looks up a display name in a list built by GetAvailableLangData. It returns "" for a Nothing
    ''' list, an empty code or an unknown code.
    ''' </summary>
    Public Shared Function GetLangFullName(ByRef LangDataList As SortedList, ByVal LangCode As String) As String

        If IsNothing(LangDataList) Then
            Return ""
        End If
        If String.IsNullOrEmpty(LangCode) Then
            Return ""
        End If

        ' Keys are lowercase, and the default SortedList comparer tells case apart, so "EN" does
        ' not find the entry stored as "en".
        If LangDataList.ContainsKey(LangCode) Then
            Return LangDataList.GetByIndex(LangDataList.IndexOfKey(LangCode))
        Else
            Return ""
        End If

    End Function

    ''' <summary>
    ''' Returns the skin names for Path as a single tab-separated string.
    ''' </summary>
    Public Overloads Function AvailableSkins(ByVal HostName As String, ByVal Path As String, Optional ByVal bMustExist As Boolean = False) As String

        Dim si As DirectoryInfo
        Dim SubDir As DirectoryInfo
        Dim SubList As DirectoryInfo()

        Dim NextLine As String
        Dim sOut As String
        Dim lFile As Long

        On Error GoTo errorh

        Call LogAction(LogEntryType.Information, "START", "SYSTEM", "NONE", "AvailableSkins", 0, 0)

        ' defaults
        sOut = ""

        ' Identify whether the location has skins
        If File.Exists(Path & "\SKINS.TAB") Then

            ' When SKINS.TAB exists it replaces the folder scan entirely, and every line it has,
            ' blank ones included, is joined into the result.
            lFile = FreeFile()
            FileOpen(lFile, Path & "\SKINS.TAB", OpenMode.Input)
            Do While Not EOF(lFile)
                NextLine = LineInput(lFile)
                If Len(sOut) > 0 Then
                    sOut = sOut & vbTab & NextLine
                Else
                    sOut = NextLine
                End If
            Loop
            FileClose(lFile)

        Else

            ' build the list
            si = New DirectoryInfo(Path)
            SubList = si.GetDirectories()
            For Each SubDir In SubList
                ' Folders whose names begin with "_" are left out, so "_shared" never shows up as
                ' a skin.
                If Left(SubDir.Name, 1) <> "_" Then
                    If Len(sOut) > 0 Then
                        sOut = sOut & vbTab & SubDir.Name
                    Else
                        sOut = SubDir.Name
                    End If
                End If
            Next

        End If

        AvailableSkins = sOut
        Call LogAction(LogEntryType.Information, "COMPLETED", "SYSTEM", "NONE", "AvailableSkins", 0, 0)
        Exit Function

errorh:
        ' Any error returns "", even when some names were already collected.
        LogAction("11", "ERROR", "SYSTEM", "NONE", "AvailableSkins:: (" & Err.Number & ") " & Err.Description, 0, 0)
        On Error Resume Next
        AvailableSkins = ""
    End Function

    ''' <summary>
    ''' reads the account settings for a given feature
    ''' </summary>
    ''' <param name="sAccount"></param>
    ''' <param name="sFeatureName"></param>
    ''' <returns>the status of the feature for that specific account. It defaults to False</returns>
    Public Shared Function GetAccountFeatureStatus(ByRef sAccount As String, ByRef sFeatureName As String) As Boolean
        'reads the account settings for a given feature

        Dim osetting As SystemOption

        Try
            osetting = New SystemOption
            Using osetting

                Call LogAction(LogEntryType.Information, "START", "SYSTEM", "NONE", "GetAccountFeatureStatus", 0, 0)

                ' Scope 1 queries the account itself. Only a trimmed value of "1" gives True; an
                ' empty or any other value gives False.
                osetting.Scope = 1
                osetting.Query = sAccount
                osetting.ValueName = sFeatureName
                osetting.GetOption()

                If Trim(osetting.Value) = "1" Then
                    GetAccountFeatureStatus = True
                Else
                    GetAccountFeatureStatus = False
                End If

                Call LogAction(LogEntryType.Information, "COMPLETED", "SYSTEM", "NONE", "GetAccountFeatureStatus", 0, 0)

            End Using ' osetting

        Catch ex As Exception
            ' Any exception from SystemOption gives False after it is logged.
            LogAction("11", "ERROR", "SYSTEM", "NONE", "GetAccountFeatureStatus:: (" & Err.Number & ") " & Err.Description, 0, 0)
            GetAccountFeatureStatus = False
        End Try

    End Function

    ''' <summary>
    ''' Checks whether a mailbox may use a service, first at postoffice level and then at mailbox level.
    ''' </summary>
    ''' <param name="Postoffice">Postoffice</param>
    ''' <param name="Mailbox">Mailbox</param>
    ''' <param name="ServiceName">Service name</param>
    ''' <param name="bDefault">Value returned when no setting is found</param>
    ''' <returns>Return either true or false</returns>
    Public Shared Function HasAccessToService(ByVal Postoffice As String, ByVal Mailbox As String, ByVal ServiceName As String, Optional bDefault As Boolean = True) As Boolean

        Using objSystem As New SystemOption

            Dim bStatus As Boolean = False

            Try
                LogAction(LogEntryType.Information, "START", "SYSTEM", "NONE", "HasAccessToService", 0, 0)

                'Validate postoffice-webmail
                objSystem.Scope = 1
                objSystem.Query = Postoffice
                objSystem.ValueName = ServiceName
                ' The postoffice-level value decides first: empty means no setting, "2" hands the
                ' decision to the mailbox, and anything else is final.
                objSystem.GetOption()

                ' Trimming means " 2 " is treated like "2", and a blank value counts as empty.
                objSystem.Value = Trim(objSystem.Value)
                If Not String.IsNullOrEmpty(objSystem.Value) Then

                    'Check if the status is allowed otherwise go to the account level
                    If objSystem.Value = "2" Then

                        'Validate account-webmail
                        objSystem.Scope = 2
                        ' The mailbox query has the form "Postoffice/Mailbox" at scope 2, and
                        ' ValueName keeps the service name set above. For example, postoffice "2"
                        ' with mailbox " 1 " gives True.
                        objSystem.Query = Postoffice & "/" & Mailbox
                        objSystem.GetOption()

                        objSystem.Value = Trim(objSystem.Value)
                        If Not String.IsNullOrEmpty(objSystem.Value) Then
                            Return (objSystem.Value = "1")
                        Else
                            Return bDefault
                        End If

                    Else
                        ' A postoffice value of "0" gives False without any check at mailbox
                        ' level.
                        Return (objSystem.Value = "1")
                    End If

                Else
                    ' bDefault applies only when nothing is set at the level that decides.
                    Return bDefault
                End If

            Catch ex As Exception
                ' After an exception the function reaches End Function and returns False, whatever
                ' bDefault is.
                LogAction("11", "ERROR", "SYSTEM", "NONE", "HasAccessToService:: (" & ex.Message & ") ", 0, 0)
            End Try

        End Using

    End Function

    ''' <summary>
    ''' checks whether the skin specified is valid or not
    ''' </summary>
    ''' <param name="BaseName"></param>
    ''' <param name="SkinName"></param>
    ''' <returns></returns>
    Public Function SkinExists(ByVal BaseName As String, ByVal SkinName As String) As Boolean

        ' A blank base falls back to the "default" base folder.
        If BaseName = "" Then
            BaseName = "default"
        End If
        If SkinName = "" Then
            BaseName = "default"
        End If

        ' An empty skin name is rejected before any disk access.
        If String.IsNullOrEmpty(SkinName) Then Return False

        Dim sInstallDirectory As String = WebMail.Configuration.GetDLLDirectory()
        ' A skin counts as present when its folder under NetWebMail\<base>\skins holds style.aspx,
        ' or failing that me.css.
        Dim sPath = sInstallDirectory & "\NetWebMail\" & BaseName & "\skins\" & SkinName & "\style.aspx"
        If File.Exists(sPath) Then
            Return True
        End If

        sPath = sInstallDirectory & "\NetWebMail\" & BaseName & "\skins\" & SkinName & "\me.css"
        Return File.Exists(sPath)

    End Function

    Public Shared Function GetSkinCSSFileName() As String
        ' The same file name that SkinExists falls back to when there is no style.aspx.
        Return "me.css"
    End Function

    ''' <summary>
    ''' Return the site skin
    ''' </summary>
    ''' <param name="SiteName"></param>
    ''' <param name="BaseName"></param>
    ''' <returns></returns>
    Public Function GetSiteSkinName(ByVal SiteName As String, Optional ByVal BaseName As String = "") As String

        Dim SkinName As String
        Dim ste As StreamReader
        Dim NextLine As String = ""
        Dim sFileName As String

        On Error GoTo errorh

        Call LogAction(LogEntryType.Information, "START", "SYSTEM", "NONE", "GetSiteSkinName", 0, 0)

        ' Looks up the skin for a site in SITE-SKINS.TAB; an empty site name returns "" before
        ' anything is logged as completed.
        If Len(SiteName) = 0 Then
            Return ""
        End If

        ' re MEC-240
        SiteName = RemovePortFromSiteName(SiteName)

        GetSiteSkinName = ""
        sFileName = Common.GetMailConfigDirectory("") & "\SITE-SKINS.TAB"

        If File.Exists(sFileName) Then

            ste = File.OpenText(sFileName)
            Do While ste.Peek <> -1
                NextLine = ste.ReadLine()
                ' This is a case-insensitive prefix match with no tab required, so site "web" also
                ' matches a line for "webmail". Only the first matching line is used.
                If InStr(1, NextLine, SiteName, CompareMethod.Text) = 1 Then
                    If BaseName <> "" Then
                        ' This is the text after the first tab. A line with no tab makes InStr
                        ' return 0, so Mid starts at 1 and returns the whole line.
                        SkinName = Mid(NextLine, InStr(1, NextLine, vbTab) + 1)
                        ' With a BaseName the skin must exist on disk; if it doesn't, the search
                        ' stops with "" and does not try later lines.
                        If SkinExists(BaseName, SkinName) Then
                            GetSiteSkinName = SkinName
                            Exit Do
                        Else
                            Exit Do
                        End If
                    End If
                    GetSiteSkinName = Mid(NextLine, InStr(1, NextLine, vbTab) + 1)
                    Exit Do
                End If
            Loop
            ste.Close()
            ste = Nothing
        End If

        Call LogAction(LogEntryType.Information, "COMPLETED", "SYSTEM", "NONE", "GetSiteSkinName", 0, 0)

        Exit Function
errorh:
        LogAction("11", "ERROR", "SYSTEM", "NONE", "GetSiteSkinName:: (" & Err.Number & ") " & Err.Description, 0, 0)
        On Error Resume Next
        GetSiteSkinName = ""

    End Function

    Public Function IsRTLLanguage() As String
        ' The same RTL direction attribute text is returned on every call.
        Return " dir=RTL "
    End Function

    ''' <summary>
    ''' Finds a site's language in SITE-LANGUAGE.TAB, falling back to a "default" line and then to
    ''' "EN".
    ''' </summary>
    Public Function GetSiteLanguage(ByVal SiteName As String) As String

        Dim NextLine As String
        Dim sFileName As String
        Dim ste As StreamReader
        Dim source As String
        Dim sDefaultLanguage As String = ""
        Dim sLanguage As String = ""
        On Error GoTo errorh

        Call LogAction(LogEntryType.Information, "START", "SYSTEM", "NONE", "GetSiteLanguage", 0, 0)

        If Len(SiteName) = 0 Then
            Return ""
        End If

        ' re MEC-240
        SiteName = RemovePortFromSiteName(SiteName)

        GetSiteLanguage = ""
        sFileName = Common.GetMailConfigDirectory("") & "\SITE-LANGUAGE.TAB"

        If File.Exists(sFileName) Then

            ste = File.OpenText(sFileName)
            Do While ste.Peek <> -1

                NextLine = ste.ReadLine()
                ' Here the site must be followed by a tab, so the whole first column has to match,
                ' unlike the prefix matches used for skins, bases and postoffices.
                If InStr(1, NextLine, SiteName & vbTab, CompareMethod.Text) = 1 Then
                    sLanguage = Mid(NextLine, InStr(1, NextLine, vbTab) + 1)
                    Exit Do
                Else
                    ' Each "default" line seen before the site's own line overwrites the earlier
                    ' one, so the last such line wins.
                    If InStr(1, NextLine, "default" & vbTab, CompareMethod.Text) = 1 Then
                        sDefaultLanguage = Mid(NextLine, InStr(1, NextLine, vbTab) + 1)
                    End If
                End If
            Loop

            ste.Close()
            ste = Nothing
        End If
        ' The order of choice is the site's line, then the default line, then "EN".
        If sLanguage = "" Then

            If sDefaultLanguage = "" Then
                GetSiteLanguage = "EN"
            Else
                GetSiteLanguage = sDefaultLanguage
            End If

        Else
            GetSiteLanguage = sLanguage
        End If

        Call LogAction(LogEntryType.Information, "COMPLETED", "SYSTEM", "NONE", "GetSiteLanguage", 0, 0)

        Exit Function
errorh:
        LogAction("11", "ERROR", "SYSTEM", "NONE", "GetSiteLanguage:: (" & Err.Number & ") " & Err.Description, 0, 0)
        On Error Resume Next
        GetSiteLanguage = ""

    End Function

    Public Shared Function GetDefaultBaseName(Optional ByRef Request As System.Web.HttpRequest = Nothing) As String
        ' The registry's DefaultBase is used, with "HooDoo" when it is unset.
        GetDefaultBaseName = RegistryAccess.GetRegistryString("SOFTWARE\cylatia\cylatia\Services\webmail\Options", "DefaultBase", "HooDoo", "")

        ' Contains compares case-sensitively. With base "x", the path "/x/login.aspx" keeps "x",
        ' while "/y/login.aspx" gives "Mondo".
        If Request IsNot Nothing AndAlso Not Request.Path.Contains(GetDefaultBaseName) Then
            GetDefaultBaseName = "Mondo"
        End If
    End Function

    ''' <summary>
    ''' Chooses the base for a site. A SITE-BASES.TAB match wins, then the DefaultBase argument,
    ''' then the registry DefaultBase, then "default".
    ''' </summary>
    Public Function GetSiteBaseName(ByVal SiteName As String, Optional ByVal DefaultBase As String = "") As String

        Dim NextLine As String
        Dim sFileName As String
        Dim ste As StreamReader
        Dim sTmpBase As String

        On Error GoTo errorh

        Call LogAction(LogEntryType.Information, "START", "SYSTEM", "NONE", "GetSiteBaseName", 0, 0)

        If Len(SiteName) = 0 Then
            Return ""
        End If

        ' re MEC-240
        SiteName = RemovePortFromSiteName(SiteName)

        If String.IsNullOrEmpty(DefaultBase) Then
            Dim Value As String = RegistryAccess.GetRegistryString("SOFTWARE\cylatia\cylatia\Services\webmail\Options", "DefaultBase", "", "")
            If Len(Value) <= 0 Then
                sTmpBase = "default"
            Else
                sTmpBase = Value
            End If
        Else
            sTmpBase = DefaultBase
        End If

        sFileName = Common.GetMailConfigDirectory("") & "\SITE-BASES.TAB"
        If File.Exists(sFileName) Then

            ste = File.OpenText(sFileName)
            Do While ste.Peek <> -1

                NextLine = ste.ReadLine()
                ' This uses the same case-insensitive prefix match as the skin lookup; the first
                ' matching line overrides the default already chosen.
                If InStr(1, NextLine, SiteName, CompareMethod.Text) = 1 Then
                    sTmpBase = Mid(NextLine, InStr(1, NextLine, vbTab) + 1)
                    Exit Do
                End If
            Loop
            ste.Close()
            ste = Nothing
        End If

        Call LogAction(LogEntryType.Information, "COMPLETED", "SYSTEM", "NONE", "GetSiteBaseName", 0, 0)

        Return sTmpBase

errorh:
        ' Errors still return the base chosen so far rather than "".
        LogAction("11", "ERROR", "SYSTEM", "NONE", "GetSiteBaseName:: (" & Err.Number & ") " & Err.Description, 0, 0)
        On Error Resume Next

        Return sTmpBase
    End Function

    ''' <summary>
    ''' Returns the postoffice mapped to a site in SITE-POSTOFFICE.TAB, or "" when there is no line
    ''' for it or an error occurs.
    ''' </summary>
    Public Shared Function GetSitePostoffice(ByVal SiteName As String) As String

        Dim NextLine As String
        Dim sFileName As String
        Dim ste As StreamReader
        Dim sTmpPO As String = ""

        On Error GoTo errorh

        Call LogAction(LogEntryType.Information, "START", "SYSTEM", "NONE", "GetSitePostoffice", 0, 0)

        If Len(SiteName) = 0 Then
            Return ""
        End If

        ' re MEC-240
        SiteName = RemovePortFromSiteName(SiteName)

        sFileName = Common.GetMailConfigDirectory("") & "\SITE-POSTOFFICE.TAB"
        If File.Exists(sFileName) Then

            ste = File.OpenText(sFileName)
            Do While ste.Peek <> -1

                NextLine = ste.ReadLine()
                If InStr(1, NextLine, SiteName, CompareMethod.Text) = 1 Then
                    sTmpPO = Mid(NextLine, InStr(1, NextLine, vbTab) + 1)
                    Exit Do
                End If
            Loop
            ste.Close()
            ste = Nothing
        End If

        Call LogAction(LogEntryType.Information, "COMPLETED", "SYSTEM", "NONE", "GetSitePostoffice", 0, 0)

        Return sTmpPO

errorh:
        LogAction("11", "ERROR", "SYSTEM", "NONE", "GetSitePostoffice:: (" & Err.Number & ") " & Err.Description, 0, 0)
        On Error Resume Next

        Return ""
    End Function

    ''' <summary>
    ''' Reads a value by key from &lt;sModule&gt;.TAB in the mail config directory; the module name
    ''' "X" reads X.TAB.
    ''' </summary>
    Public Function GetDataElement(ByRef sModule As String, ByRef sKey As String) As String

        Dim NextLine As String
        Dim sFileName As String
        Dim ste As StreamReader

        On Error GoTo errorh

        Call LogAction(LogEntryType.Information, "START", "SYSTEM", "NONE", "GetDataElement", 0, 0)

        ' This is set before the file is read, so a missing file or key gives "".
        GetDataElement = ""
        sFileName = Common.GetMailConfigDirectory("") & "\" & sModule & ".TAB"
        If File.Exists(sFileName) Then

            ste = File.OpenText(sFileName)
            Do While ste.Peek <> -1

                NextLine = ste.ReadLine()

                ' Binary comparison makes this prefix match case-sensitive, unlike the site
                ' lookups.
                If InStr(1, NextLine, sKey, CompareMethod.Binary) = 1 Then
                    GetDataElement = Mid(NextLine, InStr(1, NextLine, vbTab) + 1)
                    Exit Do
                End If
            Loop
            ste.Close()
            ste = Nothing
        End If

        Call LogAction(LogEntryType.Information, "COMPLETED", "SYSTEM", "NONE", "GetDataElement", 0, 0)

        Exit Function
errorh:
        LogAction("11", "ERROR", "SYSTEM", "NONE", "GetDataElement:: (" & Err.Number & ") " & Err.Description, 0, 0)
        On Error Resume Next

    End Function

    ''' <summary>
    ''' Combines three checks: the postoffice record's own status, then the WebMail option for the
    ''' account, then the WebMail option for the mailbox. The result is 1 only when all three allow
    ''' it.
    ''' </summary>
    Public Function GetServiceStatus(ByVal sAccount As String, _
           ByVal sMailbox As String) As Long
        ' Retrieve WebMail service status

        Try
            LogAction(LogEntryType.Information, "START", "SYSTEM", "NONE", "GetServiceStatus", 0, 0)

            ' Check account first
            Using osetting As New SystemOption()
                Using ostatus As New Postoffice
                    With ostatus
                        .Account = ""
                        .Name = sAccount
                        .Status = -1
                        ' GetPostoffice's result is returned as it is unless it is 1, and in that
                        ' case the postoffice's Status takes its place.
                        GetServiceStatus = .GetPostoffice()
                    End With

                    If GetServiceStatus = 1 Then
                        ' Get postoffice status
                        GetServiceStatus = ostatus.Status
                    End If
                End Using

                ' The options are read only when that status is 1; any other status is the final
                ' result.
                If GetServiceStatus = 1 Then

                    osetting.Scope = 1
                    osetting.Query = sAccount
                    osetting.ValueName = "WebMail"
                    ' When GetOption does not report 1, no setting is taken from it and the
                    ' service stays on; a setting that is found must read "1".
                    If osetting.GetOption() <> 1 Then
                        GetServiceStatus = 1
                    ElseIf Trim(osetting.Value) = "1" Then
                        GetServiceStatus = 1
                    Else
                        GetServiceStatus = 0
                    End If

                    ' Check Account Status
                    If GetServiceStatus = 1 Then
                        osetting.Scope = 2
                        osetting.Query = sAccount & "/" & sMailbox
                        osetting.ValueName = "WebMail"
                        ' The mailbox level can only switch the service off. With the account
                        ' option absent and mailbox "0" the result is 0, and with mailbox "1" it
                        ' stays 1.
                        If osetting.GetOption() <> 1 Then
                            GetServiceStatus = 1
                        ElseIf Trim(osetting.Value) <> "1" Then
                            GetServiceStatus = 0
                        End If
                    End If

                End If

            End Using

            LogAction(LogEntryType.Information, "COMPLETED", "SYSTEM", "NONE", "GetServiceStatus", 0, 0)

        Catch ex As Exception
            ' Any exception makes the result 0.
            LogAction("11", "ERROR", "SYSTEM", "NONE", "GetServiceStatus:: (" & Err.Number & ") " & Err.Description, 0, 0)
            GetServiceStatus = 0
        End Try

    End Function

    ''' <summary>
    ''' Cuts a site name at its first colon, so "host:8080" becomes "host". A name with no colon, or
    ''' an empty name, is returned unchanged.
    ''' </summary>
    Private Shared Function RemovePortFromSiteName(ByVal siteName As String) As String

        On Error GoTo errorh

        Call LogAction(LogEntryType.Information, "START", "SYSTEM", "NONE", "RemovePortFromSiteName", 0, 0)

        Dim lPort As Long
        Dim sSiteName As String


        lPort = InStr(1, siteName, ":")
        If lPort > 0 Then
            sSiteName = Left(siteName, lPort - 1)
        Else
            sSiteName = siteName
        End If

        RemovePortFromSiteName = sSiteName


        Call LogAction(LogEntryType.Information, "COMPLETED", "SYSTEM", "NONE", "RemovePortFromSiteName", 0, 0)
        Exit Function
errorh:
        LogAction("11", "ERROR", "SYSTEM", "NONE", "RemovePortFromSiteName:: (" & Err.Number & ") " & Err.Description, 0, 0)

        On Error Resume Next
    End Function

End Class
