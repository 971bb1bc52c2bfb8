Imports System.Web
Imports System.Xml.Linq

Public Class AttachmentTests
    ''' <summary>
    ''' Where a draft of mailbox "jo" in postoffice "po" lives, laid out the same way as the store's
    ''' folder path under the configuration directory.
    ''' </summary>
    Private Shared Function DraftFile(ByVal sConfig As String, ByVal sID As String) As String
        Return Path.Combine(sConfig, "Postoffices", "po", "mailboxes", "jo", "Drafts", sID)
    End Function

    ''' <summary>
    ''' Attachment file names in message order, which is the form the assertions compare.
    ''' </summary>
    Private Shared Function Names(ByVal oMessage As MimeKit.MimeMessage) As String()
        Return oMessage.Attachments.OfType(Of MimeKit.MimePart)().Select(Function(p) p.FileName).ToArray()
    End Function

    <Fact>
    Public Sub RemoveAttachmentAnswersEachNameAndKeepsTheOther()
        Dim sConfig As String = SampleInstallation.Fresh()
        Dim oBuilder As New MimeKit.BodyBuilder With {.HtmlBody = "<p>hi</p>"}
        oBuilder.Attachments.Add("a.txt", Text.Encoding.ASCII.GetBytes("AAA"))
        oBuilder.Attachments.Add("b.txt", Text.Encoding.ASCII.GetBytes("BBB"))
        Directory.CreateDirectory(Path.GetDirectoryName(DraftFile(sConfig, "D1")))
        ' The draft holds an HTML body and two attachments, a.txt and b.txt, written straight into
        ' the Drafts folder as a MIME file.
        Call New MimeKit.MimeMessage With {.Body = oBuilder.ToMessageBody()}.WriteTo(DraftFile(sConfig, "D1"))

        Dim sw As New StringWriter()
        ' The call returns 0 even though a name was removed; the outcome for each name is in the
        ' XML answer.
        Assert.Equal(0, Attachments.RemoveAttachment("po", "jo", "\Drafts", "D1", {"a.txt", "gone.txt", "..\b.txt"}, New HttpResponse(sw)))
        Dim oAnswer As XElement = XDocument.Parse(sw.ToString()).Root
        Assert.Equal("BASEELEMENT", oAnswer.Name.LocalName)
        ' Each name gets an ATTACHMENT element: 1 for a.txt, which was removed, 0 for a name the
        ' draft lacks, and 0 for a name carrying "..\" even though b.txt exists.
        Assert.Equal({"a.txt:1", "gone.txt:0", "..\b.txt:0"}, oAnswer.Elements("ATTACHMENT").Select(Function(x) x.Element("ID").Value & ":" & x.Element("RETURNVALUE").Value).ToArray())
        ' Reloading the draft from disk shows that only b.txt remains.
        Assert.Equal({"b.txt"}, Names(MimeKit.MimeMessage.Load(DraftFile(sConfig, "D1"))))

        ' ".." in the message id or folder: nothing written, nothing removed.
        sw = New StringWriter()
        Assert.Equal(0, Attachments.RemoveAttachment("po", "jo", "\Drafts", "..\Drafts\D1", {"b.txt"}, New HttpResponse(sw)))
        Assert.Equal(0, Attachments.RemoveAttachment("po", "jo", "\Drafts\..", "D1", {"b.txt"}, New HttpResponse(sw)))
        ' Neither call writes to the response, so the shared writer stays empty.
        Assert.Equal("", sw.ToString())
        Assert.Equal({"b.txt"}, Names(MimeKit.MimeMessage.Load(DraftFile(sConfig, "D1"))))
    End Sub

    <Fact>
    Public Sub AddUploadedAttachmentsCreatesTheDraftAndAnswersJson()
        Dim sConfig As String = SampleInstallation.Fresh()
        ' 300 bytes cycling through every byte value, so any lossy encoding of the attachment
        ' shows up in the comparison at the end.
        Dim bPdf As Byte() = Enumerable.Range(0, 300).Select(Function(i) CByte(i Mod 256)).ToArray()
        ' The first upload carries a full client path; the second carries only a file name.
        Dim oRequest As HttpRequest = New HttpContext(HostedRequest.Files(
            Tuple.Create("C:\docs\one.pdf", "application/pdf", bPdf),
            Tuple.Create("two.txt", "text/plain", Text.Encoding.ASCII.GetBytes("two")))).Request
        Dim oResponse As New HttpResponse(New StringWriter())

        Assert.Equal(1, Attachments.AddUploadedAttachments("jo", "po", "D2", oRequest, oResponse))
        Assert.Equal("application/json", oResponse.ContentType)
        Dim oJson = Newtonsoft.Json.Linq.JArray.Parse(oResponse.Output.ToString())
        ' The JSON lists each upload in upload order by its bare name ("C:\docs\one.pdf" becomes
        ' "one.pdf"), its byte length and its content type.
        Assert.Equal({"one.pdf|300|application/pdf", "two.txt|3|text/plain"}, oJson.Select(Function(j) j("Name").ToString() & "|" & j("Size").ToString() & "|" & j("ContentType").ToString()).ToArray())

        Dim oDraft As MimeKit.MimeMessage = MimeKit.MimeMessage.Load(DraftFile(sConfig, "D2"))
        ' Draft D2 did not exist before; it is created with an empty div as the HTML body and the
        ' two attachments.
        Assert.Equal("<div></div>", oDraft.HtmlBody)
        Assert.Equal({"one.pdf", "two.txt"}, Names(oDraft))
        Dim ms As New MemoryStream()
        CType(oDraft.Attachments.First(), MimeKit.MimePart).Content.DecodeTo(ms)
        ' The PDF's decoded content equals the uploaded bytes.
        Assert.Equal(bPdf, ms.ToArray())

        ' No message id: a failure answer; ".." in it: 0 and no draft.
        oResponse = New HttpResponse(New StringWriter())
        ' An empty message id gives 0 and an XML failure answer whose RESULT is 0.
        Assert.Equal(0, Attachments.AddUploadedAttachments("jo", "po", "", oRequest, oResponse))
        Dim oAnswer As XElement = XDocument.Parse(oResponse.Output.ToString()).Root
        Assert.Equal("0", oAnswer.Element("RESULT").Value)
        Assert.Equal("Message Id was not passed", oAnswer.Element("DESCRIPTION").Value)
        ' The same response is reused here, so with "..\D3" only the return value is checked,
        ' along with the absence of a file one level above Drafts.
        Assert.Equal(0, Attachments.AddUploadedAttachments("jo", "po", "..\D3", oRequest, oResponse))
        Assert.False(File.Exists(Path.Combine(sConfig, "Postoffices", "po", "mailboxes", "jo", "D3")))
    End Sub
End Class
