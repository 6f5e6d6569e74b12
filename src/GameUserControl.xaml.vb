Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Animation

Public Class GameUserControl

#Region " Constructor "

    ''' <summary>
    ''' Opt is kept, so deletions from Opt.Games are seen by every holder of the same options
    ''' object.
    ''' </summary>
    Public Sub New(ByRef TheseOptions As OptionsClass)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        NormalTextBrush = GamesListBox.Foreground
        Opt = TheseOptions
        Reporting = New ReportingClass(Opt)

        ' FilterGames reads the current player and date selections, so the lists must be filled
        ' and selected before the games are filtered. SelectAll here starts with every player
        ' included.
        RefreshPlayerList()         ' <== Needed to preserve selected players
        ExtractGameDates()
        RefreshDatesList()

        FilterGames()
        RefreshGamesList()

    End Sub

#End Region    ' Constructor

#Region " Properties "

    Public ReadOnly Property QueueCount() As Integer
        Get
            ' SendMail is Nothing until the first report send runs SetupMail.
            If SendMail Is Nothing Then Return 0
            Return SendMail.QueueCount
        End Get
    End Property

    Public ReadOnly Property IsStillSending() As Boolean
        Get
            If SendMail Is Nothing Then
                Return False
            Else
                Return SendMail.IsStillSending
            End If
        End Get
    End Property

#End Region    ' Properties

#Region " Class GameDateClass "

Public Class GameDateClass
    Public DateOnly As DateTime
    Public GameCount As Integer
    Public Sub IncrementCount()
        GameCount += 1
    End Sub
    Public Sub New(ThisDate As DateTime)
        DateOnly = ThisDate
        ' Starts at 1, because an entry is made on the first game found for its date. ToString
        ' gives the short date and then "  (3)" for three games.
        GameCount = 1
    End Sub
    Public Overrides Function ToString() As String
        Return DateOnly.ToShortDateString & "  (" & GameCount.ToString & ")"
    End Function
End Class

#End Region    ' Class GameDateClass

#Region " Class Data "

    Private Opt As OptionsClass
    Private Reporting As ReportingClass
    Private GameDates As List(Of Date)
    Private GamesFound As List(Of GameClass)
    Private SelectedPlayerID As New List(Of Integer)
    Private ListX As New ListXClass

    Private NormalTextBrush As SolidColorBrush
    Private MarkedForDeleteBrush As Object = New SolidColorBrush(Colors.Red)
    Private GameToDelete As GameClass = Nothing
    Private SendMail As SendMailClass
    Private AbilityCanvas As Canvas       ' NOT needed for this form, but............
    Private Ability As AbilityCanvasClass


#End Region    ' Class Data

#Region " Main Public Methods "

    Public Sub RefreshPlayerList()

        ' Clearing ItemsSource first makes the ListBox rebind even when the same Opt.Players list
        ' is assigned again.
        PlayersListBox.ItemsSource = Nothing
        PlayersListBox.ItemsSource = Opt.Players
        PlayersListBox.SelectAll()

    End Sub

    Public Sub CheckAddToday()

        ' A new game was just created, so check to see
        ' if we need to add to the dates in the DatesListBox.
        ' NOTE: This is not called for modified games.

        Dim TodayDate As DateTime = DateTime.Now.Date

        ' Today is appended at the end, so RefreshDatesList selects it. The earlier date selection
        ' is replaced.
        If GameDates.Contains(TodayDate) = False Then
            GameDates.Add(TodayDate)
        End If

        ' Refresh the dates list.
        RefreshDatesList()

    End Sub

#End Region

#Region " Private Methods "

    Private Sub ClearMarkedForDelete()

        ' Action: If a game is marked for deletion, then clear the deletion mark.

        ' Make sure at least one game was marked.
        If GameToDelete Is Nothing Then Exit Sub

        ' Get the ListBoxItem of the marked game.
        Dim OldMarkedListBoxItem As ListBoxItem = GamesListBox.ItemContainerGenerator.ContainerFromItem(GameToDelete)

        ' Make sure it is still available.
        ' NOTE: The marked item will dissappear if any of
        ' the filters are changed in the user controls.
        If OldMarkedListBoxItem IsNot Nothing Then

            ' Set the color back.
            OldMarkedListBoxItem.Foreground = NormalTextBrush

        End If

        ' Set the old marked game to nothing to show that none is marked now.
        GameToDelete = Nothing

    End Sub

    Private Function DeleteGame() As Boolean

        ' Action: Process a marked game to delete.

        ' Make sure something is selected.
        If GamesListBox.SelectedIndex >= 0 Then

            ' Get the selected game.
            Dim Game As GameClass = GamesListBox.SelectedItem

            ' Get the ListBoxItem from the game.
            Dim ListBoxItem As ListBoxItem = GamesListBox.ItemContainerGenerator.ContainerFromItem(Game)

            ' Is this the first time a game was marked.
            If GameToDelete Is Nothing Then

                ' Yes, change the color to show that the game is marked for deletion.
                ListBoxItem.Foreground = MarkedForDeleteBrush

                ' Mark as the game to delete.
                GameToDelete = Game

            Else

                ' No this is the second time.
                ' Now delete the game if it is still in the list of games.
                If Opt.Games.Contains(GameToDelete) = True Then

                    ' Yes, delete the game.
                    Opt.Games.Remove(GameToDelete)

                    ' A date with no game left leaves the dates list.
                    If Not Opt.Games.Exists(Function(G) G.GameDate.Date = GameToDelete.GameDate.Date) Then
                        GameDates.Remove(GameToDelete.GameDate.Date)
                        RefreshDatesList()
                    End If

                    ' Set the deleted game to nothing to show that nothing is marked now.
                    GameToDelete = Nothing

                    ' Refresh the game list.
                    FilterGames()
                    RefreshGamesList()

                    Return True     ' <== Signal to MainWindow.xaml.vb to regenerate reports.

                End If

            End If

        End If

        ' If we got here, then no game was found or the game was not marked for delete or the marked game is gone.
        Return False

    End Function

    ''' <summary>
    ''' Dates keep the order of Opt.Games, not sorted order. Games on the same day share one entry.
    ''' </summary>
    Private Function ExtractGameDates() As Integer

        GameDates = New List(Of Date)
        Dim ThisDate As Date

        ' Populate the list of GameDates
        For Each Game As GameClass In Opt.Games

            ' Does this game have a date that is already in the list?
            ThisDate = Game.GameDate.Date
            If GameDates.Contains(ThisDate) = False Then

                ' No, so add it to the list.
                GameDates.Add(ThisDate)

            End If
        Next

        Return GameDates.Count

    End Function

    ''' <summary>
    ''' A game is kept only if its date is selected and at least one selected player is on either
    ''' team. An empty date or player selection gives an empty list.
    ''' </summary>
    Private Function FilterGames() As Integer

        ' Populate the list of GamesFound which are filterted
        ' by the selected dates and players.

        GamesFound = New List(Of GameClass)

        ' Get the selected PlayerIDs.
        SelectedPlayerID = GetSelectedPlayerID()

        ' Gather all games with one of the selected dates and one
        ' of the selected players.
        For Each Game As GameClass In Opt.Games

            ' Is this game's date selected.
            If IsDateFound(Game) Then

                ' Is at least one of the selected players in this game.
                If IsPlayerFound(Game) Then

                    ' Add this game.
                    GamesFound.Add(Game)

                End If

            End If

        Next

        Return GamesFound.Count

    End Function

    Private Function GetSelectedPlayerID() As List(Of Integer)

        Dim PlayerIDs As New List(Of Integer)
        Dim ThisPlayer As PlayerClass

        ' Each selected item must be a PlayerClass from Opt.Players.
        For Each ThisPlayer In PlayersListBox.SelectedItems
            PlayerIDs.Add(ThisPlayer.PlayerID)
        Next

        Return PlayerIDs

    End Function

    Private Function IsDateFound(ByVal Game As GameClass) As Boolean

        Dim ThisDate As Date = Game.GameDate.Date

        ' Dates are compared by value, and both sides have no time part, so games match on the
        ' calendar day.
        If DatesListBox.SelectedItems.Contains(ThisDate) = True Then
            Return True
        Else
            Return False
        End If

    End Function

    Private Function IsPlayerFound(ByVal Game As GameClass) As Boolean

        ' With no player selected, this returns False for every game, and the games list is empty.
        For Each PlayerID As Integer In SelectedPlayerID

            If Game.TeamAPlayerID.Contains(PlayerID) = True Then
                Return True
            End If

            If Game.TeamBPlayerID.Contains(PlayerID) = True Then
                Return True
            End If

        Next

        Return False

    End Function

    Private Sub RefreshDatesList()

        DatesListBox.ItemStringFormat = System.Globalization.CultureInfo.CurrentUICulture.DateTimeFormat.ShortDatePattern
        DatesListBox.ItemsSource = Nothing
        DatesListBox.ItemsSource = GameDates
        ' Selects only the last entry, which is the last date added, not the latest date. This
        ' fires SelectionChanged, which refilters the games. With no dates, the index is -1 and
        ' nothing is selected.
        DatesListBox.SelectedIndex = DatesListBox.Items.Count - 1

    End Sub

    Private Sub RefreshGamesList()

        GamesListBox.ItemsSource = Nothing
        GamesListBox.ItemsSource = GamesFound
        ' Clearing the selection fires GamesListBox_SelectionChanged, which clears any delete
        ' mark.
        GamesListBox.SelectedIndex = -1

    End Sub

    Private Sub SetToolbarIconSize()

        ' Holds the last size applied. LayoutUpdated runs on every layout pass, and the comparison
        ' keeps the panels from being reset each time.
        Static TriggerIconSize As Double

        Dim NewSize As Double = Opt.GetToolBarIconSize(FontSize)

        If TriggerIconSize <> NewSize Then

            TriggerIconSize = NewSize

            PlayersWrapPanel.ItemHeight = TriggerIconSize
            PlayersWrapPanel.ItemWidth = TriggerIconSize

            DatesWrapPanel.ItemHeight = TriggerIconSize
            DatesWrapPanel.ItemWidth = TriggerIconSize

            GamesWrapPanel.ItemHeight = TriggerIconSize
            GamesWrapPanel.ItemWidth = TriggerIconSize

        End If

    End Sub

    Private Sub SetupMail()

        ' Create the Mail object if it is not already.

        ' Check to see if already created.
        Static IsCreated As Boolean = False
        ' Static is kept per instance, so the mail object is built once per control from the
        ' options read at that moment. Later changes to the sender, password or server are not
        ' picked up. IsCreated is set once the object is built, so if decryption or construction
        ' throws, the next send tries again.
        If IsCreated = True Then Exit Sub

        ' Create an instance of the Jade class.
        Dim Jade As New JadeClass

        ' Decrypt the PW needed for this MailFrom account.
        Dim MailFromPW As String = Jade.DecryptString(Opt.SendMailFromPassword, JadeClass.String_Method.ASCII)

        ' Create the Stylish Email object to email the reports.
        SendMail = New SendMailClass(Opt.SendMailFrom, MailFromPW, Opt.SendMailServer)
        IsCreated = True

    End Sub

    Private Sub SendPlayerReports()

        Dim SendCount As Integer = 0

        ' Setup the SendMail object.
        SetupMail()

        ' Get and set selected dates.
        Reporting.DatesPlayed = GetDatesPlayed()

        ' Create games section of report.
        Reporting.CreateGamesReport(GamesFound)

        ' Create a report for each player.
        For Each ThisPlayer As PlayerClass In Opt.Players

            ' Get this player's report.
            If Reporting.CreatePlayerReport(ThisPlayer) = True Then

                ' Send this player's report.
                SendCount += 1

                SendMail.SendViaQueue(ThisPlayer.Email, Reporting.Subject, Reporting.Body, Reporting.LinkedResources)

            End If
        Next

        If SendCount = 0 Then
            ShowStatusMessage("Sent no reports.", 6)
        Else
            ShowStatusMessage("Sent " & SendCount.ToString & " reports.", 6)
        End If

    End Sub

    Private Sub SendManagerReport()

        ' Setup the SendMail object.
        SetupMail()

        ' Get and set selected dates.
        Reporting.DatesPlayed = GetDatesPlayed()

        ' Create games section of report.
        Reporting.CreateGamesReport(GamesFound)

        ' Create report for entire season.
        Reporting.CreateManagerReport()

        ' Send the report to the manager.
        SendMail.SendViaQueue(Opt.FullReportTo, Reporting.Subject, Reporting.Body, Reporting.LinkedResources)

        ' This message fades in 1 second, against 6 for the player reports.
        ShowStatusMessage("Manager report sent to " & Opt.FullReportTo, 1)

    End Sub

    Private Function GetDatesPlayed() As String

        ' Gives "Games played on d1, d2" in selection order. With no dates selected, it gives "".
        Dim DatesPlayed As String = ""
        For Each ThisDate As Date In DatesListBox.SelectedItems
            If DatesPlayed = "" Then
                DatesPlayed &= "Games played on " & ThisDate.ToShortDateString
            Else
                DatesPlayed &= ", " & ThisDate.ToShortDateString
            End If
        Next

        Return DatesPlayed

    End Function

    ''' <summary>
    ''' Counts games across all of Opt.Games, ignoring the filters. Any played game that is not a
    ''' win counts as lost. The Boolean result becomes "True" when the stored totals were already
    ''' correct.
    ''' </summary>
    Private Function CheckGamesPlayed(ByRef Player As PlayerClass) As String

        ' Count all the games ever played by this player.
        Dim GamesWon As Integer = 0
        Dim GamesLost As Integer = 0
        Dim Unchanged As Boolean = True
        For Each ThisGame As GameClass In Opt.Games

            ' If this player was in this game?
            If ThisGame.PlayedIn(Player.PlayerID) = True Then

                ' Was this team the winner?
                If ThisGame.WonThisGame(Player.PlayerID) = True Then
                    GamesWon += 1
                Else
                    GamesLost += 1
                End If

            End If
        Next

        ' See if there are any changes from the stored values.
        If Player.GamesWon <> GamesWon Then
            Unchanged = False
            Player.GamesWon = GamesWon
        End If

        If Player.GamesLost <> GamesLost Then
            Unchanged = False
            Player.GamesLost = GamesLost
        End If

        Return Unchanged

    End Function

    Private Sub ShowStatusMessage(ByVal Message As String, ByVal FadeOutSeconds As Double)

        Dim StartColor As SolidColorBrush = Me.Foreground
        ' A fresh brush is animated, so the control's own Foreground brush is left unchanged. Each
        ' call replaces the label brush, so a new message starts again at full color.
        Dim NewBrush As SolidColorBrush = New SolidColorBrush
        NewBrush.Color = StartColor.Color
        Dim AniColor As ColorAnimation = New ColorAnimation
        AniColor.From = StartColor.Color
        AniColor.To = Colors.Transparent
        ' For example, 6 gives fully transparent text after 6 seconds, and the text stays
        ' transparent.
        AniColor.Duration = New Duration(TimeSpan.FromSeconds(FadeOutSeconds))

        StatusLabel.Content = Message
        NewBrush.BeginAnimation(SolidColorBrush.ColorProperty, AniColor)
        StatusLabel.Foreground = NewBrush

    End Sub

#End Region    ' Private Methods

#Region " Events "

    Private Sub DatesListBox_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles DatesListBox.SelectionChanged
        FilterGames()
        RefreshGamesList()
    End Sub

    Private Sub PlayersListBox_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles PlayersListBox.SelectionChanged
        FilterGames()
        RefreshGamesList()
    End Sub

    Private Sub SelectAllPlayers_Click(sender As Object, e As RoutedEventArgs) Handles SelectAllPlayers.Click
        PlayersListBox.SelectAll()
    End Sub

    Private Sub SelectNoPlayers_Click(sender As Object, e As RoutedEventArgs) Handles SelectNoPlayers.Click
        PlayersListBox.UnselectAll()
    End Sub

    Private Sub SelectAllDates_Click(sender As Object, e As RoutedEventArgs) Handles SelectAllDates.Click
        DatesListBox.SelectAll()
    End Sub

    Private Sub SelectNoDates_Click(sender As Object, e As RoutedEventArgs) Handles SelectNoDates.Click
        DatesListBox.UnselectAll()
    End Sub

    Private Sub GamesListBox_KeyDown(sender As Object, e As KeyEventArgs) Handles GamesListBox.KeyDown
        Select Case e.Key

            Case Key.Delete
                ' Delete the selected game.
                DeleteGame()

            Case Key.Escape
                ClearMarkedForDelete()

            Case Else

        End Select
    End Sub

    Private Sub GamesListBox_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles GamesListBox.SelectionChanged
        ClearMarkedForDelete()
    End Sub

    Private Sub EmailReports_Click(sender As Object, e As RoutedEventArgs) Handles EmailReports.Click

        ' Send a report to each player.
        SendPlayerReports()

    End Sub

    Private Sub EmailFullReport_Click(sender As Object, e As RoutedEventArgs) Handles EmailFullReport.Click

        ' Send report to manager.
        SendManagerReport()

    End Sub

    Private Sub GameUserControl_LayoutUpdated(sender As Object, e As EventArgs) Handles Me.LayoutUpdated
        ' Size the toolbar icons to 125% of the text font.
        SetToolbarIconSize()
    End Sub

#End Region    ' Events

End Class
