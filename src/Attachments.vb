' Handles two web requests on a stored mail message's attachments: removing named attachments with
' an XML result per name, and adding uploaded files to a draft with a JSON list of what was added.
' Both shared functions set up a CylaTia.Messages.MailMessage from the postoffice, mailbox and
' message ID, and return 0 without touching the message when the message ID contains "..".
Imports CylaTia.Messages.MailMessage
Imports System.Web
Imports System.Linq
Imports CylaTia.Administration

Public Class Attachments
    Private PostOffice As String
    Private Username As String
    Private MessageID As String

    ''' <summary>
    ''' Returns the result for the last name only, so removing "a" (result 1) then "b" (result 0)
    ''' returns 0; an empty list writes just the header and closing tag and returns 0.
    ''' </summary>
    Public Shared Function RemoveAttachment(ByVal sPostoffice As String, ByVal sMailbox As String, ByVal RelativeFolderPath As String, ByVal sMessageID As String, ByVal AttachmentNames() As String, ByVal oResponse As HttpResponse, Optional ByVal PostofficeRootPath As String = "") As Integer


        Dim iRet As Integer = 0

        ' This early return happens before the header is written, so the response then carries no
        ' XML at all.
        If sMessageID.Contains("..") Or RelativeFolderPath.Contains("..") Then
            Return iRet
        End If

        Dim oMessage As New CylaTia.Messages.MailMessage

        oMessage.Postoffice = sPostoffice
        oMessage.UserName = sMailbox
        oMessage.MessageID = sMessageID

        oMessage.RelativeFolderPath = RelativeFolderPath


        If Not String.IsNullOrEmpty(PostofficeRootPath) Then
            oMessage.PostofficeRootPath = PostofficeRootPath
        End If

        ' Opens the result document that the closing tag written after the loop completes.
        oResponse.Write(WebRequest.BaseElement.Header("REMOVE-ATTACHMENT", "RESULT", ""))

        For Each AttachmentName As String In AttachmentNames

            ' A name containing ".." is not passed on and is reported as 0.
            If Not AttachmentName.Contains("..") Then
                iRet = oMessage.Compose_RemoveAttachment(AttachmentName)
            Else
                iRet = 0
            End If


            oResponse.Write("<ATTACHMENT>")
            oResponse.Write("<ID>" & WebRequest.CDATA(AttachmentName) & "</ID>")
            ' Any result other than 1 is reported as 0.
            If iRet = 1 Then
                oResponse.Write("<RETURNVALUE>" & 1 & "</RETURNVALUE>")
            Else
                oResponse.Write("<RETURNVALUE>" & 0 & "</RETURNVALUE>")
            End If
            oResponse.Write("</ATTACHMENT>")

        Next
        oResponse.Write("</BASEELEMENT>")

        Return iRet

    End Function

    Shared Function AddUploadedAttachments(ByVal sUserName As String, ByVal sPostoffice As String, ByVal sMessageID As String, ByVal oRequest As HttpRequest, ByVal oResponse As HttpResponse, Optional ByVal PostofficeRootPath As String = "") As Integer
        Dim iRet As Integer = 0
        If sMessageID.Contains("..") Then
            Return iRet
        End If

        Dim strRecipientUniqueID As String = String.Empty
        Dim oMessage As New CylaTia.Messages.MailMessage

        If Not String.IsNullOrEmpty(sMessageID) Then
            oMessage.MessageID = sMessageID
            oMessage.Postoffice = sPostoffice
            oMessage.UserName = sUserName
            ' Uploads always target the message in the Drafts folder.
            oMessage.RelativeFolderPath = "\Drafts"
            oMessage.PostofficeRootPath = PostofficeRootPath

            Dim blnMessageExists As Boolean = oMessage.GetMessage(True, True, False, True, True, True, True, "")

            ' A missing draft is first given an empty HTML body and saved, so the attachments have
            ' a message to be added to.
            If Not blnMessageExists Then
                oMessage.SetBodyHTML("<div></div>", True, "utf-8")
                oMessage.Save(False, 0)
            End If

            Dim oAttachments As New List(Of CylaTia.Messages.MailMessage.AttachmentDetails)

            Try
                ' AddAttachments fills oAttachments, which is serialized as JSON only when it
                ' returns 1.
                iRet = oMessage.AddAttachments(oRequest, oAttachments)
                If iRet = 1 Then
                    oResponse.ContentType = "application/json"
                    oResponse.Write(Newtonsoft.Json.JsonConvert.SerializeObject(oAttachments))
                Else
                    WebRequest.SendResponse(oResponse, WebRequest.RequestResult.Failure, "Unable to add attachment", "")
                End If
            Catch ex As Exception
                oResponse.ContentType = "text/html"
                oResponse.Write(WebRequest.SerializeException(ex))
            End Try
        Else
            WebRequest.SendResponse(oResponse, WebRequest.RequestResult.Failure, "Message Id was not passed", "")
        End If

        Return iRet
    End Function
End Class
