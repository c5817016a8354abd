Option Strict Off

Imports System.Drawing.Drawing2D
Imports System.ComponentModel

<ToolboxItem(True), ToolboxBitmap(GetType(pnl_RotatedText), "RCTextDispLib.RCTexTDisp.bmp")> _
Public Class pnl_RotatedText
    Inherits Control
    Implements ICloneable
    ''' <summary>
    ''' This is a value type. TextList(i) returns a copy, so a field cannot be changed in place;
    ''' read the element, change it, and store it back at the same index.
    ''' </summary>
    Public Structure Text_List
        Dim thetext As String
        Dim xpos As Single
        Dim ypos As Single
        Dim rotation As Single
        Dim thefont As Font
        Dim theForecolor As Color
    End Structure
    Sub New()

        ' AllPaintingInWmPaint, UserPaint and DoubleBuffer make all drawing happen here without
        ' flicker. ResizeRedraw repaints the whole control on every resize.
        SetStyle(ControlStyles.AllPaintingInWmPaint Or _
                 ControlStyles.ResizeRedraw Or _
                 ControlStyles.UserPaint Or _
                 ControlStyles.DoubleBuffer Or _
                 ControlStyles.SupportsTransparentBackColor, True)
        SetStyle(ControlStyles.SupportsTransparentBackColor, True)
        ' The control starts at 90 x 25 when dropped on a form.
        Size = New Size(90, 25) 'Starting Size of the RCTextDisp
        ForeColor = Color.White
        ' Field initialisers run before this body, so this bold 10 pt font replaces the regular
        ' one in _Font.
        Font = eFont.Font("Arial", 10, FontStyle.Bold)
    End Sub
    <Category("Appearance RCTextDisp"), Description("Get or Set the Corner Radii"), DesignerSerializationVisibility(DesignerSerializationVisibility.Content)> _
    Public Shadows Property Corners() As CornersProperty
        Get
            Return _Corners
        End Get
        Set(ByVal Value As CornersProperty)
            _Corners = Value
            Invalidate()
        End Set
    End Property
    <Category("Appearance RCTextDisp"), Description("The Highlight Status of the Button as boolean")> _
    Public Shadows Property Locked() As Boolean
        Get
            Return _Locked
        End Get
        Set(ByVal value As Boolean)
            _Locked = value
            Invalidate()
        End Set
    End Property
    <Category("Appearance RCTextDisp"), Description("Get or Set whether to show the Border"), DefaultValue(False)> _
    Public Shadows Property BorderShow() As Boolean
        Get
            Return _BorderShow
        End Get
        Set(ByVal value As Boolean)
            _BorderShow = value
            Invalidate()
        End Set
    End Property
    <Category("Appearance RCTextDisp"), Description("Get or Set the Border width"), DefaultValue(0)> _
    Public Shadows Property BorderWidth() As Integer
        Get
            Return _BorderWidth
        End Get
        Set(ByVal value As Integer)
            _BorderWidth = value
            Invalidate()
        End Set
    End Property
    <Category("Appearance RCTextDisp"), Description("The Linear Blend type")> _
    Public Shadows Property BorderShadeType() As LinearGradientMode
        Get
            Return _BorderShadeType
        End Get
        Set(ByVal value As LinearGradientMode)
            _BorderShadeType = value
            Invalidate()
        End Set
    End Property
    Public Shadows Property BorderFillBlend() As DaltaraControlClass
        Get
            Return _BorderFillBlend
        End Get
        Set(ByVal value As DaltaraControlClass)
            _BorderFillBlend = value
            Invalidate()
        End Set
    End Property
    <Category("Appearance RCTextDisp"), Description("The Fill Type to apply to the RCTextDisp")> _
    Public Shadows Property FillType() As eFillType
        Get
            Return _FillType
        End Get
        Set(ByVal value As eFillType)
            _FillType = value
            Invalidate()
        End Set
    End Property
    <Category("Appearance RCTextDisp"), Description("The Linear Blend type")> _
    Public Shadows Property FillTypeLinear() As LinearGradientMode
        Get
            Return _FillTypeLinear
        End Get
        Set(ByVal value As LinearGradientMode)
            _FillTypeLinear = value
            Invalidate()
        End Set
    End Property
    <Category("Appearance RCTextDisp"), Description("The Solid Color to fill the RCTextDisp")> _
    Public Shadows Property ColorFillSolid() As Color
        Get
            Return _ColorFillSolid
        End Get
        Set(ByVal value As Color)
            _ColorFillSolid = value
            Invalidate()
        End Set
    End Property
    Public Shadows Property ColorFillBlend() As DaltaraControlClass
        Get
            Return _ColorFillBlend
        End Get
        Set(ByVal value As DaltaraControlClass)
            _ColorFillBlend = value
            Invalidate()
        End Set
    End Property
    <Category("Appearance RCTextDisp"), Description("Get or Set the Button Text"), DefaultValue("RCTextDisp")> _
    Public Shadows Property Bcolor() As Color
        Get
            Return _BColor
        End Get
        Set(ByVal value As Color)
            _BColor = value
            Invalidate()
        End Set
    End Property
    <Category("Appearance Button"), Description("Get or Set the Button Font"), DefaultValue("Button")> _
    Public Overrides Property Font() As Font
        Get
            Return _Font
        End Get
        Set(ByVal value As Font)
            _Font = value
            Invalidate()
        End Set
    End Property
    <Category("Appearance Button"), Description("Get or Set the Button Text"), DefaultValue("Button")> _
    Public Overrides Property Text() As String
        Get
            Return _Text
        End Get
        Set(ByVal value As String)
            _Text = value
            Invalidate()
        End Set
    End Property

    ''' <summary>
    ''' Adding or removing items through the returned list does not repaint. Only assigning the
    ''' property calls Invalidate, so call Invalidate after editing the list. The list must not be
    ''' Nothing, because OnPaint reads Count.
    ''' </summary>
    <Category("Appearance Button"), Description("Get or Set the Button Text"), DefaultValue("Button")> _
    Public Property [TextList]() As List(Of Text_List)
        Get
            Return _textList
        End Get
        Set(ByVal value As List(Of Text_List))
            _textList = value
            Invalidate()
        End Set
    End Property
    <Category("Appearance Button"), Description("Get or Set the Button Text rotation"), DefaultValue("Button")> _
    Public Property [RotateAngle]() As Integer
        Get
            Return _RotateAngle
        End Get
        Set(ByVal value As Integer)
            _RotateAngle = value
            Invalidate()
        End Set
    End Property
    <Category("Appearance RCTextDisp"), Description("Get or Set if the text is rendered with a Smoothing technique"), DefaultValue(5)> _
    Public Shadows Property TextSmoothingMode() As Drawing.Text.TextRenderingHint
        Get
            Return _TextSmoothingMode
        End Get
        Set(ByVal value As Drawing.Text.TextRenderingHint)
            _TextSmoothingMode = value
            Invalidate()
        End Set
    End Property
    <Category("Appearance RCTextDisp"), Description("Get or Set the alignment for the text"), DefaultValue(32)> _
    Public Shadows Property TextAlign() As ContentAlignment
        Get
            Return _TextAlign
        End Get
        Set(ByVal value As ContentAlignment)
            _TextAlign = value
            Invalidate()
        End Set
    End Property
    <Category("Appearance RCTextDisp"), Description("Get or Set the margion between the text and the button edge"), DefaultValue("2,2,2,2")> _
    Public Shadows Property TextMargin() As Padding
        Get
            Return _TextMargin
        End Get
        Set(ByVal value As Padding)
            _TextMargin = value
            Invalidate()
        End Set
    End Property
    Public Shadows Property DisBorderFillBlend() As DaltaraControlClass
        Get
            Return _DisBorderFillBlend
        End Get
        Set(ByVal value As DaltaraControlClass)
            _DisBorderFillBlend = value
            Invalidate()
        End Set
    End Property
    <Category("Appearance RCTextDisp"), Description("Get or Set the color of the disabled button Text"), DefaultValue(GetType(Color), "DimGray")> _
    Public Shadows Property DisabledTextCol() As Color
        Get
            Return _DisabledTextCol
        End Get
        Set(ByVal value As Color)
            _DisabledTextCol = value
            Invalidate()
        End Set
    End Property
    <Description("The CenterPoint and FocusScales for the ColorBlend"), DesignerSerializationVisibility(DesignerSerializationVisibility.Content), Category("Appearance RCTextDisp")> _
    Public Property FocalPoints() As cFocalPoints
        Get
            Return _FocalPoints
        End Get
        Set(ByVal value As cFocalPoints)
            _FocalPoints = value
            ' The tracker boxes are recomputed here and on resize so the designer handles stay on
            ' the focal points.
            CenterPtTracker.TrackerRectangle = CenterPtTrackerRectangle()
            FocusPtTracker.TrackerRectangle = FocusPtTrackerRectangle()
            Invalidate()
        End Set
    End Property

    ''' <summary>
    ''' FocalPoints are fractions of the control size. The tracker is a 10 x 10 box centred on that
    ''' point. With CenterPoint (0.5, 0.5) on 90 x 25, the box is at (40, 7.5).
    ''' </summary>
    Private Function CenterPtTrackerRectangle() As RectangleF
        CenterPtTrackerRectangle = New RectangleF(FocalPoints.CenterPoint.X * Width - 5, FocalPoints.CenterPoint.Y * Height - 5, 10, 10)
    End Function
    Private Function FocusPtTrackerRectangle() As RectangleF
        FocusPtTrackerRectangle = New RectangleF(FocalPoints.FocusScales.X * Width - 5, FocalPoints.FocusScales.Y * Height - 5, 10, 10)
    End Function
    <Category("Shape"), Browsable(False)> _
    Public Property CenterPtTracker() As DesignerRectTracker
        Get
            Return _CenterPtTracker
        End Get
        Set(ByVal value As DesignerRectTracker)
            _CenterPtTracker = value
        End Set
    End Property
    <Category("Shape"), Browsable(False)> _
    Public Property FocusPtTracker() As DesignerRectTracker
        Get
            Return _FocusPtTracker
        End Get
        Set(ByVal value As DesignerRectTracker)
            _FocusPtTracker = value
        End Set
    End Property
    <Category("Appearance RCTextDisp"), Description("If true, the first character proceeded by an ampersand (&) will be used as the button's mnemonic key."), DefaultValue(True)> _
    Public Property UseMnemonic() As Boolean
        Get
            Return _UseMnemonic
        End Get
        Set(ByVal value As Boolean)
            _UseMnemonic = value
            Invalidate()
        End Set
    End Property
    ''' <summary>
    ''' This has the same effect as setting Text: it stores the caption and repaints.
    ''' </summary>
    Public Sub DisplayText(ByVal Mytext As String)
        _Text = Mytext
        Invalidate()
    End Sub
    Protected Overrides Sub onpaint(ByVal e As PaintEventArgs)
        e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        e.Graphics.TextRenderingHint = _TextSmoothingMode
        ' Setting Transparent only works because SupportsTransparentBackColor is set in the
        ' constructor. Without that style, Windows Forms throws on this assignment.
        BackColor = Color.Transparent
        LineOffset = 0
        Dim BorderBlend As DaltaraControlClass
        Dim ColorBlend As DaltaraControlClass
        Dim ColorFill As Color
        Dim TextPen As Color
        If Enabled Then
            BorderBlend = _BorderFillBlend
            ColorBlend = _ColorFillBlend
            ColorFill = _ColorFillSolid
            TextPen = ForeColor
        Else
            BorderBlend = _DisBorderFillBlend
            ColorBlend = _DisBorderFillBlend
            ColorFill = Color.FromArgb(20, 20, 20)
            TextPen = _DisabledTextCol
        End If

        ' A pen drawn along Width or Height falls one pixel outside the client area. The area is
        ' shrunk by one pixel when a border is drawn so the stroke stays visible.
        If BorderShow And BorderWidth > 0 Then
            ButtonArea = AdjustRect(New RectangleF(0, 0, Size.Width - 1, Size.Height - 1), Padding)
        Else
            ButtonArea = AdjustRect(New RectangleF(0, 0, Size.Width, Size.Height), Padding)
        End If
        Using thePath As GraphicsPath = GetPath()
            ' ColorFillSolid defaults to Transparent, so no background shows until it is set.
            Using FillBrush As Brush = New SolidBrush(ColorFill)
                e.Graphics.FillPath(FillBrush, thePath)
            End Using
        End Using
        With e.Graphics
            Dim thefont As Font = Font
            Dim ForeCol As Color = ForeColor
            If TextList.Count > 0 Then
                For ind As Integer = 0 To TextList.Count - 1
                    ' Translate before rotate, so each item turns about its own (xpos, ypos) and
                    ' not about the control's corner. ResetTransform after each item keeps one
                    ' item's offset and angle from adding to the next.
                    .TranslateTransform(TextList(ind).xpos, TextList(ind).ypos)
                    .RotateTransform(TextList(ind).rotation)
                    ' thefont is not reset inside the loop. An item with no font uses the font of
                    ' the nearest earlier item that had one, or the control Font if none did.
                    If Not IsNothing(TextList(ind).thefont) Then
                        thefont = TextList(ind).thefont
                    End If
                    ForeCol = TextList(ind).theForecolor
                    Using NewBrush As Brush = New SolidBrush(ForeCol)
                        .DrawString(TextList(ind).thetext, thefont, NewBrush, 0, 0)
                    End Using
                    .ResetTransform()
                Next
            End If
            ' In VB a Nothing string compares equal to "", so a Nothing Text is skipped as well.
            If Text <> "" Then
                ' The caption starts 5 px above the bottom edge (y = 20 at the starting height of
                ' 25) and turns about that point. A RotateAngle of -90 makes it read upward from
                ' the bottom-left corner.
                .TranslateTransform(0, Height - 5)
                .RotateTransform(_RotateAngle)
                ' The caption uses TextPen (ForeColor, or DisabledTextCol when disabled) and the
                ' Font property. The per-item font and colour above do not affect it.
                Using TextBrush As Brush = New SolidBrush(TextPen)
                    .DrawString(Text, Font, TextBrush, 0, 0)
                End Using
                .ResetTransform()
            End If
        End With
    End Sub
    Private Function GetPath() As Drawing2D.GraphicsPath
        Return GetRoundedRectPath(ButtonArea, Corners, True)
    End Function
    Private Function GetSplitAlphaNumeric(ByVal Text As String, ByVal an As SysTools.AlphaNumeric) As String
        'do the mixed alpha numeric thingy 
        Dim SplitPt As Integer
        ' SplitPt is 1-based and stays 0 when no character passes IsNumeric. With "AB12C", Alpha
        ' gives "AB" and Numeric gives "12C". With "7X", Alpha gives "". With empty text both give
        ' "".
        For i As Integer = 1 To Len(Text)
            If IsNumeric(Mid(Text, i, 1)) Then
                SplitPt = i
                Exit For
            End If
        Next
        Select Case an
            Case SysTools.AlphaNumeric.Alpha
                If SplitPt = 0 Then
                    Return Text
                Else
                    Return Mid$(Text, 1, SplitPt - 1)
                End If
            Case SysTools.AlphaNumeric.Numeric
                If SplitPt <> 0 Then
                    Return Mid$(Text, SplitPt)
                Else
                    Return ""
                End If
            Case Else
                Return ""
        End Select
    End Function
    Private Function GetListPanelPath(ByVal BaseRect As RectangleF) As Drawing2D.GraphicsPath
        Dim gPath As New Drawing2D.GraphicsPath()
        Dim XPos As Integer = 0
        Dim YPos As Integer = 0
        Dim X As Single = 0
        Dim Y As Single = 0
        Dim Height As Single = BaseRect.Height
        Dim Width As Single = BaseRect.Width
        Dim CornerOffset As Single
        Dim RadUse As Single

        Dim NewCorners As CornersProperty = CheckCorners(Corners, BaseRect, True)
        With gPath
            'Deal with BOTTOM SIDE (working from right to left)
            CornerOffset = NewCorners.LowerRight
            RadUse = NewCorners.LowerLeft
            'draw the line
            .AddLine(X + Width - CornerOffset, Y + Height, X + RadUse, Y + Height)
            'draw the last corner arc
            If RadUse > 0 Then
                ' AddArc takes the bounding box, which is twice the radius. A radius of 6 needs a
                ' 12 x 12 box.
                RadUse = RadUse * 2
                ' The sweep runs from 90 to 180 degrees, the lower-left quarter, so it joins the
                ' bottom line to the left side.
                .AddArc(X, Y + Height - RadUse, RadUse, RadUse, 90, 90)
            End If
            'Deal with LEFT SIDE (working up the left hand side)
            CornerOffset = NewCorners.LowerLeft
            RadUse = NewCorners.UpperLeft
            'draw the line
            .AddLine(X, Y + Height - CornerOffset, X, Y + RadUse)
            'draw the last corner arc
            If RadUse > 0 Then
                RadUse = RadUse * 2
                ' The sweep runs from 180 to 270 degrees, the upper-left quarter, joining the left
                ' side to the top line.
                .AddArc(X, Y, RadUse, RadUse, 180, 90)
            End If
            'Deal with TOP SIDE (working from left to right)
            CornerOffset = NewCorners.UpperLeft
            RadUse = NewCorners.UpperRight
            'draw the line
            .AddLine(X + CornerOffset, Y, X + Width - RadUse, Y)

        End With

        Return gPath
    End Function
    Private Sub RCTextDisp_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
        ' The trackers are only used by the designer, so at run time a resize does not move them.
        If Me.DesignMode Then
            CenterPtTracker.TrackerRectangle = CenterPtTrackerRectangle()
            FocusPtTracker.TrackerRectangle = FocusPtTrackerRectangle()
        End If
    End Sub
    Public Enum eFillType
        Solid
        GradientLinear
        GradientPath
    End Enum
   
#Region "Member Declarations"
    Private PressedOffset As Integer = 0
    Private Imagept As PointF
    Private ButtonArea, TextArea, TextArea2, ImageArea As RectangleF
    Private ImageSizeUse As Size
    Private LineOffset As Single = 0
    Private Resizing As Boolean
    ''' <summary>
    ''' All corner radii start at 6.
    ''' </summary>
    Private _Corners As New CornersProperty(6)
    Private _Locked As Boolean = False
    Private _BorderShow As Boolean = False
    Private _BorderWidth As Integer = 0
    Private _BorderShadeType As LinearGradientMode = LinearGradientMode.Vertical
    Private _BorderFillBlend As New DaltaraControlClass({Color.White, Color.Gray}, {0, 1})
    Private _FillType As eFillType = eFillType.Solid
    Private _FillTypeLinear As LinearGradientMode = LinearGradientMode.Vertical
    Private _ColorFillSolid As Color = Color.Transparent
    Private _ColorFillBlend As New DaltaraControlClass({Color.White, Color.DarkGray, Color.Black}, {0, 0.5, 1})
    Private _BColor As Color = Color.Transparent
    Private _Font As Font = eFont.Font("Arial", SysTools.sn(10), FontStyle.Regular)
    Private _Text As String = ""
    Private _textList As List(Of Text_List) = New List(Of Text_List)
    Private _RotateAngle As Integer = 0
    Private _TextSmoothingMode As Drawing.Text.TextRenderingHint = Drawing.Text.TextRenderingHint.ClearTypeGridFit
    Private _TextAlign As ContentAlignment = ContentAlignment.MiddleCenter
    Private _TextMargin As Padding = New Padding(2, 2, 2, 2)  '' is the correct format, START->  (left, top, right, bottom) <- END '' Details.  The numers in bracket text will squeeze the text in from the button edges !!!
    Private _DisBorderFillBlend As New DaltaraControlClass({Color.FromArgb(50, 50, 50), Color.FromArgb(50, 50, 50)}, {0, 1})
    Private _DisabledTextCol As Color = Color.FromArgb(50, 50, 50)
    ''' <summary>
    ''' The centre point starts in the middle of the control (0.5, 0.5), and the focus scales start
    ''' at zero.
    ''' </summary>
    Private _FocalPoints As New cFocalPoints(0.5, 0.5, 0, 0)
    Private _CenterPtTracker As New DesignerRectTracker
    Private _FocusPtTracker As New DesignerRectTracker
    Private _UseMnemonic As Boolean = True
#End Region
#Region "API Calls"

    ' Declares for API calls
    Private Declare Function SendMessage Lib "user32" Alias "SendMessageA" ( _
        ByVal hwnd As IntPtr, ByVal wMsg As Long, _
        ByVal wParam As Long, ByVal lParam As IntPtr) As Long

#End Region
#Region "MY Cloner"
    ''' <summary>
    ''' MemberwiseClone is shallow. The clone shares the same text list, fonts, blends and trackers
    ''' with the original, so changing one changes both.
    ''' </summary>
    Public Function Clone() As Object Implements ICloneable.Clone
        Return MyBase.MemberwiseClone()
    End Function
#End Region

End Class
