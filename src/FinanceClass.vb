' Holds one period's income and expense ledgers as observable collections of items. It computes
' their totals, the balance, a projected end-of-period balance and a what-if balance, and exports
' a summary as CSV or HTML. Every property setter raises PropertyChanged so bound views refresh,
' and values that depend on another value are raised along with it. Income, Expense and the
' balances change only when CalculateBalances runs. CalculateBalances filters items to
' PeriodStart..PeriodEnd through IsWithinPeriod and reads the FixedSum field that each
' TotalForItems call leaves behind. The exporters report those stored results, and the nested item
' class keeps its Total as Value times Quantity.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Text

Public Class FinanceClass
    Implements INotifyPropertyChanged
#Region "Notify Property Changed"
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Public, unlike the item class's version, so callers can raise a notification for any
    ''' property name; the setters pass NameOf so the names stay in step with the properties.
    ''' </summary>
    Public Sub NotifyPropertyChanged(info As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
    End Sub
#End Region
#Region "Properties"
    ''' <summary>
    ''' Set by CalculateBalances as Income minus Expense, unrounded; editing the ledgers does not
    ''' update it until that method runs again.
    ''' </summary>
    Public Property Balance As Double
        Get
            Return BalanceValue
        End Get
        Set(value As Double)
            BalanceValue = value
            NotifyPropertyChanged(NameOf(Balance))
        End Set
    End Property
    ''' <summary>
    ''' Set by CalculateBalances from PredictTotal for both sides, rounded to two decimals.
    ''' </summary>
    Public Property BalancePredict As Double
        Get
            Return BalancePredictValue
        End Get
        Set(value As Double)
            BalancePredictValue = value
            NotifyPropertyChanged(NameOf(BalancePredict))
        End Set
    End Property
    Public Property Expense As Double
        Get
            Return ExpenseValue
        End Get
        Set(value As Double)
            ExpenseValue = value
            NotifyPropertyChanged(NameOf(Expense))
        End Set
    End Property
    ''' <summary>
    ''' Replacing the collection raises ExpenseItems, but adding, removing or editing items raises
    ''' only the collection's or the item's own events, and neither recomputes Expense.
    ''' </summary>
    Public Property ExpenseItems As ObservableCollection(Of FinanceItemClass)
        Get
            Return ExpenseItemsValue
        End Get
        Set(value As ObservableCollection(Of FinanceItemClass))
            ExpenseItemsValue = value
            NotifyPropertyChanged(NameOf(ExpenseItems))
        End Set
    End Property
    Public Property ExpenseTemplateItems As ObservableCollection(Of FinanceItemClass)
        Get
            Return ExpenseTemplateItemsValue
        End Get
        Set(value As ObservableCollection(Of FinanceItemClass))
            ExpenseTemplateItemsValue = value
            NotifyPropertyChanged(NameOf(ExpenseTemplateItems))
        End Set
    End Property
    Public Property GamesCheckedDate As DateTime
        Get
            Return GamesCheckedDateValue
        End Get
        Set(value As DateTime)
            GamesCheckedDateValue = value
            NotifyPropertyChanged(NameOf(GamesCheckedDate))
        End Set
    End Property
    Public Property Income As Double
        Get
            Return IncomeValue
        End Get
        Set(value As Double)
            IncomeValue = value
            NotifyPropertyChanged(NameOf(Income))
        End Set
    End Property
    Public Property IncomeItems As ObservableCollection(Of FinanceItemClass)
        Get
            Return IncomeItemsValue
        End Get
        Set(value As ObservableCollection(Of FinanceItemClass))
            IncomeItemsValue = value
            NotifyPropertyChanged(NameOf(IncomeItems))
        End Set
    End Property
    Public Property IncomeTemplateItems As ObservableCollection(Of FinanceItemClass)
        Get
            Return IncomeTemplateItemsValue
        End Get
        Set(value As ObservableCollection(Of FinanceItemClass))
            IncomeTemplateItemsValue = value
            NotifyPropertyChanged(NameOf(IncomeTemplateItems))
        End Set
    End Property
    ''' <summary>
    ''' Today has no time part, so on the end day itself this is False when PeriodEnd is a bare
    ''' date. It has no setter, so the PeriodEnd setter raises its notification.
    ''' </summary>
    Public ReadOnly Property IsAfterPeriodEnd As Boolean
        Get
            If Today > PeriodEndValue Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property
    ''' <summary>
    ''' Its Total is the current hourly rate that the expense what-if scales. The default is a new
    ''' item with Value 0 and so Total 0, which makes the ratio fall back to 1 until a Value is set.
    ''' </summary>
    Public Property CourtHourFee As FinanceItemClass
        Get
            Return CourtHourFeeValue
        End Get
        Set(value As FinanceItemClass)
            CourtHourFeeValue = value
            NotifyPropertyChanged(NameOf(CourtHourFee))
        End Set
    End Property
    Public Property PeriodStart As Date
        Get
            Return PeriodStartValue
        End Get
        Set (value As Date)
            PeriodStartValue = value
            NotifyPropertyChanged(NameOf(PeriodStart))
            ' Keeps GamesCheckedDate no earlier than PeriodStart: moving the start past it drags
            ' it forward to the new start, while moving the start back leaves it alone.
            If GamesCheckedDateValue < PeriodStartValue Then
                GamesCheckedDate = value
                NotifyPropertyChanged(NameOf(GamesCheckedDate))
            End If
        End Set
    End Property
    Public Property PeriodEnd As Date
        Get
            Return PeriodEndValue
        End Get
        Set (value As Date)
            PeriodEndValue = value
            NotifyPropertyChanged(NameOf(PeriodEnd))
            NotifyPropertyChanged(NameOf(IsAfterPeriodEnd))
        End Set
    End Property
    ''' <summary>
    ''' Its Total is the current hourly rate that the income what-if scales, with the same zero
    ''' default as CourtHourFee.
    ''' </summary>
    Public Property PlayerHourFee As FinanceItemClass
        Get
            Return PlayerHourFeeValue
        End Get
        Set(value As FinanceItemClass)
            PlayerHourFeeValue = value
            NotifyPropertyChanged(NameOf(PlayerHourFee))
        End Set
    End Property
    ''' <summary>
    ''' Output of CalculateBalances, rounded to two decimals.
    ''' </summary>
    Public Property WhatIfBalance As Double
        Get
            Return WhatIfBalanceValue
        End Get
        set (value As Double)
            WhatIfBalanceValue = value
            NotifyPropertyChanged(NameOf(WhatIfBalance))
        End Set
    End Property
    ''' <summary>
    ''' The two deltas are inputs, added to the court and player hourly rates respectively; a change
    ''' takes effect only on the next CalculateBalances call.
    ''' </summary>
    Public Property WhatIfExpenseDelta As Double
        Get
            Return WhatIfExpenseDeltaValue
        End Get
        set (value As Double)
            WhatIfExpenseDeltaValue = value
            NotifyPropertyChanged(NameOf(WhatIfExpenseDelta))
        End Set
    End Property
    Public Property WhatIfIncomeDelta As Double
        Get
            Return WhatIfIncomeDeltaValue
        End Get
        set (value As Double)
            WhatIfIncomeDeltaValue = value
            NotifyPropertyChanged(NameOf(WhatIfIncomeDelta))
        End Set
    End Property
#End Region

#Region "SubClass"
    ''' <summary>
    ''' A ledger line whose Total is Value per unit times Quantity. Fixed marks amounts that
    ''' PredictTotal and WhatIfTotal treat as already complete rather than extrapolating them over
    ''' the period.
    ''' </summary>
    Public Class FinanceItemClass
        Implements IEquatable(Of FinanceItemClass)
        Implements INotifyPropertyChanged
#Region "Notify Property Changed"

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        Private Sub NotifyPropertyChanged(info As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
        End Sub
#End Region
#Region "Properties"
        Public Property Name As String
            Get
                Return NameValue
            End Get
            Set(value As String)
                NameValue = value
                NotifyPropertyChanged(NameOf(Name))
            End Set
        End Property
        Public Property Description As String
            Get
                Return DescriptionValue
            End Get
            Set(value As String)
                DescriptionValue = value
                NotifyPropertyChanged(NameOf(Description))
            End Set
        End Property
        Public Property ItemDate As DateTime
            Get
                Return ItemDateValue
            End Get
            Set(value As DateTime)
                ItemDateValue = value
                NotifyPropertyChanged(NameOf(ItemDate))
            End Set
        End Property
        ''' <summary>
        ''' Total is stored rather than computed in its getter, so the Value and Quantity setters
        ''' each recompute it and raise Total too. With the default Quantity 1, Value 12.5 gives
        ''' Total 12.5, and then Quantity 4 gives 50.
        ''' </summary>
        Public Property Value As Double
            Get
                Return ValueValue
            End Get
            Set(value As Double)
                ValueValue = value
                NotifyPropertyChanged(NameOf(Value))
                TotalValue = ValueValue * QuantityValue
                NotifyPropertyChanged(NameOf(Total))
            End Set
        End Property
        Public Property Quantity As Double
            Get
                Return QuantityValue
            End Get
            Set(value As Double)
                QuantityValue = value
                NotifyPropertyChanged(NameOf(Quantity))
                TotalValue = ValueValue * QuantityValue
                NotifyPropertyChanged(NameOf(Total))
            End Set
        End Property
        Public ReadOnly Property Total As Double
            Get
                Return TotalValue
            End Get
        End Property
        Public Property Fixed As Boolean
            Get
                Return FixedValue
            End Get
            Set(value As Boolean)
                FixedValue = value
                NotifyPropertyChanged(NameOf(Fixed))
            End Set
        End Property
#End Region
#Region "New"
        Public Sub New()
        End Sub
        ''' <summary>
        ''' Copies through the property setters, so each assignment raises PropertyChanged on the
        ''' new object. Setting Value last recomputes Total from the copied Value and Quantity,
        ''' replacing the TotalValue assigned just before it.
        ''' </summary>
        Public Sub New(Item As FinanceItemClass)
            Description = Item.Description
            Fixed = Item.Fixed
            ItemDate = Item.ItemDate
            Name = Item.Name
            Quantity = Item.Quantity
            TotalValue = Item.Total
            Value = Item.Value
        End Sub
#End Region
#Region "Overrides"
        Public Overrides Function ToString() As String
            Return Name
        End Function
#End Region
#Region "Methods"
        ''' <summary>
        ''' Returns a separate item with the same fields, built by the copy constructor.
        ''' </summary>
        Public Function Clone() As FinanceItemClass
            Return New FinanceItemClass(Me)
        End Function

        ''' <summary>
        ''' Field order matches the header that ExportLedger writes. Commas inside Name and
        ''' Description become semicolons so they cannot split a field; the other fields use their
        ''' default string forms, with ItemDate as a short date and Fixed as True or False.
        ''' </summary>
        Public Function ToCSV() As String
            Return Name.Replace(",", ";") & "," & DescriptionValue.Replace(",", ";") & "," & ItemDate.ToShortDateString & "," & ValueValue & "," & QuantityValue.ToString & "," & TotalValue.ToString & "," & FixedValue.ToString
        End Function

        ''' <summary>
        ''' Emits seven cells in the column order of ReportOnLedger's header. Value and Total use
        ''' the current culture's currency format and Quantity its plain form, and a non-fixed item
        ''' gets an empty last cell.
        ''' </summary>
        Public Function ToHTML() As String
            Dim Row As New StringBuilder
            With Row
                .AppendLine("  <tr>")
                .AppendLine("    <td>" & Name & "</td>")
                .AppendLine("    <td>" & Description & "</td>")
                .AppendLine("    <td>" & ItemDate.ToString("d") & "</td>")
                .AppendLine("    <td>" & Value.ToString("C") & "</td>")
                .AppendLine("    <td>" & Quantity & "</td>")
                .AppendLine("    <td>" & Total.ToString("C") & "</td>")
                If Fixed Then
                    .AppendLine("    <td>Fixed</td>")
                Else
                    .AppendLine("    <td></td>")
                End If
                .AppendLine("  </tr>")
            End With
            Return Row.ToString
        End Function
#End Region
#Region "Equals"
        ''' <summary>
        ''' Compares date, name, Total and description in that order and returns False at the first
        ''' mismatch. Value, Quantity and Fixed are not compared, so Value 10 with Quantity 2 equals
        ''' Value 20 with Quantity 1 when the other fields match.
        ''' </summary>
        Public Overloads Function Equals(other As FinanceItemClass) As Boolean Implements IEquatable(Of FinanceItemClass).Equals
            If other Is Nothing Then
                Return False
            ElseIf Not ItemDate.Equals(other.ItemDate) Then
                Return False
            ElseIf Not Name.Equals(other.Name) Then
                Return False
            ElseIf Not TotalValue.Equals(other.TotalValue) Then
                Return False
            ElseIf Not Description.Equals(other.Description) Then
                Return False
            End If
            Return True
        End Function
#End Region

#Region "Variables"
        ''' <summary>
        ''' A new item starts named "Name", dated today, with Value 0 and Quantity 1, so Total 0,
        ''' and it is not fixed.
        ''' </summary>
        Private NameValue As String = "Name"
        Private DescriptionValue As String = ""
        Private ItemDateValue As DateTime = Today
        Private ValueValue As Double
        Private QuantityValue As Double = 1
        Private TotalValue As Double
        Private FixedValue As Boolean = False
#End Region
    End Class

#End Region

#Region "Variables"
    Private CourtHourFeeValue As New FinanceItemClass
    Private BalanceValue As Double
    Private BalancePredictValue As Double
    Private ExpenseValue As Double
    Private ExpenseItemsValue As New ObservableCollection(Of FinanceItemClass)
    Private ExpenseTemplateItemsValue As New ObservableCollection(Of FinanceItemClass)
    ''' <summary>
    ''' Starts 365 days before the day the object is created; the PeriodStart setter may move it
    ''' forward.
    ''' </summary>
    Private GamesCheckedDateValue As Date = Today.AddDays(-365)
    Private IncomeValue As Double
    Private IncomeItemsValue As New ObservableCollection(Of FinanceItemClass)
    Private IncomeTemplateItemsValue As New ObservableCollection(Of FinanceItemClass)
    ''' <summary>
    ''' Both start as today, so a fresh object's period is a single day, and PredictTotal and
    ''' WhatIfTotal treat it as already ended.
    ''' </summary>
    Private PeriodStartValue As Date = Today
    Private PeriodEndValue As Date = Today
    Private PlayerHourFeeValue As New FinanceItemClass
    ''' <summary>
    ''' Shared by ToHTML and the private HTML subs. ReportStyle, ReportSummary and ReportOnLedger
    ''' append to it, so they rely on ToHTML having assigned it first.
    ''' </summary>
    Private ReportBuilder As StringBuilder
    Private WhatIfBalanceValue As Double
    Private WhatIfExpenseDeltaValue As Double
    Private WhatIfIncomeDeltaValue As Double
#End Region

#Region "Methods"
#Region "Calculations"

    ''' <summary>
    ''' Order matters here because each TotalForItems call overwrites FixedSum, so each fixed sum is
    ''' copied out straight after the call that produced it. Each property assignment raises its own
    ''' notification, so listeners see the five results change one at a time.
    ''' </summary>
    Public Sub CalculateBalances()
        Dim IncomeFixedSum As Double = 0
        Dim ExpenseFixedSum As Double = 0
        Income = TotalForItems(IncomeItemsValue)
        IncomeFixedSum = FixedSum
        Expense = TotalForItems(ExpenseItemsValue)
        ExpenseFixedSum = FixedSum
        Balance = Income - Expense
        Dim IncomePredict As Double = PredictTotal(Income, IncomeFixedSum)
        Dim ExpensePredict As Double = PredictTotal(Expense, ExpenseFixedSum)
        BalancePredict = Math.Round(IncomePredict - ExpensePredict, 2)
        ' The current hourly rates are the fee items' Totals, that is Value * Quantity, or 0 when no
        ' fee template is chosen. Player fees scale the income side and court fees the expense side.
        Dim IncomeWhatIfTotal As Double = WhatIfTotal(Income, IncomeFixedSum, If(PlayerHourFeeValue?.Total, 0), WhatIfIncomeDeltaValue)
        Dim ExpenseWhatIfTotal As Double = WhatIfTotal(Expense, ExpenseFixedSum, If(CourtHourFeeValue?.Total, 0), WhatIfExpenseDeltaValue)
        WhatIfBalance = Math.Round(IncomeWhatIfTotal - ExpenseWhatIfTotal, 2)
    End Sub

    ''' <summary>
    ''' Inclusive at both ends. The argument's time of day is dropped first, so an item timed late
    ''' on the end day still counts, while PeriodStart and PeriodEnd are compared as stored.
    ''' </summary>
    Public Function IsWithinPeriod(ThisDate As DateTime) As Boolean
        Dim ThatDate As Date = ThisDate.Date
        If ThatDate < PeriodStart Then
            Return False
        ElseIf ThatDate > PeriodEnd Then
            Return False
        Else
            Return True
        End If
    End Function

#End Region
#Region "Export functionality"
    ''' <summary>
    ''' Total is not copied; the Quantity and Value setters recompute it from the copied fields.
    ''' </summary>
    Public Function Clone(Item As FinanceItemClass) As FinanceItemClass
        Dim NewItem As New FinanceItemClass With
                {
                    .Description = Item.Description,
                    .Fixed = Item.Fixed,
                    .ItemDate = Item.ItemDate,
                    .Name = Item.Name,
                    .Quantity = Item.Quantity,
                    .Value = Item.Value
                }
        Return NewItem
    End Function

    ''' <summary>
    ''' The summary figures are whatever CalculateBalances last stored, and nothing is recomputed
    ''' here. Each ledger section gets its own header row, and every item is exported whether or not
    ''' it falls inside the period counted by the totals above it.
    ''' </summary>
    Public Function ToCSV() As String
        Dim CSV As New StringBuilder

        CSV.AppendLine("GameOn financial summary")
        CSV.AppendLine("Period Start," & PeriodStart)
        CSV.AppendLine("Period End," & PeriodEnd)
        CSV.AppendLine("Income total," & Income)
        CSV.AppendLine("Expense total," & Expense)
        CSV.AppendLine("Balance," & Balance)
        CSV.AppendLine("Predict Balance," & BalancePredict)
        CSV.AppendLine("")
        CSV.AppendLine("Income Items")
        ExportLedger(CSV, IncomeItemsValue)
        CSV.AppendLine("")
        CSV.AppendLine("Expense Items")
        ExportLedger(CSV, ExpenseItemsValue)
        Return CSV.ToString
    End Function

    ''' <summary>
    ''' ReportBuilder is replaced on each call, so the helper subs append to a fresh report. The
    ''' DOCTYPE is the builder's starting text, so &lt;html&gt; follows it on the same line. As in
    ''' ToCSV, the figures are the stored ones and the ledgers are listed in full.
    ''' </summary>
    Public Function ToHTML() As String
        ReportBuilder = New StringBuilder("<!DOCTYPE html>")
        With ReportBuilder
            .AppendLine("<html>")
            .AppendLine()
            .AppendLine("<head>")
            ReportStyle()
            .AppendLine("</head>")
            .AppendLine()
            .AppendLine("<body>")
            .AppendLine("<h1>Financial Report</h1>")
            ReportSummary()
            ReportOnLedger("Income Details", IncomeItems)
            ReportOnLedger("Expense Details", ExpenseItems)
            .AppendLine("</body>")
            .AppendLine()
            .AppendLine("</html>")
        End With
        Return ReportBuilder.ToString
    End Function

#End Region
#Region "Private Functions"

    Private Sub ExportLedger(ByRef CSV As StringBuilder, ByRef Ledger As ObservableCollection(Of FinanceItemClass))
        CSV.AppendLine("Name,Description,ItemDate,Value,Quantity,Total,Fixed")
        For Each Item As FinanceItemClass In Ledger
            CSV.AppendLine(Item.ToCSV)
        Next
    End Sub

    ''' <summary>
    ''' Returns the sum of Totals for items dated inside the period and, as a side effect, leaves
    ''' the fixed part of that sum in FixedSum after resetting it to 0. In-period items of 100 fixed
    ''' and 50 variable give 150 with FixedSum 100, an out-of-period item adds to neither, and an
    ''' empty collection gives 0 for both.
    ''' </summary>
    Private Function TotalForItems(ByRef Items As ObservableCollection(Of FinanceItemClass)) As Double
        Dim Sum As Double = 0
        FixedSum = 0
        For Each Item As FinanceItemClass In Items
            If IsWithinPeriod(Item.ItemDate) Then
                Sum += Item.Total
                If Item.Fixed Then
                    FixedSum += Item.Total
                End If
            End If
        Next
        Return Sum
    End Function

    ''' <summary>
    ''' Holds the result of the last TotalForItems call, read by CalculateBalances.
    ''' </summary>
    Private FixedSum As Double

    ''' <summary>
    ''' Fixed amounts count as complete, and the variable part is extrapolated from the days elapsed
    ''' to the whole period. With Fixed 200, Total 500 and day 25 of a 100-day period, the result is
    ''' 200 + 300 * 100 / 25 = 1400. Once Today reaches PeriodEnd the total is returned unchanged,
    ''' and on or before the start day, with no elapsed days to divide by, only Fixed is returned.
    ''' </summary>
    Private Function PredictTotal(Total As Double, Fixed As Double) As Double
        Dim VariableSum As Double = Total - Fixed
        If Today >= PeriodEndValue Then
            Return Fixed + VariableSum
        End If
        Dim PeriodLength As Double = DateDiff(DateInterval.Day, PeriodStartValue, PeriodEndValue)
        Dim elapsed_days As Double = DateDiff(DateInterval.Day, PeriodStartValue, Today)
        If elapsed_days > 0 Then
            Return Fixed + VariableSum * PeriodLength / elapsed_days
        Else
            Return Fixed
        End If
    End Function

    ''' <summary>
    ''' Only the days not yet elapsed are rescaled, by the ratio of the changed rate to the current
    ''' rate. For example, with Fixed 200, Total 500, day 25 of a 100-day period, CurrentRate 10 and
    ''' Delta 2, the ratio is 1.2, the remaining 75 days add 300 / 25 * 1.2 * 75 = 1080, and the
    ''' result is 1580. With Delta 0, or a CurrentRate of 0 that no change can scale, this equals
    ''' PredictTotal.
    ''' </summary>
    Private Function WhatIfTotal(Total As Double, Fixed As Double, CurrentRate As Double, Delta As Double) As Double
        Dim VariableSum As Double = Total - Fixed
        ' On or past the end no days remain to rescale, so the delta has no effect and the
        ' observed total is returned.
        If Today >= PeriodEndValue Then
            Return Fixed + VariableSum
        End If
        Dim PeriodLength As Double = DateDiff(DateInterval.Day, PeriodStartValue, PeriodEndValue)
        Dim elapsed_days As Double = DateDiff(DateInterval.Day, PeriodStartValue, Today)
        If elapsed_days > 0 Then
            ' A CurrentRate of 0 gives Ratio 1 rather than a division by zero. A Delta equal to
            ' minus the rate gives Ratio 0, so the remaining days add nothing and the result is
            ' Total.
            Dim Ratio As Double = If(CurrentRate = 0, 1, (CurrentRate + Delta) / CurrentRate)
            Dim RemainingTotal As Double = VariableSum / elapsed_days * Ratio * (PeriodLength - elapsed_days)
            Return Fixed + VariableSum + RemainingTotal
        Else
            Return Fixed
        End If
    End Function
#End Region
#Region "HTML"
    ''' <summary>
    ''' Styles every table at full width and shades even rows. The header row counts as the first
    ''' row, so the first item row is the shaded one.
    ''' </summary>
    Private Sub ReportStyle()
        With ReportBuilder
            .AppendLine("<style>")
            .AppendLine("  table {width: 100%; }")
            .AppendLine("  tr:nth-child(even) {background-color: azure}")
            .AppendLine("</style>")
            .AppendLine()
        End With
    End Sub

    ''' <summary>
    ''' Places two label-value pairs on each row, with dates in short date format and amounts in the
    ''' current culture's currency format.
    ''' </summary>
    Private Sub ReportSummary()
        With ReportBuilder
            .AppendLine()
            .AppendLine("<h2>Financial Summary</h2>")
            .AppendLine("<table>")
            .AppendLine("  <tr>")
            .AppendLine("    <td>Period Start</td>")
            .AppendLine("    <td>" & PeriodStart.ToString("d") & "</td>")
            .AppendLine("    <td>Period End</td>")
            .AppendLine("    <td>" & PeriodEnd.ToString("d") & "</td>")
            .AppendLine("  </tr>")
            .AppendLine("  <tr>")
            .AppendLine("    <td>Income Total</td>")
            .AppendLine("    <td>" & Income.ToString("c") & "</td>")
            .AppendLine("    <td>Expense Total</td>")
            .AppendLine("    <td>" & Expense.ToString("c") & "</td>")
            .AppendLine("  </tr>")
            .AppendLine("  <tr>")
            .AppendLine("    <td>Balance</td>")
            .AppendLine("    <td>" & Balance.ToString("c") & "</td>")
            .AppendLine("    <td>Predict Balance</td>")
            .AppendLine("    <td>" & BalancePredict.ToString("c") & "</td>")
            .AppendLine("  </tr>")
            .AppendLine("</table>")
        End With
    End Sub

    ''' <summary>
    ''' Writes the caption and header row, then one row per item from FinanceItemClass.ToHTML in
    ''' collection order, with no period filter. An empty ledger yields a table with only the header
    ''' row.
    ''' </summary>
    Private Sub ReportOnLedger(Caption As String, ByRef Ledger As ObservableCollection(Of FinanceItemClass))
        With ReportBuilder
            .AppendLine("  <h2>" & Caption & "</h2>")
            .AppendLine("<table>")
            .AppendLine("  <tr>")
            .AppendLine("    <th>Name</th>")
            .AppendLine("    <th>Description</th>")
            .AppendLine("    <th>Item Date</th>")
            .AppendLine("    <th>Value</th>")
            .AppendLine("    <th>Quantity</th>")
            .AppendLine("    <th>Total</th>")
            .AppendLine("    <th>Fixed</th>")
            .AppendLine("  </tr>")
            For Each Item As FinanceItemClass In Ledger
                .AppendLine(Item.ToHTML)
            Next
            .AppendLine("</table>")
        End With
    End Sub
#End Region
#End Region
End Class
