Imports Xunit

Public Class RegisterTests

    <Fact>
    Public Sub PlayersArrivingThroughTheRegisterGoOnTheBenchAndLeaversComeOff()
        Dim Club As New Club("Ann", "Bob", "Cat")
        Club.Arrive("Ann", "Bob", "Cat")

        Dim Session As SessionClass = Club.Register.CurrentSession
        ' Sessions hold player IDs, not names: Ann 1, Bob 2, Cat 3.
        Assert.Equal({1, 2, 3}, Session.PlayerList)
        Assert.Equal({"Ann", "Bob", "Cat"}, Club.TheBench.PlayersRegistered.Select(Function(P) P.PlayName))
        Assert.Equal(3, Club.TheBench.CountOnBench)

        ' Leaving removes the player from both the session's IDs and the bench.
        Club.Register.PlayerLeave(Club.Player("Bob"))
        Assert.Equal({1, 3}, Session.PlayerList)
        Assert.Equal({"Ann", "Cat"}, Club.TheBench.PlayersRegistered.Select(Function(P) P.PlayName))
        Assert.Equal(2, Club.TheBench.CountOnBench)
        ' The names are rebuilt from the players who are left, joined by a comma and a space.
        Assert.Equal("Ann Player, Cat Player", Session.PlayerNames)
    End Sub

    <Fact>
    Public Sub CurrentSessionIsReusedWhileNowIsWithinItAndBlankSessionsArePruned()
        Dim Club As New Club("Ann")
        ' This is taken before anyone arrives, so Ann's arrival lands in this session.
        Dim First As SessionClass = Club.Register.CurrentSession
        Club.Arrive("Ann")

        ' Reopened before the start that rounding moved it to, the session is still current.
        First.SessionDate = Now.AddMinutes(First.SessionRounding / 3)
        Assert.Same(First, Club.Register.GetCurrentSession())

        ' Stepped back one rounding interval, the session has started and runs on past now.
        First.StepBack()
        Assert.Same(First, Club.Register.GetCurrentSession())
        Assert.Single(Club.Opt.Sessions)
        Assert.True(Club.Player("Ann").Registered)

        ' Once it has ended, a new session is added and the players start afresh.
        For Steps As Integer = 1 To 10
            First.StepBack()
        Next
        Dim Second As SessionClass = Club.Register.GetCurrentSession()
        Assert.NotSame(First, Second)
        Assert.Equal({First, Second}, Club.Opt.Sessions)
        ' The added session takes the next ID, and Ann's Registered flag is cleared.
        Assert.Equal(First.SessionID + 1, Second.SessionID)
        Assert.False(Club.Player("Ann").Registered)

        ' The next register made drops the session nobody came to.
        Dim NextRegister As New RegisterClass(Club.Opt)
        Assert.Contains(First, Club.Opt.Sessions)
        Assert.DoesNotContain(Second, Club.Opt.Sessions)
    End Sub

    <Fact>
    Public Sub SessionTimesAreRoundedSteppedAndNamed()
        Dim Session As New SessionClass With {.SessionRounding = 30}
        Dim Day As New Date(2026, 3, 2)

        ' Times round to the nearest 30 minutes, with halves going up: 10:44 gives 10:30, 10:45
        ' gives 11:00, and 23:50 crosses into the next day.
        Assert.Equal(Day.AddHours(10).AddMinutes(30), Session.RoundDateTime(Day.AddHours(10).AddMinutes(44), 30))
        Assert.Equal(Day.AddHours(11), Session.RoundDateTime(Day.AddHours(10).AddMinutes(45), 30))
        Assert.Equal(Day.AddDays(1), Session.RoundDateTime(Day.AddHours(23).AddMinutes(50), 30))

        Session.SessionDate = Day.AddHours(12).AddMinutes(30)
        Session.StepBack()
        Assert.Equal(Day.AddHours(12), Session.SessionDate)
        ' Noon is named Midday rather than by its time.
        Assert.Equal("Midday Session", Session.SessionName)

        ' This is 23:30 on the day before, so one step forward reaches midnight.
        Session.SessionDate = Day.AddMinutes(-30)
        Session.StepForward()
        Assert.Equal("Midnight Session", Session.SessionName)

        Session.StepForward()
        ' Other times use the short time format, followed by Session.
        Assert.Equal(Day.AddMinutes(30).ToString("t") & " Session", Session.SessionName)
        ' AsString gives the date as yyyy-MM-dd, then the name and the attendee count, which is
        ' zero here.
        Assert.Equal("2026-03-02: " & Session.SessionName & " (0)", Session.AsString)
    End Sub

    <Fact>
    Public Sub AttendanceReportListsEachPlayerAttending()
        Dim Session As New SessionClass With {.SessionName = "Club night", .SessionDate = New Date(2026, 3, 2, 19, 0, 0)}
        Session.AddPlayer(1)
        Session.AddPlayer(2)
        ' A repeated ID is refused with False, so two attendees remain.
        Assert.False(Session.AddPlayer(2))
        Session.PlayerNames = "Ann Lee, Bob Roe"

        Dim HTML As String = Session.ToHTML()
        Assert.StartsWith("<h2>Attendance Report</h2>", HTML)
        Assert.Contains("Club night (2 attendees)", HTML)
        ' Normalising line endings to CRLF makes the check hold whatever endings ToHTML writes.
        Assert.Contains("<li>Ann Lee</li>" & vbCrLf & "<li>Bob Roe</li>", HTML.Replace(vbLf, vbCrLf).Replace(vbCr & vbCrLf, vbCrLf))
    End Sub

End Class
