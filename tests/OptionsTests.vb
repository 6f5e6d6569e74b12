Imports System.IO
Imports Xunit

Public Class OptionsTests

    <Fact>
    Public Sub MailPasswordIsStoredEncryptedAndReadBack()
        ' As OptionsUserControl.SavePassword stores it and SendMail setup reads it.
        Dim Opt As New OptionsClass
        ' The stored text differs from the password, and a separate new instance decrypts it, so
        ' the result does not depend on the instance that encrypted it.
        Opt.SendMailFromPassword = New JadeClass().EncryptString("Sm4sh;it!", JadeClass.String_Method.ASCII)
        Assert.NotEqual("Sm4sh;it!", Opt.SendMailFromPassword)
        Assert.Equal("Sm4sh;it!", New JadeClass().DecryptString(Opt.SendMailFromPassword, JadeClass.String_Method.ASCII))

        ' A key with accented letters works, and a reset to no key writes as a new instance does.
        Dim Keyed As New JadeClass("Señor-ü")
        Dim Stored As String = Keyed.EncryptString("Sm4sh;it!", JadeClass.String_Method.ASCII)
        ' A separate instance built from the same key decrypts the text.
        Assert.Equal("Sm4sh;it!", New JadeClass("Señor-ü").DecryptString(Stored, JadeClass.String_Method.ASCII))
        Keyed.Reset("")
        Assert.Equal(Opt.SendMailFromPassword, Keyed.EncryptString("Sm4sh;it!", JadeClass.String_Method.ASCII))
    End Sub

    <Fact>
    Public Sub NewTournamentGetsItsOwnFolderWithClonedDataExeAndHelp()
        ' Dummy exe, help and icon files sit beside the data file so the tournament has something
        ' to copy into its folder.
        Dim Folder As String = NewTestFolder()
        Dim OptLib As New OptionsLibraryWPFClass With {
            .Filename = Path.Combine(Folder, "GameOn_Data.xml"),
            .ExeFilename = Path.Combine(Folder, "GameOn.exe"),
            .HelpFilename = Path.Combine(Folder, "GameOn.pdf")}
        File.WriteAllText(OptLib.ExeFilename, "exe")
        File.WriteAllText(OptLib.HelpFilename, "help")
        File.WriteAllText(Path.Combine(Folder, "MahApps.Metro.IconPacks.Material.dll"), "icons")

        Dim Club As New Club("Ann", "Bob")
        Dim Opt As OptionsClass = Club.Opt
        Opt.ClubName = "Shuttlers"
        Club.Arrive("Ann", "Bob")
        ' The played game gives Ann a win, which the new tournament must not carry over while the
        ' current club keeps it.
        Club.PlaySingles("Ann", "Bob")
        ' SetOptReference hands the tournament the options and the file paths it clones from.
        Opt.Tourney.SetOptReference(Opt, OptLib)
        Opt.Tourney.Active = True

        ' Without a name there is no folder of its own, and the current database stays as it was.
        Opt.Tourney.Name = ""
        Opt.Tourney.CreateNewTournament()
        ' Nothing is written to the data file, and the tournament stays active.
        Assert.False(File.Exists(OptLib.Filename))
        Assert.True(Opt.Tourney.Active)

        Opt.Tourney.Name = "Spring/Open"

        Opt.Tourney.CreateNewTournament()

        ' A slash cannot appear in a folder name, so it becomes an underscore; the tournament name
        ' itself is kept as typed.
        Dim NewFolder As String = Path.Combine(Folder, "Spring_Open")
        Assert.Equal("exe", File.ReadAllText(Path.Combine(NewFolder, "GameOn.exe")))
        Assert.Equal("help", File.ReadAllText(Path.Combine(NewFolder, "GameOn.pdf")))
        Assert.Equal("icons", File.ReadAllText(Path.Combine(NewFolder, "MahApps.Metro.IconPacks.Material.dll")))
        Dim Tour As New OptionsClass
        Dim TourLib As New OptionsLibraryWPFClass With {.Filename = Path.Combine(NewFolder, "GameOn_Data.xml")}
        Assert.True(TourLib.Load(Tour), TourLib.ErrorMessage)
        Assert.Equal("Shuttlers", Tour.ClubName)
        Assert.True(Tour.Tourney.Active)
        Assert.Equal("Spring/Open", Tour.Tourney.Name)
        Assert.Equal({"Ann", "Bob"}, Tour.Players.Select(Function(P) P.PlayName))
        ' Players are cloned with a fresh ability of 50, no wins or losses and no tournament
        ' points, and no games come across.
        Assert.All(Tour.Players, Sub(P) Assert.Equal((50.0, 0, 0, 0.0), (P.Ability, P.GamesWon, P.GamesLost, P.Tourney)))
        Assert.Empty(Tour.Games)

        ' The current database leaves tournament mode, and its own results stay as played.
        Assert.False(Opt.Tourney.Active)
        Assert.Equal(1, Club.Player("Ann").GamesWon)
        For Each Logged As String In {"Cloned 2 players", "Created folder: " & NewFolder, "Created database: ", "Created exe: ", "Created help: ", "Created icons: ", "Complete - run the tournament from the new folder"}
            Assert.Contains(Logged, Opt.Tourney.Log)
        Next

        ' ResetTournament zeroes every player's tournament points and logs how many players it
        ' reset.
        Opt.Tourney.ResetTournament()
        Assert.All(Opt.Players, Sub(P) Assert.Equal(0.0, P.Tourney))
        Assert.Contains("Reset 2 players tournament scores", Opt.Tourney.Log)
    End Sub

    <Fact>
    Public Sub TournamentPointsFollowTheWinTheGapAndTheRounding()
        Dim Tourney As New TourneyClass With {.Active = True}
        Dim Player As New PlayerClass(1, "Ann", "Lee") With {.PlayName = "Ann"}
        ' UpdatePoints adds to Player.Tourney, so each call is measured as the change it makes.
        Dim PointsFor = Function(MyScore As Integer, TheirScore As Integer) As Double
                            Dim Before As Double = Player.Tourney
                            Tourney.UpdatePoints(Player, MyScore, TheirScore)
                            Return Player.Tourney - Before
                        End Function

        ' A draw earns nothing, and a loss earns 1.
        Assert.Equal(0.0, PointsFor(21, 21))
        Assert.Equal(1.0, PointsFor(15, 21))
        ' Defaults: 5 for a win, a bonus of up to 2 for a margin between 4 and 12.
        Assert.Equal(5.0, PointsFor(21, 17))
        Assert.Equal(6.0, PointsFor(21, 13))
        ' 21:11 has a margin of 10 and a bonus of 1.5, giving 6.5. With rounding this becomes 6,
        ' the half going to the even number; without rounding it stays 6.5 and the log shows it as
        ' is.
        Assert.Equal(6.0, PointsFor(21, 11))
        Assert.Equal(7.0, PointsFor(21, 1))
        Tourney.RoundPoints = False
        Assert.Equal(6.5, PointsFor(21, 11))
        Assert.Contains("Ann won 21:11 - gained 6.5 points (bonus=1.5)", Tourney.Log)

        Tourney.Active = False
        ' An inactive tournament awards nothing, whatever the score.
        Assert.Equal(0.0, PointsFor(21, 1))
    End Sub

End Class
