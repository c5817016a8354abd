Option Explicit On

Imports System.Drawing.Drawing2D

<Serializable()> Partial Public Class but_ListButton
    Inherits Control
    Implements ICloneable
    Implements Interfaces_VB.iKBText

    Private Authlock As Boolean
    Private MouseDrawState As eMouseDrawState = eMouseDrawState.Up

    Enum eShape
        Ellipse
        Rectangle
        ListPanel
    End Enum
    Enum eStyle
        Button
        Task     'Task Brief.. 'home'
        Vars     'Task Brief... Each page uses this style
        TriText  '2 lines and 1 graphic
        Panel
    End Enum
    Enum eHLStyle
        None
        Normal   'Used on home page
        List   'List item when pressed..partial gray out
        HLList   'Goes from highlighted to dim on mouse down
        Menu
    End Enum
    Enum eMouseDrawState
        None
        Over
        Down
        Up
        Selected
        UnSelected
        Move
        Help      'Toolbar mode
        Draging
    End Enum
    Enum eFillType
        Solid
        GradientLinear
        GradientPath
    End Enum
    Enum eSkip
        Normal
        CanSkip
        Skipped
    End Enum
    Enum Line_Pos
        None
        Top
        Bottom
        TopAndBottom
        Left
        Right
        LeftAndRight
    End Enum

    Public Event SideImageClicked(sender As Object, e As MouseEventArgs)
    Public Event ButCLick(sender As but_ListButton, e As MouseEventArgs)
    Public Event MenuOpen(sender As but_ListButton, e As MouseEventArgs)
    Public Event ButMouseDown(sender As but_ListButton, e As MouseEventArgs)
    Public Event ButMouseUp(sender As but_ListButton, e As MouseEventArgs)
    Public Event ButDoubleCLick(sender As but_ListButton, e As MouseEventArgs)
    Public Event ButDrag(sender As but_ListButton, e As MouseEventArgs)
    Public Event ButDragDrop(sender As but_ListButton, e As MouseEventArgs)
    Public Event ButLostFocus(sender As but_ListButton, e As System.EventArgs)

    Public Event GestureMoveSet(sender As but_ListButton)
    Public Event GestureMove(sender As but_ListButton, XVal As Single, YVal As Single)
    Public Event GestureStart(sender As but_ListButton, XVal As Single, YVal As Single)
    Public Event GestureStop(sender As but_ListButton, e As MouseEventArgs)
    Public Event DragMove(sender As but_ListButton, XVal As Single, YVal As Single)
    Public Event ShowHelp(sender As but_ListButton, e As System.Windows.Forms.HelpEventArgs)

    Private Const WM_LBUTTONDBLCLK As Integer = &H203
    Private Const WM_LBUTTONDOWN As Integer = &H201
    Private Const WM_LBUTTONUP As Integer = &H202
    Private Const WM_MBUTTONDBLCLK As Integer = &H209
    Private Const WM_MBUTTONDOWN As Integer = &H207
    Private Const WM_MBUTTONUP As Integer = &H208
    Private Const WM_MOUSEMOVE As Integer = &H200
    Private Const WM_RBUTTONDBLCLK As Integer = &H206
    Private Const WM_RBUTTONDOWN As Integer = &H204
    Private Const WM_RBUTTONUP As Integer = &H205

    Private Declare Function SendMessage Lib "user32" Alias "SendMessageA" (ByVal hwnd As IntPtr, ByVal wMsg As Long, ByVal wParam As Long, ByVal lParam As IntPtr) As Long

    Private PressedOffset As Integer = 0
    Private Imagept As PointF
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
    Private DefaultFillType As eFillType
    Private StartYVal As Single
    Private StartXVal As Single

    Private fnt() As Font
    Private fcolor() As Color

    Private CurrentFont As Font
    Private ButPressed As Boolean = False
    Private _tagEx As Object = Nothing
    Private _Corners As New CornersProperty(6)  'belongs on panel or group box but left in for now
    Private _Shape As eShape = eShape.Rectangle  'left in for buttons
    Private _Style As eStyle = eStyle.Button
    Private _HLStyle As eHLStyle = eHLStyle.List
    Private _HLState As Boolean = False ' True if mouse is over me. False is not over and I need to be dimmed to base color
    ''' <summary>
    ''' Eleven slots, 0 to 10.
    ''' </summary>
    Private _ExtraTag(10) As Object
    Private _Locked As Boolean = False  ' When true the 'Click' test does nothing and no showing of the highlighted color
    Private _ListLocked As Boolean = False
    Private _AuthTask As Permissions.EnumPermission = Permissions.EnumPermission.Override
    Private _authDisabled As Boolean = True           'disable the button if the user perms are too low
    Private _authShowWarn As Boolean = False
    Private _SkipStatus As eSkip = eSkip.Normal        ' Shows blank 1/2 the button with a conner image
    ''' <summary>
    ''' Lower-left corner of the skip triangle.
    ''' </summary>
    Private _CanSkipLocation As New Point
    Private _CanSkipSize As Integer = SysTools.sn(10)
    Private _DimFactorHover As Integer = 50
    Private _DimFactorClick As Integer = -25
    Private _BorderShow As Boolean = True
    Private _BorderWidth As Integer = 1
    Private _BorderShadeType As LinearGradientMode = LinearGradientMode.Vertical
    Private _BorderFillBlend As New DaltaraControlClass({Color.White, Color.LightGray}, {0.0F, 1.0F})
    Private _showFlagColor As Boolean = False
    Private _flagColor As Color = Color.Transparent

    Private _hl_LinePos As Line_Pos = Line_Pos.TopAndBottom
    Private _HL_LineColor As Color = Color.Transparent
    Private _hl_LineWidth As Integer = 0
    Private _hl_VLineGap As Integer = 10
    Private _hl_HLineGap As Integer = 10

    Private _linkLineDirection As Declarations.ButtonDirection = Declarations.ButtonDirection.Down
    Private _linkLineWidth As Integer = Skin_1.Skin.DefaultLinkLineWidth
    Private _linkLineShow As Boolean = False

    Private _FillType As eFillType = eFillType.Solid
    Private _FillTypeLinear As LinearGradientMode = LinearGradientMode.Vertical
    Private _ColorFillSolid As Color = Color.Transparent
    Private _ColorFillBlend As New DaltaraControlClass({Color.White, Color.DarkGray, Color.Black}, {0.0F, 0.5F, 1.0F})
    Private _HLColorCLick As New DaltaraControlClass({Color.Black, Color.DarkBlue, Color.RoyalBlue}, {0.0F, 0.5F, 1.0F})
    Private _HLColorCLickSolid As Color = System.Drawing.SystemColors.Control
    Private _SkipGraphicColor As Color = Color.Gray

    Private _minFontSize As Integer = -1
    Private _maxFontSize As Integer = -1
    Private _textChanged As Boolean = False
    Private _Text As String = ""

    Private _minAuxFontSize As Integer = -1
    Private _maxAuxFontSize As Integer = -1
    Private _auxTextChanged As Boolean = False

    Private _minAux2FontSize As Integer = -1
    Private _maxAux2FontSize As Integer = -1
    Private _aux2TextChanged As Boolean = False

    Private _AuxText As String = ""
    Private _AuxFont As New Font("Calibri", SysTools.sn(10), FontStyle.Regular)
    Private _AuxForeColor As Color = Color.Gray
    Private _AuxTextAlign As ContentAlignment = ContentAlignment.MiddleCenter
    Private _AuxTextMargin As New Padding(2)
    Private _AuxSpacePercent As Single

    Private _Aux2Hide As Boolean = True
    Private _Aux2Text As String = ""
    Private _Aux2Font As New Font("Calibri", SysTools.sn(10), FontStyle.Regular)
    Private _Aux2ForeColor As Color = Color.Gray
    Private _Aux2TextAlign As ContentAlignment = ContentAlignment.MiddleCenter
    Private _Aux2TextMargin As New Padding(2)
    Private _Aux2SpacePercent As Single

    Private _TextSmoothingMode As System.Drawing.Text.TextRenderingHint = Drawing.Text.TextRenderingHint.ClearTypeGridFit
    Private _TextAlign As ContentAlignment = ContentAlignment.MiddleCenter
    Private _TextMargin As New Padding(2)
    Private _TextImageRelation As TextImageRelation = TextImageRelation.Overlay
    Private _TextShadowShow As Boolean = False
    Private _TextShadow As Color = Color.MidnightBlue

    Private _HelpIndex As String
    Private _CanLock As Boolean = True
    Private _DisBorderFillBlend As New DaltaraControlClass({Color.FromArgb(50, 50, 50), Color.FromArgb(50, 50, 50)}, {0.0F, 1.0F})
    Private _DisColorFillSolid As Color = Skin_1.Skin.DisabledColor
    Private _DisabledTextCol As Color = Color.FromArgb(50, 50, 50)

    Private _Image As Image = Nothing
    Private _ImageAlign As ContentAlignment = ContentAlignment.MiddleCenter
    Private _ImageSize As New Size(16, 16)
    Private _Imagelist As New ImageList
    Private _ImageIndex As Integer
    Private _SideImage As Image = Nothing

    Private _SideImageSize As Drawing.Size = New Size(48, 48)
    Private _SideImageIsClickable As Boolean = False
    Private _SideImageBehindText As Boolean = True
    Private _SideImageAlign As ContentAlignment = ContentAlignment.MiddleLeft
    Private _FocalPoints As New cFocalPoints(0.5, 0.5, 0, 0)
    Private _CenterPtTracker As New DesignerRectTracker  'For designer extensions
    Private _FocusPtTracker As New DesignerRectTracker

    Public Function Clone() As Object Implements ICloneable.Clone
        ' Shallow copy. Fonts, blends, the image list, images, trackers and the ExtraTag array are
        ' shared with the copy, and so are the handlers attached to its events.
        Return MemberwiseClone()
    End Function

    Public Property TagEx() As Object  ' a spare I need to get rid of
        Get
            Return _tagEx
        End Get
        Set(ByVal value As Object)
            _tagEx = value
        End Set
    End Property

    Public Property Corners As CornersProperty
        Get
            Return _Corners
        End Get
        Set(value As CornersProperty)
            _Corners = value
            Invalidate()
        End Set
    End Property

    Public Property Shape As eShape
        Get
            Return _Shape
        End Get
        Set(value As eShape)
            _Shape = value
            Invalidate()
        End Set
    End Property

    <ComponentModel.Description("The Style of the Button as eStyle choices (Button, List, Task, Vars)")> Public Property Style As eStyle
        Get
            Return _Style
        End Get
        Set(value As eStyle)
            _Style = value
            Invalidate()
        End Set
    End Property

    Public Property HLStyle As eHLStyle
        Get
            Return _HLStyle
        End Get
        Set(value As eHLStyle)
            _HLStyle = value
            Invalidate()
        End Set
    End Property

    Public Property HLState As Boolean
        Get
            Return _HLState
        End Get
        Set(value As Boolean)
            ' Any explicit highlight change also drops the mouse draw state, so a press in
            ' progress no longer draws as pressed.
            _HLState = value
            MouseDrawState = eMouseDrawState.None
            Invalidate()
        End Set
    End Property

    ''' <summary>
    ''' Default property, so button(3) reads slot 3. Slots run 0 to 10. Reads above 10 give Nothing,
    ''' and writes above 10 are dropped.
    ''' </summary>
    Default Public Property ExtraTag(ByVal index As Integer) As Object
        Get
            If index <= 10 Then
                ExtraTag = _ExtraTag(index)
            Else
                ExtraTag = Nothing
            End If
        End Get
        Set(value As Object)
            If index <= 10 Then
                _ExtraTag(index) = value
            End If
        End Set
    End Property

    ''' <summary>Main's name for ExtraTag.</summary>
    Public Property Item(ByVal index As Integer) As Object
        Get
            Return ExtraTag(index)
        End Get
        Set(value As Object)
            ExtraTag(index) = value
        End Set
    End Property

    Public Property Locked As Boolean
        Get
            Return _Locked
        End Get
        Set(value As Boolean)
            _Locked = value
            Invalidate()
        End Set
    End Property

    Public Property ListLocked As Boolean
        Get
            Return _ListLocked
        End Get
        Set(value As Boolean)
            _ListLocked = value
            Invalidate()
        End Set
    End Property

    Public Property AuthTask As Permissions.EnumPermission
        Get
            Return _AuthTask
        End Get
        Set(value As Permissions.EnumPermission)
            _AuthTask = value
            Invalidate()
        End Set
    End Property

    Public Property AuthDisabled As Boolean
        Get
            Return _authDisabled
        End Get
        Set(value As Boolean)
            _authDisabled = value
            Invalidate()
        End Set
    End Property

    Public Property AuthShowWarn As Boolean
        Get
            Return _authShowWarn
        End Get
        Set(value As Boolean)
            _authShowWarn = value
            Invalidate()
        End Set
    End Property

    Public Property SkipStatus As eSkip
        Get
            Return _SkipStatus
        End Get
        Set(value As eSkip)
            _SkipStatus = value
            Invalidate()
        End Set
    End Property

    Public Property CanSkipLocation As Point
        Get
            Return _CanSkipLocation
        End Get
        Set(value As Point)
            _CanSkipLocation = value
            Invalidate()
        End Set
    End Property

    Public Property CanSkipSize As Integer
        Get
            Return _CanSkipSize
        End Get
        Set(value As Integer)
            _CanSkipSize = value
            Invalidate()
        End Set
    End Property

    Public Property DimFactorHover As Integer
        Get
            Return _DimFactorHover
        End Get
        Set(value As Integer)
            _DimFactorHover = value
            ' Both cached colour sets depend on the dim factors, so both are rebuilt.
            UpdateDimBlends()
            UpdateDimColors()
            Invalidate()
        End Set
    End Property

    Public Property DimFactorClick As Integer
        Get
            Return _DimFactorClick
        End Get
        Set(value As Integer)
            _DimFactorClick = value
            UpdateDimBlends()
            UpdateDimColors()
            Invalidate()
        End Set
    End Property

    Public Property BorderShow As Boolean
        Get
            Return _BorderShow
        End Get
        Set(value As Boolean)
            _BorderShow = value
            Invalidate()
        End Set
    End Property

    Public Property BorderWidth As Integer
        Get
            Return _BorderWidth
        End Get
        Set(value As Integer)
            _BorderWidth = value
            Invalidate()
        End Set
    End Property

    Public Property BorderShadeType As LinearGradientMode
        Get
            Return _BorderShadeType
        End Get
        Set(value As LinearGradientMode)
            _BorderShadeType = value
            Invalidate()
        End Set
    End Property

    Public Property BorderFillBlend As DaltaraControlClass
        Get
            Return _BorderFillBlend
        End Get
        Set(value As DaltaraControlClass)
            _BorderFillBlend = value
            UpdateDimBlends()
            Invalidate()
        End Set
    End Property

    Public Property ShowFlagColor As Boolean
        Get
            Return _showFlagColor
        End Get
        Set(value As Boolean)
            _showFlagColor = value
            Invalidate()
        End Set
    End Property

    Public Property FlagColor As Color
        Get
            Return _flagColor
        End Get
        Set(value As Color)
            _flagColor = value
            Invalidate()
        End Set
    End Property

    Public Property HL_Linepos As Line_Pos
        Get
            Return _hl_LinePos
        End Get
        Set(value As Line_Pos)
            _hl_LinePos = value
            Invalidate()
        End Set
    End Property

    Public Property HL_LineColor As Color
        Get
            Return _HL_LineColor
        End Get
        Set(value As Color)
            _HL_LineColor = value
            Invalidate()
        End Set
    End Property

    Public Property HL_LineWidth As Integer
        Get
            Return _hl_LineWidth
        End Get
        Set(value As Integer)
            _hl_LineWidth = value
            Invalidate()
        End Set
    End Property

    Public Property HL_VLineGap As Integer
        Get
            Return _hl_VLineGap
        End Get
        Set(value As Integer)
            _hl_VLineGap = value
            Invalidate()
        End Set
    End Property

    Public Property HL_HLineGap As Integer
        Get
            Return _hl_HLineGap
        End Get
        Set(value As Integer)
            _hl_HLineGap = value
            Invalidate()
        End Set
    End Property

    Public Property LinkLineDirection As Declarations.ButtonDirection
        Get
            Return _linkLineDirection
        End Get
        Set(value As Declarations.ButtonDirection)
            _linkLineDirection = value
            Invalidate()
        End Set
    End Property

    Public Property LinkLineWidth As Integer
        Get
            Return _linkLineWidth
        End Get
        Set(value As Integer)
            _linkLineWidth = value
            Invalidate()
        End Set
    End Property

    Public Property LinkLineShow As Boolean
        Get
            Return _linkLineShow
        End Get
        Set(value As Boolean)
            _linkLineShow = value
            Invalidate()
        End Set
    End Property

    Public Property FillType As eFillType
        Get
            Return _FillType
        End Get
        Set(value As eFillType)
            _FillType = value
            ' Keeps the paint-time fill type in step with the property.
            DefaultFillType = _FillType
            Invalidate()
        End Set
    End Property

    Public Property FillTypeLinear As LinearGradientMode
        Get
            Return _FillTypeLinear
        End Get
        Set(value As LinearGradientMode)
            _FillTypeLinear = value
            Invalidate()
        End Set
    End Property

    Public Property ColorFillSolid As Color
        Get
            Return _ColorFillSolid
        End Get
        Set(value As Color)
            _ColorFillSolid = value
            UpdateDimColors()
            Invalidate()
        End Set
    End Property

    Public Property ColorFillBlend As DaltaraControlClass
        Get
            Return _ColorFillBlend
        End Get
        Set(value As DaltaraControlClass)
            _ColorFillBlend = value
            UpdateDimBlends()
            Invalidate()
        End Set
    End Property

    Public Property HLColorClick As DaltaraControlClass
        Get
            Return _HLColorCLick
        End Get
        Set(value As DaltaraControlClass)
            _HLColorCLick = value
        End Set
    End Property

    Public Property HLColorClickSolid As Color
        Get
            Return _HLColorCLickSolid
        End Get
        Set(value As Color)
            _HLColorCLickSolid = value
        End Set
    End Property

    Public Property SkipGraphicColor As Color
        Get
            Return _SkipGraphicColor
        End Get
        Set(value As Color)
            _SkipGraphicColor = value
        End Set
    End Property

    Public WriteOnly Property FontRange As String

        Set(value As String)
            ' Expects "min-max"; "8-14" gives 8 and 14. Both halves go through CInt, so each must
            ' be a whole number.
            _minFontSize = CInt(SysTools.GetSplit(0, value, "-", False))
            _maxFontSize = CInt(SysTools.GetSplit(1, value, "-", False))
        End Set
    End Property

    Public Overrides Property Text As String Implements Interfaces_VB.iKBText.Text
        Get
            Return _Text
        End Get

        Set(value As String)
            _Text = value
            _textChanged = True
            Invalidate()
        End Set
    End Property

    Public WriteOnly Property AuxFontRange As String
        Set(value As String)
            _minAuxFontSize = CInt(SysTools.GetSplit(0, value, "-", False))
            _maxAuxFontSize = CInt(SysTools.GetSplit(1, value, "-", False))
        End Set
    End Property

    Public WriteOnly Property Aux2FontRange As String
        Set(value As String)
            _minAux2FontSize = CInt(SysTools.GetSplit(0, value, "-", False))
            _maxAux2FontSize = CInt(SysTools.GetSplit(1, value, "-", False))
        End Set
    End Property

    Property AuxText As String
        Get
            Return _AuxText
        End Get

        Set(value As String)
            _AuxText = value
            _auxTextChanged = True
            Invalidate()
        End Set
    End Property

    Public Property AuxFont As Font
        Get
            Return _AuxFont
        End Get
        Set(value As Font)
            _AuxFont = value
            Invalidate()
        End Set
    End Property

    Public Property AuxForeColor As Color
        Get
            Return _AuxForeColor
        End Get
        Set(value As Color)
            _AuxForeColor = value
            Invalidate()
        End Set
    End Property

    Public Property AuxTextAlign As ContentAlignment
        Get
            Return _AuxTextAlign
        End Get
        Set(value As ContentAlignment)
            _AuxTextAlign = value
            Invalidate()
        End Set
    End Property

    Public Property AuxTextMargin As Padding
        Get
            Return _AuxTextMargin
        End Get
        Set(value As Padding)
            _AuxTextMargin = value
            Invalidate()
        End Set
    End Property

    ''' <summary>
    ''' Stored as a fraction and read back as a percent. Setting 30 stores 0.3.
    ''' </summary>
    Public Property AuxSpacePercent As Single
        Get
            Return _AuxSpacePercent * 100
        End Get
        Set(value As Single)
            _AuxSpacePercent = value / 100
            Invalidate()
        End Set
    End Property

    Public Property Aux2Hide As Boolean
        Get
            Return _Aux2Hide
        End Get
        Set(value As Boolean)
            _Aux2Hide = value
            ' Showing Aux2 resets its width share to 0, so set Aux2SpacePercent after Aux2Hide =
            ' False.
            If value = False Then
                _Aux2SpacePercent = 0
            End If
            Invalidate()
        End Set
    End Property

    Public Property Aux2Text As String
        Get
            Return _Aux2Text
        End Get

        Set(value As String)
            _Aux2Text = value
            _aux2TextChanged = True
            Invalidate()
        End Set
    End Property

    Public Property Aux2Font As Font
        Get
            Return _Aux2Font
        End Get
        Set(value As Font)
            _Aux2Font = value
            Invalidate()
        End Set
    End Property

    Public Property Aux2ForeColor As Color
        Get
            Return _Aux2ForeColor
        End Get
        Set(value As Color)
            _Aux2ForeColor = value
            Invalidate()
        End Set
    End Property

    Public Property Aux2TextAlign As ContentAlignment
        Get
            Return _Aux2TextAlign
        End Get
        Set(value As ContentAlignment)
            _Aux2TextAlign = value
            Invalidate()
        End Set
    End Property

    Public Property Aux2TextMargin As Padding
        Get
            Return _Aux2TextMargin
        End Get
        Set(value As Padding)
            _Aux2TextMargin = value
            Invalidate()
        End Set
    End Property

    Public Property Aux2SpacePercent As Single
        Get
            Return _Aux2SpacePercent * 100
        End Get
        Set(value As Single)
            _Aux2SpacePercent = value / 100
            Invalidate()
        End Set
    End Property

    Public Property TextSmoothingMode As System.Drawing.Text.TextRenderingHint
        Get
            Return _TextSmoothingMode
        End Get
        Set(value As System.Drawing.Text.TextRenderingHint)
            _TextSmoothingMode = value
            Invalidate()
        End Set
    End Property

    Public Property TextAlign As ContentAlignment
        Get
            Return _TextAlign
        End Get
        Set(value As ContentAlignment)
            _TextAlign = value
            Invalidate()
        End Set
    End Property

    Public Property TextMargin As Padding
        Get
            Return _TextMargin
        End Get
        Set(value As Padding)
            _TextMargin = value
            Invalidate()
        End Set
    End Property

    Public Property TextImageRelation As TextImageRelation
        Get
            Return _TextImageRelation
        End Get
        Set(value As TextImageRelation)
            _TextImageRelation = value
            Invalidate()
        End Set
    End Property

    Public Property TextShadowShow As Boolean
        Get
            Return _TextShadowShow
        End Get
        Set(value As Boolean)
            _TextShadowShow = value
            Invalidate()
        End Set
    End Property

    Public Property TextShadow As Color
        Get
            Return _TextShadow
        End Get
        Set(value As Color)
            _TextShadow = value
            Invalidate()
        End Set
    End Property

    Public Property HelpIndex As String
        Get
            Return _HelpIndex
        End Get
        Set(value As String)
            _HelpIndex = value
        End Set
    End Property

    Public Property CanLock As Boolean
        Get
            Return _CanLock
        End Get
        Set(value As Boolean)
            _CanLock = value
        End Set
    End Property

    Public Property DisBorderFillBlend As DaltaraControlClass
        Get
            Return _DisBorderFillBlend
        End Get
        Set(value As DaltaraControlClass)
            _DisBorderFillBlend = value
            UpdateDimBlends()
            Invalidate()
        End Set
    End Property

    Public Property DisColorFillSolid As Color
        Get
            Return _DisColorFillSolid
        End Get
        Set(value As Color)
            _DisColorFillSolid = value
            UpdateDimBlends()
            Invalidate()
        End Set
    End Property

    Public Property DisabledTextCol As Color
        Get
            Return _DisabledTextCol
        End Get
        Set(value As Color)
            _DisabledTextCol = value
            Invalidate()
        End Set
    End Property

    Public Property Image As Image
        Get
            Return _Image
        End Get
        Set(value As Image)
            _Image = value
            Invalidate()
        End Set
    End Property

    Public Property ImageAlign As ContentAlignment
        Get
            Return _ImageAlign
        End Get
        Set(value As ContentAlignment)
            _ImageAlign = value
            Invalidate()
        End Set
    End Property

    Public Property ImageSize As Size
        Get
            Return _ImageSize
        End Get
        Set(value As Size)
            _ImageSize = value
            Invalidate()
        End Set
    End Property

    Public Property Imagelist As ImageList
        Get
            Return _Imagelist
        End Get
        Set(value As ImageList)
            _Imagelist = value
            Invalidate()
        End Set
    End Property

    Property ImageIndex As Integer
        Get
            Return _ImageIndex
        End Get
        Set(value As Integer)
            ' Out-of-range indexes and an empty list are ignored, leaving ImageIndex and Image
            ' unchanged. A valid index also replaces Image.
            If Imagelist.Images.Count > 0 AndAlso (value >= 0 And value < Imagelist.Images.Count) Then
                _ImageIndex = value
                Image = Imagelist.Images(value)
                Invalidate()
            End If
        End Set
    End Property

    Public Property SideImage As Image
        Get
            Return _SideImage
        End Get
        Set(value As Image)
            _SideImage = value
            ' A new image overwrites SideImageSize with its own size, so set SideImageSize
            ' afterwards to scale it.
            If value IsNot Nothing Then
                _SideImageSize = value.Size
            End If
            Invalidate()
        End Set
    End Property

    Public Property SideImageSize As Size
        Get
            Return _SideImageSize
        End Get
        Set(value As Size)
            _SideImageSize = value
            Invalidate()
        End Set
    End Property

    Public Property SideImageIsClickable As Boolean
        Get
            Return _SideImageIsClickable
        End Get
        Set(value As Boolean)
            _SideImageIsClickable = value
        End Set
    End Property

    Public Property SideImageBehindText As Boolean
        Get
            Return _SideImageBehindText
        End Get
        Set(value As Boolean)
            _SideImageBehindText = value
            Invalidate()
        End Set
    End Property

    Public Property SideImageAlign As ContentAlignment
        Get
            Return _SideImageAlign
        End Get
        Set(value As ContentAlignment)
            _SideImageAlign = value
            Invalidate()
        End Set
    End Property

    Public Property FocalPoints As cFocalPoints
        Get
            Return _FocalPoints
        End Get
        Set(value As cFocalPoints)
            _FocalPoints = value
            ' The handles hold pixel positions, so they are rebuilt whenever the points change.
            CenterPtTracker.TrackerRectangle = CenterPtTrackerRectangle()
            FocusPtTracker.TrackerRectangle = FocusPtTrackerRectangle()
            Invalidate()
        End Set
    End Property

    Private Function CenterPtTrackerRectangle() As RectangleF
        ' A 10 x 10 handle centred on the fractional point. 0.5, 0.5 on 90 x 25 gives (40, 7.5,
        ' 10, 10).
        Return New RectangleF(FocalPoints.CenterPoint.X * Width - 5, FocalPoints.CenterPoint.Y * Height - 5, 10, 10)
    End Function

    Private Function FocusPtTrackerRectangle() As RectangleF
        Return New RectangleF(FocalPoints.FocusScales.X * Width - 5, FocalPoints.FocusScales.Y * Height - 5, 10, 10)
    End Function

    Public Property CenterPtTracker As DesignerRectTracker

        Get
            Return _CenterPtTracker
        End Get
        Set(value As DesignerRectTracker)
            _CenterPtTracker = value
        End Set
    End Property

    Public Property FocusPtTracker As DesignerRectTracker

        Get
            Return _FocusPtTracker
        End Get
        Set(value As DesignerRectTracker)
            _FocusPtTracker = value
        End Set
    End Property

    Public Sub New()
        InitializeComponent()
        ' SupportsTransparentBackColor must be on before BackColor = Transparent below, or Windows
        ' Forms rejects the transparent colour. UserPaint, AllPaintingInWmPaint and DoubleBuffer
        ' let OnPaint draw everything off screen without a separate background erase.
        SetStyle(ControlStyles.AllPaintingInWmPaint _
               Or ControlStyles.ResizeRedraw _
               Or ControlStyles.UserPaint _
               Or ControlStyles.DoubleBuffer _
               Or ControlStyles.SupportsTransparentBackColor, True)
        UpdateStyles()
        Size = New Size(90, 25)
        ForeColor = Color.Red
        BackColor = Color.Transparent
        Font = New Font("Arial", 10, FontStyle.Bold)
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)

        e.Graphics.SmoothingMode = SmoothingMode.AntiAlias
        e.Graphics.TextRenderingHint = _TextSmoothingMode
        LineOffset = 0
        Dim borderBlend As DaltaraControlClass
        Dim TextColor As Color
        Dim AuxColor As Color
        Dim Aux2Color As Color
        Dim ShadowColor As Color
        Dim HLLineColor As Color = _HL_LineColor
        ' An enabled item takes the normal border, or the disabled border when ListLocked, with
        ' normal text colours either way. A disabled item also grays its text and shadow.
        If Enabled = True Then 'Normal and Defined
            Authlock = False
            If ListLocked = False Then
                borderBlend = _BorderFillBlend
                TextColor = ForeColor
                AuxColor = _AuxForeColor
                Aux2Color = _Aux2ForeColor
                ShadowColor = _TextShadow
                ' Reset from FillType on each enabled paint, so the Skipped override below lasts
                ' only for that paint.
                DefaultFillType = FillType
            Else 'Greyed variables from selection
                borderBlend = _DisBorderFillBlend
                TextColor = ForeColor
                AuxColor = _AuxForeColor
                Aux2Color = _Aux2ForeColor
                ShadowColor = _TextShadow
                DefaultFillType = FillType
            End If
        Else 'Disabled
            borderBlend = _DisBorderFillBlend
            TextColor = _DisabledTextCol
            AuxColor = _DisabledTextCol
            Aux2Color = _DisabledTextCol
            ShadowColor = GroupColors.GrayTheColor(_TextShadow)
            HLLineColor = GroupColors.DimTheColorByFactor(_HL_LineColor, 30)
        End If

        ' With a border the rectangle is one pixel smaller, so the right and bottom edges stay
        ' inside the client area. A 90 x 25 control gives 0, 0, 89, 24 before Padding is applied.
        ' ButtonArea is also what MouseDown hit-tests, so presses are tested against the area from
        ' the last paint.
        If BorderShow = True And BorderWidth > 0 Then
            ButtonArea = Global.daltaRa.FirmwareInstaller_GUI.Controls.AdjustRect(New RectangleF(0, 0, Size.Width - 1, Size.Height - 1), Padding)
        Else
            ButtonArea = Global.daltaRa.FirmwareInstaller_GUI.Controls.AdjustRect(New RectangleF(0, 0, Size.Width, Size.Height), Padding)
        End If

        Dim borderPen As Pen
        Dim aPath As GraphicsPath = GetPath() 'Used to clip only for creation of internal icons and etc.

        ' A skipped item always paints a solid face, whatever FillType says. The marker and a dark
        ' gray border are added below.
        If SkipStatus = eSkip.Skipped Then
            DefaultFillType = eFillType.Solid
        End If
        ' Fill and skip marker are drawn only without a BackgroundImage. The border, highlight
        ' lines, link lines and text are drawn either way.
        If BackgroundImage Is Nothing Then
            Select Case DefaultFillType
                Case eFillType.Solid
                    ' For a skipped item that is not pressed or highlighted, GetFill gives
                    ' Transparent, so the face shows what lies behind it.
                    Using pathBrush As Brush = New SolidBrush(GetFill())
                        e.Graphics.FillPath(pathBrush, aPath)
                    End Using
                Case eFillType.GradientPath
                    ' Use a PathGradientBrush to create a rectangular path reflector.
                    Using pathBrush As New PathGradientBrush(aPath)
                        ' ColorBlend pairs Colors and Positions by index, and the positions always
                        ' come from ColorFillBlend. HLColorClick must therefore carry as many
                        ' stops as ColorFillBlend, three each by default.
                        Dim blend As New ColorBlend()
                        blend.Colors = GetFillBlend()
                        blend.Positions = ColorFillBlend.iPoint
                        pathBrush.FocusScales = FocalPoints.FocusScales
                        ' CenterPoint is stored as a fraction of the control size. 0.5, 0.5 on a
                        ' 90 x 25 control gives (45, 12.5).
                        pathBrush.CenterPoint = New PointF(Width * FocalPoints.CenterPoint.X, Height * FocalPoints.CenterPoint.Y)
                        pathBrush.InterpolationColors = blend
                        e.Graphics.FillPath(pathBrush, aPath)
                    End Using
                Case eFillType.GradientLinear
                    Using pathBrush As New LinearGradientBrush(ButtonArea, Color.White, Color.White, FillTypeLinear)
                        Dim blend As New ColorBlend()
                        If ShowFlagColor = True Then
                            ' setFillBlend always returns four colours (face, face, flag, flag).
                            ' They are paired with ColorFillBlend's positions, so that blend needs
                            ' four stops while a flag is shown.
                            blend.Colors = setFillBlend.Colors
                        Else
                            blend.Colors = GetFillBlend()
                        End If
                        blend.Positions = ColorFillBlend.iPoint
                        pathBrush.InterpolationColors = blend
                        e.Graphics.FillPath(pathBrush, aPath)
                    End Using

            End Select

            Try
                If _SkipStatus = eSkip.CanSkip Then
                    Dim gPath As New Drawing2D.GraphicsPath
                    ' A right-pointing triangle with CanSkipLocation as its lower-left corner.
                    ' Location (10, 30) with size 10 gives (10,30), (20,25), (10,20). The tip's Y
                    ' is rounded with CInt.
                    Dim gPts() As PointF = {New PointF(_CanSkipLocation.X, _CanSkipLocation.Y),
                            New PointF(_CanSkipLocation.X + _CanSkipSize, CInt(_CanSkipLocation.Y - (_CanSkipSize / 2))),
                            New PointF(_CanSkipLocation.X, _CanSkipLocation.Y - _CanSkipSize)}
                    gPath.AddPolygon(gPts)
                    Using pathBrush As Brush = New SolidBrush(_SkipGraphicColor)
                        e.Graphics.FillPath(pathBrush, gPath)
                    End Using
                    gPath.Dispose()
                ElseIf _SkipStatus = eSkip.Skipped Then
                    Dim gPath As New Drawing2D.GraphicsPath
                    Dim gPts() As PointF = {New PointF(_CanSkipLocation.X, _CanSkipLocation.Y),
                            New PointF(_CanSkipLocation.X + _CanSkipSize, CInt(_CanSkipLocation.Y - (_CanSkipSize / 2))),
                            New PointF(_CanSkipLocation.X, _CanSkipLocation.Y - _CanSkipSize)}
                    gPath.AddPolygon(gPts)
                    Using pathBrush As Brush = New SolidBrush(_SkipGraphicColor)
                        e.Graphics.FillPath(pathBrush, gPath)
                    End Using
                    gPath.Dispose()
                    ' A skipped item gets a flat dark gray border in place of the normal or
                    ' disabled blend.
                    borderBlend = New DaltaraControlClass({Color.DarkGray, Color.DarkGray}, {0.0F, 1.0F})
                End If
            Catch ex As Exception
                Dim x = ex.Message
            End Try

        End If
        ' Draw a border.
        If BorderShow = True And BorderWidth > 0 Then
            Using pathBrush As New LinearGradientBrush(ButtonArea, Color.White, Color.White, BorderShadeType)
                Dim blend As New ColorBlend()
                blend.Colors = borderBlend.iColor
                blend.Positions = borderBlend.iPoint
                pathBrush.InterpolationColors = blend
                ' Inset alignment keeps the pen inside the path, so a wider border grows inward
                ' rather than past the one-pixel allowance.
                borderPen = New Pen(pathBrush, _BorderWidth)
                borderPen.Alignment = System.Drawing.Drawing2D.PenAlignment.Inset
            End Using
            e.Graphics.DrawPath(borderPen, aPath)
            borderPen.Dispose()
        End If

        If HL_LineWidth > 0 Then
            Dim P1 As Point, P2 As Point
            Dim VGap As Integer = _hl_VLineGap
            Dim HGap As Integer = _hl_HLineGap

            Using HLPen As New Pen(HLLineColor, HL_LineWidth)
                HLPen.StartCap = LineCap.Round
                HLPen.EndCap = LineCap.Round
                ' VGap is the inset from the left and right edges and HGap from the top and
                ' bottom, for every line position. Half the pen width is added so the round-capped
                ' line sits fully inside the gap. Width 4 with HGap 10 puts the top line at y =
                ' 12.
                If HL_Linepos = Line_Pos.TopAndBottom Or HL_Linepos = Line_Pos.Top Then
                    P1 = New Point(VGap, HGap + (HL_LineWidth / 2))
                    P2 = New Point(Width - VGap, HGap + (HL_LineWidth / 2))
                    e.Graphics.DrawLine(HLPen, P1, P2)
                End If
                If HL_Linepos = Line_Pos.TopAndBottom Or HL_Linepos = Line_Pos.Bottom Then
                    P1 = New Point(VGap, Height - HGap - (HL_LineWidth / 2))
                    P2 = New Point(Width - VGap, Height - HGap - (HL_LineWidth / 2))
                    e.Graphics.DrawLine(HLPen, P1, P2)
                End If
                If HL_Linepos = Line_Pos.LeftAndRight Or HL_Linepos = Line_Pos.Left Then
                    P1 = New Point(VGap + (HL_LineWidth / 2), HGap)
                    P2 = New Point(VGap + (HL_LineWidth / 2), Height - HGap)
                    e.Graphics.DrawLine(HLPen, P1, P2)
                End If
                If HL_Linepos = Line_Pos.LeftAndRight Or HL_Linepos = Line_Pos.Right Then
                    P1 = New Point(Width - VGap - (HL_LineWidth / 2), HGap)
                    P2 = New Point(Width - VGap - (HL_LineWidth / 2), Height - HGap)
                    e.Graphics.DrawLine(HLPen, P1, P2)
                End If
                HLPen.Dispose()
                P1 = Nothing
                P2 = Nothing
            End Using
        End If

        ' Link lines run from the padded face out to the control edge, so neighbouring buttons
        ' look joined. They use HL_LineColor. Up and down start at the padding edge; left and
        ' right start past the border width plus 2 pixels.
        If LinkLineShow = True And LinkLineDirection <> Declarations.ButtonDirection.None And LinkLineWidth > 0 Then
            Dim P1 As Point, P2 As Point
            Dim BorderSpace As Integer = BorderWidth
            If BorderShow = False Then BorderSpace = 0
            Using LinkPen As New Pen(HL_LineColor, LinkLineWidth)
                Select Case LinkLineDirection
                    Case Declarations.ButtonDirection.Down
                        P1 = New Point(Width / 2, Height - Padding.Bottom)
                        P2 = New Point(Width / 2, Height)
                        e.Graphics.DrawLine(LinkPen, P1, P2)
                    Case Declarations.ButtonDirection.Up
                        P1 = New Point(Width / 2, Padding.Top)
                        P2 = New Point(Width / 2, 0)
                        e.Graphics.DrawLine(LinkPen, P1, P2)
                    Case Declarations.ButtonDirection.Left
                        P1 = New Point(Padding.Left + BorderSpace + 2, Size.Height / 2)
                        P2 = New Point(0, Size.Height / 2)
                        e.Graphics.DrawLine(LinkPen, P1, P2)
                    Case Declarations.ButtonDirection.Right
                        P1 = New Point(Width - Padding.Right - BorderSpace - 2, Height / 2)
                        P2 = New Point(Width, Height / 2)
                        e.Graphics.DrawLine(LinkPen, P1, P2)

                End Select

            End Using
        End If
        ' Text areas are laid out after the shapes and before the font fit below, which reads
        ' their widths.
        SetImageAndText(e.Graphics)
        aPath.Dispose()

        ' The fitted size only shows on the next paint. TextArea was laid out just above with the
        ' old font, and setting Font repaints the control. The flag is cleared so fitting runs
        ' once per Text change. A -1 in either bound, the default, turns fitting off.
        If _textChanged = True And Not _minFontSize = -1 And Not _maxFontSize = -1 Then
            Dim newFontSize As Integer = SysTools.FontSize_ToFit(Me, TextMargin, Text, _minFontSize, _maxFontSize, CInt(TextArea.Width - TextMargin.Horizontal))
            Font = New Font(Font.Name, newFontSize, Font.Style)
            _textChanged = False
        End If

        ' Same one-shot fit for AuxText, measured against TextArea2. The AuxFont setter
        ' invalidates, so the new size appears on the following paint.
        If _auxTextChanged = True And Not _minAuxFontSize = -1 And Not _maxAuxFontSize = -1 Then
            Dim newFontSize As Integer = SysTools.FontSize_ToFit(Me, AuxTextMargin, AuxText, _minAuxFontSize, _maxAuxFontSize, CInt(TextArea2.Width - AuxTextMargin.Horizontal))
            AuxFont = New Font(AuxFont.Name, newFontSize, AuxFont.Style)
            _auxTextChanged = False
        End If

        ' Same fit for Aux2Text against TextArea3. TextArea3 is laid out only for TriText, and for
        ' Task while Aux2 is shown. For any other style its width is whatever the last such layout
        ' left.
        If _aux2TextChanged = True And Not _minAux2FontSize = -1 And Not _maxAux2FontSize = -1 Then
            Dim newFontSize As Integer = SysTools.FontSize_ToFit(Me, Aux2TextMargin, Aux2Text, _minAux2FontSize, _maxAux2FontSize, CInt(TextArea3.Width - Aux2TextMargin.Horizontal))
            Aux2Font = New Font(Aux2Font.Name, newFontSize, Aux2Font.Style)
            _aux2TextChanged = False
        End If

        Using textBrush As New SolidBrush(TextColor), auxBrush As New SolidBrush(AuxColor), aux2Brush As New SolidBrush(Aux2Color), shadowBrush As New SolidBrush(ShadowColor)
            If TextShadowShow = True Then
                ' The shadow is the same text drawn one pixel right and down. It is drawn before the
                ' main text so the main text covers it. The areas are fields reused on the next paint,
                ' so each offset is undone straight after.
                TextArea.Offset(1, 1)
                e.Graphics.DrawString(Text, Font, shadowBrush, TextArea, Global.daltaRa.FirmwareInstaller_GUI.Controls.GetStringFormat(TextAlign))
                TextArea.Offset(-1, -1)
                TextArea2.Offset(1, 1)
                e.Graphics.DrawString(AuxText, AuxFont, shadowBrush, TextArea2, Global.daltaRa.FirmwareInstaller_GUI.Controls.GetStringFormat(AuxTextAlign))
                TextArea2.Offset(-1, -1)
                If Not Aux2Hide = True Then 'show
                    TextArea3.Offset(1, 1)
                    e.Graphics.DrawString(Aux2Text, Aux2Font, shadowBrush, TextArea3, Global.daltaRa.FirmwareInstaller_GUI.Controls.GetStringFormat(Aux2TextAlign))
                    TextArea3.Offset(-1, -1)
                End If
            End If
            If _Style = eStyle.Button Or _Style = eStyle.Panel Then
                e.Graphics.DrawString(Text, Font, textBrush, TextArea, Global.daltaRa.FirmwareInstaller_GUI.Controls.GetStringFormat(TextAlign))
            ElseIf _Style = eStyle.Task Then  'Used for the home page Nav Buttons
                e.Graphics.DrawString(Text, Font, textBrush, TextArea, Global.daltaRa.FirmwareInstaller_GUI.Controls.GetStringFormat(TextAlign))
                e.Graphics.DrawString(AuxText, AuxFont, auxBrush, TextArea2, Global.daltaRa.FirmwareInstaller_GUI.Controls.GetStringFormat(AuxTextAlign))
                If Not Aux2Hide = True Then 'show
                    e.Graphics.DrawString(Aux2Text, Aux2Font, aux2Brush, TextArea3, Global.daltaRa.FirmwareInstaller_GUI.Controls.GetStringFormat(Aux2TextAlign))
                End If
            ElseIf _Style = eStyle.Vars Then  'used  for the page Variables
                e.Graphics.DrawString(Text, Font, textBrush, TextArea, Global.daltaRa.FirmwareInstaller_GUI.Controls.GetStringFormat(TextAlign))
                e.Graphics.DrawString(AuxText, AuxFont, auxBrush, TextArea2, Global.daltaRa.FirmwareInstaller_GUI.Controls.GetStringFormat(AuxTextAlign))
            ElseIf _Style = eStyle.TriText Then
                e.Graphics.DrawString(Text, Font, textBrush, TextArea, Global.daltaRa.FirmwareInstaller_GUI.Controls.GetStringFormat(TextAlign))
                e.Graphics.DrawString(AuxText, AuxFont, auxBrush, TextArea2, Global.daltaRa.FirmwareInstaller_GUI.Controls.GetStringFormat(AuxTextAlign))
                ' TriText draws all three lines whatever Aux2Hide says. Only Task and the shadow pass
                ' honour it.
                e.Graphics.DrawString(Aux2Text, Aux2Font, aux2Brush, TextArea3, Global.daltaRa.FirmwareInstaller_GUI.Controls.GetStringFormat(Aux2TextAlign))
            End If
        End Using

    End Sub

    Private Function GetPath() As Drawing2D.GraphicsPath
        Dim sPath As New GraphicsPath
        ' ListPanel has no case, so it gets an empty path. Nothing is filled or bordered, and
        ' MouseDown never finds a hit.
        Select Case _Shape

            Case Is = eShape.Ellipse
                sPath.AddEllipse(ButtonArea)

            Case Is = eShape.Rectangle
                sPath = Global.daltaRa.FirmwareInstaller_GUI.Controls.GetRoundedRectPath(ButtonArea, Corners, True)

        End Select
        Return sPath
    End Function

    Public Function CreateCornerFill() As GraphicsPath
        Dim gp As New GraphicsPath

        Dim leftGap As Integer = SysTools.sn(5)
        Dim bottomGap As Integer = SysTools.sn(5)
        Dim w As Integer
        Dim H As Integer
        Dim arcWidth As Integer = SysTools.sn(25) 'Arc Width property over its entire Height
        Dim archeight As Integer = SysTools.sn(10)

        w = CInt(ButtonArea.Width)
        H = CInt(ButtonArea.Height)

        ' A right triangle in the lower-right corner with legs sn(25) wide and sn(10) tall, kept
        ' sn(5) off the right and bottom. Positions use ButtonArea's size only, not its X and Y.
        Dim leftLineP As New Point(w - leftGap - arcWidth, H - bottomGap)
        Dim BottomLineP As New Point(w - leftGap, H - bottomGap)
        Dim arcP As New Point(w - leftGap, H - bottomGap - archeight)

        gp.AddLine(leftLineP, BottomLineP)
        gp.AddLine(BottomLineP, arcP)
        gp.AddLine(arcP, leftLineP)
        gp.CloseFigure()

        Return gp
    End Function

    Public Function CreateCornerFill_A() As GraphicsPath
        Dim gp As New GraphicsPath

        Dim leftGap As Integer = SysTools.sn(13)
        Dim bottomGap As Integer = SysTools.sn(13)
        Dim w As Integer
        Dim H As Integer
        Dim arcWidth As Integer = SysTools.sn(10) 'Ellipse width over its entire Height diameter
        Dim archeight As Integer = SysTools.sn(10)

        w = CInt(ButtonArea.Width)
        H = CInt(ButtonArea.Height)

        ' A circle sn(10) across, its box starting sn(13) in from the right and bottom, leaving a
        ' gap of about sn(3).
        gp.AddEllipse(w - leftGap, H - bottomGap, arcWidth, archeight)

        Return gp
    End Function

    Private Sub SetImageAndText(g As Graphics)
        Dim LeftMargin As Integer
        Dim TextGap As Integer
        Dim FontTest As SizeF
        Dim LeftTwoThirdsMargin As Integer
        Dim ThirdLeftTwoMargin As Integer

        PressedOffset = 0
        ' Text drops one pixel while drawn pressed.
        If MouseDrawState = eMouseDrawState.Down Then
            PressedOffset = 1
        End If
        ' Without an image no space is reserved for one.
        If Not Image Is Nothing Then
            ImageSizeUse = ImageSize
        Else
            ImageSizeUse = New Size(0, 0)
        End If
        If Style = eStyle.Button Or Style = eStyle.Panel Then
            TextArea = Global.daltaRa.FirmwareInstaller_GUI.Controls.AdjustRect(ButtonArea, _TextMargin)
            ImageArea = ButtonArea
            TextArea.Y += PressedOffset

            Imagept = Global.daltaRa.FirmwareInstaller_GUI.Controls.ImageLocation(Global.daltaRa.FirmwareInstaller_GUI.Controls.GetStringFormat(ImageAlign), ButtonArea.Size, ImageSizeUse)
            Imagept.X += ButtonArea.X

        ElseIf Style = eStyle.Task Then
            ' In Task layout, AuxSpacePercent is the share of height given to AuxText at the
            ' bottom. Aux2SpacePercent is the share of width given to Aux2Text at the right. For
            ' 200 x 60 with 40 and 25, Text and AuxText lose 50 on the right, Text loses 24 at the
            ' bottom and AuxText 36 at the top.
            LeftMargin = CInt(ButtonArea.Width * _Aux2SpacePercent)
            TextGap = CInt(ButtonArea.Height * _AuxSpacePercent)

            With _TextMargin
                FontTest = g.MeasureString(Text, Font)
                TextArea = Global.daltaRa.FirmwareInstaller_GUI.Controls.AdjustRect(ButtonArea, New Padding(.Left, .Top, .Right + LeftMargin, TextGap + .Bottom))
                TextArea.Y += PressedOffset
            End With

            TextGap = CInt(ButtonArea.Height - (ButtonArea.Height * _AuxSpacePercent))

            With AuxTextMargin
                FontTest = g.MeasureString(AuxText, AuxFont)
                TextArea2 = Global.daltaRa.FirmwareInstaller_GUI.Controls.AdjustRect(ButtonArea, New Padding(.Left, TextGap + .Top, .Right + LeftMargin, .Bottom))
                TextArea2.Y += PressedOffset
            End With

            If Not Aux2Hide = True Then 'Show
                With Aux2TextMargin
                    ' Aux2Text's left inset is the rest of the width, so 25 percent of 200 starts
                    ' it 150 in.
                    LeftMargin = CInt(ButtonArea.Width - (ButtonArea.Width * _Aux2SpacePercent))
                    FontTest = g.MeasureString(Aux2Text, Aux2Font)
                    TextArea3 = Global.daltaRa.FirmwareInstaller_GUI.Controls.AdjustRect(ButtonArea, New Padding(.Left + LeftMargin, .Top, .Right, .Bottom))
                    TextArea3.Y += PressedOffset
                End With
            End If

        ElseIf Style = eStyle.Vars Then
            ' In Vars layout, AuxSpacePercent is the share of width given to AuxText on the right.
            ' 30 percent of 200 gives Text a right inset of 60, plus its margin, and AuxText a
            ' left inset of 140.
            LeftMargin = CInt(ButtonArea.Width * _AuxSpacePercent)
            With _TextMargin
                FontTest = g.MeasureString(Text, Font)
                TextArea = Global.daltaRa.FirmwareInstaller_GUI.Controls.AdjustRect(ButtonArea, New Padding(.Left, .Top, LeftMargin + .Right, .Bottom))
                TextArea.Y += PressedOffset
            End With

            LeftMargin = CInt(ButtonArea.Width - (ButtonArea.Width * _AuxSpacePercent))

            With AuxTextMargin
                FontTest = g.MeasureString(AuxText, AuxFont)

                TextArea2 = Global.daltaRa.FirmwareInstaller_GUI.Controls.AdjustRect(ButtonArea, New Padding(LeftMargin + .Left, .Top, .Right, .Bottom))
                TextArea2.Y += PressedOffset
            End With


        ElseIf Style = eStyle.TriText Then
            ' TriText stacks the lines. Text's bottom inset covers both aux shares, and AuxText
            ' starts under Text with Aux2's share kept below it. Height 90 with 30 and 20 gives
            ' bottom insets of 45 and 18 before margins.
            LeftTwoThirdsMargin = CInt(ButtonArea.Height * (_AuxSpacePercent + _Aux2SpacePercent))
            ThirdLeftTwoMargin = CInt(ButtonArea.Height * _Aux2SpacePercent)


            With TextMargin
                FontTest = g.MeasureString(Text, Font)
                TextArea = Global.daltaRa.FirmwareInstaller_GUI.Controls.AdjustRect(ButtonArea, New Padding(.Left, .Top, .Right, LeftTwoThirdsMargin + .Bottom))
                TextArea.Y += PressedOffset

            End With
            With AuxTextMargin
                FontTest = g.MeasureString(AuxText, AuxFont)
                TextArea2 = Global.daltaRa.FirmwareInstaller_GUI.Controls.AdjustRect(ButtonArea, New Padding(.Left, CInt(TextArea.Top + TextArea.Height + .Top), .Right, ThirdLeftTwoMargin + .Bottom))
                TextArea2.Y += PressedOffset

            End With

            With Aux2TextMargin
                FontTest = g.MeasureString(AuxText, AuxFont)
                TextArea3 = Global.daltaRa.FirmwareInstaller_GUI.Controls.AdjustRect(ButtonArea, New Padding(.Left, CInt(TextArea2.Top + TextArea2.Height + .Top), .Right, .Bottom))
                TextArea3.Y += PressedOffset
            End With
        End If

    End Sub


    Private Sub UpdateDimBlends()

        ' Clones so dimming never writes into ColorFillBlend's own array. Both copies keep its
        ' stop count, matching its positions.
        _ClickColorBlend = CType(_ColorFillBlend.iColor.Clone, Color())
        _DisabledBlend = CType(_ColorFillBlend.iColor.Clone, Color())
        Dim ptn As Integer
        For ptn = 0 To _ColorFillBlend.iColor.Length - 1
            Dim c As Color = _ColorFillBlend.iColor(ptn)
            _ClickColorBlend(ptn) = GroupColors.DimTheColorByFactor(c, _DimFactorClick)
            _DisabledBlend(ptn) = GroupColors.GrayTheColor(c)
        Next
    End Sub

    Private Sub UpdateDimColors()

        ' Cached until ColorFillSolid or a dim factor changes, or setFillBlend refreshes it for a
        ' disabled paint.
        _HoverColorSolid = GroupColors.DimTheColorByFactor(_ColorFillSolid, _DimFactorHover)
        _ClickColorSolid = GroupColors.DimTheColorByFactor(_ColorFillSolid, _DimFactorClick)
        _DisabledSolid = GroupColors.GrayTheColor(_ColorFillSolid)

    End Sub

    Private Function GetFillBlend() As Color()

        If Enabled = True Then

            ' Pressed or highlighted wins over the normal blend, and disabled wins over both.
            If MouseDrawState = eMouseDrawState.Down Or _HLState = True Then
                Return _HLColorCLick.iColor
            Else
                Return _ColorFillBlend.iColor
            End If
        Else
            If _DisabledBlend Is Nothing Then UpdateDimBlends()
            Return _DisabledBlend
        End If

    End Function

    Private Function setFillBlend() As Drawing2D.ColorBlend
        Dim tempColorblend As New ColorBlend

        Dim tempFlagColor As Color
        tempFlagColor = FlagColor
        If Enabled = True Then
            If MouseDrawState = eMouseDrawState.Down Or _HLState = True Then
                ' A Transparent FlagColor means no flag. The flag stops take the face colour, so
                ' the face is plain.
                If FlagColor = Color.Transparent Then
                    tempFlagColor = HLColorClickSolid
                End If
                tempColorblend.Colors = {HLColorClickSolid, HLColorClickSolid, tempFlagColor, tempFlagColor}
            Else
                If FlagColor = Color.Transparent Then
                    tempFlagColor = ColorFillSolid
                End If
                tempColorblend.Colors = {ColorFillSolid, ColorFillSolid, tempFlagColor, tempFlagColor}

            End If
        Else
            ' Refreshed here so the disabled face follows the current ColorFillSolid.
            UpdateDimColors()
            If FlagColor = Color.Transparent Then
                tempColorblend.Colors = {_DisabledSolid, _DisabledSolid, _DisabledSolid, _DisabledSolid}
            Else
                tempColorblend.Colors = {_DisabledSolid, _DisabledSolid, Skin_1.Skin.DarkGray, Skin_1.Skin.DarkGray}
            End If


        End If
        Return tempColorblend
    End Function

    Private Function GetFill() As Color


        If Enabled = True Then
            ' Pressed or highlighted is tested before Skipped, so a highlighted skipped item still
            ' shows the click colour.
            If MouseDrawState = eMouseDrawState.Down Or _HLState = True Then
                Return _HLColorCLickSolid
            ElseIf SkipStatus = eSkip.Skipped Then
                Return Color.Transparent
            Else
                Return _ColorFillSolid
            End If
        Else
            Return _DisabledSolid
        End If

    End Function

    Private Function GetListPanelPath(BaseRect As RectangleF) As GraphicsPath

        Dim GPath As New GraphicsPath
        Dim originX As Integer
        Dim originY As Integer
        Dim pathWidth As Integer
        Dim pathHeight As Integer

        If Not Style = eStyle.Panel Then
            If _BorderWidth Mod 2 = 0 Then
                originX = 0
                originY = originY
                pathWidth = CInt(BaseRect.Width)
                pathHeight = CInt(BaseRect.Height)
            Else
                originX = 0
                originY = 0
                pathWidth = CInt(BaseRect.Width)
                pathHeight = CInt(BaseRect.Height)
            End If
        Else
            originX = 0
            originY = 0
            pathWidth = CInt(BaseRect.Width)
            pathHeight = CInt(BaseRect.Height)
        End If

        Dim dCorners As CornersProperty
        dCorners = Global.daltaRa.FirmwareInstaller_GUI.Controls.CheckCorners(Corners, BaseRect, True)
        Dim CornerSize As Integer
        Dim NextCornerSize As Integer

        With GPath
            CornerSize = dCorners.LowerRight
            NextCornerSize = dCorners.LowerLeft
            .AddLine(originX + pathWidth - CornerSize, originY + pathHeight, originX + NextCornerSize, originY + pathHeight)
            If NextCornerSize > 0 Then
                ' Corner values are radii, and AddArc takes the bounding square, hence the
                ' doubling: 6 gives a 12 x 12 arc.
                NextCornerSize = NextCornerSize * 2
                .AddArc(originX, originY + pathHeight - NextCornerSize, NextCornerSize, NextCornerSize, 90, 90) 'angle based
            End If

            CornerSize = dCorners.LowerLeft
            NextCornerSize = dCorners.UpperLeft
            .AddLine(originX, originY + pathHeight - CornerSize, originX, originY + NextCornerSize)

            If NextCornerSize > 0 Then
                NextCornerSize = NextCornerSize * 2
                .AddArc(originX, originY, NextCornerSize, NextCornerSize, 180, 90) 'angle based
            End If
            CornerSize = dCorners.UpperLeft
            NextCornerSize = dCorners.UpperRight
            ' The path ends here. No right edge is added, so the outline stays open on that side.
            .AddLine(originX + CornerSize, originY, originX + pathWidth - NextCornerSize, originY)

        End With

        Return GPath

    End Function

    Public Sub PerformClick()
        ' Raises ButCLick with e as Nothing, as ProcessMnemonic does, so handlers must allow a
        ' null e.
        Invalidate(Rectangle.Round(ButtonArea))
        RaiseEvent ButCLick(Me, Nothing)
    End Sub

    Private Sub Button_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseDoubleClick

    End Sub

    Private Sub Button_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseDown

        ' Clears a Move or Down left over from a press whose MouseUp never arrived, so the new
        ' press starts fresh.
        If MouseDrawState = eMouseDrawState.Move Or MouseDrawState = eMouseDrawState.Down Then
            MouseDrawState = eMouseDrawState.None
        End If

        ' Locked swallows presses: no focus, no events and no repaint. The stale-state reset above
        ' still runs.
        If Locked = False Then
            Dim isHit As Boolean
            DoublePressed = False
            Focus()
            ' On the second press of a double click nothing else runs, and the matching MouseUp
            ' returns at once. No click or gesture is raised, and ButPressed and MouseDrawState
            ' keep the values left by the first release.
            If e.Clicks = 2 Then
                DoublePressed = True
                Exit Sub
            End If
            ' An ellipse counts any press inside the control as a hit. Other shapes test the path
            ' built from the current ButtonArea.
            If Shape = eShape.Ellipse Then
                isHit = True
            Else
                Using hitPath As GraphicsPath = GetPath()
                    isHit = hitPath.IsVisible(e.X, e.Y)
                End Using
            End If
            ' Set even when the press misses the shape, so MouseUp still runs its style branch for
            ' a press outside the face.
            ButPressed = True
            If isHit = True Then
                ' Selected marks a press inside the face. MouseMove promotes it to Move once past
                ' the dead zone.
                MouseDrawState = eMouseDrawState.Selected
                StartYVal = e.Y
                StartXVal = e.X
                RaiseEvent ButMouseDown(Me, e)
                TempDat = TempDat & vbTab & " (Set List scroll start)"
                If _HLStyle = eHLStyle.Normal Then
                    _HLState = True
                    Invalidate(Rectangle.Round(ButtonArea))
                ElseIf _HLStyle = eHLStyle.Menu Then
                    ' Menu items split at x = 200. A press left of it opens the menu, and a
                    ' release right of it clicks. A release at exactly 200 does neither.
                    If e.X < 200 Then
                        RaiseEvent MenuOpen(Me, e)
                    End If
                ElseIf _HLStyle = eHLStyle.List Then
                    'not used
                End If

            End If
            ' Refresh paints at once, so the pressed look shows before the release.
            Refresh()
        End If  'locked

    End Sub

    Private Sub Button_MouseMove(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseMove

        If MouseDrawState = eMouseDrawState.Selected Then
            ' A 4-pixel dead zone on either axis keeps a slightly shaky tap a press. Past it the
            ' press becomes a gesture until MouseUp.
            If Math.Abs(e.Y - StartYVal) > 4 Or Math.Abs(e.X - StartXVal) > 4 Then
                MouseDrawState = eMouseDrawState.Move
            End If
        End If

        If MouseDrawState = eMouseDrawState.Move Then
            ' Deltas are measured from the press point, not from the last move. A press at (10,10)
            ' then a move to (10,16) enters Move with (0,6), and a later move to (12,20) reports
            ' (2,10).
            Dim YVal As Single = e.Y - StartYVal
            Dim XVal As Single = e.X - StartXVal


            ' A move back onto the exact press point raises nothing.
            If YVal = 0 And XVal = 0 Then Exit Sub
            If TempMoving = False Then
                TempMoving = True
            End If

            RaiseEvent GestureMove(Me, XVal, YVal)
        End If


    End Sub

    Private Sub Button_MouseUp(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseUp

        ' Locked ignores releases entirely. A control locked between press and release keeps
        ' ButPressed set until the next unlocked release.
        If Locked = True Then Exit Sub
        If DoublePressed = True Then
            Exit Sub
        End If

        If Locked = False And ButPressed = True Then
            ' A press that turned into a drag ends with GestureStop only, so dragging a list never
            ' also clicks an item.
            If MouseDrawState = eMouseDrawState.Move Then  'this cuts out the event comming in before 
                MouseDrawState = eMouseDrawState.Up
                TempMoving = False
                TempDat = TempDat & vbTab & " (GestureStop Event)"
                RaiseEvent GestureStop(Me, e)
            ElseIf _HLStyle = eHLStyle.List And Not ListLocked Then
                ' Dont follow the list proceedure but make this one follow the Gesture one that is using the move and checks for large enough value shift
                Invalidate(Rectangle.Round(ButtonArea))
                MouseDrawState = eMouseDrawState.Up
                TempMoving = False
                TempDat = TempDat & vbTab & " (ButClick Event (List))"
                ' List items raise ButCLick and then ButMouseUp, in that order.
                RaiseEvent ButCLick(Me, e)
                RaiseEvent ButMouseUp(Me, e)

            ElseIf _HLStyle = eHLStyle.Normal And Locked = False Then
                ' Normal style raises ButMouseUp only, with no ButCLick, and drops the highlight
                ' set on press.
                MouseDrawState = eMouseDrawState.Up
                _HLState = False
                Invalidate(Rectangle.Round(ButtonArea))

                TempDat = TempDat & vbTab & " (ButMouseUp Event)"
                RaiseEvent ButMouseUp(Me, e)

            ElseIf _HLStyle = eHLStyle.Menu And Locked = False Then
                MouseDrawState = eMouseDrawState.Up
                ' Counterpart of the MouseDown test, so the left part opens the menu and only the
                ' right part clicks.
                If e.X > 200 Then
                    _HLState = False
                    Invalidate(Rectangle.Round(ButtonArea))
                    TempDat = TempDat & vbTab & " (ButMouseUp Event)"
                    RaiseEvent ButCLick(Me, e)
                End If
            ElseIf _HLStyle = eHLStyle.HLList And Not ListLocked Then
                ' HLList leaves the item highlighted after release, until HLState is set again.
                _HLState = True
                Invalidate(Rectangle.Round(ButtonArea))
                MouseDrawState = eMouseDrawState.Up
                TempMoving = False
                TempDat = TempDat & vbTab & " (ButClick Event (List))"
                RaiseEvent ButCLick(Me, e)

            ElseIf _HLStyle = eHLStyle.None Then
                MouseDrawState = eMouseDrawState.Up
                RaiseEvent ButMouseUp(Me, e)
            End If
        End If


        ' Reset on every release that gets past the early returns.
        ButPressed = False
        MouseDrawState = eMouseDrawState.Up

    End Sub

    Private Sub Button_Resize(sender As Object, e As System.EventArgs) Handles MyBase.Resize
        ' The handles follow the size only in the designer.
        If Me.DesignMode Then
            CenterPtTracker.TrackerRectangle = CenterPtTrackerRectangle()
            FocusPtTracker.TrackerRectangle = FocusPtTrackerRectangle()
        End If

    End Sub

    Protected Overrides Function ProcessMnemonic(ByVal charCode As Char) As Boolean

        ' Alt with the & letter in Text selects the button and clicks it.
        If CanSelect And Control.IsMnemonic(charCode, Me.Text) Then
            Me.Select()
            RaiseEvent ButCLick(Me, Nothing)
            Return True
        End If

        Return False

    End Function

    Private Sub Timer1_Tick(sender As System.Object, e As System.EventArgs) Handles Timer1.Tick
        'To get flash for toolbar
        If _HLState = True Then
            ' Toggles the highlight on each tick so the button flashes.
            _HLState = False
        Else
            _HLState = True
        End If
        Invalidate()

    End Sub

End Class
