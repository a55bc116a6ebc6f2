''' <summary>
''' Checks the helpers that clean legacy text and dates by comparing their outputs for sample
''' inputs, plus the log line written when a date is rejected.
''' </summary>
Public Class ParseTests
    Inherits ZalsaLiaTest

    <Fact>
    Public Sub LegacyDatesAreCleanedAndParsed()
        Assert.Equal("01/02/2020", AutoFormatDate("01022020"))
        Assert.Equal("01/02/2020", AutoFormatDate("1/2/2020"))
        Assert.Equal(Today.ToString("MM/dd/yyyy"), AutoFormatDate("t"))
        ' Month 13 is not a valid date, so the result is empty.
        Assert.Equal("", AutoFormatDate("13452020"))
        ' Time 0930 with P gives 21:30, a missing time gives noon, and an empty date gives
        ' Date.MinValue.
        Assert.Equal(#10/28/2018 9:30:00 PM#, FormatDateTimeFromString("20181028", "0930", "P"))
        Assert.Equal(#10/28/2018 12:00:00 PM#, FormatDateTimeFromString("10/28/2018", "", ""))
        Assert.Equal(Date.MinValue, FormatDateTimeFromString("", "", ""))
        Assert.Equal(#10/28/2018#, FormatDateFromString("20181028"))
        ' A two-digit year of 98 lands in 1998.
        Assert.Equal(#10/28/1998#, FormatDateFromString("981028"))
        Assert.Equal("10/28/2018", FormatDateString("20181028"))
    End Sub

    <Fact>
    Public Sub IsDateValidLogsAnOutOfRangeDateToTheLogFile()
        MainForm.txtReportFolder.Text = NewFolder()
        Assert.True(IsDateValid("D1", "1/2/2020", "RecordDate"))
        Assert.False(IsDateValid("D1", "not a date", "RecordDate"))
        Assert.False(IsDateValid("D1", "1/1/2100", "RecordDate"))

        ' The log is opened with FileShare.ReadWrite so it can be read while it is still held open
        ' for writing.
        Using reader As New StreamReader(New FileStream(mLogFile.Name, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
            Assert.EndsWith("D1> Invalid RecordDate: 1/1/2100" & Environment.NewLine, reader.ReadToEnd())
        End Using
    End Sub

    <Fact>
    Public Sub LegacyTextIsCleaned()
        ' Paired quarters, spaced or joined, each gain a 4, a lone direction gains a 2, and three
        ' letters are rejected.
        Assert.Equal("NE4SW4", FormatQuarters("NE SW"))
        Assert.Equal("N2", FormatQuarters("N"))
        Assert.Equal("NE4SW4", FormatQuarters("NESW"))
        Assert.Equal("", FormatQuarters("NES"))
        Assert.True(GetBool("Y"))
        ' GetBool is case-sensitive.
        Assert.False(GetBool("y"))
        Assert.True(IsSuffix("iii"))
        Assert.False(IsSuffix("SMITH"))
        Assert.Equal("A B", RemoveExtraSpaces("  A " & vbTab & " B "))
        Assert.Equal("O''Brien", SqlSafe("O'Brien"))
        Assert.Equal("", SqlSafe(Nothing))
        Assert.Equal(Environment.MachineName, GetMachineName())
    End Sub

    <Fact>
    Public Sub CutLastWordGivesTheLastWordAndTheRest()
        Dim rest As String = Nothing
        ' Outer spaces are trimmed before the cut; a single word leaves the rest empty.
        Assert.Equal("TX", CutLastWord(" SAN ANTONIO TX ", rest))
        Assert.Equal("SAN ANTONIO", rest)
        Assert.Equal("TX", CutLastWord("TX", rest))
        Assert.Equal("", rest)
    End Sub

    <Theory>
    <InlineData("SAN ANTONIO, TX 78201")>
    <InlineData("SAN ANTONIO TX 78201")>
    Public Sub ParseCSZSplitsCityStateAndZip(text As String)
        ' City, state and zip split the same way with or without a comma after the city.
        Dim city As String = Nothing, state As String = Nothing, zip As String = Nothing
        ParseCSZ(text, city, state, zip)
        Assert.Equal({"SAN ANTONIO", "TX", "78201"}, {city, state, zip})
    End Sub
End Class
