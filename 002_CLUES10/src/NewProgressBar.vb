' Draws a progress bar entirely in its own paint code, filling it with a three-stop colour
' gradient under a translucent white highlight. In block mode the filled width follows Value
' against the base class Maximum, and an optional centred percentage label is drawn. In marquee
' mode a timer moves a gradient block across the control instead. The shadowed Style property
' starts and stops that timer. Each tick shifts the shared rectangle _rec and invalidates, and
' OnPaint reads _rec to draw the block.
Imports System.Windows.Forms

Public Class NewProgressBar
    Inherits ProgressBar
    ''' <summary>
    ''' Backing store for both Percentage and the shadowed Value; this class does not set the base
    ''' ProgressBar value, so painting reads this field.
    ''' </summary>
    Private m_Percentage As Integer
    Private m_ShowText As Boolean
    Private m_Color1 As Color
    Private m_Color2 As Color
    Private m_Color3 As Color
    Private m_Position1 As Single
    Private m_Position2 As Single
    Private m_Position3 As Single
    ''' <summary>
    ''' Drives the marquee animation; its Interval comes from MarqueeAnimationSpeed, and only the
    ''' Style setter starts it, when Style is Marquee.
    ''' </summary>
    Private t As New Timer()
    ''' <summary>
    ''' Current marquee block in client coordinates. t_Tick moves it and OnPaint fills it, building
    ''' the gradient over this same rectangle so the colours travel with the block.
    ''' </summary>
    Private _rec As RectangleF
    ''' <summary>
    ''' While this stays zero, the block keeps the quarter-width size set in the constructor.
    ''' </summary>
    Private _marqueeWidth As Single = 0.0F

    ''' <summary>
    ''' Get or set the current value of progressbar.
    ''' </summary>
    Public Property Percentage() As Integer
        Get
            Return m_Percentage
        End Get
        Set(ByVal value As Integer)
            ' Setting this does not repaint; only the Value setter calls Invalidate.
            m_Percentage = value
        End Set
    End Property

    ''' <summary>
    ''' Get or set show text on progressbar.
    ''' </summary>
    Public Property ShowText() As Boolean
        Get
            Return m_ShowText
        End Get
        Set(ByVal value As Boolean)
            m_ShowText = value
        End Set
    End Property

    ''' <summary>
    ''' Get or set 1st gradient color.
    ''' </summary>
    Public Property Color1() As Color
        Get
            Return m_Color1
        End Get
        Set(ByVal value As Color)
            m_Color1 = value
        End Set
    End Property

    ''' <summary>
    ''' Get or set 2nd gradient color.
    ''' </summary>
    Public Property Color2() As Color
        Get
            Return m_Color2
        End Get
        Set(ByVal value As Color)
            m_Color2 = value
        End Set
    End Property

    ''' <summary>
    ''' Get or set 3rd gradient color.
    ''' </summary>
    Public Property Color3() As Color
        Get
            Return m_Color3
        End Get
        Set(ByVal value As Color)
            m_Color3 = value
        End Set
    End Property

    ''' <summary>
    ''' Get or set 1st gradient color start position.
    ''' </summary>
    Public Property Position1() As Single
        Get
            Return m_Position1
        End Get
        Set(ByVal value As Single)
            m_Position1 = value
        End Set
    End Property

    ''' <summary>
    ''' Get or set 2nd gradient color start position.
    ''' </summary>
    Public Property Position2() As Single
        Get
            Return m_Position2
        End Get
        Set(ByVal value As Single)
            m_Position2 = value
        End Set
    End Property

    ''' <summary>
    ''' Get or set 3rd gradient color start  position.
    ''' </summary>
    Public Property Position3() As Single
        Get
            Return m_Position3
        End Get
        Set(ByVal value As Single)
            m_Position3 = value
        End Set
    End Property

    ''' <summary>
    ''' Only work in marquee mode,Get or set this control's marquee block width.default value is 0
    ''' </summary>
    Public Property MarqueeWidth() As Single
        Get
            Return _marqueeWidth
        End Get
        Set(ByVal value As Single)
            _marqueeWidth = value
            ' Only a positive width rebuilds the block. It is parked one width left of the client
            ' area (X = -width) so it slides in from the left, and its height is the client height
            ' at this moment, not after later resizes.
            If MarqueeWidth > 0 Then
                _rec = New RectangleF(-MarqueeWidth, 0.0F, MarqueeWidth, ClientSize.Height)
            End If
        End Set
    End Property


    Private _style As ProgressBarStyle = ProgressBarStyle.Blocks

    Public Shadows Property Style() As ProgressBarStyle
        Get
            Return _style
        End Get
        Set(ByVal value As ProgressBarStyle)
            ' Shadows the base Style, so the base ProgressBar keeps its own style; OnPaint and the
            ' timer depend only on this field.
            _style = value

            If _style = ProgressBarStyle.Marquee Then
                ' With a custom width set, the block is re-seated off the left edge so the
                ' animation starts over.
                If MarqueeWidth > 0 Then
                    _rec = New RectangleF(-MarqueeWidth, 0.0F, MarqueeWidth, ClientSize.Height)
                End If
                t.Start()
            Else
                t.[Stop]()
            End If
        End Set
    End Property

    Private _marqueeAnimationSpeed As Integer = 100

    Public Property MarqueeAnimationSpeed() As Integer
        Get
            Return _marqueeAnimationSpeed
        End Get
        Set(ByVal value As Integer)
            _marqueeAnimationSpeed = value
            ' The timer rejects an Interval of zero or less, so the value must be positive; the
            ' default 100 gives ten ticks a second.
            t.Interval = _marqueeAnimationSpeed
        End Set
    End Property

    Private m_MarqueeIncrement As Integer
    ''' <summary>
    ''' Get or set the marquee animation increment.
    ''' </summary>
    Public Property MarqueeIncrement() As Integer
        Get
            Return m_MarqueeIncrement
        End Get
        Set(ByVal value As Integer)
            ' Pixels the marquee block moves per tick; with the default 5 and interval 100 that is
            ' 50 pixels a second.
            m_MarqueeIncrement = value
        End Set
    End Property

    Public Shadows Property Value() As Integer
        Get
            Return Percentage
        End Get
        Set(ByVal value As Integer)
            Percentage = value
            ' Unlike the Percentage setter, this one repaints, so callers should go through Value
            ' to see the change.
            Invalidate()
        End Set
    End Property

    Private m_DrawBlendShadow As Boolean
    Public Property DrawBlendShadow() As Boolean
        Get
            Return m_DrawBlendShadow
        End Get
        Set(ByVal value As Boolean)
            ' Read only in marquee mode; block mode paints the highlight whatever this is set to.
            m_DrawBlendShadow = value
        End Set
    End Property

    Public Sub New()
        ' UserPaint hands all drawing to OnPaint, and double buffering reduces flicker from the
        ' timer-driven repaints.
        SetStyle(ControlStyles.UserPaint, True)
        DoubleBuffered = True
        Color1 = Color.Lime
        Color2 = Color.Green
        Color3 = Color.Red
        Position1 = 0.0F
        Position2 = 0.55F
        Position3 = 1.0F
        MarqueeIncrement = 5
        DrawBlendShadow = True
        ' The first block is a quarter of the client width as it is at construction, before any
        ' later resize, and starts just left of the visible area.
        _rec = New RectangleF(0 - ClientSize.Width / 4, 0, ClientSize.Width / 4, ClientSize.Height)
        t.Interval = MarqueeAnimationSpeed
        ' The handler is attached once here; Style only starts and stops the timer.
        AddHandler t.Tick, AddressOf t_Tick
    End Sub

    Private Sub t_Tick(ByVal sender As Object, ByVal e As EventArgs)
        ' Each tick moves the block right by MarqueeIncrement and wraps it once it has passed the
        ' right edge by a full block width. Example: client width 200, block width 50, increment
        ' 5: X runs -50, -45 and so on to 255, which exceeds 250 and resets to -50.
        _rec = New RectangleF(_rec.X + CSng(MarqueeIncrement), _rec.Y, _rec.Width, _rec.Height)
        If _rec.X > ClientSize.Width + _rec.Width Then
            _rec.X = -_rec.Width
        End If
        Invalidate()
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        Dim rect As Rectangle = ClientRectangle

        ' The fill width is scaled by Value/Maximum, less 4 for the 2 px inset on each side.
        ' Example: client width 204, Value 50, Maximum 100 gives 102 - 4 = 98.
        rect.Width = CInt(rect.Width * (CDbl(Value) / Maximum)) - 4
        'Draw control background
        If ProgressBarRenderer.IsSupported Then
            ' The themed renderer draws the empty track; without visual styles a gray outline is
            ' drawn instead.
            ProgressBarRenderer.DrawHorizontalBar(e.Graphics, ClientRectangle)
        Else
            e.Graphics.DrawRectangle(Pens.Gray, 0, 0, Width, Height)
        End If
        ' Leaves a 2 px margin top and bottom to match the 2 px horizontal inset.
        rect.Height = rect.Height - 4

        'Draw progress bar area
        If Style <> ProgressBarStyle.Marquee Then
            ' draw progress bar background when style is not marquee
            Using bg As New System.Drawing.Drawing2D.LinearGradientBrush(ClientRectangle, Color.Green, Color.Red, 0F)
                ' The brush spans the whole client rectangle while only rect.Width is filled, so
                ' the gradient stays fixed to the control and more of it is revealed as Value
                ' grows; at half progress only Color1 up to just short of Color2 shows.
                Dim bcolors As New System.Drawing.Drawing2D.ColorBlend()

                bcolors.Colors = New Color() {Color1, Color2, Color3}
                ' InterpolationColors needs one position per colour, starting at 0 and ending at 1
                ' as the defaults 0, 0.55, 1 do; 0.55 puts Color2 just past the middle.
                bcolors.Positions = New Single() {Position1, Position2, Position3}
                bg.InterpolationColors = bcolors
                e.Graphics.FillRectangle(bg, 2, 2, rect.Width, rect.Height)
            End Using

            ' draw second blend shadow 
            Using shaderBrush As New System.Drawing.Drawing2D.LinearGradientBrush(ClientRectangle, Color.FromArgb(147, 255, 255, 255), Color.FromArgb(0, 255, 255, 255), System.Drawing.Drawing2D.LinearGradientMode.Vertical)
                ' Vertical white gradient whose alpha rises to 147 at 12 % of the height, falls
                ' back to 40 at 39 % and fades out at the bottom, laying a glossy band over the
                ' fill; Tile repeats it if the fill extends past the brush rectangle.
                Dim blend As New System.Drawing.Drawing2D.ColorBlend()


                'draw 2nd level alpha 40 to alpha 147

                blend.Colors = New Color() {Color.FromArgb(40, 255, 255, 255), Color.FromArgb(147, 255, 255, 255), Color.FromArgb(40, 255, 255, 255), Color.FromArgb(0, 255, 255, 255)}
                'color.Position[2] ratio of locates the shadow 1:2*location
                blend.Positions = New Single() {0.0F, 0.12F, 0.39F, 1.0F}
                shaderBrush.InterpolationColors = blend
                shaderBrush.WrapMode = System.Drawing.Drawing2D.WrapMode.Tile
                e.Graphics.FillRectangle(shaderBrush, 2, 2, rect.Width, rect.Height)
            End Using

            If ShowText Then
                ' draw font when enable showtext and style is not marquee
                Using textBrush As New SolidBrush(ForeColor)
                    ' The label comes from Percentage and is centred on the whole control from its
                    ' measured size, so it stays in place as the fill grows.
                    Dim s As String = Percentage.ToString() & " %"
                    Dim fz As SizeF = e.Graphics.MeasureString(s, Font)
                    e.Graphics.DrawString(s, Font, textBrush, New PointF((Width - fz.Width) / 2, (Height - fz.Height) / 2))
                End Using
            End If
        Else
            ' In marquee mode the brush is built on _rec itself, so each block shows the full
            ' Color1 to Color3 range wherever it is.
            Using bg As New System.Drawing.Drawing2D.LinearGradientBrush(_rec, Color.Green, Color.Red, 0F)
                Dim bcolors As New System.Drawing.Drawing2D.ColorBlend()

                bcolors.Colors = New Color() {Color1, Color2, Color3}
                bcolors.Positions = New Single() {Position1, Position2, Position3}
                bg.InterpolationColors = bcolors
                e.Graphics.FillRectangle(bg, _rec)
            End Using
            If DrawBlendShadow Then
                Using shaderBrush As New System.Drawing.Drawing2D.LinearGradientBrush(_rec, Color.FromArgb(147, 255, 255, 255), Color.FromArgb(0, 255, 255, 255), System.Drawing.Drawing2D.LinearGradientMode.Vertical)
                    Dim blend As New System.Drawing.Drawing2D.ColorBlend()
                    blend.Colors = New Color() {Color.FromArgb(40, 255, 255, 255), Color.FromArgb(147, 255, 255, 255), Color.FromArgb(40, 255, 255, 255), Color.FromArgb(0, 255, 255, 255)}
                    blend.Positions = New Single() {0.0F, 0.12F, 0.39F, 1.0F}
                    shaderBrush.InterpolationColors = blend
                    shaderBrush.WrapMode = System.Drawing.Drawing2D.WrapMode.Tile
                    e.Graphics.FillRectangle(shaderBrush, _rec)
                End Using
            End If
        End If
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Disposing the timer stops its ticks before the control itself is released.
        t.Dispose()
        MyBase.Dispose(disposing)
    End Sub
End Class
