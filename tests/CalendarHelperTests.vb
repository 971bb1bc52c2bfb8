Public Class CalendarHelperTests
    <Fact>
    Public Sub GetPeriodGivesDayMonthOrYearKey()
        Assert.Equal("Y24M03D05", CylaTia.modCalendar.GetPeriod(#3/5/2024#, #3/5/2024#))
        Assert.Equal("Y24M03", CylaTia.modCalendar.GetPeriod(#3/5/2024#, #3/7/2024#))
        Assert.Equal("Y24", CylaTia.modCalendar.GetPeriod(#3/30/2024#, #4/2/2024#))
    End Sub

    <Fact>
    Public Sub DatesConvertToUnixSecondsAndVCalText()
        Dim d As Date = #3/5/2024 2:30:00 PM#
        Assert.Equal(1709649000, CylaTia.modCalendar.GetUnixDateInGMT(d))
        Assert.Equal(d, CylaTia.modCalendar.ConvertFromUnixDate(1709649000))
        Assert.Equal(d.ToLocalTime(), CylaTia.modCalendar.GetWindowsDate(1709649000))
        Assert.Equal(1709649000, CylaTia.modCalendar.GetUnixDate(d.ToLocalTime()))
        Assert.Throws(Of OverflowException)(Sub() CylaTia.modCalendar.GetUnixDateInGMT(#1/1/2039#))
        Assert.Equal("20240305T143000Z", CylaTia.modCalendar.GetVCalTimeString(d))
        Assert.Equal("20240305T143000", CylaTia.modCalendar.GetVCalTimeString(d, True, ""))
        Assert.Equal("20240305", CylaTia.modCalendar.GetVCalTimeString(d, False))
    End Sub

    <Fact>
    Public Sub EncodeDataStringWritesQEncodedWordsOnlyWhenNeeded()
        Assert.True(CylaTia.modCalendar.DataStringNeedsEncoding("Café"))
        Assert.True(CylaTia.modCalendar.DataStringNeedsEncoding("bell" & Chr(7)))
        Assert.False(CylaTia.modCalendar.DataStringNeedsEncoding("Plain" & vbCrLf & vbTab))
        Assert.Equal("=?UTF-8?Q?Caf=C3=A9_au_lait?=", CylaTia.modCalendar.EncodeDataString("Café au lait", "UTF-8"))
        Assert.Equal("=?UTF-8?Q?Caf=C3=A9?=", CylaTia.modCalendar.EncodeDataString("Café", ""))
        Assert.Equal("=?iso-8859-1?Q?Caf=E9?=", CylaTia.modCalendar.EncodeDataString("Café", "iso-8859-1"))
        Assert.Equal("=?UTF-8?Q?=C3=A9=0D=0A?=", CylaTia.modCalendar.EncodeDataString("é" & vbCrLf, "UTF-8", True))
        Assert.Equal("Hello", CylaTia.modCalendar.EncodeDataString("Hello", "shift_jis"))
        Assert.Equal("=?UTF-8?Q?x?= é", CylaTia.modCalendar.EncodeDataString("=?UTF-8?Q?x?= é", "UTF-8"))
        Assert.Equal("", CylaTia.modCalendar.EncodeDataString(Nothing, "UTF-8"))
    End Sub

    <Fact>
    Public Sub UnfoldQPEncodedLinesRemovesSoftBreaksOfTheFirstLinesEnding()
        Dim sCrLf As String = "BEGIN:VCALENDAR" & vbCrLf & "DESCRIPTION;ENCODING=QUOTED-PRINTABLE:ab=" & vbCrLf & "cd" & vbCrLf
        Assert.Equal(1, CylaTia.modCalendar.UnfoldQPEncodedLines(sCrLf))
        Assert.Equal("BEGIN:VCALENDAR" & vbCrLf & "DESCRIPTION;ENCODING=QUOTED-PRINTABLE:abcd" & vbCrLf, sCrLf)
        Dim sLf As String = "BEGIN:VCALENDAR" & vbLf & "NOTE;encoding=quoted-printable:a=" & vbLf & "b"
        Assert.Equal(1, CylaTia.modCalendar.UnfoldQPEncodedLines(sLf))
        Assert.Equal("BEGIN:VCALENDAR" & vbLf & "NOTE;encoding=quoted-printable:ab", sLf)
        Dim sPlain As String = "SUMMARY:a=" & vbCrLf & "b"
        Assert.Equal(0, CylaTia.modCalendar.UnfoldQPEncodedLines(sPlain))
        Assert.Equal("SUMMARY:a=" & vbCrLf & "b", sPlain)
    End Sub

    <Fact>
    Public Sub TimeZoneAndCultureListsCoverTheSystem()
        Dim oZones = CylaTia.modCalendar.GetTimeZoneList()
        Dim oOffsets = oZones.Values.Select(Function(s) TimeZoneInfo.FindSystemTimeZoneById(s).BaseUtcOffset).ToList()
        Assert.NotEmpty(oOffsets)
        Assert.Equal(oOffsets.OrderBy(Function(t) t), oOffsets)
        Dim oCultures = CylaTia.modCalendar.GetCultureList()
        Dim oAll = Globalization.CultureInfo.GetCultures(Globalization.CultureTypes.SpecificCultures)
        Assert.Equal(oAll.Select(Function(c) c.EnglishName).Distinct().Count(), oCultures.Count)
        Assert.Equal("en-GB", oCultures("English (United Kingdom)"))
    End Sub

    <Fact>
    Public Sub CalendarIndexesCountUnitsFromTheStartWithinTheRange()
        Dim oCalendar As New CylaTia.WMCalendar With {.TimeUnit = "n", .TimeUnitSize = 30, .StartDate = #3/5/2024 8:00:00 AM#, .FinishDate = #3/5/2024 4:00:00 PM#}
        Assert.Equal(3, oCalendar.GetStartIndex(oCalendar.StartDate, #3/5/2024 9:30:00 AM#))
        Assert.Equal(2, oCalendar.GetStartIndex(oCalendar.StartDate, #3/5/2024 9:15:00 AM#))
        Assert.Equal(0, oCalendar.GetStartIndex(oCalendar.StartDate, #3/5/2024 7:00:00 AM#))
        Assert.Equal(3, oCalendar.GetFinishIndex(oCalendar.StartDate, oCalendar.FinishDate, #3/5/2024 10:00:00 AM#))
        Assert.Equal(15, oCalendar.GetFinishIndex(oCalendar.StartDate, oCalendar.FinishDate, #3/5/2024 6:00:00 PM#))
    End Sub
End Class
