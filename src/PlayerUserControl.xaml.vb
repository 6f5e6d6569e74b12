' A WPF panel that edits one PlayerClass, bound as the DataContext, and writes changes back to it.
' ShowPlayer or AddNewPlayer sets the current player. ShowCurrentPlayer then rebinds, restores
' list selections from comma-joined strings, decodes the stored photo and draws the ability graph
' from GraphStartDate. Handlers write edits back as comma-joined strings, keep the play name
' distinct from every other entry in Opt.Players, and raise PartnerChanged or
' PlayerDetailsChanged. Photos taken from the clipboard or a file are resized and cropped to the
' option size, then stored as Base64 text. CanFireChangeEvents stops the selection handlers from
' writing while a player is being loaded.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media.Imaging

Public Class PlayerUserControl : Implements INotifyPropertyChanged
    Public Event PropertyChanged As PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Nothing until ShowPlayer or AddNewPlayer runs. Apart from the size and graph handlers, which
    ''' check it, the handlers that touch it assume one of those has already run.
    ''' </summary>
    Private CurrentPlayer As PlayerClass = Nothing
    Private Ability As AbilityCanvasClass
    Private Reporting As ReportingClass
    Private Opt As OptionsClass
    ''' <summary>
    ''' Left edge of the ability graph. It starts six months back and is reset whenever a period
    ''' radio button is checked.
    ''' </summary>
    Private GraphStartDate As Date = Today.AddMonths(-6)
    Private ImageHelper As New ImageHelperClass
    Private FileDialog As New FileDialogClass
    Private Const Comma As Char = ","
    ''' <summary>
    ''' Holds the partner string from before the latest change and is passed out with
    ''' PartnerChanged.
    ''' </summary>
    Private PreviousPartnerValue As String = ""
    ''' <summary>
    ''' Starts False, so list selections made before the first ShowPlayer finishes are not written
    ''' to the player.
    ''' </summary>
    Private CanFireChangeEvents As Boolean = False
    Public Event PartnerChanged(ByVal sender As Object, ByRef CurrentPlayer As PlayerClass, ByVal PreviousPartnerValue As String)
    Public Event PlayerDetailsChanged(ByVal sender As Object, ByRef CurrentPlayer As PlayerClass)

    Private Sub NotifyPropertyChanged(ByVal info As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
    End Sub

    ''' <summary>
    ''' InitializeComponent has to run first, because every later step uses named controls. Grades
    ''' come from the comma-separated Opt.Grades, so "A,B,C" gives three combo items.
    ''' </summary>
    Public Sub New(ByRef TheseOptions As OptionsClass)
        ' This call is required by the designer.
        InitializeComponent()
        Opt = TheseOptions
        Ability = New AbilityCanvasClass(Opt, AbilityCanvas)
        Reporting = New ReportingClass(Opt)
        ReportOnListBox.ItemsSource = Reporting.SectionNames
        PartnerListBox.ItemsSource = Opt.ActivePlayNames
        PreferNotListBox.ItemsSource = Opt.ActivePlayNames
        Opt.SetGridSplit(PhotoGrid, Opt.PhotoLeftWidth, 0.85)
        ' ColumnDefinition has no width-changed event, so the dependency property descriptor is
        ' hooked instead. This stores every splitter move through LeftColumn_WidthChanged.
        DependencyPropertyDescriptor.FromProperty(ColumnDefinition.WidthProperty, GetType(ColumnDefinition)).AddValueChanged(PhotoGrid.ColumnDefinitions(0), AddressOf LeftColumn_WidthChanged)
        Dim Grades() As String = Split(Opt.Grades, Comma)
        GradeComboBox.Items.Clear()
        For Each Grade In Grades
            GradeComboBox.Items.Add(Grade)
        Next
    End Sub
    ''' <summary>
    ''' Makes a player with placeholder names and the next ID from Opt, shows it and returns it. It
    ''' does not add the player to Opt.Players and does not change CanFireChangeEvents.
    ''' </summary>
    Public Function AddNewPlayer()
        CurrentPlayer = New PlayerClass(0, "Newbie", "Player")
        CurrentPlayer.PlayerID = Opt.GetNextPlayerID
        ShowCurrentPlayer()
        FocusOnFirstname()
        Return CurrentPlayer
    End Function
    ''' <summary>
    ''' Passing Nothing keeps the current player on screen, but selection events are still
    ''' re-enabled at the end.
    ''' </summary>
    Public Sub ShowPlayer(ByRef ThisPlayer As PlayerClass)
        CanFireChangeEvents = False
        If Not ThisPlayer Is Nothing Then
            CurrentPlayer = ThisPlayer
            ShowCurrentPlayer()
            FocusOnFirstname()
        End If
        CanFireChangeEvents = True
    End Sub
    Private Sub FocusOnFirstname()
        FirstNameTextBox.Focus()
    End Sub
    Private Sub ShowCurrentPlayer()
        ' Clearing first makes the bindings refresh even when the same player instance is shown
        ' again.
        DataContext = Nothing
        DataContext = CurrentPlayer
        Call SelectListItems(ReportOnListBox, CurrentPlayer.ReportOn)
        Call SelectListItems(PartnerListBox, CurrentPlayer.Partner)
        Call SelectListItems(PreferNotListBox, CurrentPlayer.PreferNot)
        Call ShowPlayerPhoto()
        Call Ability.ShowAbility(CurrentPlayer.PlayerID, FirstNameTextBox.FontSize, GraphStartDate)
    End Sub
    Private Function ToTitleCase(ByVal ThisText As String) As String
        ' Lowercasing first matters because TextInfo.ToTitleCase leaves all-capital words alone.
        ' With it, "SMITH" and "sMITH" both become "Smith".
        Return System.Globalization.CultureInfo.InvariantCulture.TextInfo.ToTitleCase(ThisText.ToLower)
    End Function
    ''' <summary>
    ''' While the play name is blank or already used by another player, it tries FirstName, then
    ''' FirstName plus the last initial, then the full name, then FirstName with a counter. For
    ''' example, "Ann", "Ann S" and "Ann Smith" all taken gives "Ann 1", then "Ann 2". It returns
    ''' True only if it had to change the name.
    ''' </summary>
    Private Function MakePlayNameUnique() As Boolean
        Dim Extra As Integer = 0
        Dim Count As Integer = 0
        Dim Changes As Boolean = False
        Do While CheckPlayNameIsUnique() = False
            Changes = True
            Count += 1
            Select Case Count
                Case 1 : CurrentPlayer.PlayName = CurrentPlayer.FirstName
                Case 2 : CurrentPlayer.PlayName = CurrentPlayer.FirstName & " " & Left(CurrentPlayer.LastName, 1)
                Case 3 : CurrentPlayer.PlayName = CurrentPlayer.FirstName & " " & CurrentPlayer.LastName
                Case Else
                    Extra += 1
                    CurrentPlayer.PlayName = CurrentPlayer.FirstName & " " & Extra.ToString
            End Select
        Loop
        Return Changes
    End Function
    Private Function CheckPlayNameIsUnique() As Boolean
        ' A blank play name counts as a clash, so it is always replaced by a generated one.
        If CurrentPlayer.PlayName = "" Then Return False
        For Each Player In Opt.Players ' just do not want a duplicate playname
            ' The match is by PlayerID, so the player's own entry in Opt.Players never counts as a
            ' duplicate.
            If Not Player.PlayerID = CurrentPlayer.PlayerID Then ' Do not want to check against itself
                If Player.PlayName = CurrentPlayer.PlayName Then Return False
            End If
        Next
        Return True
    End Function
    Private Sub SetToolbarIconSize()
        ' Static keeps the last applied size between calls. This handler runs on every
        ' LayoutUpdated, and the check stops the panel from being resized again when nothing has
        ' changed.
        Static IconSize As Double
        Dim NewIconSize As Double = Opt.GetToolBarIconSize(Me.FontSize)
        If Not IconSize = NewIconSize Then
            IconSize = NewIconSize
            PhotoWrapPanel.ItemHeight = IconSize
            PhotoWrapPanel.ItemWidth = IconSize
        End If
    End Sub
    ''' <summary>
    ''' Joins the selected items with commas in selection order, for example "Bob,Sue", and gives ""
    ''' when none are selected. SelectListItems reads the same format.
    ''' </summary>
    Private Function GetListItemsSelected(ByRef ThisListBox As System.Windows.Controls.ListBox) As String
        Dim Names As String = ""
        If ThisListBox.SelectedItems.Count = 0 Then Return ""
        For Each Item As String In ThisListBox.SelectedItems
            If Names = "" Then
                Names = Item.ToString
            Else
                Names += "," & Item
            End If
        Next
        Return Names
    End Function
    ''' <summary>
    ''' In single mode the whole string is selected as one item. Otherwise it is split on commas and
    ''' each name matching a list item is selected. Names not in the list are skipped, and Nothing
    ''' is treated as "".
    ''' </summary>
    Private Sub SelectListItems(ByRef ThisListBox As System.Windows.Controls.ListBox, ByVal ItemNames As String)
        If ItemNames Is Nothing Then ItemNames = ""
        If ThisListBox.SelectionMode = SelectionMode.Single Then
            If ItemNames = "" Then
                ThisListBox.UnselectAll()
            Else
                ThisListBox.SelectedItem = ItemNames
            End If
        Else
            ' Clearing and adding raise SelectionChanged, which is why ShowPlayer turns
            ' CanFireChangeEvents off around this.
            ThisListBox.SelectedItems.Clear()
            Dim Names As String() = ItemNames.Split(Comma)
            For Each Name As String In Names
                For CurrentItem = 0 To ThisListBox.Items.Count - 1
                    If ThisListBox.Items(CurrentItem) = Name Then
                        ThisListBox.SelectedItems.Add(Name)
                    End If
                Next
            Next
        End If
    End Sub
    Private Sub GetClipImage()
        If Clipboard.ContainsImage Then
            Dim NewPhoto = Clipboard.GetImage
            ProcessImage(NewPhoto)
        End If
    End Sub
    Private Sub GetFileImage(ByVal Filename As String)
        ' The file name is wrapped in a Uri, so it has to be a full path.
        Dim NewPhoto As New BitmapImage(New Uri(Filename))
        ProcessImage(NewPhoto)
    End Sub
    ''' <summary>
    ''' The target size is set before ResizeCrop so the current options are used. The player stores
    ''' the resized image, not the original.
    ''' </summary>
    Private Sub ProcessImage(ByRef ThisImage As BitmapSource)
        With ImageHelper
            .PhotoWidth = Opt.PhotoWidth
            .PhotoHeight = Opt.PhotoHeight
            Dim ResizedImage As BitmapSource = .ResizeCrop(ThisImage)
            PlayerImage.Source = ResizedImage
            CurrentPlayer.Photo = .ToBase64String(ResizedImage)
        End With
    End Sub
    Private Sub ShowPlayerPhoto()
        ' Cleared first so a player without a photo does not keep showing the previous player's
        ' image.
        PlayerImage.Source = Nothing
        If CurrentPlayer.Photo <> "" Then
            Dim NewPhoto = ImageHelper.FromBase64String(CurrentPlayer.Photo)
            PlayerImage.Source = NewPhoto
        End If
    End Sub
    Private Sub FirstNameTextBox_GotFocus(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles FirstNameTextBox.GotFocus
        FirstNameTextBox.SelectAll()
    End Sub
    Private Sub FirstNameTextBox_LostFocus(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles FirstNameTextBox.LostFocus
        FirstNameTextBox.Text = ToTitleCase(FirstNameTextBox.Text)
    End Sub
    Private Sub LastNameTextBox_GotFocus(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles LastNameTextBox.GotFocus
        LastNameTextBox.SelectAll()
    End Sub
    Private Sub LastNameTextBox_LostFocus(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles LastNameTextBox.LostFocus
        LastNameTextBox.Text = ToTitleCase(LastNameTextBox.Text)
    End Sub
    Private Sub PlayNameTextBox_GotFocus(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles PlayNameTextBox.GotFocus
        ' Runs before the text is selected, so a blank or clashing play name is replaced with a
        ' suggestion such as the first name.
        MakePlayNameUnique()
        PlayNameTextBox.SelectAll()
    End Sub
    Private Sub PlayNameTextBox_LostFocus(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles PlayNameTextBox.LostFocus
        ' The typed text is copied in explicitly so the uniqueness check works on it.
        ' PlayerDetailsChanged is raised only after any renaming.
        CurrentPlayer.PlayName = PlayNameTextBox.Text
        MakePlayNameUnique()
        RaiseEvent PlayerDetailsChanged(Me, CurrentPlayer)
    End Sub
    Private Sub EmailTextBox_GotFocus(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles EmailTextBox.GotFocus
        EmailTextBox.SelectAll()
    End Sub
    Private Sub AbilityDockPanel_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles AbilityDockPanel.SizeChanged
        ' The canvas follows the panel width and is redrawn with the same start date.
        AbilityCanvas.Width = e.NewSize.Width
        If Not CurrentPlayer Is Nothing Then
            Ability.ShowAbility(CurrentPlayer.PlayerID, FirstNameTextBox.FontSize, GraphStartDate)
        End If
    End Sub
    Private Sub GraphRadioButton_Checked(sender As Object, e As RoutedEventArgs)
        If Not CurrentPlayer Is Nothing Then
            ' The button Tag holds a month count, so Tag "3" starts the graph three months back. A
            ' Tag of 0 means a 120-month window.
            Dim Months As Integer = CInt(CType(sender, RadioButton).Tag)
            If Months = 0 Then
                GraphStartDate = Today.AddMonths(-120)
                Ability.ShowAbility(CurrentPlayer.PlayerID, FirstNameTextBox.FontSize, GraphStartDate)
            Else
                GraphStartDate = Today.AddMonths(-Months)
                Ability.ShowAbility(CurrentPlayer.PlayerID, FirstNameTextBox.FontSize, GraphStartDate)
            End If
        End If
    End Sub
    Private Sub PlayerImage_Drop(ByVal sender As Object, ByVal e As System.Windows.DragEventArgs) Handles PlayerImage.Drop
        Dim Tst = CBool(e.Data.GetData(DataFormats.Bitmap))
    End Sub
    Private Sub PlayerImage_MouseLeftButtonDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles PlayerImage.MouseLeftButtonDown
        ' Shift+click pastes from the clipboard. The border has the same handler, so clicking
        ' around the image works too.
        If Keyboard.IsKeyDown(Key.LeftShift) Or Keyboard.IsKeyDown(Key.RightShift) Then GetClipImage()
    End Sub
    Private Sub ImageBorder_MouseLeftButtonDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles ImageBorder.MouseLeftButtonDown
        If Keyboard.IsKeyDown(Key.LeftShift) Or Keyboard.IsKeyDown(Key.RightShift) Then GetClipImage()
    End Sub
    Private Sub PastePhotoButton_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles PastePhotoButton.Click
        GetClipImage()
    End Sub
    Private Sub BrowseForPhotoButton_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles BrowseForPhotoButton.Click
        Dim Filename As String = ""
        ' The chosen name comes back through the ByRef argument and is used only when the dialog
        ' returns True.
        If FileDialog.OpenFileDialog(Filename) Then
            GetFileImage(Filename)
        End If
    End Sub
    Private Sub RemovePhotoButton_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles RemovePhotoButton.Click
        ' Clears both the shown image and the stored Base64 text.
        PlayerImage.Source = Nothing
        CurrentPlayer.Photo = ""
    End Sub
    Private Sub LeftColumn_WidthChanged(sender As Object, e As EventArgs)
        ' Writes the new split position back to the options.
        Opt.PhotoLeftWidth = Opt.GetGridSplit(PhotoGrid)
    End Sub
    Private Sub PlayerUserControl_LayoutUpdated(sender As Object, e As EventArgs) Handles Me.LayoutUpdated
        Call SetToolbarIconSize()
    End Sub

    ' While a player is being shown the lists are only loaded, so a stored name that is not in a
    ' list is not written back as removed.
    Private Sub PartnerListBox_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles PartnerListBox.SelectionChanged
        If Not CanFireChangeEvents Then Exit Sub
        ' The old value is kept before it is overwritten so it can go out with the event.
        PreviousPartnerValue = CurrentPlayer.Partner
        CurrentPlayer.Partner = GetListItemsSelected(PartnerListBox)
        RaiseEvent PartnerChanged(Me, CurrentPlayer, PreviousPartnerValue)
    End Sub

    Private Sub PreferNotListBox_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles PreferNotListBox.SelectionChanged
        If Not CanFireChangeEvents Then Exit Sub
        CurrentPlayer.PreferNot = GetListItemsSelected(PreferNotListBox)
    End Sub

    Private Sub ReportOnListBox_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles ReportOnListBox.SelectionChanged
        If Not CanFireChangeEvents Then Exit Sub
        CurrentPlayer.ReportOn = GetListItemsSelected(ReportOnListBox)
    End Sub
    Private Sub ClearPartnerButton_Click(sender As Object, e As RoutedEventArgs) Handles ClearPartnerButton.Click
        ' When something was selected, PartnerListBox_SelectionChanged clears the partner and
        ' raises PartnerChanged with the old one.
        PartnerListBox.SelectedIndex = -1
        ' This catches a stored partner that had no matching list item. In that case clearing the
        ' selection raises no SelectionChanged, so the partner is cleared and reported here.
        If CurrentPlayer.Partner <> "" Then
            PreviousPartnerValue = CurrentPlayer.Partner
            CurrentPlayer.Partner = ""
            If CanFireChangeEvents Then RaiseEvent PartnerChanged(Me, CurrentPlayer, PreviousPartnerValue)
        End If
    End Sub


    Private Sub ClearPreferNotButton_Click(sender As Object, e As RoutedEventArgs) Handles ClearPreferNotButton.Click
        ' The resulting SelectionChanged stores "" as PreferNot, but only while
        ' CanFireChangeEvents is True and something was selected.
        PreferNotListBox.SelectedIndex = -1
    End Sub
    Private Sub ClearReportOnButton_Click(sender As Object, e As RoutedEventArgs) Handles ClearReportOnButton.Click
        ' Through ReportOnListBox_SelectionChanged, this leaves ReportOn as "" on the same terms.
        ReportOnListBox.SelectedIndex = -1
    End Sub
End Class
