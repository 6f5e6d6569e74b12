Option Explicit On

Imports System.Linq
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Media
Imports System.Windows.Media.Imaging

''' <summary>
''' Draws one player's points history onto a caller-supplied Canvas on a fixed 0 to 100 vertical
''' scale, with one equal-width step per history entry rather than per unit of time. Each
''' ShowAbility call clears and redraws the whole canvas, and GetImage renders its current contents.
''' </summary>
Public Class AbilityCanvasClass

    Private Opt As OptionsClass
    Private TargetCanvas As Canvas
    Private DesiredFontSize As Double       'Fonz size to use for the labels on the drawing canvas
    Private ThisPlayerID As Integer
    Private ThisStartDate As Date
    Private ThisEndDate As Date
    Private ActualStartDate As Date?
    Private ActualEndDate As Date?
    Private GraphMargin As Size = New Size(20, 20)  'Indent for the graph, allowing room for the gridlines
    Private GraphSize As New Size               'Width and Height of the portion of the canvas covered by the graph
    Private GraphScale As New Point             'Scale for the graph (how many units on the drawing canvas for each unit of data)
    Private LabelFontSize As Double             'The font size of dates and the value labels
    Private LabelMargin As Double = 4           'Spacing between the axis labels and the graph border
    Private PlayerHistory As List(Of PlayerAbilityClass)

    Private BigWinBrush As Object = Brushes.Blue
    Private WinBrush As Object = Brushes.Green
    Private NoChangeBrush As Object = Brushes.Black
    Private LossBrush As Object = Brushes.Orange
    Private BigLossBrush As Object = Brushes.Red
    Private InnerFillBrush As Object = Brushes.Black
    Private DateLineBrush As Object = Brushes.DarkGray
    Private MaxAbilityBrush As Object = Brushes.DarkGreen
    Private AverageAbilityBrush As Object = Brushes.DarkOrange
    Private MinAbilityBrush As Object = Brushes.DarkRed

    ''' <summary>
    ''' Both references are kept, not copied. Opt.PlayerAbility is read again on every ShowAbility
    ''' call, so later changes to it show up on the next redraw.
    ''' </summary>
    Public Sub New(ByRef TheseOptions As OptionsClass, ByRef ThisCanvas As Canvas)
        Opt = TheseOptions
        TargetCanvas = ThisCanvas
    End Sub

    Public Function ShowAbility(ByVal PlayerID As Integer, ByVal ThisFontSize As Double) As Boolean

        'General overload and default to show all dates

        Return ShowAbility(PlayerID, ThisFontSize, #01/01/1990#, Today)

    End Function

    Public Function ShowAbility(ByVal PlayerID As Integer, ByVal ThisFontSize As Double, StartDate As Date) As Boolean

        'General overload and default to show all dates up to the present

        Return ShowAbility(PlayerID, ThisFontSize, StartDate, Today)

    End Function

    ''' <summary>
    ''' Always returns True, even when nothing could be drawn. The frame must be drawn before the
    ''' traces, because it sets the margins and scales they use, and later children are painted over
    ''' the frame's fill.
    ''' </summary>
    Public Function ShowAbility(ByVal PlayerID As Integer, ByVal FontSize As Double, StartDate As Date, EndDate As Date) As Boolean

        'Main entry point for producing a graph based on the graphing options.
        'Clear the canvas and draw the background
        'Optionally draw lines for the wins and the losses
        'Optionally show the canvas on the screen

        ThisPlayerID = PlayerID
        DesiredFontSize = FontSize
        ThisStartDate = StartDate
        ThisEndDate = EndDate

        'Set the font size of the labels to 80% of the requested font size. Anything smaller than 6 point is a bit small
        LabelFontSize = Int(DesiredFontSize * 0.8)
        ' Int truncates, so a 12 point request gives Int(9.6) = 9 and a 7 point request gives 5,
        ' which is then raised to 6.
        If LabelFontSize < 6 Then LabelFontSize = 6

        'Get the player's history
        PlayerHistory = GetPlayerHistory()

        'Draws the boundaries of the graph
        'Labels the axis and
        'Works out how big the actual labels are so the space for the 
        DrawGraphFrame()
        If TargetCanvas.Width > 0 AndAlso TargetCanvas.Height > 0 Then DrawAbility(PlayerID)

        Return True

    End Function

    Public Function GetImage() As IO.MemoryStream

        'Renders the current canvas to an IO.MemoryStream as a PNG

        Dim ThisImage As RenderTargetBitmap
        Dim PngEncoder As PngBitmapEncoder
        Dim ImageStream As IO.MemoryStream

        ' Width and Height may be NaN on a canvas sized only by layout, and RenderTargetBitmap
        ' needs real pixel counts.
        CheckCanvasSize()

        ' At 96 DPI one device-independent unit maps to one pixel. Int truncates fractional sizes.
        ThisImage = New RenderTargetBitmap(Int(TargetCanvas.Width), Int(TargetCanvas.Height), 96, 96, PixelFormats.Default)

        ' Measuring and arranging at the canvas's own size lays it out even if it was never shown.
        ' Arranging at the origin keeps its position in a parent from offsetting the rendered
        ' image.
        TargetCanvas.Measure(New Size(TargetCanvas.Width, TargetCanvas.Height))
        TargetCanvas.Arrange(New Rect(New Size(TargetCanvas.Width, TargetCanvas.Height)))

        ThisImage.Render(TargetCanvas)

        PngEncoder = New PngBitmapEncoder()
        PngEncoder.Frames.Add(BitmapFrame.Create(ThisImage))

        ImageStream = New IO.MemoryStream

        PngEncoder.Save(ImageStream)
        ' Rewound so the caller reads the PNG from its start.
        ImageStream.Position = 0

        Return ImageStream

    End Function

    Private Sub DrawAbility(PlayerID As Integer)

        Dim ThatValue As Double
        Dim ThatPoint As Point
        Dim ThisValue As Double
        Dim ThisPoint As Point

        If PlayerHistory.Count > 0 Then

            ' Entries are spread evenly across the width, so N entries give N - 1 steps, e.g. 500
            ' wide with 6 entries is 100 per step. With one entry this is a Double division by
            ' zero, which gives Infinity rather than an exception, and the single-entry branch
            ' below does not use it.
            GraphScale.X = GraphSize.Width / (PlayerHistory.Count - 1)

            If PlayerHistory.Count > 1 Then

                DrawBackgroundLines()
                DrawWinRateLines()
                DrawWin100Lines()
                DrawAbilityLines()

            Else

                ' A single entry is drawn as a flat line across the full width at its value.
                ThatValue = PlayerHistory(0).Ability

                ThatPoint = New Point(GraphMargin.Width, GetVerticalPosition(ThatValue))
                ThisPoint = New Point(GraphMargin.Width + GraphSize.Width, ThatPoint.Y)
                DrawAbilityLine(ThatPoint, ThisPoint, NoChangeBrush)
                DrawAbilityLabel(ThatValue)

            End If

        Else

            DrawMessageOnGraph("No history data")

        End If

    End Sub

    Private Sub DrawBackgroundLines()

        'Draw light background lines vertically and at the average and the minimum and maximum lines for info
        'Vertical background lines reflect the date at high resolution and at measurement dates for lowr resolution

        Dim ThatDate As Date
        Dim ThisX As Double
        Dim ThisDate As Date
        Dim ThisValue As Double
        Dim MinValue As Double
        Dim MaxValue As Double
        Dim AvgValue As Double

        ' Only whole dates are compared, so several entries on one day share a single date band.
        ThatDate = PlayerHistory(0).DateStamp.Date

        ThisX = GraphMargin.Width

        ThisValue = PlayerHistory(0).Ability
        MinValue = ThisValue
        ' AvgValue holds a running sum until the loop ends. The first entry is counted here, so
        ' the divisor below is the full count, e.g. 40, 50 and 60 give 150 / 3 = 50.
        AvgValue = ThisValue
        MaxValue = ThisValue

        For MatchIdx As Integer = 1 To PlayerHistory.Count - 1

            ThisValue = PlayerHistory(MatchIdx).Ability
            ThisDate = PlayerHistory(MatchIdx).DateStamp.Date

            ThisX += GraphScale.X

            If ThisValue < MinValue Then MinValue = ThisValue
            AvgValue += ThisValue
            If ThisValue > MaxValue Then MaxValue = ThisValue

            ' The day-change line is placed halfway between the last entry of the old day and the
            ' first entry of the new one.
            If ThatDate <> ThisDate Then DrawDateLine(ThisX - (GraphScale.X / 2))

            ThatDate = ThisDate

        Next

        AvgValue = AvgValue / PlayerHistory.Count

        DrawStatisticsLine(MaxValue, MaxAbilityBrush)
        DrawAbilityLabel(MaxValue, MaxAbilityBrush, HorizontalAlignment.Center)
        DrawStatisticsLine(AvgValue, AverageAbilityBrush)
        DrawAbilityLabel(AvgValue, AverageAbilityBrush, HorizontalAlignment.Center)
        DrawStatisticsLine(MinValue, MinAbilityBrush)
        DrawAbilityLabel(MinValue, MinAbilityBrush, HorizontalAlignment.Center)

    End Sub

    Private Sub DrawAbilityLines()

        Dim ThisValue As Double
        Dim ThatPoint As Point
        Dim ThisPoint As Point
        Dim PrevValue As Double

        ThatPoint = New Point
        ThisPoint = New Point

        PrevValue = PlayerHistory(0).Ability

        ThatPoint.X = GraphMargin.Width
        ThatPoint.Y = GetVerticalPosition(PrevValue)

        For MatchIdx As Integer = 1 To PlayerHistory.Count - 1

            ThisValue = PlayerHistory(MatchIdx).Ability

            ThisPoint.X = ThatPoint.X + GraphScale.X
            ThisPoint.Y = GetVerticalPosition(ThisValue)

            ' The colour depends on the change from the previous entry only.
            DrawAbilityLine(ThatPoint, ThisPoint, GetLineBrush(PrevValue, ThisValue))

            PrevValue = ThisValue

            ThatPoint = ThisPoint

        Next

        DrawAbilityLabel(ThisValue, Brushes.Blue, HorizontalAlignment.Right)

    End Sub

    Private Sub DrawWinRateLines()

        Dim ThisValue As Double
        Dim ThatPoint As Point
        Dim ThisPoint As Point
        Dim PrevValue As Double

        ThatPoint = New Point
        ThisPoint = New Point

        ' Win rates are scaled by 100 so they share the 0 to 100 axis with points.
        PrevValue = PlayerHistory(0).WinRate * 100

        ThatPoint.X = GraphMargin.Width
        ThatPoint.Y = GetVerticalPosition(PrevValue)

        For MatchIdx As Integer = 1 To PlayerHistory.Count - 1

            ThisValue = PlayerHistory(MatchIdx).WinRate * 100

            ThisPoint.X = ThatPoint.X + GraphScale.X
            ThisPoint.Y = GetVerticalPosition(ThisValue)

            DrawWin100Line(ThatPoint, ThisPoint, Brushes.Blue)

            PrevValue = ThisValue

            ThatPoint = ThisPoint

        Next

        DrawAbilityLabel(ThisValue, Brushes.Blue, HorizontalAlignment.Right)

    End Sub

    Private Sub DrawWin100Lines()

        Dim ThisValue As Double
        Dim ThatPoint As Point
        Dim ThisPoint As Point
        Dim PrevValue As Double

        ThatPoint = New Point
        ThisPoint = New Point

        PrevValue = PlayerHistory(0).Win100 * 100

        ThatPoint.X = GraphMargin.Width
        ThatPoint.Y = GetVerticalPosition(PrevValue)

        For MatchIdx As Integer = 1 To PlayerHistory.Count - 1

            ThisValue = PlayerHistory(MatchIdx).Win100 * 100

            ThisPoint.X = ThatPoint.X + GraphScale.X
            ThisPoint.Y = GetVerticalPosition(ThisValue)

            DrawWin100Line(ThatPoint, ThisPoint, Brushes.Magenta)

            PrevValue = ThisValue

            ThatPoint = ThisPoint

        Next

        DrawAbilityLabel(ThisValue, Brushes.Magenta, HorizontalAlignment.Right)

    End Sub

    Private Function CreateTextBlock(Text As String, FontSize As Double) As TextBlock

        'Create a TextBlock and 'Measure' will give us the actual Desired width of the Textblock
        'This enables us to put objects on the screen before the canvas has been rendered (for printing and images)

        Dim NewTextBlock As New TextBlock With {.Text = Text, .FontSize = FontSize}

        ' Measuring with unlimited room fills DesiredSize now, without a layout pass. PositionText
        ' relies on DesiredSize for alignment, so every block must be measured before it is
        ' positioned.
        NewTextBlock.Measure(New Size(Double.PositiveInfinity, Double.PositiveInfinity))

        Return NewTextBlock

    End Function

    Private Sub CheckCanvasSize()

        'If the size of the canvas is not set properly and we are not going to render it first, then we need to set it to the actual size
        'if the canvas has been rnderedd then this has no effect
        'This needs to be caled before using any dimnsions of the canvas

        'A canvas not laid out yet has no actual size, and is left unset until it has one
        If Double.IsNaN(TargetCanvas.Width) AndAlso TargetCanvas.ActualWidth > 0 Then TargetCanvas.Width = TargetCanvas.ActualWidth
        If Double.IsNaN(TargetCanvas.Height) AndAlso TargetCanvas.ActualHeight > 0 Then TargetCanvas.Height = TargetCanvas.ActualHeight

    End Sub

    Private Sub DrawAbilityLine(PrevPoint As Point, ThisPoint As Point, ThisBrush As Brush)

        'Draw the actual line representing the trace for the skill level
        'Draw a small circle around the point
        'Use the outer brush to hilight the trace
        'Fill the circle with the inner brush

        Dim NewLine As Shapes.Line
        Dim OuterEllipse As Shapes.Ellipse

        'Add the line to the canvas
        NewLine = New Shapes.Line

        NewLine.X1 = PrevPoint.X
        NewLine.Y1 = PrevPoint.Y

        NewLine.X2 = ThisPoint.X
        NewLine.Y2 = ThisPoint.Y

        NewLine.Stroke = ThisBrush
        NewLine.StrokeThickness = 2

        TargetCanvas.Children.Add(NewLine)

        'To improve readability we draw the trace and then the points on top of it

        'Add a nice circle around the point being traced
        OuterEllipse = New Shapes.Ellipse
        OuterEllipse.Height = 8
        OuterEllipse.Width = 8
        OuterEllipse.Stroke = ThisBrush
        OuterEllipse.StrokeThickness = 1
        OuterEllipse.Fill = InnerFillBrush

        ' The 8 by 8 circle is offset by half its size so it is centred on the end point. Only
        ' segment end points get a circle, so the first entry has none.
        Canvas.SetLeft(OuterEllipse, ThisPoint.X - 4)
        Canvas.SetTop(OuterEllipse, ThisPoint.Y - 4)

        TargetCanvas.Children.Add(OuterEllipse)

    End Sub

    Private Sub DrawWin100Line(PrevPoint As Point, ThisPoint As Point, ThisBrush As Brush)

        'Draw the actual line representing the trace for the skill level

        Dim NewLine As Shapes.Line

        'Add the line to the canvas
        NewLine = New Shapes.Line

        NewLine.X1 = PrevPoint.X
        NewLine.Y1 = PrevPoint.Y

        NewLine.X2 = ThisPoint.X
        NewLine.Y2 = ThisPoint.Y

        NewLine.Stroke = ThisBrush
        NewLine.StrokeThickness = 2

        TargetCanvas.Children.Add(NewLine)

    End Sub

    Private Sub DrawDateLine(X As Double)

        'Draw a simple vertical background line usually indicating a new day
        Dim NewLine As New Shapes.Line

        NewLine.X1 = X
        NewLine.Y1 = GraphMargin.Height

        NewLine.X2 = NewLine.X1
        NewLine.Y2 = GraphMargin.Height + GraphSize.Height
        NewLine.Stroke = DateLineBrush
        NewLine.StrokeThickness = 1

        TargetCanvas.Children.Add(NewLine)

    End Sub

    Private Sub DrawGraphFrame()

        Dim XRef As Double
        Dim YRef As Double

        'First clean up the canvas
        TargetCanvas.Children.Clear()

        'Check the width and set it if it is not set
        CheckCanvasSize()

        'If the canvas has no width or height (or neither is set yet) then there is no way to draw onto it
        If Not (TargetCanvas.Width > 0 AndAlso TargetCanvas.Height > 0) Then Exit Sub

        'Adds a silver border around the drawing surface
        TargetCanvas.Background = New SolidColorBrush(Colors.Silver)

        'Work out how much space will be needed around the gridded portion of the screen.
        'Worry about the length of the labels on the numeric axis.

        'Set the margins based on the font size of the largest x label.
        'Remember we are in X so setting width is the size of the horizontal margins
        'and setting height is the size of the vertical margins.
        'Measure the size of the largest label on the numerical axis

        'Largest ability level is 100 so create a temporary textblock for calculating the room needed for the labels
        Dim LabelBlock As TextBlock = CreateTextBlock("100", LabelFontSize)

        ' The same margin is used on both sides of each axis. It is sized to fit the widest scale
        ' label, "100", with LabelMargin of space on each side.
        GraphMargin.Width = LabelMargin + LabelBlock.DesiredSize.Width + LabelMargin
        GraphMargin.Height = LabelMargin + LabelBlock.DesiredSize.Height + LabelMargin

        'Set the available graph area using the new margins
        GraphSize.Width = TargetCanvas.Width - (2 * GraphMargin.Width)
        GraphSize.Height = TargetCanvas.Height - (2 * GraphMargin.Height)

        'Work out the Y scaling factor for the desired range of results
        GraphScale.Y = (GraphSize.Height) / 100

        'Create a bold textblock for the heading
        Dim HeadingBlock As TextBlock = CreateTextBlock("Player Points Through Time", LabelFontSize)

        HeadingBlock.FontWeight = FontWeights.Bold

        XRef = GraphMargin.Width + GraphSize.Width / 2
        YRef = GraphMargin.Height - LabelMargin

        PositionText(HeadingBlock, XRef, YRef, HorizontalAlignment.Center, VerticalAlignment.Bottom)

        TargetCanvas.Children.Add(HeadingBlock)

        'Create the labels for the axeses
        Dim VerticalLabelBlock As TextBlock = CreateTextBlock("Points", LabelFontSize)

        ' The rotation makes the label read bottom to top. Measuring again makes DesiredSize
        ' report the rotated size, with width and height swapped, so the right alignment below
        ' uses the rotated width.
        VerticalLabelBlock.LayoutTransform = New RotateTransform(-90)
        VerticalLabelBlock.Measure(New Size(Double.MaxValue, Double.MaxValue))

        XRef = GraphMargin.Width - LabelMargin
        YRef = GraphMargin.Height + (GraphSize.Height / 2)

        PositionText(VerticalLabelBlock, XRef, YRef, HorizontalAlignment.Right, VerticalAlignment.Center)

        TargetCanvas.Children.Add(VerticalLabelBlock)

        'Print the vertical axis calibration
        DrawAbilityLabel(100)
        DrawAbilityLabel(0)

        'Create the labels for the axeses
        Dim HorizontalLabelBlock As TextBlock = CreateTextBlock("Time", LabelFontSize)

        XRef = GraphMargin.Width + GraphSize.Width / 2
        YRef = GraphMargin.Height + GraphSize.Height + LabelMargin

        PositionText(HorizontalLabelBlock, XRef, YRef, HorizontalAlignment.Center, VerticalAlignment.Top)

        TargetCanvas.Children.Add(HorizontalLabelBlock)

        'Print the first and and date
        'The dates should always be set

        If ActualStartDate.HasValue Then

            Dim LeftDateLabelBlock As TextBlock = CreateTextBlock(ActualStartDate.Value.ToString("d"), LabelFontSize)

            XRef = GraphMargin.Width
            YRef = GraphMargin.Height + GraphSize.Height
            PositionText(LeftDateLabelBlock, XRef, YRef, HorizontalAlignment.Left, VerticalAlignment.Top)

            TargetCanvas.Children.Add(LeftDateLabelBlock)

        End If

        If ActualEndDate.HasValue Then

            Dim RightDateLabelBlock As TextBlock = CreateTextBlock(ActualEndDate.Value.ToString("d"), LabelFontSize)

            XRef = GraphMargin.Width + GraphSize.Width
            YRef = GraphMargin.Height + GraphSize.Height
            PositionText(RightDateLabelBlock, XRef, YRef, HorizontalAlignment.Right, VerticalAlignment.Top)

            TargetCanvas.Children.Add(RightDateLabelBlock)

        End If

        'Draw the limits of the graph itself
        Dim GraphBoundary As New Shapes.Rectangle

        GraphBoundary.Width = GraphSize.Width
        GraphBoundary.Height = GraphSize.Height

        GraphBoundary.Stroke = Brushes.Black

        GraphBoundary.Fill = Brushes.WhiteSmoke

        Canvas.SetLeft(GraphBoundary, GraphMargin.Width)
        Canvas.SetTop(GraphBoundary, GraphMargin.Height)

        TargetCanvas.Children.Add(GraphBoundary)

    End Sub

    Private Function DrawAbilityLabel(AbilityValue As Double) As TextBlock

        'Shortest overload just adding the labell
        Return DrawAbilityLabel(AbilityValue, Brushes.Black, HorizontalAlignment.Left)

    End Function

    Private Function DrawAbilityLabel(AbilityValue As Double, Foreground As Brush) As TextBlock

        'Overload to enable the skill level to be hilighted when it is for significant dates
        Return DrawAbilityLabel(AbilityValue, Foreground, HorizontalAlignment.Left)

    End Function

    Private Function DrawAbilityLabel(AbilityValue As Double, Foreground As Brush, AlignOnGraph As HorizontalAlignment) As TextBlock

        'Draw the value for the skill on the vertical axis
        'Create a textblock with the required vertical int
        'Move that tbx into the right place on the screen
        'Set x to nearest gridline to the left of the first point

        Dim AbilityLabel As TextBlock
        Dim XRef As Double
        Dim YRef As Double
        Dim ThisHAlign As HorizontalAlignment

        ' "N0" rounds to a whole number with group separators, so an average of 49.6 shows as 50.
        AbilityLabel = CreateTextBlock(AbilityValue.ToString("N0"), LabelFontSize)
        AbilityLabel.Foreground = Foreground

        XRef = GetHorizontalPosition(AlignOnGraph)
        YRef = GetVerticalPosition(AbilityValue)

        ThisHAlign = GetHorizontalAlignment(AlignOnGraph)

        PositionText(AbilityLabel, XRef, YRef, ThisHAlign, VerticalAlignment.Center)

        TargetCanvas.Children.Add(AbilityLabel)

        Return AbilityLabel

    End Function

    ''' <summary>
    ''' A label placed to the right of the frame is left-aligned so it starts just outside the
    ''' border. The Else case right-aligns the text so it ends just left of the border.
    ''' </summary>
    Private Function GetHorizontalAlignment(AlignOnGraph As HorizontalAlignment) As HorizontalAlignment

        'Based on the requested horizontal alignment of the label on the GraphBoundary, find the horizontal alignment for the text

        Select Case AlignOnGraph
            Case HorizontalAlignment.Center
                Return HorizontalAlignment.Center
            Case HorizontalAlignment.Right
                Return HorizontalAlignment.Left
            Case Else
                Return HorizontalAlignment.Right
        End Select

    End Function

    Private Function GetHorizontalPosition(Align As HorizontalAlignment) As Double

        'Workout what the X-position will be for a given alignment

        Select Case Align
            Case HorizontalAlignment.Center
                Return GraphMargin.Width + (GraphSize.Width / 2)
            Case HorizontalAlignment.Right
                Return GraphMargin.Width + GraphSize.Width + LabelMargin
            Case Else
                Return GraphMargin.Width - LabelMargin
        End Select

    End Function

    Private Function GetVerticalPosition(AbilityValue As Double) As Double

        'GraphMargin gives the top left of the graph boundary which is also the 100 level for the graph
        'GraphScale gives the vertical scaling of the graph boundary from 100% to 0% (inverse of the points for each value)
        'AbilityValue needs to be flipped (proportional to 100-AbilityValue rather than just AbilityValue)

        Return GraphMargin.Height + (GraphScale.Y * (100 - AbilityValue))

    End Function

    Private Sub DrawMessageOnGraph(Text As String)

        'Used when there is a problem with drawing the graph or the options are not specified properly
        'No matter how bad the graph is, it should at least draw the frame
        'Draw a message centred on the screen 

        Dim MessageBlock As TextBlock = CreateTextBlock(Text, DesiredFontSize)

        'Position the text half way across the screen and down
        Dim XRef As Double = GraphMargin.Width + ((GraphSize.Width - MessageBlock.DesiredSize.Width) / 2)
        Dim YRef As Double = GraphMargin.Height + ((GraphSize.Height - MessageBlock.DesiredSize.Height) / 2)

        PositionText(MessageBlock, XRef, YRef, HorizontalAlignment.Left, VerticalAlignment.Top)
        TargetCanvas.Children.Add(MessageBlock)

    End Sub

    Private Sub DrawStatisticsLine(AbilityLevel As Double, ThisBrush As Brush)

        'Gets the defined threshold (min, max or average) so we can draw a specific colour line

        Dim StatsLine As New Shapes.Line

        StatsLine.X1 = GraphMargin.Width
        StatsLine.Y1 = GetVerticalPosition(AbilityLevel)

        StatsLine.X2 = GraphMargin.Width + GraphSize.Width
        StatsLine.Y2 = StatsLine.Y1

        StatsLine.Stroke = ThisBrush
        StatsLine.StrokeThickness = 1

        TargetCanvas.Children.Add(StatsLine)

    End Sub

    Private Function GetPlayerHistory() As List(Of PlayerAbilityClass)

        'Enumerates the Skill History of the player and creates a list in the date range
        'Determine the actual date range for the trace

        Dim MatchDate As Date
        Dim PlayerHistory As New List(Of PlayerAbilityClass)

        'Set the dates as actual dates not just date ranges
        ActualStartDate = Nothing
        ActualEndDate = Nothing

        ' Only whole dates are compared, so every entry on the end date is included whatever its
        ' time. ActualStartDate and ActualEndDate are the dates of the first and last matching
        ' entries in the order of Opt.PlayerAbility. They are the earliest and latest dates only
        ' when that list is in date order.
        For Each History In Opt.PlayerAbility

            If History.PlayerID = ThisPlayerID Then

                MatchDate = History.DateStamp.Date

                If MatchDate >= ThisStartDate AndAlso MatchDate <= ThisEndDate Then

                    If Not ActualStartDate.HasValue Then ActualStartDate = MatchDate
                    ActualEndDate = MatchDate

                    PlayerHistory.Add(History)

                End If

            End If

        Next

        Return PlayerHistory

    End Function

    Private Function GetLineBrush(PrevAbility As Double, ThisAbility As Double) As SolidColorBrush

        ' Values are compared exactly, so any difference at all counts as a rise or fall.
        If ThisAbility = PrevAbility Then Return NoChangeBrush

        If ThisAbility > PrevAbility Then

            ' Only a change of more than 2 counts as big, e.g. 50 to 53 is a big win while 50 to
            ' 52 is a normal win. Losses use the same rule.
            If ThisAbility > PrevAbility + 2 Then
                Return BigWinBrush
            Else
                Return WinBrush
            End If

        Else

            If ThisAbility < PrevAbility - 2 Then
                Return BigLossBrush
            Else
                Return LossBrush
            End If

        End If

    End Function

    ''' <summary>
    ''' Left and Top are the anchor point. The alignments say which edge or centre of the text sits
    ''' on it, using DesiredSize, so the block must already be measured.
    ''' </summary>
    Private Sub PositionText(ByRef ThisTextBlock As TextBlock, Left As Double, Top As Double, AlignHorizontal As HorizontalAlignment, AlignVertical As VerticalAlignment)

        'Set the left and top of the text so that the alignments work out correctly

        Select Case AlignHorizontal
            Case HorizontalAlignment.Center
                Canvas.SetLeft(ThisTextBlock, Left - (ThisTextBlock.DesiredSize.Width / 2))
            Case HorizontalAlignment.Right
                Canvas.SetLeft(ThisTextBlock, Left - ThisTextBlock.DesiredSize.Width)
            Case Else
                Canvas.SetLeft(ThisTextBlock, Left)
        End Select

        Select Case AlignVertical
            Case VerticalAlignment.Center
                Canvas.SetTop(ThisTextBlock, Top - (ThisTextBlock.DesiredSize.Height / 2))
            Case VerticalAlignment.Bottom
                Canvas.SetTop(ThisTextBlock, Top - ThisTextBlock.DesiredSize.Height)
            Case Else
                Canvas.SetTop(ThisTextBlock, Top)
        End Select

    End Sub

End Class
