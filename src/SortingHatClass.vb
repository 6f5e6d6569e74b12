Imports System.Text

''' <summary>
''' Tests a proposed singles or doubles lineup against the pick options. The checks return True when
''' the lineup fails. Commentary records the reasons.
''' </summary>
Public Class SortingHatClass

  Private Opt As OptionsClass

  Private Const Comma As Char = ","c
  Private Const Not_Found As Integer = -1
  Private Const In_Singles As Integer = 2
  Private Const In_Doubles As Integer = 4

  Private CommentaryBuilder As StringBuilder
  ''' <summary>
  ''' CommentaryBuilder is only created by CheckSingles or CheckDoubles, so read this after one of
  ''' them has run.
  ''' </summary>
  Public ReadOnly Property Commentary As String
    Get
      Return Me.CommentaryBuilder.ToString
    End Get
  End Property

  Public Sub New(ByRef TheseOptions As OptionsClass)

    Me.Opt = TheseOptions

  End Sub

  ''' <summary>
  ''' Returns true if the doubles players cannot be attributed to a team
  ''' that adheres to the team making options.
  ''' </summary>
  Public Function CheckDoubles(ByRef Players As List(Of PlayerClass),
                               PickedPair As Boolean) As Boolean

    ' Each check starts fresh, so Commentary only describes the latest check.
    Me.CommentaryBuilder = New StringBuilder

    ' Teams are players 0+1 against 2+3. A picked pair is never rearranged and is accepted even
    ' when its teams fail.
    If Me.TestDoublesTeams(Players) AndAlso Not PickedPair Then

      ' not valid teams - try swapping the 2nd or 3rd players
      Me.SwapPlayers(Players, 1, 2)
      If Me.TestDoublesTeams(Players) Then
        ' After the first swap the list is p0,p2,p1,p3. This swap makes it p0,p3,p1,p2, so all
        ' three possible pairings are tried. True means all three failed. Otherwise the list is
        ' left in the caller's hands in the last order tried.
        Me.SwapPlayers(Players, 1, 3)
        If Me.TestDoublesTeams(Players) Then
          Return True
        End If
      End If

    End If

    Return False

  End Function

  Public Function CheckSingles(ByRef Players As List(Of PlayerClass)) As Boolean

    Me.CommentaryBuilder = New StringBuilder

    ' test the players pass all the criteria
    Dim MatchPlay As String = Me.GetMatchPlayNames(Players)
    Me.CommentaryBuilder.AppendLine("Testing singles " & MatchPlay & " ...")

    ' The first failing test stops the check, so later tests add no commentary.
    If Me.TestAbilityGap(Players) Then
      Return True
    End If
    If Me.PlayedAgainstBefore(Players) Then
      Return True
    End If

    Return False

  End Function

  Private Function TestDoublesTeams(ByRef Players As List(Of PlayerClass)) As Boolean

    ' test the players pass all the criteria
    Dim MatchPlay As String = Me.GetMatchPlayNames(Players)
    Me.CommentaryBuilder.AppendLine("Testing doubles " & MatchPlay & " ...")

    If Me.TestPreferNot(Players) Then
      Return True
    End If
    If Me.TestAbilityGap(Players) Then
      Return True
    End If
    If Me.PlayedTogetherBefore(Players) Then
      Return True
    End If

    Return False

  End Function

  Private Function GetMatchPlayNames(ByRef Players As List(Of PlayerClass)) As String

    Dim Team1 As String
    Dim Team2 As String
    ' Four players means doubles. Otherwise only the first two are used, so at least two are
    ' required.
    If Players.Count = In_Doubles Then
      Team1 = Players(0).PlayName & Comma & Players(1).PlayName
      Team2 = Players(2).PlayName & Comma & Players(3).PlayName
    Else
      Team1 = Players(0).PlayName
      Team2 = Players(1).PlayName
    End If

    Return Team1 & " vs " & Team2

  End Function

  Private Sub SwapPlayers(ByRef PlayerList As List(Of PlayerClass),
                          ThisIndex As Integer,
                          WithIndex As Integer)

    ' This code just swaps the this and with player record in the playerlist
    Dim HoldPlayerClass As PlayerClass
    HoldPlayerClass = PlayerList(ThisIndex)
    PlayerList(ThisIndex) = PlayerList(WithIndex)
    PlayerList(WithIndex) = HoldPlayerClass

  End Sub

  ''' <summary>
  ''' Returns true if two or more players prefer not to be on the same team.
  ''' </summary>
  Public Function TestPreferNot(ByRef Players As List(Of PlayerClass)) As Boolean

    If Not Me.Opt.PickByPreferNot Then
      Return False
    End If
    If Players.Count <> In_Doubles Then
      Return False
    End If

    ' check if prefer not - is arranged in teams 1+2 and 3+4
    If Me.IsPlayerInPreferNot(Players(0).PlayName, Players(1).PreferNot) Then
      Return True
    End If
    If Me.IsPlayerInPreferNot(Players(1).PlayName, Players(0).PreferNot) Then
      Return True
    End If
    If Me.IsPlayerInPreferNot(Players(2).PlayName, Players(3).PreferNot) Then
      Return True
    End If
    If Me.IsPlayerInPreferNot(Players(3).PlayName, Players(2).PreferNot) Then
      Return True
    End If

    Me.CommentaryBuilder.AppendLine("  No players in prefer not")

    Return False

  End Function

  Private Function IsPlayerInPreferNot(PlayName As String,
                                       PreferNot As String) As Boolean

    If PreferNot Is Nothing Then
      Return False
    End If

    If PreferNot = "" Then
      Return False
    End If

    ' Names are compared exactly as split: case-sensitive, and a space after a comma stays part of
    ' the name.
    Dim Names() As String = PreferNot.Split(Comma)
    For Index = 0 To Names.Length - 1
      If Names(Index) = PlayName Then
        Me.CommentaryBuilder.AppendLine("  " & PlayName & " - in prefer not")
        Return True
      End If
    Next

    Return False

  End Function

  ''' <summary>
  ''' Returns True if the average ability between the two teams is too great.
  ''' </summary>
  Private Function TestAbilityGap(ByRef PlayerList As List(Of PlayerClass)) As Boolean

    If Not Me.Opt.PickByAbility Then
      Return False
    End If

    Dim GapValue As Double
    Dim AbilityTeam1 As Double
    Dim AbilityTeam2 As Double
    If PlayerList.Count = In_Doubles Then
      ' For example, abilities 3+5 against 4+8 give averages 4 and 6, a gap of 2. A gap equal to
      ' AbilityGapMax passes.
      AbilityTeam1 = (PlayerList(0).Ability + PlayerList(1).Ability) / 2
      AbilityTeam2 = (PlayerList(2).Ability + PlayerList(3).Ability) / 2
    Else
      AbilityTeam1 = PlayerList(0).Ability
      AbilityTeam2 = PlayerList(1).Ability
    End If
    GapValue = Math.Abs(AbilityTeam1 - AbilityTeam2)
    If GapValue > Me.Opt.AbilityGapMax Then
      ' The gap is rounded to a whole number in the commentary.
      Me.CommentaryBuilder.AppendLine("  Ability gap too great " & GapValue.ToString("N0"))
      Return True
    End If

    Me.CommentaryBuilder.AppendLine("  Ability gap okay " & GapValue.ToString("N0"))
    Return False

  End Function

  ''' <summary>
  ''' Returns true if any two players have played against each other today already.
  ''' </summary>
  Private Function PlayedAgainstBefore(ByRef PlayerList As List(Of PlayerClass)) As Boolean

    If Not Me.Opt.PickByPlayedBefore Then
      Return False
    End If
    If PlayerList.Count <> In_Singles Then
      Return False
    End If

    Dim TodayDate As Date = Date.Now.Date
    ' Walks back from the newest game and stops at the first one not dated today. This relies on
    ' Games being kept in date order.
    For index = Me.Opt.Games.Count - 1 To 0 Step -1
      Dim History As GameClass = Me.Opt.Games(index)

      ' run down until a history date less, when no more history today
      If History.GameDate.Date = TodayDate Then

        If History.PlayedAgainst(PlayerList(0).PlayerID, PlayerList(1).PlayerID) Then
          Me.CommentaryBuilder.AppendLine("  Played against each other already:  " & PlayerList(0).ToString & ", " & PlayerList(1).ToString)
          Return True
        End If

      Else

        Me.CommentaryBuilder.AppendLine("  Not played previously today")
        Return False

      End If

    Next

    Me.CommentaryBuilder.AppendLine("  Not played previously today")
    Return False

  End Function

  ''' <summary>
  ''' Returns true if repeat teams would be picked.
  ''' </summary>
  Private Function PlayedTogetherBefore(ByRef PlayerList As List(Of PlayerClass)) As Boolean

    If Not Me.Opt.PickByPlayedBefore Then
      Return False
    End If
    If PlayerList.Count <> In_Doubles Then
      Return False
    End If

    Dim TodayDate As Date = Date.Now.Date
    For index = Me.Opt.Games.Count - 1 To 0 Step -1
      Dim History As GameClass = Me.Opt.Games(index)

      ' run down until a history date less, when no more history today
      If History.GameDate.Date = TodayDate Then
        ' Only pairs on the same proposed team are checked against the games played today.
        If History.PlayedTogether(PlayerList(0).PlayerID, PlayerList(1).PlayerID) Then
          Me.CommentaryBuilder.AppendLine("  Played together already:  " & PlayerList(0).ToString & ", " & PlayerList(1).ToString)
          Return True
        End If
        If History.PlayedTogether(PlayerList(2).PlayerID, PlayerList(3).PlayerID) Then
          Me.CommentaryBuilder.AppendLine("  Played together already:  " & PlayerList(2).ToString & ", " & PlayerList(3).ToString)
          Return True
        End If
      Else
        Me.CommentaryBuilder.AppendLine("  No players played previously today")
        Return False
      End If

    Next

    Me.CommentaryBuilder.AppendLine("  No players played previously")
    Return False

  End Function

End Class
