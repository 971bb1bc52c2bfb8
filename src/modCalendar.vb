' Holds the calendar helpers for appointments. Appointments are registered and removed through
' AppointmentItems, keyed by a period string from GetPeriod and by seconds-since-1970 times.
' UpdateAppointmentTime rewrites a stored appointment's times, recurrence fields and vCalendar
' text. It does this in a fixed order: open the folder, select the item, set properties, save,
' close, then notify clients only after a successful save. The remaining functions convert dates,
' format vCalendar times, build RFC 2047 Q-encoded header words, unfold quoted-printable lines and
' list system time zones and cultures.
Imports System.Collections.Generic
Imports CylaTia.Administration
Imports CylaTia.MIME
Imports System.Text.RegularExpressions

Public Module modCalendar
  Const MAX_LINE_CHARS = 75 ' Maximum number of characters in a line - RFC-2445
  ''' <summary>
  ''' Used in UpdateAppointmentTime as the length of the leading yyyy year read from a formatted
  ''' vCalendar date string.
  ''' </summary>
  Const NUM_CHARS_TO_INSPECT As Long = 4 ' Num characters to determine buffer increase

  ''' <summary>
  ''' StartDate and FinishDate are untyped, so callers may store strings or dates; AddAppointment
  ''' turns them into Date with CDate and throws if they do not convert.
  ''' </summary>
  Public Structure AppointmentType
    Public Mailbox As String
    Public Postoffice As String
    Public StartDate
    Public FinishDate
    Public MessageID As String
  End Structure

  ''' <summary>
  ''' Copies the structure into a new AppointmentItems and returns its AddAppointment code. The
  ''' times go through GetUnixDateInGMT with no local-to-UTC shift, so the caller must supply them
  ''' already in UTC.
  ''' </summary>
  Public Function AddAppointment(ByRef NewAppointment As AppointmentType) As Int32
    Dim objAppointmentItems As New AppointmentItems
    Dim nErr As Int32

    objAppointmentItems.Host = ""
    objAppointmentItems.SetHost()

    objAppointmentItems.Postoffice = NewAppointment.Postoffice
    objAppointmentItems.Mailbox = NewAppointment.Mailbox
    objAppointmentItems.Period = GetPeriod(CDate(NewAppointment.StartDate), CDate(NewAppointment.FinishDate))
    objAppointmentItems.StartTime = GetUnixDateInGMT(NewAppointment.StartDate)
    objAppointmentItems.FinishTime = GetUnixDateInGMT(NewAppointment.FinishDate)
    objAppointmentItems.MessageID = NewAppointment.MessageID
    nErr = objAppointmentItems.AddAppointment()
    objAppointmentItems = Nothing
    AddAppointment = nErr
  End Function

  ''' <summary>
  ''' Rebuilds the appointment's period and times from the X-StartTime and X-FinishTime headers of
  ''' the stored message. It then removes it from AppointmentItems and returns that call's code.
  ''' </summary>
  Public Function RemoveAppointment(ByRef ExistingAppointment As AppointmentType) As Int32
    Dim objWebMail As New WMAppointmentItem
    Dim objAppointmentItems As AppointmentItems
    Dim sHeader As String
    Dim dStartTime As Date
    Dim dFinishTime As Date
    Dim nError As Int32

    objWebMail.MessageID = ExistingAppointment.MessageID
    objWebMail.Postoffice = ExistingAppointment.Postoffice
    objWebMail.Mailbox = ExistingAppointment.Mailbox

    sHeader = objWebMail.GetHeader("X-StartTime")
    If Len(sHeader) > 0 Then
      ' The header text is converted to Date implicitly, using the current culture; an empty
      ' header leaves the Date at its default value.
      dStartTime = sHeader
    End If

    sHeader = objWebMail.GetHeader("X-FinishTime")
    If Len(sHeader) > 0 Then
      dFinishTime = sHeader
    End If

    objAppointmentItems = New AppointmentItems
    objAppointmentItems.Postoffice = ExistingAppointment.Postoffice
    objAppointmentItems.Mailbox = ExistingAppointment.Mailbox
    objAppointmentItems.Period = GetPeriod(dStartTime, dFinishTime)
    objAppointmentItems.StartTime = GetUnixDateInGMT(dStartTime)
    objAppointmentItems.FinishTime = GetUnixDateInGMT(dFinishTime)
    objAppointmentItems.MessageID = ExistingAppointment.MessageID
    objAppointmentItems.Host = ""
    objAppointmentItems.SetHost()
    nError = objAppointmentItems.RemoveAppointment
    ' The stored web-mail item is deleted only when the AppointmentItems removal reports 1, so a
    ' failed removal keeps both records.
    If nError = 1 Then objWebMail.RemoveAppointmentItem()
    objAppointmentItems = Nothing
    objWebMail = Nothing

    RemoveAppointment = nError
  End Function

  ''' <summary>
  ''' Day, month and year differences are compared field by field, not as a span. For example, 5 to
  ''' 5 March of one year gives Y yy M03 D05, 5 to 9 March gives Y yy M03, 20 March to 2 April gives
  ''' Y yy (day diff -18, month diff 1), and a change of calendar year gives just Y.
  ''' </summary>
  Public Function GetPeriod(ByRef StartTime As Date, ByRef FinishTime As Date) As String
    ' Return the period in the Y97F1 format
    Dim nDifference As Int32
    Dim nMonthDifference As Int32
    Dim nYearDifference As Int32

    nDifference = FinishTime.Day - StartTime.Day
    nMonthDifference = FinishTime.Month - StartTime.Month
    nYearDifference = FinishTime.Year - StartTime.Year

    If (nDifference <= 0) And (nMonthDifference <= 0) And (nYearDifference <= 0) Then
      GetPeriod = "Y" & StartTime.ToString("yy") & "M" & StartTime.ToString("MM") & "D" & StartTime.ToString("dd")
    ElseIf (nMonthDifference <= 0) And (nYearDifference <= 0) Then
      GetPeriod = "Y" & StartTime.ToString("yy") & "M" & StartTime.ToString("MM")
    ElseIf nYearDifference <= 0 Then
      GetPeriod = "Y" & StartTime.ToString("yy")
    Else
      GetPeriod = "Y"
    End If
  End Function

  ''' <summary>
  ''' Converts the local time to UTC with LocalToUTC before counting seconds since 1970-01-01.
  ''' </summary>
  Public Function GetUnixDate(ByVal CurrentDate As Date) As Int32
    ' The system actually stores date in UTC time  - based on what is in the appointment item.
    GetUnixDate = DateDiff(DateInterval.Second, #1/1/1970#, LocalToUTC(CurrentDate))
  End Function

  ''' <summary>
  ''' Counts seconds since 1970-01-01 with no zone conversion, so the input must already be in UTC.
  ''' </summary>
  Public Function GetUnixDateInGMT(ByVal CurrentDate As Date) As Int32
    ' The system actually stores date in UTC time  - based on what is in the appointment item.
    GetUnixDateInGMT = DateDiff(DateInterval.Second, #1/1/1970#, CurrentDate)
  End Function

  Public Function ConvertFromUnixDate(ByVal NumericDate As Int32) As Date
    ' Inverse of GetUnixDateInGMT; the result stays in UTC.
    ConvertFromUnixDate = DateAdd(DateInterval.Second, NumericDate, #1/1/1970#)
  End Function

  Public Function GetWindowsDate(ByVal NumericDate As Int32) As Date
    Dim dTime As Date
    ' Same seconds-since-1970 arithmetic as ConvertFromUnixDate, after which UTCToLocal shifts the
    ' result to local time.
    dTime = DateAdd(DateInterval.Second, NumericDate, #1/1/1970#)
    GetWindowsDate = UTCToLocal(dTime)
  End Function

  Public Function GetVCalTimeString( _
    oStartTime As Date, _
    Optional FullDate As Boolean = True, _
    Optional sQualifier As String = "Z") As String

    Try

      ' Uses the en-US culture so digits and the Gregorian calendar do not depend on the thread
      ' culture. For example, 14:05:09 on 3 March gives yyyy0303T140509 plus the qualifier, while
      ' FullDate False gives only yyyy0303.
      If FullDate Then
        Return oStartTime.ToString("yyyyMMdd", System.Globalization.CultureInfo.CreateSpecificCulture("en-US")) + _
          "T" + _
          oStartTime.ToString("HHmmss", System.Globalization.CultureInfo.CreateSpecificCulture("en-US")) + sQualifier
      Else
        Return oStartTime.ToString("yyyyMMdd", System.Globalization.CultureInfo.CreateSpecificCulture("en-US"))
      End If
    Catch ex As Exception
      ' Any formatting failure yields an empty string rather than an exception.
      Return ""
    End Try
  End Function

  ' GMTOffset is in + number of minutes from sGMTTime. This assumes that the GMTOffset is in the same day.
  Public Function UpdateAppointmentTime(Postoffice As String, _
                                        Mailbox As String, _
                                        sResourceID As String, _
                                        AppointmentID As String, _
                                        LocalStartTime As Date, _
                                        LocalEndTime As Date, _
                                        GMTOffset As Int32, _
                                        IsAllDayEvent As Boolean) As Int32

    ' Returns 0 when the folder cannot be opened, 0 or another non-1 code when the item is not
    ' selected, and otherwise the Save result, where 1 means saved and clients were notified.
    Dim nError As Int32 = 0
    Dim nRetval As Int32
    Dim nDOWMask As Int64
    Dim nDayOfMonth As Int64
    Dim nMonthOfYear As Int64
    Dim FinishDate As Date
    Dim objStore As StoreItem
    Dim sStartDate As String
    Dim sEndDate As String
    Dim StartDate As Date
    Dim nLocalGMTOffset As Int64
    Dim bNotify As Boolean = False
    Dim sTimeZoneID As String = ""
    Dim oTimeZoneInfo As InteropTimeZoneInfo
    Dim sTZID As String
    Dim sTZMap As String
    Dim nYear As Int32

    bNotify = False
    sTimeZoneID = ""
    Using oMailbox As New CylaTia.Mailbox
      oMailbox.Postoffice = Postoffice
      oMailbox.Mailbox = Mailbox
      ' The mailbox time zone ID drives both the UTC offset and the TZID written into the
      ' vCalendar.
      sTimeZoneID = oMailbox.GetTimeZone()
    End Using

    ' GMTOffset holds the minutes added to local time to reach UTC; it is used only when the
    ' mailbox zone is unknown.
    nLocalGMTOffset = GMTOffset

    ' Determine the GMT offset based on the mailbox time zone.
    oTimeZoneInfo = modTimeZone.GetTimeZonebyID(sTimeZoneID)
    If oTimeZoneInfo IsNot Nothing Then
      ' The sign is flipped so that adding gives UTC. For example, a zone at UTC+2 yields -120, so
      ' local 10:00 becomes 08:00 in StartDate.
      nLocalGMTOffset = (-1 * oTimeZoneInfo.GetUtcOffset(LocalStartTime, DateTimeKind.Utc).TotalMinutes)
    End If

    StartDate = LocalStartTime.AddMinutes(nLocalGMTOffset)
    FinishDate = LocalEndTime.AddMinutes(nLocalGMTOffset)

    objStore = New CylaTia.StoreItem

    objStore.Postoffice = Postoffice
    objStore.Mailbox = Mailbox

    ' A resource ID selects a folder by its relative path, with forward slashes turned into
    ' backslashes; an empty path falls back to Calendar.
    If Not String.IsNullOrEmpty(sResourceID) Then
      Dim oResource As New ItemPathDetailsBase(sResourceID)
      If String.IsNullOrEmpty(oResource.RelativePath) Then
        oResource.RelativePath = "Calendar"
      End If
      objStore.Folder = oResource.RelativePath.Replace("/", "\")
    Else
      objStore.Folder = "Calendar"
    End If

    ' Open the user's calendar folder
    objStore.MessageClass = 2
    nRetval = objStore.OpenFolder

    ' A zero OpenFolder result skips everything, including CloseFolder, and returns 0.
    If nRetval <> 0 Then
      Try
        ' SelectItem returns 1 when the appointment exists. Any other result, or a throw (0),
        ' leaves the item untouched, and that result is returned.
        nRetval = objStore.SelectItem(AppointmentID)
      Catch ex As Exception
        ' An exception during selection is treated the same as a missing item.
        nRetval = 0
      End Try

      If nRetval = 1 Then
        Dim sBNPvCalendar As String
        ' The old start is read before it is overwritten, because the recurrence adjustments below
        ' must undo its day shift.
        Dim dtExistingStartDate As Date = objStore.GetProperty(AppointmentID, "PR_START_DATE")
        Dim LocaleInteropTimeZoneInfo As InteropTimeZoneInfo

        ' All-day events keep the caller's local times; timed events store the UTC-shifted times.
        If IsAllDayEvent Then
          objStore.SetProperty(AppointmentID, "PR_START_DATE", LocalStartTime)
          objStore.SetProperty(AppointmentID, "PR_END_DATE", LocalEndTime)
        Else
          objStore.SetProperty(AppointmentID, "PR_START_DATE", StartDate)
          objStore.SetProperty(AppointmentID, "PR_END_DATE", FinishDate)
        End If

        ' Adjust the day of week mask and day of month - when we change the start day and end day 
        ' need to make sure that day is adjusted in the MAPI properties.
        If objStore.GetProperty(AppointmentID, "PR_BNP_IsRecurring") = "-1" Then

          Dim dtChangedStartDate As Date = New Date()
          Dim dtChangedRecurrenceStartDate As Date

          ' Undoes the offset, giving back the local start. Its local midnight, shifted to UTC,
          ' becomes the pattern start. For example, at offset -120 the midnight of day D is stored
          ' as 22:00 on day D-1.
          dtChangedStartDate = StartDate.AddMinutes(-1 * nLocalGMTOffset)
          dtChangedRecurrenceStartDate = New Date(dtChangedStartDate.Year, dtChangedStartDate.Month, dtChangedStartDate.Day)
          dtChangedRecurrenceStartDate = dtChangedRecurrenceStartDate.AddMinutes(nLocalGMTOffset)
          objStore.SetProperty(AppointmentID, "PR_BNP_PatternStartDate", dtChangedRecurrenceStartDate)


          If Not IsAllDayEvent Then
            ' Check if we changed day - and adjust the mask accordingly.
            Try
              nDOWMask = objStore.GetProperty(AppointmentID, "PR_BNP_RecurrenceDayOfWeekMask")
              ' The mask is first shifted back by the existing start's UTC shift, then forward by
              ' the new start's. A missing property throws and leaves the stored mask unchanged.
              nDOWMask = AppointmentItems.AdjustDOWMask(nDOWMask, dtExistingStartDate, (-1) * nLocalGMTOffset)
              nDOWMask = AppointmentItems.AdjustDOWMask(nDOWMask, dtChangedStartDate, nLocalGMTOffset)
              objStore.SetProperty(AppointmentID, "PR_BNP_RecurrenceDayOfWeekMask", nDOWMask)
            Catch ex As Exception
            End Try

            Try
              nDayOfMonth = objStore.GetProperty(AppointmentID, "PR_BNP_RecurrenceDayOfMonth")
            Catch ex As Exception : End Try


            ' Zero (missing or unreadable) skips the day-of-month adjustment.
            If nDayOfMonth > 0 Then
              nDayOfMonth = AppointmentItems.AdjustRecurrenceDayOfMonth(nDayOfMonth, dtExistingStartDate, (-1) * nLocalGMTOffset)
              nDayOfMonth = AppointmentItems.AdjustRecurrenceDayOfMonth(nDayOfMonth, dtChangedStartDate, nLocalGMTOffset)
              objStore.SetProperty(AppointmentID, "PR_BNP_RecurrenceDayOfMonth", nDayOfMonth)
            End If

            ' Handle the month adjustment. 
            Try
              nMonthOfYear = objStore.GetProperty(AppointmentID, "PR_BNP_RecurrenceMonthOfYear")
            Catch ex As Exception : End Try

            ' Month-of-year is adjusted using the day of month computed above, so it must follow
            ' that step.
            If nMonthOfYear > 0 Then

              If Not IsAllDayEvent Then
                nMonthOfYear = AppointmentItems.AdjustRecurrenceMonthOfYear(nMonthOfYear, nDayOfMonth, dtExistingStartDate, (-1) * nLocalGMTOffset)
                nMonthOfYear = AppointmentItems.AdjustRecurrenceMonthOfYear(nMonthOfYear, nDayOfMonth, dtChangedStartDate, nLocalGMTOffset)
              End If

              objStore.SetProperty(AppointmentID, "PR_BNP_RecurrenceMonthOfYear", nMonthOfYear)
            End If
          End If
        End If

        sBNPvCalendar = objStore.GetProperty(AppointmentID, "PR_BNP_vCalendar")

        LocaleInteropTimeZoneInfo = CylaTia.Administration.modTimeZone.GetTimeZonebyID(sTimeZoneID)
        Dim DateIsUTC As Boolean = True

        sTZID = String.Empty
        ' DateIsUTC is True only when the mailbox zone exists and has a non-empty display name. In
        ' that case times are written as local values with a TZID or VALUE=DATE parameter.
        If LocaleInteropTimeZoneInfo Is Nothing Then DateIsUTC = False
        If DateIsUTC Then
          If LocaleInteropTimeZoneInfo.DisplayName.Length <= 0 Then DateIsUTC = False
        End If

        If IsAllDayEvent Then
          sStartDate = GetVCalTimeString(StartDate, True, "Z")
          sEndDate = GetVCalTimeString(FinishDate, True, "Z")
        End If

        If DateIsUTC Then
          If IsAllDayEvent Then
            ' All-day events become date-only local values such as yyyyMMdd with no qualifier.
            sTZID = "VALUE=DATE"
            sStartDate = GetVCalTimeString(LocalStartTime, False, "")
            sEndDate = GetVCalTimeString(LocalEndTime, False, "")
          Else
            sTZID = "TZID=" + sTimeZoneID
            sStartDate = GetVCalTimeString(LocalStartTime, True, "")
            sEndDate = GetVCalTimeString(LocalEndTime, True, "")
          End If

          ' Inspect whether the timezone field is a "display name ( offset )" or "display name"
          If LocaleInteropTimeZoneInfo.DisplayName.Length > 0 Then
            nYear = 0
            Try
              ' Takes the year from the first four characters of the formatted start; if that
              ' fails, the year stays 0.
              nYear = CInt(Mid(sStartDate, 1, NUM_CHARS_TO_INSPECT))
            Catch ex As Exception

            End Try

            ' A VTIMEZONE block for that zone and year replaces the one in the stored vCalendar
            ' text.
            sTZMap = modTimeZone.GenerateVTimeZone(sTimeZoneID, LocaleInteropTimeZoneInfo, nYear)
            sBNPvCalendar = Appointments.AppointmentItem.ReplaceVCALTimezoneValue(sBNPvCalendar, sTZMap)
          End If
        Else
          ' With no usable zone, both times are written in UTC with a Z suffix and sTZID stays
          ' empty.
          sStartDate = GetVCalTimeString(StartDate, True, "Z")
          sEndDate = GetVCalTimeString(FinishDate, True, "Z")
        End If


        ' Replace the time with the latest specified by the client and update this time zone too to reflect the new time zone
        sBNPvCalendar = Appointments.AppointmentItem.ReplaceVCALPropertyValue(sBNPvCalendar, "DTSTART", sStartDate, False, False, False, False, sTZID)
        ' sTZID is applied to DTEND as it was to DTSTART, so both properties carry the same zone
        ' parameter.
        sBNPvCalendar = Appointments.AppointmentItem.ReplaceVCALPropertyValue(sBNPvCalendar, "DTEND", sEndDate, False, False, False, False, sTZID)

        ' Update the last modified time, in UTC as the "Z" says.
        Dim DateNow As Date = Date.UtcNow
        ' sStartDate is reused here to hold the LAST-MODIFIED stamp.
        sStartDate = GetVCalTimeString(DateNow, True, "Z")
        sBNPvCalendar = Appointments.AppointmentItem.ReplaceVCALPropertyValue(sBNPvCalendar, "LAST-MODIFIED", sStartDate, False, False, False, False, "")

        ' Update the vCalendar
        objStore.SetProperty(AppointmentID, "PR_BNP_vCalendar", sBNPvCalendar)
        ' The item's modified date is the same UTC instant that was written into LAST-MODIFIED.
        objStore.SetProperty(AppointmentID, "ME_ITEM_MODIFIEDDATE", DateNow)
        nRetval = objStore.Save()
        ' Clients are notified only when Save returns 1.
        If nRetval = 1 Then
          bNotify = True
        End If
      End If

      ' The folder is closed whether or not the item was found or saved.
      objStore.CloseFolder()

      If bNotify = True Then
        Dim objNotifyConnection As New Connections.Notify
        Dim sResponse As String
        ' Builds a MOD/MSG notification for the Calendar folder that lists the appointment ID. The
        ' send result in nError is not returned to the caller.
        sResponse = objNotifyConnection.BuildGenericResponseHeader("MOD", "MSG", Postoffice, Mailbox, "Calendar", "", objNotifyConnection.FormatDelimitedMessageList(AppointmentID, ","))
        nError = objNotifyConnection.SendToAllClients(Postoffice, Mailbox, "\", "WEBMAIL", sResponse, sResponse.Length)
      End If

      Return nRetval
    End If

    Return 0
  End Function


  '
  ' Checks whether a string has any non us characters
  '
  Public Function DataStringNeedsEncoding(sHeader As String) As Boolean
    ' Returns True at the first character whose code is above 128 or below 32, other than LF, CR
    ' or tab; an empty string gives False.
    Dim bDataNeedsEncoding As Boolean
    bDataNeedsEncoding = False

    For I As Long = 1 To Len(sHeader)
      If (AscW(Mid(sHeader, I, 1)) > 128 Or AscW(Mid(sHeader, I, 1)) < 32) And _
         AscW(Mid(sHeader, I, 1)) <> 10 And AscW(Mid(sHeader, I, 1)) <> 13 And AscW(Mid(sHeader, I, 1)) <> 9 Then
        bDataNeedsEncoding = True
        Exit For
      End If
    Next

    Return bDataNeedsEncoding
  End Function


  Public Function EncodeDataString( _
    sHeader As String, _
    sHeaderCharset As String, _
    Optional EncodeCRLF As Boolean = False) As String

    Dim bDataNeedsEncoding As Boolean = False

    ' Nothing returns an empty string, which keeps header building from failing on a missing
    ' value.
    If IsNothing(sHeader) Then
      Return ""
    End If

    'Check if the text is Multibyte charset
    bDataNeedsEncoding = False
    If sHeaderCharset.Length > 0 Then
      If PriraTo.TransferEncoding.IsMultibyteCharset(sHeaderCharset) Then bDataNeedsEncoding = True
    End If
    ' The character scan decides whether encoding is needed.
    bDataNeedsEncoding = DataStringNeedsEncoding(sHeader)

    ' Text already holding an encoded-word marker is passed through unchanged.
    If InStr(1, sHeader, "=?", CompareMethod.Binary) > 0 Then
      bDataNeedsEncoding = False ' Ignore if already in buffer
    End If

    If bDataNeedsEncoding Then
      If Len(sHeaderCharset) = 0 Then
        ' UTF-8 is the default charset when encoding is needed; iso-8859-1 is used otherwise.
        sHeaderCharset = "UTF-8"
      End If
    Else
      If Len(sHeaderCharset) = 0 Then sHeaderCharset = "iso-8859-1"
    End If


    Dim sEncodeBuf() As Byte
    If Not bDataNeedsEncoding Then
      EncodeDataString = sHeader
    Else
      sEncodeBuf = Text.Encoding.GetEncoding(sHeaderCharset).GetBytes(sHeader)
      If sEncodeBuf.Length > 0 Then
        ' Produces an RFC 2047 Q encoded word, such as =?UTF-8?Q?...?=, with spaces written as
        ' underscores.
        EncodeDataString = "=?" & sHeaderCharset & "?Q?" & Replace(PriraTo.modQuotedPrintable.QuotedPrintableEncode(sEncodeBuf, EncodeCRLF), " ", "_") & "?="
      Else
        EncodeDataString = sHeader
      End If
    End If
  End Function

  Public Function UnfoldQPEncodedLines(ByRef VCAL As String) As Int64


    Dim regExp As Regex
    Dim match As Match
    Dim strReplaceString As String
    ' Returns 0 without changes unless the text has a quoted-printable parameter; the match
    ' ignores case.
    If InStr(VCAL, ";ENCODING=QUOTED-PRINTABLE", Microsoft.VisualBasic.CompareMethod.Text) = 0 Then Return 0

    ' Without Multiline, the pattern matches only when the first line ends in CRLF, so that line
    ' ending decides whether soft breaks are =CRLF or =LF.
    regExp = New Regex("^.*\r\n")
    match = regExp.Match(VCAL)
    strReplaceString = vbCrLf
    If match.Success Then
      strReplaceString = vbCrLf
    Else
      ' Try extracting the string just like that. 
      strReplaceString = vbLf
    End If

    ' Removes soft line breaks, joining the pieces. For example, A= followed by a line break and
    ' then B becomes AB.
    VCAL = VCAL.Replace("=" & strReplaceString, "")
    Return 1
  End Function

  Private Function CompareTimeZonesByOffset(tzFirst As TimeZoneInfo, tzSecond As TimeZoneInfo) As Int32
    ' Orders zones by base UTC offset, and zones with equal offsets by ordinal display name.
    Dim nCompare As Int32 = tzFirst.BaseUtcOffset.CompareTo(tzSecond.BaseUtcOffset)
    Return CInt(IIf(nCompare = 0, String.CompareOrdinal(tzFirst.DisplayName, tzSecond.DisplayName), nCompare))
  End Function

  Public Function GetTimeZoneList(Optional Language As String = Nothing) As Dictionary(Of String, String)
    Dim dictTimezones As Dictionary(Of String, String) = New Dictionary(Of String, String)()
    Try
      Dim listOfTimeZones As List(Of TimeZoneInfo) = New List(Of TimeZoneInfo)(TimeZoneInfo.GetSystemTimeZones())
      ' Sort by base offset.
      listOfTimeZones.Sort(AddressOf CompareTimeZonesByOffset)

      For Each vTzInfo As TimeZoneInfo In listOfTimeZones
        Try
          ' Maps display name to zone ID in the sorted order; a duplicate display name is skipped
          ' silently.
          dictTimezones.Add(vTzInfo.DisplayName, vTzInfo.Id)
        Catch
        End Try
      Next
      Return dictTimezones
    Catch ex As Exception
      ' On any failure, the zones added so far are returned.
      Return dictTimezones
    End Try
  End Function

  Public Function GetCultureList() As SortedDictionary(Of String, String)
    Dim dic As New SortedDictionary(Of String, String)
    Dim objCulture As System.Globalization.CultureInfo

    Try
      ' Maps English name to culture name, kept sorted by English name.
      For Each objCulture In System.Globalization.CultureInfo.GetCultures(System.Globalization.CultureTypes.SpecificCultures)
        ' A duplicate English name keeps the first culture of that name.
        If Not dic.ContainsKey(objCulture.EnglishName) Then dic.Add(objCulture.EnglishName, objCulture.Name)
      Next
    Catch ex As Exception
    End Try
    ' Any enumeration failure returns the cultures collected so far.
    Return dic
  End Function

End Module
