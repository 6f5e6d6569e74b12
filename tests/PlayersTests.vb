Imports Xunit

Public Class PlayersTests

    <Fact>
    Public Sub PlayersAreRankedAndExportedAsCSV()
        ' The Club helper gives players IDs in the order named, so Ann is 1, Bob 2, Cat 3 and Dan
        ' 4.
        Dim Club As New Club("Ann", "Bob", "Cat", "Dan")
        Club.Player("Ann").Ability = 40
        Club.Player("Bob").Ability = 70
        Club.Player("Cat").Ability = 55
        Club.Player("Dan").Rank = 9
        Club.Player("Dan").Active = False

        ' Only active players are ranked, highest Ability first: Bob 70, Cat 55, Ann 40. Dan is
        ' left out because he is inactive.
        Assert.Equal({"Bob", "Cat", "Ann"}, Club.Opt.RankPlayers().Select(Function(P) P.PlayName))
        ' Ranks are stored back on the players and are listed here in Players order. Inactive Dan
        ' keeps the 9 set by hand.
        Assert.Equal({3, 1, 2, 9}, Club.Opt.Players.Select(Function(P) P.Rank))

        ' While a tournament runs, its points decide the ranking.
        Club.Opt.Tourney.Active = True
        Club.Player("Ann").Tourney = 12
        Club.Player("Cat").Tourney = 7
        Club.Opt.RankPlayers()
        ' The points now rank Ann 12 first, Cat 7 second and Bob, who has none, third.
        Assert.Equal({1, 3, 2, 9}, Club.Opt.Players.Select(Function(P) P.Rank))

        ' As PlayersUserControl.ExportPlayers builds it.
        Dim Rows As New List(Of String) From {New PlayerClass().ToCSVHeader}
        For Each Player As PlayerClass In Club.Opt.Players
            Rows.Add(Player.ToCSV)
        Next
        Dim Columns As String() = Rows(0).Split(","c)
        ' One header row plus all four players, with inactive Dan included.
        Assert.Equal(5, Rows.Count)
        Assert.All(Rows, Sub(Row) Assert.Equal(Columns.Length, Row.Split(","c).Length))
        Dim Ann As String() = Rows(1).Split(","c)
        ' Ann's row starts with her ID 1 and her tourney rank 1.
        Assert.Equal({"1", "1", "Ann", "Player", "Ann", "40", "True"}, Ann.Take(7))
    End Sub

    <Fact>
    Public Sub PlayersAreTheSameByPlayNameAndIDSortByPlayNameAndCloneWhole()
        Dim Club As New Club("Cat", "Ann", "Bob")
        Dim Players As New List(Of PlayerClass)(Club.Opt.Players)
        ' Sorting compares players by PlayName, not by the order they were created.
        Players.Sort()
        Assert.Equal({"Ann", "Bob", "Cat"}, Players.Select(Function(P) P.PlayName))

        Dim Copy As New PlayerClass
        Club.Player("Bob").Partner = "Ann"
        Club.Player("Bob").GamesWon = 3
        ' Clone fills an existing object with the source's fields, including its ID.
        Copy.Clone(Club.Player("Bob"))
        Assert.Equal(Club.Player("Bob").PlayerID, Copy.PlayerID)
        Assert.Equal("Ann", Copy.Partner)
        Assert.Equal(3, Copy.GamesWon)
        ' Equality rests on PlayName and PlayerID, so Contains finds the separate copy.
        Assert.True(Copy.Equals(Club.Player("Bob")))
        Assert.Contains(Copy, Club.Opt.Players)

        Copy.PlayName = "Bobby"
        ' Changing PlayName alone is enough to break equality.
        Assert.False(Copy.Equals(Club.Player("Bob")))
        Assert.DoesNotContain(Copy, Club.Opt.Players)

        ' New players, as PlayerUserControl.AddNewPlayer makes them, have no PlayName yet and stay apart.
        Dim First As New PlayerClass(Club.Opt.GetNextPlayerID, "Newbie", "Player")
        Dim Second As New PlayerClass(Club.Opt.GetNextPlayerID, "Newbie", "Player")
        Club.Opt.Players.Add(First)
        Club.Opt.Players.Add(Second)
        ' Both players share every name, so only their distinct IDs let Remove take Second rather
        ' than First, its first equal match.
        Club.Opt.Players.Remove(Second)
        Assert.Same(First, Club.Opt.Players.Last())
    End Sub

End Class
