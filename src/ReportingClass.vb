' Builds HTML report text for emailing, from the players, sessions, games and tournament settings
' held by the options object passed in at construction. The public Create*Report methods reset the
' body and subject, then call the Add*Section methods in a fixed order, and each of those appends
' an HTML fragment to the shared BodyBuilder. Callers then read Body and Subject. A font chosen
' through Clear(font) is kept in FontStyle and seeds every later reset. Games lists are built in a
' separate GameBuilder exposed as GameReport, and player ability graphs are drawn on an off-screen
' canvas and embedded inline as base64 PNG data.
Option Explicit On
Imports System.ComponentModel 'InotifyPropertyChanged
Imports System.Collections.ObjectModel
Imports System.Collections.Generic
Imports System.Windows
Imports System.IO
Imports System.Text


Public Class ReportingClass
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Raised only by the ReportOnPlayer setter and by SetupActivePlayers; no other property
    ''' announces changes.
    ''' </summary>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Private Sub NotifyPropertyChanged(ByVal info As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
    End Sub

    ''' <summary>
    ''' Source of players, sessions, games, tournament settings, the report message and the graph
    ''' period; set once by the constructor and read by nearly every method.
    ''' </summary>
    Private Opt As OptionsClass
    ''' <summary>
    ''' Both the graph helper and its canvas are replaced on every GetAbilityGraph call, so they
    ''' only hold the most recent player's graph.
    ''' </summary>
    Private Ability As AbilityCanvasClass
    Private AbilityCanvas As Controls.Canvas
    Private ImageHelper As ImageHelperClass = New ImageHelperClass
    ''' <summary>
    ''' Empty until Clear(font) sets it. ResetReport starts each new body with this text, so the
    ''' chosen font carries over to every later report until Clear() empties it again.
    ''' </summary>
    Private FontStyle As String = ""
    Private Const Comma As Char = ","c

    ''' <summary>
    ''' Created by the constructor and replaced by ResetReport, so text appended before a
    ''' Create*Report call is discarded.
    ''' </summary>
    Private BodyBuilder As StringBuilder
    ''' <summary>
    ''' Read only by CreatePlayerReport for the subject line, so it must be set before that call.
    ''' </summary>
    Private DatesPlayedValue As String = ""

    ''' <summary>
    ''' Replaced by every games report or games section; GameReport returns whichever was built
    ''' last.
    ''' </summary>
    Private GameBuilder As StringBuilder = New StringBuilder

    ''' <summary>
    ''' ResetReport swaps in a new list, so a caller holding the list from LinkedResources keeps the
    ''' old one.
    ''' </summary>
    Private LinkedImages As List(Of Net.Mail.LinkedResource) = New List(Of Net.Mail.LinkedResource)
    Private SubjectValue As String = ""
    Private ActivePlayersValue As ObservableCollection(Of PlayerClass) = New ObservableCollection(Of PlayerClass)
    Private ReportOnPlayerValue As PlayerClass

    ''' <summary>
    ''' Returns everything appended since the last reset or clear, whether or not a report has
    ''' finished.
    ''' </summary>
    Public ReadOnly Property Body() As String
        Get
            Body = BodyBuilder.ToString
        End Get
    End Property

    Public Property DatesPlayed() As String
        Set(ByVal value As String)
            DatesPlayedValue = value
        End Set
        Get
            DatesPlayed = DatesPlayedValue
        End Get
    End Property

    Public ReadOnly Property GameReport() As String
        Get
            GameReport = GameBuilder.ToString
        End Get
    End Property

    ''' <summary>
    ''' Returns the live list rather than a copy.
    ''' </summary>
    Public ReadOnly Property LinkedResources() As List(Of Net.Mail.LinkedResource)
        Get
            LinkedResources = LinkedImages
        End Get
    End Property

    Public Property Subject() As String
        Set(ByVal value As String)
            SubjectValue = value
        End Set
        Get
            Subject = SubjectValue
        End Get
    End Property

    ''' <summary>
    ''' Filled once in the constructor; players activated or deactivated later are not reflected
    ''' here.
    ''' </summary>
    Public ReadOnly Property ActivePlayers() As ObservableCollection(Of PlayerClass)
        Get
            ActivePlayers = ActivePlayersValue
        End Get
    End Property

    ''' <summary>
    ''' The Player and Ability sections read this value, so it must be set before AddSection is
    ''' called with either name.
    ''' </summary>
    Public Property ReportOnPlayer() As GameOn.PlayerClass
        Set(ByVal value As PlayerClass)
            ReportOnPlayerValue = value
            NotifyPropertyChanged("ReportOnPlayer")
        End Set
        Get
            ReportOnPlayer = ReportOnPlayerValue
        End Get
    End Property

    ''' <summary>
    ''' Builds a new collection on every read by splitting GetSectionNames at commas, giving seven
    ''' entries; changes made to a returned collection are not kept.
    ''' </summary>
    Public ReadOnly Property SectionNames() As ObservableCollection(Of String)
        Get
            Dim Names As ObservableCollection(Of String) = New ObservableCollection(Of String)
            Dim ThisList As String() = Split(Me.GetSectionNames(), Comma)
            For Each Name As String In ThisList
                Names.Add(Name)
            Next
            SectionNames = Names
        End Get
    End Property

    ''' <summary>
    ''' Opt must be assigned before SetupActivePlayers, which reads Opt.Players. BodyBuilder is
    ''' created here so that AddTitle and the sections can be used before any reset.
    ''' </summary>
    Public Sub New(ByRef TheseOptions As OptionsClass)

        Opt = TheseOptions
        SetupActivePlayers()
        BodyBuilder = New StringBuilder
    End Sub
    ''' <summary>
    ''' The title is an h1 followed by two line breaks, appended to whatever the body already holds.
    ''' </summary>
    Public Sub AddTitle(ByVal Title As String)
        BodyBuilder.AppendLine(GetReportTitle(Title))
    End Sub
    ''' <summary>
    ''' Also forgets the font, so later resets start with an empty body.
    ''' </summary>
    Public Sub Clear()
        BodyBuilder.Clear()
        FontStyle = ""
    End Sub

    ''' <summary>
    ''' The style block is appended now and also kept for later resets. For example, "Arial" gives
    ''' &lt;style&gt; body { font-family: 'Arial'; } &lt;/style&gt;.
    ''' </summary>
    Public Sub Clear(ByVal ThisFont As String)
        BodyBuilder.Clear()
        FontStyle = "<style> body { font-family: '" + ThisFont + "'; } </style>"
        BodyBuilder.AppendLine(FontStyle)
    End Sub

    Public Sub CreateGamesReport(ByVal ThisDate As Date)
        CreateGamesReport(Opt.GetGamesPlayedOn(ThisDate))
    End Sub

    ''' <summary>
    ''' Writes only to GameBuilder and leaves the body unchanged; the caller must append GameReport
    ''' itself, as CreateManagerReport does. Games are written as li items with no enclosing list
    ''' element, and an empty list gives a "No games played" paragraph.
    ''' </summary>
    Public Sub CreateGamesReport(ByVal TheseGames As List(Of GameClass))
        GameBuilder = New StringBuilder(GetSectionHeader("Games Report"))
        If TheseGames.Count = 0 Then
            GameBuilder.AppendLine(GetParagraph("No games played"))
        Else
            For Each Game As GameClass In TheseGames
                GameBuilder.AppendLine("<li>" + Game.ToString + "</li>")
            Next
        End If
        GameBuilder.AppendLine()
        GameBuilder.AppendLine()
    End Sub

    Public Sub CreateManagerReport()
        ' Sessions are searched from the newest back for the first one with players, and Nothing
        ' is returned when none has any; the report is then for today.
        Dim ThisSession As SessionClass = GetLastUsedSession()
        CreateManagerReport(If(ThisSession Is Nothing, Today, ThisSession.SessionDate))
    End Sub

    ''' <summary>
    ''' Sections are added in a fixed order: title, attendance, ranking, games, team photos and then
    ''' every active player. Attendance comes from the last session with players, whatever ThisDate
    ''' is; only the games list and the subject use ThisDate.
    ''' </summary>
    Public Sub CreateManagerReport(ByVal ThisDate As Date)
        ResetReport()
        SubjectValue = "Manager Report: " & ThisDate.ToLongDateString
        BodyBuilder.AppendLine(GetReportTitle("Manager Report"))
        AddAttendanceSection()
        AddPlayerRankingSection()
        CreateGamesReport(ThisDate)
        ' Must come after CreateGamesReport, because GameReport reads the GameBuilder that call
        ' has just replaced.
        BodyBuilder.Append(GameReport)
        AddTeamPhotosSection()
        AddActivePlayersSection()
    End Sub

    ''' <summary>
    ''' Returns True only when the player has both an email and a non-empty ReportOn list. Splitting
    ''' a non-empty string always yields at least one entry, so the loop then runs at least once.
    ''' The subject is set even when False is returned, and the body then holds only the font style.
    ''' For example, ReportOn "Player,Teams" gives the message, this player's graph section and the
    ''' team list.
    ''' </summary>
    Public Function CreatePlayerReport(ByRef Player As PlayerClass) As Boolean
        Dim Response As Boolean = False
        ResetReport()
        SubjectValue = "Player Report for " + Player.PlayName + ": " + DatesPlayed
        If Player.Email <> "" Then
            If Player.ReportOn <> "" Then
                ' Set before the sections run so that a Player or Ability entry reports on this
                ' player; it also raises PropertyChanged.
                ReportOnPlayer = Player
                Dim SectionsToReport As String() = Split(Player.ReportOn, Comma)
                BodyBuilder.Append(GetReportMessage(Player))
                For Each Section As String In SectionsToReport
                    Response = True
                    AddSection(Section)
                Next
            End If
        End If
        CreatePlayerReport = Response
    End Function

    ''' <summary>
    ''' Each name matches a case in AddSection; SectionNames splits this string at commas.
    ''' </summary>
    Public Function GetSectionNames() As String
        GetSectionNames = "ActivePlayers,Attendance,Games,Player,PlayerRanking,Teams,TeamPhotos"
    End Function

    'Only one player section can be used per report.
    Public Sub AddSection(ByVal SectionName As String)
        ' Names are compared as given. "Game" and "Ability" are accepted as aliases, and anything
        ' else, such as an entry with a space left after its comma, yields an "Unknown section"
        ' header instead of an error.
        Select Case SectionName
            Case "ActivePlayers"
                AddActivePlayersSection()
            Case "Attendance"
                AddAttendanceSection()
            Case "Games", "Game"
                AddGamesSection()
            Case "Player", "Ability"
                AddPlayerSection(ReportOnPlayer)
            Case "PlayerRanking"
                AddPlayerRankingSection()
            Case "Teams"
                AddTeamsSection()
            Case "TeamPhotos"
                AddTeamPhotosSection()
            Case Else
                BodyBuilder.AppendLine(GetSectionHeader("Unknown section " + SectionName))
        End Select
    End Sub
    ''' <summary>
    ''' Renders one ability graph for each active player, so the cost grows with the number of
    ''' active players.
    ''' </summary>
    Public Sub AddActivePlayersSection()
        BodyBuilder.AppendLine(GetSectionHeader("Player Reports"))
        For Each Player As PlayerClass In Opt.Players
            If Player.Active Then
                AddPlayerSection(Player)
            End If
        Next
    End Sub
    ''' <summary>
    ''' Uses the most recent session that has players; when none has any, a "not available" header
    ''' is written.
    ''' </summary>
    Public Sub AddAttendanceSection()
        Dim ThisSession As SessionClass = GetLastUsedSession()
        AddAttendanceSection(ThisSession)
    End Sub
    Public Sub AddAttendanceSection(ByRef ThisSession As SessionClass)
        If ThisSession Is Nothing Then
            BodyBuilder.AppendLine(GetSectionHeader("No attendance report available"))
        Else
            BodyBuilder.AppendLine(ThisSession.ToHTML)
        End If
    End Sub

    ''' <summary>
    ''' The games are whatever Opt.GetGamesPlayedOn returns without a date argument.
    ''' </summary>
    Public Sub AddGamesSection()
        Dim TheseGames As List(Of GameClass) = Opt.GetGamesPlayedOn()
        AddGamesSection(TheseGames)
    End Sub

    Public Sub AddGamesSection(ByVal ThisDate As Date)
        Dim TheseGames As List(Of GameClass) = Opt.GetGamesPlayedOn(ThisDate)
        AddGamesSection(TheseGames)
    End Sub

    ''' <summary>
    ''' Unlike CreateGamesReport, this version adds a count line and appends the result to the body;
    ''' it also replaces GameBuilder, so GameReport matches it. Three games give "Total of 3
    ''' played." followed by three li items.
    ''' </summary>
    Public Sub AddGamesSection(ByVal TheseGames As List(Of GameClass))
        GameBuilder = New StringBuilder(GetSectionHeader("Games Report"))
        GameBuilder.AppendLine()
        If TheseGames.Count > 0 Then
            GameBuilder.AppendLine("Total of " + CStr(TheseGames.Count) + " played.")
            For Each Game As GameClass In TheseGames
                GameBuilder.AppendLine("<li>" + Game.ToString + "</li>")
            Next
        Else
            GameBuilder.AppendLine("No games played.")
        End If
        GameBuilder.AppendLine()
        GameBuilder.AppendLine()
        BodyBuilder.AppendLine(GameBuilder.ToString)
    End Sub

    ''' <summary>
    ''' Keeps the order returned by Opt.RankPlayers. Players with no games are numbered separately
    ''' in a second table under "Not played yet". For example, A with 5 games, B with 0 and C with 2
    ''' give A rank 1, C rank 2 and B ungraded 1. The HTML is appended to the body and also
    ''' returned.
    ''' </summary>
    Public Function AddPlayerRankingSection() As String
        Dim ReportBuilder As StringBuilder = New StringBuilder(GetSectionHeader("Player Ranking"))
        Dim UngradedBuilder As StringBuilder = New StringBuilder(GetHeader3("Not played yet"))
        Dim Rank As Integer = 0
        Dim UnGraded As Integer = 0
        Dim SingleRank As String
        Dim Points As String
        Dim PlayerName As String
        Dim Layout As String
        Dim ThisRanking As List(Of PlayerClass) = Opt.RankPlayers()
        ' In tournament mode the points column shows tournament points, as whole numbers when
        ' RoundPoints is set and to two decimals otherwise; outside tournament mode it shows
        ' ability to two decimals.
        If Opt.Tourney.Active Then
            ReportBuilder.AppendLine("<p>Ranked by Tournament Points</p>")
        Else
            ReportBuilder.AppendLine("<p>Ranked by Ability</p>")
        End If
        ReportBuilder.AppendLine()
        Layout = "<tr> <th style='width:10%'>Rank</th> <th style='width:20%'>Points</th> <th>Played</th> <th>Grade</th> <th style='text-align:left;padding:0 15px'>Player</th> </tr>"
        ReportBuilder.AppendLine("<table style='text-align:right'>")
        ReportBuilder.AppendLine(Layout)
        UngradedBuilder.AppendLine("<table style='text-align:right'>")
        UngradedBuilder.AppendLine(Layout)
        For Each Player As PlayerClass In ThisRanking
            PlayerName = Player.FirstName + " " + Player.LastName
            If Opt.Tourney.Active Then
                If Opt.Tourney.RoundPoints Then
                    Points = Player.Tourney.ToString("N0")
                Else
                    Points = Player.Tourney.ToString("N2")
                End If
            Else
                Points = Player.Ability.ToString("N2")
            End If
            If Player.GamesPlayed = 0 Then
                UnGraded += 1
                SingleRank = String.Format("  <tr> <td>{0}</td> <td>{1}</td> <td>{2}</td> <td>{3}</td> <td style='text-align:left'>{4}</td> </tr>",
                    UnGraded, Points, Player.GamesPlayed, Player.Grade, PlayerName)
                UngradedBuilder.AppendLine(SingleRank)
            Else
                Rank += 1
                SingleRank = String.Format("  <tr> <td>{0}</td> <td>{1}</td> <td>{2}</td> <td>{3}</td> <td style='text-align:left;padding:0 15px'>{4}</td> </tr>",
                    Rank, Points, Player.GamesPlayed, Player.Grade, PlayerName)
                ReportBuilder.AppendLine(SingleRank)
            End If
        Next
        ReportBuilder.AppendLine("</table>")
        ' The ungraded table is closed and added only when at least one player has no games;
        ' otherwise its header is discarded.
        If UnGraded > 0 Then
            ReportBuilder.AppendLine()
            UngradedBuilder.AppendLine("</table>")
            ReportBuilder.Append(UngradedBuilder.ToString)
        End If
        BodyBuilder.Append(ReportBuilder.ToString)
        AddPlayerRankingSection = ReportBuilder.ToString
    End Function

    ''' <summary>
    ''' A missing player gives a placeholder heading instead of an error, which is what a Player
    ''' section gets when ReportOnPlayer was never set.
    ''' </summary>
    Public Sub AddPlayerSection(ByRef Player As PlayerClass)
        If Player Is Nothing Then
            BodyBuilder.AppendLine("<p></p>")
            BodyBuilder.AppendLine("<h3>No Player selected</h3>")
            Exit Sub
        End If
        GetUniqueContentID(Player.PlayName)
        ' The graph stream is converted to base64 and embedded as a data URI, so the image travels
        ' inside the HTML and not as an attachment.
        Dim ThisGraph As MemoryStream = GetAbilityGraph(Player)
        Dim GraphLink As String = ImageHelper.ToBase64String(ThisGraph)
        BodyBuilder.AppendLine("<p></p>")
        BodyBuilder.AppendLine("<h3>Player: " + Player.FirstName + " " + Player.LastName + "</h3>")
        BodyBuilder.AppendLine("<p>" & GetTeamOfPlayer(Player) & GetPlayerStats(Player, ". ") & "</p>")
        BodyBuilder.AppendLine("<img src='data:image/png;base64," + GraphLink + "'>")
        BodyBuilder.AppendLine()
    End Sub

    ''' <summary>
    ''' Writes the session's own HTML, or a "not available" header when the session is missing,
    ''' followed by two blank lines. No AddSection name leads here.
    ''' </summary>
    Public Sub AddSessionSection(ByVal ThisSession As SessionClass)
        If ThisSession Is Nothing Then
            BodyBuilder.AppendLine(GetSectionHeader("No register for this session available"))
        Else
            BodyBuilder.AppendLine(ThisSession.ToHTML)
        End If
        BodyBuilder.AppendLine()
        BodyBuilder.AppendLine()
    End Sub

    ''' <summary>
    ''' Teams come from active players only, so the count in the header excludes teams whose players
    ''' are all inactive.
    ''' </summary>
    Public Sub AddTeamsSection()
        Dim TeamNames As List(Of String) = GetTeamsList()
        BodyBuilder.AppendLine(GetSectionHeader("Team Section (" + CStr(TeamNames.Count) + " teams)"))
        BodyBuilder.AppendLine()
        For Each TeamName As String In TeamNames
            BodyBuilder.AppendLine(AddTeamArea(TeamName))
        Next
    End Sub

    ''' <summary>
    ''' Generates a photo head shot for each player rather than a text list in the report area.
    ''' </summary>
    Public Sub AddTeamPhotosSection()
        Dim TeamNames As List(Of String) = GetTeamsList()
        BodyBuilder.AppendLine(GetSectionHeader("Team Section (" + CStr(TeamNames.Count) + " teams)"))
        BodyBuilder.AppendLine()
        For Each TeamName As String In TeamNames
            BodyBuilder.AppendLine(AddTeamPhotoArea(TeamName))
        Next
    End Sub

    ''' <summary>
    ''' Builds a two-row table with captains first: the first row shows each player's Photo, used
    ''' directly as base64 PNG data, and the second shows the name, with " (C)" for a captain, and
    ''' the stats. Abilities of 10, 12 and 14 give an average of 12.0.
    ''' </summary>
    Private Function AddTeamPhotoArea(ByVal TeamName As String) As String
        Dim AverageAbility As Double = 0.0
        Dim ThisStats As StringBuilder = New StringBuilder("<h3>Team: " + TeamName + "</h3>")
        Dim ThesePlayers As List(Of PlayerClass) = GetPlayersInTeam(TeamName)
        Dim TeamSize As Integer = ThesePlayers.Count
        ' With no players the average is never computed, so no division by zero occurs.
        If TeamSize = 0 Then
            ThisStats.AppendLine("<p>No players in the team!</p>")
        Else
            For Each TeamPlayer As PlayerClass In ThesePlayers
                AverageAbility += TeamPlayer.Ability
            Next
            AverageAbility = AverageAbility / TeamSize
            ThisStats.AppendLine("<p>" + CStr(TeamSize) + " players in the team with an average ability of " + AverageAbility.ToString("N1") + "</p>")
            ThisStats.AppendLine("<table>")
            ThisStats.AppendLine("<tr>")
            For Each TeamPlayer As PlayerClass In ThesePlayers
                ThisStats.AppendLine("<td><img src='data:image/png;base64," + TeamPlayer.Photo + "'></td>")
            Next
            ThisStats.AppendLine("</tr>")
            Dim IsCaptain As String
            ThisStats.AppendLine("<tr>")
            For Each TeamPlayer As PlayerClass In ThesePlayers
                If TeamPlayer.Captain Then
                    IsCaptain = " (C)"
                Else
                    IsCaptain = ""
                End If
                ThisStats.AppendLine("<td><p><b>" + TeamPlayer.FirstName + " " + TeamPlayer.LastName + IsCaptain + "</b><br>")
                ThisStats.AppendLine(GetPlayerStats(TeamPlayer, "<br>") + "</p></td>")
            Next
            ThisStats.AppendLine("</tr>")
            ThisStats.AppendLine("</table>")
        End If
        Return ThisStats.ToString
    End Function

    ''' <summary>
    ''' The list form of the team area: one li per player with stats, then the size and average
    ''' ability in bold after the list.
    ''' </summary>
    Private Function AddTeamArea(ByVal TeamName As String) As String
        Dim AverageAbility As Double = 0.0
        Dim IsCaptain As String
        Dim ThisStats As StringBuilder = New StringBuilder("<h3>Team: " + TeamName + "</h3>")
        Dim ThesePlayers As List(Of PlayerClass) = GetPlayersInTeam(TeamName)
        Dim TeamSize As Integer = ThesePlayers.Count
        If TeamSize = 0 Then
            ThisStats.AppendLine("<p>No players in the team!</p>")
        Else
            ThisStats.AppendLine("")
            For Each TeamPlayer As PlayerClass In ThesePlayers
                AverageAbility += TeamPlayer.Ability
                If TeamPlayer.Captain Then
                    IsCaptain = " (Captain)"
                Else
                    IsCaptain = ""
                End If
                ThisStats.AppendLine("<li>" + TeamPlayer.FirstName + " " + TeamPlayer.LastName + IsCaptain +
                                     ":  " + GetPlayerStats(TeamPlayer, ". ") + "</li>")
            Next
            AverageAbility = AverageAbility / TeamSize
            ThisStats.AppendLine("<p><b>" + CStr(TeamSize) + " players in the team with an average ability of " + AverageAbility.ToString("N1") + "</b></p>")
        End If
        Return ThisStats.ToString
    End Function

    ''' <summary>
    ''' Starts the body with the saved font style, replaces the linked image list and blanks the
    ''' subject. GameBuilder is left unchanged.
    ''' </summary>
    Private Sub ResetReport()
        BodyBuilder = New StringBuilder(FontStyle)
        LinkedImages = New List(Of Net.Mail.LinkedResource)
        SubjectValue = ""
    End Sub
    ''' <summary>
    ''' Walks from the last index down, taking later entries as newer. With three sessions where
    ''' only the last one is empty, the one at index 1 is returned; with no sessions, Nothing is
    ''' returned.
    ''' </summary>
    Private Function GetLastUsedSession() As SessionClass
        Dim i As Integer = Opt.Sessions.Count
        While i > 0
            i -= 1
            If Opt.Sessions.Item(i).PlayerList.Count > 0 Then Return Opt.Sessions.Item(i)
        End While
        Return Nothing
    End Function

    ''' <summary>
    ''' The Static counter lives as long as this instance and increases on every call, so each tag
    ''' gets its own ID. A first call with "Jo Smith" gives "Content1_Jo_Smith", with spaces turned
    ''' into underscores.
    ''' </summary>
    Private Function GetUniqueContentID(ByVal Tag As String) As String
        Static ContentID As Integer = 0
        ContentID += 1
        Return ("Content" + ContentID.ToString + "_" + Tag).Replace(" ", "_")
    End Function

    ''' <summary>
    ''' Recounts wins and losses over every game in Opt.Games; a game the player was in but did not
    ''' win counts as a loss. Stored counts that differ are overwritten. Returns "True" when both
    ''' counts already matched and "False" otherwise.
    ''' </summary>
    Private Function CheckGamesPlayed(ByRef Player As PlayerClass) As String
        Dim GamesWon As Integer = 0
        Dim GamesLost As Integer = 0
        Dim AllGood As Boolean = True

        For Each Game As GameClass In Opt.Games
            If Game.PlayedIn(Player.PlayerID) Then
                If Game.WonThisGame(Player.PlayerID) Then
                    GamesWon += 1
                Else
                    GamesLost += 1
                End If
            End If
        Next
        If Player.GamesWon <> GamesWon Then
            AllGood = False
            Player.GamesWon = GamesWon
        End If
        If Player.GamesLost <> GamesLost Then
            AllGood = False
            Player.GamesLost = GamesLost
        End If
        CheckGamesPlayed = CStr(AllGood)
    End Function

    ''' <summary>
    ''' Gives the distinct, non-empty team names of active players, sorted.
    ''' </summary>
    Private Function GetTeamsList() As List(Of String)
        Dim Response As List(Of String) = New List(Of String)
        For Each TeamPlayer As PlayerClass In Opt.Players
            If TeamPlayer.Active Then
                If TeamPlayer.Team <> "" Then
                    If Not Response.Contains(TeamPlayer.Team) Then
                        Response.Add(TeamPlayer.Team)
                    End If
                End If
            End If
        Next TeamPlayer
        Response.Sort()
        GetTeamsList = Response
    End Function

    ''' <summary>
    ''' Each call builds a new 800 by 400 canvas and graph helper. The start date is
    ''' ReportGraphPeriod months before today, so a period of 6 shows about the last six months.
    ''' </summary>
    Private Function GetAbilityGraph(ByVal Player As PlayerClass) As MemoryStream

        AbilityCanvas = New Controls.Canvas
        AbilityCanvas.Width = 800
        AbilityCanvas.Height = 400
        Ability = New AbilityCanvasClass(Opt, AbilityCanvas)
        Dim FromDate As Date = Today.AddMonths(-Opt.ReportGraphPeriod)
        Ability.ShowAbility(Player.PlayerID, 24, FromDate)
        GetAbilityGraph = Ability.GetImage

    End Function

    ''' <summary>
    ''' Captains are inserted at the front, so with several captains they appear in reverse order of
    ''' Opt.Players; other players keep their order.
    ''' </summary>
    Private Function GetPlayersInTeam(ByVal TeamName As String) As List(Of PlayerClass)
        Dim Response As List(Of PlayerClass) = New List(Of PlayerClass)
        For Each Player As PlayerClass In Opt.Players
            If Player.Active Then
                If Player.Team = TeamName Then
                    If Player.Captain Then
                        Response.Insert(0, Player)
                    Else
                        Response.Add(Player)
                    End If
                End If
            End If
        Next Player
        GetPlayersInTeam = Response
    End Function

    ''' <summary>
    ''' The result ends with a full stop and two spaces so that the stats text can follow it
    ''' directly.
    ''' </summary>
    Private Function GetTeamOfPlayer(ByRef Player As PlayerClass)
        Dim ThisCaptain As String = ""
        If Player.Team = "" Then
            GetTeamOfPlayer = "No Team.  "
        Else
            If Player.Captain Then
                ThisCaptain = " (Captain)"
            End If
            GetTeamOfPlayer = "Team: " + Player.Team + ThisCaptain + ".  "
        End If
    End Function

    ''' <summary>
    ''' Every item is followed by the separator, so "&lt;br&gt;" gives one item per line. The
    ''' no-games branch adds a second separator so that it takes as many lines as the won and
    ''' win-rate pair. Points here are ability rounded to a whole number.
    ''' </summary>
    Private Function GetPlayerStats(ByRef Player As PlayerClass,
                                    ByVal Separator As String) As String
        Dim Response As String = ""
        If Player.HasPartner Then
            Response = Response + "Partnered with " + Player.Partner + Separator
        Else
            Response = Response + "No partner" + Separator
        End If
        Response = Response + "Points=" + Player.Ability.ToString("N0") + Separator
        Response = Response + "Grade=[" + Player.Grade + "]" + Separator
        ' Games played here is won plus lost, not the GamesPlayed property that the ranking uses.
        ' For example, 3 won and 1 lost give "Won 3 from 4" and a win rate of 75.0%, formatted by
        ' the current culture.
        Dim GamesPlayed As Integer = Player.GamesLost + Player.GamesWon
        If GamesPlayed = 0 Then
            Response = Response + "No games played" + Separator
            Response = Response + Separator
        Else
            Dim WinRate As Double = Player.GamesWon / GamesPlayed
            Response = Response + "Won " + CStr(Player.GamesWon) + " from " + CStr(GamesPlayed) + Separator
            Response = Response + "Win rate " + WinRate.ToString("P1") + Separator
        End If
        Return Response
    End Function

    ''' <summary>
    ''' Substitutes the bracketed placeholders, spelled exactly as written here, with the player's
    ''' values. Double quotes and ampersands are removed after substitution, so they are also
    ''' stripped from names. Each CRLF becomes a &lt;br&gt; so that line breaks survive in HTML.
    ''' </summary>
    Private Function GetReportMessage(ByVal Player As PlayerClass) As String
        Dim Msg As String = Opt.ReportMessage
        Msg = Replace(Msg, "[Ability]", CStr(Player.Ability))
        Msg = Replace(Msg, "[Firstname]", Player.FirstName)
        Msg = Replace(Msg, "[LastName]", Player.LastName)
        Msg = Replace(Msg, "[PlayName]", Player.PlayName)
        Msg = Replace(Msg, "[GamesLost]", CStr(Player.GamesLost))
        Msg = Replace(Msg, "[GamesWon]", CStr(Player.GamesWon))
        Msg = Replace(Msg, """", "")  'No double Quotes getting through to the screen.
        Msg = Replace(Msg, "&", "")   'No ampersands need to appear on the email.
        Msg = Replace(Msg, vbCrLf, "<br>" + vbCrLf)
        Return "<p>" + Msg + "</p>"
    End Function

    ''' <summary>
    ''' Title and header helpers add two line breaks after the tag, which keeps the raw HTML
    ''' readable.
    ''' </summary>
    Private Function GetReportTitle(ByVal ReportTitle As String) As String
        Return "<h1>" + ReportTitle + "</h1>" + vbCrLf + vbCrLf
    End Function
    Private Function GetSectionHeader(ByVal Name As String) As String
        Return "<h2>" + Name + "</h2>" + vbCrLf + vbCrLf
    End Function
    Private Function GetHeader3(ByVal Name As String) As String
        Return "<h3>" + Name + "</h3>" + vbCrLf + vbCrLf
    End Function
    Private Function GetParagraph(ByVal ThisText As String) As String
        Return "<p>" + ThisText + "</p>"
    End Function

    ''' <summary>
    ''' Takes a snapshot of the currently active players, then notifies any bindings to
    ''' ActivePlayers.
    ''' </summary>
    Private Sub SetupActivePlayers()
        ActivePlayersValue.Clear()
        For Each Player As PlayerClass In Opt.Players
            If Player.Active Then
                ActivePlayersValue.Add(Player)
            End If
        Next
        NotifyPropertyChanged("ActivePlayers")
    End Sub

End Class
