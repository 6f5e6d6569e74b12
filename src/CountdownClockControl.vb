' Draws a round clock face with a filled wedge showing the minutes left in the current hour, and
' that count printed in the middle. A dispatcher timer, started on the first render, checks the
' system clock each second and stores the current minute in the read-only Value property; when the
' minute changes it raises ValueChanged and requests a redraw. Each render recomputes size,
' centre, radii and brushes in SetupControl, then draws the face and wedge through a shared
' drawing-context field. Colours switch to the critical brushes once the minutes left fall to
' CriticalValue or below.
#Region " Imports "

Imports System.ComponentModel
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Threading

#End Region

Public Class CountdownClockControl
    Inherits Control
#Region " Declarations "

    ''' <summary>
    ''' Holds the context passed to OnRender so the drawing helpers can use it; it is only
    ''' meaningful during that call, so the helpers must run from OnRender after it is assigned.
    ''' </summary>
    Private DC As DrawingContext
    ''' <summary>
    ''' Minutes left in the hour, 60 minus Value, so Value 0 shows 60 and Value 45 shows 15.
    ''' </summary>
    Private CountDown As Integer
    Private CentrePoint As New Point
    Private TextPoint As New Point
    Private FaceBrush As Brush
    Private TextBrush As Brush
    Private BorderPen As Pen
    Private BorderMargin As Double = 4
    ''' <summary>
    ''' Used as a pair of radii, X horizontal and Y vertical, so a non-square control gives an
    ''' elliptical face.
    ''' </summary>
    Private Radius As Point
    ''' <summary>
    ''' While true, GetTextPoint sizes the control to fit its two-digit text on every render.
    ''' </summary>
    Private BaseSizeOnText As Boolean = True

    Public Event ValueChanged(ByVal Source As Object, ByVal Value As Integer)

#End Region

#Region " Clock Control Properties "

    ''' <summary>
    ''' The brushes and threshold below are dependency properties with defaults, so styles and
    ''' bindings can override them; the renderer reads them anew on each draw.
    ''' </summary>
    Public Shared ReadOnly CriticalBackgroundBrushProperty As DependencyProperty = _
    DependencyProperty.Register("CriticalBackgroundBrush", _
    GetType(Brush), GetType(CountdownClockControl), _
    New PropertyMetadata(Brushes.LightCoral))

    Public Shared ReadOnly CriticalBorderBrushProperty As DependencyProperty = _
    DependencyProperty.Register("CriticalBorderBrush", _
    GetType(Brush), GetType(CountdownClockControl), _
    New PropertyMetadata(Brushes.IndianRed))

    Public Shared ReadOnly CriticalValueProperty As DependencyProperty = _
    DependencyProperty.Register("CriticalValue", _
    GetType(Integer), GetType(CountdownClockControl), _
    New PropertyMetadata(5))

    Public Shared ReadOnly FaceBackgroundBrushProperty As DependencyProperty = _
    DependencyProperty.Register("FaceBackgroundBrush", _
    GetType(Brush), GetType(CountdownClockControl), _
    New PropertyMetadata(Brushes.Linen))

    Public Shared ReadOnly FaceBorderBrushProperty As DependencyProperty = _
    DependencyProperty.Register("FaceBorderBrush", _
    GetType(Brush), GetType(CountdownClockControl), _
    New PropertyMetadata(Brushes.DarkGray))

    Public Shared ReadOnly FaceRemainingBrushProperty As DependencyProperty = _
    DependencyProperty.Register("FaceRemainingBrush", _
    GetType(Brush), GetType(CountdownClockControl), _
    New PropertyMetadata(Brushes.SkyBlue))

    ''' <summary>
    ''' Registered read-only: outside code can read and bind Value, but only code holding this key
    ''' (this class and subclasses, through the protected setter) can change it.
    ''' </summary>
    Public Shared ReadOnly ValuePropertyKey As DependencyPropertyKey = _
    DependencyProperty.RegisterReadOnly("Value", _
    GetType(Integer), GetType(CountdownClockControl), _
    New PropertyMetadata(0))
    Public Shared ReadOnly ValueProperty As DependencyProperty = _
    ValuePropertyKey.DependencyProperty

    Public Property CriticalBackgroundBrush As Brush
        Get
            Return CType(GetValue(CriticalBackgroundBrushProperty), Brush)
        End Get
        Set(ByVal value As Brush)
            SetValue(CriticalBackgroundBrushProperty, value)
        End Set
    End Property

    Public Property CriticalBorderBrush As Brush
        Get
            Return CType(GetValue(CriticalBorderBrushProperty), Brush)
        End Get
        Set(ByVal value As Brush)
            SetValue(CriticalBorderBrushProperty, value)
        End Set
    End Property

    Public Property CriticalValue As Integer
        Get
            Return CInt(GetValue(CriticalValueProperty))
        End Get
        Set(ByVal value As Integer)
            SetValue(CriticalValueProperty, value)
        End Set
    End Property

    Public Property FaceBackgroundBrush As Brush
        Get
            Return CType(GetValue(FaceBackgroundBrushProperty), Brush)
        End Get
        Set(ByVal value As Brush)
            SetValue(FaceBackgroundBrushProperty, value)
        End Set
    End Property

    Public Property FaceBorderBrush As Brush
        Get
            Return CType(GetValue(FaceBorderBrushProperty), Brush)
        End Get
        Set(ByVal value As Brush)
            SetValue(FaceBorderBrushProperty, value)
        End Set
    End Property

    Public Property FaceRemainingBrush As Brush
        Get
            Return CType(GetValue(FaceRemainingBrushProperty), Brush)
        End Get
        Set(ByVal value As Brush)
            SetValue(FaceRemainingBrushProperty, value)
        End Set
    End Property

    Public Property Value As Integer
        Get
            Return CInt(GetValue(ValueProperty))
        End Get
        Protected Set(ByVal value As Integer)
            SetValue(ValuePropertyKey, value)
        End Set
    End Property

#End Region

#Region " Clock Control Constructors "

    Shared Sub New()
        ' Points the default style key at this type so a theme style targeting
        ' CountdownClockControl is applied.
        DefaultStyleKeyProperty.OverrideMetadata(GetType(CountdownClockControl), _
            New FrameworkPropertyMetadata(GetType(CountdownClockControl)))

    End Sub

#End Region

#Region " Clock Control Overrides "

    Protected Overrides Sub OnRender(ByVal drawingContext As DrawingContext)
        MyBase.OnRender(drawingContext)
        ' The timer is created here rather than in a constructor; SetupClockTimer does nothing
        ' after the first call.
        SetupClockTimer()

        DC = drawingContext

        DrawControl()

    End Sub

#End Region

#Region " Clock Control Methods "

    Public Sub Refresh()
        ' Only schedules OnRender; the drawing itself happens later on the dispatcher.
        InvalidateVisual()
    End Sub

    Private Sub DrawControl()

        ' Keeps the face and text from drawing outside the control's bounds.
        ClipToBounds = True
        ' Must run first, because the brushes, centre, radii and text position it sets are all
        ' used by the two drawing steps.
        SetupControl()
        DrawBackground()
        DrawValue()
    End Sub

    Private Sub DrawBackground()
        ' Background is our Face  with Border - count-down counts off the 
        ' Face making the 'time left' area disappear to the centre in a clock-like manner

        ' Draw the Face
        DC.DrawEllipse(FaceBackgroundBrush, BorderPen, CentrePoint, Radius.X, Radius.Y)

    End Sub

    Private Sub DrawValue()

        Dim ValueGeometry As New StreamGeometry
        ValueGeometry.FillRule = FillRule.Nonzero
        Using ctx As StreamGeometryContext = ValueGeometry.Open
            ctx.BeginFigure(CentrePoint, True, True)
            ' Closes the figure from the centre around the rim and back, making a pie slice; for
            ' Value 45 it covers the arc from the nine o'clock point clockwise to twelve.
            ctx.PolyLineTo(GetClockPoints(Value), True, True)
        End Using
        ValueGeometry.Freeze()

        ' Draw the Value
        DC.DrawGeometry(FaceBrush, New Pen(Foreground, 1), ValueGeometry)

        ' Draw the Text
        Dim CounterText As New System.Windows.Media.FormattedText(
        CountDown.ToString("00"),
        CultureInfo.CurrentCulture,
        FlowDirection.LeftToRight,
        Me.FontFamily.GetTypefaces()(0),
        FontSize,
        TextBrush,
        VisualTreeHelper.GetDpi(Me).PixelsPerDip)
        CounterText.SetFontWeight(FontWeight)

        DC.DrawText(CounterText, TextPoint)
    End Sub

    Private Function GetClockPoints(ByVal ThisMinute As Integer) As PointCollection

        'This function performs translation of standard Cartesian co-ordinates to
        'Windows coordinates, while rotating the path 90 degrees anticlockwise

        Dim ReturnPoints As New PointCollection
        ReturnPoints.Add(CentrePoint)


        Dim Angle As Double
        Dim PathX As Double
        Dim PathY As Double

        ' Takes one rim point per minute from the given minute through 60; 60 lands back at the
        ' top, so Value 0 gives a full circle of 61 points.
        For t As Integer = ThisMinute To 60

            ' Minute 0 maps to π/2 (top) and each minute subtracts 6 degrees; minute 15 gives 0
            ' and a rim point at the right, so the path runs clockwise.
            Angle = Math.PI / 2 - t * Math.PI / 30

            PathX = CentrePoint.X + Radius.X * Math.Cos(Angle)
            ' Subtracts because screen Y grows downward.
            PathY = CentrePoint.Y - Radius.Y * Math.Sin(Angle)
            ReturnPoints.Add(New Point(PathX, PathY))
        Next
        ReturnPoints.Add(CentrePoint)
        Return ReturnPoints
    End Function

    Private Function GetTextPoint() As Point

        Dim ReturnPoint As New Point
        ' Measures the template "00" rather than the live count, so the size and text position
        ' stay the same whichever digits are shown.
        Dim newText As New System.Windows.Media.FormattedText("00", CultureInfo.CurrentCulture, FlowDirection.LeftToRight, Me.FontFamily.GetTypefaces()(0), FontSize,
                        SystemColors.WindowTextBrush, VisualTreeHelper.GetDpi(Me).PixelsPerDip)
        newText.SetFontWeight(FontWeight)

        If BaseSizeOnText Or ActualWidth = 0 Then
            BaseSizeOnText = True

            ' Set the minimum size of the control based on the value digits
            Dim MinSize As Double = BorderMargin + Math.Max(newText.Width, newText.Height) + BorderMargin
            ' Int truncates the fractional size toward the lower whole number.
            Height = Int(MinSize)
            Width = Int(MinSize)

            ' Draw the text at the centre of the Destination Rectangle
            ReturnPoint = New Point((MinSize - newText.Width) / 2, (MinSize - newText.Height) / 2)
        Else
            ' We can assume the values have already been set by OnRender
            ReturnPoint = New Point((ActualWidth - newText.Width) / 2, (ActualHeight - newText.Height) / 2)
        End If
        Return ReturnPoint
    End Function

    Private Sub SetupControl()
        CountDown = 60 - Value
        ' We need textpoint BEFORE we use the ctr and radius 
        ' Setting control dimensions cocks-up the radius
        TextPoint = GetTextPoint()

        ' Other values based on ActualSize (only available after an initial render)
        CentrePoint = New Point(ActualWidth / 2, ActualHeight / 2)
        ' Pulls the rim in by BorderMargin on each side; a 34-pixel square gives centre (17, 17)
        ' and radii 13 by 13.
        Radius = New Point(CentrePoint.X - BorderMargin, CentrePoint.Y - BorderMargin)

        ' Inclusive test: with the default CriticalValue of 5, minute 55 (five left) already uses
        ' the critical colours.
        If CountDown <= CriticalValue Then
            BorderPen = New Pen(CriticalBorderBrush, 1)
            FaceBrush = CriticalBackgroundBrush
            ' In the critical state the count is drawn in the border colour rather than
            ' Foreground.
            TextBrush = CriticalBorderBrush
        Else
            BorderPen = New Pen(FaceBorderBrush, 1)
            FaceBrush = FaceRemainingBrush
            TextBrush = Foreground
        End If

    End Sub

    Dim ClockTimer As DispatcherTimer = Nothing
    Private Sub SetupClockTimer()
        If ClockTimer Is Nothing Then
            ' A DispatcherTimer raises Tick on the UI thread, so the handler can set Value and
            ' invalidate the visual directly.
            ClockTimer = New DispatcherTimer With {
                .Interval = TimeSpan.FromMilliseconds(1000)
            }

            AddHandler ClockTimer.Tick, AddressOf ClockTimer_Tick
            ClockTimer.Start()
            Refresh()

        End If
    End Sub

    Private Sub ClockTimer_Tick(sender As Object, e As EventArgs)
        Dim ThisMinute = DateTime.Now.Minute
        ' Ticks within the same minute do nothing, so ValueChanged and a redraw happen once per
        ' minute change. The first tick after startup corrects the initial 0 unless the hour has
        ' just turned.
        If ThisMinute <> Value Then
            Value = ThisMinute
            RaiseEvent ValueChanged(Me, Value)
            Refresh()
        End If
    End Sub

#End Region

    Private SelectBoxRect As New Rect
    Const ToThe_Left = -1
    Const ToThe_Right = 1

    Private Sub CountdownControl_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles Me.SizeChanged
        ' Redraws on resize so the centre and radii are recomputed from the new actual size.
        Refresh()
    End Sub

End Class
