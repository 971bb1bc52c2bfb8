''' <summary>
''' Reads one mailbox's appointments from an appointment store, converts their stored times to local
''' dates, and either returns them as table rows or lays them out on a grid of equal time intervals.
''' The public Postoffice, Mailbox, StartDate, FinishDate and TimezoneOffset fields must be set
''' before a listing call, and TimeUnit and TimeUnitSize as well before any grid call. A fetch fills
''' the private Appointments array and sets AppointmentCount, and every later loop trusts that count
''' to match the array. For the grid, SetAppointmentIndexes must run before BuildCalendar, because
''' BuildCalendar reads the Column value that it assigns.
''' </summary>
Public Class WMCalendar
    ''' <summary>
    ''' Interval string passed to DateDiff and DateAdd (for example "n" for minutes or "h" for
    ''' hours); it sets the unit in which grid indexes are measured.
    ''' </summary>
    Public TimeUnit As String
    Public StartDate As Date
    Public FinishDate As Date
    ''' <summary>
    ''' Number of TimeUnit units in one grid interval; the grid code divides by it, so zero cannot
    ''' be used.
    ''' </summary>
    Public TimeUnitSize As Integer
    Public NumAppointmentBlocks As Integer
    Public Postoffice As String
    Public Mailbox As String
    ''' <summary>
    ''' Number of filled entries in Appointments; the fetch methods raise it, and the column,
    ''' concurrency and grid loops all run from 0 to this value minus one.
    ''' </summary>
    Public AppointmentCount As Integer
    ''' <summary>
    ''' Largest number of appointments found in any single grid interval; BuildCalendar only ever
    ''' raises it.
    ''' </summary>
    Public ConcurrentAppointmentCount As Integer
    ''' <summary>
    ''' Passed unchanged to modTime.ApplyTimeZoneOffsetToDate for every converted start and finish
    ''' time.
    ''' </summary>
    Public TimezoneOffset As String = "600"

    ''' <summary>
    ''' One fetched appointment: local start and finish dates held as Object, the store's message
    ''' ID, the subject line, and a display column.
    ''' </summary>
    Private Structure TAppointment
        Public StartTime As Object
        Public FinishTime As Object
        Public AppointmentID As String
        Public Description As String
        ''' <summary>
        ''' One-based column chosen by SetAppointmentIndexes so that overlapping appointments never
        ''' share a column; it stays 0 until assigned.
        ''' </summary>
        Public Column As Integer
    End Structure

    ''' <summary>
    ''' One grid interval. Each string field is a tab-separated list with one entry appended per
    ''' appointment covering the interval, in the same order, so the nth entry of each list
    ''' describes the same appointment.
    ''' </summary>
    Private Structure TInterval
        Public StartTime As Object
        Public Appointments As String
        Public AppointmentIndexes As String
        Public Descriptions As String
        Public FirstListItem As String
        Public AppointmentCount As Integer
        Public ConcurrencyIndexes As String
        Public IntervalRowSizeList As String
    End Structure

    ''' <summary>
    ''' Filled by the fetch methods and read by the listing, column and grid code; stays Nothing
    ''' when a fetch finds no items.
    ''' </summary>
    Private Appointments() As TAppointment

    Private Calendar() As TInterval

    Private LastAppointments As String
    Private LastAppointmentIndexes As String

    Private Const adBSTR As Short = 8
    Private Const adInteger As Short = 3

    Public Sub OnEndPage()
    End Sub

    ''' <summary>
    ''' Queries the store for one period built from both dates and keeps only items lying wholly
    ''' inside the range after the timezone shift. It appends to whatever AppointmentCount already
    ''' holds and always returns 1.
    ''' </summary>
    Private Function GetAppointmentsPeriod(dtStartDate As Date, dtFinishDate As Date, ByRef dtAppointments() As TAppointment) As Integer
        Dim dtStartDateTime As Date
        Dim dtFinishDateTime As Date
        Dim sAppointmentID As String
        Dim appointmentItems As CylaTia.Administration.AppointmentItems
        Dim myAppointmentItem As WMAppointmentItem

        myAppointmentItem = New WMAppointmentItem
        appointmentItems = New CylaTia.Administration.AppointmentItems

        myAppointmentItem.Postoffice = Postoffice
        myAppointmentItem.Mailbox = Mailbox

        appointmentItems.Host = ""
        appointmentItems.SetHost()

        appointmentItems.Mailbox = Mailbox
        appointmentItems.Postoffice = Postoffice

        appointmentItems.SetHost()

        ' The store is searched by a period key rather than by date range, so the range filter
        ' below does the exact trimming.
        appointmentItems.Period = modCalendar.GetPeriod(dtStartDate, dtFinishDate)

        appointmentItems.MessageID = ""
        If appointmentItems.FindFirstAppointment() = 1 Then
            Do
                ' Times here are converted with GetWindowsDate, while GetAppointmentsAppointments
                ' reads the same fields as Unix seconds.
                dtStartDateTime = modTime.ApplyTimeZoneOffsetToDate(modCalendar.GetWindowsDate(appointmentItems.StartTime), "", TimezoneOffset)
                dtFinishDateTime = modTime.ApplyTimeZoneOffsetToDate(modCalendar.GetWindowsDate(appointmentItems.FinishTime), "", TimezoneOffset)
                sAppointmentID = appointmentItems.MessageID

                ' An item is kept only when it starts at or after dtStartDate and ends at or
                ' before dtFinishDate, so items crossing either edge are dropped.
                If (dtStartDateTime.ToOADate >= dtStartDate.ToOADate) And (dtFinishDateTime.ToOADate <= dtFinishDate.ToOADate) Then
                    AppointmentCount = AppointmentCount + 1
                    ' The array grows by one for each kept item, so its length stays equal to
                    ' AppointmentCount.
                    ReDim Preserve dtAppointments(AppointmentCount - 1)
                    dtAppointments(AppointmentCount - 1).AppointmentID = sAppointmentID
                    dtAppointments(AppointmentCount - 1).StartTime = dtStartDateTime
                    dtAppointments(AppointmentCount - 1).FinishTime = dtFinishDateTime
                    myAppointmentItem.MessageID = sAppointmentID
                    ' Subject comes from a separate WMAppointmentItem lookup keyed by the same
                    ' message ID.
                    dtAppointments(AppointmentCount - 1).Description = myAppointmentItem.GetHeader("Subject")
                End If

                appointmentItems.MessageID = ""
            Loop While appointmentItems.FindNextAppointment() = 1
        End If

        appointmentItems = Nothing
        GetAppointmentsPeriod = 1
    End Function

    ''' <summary>
    ''' Walks every day of every month from the start month to the finish month, querying one period
    ''' per day and then a month-level period, and copies every item found. Items are not trimmed to
    ''' the exact dates, so anything in the start or finish month is included. Returns 1 whenever it
    ''' finishes.
    ''' </summary>
    Private Function GetAppointmentsAppointments(dtStartDate As Date, dtFinishDate As Date, ByRef dtAppointments() As TAppointment) As Integer
        Dim myDateTime As Date
        Dim dtStartDateTime As Date
        Dim dtFinishDateTime As Date
        Dim intYear As Integer
        Dim intMonth As Integer
        Dim intDay As Integer
        Dim appointmentItems As New CylaTia.Administration.AppointmentItems
        Dim sAppointmentID As String

        Dim myAppointmentItem As New WMAppointmentItem
        Dim newSeconds As Long
        Dim newFinishSeconds As Long

        myAppointmentItem.Postoffice = Postoffice
        myAppointmentItem.Mailbox = Mailbox
        appointmentItems.Host = ""
        appointmentItems.SetHost()

        appointmentItems.Mailbox = Mailbox
        appointmentItems.Postoffice = Postoffice
        appointmentItems.SetHost()

        appointmentItems.MessageID = ""

        ' Each listing starts afresh, so a second call does not append the same items again.
        AppointmentCount = 0
        dtAppointments = Nothing

        ' Months are walked from the start month to the finish month, across year ends: intMonth
        ' counts on from the start year's January and each month uses its own year. When nothing
        ' is found, the array stays Nothing.
        If dtStartDate.Month + 12 * dtStartDate.Year <= dtFinishDate.Month + 12 * dtFinishDate.Year Then
            For intMonth = dtStartDate.Month To dtFinishDate.Month + 12 * (dtFinishDate.Year - dtStartDate.Year)
                ' Example: a start month of November and a finish month of February in the next
                ' year make intMonth run 11 to 14; at 13, intYear is the start year plus 1 and the
                ' month is (13 - 1) Mod 12 + 1 = 1.
                intYear = dtStartDate.Year + (intMonth - 1) \ 12
                For intDay = 1 To DateTime.DaysInMonth(intYear, (intMonth - 1) Mod 12 + 1)
                    myDateTime = New Date(intYear, (intMonth - 1) Mod 12 + 1, intDay)
                    ' Day key is "Y", two-digit year, "M", two-digit month, "D", two-digit day;
                    ' the month pass below uses the same form without the day part.
                    appointmentItems.Period = "Y" & Format(myDateTime, "yy") & "M" & Format(myDateTime, "MM") & "D" & Format(intDay, "00")

                    If appointmentItems.FindFirstAppointment() = 1 Then
                        Do
                            ' Store times are seconds passed to ConvertFromUnixDate; the timezone
                            ' shift is applied later, when the item is copied into the array.
                            newSeconds = appointmentItems.StartTime

                            dtStartDateTime = modCalendar.ConvertFromUnixDate(CInt(newSeconds))
                            dtFinishDateTime = modCalendar.ConvertFromUnixDate(appointmentItems.FinishTime)

                            ' When an item finishes before it starts, its finish is reset to one
                            ' hour (3600 seconds) after its start.
                            If dtStartDateTime > dtFinishDateTime Then
                                newFinishSeconds = appointmentItems.StartTime + 3600
                                ' The corrected finish is written back to the store as well as to
                                ' the local copy, so later reads see the repaired item.
                                appointmentItems.EditAppointment(appointmentItems.Postoffice, appointmentItems.Mailbox, appointmentItems.MessageID, appointmentItems.StartTime, CInt(newFinishSeconds), appointmentItems.Period)

                                appointmentItems.FinishTime = CInt(newFinishSeconds)
                                dtFinishDateTime = modCalendar.ConvertFromUnixDate(appointmentItems.FinishTime)
                            End If

                            sAppointmentID = appointmentItems.MessageID

                            ' Every item returned for the day period is added; nothing here
                            ' filters by time or removes duplicates.
                            AppointmentCount = AppointmentCount + 1
                            ReDim Preserve dtAppointments(AppointmentCount - 1)
                            dtAppointments(AppointmentCount - 1).AppointmentID = sAppointmentID
                            dtAppointments(AppointmentCount - 1).StartTime =
                                modTime.ApplyTimeZoneOffsetToDate(dtStartDateTime, "", TimezoneOffset)
                            dtAppointments(AppointmentCount - 1).FinishTime =
                                modTime.ApplyTimeZoneOffsetToDate(dtFinishDateTime, "", TimezoneOffset)
                            myAppointmentItem.MessageID = sAppointmentID
                            dtAppointments(AppointmentCount - 1).Description = myAppointmentItem.GetHeader("Subject")

                            appointmentItems.MessageID = ""
                        Loop While appointmentItems.FindNextAppointment() = 1
                    End If
                Next

                Dim myMonthDateTime As Date


                ' Second query per month, keyed by year and month only, picks up items filed under
                ' the month rather than under a single day.
                myMonthDateTime = New Date(intYear, (intMonth - 1) Mod 12 + 1, 1)
                appointmentItems.Period =
                     "Y" & Format(myMonthDateTime, "yy") & "M" & Format(myMonthDateTime, "MM")

                If appointmentItems.FindFirstAppointment() = 1 Then
                    Do
                        ' Same conversion as the day pass, but with no repair of items whose
                        ' finish is before their start.
                        dtStartDateTime = modCalendar.ConvertFromUnixDate(CInt(appointmentItems.StartTime))
                        dtFinishDateTime = modCalendar.ConvertFromUnixDate(CInt(appointmentItems.FinishTime))

                        sAppointmentID = appointmentItems.MessageID
                        AppointmentCount = AppointmentCount + 1
                        ReDim Preserve dtAppointments(AppointmentCount - 1)
                        dtAppointments(AppointmentCount - 1).AppointmentID = sAppointmentID
                        dtAppointments(AppointmentCount - 1).StartTime =
                            modTime.ApplyTimeZoneOffsetToDate(dtStartDateTime, "", TimezoneOffset)
                        dtAppointments(AppointmentCount - 1).FinishTime =
                            modTime.ApplyTimeZoneOffsetToDate(dtFinishDateTime, "", TimezoneOffset)
                        myAppointmentItem.MessageID = sAppointmentID
                        dtAppointments(AppointmentCount - 1).Description = myAppointmentItem.GetHeader("Subject")
                        appointmentItems.MessageID = ""
                    Loop While appointmentItems.FindNextAppointment() = 1
                End If

            Next

        End If

        myAppointmentItem = Nothing
        appointmentItems = Nothing
        GetAppointmentsAppointments = 1

    End Function

    ''' <summary>
    ''' Converts an appointment start into a zero-based interval index counted from the StartDate
    ''' field, clamping starts before it to 0. Example with TimeUnit "n" and TimeUnitSize 30: a
    ''' start 75 minutes after StartDate gives 75 / 30 = 2.5, which becomes 2 when stored in the
    ''' Integer.
    ''' </summary>
    Public Function GetStartIndex(ByVal StartTime As Date, ByVal AppointmentStartTime As Date) As Integer
        Dim lngIndex As Integer

        ' The / operator yields a Double, and the Integer assignment rounds to nearest with ties
        ' to even, so 105 minutes gives 3.5 and index 4.
        lngIndex = DateDiff(TimeUnit, StartDate, AppointmentStartTime) / TimeUnitSize

        If lngIndex <= 0 Then
            lngIndex = 0
        End If

        GetStartIndex = lngIndex
    End Function

    ''' <summary>
    ''' Gives the last interval index an appointment reaches, capped at the last interval before
    ''' FinishTime; both indexes are counted from the StartDate field.
    ''' </summary>
    Public Function GetFinishIndex(ByVal StartTime As Object, ByVal FinishTime As Object, ByVal AppointmentFinishTime As Object) As Object
        Dim lngIntervalFinishIndex As Integer
        Dim lngAppointmentFinishIndex As Integer

        ' Example with 30-minute intervals and a finish 540 minutes after StartDate: 540 / 30 - 1
        ' = 17, the last slot of an 18-slot grid. An appointment ending 120 minutes in gets 3,
        ' covering the slot that ends at its finish.
        lngIntervalFinishIndex = DateDiff(TimeUnit, StartDate, CDate(FinishTime)) / TimeUnitSize - 1
        lngAppointmentFinishIndex = DateDiff(TimeUnit, StartDate, CDate(AppointmentFinishTime)) / TimeUnitSize - 1

        If lngAppointmentFinishIndex > lngIntervalFinishIndex Then
            lngAppointmentFinishIndex = lngIntervalFinishIndex
        End If

        GetFinishIndex = lngAppointmentFinishIndex
    End Function

    ''' <summary>
    ''' Appends sValue to a separated list, adding no separator before the first item: an empty list
    ''' with "a" gives "a"; "a" with "b" gives "a", the separator, then "b".
    ''' </summary>
    Private Function GetListFragment(sList As String, sSeparator As String, sValue As String) As String
        If Len(sList) = 0 Then
            GetListFragment = sValue
        Else
            GetListFragment = sList & sSeparator & sValue
        End If
    End Function

    ''' <summary>
    ''' Returns False when any other appointment that overlaps the given one already holds
    ''' lngColumn, otherwise True.
    ''' </summary>
    Private Function CheckConcurrency(lngAppointmentIndex As Integer, ByRef Appointments() As TAppointment, lngColumn As Integer) As Boolean
        Dim intCount As Integer

        CheckConcurrency = True

        For intCount = 0 To AppointmentCount - 1
            If Not (lngAppointmentIndex = intCount) Then
                ' Two appointments are apart only when the other lies wholly before this start or
                ' wholly after this finish; touching ends count as overlap, so 09:00 to 10:00 and
                ' 10:00 to 11:00 conflict.
                If Not ((Appointments(intCount).StartTime < Appointments(lngAppointmentIndex).StartTime And
                         Appointments(intCount).FinishTime < Appointments(lngAppointmentIndex).StartTime) Or
                        (Appointments(intCount).StartTime > Appointments(lngAppointmentIndex).FinishTime And
                         Appointments(intCount).FinishTime > Appointments(lngAppointmentIndex).FinishTime)) Then

                    ' Appointments later in the array still have Column 0, and candidate columns
                    ' start at 1, so only already-placed appointments can block a column.
                    If Appointments(intCount).Column = lngColumn Then
                        CheckConcurrency = False
                        Exit For
                    End If

                End If
            End If
        Next
    End Function

    ''' <summary>
    ''' Greedy column assignment in array order: the first appointment takes column 1 and each later
    ''' one takes the lowest column not held by an earlier appointment it overlaps.
    ''' </summary>
    Private Function SetAppointmentIndexes(ByRef Appointments() As TAppointment) As Integer
        Dim lngIndex As Integer
        Dim lngColumn As Integer
        Dim lngResult As Integer

        lngResult = 1

        If AppointmentCount > 0 Then
            Appointments(0).Column = 1

            For lngIndex = 1 To AppointmentCount - 1

                ' Columns 1 to 1000 are tried; if all are blocked, the appointment keeps its
                ' current Column value.
                lngColumn = 1
                Do
                    If CheckConcurrency(lngIndex, Appointments, lngColumn) Then
                        Appointments(lngIndex).Column = lngColumn
                        Exit Do
                    Else
                        lngColumn = lngColumn + 1
                    End If
                Loop While lngColumn <= 1000

            Next

        End If

    End Function

    ''' <summary>
    ''' Counts the appointments that overlap the interval, with the same inclusive-edge test as
    ''' CheckConcurrency, so an appointment ending exactly at the interval start is counted.
    ''' </summary>
    Private Function GetConcurrentAppointments(dtIntervalStartDateTime As Date, dtIntervalFinishDateTime As Date, ByRef Appointments() As TAppointment) As Integer
        Dim lngIndex As Integer
        Dim lngConcurrencyCount As Integer
        Dim lngConcurrencyIndex As Integer

        lngConcurrencyCount = 0

        For lngIndex = 0 To AppointmentCount - 1

            If Not ((Appointments(lngIndex).StartTime < dtIntervalStartDateTime And Appointments(lngIndex).FinishTime < dtIntervalStartDateTime) Or
                    (Appointments(lngIndex).StartTime > dtIntervalFinishDateTime And Appointments(lngIndex).FinishTime > dtIntervalFinishDateTime)) Then
                lngConcurrencyCount = lngConcurrencyCount + 1
            End If
        Next

        lngConcurrencyIndex = lngConcurrencyCount

        GetConcurrentAppointments = lngConcurrencyIndex
    End Function

    ''' <summary>
    ''' Builds the grid: for each appointment, every interval from its start index to its finish
    ''' index gets one more entry appended to each of its lists and one more to its count.
    ''' </summary>
    Private Function BuildCalendar(dtStartDate As Date, dtFinishDate As Date, ByRef dtAppointments() As TAppointment, ByRef dtCalendar() As TInterval) As Integer
        Dim dtIntervalStartDate As Date
        Dim dtIntervalFinishDate As Date
        Dim intIntervalStartIndex As Integer
        Dim intIntervalFinishIndex As Integer
        Dim intIntervalIndex As Integer
        Dim intIndex As Integer
        Dim intTotalTimeUnits As Integer

        ' Example: StartDate 08:00, dtFinishDate 17:00, TimeUnit "n", TimeUnitSize 30 gives 540 /
        ' 30 = 18 intervals, indexes 0 to 17.
        intTotalTimeUnits = DateDiff(TimeUnit, StartDate, dtFinishDate) / TimeUnitSize

        ' ReDim without Preserve starts every interval empty, with zero counts and no list text.
        ReDim dtCalendar(intTotalTimeUnits - 1)

        For intIndex = 0 To AppointmentCount - 1

            intIntervalStartIndex = GetStartIndex(dtStartDate, dtAppointments(intIndex).StartTime)
            intIntervalFinishIndex = GetFinishIndex(dtStartDate, dtFinishDate, dtAppointments(intIndex).FinishTime)

            For intIntervalIndex = intIntervalStartIndex To intIntervalFinishIndex

                dtIntervalStartDate = DateAdd(TimeUnit, intIntervalIndex * TimeUnitSize, StartDate)
                dtIntervalFinishDate = DateAdd(TimeUnit, (intIntervalIndex + 1) * TimeUnitSize, StartDate)

                ' The "hh" format gives a 12-hour clock, so 13:30 shows as 01:30.
                dtCalendar(intIntervalIndex).StartTime =
                    dtIntervalStartDate.ToString("hh:mm")
                ' The Boolean result is appended as text, "True" only in the appointment's first
                ' interval, so a renderer can tell where each appointment begins.
                dtCalendar(intIntervalIndex).FirstListItem =
                    GetListFragment(dtCalendar(intIntervalIndex).FirstListItem, vbTab, intIntervalIndex = intIntervalStartIndex)
                dtCalendar(intIntervalIndex).AppointmentCount = dtCalendar(intIntervalIndex).AppointmentCount + 1
                ' Every appointment covering this interval appends the same total overlap count,
                ' so the list repeats one value per entry.
                dtCalendar(intIntervalIndex).ConcurrencyIndexes =
                    GetListFragment(dtCalendar(intIntervalIndex).ConcurrencyIndexes, vbTab,
                                    GetConcurrentAppointments(dtIntervalStartDate, dtIntervalFinishDate, dtAppointments))
                dtCalendar(intIntervalIndex).AppointmentIndexes =
                    GetListFragment(dtCalendar(intIntervalIndex).AppointmentIndexes, vbTab, dtAppointments(intIndex).Column)
                dtCalendar(intIntervalIndex).Appointments =
                    GetListFragment(dtCalendar(intIntervalIndex).Appointments, vbTab, dtAppointments(intIndex).AppointmentID)
                dtCalendar(intIntervalIndex).Descriptions =
                    GetListFragment(dtCalendar(intIntervalIndex).Descriptions, vbTab, dtAppointments(intIndex).Description)
                ' Number of intervals left for this appointment counting the current one: an
                ' appointment covering indexes 2 to 5 appends 4 at index 2, 3 at index 3, and 1 at
                ' index 5.
                dtCalendar(intIntervalIndex).IntervalRowSizeList =
                    GetListFragment(dtCalendar(intIntervalIndex).IntervalRowSizeList, vbTab, intIntervalFinishIndex - intIntervalIndex + 1)

                ' Keeps ConcurrentAppointmentCount at the largest per-interval count seen, which a
                ' caller can use to size the number of columns.
                If dtCalendar(intIntervalIndex).AppointmentCount > ConcurrentAppointmentCount Then
                    ConcurrentAppointmentCount = dtCalendar(intIntervalIndex).AppointmentCount
                End If

            Next

        Next

    End Function

    ''' <summary>
    ''' Fetches appointments for StartDate to FinishDate and returns them as one table with name,
    ''' dates, body, link and two colours. Returns Nothing when nothing is found.
    ''' </summary>
    Public Function ListAppointments(bOpenNewWindow As Boolean, Optional sLinkPage As String = "") As DataSet
        Dim intReturn As Integer
        Dim rowAppointments As DataRow = Nothing
        Dim myDataset As DataSet = Nothing
        Dim myAppointmentsTable As DataTable = Nothing

        intReturn = GetAppointmentsAppointments(Me.StartDate, Me.FinishDate, Appointments)

        ' The day-by-day fetch leaves Appointments as Nothing when no item is found, so this check
        ' covers the empty case.
        If intReturn = 1 And Not IsNothing(Appointments) Then

            myAppointmentsTable = New DataTable("AppointmentsTable")

            myAppointmentsTable.Columns.Add(New DataColumn("Name", System.Type.GetType("System.String")))
            myAppointmentsTable.Columns.Add(New DataColumn("StartDate", System.Type.GetType("System.DateTime")))
            myAppointmentsTable.Columns.Add(New DataColumn("EndDate", System.Type.GetType("System.DateTime")))
            myAppointmentsTable.Columns.Add(New DataColumn("Description", System.Type.GetType("System.String")))
            myAppointmentsTable.Columns.Add(New DataColumn("Link", System.Type.GetType("System.String")))
            myAppointmentsTable.Columns.Add(New DataColumn("ForeColor", System.Type.GetType("System.String")))
            myAppointmentsTable.Columns.Add(New DataColumn("BackColor", System.Type.GetType("System.String")))
            Dim i As Integer

            Dim myRandomColor As New RandomColor()

            If Me.Appointments.Length > 0 Then
                For i = 0 To Appointments.Length - 1
                    rowAppointments = myAppointmentsTable.NewRow()
                    ' Name holds the subject; the Description column is filled from the message
                    ' body further down.
                    rowAppointments(0) = Me.Appointments(i).Description
                    rowAppointments(1) = Me.Appointments(i).StartTime
                    rowAppointments(2) = Me.Appointments(i).FinishTime

                    Dim myAppointmentItem As WMAppointmentItem = New WMAppointmentItem()
                    myAppointmentItem.MessageID = Me.Appointments(i).AppointmentID
                    myAppointmentItem.Postoffice = Me.Postoffice
                    myAppointmentItem.Mailbox = Me.Mailbox

                    ' A separate item is loaded for each row to read its MessageBody, so every row
                    ' costs one more store lookup.
                    myAppointmentItem.GetAppointmentItem(Me.Appointments(i).AppointmentID)

                    rowAppointments(3) = myAppointmentItem.MessageBody

                    ' The ID is added with "&" when the link page already has a query string and
                    ' with "?" when it does not.
                    If Len(sLinkPage) > 0 Then
                        Dim myOpenPrefix As String
                        If InStr(sLinkPage, "?") > 0 Then
                            myOpenPrefix = "&"
                        Else
                            myOpenPrefix = "?"
                        End If

                        If bOpenNewWindow Then
                            rowAppointments(4) = "javascript: OpenNewWindow('" & sLinkPage & myOpenPrefix & "ID=" & Me.Appointments(i).AppointmentID & "',570,450)"
                        Else
                            rowAppointments(4) = sLinkPage & myOpenPrefix & "ID=" & Me.Appointments(i).AppointmentID
                        End If
                    Else
                        ' With no link page the Link column holds the bare message ID.
                        rowAppointments(4) = Me.Appointments(i).AppointmentID
                    End If

                    ' Each row gets a new random dark foreground and light background from one
                    ' RandomColor instance.
                    rowAppointments(5) = myRandomColor.GetRandomDarkColor()
                    rowAppointments(6) = myRandomColor.GetRandomLightColor()

                    myAppointmentsTable.Rows.Add(rowAppointments)
                Next

                myDataset = New DataSet("AppointmentsDS")
                myDataset.Tables.Add(myAppointmentsTable)
            End If
        End If

        Return myDataset


    End Function


    ''' <summary>
    ''' Same fetch and rows as ListAppointments, returned as a DataView; Nothing is returned when no
    ''' appointments are found.
    ''' </summary>
    Public Function ListAppointmentsDV(bOpenNewWindow As Boolean, Optional sLinkPage As String = "") As System.Collections.ICollection
        Dim intReturn As Integer
        Dim rowAppointments As DataRow = Nothing
        Dim myDataTable As DataTable = Nothing
        Dim myDataView As DataView = Nothing

        intReturn = GetAppointmentsAppointments(Me.StartDate, Me.FinishDate, Appointments)

        If intReturn = 1 And Not IsNothing(Appointments) Then

            myDataTable = New DataTable("AppointmentsTable")

            myDataTable.Columns.Add(New DataColumn("Name", System.Type.GetType("System.String")))
            myDataTable.Columns.Add(New DataColumn("StartDate", System.Type.GetType("System.DateTime")))
            myDataTable.Columns.Add(New DataColumn("EndDate", System.Type.GetType("System.DateTime")))
            ' Link is column 3 and Description column 4 here, the reverse of ListAppointments, so
            ' numeric column indexes differ between the two.
            myDataTable.Columns.Add(New DataColumn("Link", System.Type.GetType("System.String")))
            myDataTable.Columns.Add(New DataColumn("Description", System.Type.GetType("System.String")))
            myDataTable.Columns.Add(New DataColumn("ForeColor", System.Type.GetType("System.String")))
            myDataTable.Columns.Add(New DataColumn("BackColor", System.Type.GetType("System.String")))
            Dim i As Integer

            Dim myRandomColor As New RandomColor()

            If Me.Appointments.Length > 0 Then
                For i = 0 To Appointments.Length - 1
                    rowAppointments = myDataTable.NewRow()
                    rowAppointments(0) = Me.Appointments(i).Description
                    rowAppointments(1) = Me.Appointments(i).StartTime
                    rowAppointments(2) = Me.Appointments(i).FinishTime

                    Dim myAppointmentItem As WMAppointmentItem = New WMAppointmentItem()
                    myAppointmentItem.MessageID = Me.Appointments(i).AppointmentID
                    myAppointmentItem.Postoffice = Me.Postoffice
                    myAppointmentItem.Mailbox = Me.Mailbox

                    myAppointmentItem.GetAppointmentItem(Me.Appointments(i).AppointmentID)

                    If Len(sLinkPage) > 0 Then
                        Dim myOpenPrefix As String
                        If InStr(sLinkPage, "?") > 0 Then
                            myOpenPrefix = "&"
                        Else
                            myOpenPrefix = "?"
                        End If

                        If bOpenNewWindow Then
                            rowAppointments(3) = "javascript: OpenNewWindow('" & sLinkPage & myOpenPrefix & "ID=" & Me.Appointments(i).AppointmentID & "',570,450)"
                        Else
                            rowAppointments(3) = sLinkPage & myOpenPrefix & "ID=" & Me.Appointments(i).AppointmentID
                        End If
                    Else
                        rowAppointments(3) = Me.Appointments(i).AppointmentID
                    End If

                    ' Description receives the message body loaded above, not the subject.
                    rowAppointments(4) = myAppointmentItem.MessageBody
                    rowAppointments(5) = myRandomColor.GetRandomDarkColor()
                    rowAppointments(6) = myRandomColor.GetRandomLightColor()

                    myDataTable.Rows.Add(rowAppointments)
                Next

                ' The view wraps the table without a sort or filter, so rows stay in fetch order.
                myDataView = New DataView(myDataTable)
            End If
        End If

        Return myDataView


    End Function

End Class
