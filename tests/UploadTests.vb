Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.HtmlControls

''' <summary>
''' Drives uploads through a page's file input and checks how the utilities store the file and name
''' it on disk.
''' </summary>
Public Class UploadTests
    ' A file input of a page posted back with the request (what the page's postback does).
    Private Shared Function PostedInput(ByVal oPost As HostedRequest) As HtmlInputFile
        Dim oPage As New Page()
        ' SetContext is not public, so it is invoked by reflection to give the page the posted
        ' request as its Request.
        GetType(Page).GetMethod("SetContext", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(oPage, {New HttpContext(oPost)})
        Dim oInput As New HtmlInputFile With {.ID = "File1"}
        oPage.Controls.Add(oInput)
        ' Loading post data for the ID File1 is the step that binds the posted file to the input,
        ' as a real postback would.
        CType(oInput, IPostBackDataHandler).LoadPostData("File1", oPage.Request.Form)
        Return oInput
    End Function

    <Fact>
    Public Sub UploadItemStoresTheFileAsAMessage()
        ' The mailbox folder is created so the upload has a target folder.
        Dim sFolder As String = Path.Combine(SampleInstallation.Fresh(), "Postoffices", "po", "mailboxes", "jo", "Inbox")
        Directory.CreateDirectory(sFolder)
        ' 1000 bytes of i*7 mod 256. Since 7 and 256 share no factor, the first 256 values are all
        ' distinct; for example, i=37 gives 259 mod 256 = 3. Any change to the bytes in storage
        ' would show in the comparison below.
        Dim bData As Byte() = Enumerable.Range(0, 1000).Select(Function(i) CByte((i * 7) Mod 256)).ToArray()
        ' The client name carries a Windows folder and accented characters. The stored attachment
        ' must keep only the name, accents intact.
        Dim oInput As HtmlInputFile = PostedInput(HostedRequest.Files(Tuple.Create("C:\docs\Résumé août.bin", "application/octet-stream", bData)))

        Assert.True(New CylaTia.Web.Utilities().UploadItem(oInput, "po", "jo", "", "\Inbox", ""))
        ' Only the message is left: the saved upload it wraps is deleted.
        Dim sMAI As String = Directory.GetFiles(sFolder).Single(Function(f) Not f.EndsWith("INDEX.TAB"))
        ' The message is named with 32 upper-case hex characters and .MAI.
        Assert.Matches("^[0-9A-F]{32}\.MAI$", Path.GetFileName(sMAI))
        Dim oPart = CType(MimeKit.MimeMessage.Load(sMAI).Attachments.Single(), MimeKit.MimePart)
        Assert.Equal("Résumé août.bin", oPart.FileName)
        Dim ms As New MemoryStream()
        oPart.Content.DecodeTo(ms)
        Assert.Equal(bData, ms.ToArray())
        ' The folder index gets an ITEM-ADD line naming the new message, tab-separated.
        Assert.StartsWith("ITEM-ADD" & vbTab & Path.GetFileName(sMAI) & vbTab, File.ReadAllText(Path.Combine(sFolder, "INDEX.TAB")))

        ' ".." in the folder or message id: nothing stored.
        oInput = PostedInput(HostedRequest.Files(Tuple.Create("x.txt", "text/plain", bData)))
        Assert.False(New CylaTia.Web.Utilities().UploadItem(oInput, "po", "jo", "", "\Inbox\..", ""))
        Assert.False(New CylaTia.Web.Utilities().UploadItem(oInput, "po", "jo", "", "\Inbox", "..\x"))
        ' Still two files, the message and INDEX.TAB, so neither rejected call stored anything.
        Assert.Equal(2, Directory.GetFiles(sFolder).Length)
    End Sub

    <Fact>
    Public Sub FileNamesDropClientPathsAndInvalidCharacters()
        ' Setting FileName drops the client folder, forward slashes included, and removes CR and
        ' LF without replacing them, so the name becomes "ab.txt". The first name set also fills
        ' InternalFileName.
        Dim oUpload As New CylaTia.FileUpload With {.FileName = "C:/docs/a" & vbCrLf & "b.txt"}
        Assert.Equal("ab.txt", oUpload.FileName)
        Assert.Equal("ab.txt", oUpload.InternalFileName)
        ' Surrounding space and tab are trimmed. A later FileName leaves InternalFileName
        ' unchanged.
        oUpload.FileName = " c.txt" & vbTab
        Assert.Equal("c.txt", oUpload.FileName)
        Assert.Equal("ab.txt", oUpload.InternalFileName)
        ' A server name containing a folder separator is refused and becomes an empty string.
        oUpload.InternalFileName = "x/y.MAI"
        Assert.Equal("", oUpload.InternalFileName)
        ' With only the server name set, the client name is the server name.
        Assert.Equal("s.MAI", New CylaTia.FileUpload With {.InternalFileName = "s.MAI"}.FileName)
    End Sub

    <Fact>
    Public Sub ConvertFileStorageFilenameMakesUniqueNames()
        Dim sDir As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(sDir)
        Dim oUtil As New CylaTia.Web.Utilities()
        ' Characters other than letters, digits and spaces become "_". The stem's "." and "!" are
        ' replaced, while the extension's dot is kept.
        Assert.Equal("my report_v2_.pdf", oUtil.ConvertFileStorageFilename("my report.v2!.pdf", sDir))
        ' The stem is cut to 59 characters: 70 x's become 59, and the extension is kept.
        Assert.Equal(New String("x"c, 59) & ".pdf", oUtil.ConvertFileStorageFilename(New String("x"c, 70) & ".pdf", sDir))
        File.WriteAllText(Path.Combine(sDir, "report_final.pdf"), "")
        ' "+" maps to report_final.pdf, which exists. The 12-character stem is shortened so that
        ' "_1" fits in the same 12: "report_fin" plus "_1".
        Assert.Equal("report_fin_1.pdf", oUtil.ConvertFileStorageFilename("report+final.pdf", sDir))
        For i As Integer = 1 To 9
            File.WriteAllText(Path.Combine(sDir, "report_fin_" & i & ".pdf"), "")
        Next
        ' With _1 to _9 taken, "_10" takes three characters, so the stem drops to "report_fi" and
        ' the name stays 12 long.
        Assert.Equal("report_fi_10.pdf", oUtil.ConvertFileStorageFilename("report-final.pdf", sDir))
        ' No extension; a stem shorter than "_" and the counter.
        File.WriteAllText(Path.Combine(sDir, "README"), "")
        File.WriteAllText(Path.Combine(sDir, "a.txt"), "")
        ' README exists, so its 6 characters become "READ_1". The stem "a" is shorter than "_1",
        ' so only the counter and the extension remain.
        Assert.Equal("READ_1", oUtil.ConvertFileStorageFilename("README", sDir))
        Assert.Equal("_1.txt", oUtil.ConvertFileStorageFilename("a.txt", sDir))
    End Sub
End Class
