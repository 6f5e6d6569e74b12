Imports Xunit

Public Class FinanceTests

    ''' <summary>
    ''' Builds an item with only the fields these tests use; Description stays unset and so prints
    ''' empty.
    ''' </summary>
    Private Shared Function Item(Name As String, Value As Double, Quantity As Double, ItemDate As Date, Optional Fixed As Boolean = False) As FinanceClass.FinanceItemClass
        Return New FinanceClass.FinanceItemClass With {.Name = Name, .Value = Value, .Quantity = Quantity, .ItemDate = ItemDate, .Fixed = Fixed}
    End Function

    <Fact>
    Public Sub BalancesAndPredictionsAreCalculatedOverThePeriodAndListed()
        Dim Finance As New FinanceClass
        ' Day 25 of a 100 day period.
        Finance.PeriodStart = Today.AddDays(-25)
        Finance.PeriodEnd = Today.AddDays(75)
        ' Fees totals 100 * 3 = 300. Grant is Fixed, so it counts once in the prediction instead
        ' of being scaled to the full period.
        Finance.IncomeItems.Add(Item("Fees", 100, 3, Today))
        Finance.IncomeItems.Add(Item("Grant", 200, 1, Today.AddDays(-20), True))
        Finance.IncomeItems.Add(Item("Old fees", 1000, 1, Today.AddDays(-30)))
        Finance.ExpenseItems.Add(Item("Courts", 50, 1, Today))
        Finance.PlayerHourFee = Item("Player hour", 10, 1, Today)
        Finance.CourtHourFee = Item("Court hour", 20, 1, Today)
        Finance.WhatIfIncomeDelta = 2

        Finance.CalculateBalances()

        ' Income is 300 + 200 from the items inside the period; the 1000 of Old fees does not
        ' count.
        Assert.Equal(500.0, Finance.Income)
        Assert.Equal(50.0, Finance.Expense)
        Assert.Equal(450.0, Finance.Balance)
        ' Income 200 + 300 * 100 / 25 = 1400, expense 50 * 4 = 200.
        Assert.Equal(1200.0, Finance.BalancePredict)
        ' Income 500 + 300 / 25 * 1.2 * 75 = 1580, expense 50 + 50 / 25 * 75 = 200.
        Assert.Equal(1380.0, Finance.WhatIfBalance)

        ' A court fee still at 0, or no player fee chosen, leaves its side as predicted.
        Finance.CourtHourFee = New FinanceClass.FinanceItemClass
        Finance.PlayerHourFee = Nothing
        Finance.CalculateBalances()
        Assert.Equal(Finance.BalancePredict, Finance.WhatIfBalance)

        ' Splitting on both line endings keeps the test independent of how ToCSV ends its lines.
        Dim CSV As String() = Finance.ToCSV().Split({vbCrLf, vbLf}, StringSplitOptions.None)
        ' A whole-number balance prints with no decimals.
        Assert.Contains("Balance,450", CSV)
        Dim IncomeAt As Integer = Array.IndexOf(CSV, "Income Items")
        ' Each list starts with its title line and then a header row. Items follow in list order,
        ' so Old fees sits at +4 even though it is outside the period.
        Assert.Equal("Name,Description,ItemDate,Value,Quantity,Total,Fixed", CSV(IncomeAt + 1))
        Assert.StartsWith("Fees,,", CSV(IncomeAt + 2))
        Assert.StartsWith("Old fees,,", CSV(IncomeAt + 4))
        Assert.StartsWith("Courts,,", CSV(Array.IndexOf(CSV, "Expense Items") + 2))

        Dim HTML As String = Finance.ToHTML()
        Assert.Contains("<h2>Income Details</h2>", HTML)
        Assert.Contains("<h2>Expense Details</h2>", HTML)
        For Each Name As String In {"Fees", "Grant", "Old fees", "Courts"}
            Assert.Contains("<td>" & Name & "</td>", HTML)
        Next
        ' The Fixed flag on Grant prints as the word Fixed in its cell.
        Assert.Contains("<td>Fixed</td>", HTML)
    End Sub

    <Fact>
    Public Sub FinanceItemsCopyWholeAndAreEqualByDateNameTotalAndDescription()
        Dim Fee As FinanceClass.FinanceItemClass = Item("Fee", 5, 2, Today, True)
        ' The copy constructor carries Fixed as well, and Total is Value * Quantity = 10.
        Dim Copy As New FinanceClass.FinanceItemClass(Fee)
        Assert.Equal({5.0, 2.0, 10.0}, {Copy.Value, Copy.Quantity, Copy.Total})
        Assert.True(Copy.Fixed)

        ' 5 * 2 and 10 * 1 both total 10, so with the same name and date the items are equal
        ' although Value and Quantity differ; 10 * 2 = 20 is not equal.
        Assert.True(Fee.Equals(Item("Fee", 10, 1, Today)))
        Assert.False(Fee.Equals(Item("Fee", 10, 1, Today.AddDays(1))))
        Assert.False(Fee.Equals(Item("Fees", 10, 1, Today)))
        Assert.False(Fee.Equals(Item("Fee", 10, 2, Today)))
        ' A different description alone makes two items unequal.
        Copy.Description = "Hour 19: Court 1"
        Assert.False(Fee.Equals(Copy))

        ' PostFees adds an hour's bill only once.
        Dim Ledger As New ObjectModel.ObservableCollection(Of FinanceClass.FinanceItemClass) From {Copy}
        ' ObservableCollection.Contains compares with Equals, so a fresh copy is found.
        Assert.Contains(New FinanceClass.FinanceItemClass(Copy), Ledger)
    End Sub

    <Fact>
    Public Sub GameBlockReportsEachHourWithItsCourtsAndPlayers()
        Dim Club As New Club("Ann", "Bob", "Cat", "Dan", "Eve", "Fay")
        Dim Block As New GameBlockClass
        ' Four games fall in two clock hours on two courts, and the 20:03 game reuses court and
        ' players from the first hour.
        For Each Played In {(19, 30, "Court 1", "Ann,Bob", "Cat,Dan"), (19, 45, "Court 2", "Eve", "Fay"),
                            (20, 3, "Court 1", "Ann", "Bob"), (20, 30, "Court 1", "Ann", "Cat")}
            Dim TeamA As List(Of PlayerClass) = Played.Item4.Split(","c).Select(Function(N) Club.Player(N)).ToList()
            Dim TeamB As List(Of PlayerClass) = Played.Item5.Split(","c).Select(Function(N) Club.Player(N)).ToList()
            Dim Game As New GameClass(Played.Item3, TeamA, TeamB, 21, 12)
            Game.GameDate = New Date(2026, 3, 2, Played.Item1, Played.Item2, 0)
            Block.AddGame(Game)
        Next

        Dim Report As List(Of GameBlockClass.StatReportClass) = Block.Report()
        ' Only two hours are reported: the 20:03 game falls into hour 19, so hour 20 holds just
        ' the 20:30 game.
        Assert.Equal(2, Report.Count)
        ' The game entered at 20:03 belongs to the hour before.
        Assert.Equal((New Date(2026, 3, 2), 19, 2, "Court 1, Court 2", 6, "Ann,Bob,Cat,Dan,Eve,Fay"),
                     (Report(0).GameDate, Report(0).Hour, Report(0).CourtCount, Report(0).CourtNames, Report(0).PlayerCount, Report(0).PlayerNames))
        Assert.Equal((20, 1, "Court 1", 2, "Ann,Cat"),
                     (Report(1).Hour, Report(1).CourtCount, Report(1).CourtNames, Report(1).PlayerCount, Report(1).PlayerNames))
    End Sub

End Class
