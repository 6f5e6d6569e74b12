''' <summary>
''' Chooses two or four players from a list for a singles or doubles match, and also provides list
''' helpers and a per-hour summary of played games. PickSingles and PickDoubles each set FromList,
''' NumberRequired and a fresh commentary, then call a retry loop. Each attempt copies FromList into
''' WaitingList, moves priority players into PickList, and then tops the list up with random players
''' or trims it. When a partner is moved, the partner comes too. When the SortingHatClass check
''' returns True, the attempt is repeated. GameBlockClass files each game under an hour of the day,
''' and Report lists the hours that reach the minimum game count.
''' </summary>
Public Class PickMeClass
    Private Opt As OptionsClass
    Private PlayerAbility As New PlayerAbilityClass
    Private RandomNum As New Random
    Private SortingHat As SortingHatClass
    Private ListX As New ListXClass
    Private FromList As List(Of PlayerClass)
    Private WaitingList As List(Of PlayerClass)
    Private PickList As List(Of PlayerClass)
    Private NumberRequired As Integer
    Private PickedPair As Boolean
    Private Const Comma As Char = ","c
    Private Const Not_Found As Integer = -1
    Private Const In_Singles As Integer = 2
    Private Const In_Doubles As Integer = 4
    Private CommentaryBuilder As Text.StringBuilder

    ''' <summary>
    ''' Holds only the notes from the most recent PickSingles or PickDoubles call, because each call
    ''' replaces the builder.
    ''' </summary>
    Public ReadOnly Property Commentary As String
        Get
            Return CommentaryBuilder.ToString()
        End Get
    End Property

    Public Sub New(ByRef TheseOptions As OptionsClass)
        Opt = TheseOptions
        SortingHat = New SortingHatClass(TheseOptions)
    End Sub

    ''' <summary>
    ''' Returns an empty list and a commentary error when fewer than four players are given.
    ''' Otherwise it returns PickList from the last attempt, even when every attempt was rejected.
    ''' </summary>
    Public Function PickDoubles(ByRef PlayerList As List(Of PlayerClass)) As List(Of PlayerClass)
        FromList = PlayerList
        CommentaryBuilder = New Text.StringBuilder
        NumberRequired = In_Doubles
        If PlayerList.Count < NumberRequired Then
            CommentaryBuilder.AppendLine("PickDoubles:  Error, too few players, only " & PlayerList.Count & " available")
            PickDoubles = New List(Of PlayerClass)
        Else
            CommentaryBuilder.AppendLine("PickDoubles:  From " & PlayerList.Count & " available")
            TryPickDoubles()
            PickDoubles = PickList
        End If

    End Function

    Public Function PickSingles(ByRef PlayerList As List(Of PlayerClass)) As List(Of PlayerClass)
        FromList = PlayerList
        CommentaryBuilder = New Text.StringBuilder
        NumberRequired = In_Singles
        If PlayerList.Count < NumberRequired Then
            CommentaryBuilder.AppendLine("PickDoubles:  Error, too few players, only " & PlayerList.Count & " available")
            PickSingles = New List(Of PlayerClass)
        Else
            CommentaryBuilder.AppendLine("PickDoubles:  From " & PlayerList.Count & " available")
            TryPickSingles()
            PickSingles = PickList
        End If

    End Function

    ''' <summary>
    ''' Called at the start of every attempt, so players moved in an earlier attempt are available
    ''' again. WaitingList is a new list holding the same player objects, so removing from it leaves
    ''' the caller's list unchanged.
    ''' </summary>
    Private Sub ResetPicking()
        PickedPair = False
        PickList = New List(Of PlayerClass)
        WaitingList = New List(Of PlayerClass)
        For Each p As PlayerClass In FromList
            WaitingList.Add(p)
        Next
    End Sub

    ''' <summary>
    ''' Gives 10 attempts when there are more players than places. With exactly four players every
    ''' attempt picks the same four, so only one attempt is made. For example, LoopCount starts at
    ''' 10, drops to 9 before the first attempt, and reaches 0 after the tenth rejected attempt,
    ''' which returns False.
    ''' </summary>
    Private Function TryPickDoubles() As Boolean
        Dim FoundADuplicate As Boolean = False
        Dim LoopCount As Integer

        If FromList.Count > NumberRequired Then
            LoopCount = 10
        Else
            LoopCount = 1
        End If

        Do
            LoopCount -= 1
            PickPlayers()
            ' PickedPair tells the check whether this attempt placed a partner pair together.
            FoundADuplicate = SortingHat.CheckDoubles(PickList, PickedPair)
            CommentaryBuilder.Append(SortingHat.Commentary)

            If FoundADuplicate Then
                CommentaryBuilder.AppendLine("...trying again LoopCount=" & LoopCount)
            End If

        Loop While (FoundADuplicate = True) And (LoopCount <> 0)

        If FoundADuplicate And (LoopCount = 0) Then
            CommentaryBuilder.Append("Failed to form teams for a match")
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Uses the same attempt counting as TryPickDoubles, but calls CheckSingles without the pair
    ''' flag, and the SortingHatClass commentary is not added here.
    ''' </summary>
    Private Function TryPickSingles() As Boolean
        Dim FoundADuplicate As Boolean = False
        Dim LoopCount As Integer = 10

        If FromList.Count > NumberRequired Then
            LoopCount = 10
        Else
            LoopCount = 1
        End If

        Do
            LoopCount -= 1
            PickPlayers()
            FoundADuplicate = SortingHat.CheckSingles(PickList)

            If FoundADuplicate Then
                CommentaryBuilder.AppendLine("...trying again LoopCount=" & LoopCount)
            End If

        Loop While (FoundADuplicate = True) And (LoopCount <> 0)

        If FoundADuplicate And (LoopCount = 0) Then
            CommentaryBuilder.Append("Failed to form teams for a match")
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Priority players are placed first, and random players only fill the places that are left. If
    ''' more priority players were found than there are places, random ones are sent back to
    ''' WaitingList until the count is NumberRequired.
    ''' </summary>
    Private Sub PickPlayers()
        'must make a copy of Waiting List because cant move it into pick
        'list of already in the other list
        ResetPicking()
        CheckForPriorityPlayers()


        If PickList.Count < NumberRequired Then
            AddRandomPlayers()
        Else
            RemoveRandomPlayers()
        End If

    End Sub

    Private Sub AddRandomPlayers()
        Do While PickList.Count < NumberRequired
            ' Next returns an index from 0 up to WaitingList.Count - 1.
            Dim PlayerIndex = RandomNum.Next(WaitingList.Count)
            'This may add the partner if PickWithPartner is true
            MovePlayerToPickList(PlayerIndex)
        Loop
    End Sub

    ''' <summary>
    ''' Either one player moves, or the player and the waiting partner move together through
    ''' RearrangeForPartners. A single call can therefore grow PickList by two.
    ''' </summary>
    Private Sub MovePlayerToPickList(PlayerIndex As Integer)
        Dim PlayerFound As PlayerClass = WaitingList(PlayerIndex)
        Dim PartnerIndex = CheckForPartner(PlayerFound)
        If PartnerIndex = Not_Found Then
            WaitingList.RemoveAt(PlayerIndex)
            PickList.Add(PlayerFound)
        Else
            RearrangeForPartners(PlayerIndex, PartnerIndex)
        End If
    End Sub

    ''' <summary>
    ''' A player taken out goes to the end of WaitingList, so it can still be chosen again in the
    ''' same attempt. An index past the end is ignored.
    ''' </summary>
    Private Sub RemovePlayerFromPickList(PlayerIndex As Integer)
        If PlayerIndex < PickList.Count Then
            Dim PlayerFound As PlayerClass = PickList(PlayerIndex)
            PickList.RemoveAt(PlayerIndex)
            WaitingList.Add(PlayerFound)
        End If
    End Sub

    Private Sub RemoveRandomPlayers()
        Do While PickList.Count > NumberRequired
            Dim PlayerIndex = RandomNum.Next((PickList.Count))
            RemovePlayerFromPickList(PlayerIndex)
        Loop
    End Sub

    ''' <summary>
    ''' Trims PickList to a given count rather than to NumberRequired. It is used to free one place
    ''' when the priority players exactly fill the match.
    ''' </summary>
    Private Sub RemoveRandomPlayers(NewNumberRequired As Integer)
        Do While PickList.Count > NewNumberRequired
            Dim PlayerIndex = RandomNum.Next((PickList.Count))
            RemovePlayerFromPickList(PlayerIndex)
        Loop
    End Sub

    ''' <summary>
    ''' When the priority players exactly fill the match, one is dropped at random, so at least one
    ''' place is always chosen at random. For example, four priority players in doubles leave three,
    ''' and AddRandomPlayers picks the fourth from the rest.
    ''' </summary>
    Private Sub CheckForPriorityPlayers()
        If Opt.PickByPriority Then
            GetPriorityPlayers()
        End If
        ' With PickByPriority off, PickList is empty here, so this branch only logs zero players.
        If PickList.Count = NumberRequired Then
            CommentaryBuilder.AppendLine("Exactly " & NumberRequired & " players are priority (" & PlayerListAsCSV(PickList) & ") so removed random one")
            RemoveRandomPlayers(NumberRequired - 1)
        Else
            CommentaryBuilder.AppendLine(PickList.Count & " players are priority (" & PlayerListAsCSV(PickList) & ")")
        End If
    End Sub

    Private Sub GetPriorityPlayers()
        ' This loop runs backwards because moving a player shrinks WaitingList. Moving a partner
        ' from lower down removes two, so an index that has passed the end is skipped.
        For i As Integer = WaitingList.Count - 1 To 0 Step -1
            ' A priority player whose partner is waiting brings the partner along, even when the
            ' partner is not a priority player.
            If i < WaitingList.Count AndAlso WaitingList(i).Priority Then
                MovePlayerToPickList(i)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns the partner's WaitingList index only for doubles, with PickWithPartner on, for a
    ''' player with a partner whose PlayName is waiting and not Tagged. Every other case returns
    ''' Not_Found, so the player is moved alone.
    ''' </summary>
    Private Function CheckForPartner(ByRef Player As PlayerClass) As Integer
        Dim PartnerIndex As Integer

        If NumberRequired = In_Singles Then
            Return Not_Found
        End If

        If Opt.PickWithPartner = False Then
            Return Not_Found
        End If

        If Player.HasPartner = False Then
            Return Not_Found
        End If

        PartnerIndex = GetPlayNameIndexInList(Player.Partner, WaitingList)

        If PartnerIndex >= 0 Then
            Dim PartnerFound As PlayerClass = WaitingList(PartnerIndex)
            If PartnerFound.Tagged Then
                CommentaryBuilder.AppendLine(Player.ToString & "'s partner " & Player.Partner & " already tagged for another game")
            Else
                CommentaryBuilder.AppendLine("Found " & Player.ToString & "'s partner " & PartnerFound.ToString & " also waiting")
                ' Set as soon as a usable partner is found, before the pair is actually placed.
                PickedPair = True
                Return PartnerIndex
            End If
        Else
            CommentaryBuilder.AppendLine("Could not find " & Player.ToString & "'s partner " & Player.Partner & " in waiting list")
        End If

        Return Not_Found
    End Function

    ''' <summary>
    ''' The player and the partner are taken out of WaitingList before anything is added to
    ''' PickList.
    ''' </summary>
    Private Sub RearrangeForPartners(PlayerIndex As Integer, PartnerIndex As Integer)
        Dim PlayerFound As PlayerClass = WaitingList(PlayerIndex)
        Dim PartnerFound As PlayerClass = WaitingList(PartnerIndex)

        ' The higher index is removed first so the lower one still points at the right player. For
        ' example, with player at 5 and partner at 2, removing 2 first would shift the player to
        ' 4.
        If PlayerIndex > PartnerIndex Then
            WaitingList.RemoveAt(PlayerIndex)
            WaitingList.RemoveAt(PartnerIndex)
        Else
            WaitingList.RemoveAt(PartnerIndex)
            WaitingList.RemoveAt(PlayerIndex)
        End If

        ' The pair is placed at positions 0 and 1, or at positions 2 and 3. ListToString shows
        ' these as the two sides of a match.
        Select Case PickList.Count
            Case 0, 2
                'Add two at the end
                CommentaryBuilder.AppendLine("Adding partners " & PlayerFound.ToString & " and " & PartnerFound.ToString)
                PickList.Add(PlayerFound)
                PickList.Add(PartnerFound)
            ' One player already picked is pushed to position 2 when the pair is inserted ahead of
            ' it. The order is PlayerFound then PartnerFound.
            Case 1
                'Insert two at the start
                CommentaryBuilder.AppendLine("Inserting partners " & PlayerFound.ToString & " and " & PartnerFound.ToString)
                PickList.Insert(0, PartnerFound)
                PickList.Insert(0, PlayerFound)
            ' Three already picked leaves room for only one, so the player at position 2 goes back
            ' to WaitingList and the pair takes positions 2 and 3, giving four in total.
            Case 3
                'Remove person 2 and add two to the end
                CommentaryBuilder.AppendLine("Removing " & PickList(2).ToString & ", to add partners " & PlayerFound.ToString & " and " & PartnerFound.ToString)
                RemovePlayerFromPickList(2)
                PickList.Add(PlayerFound)
                PickList.Add(PartnerFound)
        End Select
        PickedPair = True
    End Sub

    ''' <summary>
    ''' Joins PlayNames with a comma and no spaces. An empty list gives "".
    ''' </summary>
    Public Function PlayerListAsCSV(ByRef Players As List(Of PlayerClass)) As String
        Dim Result As String = ""

        For Each p As PlayerClass In Players
            If Result = "" Then
                Result = p.PlayName
            Else
                Result = Result & Comma & p.PlayName
            End If
        Next

        Return Result

    End Function

    ''' <summary>
    ''' Matches PlayName exactly and returns the first match, or Not_Found.
    ''' </summary>
    Public Function GetPlayNameIndexInList(PlayName As String, ByRef Players As List(Of PlayerClass)) As Integer
        For i As Integer = 0 To Players.Count - 1
            If Players(i).PlayName = PlayName Then
                Return i
            End If
        Next

        Return Not_Found  'Not found
    End Function


End Class

Public Class ListXClass
    ''' <summary>
    ''' Builds a new list that holds the same PlayerClass objects in the same order.
    ''' </summary>
    Public Function CopyList(ByRef Players As List(Of PlayerClass)) As List(Of PlayerClass)
        Dim NewList As New List(Of PlayerClass)
        For Each p As PlayerClass In Players
            NewList.Add(p)
        Next

        Return NewList
    End Function

    ''' <summary>
    ''' Returns the first player with a matching PlayerID, or Nothing.
    ''' </summary>
    Public Function GetPlayerFromList(PlayerID As Integer, ByRef Players As List(Of PlayerClass)) As PlayerClass
        For Each p In Players
            If p.PlayerID = PlayerID Then
                Return p
            End If
        Next

        Return Nothing
    End Function

    Public Function GetPlayerIndexInList(PlayerID As Integer, ByRef Players As List(Of PlayerClass)) As Integer
        For i As Integer = 0 To Players.Count - 1
            If Players(i).PlayerID = PlayerID Then
                Return i
            End If
        Next

        Return -1
    End Function

    Public Function IsPlayerInList(PlayerID As Integer, ByRef Players As List(Of PlayerClass)) As Boolean
        For Each p In Players
            If p.PlayerID = PlayerID Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Lists of two to four players are shown as positions 0 and 1 versus 2 and 3. Lists of five or
    ''' more get only a count.
    ''' </summary>
    Public Function ListToString(Players As List(Of PlayerClass)) As String
        Dim ListCount = Players.Count

        Select Case ListCount
            Case 0
                Return "No players"
            Case 1
                Return Players(0).ToString
            Case 2
                Return Players(0).ToString & "  vs  " & Players(1).ToString
            Case 3
                Return Players(0).ToString & ", " & Players(1).ToString & "  vs  " & Players(2).ToString
            Case 4
                Return Players(0).ToString & ", " & Players(1).ToString & "  vs  " & Players(2).ToString & ", " & Players(3).ToString
            Case Else
                Return "There are " & Players.Count.ToString & " players!"
        End Select
    End Function
End Class

Public Class GameBlockClass
    Public Class StatReportClass
        Public Property GameDate As Date
        Public Property Hour As Integer
        Public Property CourtCount As Integer
        Public Property CourtNames As String
        Public Property PlayerCount As Integer
        Public Property PlayerNames As String
    End Class

    ''' <summary>
    ''' Tallies one hour's games, counting distinct players by PlayerID and distinct courts by name.
    ''' </summary>
    Private Class StatsClass
        Private Players As List(Of PlayerStatsClass)
        Private Courts As List(Of CourtStatsClass)
        Private GameCountValue As Integer = 0

        Private Class PlayerStatsClass

            ''' <summary>
            ''' Count starts at 1 because an entry is created on the first appearance. The
            ''' constructor runs after the property initialiser, so it replaces the 0.
            ''' </summary>
            Public Sub New(ThisPlayerID As Integer, ThisPlayName As String)
                PlayerID = ThisPlayerID
                PlayName = ThisPlayName
                Count = 1
            End Sub

            Public Property PlayerID As Integer
            Public Property PlayName As String
            Public Property Count As Integer = 0


            Public Sub Increment()
                Count += 1
            End Sub
        End Class

        Private Class CourtStatsClass
            Implements IComparable(Of CourtStatsClass)

            Public Sub New(ThisCourtName As String)
                CourtName = ThisCourtName
                Count = 1
            End Sub

            Public Property CourtName As String
            Public Property Count As Integer = 0


            Public Sub Increment()
                Count += 1
            End Sub

            ''' <summary>
            ''' Orders courts by name. A Nothing argument returns 1, so it sorts ahead of real
            ''' entries.
            ''' </summary>
            Public Function CompareTo(ByVal comparePart As CourtStatsClass) As Integer Implements IComparable(Of CourtStatsClass).CompareTo
                If comparePart Is Nothing Then
                    Return 1
                Else
                    Return Me.CourtName.CompareTo(comparePart.CourtName)
                End If
            End Function
        End Class

        Public ReadOnly Property CourtCount As Integer
            Get
                Return Courts.Count
            End Get
        End Property

        ''' <summary>
        ''' Sorts the Courts list in place each time it is read, then joins the names with ", ".
        ''' </summary>
        Public ReadOnly Property CourtNames As String
            Get
                Dim Result = ""

                Courts.Sort()

                For Each c In Courts
                    If Result = "" Then
                        Result = c.CourtName
                    Else
                        Result = Result & ", " & c.CourtName
                    End If
                Next

                Return Result
            End Get
        End Property

        Public ReadOnly Property GameCount As Integer
            Get
                Return GameCountValue
            End Get
        End Property

        Public ReadOnly Property PlayerCount As Integer
            Get
                Return Players.Count
            End Get
        End Property

        ''' <summary>
        ''' Sorts a copy of the names, so Players keeps its order. The names are joined with "," and
        ''' no spaces.
        ''' </summary>
        Public ReadOnly Property PlayerNames As String
            Get
                Dim names As New List(Of String)

                For Each p In Players
                    names.Add(p.PlayName)
                Next

                names.Sort()

                Dim result As String = ""

                For Each n In names
                    If result = "" Then
                        result = n
                    Else
                        result = result & "," & n
                    End If
                Next

                Return result

            End Get
        End Property

        Public Sub New()
            Reset()
        End Sub

        Public Sub Reset()
            GameCountValue = 0
            Players = New List(Of PlayerStatsClass)
            Courts = New List(Of CourtStatsClass)
        End Sub

        Public Sub AddGame(ByRef ThisGame As GameClass)
            GameCountValue += 1
            ExtractPlayers(ThisGame)
            AddCourt(ThisGame.CourtName)
        End Sub

        ''' <summary>
        ''' The names in TeamA and TeamB are paired by position with TeamAPlayerID and
        ''' TeamBPlayerID. Each split must give at least as many names as there are IDs, in the same
        ''' order.
        ''' </summary>
        Private Sub ExtractPlayers(ByRef ThisGame As GameClass)
            Dim PlayerNames() As String = ThisGame.TeamA.Split(","c)

            For i As Integer = 0 To ThisGame.TeamAPlayerID.Count - 1
                AddPlayer(ThisGame.TeamAPlayerID.Item(i), PlayerNames(i))
            Next

            PlayerNames = ThisGame.TeamB.Split(","c)

            For i As Integer = 0 To ThisGame.TeamBPlayerID.Count - 1
                AddPlayer(ThisGame.TeamBPlayerID.Item(i), PlayerNames(i))
            Next
        End Sub

        ''' <summary>
        ''' Names are compared exactly with Equals, so names that differ only in case count as
        ''' different courts.
        ''' </summary>
        Private Sub AddCourt(CourtName As String)
            'Find the Court, if not found then set CourtStat to nothing

            Dim CourtStat = Courts.Find(Function(x) x.CourtName.Equals(CourtName))

            If CourtStat Is Nothing Then
                'Create a new CourtStat
                CourtStat = New CourtStatsClass(CourtName)
                Courts.Add(CourtStat)
            Else
                'Increment existing CourtStat object
                CourtStat.Increment()
            End If

        End Sub

        ''' <summary>
        ''' Players are keyed by ID, so the stored PlayName is the one seen on the first appearance.
        ''' </summary>
        Private Sub AddPlayer(ID As Integer, PlayName As String)
            'Find the PlayerID, if not found then set PlayerStat to nothing

            Dim PlayerStat = Players.Find(Function(x) x.PlayerID.Equals(ID))

            If PlayerStat Is Nothing Then
                'Create a new PlayerStat
                PlayerStat = New PlayerStatsClass(ID, PlayName)
                Players.Add(PlayerStat)
            Else
                'Increment existing PlayerStat object
                PlayerStat.Increment()
            End If
        End Sub
    End Class

    ''' <summary>
    ''' There is one StatsClass per hour of the day. The upper bound 23 gives indexes 0 to 23.
    ''' </summary>
    Private Hours As StatsClass() = New StatsClass(23) {}
    Private MinuteGap As Integer = 5
    Private MinGames As Integer = 1
    Private MinPlayerGames As Integer = 1
    Private GameDateValue As Date = Date.MinValue
    Private GameCountValue As Integer = 0

    Public Sub New()
        Reset()
    End Sub

    Public ReadOnly Property GameDate() As Date
        Get
            Return GameDateValue
        End Get
    End Property

    Public ReadOnly Property GameCount As Integer
        Get
            Return GameCountValue
        End Get
    End Property

    ''' <summary>
    ''' GameDateValue is not cleared here, but with GameCountValue back at 0 the next AddGame sets
    ''' it again.
    ''' </summary>
    Public Sub Reset()
        GameCountValue = 0
        For i As Integer = 0 To 23
            Hours(i) = New StatsClass
        Next

    End Sub

    ''' <summary>
    ''' Only the first game after a reset sets the date, so games added later that fall on other
    ''' days are still reported under that date.
    ''' </summary>
    Public Sub AddGame(ByRef ThisGame As GameClass)
        If GameCountValue = 0 Then
            GameDateValue = ThisGame.GameDate.Date
        End If
        GameCountValue += 1
        Dim h As Integer = ThisGame.GameDate.Hour

        ' Games at or within MinuteGap minutes after the hour count toward the previous hour. For
        ' example, 14:03 goes to hour 13, 14:06 stays at 14, and 00:05 wraps round to 23.
        If ThisGame.GameDate.Minute <= MinuteGap Then 'Game has been entered afterwards
            h -= 1
            If h < 0 Then h = 23
        End If

        Hours(h).AddGame(ThisGame)
    End Sub

    ''' <summary>
    ''' Builds one entry per hour that has at least MinGames games, in order from hour 0 to 23. Each
    ''' entry carries the same GameDate.
    ''' </summary>
    Public Function Report() As List(Of StatReportClass)
        Dim Results As New List(Of StatReportClass)

        For i As Integer = 0 To 23

            If Hours(i).GameCount >= MinGames Then

                Dim R As New StatReportClass

                R.CourtCount = Hours(i).CourtCount
                R.CourtNames = Hours(i).CourtNames
                R.Hour = i
                R.PlayerCount = Hours(i).PlayerCount
                R.PlayerNames = Hours(i).PlayerNames
                R.GameDate = GameDateValue
                Results.Add(R)
            End If
        Next

        Return Results

    End Function


End Class
