Imports System.IO
Imports System.Text
Imports System.Text.Json.Nodes
Imports Xunit
Imports GoogleAuthandSync.Tests.ProgramRunner

' One test a job of the program, then the rules and error paths that the jobs rest on
Public Class ProgramTests
    Implements IClassFixture(Of ProgramRunner)

    Private ReadOnly m_Runner As ProgramRunner

    Public Sub New(runner As ProgramRunner)
        m_Runner = runner
    End Sub

    Private Function Log() As String
        ' Every test that passes this argument writes to the same run.log in the shared Root.
        Return "/log[" & Path.Combine(m_Runner.Root, "run.log") & "]"
    End Function

    ' Job 1: the log is required, and takes the program's errors
    <Fact>
    Public Sub LogIsRequiredAndTakesTheSignInError()
        m_Runner.Seed(kHome)
        File.Delete(m_Runner.TokenFile)

        ' The same request gives a different exit code when /log is left out than when it is
        ' given, and only the run with the log leaves the sign-in error there.
        Assert.Equal(8, m_Runner.Run("/calendarlist[" & m_Runner.Root & "/cal.ini]"))
        Assert.Equal(3, m_Runner.Run(Log(), "/calendarlist[" & m_Runner.Root & "/cal.ini]"))
        ' The log line is pipe-separated: level, then class, then method.
        Assert.Contains("|ERROR|GoogleAuthandSync.Program|DoAuthenticationAsync|", File.ReadAllText(Path.Combine(m_Runner.Root, "run.log")))
    End Sub

    ' Job 2: sign-in takes the stored token, and refreshes it when it has expired
    <Fact>
    Public Sub SignInRefreshesAnExpiredToken()
        m_Runner.Seed(kHome)
        Dim oToken As JsonNode = JsonNode.Parse(File.ReadAllText(m_Runner.TokenFile))
        ' Moving IssuedUtc back puts issue time plus lifetime in the past, so the library treats
        ' the stored token as expired and must refresh it.
        oToken("IssuedUtc") = "2026-01-01T00:00:00Z"
        File.WriteAllText(m_Runner.TokenFile, oToken.ToJsonString())

        Assert.Equal(0, m_Runner.Run(Log(), "/calendarlist[" & m_Runner.Root & "/cal.ini]"))

        Dim strAccess As String = CStr(JsonNode.Parse(File.ReadAllText(m_Runner.TokenFile))("access_token"))
        Assert.NotEqual(CStr(oToken("access_token")), strAccess)
        Assert.Contains(m_Runner.State()("tokens").AsArray(), Function(t) CStr(t("access_token")) = strAccess)
    End Sub

    ' Job 3: the sign-in is revoked at the server and removed from the store
    <Fact>
    Public Sub DeleteTokenRevokesTheSignIn()
        m_Runner.Seed(kHome)
        Dim strToken As String = File.ReadAllText(m_Runner.TokenFile)

        Assert.Equal(0, m_Runner.Run(Log(), "/deletetoken"))

        Assert.False(File.Exists(m_Runner.TokenFile))
        Assert.All(m_Runner.State()("tokens").AsArray(), Sub(t) Assert.True(CBool(t("revoked"))))
        ' With the file gone this exits as the missing-token case in the first test does.
        Assert.Equal(3, m_Runner.Run(Log(), "/calendarlist[" & m_Runner.Root & "/cal.ini]"))
        ' The old token is refused now, and so is its refresh
        File.WriteAllText(m_Runner.TokenFile, strToken)
        ' Restoring the old token file gives a different exit code from having no token at all.
        Assert.Equal(1, m_Runner.Run(Log(), "/calendarlist[" & m_Runner.Root & "/cal.ini]"))
    End Sub

    ' Job 4: the calendars the user owns, written UTF-16
    <Fact>
    Public Sub CalendarListWritesTheOwnedCalendars()
        m_Runner.Seed(kHome)
        Dim strPath As String = Path.Combine(m_Runner.Root, "calendars.ini")

        Assert.Equal(0, m_Runner.Run(Log(), "/calendarlist[" & strPath & "]"))

        ' FF FE is the UTF-16 little-endian byte order mark, which is what Encoding.Unicode reads
        ' below.
        Assert.Equal(New Byte() {&HFF, &HFE}, File.ReadAllBytes(strPath).Take(2))
        ' Entries are numbered from 1 in pairs of name and ID, and Count closes the section.
        Assert.Equal({"[Calendars]", "CalendarName1=Home", "CalendarID1=" & kHome, "CalendarName2=Talks", "CalendarID2=" & kTalks, "Count=2"},
                     File.ReadAllLines(strPath, Encoding.Unicode))
    End Sub

    ' Job 5: the talk schedule replaces the old talks of its date range
    <Fact>
    Public Sub TalkScheduleReplacesTheTalksOfItsRange()
        ' The two tagged talks in the example's range are replaced, the untagged event stays, and
        ' the later home talk lies past the range and stays.
        m_Runner.Seed(kTalks, NewEvent("old home talk", "2027-01-03T10:00:00Z", "PTS_HomeTalkEntry"),
                      NewEvent("old away talk", "2027-01-10T09:00:00Z", "PTS_AwayTalkEntry", "Westside"),
                      NewEvent("own event", "2027-01-03T12:00:00Z"),
                      NewEvent("later home talk", "2027-02-07T10:00:00Z", "PTS_HomeTalkEntry"))
        Dim strPath As String = m_Runner.Input("talks.ini")

        Assert.Equal(0, m_Runner.Run(Log(), "/addtocalendar[" & strPath & "]"))

        ' The program deletes its input file once it has used it.
        Assert.False(File.Exists(strPath))
        Assert.Equal({"Public talk #12: John Smith (555-0101), Northside", "own event", "Away talk #45: James Green (555-0104)", "later home talk"},
                     m_Runner.Summaries(kTalks))
        Dim lstEvents As List(Of JsonNode) = m_Runner.Events(kTalks)
        Assert.Contains("John Smith (555-0101)" & vbCrLf & "#12 A Good Theme" & vbCrLf & vbCrLf & "From: Northside" & vbCrLf, CStr(lstEvents(0)("description")))
        ' The new talk ends 30 minutes after its 10:00 start, not one hour as NewEvent set, so the
        ' length comes from the program.
        Assert.Equal("2027-01-03T10:30:00Z", CStr(lstEvents(0)("end")("dateTime")))
        Assert.Equal(60, CInt(lstEvents(0)("reminders")("overrides")(0)("minutes")))
        ' The seeded away talk carried Westside as its second tag; the replacement carries
        ' Eastside.
        Assert.Equal("Eastside", CStr(lstEvents(2)("extendedProperties")("shared")("GarriRia2")))
        Assert.Equal(120, CInt(lstEvents(2)("reminders")("overrides")(0)("minutes")))
    End Sub

    ' Job 6: meeting assignments replace the old ones of their type and schedule
    <Fact>
    Public Sub AssignmentsReplaceTheirScheduleInRange()
        ' Only the Attendants event inside the range is replaced; the Cleaning schedule and the
        ' Attendants event after the range stay.
        m_Runner.Seed(kHome, NewEvent("old duties", "2027-01-06T19:00:00Z", "MSA_Assignments", "Attendants"),
                      NewEvent("other schedule", "2027-01-07T19:00:00Z", "MSA_Assignments", "Cleaning"),
                      NewEvent("duties after range", "2027-01-20T19:00:00Z", "MSA_Assignments", "Attendants"))
        Dim strPath As String = m_Runner.Input("assignments.ini")

        Assert.Equal(0, m_Runner.Run(Log(), "/addtocalendar[" & strPath & "]"))

        Assert.False(File.Exists(strPath))
        Assert.Equal({"Midweek meeting duties", "other schedule", "Weekend meeting duties", "Circuit assembly", "duties after range"},
                     m_Runner.Summaries(kHome))
        Dim lstEvents As List(Of JsonNode) = m_Runner.Events(kHome)
        Assert.Equal("Attendant: Mark White" & vbCrLf & "Microphones: Luke Black" & vbCrLf, CStr(lstEvents(0)("description")))
        ' The 19:00 meeting ends at 20:45, one hour and 45 minutes later.
        Assert.Equal("2027-01-06T20:45:00Z", CStr(lstEvents(0)("end")("dateTime")))
        Assert.Equal(30, CInt(lstEvents(0)("reminders")("overrides")(0)("minutes")))
        ' The all-day event's end date is the day after its start, and its 1440-minute reminder is
        ' one full day.
        Assert.Equal("2027-01-16", CStr(lstEvents(3)("start")("date")))
        Assert.Equal("2027-01-17", CStr(lstEvents(3)("end")("date")))
        Assert.Equal(1440, CInt(lstEvents(3)("reminders")("overrides")(0)("minutes")))
    End Sub

    ' Job 7: midweek meetings from XML, with each kind of week
    <Fact>
    Public Sub MidweekMeetingsFromXml()
        ' The tagged old meeting is removed, and the XML's weeks supply midweek, weekend,
        ' visiting-speaker and Memorial events.
        m_Runner.Seed(kHome, NewEvent("old meeting", "2027-01-06T19:00:00Z", "CLM_MidweekMeeting"))
        Dim strPath As String = m_Runner.Input("midweek.xml")

        Assert.Equal(0, m_Runner.Run(Log(), "/addtocalendarxml[" & strPath & "]"))

        Assert.False(File.Exists(strPath))
        Assert.Equal({"Midweek meeting", "Weekend meeting", "Midweek meeting", "Visiting speaker", "Memorial", "Weekend meeting"},
                     m_Runner.Summaries(kHome))
        Dim lstEvents As List(Of JsonNode) = m_Runner.Events(kHome)
        Assert.Contains("TREASURES FROM GOD'S WORD" & vbCrLf & "1. In the Beginning (10 min.): Adam Stone" & vbCrLf, CStr(lstEvents(0)("description")))
        Assert.Contains("Starting a Conversation (3 min.): Ann Lee / Mary Fox [lesson 1]", CStr(lstEvents(0)("description")))
        Assert.Contains("AWAY TALKS" & vbCrLf & "Speaker: James Green (#45)", CStr(lstEvents(1)("description")))
        Assert.Contains("Speaker: Henry Ford", CStr(lstEvents(3)("description")))
        ' This Memorial starts at 19:30 instead of the usual 19:00 and has its own 120-minute
        ' reminder, while the weekend meeting after it keeps 45.
        Assert.Equal("2027-01-20T19:30:00Z", CStr(lstEvents(4)("start")("dateTime")))
        Assert.Equal(120, CInt(lstEvents(4)("reminders")("overrides")(0)("minutes")))
        Assert.Equal(45, CInt(lstEvents(5)("reminders")("overrides")(0)("minutes")))
    End Sub

    ' Job 8: the home and away talks of a date are deleted
    <Fact>
    Public Sub DeleteHomeAwayTalkClearsTheDate()
        m_Runner.Seed(kTalks, NewEvent("home talk", "2027-01-10T10:00:00Z", "PTS_HomeTalkEntry"),
                      NewEvent("away talk", "2027-01-10T12:00:00Z", "PTS_AwayTalkEntry", "Eastside"),
                      NewEvent("next home talk", "2027-01-17T10:00:00Z", "PTS_HomeTalkEntry"))
        Dim strPath As String = m_Runner.Input("deletetalk.ini")

        Assert.Equal(0, m_Runner.Run(Log(), "/deletehomeawaytalk[" & strPath & "]"))

        Assert.False(File.Exists(strPath))
        Assert.Equal({"next home talk"}, m_Runner.Summaries(kTalks))
    End Sub

    ' The rules and error paths

    <Fact>
    Public Sub AwayTalkDeleteKeepsOtherCongregationsAndHomeTalks()
        m_Runner.Seed(kTalks, NewEvent("home talk", "2027-01-10T10:00:00Z", "PTS_HomeTalkEntry"),
                      NewEvent("Eastside talk", "2027-01-10T11:00:00Z", "PTS_AwayTalkEntry", "Eastside"),
                      NewEvent("Westside talk", "2027-01-10T12:00:00Z", "PTS_AwayTalkEntry", "Westside"))

        ' Each run gets a new Input copy, since the program deletes the one it was given.
        Assert.Equal(0, m_Runner.Run(Log(), "/deleteawaytalk[" & m_Runner.Input("deletetalk.ini") & "]"))
        Assert.Equal({"home talk", "Westside talk"}, m_Runner.Summaries(kTalks))

        Assert.Equal(0, m_Runner.Run(Log(), "/deletehometalk[" & m_Runner.Input("deletetalk.ini") & "]"))
        Assert.Equal({"Westside talk"}, m_Runner.Summaries(kTalks))
    End Sub

    <Fact>
    Public Sub DeleteFutureDatesRemovesTalksPastTheRange()
        Dim dtToday As DateTimeOffset = DateTimeOffset.UtcNow.Date
        ' More future talks than one page of the events list holds
        Dim aoWeekly As IEnumerable(Of JsonObject) = Enumerable.Range(1, 300).Select(Function(i) NewEvent("weekly talk", dtToday.AddDays(7 * i).ToString("o"), "PTS_HomeTalkEntry"))
        m_Runner.Seed(kTalks, {NewEvent("past talk", dtToday.AddDays(-10).ToString("o"), "PTS_HomeTalkEntry"),
                      NewEvent("future away talk", dtToday.AddDays(100).ToString("o"), "PTS_AwayTalkEntry", "Westside")}.Concat(aoWeekly).ToArray())

        ' With DeleteFutureDates on, the talks past the new range go whatever their tag, the away
        ' talk 100 days ahead included; only the earlier talk and the two new talks stay.
        Assert.Equal(0, m_Runner.Run(Log(), "/addtocalendar[" & m_Runner.Input("talks.ini", "DeleteFutureDates=0", "DeleteFutureDates=1") & "]"))

        Assert.Equal({"past talk", "Public talk #12: John Smith (555-0101), Northside", "Away talk #45: James Green (555-0104)"}, m_Runner.Summaries(kTalks))
    End Sub

    <Fact>
    Public Sub UnknownCalendarFailsAndStillDeletesTheInput()
        m_Runner.Seed(kHome)
        ' Only the calendar ID is changed; the run fails, yet the input file is still removed.
        Dim strPath As String = m_Runner.Input("assignments.ini", "CalendarID=" & kHome, "CalendarID=nosuch@example.com")

        Assert.Equal(2, m_Runner.Run(Log(), "/addtocalendar[" & strPath & "]"))

        Assert.False(File.Exists(strPath))
    End Sub

    <Fact>
    Public Sub IndividualEventsGiveOneEventAnAssignment()
        m_Runner.Seed(kHome)

        ' Each assignment line becomes an event with that line as both summary and description,
        ' with no trailing line break, while the special event stays one event.
        Assert.Equal(0, m_Runner.Run(Log(), "/addtocalendar[" & m_Runner.Input("assignments.ini", "IndividualEvents=0", "IndividualEvents=1") & "]"))

        Assert.Equal({"Attendant: Mark White", "Microphones: Luke Black", "Attendant: Paul Grey", "Microphones: Adam Stone", "Circuit assembly"}, m_Runner.Summaries(kHome))
        Assert.Equal("Attendant: Mark White", CStr(m_Runner.Events(kHome)(0)("description")))
    End Sub

    <Fact>
    Public Sub ExcludeSpecialEventsLeavesThemOut()
        m_Runner.Seed(kHome)

        ' Only the special event is dropped; both meeting-duty events stay.
        Assert.Equal(0, m_Runner.Run(Log(), "/addtocalendar[" & m_Runner.Input("assignments.ini", "ExcludeSpecialEvents=0", "ExcludeSpecialEvents=1") & "]"))
        Assert.Equal({"Midweek meeting duties", "Weekend meeting duties"}, m_Runner.Summaries(kHome))

        ' The Memorial goes; the week's weekend meeting and the visiting speaker stay
        m_Runner.Seed(kHome)
        Assert.Equal(0, m_Runner.Run(Log(), "/addtocalendarxml[" & m_Runner.Input("midweek.xml", "<ExcludeSpecialEvents>0<", "<ExcludeSpecialEvents>1<") & "]"))
        Assert.Equal({"Midweek meeting", "Weekend meeting", "Midweek meeting", "Visiting speaker", "Weekend meeting"}, m_Runner.Summaries(kHome))
    End Sub

    <Fact>
    Public Sub RemindersFollowTheSettingsAndSpecialEventsTheirOwn()
        m_Runner.Seed(kHome)

        ' The leading line feed makes the search match only a key at the start of a line, not a
        ' longer key that ends in SetReminder=1.
        Assert.Equal(0, m_Runner.Run(Log(), "/addtocalendar[" & m_Runner.Input("assignments.ini", vbLf & "SetReminder=1", vbLf & "SetReminder=0") & "]"))

        Dim lstEvents As List(Of JsonNode) = m_Runner.Events(kHome)
        Assert.Null(lstEvents(0)("reminders"))
        Assert.Null(lstEvents(1)("reminders"))
        ' The meeting events lose their reminders, while the special event keeps its one-day
        ' reminder.
        Assert.Equal(1440, CInt(lstEvents(2)("reminders")("overrides")(0)("minutes")))
    End Sub

    <Fact>
    Public Sub AllDaySpecialEventTakesTheWeekendAsOneEvent()
        m_Runner.Seed(kHome)
        ' The Memorial attributes are swapped for all-day, which moves it onto the week's weekend
        ' date, where it takes the weekend meeting's place.
        Dim strPath As String = m_Runner.Input("midweek.xml", "Memorial=""1"" MidweekEvent=""1""", "EventAllDay=""1""")

        Assert.Equal(0, m_Runner.Run(Log(), "/addtocalendarxml[" & strPath & "]"))

        Dim oLast As JsonNode = m_Runner.Events(kHome).Last()
        Assert.Equal({"Midweek meeting", "Weekend meeting", "Midweek meeting", "Visiting speaker", "Memorial"}, m_Runner.Summaries(kHome))
        Assert.Equal("2027-01-24", CStr(oLast("start")("date")))
    End Sub

    <Fact>
    Public Sub IniInUtf16WithKeysInAnotherCase()
        m_Runner.Seed(kHome)
        ' Section names and keys change case, and spaces are added around the equals sign and the
        ' title value; the program must still read them.
        Dim strPath As String = m_Runner.Input("assignments.ini", "[Settings]", "[SETTINGS]", "NumberMeetings=", "numbermeetings = ",
                                               "[Meeting1]", "[meeting1]", "Title=Midweek meeting duties", "TITLE= Midweek meeting duties ")
        ' The text is rewritten as UTF-16 with a byte order mark, so the program has to detect the
        ' encoding.
        File.WriteAllText(strPath, File.ReadAllText(strPath), Encoding.Unicode)

        Assert.Equal(0, m_Runner.Run(Log(), "/addtocalendar[" & strPath & "]"))

        Assert.Equal({"Midweek meeting duties", "Weekend meeting duties", "Circuit assembly"}, m_Runner.Summaries(kHome))
    End Sub

End Class
