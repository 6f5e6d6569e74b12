Imports System.ComponentModel
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Input

Class MainWindow
    'this is the top level of the application.  This class will initialise objects for the rest of the classes

#Region "Fields"
    'Options store everything that affects the state of the program
    'Will also include ability to save and load player, details, game records etc
    Private Opt As New OptionsClass

    'This instance will provide the loading and saving functions for the Options
    Private OptLib As New OptionsLibraryWPFClass

    'has the Startup function completed?
    Private FinishedStartup As Boolean = False

    'Controls
    Private AboutControl As AboutUserControl
    Private WithEvents PlayersControl As PlayersUserControl
    Private RegisterControl As RegisterUserControl
    Private BenchControl As BenchUserControl
    Private GameControl As GameUserControl
    Private ReportsControl As ReportsUserControl
    Private FinanceControl As FinanceUserControl
    Private OptionsControl As OptionsUserControl

    'Classes
    Private WithEvents TheBench As TheBenchClass
    Private WithEvents Register As RegisterClass

#End Region

#Region "New"
    'START_UP PROCEDURE
    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
    End Sub

#End Region

#Region "Startup"
    'the procedure to start the application running
    Private Sub Startup()
        ' Make resource lookups use the same culture as number and date formatting, so both follow
        ' the user's regional settings.
        System.Globalization.CultureInfo.CurrentUICulture = Globalization.CultureInfo.CurrentCulture

        'Load the saved options
        OptLib.Load(Opt)

        'collect some Options
        Me.FontSize = Opt.FontSize
        ' A zero change still clamps the loaded font size into the 8 to 80 range; for example, a
        ' saved size of 100 becomes 80.
        ChangeFontSize(0)


        'Load the Controls
        AboutControl = New AboutUserControl(Opt, OptLib)
        AboutGrid.Children.Add(AboutControl)

        PlayersControl = New PlayersUserControl(Opt)
        ' The handler has no Handles clause, so it must be attached here.
        AddHandler PlayersControl.PlayerListChanged, AddressOf PlayersControl_PlayerListChanged
        PlayersGrid.Children.Add(PlayersControl)

        Register = New RegisterClass(Opt)
        RegisterControl = New RegisterUserControl(Register)
        RegisterGrid.Children.Add(RegisterControl)

        TheBench = New TheBenchClass(Opt)
        BenchControl = New BenchUserControl(Opt, TheBench)
        ' The handler has no Handles clause, so it must be attached here.
        AddHandler TheBench.GameFinished, AddressOf Bench_GameFinished
        BenchGrid.Children.Add(BenchControl)

        GameControl = New GameUserControl(Opt)
        GamesGrid.Children.Add(GameControl)

        ReportsControl = New ReportsUserControl(Opt)
        ReportsGrid.Children.Add(ReportsControl)

        FinanceControl = New FinanceUserControl(Opt)
        FinanceGrid.Children.Add(FinanceControl)

        OptionsControl = New OptionsUserControl(Opt)
        OptionsGrid.Children.Add(OptionsControl)
        ' This runs only after all the controls are built from Opt.
        Opt.Tourney.SetOptReference(Opt, OptLib)

        'Refresh the playerlists to the classes
        RefreshAllPlayerLists()

        'Then call any functions required for startup
        If Opt.ResetRequired Then
            'Gather the statistics of all games played
            ResetGameSessions()
            ResetPlayerAbilities()

            ' The flag is cleared so the replay runs only once; the cleared value is written at
            ' the next save.
            Opt.ResetRequired = False
        End If

        FinishedStartup = True
    End Sub

#End Region

#Region "Save Application State"
    'saves all options and session details to this computer after previous session
    Private Sub SaveOptions()
        'one or two options are stored in other parts of the program and not synced to the Options Class

        'fonts - set in a general way
        Opt.FontSize = Me.FontSize

        'columnwidths
        Opt.LedgerColumnWidths = FinanceControl.GetLedgerColumnWidths()

        ' Font size and ledger widths are copied into Opt first, because they are held outside the
        ' Options class until this point.
        OptLib.Save()

    End Sub

#End Region

#Region "Display Adjustment"
    'change the size of the layout
    Private Sub ChangeFontSize(ByVal Delta As Double)
        Dim TestSize As Double
        TestSize = Me.FontSize
        TestSize += Delta
        ' For example, 8 - 1 stays 8 and 80 + 1 stays 80.
        If TestSize < 8 Then TestSize = 8
        If TestSize > 80 Then TestSize = 80
        Me.FontSize = TestSize
    End Sub

#End Region

#Region "Utility Functions"
    ''' <summary>
    ''' Every control must exist before this is called, so it must follow the control set-up in
    ''' Startup.
    ''' </summary>
    Private Sub RefreshAllPlayerLists()
        Register.RefreshPlayerList()
        TheBench.RefreshPlayerList()
        GameControl.RefreshPlayerList()
    End Sub

#Region "Reset Player Abilities"
    'reset player ability scores by replaying all games in sequence
    '   added Version 2.0.0
    Private Sub ResetPlayerAbilities()
        'reset the player abilities from scratch
        For Each P As PlayerClass In Opt.Players
            ' Clear each player's stats and session first so the replay starts from nothing.
            P.ResetStats()
            P.CurrentSessionID = 0
        Next

        'now work through the list of games
        Dim PlayerAbility As New PlayerAbilityClass
        Dim TeamA As List(Of PlayerClass)
        Dim TeamB As List(Of PlayerClass)

        ' Clear the old ability records so replaying the games does not add them twice.
        Opt.PlayerAbility.Clear()

        ' Updates build on earlier results, so the outcome depends on the order of Opt.Games.
        For Each G As GameClass In Opt.Games
            'convert the IDs in the Game Class to PlayerClass references
            TeamA = GetTeamPlayers(G.TeamAPlayerID)
            TeamB = GetTeamPlayers(G.TeamBPlayerID)

            'update the player ability records
            PlayerAbility.UpdateTeamAbility(TeamA, TeamB, G.ScoreA, G.ScoreB, G.SessionID)

            'update the player abilities
            PlayerAbility.UpdateAbilityRecords(Opt, TeamA, TeamB, G.GameDate)
        Next

    End Sub
#End Region

#Region "Reset Game Sessions"
    '    Added in Version 2.2.2
    Private Sub ResetGameSessions()
        'for every game details set the SessionID
        'for every session set the PlayerClass.SessionCount also
        Dim LastSessionDate As Date
        Dim GameDay As Date
        Dim ThisSession As SessionClass
        Dim ID As Integer

        For Each Game As GameClass In Opt.Games
            'check that the session has been allocated
            GameDay = Game.GameDate.Date
            ' LastSessionDate starts as Date.MinValue, so the first game always looks up its
            ' session. The loop expects games on the same date to be next to each other.
            If GameDay <> LastSessionDate Then
                LastSessionDate = GameDay
                ThisSession = Opt.GetSessionForDate(GameDay)

                'there isn't a session, so assign one now
                If ThisSession Is Nothing Then
                    ID = Opt.GetNextSessionID
                    ThisSession = New SessionClass(ID, Opt.SessionDuration, Opt.SessionRounding)
                    ' A session created here goes at the front of the list.
                    Opt.Sessions.Insert(0, ThisSession)
                Else
                    'There is a session for this date check the SessionID
                    ID = ThisSession.SessionID
                    ' An ID of 0 means no ID has been given yet.
                    If ID = 0 Then
                        ID = Opt.GetNextSessionID
                        ThisSession.SessionID = ID
                    End If
                End If
            End If

            'add the session ID to the game
            Game.SessionID = ID
            ResetGameSession(Game)
        Next

    End Sub

    Private Sub ResetGameSession(Game As GameClass)
        'for every player in each team update the sessions played_
        For Each ID As Integer In Game.TeamAPlayerID
            ResetPlayerSession(ID, Game.SessionID)
        Next

        For Each ID As Integer In Game.TeamBPlayerID
            ResetPlayerSession(ID, Game.SessionID)
        Next

    End Sub

    Private Sub ResetPlayerSession(PlayerID As Integer, SessionID As Integer)
        'increment the session count if the SessionID isn't already current
        Dim P As PlayerClass
        P = Opt.GetPlayerByID(PlayerID)
        If P Is Nothing Then Exit Sub

        ' A player is counted only when the session changes from their last one. Games must come
        ' in session order, or the same session is counted twice.
        If P.CurrentSessionID <> SessionID Then
            P.CurrentSessionID = SessionID
            P.SessionCount += 1
        End If
    End Sub
#End Region

    'given a list of player IDs in a game team return a Playerclass List of players
    'will not return any without an ID number
    '   amended Version 1.2.0  make this a function that doesn't change the data structure
    Private Function GetTeamPlayers(ByVal PlayerID As List(Of Integer)) As List(Of PlayerClass)

        Dim Result As New List(Of PlayerClass)
        Dim ID As Integer
        Dim P As PlayerClass

        ' IDs with no matching player are skipped, so the list can be shorter than the team. An
        ' empty ID list gives an empty list.
        For i As Integer = 0 To PlayerID.Count - 1
            ID = PlayerID(i)
            P = Opt.GetPlayerByID(ID)
            If Not P Is Nothing Then Result.Add(P)
        Next

        Return Result

    End Function


#End Region

#Region "Event Handlers"

    Private Sub MainWindow_Activated(sender As Object, e As EventArgs) Handles Me.Activated

    End Sub

    Private Sub MainWindow_Initialized(sender As Object, e As EventArgs) Handles Me.Initialized
        'check if the process is already running - no need to wait as nothing is loaded yet
        Dim SingleProcess As New SingleInstanceClass()
        SingleProcess.CheckProcess()

    End Sub

    Private Sub MainWindow_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        'give option to cancel the shutdown process
        If GameControl.IsStillSending Then
            ' Cancel keeps the window open and skips saving. OK goes on to save while emails are
            ' still queued.
            If MsgBoxResult.Cancel = MsgBox("Still sending emails (" & CStr(GameControl.QueueCount) & " remaining).  Exit anyway?", vbOKCancel) Then
                'stop the process and don't do the rest
                e.Cancel = True
                Exit Sub
            End If
        End If

        'finish other save options
        SaveOptions()
    End Sub

    Private Sub MainWindow_ContentRendered(sender As Object, e As EventArgs) Handles Me.ContentRendered
        ' Startup waits until the window has first drawn.
        Startup()
        'once the window is open, start the application
    End Sub

    Private Sub MainWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

    End Sub

    ''' <summary>
    ''' The preview event sees Ctrl+Up and Ctrl+Down before any child control. The key is not marked
    ''' handled, so it still reaches the child.
    ''' </summary>
    Private Sub MainWindow_PreviewKeyDown(sender As Object, e As KeyEventArgs) Handles Me.PreviewKeyDown
        'get the keypresses of the menu
        If Keyboard.IsKeyDown(Key.RightCtrl) Or Keyboard.IsKeyDown(Key.LeftCtrl) Then
            'responds to ctrl keys pressed
            If e.Key = Key.Up Then
                ChangeFontSize(1)
            End If
            If e.Key = Key.Down Then
                ChangeFontSize(-1)
            End If
        End If
    End Sub
    Private Sub CountdownClock_ValueChanged(Source As Object, Value As Integer) Handles CountdownClock.ValueChanged
        'update the title with the club name and time
        If Opt.ClubName = "" Then
            ' The "f" format gives the full date and short time in the current culture.
            Me.Title = "GameOn  " & Date.Now.ToString("f")
        Else
            Me.Title = "GameOn  '" & Opt.ClubName & "'  " & Date.Now.ToString("f")
        End If
    End Sub


    Private Sub PlayersControl_PlayerListChanged(ByRef sender As Object)
        RefreshAllPlayerLists()

    End Sub

    Private Sub Bench_GameFinished(sender As Object)
        'GameFinished by bench

        'save the game into the records  - already done

        'and save to computer as well
        SaveOptions()

        'send the email of the result to the players - done by GameControl when game list changes (with Select index)

        'and check the game has been added to games played today
        GameControl.CheckAddToday()

        'check if teams are too old or reset needed - done at start of next game


    End Sub
#Region "Register"
    Private Sub Register_RegisterArrive(ByRef sender As Object, ByRef Player As PlayerClass) Handles Register.RegisterArrive
        ' Arriving players join the bench, and players who leave are removed from it.
        TheBench.JoinBench(Player)
    End Sub

    Private Sub Register_RegisterLeave(ByRef sender As Object, ByRef Player As PlayerClass) Handles Register.RegisterLeave
        TheBench.LeaveBench(Player)
    End Sub
#End Region
#End Region

End Class
