Imports daltaRa.Common
Imports daltaRa.Data
''' Class that contains needed information for a button
''' 
''' Includes color info from Launchpad
<Serializable()> _
Partial Public Class but_ListButton
    Inherits Control
    Implements Interfaces_VB.iKBText
    Implements ICloneable


    Public Event ButCLick As ButCLickEventHandler

    Public Event SideImageClicked As SideImageClickedEventHandler


    Public Event ButDoubleCLick As ButDoubleCLickEventHandler 'Occurs when a control is double-clicked.
    Public Event ButDrag As ButDragEventHandler
    Public Event ButDragDrop As ButDragDropEventHandler
    Public Event ButLostFocus As ButLostFocusEventHandler
    Public Event MenuOpen As MenuOpenEventHandler
    Public Event ButMouseDown As ButMouseDownEventHandler
    Public Event ButMouseUp As ButMouseUpEventHandler

    Public Event GestureMoveSet As GestureMoveSetEventHandler 'sent from client on click and drag (indicates mode to use strt over draw)
    Public Event GestureMove As GestureMoveEventHandler       'sent from client on click and drag
    Public Event GestureStart As GestureStartEventHandler     'sent from client with start point X,Y  (Down Event of mouse)
    Public Event GestureStop As GestureStopEventHandler       'sent from client on mouse up

    Public Event DragMove As DragMoveEventHandler             'Sent From client if using no y motion

    Public Event ShowHelp As ShowHelpEventHandler             'sent from client if pressed help with button (will replace Click event)

#Region " Private Declarations "

    ''' <summary>
    ''' Set only during OnPaint from the authority check. Double-click handling reads whatever the
    ''' last paint left here.
    ''' </summary>
    Private Authlock As Boolean
    Private Declare Function SendMessage Lib "user32" Alias "SendMessageA" (ByVal hwnd As IntPtr, ByVal wMsg As Long, ByVal wParam As Long, ByVal lParam As IntPtr) As Long

    Private MouseDrawState As eMouseDrawState = eMouseDrawState.Up

    Private PressedOffset As Integer = 0

    Private Imagept As PointF

    ''' <summary>
    ''' Set only in OnPaint. GetPath, the hit tests, the corner fills and PerformClick all use the
    ''' size from the last paint.
    ''' </summary>
    Private ButtonArea As RectangleF

    Private TextArea As RectangleF

    Private TextArea2 As RectangleF
    Private TextArea3 As RectangleF
    Private ImageArea As RectangleF
    Private ImageSizeUse As Size

    Private LineOffset As Single = 0

    Private _ClickColorBlend() As Color
    Private _DisabledBlend() As Color
    Private _HoverColorSolid As Color
    Private _ClickColorSolid As Color
    Private _DisabledSolid As Color

    Private rectSideImage As Rectangle

    Private DoublePressed As Boolean
    Private TempDat As String

    Private TempMoving As Boolean

    ''' <summary>
    ''' OnPaint fills with this value, not FillType. It is reset from FillType when set, and on each
    ''' enabled, authorised paint. A skipped status forces it to Solid.
    ''' </summary>
    Private DefaultFillType As eFillType

    Private fnt() As Font
    Private fcolor() As Color


    ''' <summary>
    ''' Press position for gestures. Every GestureMove delta is measured from here.
    ''' </summary>
    Dim StartYVal, StartXVal As Single

    Private Const WM_LBUTTONDBLCLK As Integer = &H203S
    Private Const WM_LBUTTONDOWN As Integer = &H201S
    Private Const WM_LBUTTONUP As Integer = &H202S
    Private Const WM_MBUTTONDBLCLK As Integer = &H209S
    Private Const WM_MBUTTONDOWN As Integer = &H207S
    Private Const WM_MBUTTONUP As Integer = &H208S
    Private Const WM_MOUSEMOVE As Integer = &H200S
    Private Const WM_RBUTTONDBLCLK As Integer = &H206S
    Private Const WM_RBUTTONDOWN As Integer = &H204S
    Private Const WM_RBUTTONUP As Integer = &H205S

    Private CurrentFont As Font
    Private ButPressed As Boolean = False
    ''' <summary>
    ''' When set, the Task layout widens the main text area by 30%.
    ''' </summary>
    Public isSelBut As Boolean = False

    Private _tagEx As Object = Nothing

#End Region 'Private Declarations

    ''' <summary>
    ''' MemberwiseClone makes a shallow copy. The clone shares reference members such as the
    ''' ExtraTag array, fonts, images, the image list and the trackers. It also starts with the same
    ''' event subscribers.
    ''' </summary>
    Public Function Clone() As Object Implements ICloneable.Clone
        Return Me.MemberwiseClone()
    End Function

#Region "Tag Property and support Private stuff"


    Public Property TagEx() As Object
        Get
            Return _tagEx
        End Get
        Set(ByVal Value As Object)
            _tagEx = Value
        End Set
    End Property



#End Region

#Region " Public Properties "

    Private _Corners As New CornersProperty(6)
    Public Property Corners() As CornersProperty
        Get
            Return _Corners
        End Get
        Set(ByVal Value As CornersProperty)
            _Corners = Value
            Invalidate()
        End Set
    End Property

    Private _Shape As eShape = eShape.Rectangle
    Public Property Shape() As eShape
        Get
            Return _Shape
        End Get
        Set(ByVal Value As eShape)
            _Shape = Value
            Invalidate()
        End Set
    End Property

    Private _Style As eStyle = eStyle.Button
    '''<summary>The Style of the Button as eStyle choices (Button, List, Task, Vars)
    '''</summary>
    <System.ComponentModel.Description("The Style of the Button as eStyle choices (Button, List, Task, Vars)")> _
    Public Property Style() As eStyle
        Get
            Return _Style
        End Get
        Set(ByVal Value As eStyle)
            _Style = Value
            Invalidate()
        End Set
    End Property

    Private _HLStyle As eHLStyle = eHLStyle.List
    Public Property HLStyle() As eHLStyle
        Get
            Return _HLStyle
        End Get
        Set(ByVal Value As eHLStyle)
            _HLStyle = Value
            Invalidate()
        End Set
    End Property


    ''' <summary>
    ''' Setting the highlight also resets MouseDrawState to None, which cancels any press or gesture
    ''' in progress.
    ''' </summary>
    Private _HLState As Boolean = False
    Public Property HLState() As Boolean
        Get
            Return _HLState
        End Get
        Set(Value As Boolean)
            _HLState = Value
            MouseDrawState = eMouseDrawState.None
            Invalidate()
        End Set
    End Property

    Private _ExtraTag(10) As Object
    ''' <summary>
    ''' Eleven slots, indexes 0 to 10. A larger index reads Nothing and ignores writes, while a
    ''' negative index throws IndexOutOfRangeException.
    ''' </summary>
    Public Property ExtraTag(Optional ByVal index As Integer = 0) As Object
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
    ''' The ExtraTag slots by the names the pages use: button(0), .Item(0), .Group(0) and
    ''' .Particle(0) all read and write the same slots.
    ''' </summary>
    Default Public Property Item(ByVal index As Integer) As Object
        Get
            Return ExtraTag(index)
        End Get
        Set(ByVal Value As Object)
            ExtraTag(index) = Value
        End Set
    End Property

    Public Property Group(ByVal index As Integer) As Object
        Get
            Return ExtraTag(index)
        End Get
        Set(ByVal Value As Object)
            ExtraTag(index) = Value
        End Set
    End Property

    ''' <summary>
    ''' Tag(0) is the same slot too (the group buttons' arrow direction, Skin_1); Tag alone stays
    ''' the control's Tag.
    ''' </summary>
    Public Overloads Property Tag(ByVal index As Integer) As Object
        Get
            Return ExtraTag(index)
        End Get
        Set(ByVal Value As Object)
            ExtraTag(index) = Value
        End Set
    End Property

    Public Property Particle(ByVal index As Integer) As Object
        Get
            Return ExtraTag(index)
        End Get
        Set(ByVal Value As Object)
            ExtraTag(index) = Value
        End Set
    End Property

    Private _Index(10) As Object
    ''' <summary>
    ''' What the button stands for, by slot: .Index is slot 0 (a rack, needle or deck position),
    ''' .Index(1) the next.
    ''' </summary>
    Public Property Index(Optional ByVal slot As Integer = 0) As Object
        Get
            If slot > 10 Then Return Nothing
            Return _Index(slot)
        End Get
        Set(ByVal Value As Object)
            If slot <= 10 Then _Index(slot) = Value
        End Set
    End Property

    ''' <summary>
    ''' The value the button shows while nothing is chosen (-1 for none).
    ''' </summary>
    Public Property NotSelected As Integer = -1

    Private _Locked As Boolean = False
    Public Property Locked() As Boolean
        Get
            Return _Locked
        End Get
        Set(ByVal Value As Boolean)
            _Locked = Value
            Invalidate()
        End Set
    End Property

    Private _ListLocked As Boolean = False
    Public Property ListLocked() As Boolean
        Get
            Return _ListLocked
        End Get
        Set(ByVal Value As Boolean)
            _ListLocked = Value
            Invalidate()
        End Set
    End Property

    Private _AuthTask As daltaRa.Common.EnumPermission = 0
    Public Property AuthTask() As EnumPermission
        Get
            Return _AuthTask
        End Get
        Set(ByVal Value As EnumPermission)
            _AuthTask = Value
            Invalidate()
        End Set
    End Property

    ''' <summary>
    ''' When set, users without AuthTask see the disabled border and text colours. Clicks are gated
    ''' by the mouse handlers, not by this flag.
    ''' </summary>
    Private _authDisabled As Boolean = True
    Public Property AuthDisabled() As Boolean
        Get
            Return _authDisabled
        End Get
        Set(ByVal Value As Boolean)
            _authDisabled = Value
            Invalidate()
        End Set
    End Property

    Private _authShowWarn As Boolean = False
    Public Property AuthShowWarn() As Boolean
        Get
            Return _authShowWarn
        End Get
        Set(ByVal Value As Boolean)
            _authShowWarn = Value
            Invalidate()
        End Set
    End Property

    Private _SkipStatus As eSkip = eSkip.Normal
    Public Property SkipStatus() As eSkip
        Get
            Return _SkipStatus
        End Get
        Set(ByVal value As eSkip)
            _SkipStatus = value
            Invalidate()
        End Set
    End Property

    Private _CanSkipLocation As New Point
    Public Property CanSkipLocation As Point
        Get
            Return _CanSkipLocation
        End Get
        Set(value As Point)
            _CanSkipLocation = value
            Me.Invalidate()
        End Set
    End Property

    Private _CanSkipSize As Integer = sn(10)
    Public Property CanSkipSize As Integer
        Get
            Return _CanSkipSize
        End Get
        Set(value As Integer)
            _CanSkipSize = value
            Me.Invalidate()
        End Set
    End Property

    Private _DimFactorHover As Integer = 50
    Public Property DimFactorHover() As Integer
        Get
            Return _DimFactorHover
        End Get
        Set(ByVal Value As Integer)
            _DimFactorHover = Value
            UpdateDimBlends()
            UpdateDimColors()
            Invalidate()
        End Set
    End Property


    Private _DimFactorClick As Integer = -25
    Public Property DimFactorClick() As Integer
        Get
            Return _DimFactorClick
        End Get
        Set(ByVal Value As Integer)
            _DimFactorClick = Value
            UpdateDimBlends()
            UpdateDimColors()
            Invalidate()
        End Set
    End Property

    Private _BorderShow As Boolean = True
    Public Property BorderShow() As Boolean
        Get
            Return _BorderShow
        End Get
        Set(ByVal Value As Boolean)
            _BorderShow = Value
            Invalidate()
        End Set
    End Property

    Private _BorderWidth As Integer = 1
    Public Property BorderWidth() As Integer
        Get
            Return _BorderWidth
        End Get
        Set(ByVal Value As Integer)
            _BorderWidth = Value
            Invalidate()
        End Set
    End Property

    Private _BorderShadeType As System.Drawing.Drawing2D.LinearGradientMode = System.Drawing.Drawing2D.LinearGradientMode.Vertical
    Public Property BorderShadeType() As System.Drawing.Drawing2D.LinearGradientMode
        Get
            Return _BorderShadeType
        End Get
        Set(ByVal Value As System.Drawing.Drawing2D.LinearGradientMode)
            _BorderShadeType = Value
            Invalidate()
        End Set
    End Property

    Private _BorderFillBlend As New DaltaraControlClass(New Color() {Color.White, Color.LightGray}, New Single() {0, 1})
    Public Property BorderFillBlend() As DaltaraControlClass
        Get
            Return _BorderFillBlend
        End Get
        Set(ByVal Value As DaltaraControlClass)
            _BorderFillBlend = Value
            UpdateDimBlends()
            Invalidate()
        End Set
    End Property


    Private _showFlagColor As Boolean = False
    Public Property ShowFlagColor() As Boolean
        Get
            Return _showFlagColor
        End Get
        Set(ByVal Value As Boolean)
            _showFlagColor = Value
            Invalidate()
        End Set
    End Property

    Private _flagColor As Color = Color.Transparent
    Public Property FlagColor As Color
        Get
            Return _flagColor
        End Get
        Set(value As Color)
            _flagColor = value
            Invalidate()
        End Set
    End Property

#Region "Line Type"
    Public Enum Line_Pos
        None
        Top
        Bottom
        TopAndBottom
        Left
        Right
        LeftAndRight
    End Enum
    Private _hl_LinePos As Line_Pos = Line_Pos.TopAndBottom
    Public Property HL_Linepos() As Line_Pos
        Get
            Return _hl_LinePos
        End Get
        Set(ByVal Value As Line_Pos)
            _hl_LinePos = Value
            Invalidate()
        End Set
    End Property


    Private _HL_LineColor As Color = Color.Transparent
    Public Property HL_LineColor() As Color
        Get
            Return _HL_LineColor
        End Get
        Set(ByVal Value As Color)
            _HL_LineColor = Value
            Invalidate()
        End Set
    End Property

    Private _hl_LineWidth As Integer = 0
    Public Property HL_LineWidth() As Integer
        Get
            Return _hl_LineWidth
        End Get
        Set(ByVal Value As Integer)
            _hl_LineWidth = Value
            Invalidate()
        End Set
    End Property
    Private _hl_VLineGap As Integer = 10
    Public Property HL_VLineGap() As Integer
        Get
            Return _hl_VLineGap
        End Get
        Set(ByVal Value As Integer)
            _hl_VLineGap = Value
            Invalidate()
        End Set
    End Property
    Private _hl_HLineGap As Integer = 10
    Public Property HL_HLineGap() As Integer
        Get
            Return _hl_HLineGap
        End Get
        Set(ByVal Value As Integer)
            _hl_HLineGap = Value
            Invalidate()
        End Set
    End Property
#End Region
    Private _linkLineDirection As ButtonDirection = ButtonDirection.Down
    Public Property LinkLineDirection() As ButtonDirection
        Get
            Return _linkLineDirection
        End Get
        Set(ByVal Value As ButtonDirection)
            _linkLineDirection = Value
            Invalidate()
        End Set
    End Property

    Private _linkLineWidth As Integer = Skin.DefaultLinkLineWidth
    Public Property LinkLineWidth() As Integer
        Get
            Return _linkLineWidth
        End Get
        Set(ByVal Value As Integer)
            _linkLineWidth = Value
            Invalidate()
        End Set
    End Property

    Private _linkLineShow As Boolean = False
    Public Property LinkLineShow() As Boolean
        Get
            Return _linkLineShow
        End Get
        Set(ByVal Value As Boolean)
            _linkLineShow = Value
            Invalidate()
        End Set
    End Property

    Private _FillType As eFillType = eFillType.Solid
    Public Property FillType() As eFillType
        Get
            Return _FillType
        End Get
        Set(ByVal Value As eFillType)
            _FillType = Value
            'set the default fill to be the assigned fill initially
            'this may change if disabled or cant skip
            DefaultFillType = _FillType
            Invalidate()
        End Set
    End Property

    Private _FillTypeLinear As System.Drawing.Drawing2D.LinearGradientMode = System.Drawing.Drawing2D.LinearGradientMode.Vertical
    Public Property FillTypeLinear() As System.Drawing.Drawing2D.LinearGradientMode
        Get
            Return _FillTypeLinear
        End Get
        Set(ByVal value As System.Drawing.Drawing2D.LinearGradientMode)
            _FillTypeLinear = value
            Invalidate()
        End Set
    End Property


    Private _ColorFillSolid As Color = Color.Transparent
    Public Property ColorFillSolid() As Color
        Get
            Return _ColorFillSolid
        End Get
        Set(ByVal Value As Color)
            _ColorFillSolid = Value
            UpdateDimColors()
            Invalidate()
        End Set
    End Property

    Private _ColorFillBlend As New DaltaraControlClass(New Color() {Color.White, Color.DarkGray, Color.Black}, New Single() {0, 0.5, 1})
    Public Property ColorFillBlend() As DaltaraControlClass
        Get
            Return _ColorFillBlend
        End Get
        Set(ByVal Value As DaltaraControlClass)
            _ColorFillBlend = Value
            UpdateDimBlends()
            Invalidate()
        End Set
    End Property


    ''' <summary>
    ''' No Invalidate here. The new colours show at the next repaint.
    ''' </summary>
    Private _HLColorCLick As New DaltaraControlClass(New Color() {Color.Black, Color.DarkBlue, Color.RoyalBlue}, New Single() {0, 0.5, 1})
    Public Property HLColorClick() As DaltaraControlClass
        Get
            Return _HLColorCLick
        End Get
        Set(ByVal Value As DaltaraControlClass)
            _HLColorCLick = Value
        End Set
    End Property

    Private _HLColorCLickSolid As System.Drawing.Color = System.Drawing.SystemColors.Control
    Public Property HLColorClickSolid() As System.Drawing.Color
        Get
            Return _HLColorCLickSolid
        End Get
        Set(ByVal Value As System.Drawing.Color)
            _HLColorCLickSolid = Value
        End Set
    End Property


    Private _SkipGraphicColor As Color = Color.Gray
    Public Property SkipGraphicColor() As Color
        Get
            Return _SkipGraphicColor
        End Get
        Set(value As Color)
            _SkipGraphicColor = value
        End Set
    End Property

    ''' <summary>
    ''' If either bound is left at -1, OnPaint never refits the main text font.
    ''' </summary>
    Private _minFontSize As Integer = -1
    Private _maxFontSize As Integer = -1
    Public WriteOnly Property FontRange() As String
        Set(ByVal value As String)
            _minFontSize = GetSplit(0, value, "-", False)
            _maxFontSize = GetSplit(1, value, "-", False)
        End Set
    End Property
    Private _textChanged As Boolean = False
    Private _Text As String = ""
    Public Overrides Property Text() As String
        Get
            Return _Text
        End Get
        Set(value As String)
            _Text = value
            _textChanged = True
            Invalidate()
        End Set
    End Property

    Private _minAuxFontSize As Integer = -1
    Private _maxAuxFontSize As Integer = -1
    Public WriteOnly Property AuxFontRange() As String
        Set(ByVal value As String)
            _minAuxFontSize = GetSplit(0, value, "-", False)
            _maxAuxFontSize = GetSplit(1, value, "-", False)
        End Set
    End Property
    Private _auxTextChanged As Boolean = False
    Private _minAux2FontSize As Integer = -1
    Private _maxAux2FontSize As Integer = -1
    Public WriteOnly Property Aux2FontRange() As String
        Set(ByVal value As String)
            _minAux2FontSize = GetSplit(0, value, "-", False)
            _maxAux2FontSize = GetSplit(1, value, "-", False)
        End Set
    End Property
    Private _aux2TextChanged As Boolean = False

    Private _AuxText As String = ""
    Public Property AuxText() As String Implements Interfaces_VB.iKBText.AuxText
        Get
            Return _AuxText
        End Get
        Set(value As String)
            _AuxText = value
            _auxTextChanged = True
            Invalidate()

        End Set
    End Property

    Private _AuxFont As Font = eFont.Font("Calibri", sn(10), FontStyle.Regular)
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
    Public Property AuxTextAlign() As ContentAlignment
        Get
            Return _AuxTextAlign
        End Get
        Set(ByVal Value As ContentAlignment)
            _AuxTextAlign = Value
            Invalidate()
        End Set
    End Property

    Private _AuxTextMargin As New Padding(2)
    Public Property AuxTextMargin() As Padding
        Get
            Return _AuxTextMargin
        End Get
        Set(ByVal Value As Padding)
            _AuxTextMargin = Value
            Invalidate()
        End Set
    End Property

    ''' <summary>
    ''' Stored as a fraction and exposed as a percentage: setting 30 stores 0.3 and reads back 30.
    ''' </summary>
    Private _AuxSpacePercent As Single
    Public Property AuxSpacePercent() As Single
        Get
            Return _AuxSpacePercent * 100
        End Get
        Set(ByVal Value As Single)
            _AuxSpacePercent = Value / 100
            Invalidate()
        End Set
    End Property


    Private _Aux2Hide As Boolean = True
    Public Property Aux2Hide() As Boolean
        Get
            Return _Aux2Hide
        End Get
        Set(ByVal Value As Boolean)
            _Aux2Hide = Value
            ' Showing Aux2 resets its share to 0, so set Aux2SpacePercent after Aux2Hide.
            If Value = False Then _Aux2SpacePercent = 0
            Invalidate()
        End Set
    End Property

    Private _Aux2Text As String = ""
    Public Property Aux2Text() As String
        Get
            Return _Aux2Text
        End Get
        Set(ByVal Value As String)
            _Aux2Text = Value
            _aux2TextChanged = True
            Invalidate()
        End Set
    End Property


    Private _Aux2Font As Font = eFont.Font("Calibri", sn(10), FontStyle.Regular)
    Public Property Aux2Font() As Font
        Get
            Return _Aux2Font
        End Get
        Set(ByVal Value As Font)
            _Aux2Font = Value
            Invalidate()
        End Set
    End Property

    Private _Aux2ForeColor As Color = Color.Gray
    Public Property Aux2ForeColor() As Color
        Get
            Return _Aux2ForeColor
        End Get
        Set(ByVal Value As Color)
            _Aux2ForeColor = Value
            Invalidate()
        End Set
    End Property

    Private _Aux2TextAlign As ContentAlignment = ContentAlignment.MiddleCenter
    Public Property Aux2TextAlign() As ContentAlignment
        Get
            Return _Aux2TextAlign
        End Get
        Set(ByVal Value As ContentAlignment)
            _Aux2TextAlign = Value
            Invalidate()
        End Set
    End Property

    Private _Aux2TextMargin As New Padding(2)
    Public Property Aux2TextMargin() As Padding
        Get
            Return _Aux2TextMargin
        End Get
        Set(ByVal Value As Padding)
            _Aux2TextMargin = Value
            Invalidate()
        End Set
    End Property

    Private _Aux2SpacePercent As Single
    Public Property Aux2SpacePercent() As Single
        Get
            Return _Aux2SpacePercent * 100
        End Get
        Set(ByVal Value As Single)
            _Aux2SpacePercent = Value / 100
            Invalidate()
        End Set
    End Property


    Private _TextSmoothingMode As System.Drawing.Text.TextRenderingHint = Drawing.Text.TextRenderingHint.ClearTypeGridFit
    Public Property TextSmoothingMode() As System.Drawing.Text.TextRenderingHint
        Get
            Return _TextSmoothingMode
        End Get
        Set(ByVal Value As System.Drawing.Text.TextRenderingHint)
            _TextSmoothingMode = Value
            Invalidate()
        End Set
    End Property

    Private _TextAlign As ContentAlignment = ContentAlignment.MiddleCenter
    Public Property TextAlign() As ContentAlignment
        Get
            Return _TextAlign
        End Get
        Set(ByVal Value As ContentAlignment)
            _TextAlign = Value
            Invalidate()
        End Set
    End Property

    Private _TextMargin As New Padding(2)
    Public Property TextMargin() As Padding
        Get
            Return _TextMargin
        End Get
        Set(ByVal Value As Padding)
            _TextMargin = Value
            Invalidate()
        End Set
    End Property

    Private _TextImageRelation As System.Windows.Forms.TextImageRelation = Windows.Forms.TextImageRelation.Overlay
    Public Property TextImageRelation() As TextImageRelation
        Get
            Return _TextImageRelation
        End Get
        Set(ByVal Value As TextImageRelation)
            _TextImageRelation = Value
            Invalidate()
        End Set
    End Property

    Private _TextShadowShow As Boolean = False
    Public Property TextShadowShow() As Boolean
        Get
            Return _TextShadowShow
        End Get
        Set(ByVal Value As Boolean)
            _TextShadowShow = Value
            Invalidate()
        End Set
    End Property

    Private _TextShadow As Color = Color.MidnightBlue
    Public Property TextShadow() As Color
        Get
            Return _TextShadow
        End Get
        Set(ByVal Value As Color)
            _TextShadow = Value
            Invalidate()
        End Set
    End Property

    Private _HelpIndex As String
    Public Property HelpIndex() As String
        Get
            Return _HelpIndex
        End Get
        Set(ByVal value As String)
            _HelpIndex = value
        End Set
    End Property

    ''' <summary>
    ''' When set, a locked session user blocks this button. When cleared, only Locked blocks it.
    ''' </summary>
    Private _CanLock As Boolean = True
    Public Property CanLock() As Boolean
        Get
            Return _CanLock
        End Get
        Set(ByVal value As Boolean)
            _CanLock = value
        End Set
    End Property


    Private _DisBorderFillBlend As New DaltaraControlClass(New Color() {Color.FromArgb(50, 50, 50), Color.FromArgb(50, 50, 50)}, New Single() {0, 1})
    Public Property DisBorderFillBlend() As DaltaraControlClass
        Get
            Return _DisBorderFillBlend
        End Get
        Set(ByVal Value As DaltaraControlClass)
            _DisBorderFillBlend = Value
            UpdateDimBlends()
            Invalidate()
        End Set
    End Property

    Private _DisColorFillSolid As Color = Skin.DisabledColor
    Public Property DisColorFillSolid() As Color
        Get
            Return _DisColorFillSolid
        End Get
        Set(ByVal Value As Color)
            _DisColorFillSolid = Value
            UpdateDimBlends()
            Invalidate()
        End Set
    End Property

    Private _DisabledTextCol As Color = Color.FromArgb(50, 50, 50)
    Public Property DisabledTextCol() As Color
        Get
            Return _DisabledTextCol
        End Get
        Set(ByVal Value As Color)
            _DisabledTextCol = Value
            'set in paint
            Invalidate()
        End Set
    End Property


    Private _Image As Image = Nothing
    Public Property Image() As Image
        Get
            Return _Image
        End Get
        Set(ByVal Value As Image)
            _Image = Value
            Invalidate()
        End Set
    End Property

    Private _ImageAlign As ContentAlignment = ContentAlignment.MiddleCenter
    Public Property ImageAlign() As ContentAlignment
        Get
            Return _ImageAlign
        End Get
        Set(ByVal Value As ContentAlignment)
            _ImageAlign = Value
            Invalidate()
        End Set
    End Property


    Private _ImageSize As Size = New Size(16, 16)
    Public Property ImageSize() As Size
        Get
            Return _ImageSize
        End Get
        Set(ByVal Value As Size)
            _ImageSize = Value
            Invalidate()
        End Set
    End Property

    Private _Imagelist As New ImageList
    Public Property Imagelist() As ImageList
        Get
            Return _Imagelist
        End Get
        Set(ByVal Value As ImageList)
            _Imagelist = Value
            Invalidate()
        End Set
    End Property

    Private _ImageIndex As Integer

    ''' <summary>
    ''' Only accepted when the image list is not empty and the index is in range. Any other value is
    ''' ignored and Image stays as it was.
    ''' </summary>
    Public Property ImageIndex() As Integer
        Get
            Return _ImageIndex
        End Get
        Set(ByVal Value As Integer)
            If Me.Imagelist.Images.Count > 0 Then ' invalid for 0
                If (Value >= 0) And (Value < Me.Imagelist.Images.Count) Then ' e.g. for count 5, Not > 4
                    _ImageIndex = Value
                    Me.Image = Me.Imagelist.Images(Value)
                    Invalidate()
                End If
            End If
        End Set
    End Property

    Private _SideImage As Image = Nothing
    Public Property SideImage() As Image
        Get
            Return _SideImage
        End Get
        Set(ByVal Value As Image)
            _SideImage = Value
            ' A non-Nothing image overwrites SideImageSize with its own size, so set SideImageSize
            ' after SideImage.
            If Not (Value Is Nothing) Then _SideImageSize = Value.Size
            Invalidate()
        End Set
    End Property

    Private _SideImageSize As Size = New Size(48, 48)
    Public Property SideImageSize() As Size
        Get
            Return _SideImageSize
        End Get
        Set(ByVal Value As Size)
            _SideImageSize = Value
            Invalidate()
        End Set
    End Property

    Private _SideImageIsClickable As Boolean = False
    Public Property SideImageIsClickable() As Boolean
        Get
            Return _SideImageIsClickable
        End Get
        Set(ByVal Value As Boolean)
            _SideImageIsClickable = Value
        End Set
    End Property

    Private _SideImageBehindText As Boolean = True
    Public Property SideImageBehindText() As Boolean
        Get
            Return _SideImageBehindText
        End Get
        Set(ByVal Value As Boolean)
            _SideImageBehindText = Value
            Invalidate()
        End Set
    End Property

    Private _SideImageAlign As ContentAlignment = ContentAlignment.MiddleLeft
    Public Property SideImageAlign() As ContentAlignment
        Get
            Return _SideImageAlign
        End Get
        Set(ByVal Value As ContentAlignment)
            _SideImageAlign = Value
            Invalidate()
        End Set
    End Property

    ''' <summary>
    ''' Both points are fractions of Width and Height. A centre of (0.5, 0.5) on a 90x25 button puts
    ''' the tracker at (40, 7.5, 10, 10).
    ''' </summary>
    Private _FocalPoints As New cFocalPoints(0.5, 0.5, 0, 0)
    Public Property FocalPoints() As cFocalPoints
        Get
            Return Me._FocalPoints
        End Get
        Set(ByVal Value As cFocalPoints)
            Me._FocalPoints = Value
            Me.CenterPtTracker.TrackerRectangle = Me.CenterPtTrackerRectangle
            Me.FocusPtTracker.TrackerRectangle = Me.FocusPtTrackerRectangle
            Me.Invalidate()
        End Set
    End Property

    ''' <summary>
    ''' A 10x10 square centred on the focal point, in pixels.
    ''' </summary>
    Private Function CenterPtTrackerRectangle() As RectangleF
        Dim R As RectangleF
        R = New RectangleF(Me.FocalPoints.CenterPoint.X * Me.Width - 5.0!, Me.FocalPoints.CenterPoint.Y * Me.Height - 5.0!, 10.0!, 10.0!)
        Return R
    End Function
    Private Function FocusPtTrackerRectangle() As RectangleF
        Dim R As RectangleF
        R = New RectangleF(Me.FocalPoints.FocusScales.X * Me.Width - 5.0!, Me.FocalPoints.FocusScales.Y * Me.Height - 5.0!, 10.0!, 10.0!)
        Return R
    End Function

    Private _CenterPtTracker As New DesignerRectTracker
    Public Property CenterPtTracker() As DesignerRectTracker
        Get
            Return _CenterPtTracker
        End Get
        Set(ByVal Value As DesignerRectTracker)
            _CenterPtTracker = Value
        End Set
    End Property

    Private _FocusPtTracker As New DesignerRectTracker
    Public Property FocusPtTracker() As DesignerRectTracker
        Get
            Return _FocusPtTracker
        End Get
        Set(ByVal Value As DesignerRectTracker)
            _FocusPtTracker = Value
        End Set
    End Property

#End Region 'Public Properties

#Region " On Paint "

    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
        MyBase.OnPaint(e)


        e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        e.Graphics.TextRenderingHint = _TextSmoothingMode

        LineOffset = 0

        Dim bndr As DaltaraControlClass
        Dim fore As Color
        Dim AuxFore As Color
        Dim Aux2Fore As Color
        Dim Shad As Color
        Dim pn1 As Pen
        Dim Grayed As Color


        If Enabled Then
            If Not Data.Authority.IsAuthorised(_AuthTask) And AuthDisabled Then
                Authlock = True
                bndr = _DisBorderFillBlend
                fore = _DisabledTextCol
                AuxFore = _DisabledTextCol
                Aux2Fore = _DisabledTextCol
            Else
                Authlock = False
                If Not Me.ListLocked Then
                    bndr = _BorderFillBlend
                    fore = Me.ForeColor
                    AuxFore = _AuxForeColor
                    Aux2Fore = _Aux2ForeColor
                    Shad = _TextShadow
                    DefaultFillType = FillType
                Else
                    bndr = _DisBorderFillBlend
                    fore = Me.ForeColor
                    AuxFore = _AuxForeColor
                    Aux2Fore = _Aux2ForeColor
                    Shad = _TextShadow
                    DefaultFillType = FillType
                End If
            End If

        Else
            bndr = _DisBorderFillBlend
            fore = _DisabledTextCol
            AuxFore = _DisabledTextCol
            Aux2Fore = _DisabledTextCol

            Shad = GroupColors.GrayTheColor(_TextShadow)
            Grayed = GroupColors.DimTheColorByFactor(_HL_LineColor, 30)

        End If

        ' With a border, the rectangle stops one pixel short of the control's right and bottom
        ' edges so the inset pen stays inside the drawn pixels.
        If BorderShow And BorderWidth > 0 Then
            ButtonArea = daltaRa.Controls.AdjustRect(New RectangleF(0, 0, Me.Size.Width - 1, Me.Size.Height - 1), Me.Padding)


        Else
            ButtonArea = daltaRa.Controls.AdjustRect(New RectangleF(0, 0, Me.Size.Width, Me.Size.Height), Me.Padding)

        End If

        Dim pth As Drawing2D.GraphicsPath
        pth = Me.GetPath()

        ' A skipped button is always filled solid. GetFill returns Transparent for it unless it is
        ' pressed or highlighted, so only the marker and the darker border show.
        If SkipStatus = eSkip.Skipped Then
            DefaultFillType = eFillType.Solid
        End If

        ' With a BackgroundImage set, both the fill and the skip marker are left out.
        If Me.BackgroundImage Is Nothing Then

            Select Case DefaultFillType
                Case eFillType.Solid
                    ' Solid Color Fill
                    Using b As New SolidBrush(GetFill())
                        e.Graphics.FillPath(b, pth)
                    End Using
                Case eFillType.GradientPath
                    ' CenterPoint is converted from a fraction into pixels, while FocusScales is
                    ' passed through unchanged as a fraction.
                    Using b As New Drawing2D.PathGradientBrush(pth)
                        Dim ColorBlnd As New Drawing2D.ColorBlend

                        ' ColorBlend needs exactly one position per colour, starting at 0 and
                        ' ending at 1, or setting InterpolationColors throws. The highlight and
                        ' disabled colour arrays are paired with ColorFillBlend.iPoint, so
                        ' HLColorClick must have as many colours as ColorFillBlend has positions.
                        ColorBlnd.Colors = GetFillBlend()
                        ColorBlnd.Positions = Me.ColorFillBlend.iPoint
                        b.FocusScales = Me.FocalPoints.FocusScales
                        b.CenterPoint = New PointF(Me.Width * Me.FocalPoints.CenterPoint.X, Me.Height * Me.FocalPoints.CenterPoint.Y)
                        b.InterpolationColors = ColorBlnd
                        e.Graphics.FillPath(b, pth)
                    End Using
                Case eFillType.GradientLinear
                    Using b As New System.Drawing.Drawing2D.LinearGradientBrush(Me.ButtonArea, Color.White, Color.White, Me.FillTypeLinear)
                        Dim ColorBlnd As New Drawing2D.ColorBlend
                        ' The flag band only applies to linear gradients. Solid and path fills
                        ' ignore ShowFlagColor.
                        If ShowFlagColor = True Then
                            ' setFillBlend always returns four colours. With ShowFlagColor on,
                            ' ColorFillBlend.iPoint must hold four positions to match.
                            ColorBlnd.Colors = setFillBlend().Colors
                        Else
                            ColorBlnd.Colors = GetFillBlend()
                        End If
                        ColorBlnd.Positions = Me.ColorFillBlend.iPoint
                        b.InterpolationColors = ColorBlnd
                        e.Graphics.FillPath(b, pth)
                    End Using
            End Select


            Try
                If _SkipStatus = eSkip.CanSkip Then
                    Dim graphPath As New System.Drawing.Drawing2D.GraphicsPath
                    ' The marker is a right-pointing triangle. CanSkipLocation is its lower-left
                    ' corner. Location (5,20) with size 10 gives points (5,20), (15,15) and
                    ' (5,10).
                    Dim pointGraph() As PointF = {New PointF(CSng(_CanSkipLocation.X), CSng(_CanSkipLocation.Y)),
                                                   New PointF(CSng(_CanSkipLocation.X + _CanSkipSize), CSng(_CanSkipLocation.Y - _CanSkipSize / 2)),
                                                   New PointF(CSng(_CanSkipLocation.X), CSng(_CanSkipLocation.Y - _CanSkipSize))}
                    graphPath.AddPolygon(pointGraph)

                    Using b As New SolidBrush(_SkipGraphicColor)
                        e.Graphics.FillPath(b, graphPath)
                    End Using
                    graphPath.Dispose()
                ElseIf _SkipStatus = eSkip.Skipped Then
                    Dim graphPath As New System.Drawing.Drawing2D.GraphicsPath
                    Dim pointGraph() As PointF = {New PointF(CSng(_CanSkipLocation.X), CSng(_CanSkipLocation.Y)),
                                                   New PointF(CSng(_CanSkipLocation.X + _CanSkipSize), CSng(_CanSkipLocation.Y - _CanSkipSize / 2)),
                                                   New PointF(CSng(_CanSkipLocation.X), CSng(_CanSkipLocation.Y - _CanSkipSize))}
                    graphPath.AddPolygon(pointGraph)

                    Using b As New SolidBrush(_SkipGraphicColor)
                        e.Graphics.FillPath(b, graphPath)
                    End Using
                    graphPath.Dispose()
                    'change border of 
                    bndr = New DaltaraControlClass(New Color() {Color.DarkGray, Color.DarkGray}, New Single() {0, 1})
                End If

            Catch exc As Exception
                Dim s As String = exc.Message
                'it is possible that the dimention of the skip graphoc may be off
                'skip if this is the case.
            End Try
        End If

        If BorderShow And BorderWidth > 0 Then
            Using b As New System.Drawing.Drawing2D.LinearGradientBrush(Me.ButtonArea, Color.White, Color.White, BorderShadeType)
                Dim ColorBlnd As New Drawing2D.ColorBlend
                ColorBlnd.Colors = bndr.iColor
                ColorBlnd.Positions = bndr.iPoint
                b.InterpolationColors = ColorBlnd
                pn1 = New Pen(b, _BorderWidth)
                ' Inset keeps the whole border width inside the path, so a wider border grows
                ' inward.
                pn1.Alignment = Drawing2D.PenAlignment.Inset
            End Using
            e.Graphics.DrawPath(pn1, pth)
            pn1.Dispose()

        End If

        ' HL_VLineGap is always the horizontal inset and HL_HLineGap the vertical one. Each line
        ' is also shifted by half its width, so the rounded caps stay inside the gap. The sums are
        ' rounded to even when converted to Point. Width 4 and both gaps 10 on a 90x60 button give
        ' a top line from (10,12) to (80,12) and a bottom line from (10,48) to (80,48).
        If Me.HL_LineWidth > 0 Then
            Dim pt1, pt2 As Point

            Dim lnOffset As Integer = HL_VLineGap
            Dim lnOffset2 As Integer = HL_HLineGap

            Using pen As New Pen(HL_LineColor, HL_LineWidth)
                pen.StartCap = System.Drawing.Drawing2D.LineCap.Round
                pen.EndCap = System.Drawing.Drawing2D.LineCap.Round


                If HL_Linepos = Line_Pos.TopAndBottom Or HL_Linepos = Line_Pos.Top Then
                    pt1 = New Point(lnOffset, lnOffset2 + HL_LineWidth / 2)
                    pt2 = New Point(Me.Width - lnOffset, lnOffset2 + (Me.HL_LineWidth / 2))
                    e.Graphics.DrawLine(pen, pt1, pt2)
                End If
                If HL_Linepos = Line_Pos.TopAndBottom Or HL_Linepos = Line_Pos.Bottom Then
                    pt1 = New Point(lnOffset, (Me.Height - lnOffset2) - (HL_LineWidth / 2))
                    pt2 = New Point(Me.Width - lnOffset, (Me.Height - lnOffset2) - (Me.HL_LineWidth / 2))
                    e.Graphics.DrawLine(pen, pt1, pt2)
                End If
                If HL_Linepos = Line_Pos.LeftAndRight Or HL_Linepos = Line_Pos.Left Then
                    pt1 = New Point(lnOffset + (HL_LineWidth / 2), lnOffset2)
                    pt2 = New Point(lnOffset + (HL_LineWidth / 2), Me.Height - lnOffset2)
                    e.Graphics.DrawLine(pen, pt1, pt2)
                End If
                If HL_Linepos = Line_Pos.LeftAndRight Or HL_Linepos = Line_Pos.Right Then
                    pt1 = New Point(Me.Width - lnOffset - (HL_LineWidth / 2), lnOffset2)
                    pt2 = New Point(Me.Width - lnOffset - (HL_LineWidth / 2), Me.Height - lnOffset2)
                    e.Graphics.DrawLine(pen, pt1, pt2)
                End If
            End Using
        End If
        ' The link line uses HL_LineColor. It runs through the padding strip from the button edge
        ' out to the control edge.
        If Me.LinkLineShow And Me.LinkLineDirection <> ButtonDirection.None Then
            If Me.LinkLineWidth > 0 Then
                Dim ptst As Point
                Dim pted As Point

                Using pen As New Pen(HL_LineColor, LinkLineWidth)
                    Select Case Me.LinkLineDirection
                        Case ButtonDirection.Down
                            ptst = New Point(Me.Width / 2, (Me.Height) - Me.Padding.Bottom)
                            pted = New Point(Me.Width / 2, Me.Height)
                            e.Graphics.DrawLine(pen, ptst, pted)
                        Case ButtonDirection.Up
                            ptst = New Point(Me.Width / 2, Me.Padding.Top)
                            pted = New Point(Me.Width / 2, 0)
                            e.Graphics.DrawLine(pen, ptst, pted)
                        Case ButtonDirection.Left
                            ptst = New Point(Me.Padding.Left, Me.Size.Height / 2)
                            pted = New Point(0, Me.Size.Height / 2)
                            e.Graphics.DrawLine(pen, ptst, pted)
                        Case ButtonDirection.Right
                            ptst = New Point((Me.Width - Me.Padding.Right) - 2, Me.Height / 2)
                            pted = New Point(Me.Width, Me.Height / 2)
                            e.Graphics.DrawLine(pen, ptst, pted)
                    End Select
                End Using

            End If
        End If

        ' This lays out TextArea, TextArea2 and TextArea3. It must run before the font fitting and
        ' the DrawString calls below, which read those areas.
        SetImageAndText(e.Graphics)

        pth.Dispose()


        'auto size font and redraw text

        'test for text change

        If _textChanged And Not _minFontSize = -1 And Not _maxFontSize = -1 Then
            ' A font is refitted only after its text changed and while both range bounds differ
            ' from -1. A text set with no range keeps its changed flag. The new font is used by
            ' the DrawString calls further down in this same paint.
            Dim newSize As Integer = SysTools.FontSize_ToFit(Me, TextMargin, Text, _minFontSize, _maxFontSize, TextArea.Width - TextMargin.Horizontal, -1)
            Me.Font = eFont.Font(Me.Font.Name, newSize, Me.Font.Style)
            _textChanged = False
        End If
        If _auxTextChanged And Not _minAuxFontSize = -1 And Not _maxAuxFontSize = -1 Then
            Dim newSize As Integer = SysTools.FontSize_ToFit(Me, AuxTextMargin, AuxText, _minAuxFontSize, _maxAuxFontSize, TextArea2.Width - AuxTextMargin.Horizontal, -1)
            Me.AuxFont = eFont.Font(Me.AuxFont.Name, newSize, Me.AuxFont.Style)
            _auxTextChanged = False
        End If
        If _aux2TextChanged And Not _minAux2FontSize = -1 And Not _maxAux2FontSize = -1 Then
            Dim newSize As Integer = SysTools.FontSize_ToFit(Me, Aux2TextMargin, Aux2Text, _minAux2FontSize, _maxAux2FontSize, TextArea3.Width - Aux2TextMargin.Horizontal, -1)
            Me.Aux2Font = eFont.Font(Me.Aux2Font.Name, newSize, Me.Aux2Font.Style)
            _aux2TextChanged = False
        End If


        If TextShadowShow Then
            ' The shadow is drawn one pixel down and right before the main text, so the text lands
            ' on top. The area is moved back so the text itself is not shifted.
            Using shadBrush As New SolidBrush(Shad)
                TextArea.Offset(1, 1)
                e.Graphics.DrawString(Text, Font, shadBrush, TextArea, daltaRa.Controls.GetStringFormat(TextAlign))
                TextArea.Offset(-1, -1)
                TextArea2.Offset(1, 1)
                e.Graphics.DrawString(AuxText, AuxFont, shadBrush, TextArea2, daltaRa.Controls.GetStringFormat(AuxTextAlign))
                TextArea2.Offset(-1, -1)

                If Not Aux2Hide Then
                    TextArea3.Offset(1, 1)
                    e.Graphics.DrawString(Aux2Text, Aux2Font, shadBrush, TextArea3, daltaRa.Controls.GetStringFormat(Aux2TextAlign))
                    TextArea3.Offset(-1, -1)
                End If
            End Using
        End If

        ' The authority warning line depends only on authority and AuthShowWarn, not on Enabled or
        ' AuthDisabled.
        If (Not Data.Authority.IsAuthorised(AuthTask)) And (AuthShowWarn = True) Then
            Using pp = New Pen(Skin.ButAuthority.lineColor, Skin.ButAuthority.lineWidth)
                Dim pts As WarnDisplay.WarnPos = WarnDisplay.GetWarnPos(Me)
                Dim ptst As Point = pts.p1
                Dim pted As Point = pts.p2
                pp.StartCap = Skin.ButAuthority.startCap
                pp.EndCap = Skin.ButAuthority.endCap
                e.Graphics.DrawLine(pp, ptst, pted)
            End Using
        End If


        ' Button and Panel draw only the main text. Task hides Aux2 when Aux2Hide is set. Vars
        ' never draws Aux2. VarsHeader and both TriText styles draw all three texts whatever
        ' Aux2Hide says.
        Using foreBrush As New SolidBrush(fore), auxBrush As New SolidBrush(AuxFore), aux2Brush As New SolidBrush(Aux2Fore)
            If _Style = eStyle.Button Or _Style = eStyle.Panel Then ' Button and panel Only--we accept that offset cannot be used
                e.Graphics.DrawString(Text, Font, foreBrush, TextArea, daltaRa.Controls.GetStringFormat(TextAlign))

            ElseIf _Style = eStyle.Task Then 'Task has a secondary text item
                e.Graphics.DrawString(Text, Font, foreBrush, TextArea, daltaRa.Controls.GetStringFormat(TextAlign))
                e.Graphics.DrawString(AuxText, AuxFont, auxBrush, TextArea2, daltaRa.Controls.GetStringFormat(AuxTextAlign))
                If Not Aux2Hide Then

                    e.Graphics.DrawString(Aux2Text, Aux2Font, aux2Brush, TextArea3, daltaRa.Controls.GetStringFormat(Aux2TextAlign))
                End If


            ElseIf _Style = eStyle.Vars Then
                e.Graphics.DrawString(Text, Font, foreBrush, TextArea, daltaRa.Controls.GetStringFormat(TextAlign))

                e.Graphics.DrawString(AuxText, AuxFont, auxBrush, TextArea2, daltaRa.Controls.GetStringFormat(AuxTextAlign))

            ElseIf _Style = eStyle.VarsHeader Then
                e.Graphics.DrawString(Text, Font, foreBrush, TextArea, daltaRa.Controls.GetStringFormat(TextAlign))

                e.Graphics.DrawString(AuxText, AuxFont, auxBrush, TextArea2, daltaRa.Controls.GetStringFormat(AuxTextAlign))
                e.Graphics.DrawString(Aux2Text, Aux2Font, aux2Brush, TextArea3, daltaRa.Controls.GetStringFormat(Aux2TextAlign))

            ElseIf _Style = eStyle.TriText Or _Style = eStyle.TriTextDeckGroupConfirmation Then
                e.Graphics.DrawString(Text, Font, foreBrush, TextArea, daltaRa.Controls.GetStringFormat(TextAlign))
                e.Graphics.DrawString(AuxText, AuxFont, auxBrush, TextArea2, daltaRa.Controls.GetStringFormat(AuxTextAlign))
                e.Graphics.DrawString(Aux2Text, Aux2Font, aux2Brush, TextArea3, daltaRa.Controls.GetStringFormat(Aux2TextAlign))

            End If
        End Using

    End Sub

#End Region 'OnPaint


    ''' <summary>
    ''' ButtonArea is fixed in OnPaint, so this path uses the size from the last paint. An
    ''' eShape.ListPanel shape, or any shape not listed, returns an empty path. That path gets no
    ''' fill and no border, and every IsVisible hit test on it fails.
    ''' </summary>
    Private Function GetPath() As Drawing2D.GraphicsPath 'Get the path of the clickable
        'region of the button

        Dim pth As New Drawing2D.GraphicsPath


        Select Case _Shape
            Case eShape.Ellipse
                pth.AddEllipse(Me.ButtonArea)
            Case eShape.Rectangle
                pth.Dispose()
                pth = daltaRa.Controls.GetRoundedRectPath(Me.ButtonArea, Me.Corners, True)
            Case Else

        End Select

        Return pth

    End Function


    ''' <summary>
    ''' A right-angled triangle with its right angle sn(5) in from the right and bottom edges. The
    ''' base is sn(25) long and the height sn(10). It uses the ButtonArea size but not its offset.
    ''' </summary>
    Public Function CreateCornerFill() As Drawing2D.GraphicsPath

        Dim pth As New Drawing2D.GraphicsPath

        Dim x0 As Integer = SysTools.sn(5)
        Dim y0 As Integer = SysTools.sn(5)


        Dim width As Integer
        Dim height As Integer

        Dim y2 As Integer

        Dim x3 As Integer = SysTools.sn(25)
        Dim y3 As Integer = SysTools.sn(10)


        width = CInt(Me.ButtonArea.Width)
        height = CInt(Me.ButtonArea.Height)

        y2 = height - y0

        Dim p1 As New Point(width - x0 - x3, y2)
        Dim p2 As New Point(width - x0, y2)
        Dim p3 As New Point(width - x0, y2 - y3)

        With pth

            .AddLine(p1, p2)

            .AddLine(p2, p3)

            .AddLine(p3, p1)

            .CloseFigure()

        End With
        Return pth

    End Function

    ''' <summary>
    ''' An ellipse sn(10) across whose top-left corner is sn(13) from the right and bottom edges, so
    ''' it ends sn(3) inside them.
    ''' </summary>
    Public Function CreateCornerFill_A() As Drawing2D.GraphicsPath

        Dim pth As New Drawing2D.GraphicsPath

        Dim x0 As Integer = SysTools.sn(13)
        Dim y0 As Integer = SysTools.sn(13)

        Dim x2 As Integer
        Dim y2 As Integer

        Dim x3 As Integer = SysTools.sn(10)
        Dim y3 As Integer = SysTools.sn(10)


        x2 = CInt(Me.ButtonArea.Width)
        y2 = CInt(Me.ButtonArea.Height)


        With pth
            .AddEllipse(x2 - x0, y2 - y0, x3, y3)

        End With
        Return pth

    End Function

    Private Sub SetImageAndText(ByVal g As Graphics)


        PressedOffset = 0
        ' PressedOffset shifts every text area, and the image point, one pixel down while
        ' MouseDrawState is Down.
        If MouseDrawState = eMouseDrawState.Down Then PressedOffset = 1

        If Not Image Is Nothing Then
            ImageSizeUse = ImageSize

        Else
            ImageSizeUse = New Size(0, 0) ' For alignment purposes
        End If

        If _Style = eStyle.Button Or _Style = eStyle.Panel Then 'for the button style
            'Text area is the whole area minus padding
            TextArea = daltaRa.Controls.AdjustRect(ButtonArea, _TextMargin)
            'Image size is the whole area--alignment is controlled by imagealign
            ImageArea = Me.ButtonArea
            TextArea.Y += PressedOffset 'vertical offset


            Imagept = daltaRa.Controls.ImageLocation(daltaRa.Controls.GetStringFormat(ImageAlign), ButtonArea.Size, ImageSizeUse)
            Imagept.X += ButtonArea.X
            Imagept.Y += PressedOffset
        Else 'task types

            Dim w As Integer
            Dim h As Integer
            Dim szf As SizeF

            If _Style = eStyle.Task Then 'Auxtext and auxtext2 similar
                ' Task layout: main text top left, aux text in the bottom AuxSpacePercent of the
                ' height, Aux2 in a right-hand column of Aux2SpacePercent of the width. On a
                ' 200x60 area with shares 30 and 25 and margins of 2, w = 50 and h = 18. Main text
                ' gets padding (2, 2, 52, 20). Aux text gets (2, 44, 52, 2). Aux2 gets (152, 2, 2,
                ' 2).
                If Me.Aux2SpacePercent >= 0 Then

                    w = CInt(ButtonArea.Width * _Aux2SpacePercent)
                    h = CInt(ButtonArea.Height * _AuxSpacePercent)

                    With _TextMargin
                        szf = g.MeasureString(Text, Font)

                        TextArea = daltaRa.Controls.AdjustRect(ButtonArea, New Padding(.Left, .Top, .Right + w, h + .Bottom))

                        ' Widens the main text area by 30% after the margins are applied, so a 120
                        ' px area becomes 156 px.
                        If isSelBut = True Then 'special case to set length of rectangle
                            TextArea.Width = TextArea.Width * 1.3
                        End If

                        TextArea.Y += PressedOffset

                        h = CInt(ButtonArea.Height - ButtonArea.Height * _AuxSpacePercent)


                    End With


                    With _AuxTextMargin
                        szf = g.MeasureString(AuxText, AuxFont)

                        TextArea2 = daltaRa.Controls.AdjustRect(ButtonArea, New Padding(.Left, h + .Top, .Right + w, .Bottom))
                        TextArea2.Y += PressedOffset
                        If Not Aux2Hide Then
                            With _Aux2TextMargin
                                w = CInt(ButtonArea.Width - ButtonArea.Width * _Aux2SpacePercent)
                                szf = g.MeasureString(Aux2Text, Aux2Font)

                                TextArea3 = daltaRa.Controls.AdjustRect(ButtonArea, New Padding(.Left + w, .Top, .Right, .Bottom))

                                TextArea3.Y += PressedOffset
                            End With
                        End If
                    End With
                Else
                    w = CInt(ButtonArea.Width * _Aux2SpacePercent)
                    h = CInt(ButtonArea.Height * _AuxSpacePercent)

                    With _TextMargin
                        szf = g.MeasureString(Text, Font)

                        TextArea = daltaRa.Controls.AdjustRect(ButtonArea, New Padding(w + .Left, .Top, .Right, h + .Bottom))

                        TextArea.Y += PressedOffset

                        h = CInt(ButtonArea.Height - ButtonArea.Height * _AuxSpacePercent)


                    End With


                    With _AuxTextMargin
                        szf = g.MeasureString(AuxText, AuxFont)

                        TextArea2 = daltaRa.Controls.AdjustRect(ButtonArea, New Padding(w + .Left, h + .Top, .Right, .Bottom))
                        TextArea2.Y += PressedOffset
                        If Not Aux2Hide Then
                            With _Aux2TextMargin
                                w = CInt(ButtonArea.Width - ButtonArea.Width * _Aux2SpacePercent)
                                szf = g.MeasureString(Aux2Text, Aux2Font)

                                TextArea3 = daltaRa.Controls.AdjustRect(ButtonArea, New Padding(.Left, .Top, w + .Right, .Bottom))

                                TextArea3.Y += PressedOffset
                            End With
                        End If
                    End With
                End If


            ElseIf _Style = eStyle.Vars Then
                ' Vars layout: main text on the left, aux text in the right-hand AuxSpacePercent
                ' of the width. Width 200 with share 40 gives w = 80. That means right padding 82
                ' for the main text and left padding 122 for the aux text.
                w = CInt(ButtonArea.Width * _AuxSpacePercent)
                With _TextMargin
                    szf = g.MeasureString(Text, Font)

                    TextArea = daltaRa.Controls.AdjustRect(ButtonArea, New Padding(.Left, .Top, w + .Right, .Bottom))
                    TextArea.Y += PressedOffset

                End With

                w = CInt(ButtonArea.Width -
                ButtonArea.Width * _AuxSpacePercent)
                With _AuxTextMargin
                    szf = g.MeasureString(AuxText, AuxFont)

                    TextArea2 = daltaRa.Controls.AdjustRect(ButtonArea, New Padding(w + .Left, .Top, .Right, .Bottom))
                    TextArea2.Y += PressedOffset

                End With


            ElseIf _Style = eStyle.VarsHeader Then
                w = CInt(ButtonArea.Width * _AuxSpacePercent)
                With _TextMargin
                    szf = g.MeasureString(Text, Font)

                    TextArea = daltaRa.Controls.AdjustRect(ButtonArea, New Padding(.Left, .Top, w + .Right, .Bottom))
                    TextArea.Y += PressedOffset

                End With

                w = CInt(ButtonArea.Width -
                ButtonArea.Width * _Aux2SpacePercent)
                With _Aux2TextMargin
                    szf = g.MeasureString(Aux2Text, Aux2Font)

                    TextArea3 = daltaRa.Controls.AdjustRect(ButtonArea, New Padding(w + .Left, .Top, .Right, .Bottom))
                    TextArea3.Y += PressedOffset

                End With

                ' VarsHeader puts the aux text between the right edge of the main area and
                ' TextArea3.Left.
                With _AuxTextMargin
                    szf = g.MeasureString(AuxText, AuxFont)
                    TextArea2 = daltaRa.Controls.AdjustRect(ButtonArea,
                                                                         New Padding(CInt(TextArea.Right) + .Left, .Top,
                                                                                     CInt(ButtonArea.Right - TextArea3.Left) + .Right, .Bottom))

                    TextArea2.Y += PressedOffset


                End With

            ElseIf _Style = eStyle.TriText Then

                ' TriText stacks three rows. The main row leaves both shares of the height free at
                ' the bottom. The aux row ends h2 above the bottom, and Aux2 fills the rest.
                ' Height 90 with shares 30 and 20 gives h = 45 and h2 = 18.
                h = CInt(ButtonArea.Height * (_AuxSpacePercent + _Aux2SpacePercent))
                Dim h2 As Integer = CInt(ButtonArea.Height * _Aux2SpacePercent)

                With _TextMargin
                    szf = g.MeasureString(Text, Font)

                    TextArea = daltaRa.Controls.AdjustRect(ButtonArea, New Padding(.Left, .Top, .Right, h + .Bottom))
                    TextArea.Y += PressedOffset

                End With

                With _AuxTextMargin
                    szf = g.MeasureString(AuxText, AuxFont)

                    TextArea2 = daltaRa.Controls.AdjustRect(ButtonArea, New Padding(.Left,
                                                                                          CInt(
                                                                                              TextArea.Top + TextArea.Height +
                                                                                              .Top), .Right, h2 + .Bottom))
                    TextArea2.Y += PressedOffset

                End With

                With _Aux2TextMargin
                    szf = g.MeasureString(AuxText, AuxFont)

                    TextArea3 = daltaRa.Controls.AdjustRect(ButtonArea, New Padding(.Left,
                                                                                             CInt(
                                                                                                 TextArea2.Top +
                                                                                                 TextArea2.Height + .Top), .Right,
                                                                                             .Bottom))
                    TextArea3.Y += PressedOffset

                End With

            ElseIf _Style = eStyle.TriTextDeckGroupConfirmation Then
                h = CInt(ButtonArea.Height * (_AuxSpacePercent + _Aux2SpacePercent))
                Dim h2 As Integer = CInt(ButtonArea.Height * _Aux2SpacePercent)

                With _TextMargin

                    TextArea = daltaRa.Controls.AdjustRect(ButtonArea, New Padding(.Left, .Top, .Right, h + .Bottom))

                    ' The main row of this style is pushed down by sn("15") on top of the pressed
                    ' offset.
                    TextArea.Y += sn("15")
                    TextArea.Y += PressedOffset

                End With


                With _AuxTextMargin
                    TextArea2 = daltaRa.Controls.AdjustRect(ButtonArea, New Padding(.Left,
                                                                                          CInt(
                                                                                              TextArea.Top + TextArea.Height +
                                                                                              .Top), .Right, h2 + .Bottom))
                    TextArea2.Y += PressedOffset

                End With


                With _Aux2TextMargin
                    TextArea3 = daltaRa.Controls.AdjustRect(ButtonArea, New Padding(.Left,
                                                                                             CInt(TextArea2.Top + TextArea2.Height + .Top), .Right,
                                                                                             .Bottom))
                    TextArea3.Y += PressedOffset
                End With
            End If

        End If

    End Sub


    ''' <summary>
    ''' _ClickColorBlend and _DisabledBlend are only filled here, from ColorFillBlend, element by
    ''' element, so they keep its length. The setters for ColorFillBlend, BorderFillBlend,
    ''' DisBorderFillBlend, DisColorFillSolid and the two dim factors call this. GetFillBlend also
    ''' calls it for a disabled button if it has not yet run.
    ''' </summary>
    Private Sub UpdateDimBlends() 'dim the button by dimfactor
        _ClickColorBlend = DirectCast(_ColorFillBlend.iColor.Clone, Drawing.Color())
        _DisabledBlend = DirectCast(_ColorFillBlend.iColor.Clone, Drawing.Color())

        For x As Integer = 0 To _ColorFillBlend.iColor.Length - 1
            Dim nw As Color
            nw = _ColorFillBlend.iColor(x)
            _ClickColorBlend(x) = GroupColors.DimTheColorByFactor(nw, _DimFactorClick)
            _DisabledBlend(x) = GroupColors.GrayTheColor(nw)
        Next
    End Sub
    ''' <summary>
    ''' Runs from the ColorFillSolid and dim-factor setters and from setFillBlend. Until one of
    ''' these runs, the three cached colours stay at their default value.
    ''' </summary>
    Private Sub UpdateDimColors() 'dim the button by dimfactor
        _HoverColorSolid = GroupColors.DimTheColorByFactor(_ColorFillSolid, _DimFactorHover)
        _ClickColorSolid = GroupColors.DimTheColorByFactor(_ColorFillSolid, _DimFactorClick)
        _DisabledSolid = GroupColors.GrayTheColor(_ColorFillSolid)

    End Sub

    Private Function GetFillBlend() As Color()
        If Enabled Then
            ' A pressed or highlighted button uses the HLColorClick gradient. A disabled one uses
            ' the grey copy of ColorFillBlend made by UpdateDimBlends.
            If MouseDrawState = eMouseDrawState.Down Or _HLState Then
                Return _HLColorCLick.iColor
            Else
                Return _ColorFillBlend.iColor
            End If
        Else
            If _DisabledBlend Is Nothing Then UpdateDimBlends()
            Return _DisabledBlend
        End If
    End Function


    ''' <summary>
    ''' Builds a four-stop band: fill colour on the first two stops, flag colour on the last two. A
    ''' Transparent FlagColor repeats the fill colour, so the band reads as one plain colour.
    ''' </summary>
    Private Function setFillBlend() As Drawing2D.ColorBlend
        Dim cb As New Drawing2D.ColorBlend
        Dim flgColor As Color = FlagColor

        If Enabled Then
            If MouseDrawState = eMouseDrawState.Down Or _HLState Then
                If FlagColor = Color.Transparent Then flgColor = HLColorClickSolid
                cb.Colors = {HLColorClickSolid, HLColorClickSolid, flgColor, flgColor}
            Else
                If FlagColor = Color.Transparent Then flgColor = ColorFillSolid
                cb.Colors = {ColorFillSolid, ColorFillSolid, flgColor, flgColor}
            End If
        Else
            ' The disabled solid is recomputed here because GetFill and this method read
            ' _DisabledSolid, and only UpdateDimColors sets it.
            UpdateDimColors()
            If FlagColor = Color.Transparent Then
                cb.Colors = {_DisabledSolid, _DisabledSolid, _DisabledSolid, _DisabledSolid}
            Else
                cb.Colors = {_DisabledSolid, _DisabledSolid, Skin.DarkGray, Skin.DarkGray}
            End If
        End If
        Return cb
    End Function

    Private Function GetFill() As Color
        If Enabled Then
            ' Press or highlight wins over Skipped, so a pressed skipped button is still filled.
            If MouseDrawState = eMouseDrawState.Down Or _HLState Then
                Return _HLColorCLickSolid
            ElseIf _SkipStatus = eSkip.Skipped Then 'do not fill it in
                Return Color.Transparent
            Else
                Return _ColorFillSolid
            End If
        Else
            Return _DisabledSolid
        End If
    End Function

#Region " Path Functions "


    Private Function GetListPanelPath(ByVal BaseRect As RectangleF) As Drawing2D.GraphicsPath 'function to get the path of the clicakble region of the list panel


        Dim pth As New Drawing2D.GraphicsPath

        Dim sh As Integer = 0
        Dim st As Integer = 0

        Dim shape_Height As Integer
        Dim shape_Width As Integer

        Dim shape_start_Y As Integer
        Dim shape_start_X As Integer
        If Me.Style <> eStyle.Panel Then
            If Me.BorderWidth Mod 2 = 0 Then

                shape_start_X = 0
                shape_start_Y = shape_start_Y
                shape_Width = CInt(BaseRect.Width)
                shape_Height = CInt(BaseRect.Height)

            Else
                shape_start_X = 0
                shape_start_Y = 0
                shape_Width = CInt(BaseRect.Width)
                shape_Height = CInt(BaseRect.Height)
            End If
        Else
            shape_start_X = 0
            shape_start_Y = 0
            shape_Width = CInt(BaseRect.Width)
            shape_Height = CInt(BaseRect.Height)
        End If

        Dim btm_Right_Offset As Integer
        Dim btm_Left_Offset As Integer

        Dim corns As CornersProperty

        corns = daltaRa.Controls.CheckCorners(Me.Corners, BaseRect, True)

        With pth
            btm_Right_Offset = corns.LowerRight
            btm_Left_Offset = corns.LowerLeft
            .AddLine(shape_start_X + shape_Width - btm_Right_Offset,
                                   shape_start_Y + shape_Height,
                                   shape_start_X + btm_Left_Offset,
                                   shape_start_Y + shape_Height)


            'draw bottom left corner
            If btm_Left_Offset > 0 Then
                ' AddArc takes the bounding box, so a corner radius of 6 becomes a 12x12 box.
                btm_Left_Offset = btm_Left_Offset * 2
                .AddArc(shape_start_X,
                                     shape_start_Y + shape_Height - btm_Left_Offset,
                                     btm_Left_Offset,
                                     btm_Left_Offset,
                                     90, 90)
            End If

            btm_Left_Offset = corns.LowerLeft
            Dim top_Left_Offset As Integer = corns.UpperLeft

            .AddLine(shape_start_X,
                                   shape_start_Y + shape_Height - btm_Left_Offset,
                                   shape_start_X,
                                   shape_start_Y + top_Left_Offset)

            'draw top left corner
            If top_Left_Offset > 0 Then
                top_Left_Offset = top_Left_Offset * 2
                .AddArc(shape_start_X,
                                     shape_start_Y,
                                     top_Left_Offset, top_Left_Offset, 180, 90)
            End If

            Dim top_Right_Offset As Integer = corns.UpperRight
            top_Left_Offset = corns.UpperLeft

            .AddLine(shape_start_X + top_Left_Offset,
                                   shape_start_Y,
                                   shape_start_X + shape_Width - top_Right_Offset,
                                   shape_start_Y)
        End With

        Return pth
    End Function

#End Region 'Path Functions


    ''' <summary>
    ''' Raises ButCLick with Nothing for the mouse args. There is no lock or authority check here
    ''' and no audit entry.
    ''' </summary>
    Public Sub PerformClick()


        Invalidate(Rectangle.Round(ButtonArea))


        RaiseEvent ButCLick(Me, Nothing)

    End Sub

#Region " Mouse Events "

    Private Sub Button_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDoubleClick

        If Me.Locked Or (Me.CanLock And ActiveSession.User.IsLocked) Then
            SysAudit.WriteAuditButton(AppGlobals.MyActiveForm & vbTab & " Button Locked: " & vbTab & Me.Text)
            Exit Sub
        End If

        If Not Data.Authority.IsAuthorised(AuthTask) Then Exit Sub

        If Me.HLStyle <> eHLStyle.List Then Exit Sub
        ActiveSession.SetNextLogoff(401)


        If Me.Locked Or _ListLocked Or Me.Authlock Then Exit Sub

        TempDat = AppGlobals.MyActiveForm & vbTab & " Button Press: " & vbTab & Me.Text & vbTab & "( ButDoubleClick Event)"

        SysAudit.WriteAuditButton(TempDat)


        ' The audit line above is written before this hit test, so a double click outside the path
        ' is still logged. It does not raise ButDoubleCLick.
        Using hitPath As Drawing2D.GraphicsPath = GetPath()
            If hitPath.IsVisible(e.X, e.Y) Then

                RaiseEvent ButDoubleCLick(Me, e)

            End If
        End Using


    End Sub


    Private Sub Button_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDown

        ' A press arriving while still in Move or Down means the previous release was never
        ' handled, so that state is dropped.
        If MouseDrawState = eMouseDrawState.Move Or MouseDrawState = eMouseDrawState.Down Then
            'phantom mouse drawing state found, set to none
            MouseDrawState = eMouseDrawState.None
        End If

        ' The lock check comes before SetNextLogoff, so presses on a locked button do not extend
        ' the session.
        If Me.Locked Or (Me.CanLock And ActiveSession.User.IsLocked) Then
            SysAudit.WriteAuditButton(AppGlobals.MyActiveForm & vbTab & " Button Locked: " & vbTab & Me.Text)
            Exit Sub
        End If

        ActiveSession.SetNextLogoff(402)
        TempDat = AppGlobals.MyActiveForm & vbTab & " Button Press: " & vbTab & Me.Text
        If Help_ButMode Then Exit Sub
        DoublePressed = False
        Me.Focus()

        If e.Clicks = 2 Then

            DoublePressed = True

        Else

            Dim flg As Boolean
            ' An ellipse skips the hit test and counts any press inside the control. Other shapes
            ' must pass GetPath().IsVisible, which fails for an empty ListPanel path.
            If Shape = eShape.Ellipse Then
                flg = True
            Else
                Using hitPath As Drawing2D.GraphicsPath = GetPath()
                    If hitPath.IsVisible(e.X, e.Y) Then
                        flg = True

                    Else
                        flg = False
                    End If
                End Using

            End If

            ' ButPressed is set even when the press misses the path. MouseUp only acts while it is
            ' set, and clears it at the end.
            ButPressed = True
            If flg Then
                MouseDrawState = eMouseDrawState.Selected

                StartYVal = e.Y
                StartXVal = e.X
                ' Authority only gates the events raised here. MouseDrawState is already Selected,
                ' so a drag can still become a gesture in MouseMove.
                If Data.Authority.IsAuthorised(AuthTask) Then
                    RaiseEvent ButMouseDown(Me, e)

                    TempDat = TempDat & vbTab & " (Set List scroll start)"

                    If _HLStyle = eHLStyle.Normal Then  'This mode is used for buttons                   ' to do a visible highlight effect on only one button
                        _HLState = True
                        Invalidate(Rectangle.Round(ButtonArea))
                    ElseIf _HLStyle = eHLStyle.Menu Then
                        ' Menu buttons split at x = 200. A press left of it opens the menu here,
                        ' and a release right of it raises ButCLick in MouseUp. A release at
                        ' exactly 200 does neither.
                        If e.X < 200 Then ' allow click only here for these buttons
                            RaiseEvent MenuOpen(Me, e)

                        End If
                    ElseIf _HLStyle = eHLStyle.None Then

                    End If

                End If
            End If


            'Always refresh
            Refresh()
            ' Refresh repaints at once, so the press state shows before the audit write. An
            ' Invalidate would only queue the repaint.
            SysAudit.WriteAuditButton(TempDat)

        End If
    End Sub

    Private Sub Button_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseMove

        ' This check runs on every mouse move, so a locked button writes one audit line per move
        ' event.
        If Me.Locked Or (Me.CanLock And ActiveSession.User.IsLocked) Then
            SysAudit.WriteAuditButton(AppGlobals.MyActiveForm & vbTab & " Button Locked: " & vbTab & Me.Text)
            Exit Sub
        End If

        If MouseDrawState = eMouseDrawState.Selected Then

            ' More than 4 px in either axis, so at least 5 px, turns a press into a gesture. Once
            ' in Move, MouseUp raises GestureStop instead of any click.
            If Math.Abs(e.Y - StartYVal) > 4 Or Math.Abs(e.X - StartXVal) > 4 Then
                MouseDrawState = eMouseDrawState.Move ' have to move at least 5 px to set move cursor
            End If

        End If

        If MouseDrawState = eMouseDrawState.Move Then
            Dim dy, dx As Single
            ' Deltas run from the press point, not the last move, so they add up. A press at
            ' (10,10) and moves to (10,16) then (10,20) raise GestureMove with (0,6) then (0,10).
            dy = e.Y - StartYVal
            dx = e.X - StartXVal
            If Not dy = 0 Or Not dx = 0 Then

                ' TempMoving limits auditing to one line per gesture. MouseUp clears it when the
                ' gesture stops.
                If Not TempMoving Then  'Only audit once per move to avoid audit explosion
                    SysAudit.WriteAuditButton(AppGlobals.MyActiveForm & vbTab & " Button Gesture " & vbTab & Me.Text & "...")

                    TempMoving = True
                End If

                RaiseEvent GestureMove(Me, dx, dy)

            End If
        End If

    End Sub

    Private Sub Button_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseUp

        ' This lock check leaves out Locked. Locked is tested further down, so a locked button in
        ' help mode still opens help.
        If CanLock And ActiveSession.User.IsLocked Then
            SysAudit.WriteAuditButton(AppGlobals.MyActiveForm & vbTab & " Button Locked: " & vbTab & Me.Text)
            Exit Sub
        End If

        ' Help mode is armed elsewhere, and MouseDown returns early when it is on. The release
        ' here opens help for this button's HelpIndex, stops the flashing help button and turns
        ' help mode off.
        If Help_ButMode Then   'Help Mode is on
            SysAudit.WriteAuditButton(AppGlobals.MyActiveForm & vbTab & " Help Active")

            MouseDrawState = eMouseDrawState.Up

            ActiveHelpBut_New.Flashrate = 0
            ActiveHelpBut_New.HLState = False
            ActiveHelpBut_New.Refresh()
            Help_ButMode = False

            Dim cshelp As New frmHelp
            cshelp.LoadForm(Me._HelpIndex, enumHelpType.Normal)

            ' ShowDialog blocks until the help form closes. The form is disposed right after.
            cshelp.ShowDialog() 'use show dialog to stop feedback repost in run mode
            cshelp.Dispose()


        Else
            ' A second press with Clicks = 2 sets DoublePressed. This return skips the click
            ' events, the closing audit write and the ButPressed reset below.
            If DoublePressed Then Exit Sub

            TempDat = AppGlobals.MyActiveForm & vbTab & " Button Up: " & vbTab & Me.Text

            If Not Locked Then
                If ButPressed Then
                    If MouseDrawState = eMouseDrawState.Move Then   ' GestureStop
                        MouseDrawState = eMouseDrawState.Up
                        TempMoving = False
                        TempDat = TempDat & vbTab & " (GestureStop Event)"

                        RaiseEvent GestureStop(Me, e)

                    Else    'normal up

                        If Data.Authority.IsAuthorised(AuthTask) Then
                            ' The styles differ in what a release raises. List raises ButCLick
                            ' with Nothing, then ButMouseUp. Normal raises only ButMouseUp and
                            ' clears the highlight set on press. Menu raises ButCLick with the
                            ' real mouse args. HLList sets the highlight and leaves it on. None
                            ' raises only ButMouseUp.
                            If _HLStyle = eHLStyle.List And Not ListLocked Then
                                ' Normal button, list button
                                Invalidate(Rectangle.Round(ButtonArea))
                                MouseDrawState = eMouseDrawState.Up
                                TempMoving = False
                                TempDat = TempDat & vbTab & " (ButClick Event (List))"
                                RaiseEvent ButCLick(Me, Nothing)
                                RaiseEvent ButMouseUp(Me, e)

                            ElseIf _HLStyle = eHLStyle.Normal And Not Locked Then
                                ' Normal button
                                MouseDrawState = eMouseDrawState.Up
                                _HLState = False
                                Invalidate(Rectangle.Round(ButtonArea))


                                TempDat = TempDat & vbTab & " (ButMouseUp Event)"

                                RaiseEvent ButMouseUp(Me, e)

                            ElseIf _HLStyle = eHLStyle.Menu And Not Locked Then
                                ' Normal button
                                MouseDrawState = eMouseDrawState.Up
                                If e.X > 200 Then
                                    _HLState = False
                                    Invalidate(Rectangle.Round(ButtonArea))


                                    TempDat = TempDat & vbTab & " (ButMouseUp Event)"

                                    RaiseEvent ButCLick(Me, e)
                                End If
                            ElseIf _HLStyle = eHLStyle.HLList And Not ListLocked Then
                                ' Normal button, list button
                                _HLState = True
                                Invalidate(Rectangle.Round(ButtonArea))
                                MouseDrawState = eMouseDrawState.Up
                                TempMoving = False
                                TempDat = TempDat & vbTab & " (ButClick Event (List))"
                                RaiseEvent ButCLick(Me, Nothing)
                            ElseIf _HLStyle = eHLStyle.None Then
                                ' no highlight style
                                'just make sure that mouse up is set.
                                MouseDrawState = eMouseDrawState.Up


                                RaiseEvent ButMouseUp(Me, e)

                            End If

                        End If


                    End If

                End If
            End If

        End If
        ' One audit line per release. Its tail names the event that was raised.
        SysAudit.WriteAuditButton(TempDat)
        ButPressed = False

    End Sub

#End Region 'Mouse Events



    Private Sub Button_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
        ' The trackers only matter in the designer, so they are moved only there.
        If Me.DesignMode Then
            Me.CenterPtTracker.TrackerRectangle = Me.CenterPtTrackerRectangle
            Me.FocusPtTracker.TrackerRectangle = Me.FocusPtTrackerRectangle

        End If
    End Sub
#Region " Mnemonics "
    'Shortcutkey letter must come before '&'

    'Tool Tips Needed to inform user of shortcut keys
    'Key can be mixed case to allow all entries

    Protected Overrides Function ProcessMnemonic(ByVal charCode As Char) As Boolean

        ' CanSelect is false for hidden or disabled controls. The mnemonic raises ButCLick with
        ' Nothing, after the same lock and authority checks as a press, and no audit entry.
        If CanSelect AndAlso IsMnemonic(charCode, Me.Text) AndAlso Not (Me.Locked Or (Me.CanLock And ActiveSession.User.IsLocked)) AndAlso Data.Authority.IsAuthorised(AuthTask) Then

            Me.Select()

            RaiseEvent ButCLick(Me, Nothing)

            Return True

        Else

            Return False
        End If

    End Function

#End Region 'Mnemonics


    Private Sub Timer1_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        ' Each tick flips the highlight, so one on-off flash takes two ticks.
        If _HLState Then
            _HLState = False
        Else
            _HLState = True
        End If

        Invalidate()

    End Sub


    Public Sub New()
        MyBase.New()

        If True Then
            Me.InitializeComponent()
            ' SupportsTransparentBackColor must be set before BackColor becomes Transparent, or
            ' Windows Forms throws. ResizeRedraw repaints on resize, which recomputes ButtonArea
            ' and the text layout.
            Me.SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.UserPaint Or ControlStyles.ResizeRedraw Or
                        ControlStyles.SupportsTransparentBackColor Or ControlStyles.DoubleBuffer, True)
            Me.UpdateStyles()

            ' Initialize other members below InitializeComponent() call.

            Me.Size = New System.Drawing.Size(90, 25)
            Me.ForeColor = Color.Red
            Me.BackColor = Color.Transparent
            Me.Font = eFont.Font("Arial", 10, FontStyle.Bold)

        End If
    End Sub

    ''' <summary>
    ''' e is Nothing when the click comes from List or HLList mouse-up, PerformClick or a mnemonic.
    ''' </summary>
    Public Delegate Sub ButCLickEventHandler(ByVal sender As but_ListButton, ByVal e As MouseEventArgs)


    Public Delegate Sub ButDoubleCLickEventHandler(ByVal sender As but_ListButton, ByVal e As MouseEventArgs)


    Public Delegate Sub ButDragEventHandler(ByVal sender As but_ListButton, ByVal e As MouseEventArgs)

    Public Delegate Sub ButDragDropEventHandler(ByVal sender As but_ListButton, ByVal e As MouseEventArgs)


    Public Delegate Sub ButLostFocusEventHandler(ByVal sender As but_ListButton, ByVal e As EventArgs)

    Public Delegate Sub MenuOpenEventHandler(ByVal sender As but_ListButton, ByVal e As MouseEventArgs)

    Public Delegate Sub GestureMoveSetEventHandler(ByVal sender As but_ListButton)

    Public Delegate Sub GestureMoveEventHandler(ByVal sender As but_ListButton, ByVal XVal As Single, ByVal YVal As Single)

    Public Delegate Sub GestureStartEventHandler(ByVal sender As but_ListButton, ByVal XVal As Single, ByVal YVal As Single)

    Public Delegate Sub GestureStopEventHandler(ByVal sender As but_ListButton, ByVal e As MouseEventArgs)


    Public Delegate Sub DragMoveEventHandler(ByVal sender As but_ListButton, ByVal XVal As Single, ByVal YVal As Single)

    Public Delegate Sub ShowHelpEventHandler(ByVal sender As but_ListButton, ByVal e As HelpEventArgs)

    Public Delegate Sub ButMouseDownEventHandler(ByVal sender As but_ListButton, ByVal e As MouseEventArgs)


    Public Delegate Sub ButMouseUpEventHandler(ByVal sender As but_ListButton, ByVal e As MouseEventArgs)


    Public Delegate Sub SideImageClickedEventHandler(ByVal sender As Object, ByVal e As MouseEventArgs)

    Public Enum eFillType
        Solid
        GradientLinear
        GradientPath
    End Enum

    Public Enum eHLStyle
        None
        Normal
        List
        HLList
        Menu
    End Enum

    Public Enum eMouseDrawState
        None
        Over
        Down
        Up
        Selected
        UnSelected
        Move
        Help
        Draging
    End Enum

    Public Enum eShape
        Ellipse
        Rectangle
        ListPanel
    End Enum

    Public Enum eSkip
        Normal
        CanSkip
        Skipped
    End Enum

    Public Enum eStyle
        Button
        Task
        Vars
        VarsHeader
        TriText
        TriTextDeckGroupConfirmation
        Panel
    End Enum

End Class 'but_ListButton
