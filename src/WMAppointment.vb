''' <summary>
''' Keeps one calendar entry for one mailbox in one postoffice, with the public fields serving as
''' both input and output. AddAppointment makes a fresh ".MAI" message ID from a GUID and shifts
''' both dates by the negated TimezoneOffset, applied only to the record passed to modCalendar, so
''' StartDate and FinishDate keep the values given. It then stores the new ID in MessageID for later
''' calls. RemoveAppointment and MoveAppointment need MessageID, Postoffice and Mailbox set first,
''' and MoveAppointment returns the result of its add, not its remove. Every call marks the
''' "\Calendar" folder dirty.
''' </summary>
Public Class WMAppointment
    Public Mailbox As String
    Public Postoffice As String
    Public StartDate
    Public FinishDate
    Public MessageID As String
    Public TimezoneOffset As String
#Region "Members"

    Public Function AddAppointment() As Integer
        Dim oAppointmentType As modCalendar.AppointmentType

        oAppointmentType.MessageID = StoreLibrary.getGUID() & ".MAI"
        oAppointmentType.StartDate = StartDate
        oAppointmentType.Postoffice = Postoffice
        oAppointmentType.Mailbox = Mailbox
        oAppointmentType.FinishDate = FinishDate
        oAppointmentType.StartDate = ApplyTimeZoneOffsetToDate(CDate(oAppointmentType.StartDate), "", CInt(TimezoneOffset) * -1)
        oAppointmentType.FinishDate = ApplyTimeZoneOffsetToDate(CDate(oAppointmentType.FinishDate), "", CInt(TimezoneOffset) * -1)
        AddAppointment = modCalendar.AddAppointment(oAppointmentType)
        MakeFolderDirty(Postoffice, Mailbox, "", "\Calendar")
        MessageID = oAppointmentType.MessageID
    End Function

    Public Function RemoveAppointment() As Integer
        Dim oAppointmentType As modCalendar.AppointmentType
        oAppointmentType.MessageID = MessageID
        oAppointmentType.Postoffice = Postoffice
        oAppointmentType.Mailbox = Mailbox
        RemoveAppointment = modCalendar.RemoveAppointment(oAppointmentType)
        MakeFolderDirty(Postoffice, Mailbox, "", "\Calendar")
    End Function

    Public Function MoveAppointment(NewStartDate, NewFinishDate) As Integer
        Dim oAppointmentType As modCalendar.AppointmentType
        Dim lResult As Integer
        Dim oItem As New WMAppointmentItem
        ' A move is a remove then an add under the same MessageID, and StartDate and FinishDate
        ' hold the shifted values afterwards. The remove also deletes the item, so it is read
        ' first and written back with the new times.
        NewStartDate = ApplyTimeZoneOffsetToDate(CDate(NewStartDate), "", CInt(TimezoneOffset) * -1)
        NewFinishDate = ApplyTimeZoneOffsetToDate(CDate(NewFinishDate), "", CInt(TimezoneOffset) * -1)
        oAppointmentType.MessageID = MessageID
        oAppointmentType.Postoffice = Postoffice
        oAppointmentType.Mailbox = Mailbox
        oItem.Postoffice = Postoffice
        oItem.Mailbox = Mailbox
        oItem.MessageID = MessageID
        oItem.GetAppointmentItem(MessageID)
        modCalendar.RemoveAppointment(oAppointmentType)
        StartDate = NewStartDate
        FinishDate = NewFinishDate
        oAppointmentType.StartDate = StartDate
        oAppointmentType.FinishDate = FinishDate
        lResult = modCalendar.AddAppointment(oAppointmentType)
        oItem.UpdateAppointmentItem()
        oItem.SetHeader("X-StartTime", CDate(StartDate).ToString("HH:mm dd MMM, yyyy"))
        oItem.SetHeader("X-FinishTime", CDate(FinishDate).ToString("HH:mm dd MMM, yyyy"))
        MakeFolderDirty(Postoffice, Mailbox, "", "\Calendar")
        MoveAppointment = lResult
    End Function
#End Region
End Class
