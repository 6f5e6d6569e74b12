' Records dated snapshots of a player's rating and statistics. It also holds the rating update
' that runs after a game between two teams of PlayerClass objects. UpdateTeamAbility is the entry
' point: it sizes the points at stake from the teams' average abilities and the score margin, caps
' them by what the winners can gain and the losers can lose, moves them from losers to winners
' player by player, then updates each player's counters. UpdateAbilityRecords then appends one
' snapshot per player to the options' PlayerAbility list. The update methods change only the
' players passed in, reading nothing from the instance but MaxAbility.
Imports System.ComponentModel

Public Class PlayerAbilityClass
    Implements INotifyPropertyChanged
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Private Sub NotifyPropertyChanged(ByVal info As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
    End Sub

    ''' <summary>
    ''' Ceiling for ability in the rating update: a winner's headroom is MaxAbility minus their
    ''' current ability, both when capping the stake and when handing points out.
    ''' </summary>
    Private MaxAbility As Double = 100

    Private DateStampValue As Date
    Public Property DateStamp As Date
        Get
            Return DateStampValue
        End Get
        Set(value As Date)
            DateStampValue = value
            NotifyPropertyChanged("DateStamp")
        End Set
    End Property

    Private PlayerIDValue As Integer = 15
    Public Property PlayerID As Integer
        Get
            Return PlayerIDValue
        End Get
        Set(value As Integer)
            PlayerIDValue = value
            NotifyPropertyChanged("PlayerID")
        End Set
    End Property

    Private AbilityValue As Double
    Public Property Ability As Double
        Get
            Return AbilityValue
        End Get
        Set(value As Double)
            AbilityValue = value
            NotifyPropertyChanged("Ability")
        End Set
    End Property

    Private PointsForValue As Integer
    Public Property PointsFor As Integer
        Get
            Return PointsForValue
        End Get
        Set(value As Integer)
            PointsForValue = value
            NotifyPropertyChanged("PointsFor")
        End Set
    End Property

    Private PointsAgainstValue As Integer
    Public Property PointsAgainst As Integer
        Get
            Return PointsAgainstValue
        End Get
        Set(value As Integer)
            PointsAgainstValue = value
            NotifyPropertyChanged("PointsAgainst")
        End Set
    End Property

    Private TourneyValue As Double
    Public Property Tourney As Double
        Get
            Return TourneyValue
        End Get
        Set(value As Double)
            TourneyValue = value
            NotifyPropertyChanged("Tourney")
        End Set
    End Property

    Private Win100Value As Double
    Public Property Win100 As Double
        Get
            Return Win100Value
        End Get
        Set(value As Double)
            Win100Value = value
            NotifyPropertyChanged("Win100")
        End Set
    End Property

    Private WinRateValue As Double
    Public Property WinRate As Double
        Get
            Return WinRateValue
        End Get
        Set(value As Double)
            WinRateValue = value
            NotifyPropertyChanged("WinRate")
        End Set
    End Property


    Public Sub New()

    End Sub

    ''' <summary>
    ''' Copies the player's current rating and statistics under the game date; WinRate is read from
    ''' the player's derived won/played ratio at this moment.
    ''' </summary>
    Public Sub New(ByRef Player As PlayerClass, ByVal GameDate As Date)

        DateStamp = GameDate
        PlayerID = Player.PlayerID
        Ability = Player.Ability
        PointsFor = Player.PointsFor
        PointsAgainst = Player.PointsAgainst
        WinRate = Player.WinRate
        Win100 = Player.Win100
        Tourney = Player.Tourney

    End Sub

    Public Overrides Function ToString() As String
        Return DateStamp.ToShortDateString & " " & Ability.ToString
    End Function

    ''' <summary>
    ''' A drawn game leaves every player untouched, counters included. The limit step rewrites
    ''' Points through ByRef, so the same capped amount goes to both the award and the removal.
    ''' Award and removal sort the team lists in place, so callers see both teams reordered by
    ''' ability afterwards.
    ''' </summary>
    Public Sub UpdateTeamAbility(ByRef TeamA As List(Of PlayerClass), ByRef TeamB As List(Of PlayerClass), ByVal ScoreA As Integer, ByVal ScoreB As Integer, ByVal SessionID As Integer)
        Dim Points As Double = 0
        If ScoreA <> ScoreB Then
            If ScoreA > ScoreB Then
                ' Team A Won
                Points = GetPointsForGame(TeamA, TeamB, ScoreA, ScoreB)
                LimitPointsByAbility(TeamA, TeamB, Points)
                AwardPointsForWin(TeamA, Points)
                RemovePointsForLoss(TeamB, Points)
                UpdateTeamStats(TeamA, True, SessionID, ScoreA, ScoreB)
                UpdateTeamStats(TeamB, False, SessionID, ScoreB, ScoreA)
            Else
                ' Team B Won
                Points = GetPointsForGame(TeamB, TeamA, ScoreB, ScoreA)
                LimitPointsByAbility(TeamB, TeamA, Points)
                AwardPointsForWin(TeamB, Points)
                RemovePointsForLoss(TeamA, Points)
                UpdateTeamStats(TeamA, False, SessionID, ScoreA, ScoreB)
                UpdateTeamStats(TeamB, True, SessionID, ScoreB, ScoreA)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Snapshots hold the values players have at call time, so calling this after UpdateTeamAbility
    ''' records the post-game ratings.
    ''' </summary>
    Public Sub UpdateAbilityRecords(ByRef Opt As OptionsClass, ByRef TeamA As List(Of PlayerClass), ByRef TeamB As List(Of PlayerClass), ByVal GameDate As Date)
        For Each P As PlayerClass In TeamA
            Opt.PlayerAbility.Add(New PlayerAbilityClass(P, GameDate))
        Next
        For Each P As PlayerClass In TeamB
            Opt.PlayerAbility.Add(New PlayerAbilityClass(P, GameDate))
        Next
    End Sub

    ''' <summary>
    ''' Stake is a base of 2, plus up to 1 for an upset and up to 1 for a wide margin, times the
    ''' smaller team size. Example: winners average 40, losers 55, score 21-9, two a side: upset
    ''' bonus 15/25 = 0.6; margin 12 exceeds 4 and 40 is below 65, so the margin bonus is 12/12 = 1;
    ''' result (2 + 1 + 0.6) * 2 = 7.2.
    ''' </summary>
    Private Function GetPointsForGame(ByRef TeamWon As List(Of PlayerClass), ByRef TeamLost As List(Of PlayerClass), ByVal ScoreWon As Integer, ByVal ScoreLost As Integer) As Double

        Dim AverageWonAbility As Double = GetAverageAbility(TeamWon)
        Dim AverageLostAbility As Double = GetAverageAbility(TeamLost)

        Const CloseGameMargin As Double = 10
        Const OddsRange As Double = 25
        Const MinScoreDiff As Double = 4
        Const ScoreDiffRange As Double = 12
        Dim Result As Double

        ' Points for winning
        Dim PointsForWon As Double = 0
        ' Get the points value odds on high or low the odds are calculated purely on the ability difference between the teams
        Dim OddsOfPointsWonValue As Double = 0       ' Start with zero
        ' The upset bonus applies only when the winners were weaker on average, reaching its cap
        ' of 1 at a 25-point gap.
        If AverageWonAbility < AverageLostAbility Then
            OddsOfPointsWonValue = (AverageLostAbility - AverageWonAbility) / OddsRange
            If OddsOfPointsWonValue > 1 Then OddsOfPointsWonValue = 1
        End If

        ' Point difference value which increases with the score difference
        Dim PointsForWonValue As Double = 0
        Dim Diff As Integer = ScoreWon - ScoreLost

        ' Margins of 4 or less add nothing; from 5 the bonus is margin/12, capped at 1 from 12,
        ' and only when the winners' average was below the losers' plus 10.
        If Diff > MinScoreDiff Then
            If AverageWonAbility < AverageLostAbility + CloseGameMargin Then  ' Only increase if it was supposed to be a close game
                PointsForWonValue = Diff / ScoreDiffRange
                If PointsForWonValue > 1 Then PointsForWonValue = 1
            End If
        End If

        ' With teams of 3 and 2 the multiplier is 2; an empty team gives 0.
        Result = (2 + PointsForWonValue + OddsOfPointsWonValue) * Math.Min(TeamWon.Count, TeamLost.Count)
        Return Result
    End Function

    ''' <summary>
    ''' Writes back the smallest of Points, the winners' combined headroom and the losers' combined
    ''' ability. Example: winners at 98 and 99 have headroom 3, so a stake of 7.2 becomes 3.
    ''' </summary>
    Private Sub LimitPointsByAbility(ByRef TeamWon As List(Of PlayerClass), ByRef TeamLost As List(Of PlayerClass), ByRef Points As Double)
        ' The points awarded should be limited by the maximum possible ability increase for the winners and the maximum loss for the losers
        Dim LimitPoints = Points

        Dim LimitWon As Double = 0
        For Each Player As PlayerClass In TeamWon
            LimitWon += MaxAbility - Player.Ability
        Next
        If LimitWon < LimitPoints Then LimitPoints = LimitWon

        Dim LimitLost As Double = 0
        For Each Player As PlayerClass In TeamLost
            LimitLost = LimitLost + Player.Ability
        Next
        If LimitLost < LimitPoints Then LimitPoints = LimitLost

        Points = LimitPoints
    End Sub

    Private Sub AwardPointsForWin(ByRef Team As List(Of PlayerClass), ByVal Points As Double)
        Dim APoint, MaxPoint As Double
        ' Sort in to order most able to least able
        If Team.Count = 0 Then Return
        ' Most able first puts the players with least headroom first. Each player is offered an
        ' equal share of what remains among those not yet served, capped at their headroom, and
        ' any shortfall rolls on. Example: 6 points to 99, 60, 50: share 2 capped to 1, then 5/2 =
        ' 2.5 each to the other two.
        Team.Sort(Function(x, y) y.Ability.CompareTo(x.Ability))
        ' The plan is to award Points to the most able first based on the ability they can gain
        ' If their ability increase is capped the remaining points are passed on to the next
        Dim IMax As Integer
        Dim P As PlayerClass
        Dim Remaining As Double = Points
        Dim Count As Integer = Team.Count - 1

        For i = 0 To Count
            P = Team.Item(i)
            IMax = Team.Count - i
            APoint = Remaining / IMax
            MaxPoint = MaxAbility - P.Ability
            If MaxPoint < APoint Then APoint = MaxPoint
            P.Ability = P.Ability + APoint
            Remaining -= APoint
        Next
    End Sub

    Private Sub RemovePointsForLoss(ByRef Team As List(Of PlayerClass), ByVal Points As Double)
        Dim APoint, MaxPoint As Double
        ' Sort in to order least able to most able 
        If Team.Count = 0 Then Return
        ' Mirror of the award: least able first, so a player who cannot lose a full share drops to
        ' zero and the rest spreads over stronger teammates. Example: 6 points from 1, 40, 50:
        ' share 2 capped to 1, then 2.5 each.
        Team.Sort(Function(x, y) x.Ability.CompareTo(y.Ability))

        ' The plan is to remove Points from the least able first based on the solitary highest ability they can LOSE
        ' If their ability loss is capped the remaining points are passed on to the next
        Dim IMax As Integer
        Dim P As PlayerClass
        Dim Remaining As Double = Points
        Dim Count As Integer = Team.Count - 1
        For i = 0 To Count
            P = Team.Item(i)
            IMax = Team.Count - i
            APoint = Remaining / IMax  ' Get average Point for remaining players
            MaxPoint = P.Ability
            If APoint > MaxPoint Then APoint = MaxPoint ' lower it to match lowest ability
            P.Ability = P.Ability - APoint
            Remaining -= APoint
        Next
    End Sub

    Private Function GetAverageAbility(ByVal Team As List(Of PlayerClass)) As Double
        ' An empty team averages 0 instead of dividing by zero.
        If Team.Count = 0 Then Return 0
        Dim result As Double = 0
        For Each player As PlayerClass In Team
            result += player.Ability
        Next
        Return result / Team.Count
    End Function

    Private Sub UpdateTeamStats(ByRef Team As List(Of PlayerClass), ByVal Won As Boolean, ByVal SessionID As Integer, ByVal PointsFor As Integer, ByVal PointsAgainst As Integer)
        ' Update team win/loss record
        Const MaxRecentlyPlayed As Integer = 32 ' This could be an option
        ' Win100 is a weighted average with weight 1/32 per game: a win gives (w + 1/32) / (1 +
        ' 1/32), a loss w / (1 + 1/32). From 0.5 a win gives about 0.515 and a loss about 0.485; a
        ' value between 0 and 1 stays there.
        Dim W100 As Double = 1 / MaxRecentlyPlayed

        For Each Player As PlayerClass In Team
            If Won Then
                Player.GamesWon += 1
                Player.Win100 = (Player.Win100 + W100) / (1 + W100)
            Else
                Player.GamesLost += 1
                Player.Win100 = Player.Win100 / (1 + W100)
            End If
            Player.PointsFor += PointsFor
            Player.PointsAgainst += PointsAgainst
            ' SessionCount rises only when the SessionID differs from the last one seen, so
            ' further games in the same session leave it alone; Utilisation divides by it.
            If Player.CurrentSessionID <> SessionID Then
                Player.CurrentSessionID = SessionID
                Player.SessionCount += 1
            End If
        Next
    End Sub


End Class
