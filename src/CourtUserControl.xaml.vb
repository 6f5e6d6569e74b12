Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Effects
Imports System.Windows.Media.Animation


Public Class CourtUserControl


    Private PlayerComboBox(3) As ComboBox    ' References to the player comboboxes
    Private PlayerErrorIndex As Integer      ' Index of player combobox with invalid player
    Private InAbandonMode As Boolean = False ' True if in Abandon mode

    Private ForegroundNormalBrush As SolidColorBrush          ' Normal foreground color
    Private ForegroundErrorBrush As SolidColorBrush = Brushes.Red  ' Error foreground color
    Private ErrorShadowEffect As DropShadowEffect             ' Error drop shadow

    Private Const Comma = ","c     ' Character separating first and last names
    Private Const Pipe = "|"c      ' Character separating team names

    ' ##### Court property
    Private CourtValue As CourtClass
    Public Property Court As CourtClass
        Set(value As CourtClass)
            ' Setting this does not change DataContext, which keeps the court given to the
            ' constructor.
            Me.CourtValue = value
        End Set
        Get
            Return CourtValue
        End Get
    End Property

    ' ##### Class constructor
    Public Sub New(ByRef NewCourt As CourtClass)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

        ' Create array of player comboboxes
        PlayerComboBox(0) = Player0ComboBox
        ' Array order matches the Tag values, so a slot index from the court selects the right
        ' box.
        PlayerComboBox(1) = Player1ComboBox
        PlayerComboBox(2) = Player2ComboBox
        PlayerComboBox(3) = Player3ComboBox

        ' Set foreground color to normal text color (white by default)
        ForegroundNormalBrush = CourtNameTextBox.Foreground

        ' Create error animation drop shadow
        CreateAnimationEffects()

        ' Save court and set datacontext for binding
        CourtValue = NewCourt
        ' Set after CourtValue so the Court property read here is the new court.
        DataContext = Court

    End Sub


    ' ##### Pick doubles button click
    Private Sub PickDoubles()

        If Court.PickDoubles() Then

            ' Clear error indicators
            ResetErrorColors()
            ' On success focus moves to Start, the usual next step.
            StartButton.Focus()

        Else
            PickDoublesButton.Foreground = ForegroundErrorBrush
            Beep()
        End If

    End Sub

    ' ##### Pick singles button click
    Private Sub PickSingles()

        If Court.PickSingles() Then

            ' Clear error indicators
            ResetErrorColors()
            StartButton.Focus()

        Else
            PickSinglesButton.Foreground = ForegroundErrorBrush
            Beep()
        End If

    End Sub

    ' ##### Turn Abandon mode on or off
    Private Sub SetAbandonMode(ByVal Abandon As Boolean)

        ' If turning mode on and not already in this mode, hide finish button and show abandon button
        If Abandon Then
            ' Guarded so key repeat and repeated touch events do not redo the change.
            If Not InAbandonMode Then
                InAbandonMode = True
                AbandonButton.Visibility = Windows.Visibility.Visible
                FinishButton.Visibility = Windows.Visibility.Collapsed
            End If

            ' Not turning mode on. If already in abandon mode, exit this mode
        Else
            If InAbandonMode Then
                InAbandonMode = False
                FinishButton.Visibility = Windows.Visibility.Visible
                AbandonButton.Visibility = Windows.Visibility.Collapsed
            End If

        End If

    End Sub

    ' ##### Create drop shadow animation for errors
    Private Sub CreateAnimationEffects()

        ' One effect is built here and shared by every control that shows an error glow.
        ErrorShadowEffect = New DropShadowEffect
        ErrorShadowEffect.Color = Colors.Red
        ErrorShadowEffect.BlurRadius = 40
        ' Zero depth centres the glow on the control.
        ErrorShadowEffect.ShadowDepth = 0

        Dim AnimationBlurRadius As New DoubleAnimation
        AnimationBlurRadius.From = 40
        AnimationBlurRadius.To = 5
        ' With auto-reverse the pulse runs 40 to 5 and back, a two-second cycle, until the effect
        ' is removed.
        AnimationBlurRadius.Duration = TimeSpan.FromSeconds(1)
        AnimationBlurRadius.AutoReverse = True
        AnimationBlurRadius.RepeatBehavior = RepeatBehavior.Forever

        ErrorShadowEffect.BeginAnimation(DropShadowEffect.BlurRadiusProperty, AnimationBlurRadius)

    End Sub

    ' ##### Highlight player boxes with missing players in red
    Private Sub HighlightMissingPlayer(ByVal MissingPlayerID As Integer)

        Beep()

        ' Every slot holding the missing ID is marked, so duplicates are all shown.
        If Court.Player0.PlayerID = MissingPlayerID Then
            Player0ComboBox.Foreground = Me.ForegroundErrorBrush
        End If

        If Court.Player1.PlayerID = MissingPlayerID Then
            Player1ComboBox.Foreground = Me.ForegroundErrorBrush
        End If

        If Court.Player2.PlayerID = MissingPlayerID Then
            Player2ComboBox.Foreground = Me.ForegroundErrorBrush
        End If

        If Court.Player3.PlayerID = MissingPlayerID Then
            Player3ComboBox.Foreground = Me.ForegroundErrorBrush
        End If

    End Sub

    ' ##### Reset foreground color of player comboboxes and singles/doubles buttons
    Private Sub ResetErrorColors()

        ' Reset foreground for pickdoubles/picksingles button, and the refused close of the game
        ' before with its glow on Finish
        PickSinglesButton.Foreground = Me.ForegroundNormalBrush
        PickDoublesButton.Foreground = Me.ForegroundNormalBrush
        CloseCourtButton.Foreground = Me.ForegroundNormalBrush
        FinishButton.Effect = Nothing

        ' Reset combobox foreground
        For Slot As Integer = 0 To 3
            ' Error shadows are removed here too.
            PlayerComboBox(Slot).Foreground = Me.ForegroundNormalBrush

            ' Remove drop shadow effect
            PlayerComboBox(Slot).Effect = Nothing
        Next

    End Sub

    ' ##### Enable or disable combo boxes
    Private Sub EnablePlayerComboBoxes(ByVal Enabled As Boolean)

        ' Set enabled state of comboboxes
        Me.Player0ComboBox.IsEnabled = Enabled
        Me.Player1ComboBox.IsEnabled = Enabled
        Me.Player2ComboBox.IsEnabled = Enabled
        Me.Player3ComboBox.IsEnabled = Enabled

    End Sub

    ' ##### Update combobox properties
    Private FontSizeUsedForComboBox As Double
    Private Sub UpdateComboBoxes()

        ' The font size is recorded only when the last combo box is restyled, so a failed attempt
        ' runs again on the next call.
        If Me.FontSizeUsedForComboBox <> Me.FontSize Then
            ' Change arrow
            ChangeComboBoxArrow(Player0ComboBox)
            ChangeComboBoxArrow(Player1ComboBox)
            ChangeComboBoxArrow(Player2ComboBox)
            ' Only this call's result decides whether all four are treated as done.
            If ChangeComboBoxArrow(Player3ComboBox) = "" Then
                Me.FontSizeUsedForComboBox = Me.FontSize
            End If

        End If

    End Sub

    ' ##### Replace down arrow with triangle in ComboBox
    Private Function ChangeComboBoxArrow(ByRef ThisComboBox As ComboBox) As String

        Dim ParentTemplate As ControlTemplate = ThisComboBox.Template
        If ParentTemplate Is Nothing Then
            Return "Cannot get ControlTemplate"
        End If

        Dim MainGrid As Grid = ParentTemplate.FindName("templateRoot", ThisComboBox)
        If MainGrid Is Nothing Then
            Return "Cannot find templateRoot"
        End If

        ' Relies on the second child of the template root being the toggle button.
        Dim InnerToggleButton As Primitives.ToggleButton = MainGrid.Children(1)
        If InnerToggleButton Is Nothing Then
            Return "Cannot get ToggleButton"
        End If

        Dim ChildTemplate As ControlTemplate = InnerToggleButton.Template
        If ChildTemplate Is Nothing Then
            Return "Cannot get ControlTemplate for ToggleButton"
        End If

        Dim Divider As Border = ChildTemplate.FindName("splitBorder", InnerToggleButton)
        If Divider Is Nothing Then
            Return "Cannot find Path for splitBorder"
        End If

        Dim Arrow As Shapes.Path = ChildTemplate.FindName("arrow", InnerToggleButton)
        If Arrow Is Nothing Then
            ' Both spellings of the arrow name are accepted.
            Arrow = ChildTemplate.FindName("Arrow", InnerToggleButton)
            If Arrow Is Nothing Then
                Return "Cannot find Path for arrow"
            End If
        End If

        ' Arrow width follows the height of the divider
        Dim ArrowWidth As Double = Divider.ActualHeight

        ' Set ComboBox arrow columnwidth based on comboboxheight
        ' Width is ActualHeight, so the column width can change if the comboboxheight change without
        ' being reset in this event.
        MainGrid.ColumnDefinitions(1).Width = New GridLength(ArrowWidth, GridUnitType.Pixel)
        Divider.Width = ArrowWidth

        ' Shrink arrow dimensions
        Dim ArrowOffsetFromEdge As Integer = CInt(0.8 * ArrowWidth)
        Dim ArrowHalfWidth As Integer = CInt(0.5 * ArrowOffsetFromEdge)
        Dim ArrowHalfHeight As Integer = CInt(0.6 * ArrowOffsetFromEdge)

        ' Create new arrow
        Dim NewArrowString As String = "M 0,0 L " &
            CStr(ArrowHalfWidth) & "," &
            CStr(ArrowHalfHeight) & " L " &
            CStr(ArrowOffsetFromEdge) & ",0 Z"

        Arrow.Data = Geometry.Parse(NewArrowString)

        Return ""

    End Function

    ' ##### When key pressed, see if Shift key is down
    Private Sub CourtUserControl_PreviewKeyDown(sender As Object, e As KeyEventArgs) Handles Me.PreviewKeyDown

        ' Holding Shift during a game swaps Finish for Abandon.
        If Court.GameInProgress Then
            If (Keyboard.Modifiers And ModifierKeys.Shift) = ModifierKeys.Shift Then
                SetAbandonMode(True)
            End If
        End If

    End Sub

    ' ##### When key pressed, see if Shift key is released
    Private Sub CourtUserControl_PreviewKeyUp(sender As Object, e As KeyEventArgs) Handles Me.PreviewKeyUp

        ' Any key release leaves abandon mode, not only Shift.
        If Court.GameInProgress Then
            ' If shift key has been released, exit abandon game mode
            SetAbandonMode(False)
        End If

    End Sub

    ' ##### Redraw combo boxes when control loaded
    Private Sub CourtUserControl_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        ' Template parts can be looked up only once the template is applied, so this waits for
        ' Loaded.
        UpdateComboBoxes()

    End Sub


    ' ##### Abandon button clicked
    Private Sub AbandonButton_Click(sender As Object, e As RoutedEventArgs) Handles AbandonButton.Click

        Court.GameAbandon()
        SetAbandonMode(False)

    End Sub

    ' ##### Finish button clicked
    Private Sub FinishButton_Click(sender As Object, e As RoutedEventArgs) Handles FinishButton.Click

        Court.GameFinish()

        ' The dials are redrawn after the court records the finished game.
        ScoreADial.Refresh()
        ScoreBDial.Refresh()

    End Sub

    ' ##### Start button clicked
    Private Sub StartButton_Click(sender As Object, e As RoutedEventArgs) Handles StartButton.Click

        ' Color boxes with problems
        PlayerErrorIndex = Court.GameStart()
        ' GameStart returns a negative value on success, otherwise the slot index 0 to 3 of the
        ' player to glow.
        If PlayerErrorIndex < 0 Then
            ' No error
            ResetErrorColors()
        Else
            ' Earlier glows stay until a successful start clears them.
            PlayerComboBox(PlayerErrorIndex).Effect = ErrorShadowEffect
        End If

    End Sub

    ' ##### Close court button clicked
    Private Sub CloseCourtButton_Click(sender As Object, e As RoutedEventArgs) Handles CloseCourtButton.Click

        If Not Court.CloseCourt() Then
            Beep()
            CloseCourtButton.Foreground = Me.ForegroundErrorBrush
            ' The glow goes on Finish, not on Close.
            FinishButton.Effect = ErrorShadowEffect
        End If

    End Sub

    ' ##### Swap pickerbuttons clicked
    Private Sub SwapPlayers02_Click(sender As Object, e As RoutedEventArgs)
        ' The buttons beside slots 0 and 1 each swap that slot with slot 2.
        Court.SwapPlayers(0, 2)
    End Sub

    Private Sub SwapPlayers12_Click(sender As Object, e As RoutedEventArgs)
        Court.SwapPlayers(1, 2)
    End Sub


    ' ##### Redraw clipped text
    Private Sub ScoreADial_GotFocus(sender As Object, e As RoutedEventArgs) Handles ScoreADial.GotFocus
        ' Clipping and removing any effect when a dial takes focus redraws its clipped text.
        ScoreADial.ClipToBounds = True
        ScoreADial.Effect = Nothing
    End Sub

    Private Sub ScoreBDial_GotFocus(sender As Object, e As RoutedEventArgs) Handles ScoreBDial.GotFocus
        ScoreBDial.ClipToBounds = True
        ScoreBDial.Effect = Nothing
    End Sub


    ' ##### When combobox opens, set the foreground to regular and get other players
    Private Sub PlayerComboBox_DropDownOpened(sender As Object, e As EventArgs) Handles Player0ComboBox.DropDownOpened, Player1ComboBox.DropDownOpened, Player2ComboBox.DropDownOpened, Player3ComboBox.DropDownOpened
        ' The red text is cleared as soon as the list opens, and the other players are fetched
        ' before it shows.
        sender.Foreground = Me.ForegroundNormalBrush
        Court.GetOtherPlayers()
    End Sub

    ' ##### Handle delete of player
    Private Sub PlayerComboBox_PreviewKeyDown(sender As Object, e As KeyEventArgs) Handles Player0ComboBox.PreviewKeyDown, Player1ComboBox.PreviewKeyDown, Player2ComboBox.PreviewKeyDown, Player3ComboBox.PreviewKeyDown

        Select Case e.Key
            Case Key.Delete, Key.Back
                ' The Tag in the markup equals the slot index, 0 to 3.
                Dim PlayerIndex As Integer = sender.tag
                Court.RemovePlayer(PlayerIndex)
                ' Marked handled so the key does not also reach the combo box.
                e.Handled = True
        End Select
    End Sub

    ' ##### Handler when the selected index changes.
    Private Sub PlayerComboBox_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles Player0ComboBox.SelectionChanged, Player1ComboBox.SelectionChanged, Player2ComboBox.SelectionChanged, Player3ComboBox.SelectionChanged

        If sender.SelectedItem IsNot Nothing Then
            Dim PlayerIndex As Integer = sender.tag
        End If
    End Sub

    Private TouchDownOnFinish As Boolean = False
    Private Sub FinishButton_TouchDown(sender As Object, e As TouchEventArgs) Handles FinishButton.TouchDown

        TouchDownOnFinish = True

    End Sub

    ''' <summary>
    ''' Touching Finish and sliding off it switches to Abandon; lifting on the button clears the
    ''' flag without switching.
    ''' </summary>
    Private Sub FinishButton_TouchLeave(sender As Object, e As TouchEventArgs) Handles FinishButton.TouchLeave

        If TouchDownOnFinish Then
            SetAbandonMode(True)
            TouchDownOnFinish = False
        End If

    End Sub

    Private Sub FinishButton_TouchUp(sender As Object, e As TouchEventArgs) Handles FinishButton.TouchUp

        TouchDownOnFinish = False

    End Sub

End Class
