Imports System.Drawing.Drawing2D

Partial Public Class Plunger
    Inherits Control
    Implements ICloneable
    Private ButtonArea As RectangleF

#Region "Properties"

    Private _InversePlunger As Boolean = False
    Public Event ShowHelp(ByVal sender As Object, ByVal e As HelpEventArgs)
    Public Property InversePlunger() As Boolean
        Get
            Return Me._InversePlunger
        End Get
        Set(ByVal value As Boolean)
            Me._InversePlunger = value
            Me.Invalidate()
        End Set
    End Property

    Private _PlungerHeight As Integer = 20
    Public Property PlungerHeight() As Integer
        Get
            Return Me._PlungerHeight
        End Get
        Set(ByVal value As Integer)
            Me._PlungerHeight = value
            Me.Invalidate()
        End Set
    End Property

    Private _StemWidth As Integer = 5
    Public Property StemWidth() As Integer
        Get
            Return Me._StemWidth
        End Get
        Set(ByVal value As Integer)
            Me._StemWidth = value
            Me.Invalidate()
        End Set
    End Property

    Private _PlungerColor As Color = Color.White
    Public Property PlungerColor() As Color
        Get
            Return Me._PlungerColor
        End Get
        Set(ByVal value As Color)
            Me._PlungerColor = value
            Me.Invalidate()
        End Set
    End Property

    Private _PlungerFillColor As Color = Color.White
    Public Property PlungerFillColor() As Color
        Get
            Return Me._PlungerFillColor
        End Get
        Set(ByVal value As Color)
            Me._PlungerFillColor = value
            Me.Invalidate()
        End Set
    End Property

#End Region

#Region "Methods"

    ''' <summary>
    ''' MemberwiseClone makes a shallow copy, so reference-type fields are shared with the original
    ''' control.
    ''' </summary>
    Public Function Clone() As Object Implements ICloneable.Clone
        Return MyBase.MemberwiseClone()
    End Function

    ''' <summary>
    ''' Constructor initializes our component and some control styles
    ''' </summary>
    Public Sub New()
        Me.InitializeComponent()
        ' SupportsTransparentBackColor has to be enabled before BackColor is set to Transparent,
        ' because Windows Forms rejects a transparent back colour otherwise.
        Me.SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.ResizeRedraw Or _
            ControlStyles.DoubleBuffer Or ControlStyles.UserPaint Or ControlStyles.SupportsTransparentBackColor, True)

        Me.Size = New Size(90, 25)
        Me.ForeColor = Color.White
        Me.BackColor = Color.Transparent
        Me.Font = eFont.Font("Arial", 10, FontStyle.Bold)

    End Sub

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias

        '// Make our control area reflect any Padding that is set
        ButtonArea = AdjustRect(New RectangleF(0, 0, Me.Size.Width, Me.Size.Height), Me.Padding)
        ' GetPath reads ButtonArea, so ButtonArea must be set before this call on every paint.
        Dim Path As GraphicsPath = GetPath() ' Create our Path

        '// Draw the plunger area and fill with the plunger's FillColor
        Using pen As New Pen(Color.FromArgb(250, 250, 250), 2)
            Using brush As Brush = New SolidBrush(Me.PlungerFillColor)
                e.Graphics.FillPath(brush, Path)
            End Using
            ' The outline is drawn after the fill so the 2 pixel near-white border stays on top of
            ' it.
            e.Graphics.DrawPath(pen, Path)
        End Using

        Path.Dispose()
        Path = Nothing
    End Sub
    Private Function GetPath() As GraphicsPath
        Dim Path As New GraphicsPath
        Dim ButtonX As Integer = ButtonArea.X
        ' Subtracting 1 keeps the right and bottom edges on the last visible pixel column and row.
        Dim ButtonW As Integer = ButtonArea.Width - 1
        Dim ButtonY As Integer = ButtonArea.Y
        Dim ButtonH As Integer = ButtonArea.Height - 1

        ' The stem is centred on the padded width but measured from x 0, and CInt rounds halves to
        ' even. Width 90 with StemWidth 5 gives 45 - 2 = 43 and 45 + 2 = 47, a stem 4 pixels wide.
        Dim stemLeft As Integer = CInt(ButtonArea.Width / 2) - CInt(Me.StemWidth / 2)
        Dim stemRight As Integer = CInt(ButtonArea.Width / 2) + CInt(Me.StemWidth / 2)
        ' The block top is measured up from the bottom. With the default height of 25 and
        ' PlungerHeight 20 it sits at y 5, leaving 5 pixels of stem above it.
        Dim plungerTop As Integer = ButtonArea.Height - Me.PlungerHeight

        If Not InversePlunger Then

            With Path
                ' The stem always starts at y 0, so Padding.Top does not move it. The eight lines
                ' trace the outline clockwise from the stem top and end back at it.
                .AddLine(stemLeft, 0, stemRight, 0)
                .AddLine(stemRight, 0, stemRight, plungerTop)
                .AddLine(stemRight, plungerTop, ButtonW, plungerTop)
                .AddLine(ButtonW, plungerTop, ButtonW, ButtonH)
                .AddLine(ButtonW, ButtonH, ButtonX, ButtonH)
                .AddLine(ButtonX, ButtonH, ButtonX, plungerTop)
                .AddLine(ButtonX, plungerTop, stemLeft, plungerTop)
                .AddLine(stemLeft, plungerTop, stemLeft, 0)
            End With
        Else
            ' Vertical mirror of the outline above: the block sits at the top and the stem ends
            ' at the bottom.
            Dim plungerBottom As Integer = ButtonH - plungerTop
            With Path
                .AddLine(stemLeft, ButtonH, stemRight, ButtonH)
                .AddLine(stemRight, ButtonH, stemRight, plungerBottom)
                .AddLine(stemRight, plungerBottom, ButtonW, plungerBottom)
                .AddLine(ButtonW, plungerBottom, ButtonW, 0)
                .AddLine(ButtonW, 0, ButtonX, 0)
                .AddLine(ButtonX, 0, ButtonX, plungerBottom)
                .AddLine(ButtonX, plungerBottom, stemLeft, plungerBottom)
                .AddLine(stemLeft, plungerBottom, stemLeft, ButtonH)
            End With
        End If


        Return Path
    End Function

#End Region

End Class

<Serializable()> _
Partial Public Class xPage_Frame
    Inherits Control
    Implements ICloneable

#Region "Variables"
    Dim Authlock As Boolean, ButtonArea As RectangleF
#End Region

#Region "Properties"
    Private _frameLocation As New Point
    Property FrameLocation() As Point
        Get
            Return _frameLocation
        End Get
        Set(ByVal value As Point)
            _frameLocation = value
            Invalidate()
        End Set
    End Property

    Private _frameSize As New Size
    Property FrameSize() As Size
        Get
            Return _frameSize
        End Get
        Set(ByVal value As Size)
            _frameSize = value
            Invalidate()
        End Set
    End Property

    Private _Corners As New CornersProperty(6)
    Public Property Corners() As CornersProperty
        Get
            Return _Corners
        End Get
        Set(ByVal value As CornersProperty)
            Me._Corners = value
            Invalidate()
        End Set
    End Property

    Private _BorderWidth As Integer = 1
    Public Property BorderWidth() As Integer
        Get
            Return Me._BorderWidth
        End Get
        Set(ByVal value As Integer)
            Me._BorderWidth = value
            Me.Invalidate()
        End Set
    End Property

#End Region

#Region "Methods"

    ''' <summary>
    ''' MemberwiseClone makes a shallow copy, so reference-type fields such as Corners may be shared
    ''' with the original.
    ''' </summary>
    Public Function Clone() As Object Implements ICloneable.Clone
        Return MyBase.MemberwiseClone()
    End Function

    Public Sub New()
        Me.InitializeComponent()
        Me.SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.ResizeRedraw Or _
            ControlStyles.DoubleBuffer Or ControlStyles.UserPaint Or ControlStyles.SupportsTransparentBackColor, True)
        Me.Size = New Size(90, 25)
        Me.ForeColor = Color.White
        Me.BackColor = Color.Transparent
        Me.Font = eFont.Font("Arial", 10, FontStyle.Bold)
    End Sub

    Dim counter As Integer
    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        Me.counter += 1
        Console.WriteLine(String.Format("Painting Frame ({0})", Me.counter))
        Dim colorblender As New ColorBlend(), graphP As New GraphicsPath()

        Dim remainingWidth As Integer = Skin.Background.FrameSize_Width - (Skin.Background.Frame_BorderWidth * 2)
        Dim remainingHeight As Integer = Skin.Background.FrameSize_Height - (Skin.Background.Frame_BorderWidth * 2)

        ' The size follows the skin on every paint, shrunk by the border on both sides: a frame
        ' width of 400 with border 2 gives 396. When the value changes, ResizeRedraw can cause
        ' another paint.
        Me.Width = remainingWidth
        Me.Height = remainingHeight
        Me.BackColor = Color.Transparent
        Dim outline_Rect As New RectangleF(0, 0, Skin.Background.FrameSize_Width, Skin.Background.FrameSize_Height)

        graphP.Dispose()
        graphP = GetRoundedRectPath(outline_Rect, Skin.Background.Frame_Corners, False)

        ' The two White colours are replaced by the blend below. Vertical mode runs the gradient
        ' from white at the top to light grey at the bottom.
        Using laBrush As New LinearGradientBrush(outline_Rect, Color.White, Color.White, LinearGradientMode.Vertical)
            colorblender.Colors = {Color.FromArgb(255, 255, 255), Color.FromArgb(212, 213, 213)}
            ' Positions must hold one entry per colour, starting at 0 and ending at 1, or
            ' assigning InterpolationColors throws.
            colorblender.Positions = {0, 1}
            laBrush.InterpolationColors = colorblender
            e.Graphics.FillPath(laBrush, graphP)
        End Using
        graphP.Dispose()
        graphP = Nothing
        colorblender = Nothing
    End Sub

#End Region

End Class
