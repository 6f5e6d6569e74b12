' A WPF control that lists the players held in the shared options object beside an embedded
' single-player editor. Selecting a list item shows that player in the editor. Detail edits made
' in the editor re-sort the list and reselect the edited player. Partner edits are mirrored onto
' the partner player. List changes, and changes to the selected player's Active property, are
' reported through PlayerListChanged, and the left column width is saved back to the options.
Imports System
Imports System.Windows
Imports System.Windows.Controls
Imports System.ComponentModel
Imports System.Text
Imports MahApps.Metro.IconPacks

''' <summary>
''' Interaction logic for PlayersUserControl.xaml
''' </summary>
Public Class PlayersUserControl
	Dim Opt As OptionsClass
	WithEvents PlayerControl As PlayerUserControl
	''' <summary>
	''' Declared WithEvents, so each assignment moves the PropertyChanged handler onto the newly
	''' selected player.
	''' </summary>
	WithEvents SelPlayer As PlayerClass
	Public Event PlayerListChanged(ByRef sender As Object)
	Private IconSize As Double

	Sub New(ByRef TheseOptions As OptionsClass)

		' This call is required by the designer.
		InitializeComponent()

		' Add any initialization after the InitializeComponent() call.
		Opt = TheseOptions
		' The editor is built in code because its constructor takes the options object, then
		' placed in row 0, column 2 of PlayersGrid.
		PlayerControl = New PlayerUserControl(Opt)
		PlayerControl.SetValue(Grid.RowProperty, 0)
		PlayerControl.SetValue(Grid.ColumnProperty, 2)
		PlayersGrid.Children.Add(PlayerControl)
		Opt.SetGridSplit(PlayersGrid, Opt.PlayersLeftWidth, 0.2)

		' get notified when column widths are changed
		Dim descriptor As DependencyPropertyDescriptor = DependencyPropertyDescriptor.
            FromProperty(ColumnDefinition.WidthProperty, GetType(ColumnDefinition))
		' Only column 0 is watched, and each width change stores the split through
		' LeftColumn_WidthChanged.
		descriptor.AddValueChanged(PlayersGrid.ColumnDefinitions(0), AddressOf LeftColumn_WidthChanged)

		RefreshPlayerList(Nothing)
	End Sub

	Private Sub AddPlayer()
		' Clearing the selection first runs the selection handler with Nothing before the new
		' player is created and added.
		PlayersListBox.SelectedIndex = -1
		SelPlayer = DirectCast(PlayerControl.AddNewPlayer(), PlayerClass)
		Opt.Players.Add(SelPlayer)
		RefreshPlayerList(SelPlayer)
	End Sub

	Private Sub DeletePlayer()
		If PlayersListBox.SelectedIndex >= 0 Then
			Dim ThisPlayer As PlayerClass = PlayersListBox.SelectedItem

			If MessageBox.Show("Are you sure?", "Delete Player " & ThisPlayer.PlayName, MessageBoxButton.YesNo) = MessageBoxResult.Yes Then

				' The Contains guard means a player already missing from the list is only
				' refreshed, not removed again.
				If Opt.Players.Contains(ThisPlayer) Then Opt.Players.Remove(ThisPlayer)
				RefreshPlayerList(Nothing)

			End If

		End If
	End Sub

	Private Sub RankPlayers()
		Opt.RankPlayers()
		PlayerControl.ShowPlayer(PlayersListBox.SelectedItem)
	End Sub

	Private Sub ExportPlayers()
		' This instance only supplies the header; the loop then reuses the variable, so the copied
		' text is the header plus one line per player in current list order.
		Dim ThisPlayer As New PlayerClass
		Dim ToCSV As New StringBuilder

		ToCSV.AppendLine(ThisPlayer.ToCSVHeader)
		For Each ThisPlayer In Opt.Players
			ToCSV.AppendLine(ThisPlayer.ToCSV)
		Next
		Clipboard.Clear()
		Clipboard.SetText(ToCSV.ToString)

	End Sub

	Private Sub RefreshPlayerList(PlayerChanged As PlayerClass)
		BubbleSort(Opt.Players)
		' Setting ItemsSource to Nothing first forces a rebind, because the same list instance is
		' assigned again after being reordered in place.
		PlayersListBox.ItemsSource = Nothing
		PlayersListBox.ItemsSource = Opt.Players
		' With Nothing, the first player is selected, or none if the list is empty; otherwise the
		' given player is reselected at its sorted position.
		If PlayerChanged Is Nothing Then
			If PlayersListBox.Items.Count > 0 Then
				PlayersListBox.SelectedIndex = 0
			Else
				PlayersListBox.SelectedIndex = -1
			End If
		Else
			PlayersListBox.SelectedItem = PlayerChanged
		End If
		PlayersListBox.UpdateLayout()
		RaiseEvent PlayerListChanged(Me)
	End Sub

	Private Sub SyncWithPartner(ThisPlayer As PlayerClass, PreviousPartnerValue As String)
		Dim PartnerPlayer As PlayerClass

		' A changed partner clears the link on the previous partner; a named partner is then
		' pointed back at this player. Names not found are ignored.
		If ThisPlayer.Partner <> PreviousPartnerValue Then
			PartnerPlayer = Opt.GetPlayerByPlayname(PreviousPartnerValue)
			If Not PartnerPlayer Is Nothing Then
				PartnerPlayer.Partner = ""
			End If
		End If
		If ThisPlayer.Partner <> "" Then
			PartnerPlayer = Opt.GetPlayerByPlayname(ThisPlayer.Partner)
			If Not PartnerPlayer Is Nothing Then
				PartnerPlayer.Partner = ThisPlayer.PlayName
			End If
		End If

	End Sub

	Private Sub SetToolbarIconSize()
		Dim NewSize As Double
		NewSize = Opt.GetToolBarIconSize(Me.FontSize)
		' LayoutUpdated fires often, so the panel is only resized on a real change, since resizing
		' would itself start another layout pass.
		If IconSize <> NewSize Then
			IconSize = NewSize
			PlayersWrapPanel.ItemHeight = IconSize
			PlayersWrapPanel.ItemWidth = IconSize
		End If
	End Sub

	''' <summary>
	''' Sorts the list in place by PlayName, so Opt.Players itself is reordered; each outer pass
	''' moves the largest remaining name to index n.
	''' </summary>
	Private Sub BubbleSort(ByRef PlayersList As System.Collections.IList)
		Dim n, j As Integer
		Dim ThisOne, NextOne As PlayerClass

		For n = PlayersList.Count - 1 To 0 Step -1
			For j = 1 To n
				ThisOne = PlayersList(j - 1)
				NextOne = PlayersList(j)
				If ThisOne.PlayName > NextOne.PlayName Then
					' exchange items
					PlayersList.Remove(ThisOne)
					PlayersList.Insert(j, ThisOne)
				End If
			Next
		Next

	End Sub

	Private Sub PlayersListBox_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles PlayersListBox.SelectionChanged
		SelPlayer = PlayersListBox.SelectedItem
		PlayerControl.ShowPlayer(PlayersListBox.SelectedItem)
		' Keeps the selection visible after a refresh moves the player to a new position.
		PlayersListBox.ScrollIntoView(SelPlayer)
	End Sub

	Private Sub PlayerControl_PartnerChanged(sender As Object, ByRef CurrentPlayer As PlayerClass, PreviousPartnerValue As String) Handles PlayerControl.PartnerChanged
		SyncWithPartner(CurrentPlayer, PreviousPartnerValue)
	End Sub

	Private Sub PlayerDetailsChanged(sender As Object, ByRef CurrentPlayer As PlayerClass) Handles PlayerControl.PlayerDetailsChanged
		RefreshPlayerList(CurrentPlayer)
	End Sub

	Private Sub LeftColumn_WidthChanged(sender As Object, e As EventArgs)
		Opt.PlayersLeftWidth = Opt.GetGridSplit(PlayersGrid)
	End Sub

	Private Sub PlayersUserControl_LayoutUpdated(sender As Object, e As EventArgs) Handles Me.LayoutUpdated
		SetToolbarIconSize()
	End Sub

	Private Sub SelPlayer_PropertyChanged(sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) Handles SelPlayer.PropertyChanged

		' Only Active changes on the selected player are forwarded.
		If e.PropertyName = "Active" Then
			RaiseEvent PlayerListChanged(Me)
		End If

	End Sub


End Class
