''' <summary>
''' Joins the model classes as MainWindow.Startup does: one OptionsClass shared by the register and
''' the bench, arrivals and leavers handed on to the bench, finished games counted.
''' </summary>
Friend Class Club
    Public ReadOnly Opt As New OptionsClass
    Public WithEvents Register As RegisterClass
    Public WithEvents TheBench As TheBenchClass
    Public GamesFinished As Integer

    Public Sub New(ParamArray PlayNames() As String)
        For Each PlayName As String In PlayNames
            ' As PlayerUserControl.AddNewPlayer and then the player's details.
            Dim NewPlayer As New PlayerClass(0, PlayName, "Player")
            NewPlayer.PlayerID = Opt.GetNextPlayerID
            NewPlayer.PlayName = PlayName
            Opt.Players.Add(NewPlayer)
        Next
        Register = New RegisterClass(Opt)
        TheBench = New TheBenchClass(Opt)
    End Sub

    Public Function Player(PlayName As String) As PlayerClass
        Return Opt.GetPlayerByPlayname(PlayName)
    End Function

    Public Sub Arrive(ParamArray PlayNames() As String)
        For Each PlayName As String In PlayNames
            Register.PlayerArrive(Player(PlayName))
        Next
    End Sub

    ''' <summary>
    ''' A singles game on a court of its own, chosen, started, scored 21:10, finished and closed.
    ''' </summary>
    Public Sub PlaySingles(PlayNameA As String, PlayNameB As String)
        Dim Court As CourtClass = TheBench.CreateCourt()
        Court.Player1 = Player(PlayNameA)
        Court.Player2 = Player(PlayNameB)
        Court.GameStart()
        Court.ScoreA = 21
        Court.ScoreB = 10
        Court.GameFinish()
        Court.CloseCourt()
    End Sub

    Private Sub Register_RegisterArrive(ByRef sender As Object, ByRef Player As PlayerClass) Handles Register.RegisterArrive
        TheBench.JoinBench(Player)
    End Sub

    Private Sub Register_RegisterLeave(ByRef sender As Object, ByRef Player As PlayerClass) Handles Register.RegisterLeave
        TheBench.LeaveBench(Player)
    End Sub

    Private Sub TheBench_GameFinished(sender As TheBenchClass) Handles TheBench.GameFinished
        GamesFinished += 1
    End Sub
End Class

Friend Module TestFolder
    ''' <summary>
    ''' A new empty folder of the calling test's own under the temporary folder.
    ''' </summary>
    Public Function NewTestFolder() As String
        Dim Folder As String = IO.Path.Combine(IO.Path.GetTempPath(), "GameOnTests", Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(Folder)
        Return Folder
    End Function
End Module
