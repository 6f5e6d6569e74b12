Imports System.IO
Imports Xunit

Public Class OptionsLibraryTests

    <Fact>
    Public Sub ClubDataIsSavedAndLoadedBackAsMainWindowDoesIt()
        Dim OptLib As New OptionsLibraryWPFClass
        OptLib.Filename = Path.Combine(NewTestFolder(), "GameOn_Data.xml")

        ' First start: no data file yet, so Load keeps the new options and the next Save creates it.
        Dim Club As New Club("Ann", "Bob")
        Dim Opt As OptionsClass = Club.Opt
        Assert.False(OptLib.Load(Opt))
        Assert.Equal("File does not exist: " & OptLib.Filename, OptLib.ErrorMessage)

        Opt.ClubName = "Shuttlers"
        Dim Ann As PlayerClass = Club.Player("Ann"), Bob As PlayerClass = Club.Player("Bob")
        Club.Arrive("Ann")
        Club.TheBench.CreateCourt()
        Opt.Games.Add(New GameClass("Court 1", New List(Of PlayerClass) From {Ann}, New List(Of PlayerClass) From {Bob}, 21, 15))
        Opt.Finance.IncomeItems.Add(New FinanceClass.FinanceItemClass With {.Name = "Fees", .Value = 4, .Quantity = 3})
        Opt.Tourney.Name = "Spring Open"
        Assert.True(OptLib.Save(), OptLib.ErrorMessage)

        ' Next start: everything comes back, and the file as last saved is kept as a backup.
        Dim Loaded As New OptionsClass
        Assert.True(OptLib.Load(Loaded), OptLib.ErrorMessage)
        Assert.True(File.Exists(OptLib.Filename & ".Backup"))
        Assert.Equal("Shuttlers", Loaded.ClubName)
        Assert.Equal({"Ann", "Bob"}, Loaded.Players.Select(Function(P) P.PlayName))
        Assert.Equal(2, Loaded.PlayerID)
        Assert.Equal({Ann.PlayerID}, Loaded.Sessions.Single().PlayerList)
        Assert.Equal("Court 1", Loaded.Courts.Single().Name)
        Dim Game As GameClass = Loaded.Games.Single()
        Assert.Equal({Ann.PlayerID}, Game.TeamAPlayerID)
        Assert.Equal({Bob.PlayerID}, Game.TeamBPlayerID)
        Assert.Equal(21, Game.ScoreA)
        Assert.Equal(12.0, Loaded.Finance.IncomeItems.Single().Total)
        Assert.Equal("Spring Open", Loaded.Tourney.Name)

        ' A broken file is refused and the caller's options stay as they were.
        File.WriteAllText(OptLib.Filename, "<OptionsClass><Players>")
        Dim Kept As New OptionsClass With {.ClubName = "Kept"}
        Dim Held As OptionsClass = Kept
        Assert.False(OptLib.Load(Kept))
        Assert.NotEqual("", OptLib.ErrorMessage)
        Assert.Same(Held, Kept)
        Assert.Equal("Kept", Kept.ClubName)
        ' The broken file is let go, so the next save can write over it.
        Assert.True(OptLib.Save(), OptLib.ErrorMessage)
    End Sub

End Class
