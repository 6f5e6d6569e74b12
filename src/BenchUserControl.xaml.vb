' Shows one court control per court the bench object reports, side by side, and keeps their shared
' width and the grid split in the options object. The bench's CourtCreated and CourtClosed events
' add controls to or remove them from both CourtStack and the Courts list. Every width change goes
' through the scroll bar: setting its value raises ValueChanged, which applies that width to each
' court. FinishedStartup stays False until the constructor ends, so selection changes during setup
' do not refresh the bench counts.
Imports System.Windows.Controls

Public Class BenchUserControl

  Private Opt As OptionsClass
  Private Courts As New List(Of CourtUserControl)
  Private TheBench As TheBenchClass
  Private FinishedStartup As Boolean = False

  Private Const Comma As Char = ","c
  Private Const Not_Found As Integer = -1
  Private Const In_Singles As Integer = 2
  Private Const In_Doubles As Integer = 4

  Public Sub New(ByRef TheseOptions As OptionsClass,
                 ByRef ThisBench As TheBenchClass)

    ' This call is required by the designer.
    InitializeComponent()

    ' Add any initialization after the InitializeComponent() call.
    Me.Opt = TheseOptions
    Me.TheBench = ThisBench
    ' Both handlers must be attached before OpenPreviousCourts below, so courts it reopens raise
    ' CourtCreated and get a control on the stack.
    AddHandler TheBench.CourtCreated, AddressOf Me.CourtCreated
    AddHandler TheBench.CourtClosed, AddressOf Me.CourtClosed
    Call Opt.SetGridSplit(Me.BenchGrid, Opt.BenchLeftWidth, 0.2)
    ' ColumnDefinition.Width has no ordinary change event, so a property descriptor watches the
    ' left column and saves the split back into the options whenever the splitter moves.
    System.ComponentModel.DependencyPropertyDescriptor.FromProperty(ColumnDefinition.WidthProperty, GetType(ColumnDefinition)).AddValueChanged(BenchGrid.ColumnDefinitions(0), AddressOf Me.LeftColumn_WidthChanged)
    ' Setting the value raises ValueChanged, which stores the width back into Opt; the Courts list
    ' is still empty here.
    CourtWidthScrollBar.Value = Opt.CourtWidth
    Me.TheBench.OpenPreviousCourts()
    Me.PickWrapPanel.DataContext = Me.Opt
    Me.PlayersRegisteredDockPanel.DataContext = Me.TheBench

    Me.FinishedStartup = True

  End Sub

  Private Sub CourtCreated(ByVal sender As TheBenchClass,
                           ByRef Court As CourtClass)

    ' Each new control starts at the saved width, then the auto fit below shares the viewport
    ' among all courts.
    Dim CourtUserControl As New CourtUserControl(Court)
    CourtUserControl.Width = Opt.CourtWidth
    Me.CourtStack.Children.Add(CourtUserControl)
    Courts.Add(CourtUserControl)
    Me.SetCourtWidthAuto()

  End Sub

  Private Sub CourtClosed(ByVal sender As TheBenchClass,
                          ByRef Court As CourtClass)

    ' The loop walks backwards because RemoveCourt takes items out of Children, and a reverse
    ' index leaves the indexes still to visit unchanged. Controls are matched by reference to the
    ' closed court object.
    For Index = Me.CourtStack.Children.Count - 1 To 0 Step -1
      If DirectCast(Me.CourtStack.Children(Index), CourtUserControl).Court Is Court Then
        Me.RemoveCourt(DirectCast(Me.CourtStack.Children(Index), CourtUserControl))
        Me.SetCourtWidthAuto()
      End If
    Next

  End Sub

  ''' <summary>
  ''' Cached so the wrap panels are resized only when the computed size actually differs; it starts
  ''' at 0.
  ''' </summary>
  Private IconSize As Double
  Private Sub SetToolbarIconSize()

    Dim NewSize As Double = Opt.GetToolBarIconSize(Me.FontSize)
    If Me.IconSize <> NewSize Then
      Me.IconSize = NewSize
      Me.CountersWrapPanel.ItemHeight = Me.IconSize
      Me.CountersWrapPanel.ItemWidth = Me.IconSize
      Me.CourtsWrapPanel.ItemHeight = Me.IconSize
      Me.CourtsWrapPanel.ItemWidth = Me.IconSize
      Me.PickWrapPanel.ItemHeight = Me.IconSize
      Me.PickWrapPanel.ItemWidth = Me.IconSize
    End If

  End Sub


  Private Sub RemoveCourt(ByRef Court As CourtUserControl)

    Me.CourtStack.Children.Remove(Court)
    Courts.Remove(Court)
    Court = Nothing

  End Sub

  Private Sub SetCourtWidth(NewWidth As Double)

    ' Returns without change while Opt is still Nothing.
    If Opt Is Nothing = False Then
      Opt.CourtWidth = NewWidth
      For Each Court In Courts
        Court.Width = NewWidth
      Next
    End If

  End Sub

  Private Sub SetCourtWidthAuto()

    If Opt Is Nothing = False Then
      If CourtStack.Children.Count > 0 Then
        Dim WidthValue As Double = Me.CourtScrollViewer.ViewportWidth
        ' ViewportWidth is 0 before the scroll viewer has been laid out, and the fit is then
        ' skipped. For example, a 900 wide viewport with 3 courts gives 300 each. The width is set
        ' through the scroll bar so its ValueChanged applies it.
        If WidthValue <> 0 Then
          Dim NewCourtWidth As Double = WidthValue / Me.CourtStack.Children.Count
          Me.CourtWidthScrollBar.Value = NewCourtWidth
        End If
      End If
    End If

  End Sub


  Private Sub Court_Closed(ByVal Sender As Object)

    Me.RemoveCourt(DirectCast(Sender, CourtUserControl))
    Me.SetCourtWidthAuto()

  End Sub

  Private Sub RegisteredListBox_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles RegisteredListBox.SelectionChanged
    If Me.FinishedStartup Then
      Me.TheBench.RefreshCounts()
    End If
  End Sub

  Private Sub NewCourtButton_Click(sender As Object, e As Windows.RoutedEventArgs) Handles NewCourtButton.Click
    Me.TheBench.CreateCourt()
  End Sub

  Private Sub AutoSizeCourtWidthButton_Click(sender As Object, e As Windows.RoutedEventArgs) Handles AutoSizeCourtWidthButton.Click
    Me.SetCourtWidthAuto()
  End Sub

  Private Sub CourtWidthScrollBar_ValueChanged(sender As Object, e As Windows.RoutedPropertyChangedEventArgs(Of Double)) Handles CourtWidthScrollBar.ValueChanged
    Me.SetCourtWidth(Me.CourtWidthScrollBar.Value)
  End Sub

  Private Sub LeftColumn_WidthChanged(sender As Object, e As EventArgs)
    Me.Opt.BenchLeftWidth = Me.Opt.GetGridSplit(Me.BenchGrid)
  End Sub

  ''' <summary>
  ''' Starts at 0, so the first layout pass with a nonzero viewport fits the courts.
  ''' </summary>
  Private FittedViewportWidth As Double
  ''' <summary>
  ''' Runs after every layout pass. The courts are refitted only when the viewport width has
  ''' changed, so a width chosen on the scroll bar stays.
  ''' </summary>
  Private Sub BenchUserControl_LayoutUpdated(sender As Object, e As EventArgs) Handles Me.LayoutUpdated
    Me.SetToolbarIconSize()
    If Me.CourtScrollViewer.ViewportWidth <> Me.FittedViewportWidth Then
      Me.FittedViewportWidth = Me.CourtScrollViewer.ViewportWidth
      Me.SetCourtWidthAuto()
    End If
  End Sub

End Class
