Imports Xunit

Public Class BenchTests

    <Fact>
    Public Sub DoublesGameIsPickedPlayedAndRecorded()
        Dim Club As New Club("Ann", "Bob", "Cat", "Dan", "Eve")
        ' Only players who arrive through the register are handed to the bench, so all five are on
        ' it before the court picks.
        Club.Arrive("Ann", "Bob", "Cat", "Dan", "Eve")
        Dim Court As CourtClass = Club.TheBench.CreateCourt()
        Assert.Contains(Court, Club.Opt.Courts)

        ' PickDoubles fills the four slots. Slots 0 and 1 are team A and slots 2 and 3 are team B,
        ' as the recorded game shows below.
        Assert.True(Court.PickDoubles())
        Dim OnCourt As PlayerClass() = Court.Players.ToArray()
        Assert.Equal(4, OnCourt.Where(Function(P) P IsNot Nothing).Distinct().Count())
        ' With five on the bench and four picked, exactly one is left waiting.
        Dim Waiting As PlayerClass = Club.Opt.Players.Single(Function(P) Not OnCourt.Contains(P))
        Dim TeamAIDs As Integer() = {OnCourt(0).PlayerID, OnCourt(1).PlayerID}
        Dim TeamBIDs As Integer() = {OnCourt(2).PlayerID, OnCourt(3).PlayerID}

        ' A negative return from GameStart means the game started; a return of 0 or more refuses
        ' it, as the next test shows.
        Assert.True(Court.GameStart() < 0)
        Assert.False(Court.CanPickPlayers)
        ' Starting takes the four off the bench: 4 are playing and 1 is on the bench.
        Assert.Equal(4, Club.TheBench.CountPlaying)
        Assert.Equal(1, Club.TheBench.CountOnBench)

        ' The scores are set on the court before GameFinish turns them into a GameClass in
        ' Opt.Games and updates each player's ability.
        Court.ScoreA = 21
        Court.ScoreB = 15
        Court.GameFinish()

        Dim Game As GameClass = Club.Opt.Games.Single()
        Assert.Equal("Court 1", Game.CourtName)
        Assert.Equal(TeamAIDs, Game.TeamAPlayerID)
        Assert.Equal(TeamBIDs, Game.TeamBPlayerID)
        ' Team names are the PlayNames joined by a comma with no space.
        Assert.Equal(OnCourt(0).PlayName & "," & OnCourt(1).PlayName, Game.TeamA)
        Assert.Equal({21, 15}, {Game.ScoreA, Game.ScoreB})
        ' Equal teams, a six point margin: (2 + 6 / 12) * 2 = 5 points, shared by each side.
        For Each Winner As PlayerClass In OnCourt.Take(2)
            Assert.Equal(52.5, Winner.Ability, 6)
            Assert.Equal(1, Winner.GamesWon)
        Next
        For Each Loser As PlayerClass In OnCourt.Skip(2)
            Assert.Equal(47.5, Loser.Ability, 6)
            Assert.Equal(1, Loser.GamesLost)
        Next
        ' Each player of the finished game gets one ability record.
        Assert.Equal(4, Club.Opt.PlayerAbility.Count)

        ' The players go back on the bench behind the one who waited.
        Assert.All(OnCourt, Sub(P) Assert.True(Not P.Playing AndAlso P.QueuePriority > Waiting.QueuePriority))
        Assert.True(Waiting.Priority)
        Assert.Equal(5, Club.TheBench.CountOnBench)
        Assert.Equal(1, Club.GamesFinished)
        ' Finishing empties all four slots and raises the bench's GameFinished event, which Club
        ' counts.
        Assert.All(Court.Players, Sub(P) Assert.Null(P))
        Assert.Equal("", Club.TheBench.Commentary)

        ' An abandoned game gives the front-of-queue flag back to the player who waited.
        Dim Again As CourtClass = Club.TheBench.CreateCourt()
        Again.Player1 = Waiting
        Again.Player2 = OnCourt(0)
        Assert.True(Again.GameStart() < 0)
        Again.GameAbandon()
        ' After the abandon, the flag is on the waiting player alone; the other player in the
        ' abandoned game does not gain it.
        Assert.Equal({Waiting}, Club.TheBench.PlayersRegistered.Where(Function(P) P.Priority))
    End Sub

    <Fact>
    Public Sub CourtRefusesGamesThatCannotStartOrFinishAndAbandonKeepsThePlaces()
        Dim Club As New Club("Ann", "Bob", "Cat", "Dan", "Eve")
        ' Cat is in the club but never arrives, so Cat is not on the bench.
        Club.Arrive("Ann", "Bob", "Dan", "Eve")
        Dim Court As CourtClass = Club.TheBench.CreateCourt()

        ' Slots 0 and 1 are both on team A, so team B is empty; GameStart refuses with 0 and no
        ' game starts.
        Court.Player0 = Club.Player("Ann")
        Court.Player1 = Club.Player("Bob")
        Assert.Equal(0, Court.GameStart())
        Assert.False(Court.GameInProgress)

        ' Assigning a slot checks the court at once, so the duplicate shows in Comment and
        ' CanStartGame before any start is tried.
        Court.Player2 = Club.Player("Ann")
        Assert.Equal("Duplicate Ann", Court.Comment)
        Assert.False(Court.CanStartGame)

        ' Cat never arrived.
        Court.Player2 = Club.Player("Cat")
        ' The refusal returns the slot of the player who cannot play, here 2, and names that
        ' player in Comment.
        Assert.Equal(2, Court.GameStart())
        Assert.Equal("Missing Cat", Court.Comment)

        Dim Other As CourtClass = Club.TheBench.CreateCourt()
        Other.Player1 = Club.Player("Dan")
        Other.Player2 = Club.Player("Eve")
        ' Dan's queue place is read before he starts on the other court, so the test can check
        ' that the abandon puts it back.
        Dim DanPlace As Integer = Club.Player("Dan").QueuePriority
        Assert.True(Other.GameStart() < 0)

        ' Dan is already playing on the other court.
        Court.Player2 = Club.Player("Dan")
        ' A player already in a running game on another court is reported Missing, just like one
        ' who never arrived.
        Assert.Equal(2, Court.GameStart())
        Assert.Equal("Missing Dan", Court.Comment)

        ' With no scores entered, GameFinish leaves the game running and records nothing.
        Other.GameFinish()
        Assert.True(Other.GameInProgress)
        Assert.Empty(Club.Opt.Games)
        ' CloseCourt refuses a court with a game in progress and leaves it in Opt.Courts.
        Assert.False(Other.CloseCourt())
        Assert.Contains(Other, Club.Opt.Courts)

        ' Abandoning frees Dan without counting a game, so his queue place is unchanged and all
        ' four who arrived are back on the bench. Only then can the court close.
        Other.GameAbandon()
        Assert.False(Other.GameInProgress)
        Assert.False(Club.Player("Dan").Playing)
        Assert.Equal(DanPlace, Club.Player("Dan").QueuePriority)
        Assert.Equal(4, Club.TheBench.CountOnBench)
        Assert.True(Other.CloseCourt())
        Assert.DoesNotContain(Other, Club.Opt.Courts)

        ' A team emptied by a swap or by removing its only player cannot start; no court is no court.
        Dim Singles As CourtClass = Club.TheBench.CreateCourt()
        Singles.Player1 = Club.Player("Ann")
        Singles.Player2 = Club.Player("Bob")
        ' Swapping slot 2 into slot 0 puts Bob onto team A with Ann, leaving team B empty.
        Singles.SwapPlayers(2, 0)
        Assert.False(Singles.CanStartGame)
        Singles.SwapPlayers(0, 2)
        ' Swapping back restores one player per team, and removing slot 2 then empties team B
        ' again.
        Singles.RemovePlayer(2)
        Assert.False(Singles.CanStartGame)
        Dim NoCourt As CourtClass = Nothing
        ' Comparing with Nothing on the left gives a plain True rather than an error.
        Assert.True(NoCourt <> Singles)
    End Sub

    <Fact>
    Public Sub ArrivalPriorityPlacesAnArrivingPlayerInTheQueue()
        Dim Club As New Club("Ann", "Bob", "Cat", "Dan", "Eve", "Fay", "Gus", "Hal", "Ivy")
        Club.Arrive("Ann", "Bob", "Cat", "Dan", "Eve")
        ' Each finished game puts its players behind everyone already queued, so the second pair
        ' ends behind the first pair at 2.
        Club.PlaySingles("Ann", "Bob")
        Club.PlaySingles("Cat", "Dan")
        ' Eve is at the front (1) and Cat and Dan at the back (3).
        Assert.Equal({1, 2, 2, 3, 3}, Club.TheBench.PlayersRegistered.Select(Function(P) P.QueuePriority).OrderBy(Function(Q) Q))

        Dim Arrivals As New Dictionary(Of String, OptionsClass.ArrivalPriorityEnum) From {
            {"Fay", OptionsClass.ArrivalPriorityEnum.Highest}, {"Gus", OptionsClass.ArrivalPriorityEnum.FirstGame},
            {"Hal", OptionsClass.ArrivalPriorityEnum.LastGame}, {"Ivy", OptionsClass.ArrivalPriorityEnum.Lowest}}
        For Each Arrival In Arrivals
            ' The setting is read as each player arrives, so changing it between arrivals places
            ' each one differently. Highest goes to the front (1) with the Priority flag,
            ' FirstGame goes to 2 beside the first pair, LastGame goes to 3 with the last pair,
            ' and Lowest goes to 4, behind everyone.
            Club.Opt.ArrivalPriority = Arrival.Value
            Club.Arrive(Arrival.Key)
        Next
        Assert.Equal({1, 2, 3, 4}, Arrivals.Keys.Select(Function(Name) Club.Player(Name).QueuePriority))
        Assert.True(Club.Player("Fay").Priority)
        Assert.False(Club.Player("Ivy").Priority)
    End Sub

    <Fact>
    Public Sub PickingTakesPriorityPlayersKeepsPartnersAndLeavesOutTaggedAndOtherGrades()
        Dim Club As New Club("Ann", "Bob", "Cat", "Dan", "Eve", "Fay")
        ' Partners are named both ways here.
        Club.Player("Ann").Partner = "Cat"
        Club.Player("Cat").Partner = "Ann"
        Club.Arrive("Ann", "Bob", "Cat", "Dan", "Eve", "Fay")
        Club.PlaySingles("Dan", "Eve")
        Club.PlaySingles("Cat", "Fay")
        ' Only Ann and Bob are still at the front of the queue.

        Dim Court As CourtClass = Club.TheBench.CreateCourt()
        ' Ann and Bob are picked from the front of the queue. Ann's partner Cat is brought in and
        ' put on her team, although Cat was queued at the back.
        Assert.True(Court.PickDoubles())
        Assert.Contains(Club.Player("Ann"), Court.Players)
        Assert.Contains(Club.Player("Bob"), Court.Players)
        Dim AnnsTeam As List(Of PlayerClass) = If(Court.TeamA.Contains(Club.Player("Ann")), Court.TeamA, Court.TeamB)
        Assert.Contains(Club.Player("Cat"), AnnsTeam)

        ' Players placed on a court are tagged and left out of the next pick.
        Dim Eligible As List(Of PlayerClass) = Club.TheBench.GetEligiblePlayers()
        Assert.Equal(2, Eligible.Count)
        Assert.DoesNotContain(Eligible, Function(P) Court.Players.Contains(P))

        ' ResetCourt releases the four, so all six are eligible again before the grade filter
        ' applies.
        Court.ResetCourt()
        Club.Opt.PickByGrade = True
        Club.Opt.GradesToPick = "A,B"
        For Each Name As String In {"Ann", "Bob", "Cat"}
            Club.Player(Name).Grade = "A"
        Next
        Club.Player("Dan").Grade = "B"
        Club.Player("Eve").Grade = "C"
        ' GradesToPick is a comma-separated list. Eve's grade C and Fay's unset grade are both
        ' left out, and the rest keep register order.
        Assert.Equal({"Ann", "Bob", "Cat", "Dan"}, Club.TheBench.GetEligiblePlayers().Select(Function(P) P.PlayName))

        ' Too few players gives an empty pick.
        Dim PickMe As New PickMeClass(Club.Opt)
        ' Three players cannot make a doubles game, so PickDoubles returns an empty list and says
        ' why in Commentary.
        Assert.Empty(PickMe.PickDoubles(Club.TheBench.GetEligiblePlayers().Take(3).ToList()))
        Assert.Contains("too few players, only 3", PickMe.Commentary)
    End Sub

    <Fact>
    Public Sub DoublesPickTakesAPriorityPlayerLastInTheListWithHisPartnerFirst()
        Dim Club As New Club("Ann", "Bob", "Cat", "Dan", "Eve")
        ' Only Eve names a partner; Ann's own Partner stays unset.
        Club.Player("Eve").Partner = "Ann"
        Club.Arrive("Ann", "Bob", "Cat", "Dan", "Eve")
        Club.PlaySingles("Ann", "Bob")
        Club.PlaySingles("Cat", "Dan")
        Assert.Equal({"Eve"}, Club.TheBench.PlayersRegistered.Where(Function(P) P.Priority).Select(Function(P) P.PlayName))

        Dim Court As CourtClass = Club.TheBench.CreateCourt()
        ' Eve, the only flagged player and last in the register, is put on a team with Ann, who is
        ' first in the register.
        Assert.True(Court.PickDoubles())
        Dim EvesTeam As List(Of PlayerClass) = If(Court.TeamA.Contains(Club.Player("Eve")), Court.TeamA, Court.TeamB)
        Assert.Contains(Club.Player("Ann"), EvesTeam)
    End Sub

    <Fact>
    Public Sub CourtOffersItsOwnPlayersAndClosingItGivesThemBackToPicking()
        Dim Club As New Club("Ann", "Bob", "Cat", "Dan")
        Club.Arrive("Ann", "Bob", "Cat", "Dan")
        Dim Court As CourtClass = Club.TheBench.CreateCourt()
        Dim Other As CourtClass = Club.TheBench.CreateCourt()
        Court.Player1 = Club.Player("Ann")
        Court.Player2 = Club.Player("Bob")
        ' Cat is placed on the other court, which is never started.
        Other.Player1 = Club.Player("Cat")

        ' As a player box opens: this court's players stay on offer, the other court's do not.
        Court.GetOtherPlayers()
        ' GetOtherPlayers lists the arrived players not held by another court, including this
        ' court's own, in register order.
        Assert.Equal({"Ann", "Bob", "Dan"}, Court.OtherPlayers.Select(Function(P) P.PlayName))

        Assert.True(Court.GameStart() < 0)
        Court.GameAbandon()
        Assert.True(Court.CloseCourt())
        ' After the abandon and close, Ann and Bob return to picking, while Cat stays held by the
        ' unstarted court.
        Assert.Equal({"Ann", "Bob", "Dan"}, Club.TheBench.GetEligiblePlayers().Select(Function(P) P.PlayName))
    End Sub

    <Fact>
    Public Sub SortingHatRefusesTeamsThatBreakThePickOptions()
        Dim Club As New Club("Ann", "Bob", "Cat", "Dan")
        Dim Ann As PlayerClass = Club.Player("Ann"), Bob As PlayerClass = Club.Player("Bob")
        Dim Cat As PlayerClass = Club.Player("Cat"), Dan As PlayerClass = Club.Player("Dan")
        Dim Hat As New SortingHatClass(Club.Opt)

        ' Prefer not: Ann and Bob are split up; with nobody Ann will partner, no teams pass.
        Ann.PreferNot = "Bob"
        Dim Lineup As New List(Of PlayerClass) From {Ann, Bob, Cat, Dan}
        ' CheckDoubles returns True when it refuses the lineup. Here it rearranges the list in
        ' place so that Ann partners Cat and Bob partners Dan, which passes even though Ann still
        ' plays against Bob.
        Assert.False(Hat.CheckDoubles(Lineup, False))
        Assert.Equal({Ann, Cat, Bob, Dan}, Lineup)
        Ann.PreferNot = "Bob,Cat,Dan"
        ' When Ann's list names every other player, no pairing passes. With the second argument
        ' True, the same lineup is no longer refused.
        Assert.True(Hat.CheckDoubles(Lineup, False))
        Assert.False(Hat.CheckDoubles(Lineup, True))
        Ann.PreferNot = ""

        ' Ability gap: a gap of AbilityGapMax passes, a wider one fails.
        Ann.Ability = 70
        ' Bob is at 50, so 70 is a gap of 20, which passes, and 70.5 is a gap of 20.5, which is
        ' refused.
        Assert.False(Hat.CheckSingles(New List(Of PlayerClass) From {Ann, Bob}))
        Ann.Ability = 70.5
        Assert.True(Hat.CheckSingles(New List(Of PlayerClass) From {Ann, Bob}))
        Assert.Contains("Ability gap too great", Hat.Commentary)
        Ann.Ability = 50

        ' Played before today: singles opponents and doubles partners are not repeated.
        Club.Opt.Games.Add(New GameClass("Court 1", New List(Of PlayerClass) From {Ann, Bob}, New List(Of PlayerClass) From {Cat, Dan}, 21, 10))
        ' Ann met Cat as an opponent, so their singles is refused. Ann and Bob were only partners,
        ' so theirs passes.
        Assert.True(Hat.CheckSingles(New List(Of PlayerClass) From {Ann, Cat}))
        Assert.False(Hat.CheckSingles(New List(Of PlayerClass) From {Ann, Bob}))
        Lineup = New List(Of PlayerClass) From {Ann, Bob, Cat, Dan}
        ' The earlier partnerships Ann-Bob and Cat-Dan are split into Ann-Cat and Bob-Dan.
        Assert.False(Hat.CheckDoubles(Lineup, False))
        Assert.Equal({Ann, Cat, Bob, Dan}, Lineup)

        ' A game on an earlier day does not count.
        Club.Opt.Games.Single().GameDate = Today.AddDays(-1)
        ' Once the game is moved to yesterday, Ann against Cat passes again.
        Assert.False(Hat.CheckSingles(New List(Of PlayerClass) From {Ann, Cat}))
    End Sub

End Class
