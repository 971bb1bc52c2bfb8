Imports System.Collections.Specialized
Imports CylaTia.MailboxContact

Public Class ContactTests
    ''' <summary>
    ''' Set by StoredContact and used by PhotoFile and the asserts, so each test calls StoredContact
    ''' first.
    ''' </summary>
    Private sConfig As String
    ''' <summary>
    ''' 100 known bytes; base64 turns them into 136 characters, which the line checks below count
    ''' on.
    ''' </summary>
    Private ReadOnly bPhoto As Byte() = Enumerable.Range(0, 100).Select(Function(i) CByte(i)).ToArray()

    ' The sample mailbox's Contacts folder with contact C1 stored in it.
    Private Function StoredContact() As CylaTia.StoreItem
        sConfig = SampleInstallation.Fresh()
        ' The Contacts directory is created so the folder can be opened and saved.
        Directory.CreateDirectory(Path.Combine(sConfig, "Postoffices", "ExamplePO", "mailboxes", "jo", "Contacts"))
        Dim oItem As New CylaTia.StoreItem With {.Postoffice = "ExamplePO", .Mailbox = "jo", .Folder = "Contacts"}
        oItem.OpenFolder()
        ' C1 starts with a surname and a birthday, so tests can see which stored fields a post
        ' keeps or changes.
        oItem.SetProperty("C1", "PR_SURNAME", "Old", -1)
        oItem.SetProperty("C1", "PR_BIRTHDAY", "2001-02-03T00:00:00", -1)
        oItem.Save()
        Return oItem
    End Function

    Private Function PhotoFile(ByVal sUser As String, ByVal sName As String) As String
        Dim sDir As String = Path.Combine(sConfig, "Postoffices", "ExamplePO", "FILEROOT", sUser)
        Directory.CreateDirectory(sDir)
        ' Photos sit under the postoffice's FILEROOT, one folder per user name, where the photo
        ' lookup reads them.
        File.WriteAllBytes(Path.Combine(sDir, sName), bPhoto)
        Return Path.Combine(sDir, sName)
    End Function

    ' Posts the form onto C1, saves, and reads the contact back from the store.
    Private Function Post(ByVal oItem As CylaTia.StoreItem, ByVal oForm As NameValueCollection, Optional ByVal sPostoffice As String = "", Optional ByVal sUser As String = "") As CylaTia.StoreItem
        Dim oDetails As New ContactProperties
        ' The form's keys name the contact fields; a field left out of the form keeps its stored
        ' value.
        oDetails.SetFromCollection(oForm)
        Assert.Equal(1, Contacts.SetContactProperties(oItem, "C1", oDetails, sPostoffice, sUser))
        oItem.Save()
        ' A new StoreItem reads the saved folder, so asserts see what Save wrote and not values in
        ' memory.
        Dim oRead As New CylaTia.StoreItem With {.Postoffice = "ExamplePO", .Mailbox = "jo", .Folder = "Contacts"}
        oRead.OpenFolder()
        Return oRead
    End Function

    <Fact>
    Public Sub PostedFormIsWrittenOntoStoredContact()
        Dim oItem As CylaTia.StoreItem = StoredContact()
        Dim sPhoto As String = PhotoFile("jo", "me.jpg")
        Dim oRead As CylaTia.StoreItem = Post(oItem, New NameValueCollection From {
            {"FirstName", "Zoë"}, {"LastName", "Smith"}, {"Email", "zoe@example.com"}, {"EmailWork", "Zoë <zs@work.example>"},
            {"EmailOther", "zoe@home.example"}, {"PhoneM", "+44 7700 900123"}, {"StreetAddress", "1 High Street"},
            {"Locality", "Leeds"}, {"Birthday", "1980-07-15"}, {"Photo", "me.jpg"}})

        ' A non-ASCII given name is stored as a UTF-8 encoded word in B or Q form, so only that
        ' shape is checked.
        Assert.Matches("^=\?utf-8\?[bq]\?[^ ]+\?=$", oRead.GetProperty("C1", "PR_GIVEN_NAME").ToLower())
        Assert.Equal("Smith", oRead.GetProperty("C1", "PR_SURNAME"))
        Assert.Equal("zoe@example.com", oRead.GetProperty("C1", "PR_EMAIL_ADDRESS"))
        ' The work address keeps its display name and angle brackets as posted.
        Assert.Equal("Zoë <zs@work.example>", oRead.GetProperty("C1", "PR_BNP_EMail2Address"))
        Assert.Equal("zoe@home.example", oRead.GetProperty("C1", "PR_BNP_EMail3Address"))
        Assert.Equal("+44 7700 900123", oRead.GetProperty("C1", "PR_CELLULAR_TELEPHONE_NUMBER"))
        Assert.Equal("1 High Street", oRead.GetProperty("C1", "PR_STREET_ADDRESS"))
        Assert.Equal("Leeds", oRead.GetProperty("C1", "PR_LOCALITY"))
        Assert.Equal(New Date(1980, 7, 15), Date.Parse(oRead.GetProperty("C1", "PR_BIRTHDAY")))
        ' VCF form: CRLF, then each base64 line of at most 76 characters after a space, then CRLF.
        Dim sLines As String() = oRead.GetProperty("C1", "PR_ATTACHMENT_CONTACTPHOTO").Split({vbCrLf}, StringSplitOptions.None)
        ' The 136 characters split into lines of 76 and 60, each led by a space (77 and 61), with
        ' empty parts before and after from the framing CRLFs.
        Assert.Equal({0, 77, 61, 0}, sLines.Select(Function(s) s.Length).ToArray())
        Assert.True(sLines(1).StartsWith(" ") AndAlso sLines(2).StartsWith(" "))
        Assert.Equal(bPhoto, Convert.FromBase64String(sLines(1).Trim() & sLines(2).Trim()))
        ' The uploaded photo file is deleted once its data is on the contact.
        Assert.False(File.Exists(sPhoto))
    End Sub

    <Fact>
    Public Sub OnlyPostedFieldsChangeAndBirthdayRules()
        Dim oItem As CylaTia.StoreItem = StoredContact()
        ' Absent fields stay; a malformed birthday is left while the other fields are written.
        Dim oRead As CylaTia.StoreItem = Post(oItem, New NameValueCollection From {{"PhoneH", "0113 496 0000"}, {"Birthday", "15/07/1980"}})
        Assert.Equal("Old", oRead.GetProperty("C1", "PR_SURNAME"))
        Assert.Equal("0113 496 0000", oRead.GetProperty("C1", "PR_HOME_TELEPHONE_NUMBER"))
        Assert.Equal("2001-02-03T00:00:00", oRead.GetProperty("C1", "PR_BIRTHDAY"))
        ' The given name was never set, so it reads as an empty string.
        Assert.Equal("", oRead.GetProperty("C1", "PR_GIVEN_NAME"))
        ' No birthday posted at all: the stored one stays.
        oRead = Post(oItem, New NameValueCollection From {{"PhoneP", "0113 496 0001"}})
        Assert.Equal("2001-02-03T00:00:00", oRead.GetProperty("C1", "PR_BIRTHDAY"))
        ' An empty birthday clears it; SetVCARDProperties writes the same fields.
        Dim oDetails As New ContactProperties
        oDetails.SetFromCollection(New NameValueCollection From {{"NickName", "Jo"}, {"Birthday", ""}})
        Assert.Equal(1, Contacts.SetVCARDProperties(oItem, "C1", oDetails))
        oItem.Save()
        oRead.SelectItem("C1")
        Assert.Equal("Jo", oRead.GetProperty("C1", "PR_NICKNAME"))
        Assert.Equal("", oRead.GetProperty("C1", "PR_BIRTHDAY"))
        ' The home phone from the first post survives both later writes, since neither form names
        ' it.
        Assert.Equal("0113 496 0000", oRead.GetProperty("C1", "PR_HOME_TELEPHONE_NUMBER"))
    End Sub

    <Fact>
    Public Sub PhotoIsTakenFromTheRightFolderOnly()
        Dim oItem As CylaTia.StoreItem = StoredContact()
        ' The explicit postoffice and user are used only when both are given.
        Dim sAnn As String = PhotoFile("ann", "p.jpg")
        ' With only the user given, ann's folder is not used and no photo is stored.
        Dim oRead As CylaTia.StoreItem = Post(oItem, New NameValueCollection From {{"Photo", "p.jpg"}}, "", "ann")
        Assert.Equal("", oRead.GetProperty("C1", "PR_ATTACHMENT_CONTACTPHOTO"))
        ' With both given, the file is read from ann's folder and then deleted.
        oRead = Post(oItem, New NameValueCollection From {{"Photo", "p.jpg"}}, "ExamplePO", "ann")
        Assert.NotEqual("", oRead.GetProperty("C1", "PR_ATTACHMENT_CONTACTPHOTO"))
        Assert.False(File.Exists(sAnn))
        ' A name with "..", an empty name or a missing file gives "".
        PhotoFile("ann", "q.jpg")
        ' A name stepping out of the user's folder with ".." gives "" even though the file exists.
        Assert.Equal("", Contacts.GetPhotoData("ExamplePO", "jo", "..\ann\q.jpg"))
        Assert.Equal("", Contacts.GetPhotoData("ExamplePO", "jo", ""))
        Assert.Equal("", Contacts.GetPhotoData("ExamplePO", "jo", "none.jpg"))
        ' Plain base64 in 76-character lines, the source kept when asked.
        Dim sData As String = Contacts.GetPhotoData(PhotoFile("jo", "r.jpg"), False, False)
        ' 136 base64 characters give one full 76-character line, then 60.
        Assert.Equal({76, 60}, sData.Split({vbCrLf}, StringSplitOptions.None).Select(Function(s) s.Length).ToArray())
        Assert.True(File.Exists(Path.Combine(sConfig, "Postoffices", "ExamplePO", "FILEROOT", "jo", "r.jpg")))
    End Sub
End Class
