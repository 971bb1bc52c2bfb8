' Stand-in for the mail server's .NET API, written from the callers in src/: time helpers,
' time zones, the appointment index of a mailbox and the items it points at.
Namespace CylaTia.Administration

    Public Module modTime
        ' Adds lMinutes to the date; the offset text is not used by the callers here.
        Public Function ApplyTimeZoneOffsetToDate(ByVal FixedDate As Date, ByVal TimeOffset As String, ByVal lMinutes As Integer) As Date
            Return FixedDate.AddMinutes(lMinutes)
        End Function

        Public Function LocalToUTC(ByVal dLocal As Date) As Date
            Return DateTime.SpecifyKind(dLocal, DateTimeKind.Local).ToUniversalTime()
        End Function

        Public Function UTCToLocal(ByVal dUTC As Date) As Date
            Return DateTime.SpecifyKind(dUTC, DateTimeKind.Utc).ToLocalTime()
        End Function

        ' Marks a mail folder as changed: its DIRTY file holds the time (UTC) of the last change.
        Public Sub MakeFolderDirty(ByVal sPostoffice As String, ByVal sMailbox As String, ByVal sHost As String, ByVal sFolder As String)
            Dim sPath As String = Common.GetFolderPath(Common.GetPostofficeRoot(sPostoffice), sMailbox, sFolder)
            If Directory.Exists(sPath) Then File.WriteAllText(sPath & "\DIRTY", DateTime.UtcNow.ToString("s"))
        End Sub

        ' The 1-based item of a delimited string, "" past the last.
        Public Function GetListItem(ByVal sList As String, ByVal sDelimiter As String, ByVal nItem As Integer) As String
            Dim sItems As String() = Split(sList, sDelimiter)
            If nItem < 1 OrElse nItem > sItems.Length Then Return ""
            Return sItems(nItem - 1)
        End Function

        Public Function FileExists(ByVal sPath As String) As Boolean
            Return File.Exists(sPath)
        End Function

        Public Function FileOrDirectoryExists(ByVal sPath As String) As Boolean
            Return File.Exists(sPath) OrElse Directory.Exists(sPath)
        End Function

        Public Function getGUID() As String
            Return StoreLibrary.getGUID()
        End Function
    End Module

    Public Class StoreLibrary
        Public Shared Function getGUID() As String
            Return Guid.NewGuid().ToString("N").ToUpperInvariant()
        End Function
    End Class

    ' A time zone of System.TimeZoneInfo.
    Public Class InteropTimeZoneInfo
        Friend ReadOnly Info As TimeZoneInfo

        Friend Sub New(ByVal oInfo As TimeZoneInfo)
            Info = oInfo
        End Sub

        Public ReadOnly Property DisplayName As String
            Get
                Return Info.DisplayName
            End Get
        End Property

        ' The zone's offset from UTC at a date given in UTC or in the zone's own time.
        Public Function GetUtcOffset(ByVal dDate As Date, ByVal Kind As DateTimeKind) As TimeSpan
            If Kind = DateTimeKind.Utc Then Return Info.GetUtcOffset(DateTime.SpecifyKind(dDate, DateTimeKind.Utc))
            Return Info.GetUtcOffset(DateTime.SpecifyKind(dDate, DateTimeKind.Unspecified))
        End Function
    End Class

    Public Module modTimeZone
        ' Nothing for an empty or unknown zone id.
        Public Function GetTimeZonebyID(ByVal sID As String) As InteropTimeZoneInfo
            If String.IsNullOrEmpty(sID) Then Return Nothing
            Try
                Return New InteropTimeZoneInfo(TimeZoneInfo.FindSystemTimeZoneById(sID))
            Catch ex As TimeZoneNotFoundException
                Return Nothing
            Catch ex As InvalidTimeZoneException
                Return Nothing
            End Try
        End Function

        ' A VTIMEZONE block for the zone: with the adjustment rule in force in nYear, its standard and
        ' daylight parts from that year's transitions (yearly on the same weekday of the month);
        ' without one, a standard part at the base offset.
        Public Function GenerateVTimeZone(ByVal sID As String, ByVal oInfo As InteropTimeZoneInfo, ByVal nYear As Integer) As String
            Dim oBase As TimeSpan = oInfo.Info.BaseUtcOffset
            Dim oRule As TimeZoneInfo.AdjustmentRule = oInfo.Info.GetAdjustmentRules() _
                .Where(Function(r) r.DaylightDelta <> TimeSpan.Zero AndAlso r.DateStart.Year <= nYear AndAlso r.DateEnd.Year >= nYear) _
                .OrderBy(Function(r) Math.Abs(r.DateStart.Year - nYear)).FirstOrDefault()
            Dim sResult As String = "BEGIN:VTIMEZONE" & vbCrLf & "TZID:" & sID & vbCrLf
            If oRule Is Nothing Then
                sResult &= TimeZonePart("STANDARD", New Date(1601, 1, 1), oBase, oBase, False)
            Else
                sResult &= TimeZonePart("STANDARD", TransitionDate(oRule.DaylightTransitionEnd, nYear), oBase + oRule.DaylightDelta, oBase, True)
                sResult &= TimeZonePart("DAYLIGHT", TransitionDate(oRule.DaylightTransitionStart, nYear), oBase, oBase + oRule.DaylightDelta, True)
            End If
            Return sResult & "END:VTIMEZONE" & vbCrLf
        End Function

        Private Function TimeZonePart(ByVal sName As String, ByVal dStart As Date, ByVal oFrom As TimeSpan, ByVal oTo As TimeSpan, ByVal bYearly As Boolean) As String
            Dim sResult As String = "BEGIN:" & sName & vbCrLf & "DTSTART:" & dStart.ToString("yyyyMMdd\THHmmss") & vbCrLf &
                "TZOFFSETFROM:" & FormatOffset(oFrom) & vbCrLf & "TZOFFSETTO:" & FormatOffset(oTo) & vbCrLf
            If bYearly Then
                ' The weekday's number in the month, -1 for the last one.
                Dim nWeek As Integer = If(dStart.Day + 7 > Date.DaysInMonth(dStart.Year, dStart.Month), -1, (dStart.Day - 1) \ 7 + 1)
                sResult &= "RRULE:FREQ=YEARLY;BYMONTH=" & dStart.Month & ";BYDAY=" & nWeek & dStart.DayOfWeek.ToString().Substring(0, 2).ToUpperInvariant() & vbCrLf
            End If
            Return sResult & "END:" & sName & vbCrLf
        End Function

        Private Function FormatOffset(ByVal oOffset As TimeSpan) As String
            Return If(oOffset < TimeSpan.Zero, "-", "+") & Math.Abs(oOffset.Hours).ToString("00") & Math.Abs(oOffset.Minutes).ToString("00")
        End Function

        ' The local date and time of a transition in the year.
        Private Function TransitionDate(ByVal oTime As TimeZoneInfo.TransitionTime, ByVal nYear As Integer) As Date
            Dim dDate As Date
            If oTime.IsFixedDateRule Then
                dDate = New Date(nYear, oTime.Month, Math.Min(oTime.Day, Date.DaysInMonth(nYear, oTime.Month)))
            Else
                dDate = New Date(nYear, oTime.Month, 1)
                dDate = dDate.AddDays((oTime.DayOfWeek - dDate.DayOfWeek + 7) Mod 7 + (oTime.Week - 1) * 7)
                While dDate.Month <> oTime.Month
                    dDate = dDate.AddDays(-7)
                End While
            End If
            ' To the minute: some rules end a transition at hh:59:59.999.
            Return dDate.AddMinutes(Math.Round(oTime.TimeOfDay.TimeOfDay.TotalMinutes))
        End Function
    End Module

    ' The appointment index of a mailbox: <mailbox>\APPOINTMENTS.TAB, a line an entry with the
    ' period key, start and finish (seconds since 1970) and message id, TAB-separated.
    Public Class AppointmentItems
        Public Host As String = ""
        Public Postoffice As String = ""
        Public Mailbox As String = ""
        Public Period As String = ""
        Public StartTime As Long
        Public FinishTime As Long
        Public MessageID As String = ""

        Private oFound As List(Of String())
        Private nFound As Integer

        Public Sub SetHost()
        End Sub

        Private Shared Function MailboxPath(ByVal sPostoffice As String, ByVal sMailbox As String) As String
            Return Common.GetFolderPath(Common.GetPostofficeRoot(sPostoffice), sMailbox, "").TrimEnd("\"c)
        End Function

        Private Shared Function ReadIndex(ByVal sPostoffice As String, ByVal sMailbox As String) As List(Of String())
            Return ReadFileRows(MailboxPath(sPostoffice, sMailbox) & "\APPOINTMENTS.TAB")
        End Function

        Private Shared Sub WriteIndex(ByVal sPostoffice As String, ByVal sMailbox As String, ByVal oEntries As List(Of String()))
            Directory.CreateDirectory(MailboxPath(sPostoffice, sMailbox))
            WriteFileRows(MailboxPath(sPostoffice, sMailbox) & "\APPOINTMENTS.TAB", oEntries)
        End Sub

        Private Function Entry() As String()
            Return {Period, CStr(StartTime), CStr(FinishTime), MessageID}
        End Function

        Public Function AddAppointment() As Long
            Dim oEntries As List(Of String()) = ReadIndex(Postoffice, Mailbox)
            oEntries.Add(Entry())
            WriteIndex(Postoffice, Mailbox, oEntries)
            Return 1
        End Function

        ' 1 when an entry with this period, start, finish and message id was there and is removed.
        Public Function RemoveAppointment() As Long
            Dim oEntries As List(Of String()) = ReadIndex(Postoffice, Mailbox)
            Dim nIndex As Integer = oEntries.FindIndex(Function(e) e.SequenceEqual(Entry()))
            If nIndex < 0 Then Return 0
            oEntries.RemoveAt(nIndex)
            WriteIndex(Postoffice, Mailbox, oEntries)
            Return 1
        End Function

        ' The entries under exactly this period key, one a call; 1 while one is found.
        Public Function FindFirstAppointment() As Long
            oFound = ReadIndex(Postoffice, Mailbox).Where(Function(e) e.Length = 4 AndAlso e(0) = Period).ToList()
            nFound = 0
            Return FindNextAppointment()
        End Function

        Public Function FindNextAppointment() As Long
            If oFound Is Nothing OrElse nFound >= oFound.Count Then Return 0
            StartTime = CLng(oFound(nFound)(1))
            FinishTime = CLng(oFound(nFound)(2))
            MessageID = oFound(nFound)(3)
            nFound += 1
            Return 1
        End Function

        ' Gives the entry of the message id the new start, finish and period; 0 when it has none.
        Public Function EditAppointment(ByVal sPostoffice As String, ByVal sMailbox As String, ByVal sMessageID As String, ByVal lStart As Long, ByVal lFinish As Long, ByVal sPeriod As String) As Long
            Dim oEntries As List(Of String()) = ReadIndex(sPostoffice, sMailbox)
            Dim nIndex As Integer = oEntries.FindIndex(Function(e) e.Length = 4 AndAlso e(3) = sMessageID)
            If nIndex < 0 Then Return 0
            oEntries(nIndex) = {sPeriod, CStr(lStart), CStr(lFinish), sMessageID}
            WriteIndex(sPostoffice, sMailbox, oEntries)
            Return 1
        End Function

        ' The whole days that adding nMinutes moves dDate across (negative backwards).
        Private Shared Function DaysCrossed(ByVal dDate As Date, ByVal nMinutes As Long) As Integer
            Return CInt((dDate.AddMinutes(nMinutes).Date - dDate.Date).TotalDays)
        End Function

        ' Weekday bits Sunday = 1 to Saturday = 64, turned by the days crossed.
        Public Shared Function AdjustDOWMask(ByVal nMask As Long, ByVal dDate As Date, ByVal nMinutes As Long) As Long
            Dim nDays As Integer = (DaysCrossed(dDate, nMinutes) Mod 7 + 7) Mod 7
            Dim nResult As Long = 0
            For i As Integer = 0 To 6
                If (nMask And (1L << i)) <> 0 Then nResult = nResult Or (1L << ((i + nDays) Mod 7))
            Next
            Return nResult
        End Function

        ' The day moved by the days crossed, wrapping over the length of the month left behind.
        Public Shared Function AdjustRecurrenceDayOfMonth(ByVal nDay As Long, ByVal dDate As Date, ByVal nMinutes As Long) As Long
            Dim dMoved As Date = dDate.AddMinutes(nMinutes)
            Dim nResult As Long = nDay + DaysCrossed(dDate, nMinutes)
            If nResult > Date.DaysInMonth(dDate.Year, dDate.Month) Then nResult -= Date.DaysInMonth(dDate.Year, dDate.Month)
            If nResult < 1 Then nResult += Date.DaysInMonth(dMoved.Year, dMoved.Month)
            Return nResult
        End Function

        ' The month moved by the months that adding nMinutes moves dDate across, as the day steps
        ' work from the date. nDay, the day after both of modCalendar's day steps, tells nothing
        ' of the step between them.
        Public Shared Function AdjustRecurrenceMonthOfYear(ByVal nMonth As Long, ByVal nDay As Long, ByVal dDate As Date, ByVal nMinutes As Long) As Long
            Dim dMoved As Date = dDate.AddMinutes(nMinutes)
            Dim nMonths As Integer = (dMoved.Year - dDate.Year) * 12 + dMoved.Month - dDate.Month
            Return ((nMonth - 1 + nMonths) Mod 12 + 12) Mod 12 + 1
        End Function
    End Class

End Namespace

Namespace CylaTia.Appointments
    ' An appointment item's text, kept as a file named by MessageID in the mailbox's Calendar folder.
    Public Class AppointmentItem
        Public Host As String = ""
        Public Postoffice As String = ""
        Public Mailbox As String = ""
        Public MessageID As String = ""
        Public ItemData As String = ""

        Private Const CHUNK_SIZE As Integer = 1024
        Private sText As String
        Private nRead As Integer

        Public Sub SetHost()
        End Sub

        Private Function FolderPath() As String
            Return Common.GetFolderPath(Common.GetPostofficeRoot(Postoffice), Mailbox, "Calendar")
        End Function

        Private Function ItemPath() As String
            Return FolderPath() & "\" & MessageID
        End Function

        ' Writes ItemData as the whole item.
        Public Function AppointmentItemWriteFirstChunk() As Long
            Directory.CreateDirectory(FolderPath())
            File.WriteAllText(ItemPath(), ItemData)
            Return 1
        End Function

        ' The item's text a chunk a call through ItemData; 1 while a chunk was read (the first
        ' call also for an empty item), 0 when the item is not there.
        Public Function AppointmentItemGetFirstChunk() As Long
            If MessageID = "" OrElse Not File.Exists(ItemPath()) Then Return 0
            sText = File.ReadAllText(ItemPath())
            nRead = 0
            ItemData = ""
            AppointmentItemGetNextChunk()
            Return 1
        End Function

        Public Function AppointmentItemGetNextChunk() As Long
            If sText Is Nothing OrElse nRead >= sText.Length Then
                ItemData = ""
                Return 0
            End If
            ItemData = sText.Substring(nRead, Math.Min(CHUNK_SIZE, sText.Length - nRead))
            nRead += ItemData.Length
            Return 1
        End Function

        Public Function AppointmentItemDelete() As Long
            If MessageID = "" OrElse Not File.Exists(ItemPath()) Then Return 0
            File.Delete(ItemPath())
            Return 1
        End Function

        ' Gives the first property line named sProperty outside a VTIMEZONE block (folded lines
        ' included) the value sValue and the parameter sTZID ("TZID=...", "VALUE=DATE", none when
        ' empty); an event without the property gets it before its END:VEVENT.
        Public Shared Function ReplaceVCALPropertyValue(ByVal sVCal As String, ByVal sProperty As String, ByVal sValue As String, ByVal b1 As Boolean, ByVal b2 As Boolean, ByVal b3 As Boolean, ByVal b4 As Boolean, ByVal sTZID As String) As String
            Dim sNewLine As String = If(sVCal.Contains(vbCrLf), vbCrLf, vbLf)
            Dim oLines As New List(Of String)(Split(sVCal, sNewLine))
            Dim sLine As String = sProperty & If(String.IsNullOrEmpty(sTZID), "", ";" & sTZID) & ":" & sValue
            Dim bInZone As Boolean = False
            For i As Integer = 0 To oLines.Count - 1
                If String.Equals(oLines(i), "BEGIN:VTIMEZONE", StringComparison.OrdinalIgnoreCase) Then bInZone = True
                If String.Equals(oLines(i), "END:VTIMEZONE", StringComparison.OrdinalIgnoreCase) Then bInZone = False
                If bInZone Then Continue For
                If String.Equals(oLines(i).Split(":"c, ";"c)(0), sProperty, StringComparison.OrdinalIgnoreCase) Then
                    oLines(i) = sLine
                    While i + 1 < oLines.Count AndAlso (oLines(i + 1).StartsWith(" ") OrElse oLines(i + 1).StartsWith(vbTab))
                        oLines.RemoveAt(i + 1)
                    End While
                    Return String.Join(sNewLine, oLines)
                End If
                If String.Equals(oLines(i), "END:VEVENT", StringComparison.OrdinalIgnoreCase) Then
                    oLines.Insert(i, sLine)
                    Return String.Join(sNewLine, oLines)
                End If
            Next
            Return sVCal
        End Function

        ' Puts sVTimeZone in place of the item's VTIMEZONE block, or before its first VEVENT when it
        ' has none.
        Public Shared Function ReplaceVCALTimezoneValue(ByVal sVCal As String, ByVal sVTimeZone As String) As String
            Dim sNewLine As String = If(sVCal.Contains(vbCrLf), vbCrLf, vbLf)
            Dim sZone As String = sVTimeZone.Replace(vbCrLf, vbLf).TrimEnd(ControlChars.Lf).Replace(vbLf, sNewLine)
            Dim nStart As Integer = sVCal.IndexOf("BEGIN:VTIMEZONE", StringComparison.OrdinalIgnoreCase)
            If nStart >= 0 Then
                Dim nEnd As Integer = sVCal.IndexOf("END:VTIMEZONE", nStart, StringComparison.OrdinalIgnoreCase)
                If nEnd >= 0 Then Return sVCal.Substring(0, nStart) & sZone & sVCal.Substring(nEnd + "END:VTIMEZONE".Length)
            End If
            nStart = sVCal.IndexOf("BEGIN:VEVENT", StringComparison.OrdinalIgnoreCase)
            If nStart < 0 Then Return sVCal
            Return sVCal.Substring(0, nStart) & sZone & sNewLine & sVCal.Substring(nStart)
        End Function
    End Class
End Namespace

Namespace CylaTia.Connections
    ' No client connects here: what would be sent is recorded in Sent.
    Public Class Notify
        Public Shared ReadOnly Sent As New List(Of String)

        ' The notice: action, type, postoffice, mailbox, folder, extra and item list, TAB-separated.
        Public Function BuildGenericResponseHeader(ByVal sAction As String, ByVal sType As String, ByVal sPostoffice As String, ByVal sMailbox As String, ByVal sFolder As String, ByVal sExtra As String, ByVal sList As String) As String
            Return String.Join(vbTab, {sAction, sType, sPostoffice, sMailbox, sFolder, sExtra, sList})
        End Function

        ' The ids of a delimited list, empty ones left out, separated by commas.
        Public Function FormatDelimitedMessageList(ByVal sIDs As String, ByVal sDelimiter As String) As String
            Return String.Join(",", Split(sIDs, sDelimiter).Where(Function(s) s.Trim().Length > 0).Select(Function(s) s.Trim()))
        End Function

        ' Records "postoffice/mailbox folder application: notice"; returns the clients reached (none).
        Public Function SendToAllClients(ByVal sPostoffice As String, ByVal sMailbox As String, ByVal sFolder As String, ByVal sApplication As String, ByVal sResponse As String, ByVal nLength As Long) As Long
            Sent.Add(sPostoffice & "/" & sMailbox & " " & sFolder & " " & sApplication & ": " & Left(sResponse, CInt(nLength)))
            Return 0
        End Function
    End Class
End Namespace
