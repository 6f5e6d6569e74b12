''' <summary>
''' Records one finished game: its date, court, each side's player IDs and comma-joined names, and
''' both scores. The five-argument constructor builds the ID lists and names from player objects,
''' skipping Nothing entries, and stamps the current time. The parameterless constructor leaves both
''' ID lists as Nothing, so the query methods, which call Contains on them, need the lists assigned
''' first. Those queries answer per-player questions (took part, won, teammates, opponents) by
''' membership tests on the two lists, and ToString prints the winning side first.
''' </summary>
Public Class GameClass
#Region "Game Class Definition...."
    ' ********************************************************************
    ' *
    ' *  Game Class Definition is a storage for game details
    ' *
    ' **********************************************************************
    'Game Class Declaration....
    Public GameDate As Date
    Public CourtName As String
    Public TeamAPlayerID As List(Of Integer)
    Public TeamBPlayerID As List(Of Integer)
    Public TeamA As String
    Public TeamB As String
    Public ScoreA As Integer
    Public ScoreB As Integer
    Public SessionID As Integer

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Both name and ID lists come from the same player list, so their order matches, minus any
    ''' Nothing entries.
    ''' </summary>
    Public Sub New(ThisCourtName As String, APlayers As List(Of PlayerClass), BPlayers As List(Of PlayerClass), AScore As Integer, BScore As Integer)
        GameDate = Date.Now
        CourtName = ThisCourtName
        TeamAPlayerID = GetTeamPlayerIDs(APlayers)
        TeamBPlayerID = GetTeamPlayerIDs(BPlayers)
        TeamA = GetTeamNames(APlayers)
        TeamB = GetTeamNames(BPlayers)
        ScoreA = AScore
        ScoreB = BScore
    End Sub

    ''' <summary>
    ''' On a tie the Else branch runs, so 6:6 prints as TeamB beat TeamA; 11:7 with TeamA ahead
    ''' prints "[11:7]   (TeamA)  beat  (TeamB)".
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim ThisString As String
        If ScoreA > ScoreB Then
            ThisString = "[" & ScoreA & ":" & ScoreB & "]   " & "(" & TeamA & ")" & "  beat  " & "(" & TeamB & ")"
        Else
            ThisString = "[" & ScoreB & ":" & ScoreA & "]   " & "(" & TeamB & ")" & "  beat  " & "(" & TeamA & ")"
        End If
        ' The "d" format is the current culture's short date, so the time of day is dropped.
        Return GameDate.ToString("d") & "   " & ThisString & " on " & CourtName
    End Function

    Public Function IsPlayedOn(ThisDate As Date) As Boolean
        ' Only the calendar day is compared, so any two times on the same day match.
        If GameDate.Date = ThisDate.Date Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Each pairing is checked both ways, so the order of the two IDs does not change the result.
    ''' </summary>
    Public Function PlayedAgainst(PlayerOneID As Integer, PlayerTwoID As Integer) As Boolean
        'One Playing In TeamA Whilst Other Plays In Team B....
        If TeamAPlayerID.Contains(PlayerOneID) AndAlso TeamBPlayerID.Contains(PlayerTwoID) Then
            Return True
        ElseIf TeamAPlayerID.Contains(PlayerTwoID) AndAlso TeamBPlayerID.Contains(PlayerOneID) Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' True only when both IDs sit in one list; passing the same ID twice returns True whenever
    ''' that player played.
    ''' </summary>
    Public Function PlayedTogether(PlayerOneID As Integer, PlayerTwoID As Integer) As Boolean
        If TeamContains(TeamAPlayerID, PlayerOneID, PlayerTwoID) = True Then
            Return True
        ElseIf TeamContains(TeamBPlayerID, PlayerOneID, PlayerTwoID) = True Then
            Return True
        Else
            Return False
        End If

    End Function

    Public Function PlayedIn(Player As PlayerClass) As Boolean
        Return PlayedIn(Player.PlayerID)
    End Function

    Public Function PlayedIn(PlayerID As Integer) As Boolean
        If TeamAPlayerID.Contains(PlayerID) Then
            Return True
        ElseIf TeamBPlayerID.Contains(PlayerID) Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Function WonThisGame(Player As PlayerClass) As Boolean
        Return WonThisGame(Player.PlayerID)
    End Function

    ''' <summary>
    ''' Equal scores fall to the ElseIf, so on a 5:5 tie TeamB members count as winners and TeamA
    ''' members do not.
    ''' </summary>
    Public Function WonThisGame(PlayerID As Integer) As Boolean
        If ScoreA > ScoreB Then
            If TeamAPlayerID.Contains(PlayerID) = True Then
                Return True
            End If
        ElseIf TeamBPlayerID.Contains(PlayerID) = True Then
            Return True
        End If
        Return False
    End Function

    Private Function GetTeamNames(Players As List(Of PlayerClass)) As String
        Dim TeamName As String = ""
        For Each ThisPlayer As PlayerClass In Players
            If ThisPlayer IsNot Nothing Then
                ' The first name starts the string and later ones get a leading comma, giving
                ' "X,Y,Z" with no trailing comma.
                If TeamName = "" Then
                    TeamName = ThisPlayer.PlayName
                Else
                    TeamName &= "," & ThisPlayer.PlayName
                End If
            End If
        Next
        Return TeamName
    End Function

    Private Function GetTeamPlayerIDs(Players As List(Of PlayerClass)) As List(Of Integer)
        Dim PlayerList As New List(Of Integer)
        For Each ThisPlayer As PlayerClass In Players
            If ThisPlayer IsNot Nothing Then
                PlayerList.Add(ThisPlayer.PlayerID)
            End If
        Next
        Return PlayerList
    End Function

    Private Function TeamContains(ByRef TeamList As List(Of Integer), PlayerOneID As Integer, PlayerTwoID As Integer) As Boolean
        If TeamList.Contains(PlayerOneID) AndAlso TeamList.Contains(PlayerTwoID) Then
            Return True
        Else
            Return False
        End If
    End Function

#End Region

End Class
