' Stand-in for the mail server's .NET API, written from the callers in src/: mail messages in
' the store, handing the MIME work to MimeKit.
Namespace CylaTia.MIME
    Public Class MIMEMessage
        Protected oMIME As New MimeKit.MimeMessage()

        ' Sets the HTML body; attachments of a multipart body stay.
        Public Sub SetBodyHTML(ByVal sHTML As String, ByVal bFlag As Boolean, ByVal sCharset As String)
            Dim oPart As New MimeKit.TextPart("html")
            oPart.SetText(sCharset, sHTML)
            Dim oMixed As MimeKit.Multipart = TryCast(oMIME.Body, MimeKit.Multipart)
            If oMixed Is Nothing Then
                oMIME.Body = oPart
                Return
            End If
            For i As Integer = 0 To oMixed.Count - 1
                If Not oMixed(i).IsAttachment Then
                    oMixed(i) = oPart
                    Return
                End If
            Next
            oMixed.Insert(0, oPart)
        End Sub
    End Class
End Namespace

Namespace CylaTia.Messages
    ' A message is a MIME file named by MessageID in the mailbox folder RelativeFolderPath under
    ' the postoffice root (PostofficeRootPath when set).
    Public Class MailMessage
        Inherits CylaTia.MIME.MIMEMessage

        Public MessageID As String = ""
        Public Postoffice As String = ""
        Public UserName As String = ""
        Public RelativeFolderPath As String = ""
        Public PostofficeRootPath As String = ""

        Public Class AttachmentDetails
            Public Name As String = ""
            Public Size As Long
            Public ContentType As String = ""
        End Class

        Private Function FolderPath() As String
            Dim sRoot As String = If(String.IsNullOrEmpty(PostofficeRootPath), Common.GetPostofficeRoot(Postoffice), PostofficeRootPath)
            Return Common.GetFolderPath(sRoot, UserName, RelativeFolderPath)
        End Function

        Private Function MessageFile() As String
            Return FolderPath() & "\" & MessageID
        End Function

        ' True when the message exists; it is loaded.
        Public Function GetMessage(ByVal b1 As Boolean, ByVal b2 As Boolean, ByVal b3 As Boolean, ByVal b4 As Boolean, ByVal b5 As Boolean, ByVal b6 As Boolean, ByVal b7 As Boolean, ByVal s As String) As Boolean
            If Not ValidFolderNames() OrElse Not File.Exists(MessageFile()) Then Return False
            oMIME = MimeKit.MimeMessage.Load(MessageFile())
            Return True
        End Function

        Public Function Save(ByVal bFlag As Boolean, ByVal n As Long) As Long
            If Not ValidFolderNames() Then Return 0
            Directory.CreateDirectory(FolderPath())
            oMIME.WriteTo(MessageFile())
            Return 1
        End Function

        ' Adds every file posted in the request to the message and saves it; 0 when none was posted.
        Public Function AddAttachments(ByVal oRequest As System.Web.HttpRequest, ByVal oAttachments As List(Of AttachmentDetails)) As Long
            If oRequest.Files.Count = 0 OrElse Not ValidFolderNames() Then Return 0
            Dim oMixed As MimeKit.Multipart = TryCast(oMIME.Body, MimeKit.Multipart)
            If oMixed Is Nothing OrElse oMixed.ContentType.MediaSubtype.ToLowerInvariant() <> "mixed" Then
                oMixed = New MimeKit.Multipart("mixed")
                If oMIME.Body IsNot Nothing Then oMixed.Add(oMIME.Body)
                oMIME.Body = oMixed
            End If
            For i As Integer = 0 To oRequest.Files.Count - 1
                Dim oFile As System.Web.HttpPostedFile = oRequest.Files(i)
                Dim oContent As New MemoryStream()
                oFile.InputStream.CopyTo(oContent)
                oContent.Position = 0
                Dim oPart As New MimeKit.MimePart(If(String.IsNullOrEmpty(oFile.ContentType), "application/octet-stream", oFile.ContentType)) With {
                    .Content = New MimeKit.MimeContent(oContent),
                    .ContentDisposition = New MimeKit.ContentDisposition(MimeKit.ContentDisposition.Attachment),
                    .ContentTransferEncoding = MimeKit.ContentEncoding.Base64,
                    .FileName = Path.GetFileName(oFile.FileName.Replace("\", "/"))}
                oMixed.Add(oPart)
                oAttachments.Add(New AttachmentDetails With {.Name = oPart.FileName, .Size = oContent.Length, .ContentType = oPart.ContentType.MimeType})
            Next
            Return Save(False, 0)
        End Function

        ' 1 when the named attachment was removed and the message saved, 0 when there is none.
        Public Function Compose_RemoveAttachment(ByVal sName As String) As Long
            If Not ValidFolderNames() OrElse Not File.Exists(MessageFile()) Then Return 0
            oMIME = MimeKit.MimeMessage.Load(MessageFile())
            If Not RemovePart(TryCast(oMIME.Body, MimeKit.Multipart), sName) Then Return 0
            Return Save(False, 0)
        End Function

        Private Shared Function RemovePart(ByVal oMultipart As MimeKit.Multipart, ByVal sName As String) As Boolean
            If oMultipart Is Nothing Then Return False
            For Each oEntity As MimeKit.MimeEntity In oMultipart
                Dim oPart As MimeKit.MimePart = TryCast(oEntity, MimeKit.MimePart)
                If oPart IsNot Nothing AndAlso String.Equals(oPart.FileName, sName, StringComparison.OrdinalIgnoreCase) Then
                    Return oMultipart.Remove(oPart)
                End If
                If RemovePart(TryCast(oEntity, MimeKit.Multipart), sName) Then Return True
            Next
            Return False
        End Function

        ' False when the message ID or a folder name holds ".." or a character invalid in a file name.
        Public Function ValidFolderNames() As Boolean
            Dim cInvalid As Char() = Path.GetInvalidFileNameChars().Concat({"\"c}).ToArray()
            For Each sName As String In RelativeFolderPath.Split("\"c).Concat({MessageID})
                If sName.Contains("..") OrElse sName.IndexOfAny(cInvalid) >= 0 Then Return False
            Next
            Return True
        End Function
    End Class

    Public Class Message
        Public Class Attachment
            ' Base64 text in lines of 76 characters, each ending in CRLF.
            Public Shared Function Base64ToMIMEString(ByVal sBase64 As String) As String
                Dim sb As New System.Text.StringBuilder()
                For i As Integer = 0 To sBase64.Length - 1 Step 76
                    sb.Append(sBase64, i, Math.Min(76, sBase64.Length - i)).Append(vbCrLf)
                Next
                Return sb.ToString()
            End Function
        End Class
    End Class
End Namespace
