Public Class CalendarHelperTests
    <Fact>
    Public Sub GetPeriodGivesDayMonthOrYearKey()
        Assert.Equal("Y24M03D05", CylaTia.modCalendar.GetPeriod(#3/5/2024#, #3/5/2024#))
        Assert.Equal("Y24M03", CylaTia.modCalendar.GetPeriod(#3/5/2024#, #3/7/2024#))
        Assert.Equal("Y24", CylaTia.modCalendar.GetPeriod(#3/30/2024#, #4/2/2024#))
    End Sub
End Class
