Imports CylaTia.Administration

''' <summary>
''' Shared lookups of web-client settings. They read registry values for logging and SMTP, and
''' per-mailbox options stored as system options keyed "postoffice/mailbox". Several getters map "0"
''' and "1" to False and True and fall back when nothing is stored.
''' </summary>
Public Class Options
    ''' <summary>
    ''' Registry root for the two cached getters below. Changing it only affects values not yet
    ''' cached.
    ''' </summary>
    Public Shared CylaTiaRegRoot As String = "SOFTWARE\CylaTia\CylaTia"
    ''' <summary>
    ''' -1 means not read yet. Once read, the value is kept for the life of the application domain.
    ''' </summary>
    Public Shared _RequestLogging As Integer = -1
    ''' <summary>
    ''' Empty means not read yet, so an empty result causes the registry to be asked again on the
    ''' next call.
    ''' </summary>
    Public Shared _DebugLogDirectory As String = ""

    ''' <summary>
    ''' Reads "Request Logging" once, passing 0 as the default argument. A stored -1 would be
    ''' re-read on every call, since -1 is the unread marker.
    ''' </summary>
    Public Shared Function GetRequestLogging() As Integer
        If _RequestLogging = -1 Then
            _RequestLogging = RegistryAccess.GetRegistryLong(Options.CylaTiaRegRoot & "\Services\Webmail", "Request Logging", 0, "")
        End If
        Return _RequestLogging
    End Function

    ''' <summary>
    ''' Passes the process's current directory as the default argument.
    ''' </summary>
    Public Shared Function GetDebugLogDirectory() As String
        If String.IsNullOrEmpty(_DebugLogDirectory) Then
            _DebugLogDirectory = RegistryAccess.GetRegistryString(CylaTia.Options.CylaTiaRegRoot, "Debug Log File Directory", System.Environment.CurrentDirectory, "")
        End If
        Return _DebugLogDirectory
    End Function

    Public Function GetSMTPBadMailAddress() As String

        Dim sValue As String

        ' On Error Resume Next means a failing read returns Nothing rather than throwing.
        On Error Resume Next

        sValue = RegistryAccess.GetRegistryString("SOFTWARE\cylatia\cylatia\connectors\smtp", "Bad Mail Notification Sender Address", "", "")

        Return sValue

    End Function


    ''' <summary>
    ''' CStr converts the value, then HtmlEncode escapes characters such as &lt; and &amp; for
    ''' writing into a page.
    ''' </summary>
    Public Shared Function WriteSetting(ByVal Server As System.Web.HttpServerUtility, ByVal sSettingValue As Object) As String

        Return Server.HtmlEncode(CStr(sSettingValue))

    End Function

    ' User options...

    Public Shared Function UserCanConfigureGreyListing(ByVal sAccount As String, ByVal sUsername As String) As Boolean

        ' The result stays False unless the registry greylisting value is 2 and the account's
        ' option is "2" or empty. Errors are skipped, which leaves False.
        Dim lGrey As Integer = 0
        Dim sSO As String

        On Error Resume Next

        lGrey = RegistryAccess.GetRegistryLong("SOFTWARE\cylatia\cylatia\Connectors\SMTP", "Greylist IPAddresses", 0, "")

        If (lGrey = 2) Then

            ' Get this mailboxes grey listing options...
            sSO = SystemOption.GetSystemOption(1, sAccount, "SMTP-GreyListing", "", "", Nothing)

            ' A value other than "1", "2" or empty leaves the result False.
            If (sSO = "1") Then

                ' No grey listing for this user...
                UserCanConfigureGreyListing = False

            ElseIf (sSO = "2" Or sSO = "") Then

                ' 2 Means smart mode
                UserCanConfigureGreyListing = True

            End If

        End If

    End Function

    ''' <summary>
    ''' Permission keyed by postoffice/user: "0" denies, "1" allows, and no stored value allows. Any
    ''' other stored value leaves the default result False.
    ''' </summary>
    Public Shared Function CanSend(ByVal sPostoffice As String, ByVal sUsername As String) As Boolean

        Dim sSO As String

        sSO = SystemOption.GetSystemOption(2, sPostoffice & "/" & sUsername, "Webmail-Priv-CanSend", "", "", Nothing)


        If (Len(sSO) > 0) Then

            If (sSO = "0") Then
                CanSend = False
            ElseIf (sSO = "1") Then
                CanSend = True
            End If

        Else
            ' Not logged, so by default they send.
            CanSend = True
        End If

    End Function

    ''' <summary>
    ''' Same rule as CanSend, applied to the password-change option.
    ''' </summary>
    Public Shared Function CanChangePassword(ByVal sPostoffice As String, ByVal sUsername As String) As Boolean

        Dim sSO As String

        sSO = SystemOption.GetSystemOption(2, sPostoffice & "/" & sUsername, "Webmail-Priv-CanChangePassword", "", "", Nothing)


        If (Len(sSO) > 0) Then

            If (sSO = "0") Then
                CanChangePassword = False
            ElseIf (sSO = "1") Then
                CanChangePassword = True
            End If

        Else
            CanChangePassword = True
        End If

    End Function

    ''' <summary>
    ''' Same rule again, applied to the auto-responder option.
    ''' </summary>
    Public Shared Function CanConfigureAutoResponder(ByVal sPostoffice As String, ByVal sUsername As String) As Boolean

        Dim sSO As String

        sSO = SystemOption.GetSystemOption(2, sPostoffice & "/" & sUsername, "Webmail-Priv-CanConfigureAutoResponder", "", "", Nothing)


        If (Len(sSO) > 0) Then

            If (sSO = "0") Then
                CanConfigureAutoResponder = False
            ElseIf (sSO = "1") Then
                CanConfigureAutoResponder = True
            End If

        Else
            CanConfigureAutoResponder = True
        End If

    End Function

    ''' <summary>
    ''' Tries three sources in turn: the ReplyAddress option, then the source address of the first
    ''' address map pointing at "[SF:postoffice/user]", then the SMTP bad-mail sender from the
    ''' registry. On Error Resume Next lets a failing step fall through to the next.
    ''' </summary>
    Public Shared Function GetReplyAddress(ByVal Postoffice As String, ByVal User As String) As String
        Dim lResult As Long
        Dim sSO As String

        On Error Resume Next

        sSO = SystemOption.GetSystemOption(2, Postoffice & "/" & User, "ReplyAddress", "", "", Nothing)

        If (Len(sSO) = 0) Then
            '  If not, look up the address map 
            Using oAM As New AddressMap

                With oAM
                    .Account = Postoffice
                    .DestinationAddress = "[SF:" & Postoffice & "/" & User & "]"
                    .SourceAddress = ""
                    .Scope = ""
                    .Status = -1

                    lResult = .FindFirstAddressMap

                    ' Only a result of 1 is taken as found.
                    If (lResult = 1) Then
                        sSO = Common.StripAddress(.SourceAddress)
                    End If

                End With

            End Using

            If (Len(sSO) = 0) Then
                ' Just get the post office one configured for bad mail
                sSO = RegistryAccess.GetRegistryString("SOFTWARE\cylatia\cylatia\connectors\smtp", "Bad Mail Notification Sender Address", "", "")
            End If


        End If


        Return sSO

    End Function

    ''' <summary>
    ''' Returns the stored option first, then the application default if non-empty, then
    ''' sDefaultVal. With nothing stored, app default "x" and default "y", the result is "x".
    ''' </summary>
    Public Shared Function GetSingleUserOptionValue(ByVal sAccount As String, ByVal sUser As String, ByVal sOptionName As String, ByVal sDefaultVal As String, Optional ByVal sAppDefaultVal As String = "") As String
        Dim sSO As String

        sSO = SystemOption.GetSystemOption(2, sAccount & "/" & sUser, sOptionName, "", "", Nothing)

        If (Len(sSO) > 0) Then
            Return sSO
        Else
            ' If an application value was passed in, return that
            ' Otherwise, return the standard default value
            If (Len(sAppDefaultVal) > 0) Then
                Return sAppDefaultVal
            Else
                Return sDefaultVal
            End If
        End If

    End Function

    ''' <summary>
    ''' Only a stored "1" returns True; empty or any other value gives False.
    ''' </summary>
    Public Shared Function IsDemoAccount(ByVal MailboxName As String, ByVal Postoffice As String) As Boolean

        Dim sSO As String

        sSO = SystemOption.GetSystemOption(2, Postoffice & "/" & MailboxName, "Webmail-IsDemoAccount", "", "", Nothing)


        If (Len(sSO) > 0) Then

            If (sSO = "0") Then
                IsDemoAccount = False
            ElseIf (sSO = "1") Then
                IsDemoAccount = True
            End If

        Else
            Return False
        End If


    End Function

    ''' <summary>
    ''' Text that is not numeric, overflows Integer, or lies outside 2 to 76 falls back to 12. "14"
    ''' gives 14, while "1" and "80" give 12. "1e20" passes IsNumeric but overflows in CInt, and the
    ''' Catch absorbs that.
    ''' </summary>
    Public Shared Function GetEditorFontSize(ByVal Postoffice As String, ByVal UserName As String, Optional ByRef oSO As SystemOption = Nothing) As Integer

        Dim FontSize As Integer = 12
        Dim FontSizeText As String

        FontSizeText = Administration.Options.GetMailboxOption(oSO, Postoffice, UserName, "WebMail-EditorFontSize", "", False)

        If (IsNumeric(FontSizeText)) Then
            Try
                FontSize = CInt(FontSizeText)
            Catch ex As Exception

            End Try

        End If

        If (FontSize <= 1 Or FontSize > 76) Then
            FontSize = 12
        End If

        Return FontSize

    End Function 'GetEditorFontSize

    ''' <summary>
    ''' Returns the stored font name, or empty when none is set.
    ''' </summary>
    Public Shared Function GetEditorFont(ByVal Postoffice As String, ByVal UserName As String, Optional ByRef oSO As SystemOption = Nothing) As String

        Dim FontName As String = ""
        Dim FontNameText As String

        FontNameText = Administration.Options.GetMailboxOption(oSO, Postoffice, UserName, "WebMail-EditorFont", "", False)

        If (Not String.IsNullOrEmpty(FontNameText)) Then
            FontName = FontNameText
        End If

        Return FontName

    End Function 'GetEditorFont

    ''' <summary>
    ''' A stored mailbox value decides first: "1" is True and any other text is False. With none
    ''' stored, the deletion-mode option decides: 1 is True, 0 is False, and any other value leaves
    ''' False.
    ''' </summary>
    Public Shared Function UseDeletedItemsFolder(ByVal Postoffice As String, ByVal UserName As String) As Boolean

        Dim DeletedItemsText As String
        Dim OptionValue As Integer

        ' from the administration option global 'Delete Message Completely, 1=yes, 0=no'
        DeletedItemsText = SystemOption.GetSystemOption(2, Postoffice & "/" & UserName, "WebMail-UseDeletedItemsFolder", "", "", Nothing)

        If (Len(DeletedItemsText) > 0) Then

            Return (DeletedItemsText = "1")
        Else

            OptionValue = Administration.Options.GetOptionValue("Message Deletion Mode", Postoffice, UserName, 0, "WebMail", -1, Nothing)

            If (OptionValue = 1) Then
                Return True
            ElseIf (OptionValue = 0) Then
                Return False
            End If
        End If

    End Function

End Class
