' Keeps the bench of registered players waiting for courts. It rebuilds a sorted list and counts
' from Opt.Players and announces them through PropertyChanged for binding. Courts are wired to it
' in LinkToCourt, and through their events it hands out eligible players and picks and moves
' players between bench and court. A lower QueuePriority puts a player nearer the front of the
' queue, and the QueuePriority field marks its back. After any move the list, front-of-queue flags
' and counts are rebuilt, and players from a finished game are sent one place behind the back.
Imports Microsoft.VisualBasic.DateAndTime
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Text

Public Class TheBenchClass
    Implements INotifyPropertyChanged
    Public Event PropertyChanged(ByVal obj As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Back-of-queue marker: ResetLowestPriority raises it to the largest priority on the bench,
    ''' and JoinBenchFromCourt steps it one past that.
    ''' </summary>
    Private QueuePriority As Integer = 1
    Dim Opt As OptionsClass
    Dim PlayerAbility As New PlayerAbilityClass
    Dim PickMe As PickMeClass

    Private Sub NotifyPropertyChanged(info As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
    End Sub

    Private Const Comma As Char = ","c
    Private Const Not_Found As Integer = -1
    Private Const In_Singles As Integer = 2
    Private Const In_Doubles As Integer = 4

    Public Event GameFinished(ByVal sender As TheBenchClass)
    Public Event CourtCreated(ByVal sender As TheBenchClass, ByRef Court As CourtClass)
    Public Event CourtClosed(ByVal sender As TheBenchClass, ByRef Court As CourtClass)

    Private CommentaryBuilder As New StringBuilder
    Private CountOnBenchValue As Integer = 0
    Private CountAvailableValue As Integer = 0
    Private CountPlayingValue As Integer = 0
    Private CountRegisteredValue As Integer = 0
    Private PlayersRegisteredValue As New ObservableCollection(Of PlayerClass)


    ''' <summary>
    ''' Drops a single trailing CRLF so the last line doesn't leave a blank line in a display.
    ''' </summary>
    ReadOnly Property Commentary() As String
        Get
            Dim Temp = CommentaryBuilder.ToString
            If Temp.EndsWith(vbCrLf) Then
                Return CommentaryBuilder.ToString(0, Temp.Length - vbCrLf.Length)
            Else
                Return Temp
            End If
        End Get
    End Property

    Public ReadOnly Property CountOnBench() As Integer
        Get
            Return CountOnBenchValue
        End Get
    End Property

    Public ReadOnly Property CountAvailable() As Integer
        Get
            Return CountAvailableValue
        End Get
    End Property

    Public ReadOnly Property CountPlaying() As Integer
        Get
            Return CountPlayingValue
        End Get
    End Property

    Public ReadOnly Property CountRegistered() As Integer
        Get
            Return CountRegisteredValue
        End Get
    End Property

    Public ReadOnly Property PlayersRegistered() As ObservableCollection(Of PlayerClass)
        Get
            Return PlayersRegisteredValue
        End Get
    End Property

    ''' <summary>
    ''' Order matters: the list must be built before the back marker and priority flags are taken
    ''' from it.
    ''' </summary>
    Public Sub New(ByRef TheseOptions As OptionsClass)
        Opt = TheseOptions
        PickMe = New PickMeClass(TheseOptions)
        RefreshPlayerList()
        ResetLowestPriority()
        UpdatePriorityFlags()
    End Sub

    ''' <summary>
    ''' Clears and refills the same ObservableCollection rather than replacing it, so anything bound
    ''' to PlayersRegistered keeps the instance it holds; the order comes from PlayerClass's own
    ''' comparison.
    ''' </summary>
    Public Sub RefreshPlayerList()
        Dim WorkingList As New List(Of PlayerClass)
        CountAvailableValue = 0
        For Each ThisPlayer In Opt.Players
            If ThisPlayer.Registered Then
                WorkingList.Add(ThisPlayer)
            End If
        Next
        WorkingList.Sort()
        PlayersRegisteredValue.Clear()
        For Each Player In WorkingList
            PlayersRegisteredValue.Add(Player)
        Next
        RefreshCounts()
        NotifyPropertyChanged("PlayersRegistered")
    End Sub

    ''' <summary>
    ''' Counts come straight from Opt.Players, so they hold even if the list is stale. On bench
    ''' means available and not playing, while Playing counts every registered player on a court
    ''' whether or not available.
    ''' </summary>
    Public Sub RefreshCounts()
        CountRegisteredValue = 0
        CountAvailableValue = 0
        CountOnBenchValue = 0
        CountPlayingValue = 0
        For Each ThisPlayer In Opt.Players
            If ThisPlayer.Registered Then
                CountRegisteredValue += 1
                If ThisPlayer.Available Then
                    CountAvailableValue += 1
                    If Not ThisPlayer.Playing Then
                        CountOnBenchValue += 1
                    End If
                End If
                If ThisPlayer.Playing Then
                    CountPlayingValue += 1
                End If
            End If
        Next
        NotifyPropertyChanged("CountRegistered")
        NotifyPropertyChanged("CountAvailable")
        NotifyPropertyChanged("CountOnBench")
        NotifyPropertyChanged("CountPlaying")
    End Sub

    ''' <summary>
    ''' Eligible means available, not playing, not tagged when picking by tagging, and of an
    ''' accepted grade.
    ''' </summary>
    Public Function GetEligiblePlayers() As List(Of PlayerClass)
        GetEligiblePlayers = New List(Of PlayerClass)
        Dim IsEligible As Boolean
        For Each item In PlayersRegisteredValue
            IsEligible = True
            If item.Available AndAlso Not item.Playing Then
                If Opt.PickByTagging AndAlso item.Tagged Then
                    IsEligible = False
                End If
                If IsEligible Then IsEligible = IsGradeOkay(item)
                If IsEligible Then
                    GetEligiblePlayers.Add(item)
                End If
            End If
        Next
        GetEligiblePlayers.Sort()
    End Function

    ''' <summary>
    ''' Only a player with priority 0 is treated as a new arrival and placed by GetArrivalPriority;
    ''' anyone else rejoins with their old place. The flags are updated after the list refresh so
    ''' the newcomer can take the front flag.
    ''' </summary>
    Public Sub JoinBench(ByRef Player As PlayerClass)
        If Player.QueuePriority = 0 Then        'Zero priority means player should be in last place on the bench.
            Player.QueuePriority = GetArrivalPriority()
            Player.Available = True
            Player.Playing = False
            Player.Tagged = False
        End If
        RefreshPlayerList()
        UpdatePriorityFlags()
        RefreshCounts()
    End Sub

    ''' <summary>
    ''' The player passed in is not changed here; the caller sets its flags, and this only rebuilds
    ''' the list and counts from Opt.Players.
    ''' </summary>
    Public Sub LeaveBench(ByRef ThisPlayer As PlayerClass)
        RefreshPlayerList()
        RefreshCounts()
    End Sub

    ''' <summary>
    ''' Tags everyone placed on any court, even before their game starts, so GetEligiblePlayers
    ''' won't offer them to another court; without tagging the flags are left alone.
    ''' </summary>
    Public Sub TagPlayersOnCourts()
        If Opt.PickByTagging Then
            For Each thisPlayer In PlayersRegisteredValue
                thisPlayer.Tagged = False
            Next
            For Each court In Opt.Courts
                For Each Player In court.Players
                    If Not Player Is Nothing Then
                        Player.Tagged = True
                    End If
                Next
            Next
        End If
    End Sub

    Public Sub OpenPreviousCourts()
        For Each ThisCourt In Opt.Courts
            ThisCourt.ResetCourt()
            LinkToCourt(ThisCourt)
            RaiseEvent CourtCreated(Me, ThisCourt)
        Next
    End Sub

    Public Function CreateCourt() As CourtClass
        ' The court number is the count before adding, so with two courts open the new one is 3.
        Dim NewCourt As New CourtClass(Opt.Courts.Count + 1)
        LinkToCourt(NewCourt)
        Opt.Courts.Add(NewCourt)
        RaiseEvent CourtCreated(Me, NewCourt)
        Return NewCourt
    End Function

    Private Sub LinkToCourt(ByRef Court As CourtClass)
        AddHandler Court.NeedToClose, AddressOf Court_Closed
        AddHandler Court.TryStartGame, AddressOf Court_TryStartGame
        AddHandler Court.AbandonGame, AddressOf Court_AbandonGame
        AddHandler Court.FinishGame, AddressOf Court_FinishGame
        AddHandler Court.PlayersChanged, AddressOf Court_PlayersChanged
        AddHandler Court.NeedEligiblePlayers, AddressOf Court_NeedEligiblePlayers
        AddHandler Court.NeedDoubles, AddressOf Court_NeedDoubles
        AddHandler Court.NeedSingles, AddressOf Court_NeedSingles
    End Sub

    ''' <summary>
    ''' The event is raised before removal, so handlers still find the court in Opt.Courts.
    ''' </summary>
    Private Sub Court_Closed(ByVal Court As CourtClass)
        RaiseEvent CourtClosed(Me, Court)
        Opt.Courts.Remove(Court)
        ' Players left on the closed court are free for picking again.
        TagPlayersOnCourts()
        Court = Nothing
    End Sub

    Private Sub Court_NeedEligiblePlayers(ByVal Court As CourtClass, ByRef Players As List(Of PlayerClass))
        'Update the EligiblePlayers for the court.
        Players = GetEligiblePlayers()
        ' The court's own players stay on offer, so the boxes that show them keep their selection.
        For Each Player In Court.Players
            If Player IsNot Nothing AndAlso Not Players.Contains(Player) Then Players.Add(Player)
        Next
        Players.Sort()
    End Sub

    ''' <summary>
    ''' The commentary is always stored in Opt, but Comment is only set when ShowPicking is on;
    ''' otherwise it keeps whatever the court passed in.
    ''' </summary>
    Private Sub Court_NeedDoubles(ByVal Court As CourtClass, ByRef Players As List(Of PlayerClass), ByRef Comment As String)
        'Update the doubles choice
        Dim Temp = GetEligiblePlayers()
        Players = PickMe.PickDoubles(Temp)
        Opt.PickCommentary = PickMe.Commentary
        If Opt.ShowPicking Then
            Comment = PickMe.Commentary
        End If
    End Sub

    Private Sub Court_NeedSingles(ByVal Court As CourtClass, ByRef Players As List(Of PlayerClass), ByRef Comment As String)
        'Update the singles choice
        Dim Temp = GetEligiblePlayers()
        Players = PickMe.PickSingles(Temp)
        Opt.PickCommentary = PickMe.Commentary
        If Opt.ShowPicking Then
            Comment = PickMe.Commentary
        End If
    End Sub

    ''' <summary>
    ''' Abandoning leaves QueuePriority unchanged, so players return to their old place instead of
    ''' going to the back, and the front-of-queue flags are set again.
    ''' </summary>
    Private Sub Court_AbandonGame(ByVal Court As CourtClass)
        For Each ThisPlayer In Court.Players
            If ThisPlayer IsNot Nothing Then
                ThisPlayer.Playing = False
            End If
        Next
        UpdatePriorityFlags()
        RefreshPlayerList()
        RefreshCounts()
    End Sub

    ''' <summary>
    ''' Results go to the tourney, the ability ratings and the game list while the court still holds
    ''' teams and scores. The players are then sent to the back of the bench, and GameFinished comes
    ''' last so listeners see the updated counts.
    ''' </summary>
    Private Sub Court_FinishGame(ByVal Court As CourtClass)
        Dim SID As Integer = Opt.SessionID
        Opt.Tourney.UpdateTeams(Court.TeamA, Court.TeamB, Court.ScoreA, Court.ScoreB, SID)
        PlayerAbility.UpdateTeamAbility(Court.TeamA, Court.TeamB, Court.ScoreA, Court.ScoreB, SID)
        PlayerAbility.UpdateAbilityRecords(Opt, Court.TeamA, Court.TeamB, Now())
        AddToGameList(Court.Name, Court.TeamA, Court.TeamB, Court.ScoreA, Court.ScoreB)
        JoinBenchFromCourt(Court.Players)
        RaiseEvent GameFinished(Me)
    End Sub

    Private Sub Court_PlayersChanged(ByVal Court As CourtClass)
        TagPlayersOnCourts()
    End Sub

    ''' <summary>
    ''' MissingPlayerID comes back as the index in Court.Players of the first player who is
    ''' unavailable or already playing, or -1. Only at -1 are the players moved to the court: if
    ''' index 2 is unavailable, 2 is returned and no one moves.
    ''' </summary>
    Private Sub Court_TryStartGame(ByVal Court As CourtClass, ByRef MissingPlayerID As Integer)
        'First, check that all players are available (and not playing).
        MissingPlayerID = CheckForMissingPlayers(Court.Players)

        If MissingPlayerID = Not_Found Then
            LeaveBenchToCourt(Court.Players)
        End If
    End Sub
    ''' <summary>
    ''' Flags every bench player whose priority equals the front value, so ties all get it:
    ''' priorities 3, 3 and 5 flag two players. Playing players are skipped and keep whatever flag
    ''' they had.
    ''' </summary>
    Private Sub UpdatePriorityFlags()
        Dim HighestPriority As Integer
        HighestPriority = GetHighestPriorityOnBench()
        'Now set the Priority flags for the highest player(s) (usually only one, unless there are ties).
        For Each Player In PlayersRegisteredValue
            If Not Player.Playing Then
                If Player.QueuePriority = HighestPriority Then
                    Player.Priority = True
                Else
                    Player.Priority = False
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Empty slots are skipped, so a court that is not full can still start.
    ''' </summary>
    Private Function CheckForMissingPlayers(ByRef ThesePlayers() As PlayerClass) As Integer
        'Run through the players on the court and check that each one is available and not already playing.
        Dim NumberOfPlayers = ThesePlayers.Count - 1
        For Index As Integer = 0 To NumberOfPlayers
            Dim Player = ThesePlayers(Index)
            If Player IsNot Nothing Then
                If Not Player.Available Then
                    Return Index
                End If
                If Player.Playing Then
                    Return Index
                End If
            End If
        Next
        Return Not_Found
    End Function


    ''' <summary>
    ''' Example with the front of the bench at 3 and QueuePriority at 7: Highest gives 3, FirstGame
    ''' 4, LastGame 7, and any other setting 8.
    ''' </summary>
    Private Function GetArrivalPriority() As Integer
        Select Case Opt.ArrivalPriority
            Case OptionsClass.ArrivalPriorityEnum.Highest
                Return GetHighestPriorityOnBench()
            Case OptionsClass.ArrivalPriorityEnum.FirstGame
                Return 1 + GetHighestPriorityOnBench()
            Case OptionsClass.ArrivalPriorityEnum.LastGame
                Return QueuePriority
            Case Else
                Return QueuePriority + 1
        End Select
    End Function

    ''' <summary>
    ''' Smallest priority among players not playing, never above the back marker: with the marker at
    ''' 7 and bench values 3 and 5 it returns 3, and with an empty bench it returns 7.
    ''' </summary>
    Private Function GetHighestPriorityOnBench() As Integer
        GetHighestPriorityOnBench = QueuePriority
        If PlayersRegisteredValue.Count > 0 Then
            For Each Player In PlayersRegisteredValue
                If Not Player.Playing Then
                    If Player.QueuePriority < GetHighestPriorityOnBench Then
                        GetHighestPriorityOnBench = Player.QueuePriority
                    End If
                End If
            Next
        End If
    End Function

    ''' <summary>
    ''' Largest priority among players not playing, never below the current marker, so the marker
    ''' never moves back.
    ''' </summary>
    Private Sub ResetLowestPriority()
        Dim Temp = QueuePriority
        If PlayersRegisteredValue.Count > 0 Then
            For Each Player In PlayersRegisteredValue
                If Not Player.Playing Then
                    If Player.QueuePriority > Temp Then
                        Temp = Player.QueuePriority
                    End If
                End If
            Next
        End If
        QueuePriority = Temp
    End Sub

    ''' <summary>
    ''' GradesToPick is split on commas without trimming, so each piece must match Grade exactly,
    ''' spaces included; an empty list accepts every grade.
    ''' </summary>
    Private Function IsGradeOkay(ByRef Player As PlayerClass) As Boolean
        'Function to return whether this player is the same grade as the court is looking for.
        If Opt.PickByGrade Then
            If Opt.GradesToPick = "" Then Return True
            Dim GradesToPickArray = Split(Opt.GradesToPick, ",")
            If GradesToPickArray.Contains(Player.Grade) Then
                Return True
            Else
                Return False
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' Example: marker 7 and a bench whose largest priority is 9 gives marker 9, then 10 for every
    ''' returning player, behind everyone waiting.
    ''' </summary>
    Private Sub JoinBenchFromCourt(ByRef ThesePlayers As PlayerClass())
        ResetLowestPriority()
        QueuePriority += 1
        For Each Player In ThesePlayers
            If Player IsNot Nothing Then
                Player.QueuePriority = QueuePriority
                Player.Playing = False
                Player.Tagged = False
            End If
        Next
        UpdatePriorityFlags()
        RefreshPlayerList()
        RefreshCounts()
    End Sub

    ''' <summary>
    ''' Flags are recomputed after Playing is set so the front flag passes to whoever now leads the
    ''' bench.
    ''' </summary>
    Private Sub LeaveBenchToCourt(ByRef ThesePlayers As PlayerClass())
        For Each Player In ThesePlayers
            If Player IsNot Nothing Then
                Player.Playing = True
            End If
        Next
        UpdatePriorityFlags()
        RefreshPlayerList()
        RefreshCounts()
    End Sub

    Private Sub AddToGameList(ByVal CourtName As String, ByRef TeamA As List(Of PlayerClass),
                              ByRef TeamB As List(Of PlayerClass), ByVal ScoreA As Integer, ByVal ScoreB As Integer)
        Dim NewGame As New GameClass(CourtName, TeamA, TeamB, ScoreA, ScoreB)
        Opt.Games.Add(NewGame)
    End Sub

End Class
