''' <summary>
''' Checks RecurrenceSchedule against the real clock. DueNow pins the schedule's time to the current
''' second, so IsDueToday is decided by the day rules alone. TodaysOrdinal works out which
''' occurrence of its weekday today is, so the ordinal test can list it or leave it out. The
''' every-X-days, weekday and weekday-plus-ordinal rules are tried, and a ToXml to LoadXml round
''' trip, plain and encoded, must keep every setting.
''' </summary>
Public Class ScheduleTests

    ' IsDueToday compares the time to the second: set it to now and ask again when the second turned.
    Private Shared Function DueNow(ByVal schedule As RecurrenceSchedule) As Boolean
        Dim due As Boolean
        Dim started As String
        Do
            started = Now.ToString("HH:mm:ss")
            schedule.Time = Now
            due = schedule.IsDueToday()
        Loop Until started = Now.ToString("HH:mm:ss")
        Return due
    End Function

    Private Shared Function TodaysOrdinal() As WeekOrdinal
        ' Full weeks before today: days 1 to 7 give 0, days 8 to 14 give 1, up to 4 for days 29 to
        ' 31. isLast holds when the weekday does not come again this month, as on day 25 of a
        ' 30-day month, since 32 > 30.
        Dim count As Integer = (Now.Day - 1) \ 7
        Dim isLast As Boolean = Now.Day + 7 > Date.DaysInMonth(Now.Year, Now.Month)
        If count = 4 Then Return WeekOrdinal.FifthLast
        If count = 3 AndAlso isLast Then Return WeekOrdinal.FourthLast
        Return CType(count, WeekOrdinal)
    End Function

    <Fact>
    Public Sub EveryXDaysCountsFromTheAnchor()
        ' Anchored six days back with a step of 3, today is due; anchored seven days back, it is
        ' not.
        Assert.True(DueNow(New RecurrenceSchedule(RecurrenceType.EverytimeTypes, Now, 3, Today.AddDays(-6))))
        Assert.False(DueNow(New RecurrenceSchedule(RecurrenceType.EverytimeTypes, Now, 3, Today.AddDays(-7))))
        ' A step of 0 anchored today still counts as due, while an anchor in the future does not.
        Assert.True(DueNow(New RecurrenceSchedule(RecurrenceType.EverytimeTypes, Now, 0, Today)))
        Assert.False(DueNow(New RecurrenceSchedule(RecurrenceType.EverytimeTypes, Now, 1, Today.AddDays(1))))
        Dim notNow As New RecurrenceSchedule(RecurrenceType.EverytimeTypes, Now.AddHours(1), 1, Today)
        Assert.False(notNow.IsDueToday())
    End Sub

    <Fact>
    Public Sub WeekdayAndOrdinalListsDecide()
        Dim today As New ArrayList From {Now.DayOfWeek}
        Dim otherDay As New ArrayList From {Now.AddDays(1).DayOfWeek}
        Assert.True(DueNow(New RecurrenceSchedule(RecurrenceType.WeekdayTypes, Now, today)))
        Assert.False(DueNow(New RecurrenceSchedule(RecurrenceType.WeekdayTypes, Now, otherDay)))

        Dim ordinal As WeekOrdinal = TodaysOrdinal()
        ' A day that is both the fourth or fifth occurrence and the last one of its weekday is
        ' listed as Last.
        Dim listed As WeekOrdinal = If(ordinal = WeekOrdinal.FourthLast OrElse ordinal = WeekOrdinal.FifthLast, WeekOrdinal.Last, ordinal)
        Assert.True(DueNow(New RecurrenceSchedule(RecurrenceType.RegularTypes, Now, today, New ArrayList From {listed})))
        Dim others As New ArrayList From {WeekOrdinal.First, WeekOrdinal.Second, WeekOrdinal.Third, WeekOrdinal.Fourth, WeekOrdinal.Fifth, WeekOrdinal.Last}
        ' Every ordinal except today's stays in the list, so the schedule must not be due.
        others.Remove(listed)
        Assert.False(DueNow(New RecurrenceSchedule(RecurrenceType.RegularTypes, Now, today, others)))
    End Sub

    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Public Sub XmlRoundTripKeepsTheSchedule(ByVal encode As Boolean)
        Dim time As New DateTime(2024, 3, 4, 10, 20, 30)
        Dim schedule As New RecurrenceSchedule(RecurrenceType.RegularTypes, time, New ArrayList From {DayOfWeek.Tuesday, DayOfWeek.Friday}, New ArrayList From {WeekOrdinal.Second, WeekOrdinal.Last})
        schedule.EveryXDays = 4
        schedule.AnchorDate = New DateTime(2024, 1, 5)
        Dim xml As String = schedule.ToXml(encode)
        Assert.Equal(Not encode, xml.Contains("<dailytable>"))

        ' The copy starts from different values, so each assert below can pass only if LoadXml set
        ' that value.
        Dim copy As New RecurrenceSchedule(RecurrenceType.EverytimeTypes, Date.MinValue, 0, Date.MinValue)
        copy.LoadXml(xml, encode)
        Assert.Equal(RecurrenceType.RegularTypes, copy.Type)
        Assert.Equal(time, copy.Time)
        Assert.Equal(4, copy.EveryXDays)
        Assert.Equal(New DateTime(2024, 1, 5), copy.AnchorDate)
        Assert.Equal(New Object() {DayOfWeek.Tuesday, DayOfWeek.Friday}, copy.GetDaysOfWeek().ToArray())
        Assert.Equal(New Object() {WeekOrdinal.Second, WeekOrdinal.Last}, copy.GetWeekOrdinals().ToArray())
    End Sub

End Class
