Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data

''' <summary>
''' Serves two modes: editing a template's items, sorted by name, or the ledger itself, sorted
''' newest date first with items copyable from templates.
''' </summary>
Public Class LedgerUserControl
    Private Opt As OptionsClass
    Private FinanceItems As ObservableCollection(Of FinanceClass.FinanceItemClass)
    Const Comma As String = ","
    Dim cvLedger As System.Windows.Data.CollectionView
    Private UpdateTemplateName As String
	Private ColumnWidthsValue As String
   	Public Property ColumnWidths As String
		Get
			Return GetColumnWidths()
		End Get
		Set(value As String)
			SetColumnWidths(value)
		End Set
	End Property

 	Public Sub New(ByRef TheseOptions As OptionsClass)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Opt = TheseOptions
    End Sub

    Public Sub Populate(ByRef Items As ObservableCollection(Of FinanceClass.FinanceItemClass), TemplateName As String)
        FinanceItems = Items
        UpdateTemplateName = TemplateName
		'
		' Set Context of DataGrid to the list of Finance Transactions
		'
		LedgerDataGrid.ItemsSource = FinanceItems
		'
		' set up the data sorting view for the listing. This entails setting up
		' a descriptor to sort by Name
		'
		cvLedger = CollectionViewSource.GetDefaultView(LedgerDataGrid.ItemsSource)
		' The default view belongs to the collection, so a second Populate on the same list would
		' stack sort descriptions without this Clear.
		cvLedger.SortDescriptions.Clear()
		cvLedger.SortDescriptions.Add(New System.ComponentModel.SortDescription("Name", System.ComponentModel.ListSortDirection.Ascending))
		'
		' Hide the unneeded toolbar items for the template list
		'
		AddThisButton.Visibility = Visibility.Collapsed
		ItemTemplatesComboBox.Visibility = Visibility.Collapsed
    End Sub

	Public Sub Populate(ByRef Items As ObservableCollection(Of FinanceClass.FinanceItemClass), ByRef TemplateItems As ObservableCollection(Of FinanceClass.FinanceItemClass))
		FinanceItems = Items
		UpdateTemplateName = ""
		'
		' Set Context of DataGrid to the list of Finance Transactions
		'
		LedgerDataGrid.ItemsSource = FinanceItems
		'
		' set up the data sorting view for the listing. This entails setting up
		' a descriptor to sort by ItemDate
		'
		cvLedger = CollectionViewSource.GetDefaultView(LedgerDataGrid.ItemsSource)
		cvLedger.SortDescriptions.Clear()
		cvLedger.SortDescriptions.Add(New System.ComponentModel.SortDescription("ItemDate", System.ComponentModel.ListSortDirection.Descending))
		'
		' set up the items template  list for adding new items of the selected template
		ItemTemplatesComboBox.ItemsSource = TemplateItems.ToList
    End Sub

    Private Sub SetToolbarIconSize()
        ' LayoutUpdated fires after every layout pass, and changing Height starts another, so the
        ' height is set only when the size really changes.
        Static LastIconSize As Double
        Dim newSize As Double = Opt.GetToolBarIconSize(FontSize)
        If LastIconSize <> newSize Then
            LastIconSize = newSize
            LedgerToolBar.Height = LastIconSize
        End If
    End Sub
    Private Sub SetColumnWidths(value As String)
		If value <> "" Then
			' Widths map to columns by position; extra values are ignored, and columns without a
			' value keep their width.
			Dim WidthArray() As String = Split(value, Comma)
			For ColIndex As Integer = 0 To WidthArray.Count - 1
				If ColIndex < LedgerDataGrid.Columns.Count Then
					LedgerDataGrid.Columns(ColIndex).Width = Double.Parse(WidthArray(ColIndex), Globalization.CultureInfo.InvariantCulture)
				End If
			Next
		End If
	End Sub
	''' <summary>
	''' Gives rendered widths in column order, such as "120,85.5,200", or "" when the grid has no
	''' columns. Widths are written with a point in every culture, so the commas only separate them.
	''' </summary>
	Private Function GetColumnWidths() As String
		Dim thisWidth As Double
		Dim thisString As String = ""

		For ColIndex As Integer = 0 To LedgerDataGrid.Columns.Count - 1

			thisWidth = LedgerDataGrid.Columns(ColIndex).ActualWidth

			If thisString = "" Then
				thisString = thisWidth.ToString(Globalization.CultureInfo.InvariantCulture)
			Else
				thisString = thisString & Comma & thisWidth.ToString(Globalization.CultureInfo.InvariantCulture)
			End If
		Next
		Return thisString
	End Function
	Private Sub AddButton_Click(sender As Object, e As RoutedEventArgs) Handles AddButton.Click
		Dim thisItem As New FinanceClass.FinanceItemClass
		FinanceItems.Add(thisItem)
	End Sub

	Private Sub AddThisButton_Click(sender As Object, e As RoutedEventArgs) Handles AddThisButton.Click
		Dim selectedItem As FinanceClass.FinanceItemClass = ItemTemplatesComboBox.SelectedItem
		If selectedItem IsNot Nothing Then
			' Dated today so the copy sorts to the top under the descending date sort.
			Dim thisItem As New FinanceClass.FinanceItemClass(selectedItem)
			thisItem.ItemDate = DateTime.Today
			FinanceItems.Add(thisItem)
		End If
	End Sub

	Private Sub DeleteButton_Click(sender As Object, e As RoutedEventArgs) Handles DeleteButton.Click
		Dim selectedItem As FinanceClass.FinanceItemClass = LedgerDataGrid.SelectedItem
		If selectedItem IsNot Nothing Then
			FinanceItems.Remove(selectedItem)
		End If
	End Sub

	Private Sub LedgerUserControl_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
		' Applied on Loaded because the columns come from ItemsSource, which is empty when the
		' constructor runs.
		SetColumnWidths(Opt.LedgerColumnWidths)
	End Sub

	Private Sub LedgerDataGrid_AutoGeneratingColumn(sender As Object, e As DataGridAutoGeneratingColumnEventArgs) Handles LedgerDataGrid.AutoGeneratingColumn
    End Sub

	Private Sub LedgerUserControl_LayoutUpdated(sender As Object, e As EventArgs) Handles Me.LayoutUpdated
       SetToolbarIconSize()
	End Sub

	Private Sub LedgerDataGrid_RowEditEnding(sender As Object, e As DataGridRowEditEndingEventArgs) Handles LedgerDataGrid.RowEditEnding
		' An empty name means ledger mode; in template mode the finance object announces the
		' template changed after each row edit.
		If UpdateTemplateName <> "" Then
			Opt.Finance.NotifyPropertyChanged(UpdateTemplateName)
		End If
	End Sub

	Private Sub LedgerDataGrid_SelectedCellsChanged(sender As Object, e As SelectedCellsChangedEventArgs) Handles LedgerDataGrid.SelectedCellsChanged

	End Sub

	Private Sub LedgerDataGrid_CurrentCellChanged(sender As Object, e As EventArgs) Handles LedgerDataGrid.CurrentCellChanged

	End Sub

	Private Sub LedgerDataGrid_AddingNewItem(sender As Object, e As AddingNewItemEventArgs) Handles LedgerDataGrid.AddingNewItem

	End Sub

End Class
