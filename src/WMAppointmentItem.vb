' Reads, writes and edits one stored appointment item, kept as a header block, a blank line (CRLF
' CRLF) and a body. Each method builds a new CylaTia.Appointments.AppointmentItem pointed at
' Postoffice, Mailbox and MessageID. Reads gather the item chunk by chunk, while writes send the
' whole text through AppointmentItemWriteFirstChunk. GetAppointmentItem and SetHeader fill Headers
' and MessageBody, and UpdateAppointmentItem writes those fields back, so a read has to come
' before an update or the item is replaced by whatever the fields hold. Subject, X-Location and
' the body are MIME-encoded as UTF-8 on write and decoded on read.
Imports PriraTo
Imports CylaTia.Administration

Public Class WMAppointmentItem

    Public Mailbox As String
    Public Postoffice As String
    Public Subject As String
    Public StartTime As Date
    Public FinishTime As Date
    Public MessageBody As String
    Public Headers As String
    Public MessageID As String
    ''' <summary>
    ''' Defaults to "0" so the CInt in AddAppointmentItem gives no shift unless a caller sets an
    ''' offset.
    ''' </summary>
    Public TimezoneOffset As String = "0"
    ''' <summary>
    ''' Declared without a return type, so the result comes back as Object and callers convert it,
    ''' as WMAppointment does with CDate.
    ''' </summary>
    Public Shared Function ApplyTimeZoneOffsetToDate(FixedDate As Date, TimeOffset As String, lMinutes As Integer)
        Return modTime.ApplyTimeZoneOffsetToDate(FixedDate, TimeOffset, lMinutes)
    End Function

    Public Function AddAppointmentItem()
        Dim oAppointmentItem As New CylaTia.Appointments.AppointmentItem
        Dim strHeaders As String
        Dim tFinishDate As Date
        Dim tStartDate As Date
        oAppointmentItem.Host = ""
        oAppointmentItem.SetHost()
        oAppointmentItem.Postoffice = Postoffice
        oAppointmentItem.Mailbox = Mailbox
        oAppointmentItem.MessageID = MessageID
        ' The offset is negated before the shift, so a TimezoneOffset of "60" passes -60.
        tStartDate = ApplyTimeZoneOffsetToDate(StartTime, "", CInt(TimezoneOffset) * -1)
        tFinishDate = ApplyTimeZoneOffsetToDate(FinishTime, "", CInt(TimezoneOffset) * -1)
        ' The Subject field keeps the encoded text after this call, not the text the caller set.
        Subject = PriraTo.TransferEncoding.EncodeMIMEHeader(Subject, "UTF-8", False, False)
        strHeaders = "Subject: " & Subject & vbCrLf
        strHeaders = strHeaders & "X-StartTime: " & tStartDate.ToString("HH:mm dd MMM, yyyy") & vbCrLf
        ' The second CRLF closes the header block, which is the blank line that GetAppointmentItem
        ' and GetMessageBody split on.
        strHeaders = strHeaders & "X-FinishTime: " & tFinishDate.ToString("HH:mm dd MMM, yyyy") & vbCrLf & vbCrLf
        Dim EncodedBody As String = PriraTo.TransferEncoding.EncodeMIMEHeader(MessageBody, "UTF-8", False, False)
        strHeaders = strHeaders & EncodedBody
        oAppointmentItem.ItemData = strHeaders
        ' Only a result of exactly 1 counts as success; any other value returns 0.
        If oAppointmentItem.AppointmentItemWriteFirstChunk = 1 Then
            AddAppointmentItem = 1
        Else
            AddAppointmentItem = 0
        End If
        oAppointmentItem = Nothing
    End Function

    ''' <summary>
    ''' Reads the item named by MessageFile rather than the MessageID field, which this method
    ''' neither uses nor changes.
    ''' </summary>
    Public Function GetAppointmentItem(ByRef MessageFile As String) As Integer
        Dim oAppointmentItem As New CylaTia.Appointments.AppointmentItem
        Dim sContent As String
        oAppointmentItem.Host = ""
        oAppointmentItem.SetHost()
        oAppointmentItem.Postoffice = Postoffice
        oAppointmentItem.Mailbox = Mailbox
        oAppointmentItem.MessageID = MessageFile
        sContent = ""
        If oAppointmentItem.AppointmentItemGetFirstChunk() = 1 Then
            ' The first chunk is appended before the next one is requested, so an item that fits
            ' in one chunk is still read whole.
            Do
                sContent = sContent & oAppointmentItem.ItemData
            Loop While oAppointmentItem.AppointmentItemGetNextChunk() = 1

            GetAppointmentItem = 1
            Headers = GetListItem(sContent, vbCrLf & vbCrLf, 1)
            MessageBody = GetMessageBody(sContent)
        Else
            MessageBody = ""
            GetAppointmentItem = 0
        End If
        oAppointmentItem = Nothing

    End Function

    Public Function GetHeader(ByVal HeaderName As String) As String
        Dim oAppointmentItem As New CylaTia.Appointments.AppointmentItem
        Dim sContent As String
        oAppointmentItem.Host = ""
        oAppointmentItem.SetHost()
        oAppointmentItem.Postoffice = Postoffice
        oAppointmentItem.Mailbox = Mailbox
        oAppointmentItem.MessageID = MessageID
        sContent = ""
        If oAppointmentItem.AppointmentItemGetFirstChunk() = 1 Then
            Do
                sContent = sContent & oAppointmentItem.ItemData
            Loop While oAppointmentItem.AppointmentItemGetNextChunk() = 1 And InStr(1, sContent, vbCrLf & vbCrLf) <= 0

            ' Only these two headers are decoded, matching the two that SetHeader and
            ' UpdateAppointmentItem encode.
            If HeaderName = "Subject" Or HeaderName = "X-Location" Then
                ' The value runs from "Name: " to the line's CR. An item that cannot be read
                ' returns "".
                GetHeader = PriraTo.TransferEncoding.DecodeMIMEHeader(PriraTo.modStrings.GetSubString(sContent, HeaderName & ": ", vbCr), "UTF-8", False, False)
            Else
                GetHeader = PriraTo.modStrings.GetSubString(sContent, HeaderName & ": ", vbCr)
            End If
        Else
            GetHeader = ""
        End If

        oAppointmentItem = Nothing
    End Function

    Public Function SetHeader(ByVal HeaderName As String, ByVal HeaderValue As String) As Integer
        Dim oAppointmentItem As New CylaTia.Appointments.AppointmentItem
        Dim sContent As String
        Dim sOldHeaderValue As String
        oAppointmentItem.Host = ""
        oAppointmentItem.SetHost()
        oAppointmentItem.Postoffice = Postoffice
        oAppointmentItem.Mailbox = Mailbox
        oAppointmentItem.MessageID = MessageID
        sContent = ""

        If oAppointmentItem.AppointmentItemGetFirstChunk() = 1 Then
            Do
                sContent = sContent & oAppointmentItem.ItemData

            Loop While oAppointmentItem.AppointmentItemGetNextChunk() = 1
            ' This 1 is provisional and is overwritten by the write result below.
            SetHeader = 1
            Headers = GetListItem(sContent, vbCrLf & vbCrLf, 1)
            MessageBody = GetMessageBody(sContent)

        Else
            ' When the item cannot be read, the write below still runs, so the stored text becomes
            ' just the new header and an empty body.
            Headers = ""
            MessageBody = ""
        End If

        If HeaderName = "Subject" Or HeaderName = "X-Location" Then
            HeaderValue = PriraTo.TransferEncoding.EncodeMIMEHeader(HeaderValue, "UTF-8", False, False)
        End If

        ' Replacement needs the exact text "Name: old value" followed by CRLF, which is put after
        ' the last line for the replace; InStr's position counts as True when non-zero.
        If InStr(1, Headers, HeaderName & ": ") Then
            sOldHeaderValue = PriraTo.modStrings.GetSubString(Headers, HeaderName & ": ", vbCr)
            Headers = Replace(Headers & vbCrLf, HeaderName & ": " & sOldHeaderValue & vbCrLf, HeaderName & ": " & HeaderValue & vbCrLf)
            ' Strips the CRLF that was added to the end for the replace.
            Headers = Left(Headers, Len(Headers) - 2)
        Else
            ' The new header goes on a line of its own after a CRLF; a value that already ends in
            ' CRLF loses it, so no blank line ends the headers early.
            If Right(HeaderValue, 2) = vbCrLf Then
                Headers = Headers & vbCrLf & HeaderName & ": " & Left(HeaderValue, Len(HeaderValue) - 2)
            Else
                Headers = Headers & vbCrLf & HeaderName & ": " & HeaderValue
            End If
        End If

        ' The body was decoded by GetMessageBody, so it is encoded again before being written
        ' back.
        MessageBody = PriraTo.TransferEncoding.EncodeMIMEHeader(MessageBody, "UTF-8", False, False)
        oAppointmentItem.ItemData = Headers & vbCrLf & vbCrLf & MessageBody
        If oAppointmentItem.AppointmentItemWriteFirstChunk = 1 Then
            SetHeader = 1
        Else
            SetHeader = 0
        End If
        oAppointmentItem = Nothing
    End Function
    ''' <summary>
    ''' Writes Headers and MessageBody as they stand, encoding the Subject and X-Location values in
    ''' place with Replace, so the fields should come from a prior read.
    ''' </summary>
    Public Function UpdateAppointmentItem() As Integer
        Dim oAppointmentItem As New CylaTia.Appointments.AppointmentItem
        Dim oSU As New StoreUtilities
        Dim sTemp As String
        oAppointmentItem.Host = ""
        oAppointmentItem.SetHost()
        oAppointmentItem.Postoffice = Postoffice
        oAppointmentItem.Mailbox = Mailbox
        oAppointmentItem.MessageID = MessageID
        MessageBody = PriraTo.TransferEncoding.EncodeMIMEHeader(MessageBody, "UTF-8", False, False)
        sTemp = oSU.GetHeaderValue(Headers, "Subject")
        Headers = Replace(Headers, "Subject: " & sTemp, "Subject: " & PriraTo.TransferEncoding.EncodeMIMEHeader(sTemp, "UTF-8", False, False))
        sTemp = oSU.GetHeaderValue(Headers, "X-Location")
        Headers = Replace(Headers, "X-Location: " & sTemp, "X-Location: " & PriraTo.TransferEncoding.EncodeMIMEHeader(sTemp, "UTF-8", False, False))
        oAppointmentItem.ItemData = Headers & vbCrLf & vbCrLf & MessageBody
        If oAppointmentItem.AppointmentItemWriteFirstChunk = 1 Then
            UpdateAppointmentItem = 1
        Else
            UpdateAppointmentItem = 0
        End If
        oAppointmentItem = Nothing
    End Function

    Public Function RemoveAppointmentItem() As Integer
        Dim oAppointmentItem As New CylaTia.Appointments.AppointmentItem
        oAppointmentItem.Host = ""
        oAppointmentItem.SetHost()
        oAppointmentItem.Postoffice = Postoffice
        oAppointmentItem.Mailbox = Mailbox
        oAppointmentItem.MessageID = MessageID
        RemoveAppointmentItem = oAppointmentItem.AppointmentItemDelete()
        oAppointmentItem = Nothing
    End Function
    ''' <summary>
    ''' Everything after the first blank line is the body. With more than two parts, parts from
    ''' index 1 on are rejoined with CRLF CRLF so blank lines inside the body survive. For example,
    ''' "H", blank line, "A", blank line, "B" splits into three parts and yields "A", blank line,
    ''' "B".
    ''' </summary>
    Private Function GetMessageBody(sContent As String) As String
        Dim lCtr As Integer
        GetMessageBody = ""
        Dim arrMessageParts() As String = Split(sContent, vbCrLf & vbCrLf)

        If arrMessageParts.Length > 0 Then
            If arrMessageParts.Length > 2 Then
                lCtr = 1
                Dim sTempMessage As String = ""

                Do
                    If lCtr <> arrMessageParts.Length - 1 Then
                        sTempMessage = sTempMessage & arrMessageParts(lCtr) & vbCrLf & vbCrLf
                    Else
                        sTempMessage = sTempMessage & arrMessageParts(lCtr)
                    End If
                    lCtr = lCtr + 1
                Loop While lCtr < arrMessageParts.Length
                GetMessageBody = PriraTo.TransferEncoding.DecodeMIMEHeader(sTempMessage, "UTF-8", False, False)
            Else
                ' An item with no blank line has no part at index 1, and the error from that index
                ' is skipped here instead of raised.
                On Error Resume Next
                Dim sBodyContent As String = arrMessageParts(1)
                GetMessageBody = PriraTo.TransferEncoding.DecodeMIMEHeader(sBodyContent, "UTF-8", False, False)
            End If
        Else
            GetMessageBody = ""
        End If
    End Function
End Class
