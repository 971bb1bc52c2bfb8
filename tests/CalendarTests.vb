''' <summary>
''' Exercises the calendar through its two stored layers: an index entry per appointment
''' (WMAppointment, read back through WMCalendar listings and Administration.AppointmentItems) and a
''' header-and-body item under the same message id (WMAppointmentItem). Add writes both layers in
''' that order, and the tests then list, edit, move and remove through them, checking offset
''' conversion, non-ASCII headers, row order and link forms. The second half writes raw StoreItem
''' properties with a fixed vCalendar and drives modCalendar.UpdateAppointmentTime, checking UTC
''' storage, rewritten vCalendar times and zones, recurrence fields and change notices. Each test
''' starts from SampleInstallation.Fresh, so state passes only between steps of one test.
''' </summary>
Public Class CalendarTests
    ''' <summary>
    ''' Every helper and direct store call uses this postoffice, so only the mailbox varies.
    ''' </summary>
    Private Const PO As String = "ExamplePO"

    ' Adds an appointment as a calendar page does: the index entry, then the item under its id.
    Private Function Add(ByVal sMailbox As String, ByVal sSubject As String, ByVal dStart As Date, ByVal dFinish As Date, ByVal sBody As String, Optional ByVal sOffset As String = "0") As String
        ' AddAppointment must run first: it fills MessageID, which the item takes as its own id
        ' and which is returned, so both layers share one key.
        Dim oAppointment As New WMAppointment With {.Postoffice = PO, .Mailbox = sMailbox, .StartDate = dStart, .FinishDate = dFinish, .TimezoneOffset = sOffset}
        Assert.Equal(1, oAppointment.AddAppointment())
        Dim oItem As New WMAppointmentItem With {.Postoffice = PO, .Mailbox = sMailbox, .MessageID = oAppointment.MessageID, .Subject = sSubject,
            .StartTime = dStart, .FinishTime = dFinish, .MessageBody = sBody, .TimezoneOffset = sOffset}
        Assert.Equal(1, oItem.AddAppointmentItem())
        Return oAppointment.MessageID
    End Function

    ''' <summary>
    ''' Listings always read mailbox "jo"; the offset should match the one used when adding, since
    ''' it is applied again on reading.
    ''' </summary>
    Private Function Calendar(ByVal dStart As Date, ByVal dFinish As Date, Optional ByVal sOffset As String = "0") As WMCalendar
        Return New WMCalendar With {.Postoffice = PO, .Mailbox = "jo", .StartDate = dStart, .FinishDate = dFinish, .TimezoneOffset = sOffset}
    End Function

    ''' <summary>
    ''' Only the key fields are set; headers and body come later through GetHeader or
    ''' GetAppointmentItem.
    ''' </summary>
    Private Function Item(ByVal sID As String) As WMAppointmentItem
        Return New WMAppointmentItem With {.Postoffice = PO, .Mailbox = "jo", .MessageID = sID}
    End Function

    <Fact>
    Public Sub AddedAppointmentIsListedForItsMonth()
        SampleInstallation.Fresh()
        Dim sID As String = Add("jo", "Team meeting", #3/5/2024 2:00:00 PM#, #3/5/2024 3:30:00 PM#, "Agenda" & vbCrLf & vbCrLf & "1. Budget", "60")
        ' The header keeps the time with the offset taken off: 14:00 with offset "60" is stored as
        ' 13:00.
        Assert.Equal(#3/5/2024 1:00:00 PM#.ToString("HH:mm dd MMM, yyyy"), Item(sID).GetHeader("X-StartTime"))

        ' Listing with the same offset adds the 60 minutes back, giving the 14:00 that was added;
        ' Single also proves the month holds one row.
        Dim oRow As DataRow = Calendar(#3/1/2024#, #3/31/2024#, "60").ListAppointments(False, "view.aspx").Tables(0).Rows.Cast(Of DataRow).Single()
        Assert.Equal("Team meeting", oRow("Name"))
        Assert.Equal(#3/5/2024 2:00:00 PM#, oRow("StartDate"))
        Assert.Equal(#3/5/2024 3:30:00 PM#, oRow("EndDate"))
        Assert.Equal("Agenda" & vbCrLf & vbCrLf & "1. Budget", oRow("Description"))
        ' A page with no query gets "?ID=" and the message id.
        Assert.Equal("view.aspx?ID=" & sID, oRow("Link"))
    End Sub

    <Fact>
    Public Sub ItemHeadersKeepNonAsciiText()
        SampleInstallation.Fresh()
        Dim sID As String = Add("jo", "Grüße aus Köln", #3/5/2024 9:00:00 AM#, #3/5/2024 10:00:00 AM#, "Tschüß" & vbCrLf & vbCrLf & "bis dann")
        Dim oItem As WMAppointmentItem = Item(sID)
        ' GetHeader gives readable text while the raw Headers loaded below contain no "ü", so
        ' headers are stored in an ASCII form and decoded on read.
        Assert.Equal("Grüße aus Köln", oItem.GetHeader("Subject"))
        ' Returns 1 when the item is found and loaded, 0 when it is not.
        Assert.Equal(1, oItem.GetAppointmentItem(sID))
        Assert.DoesNotContain("ü", oItem.Headers)

        ' The location is added, then changed while it is the last header line.
        Assert.Equal(1, oItem.SetHeader("X-Location", "Café Zürich"))
        ' The second call replaces the value instead of adding a second X-Location line.
        Assert.Equal(1, oItem.SetHeader("X-Location", "Bäckerei"))
        Assert.Equal(1, oItem.SetHeader("Subject", "Übersicht ✓"))
        Assert.Equal("Bäckerei", oItem.GetHeader("X-Location"))
        ' A new header whose value ends in a line break gets a line of its own.
        Assert.Equal(1, oItem.SetHeader("X-Category", "Work" & vbCrLf))
        ' The trailing line break is not part of the read value, and the headers around it still
        ' read back unchanged.
        Assert.Equal("Work", oItem.GetHeader("X-Category"))
        Assert.Equal("Bäckerei", oItem.GetHeader("X-Location"))
        Assert.Equal("Übersicht ✓", oItem.GetHeader("Subject"))
        ' Reloading shows the body, blank line included, untouched by the header edits.
        oItem.GetAppointmentItem(sID)
        Assert.Equal("Tschüß" & vbCrLf & vbCrLf & "bis dann", oItem.MessageBody)

        ' UpdateAppointmentItem takes plain Subject and X-Location values.
        oItem.Headers = "Subject: Plan B – neu" & vbCrLf & "X-Location: Saal Ä"
        oItem.MessageBody = "Änderung"
        Assert.Equal(1, oItem.UpdateAppointmentItem())
        Assert.Equal("Plan B – neu", oItem.GetHeader("Subject"))
        Assert.Equal("Saal Ä", oItem.GetHeader("X-Location"))

        ' Removal gives 1 once; after it loading gives 0 and a second removal also gives 0.
        Assert.Equal(1, oItem.RemoveAppointmentItem())
        Assert.Equal(0, oItem.GetAppointmentItem(sID))
        Assert.Equal(0, oItem.RemoveAppointmentItem())
    End Sub

    <Fact>
    Public Sub MovedAppointmentCanBeRemoved()
        SampleInstallation.Fresh()
        Dim sID As String = Add("jo", "Dentist", #3/5/2024 9:00:00 AM#, #3/5/2024 10:00:00 AM#, "Bring card")
        ' Only id and offset are set: the entry is found by MessageID and the new times come as
        ' arguments.
        Dim oAppointment As New WMAppointment With {.Postoffice = PO, .Mailbox = "jo", .MessageID = sID, .TimezoneOffset = "0"}
        Assert.Equal(1, oAppointment.MoveAppointment(#3/12/2024 11:00:00 AM#, #3/12/2024 12:00:00 PM#))

        ' The row shows the new start while name and description are kept, so a move changes only
        ' the times.
        Dim oRow As DataRow = Calendar(#3/1/2024#, #3/31/2024#).ListAppointments(False).Tables(0).Rows.Cast(Of DataRow).Single()
        Assert.Equal("Dentist", oRow("Name"))
        Assert.Equal(#3/12/2024 11:00:00 AM#, oRow("StartDate"))
        Assert.Equal("Bring card", oRow("Description"))

        ' Both layers go: the listing returns Nothing rather than an empty table, and the item can
        ' no longer be loaded.
        Assert.Equal(1, oAppointment.RemoveAppointment())
        Assert.Null(Calendar(#3/1/2024#, #3/31/2024#).ListAppointments(False))
        Assert.Equal(0, Item(sID).GetAppointmentItem(sID))
    End Sub

    <Fact>
    Public Sub ListingFollowsPeriodKeysAndLinkForms()
        SampleInstallation.Fresh()
        Dim sMorning As String = Add("jo", "Morning", #3/5/2024 9:00:00 AM#, #3/5/2024 10:00:00 AM#, "a")
        Dim sTrip As String = Add("jo", "Trip", #3/6/2024 8:00:00 PM#, #3/8/2024 9:00:00 AM#, "b")
        Dim sAfternoon As String = Add("jo", "Afternoon", #3/5/2024 2:00:00 PM#, #3/5/2024 3:00:00 PM#, "c")
        Dim sBackwards As String = Add("jo", "Backwards", #3/20/2024 10:00:00 AM#, #3/20/2024 9:00:00 AM#, "d")

        ' Day entries come day by day, the month entry (spanning days) after them.
        Dim oRows As DataRow() = Calendar(#3/1/2024#, #3/31/2024#).ListAppointments(True, "view.aspx?mode=day").Tables(0).Rows.Cast(Of DataRow).ToArray()
        ' Within a day rows follow start time; Trip spans three days, so it comes after all
        ' single-day entries though it starts before Backwards.
        Assert.Equal({"Morning", "Afternoon", "Backwards", "Trip"}, oRows.Select(Function(r) CStr(r("Name"))).ToArray())
        Assert.Equal("javascript: OpenNewWindow('view.aspx?mode=day&ID=" & sTrip & "',570,450)", oRows(3)("Link"))

        ' A finish before the start becomes start + one hour, and the index is written back.
        Assert.Equal(#3/20/2024 11:00:00 AM#, oRows(2)("EndDate"))
        ' The day's index is read directly to check that the correction was stored, not only
        ' shown.
        Dim oIndex As New Administration.AppointmentItems With {.Postoffice = PO, .Mailbox = "jo", .Period = "Y24M03D20"}
        Assert.Equal(1, oIndex.FindFirstAppointment())
        ' These times count in seconds: the stored finish is the start plus 3600, one hour.
        Assert.Equal(oIndex.StartTime + 3600, oIndex.FinishTime)

        Dim oView As DataView = Calendar(#3/1/2024#, #3/31/2024#).ListAppointmentsDV(False, "view.aspx")
        ' The columns come in this fixed order; the positional reads that follow (3 for Link, 4
        ' for Description) depend on it.
        Assert.Equal({"Name", "StartDate", "EndDate", "Link", "Description", "ForeColor", "BackColor"}, oView.Table.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName).ToArray())
        Assert.Equal("view.aspx?ID=" & sMorning, oView(0)(3))
        Assert.Equal("a", oView(0)(4))
        ' With no page, Link is the bare message id; row 1 is Afternoon by the day-then-time
        ' order.
        Assert.Equal(sAfternoon, Calendar(#3/1/2024#, #3/31/2024#).ListAppointments(False).Tables(0).Rows(1)("Link"))

        ' An empty period gives Nothing from both listing methods, so callers must test for
        ' Nothing before using Tables or Count.
        Assert.Null(Calendar(#4/1/2024#, #4/30/2024#).ListAppointments(False))
        Assert.Null(Calendar(#4/1/2024#, #4/30/2024#).ListAppointmentsDV(False))

        ' A range over the year end finds January's item; a second listing gives the same rows.
        Dim sJanuary As String = Add("jo", "New year", #1/2/2025 9:00:00 AM#, #1/2/2025 10:00:00 AM#, "e")
        ' The range crosses the change of year, so the lookup must step from December into
        ' January.
        Dim oCalendar As WMCalendar = Calendar(#12/1/2024#, #1/31/2025#)
        Assert.Equal(sJanuary, oCalendar.ListAppointments(False).Tables(0).Rows.Cast(Of DataRow).Single()("Link"))
        ' A second listing on the same object gives the same single row.
        Assert.Equal(1, oCalendar.ListAppointmentsDV(False).Count)
    End Sub

    ' --- Moving a stored calendar item in time (UpdateAppointmentTime) ---

    Private Const VCAL As String = "BEGIN:VCALENDAR" & vbCrLf & "BEGIN:VTIMEZONE" & vbCrLf & "TZID:Old" & vbCrLf & "BEGIN:STANDARD" & vbCrLf &
        "DTSTART:16010101T000000" & vbCrLf & "TZOFFSETFROM:+0000" & vbCrLf & "TZOFFSETTO:+0000" & vbCrLf & "END:STANDARD" & vbCrLf & "END:VTIMEZONE" & vbCrLf &
        "BEGIN:VEVENT" & vbCrLf & "DTSTART;TZID=Old:20240701T080000" & vbCrLf & "DTEND;TZID=Old:20240701T090000" & vbCrLf &
        "LAST-MODIFIED:20240101T000000Z" & vbCrLf & "SUMMARY:Review" & vbCrLf & "END:VEVENT" & vbCrLf & "END:VCALENDAR"

    ''' <summary>
    ''' A new StoreItem each time, so asserts read what was saved rather than values held in an
    ''' earlier object.
    ''' </summary>
    Private Function OpenStore(ByVal sMailbox As String) As StoreItem
        Dim oStore As New StoreItem With {.Postoffice = PO, .Mailbox = sMailbox, .Folder = "Calendar"}
        oStore.OpenFolder()
        Return oStore
    End Function

    ' A calendar item starting 2024-07-01 08:00 UTC, with properties besides the start and vCalendar.
    Private Sub SaveItem(ByVal sConfig As String, ByVal sMailbox As String, ByVal sID As String, ParamArray sProperties As String())
        ' The folder is created first so the save has a place to write; CreateDirectory does
        ' nothing if it exists.
        Directory.CreateDirectory(Path.Combine(sConfig, "Postoffices", PO, "mailboxes", sMailbox, "Calendar"))
        Dim oStore As StoreItem = OpenStore(sMailbox)
        ' PR_START_DATE holds UTC; the vCalendar gives the same instant as 08:00 in zone "Old",
        ' whose offsets are both +0000.
        oStore.SetProperty(sID, "PR_START_DATE", #7/1/2024 8:00:00 AM#)
        oStore.SetProperty(sID, "PR_BNP_vCalendar", VCAL)
        ' Extra arguments are name, value pairs written after the defaults, so a pair can override
        ' PR_START_DATE, as R2 does.
        For i As Integer = 0 To sProperties.Length - 1 Step 2
            oStore.SetProperty(sID, sProperties(i), sProperties(i + 1))
        Next
        Assert.Equal(1, oStore.Save())
    End Sub

    <Fact>
    Public Sub UpdateAppointmentTimeMovesItemInMailboxZone()
        SaveItem(SampleInstallation.Fresh(), "cal", "A1")
        ' Sent is shared, so it is emptied to count only this test's notices.
        Connections.Notify.Sent.Clear()
        ' Arguments: postoffice, mailbox, resource path, item id, local start and finish, a GMT
        ' offset in minutes, and the all-day flag.
        Assert.Equal(1, modCalendar.UpdateAppointmentTime(PO, "cal", "", "A1", #7/1/2024 9:00:00 AM#, #7/1/2024 10:30:00 AM#, 0, False))

        ' Berlin is UTC+2 in July: the stored times are UTC, the vCalendar's are local.
        Assert.Equal("2024-07-01T07:00:00", OpenStore("cal").GetProperty("A1", "PR_START_DATE"))
        Assert.Equal("2024-07-01T08:30:00", OpenStore("cal").GetProperty("A1", "PR_END_DATE"))
        Dim sVCal As String = OpenStore("cal").GetProperty("A1", "PR_BNP_vCalendar")
        Assert.Contains("DTSTART;TZID=Europe/Berlin:20240701T090000" & vbCrLf, sVCal)
        Assert.Contains("DTEND;TZID=Europe/Berlin:20240701T103000" & vbCrLf, sVCal)
        ' The VTIMEZONE block is rebuilt for the mailbox zone and the "Old" block dropped, so no
        ' TZID points at a removed zone.
        Assert.Contains("TZID:Europe/Berlin" & vbCrLf & "BEGIN:STANDARD" & vbCrLf & "DTSTART:20241027T030000" & vbCrLf & "TZOFFSETFROM:+0200" & vbCrLf & "TZOFFSETTO:+0100", sVCal)
        Assert.Contains("BEGIN:DAYLIGHT" & vbCrLf & "DTSTART:20240331T020000" & vbCrLf & "TZOFFSETFROM:+0100" & vbCrLf & "TZOFFSETTO:+0200" & vbCrLf & "RRULE:FREQ=YEARLY;BYMONTH=3;BYDAY=-1SU", sVCal)
        Assert.DoesNotContain("Old", sVCal)
        ' LAST-MODIFIED is rewritten as current UTC; the -1 to 2 minute window allows for clock
        ' steps and run time.
        Dim dModified As Date = Date.ParseExact(PriraTo.modStrings.GetSubString(sVCal, "LAST-MODIFIED:", "Z"), "yyyyMMdd\THHmmss", Nothing)
        Assert.InRange((Date.UtcNow - dModified).TotalMinutes, -1, 2)
        Assert.Equal({"ExamplePO/cal \ WEBMAIL: MOD" & vbTab & "MSG" & vbTab & "ExamplePO" & vbTab & "cal" & vbTab & "Calendar" & vbTab & vbTab & "A1"}, Connections.Notify.Sent.ToArray())
    End Sub

    <Fact>
    Public Sub UpdateAppointmentTimeBranches()
        Dim sConfig As String = SampleInstallation.Fresh()
        Connections.Notify.Sent.Clear()
        SaveItem(sConfig, "cal", "A1")
        ' An unknown item or mailbox returns 0, sends no notice and leaves the stored start at
        ' 08:00.
        Assert.Equal(0, modCalendar.UpdateAppointmentTime(PO, "cal", "", "NONE", #7/1/2024 9:00:00 AM#, #7/1/2024 10:00:00 AM#, 0, False))
        Assert.Equal(0, modCalendar.UpdateAppointmentTime(PO, "nobody", "", "A1", #7/1/2024 9:00:00 AM#, #7/1/2024 10:00:00 AM#, 0, False))
        Assert.Empty(Connections.Notify.Sent)
        Assert.Equal("2024-07-01T08:00:00", OpenStore("cal").GetProperty("A1", "PR_START_DATE"))

        ' No mailbox time zone: the GMTOffset argument and UTC times.
        SaveItem(sConfig, "nozone", "B1")
        ' With no mailbox zone the offset argument is added to local time: 09:00 plus -120 minutes
        ' gives 07:00 UTC.
        Assert.Equal(1, modCalendar.UpdateAppointmentTime(PO, "nozone", "", "B1", #7/1/2024 9:00:00 AM#, #7/1/2024 10:00:00 AM#, -120, False))
        Assert.Equal("2024-07-01T07:00:00", OpenStore("nozone").GetProperty("B1", "PR_START_DATE"))
        Dim sVCal As String = OpenStore("nozone").GetProperty("B1", "PR_BNP_vCalendar")
        ' The vCalendar then gets UTC times with a Z and no TZID, and its existing VTIMEZONE block
        ' is kept.
        Assert.Contains(vbCrLf & "DTSTART:20240701T070000Z" & vbCrLf & "DTEND:20240701T080000Z" & vbCrLf, sVCal)
        Assert.Contains("TZID:Old", sVCal)

        ' All-day event, its folder named by the resource id.
        Assert.Equal(1, modCalendar.UpdateAppointmentTime(PO, "cal", "Calendar/A1.ics", "A1", #7/3/2024#, #7/4/2024#, 0, True))
        Assert.Equal("2024-07-03T00:00:00", OpenStore("cal").GetProperty("A1", "PR_START_DATE"))
        Assert.Contains("DTSTART;VALUE=DATE:20240703" & vbCrLf & "DTEND;VALUE=DATE:20240704" & vbCrLf, OpenStore("cal").GetProperty("A1", "PR_BNP_vCalendar"))

        ' A recurring item (Mondays, day 1, July) moved from 10:00 to 01:00 local: Sunday 30 June in UTC.
        SaveItem(sConfig, "cal", "R1", "PR_BNP_IsRecurring", "-1", "PR_BNP_RecurrenceDayOfWeekMask", "2", "PR_BNP_RecurrenceDayOfMonth", "1", "PR_BNP_RecurrenceMonthOfYear", "7")
        Assert.Equal(1, modCalendar.UpdateAppointmentTime(PO, "cal", "", "R1", #7/1/2024 1:00:00 AM#, #7/1/2024 2:00:00 AM#, 0, False))
        Dim oStore As StoreItem = OpenStore("cal")
        ' 01:00 Berlin summer time is 23:00 UTC the day before, a Sunday, so the mask goes from 2
        ' (Monday) to 1, day 30, month 6.
        Assert.Equal("2024-06-30T23:00:00", oStore.GetProperty("R1", "PR_START_DATE"))
        Assert.Equal("1", oStore.GetProperty("R1", "PR_BNP_RecurrenceDayOfWeekMask"))
        Assert.Equal("30", oStore.GetProperty("R1", "PR_BNP_RecurrenceDayOfMonth"))
        Assert.Equal("6", oStore.GetProperty("R1", "PR_BNP_RecurrenceMonthOfYear"))
        ' The pattern start is the new local start day's midnight in UTC: 00:00 Berlin is 22:00
        ' UTC on the 30th.
        Assert.Equal("2024-06-30T22:00:00", oStore.GetProperty("R1", "PR_BNP_PatternStartDate"))
        ' Three notices: the nozone move, the all-day move and this one; the failed calls sent
        ' none.
        Assert.Equal(3, Connections.Notify.Sent.Count)

        ' A yearly item on Wednesday 31 July in UTC (1 August 00:30 local): moved to 01:00 local it is
        ' still 31 July in UTC, moved on to 09:00 local it is Thursday 1 August.
        SaveItem(sConfig, "cal", "R2", "PR_START_DATE", "2024-07-31T22:30:00", "PR_BNP_IsRecurring", "-1", "PR_BNP_RecurrenceDayOfWeekMask", "8", "PR_BNP_RecurrenceDayOfMonth", "31", "PR_BNP_RecurrenceMonthOfYear", "7")
        ' Moves R2 to the given local start for one hour, reopens the store and returns mask, day
        ' and month joined by spaces.
        Dim Masks = Function(dLocalStart As Date) As String
                        Assert.Equal(1, modCalendar.UpdateAppointmentTime(PO, "cal", "", "R2", dLocalStart, dLocalStart.AddHours(1), 0, False))
                        oStore = OpenStore("cal")
                        Return String.Join(" ", {"DayOfWeekMask", "DayOfMonth", "MonthOfYear"}.Select(Function(s) oStore.GetProperty("R2", "PR_BNP_Recurrence" & s)))
                    End Function
        ' 01:00 local is 23:00 UTC on the 31st, still Wednesday, so the fields stay: the UTC day
        ' decides, not the local one.
        Assert.Equal("8 31 7", Masks(#8/1/2024 1:00:00 AM#))
        ' 09:00 local is 07:00 UTC on Thursday the 1st of August, so the mask doubles to 16 and
        ' day and month follow.
        Assert.Equal("16 1 8", Masks(#8/1/2024 9:00:00 AM#))
    End Sub
End Class
