' Stand-in for the mail server's .NET API, written from the callers in src/: mail messages in
' the store, handing the MIME work to MimeKit.
Namespace CylaTia.MIME
    Public Class MIMEMessage
        Public Sub SetBodyHTML(ByVal sHTML As String, ByVal bFlag As Boolean, ByVal sCharset As String)
            Throw New NotImplementedException()
        End Sub
    End Class
End Namespace

Namespace CylaTia.Messages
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

        Public Function GetMessage(ByVal b1 As Boolean, ByVal b2 As Boolean, ByVal b3 As Boolean, ByVal b4 As Boolean, ByVal b5 As Boolean, ByVal b6 As Boolean, ByVal b7 As Boolean, ByVal s As String) As Boolean
            Throw New NotImplementedException()
        End Function

        Public Function Save(ByVal bFlag As Boolean, ByVal n As Long) As Long
            Throw New NotImplementedException()
        End Function

        Public Function AddAttachments(ByVal oRequest As System.Web.HttpRequest, ByVal oAttachments As List(Of AttachmentDetails)) As Long
            Throw New NotImplementedException()
        End Function

        Public Function Compose_RemoveAttachment(ByVal sName As String) As Long
            Throw New NotImplementedException()
        End Function

        Public Function ValidFolderNames() As Boolean
            Throw New NotImplementedException()
        End Function
    End Class

    Public Class Message
        Public Class Attachment
            Public Shared Function Base64ToMIMEString(ByVal sBase64 As String) As String
                Throw New NotImplementedException()
            End Function
        End Class
    End Class
End Namespace
