' Hosts the finance page: it binds to Opt.Finance, builds four ledger controls for income,
' expenses and their templates, and colours the balance and prediction boxes. Games in Opt.Games
' are grouped by date in a GameBlockClass, and each per-hour report is posted as a court-fee
' expense and a player-fee income item. End of year takes two steps. The report button writes an
' HTML report and sets DoneEoFYReport, which enables the archive button once PeriodEnd has
' arrived. Archiving saves the in-period items to XML, removes them from the live lists, advances
' the period by a year and disables the button again.
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Media

Public Class FinanceUserControl
    Private Opt As OptionsClass
    Private ExpenseLedgerControl As LedgerUserControl
    Private IncomeLedgerControl As LedgerUserControl
    Private ExpenseTemplateLedgerControl As LedgerUserControl
    Private IncomeTemplateLedgerControl As LedgerUserControl
    Private EoFY As FinanceClass ' Used for end of financial year reporting and data archiving
    Private DoneEoFYReport As Boolean = False ' Backing variable for CheckEoFY_Status procedure

    ''' <summary>
    ''' The combo boxes get a ToList snapshot of the templates, so templates added later do not
    ''' appear in them. CheckEoFY_Status always leaves the archive button disabled here, because no
    ''' report has been made yet.
    ''' </summary>
    Public Sub New(ByRef TheseOptions As OptionsClass)

        ' This call is required by the designer.
        InitializeComponent()
        Opt = TheseOptions
        Me.DataContext = Opt.Finance
        CourtHourFeeComboBox.ItemsSource = Opt.Finance.ExpenseTemplateItems.ToList
        PlayerHourFeeComboBox.ItemsSource = Opt.Finance.IncomeTemplateItems.ToList
        SetupLedgers()

        CheckEoFY_Status()

    End Sub

#Region " Parameters "
    ''' <summary>
    ''' Only the income ledger's widths are returned.
    ''' </summary>
    Public Function GetLedgerColumnWidths() As String
        Return IncomeLedgerControl.ColumnWidths
    End Function

    Private FormerToolBarIconSize As Double
    ''' <summary>
    ''' LayoutUpdated fires after every layout pass, so the cached size limits writes to the toolbar
    ''' height to the times the computed size actually changes.
    ''' </summary>
    Private Sub SetToolbarIconSize()
        Dim ToolBarIconSize As Double = Opt.GetToolBarIconSize(Me.FontSize)
        If FormerToolBarIconSize <> ToolBarIconSize Then
            FormerToolBarIconSize = ToolBarIconSize
            SummaryToolBar.Height = FormerToolBarIconSize
        End If
    End Sub
#End Region

#Region " Setup "

    ''' <summary>
    ''' The income and expense ledgers receive their items plus the matching templates. The template
    ''' ledgers receive only the template collection and a name string.
    ''' </summary>
    Private Sub SetupLedgers()
        IncomeLedgerControl = New LedgerUserControl(Opt)
        IncomeLedgerControl.Populate(Opt.Finance.IncomeItems, Opt.Finance.IncomeTemplateItems)
        IncomeGrid.Children.Add(IncomeLedgerControl)

        ExpenseLedgerControl = New LedgerUserControl(Opt)
        ExpenseLedgerControl.Populate(Opt.Finance.ExpenseItems, Opt.Finance.ExpenseTemplateItems)
        ExpenceGrid.Children.Add(ExpenseLedgerControl)

        IncomeTemplateLedgerControl = New LedgerUserControl(Opt)
        IncomeTemplateLedgerControl.Populate(Opt.Finance.IncomeTemplateItems, "IncomeTemplateItems")
        IncomeTemplateGrid.Children.Add(IncomeTemplateLedgerControl)

        ExpenseTemplateLedgerControl = New LedgerUserControl(Opt)
        ExpenseTemplateLedgerControl.Populate(Opt.Finance.ExpenseTemplateItems, "ExpenseTemplateItems")
        ExpenceTemplateGrid.Children.Add(ExpenseTemplateLedgerControl)
    End Sub

#End Region

#Region " Maintenence Procedures  "
    ''' <summary>
    ''' Balances are recalculated before recolouring, so the colours match the new figures.
    ''' </summary>
    Private Sub UpdateSummary()
        Opt.Finance.CalculateBalances()
        SetValueColors()
    End Sub
    ''' <summary>
    ''' A negative value is shown red, and zero or above is dark green. For example, -5 is red and 0
    ''' is green.
    ''' </summary>
    Private Sub SetValueColors()
        If Opt.Finance.Balance < 0 Then
            BalanceTextBox.Foreground = Brushes.Red
        Else
            BalanceTextBox.Foreground = Brushes.DarkGreen
        End If
        If Opt.Finance.BalancePredict < 0 Then
            PredictTextBox.Foreground = Brushes.Red
        Else
            PredictTextBox.Foreground = Brushes.DarkGreen
        End If

    End Sub
    ''' <summary>
    ''' A game counts only if it is inside the period and on a day after GamesCheckedDate. A run
    ''' that stamps today means the next run starts from tomorrow's games. Consecutive qualifying
    ''' games with the same date form one block, and the block is reported and reset when the date
    ''' changes. This relies on Opt.Games being ordered by date.
    ''' </summary>
    Private Sub AnalyseGames()
        Dim LastGamesChecked As Date = Nothing
        Dim GameBlock As New GameBlockClass
        Dim StatReport As List(Of GameBlockClass.StatReportClass)

        For Each G As GameClass In Opt.Games
            If Opt.Finance.IsWithinPeriod(G.GameDate) AndAlso
                G.GameDate.Date > Opt.Finance.GamesCheckedDate Then
                If G.GameDate.Date <> GameBlock.GameDate Then
                    StatReport = GameBlock.Report()
                    PostFees(StatReport)
                    GameBlock.Reset()
                End If
                GameBlock.AddGame(G)
            End If
        Next

        ' Posts the last block, which the loop never flushes because no later date follows it.
        StatReport = GameBlock.Report()
        PostFees(StatReport)

        Opt.Finance.GamesCheckedDate = Today()

        UpdateSummary()
    End Sub
    ''' <summary>
    ''' Each hour stat becomes one expense item using CourtHourFee, with quantity equal to the court
    ''' count. It also becomes one income item using PlayerHourFee, with quantity equal to the
    ''' player count. For hour 9, for example, the description reads "Hour 9: " followed by the
    ''' names. If a fee is not chosen, that side gets no items. The Contains check skips any item
    ''' equal to one already in the list.
    ''' </summary>
    Private Sub PostFees(ByRef StatReport As List(Of GameBlockClass.StatReportClass))
        Dim ExpenseItem As FinanceClass.FinanceItemClass
        Dim IncomeItem As FinanceClass.FinanceItemClass

        For Each HourStat As GameBlockClass.StatReportClass In StatReport
            If Not Opt.Finance.CourtHourFee Is Nothing Then
                ExpenseItem = New FinanceClass.FinanceItemClass(Opt.Finance.CourtHourFee)
                ExpenseItem.ItemDate = HourStat.GameDate
                ExpenseItem.Quantity = HourStat.CourtCount
                ExpenseItem.Description = "Hour " & CStr(HourStat.Hour) & ": " & HourStat.CourtNames
                If Not Opt.Finance.ExpenseItems.Contains(ExpenseItem) Then
                    Opt.Finance.ExpenseItems.Add(ExpenseItem)
                End If
            End If

            If Not Opt.Finance.PlayerHourFee Is Nothing Then
                IncomeItem = New FinanceClass.FinanceItemClass(Opt.Finance.PlayerHourFee)
                IncomeItem.ItemDate = HourStat.GameDate
                IncomeItem.Quantity = HourStat.PlayerCount
                IncomeItem.Description = "Hour " & CStr(HourStat.Hour) & ": " & HourStat.PlayerNames
                If Not Opt.Finance.IncomeItems.Contains(IncomeItem) Then
                    Opt.Finance.IncomeItems.Add(IncomeItem)
                End If
            End If


        Next
    End Sub

    ''' <summary>
    ''' The button is enabled only after a report has been made in this session and today is on or
    ''' after PeriodEnd.
    ''' </summary>
    Private Sub CheckEoFY_Status()
        EoFYButton.IsEnabled = False
        If DoneEoFYReport AndAlso Today() >= Opt.Finance.PeriodEnd Then
            EoFYButton.IsEnabled = True
        End If
    End Sub

    ''' <summary>
    ''' Gives "FY" followed by the four-digit year of PeriodEnd.
    ''' </summary>
    Private Function GetFinancialYear() As String
        Return "FY" & Opt.Finance.PeriodEnd.ToString("yyyy")
    End Function
    ''' <summary>
    ''' Builds a separate FinanceClass snapshot of the current period. Income and expense items are
    ''' removed from the live lists only when ArchiveItems is True. Templates are always copied and
    ''' never removed.
    ''' </summary>
    Private Sub CreateEoFY(ArchiveItems As Boolean)
        EoFY = New FinanceClass

        CopyFinanceInfo(Opt.Finance, EoFY)

        CopyFinanceItems(Opt.Finance.IncomeItems, EoFY.IncomeItems, ArchiveItems)
        CopyFinanceItems(Opt.Finance.ExpenseItems, EoFY.ExpenseItems, ArchiveItems)
        CopyFinanceItems(Opt.Finance.IncomeTemplateItems, EoFY.IncomeTemplateItems, False)
        CopyFinanceItems(Opt.Finance.ExpenseTemplateItems, EoFY.ExpenseTemplateItems, False)

        EoFY.CalculateBalances()

    End Sub

    ''' <summary>
    ''' Cancelling the save dialog exits before any snapshot is built. The live items are left in
    ''' place because ArchiveItems is False. The finished file is then opened with its default
    ''' handler.
    ''' </summary>
    Private Sub CreateEoFY_Report()

        Dim FileDialog As New FileDialogClass
        Dim Filename As String = IO.Path.Combine(My.Application.Info.DirectoryPath, GetFinancialYear() & " FinancialReport.html")
        If Not FileDialog.SaveFileDialog(Filename) Then Exit Sub
        CreateEoFY(False)
        Dim Report As String = EoFY.ToHTML()

        My.Computer.FileSystem.WriteAllText(Filename, Report, False)
        Process.Start(Filename)
        DoneEoFYReport = True
        CheckEoFY_Status()
    End Sub

    ''' <summary>
    ''' The steps run in this order: confirm, choose a file, build the snapshot (which removes
    ''' in-period items from the live lists), save, and only then move the period forward. If the
    ''' user cancels either prompt, nothing changes.
    ''' </summary>
    Private Sub CreateEoFY_Data()

        If MsgBox("This will archive current items and advance start and end dates by one year." & vbCrLf &
                  "Are you sure?", MsgBoxStyle.OkCancel) = MsgBoxResult.Cancel Then Exit Sub

        Dim FileDialog As New FileDialogClass
        Dim Filename As String = IO.Path.Combine(My.Application.Info.DirectoryPath, GetFinancialYear() & " FinancialData.xml")
        If Not FileDialog.SaveFileDialog(Filename) Then Exit Sub
        CreateEoFY(True)
        Dim OptLib As New OptionsLibraryWPFClass
        OptLib.SaveAs(EoFY, Filename)

        ' Moving both ends forward by one year puts the next period's items inside IsWithinPeriod
        ' and leaves the archived period outside it.
        Opt.Finance.PeriodStart = Opt.Finance.PeriodStart.AddYears(1)
        Opt.Finance.PeriodEnd = Opt.Finance.PeriodEnd.AddYears(1)
        Opt.Finance.CalculateBalances()

        DoneEoFYReport = False
        CheckEoFY_Status()
    End Sub
    Private Sub CopyFinanceInfo(ByRef FromFinance As FinanceClass, ByRef ToFinance As FinanceClass)
        ToFinance.GamesCheckedDate = FromFinance.GamesCheckedDate
        ' Clone the fee templates so the archived copy does not share fee objects with the live
        ' finance data. A fee not chosen stays Nothing.
        ToFinance.CourtHourFee = FromFinance.CourtHourFee?.Clone()
        ToFinance.PeriodStart = FromFinance.PeriodStart
        ToFinance.PeriodEnd = FromFinance.PeriodEnd
        ToFinance.PlayerHourFee = FromFinance.PlayerHourFee?.Clone()
    End Sub
    ''' <summary>
    ''' Iterating from the end means RemoveAt does not shift the indices still to be visited. As a
    ''' result, ToItems receives the items in reverse order. The period test always uses the live
    ''' Opt.Finance dates.
    ''' </summary>
    Private Sub CopyFinanceItems(ByRef FromItems As ObservableCollection(Of FinanceClass.FinanceItemClass),
                               ByRef ToItems As ObservableCollection(Of FinanceClass.FinanceItemClass),
                                ArchiveItems As Boolean)
        ToItems.Clear()
        For j As Integer = FromItems.Count - 1 To 0 Step -1
            If Opt.Finance.IsWithinPeriod(FromItems.Item(j).ItemDate) Then
                ToItems.Add(FromItems.Item(j))
                If ArchiveItems Then
                    FromItems.RemoveAt(j)
                End If
            End If
        Next


    End Sub

#End Region

#Region " Events "

    Private Sub UpdateButton_Click(sender As Object, e As RoutedEventArgs) Handles UpdateButton.Click
        UpdateSummary()
    End Sub

    Private Sub UpdateGamesButton_Click(sender As Object, e As RoutedEventArgs) Handles UpdateGamesButton.Click
        AnalyseGames()
    End Sub

    Private Sub ExportButton_Click(sender As Object, e As RoutedEventArgs) Handles ExportButton.Click
        ' Puts the CSV text of the whole finance data on the clipboard.
        Clipboard.SetText(Opt.Finance.ToCSV())
    End Sub
    Private Sub EoFYButton_Click(sender As Object, e As RoutedEventArgs) Handles EoFYButton.Click
        CreateEoFY_Data()
    End Sub

    Private Sub EoFYReportButton_Click(sender As Object, e As RoutedEventArgs) Handles EoFYReportButton.Click
        CreateEoFY_Report()
    End Sub
    ''' <summary>
    ''' Colours the boxes from the loaded balances without recalculating them.
    ''' </summary>
    Private Sub FinanceUserControl_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        SetValueColors()
    End Sub

    Private Sub FinanceUserControl_LayoutUpdated(sender As Object, e As EventArgs) Handles Me.LayoutUpdated
        SetToolbarIconSize()
    End Sub

#End Region

End Class
