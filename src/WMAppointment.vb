''' <summary>
''' StartDate and FinishDate are untyped and go through CDate, so they must hold date-convertible
''' values.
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
        Dim oAppointmetType As modCalendar.AppointmentType

        ' A new ID is a GUID plus ".MAI"; it is copied to MessageID only after the store call.
        oAppointmetType.MessageID = StoreLibrary.getGUID() & ".MAI"
        oAppointmetType.StartDate = StartDate
        oAppointmetType.Postoffice = Postoffice
        oAppointmetType.Mailbox = Mailbox
        oAppointmetType.FinishDate = FinishDate
        ' CInt(TimezoneOffset) throws on non-numeric text; the sign is flipped, so "60" is applied
        ' as -60 minutes.
        oAppointmetType.StartDate = ApplyTimeZoneOffsetToDate(CDate(oAppointmetType.StartDate), "", CInt(TimezoneOffset) * -1)
        oAppointmetType.FinishDate = ApplyTimeZoneOffsetToDate(CDate(oAppointmetType.FinishDate), "", CInt(TimezoneOffset) * -1)
        AddAppointment = modCalendar.AddAppointment(oAppointmetType)
        MakeFolderDirty(Postoffice, Mailbox, "", "\Calendar")
        MessageID = oAppointmetType.MessageID
    End Function

    Public Function RemoveAppointment() As Integer
        Dim oAppointmetType As modCalendar.AppointmentType
        oAppointmetType.MessageID = MessageID
        oAppointmetType.Postoffice = Postoffice
        oAppointmetType.Mailbox = Mailbox
        RemoveAppointment = modCalendar.RemoveAppointment(oAppointmetType)
        MakeFolderDirty(Postoffice, Mailbox, "", "\Calendar")
    End Function

    Public Function MoveAppointment(NewStartDate, NewFinishDate) As Integer
        Dim oAppointmetType As modCalendar.AppointmentType
        Dim lResult As Integer
        Dim oItem As New WMAppointmentItem
        ' A move is a remove then an add under the same MessageID, and StartDate and FinishDate
        ' hold the shifted values afterwards. The remove also deletes the item, so it is read
        ' first and written back with the new times.
        NewStartDate = ApplyTimeZoneOffsetToDate(CDate(NewStartDate), "", CInt(TimezoneOffset) * -1)
        NewFinishDate = ApplyTimeZoneOffsetToDate(CDate(NewFinishDate), "", CInt(TimezoneOffset) * -1)
        oAppointmetType.MessageID = MessageID
        oAppointmetType.Postoffice = Postoffice
        oAppointmetType.Mailbox = Mailbox
        oItem.Postoffice = Postoffice
        oItem.Mailbox = Mailbox
        oItem.MessageID = MessageID
        oItem.GetAppointmentItem(MessageID)
        modCalendar.RemoveAppointment(oAppointmetType)
        StartDate = NewStartDate
        FinishDate = NewFinishDate
        oAppointmetType.StartDate = StartDate
        oAppointmetType.FinishDate = FinishDate
        lResult = modCalendar.AddAppointment(oAppointmetType)
        oItem.UpdateAppointmentItem()
        oItem.SetHeader("X-StartTime", CDate(StartDate).ToString("HH:mm dd MMM, yyyy"))
        oItem.SetHeader("X-FinishTime", CDate(FinishDate).ToString("HH:mm dd MMM, yyyy"))
        MakeFolderDirty(Postoffice, Mailbox, "", "\Calendar")
        MoveAppointment = lResult
    End Function
#End Region
End Class
