' A progress bar that paints itself: in block mode it fills a three-colour gradient up to Value
' out of Maximum and can show the percentage as text; in marquee mode a timer slides a gradient
' rectangle across the control. Value stores into Percentage and repaints, and OnPaint reads
' Percentage, Maximum, the colour and position properties and the marquee rectangle. The Style
' setter starts and stops the timer. Each tick advances the rectangle by MarqueeIncrement and
' invalidates the control, so OnPaint draws the moved rectangle. Dispose releases the timer before
' the base control.
Imports System.Diagnostics.CodeAnalysis
Imports System.Drawing.Drawing2D
Public Class NewProgressBar
    Inherits ProgressBar

    ''' <summary>
    ''' Drives the marquee animation; it runs only while Style is Marquee, and its Interval follows
    ''' MarqueeAnimationSpeed.
    ''' </summary>
    Dim t As New Timer

    'Fields
    Dim m_Percentage As Integer
    Dim m_ShowText As Boolean

    Dim m_Color1 As Color
    Dim m_Color2 As Color
    Dim m_Color3 As Color

    Dim m_Position1 As Single
    Dim m_Position2 As Single
    Dim m_Position3 As Single
    ''' <summary>
    ''' Marquee rectangle in client coordinates. t_Tick moves it; MarqueeWidth, Style and the
    ''' constructor replace it; OnPaint fills it in marquee mode.
    ''' </summary>
    Dim _rec As RectangleF
    Dim _marqueeWidth As Single = 0.0F
    Dim _style As ProgressBarStyle = ProgressBarStyle.Blocks
    Dim _marqueeAnimationSpeed As Integer = 100
    Dim m_MarqueeIncrement As Integer

    ''' <summary>
    ''' Read only in marquee mode; block mode always draws its highlight.
    ''' </summary>
    Dim m_DrawBlendShadow As Boolean

    'properties

    Public Property Percentage() As Integer
        Get
            Return m_Percentage
        End Get
        Set(ByVal value As Integer)
            ' Setting Percentage directly does not invalidate the control, so the new value shows
            ' only at the next repaint; the Value setter invalidates.
            m_Percentage = value

        End Set
    End Property


    Public Property ShowText() As Boolean
        Get
            Return m_ShowText
        End Get
        Set(ByVal value As Boolean)
            m_ShowText = value
        End Set
    End Property

    Public Property Color1() As Color
        Get
            Return m_Color1
        End Get
        Set(ByVal value As Color)
            m_Color1 = value
        End Set
    End Property

    Public Property Color2() As Color
        Get
            Return m_Color2
        End Get
        Set(ByVal value As Color)
            m_Color2 = value
        End Set
    End Property

    Public Property Color3() As Color
        Get
            Return m_Color3
        End Get
        Set(ByVal value As Color)
            m_Color3 = value
        End Set
    End Property

    Public Property Position1() As Single
        Get
            Return m_Position1
        End Get
        Set(ByVal value As Single)
            m_Position1 = value
        End Set
    End Property

    Public Property Position2() As Single
        Get
            Return m_Position2
        End Get
        Set(ByVal value As Single)
            m_Position2 = value
        End Set
    End Property

    Public Property Position3() As Single
        Get
            Return m_Position3
        End Get
        Set(ByVal value As Single)
            m_Position3 = value
        End Set
    End Property


    Public Property MarqueeWidth() As Single
        Get
            Return _marqueeWidth
        End Get
        Set(ByVal Value As Single)
            _marqueeWidth = Value
            ' A width of zero or less leaves the old rectangle, including its X position,
            ' unchanged. A positive width restarts the rectangle just off the left edge at the
            ' control's current height.
            If MarqueeWidth > 0 Then
                _rec = New RectangleF(-MarqueeWidth, 0, MarqueeWidth, Me.ClientSize.Height)
            End If
        End Set
    End Property

    Public Property Style() As ProgressBarStyle
        Get
            Return _style
        End Get
        Set(ByVal Value As ProgressBarStyle)
            _style = Value
            ' Switching to Marquee resets the rectangle only if MarqueeWidth is positive;
            ' otherwise the rectangle keeps its last position and size.
            If _style = ProgressBarStyle.Marquee Then
                If MarqueeWidth > 0 Then
                    _rec = New RectangleF(-MarqueeWidth, 0, MarqueeWidth, Me.ClientSize.Height)
                End If
                t.Start()
            Else
                t.Stop()
            End If
        End Set
    End Property

    Public Property MarqueeAnimationSpeed() As Integer
        Get
            Return _marqueeAnimationSpeed
        End Get
        Set(ByVal Value As Integer)
            _marqueeAnimationSpeed = Value
            ' Timer interval in milliseconds, so a larger speed value moves the marquee more
            ' slowly.
            t.Interval = _marqueeAnimationSpeed
        End Set
    End Property

    Public Property MarqueeIncrement() As Integer
        Get
            Return m_MarqueeIncrement
        End Get
        Set(ByVal value As Integer)
            m_MarqueeIncrement = value
        End Set
    End Property

    Public Overloads Property Value() As Integer
        Get
            Return Percentage
        End Get
        Set(ByVal newValue As Integer)
            ' Only Percentage changes. Code that holds the control as a ProgressBar reaches the
            ' base Value, which OnPaint does not read.
            Percentage = newValue
            Me.Invalidate()
        End Set
    End Property

    Public Property DrawBlendShadow() As Boolean
        Get
            Return m_DrawBlendShadow
        End Get
        Set(ByVal value As Boolean)
            m_DrawBlendShadow = value
        End Set
    End Property

    ''' <summary>
    ''' Suppresses the analysis warning about calling overridable members from a constructor.
    ''' </summary>
    <SuppressMessage("Microsoft.Performance", "CA2214")>
    Public Sub New()
        ' UserPaint makes the control call OnPaint, and double buffering hides flicker from the
        ' timer-driven repaints.
        Me.SetStyle(ControlStyles.UserPaint, True)
        Me.DoubleBuffered = True

        ' set this programmatically to improve smoothness
        Me.Color1 = Color.Lime
        Me.Color2 = Color.Green
        Me.Color3 = Color.Red

        ' These three positions pair with Color1 to Color3 in a ColorBlend, which must rise from
        ' 0.0 to 1.0. With 0, 0.55 and 1 the blend runs lime to green over the first 55% and green
        ' to red over the rest.
        Me.Position1 = 0.0F
        Me.Position2 = 0.55F
        Me.Position3 = 1.0F


        Me.MarqueeIncrement = 5
        Me.DrawBlendShadow = True
        ' Default marquee rectangle is a quarter of the construction-time width, starting fully
        ' left of the visible area.
        _rec = New RectangleF(-Me.ClientSize.Width / 4, 0, Me.ClientSize.Width / 4, Me.ClientSize.Height)
        t.Interval = MarqueeAnimationSpeed
        AddHandler t.Tick, AddressOf t_Tick
    End Sub


    Private Sub t_Tick(sender As Object, e As EventArgs)
        ' Example: with a 200-pixel client width, a 50-pixel rectangle and an increment of 5, X
        ' steps from -50 up to 255. That value exceeds 200 + 50, so X goes back to -50 and the
        ' sweep starts again.
        _rec = New RectangleF(_rec.X + MarqueeIncrement, _rec.Y, _rec.Width, _rec.Height)
        If _rec.X > Me.ClientSize.Width + _rec.Width Then _rec.X = -_rec.Width
        Me.Invalidate()
    End Sub


    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)


        ' determine widths for visual effects which correspond to
        ' value of percentage
        Dim vRectangle As Rectangle = Me.ClientRectangle
        ' Fill width is proportional to Value over Maximum, less 4 for a 2-pixel inset on each
        ' side; e.g. a width of 204 at 50 of 100 gives 102 - 4 = 98.
        vRectangle.Width = CInt(vRectangle.Width * (CDbl(Value) / Maximum)) - 4

        ' draws original ProgressBar to ensure compatibility with
        ' ProgressBarRenderer
        If ProgressBarRenderer.IsSupported Then
            ProgressBarRenderer.DrawHorizontalBar(e.Graphics, Me.ClientRectangle)
        Else
            ' Fallback frame when visual styles are unavailable.
            e.Graphics.DrawRectangle(Pens.Gray, 0, 0, Width,
              Height)
        End If

        ' tweak interior of progress bar
        ' remember that this drawing occurs over ProgressBarRenderer
        vRectangle.Height = vRectangle.Height - 4

        If Style <> ProgressBarStyle.Marquee Then
            ' The gradient spans the whole client area, not just the fill, so the colour at the
            ' fill's end shows how far along it is. At 55% the fill ends on Color2.
            Using br As New LinearGradientBrush(Me.ClientRectangle, Color.Green, Color.Red, 0.0F)
                Dim cb As New ColorBlend
                cb.Colors = New Color() {Me.Color1, Me.Color2, Me.Color3}
                ' The Color and Position properties are read at each paint, so changing them takes
                ' effect at the next repaint.
                cb.Positions = New Single() {Me.Position1, Me.Position2, Me.Position3}

                br.InterpolationColors = cb

                e.Graphics.FillRectangle(br, 2, 2, vRectangle.Width, vRectangle.Height)
            End Using

            ' draw first highlight
            Using br As New LinearGradientBrush(Me.ClientRectangle, Color.FromArgb(147, 255, 255, 255), Color.FromArgb(0, 255, 255, 255), LinearGradientMode.Vertical)
                Dim cb As New ColorBlend
                ' Translucent white band strongest at 12% of the height, so the fill looks glossy;
                ' the last stop reaches full transparency at the bottom.
                cb.Colors = New [Color]() {Color.FromArgb(40, 255, 255, 255), Color.FromArgb(147, 255, 255, 255), _
                    Color.FromArgb(40, 255, 255, 255), Color.FromArgb(0, 255, 255, 255)}
                cb.Positions = New [Single]() {0.0F, 0.12F, 0.39F, 1.0F}

                br.InterpolationColors = cb

                ' Tile repeats the vertical blend where the fill lies outside the brush rectangle
                ' instead of clamping to the end colours.
                br.WrapMode = WrapMode.Tile

                e.Graphics.FillRectangle(br, 2, 2, vRectangle.Width, vRectangle.Height)
            End Using

            ' draw text
            If ShowText Then
                Using sb As New SolidBrush(ForeColor)
                    ' Measuring the same string that is drawn lets the text be centred in the
                    ' whole control, independent of how far the fill reaches.
                    Dim tsz As SizeF = e.Graphics.MeasureString(Percentage.ToString() & " %", Font)
                    e.Graphics.DrawString(Percentage.ToString() & " %", Font, sb, New PointF((Width - tsz.Width) / 2.0F, (Height - tsz.Height) / 2.0F))
                End Using
            End If

        Else
            ' The brush is built on _rec rather than the client area, so the gradient travels with
            ' the moving rectangle; Value and ShowText are ignored in this mode.
            Using br As New LinearGradientBrush(_rec, Color.Green, Color.Red, 0.0F)
                Dim cb As New ColorBlend
                cb.Colors = New Color() {Me.Color1, Me.Color2, Me.Color3}
                cb.Positions = New Single() {Me.Position1, Me.Position2, Me.Position3}

                br.InterpolationColors = cb

                e.Graphics.FillRectangle(br, _rec)
            End Using

            ' draw first highlight
            If DrawBlendShadow Then
                ' Same gloss as block mode, bounded by the marquee rectangle.
                Using br As New LinearGradientBrush(_rec, Color.FromArgb(147, 255, 255, 255), Color.FromArgb(0, 255, 255, 255), LinearGradientMode.Vertical)
                    Dim cb As New ColorBlend
                    cb.Colors = New [Color]() {Color.FromArgb(40, 255, 255, 255), Color.FromArgb(147, 255, 255, 255), _
                        Color.FromArgb(40, 255, 255, 255), Color.FromArgb(0, 255, 255, 255)}
                    cb.Positions = New [Single]() {0.0F, 0.12F, 0.39F, 1.0F}

                    br.InterpolationColors = cb

                    br.WrapMode = WrapMode.Tile

                    e.Graphics.FillRectangle(br, _rec)
                End Using
            End If
        End If
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The timer is disposed first so no further ticks invalidate a control being torn down.
        t.Dispose()
        MyBase.Dispose(disposing)
    End Sub

End Class
