''' <summary>
''' Checks General's text and value helpers with fixed inputs: CleanText turning HTML into plain
''' lines, IsNumericValue and IsDefaultValue across value kinds, AreCharSequencesEqual, and
''' ParseLooseDateTime over Unix times, compact digit strings, text formats and keywords, with
''' DateTime.MinValue for input it cannot read.
''' </summary>
Public Class TextAndDateTests

    <Fact>
    Public Sub CleanTextTurnsHtmlIntoPlainLines()
        Dim html As String = "<html><head><title>T</title></head><body><script>var x = 1;</script>" &
            "<c:note>hidden</c:note>Hello&nbsp;World<br/>Second   line<p>Third</p></body></html>"
        Dim text As String = General.CleanText(html)
        Assert.DoesNotContain("var x", text)
        Assert.DoesNotContain("hidden", text)
        Assert.DoesNotContain("<", text)
        ' <br/> starts a new line, the run of spaces collapses to one, and <p> adds no break of
        ' its own here, so Third ends up on the second line.
        Dim lines As String() = text.Split(New String() {vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
        Assert.Equal("Hello World", lines(0).Trim())
        Assert.Equal("Second line Third", lines(1).Trim())
    End Sub

    <Fact>
    Public Sub ValueChecksFollowTheirKinds()
        Assert.False(General.IsNumericValue(DBNull.Value))
        Assert.False(General.IsNumericValue(Nothing))
        Assert.True(General.IsNumericValue(True))
        Assert.True(General.IsNumericValue(5))
        ' Zero counts as not numeric, while True and an empty string count as numeric.
        Assert.False(General.IsNumericValue(0))
        Assert.True(General.IsNumericValue(""))

        Assert.True(General.IsDefaultValue(Nothing))
        Assert.True(General.IsDefaultValue("   "))
        Assert.False(General.IsDefaultValue("x"))
        Assert.True(General.IsDefaultValue(DateTime.MinValue))
        Assert.False(General.IsDefaultValue(DateTime.Today))
        ' A decimal zero counts as default, but a Short zero does not.
        Assert.True(General.IsDefaultValue(0D))
        Assert.False(General.IsDefaultValue(2L))
        Assert.False(General.IsDefaultValue(CShort(0)))

        Assert.True(General.AreCharSequencesEqual("abc", "abc"))
        Assert.False(General.AreCharSequencesEqual("abc", "abC"))
        Assert.False(General.AreCharSequencesEqual("abc", "abcd"))
    End Sub

    <Fact>
    Public Sub ParseLooseDateTimeReadsEpochAndCompactDigits()
        ' Ten digits are read as seconds since the Unix epoch in UTC and then given in local time;
        ' the two longer values below are read as milliseconds.
        Assert.Equal(New DateTime(2001, 9, 9, 1, 46, 40, DateTimeKind.Utc).ToLocalTime(), General.ParseLooseDateTime("1000000000"))
        Assert.Equal(New DateTime(1970, 1, 1).AddMilliseconds(100000000000000.0).ToLocalTime(), General.ParseLooseDateTime("100000000000000"))
        Assert.Equal(New DateTime(1970, 1, 1).AddMilliseconds(1600000000000.0).ToLocalTime(), General.ParseLooseDateTime("1600000000000"))
        ' A calendar date is read as it stands, with no time-zone shift.
        Assert.Equal(New DateTime(2020, 5, 17), General.ParseLooseDateTime("20200517"))
        Assert.Equal(DateTimeKind.Unspecified, General.ParseLooseDateTime("20200517").Kind)
        ' 01022020 is read month first, giving month 1 and day 2; in 17052020, 17 cannot be a
        ' month, so it is read day first.
        Assert.Equal(New DateTime(2020, 1, 2), General.ParseLooseDateTime("01022020"))
        Assert.Equal(New DateTime(2020, 5, 17), General.ParseLooseDateTime("17052020"))
        Assert.Equal(New DateTime(2020, 5, 17, 8, 30, 0), General.ParseLooseDateTime("202005170830"))
        Assert.Equal(New DateTime(2020, 5, 17, 8, 30, 0), General.ParseLooseDateTime("051720200830"))
    End Sub

    <Fact>
    Public Sub ParseLooseDateTimeReadsTextForms()
        ' Assert.Equal on DateTime compares ticks and ignores Kind; these Z forms match the same
        ' clock time, with no shift to local time.
        Assert.Equal(New DateTime(2020, 5, 17, 8, 30, 0, 123), General.ParseLooseDateTime("2020-05-17T08:30:00.123Z"))
        Assert.Equal(New DateTime(2020, 5, 17, 8, 30, 0), General.ParseLooseDateTime("2020-05-17T08:30:00Z"))
        Assert.Equal(New DateTime(2020, 5, 17, 8, 30, 0), General.ParseLooseDateTime("17.05.2020 08:30"))
        Assert.Equal(New DateTime(2020, 5, 17, 20, 30, 0), General.ParseLooseDateTime("05/17/2020 08:30 PM"))
        Assert.Equal(New DateTime(2020, 5, 17, 20, 30, 15), General.ParseLooseDateTime("2020-05-17 08:30:15 PM"))
        ' The keyword today gives today at midnight, and time followed by hh:mm adds that time to
        ' today.
        Assert.Equal(DateTime.Today, General.ParseLooseDateTime("today"))
        Assert.Equal(DateTime.Today.Add(New TimeSpan(8, 15, 0)), General.ParseLooseDateTime("time08:15"))
        ' Unreadable text, DBNull and blanks all give DateTime.MinValue rather than an exception.
        Assert.Equal(DateTime.MinValue, General.ParseLooseDateTime("not a date"))
        Assert.Equal(DateTime.MinValue, General.ParseLooseDateTime(DBNull.Value))
        Assert.Equal(DateTime.MinValue, General.ParseLooseDateTime("   "))
    End Sub

End Class
