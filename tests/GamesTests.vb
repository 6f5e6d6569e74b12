Imports Xunit

Public Class GamesTests

    <Fact>
    Public Sub GamesTellWhoPlayedWonAndWithWhom()
        Dim Club As New Club("Ann", "Bob", "Cat", "Dan", "Eve")
        Dim Ann As PlayerClass = Club.Player("Ann"), Bob As PlayerClass = Club.Player("Bob")
        Dim Cat As PlayerClass = Club.Player("Cat"), Dan As PlayerClass = Club.Player("Dan")
        ' Team B wins 21:15 although it is listed second.
        Dim Game As New GameClass("Court 2", New List(Of PlayerClass) From {Ann, Bob}, New List(Of PlayerClass) From {Cat, Dan}, 15, 21)
        Game.GameDate = New Date(2026, 3, 2, 19, 30, 0)

        Assert.True(Game.PlayedIn(Ann))
        Assert.False(Game.PlayedIn(Club.Player("Eve")))
        Assert.True(Game.WonThisGame(Cat))
        Assert.False(Game.WonThisGame(Ann))
        ' PlayedAgainst holds in either order for players on opposite teams and is False for
        ' partners; PlayedTogether is the reverse.
        Assert.True(Game.PlayedAgainst(Ann.PlayerID, Dan.PlayerID))
        Assert.True(Game.PlayedAgainst(Dan.PlayerID, Ann.PlayerID))
        Assert.False(Game.PlayedAgainst(Ann.PlayerID, Bob.PlayerID))
        Assert.True(Game.PlayedTogether(Cat.PlayerID, Dan.PlayerID))
        Assert.False(Game.PlayedTogether(Ann.PlayerID, Cat.PlayerID))
        ' ToString puts the date in the current culture's short format, then the winning score and
        ' team first, then the losers and the court.
        Assert.Equal(Game.GameDate.ToString("d") & "   [21:15]   (Cat,Dan)  beat  (Ann,Bob) on Court 2", Game.ToString())

        ' A tie goes to team B.
        Game.ScoreA = 21
        Game.ScoreB = 21
        Assert.True(Game.WonThisGame(Cat))
        Assert.False(Game.WonThisGame(Ann))
    End Sub

    <Fact>
    Public Sub GamesPlayedOnADayAreFound()
        Dim Club As New Club("Ann", "Bob")
        Dim Opt As OptionsClass = Club.Opt
        ' A list with no games gives an empty result rather than an error.
        Assert.Empty(Opt.GetGamesPlayedOn())
        For Each Played As Date In {New Date(2026, 3, 2, 19, 0, 0), New Date(2026, 3, 9, 19, 0, 0), New Date(2026, 3, 2, 21, 0, 0)}
            Dim Game As New GameClass("Court 1", New List(Of PlayerClass) From {Club.Player("Ann")}, New List(Of PlayerClass) From {Club.Player("Bob")}, 21, 9)
            Game.GameDate = Played
            Opt.Games.Add(Game)
        Next

        ' Only the date counts: the 19:00 and 21:00 games share a day, and the game a week later
        ' does not.
        Assert.Equal({Opt.Games(1)}, Opt.GetGamesPlayedOn(New Date(2026, 3, 9)))
        ' With no date given, the two games on the same day as the first listed game come back, in
        ' list order.
        Assert.Equal({Opt.Games(0), Opt.Games(2)}, Opt.GetGamesPlayedOn())
    End Sub

End Class
