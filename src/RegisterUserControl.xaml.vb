''' <summary>
''' Connects a RegisterClass to three views: the current session, the list of registered players and
''' the list of sessions. Selecting or deselecting players calls PlayerArrive or PlayerLeave, but
''' only after Loaded, so selection changes that happen while the control is set up are not counted.
''' A new session replaces CurrentSession and re-points the views that were bound to the old one.
''' Report buttons hand the selected session to the register, and toolbar button sizes follow the
''' font size on each layout pass.
''' </summary>
Public Class RegisterUserControl

    Private Register As RegisterClass
    ''' <summary>
    ''' Stays False until Loaded fires, which is what lets the player selection handler ignore
    ''' changes made during setup.
    ''' </summary>
    Private FinishedLoading As Boolean = False

    Public Sub New(ByRef ThisRegister As RegisterClass)
        MyBase.New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Register = ThisRegister

        CurrentSessionBorder.DataContext = Register.CurrentSession
        RegisteredListBox.DataContext = Register
        RegisteredListBox.DisplayMemberPath = "AsString"
        SessionsListBox.ItemsSource = Register.Sessions
        SessionsListBox.SelectedItem = Register.CurrentSession
    End Sub

    Private Sub ReportOnSession(ToClipboard As Boolean)
        ' Reports on whichever session is selected in the list, which may be an earlier one rather
        ' than CurrentSession, and does nothing when none is selected.
        If SessionsListBox.SelectedItem IsNot Nothing Then
            Dim CurrentSession As SessionClass = DirectCast(SessionsListBox.SelectedItem, SessionClass)
            Dim Status As String = Register.ReportOnSession(CurrentSession, ToClipboard)
            ShowStatusMessage(Status)
        End If
    End Sub

    Private Sub ShowStatusMessage(Message As String)
        StatusLabel.Content = Message
    End Sub

    Private Sub SetToolbarIconSize()
        ' Static keeps the last applied size between calls; it starts at 0, so the first call
        ' always sets the panels.
        Static LastIconSize As Double
        ' For example, a FontSize of 12 gives 12 × 96/72 + 12 = 28 for each item's width and
        ' height.
        Dim iconSize As Double = FontSize * (96 / 72) + 12
        ' Runs on every LayoutUpdated, so panels are only reassigned when the computed size
        ' actually changes.
        If LastIconSize <> iconSize Then
            LastIconSize = iconSize
            SessionWrapPanel.ItemHeight = LastIconSize
            SessionWrapPanel.ItemWidth = LastIconSize
            DateWrapPanel.ItemHeight = LastIconSize
            DateWrapPanel.ItemWidth = LastIconSize
            ReportWrapPanel.ItemHeight = LastIconSize
            ReportWrapPanel.ItemWidth = LastIconSize
        End If
    End Sub

    Private Sub RegisterUserControl_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        FinishedLoading = True
    End Sub

    Private Sub RegisteredListBox_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles RegisteredListBox.SelectionChanged
        If FinishedLoading Then
            Dim ThisPlayer As PlayerClass

            ' Only the first item is handled, and a removal takes precedence, so an event carrying
            ' both removed and added items records only the leave.
            If e.RemovedItems.Count > 0 Then
                ThisPlayer = DirectCast(e.RemovedItems(0), PlayerClass)
                Register.PlayerLeave(ThisPlayer)
            ElseIf e.AddedItems.Count > 0 Then
                ThisPlayer = DirectCast(e.AddedItems(0), PlayerClass)
                Register.PlayerArrive(ThisPlayer)
            End If

        End If
    End Sub

    Private Sub SessionsListBox_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles SessionsListBox.SelectionChanged
        PreviousSessionDockPanel.DataContext = SessionsListBox.SelectedItem
    End Sub

    Private Sub ClearPlayersButton_Click(sender As Object, e As RoutedEventArgs) Handles ClearPlayersButton.Click
        Register.ResetPlayersForNewSession()
    End Sub

    Private Sub NewSessionButton_Click(sender As Object, e As RoutedEventArgs) Handles NewSessionButton.Click
        ' The border and list selection were set from the previous CurrentSession object, so both
        ' must be pointed at the new one.
        Register.CurrentSession = Register.GetCurrentSession()
        CurrentSessionBorder.DataContext = Register.CurrentSession
        SessionsListBox.SelectedItem = Register.CurrentSession
    End Sub

    Private Sub ReportMailButton_Click(sender As Object, e As RoutedEventArgs) Handles ReportMailButton.Click
        ReportOnSession(False)
    End Sub

    Private Sub ReportClipboardButton_Click(sender As Object, e As RoutedEventArgs) Handles ReportClipboardButton.Click
        ReportOnSession(True)
    End Sub

    Private Sub RegisterUserControl_LayoutUpdated(sender As Object, e As EventArgs) Handles Me.LayoutUpdated
        SetToolbarIconSize()
    End Sub

    Private Sub StepBackButton_Click(sender As Object, e As RoutedEventArgs) Handles StepBackButton.Click
        ' Stepping acts on the current session, not on the session selected in the list.
        Register.CurrentSession.StepBack()
    End Sub

    Private Sub StepForwardButton_Click(sender As Object, e As RoutedEventArgs) Handles StepForwardButton.Click
        Register.CurrentSession.StepForward()
    End Sub
End Class
