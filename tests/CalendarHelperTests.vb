''' <summary>
''' Checks the calendar helpers by worked values: period keys from two dates, Unix-second and
''' vCalendar conversions, Q-encoded header words, quoted-printable unfolding, the system time-zone
''' and culture lists, and the slot indexes of a WMCalendar view.
''' </summary>
Public Class CalendarHelperTests
    <Fact>
    Public Sub GetPeriodGivesDayMonthOrYearKey()
        ' The key narrows with the range, using a two-digit year: the same day gives year, month
        ' and day, the same month gives year and month, and dates months apart give the year
        ' alone.
        Assert.Equal("Y24M03D05", CylaTia.modCalendar.GetPeriod(#3/5/2024#, #3/5/2024#))
        Assert.Equal("Y24M03", CylaTia.modCalendar.GetPeriod(#3/5/2024#, #3/7/2024#))
        Assert.Equal("Y24", CylaTia.modCalendar.GetPeriod(#3/30/2024#, #4/2/2024#))
    End Sub

    <Fact>
    Public Sub DatesConvertToUnixSecondsAndVCalText()
        Dim d As Date = #3/5/2024 2:30:00 PM#
        ' 1709649000 is the number of seconds from 1970-01-01 to 5 March 2024 14:30, with d read
        ' as UTC; GetWindowsDate gives that moment in local time, and GetUnixDate takes local time
        ' back.
        Assert.Equal(1709649000, GetUnixDateInGMT(d))
        Assert.Equal(d, ConvertFromUnixDate(1709649000))
        Assert.Equal(d.ToLocalTime(), GetWindowsDate(1709649000))
        Assert.Equal(1709649000, GetUnixDate(d.ToLocalTime()))
        ' A date in 2039 lies past the range of the conversion and throws OverflowException.
        Assert.Throws(Of OverflowException)(Sub() GetUnixDateInGMT(#1/1/2039#))
        ' Without the second argument the text is a UTC date-time ending in "Z"; False gives the
        ' date alone.
        Assert.Equal("20240305T143000Z", GetVCalTimeString(d))
        Assert.Equal("20240305", GetVCalTimeString(d, False))
    End Sub

    <Fact>
    Public Sub EncodeDataStringWritesQEncodedWordsOnlyWhenNeeded()
        ' Control characters other than CR, LF and tab call for encoding.
        Assert.True(DataStringNeedsEncoding("bell" & Chr(7)))
        Assert.False(DataStringNeedsEncoding("Plain" & vbCrLf & vbTab))
        ' Non-ASCII characters are written as =XX bytes in the charset's encoding and spaces as
        ' "_"; an empty charset falls back to UTF-8.
        Assert.Equal("=?UTF-8?Q?Caf=C3=A9_au_lait?=", EncodeDataString("Café au lait", "UTF-8"))
        Assert.Equal("=?UTF-8?Q?Caf=C3=A9?=", EncodeDataString("Café", ""))
        Assert.Equal("=?iso-8859-1?Q?Caf=E9?=", EncodeDataString("Café", "iso-8859-1"))
        ' True also encodes CR and LF.
        Assert.Equal("=?UTF-8?Q?=C3=A9=0D=0A?=", EncodeDataString("é" & vbCrLf, "UTF-8", True))
        ' Pure ASCII stays as it is whatever the charset, as does text that already holds an
        ' encoded word; Nothing gives "".
        Assert.Equal("Hello", EncodeDataString("Hello", "shift_jis"))
        Assert.Equal("=?UTF-8?Q?x?= é", EncodeDataString("=?UTF-8?Q?x?= é", "UTF-8"))
        Assert.Equal("", EncodeDataString(Nothing, "UTF-8"))
    End Sub

    <Fact>
    Public Sub UnfoldQPEncodedLinesRemovesSoftBreaksOfTheFirstLinesEnding()
        Dim s As String = "B" & vbCrLf & "N;ENCODING=QUOTED-PRINTABLE:a=" & vbCrLf & "b=" & vbLf & "c"
        ' The "=" plus CRLF soft break after the QUOTED-PRINTABLE property is removed, but the
        ' later "=" plus LF stays, because the first line ending in the text is CRLF.
        Assert.Equal(1, UnfoldQPEncodedLines(s))
        Assert.Equal("B" & vbCrLf & "N;ENCODING=QUOTED-PRINTABLE:ab=" & vbLf & "c", s)
        ' The marker is found regardless of case; with LF endings, the LF soft break is the one
        ' removed.
        s = "B" & vbLf & "N;encoding=quoted-printable:a=" & vbLf & "b"
        Assert.Equal(1, UnfoldQPEncodedLines(s))
        Assert.Equal("B" & vbLf & "N;encoding=quoted-printable:ab", s)
        s = "N:a=" & vbCrLf & "b"
        ' Without the encoding marker nothing changes and the result is 0.
        Assert.Equal(0, UnfoldQPEncodedLines(s))
        Assert.Equal("N:a=" & vbCrLf & "b", s)
    End Sub

    <Fact>
    Public Sub TimeZoneAndCultureListsCoverTheSystem()
        Dim oOffsets = GetTimeZoneList().Values.Select(Function(s) TimeZoneInfo.FindSystemTimeZoneById(s).BaseUtcOffset).ToList()
        Assert.NotEmpty(oOffsets)
        ' Zones come back in ascending order of base UTC offset.
        Assert.Equal(oOffsets.OrderBy(Function(t) t), oOffsets)
        Dim oCultures = GetCultureList()
        Dim oAll = Globalization.CultureInfo.GetCultures(Globalization.CultureTypes.SpecificCultures)
        ' There is one entry per distinct English culture name, each mapping to the culture's
        ' name.
        Assert.Equal(oAll.Select(Function(c) c.EnglishName).Distinct().Count(), oCultures.Count)
        Assert.Equal("en-GB", oCultures("English (United Kingdom)"))
    End Sub

    <Fact>
    Public Sub CalendarIndexesCountUnitsFromTheStartWithinTheRange()
        Dim o As New WMCalendar With {.TimeUnit = "n", .TimeUnitSize = 30, .StartDate = #3/5/2024 8:00:00 AM#, .FinishDate = #3/5/2024 4:00:00 PM#}
        ' With 30-minute units from 8:00, 9:30 is 90/30 = 3 units in, and 9:15 is 75 minutes, or 2
        ' whole units; a time before the start gives 0.
        Assert.Equal(3, o.GetStartIndex(o.StartDate, #3/5/2024 9:30:00 AM#))
        Assert.Equal(2, o.GetStartIndex(o.StartDate, #3/5/2024 9:15:00 AM#))
        Assert.Equal(0, o.GetStartIndex(o.StartDate, #3/5/2024 7:00:00 AM#))
        ' The finish index is that of the last unit ending by the given time: 10:00 ends unit 3,
        ' and 18:00 lies past the 16:00 finish, so it is held to 15, the last of 16 units.
        Assert.Equal(3, o.GetFinishIndex(o.StartDate, o.FinishDate, #3/5/2024 10:00:00 AM#))
        Assert.Equal(15, o.GetFinishIndex(o.StartDate, o.FinishDate, #3/5/2024 6:00:00 PM#))
    End Sub
End Class
