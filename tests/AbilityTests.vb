Imports Xunit

Public Class AbilityTests

    <Fact>
    Public Sub ReplayingGamesRebuildsAbilitiesStatsAndRecords()
        ' Both players start at an ability of 50, which every expected value below builds on.
        Dim Club As New Club("Ann", "Bob")
        Dim Opt As OptionsClass = Club.Opt
        Dim Ann As PlayerClass = Club.Player("Ann"), Bob As PlayerClass = Club.Player("Bob")
        Dim Won As New GameClass("Court 1", New List(Of PlayerClass) From {Ann}, New List(Of PlayerClass) From {Bob}, 21, 10) With {.SessionID = 1}
        Dim Lost As New GameClass("Court 1", New List(Of PlayerClass) From {Ann}, New List(Of PlayerClass) From {Bob}, 15, 21) With {.SessionID = 2}
        ' The second game is dated a week later, so the ability records written for each game
        ' carry different DateStamps.
        Lost.GameDate = Won.GameDate.AddDays(7)

        ' As MainWindow.ResetPlayerAbilities replays each game.
        Dim Ability As New PlayerAbilityClass
        For Each Game As GameClass In {Won, Lost}
            ' Teams are rebuilt from the stored player IDs through Opt.GetPlayerByID, so the
            ' updates land on the club's own PlayerClass objects that Ann and Bob refer to.
            Dim TeamA As New List(Of PlayerClass) From {Opt.GetPlayerByID(Game.TeamAPlayerID(0))}
            Dim TeamB As New List(Of PlayerClass) From {Opt.GetPlayerByID(Game.TeamBPlayerID(0))}
            ' UpdateTeamAbility runs before UpdateAbilityRecords, so each record holds the ability
            ' after that game: the first record holds 50 + FirstPoints, not 50.
            Ability.UpdateTeamAbility(TeamA, TeamB, Game.ScoreA, Game.ScoreB, Game.SessionID)
            Ability.UpdateAbilityRecords(Opt, TeamA, TeamB, Game.GameDate)
        Next

        ' 2 + 11 / 12 points for the first game; for the second, Bob's margin of 6 / 12 and his upset bonus of the gap / 25.
        Dim FirstPoints As Double = 2 + 11 / 12
        ' After the first game the gap is 2 * FirstPoints, about 5.83. The upset bonus is
        ' therefore about 0.23, and the second game moves about 2.73 points back.
        Dim SecondPoints As Double = 2 + 0.5 + (2 * FirstPoints) / 25
        Assert.Equal(50 + FirstPoints - SecondPoints, Ann.Ability, 9)
        Assert.Equal(50 - FirstPoints + SecondPoints, Bob.Ability, 9)
        ' Points for and against add up both scores: 21 + 15 = 36 and 10 + 21 = 31. The two
        ' different SessionIDs give a session count of 2.
        Assert.Equal((1, 1, 36, 31, 2), (Ann.GamesWon, Ann.GamesLost, Ann.PointsFor, Ann.PointsAgainst, Ann.SessionCount))
        Assert.Equal((1, 1, 31, 36, 2), (Bob.GamesWon, Bob.GamesLost, Bob.PointsFor, Bob.PointsAgainst, Bob.SessionCount))

        ' There is one record per player per game, with team A written before team B.
        Assert.Equal({Ann.PlayerID, Bob.PlayerID, Ann.PlayerID, Bob.PlayerID}, Opt.PlayerAbility.Select(Function(R) R.PlayerID))
        Assert.Equal({Won.GameDate, Won.GameDate, Lost.GameDate, Lost.GameDate}, Opt.PlayerAbility.Select(Function(R) R.DateStamp))
        Assert.Equal(50 + FirstPoints, Opt.PlayerAbility(0).Ability, 9)
        ' WinRate is wins over games so far: 1 of 1, then 1 of 2.
        Assert.Equal(1.0, Opt.PlayerAbility(0).WinRate)
        Assert.Equal(0.5, Opt.PlayerAbility(2).WinRate)
    End Sub

    <Fact>
    Public Sub PointsAreLimitedByHeadroomAndLosersAbilityAndSharesStayWithinRange()
        Dim Ability As New PlayerAbilityClass
        Dim NewPlayer = Function(PlayName As String, Level As Double) New PlayerClass(0, PlayName, "Player") With {.PlayName = PlayName, .Ability = Level}

        ' Winners at 98 and 99 have 3 of headroom, so 4 points become 3; the top one is capped at 100.
        Dim Winners As New List(Of PlayerClass) From {NewPlayer("Ann", 98), NewPlayer("Bob", 99)}
        Dim Losers As New List(Of PlayerClass) From {NewPlayer("Cat", 50), NewPlayer("Dan", 60)}
        ' Both winners end at exactly 100 while each loser drops 1.5, so 3 points in all leave the
        ' losing side and no winner passes the cap.
        Ability.UpdateTeamAbility(Winners, Losers, 21, 19, 1)
        Assert.All(Winners, Sub(P) Assert.Equal(100.0, P.Ability, 9))
        Assert.Equal({48.5, 58.5}, Losers.Select(Function(P) P.Ability))

        ' Losers holding only 1 between them lose no more; nobody drops below 0.
        Winners = New List(Of PlayerClass) From {NewPlayer("Ann", 10), NewPlayer("Bob", 10)}
        Losers = New List(Of PlayerClass) From {NewPlayer("Cat", 0), NewPlayer("Dan", 1)}
        ' The losing team is passed first here, so the 5:21 score decides the winner, not the
        ' argument order. Only 1 point moves: each winner gains 0.5 and both losers end at 0.
        Ability.UpdateTeamAbility(Losers, Winners, 5, 21, 1)
        Assert.Equal({10.5, 10.5}, Winners.Select(Function(P) P.Ability))
        Assert.Equal({0.0, 0.0}, Losers.Select(Function(P) P.Ability))

        ' Win100 is a running average weighing each game 1/33; sessions count when the ID changes.
        Dim Eve As PlayerClass = NewPlayer("Eve", 50), Fay As PlayerClass = NewPlayer("Fay", 50)
        Ability.UpdateTeamAbility(New List(Of PlayerClass) From {Eve}, New List(Of PlayerClass) From {Fay}, 21, 10, 7)
        ' Win100 moves as Win100 * 32 / 33 + (1 if won) / 33. The win gives 0 * 32 / 33 + 1 / 33,
        ' and the loss then gives 1 / 33 * 32 / 33 = 32 / 1089.
        Assert.Equal(1 / 33, Eve.Win100, 12)
        Assert.Equal(0.0, Fay.Win100)
        Ability.UpdateTeamAbility(New List(Of PlayerClass) From {Eve}, New List(Of PlayerClass) From {Fay}, 10, 21, 7)
        Assert.Equal(32 / 1089, Eve.Win100, 12)
        ' Two games in session 7 count as one session; session 8 makes it two.
        Assert.Equal(1, Eve.SessionCount)
        Ability.UpdateTeamAbility(New List(Of PlayerClass) From {Eve}, New List(Of PlayerClass) From {Fay}, 21, 10, 8)
        Assert.Equal(2, Eve.SessionCount)

        ' A draw changes nothing.
        Dim Before As Double = Eve.Ability
        Ability.UpdateTeamAbility(New List(Of PlayerClass) From {Eve}, New List(Of PlayerClass) From {Fay}, 15, 15, 9)
        ' The draw in session 9 raises neither GamesPlayed, which stays at 3, nor SessionCount.
        Assert.Equal((Before, 3, 2), (Eve.Ability, Eve.GamesPlayed, Eve.SessionCount))
    End Sub

End Class
