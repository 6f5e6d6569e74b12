' Holds one court's state: up to four players in two teams, two scores and the game flags, and
' announces every change through PropertyChanged so a bound view stays current. Picking players,
' starting, finishing, abandoning and closing are handed to a host through events with ByRef
' arguments: the court raises the event, the handler fills in the arguments, and the court applies
' the result. Player setters recompute CanStartGame and score setters recompute CanFinishGame, so
' the flags follow the data. A game goes from picked players to GameStart, then to GameFinish
' (which resets the court) or GameAbandon (which keeps players and scores).
Imports System.Collections.ObjectModel
Imports System.ComponentModel

Public Class CourtClass
    Implements IEquatable(Of CourtClass)
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Public so that any caller can raise a change notification; every setter and state change
    ''' here goes through it.
    ''' </summary>
    Public Sub NotifyPropertyChanged(info As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
    End Sub

    Private Const Comma As Char = ","c
    Private Const Not_Found As Integer = -1
    ''' <summary>
    ''' These are the exact list sizes PickSingles and PickDoubles accept from their handlers; any
    ''' other count leaves the slots unchanged.
    ''' </summary>
    Private Const In_Singles As Integer = 2
    Private Const In_Doubles As Integer = 4

    Public Event NeedToClose(ByVal Court As CourtClass)
    ''' <summary>
    ''' The court creates an empty list, and the handler adds the players who are eligible for this
    ''' court.
    ''' </summary>
    Public Event NeedEligiblePlayers(ByVal Court As CourtClass, ByRef Players As List(Of PlayerClass))
    ''' <summary>
    ''' The handler adds players to the list and may set Comment; the court applies the players only
    ''' if the list holds exactly four.
    ''' </summary>
    Public Event NeedDoubles(ByVal Court As CourtClass, ByRef Players As List(Of PlayerClass), ByRef Comment As String)
    Public Event NeedSingles(ByVal Court As CourtClass, ByRef Players As List(Of PlayerClass), ByRef Comment As String)
    Public Event AbandonGame(ByVal Court As CourtClass)
    Public Event FinishGame(ByVal Court As CourtClass)
    Public Event PlayersChanged(ByVal Court As CourtClass)
    ''' <summary>
    ''' The handler sets MissingPlayerID to a negative value to allow the start; otherwise it must
    ''' be a slot index (0-3) of a player who is unavailable.
    ''' </summary>
    Public Event TryStartGame(ByVal Court As CourtClass, ByRef MissingPlayerID As Integer)

    Public Property Name As String
        Get
            Return NameValue
        End Get
        Set(value As String)
            NameValue = value
            NotifyPropertyChanged("Name")
        End Set
    End Property
    Private NameValue As String

    ''' <summary>
    ''' This value is stored, not computed on read; it is recomputed only by CheckCanStartGame and
    ''' cleared by GameStart and ResetCourt.
    ''' </summary>
    Public ReadOnly Property CanStartGame As Boolean
        Get
            Return CanStartGameValue
        End Get
    End Property
    Private CanStartGameValue As Boolean = False

    Public ReadOnly Property CanFinishGame As Boolean
        Get
            Return CanFinishGameValue
        End Get
    End Property
    Private CanFinishGameValue As Boolean = False

    Public Property Comment As String
        Get
            Return CommentValue
        End Get
        Set(value As String)
            CommentValue = value
            NotifyPropertyChanged("Comment")
        End Set
    End Property
    Private CommentValue As String = ""

    Public ReadOnly Property GameInProgress As Boolean
        Get
            Return GameInProgressValue
        End Get
    End Property
    Private GameInProgressValue As Boolean = False

    ''' <summary>
    ''' This has no field of its own, so its change is announced next to every change of
    ''' GameInProgress.
    ''' </summary>
    Public ReadOnly Property CanPickPlayers As Boolean
        Get
            Return Not GameInProgressValue
        End Get
    End Property

    ''' <summary>
    ''' Returns the backing array itself, so writes through it bypass the Player setters and their
    ''' checks.
    ''' </summary>
    Public ReadOnly Property Players As PlayerClass()
        Get
            Return PlayersArray
        End Get
    End Property
    ''' <summary>
    ''' Slots 0-1 form team A and slots 2-3 form team B; singles uses only slots 1 and 2.
    ''' </summary>
    Private PlayersArray(3) As PlayerClass

    ''' <summary>
    ''' A new list is built on each read and empty slots are skipped, so it holds 0 to 2 players.
    ''' </summary>
    Public ReadOnly Property TeamA As List(Of PlayerClass)
        Get
            Dim Team As New List(Of PlayerClass)
            If PlayersArray(0) IsNot Nothing Then
                Team.Add(PlayersArray(0))
            End If
            If PlayersArray(1) IsNot Nothing Then
                Team.Add(PlayersArray(1))
            End If
            Return Team
        End Get
    End Property

    Public ReadOnly Property TeamB As List(Of PlayerClass)
        Get
            Dim Team As New List(Of PlayerClass)
            If PlayersArray(2) IsNot Nothing Then
                Team.Add(PlayersArray(2))
            End If
            If PlayersArray(3) IsNot Nothing Then
                Team.Add(PlayersArray(3))
            End If
            Return Team
        End Get
    End Property

    Public ReadOnly Property OtherPlayers As ObservableCollection(Of PlayerClass)
        Get
            Return OtherPlayersValue
        End Get
    End Property
    ''' <summary>
    ''' Stays Nothing until GetOtherPlayers first runs.
    ''' </summary>
    Private OtherPlayersValue As ObservableCollection(Of PlayerClass)

    ''' <summary>
    ''' Each Player setter recomputes CanStartGame before notifying, so bindings read the updated
    ''' flag. The duplicate check inside it may also rewrite Comment.
    ''' </summary>
    Public Property Player0 As PlayerClass
        Get
            Return PlayersArray(0)
        End Get
        Set(value As PlayerClass)
            PlayersArray(0) = value
            CheckCanStartGame()
            NotifyPropertyChanged("Player0")
            NotifyPropertyChanged("TeamA")
            NotifyPropertyChanged("Players")
            RaiseEvent PlayersChanged(Me)
        End Set
    End Property
    Public Property Player1 As PlayerClass
        Get
            Return PlayersArray(1)
        End Get
        Set(value As PlayerClass)
            PlayersArray(1) = value
            CheckCanStartGame()
            NotifyPropertyChanged("Player1")
            NotifyPropertyChanged("TeamA")
            NotifyPropertyChanged("Players")
            RaiseEvent PlayersChanged(Me)
        End Set
    End Property
    Public Property Player2 As PlayerClass
        Get
            Return PlayersArray(2)
        End Get
        Set(value As PlayerClass)
            PlayersArray(2) = value
            CheckCanStartGame()
            NotifyPropertyChanged("Player2")
            NotifyPropertyChanged("TeamB")
            NotifyPropertyChanged("Players")
            RaiseEvent PlayersChanged(Me)
        End Set
    End Property
    Public Property Player3 As PlayerClass
        Get
            Return PlayersArray(3)
        End Get
        Set(value As PlayerClass)
            PlayersArray(3) = value
            CheckCanStartGame()
            NotifyPropertyChanged("Player3")
            NotifyPropertyChanged("TeamB")
            NotifyPropertyChanged("Players")
            RaiseEvent PlayersChanged(Me)
        End Set
    End Property

    ''' <summary>
    ''' Changing either score re-evaluates whether the game can be finished.
    ''' </summary>
    Public Property ScoreA As Integer
        Get
            Return ScoreAValue
        End Get
        Set(value As Integer)
            ScoreAValue = value
            CheckCanFinishGame()
            NotifyPropertyChanged("ScoreA")
        End Set
    End Property
    Private ScoreAValue As Integer
    Public Property ScoreB As Integer
        Get
            Return ScoreBValue
        End Get
        Set(value As Integer)
            ScoreBValue = value
            CheckCanFinishGame()
            NotifyPropertyChanged("ScoreB")
        End Set
    End Property
    Private ScoreBValue As Integer

    Public Sub New()
        MyBase.New()
    End Sub
    Public Sub New(ByVal CourtNumber As Integer)
        MyBase.New()
        ' For example, 3 gives "Court 3". Equality depends on this name.
        Name = "Court " & CourtNumber
    End Sub

#Region "Compare"
    Public Overrides Function ToString() As String
        Return Name
    End Function

    ''' <summary>
    ''' Courts compare by Name only, so two courts with the same name are equal.
    ''' </summary>
    Public Overloads Function Equals(other As CourtClass) As Boolean Implements IEquatable(Of CourtClass).Equals
        If other Is Nothing Then Return False
        If other Is Me Then Return True
        Return (Name.Equals(other.Name))
    End Function
    Public Shared Operator =(Court1 As CourtClass, Court2 As CourtClass) As Boolean
        ' A court held in a variable that is Nothing equals only Nothing.
        If Court1 Is Nothing Then Return Court2 Is Nothing
        Return Court1.Equals(Court2)
    End Operator
    Public Shared Operator <>(Court1 As CourtClass, Court2 As CourtClass) As Boolean
        Return Not (Court1 = Court2)
    End Operator
#End Region

    Public Sub GameAbandon()
        ' The event is raised before the state is cleared, so handlers still see GameInProgress as
        ' True. Players and scores are kept, and CheckCanStartGame then runs with the game
        ' stopped, so the same line-up can start again.
        RaiseEvent AbandonGame(Me)
        GameInProgressValue = False
        NotifyPropertyChanged("GameInProgress")
        NotifyPropertyChanged("CanPickPlayers")
        CheckCanStartGame()
        CanFinishGameValue = False
        NotifyPropertyChanged("CanFinishGame")
    End Sub

    Public Sub GameFinish()
        ' Handlers of FinishGame see the players and scores before ResetCourt clears them.
        If CanFinishGame Then
            RaiseEvent FinishGame(Me)
            ResetCourt()
        End If
    End Sub

    ''' <summary>
    ''' Returns the handler's MissingPlayerID, where a negative value means the game started. If the
    ''' court cannot start, the event is not raised and 0 is returned. For example, a handler that
    ''' sets 2 leaves the game stopped, sets Comment to "Missing " plus slot 2's AsString, and
    ''' returns 2.
    ''' </summary>
    Public Function GameStart() As Integer
        Dim MissingPlayerID As Integer = 0
        If CanStartGame Then
            RaiseEvent TryStartGame(Me, MissingPlayerID)
            If MissingPlayerID < 0 Then
                GameInProgressValue = True
                NotifyPropertyChanged("GameInProgress")
                NotifyPropertyChanged("CanPickPlayers")
                CanStartGameValue = False
                NotifyPropertyChanged("CanStartGame")
                ' Runs after GameInProgress becomes True, so scores above zero left over from an
                ' abandoned game allow finishing at once.
                CheckCanFinishGame()
                Comment = ""
            Else
                Comment = "Missing " & PlayersArray(MissingPlayerID).AsString
            End If
        End If
        Return MissingPlayerID
    End Function

    Public Sub GetOtherPlayers()
        ' A fresh list and collection are built on each call; the previous collection is replaced,
        ' not modified.
        Dim NewEligiblePlayersList As New List(Of PlayerClass)
        RaiseEvent NeedEligiblePlayers(Me, NewEligiblePlayersList)
        OtherPlayersValue = CopyListToObservableCollection(NewEligiblePlayersList)
        NotifyPropertyChanged("OtherPlayers")
    End Sub

    Public Function PickDoubles() As Boolean
        Dim NewPlayersList As New List(Of PlayerClass)
        Dim NewComment As String = ""
        ' The eligible pool is refreshed first so that OtherPlayers matches what the handler
        ' chooses from.
        GetOtherPlayers()
        RaiseEvent NeedDoubles(Me, NewPlayersList, NewComment)
        If NewPlayersList.Count = In_Doubles Then
            ' Each assignment runs its setter and raises PlayersChanged, so a successful pick
            ' raises four events. Comment is set afterwards, which overrides any duplicate message
            ' from the checks.
            Player0 = NewPlayersList(0)
            Player1 = NewPlayersList(1)
            Player2 = NewPlayersList(2)
            Player3 = NewPlayersList(3)
            Comment = NewComment
            Return True
        Else
            Comment = NewComment
            Return False
        End If
    End Function
    Public Function PickSingles() As Boolean
        Dim NewPlayersList As New List(Of PlayerClass)
        Dim NewComment As String = ""
        GetOtherPlayers()
        RaiseEvent NeedSingles(Me, NewPlayersList, NewComment)
        If NewPlayersList.Count = In_Singles Then
            ' Slots 0 and 3 are cleared so the two players face each other, one on each team.
            Player0 = Nothing
            Player1 = NewPlayersList(0)
            Player2 = NewPlayersList(1)
            Player3 = Nothing
            Comment = NewComment
            Return True
        Else
            Comment = NewComment
            Return False
        End If
    End Function

    Public Function CloseCourt() As Boolean
        ' Refuses while a game is running, and NeedToClose is raised only when closing is allowed.
        If Not GameInProgress Then
            RaiseEvent NeedToClose(Me)
            Return True
        Else
            Return False
        End If
    End Function

    Public Sub RemovePlayer(ByVal Index As Integer)
        ' An out-of-range index is ignored. The slot is cleared through its Player setter, so the
        ' start is checked again and the change announced.
        Select Case Index
            Case 0 : Player0 = Nothing
            Case 1 : Player1 = Nothing
            Case 2 : Player2 = Nothing
            Case 3 : Player3 = Nothing
        End Select
    End Sub

    Public Sub ResetCourt()
        ' GameInProgress is still True here after a finish, so the Player setters leave
        ' CanStartGame False. The flags are then forced off explicitly, and Comment is cleared
        ' after the setters have written to it.
        ScoreA = 0
        ScoreB = 0
        Player0 = Nothing
        Player1 = Nothing
        Player2 = Nothing
        Player3 = Nothing
        Comment = ""
        GameInProgressValue = False
        NotifyPropertyChanged("GameInProgress")
        NotifyPropertyChanged("CanPickPlayers")
        CanStartGameValue = False
        NotifyPropertyChanged("CanStartGame")
        CanFinishGameValue = False
        NotifyPropertyChanged("CanFinishGame")
    End Sub

    Public Sub SwapPlayers(ByVal FromIndex As Integer, ByVal ToIndex As Integer)
        ' Writes go straight into the array behind Players and bypass the Player setters, so the
        ' start is checked and the teams announced here. Both indexes must be 0-3.
        Dim OldPlayer As PlayerClass = Players(FromIndex)
        Players(FromIndex) = Players(ToIndex)
        Players(ToIndex) = OldPlayer
        CheckCanStartGame()
        NotifyPropertyChanged("Player" & FromIndex)
        NotifyPropertyChanged("Player" & ToIndex)
        NotifyPropertyChanged("TeamA")
        NotifyPropertyChanged("TeamB")
    End Sub

    Private Function CopyListToObservableCollection(ByRef ThesePlayers As List(Of PlayerClass)) As ObservableCollection(Of PlayerClass)
        ' A Nothing list yields an empty collection.
        Dim NewCollection As New ObservableCollection(Of PlayerClass)
        If ThesePlayers IsNot Nothing Then
            For Each Who As PlayerClass In ThesePlayers
                NewCollection.Add(Who)
            Next
        End If
        Return NewCollection
    End Function

    ''' <summary>
    ''' Compares players by PlayerID. For example, if slots 0 and 3 share ID 7, the loop stops at n
    ''' = 3. As a side effect, it sets Comment to name the first repeated player, or clears it when
    ''' none is found.
    ''' </summary>
    Private Function AnyDuplicatePlayers() As Boolean
        Dim AlreadyFoundIDs As New List(Of Integer)
        For n As Integer = 0 To 3
            If PlayersArray(n) IsNot Nothing Then
                If AlreadyFoundIDs.Contains(PlayersArray(n).PlayerID) Then
                    Comment = "Duplicate " & PlayersArray(n).AsString
                    Return True
                Else
                    AlreadyFoundIDs.Add(PlayersArray(n).PlayerID)
                End If
            End If
        Next
        Comment = ""
        Return False
    End Function

    Private Function CheckCanFinishGame() As Boolean
        CanFinishGameValue = False
        ' Finishing needs a running game and at least one score above zero, so a 0-0 game cannot
        ' be finished.
        If GameInProgress AndAlso (ScoreA > 0 Or ScoreB > 0) Then
            CanFinishGameValue = True
        End If
        NotifyPropertyChanged("CanFinishGame")
        Return CanFinishGameValue
    End Function

    Private Function CheckCanStartGame() As Boolean
        CanStartGameValue = False
        ' Needs no running game and at least one player on each team (singles in slots 1 and 2
        ' passes). The duplicate check comes last, so because of AndAlso it, and its write to
        ' Comment, runs only when the other conditions hold.
        If Not GameInProgress _
                AndAlso (Player0 IsNot Nothing Or Player1 IsNot Nothing) _
                AndAlso (Player2 IsNot Nothing Or Player3 IsNot Nothing) _
                AndAlso Not AnyDuplicatePlayers() Then
            CanStartGameValue = True
        End If
        NotifyPropertyChanged("CanStartGame")
        Return CanStartGameValue
    End Function

End Class
