''' <summary>
''' The spinner on frmwait: NumberSpoke spokes between the inner and outer radius, the leading
''' spoke in full Color and the ones behind it fading, moved on by a timer every RotationSpeed ms.
''' </summary>
Public Class LoadingCircle
    Inherits Control

    ''' <summary>
    ''' MacOSX is the starting preset; setting any of the four size properties switches the control
    ''' to Custom.
    ''' </summary>
    Public Enum StylePresets
        MacOSX
        Custom
    End Enum

    ''' <summary>
    ''' A Windows Forms timer, so Tick runs on the UI thread; its Enabled flag is what Active
    ''' reports.
    ''' </summary>
    Private WithEvents _timer As New Timer
    Private _color As Color = Color.DarkGray
    Private _innerCircleRadius As Integer = 9
    Private _outerCircleRadius As Integer = 15
    Private _numberSpoke As Integer = 12
    Private _spokeThickness As Integer = 2
    Private _stylePreset As StylePresets = StylePresets.MacOSX
    ''' <summary>
    ''' Index of the leading spoke, kept between 0 and _numberSpoke - 1.
    ''' </summary>
    Private _position As Integer

    Public Sub New()
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.UserPaint Or _
                 ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw Or _
                 ControlStyles.SupportsTransparentBackColor, True)
        ' 100 ms gives ten steps a second: with 12 spokes one full turn takes 1.2 seconds.
        _timer.Interval = 100
    End Sub

    Public Property Active As Boolean
        Get
            Return _timer.Enabled
        End Get
        Set(ByVal value As Boolean)
            _timer.Enabled = value
            ' Repainting is needed because OnPaint draws nothing while inactive, so the spokes
            ' appear or vanish at once.
            Invalidate()
        End Set
    End Property

    Public Property Color As Color
        Get
            Return _color
        End Get
        Set(ByVal value As Color)
            _color = value
            Invalidate()
        End Set
    End Property

    Public Property InnerCircleRadius As Integer
        Get
            Return _innerCircleRadius
        End Get
        Set(ByVal value As Integer)
            _innerCircleRadius = value
            _stylePreset = StylePresets.Custom
            Invalidate()
        End Set
    End Property

    Public Property OuterCircleRadius As Integer
        Get
            Return _outerCircleRadius
        End Get
        Set(ByVal value As Integer)
            _outerCircleRadius = value
            _stylePreset = StylePresets.Custom
            Invalidate()
        End Set
    End Property

    Public Property NumberSpoke As Integer
        Get
            Return _numberSpoke
        End Get
        Set(ByVal value As Integer)
            ' At least 1, so the Mod and the divisions in the tick handler and OnPaint never
            ' divide by zero.
            _numberSpoke = Math.Max(1, value)
            ' Restarting at spoke 0 keeps the position inside the new range.
            _position = 0
            _stylePreset = StylePresets.Custom
            Invalidate()
        End Set
    End Property

    Public Property SpokeThickness As Integer
        Get
            Return _spokeThickness
        End Get
        Set(ByVal value As Integer)
            _spokeThickness = value
            _stylePreset = StylePresets.Custom
            Invalidate()
        End Set
    End Property

    ''' <summary>Milliseconds between two steps of the spinner.</summary>
    Public Property RotationSpeed As Integer
        Get
            Return _timer.Interval
        End Get
        Set(ByVal value As Integer)
            ' Clamped to 1 because the timer rejects intervals below 1.
            _timer.Interval = Math.Max(1, value)
        End Set
    End Property

    ''' <summary>MacOSX sets 12 thin spokes between the radii 9 and 15; Custom keeps the sizes set.</summary>
    Public Property StylePreset As StylePresets
        Get
            Return _stylePreset
        End Get
        Set(ByVal value As StylePresets)
            If value = StylePresets.MacOSX Then
                NumberSpoke = 12
                SpokeThickness = 2
                InnerCircleRadius = 9
                OuterCircleRadius = 15
            End If
            ' Must come after the setters above, which each set the preset to Custom.
            _stylePreset = value
        End Set
    End Property

    Private Sub _timer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles _timer.Tick
        ' Wraps round: with 12 spokes position 11 steps to 0.
        _position = (_position + 1) Mod _numberSpoke
        Invalidate()
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        MyBase.OnPaint(e)
        If Not Active Then Return
        Dim center As New PointF(Width / 2.0F, Height / 2.0F)
        e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        For i As Integer = 0 To _numberSpoke - 1
            ' Spokes further behind the leading one are paler.
            Dim behind As Integer = (_position - i + _numberSpoke) Mod _numberSpoke
            ' The multiplication runs before the integer division, so alpha falls from 255 to at
            ' least 56: 11 behind of 12 gives 255 - 2200 \ 12 = 72.
            Dim alpha As Integer = 255 - behind * 200 \ _numberSpoke
            ' Spoke 0 points right; since screen y grows downward, rising i and rising _position
            ' turn clockwise.
            Dim angle As Double = 2 * Math.PI * i / _numberSpoke
            Dim cos As Single = CSng(Math.Cos(angle)), sin As Single = CSng(Math.Sin(angle))
            Using pen As New Pen(Color.FromArgb(alpha, _color), _spokeThickness)
                pen.StartCap = Drawing2D.LineCap.Round
                pen.EndCap = Drawing2D.LineCap.Round
                e.Graphics.DrawLine(pen, center.X + _innerCircleRadius * cos, center.Y + _innerCircleRadius * sin, _
                                    center.X + _outerCircleRadius * cos, center.Y + _outerCircleRadius * sin)
            End Using
        Next
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The timer is disposed only on an explicit Dispose, not from the finalizer.
        If disposing Then _timer.Dispose()
        MyBase.Dispose(disposing)
    End Sub

End Class
