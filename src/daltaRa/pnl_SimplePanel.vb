Imports System.ComponentModel
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Text
Imports System.Windows.Forms.Form
Imports System.Drawing.Printing
Imports System.Runtime.InteropServices
Imports System.Drawing.Design
Imports daltaRa.Common
Imports daltaRa.Data
Imports daltaRa.Presentation.Commands
''' <summary>
''' Owner-drawn panel. OnPaint recomputes the layout areas on every paint, and the mouse handlers
''' use the areas from the last paint. Every press, release, lock refusal and drag start is written
''' to the audit trail.
''' </summary>
Public Class pnl_SimplePanel
    'began as a copy of pnl_Button then redeveloped for seamless usage 

    Implements ICloneable
    Private Authlock As Boolean 'The Authentication Lock will be released if not needed
    Enum eMouseDrawState
        None = 0
        Over = 1
        Down = 2
        Up = 3
        Selected = 4 ' clicked
        UnSelected = 5
        Move = 6
        Help = 7
        Draging = 8
    End Enum
    Enum eStyle
        Panel = 0
        Task = 1
        Vars = 2
    End Enum
    Enum eFillType
        Solid = 0
        GradientLinear = 1
        GradientPath = 2
    End Enum
    Private MouseDrawState As eMouseDrawState = eMouseDrawState.Up
    Private Imagept As PointF 'The location of the image on the button
    Private ButtonArea As RectangleF ' The Button canvas
    Private TextArea As RectangleF  'The area that the Text (and image) will be drawn in
    Private TextArea2 As RectangleF  'The area that the AuxText will be drawn in
    Private ImageArea As RectangleF   'The area that the Image-Text Space will be drawn in
    Private ImageSizeUse As Size
    Private _DisabledBlend() As Color
    Private _ClickColorSolid,
            _DisabledSolid As Color
    Private rectSideImage As Rectangle
    Private TempDat As String
    Private TempMoving As Boolean
    Private DefaultFillType As eFillType
    ''' <summary>Event raised as user clicks (down) on the button</summary>
    ''' <remarks></remarks>
    Public Event ButAreaClicked(ByVal sender As pnl_SimplePanel, ByVal e As System.EventArgs)
    Public Event ButCLick(ByVal sender As pnl_SimplePanel, ByVal e As System.Windows.Forms.MouseEventArgs)
    Public Event ButDrag(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
    Public Event ButDragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
    Public Event GestureStop(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
    Public Event GestureMove(ByVal sender As Object, ByVal XVal As Integer, ByVal YVal As Integer)
    Public Event ShowHelp(ByVal sender As Object, ByVal e As HelpEventArgs)
    Public Event AuxTextChanged(ByVal sender As pnl_SimplePanel, ByVal NewVal As String)
    '*************************************************************
    'Drag Move Variables
    Private StartYVal As Integer
    Private StartXVal As Integer
    Private Const WM_LBUTTONDBLCLK As Int32 = &H203
    Private Const WM_LBUTTONDOWN As Int32 = &H201
    Private Const WM_LBUTTONUP As Int32 = &H202
    Private Const WM_MBUTTONDBLCLK As Int32 = &H209
    Private Const WM_MBUTTONDOWN As Int32 = &H207
    Private Const WM_MBUTTONUP As Int32 = &H208
    Private Const WM_MOUSEMOVE As Int32 = &H200
    Private Const WM_RBUTTONDBLCLK As Int32 = &H206
    Private Const WM_RBUTTONDOWN As Int32 = &H204
    <DllImport("user32", EntryPoint:="SendMessageA", CharSet:=CharSet.Ansi, ExactSpelling:=True, SetLastError:=True)>
    Private Shared Function SendMessage(ByVal hwnd As IntPtr, ByVal wMsg As Long, ByVal wParam As Long, ByVal lParam As IntPtr) As Long
    End Function
    '*****************************************************************
    Private fnt() As Font
    Private fcolor() As Color
    Dim CurrentFont As Font

#Region "General"
    Dim ButPressed As Boolean = False

#End Region

    ''' <summary>
    ''' MemberwiseClone is shallow. The copy shares Corners, fonts, blends, the image list and the
    ''' ExtraTag array with the original, and it starts with the same event handlers.
    ''' </summary>
    Public Function Clone() As Object Implements ICloneable.Clone
        Return MemberwiseClone()
    End Function

#Region "Appearance Properties"

    'Row1
    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        SetStyle(ControlStyles.ResizeRedraw, True)
        SetStyle(ControlStyles.AllPaintingInWmPaint, True)
        SetStyle(ControlStyles.UserPaint, True)
        SetStyle(ControlStyles.DoubleBuffer, True)
        ' SupportsTransparentBackColor must be set before BackColor is set to Transparent below,
        ' or that assignment throws. The other styles send all painting through OnPaint into a
        ' back buffer.
        SetStyle(ControlStyles.SupportsTransparentBackColor, True)    ' Enable Double buffering
        Size = New Size(90, 25)
        ForeColor = Color.White
        BackColor = Color.Transparent
        Font = eFont.Font("Arial", 10, FontStyle.Bold)
    End Sub

    Private _Corners As New CornersProperty
    Public Property Corners() As CornersProperty
        Get
            Return _Corners
        End Get
        Set(ByVal value As CornersProperty)
            _Corners = value
            Invalidate()
        End Set
    End Property

    Private _Style As eStyle = eStyle.Panel
    <Description("The Style of the Button as eStyle choices (Button, List, Task, Vars)")>
    Public Property Style() As eStyle
        Get
            Return _Style
        End Get
        Set(ByVal value As eStyle)
            _Style = value
            Invalidate()
        End Set
    End Property

    Private _clickRect As Rectangle
    Public Property ClickRectangle() As Rectangle
        Get
            Return _clickRect
        End Get
        Set(ByVal value As Rectangle)
            _clickRect = value
        End Set
    End Property

    Private _Index As Integer = 0
    Public Property Index() As Integer
        Get
            Return _Index
        End Get
        Set(ByVal Value As Integer)
            _Index = Value
        End Set
    End Property

    Private _Locked As Boolean = False
    Public Property Locked As Boolean
        Get
            Return _Locked
        End Get
        Set(ByVal Value As Boolean)
            _Locked = Value
            Invalidate()
        End Set
    End Property

    Private _AuthTask As EnumPermission = 0
    Public Property AuthTask() As EnumPermission
        Get
            Return _AuthTask
        End Get
        Set(ByVal Value As EnumPermission)
            _AuthTask = Value
            Invalidate()
        End Set
    End Property

    'Row2
    Private _ExtraTag(10) As Object 'This will hold extra tag data
    ''' <summary>
    ''' Holds 11 slots, indices 0 to 10. A higher index reads as Nothing and its writes are ignored,
    ''' while a negative index throws.
    ''' </summary>
    Public Property [ExtraTag](Optional ByVal index As Integer = 0) As Object
        Get
            If index > 10 Then Return Nothing
            Return _ExtraTag(index)
        End Get
        Set(ByVal Value As Object)
            If index > 10 Then Exit Property
            _ExtraTag(index) = Value
        End Set
    End Property
    ''' <summary>
    ''' The ExtraTag slots as the pages index the control: panel(0) and .Item(0).
    ''' </summary>
    Default Public Property Item(ByVal index As Integer) As Object
        Get
            Return ExtraTag(index)
        End Get
        Set(ByVal Value As Object)
            ExtraTag(index) = Value
        End Set
    End Property

    Private _ImageName(10) As Object
    ''' <summary>
    ''' Which of the control's images is shown (ImageInfo.enumGraphicDimmed), by slot.
    ''' </summary>
    Public Property ImageName(Optional ByVal index As Integer = 0) As Object
        Get
            If index > 10 Then Return Nothing
            Return _ImageName(index)
        End Get
        Set(ByVal Value As Object)
            If index <= 10 Then _ImageName(index) = Value
        End Set
    End Property
    ''' <summary>
    ''' The share of the panel left see-through, in percent (the pages set 0: opaque).
    ''' </summary>
    Public Property TransPortion As Integer = 0


    Private _BorderShow As Boolean = False
    Public Property BorderShow As Boolean
        Get
            Return _BorderShow
        End Get
        Set(ByVal Value As Boolean)
            _BorderShow = Value
            Invalidate()
        End Set
    End Property
    Private _BorderWidth As Integer = 0
    Public Property BorderWidth As Integer
        Get
            Return _BorderWidth
        End Get
        Set(ByVal Value As Integer)
            _BorderWidth = Value
            Invalidate()
        End Set
    End Property
    Private _BorderShadeType As LinearGradientMode = LinearGradientMode.Vertical
    Public Property BorderShadeType As LinearGradientMode
        Get
            Return _BorderShadeType
        End Get
        Set(ByVal Value As LinearGradientMode)
            _BorderShadeType = Value
            Invalidate()
        End Set
    End Property
    Private _BorderFillBlend As New DaltaraControlClass(New Color() {Color.Transparent, Color.Transparent}, New Single() {0.0F, 1.0F})
    Public Property BorderFillBlend As DaltaraControlClass
        Get
            Return _BorderFillBlend
        End Get
        Set(ByVal Value As DaltaraControlClass)
            _BorderFillBlend = Value
            Invalidate()
        End Set
    End Property
    'new 22/2/08
    Private _BorderColor As Color = Color.RoyalBlue
    Public Property BorderColor As Color
        Get
            Return _BorderColor
        End Get
        Set(ByVal Value As Color)
            _BorderColor = Value
            ' This replaces any custom BorderFillBlend with a flat two-stop blend. When both are
            ' used, set BorderColor before BorderFillBlend.
            BorderFillBlend = New DaltaraControlClass(New Color() {_BorderColor, _BorderColor}, New Single() {0.0F, 1.0F})
            Invalidate()
        End Set
    End Property

    Public Enum Line_Pos
        None
        Top
        Bottom
        TopAndBottom
        Left
    End Enum
    Private _hl_LinePos As Line_Pos = Line_Pos.TopAndBottom
    Public Property HL_Linepos As Line_Pos
        Get
            Return _hl_LinePos
        End Get
        Set(ByVal Value As Line_Pos)
            _hl_LinePos = Value
            Invalidate()
        End Set
    End Property
    Private _hl_LineColor As Color = Color.Transparent
    Public Property HL_LineColor As Color
        Get
            Return _hl_LineColor
        End Get
        Set(ByVal Value As Color)
            _hl_LineColor = Value
            Invalidate()
        End Set
    End Property
    Private _hl_LineWidth As Integer = 0
    Public Property HL_LineWidth As Integer
        Get
            Return _hl_LineWidth
        End Get
        Set(ByVal Value As Integer)
            _hl_LineWidth = Value
            Invalidate()
        End Set
    End Property
    Private _hl_VLineGap As Integer = 10
    Public Property HL_VLineGap As Integer
        Get
            Return _hl_VLineGap
        End Get
        Set(ByVal Value As Integer)
            _hl_VLineGap = Value
            Invalidate()
        End Set
    End Property
    Private _hl_HLineGap As Integer = 10
    Public Property HL_HLineGap As Integer
        Get
            Return _hl_HLineGap
        End Get
        Set(ByVal Value As Integer)
            _hl_HLineGap = Value
            Invalidate()
        End Set
    End Property

    Private _linkLineShow As Boolean = False
    Public Property LinkLineShow As Boolean
        Get
            Return _linkLineShow
        End Get
        Set(ByVal Value As Boolean)
            _linkLineShow = Value
            Invalidate()
        End Set
    End Property

    Private _linkLineStartPos As New Point(0, 0)
    Public Property LinkLineStartPos() As Point
        Get
            Return _linkLineStartPos
        End Get
        Set(ByVal Value As Point)
            _linkLineStartPos = Value
            Invalidate()
        End Set
    End Property

    Private _linkLineEndPos As New Point(0, 0)
    Public Property LinkLineEndPos() As Point
        Get
            Return _linkLineEndPos
        End Get
        Set(ByVal Value As Point)
            _linkLineEndPos = Value
            Invalidate()
        End Set
    End Property

    Private _linkLineWidth As Integer = Skin.DefaultLinkLineWidth
    Public Property LinkLineWidth As Integer
        Get
            Return _linkLineWidth
        End Get
        Set(ByVal Value As Integer)
            _linkLineWidth = Value
            Invalidate()
        End Set
    End Property

    Private _linkLineColor As Color = Color.Transparent
    Public Property LinkLineColor As Color
        Get
            Return _linkLineColor
        End Get
        Set(ByVal Value As Color)
            _linkLineColor = Value
            Invalidate()
        End Set
    End Property

    'Row 3
    Private _ColorFillSolid As Color = Color.Transparent
    <Category("Appearance Button")>
    <Description("The Solid Color to fill the Button")> Public Property ColorFillSolid As Color
        Get
            Return _ColorFillSolid
        End Get
        Set(ByVal Value As Color)
            _ColorFillSolid = Value
            ' The gray disabled fill is recomputed only here, so it follows colours set through
            ' this property.
            UpdateDimColors()
            Invalidate()
        End Set
    End Property
    Private _Image As Image = Nothing
    <Category("Appearance Button")>
    <Description("Get or Set the small Image next to text")>
    <DefaultValue("(None)")>
    Public Property Image As Image
        Get
            Return _Image
        End Get
        Set(ByVal Value As Image)
            _Image = Value
            Invalidate()
        End Set
    End Property
    Private _ImageAlign As ContentAlignment = ContentAlignment.MiddleCenter
    <Category("Appearance Button")>
    <Description("Get or Set the placement of the Image")>
    <DefaultValue(32)>
    Public Property ImageAlign As ContentAlignment
        Get
            Return _ImageAlign
        End Get
        Set(ByVal Value As ContentAlignment)
            _ImageAlign = Value
            Invalidate()
        End Set
    End Property
    Private _ImageSize As New Size(16, 16)
    <Category("Appearance Button")>
    <Description("Get or Set the Size of the Image")>
    <DefaultValue("16, 16")>
    Public Property ImageSize As Size
        Get
            Return _ImageSize
        End Get
        Set(ByVal Value As Size)
            _ImageSize = Value
            Invalidate()
        End Set
    End Property
    Private _Imagelist As New ImageList()
    <Category("Appearance Button")>
    <Description("Get or Set the ImageList control")>
    <DefaultValue("(None)")>
    Public Property Imagelist As ImageList
        Get
            Return _Imagelist

        End Get
        Set(ByVal Value As ImageList)
            _Imagelist = Value
            Invalidate()
        End Set
    End Property
    Private _ImageIndex As Integer
    <Category("Appearance Button")>
    <Description("Get or Set the ImageList control")>
    Public Property ImageIndex As Integer
        Get
            Return _ImageIndex
        End Get
        Set(ByVal Value As Integer)
            If Imagelist.Images.Count = 0 Then Exit Property
            ' An empty image list or an out-of-range index is ignored and leaves both ImageIndex
            ' and Image unchanged. A valid index replaces Image.
            If Value >= 0 And Value < Imagelist.Images.Count Then
                _ImageIndex = Value
                Image = Imagelist.Images(Value)
                Invalidate()
            End If
        End Set
    End Property

    'Row4
    Private _TextSmoothingMode As TextRenderingHint = Drawing.Text.TextRenderingHint.ClearTypeGridFit
    Public Property TextSmoothingMode As TextRenderingHint
        Get
            Return _TextSmoothingMode
        End Get
        Set(ByVal Value As TextRenderingHint)
            _TextSmoothingMode = Value
            Invalidate()
        End Set
    End Property
    Private _Text As String = ""
    Public Overrides Property Text() As String
        Get
            Return _Text
        End Get
        Set(ByVal Value As String)
            _Text = Value
            Invalidate()
        End Set
    End Property
    Private _TextAlign As ContentAlignment = ContentAlignment.MiddleCenter
    Public Property TextAlign As ContentAlignment
        Get
            Return _TextAlign
        End Get
        Set(ByVal Value As ContentAlignment)
            _TextAlign = Value
            Invalidate()
        End Set
    End Property
    Private _TextMargin As New System.Windows.Forms.Padding(2)
    Public Property TextMargin As System.Windows.Forms.Padding
        Get
            Return _TextMargin
        End Get
        Set(ByVal Value As System.Windows.Forms.Padding)
            _TextMargin = Value
            Invalidate()
        End Set
    End Property

    'Row5
    Private _AuxText As String = ""
    Public Property AuxText() As String
        Get
            Return _AuxText
        End Get
        Set(ByVal Value As String)
            ' If the values are different then trigger the event
            If _AuxText <> Value Then RaiseEvent AuxTextChanged(Me, Value)
            ' The event is raised before this assignment, so a handler that reads AuxText still
            ' sees the old value. Setting the same text again raises nothing.
            _AuxText = Value
            Invalidate()
        End Set
    End Property

    Private _AuxFont As Font = eFont.Font("Calibri", SysTools.sn(10), FontStyle.Regular)
    Public Property AuxFont() As Font
        Get
            Return _AuxFont
        End Get
        Set(ByVal Value As Font)
            _AuxFont = Value
            Invalidate()
        End Set
    End Property
    Private _AuxForeColor As Color = Color.Gray
    Public Property AuxForeColor() As Color
        Get
            Return _AuxForeColor
        End Get
        Set(ByVal Value As Color)
            _AuxForeColor = Value
            Invalidate()
        End Set
    End Property
    Private _AuxTextAlign As ContentAlignment = ContentAlignment.MiddleCenter
    Public Property AuxTextAlign As ContentAlignment
        Get
            Return _AuxTextAlign
        End Get
        Set(ByVal Value As ContentAlignment)
            _AuxTextAlign = Value
            Invalidate()
        End Set
    End Property
    Private _AuxTextMargin As New System.Windows.Forms.Padding(2)
    Public Property AuxTextMargin As System.Windows.Forms.Padding
        Get
            Return _AuxTextMargin
        End Get
        Set(ByVal Value As System.Windows.Forms.Padding)
            _AuxTextMargin = Value
            Invalidate()
        End Set
    End Property
    Private _AuxSpacePercent As Single 'AS PERCENTIL DECIMAL
    Public Property AuxSpacePercent() As Single
        Get
            Return _AuxSpacePercent * 100
        End Get
        Set(ByVal value As Single)
            ' Stored as a fraction and exposed as a percent. Setting 30 stores 0.3, and reading
            ' returns 30 again.
            _AuxSpacePercent = value / 100
            Invalidate()
        End Set
    End Property

    Private _HelpIndex As String
    <Category("Appearance Button")>
    <Description("Get or Set the Help file message index")>
    Public Property HelpIndex() As String
        Get
            Return _HelpIndex
        End Get
        Set(ByVal Value As String)
            _HelpIndex = Value
        End Set
    End Property
    Private _CanLock As Boolean = True
    <Category("Appearance Button")>
    <Description("Allows the button to be locked when System_lock =true")>
    Public Property CanLock() As Boolean
        Get
            Return _CanLock
        End Get
        Set(ByVal Value As Boolean)
            _CanLock = Value
        End Set
    End Property
    'DiabledOptions
    Private _DisBorderFillBlend As New DaltaraControlClass(New Color() {Color.FromArgb(50, 50, 50), Color.FromArgb(50, 50, 50)}, New Single() {0.0F, 1.0F})
    Public Property DisBorderFillBlend As DaltaraControlClass
        Get
            Return _DisBorderFillBlend
        End Get
        Set(ByVal Value As DaltaraControlClass)
            _DisBorderFillBlend = Value
            Invalidate()
        End Set
    End Property
    Private _DisabledTextCol As Color = Color.FromArgb(50, 50, 50)
    <Category("Appearance Button")>
    <Description("Get or Set the color of the disabled button Text")>
    <DefaultValue(GetType(Color), "DimGray")>
    Public Property DisabledTextCol As Color
        Get
            Return _DisabledTextCol
        End Get
        Set(ByVal Value As Color)
            _DisabledTextCol = Value
            Invalidate()
        End Set
    End Property

#End Region

#Region "End Appearance Stuff"


    Dim rectClicked As Boolean = False


    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        e.Graphics.TextRenderingHint = _TextSmoothingMode
        Dim blend As DaltaraControlClass
        Dim textColor As Color
        Dim auxTextColor As Color
        If Enabled Then
            blend = _BorderFillBlend
            textColor = ForeColor
            auxTextColor = _AuxForeColor
        Else
            blend = _DisBorderFillBlend
            textColor = _DisabledTextCol
            auxTextColor = _DisabledTextCol
        End If
        If BorderShow And BorderWidth > 0 Then
            ' With a border, the area is one pixel smaller than the control so the right and
            ' bottom edges of the stroke stay on visible pixels.
            ButtonArea = AdjustRect(New RectangleF(0, 0, Size.Width - 1, Size.Height - 1), Padding)
        Else
            ButtonArea = AdjustRect(New RectangleF(0, 0, Size.Width, Size.Height), Padding)
        End If
        Dim bx As Pen
        Dim buttonPath As GraphicsPath = GetPath()
        ' A background image suppresses the fill colour, but the border and lines are still drawn
        ' over it.
        If BackgroundImage Is Nothing Then
            Using fb = New SolidBrush(GetFill)
                e.Graphics.FillPath(fb, buttonPath)
            End Using
        End If

        If BorderShow And BorderWidth > 0 Then
            Using lgbBorder = New LinearGradientBrush(ButtonArea, Color.White, Color.White, _BorderShadeType)
                Dim cblend As New ColorBlend()
                cblend.Colors = blend.iColor
                cblend.Positions = blend.iPoint
                lgbBorder.InterpolationColors = cblend

                ' Inset alignment keeps the stroke inside the outline, so a wider border eats into
                ' the panel rather than spilling past the control edge.
                bx = New Pen(lgbBorder, _BorderWidth)
                bx.Alignment = PenAlignment.Inset
            End Using
            e.Graphics.DrawPath(bx, buttonPath)
            bx.Dispose()
        End If
        'draw lines
        If HL_LineWidth > 0 Then
            ' The gaps cross over here. HL_VLineGap sets how far the horizontal lines sit from the
            ' top and bottom edges. HL_HLineGap sets how far they are inset from the sides, and
            ' where the Left line stands.
            Dim HLineGap As Integer = _hl_VLineGap
            Dim VLineGap As Integer = _hl_HLineGap
            Dim linepen As New Pen(HL_LineColor, HL_LineWidth)
            Try
                Dim startPoint, EndPoint As Point
                If HL_Linepos = Line_Pos.TopAndBottom Or HL_Linepos = Line_Pos.Top Then
                    ' Half the pen width is added so the whole stroke lies inside the gap. With
                    ' both gaps 10 and line width 2, a Top line is drawn at Y 11 from X 10 to
                    ' Width - 10.
                    startPoint = New Point(VLineGap, HLineGap + (HL_LineWidth / 2))
                    EndPoint = New Point(Me.Width - VLineGap, HLineGap + (HL_LineWidth / 2))
                    e.Graphics.DrawLine(linepen, startPoint, EndPoint)
                End If

                If HL_Linepos = Line_Pos.TopAndBottom Or HL_Linepos = Line_Pos.Bottom Then
                    startPoint = New Point(VLineGap, Me.Height - HLineGap - (HL_LineWidth / 2))
                    EndPoint = New Point(Me.Width - VLineGap, Me.Height - HLineGap - (HL_LineWidth / 2))
                    e.Graphics.DrawLine(linepen, startPoint, EndPoint)
                End If

                If HL_Linepos = Line_Pos.Left Then
                    startPoint = New Point(VLineGap, HLineGap)
                    EndPoint = New Point(VLineGap, Me.Height - HLineGap)
                    e.Graphics.DrawLine(linepen, startPoint, EndPoint)
                End If

                linepen.Dispose()
                startPoint = Nothing
                EndPoint = Nothing
            Finally
                If linepen IsNot Nothing Then
                    DirectCast(linepen, IDisposable).Dispose()
                End If
            End Try
        End If

        If LinkLineShow And LinkLineWidth > 0 Then
            Dim linkpen As New Pen(LinkLineColor, LinkLineWidth)
            Try
                Dim startPoint As Point = LinkLineStartPos
                Dim EndPoint As Point = LinkLineEndPos
                e.Graphics.DrawLine(linkpen, startPoint, EndPoint)
                linkpen.Dispose()
                startPoint = Nothing
                EndPoint = Nothing
            Finally
                If linkpen IsNot Nothing Then
                    linkpen.Dispose()
                End If
            End Try
        End If

        SetImageAndText(e.Graphics)
        If Not Image Is Nothing Then
            If Enabled Then
                ' With Stretch layout, the image's longer side is scaled to the text area width
                ' less a small margin. This keeps the aspect ratio.
                If Me.BackgroundImageLayout = ImageLayout.Stretch Then
                    Dim gr As Graphics = Me.CreateGraphics()

                    Dim imageX As Integer = Image.Width
                    Dim imageY As Integer = Image.Height
                    Dim Scl As Single = 1
                    If imageY > imageX Then
                        Scl = (TextArea.Width - SysTools.sn(2)) / imageY
                    Else
                        Scl = (TextArea.Width - SysTools.sn(2)) / imageX
                    End If
                    imageX = imageX * Scl
                    imageY = imageY * Scl
                    e.Graphics.DrawImage(Image, TextArea.X + (TextArea.Width / 2) - CSng(imageX / 2), TextArea.Y + (TextArea.Height / 2) - CSng(imageY / 2), imageX, imageY)
                    gr.Dispose()
                Else
                    e.Graphics.DrawImage(Image, Imagept.X, Imagept.Y, ImageSize.Width, ImageSize.Height)
                End If
            Else
                ' A disabled image is drawn at its own size at Imagept, ignoring ImageSize and the
                ' Stretch layout.
                ControlPaint.DrawImageDisabled(e.Graphics, Image, Imagept.X, Imagept.Y, Me.BackColor)
            End If
        End If
        ' Text is drawn only when there is no image, so an image always replaces the main text.
        ' AuxText is drawn either way.
        If Image Is Nothing Then
            Using tb As New SolidBrush(textColor)
                e.Graphics.DrawString(Text, Font, tb, TextArea, daltaRa.Controls.GetStringFormat(TextAlign))
            End Using
        End If
        If AuxText <> String.Empty Then
            Using ab As New SolidBrush(auxTextColor)
                e.Graphics.DrawString(AuxText, _AuxFont, ab, TextArea2, daltaRa.Controls.GetStringFormat(AuxTextAlign))
            End Using
        End If
        buttonPath.Dispose()
    End Sub

    ''' <summary>
    ''' Builds the rounded outline from ButtonArea, which is set only in OnPaint. Before the first
    ''' paint that area is empty. MouseDown uses the same path for hit testing, so hits follow the
    ''' last painted size.
    ''' </summary>
    Private Function GetPath() As GraphicsPath
        Dim path As New GraphicsPath
        Dim x As Integer
        Dim x1 As Integer
        Dim x2 As Integer
        Dim w As Integer
        Dim h As Integer
        Dim y As Integer
        Dim y1 As Integer
        Dim y2 As Integer
        Dim margin As Integer = 0
        ' Without a border, the path grows one pixel past the area on every side so the
        ' anti-aliased fill edge falls outside the control. With a border, it stays on the area so
        ' the inset pen lines up with it.
        If BorderShow = False Or BorderWidth = 0 Then margin = 1
        x = 0 - margin
        y = 0 - margin
        w = CInt(ButtonArea.Width) + margin
        h = CInt(ButtonArea.Height) + margin
        ' Each corner value is a radius, and the arc's bounding box is twice that. An UpperRight
        ' of 6 draws a 12 by 12 arc starting 12 pixels in from the right edge.
        Dim crnr As CornersProperty = daltaRa.Controls.CheckCorners(Corners, ButtonArea, True)
        With path
            x1 = crnr.UpperLeft
            x2 = crnr.UpperRight
            .AddLine(x + x1, y, x + w - x2, y)
            If x2 > 0 Then
                x2 *= 2 ' the arc is given the radius
                .AddArc(x + w - x2, y, x2, x2, 270, 90)
            End If
            y1 = crnr.UpperRight
            y2 = crnr.LowerRight
            .AddLine(x + w, y + y1, x + w, y + h - y2)
            If y2 > 0 Then
                y2 *= 2
                .AddArc(x + w - y2, y + h - y2, y2, y2, 0, 90)
            End If
            x2 = crnr.LowerRight
            x1 = crnr.LowerLeft
            .AddLine(x + w - x2, y + h, x + x1, y + h)
            If x1 > 0 Then
                x1 *= 2
                .AddArc(x, y + h - x1, x1, x1, 90, 90)
            End If
            y2 = crnr.LowerLeft
            y1 = crnr.UpperLeft
            .AddLine(x, y + h - y2, x, y + y1)
            If y1 > 0 Then
                y1 *= 2
                .AddArc(x, y, y1, y1, 180, 90)
            End If
            x1 = crnr.UpperLeft
            x2 = crnr.UpperRight
            .AddLine(x + x1, y, x + w - x2, y)
        End With
        Return path
    End Function

    Private Sub SetImageAndText(ByVal g As Graphics)

        ImageSizeUse = New Size(0, 0)
        If Not Image Is Nothing Then
            ImageSizeUse = ImageSize
        Else
            ImageSizeUse = New Size(0, 0)
        End If

        Dim ImageSpacing As Integer
        Dim TextSpacing As Integer
        Dim stringsize As SizeF
        If _Style = eStyle.Panel Then
            TextArea = AdjustRect(ButtonArea, _TextMargin)
            ImageArea = ButtonArea
            Imagept = ImageLocation(daltaRa.Controls.GetStringFormat(ImageAlign), ButtonArea.Size, ImageSizeUse)
            Imagept.X += ButtonArea.X
        ElseIf _Style = eStyle.Task Then
            ' Task style splits the height, and AuxSpacePercent is the share left for AuxText at
            ' the bottom. With height 100, AuxSpacePercent 30 and margins of 2, the text area
            ' spans Y 2..68 and the AuxText area spans Y 72..98.
            ImageSpacing = ButtonArea.Height * _AuxSpacePercent
            With _TextMargin
                stringsize = g.MeasureString(Text, Font)
                TextArea = AdjustRect(ButtonArea, New System.Windows.Forms.Padding(.Left, .Top, .Right + TextSpacing, ImageSpacing + .Bottom))
                ImageArea = TextArea
                Imagept = ImageLocation(daltaRa.Controls.GetStringFormat(ImageAlign), TextArea.Size, ImageSizeUse)
                Imagept.X += TextArea.X
            End With
            ImageSpacing = ButtonArea.Height - (ButtonArea.Height * _AuxSpacePercent)
            With _AuxTextMargin
                stringsize = g.MeasureString(AuxText, AuxFont)
                TextArea2 = AdjustRect(ButtonArea, New System.Windows.Forms.Padding(.Left, ImageSpacing + .Top, .Right + TextSpacing, .Bottom))
            End With
        ElseIf _Style = eStyle.Vars Then

            ' Need to calculate the image width for work out the padding


            ImageSpacing = ButtonArea.Width * _AuxSpacePercent

            ' Vars style splits the width the same way, with AuxText on the right. With width 100,
            ' AuxSpacePercent 30 and margins of 2, the text spans X 2..68 and AuxText spans X
            ' 72..98.
            With _TextMargin
                stringsize = g.MeasureString(Text, Font)
                TextArea = AdjustRect(ButtonArea, New System.Windows.Forms.Padding(.Left, .Top, ImageSpacing + (.Right), .Bottom))
            End With
            ImageSpacing = ButtonArea.Width - (ButtonArea.Width * _AuxSpacePercent)

            With _AuxTextMargin
                stringsize = g.MeasureString(AuxText, AuxFont)
                TextArea2 = AdjustRect(ButtonArea, New System.Windows.Forms.Padding(ImageSpacing + .Left, .Top, .Right, .Bottom))
            End With
        End If
    End Sub

    ''' <summary>
    ''' Returns the image position relative to Area's origin, with a 2-pixel inset for near and far
    ''' alignment. A 16-pixel image centred in an area 90 wide gives X 37. Callers add the X offset.
    ''' </summary>
    Private Function ImageLocation(ByVal sf As StringFormat, ByVal Area As SizeF, ByVal ImageArea As SizeF) As PointF
        Dim pt As PointF
        Select Case sf.Alignment
            Case StringAlignment.Center
                pt.X = (Area.Width - ImageArea.Width) / 2
            Case StringAlignment.Near
                pt.X = 2
            Case StringAlignment.Far
                pt.X = Area.Width - ImageArea.Width - 2
        End Select
        Select Case sf.LineAlignment
            Case StringAlignment.Center
                pt.Y = (Area.Height - ImageArea.Height) / 2
            Case StringAlignment.Near
                pt.Y = 2
            Case StringAlignment.Far
                pt.Y = Area.Height - ImageArea.Height - 2
        End Select
        Return pt
    End Function


    Private Sub UpdateDimColors()
        _DisabledSolid = GrayTheColor(_ColorFillSolid)
    End Sub

    ''' <summary>
    ''' Adds DimDegree to each channel, clamped to 0..255, so a negative degree darkens. (250, 10,
    ''' 100) with 20 gives (255, 30, 120). The result is opaque. Transparent or a zero degree
    ''' returns the colour unchanged.
    ''' </summary>
    Public Function DimTheColor(ByVal DimColor As Color, ByVal DimDegree As Integer) As Color
        If DimColor = Color.Transparent Or DimDegree = 0 Then Return DimColor
        Dim r As Integer = DimColor.R + DimDegree
        Dim g As Integer = DimColor.G + DimDegree
        Dim b As Integer = DimColor.B + DimDegree
        If r > 255 Then r = 255
        If g > 255 Then g = 255
        If b > 255 Then b = 255
        If r < 0 Then r = 0
        If g < 0 Then g = 0
        If b < 0 Then b = 0
        Return Color.FromArgb(r, g, b)
    End Function

    Public Function GrayTheColor(ByVal GrayColor As Color) As Color
        ' Weighted luminance with alpha kept. (100, 200, 0) gives 30 + 118 + 0 = 148, so the
        ' result is (148, 148, 148).
        Dim g As Integer = (GrayColor.R * 0.3) + (GrayColor.G * 0.59) + (GrayColor.B * 0.11)
        Return Color.FromArgb(GrayColor.A, g, g, g)
    End Function

    Private Function GetFill() As Color
        If Enabled Then Return _ColorFillSolid Else Return _DisabledSolid
    End Function

    ''' <summary>
    ''' Shrinks a rectangle by the padding. (0, 0, 90, 25) with padding 2 gives (2, 2, 86, 21).
    ''' Padding larger than the rectangle gives a negative width or height.
    ''' </summary>
    Private Function AdjustRect(ByVal BaseRect As RectangleF, ByVal Pad As Padding) As RectangleF
        BaseRect.Width -= Pad.Horizontal
        BaseRect.Height -= Pad.Vertical
        BaseRect.Offset(Pad.Left, Pad.Top)
        Return BaseRect
    End Function

    Private Function AdjustRectMan(ByVal BaseRect As RectangleF, ByVal Pad As Padding) As RectangleF
        BaseRect.Width -= Pad.Horizontal
        BaseRect.Height -= Pad.Vertical
        BaseRect.Offset(Pad.Left, Pad.Top)
        Return BaseRect
    End Function
    Private Function AdjustRect(ByVal BaseRect As Rectangle, ByVal Pad As Padding) As Rectangle
        BaseRect.Width -= Pad.Horizontal
        BaseRect.Height -= Pad.Vertical
        BaseRect.Offset(Pad.Left, Pad.Top)
        Return BaseRect
    End Function
#End Region

    Private Sub Button_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDown
        ' A press that arrives while the state is still Move only ends that drag. It is neither
        ' audited nor reported.
        If MouseDrawState = eMouseDrawState.Move Then
            MouseDrawState = eMouseDrawState.Up
            Exit Sub
        End If
        If MouseDrawState = eMouseDrawState.Down Then MouseDrawState = eMouseDrawState.None
        ' A lock refusal is audited and ends here, so neither the drag state nor the click state
        ' changes.
        If Locked = True Or (CanLock = True And ActiveSession.User.IsLocked = True) Then
            SysAudit.WriteAuditButton(AppGlobals.MyActiveForm & vbTab & " Button Locked: " & vbTab & Text)
            Exit Sub
        End If
        ActiveSession.SetNextLogoff(0)
        TempDat = AppGlobals.MyActiveForm & vbTab & " Button Press: " & vbTab & Text
        ' In help mode the press does nothing here, not even an audit entry, and ButPressed stays
        ' unset. The MouseUp that follows opens help instead.
        If Help_ButMode = True Then
            Exit Sub
        End If
        ButPressed = True
        ' An unauthorised press is audited and stops here, but ButPressed is already set. MouseUp
        ' then finds the user unauthorised again and leaves the state as it is.
        If Not Authority.IsAuthorised(AuthTask) Then SysAudit.WriteAuditButton(TempDat) : Exit Sub
        If Not Locked = True And Not Authlock = True Then
            Focus()
            rectClicked = False
            ' ClickRectangle's Width and Height are compared as the right and bottom coordinates,
            ' not as sizes. A rectangle of (10, 10, 50, 40) accepts X 10..50 and Y 10..40. The
            ' default empty rectangle only matches a press at exactly 0,0.
            If e.X >= _clickRect.X And e.Y >= _clickRect.Y And e.X <= _clickRect.Width And e.Y <= _clickRect.Height Then
                rectClicked = True
            End If
            ' Only presses inside the painted outline select the panel, so taps in the rounded-off
            ' corners start no click and no drag.
            Using hitPath As GraphicsPath = GetPath()
            If hitPath.IsVisible(e.X, e.Y) Then
                MouseDrawState = eMouseDrawState.Selected
                'Drag Stuff
                StartYVal = e.Y
                ' The press point is the origin for the drag threshold and for the offsets that
                ' GestureMove reports.
                StartXVal = e.X
                'Drag Stuff
                TempDat = TempDat & vbTab & " (Set Drag start)"
                RaiseEvent ButCLick(Me, e)
                RaiseEvent ButDrag(Me, e)
            End If
            End Using
        End If
        ' Refresh repaints at once, before the audit write, rather than waiting for the message
        ' queue.
        Refresh()
        SysAudit.WriteAuditButton(TempDat)
    End Sub

    Private Sub Button_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseMove
        ' Every mouse move while locked writes an audit entry, including moves made without a
        ' button held.
        If Locked = True Or (CanLock = True And ActiveSession.User.IsLocked = True) Then
            SysAudit.WriteAuditButton(AppGlobals.MyActiveForm & vbTab & " Button Locked: " & vbTab & Text)
            Exit Sub
        End If
        If MouseDrawState = eMouseDrawState.Selected Then
            ' A move of more than 4 pixels on either axis turns the press into a drag. After that,
            ' no ButAreaClicked is raised on release.
            If Math.Abs(e.Y - StartYVal) > 4 Or Math.Abs(e.X - StartXVal) > 4 Then MouseDrawState = eMouseDrawState.Move
        End If
        If MouseDrawState = eMouseDrawState.Move Then
            ' Offsets are measured from the press point, not from the previous move, so each
            ' GestureMove carries the total distance so far.
            Dim MDy As Integer = e.Y - StartYVal
            Dim MDx As Integer = e.X - StartXVal
            If MDy <> 0 Or MDx <> 0 Then
                ' Only the first move of a drag is audited. TempMoving is cleared in MouseUp when
                ' the drag ends.
                If TempMoving = False Then
                    SysAudit.WriteAuditButton(AppGlobals.MyActiveForm & vbTab & " Button Drag: " & vbTab & Text & "...")
                    TempMoving = True
                End If
                RaiseEvent GestureMove(Me, MDx, MDy)
            End If
        End If
    End Sub

    Private Sub Button_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseUp
        If Locked = True Or (CanLock = True And ActiveSession.User.IsLocked = True) Then
            SysAudit.WriteAuditButton(AppGlobals.MyActiveForm & vbTab & " Button Locked: " & vbTab & Text)
            Exit Sub
        End If
        ' Help mode lasts for one release. It is cleared here, and the dialog for HelpIndex opens
        ' only if a help entry was found.
        If Help_ButMode = True Then
            SysAudit.WriteAuditButton(AppGlobals.MyActiveForm & vbTab & " Help Active")
            MouseDrawState = eMouseDrawState.Up
            ActiveHelpBut_New.Flashrate = 0
            ActiveHelpBut_New.HLState = False
            Help_ButMode = False
            Dim templi As New frmHelp
            templi.LoadForm(_HelpIndex, Declarations.enumHelpType.Normal)
            If templi.GetHelpID <> "" Then templi.ShowDialog()
            templi.Dispose()
            templi = Nothing
        Else
            TempDat = AppGlobals.MyActiveForm & vbTab & " Button Up: " & vbTab & Text
            ' For an unauthorised user, MouseDrawState and ButPressed are not reset on release.
            If Authority.IsAuthorised(AuthTask) = True Then
                ' ButPressed means the press started on this panel and passed the checks. A
                ' release without such a press raises nothing.
                If Not Locked = True And Not Authlock = True And ButPressed Then
                    ' Ending a drag raises GestureStop and no ButAreaClicked, even when released
                    ' inside ClickRectangle.
                    If MouseDrawState = eMouseDrawState.Move Then
                        Invalidate(Rectangle.Round(ButtonArea))
                        RaiseEvent GestureStop(Me, e)
                        TempMoving = False
                        TempDat = TempDat & vbTab & " (ButDragDrop Event (Drag))"
                    Else
                        If rectClicked Then
                            RaiseEvent ButAreaClicked(Me, e)
                        End If
                    End If
                End If

                MouseDrawState = eMouseDrawState.Up
                ButPressed = False
            End If
            SysAudit.WriteAuditButton(TempDat)
        End If
    End Sub
End Class
