' Draws a horizontal strip of integers like a spinnable dial, with the current Value centred in a
' highlighted select box and neighbouring values, StepChange apart, drawn in grey on each side.
' Mouse, touch and stylus input all feed PressDown, PressMove and PressUpLeave. These shift every
' drawn number by PressDelta.X and let CheckDelta step Value whenever the drag passes half a box
' width. On release, the last movement speed goes to a DispatcherTimer that keeps the strip
' spinning with friction until the speed fades, a bound is hit or the Notch value is reached, then
' recentres. Keys, the wheel and double-click instead go through PressKeyMove, which clamps to
' Minimum and Maximum. The Loaded handler creates the timer and sizes SelectBoxRect, and input and
' drawing both depend on that having run.
#Region "Imports"

Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Threading
Imports System.Windows.Input

#End Region

Public Class NumericDialControl : Inherits Control

#Region "Events"

    ''' <summary>
    ''' Raised only from CheckDelta and PressKeyMove when user input changes the value; assigning
    ''' Value from code does not raise it.
    ''' </summary>
    Public Event ValueChanged(ByVal Source As Object, ByVal Value As Integer)

#End Region

#Region "Dependency Properties"

    ''' <summary>
    ''' Bold affects only the centred current value; neighbouring numbers get no weight set and use
    ''' the typeface as returned.
    ''' </summary>
    Public Shared ReadOnly BoldProperty As DependencyProperty = DependencyProperty.Register("Bold",
    GetType(Boolean), GetType(NumericDialControl),
    New PropertyMetadata(BoldDefault))

    Private Const BoldDefault As Boolean = True
    Public Property Bold As Boolean
        Get
            Return GetValue(BoldProperty)
        End Get
        Set(ByVal value As Boolean)
            SetValue(BoldProperty, value)
        End Set
    End Property

    Public Shared ReadOnly FrictionProperty As DependencyProperty = DependencyProperty.Register("Friction",
    GetType(Double), GetType(NumericDialControl),
    New PropertyMetadata(FrictionDefault))

    Private Const FrictionDefault As Double = 0.05
    ''' <summary>
    ''' Friction is the fraction of spin speed lost on each 20 ms timer tick, clamped here to 0..1:
    ''' 0 means a fling never slows by itself, and 1 zeroes the speed on the first tick. The clamp
    ''' lives only in this wrapper, so values set through FrictionProperty directly, as bindings and
    ''' styles do in WPF, skip it.
    ''' </summary>
    Public Property Friction As Double
        Get
            Return GetValue(FrictionProperty)
        End Get
        Set(ByVal value As Double)
            If value < 0 Then
                value = 0
            End If
            If value > 1 Then
                value = 1
            End If
            SetValue(FrictionProperty, value)
        End Set
    End Property

    Public Shared ReadOnly LargeChangeProperty As DependencyProperty = DependencyProperty.Register("LargeChange",
    GetType(Integer), GetType(NumericDialControl),
    New PropertyMetadata(LargeChangeDefault))

    Private Const LargeChangeDefault As Integer = 10
    ''' <summary>
    ''' Negative values fall back to 10, but zero is kept, and then Page Up and Page Down leave the
    ''' value unchanged.
    ''' </summary>
    Public Property LargeChange As Integer
        Get
            Return GetValue(LargeChangeProperty)
        End Get
        Set(ByVal value As Integer)
            If value < 0 Then
                value = LargeChangeDefault
            End If
            SetValue(LargeChangeProperty, value)
        End Set
    End Property

    Public Shared ReadOnly NotchProperty As DependencyProperty = DependencyProperty.Register("Notch",
    GetType(Integer), GetType(NumericDialControl),
    New PropertyMetadata(NotchDefault))

    Private Const NotchDefault As Integer = 50 ' Default to the centre of Min to Max.
    ''' <summary>
    ''' Notch is the home value for double-click and Space, and a fling that arrives on it stops
    ''' there; it is not clamped itself, but PressKeyMove clamps any jump toward it into
    ''' Minimum..Maximum.
    ''' </summary>
    Public Property Notch As Integer
        Get
            Return GetValue(NotchProperty)
        End Get
        Set(ByVal value As Integer)
            SetValue(NotchProperty, value)
        End Set
    End Property

    Public Shared ReadOnly MaximumProperty As DependencyProperty = DependencyProperty.Register("Maximum",
    GetType(Integer), GetType(NumericDialControl),
    New PropertyMetadata(MaximumDefault))

    Private Const MaximumDefault As Integer = 100
    ''' <summary>
    ''' Maximum also sizes the dial, because SetupControlDefaults measures its text to derive the
    ''' select box width and the control height.
    ''' </summary>
    Public Property Maximum As Integer
        Get
            Return GetValue(MaximumProperty)
        End Get
        Set(ByVal value As Integer)
            SetValue(MaximumProperty, value)
        End Set
    End Property

    Public Shared ReadOnly MinimumProperty As DependencyProperty = DependencyProperty.Register("Minimum",
    GetType(Integer), GetType(NumericDialControl),
    New PropertyMetadata(MinimumDefault))

    Private Const MinimumDefault As Integer = 0
    Public Property Minimum As Integer
        Get
            Return GetValue(MinimumProperty)
        End Get
        Set(ByVal value As Integer)
            SetValue(MinimumProperty, value)
        End Set
    End Property

    Public Shared ReadOnly SmallChangeProperty As DependencyProperty = DependencyProperty.Register("SmallChange",
    GetType(Integer), GetType(NumericDialControl),
    New PropertyMetadata(1))

    ''' <summary>
    ''' A negative step becomes 1 while zero is kept, in which case the wheel and arrow keys do
    ''' nothing.
    ''' </summary>
    Public Property SmallChange As Integer
        Get
            Return GetValue(SmallChangeProperty)
        End Get
        Set(ByVal value As Integer)
            If value < 0 Then
                value = 1
            End If
            SetValue(SmallChangeProperty, value)
        End Set
    End Property

    Public Shared ReadOnly DialHighlightBrushProperty As DependencyProperty = DependencyProperty.Register("DialHighlightBrush",
    GetType(Brush), GetType(NumericDialControl),
    New PropertyMetadata(Brushes.Gold))

    Public Property DialHighlightBrush() As Brush
        Get
            Return GetValue(DialHighlightBrushProperty)
        End Get
        Set(ByVal value As Brush)
            SetValue(DialHighlightBrushProperty, value)
        End Set
    End Property

    Public Shared ReadOnly StepChangeProperty As DependencyProperty = DependencyProperty.Register("StepChange",
    GetType(Integer), GetType(NumericDialControl),
    New PropertyMetadata(StepChangeDefault))
    Private Const StepChangeDefault As Integer = 1
    ''' <summary>
    ''' StepChange is both the spacing between the numbers drawn on the dial and the amount one drag
    ''' or fling step moves Value; values below 1 are forced up to 1 so each neighbour is a distinct
    ''' number.
    ''' </summary>
    Public Property StepChange As Integer
        Get
            Return GetValue(StepChangeProperty)
        End Get
        Set(ByVal value As Integer)
            If value < 1 Then
                value = 1
            End If
            SetValue(StepChangeProperty, value)
        End Set
    End Property

    Public Shared ReadOnly ValueProperty As DependencyProperty = DependencyProperty.Register("Value",
    GetType(Integer), GetType(NumericDialControl),
    New PropertyMetadata(0))

    ''' <summary>
    ''' The setter neither clamps to Minimum..Maximum nor raises ValueChanged; it only stores the
    ''' value and schedules a redraw.
    ''' </summary>
    Public Property Value As Integer
        Get
            Return GetValue(ValueProperty)
        End Get
        Set(ByVal value As Integer)
            SetValue(ValueProperty, value)
            Refresh()
        End Set
    End Property

    Public Shared ReadOnly DialBrushProperty As DependencyProperty = DependencyProperty.Register("DialBrush",
   GetType(Brush), GetType(NumericDialControl),
   New PropertyMetadata(SystemColors.WindowBrush))

    Public Property DialBrush() As Brush
        Get
            Return GetValue(DialBrushProperty)
        End Get
        Set(ByVal value As Brush)
            SetValue(DialBrushProperty, value)
        End Set
    End Property

#End Region

#Region "My Variables"

    ''' <summary>
    ''' Overriding DefaultStyleKey makes WPF look up the theme style for this type rather than the
    ''' one for Control.
    ''' </summary>
    Shared Sub New()
        DefaultStyleKeyProperty.OverrideMetadata(GetType(NumericDialControl), New FrameworkPropertyMetadata(GetType(NumericDialControl)))
    End Sub

    ''' <summary>
    ''' Holds the context only during OnRender; every Draw helper writes through it, so they may
    ''' only be called from DrawControl.
    ''' </summary>
    Private DC As DrawingContext
    ''' <summary>
    ''' Zero means "not yet recorded": the first HasFontSizeChanged or HasWidthChanged call stores
    ''' the current value and reports no change.
    ''' </summary>
    Private SavedFontSize As Double = 0
    Private SavedActualWidth As Double = 0

    ''' <summary>
    ''' The box holding the current value; its width is also the spacing between neighbouring
    ''' numbers and the drag distance for one step, so nearly all layout derives from it.
    ''' </summary>
    Private SelectBoxRect As New Rect

    Private Const ToThe_Left As Integer = -1
    Private Const ToThe_Right As Integer = 1

    ''' <summary>
    ''' SpinSpeed is the number of pixels added to PressDelta.X on each tick while a fling runs.
    ''' </summary>
    Private SpeedTimer As DispatcherTimer
    Private SpinSpeed As Double
    ''' <summary>
    ''' Movement between the last two move events; only X is used, as the fling's starting speed.
    ''' </summary>
    Private MouseSpeed As Point
    ''' <summary>
    ''' A fling ends once the absolute spin speed drops below this many pixels per tick.
    ''' </summary>
    Private FrictionSlowLimit As Double = 2
    ''' <summary>
    ''' Gates PressMove so that hovering without a press does not drag the dial.
    ''' </summary>
    Private PressIsDown As Boolean = False

    ''' <summary>
    ''' PressDownPoint is the drag anchor; CheckDelta moves it one box width per step, so
    ''' PressDelta.X stays within about half a box of zero.
    ''' </summary>
    Private PressDownPoint As Point
    Private PressMovePoint As Point
    Private PressDelta As Point

#End Region

#Region "Overrides"

    Protected Overrides Sub OnRender(ByVal drawingContext As DrawingContext)
        MyBase.OnRender(drawingContext)
        ' Kept in a field so the Draw helpers can reach the context without passing it along.
        DC = drawingContext
        DrawControl()
    End Sub

    ''' <summary>
    ''' Only invalidates; drawing happens later in OnRender, so several calls during one input event
    ''' lead to one redraw.
    ''' </summary>
    Public Sub Refresh()
        InvalidateVisual()
    End Sub

#End Region

#Region "Drawing Code"

    ''' <summary>
    ''' Layout is recomputed first when font size or width changed, since SelectBoxRect depends on
    ''' both. Then come the background and highlight, the numbers over them, and finally the box
    ''' outline so it frames the value. Clipping hides numbers scrolled past the edges.
    ''' </summary>
    Private Sub DrawControl()
        ClipToBounds = True

        ' Both checks run on every draw, even when the first already changed, so both saved values
        ' stay current.
        If Me.HasFontSizeChanged Then
            SetupControlDefaults()
        End If

        If Me.HasWidthChanged Then
            SetupControlDefaults()
        End If

        DrawBackground()
        DrawValue()
        DrawOtherValues(ToThe_Left)
        DrawOtherValues(ToThe_Right)
        DrawSelectBox()
    End Sub

    ''' <summary>
    ''' Returns True only when FontSize differs from the last recorded value, recording the new one.
    ''' </summary>
    Private Function HasFontSizeChanged() As Boolean
        If SavedFontSize = 0 Then SavedFontSize = FontSize
        If SavedFontSize = FontSize Then
            Return False
        Else
            SavedFontSize = FontSize
            Return True
        End If
    End Function

    Private Function HasWidthChanged() As Boolean
        If SavedActualWidth = 0 Then SavedActualWidth = ActualWidth
        If SavedActualWidth = ActualWidth Then
            Return False
        Else
            SavedActualWidth = ActualWidth
            Return True
        End If
    End Function

    Private Sub DrawBackground()
        Dim ThisBorder As New Rect(New Point(0, 0), New Size(ActualWidth, ActualHeight))
        Dim MyBorder As Thickness = BorderThickness
        ' One pen of width BorderThickness.Top is used for all four sides. The highlight fill goes
        ' down before any text so the numbers sit on top of it.
        DC.DrawRectangle(DialBrush, New Pen(BorderBrush, MyBorder.Top), ThisBorder)
        DC.DrawRectangle(DialHighlightBrush, Nothing, SelectBoxRect)
    End Sub

    ''' <summary>
    ''' Example: box X 85 and width 30 with text 14 wide gives offset 85 + 8 = 93; with a drag of 10
    ''' the number is drawn at 103.
    ''' </summary>
    Private Sub DrawValue()
        Dim ft As New FormattedText(Value.ToString,
                                        System.Globalization.CultureInfo.CurrentCulture,
                                        FlowDirection.LeftToRight, (FontFamily.GetTypefaces(0)),
                                        FontSize, SystemColors.WindowTextBrush,
                                        VisualTreeHelper.GetDpi(Me).PixelsPerDip)
        If Bold = True Then
            ft.SetFontWeight(FontWeights.Bold)
        Else
            ft.SetFontWeight(FontWeights.Normal)
        End If
        Dim Offset As Double = SelectBoxRect.X + ((SelectBoxRect.Width - ft.Width) / 2)
        Dim ptLocation As New Point(PressDelta.X + Offset, 0)
        DC.DrawText(ft, ptLocation)
    End Sub

    ''' <summary>
    ''' Example: Value 50, StepChange 5, InDirection -1 draws 45 one box width left of centre, then
    ''' 40 two widths left, and so on. The walk stops at the first number outside Minimum..Maximum
    ''' or the first label beyond the edges. The left limit is minus one box width, so a label
    ''' partly off the left edge is still drawn.
    ''' </summary>
    Private Sub DrawOtherValues(ByVal InDirection As Integer)
        Dim x As Integer
        Dim i As Integer = Value
        Dim KeepGoing As Boolean = True
        Dim ptLocation As New Point

        x = 0
        ptLocation.Y = 0
        While (KeepGoing)
            i = i + (InDirection * StepChange)
            If i < Minimum Then KeepGoing = False
            If i > Maximum Then KeepGoing = False
            If KeepGoing = True Then
                x = x + InDirection
                Dim ft As New FormattedText(i.ToString,
                                                System.Globalization.CultureInfo.CurrentCulture,
                                                FlowDirection.LeftToRight, (FontFamily.GetTypefaces(0)),
                                                FontSize, SystemColors.GrayTextBrush,
                                                VisualTreeHelper.GetDpi(Me).PixelsPerDip)

                Dim Offset As Double = SelectBoxRect.X + ((SelectBoxRect.Width - ft.Width) / 2)
                ptLocation.X = PressDelta.X + Offset + (x * SelectBoxRect.Width)
                If ptLocation.X < -SelectBoxRect.Width Then KeepGoing = False
                If ptLocation.X > ActualWidth Then KeepGoing = False
                If KeepGoing = True Then DC.DrawText(ft, ptLocation)
            End If
        End While
    End Sub

    ''' <summary>
    ''' Uses the highlight colour while focused and grey otherwise; the focus handlers refresh so
    ''' the outline switches.
    ''' </summary>
    Private Sub DrawSelectBox()
        Dim BorderWidth As Double = 4
        If IsFocused = True Then
            DC.DrawRectangle(Nothing, New Pen(SystemColors.HighlightBrush, BorderWidth), SelectBoxRect)
        Else
            DC.DrawRectangle(Nothing, New Pen(SystemColors.GrayTextBrush, BorderWidth), SelectBoxRect)
        End If
    End Sub

#End Region

#Region "Start Up"

    ''' <summary>
    ''' Example: if the Maximum text is 20 wide and ActualWidth is 200, the box is 30 wide starting
    ''' at X 85. Height is fixed at text height plus 4, and the box is inset 2 pixels top and
    ''' bottom.
    ''' </summary>
    Private Sub SetupControlDefaults()
        Dim Text As String = Maximum.ToString
        Dim ft As New FormattedText(Text,
                                        System.Globalization.CultureInfo.CurrentCulture,
                                        FlowDirection.LeftToRight, (FontFamily.GetTypefaces(0)),
                                        FontSize, Brushes.Black,
                                        VisualTreeHelper.GetDpi(Me).PixelsPerDip)
        Height = ft.Height + 4
        SelectBoxRect.X = (ActualWidth - ft.Width * 1.5) / 2
        SelectBoxRect.Y = 2
        SelectBoxRect.Width = ft.Width * 1.5
        SelectBoxRect.Height = Height - 4
    End Sub

#End Region

#Region "Timer"

    ''' <summary>
    ''' Dragging right brings lower numbers to the centre, so Value decreases; dragging left
    ''' increases it. Past half a box, Value steps once, and anchor and delta shift by a box width
    ''' so the newly centred number stays where it was drawn. Example: width 30 and delta 20 give
    ''' Value minus StepChange and delta -10. Returns True only when the step is blocked because
    ''' Value is already at that bound.
    ''' </summary>
    Private Function CheckDelta() As Boolean
        If PressDelta.X > 0 Then
            If PressDelta.X > (SelectBoxRect.Width / 2) Then
                If Value > Minimum Then
                    Value = Value - StepChange
                    PressDownPoint.X = PressDownPoint.X + SelectBoxRect.Width
                    PressDelta.X = PressDelta.X - SelectBoxRect.Width
                    RaiseEvent ValueChanged(Me, Value)
                Else
                    Return True
                End If
            End If
        Else
            If PressDelta.X < (-(SelectBoxRect.Width / 2)) Then
                If Value < Maximum Then
                    Value = Value + StepChange
                    PressDownPoint.X = PressDownPoint.X - SelectBoxRect.Width
                    PressDelta.X = PressDelta.X + SelectBoxRect.Width
                    RaiseEvent ValueChanged(Me, Value)
                Else
                    Return True
                End If
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Dropping the offset recentres the current value in the select box when a fling ends.
    ''' </summary>
    Private Sub SnapToNumber()
        PressDelta.X = 0
        Refresh()
    End Sub

    ''' <summary>
    ''' Ticks every 20 ms; it is created stopped, and StartSpeedTimer starts it.
    ''' </summary>
    Private Sub SetupSpeedTimer()
        SpeedTimer = New DispatcherTimer
        SpeedTimer.Interval = TimeSpan.FromMilliseconds(20)
        AddHandler SpeedTimer.Tick, AddressOf SpeedTimer_Tick
        SpeedTimer.Stop()
    End Sub

    ''' <summary>
    ''' Recorded when a fling starts so the Notch test in SpeedTimer_Tick can tell a fling that
    ''' begins on Notch from one that arrives at it.
    ''' </summary>
    Private FlingStartValue As Integer
    Private Sub StartSpeedTimer(ByVal StartSpinSpeed As Double)
        SpinSpeed = StartSpinSpeed
        FlingStartValue = Value
        SpeedTimer.Start()
    End Sub

    ''' <summary>
    ''' MouseSpeed is cleared too, so a later release with no movement starts at speed 0, and the
    ''' first tick then ends it.
    ''' </summary>
    Private Sub StopSpeedTimer()
        SpinSpeed = 0.0
        MouseSpeed.X = 0
        MouseSpeed.Y = 0
        SpeedTimer.Stop()
    End Sub

    ''' <summary>
    ''' Example: starting at 20 with Friction 0.05 gives 19 after one tick and takes about 45 ticks,
    ''' roughly 0.9 s, to fall below 2. The Notch test runs before moving, so a value reached on one
    ''' tick stops the fling on the next.
    ''' </summary>
    Private Sub SpeedTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs)
        SpinSpeed = SpinSpeed * (1 - Friction)
        If Math.Abs(SpinSpeed) < FrictionSlowLimit Then
            StopSpeedTimer()
            SnapToNumber()
        Else
            ' A fling halts when it reaches the home value, not on the one it started from.
            If Value = Notch AndAlso Value <> FlingStartValue Then
                StopSpeedTimer()
                SnapToNumber()
            Else
                PressDelta.X = PressDelta.X + SpinSpeed
                If CheckDelta() Then
                    StopSpeedTimer()
                    SnapToNumber()
                End If
                Refresh()
            End If
        End If
    End Sub

#End Region

#Region "Mouse and Key Code"

    ''' <summary>
    ''' Clamps the target into range and raises the event only on a real change, so presses at a
    ''' bound raise nothing. Example: Value 95, Maximum 100 and Page Up with LargeChange 10 lands on
    ''' 100.
    ''' </summary>
    Private Sub PressKeyMove(ByVal MoveBy As Integer)
        Dim NewValue As Integer = Value + MoveBy
        If NewValue < Minimum Then NewValue = Minimum
        If NewValue > Maximum Then NewValue = Maximum
        If NewValue <> Value Then
            Value = NewValue
            RaiseEvent ValueChanged(Me, Value)
            Refresh()
        End If
    End Sub

    Private Sub PressDown(ByVal ThisPosition As Point)
        ' Taking focus lets KeyDown receive keys and turns the outline to the highlight colour.
        If IsFocused = False Then Focus()
        ' A press stops any running fling, so touching a spinning dial catches it.
        StopSpeedTimer()
        PressDelta.X = 0
        PressDownPoint = ThisPosition
        PressMovePoint = PressDownPoint
        PressIsDown = True
    End Sub

    Private Sub PressMove(ByVal ThisPosition As Point)
        If PressIsDown = True Then
            Dim x As Point = ThisPosition
            ' Speed is measured in pixels per move event but later applied as pixels per 20 ms
            ' tick.
            MouseSpeed = x - PressMovePoint
            PressMovePoint = x
            PressDelta.X = PressMovePoint.X - PressDownPoint.X
            CheckDelta()
            Refresh()
        End If
    End Sub

    ''' <summary>
    ''' Shared by release and leave for mouse, touch and stylus; it always starts the timer, and a
    ''' slow release is ended by the first tick.
    ''' </summary>
    Private Sub PressUpLeave()
        PressIsDown = False
        StartSpeedTimer(MouseSpeed.X)
    End Sub

#End Region

#Region "Event Code"

    Private Sub NumericDialControl_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        ' Must run before any press, because PressDown and PressUpLeave use the timer this
        ' creates.
        SetupSpeedTimer()
        SetupControlDefaults()
        Refresh()
    End Sub

    ''' <summary>
    ''' Only redraws; the width check in DrawControl then resizes the select box.
    ''' </summary>
    Private Sub NumericDialControl_SizeChanged(ByVal sender As Object, ByVal e As System.Windows.SizeChangedEventArgs) Handles Me.SizeChanged
        Refresh()
    End Sub

    Private Sub NumericDialControl_GotFocus(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles Me.GotFocus
        Refresh()
    End Sub

    Private Sub NumericDialControl_LostFocus(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles Me.LostFocus
        Refresh()
    End Sub

    Private Sub NumericDialControl_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles Me.MouseDown
        PressDown(e.GetPosition(Me))
    End Sub

    Private Sub NumericDialControl_MouseMove(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles Me.MouseMove
        PressMove(e.GetPosition(Me))
    End Sub

    Private Sub NumericDialControl_MouseUp(ByVal sender As Object, ByVal e As MouseButtonEventArgs) Handles Me.MouseUp
        PressUpLeave()
    End Sub

    Private Sub NumericDialControl_MouseLeave(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles Me.MouseLeave
        PressUpLeave()
    End Sub

    ''' <summary>
    ''' Moves by the difference to Notch, so after clamping the value lands on Notch, or on the
    ''' nearer bound when Notch lies outside the range.
    ''' </summary>
    Private Sub NumericDialControl_MouseDoubleClick(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles Me.MouseDoubleClick
        PressKeyMove(Notch - Value)
    End Sub

    Private Sub NumericDialControl_MouseWheel(ByVal sender As Object, ByVal e As System.Windows.Input.MouseWheelEventArgs) Handles Me.MouseWheel
        ' Only the sign of Delta counts: each wheel event moves one SmallChange however far the
        ' wheel turned.
        If e.Delta > 0 Then
            PressKeyMove(SmallChange)
        Else
            PressKeyMove(-SmallChange)
        End If
    End Sub

    ''' <summary>
    ''' Touch and stylus map onto the same press, move and release steps as the mouse, using
    ''' positions relative to this control.
    ''' </summary>
    Private Sub NumericDialControl_TouchDown(ByVal sender As Object, ByVal e As System.Windows.Input.TouchEventArgs) Handles Me.TouchDown
        Dim p As TouchPoint = e.GetTouchPoint(Me)
        PressDown(p.Position)
    End Sub

    Private Sub NumericDialControl_TouchLeave(sender As Object, e As System.Windows.Input.TouchEventArgs) Handles Me.TouchLeave
        PressUpLeave()
    End Sub

    Private Sub NumericDialControl_TouchMove(sender As Object, e As System.Windows.Input.TouchEventArgs) Handles Me.TouchMove
        Dim p As TouchPoint = e.GetTouchPoint(Me)
        PressMove(p.Position)
    End Sub

    Private Sub NumericDialControl_TouchUp(ByVal sender As Object, ByVal e As System.Windows.Input.TouchEventArgs) Handles Me.TouchUp
        PressUpLeave()
    End Sub

    Private Sub NumericDialControl_StylusDown(ByVal sender As Object, ByVal e As System.Windows.Input.StylusDownEventArgs) Handles Me.StylusDown
        PressDown(e.GetPosition(Me))
    End Sub

    Private Sub NumericDialControl_StylusLeave(ByVal sender As Object, ByVal e As System.Windows.Input.StylusEventArgs) Handles Me.StylusLeave
        PressUpLeave()
    End Sub

    Private Sub NumericDialControl_StylusMove(sender As Object, e As System.Windows.Input.StylusEventArgs) Handles Me.StylusMove
        PressMove(e.GetPosition(Me))
    End Sub

    Private Sub NumericDialControl_StylusUp(ByVal sender As Object, ByVal e As System.Windows.Input.StylusEventArgs) Handles Me.StylusUp
        PressUpLeave()
    End Sub

    ''' <summary>
    ''' Home, End and Space move by the difference to Minimum, Maximum or Notch, so the value lands
    ''' exactly there. Marking each handled key as Handled keeps it from being processed further up
    ''' the element tree.
    ''' </summary>
    Private Sub NumericDialControl_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles Me.KeyDown
        Select Case e.Key
            Case Input.Key.Up, Input.Key.Right
                PressKeyMove(SmallChange)
                e.Handled = True
            Case Input.Key.Down, Input.Key.Left
                PressKeyMove(-SmallChange)
                e.Handled = True
            Case Input.Key.Prior ' Page Up.
                PressKeyMove(LargeChange)
                e.Handled = True
            Case Input.Key.Next ' Page Down.
                PressKeyMove(-LargeChange)
                e.Handled = True
            Case Input.Key.Home
                PressKeyMove(Minimum - Value)
                e.Handled = True
            Case Input.Key.Space
                PressKeyMove(Notch - Value)
                e.Handled = True
            Case Input.Key.End
                PressKeyMove(Maximum - Value)
                e.Handled = True
        End Select
    End Sub

#End Region

End Class
