Namespace MailboxContact
''' <summary>
''' Fields left Nothing are skipped by SetContactProperties, so only the fields that are set
''' overwrite stored contact values.
''' </summary>
Public Class ContactProperties
    ''' <summary>
    ''' Each field maps to one store property written by SetContactProperties, and Nothing is the
    ''' marker for "leave this property as stored", so "" and Nothing mean different things: ""
    ''' overwrites with empty text.
    ''' </summary>
    Public sFirstName As String = Nothing
    Public sMiddleName As String = Nothing
    Public sLastName As String = Nothing
    Public sFullName As String = Nothing
    Public sTitle As String = Nothing
    Public sNickName As String = Nothing
    Public sEmail As String = Nothing
    Public sEmailWork As String = Nothing
    Public sEmailOther As String = Nothing
    Public sSuffixName As String = Nothing
    Public sPhoneW As String = Nothing
    Public sPhoneH As String = Nothing
    Public sPhoneM As String = Nothing
    Public sBusiness As String = Nothing
    Public sDepartment As String = Nothing
    Public sJobTitle As String = Nothing
    Public sNote As String = Nothing
    Public sPublish As String = Nothing
    Public sSensitivity As String = Nothing
    ''' <summary>
    ''' These ten address fields have no initializer, but a String field still starts as Nothing, so
    ''' they are skipped by SetContactProperties just like the explicitly initialised fields.
    ''' </summary>
    Public sStreetAddress As String
    Public sPostalCode As String
    Public sLocality As String
    Public sCountry As String
    Public sProvince As String
    Public sHomeStreetAddress As String
    Public sHomePostalCode As String
    Public sHomeLocality As String
    Public sHomeCountry As String
    Public sHomeProvince As String
    Public sOtherStreetAddress As String = Nothing
    Public sOtherPostalCode As String = Nothing
    Public sOtherLocality As String = Nothing
    Public sOtherCountry As String = Nothing
    Public sOtherProvince As String = Nothing
    Public sAssistant As String = Nothing
    Public sHomePage As String = Nothing
    Public sPhoneF As String = Nothing
    Public sPhoneP As String = Nothing
    Public sIM As String = Nothing
    ''' <summary>
    ''' Kept as text here; it is split and turned into a DateTime only when SetContactProperties
    ''' writes it.
    ''' </summary>
    Public sBirthday As String = Nothing
    ''' <summary>
    ''' A bare file name, not a path: GetPhotoData looks for it in the user's FILEROOT folder, reads
    ''' it as base64 and deletes it.
    ''' </summary>
    Public sPhotoFileName As String = Nothing




    ''' <summary>
    ''' Most text fields are MIME header encoded as UTF-8. Email addresses, note, publish,
    ''' sensitivity, birthday and photo name are copied as posted, and each is Nothing when its form
    ''' key is absent.
    ''' </summary>
    Public Function SetFromCollection(ByRef oItems As System.Collections.Specialized.NameValueCollection) As Boolean

        ' NameValueCollection returns Nothing for a missing key and joins repeated keys with
        ' commas, so a form posting FirstName twice as "Ann" and "Bo" yields "Ann,Bo" before
        ' encoding.
        Me.sFirstName = PriraTo.TransferEncoding.EncodeMIMEHeader(oItems("FirstName"), "UTF-8", False, False)
        Me.sMiddleName = PriraTo.TransferEncoding.EncodeMIMEHeader(oItems("MiddleName"), "UTF-8", False, False)
        Me.sLastName = PriraTo.TransferEncoding.EncodeMIMEHeader(oItems("LastName"), "UTF-8", False, False)
        Me.sFullName = PriraTo.TransferEncoding.EncodeMIMEHeader(oItems("FullName"), "UTF-8", False, False)
        Me.sTitle = PriraTo.TransferEncoding.EncodeMIMEHeader(oItems("Title"), "UTF-8", False, False)
        Me.sNickName = PriraTo.TransferEncoding.EncodeMIMEHeader(oItems("NickName"), "UTF-8", False, False)
        ' The email fields are stored without header encoding, so non-ASCII characters reach the
        ' store unchanged.
        Me.sEmail = oItems("Email")
        Me.sEmailWork = oItems("EmailWork")
        Me.sEmailOther = oItems("EmailOther")
        Me.sSuffixName = PriraTo.TransferEncoding.EncodeMIMEHeader(oItems("Suffix"), "UTF-8", False, False)

        Me.sPhoneW = PriraTo.TransferEncoding.EncodeMIMEHeader(oItems("PhoneW"), "UTF-8", False, False)
        Me.sPhoneH = PriraTo.TransferEncoding.EncodeMIMEHeader(oItems("PhoneH"), "UTF-8", False, False)
        Me.sPhoneM = PriraTo.TransferEncoding.EncodeMIMEHeader(oItems("PhoneM"), "UTF-8", False, False)

        Me.sBusiness = PriraTo.TransferEncoding.EncodeMIMEHeader(oItems("Business"), "UTF-8", False, False)
        Me.sDepartment = PriraTo.TransferEncoding.EncodeMIMEHeader(oItems("Department"), "UTF-8", False, False)
        Me.sJobTitle = PriraTo.TransferEncoding.EncodeMIMEHeader(oItems("JobTitle"), "UTF-8", False, False)

        ' Note, publish and sensitivity are copied as posted, the same as the email fields.
        Me.sNote = oItems("Note")
        Me.sPublish = oItems("Publish")
        Me.sSensitivity = oItems("Sensitivity")

        ' Business address block. SetContactProperties writes each of these to a PR_* property
        ' without the HOME_ or OTHER_ prefix.
        Me.sStreetAddress = PriraTo.TransferEncoding.EncodeMIMEHeader(oItems("StreetAddress"), "UTF-8", False, False)
        Me.sPostalCode = PriraTo.TransferEncoding.EncodeMIMEHeader(oItems("PostalCode"), "UTF-8", False, False)
        Me.sLocality = PriraTo.TransferEncoding.EncodeMIMEHeader(oItems("Locality"), "UTF-8", False, False)
        Me.sCountry = PriraTo.TransferEncoding.EncodeMIMEHeader(oItems("Country"), "UTF-8", False, False)
        Me.sProvince = PriraTo.TransferEncoding.EncodeMIMEHeader(oItems("Province"), "UTF-8", False, False)

        Me.sHomeStreetAddress = PriraTo.TransferEncoding.EncodeMIMEHeader(oItems("HomeStreetAddress"), "UTF-8", False, False)
        Me.sHomePostalCode = PriraTo.TransferEncoding.EncodeMIMEHeader(oItems("HomePostalCode"), "UTF-8", False, False)
        Me.sHomeLocality = PriraTo.TransferEncoding.EncodeMIMEHeader(oItems("HomeLocality"), "UTF-8", False, False)
        Me.sHomeCountry = PriraTo.TransferEncoding.EncodeMIMEHeader(oItems("HomeCountry"), "UTF-8", False, False)
        Me.sHomeProvince = PriraTo.TransferEncoding.EncodeMIMEHeader(oItems("HomeProvince"), "UTF-8", False, False)

        Me.sOtherStreetAddress = PriraTo.TransferEncoding.EncodeMIMEHeader(oItems("OtherStreetAddress"), "UTF-8", False, False)
        Me.sOtherPostalCode = PriraTo.TransferEncoding.EncodeMIMEHeader(oItems("OtherPostalCode"), "UTF-8", False, False)
        Me.sOtherLocality = PriraTo.TransferEncoding.EncodeMIMEHeader(oItems("OtherLocality"), "UTF-8", False, False)
        Me.sOtherCountry = PriraTo.TransferEncoding.EncodeMIMEHeader(oItems("OtherCountry"), "UTF-8", False, False)
        Me.sOtherProvince = PriraTo.TransferEncoding.EncodeMIMEHeader(oItems("OtherProvince"), "UTF-8", False, False)
        Me.sAssistant = PriraTo.TransferEncoding.EncodeMIMEHeader(oItems("Assistant"), "UTF-8", False, False)
        Me.sHomePage = PriraTo.TransferEncoding.EncodeMIMEHeader(oItems("HomePage"), "UTF-8", False, False)
        Me.sPhoneF = PriraTo.TransferEncoding.EncodeMIMEHeader(oItems("PhoneF"), "UTF-8", False, False)
        Me.sPhoneP = PriraTo.TransferEncoding.EncodeMIMEHeader(oItems("PhoneP"), "UTF-8", False, False)
        ' The IM value comes from the "MSMessenger" form key.
        Me.sIM = PriraTo.TransferEncoding.EncodeMIMEHeader(oItems("MSMessenger"), "UTF-8", False, False)

        ' The birthday is kept in its posted year-month-day text form, and the photo value is the
        ' uploaded file name. Both are interpreted later, in SetContactProperties and
        ' GetPhotoData.
        Me.sBirthday = oItems("Birthday")
        Me.sPhotoFileName = oItems("Photo")
        ' The return value is True whenever the method finishes, so it does not show whether any
        ' key was present. An exception from the encoder propagates to the caller instead.
        Return True
    End Function
End Class

''' <summary>
''' Exposes the class to COM under this ProgID.
''' </summary>
<System.Runtime.InteropServices.ProgId("Contacts_NET.Contacts")>
Public Class Contacts
    Inherits ContactsEx
    ''' <summary>
    ''' Returns the file as base64, broken into lines of 76 characters. In raw VCF form every line
    ''' gets a leading space and the whole block is wrapped in CRLFs. For example, 100 bytes become
    ''' 136 characters: CRLF, space, 76 characters, CRLF, space, 60 characters, CRLF.
    ''' </summary>
    Public Shared Function GetPhotoData(ByVal sPhotoFile As String, Optional ByVal RemoveSource As Boolean = True, Optional ByVal UseRAWVCFFormat As Boolean = True) As String
        ' Stays "" when the file does not exist, so a missing photo and an empty result look the
        ' same to callers.
        Dim sReturn As String = ""
        Try
            If System.IO.File.Exists(sPhotoFile) Then
                ' The whole file is read into memory at once. With InsertLineBreaks the
                ' 76-character lines are separated by CRLF, and the last line has no trailing
                ' CRLF, which is why the raw form appends one.
                sReturn = System.Convert.ToBase64String(System.IO.File.ReadAllBytes(sPhotoFile), Base64FormattingOptions.InsertLineBreaks)
                If UseRAWVCFFormat Then
                    ' The leading space on each continuation line lets a vCard reader join the
                    ' lines back onto the property line. The leading CRLF puts the data on its own
                    ' line after the property name.
                    sReturn = vbCrLf & " " & Replace(sReturn, vbCrLf, vbCrLf & " ") & vbCrLf
                End If
                ' By default the source file is consumed. A failed delete is ignored, so the data
                ' is still returned.
                If RemoveSource Then
                    Try
                        ' The delete runs only after the bytes are already in sReturn, so removing
                        ' the file cannot lose the returned data.
                        System.IO.File.Delete(sPhotoFile)
                    Catch ex As Exception
                    End Try
                End If
            End If
        Catch ex As Exception
            ' A missing or unreadable file gives "", never an exception.
            sReturn = ""
        End Try
        ' Returns base64 text, or "" when the file was missing or could not be read or converted.
        Return sReturn
    End Function

    ''' <summary>
    ''' Looks for the photo under the post office's FILEROOT\&lt;user&gt;\ folder. An empty name, or
    ''' a name containing "..", gives "". sPhotoFileName must not be Nothing.
    ''' </summary>
    Public Shared Function GetPhotoData(ByVal sPostoffice As String, ByVal sUserName As String, ByVal sPhotoFileName As String, Optional ByVal RemoveSource As Boolean = True) As String
        ' A Nothing name throws here on Length, and SetContactProperties avoids that by calling
        ' only when sPhotoFileName IsNot Nothing. An empty name returns "" without touching the
        ' disk.
        If sPhotoFileName.Length > 0 Then
            If Not sPhotoFileName.Contains("..") Then
                ' The root, "\FILEROOT\", the user name and the file name are joined as text. For
                ' user "bob" and file "me.jpg" this gives the root followed by
                ' \FILEROOT\bob\me.jpg.
                Dim sPhotoFile As String = CylaTia.Common.GetPostofficeRoot(sPostoffice) & "\FILEROOT\" & sUserName & "\" & sPhotoFileName
                ' Always asks for the folded vCard form, so the stored photo text begins with CRLF
                ' and a space.
                Return GetPhotoData(sPhotoFile, RemoveSource, True)
            End If
        End If
        ' Reached for an empty name or one containing "..", and the caller then writes "" as the
        ' photo.
        Return ""
    End Function

    ''' <summary>
    ''' Another name for SetContactProperties, with the same arguments and the same return value.
    ''' </summary>
    Public Shared Function SetVCARDProperties(ByRef oStoreItem As CylaTia.StoreItem, ByVal ItemID As String, ByRef oDetails As ContactProperties, Optional ByRef sPostoffice As String = "", Optional ByRef sUsername As String = "") As Integer
        Return SetContactProperties(oStoreItem, ItemID, oDetails, sPostoffice, sUsername)
    End Function

    ''' <summary>
    ''' Writes each non-Nothing field of oDetails to its named store property on ItemID. Fields that
    ''' are Nothing leave the stored value as it is.
    ''' </summary>
    Public Shared Function SetContactProperties(ByRef oStoreItem As CylaTia.StoreItem, ByVal ItemID As String, ByRef oDetails As ContactProperties, Optional ByRef sPostoffice As String = "", Optional ByRef sUsername As String = "") As Integer
        ' Only the EmailWork and EmailOther writes assign iResult. The result is therefore 1 when
        ' neither field is set, and otherwise the SetProperty result of the last of those two
        ' writes performed. For example, with only sEmailWork set, it returns that write's result.
        Dim iResult As Integer = 1

        If oDetails.sFirstName IsNot Nothing Then
            ' Every write passes -1 as the last argument. The return value of this call and of
            ' most later writes is discarded.
            oStoreItem.SetProperty(ItemID, "PR_GIVEN_NAME", oDetails.sFirstName, -1)
        End If
        If oDetails.sSensitivity IsNot Nothing Then
            oStoreItem.SetProperty(ItemID, "PR_SENSITIVITY", oDetails.sSensitivity, -1)
        End If
        If oDetails.sMiddleName IsNot Nothing Then
            oStoreItem.SetProperty(ItemID, "PR_MIDDLE_NAME", oDetails.sMiddleName, -1)
        End If
        If oDetails.sLastName IsNot Nothing Then
            oStoreItem.SetProperty(ItemID, "PR_SURNAME", oDetails.sLastName, -1)
        End If
        If oDetails.sFullName IsNot Nothing Then
            oStoreItem.SetProperty(ItemID, "PR_DISPLAY_NAME", oDetails.sFullName, -1)
        End If
        If oDetails.sTitle IsNot Nothing Then
            oStoreItem.SetProperty(ItemID, "PR_DISPLAY_NAME_PREFIX", oDetails.sTitle, -1)
        End If
        If oDetails.sSuffixName IsNot Nothing Then
            oStoreItem.SetProperty(ItemID, "PR_DISPLAY_NAME_SUFFIX", oDetails.sSuffixName, -1)
        End If
        If oDetails.sNickName IsNot Nothing Then
            oStoreItem.SetProperty(ItemID, "PR_NICKNAME", oDetails.sNickName, -1)
        End If
        If oDetails.sEmail IsNot Nothing Then
            oStoreItem.SetProperty(ItemID, "PR_EMAIL_ADDRESS", oDetails.sEmail, -1)
        End If
        If oDetails.sEmailWork IsNot Nothing Then
            ' One of only two writes whose result is kept and returned.
            iResult = oStoreItem.SetProperty(ItemID, "PR_BNP_EMail2Address", oDetails.sEmailWork, -1)
        End If
        If oDetails.sEmailOther IsNot Nothing Then
            ' Runs after the EmailWork write, so when both are set this result replaces the
            ' earlier one in iResult.
            iResult = oStoreItem.SetProperty(ItemID, "PR_BNP_EMail3Address", oDetails.sEmailOther, -1)
        End If
        If oDetails.sPhoneW IsNot Nothing Then
            oStoreItem.SetProperty(ItemID, "PR_OFFICE_TELEPHONE_NUMBER", oDetails.sPhoneW, -1)
        End If
        ' The uploaded photo file is deleted once it is read. Saving again with the same name, or
        ' with a name that has no file, therefore writes "" and clears the stored photo.
        If oDetails.sPhotoFileName IsNot Nothing Then
            Dim sPhotoData As String
            ' The explicit post office and user are used only when both are non-empty. Otherwise
            ' the store item's own post office and mailbox are used.
            If sUsername.Length > 0 And sPostoffice.Length > 0 Then
                sPhotoData = GetPhotoData(sPostoffice, sUsername, oDetails.sPhotoFileName, True)
            Else
                ' Uses the store item's post office and mailbox as the folder owner, which only
                ' works when the photo was uploaded under that mailbox's FILEROOT folder.
                sPhotoData = GetPhotoData(oStoreItem.Postoffice, oStoreItem.Mailbox, oDetails.sPhotoFileName, True)
            End If
            ' Written even when sPhotoData is "", so a missing or rejected file name clears the
            ' stored photo.
            oStoreItem.SetProperty(ItemID, "PR_ATTACHMENT_CONTACTPHOTO", sPhotoData, -1)
        End If
        If oDetails.sPhoneH IsNot Nothing Then
            oStoreItem.SetProperty(ItemID, "PR_HOME_TELEPHONE_NUMBER", oDetails.sPhoneH, -1)
        End If
        If oDetails.sPhoneM IsNot Nothing Then
            oStoreItem.SetProperty(ItemID, "PR_CELLULAR_TELEPHONE_NUMBER", oDetails.sPhoneM, -1)
        End If
        If oDetails.sBusiness IsNot Nothing Then
            oStoreItem.SetProperty(ItemID, "PR_COMPANY_NAME", oDetails.sBusiness, -1)
        End If
        If oDetails.sDepartment IsNot Nothing Then
            oStoreItem.SetProperty(ItemID, "PR_DEPARTMENT_NAME", oDetails.sDepartment, -1)
        End If
        If oDetails.sJobTitle IsNot Nothing Then
            oStoreItem.SetProperty(ItemID, "PR_TITLE", oDetails.sJobTitle, -1)
        End If
        If oDetails.sNote IsNot Nothing Then
            oStoreItem.SetProperty(ItemID, "PR_NOTE_UNICODE", oDetails.sNote, -1)
        End If
        If oDetails.sStreetAddress IsNot Nothing Then
            oStoreItem.SetProperty(ItemID, "PR_STREET_ADDRESS", oDetails.sStreetAddress, -1)
        End If
        If oDetails.sPostalCode IsNot Nothing Then
            oStoreItem.SetProperty(ItemID, "PR_POSTAL_CODE", oDetails.sPostalCode, -1)
        End If
        If oDetails.sLocality IsNot Nothing Then
            oStoreItem.SetProperty(ItemID, "PR_LOCALITY", oDetails.sLocality, -1)
        End If
        If oDetails.sCountry IsNot Nothing Then
            oStoreItem.SetProperty(ItemID, "PR_COUNTRY", oDetails.sCountry, -1)
        End If
        If oDetails.sProvince IsNot Nothing Then
            oStoreItem.SetProperty(ItemID, "PR_STATE_OR_PROVINCE", oDetails.sProvince, -1)
        End If
        If oDetails.sHomeStreetAddress IsNot Nothing Then
            oStoreItem.SetProperty(ItemID, "PR_HOME_STREET_ADDRESS", oDetails.sHomeStreetAddress, -1)
        End If
        If oDetails.sHomePostalCode IsNot Nothing Then
            oStoreItem.SetProperty(ItemID, "PR_HOME_POSTAL_CODE", oDetails.sHomePostalCode, -1)
        End If
        If oDetails.sHomeLocality IsNot Nothing Then
            oStoreItem.SetProperty(ItemID, "PR_HOME_LOCALITY", oDetails.sHomeLocality, -1)
        End If
        If oDetails.sHomeCountry IsNot Nothing Then
            oStoreItem.SetProperty(ItemID, "PR_HOME_COUNTRY", oDetails.sHomeCountry, -1)
        End If
        If oDetails.sHomeProvince IsNot Nothing Then
            oStoreItem.SetProperty(ItemID, "PR_HOME_STATE_OR_PROVINCE", oDetails.sHomeProvince, -1)
        End If
        If oDetails.sOtherStreetAddress IsNot Nothing Then
            oStoreItem.SetProperty(ItemID, "PR_OTHER_STREET_ADDRESS", oDetails.sOtherStreetAddress, -1)
        End If
        If oDetails.sOtherPostalCode IsNot Nothing Then
            oStoreItem.SetProperty(ItemID, "PR_OTHER_POSTAL_CODE", oDetails.sOtherPostalCode, -1)
        End If
        If oDetails.sOtherLocality IsNot Nothing Then
            oStoreItem.SetProperty(ItemID, "PR_OTHER_LOCALITY", oDetails.sOtherLocality, -1)
        End If
        If oDetails.sOtherCountry IsNot Nothing Then
            oStoreItem.SetProperty(ItemID, "PR_OTHER_COUNTRY", oDetails.sOtherCountry, -1)
        End If
        If oDetails.sOtherProvince IsNot Nothing Then
            oStoreItem.SetProperty(ItemID, "PR_OTHER_STATE_OR_PROVINCE", oDetails.sOtherProvince, -1)
        End If
        If oDetails.sAssistant IsNot Nothing Then
            oStoreItem.SetProperty(ItemID, "PR_ASSISTANT", oDetails.sAssistant, -1)
        End If
        If oDetails.sHomePage IsNot Nothing Then
            oStoreItem.SetProperty(ItemID, "PR_BUSINESS_HOME_PAGE", oDetails.sHomePage, -1)
        End If
        If oDetails.sPhoneF IsNot Nothing Then
            oStoreItem.SetProperty(ItemID, "PR_BUSINESS_FAX_NUMBER", oDetails.sPhoneF, -1)
        End If
        If oDetails.sPhoneP IsNot Nothing Then
            oStoreItem.SetProperty(ItemID, "PR_PAGER_TELEPHONE_NUMBER", oDetails.sPhoneP, -1)
        End If
        If oDetails.sIM IsNot Nothing Then
            ' The IM value is written under the PR_MSMESSENGER property name.
            oStoreItem.SetProperty(ItemID, "PR_MSMESSENGER", oDetails.sIM, -1)
        End If

        ' Birthday is expected as year-month-day split on "-", for example "1980-07-15" gives 15
        ' July 1980. "" clears it, and Nothing leaves it, as for the other fields. A malformed value
        ' throws, the exception is swallowed, and the stored birthday is left unchanged, while every
        ' property written above stays written.
        Try
            ' VB string equality treats Nothing as equal to "", so the second test alone would
            ' already exclude Nothing. And evaluates both tests, which is harmless here.
            If Not (oDetails.sBirthday Is Nothing) And Not (oDetails.sBirthday = "") Then
                ' With fewer than three parts, DateParts(2) throws and the birthday is skipped.
                ' Extra parts are ignored, so "1980-07-15-x" still yields 15 July 1980.
                Dim DateParts() As String = Split(oDetails.sBirthday, "-")
                ' CInt accepts "07" as 7. An impossible date such as "1980-02-30" makes the
                ' DateTime constructor throw, and the catch below absorbs it.
                Dim dtBirthday As New DateTime(CInt(DateParts(0)), CInt(DateParts(1)), CInt(DateParts(2)))
                ' Written as a DateTime at midnight with an unspecified kind, not as the posted
                ' text.
                oStoreItem.SetProperty(ItemID, "PR_BIRTHDAY", dtBirthday, -1)
            ElseIf oDetails.sBirthday IsNot Nothing Then
                ' Only an empty string reaches this branch, because Nothing fails the ElseIf test.
                oStoreItem.SetProperty(ItemID, "PR_BIRTHDAY", "", -1)
            End If
        Catch ex As Exception
        End Try
        ' The birthday step never changes iResult, so a failed birthday write is not reflected in
        ' the result.
        Return iResult
    End Function
End Class

End Namespace
