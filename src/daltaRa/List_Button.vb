Imports System.Drawing.Drawing2D
Imports System.Drawing
Imports System.Windows.Forms
Imports System.IO
Imports daltaRa.Controls
Imports daltaRa.Common
Imports daltaRa.Data
Imports daltaRa.Validator
Imports daltaRa.BusinessLayer.Session
Imports daltaRa.BusinessLayer.Settings

#Region "List_Button"
Partial Public Class List_Button
    Inherits Control
    Implements System.ICloneable, Interfaces_VB.iKBText

#Region "Control Vars"

    ''' <summary>
    ''' This is set in OnPaint from Authority.IsAuthorised(AuthTask). When True, it blocks focus and
    ''' click handling in the mouse handlers.
    ''' </summary>
    Private Authlock As Boolean
    Dim MouseDrawState As eMouseDrawState = eMouseDrawState.Up
    Dim PressedOffset As Integer = 0
    Dim Imagept As PointF
    Dim ButtonArea As RectangleF
    Dim TextArea As RectangleF
    Dim TextArea2 As RectangleF
    Dim TextArea3 As RectangleF
    Private ImageArea As RectangleF
    Dim ImageSizeUse As Size
    Dim LineOffset As Single = 0
    Dim _ClickColorBlend() As Color
    Dim _DisabledBlend() As Color
    Dim _HoverColorSolid As Color
    Dim _ClickColorSolid As Color
    Dim _DisabledSolid As Color

    Private rectSideImage As Rectangle

    ''' <summary>
    ''' This is set when MouseDown sees the second press of a double-click, and it makes MouseUp
    ''' return early.
    ''' </summary>
    Private DoublePressed As Boolean
    ''' <summary>
    ''' Audit text is built up during MouseDown or MouseUp and written once at the end.
    ''' </summary>
    Private TempDat As String
    Private TempMoving As Boolean

    Dim DefaultFillType As eFillType
#End Region

#Region "Events"

    Public Event SideImageClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
    Public Event ButCLick(ByVal sender As List_Button, ByVal e As System.Windows.Forms.MouseEventArgs)
    Public Event MenuOpen(ByVal sender As List_Button, ByVal e As System.Windows.Forms.MouseEventArgs)
    Public Event ButMouseDown(ByVal sender As List_Button, ByVal e As System.Windows.Forms.MouseEventArgs)
    Public Event ButMouseUp(ByVal sender As List_Button, ByVal e As System.Windows.Forms.MouseEventArgs)
    Public Event ButDoubleCLick(ByVal sender As List_Button, ByVal e As System.Windows.Forms.MouseEventArgs)
    Public Event ButDrag(ByVal sender As List_Button, ByVal e As System.Windows.Forms.MouseEventArgs)
    Public Event ButDragDrop(ByVal sender As List_Button, ByVal e As System.Windows.Forms.MouseEventArgs)
    Public Event LockedButClick(ByVal sender As List_Button, ByVal e As System.EventArgs)
    Public Event GestureMoveSet(ByVal sender As List_Button)
    Public Event GestureMove(ByVal sender As List_Button, ByVal XVal As Single, ByVal YVal As Single)
    Public Event GestureStart(ByVal sender As List_Button, ByVal XVal As Single, ByVal YVal As Single)
    Public Event GestureStop(ByVal sender As List_Button, ByVal e As System.Windows.Forms.MouseEventArgs)
    Public Event DragMove(ByVal sender As List_Button, ByVal XVal As Single, ByVal YVal As Single)
    Public Event ShowHelp(ByVal sender As List_Button, ByVal e As HelpEventArgs)

#End Region
#Region "DLL Declarations"
    Private Declare Function SendMessage Lib "user32" Alias "SendMessageA" (ByVal hwnd As IntPtr, ByVal wMsg As Integer, _
            ByVal wParam As IntPtr, ByVal lParam As IntPtr) As IntPtr

    Private Const WM_LBUTTONDBLCLK As Integer = &H203

#End Region
#Region "List Vars"
    Dim fnt() As Font
    Dim fcolor() As Color
#End Region
#Region "Control Constructors"

    Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        'We had a flicker when we sized. This makes it go away
        SetStyle(ControlStyles.UserPaint Or ControlStyles.ResizeRedraw Or ControlStyles.SupportsTransparentBackColor Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.DoubleBuffer, True)

        Size = New Size(90, 25)
        ForeColor = Color.White

        ' This is allowed only because SetStyle above set SupportsTransparentBackColor; without
        ' that flag, assigning a transparent BackColor throws.
        BackColor = Color.Transparent
        Font = eFont.Font("Arial", 10, FontStyle.Bold)

    End Sub

#End Region
#Region "Control Properties"
    Private CurrentFont As Font
#Region "Properties"

    'create button which allows you to hold a link to a collection
    'First we need to add some extra data to the object

    'Add a tag ability to object
    Private _tagEx As Object = Nothing
    Public Property TagEx() As Object
        Get
            Return _tagEx
        End Get
        Set(ByVal value As Object)
            _tagEx = value
        End Set
    End Property
#End Region

    Dim _Corners As New CornersProperty(6)
    Property Corners As CornersProperty
        Get
            Return _Corners
        End Get
        Set(ByVal value As CornersProperty)
            _Corners = value
            Me.Invalidate()

        End Set
    End Property

    Dim _Shape As eShape = eShape.Rectangle
    Property Shape As eShape
        Get
            Return _Shape
        End Get
        Set(ByVal value As eShape)
            _Shape = value
            Me.Invalidate()

        End Set
    End Property

    Dim _Style As eStyle = eStyle.Button
    Overloads Property Style As eStyle
        Get
            Return _Style
        End Get
        Set(ByVal value As eStyle)
            _Style = value
            Me.Invalidate()

        End Set
    End Property

    Dim _HLStyle As eHLStyle = eHLStyle.List
    Overloads Property HLStyle As eHLStyle
        Get
            Return _HLStyle
        End Get
        Set(ByVal value As eHLStyle)
            _HLStyle = value
            Me.Invalidate()

        End Set
    End Property

    Dim _HLState As Boolean = False
    Overloads Property HLState As Boolean
        Get
            Return _HLState
        End Get
        Set(ByVal value As Boolean)
            ' The reset to None drops any pressed look when the highlight is set from outside.
            _HLState = value
            MouseDrawState = eMouseDrawState.None
            Me.Invalidate()

        End Set
    End Property

    Dim _ExtraTag As Object = ""
    Property ExtraTag As Object
        Get
            Return _ExtraTag
        End Get
        Set(ByVal value As Object)
            _ExtraTag = value

        End Set
    End Property

    Dim _Locked As Boolean = False
    Shadows Property Locked As Boolean
        Get
            Return _Locked
        End Get
        Set(ByVal value As Boolean)
            _Locked = value
            Me.Invalidate()


        End Set
    End Property
    Dim _ListLocked As Boolean = False
    Property ListLocked As Boolean
        Get
            Return _ListLocked
        End Get
        Set(ByVal value As Boolean)
            _ListLocked = value
            Me.Invalidate()
        End Set
    End Property

    Dim _AuthTask As EnumPermission = 0
    Property AuthTask As EnumPermission
        Get
            Return _AuthTask
        End Get
        Set(ByVal value As EnumPermission)
            _AuthTask = value
            Me.Invalidate()

        End Set
    End Property

    Dim _SkipStatus As eSkip = eSkip.Normal
    Property SkipStatus As eSkip
        Get
            Return _SkipStatus
        End Get
        Set(ByVal value As eSkip)
            _SkipStatus = value
            Me.Invalidate()

        End Set
    End Property

    Dim _CanSkipLocation As New Point
    Property CanSkipLocation As Point
        Get
            Return _CanSkipLocation
        End Get
        Set(ByVal value As Point)
            _CanSkipLocation = value
            Me.Invalidate()

        End Set
    End Property
    Dim _CanSkipSize As Integer = sn(5)
    Property CanSkipSize As Integer
        Get
            Return _CanSkipSize
        End Get
        Set(ByVal value As Integer)
            _CanSkipSize = value
            Me.Invalidate()

        End Set
    End Property

    Dim _DimFactorClick As Integer = -25
    Property DimFactorClick As Integer
        Get
            Return _DimFactorClick
        End Get
        Set(ByVal value As Integer)
            _DimFactorClick = value
            ' Both the dimmed blend and the dimmed solid depend on this factor, so both are
            ' rebuilt.
            UpdateDimBlends()
            UpdateDimColors()
            Me.Invalidate()

        End Set
    End Property

    Dim _BorderShow As Boolean = True
    Property BorderShow As Boolean
        Get
            Return _BorderShow
        End Get
        Set(ByVal value As Boolean)
            _BorderShow = value
            Me.Invalidate()

        End Set
    End Property

    Dim _BorderWidth As Integer = 1
    Property BorderWidth As Integer
        Get
            Return _BorderWidth
        End Get
        Set(ByVal value As Integer)
            _BorderWidth = value
            Me.Invalidate()

        End Set
    End Property

    Dim _BorderShadeType As LinearGradientMode = LinearGradientMode.Vertical
    Property BorderShadeType As LinearGradientMode
        Get
            Return _BorderShadeType
        End Get
        Set(ByVal value As LinearGradientMode)
            _BorderShadeType = value
            Me.Invalidate()

        End Set
    End Property

    Dim _BorderFillBlend As New DaltaraControlClass(New Color() {Color.White, Color.Gray}, New Single() {0.0F, 1.0F})
    Property BorderFillBlend As DaltaraControlClass
        Get
            Return _BorderFillBlend
        End Get
        Set(ByVal value As DaltaraControlClass)
            _BorderFillBlend = value
            UpdateDimBlends()
            Me.Invalidate()

        End Set
    End Property

    Dim _showFlagColor As Boolean = False
    Property ShowFlagColor As Boolean
        Get
            Return _showFlagColor
        End Get
        Set(ByVal value As Boolean)
            _showFlagColor = value
            Me.Invalidate()
        End Set
    End Property


    Dim _flagColor As Color = Color.Transparent
    Property FlagColor As Color
        Get
            Return _flagColor
        End Get
        Set(ByVal value As Color)
            _flagColor = value
            Me.Invalidate()
        End Set
    End Property

    Enum Line_Pos
        None
        Top
        Bottom
        TopAndBottom
        Left
    End Enum

    Dim _LinePos As Line_Pos = Line_Pos.TopAndBottom
    Property Linepos() As Line_Pos
        Get
            Return _LinePos
        End Get
        Set(ByVal value As Line_Pos)
            _LinePos = value
            Me.Invalidate()

        End Set
    End Property

    Dim _HLColor As Color = Color.Transparent
    Property HLColor As Color
        Get
            Return _HLColor
        End Get
        Set(ByVal value As Color)
            _HLColor = value
            Me.Invalidate()

        End Set
    End Property

    Dim _LineWidth As Integer = 0
    Property LineWidth As Integer
        Get
            Return _LineWidth
        End Get
        Set(ByVal value As Integer)
            _LineWidth = value
            Me.Invalidate()

        End Set
    End Property

    Dim _VLineGap As Integer = 10
    Property VLineGap As Integer
        Get
            Return _VLineGap
        End Get
        Set(ByVal value As Integer)
            _VLineGap = value
            Me.Invalidate()

        End Set
    End Property

    Dim _HLineGap As Integer = 10
    Property HLineGap As Integer
        Get
            Return _HLineGap
        End Get
        Set(ByVal value As Integer)
            _HLineGap = value
            Me.Invalidate()

        End Set
    End Property
    Enum eFillType

        Solid
        GradientLinear
        GradientPath

    End Enum

    Dim _FillType As eFillType = eFillType.GradientLinear
    Property FillType As eFillType
        Get

            Return _FillType
        End Get
        Set(ByVal value As eFillType)
            _FillType = value
            ' OnPaint reassigns DefaultFillType on every enabled paint, so this assignment matters
            ' only until the next paint.
            DefaultFillType = _FillType
            Me.Invalidate()

        End Set
    End Property

    Dim _FillTypeLinear As LinearGradientMode = LinearGradientMode.Vertical
    Property FillTypeLinear As LinearGradientMode
        Get
            Return _FillTypeLinear
        End Get
        Set(ByVal value As LinearGradientMode)
            _FillTypeLinear = value
            Me.Invalidate()

        End Set
    End Property

    Dim _ColorFillSolid As Color = SystemColors.Control
    Property ColorFillSolid As Color
        Get
            Return _ColorFillSolid
        End Get
        Set(ByVal value As Color)
            _ColorFillSolid = value
            UpdateDimColors()
            Me.Invalidate()
        End Set
    End Property

    Dim _ColorFillBlend As New DaltaraControlClass(New Color() {Color.White, Color.DarkGray, Color.Black}, New Single() {0.0F, 0.5F, 1.0F})
    Property ColorFillBlend As DaltaraControlClass
        Get
            Return _ColorFillBlend
        End Get
        Set(ByVal value As DaltaraControlClass)
            _ColorFillBlend = value
            UpdateDimBlends()
            Me.Invalidate()

        End Set
    End Property

    Dim _HLColorCLick As New DaltaraControlClass(New Color() {Color.Black, Color.DarkBlue, Color.RoyalBlue}, New Single() {0.0F, 0.5F, 1.0F})
    Shadows Property HLColorClick As DaltaraControlClass
        Get
            Return _HLColorCLick

        End Get
        Set(value As DaltaraControlClass)
            ' There is no Invalidate here, so a new value shows on the next paint.
            _HLColorCLick = value
        End Set
    End Property

    Dim _HLColorCLickSolid As Color = SystemColors.Control
    Property HLColorClickSolid As Color
        Get
            Return _HLColorCLickSolid
        End Get
        Set(ByVal value As Color)
            ' There is no Invalidate here, so a new value shows on the next paint.
            _HLColorCLickSolid = value
        End Set
    End Property


    Dim _Text As String = ""
    ''' <summary>
    ''' Text is held in _Text only. The base property is not set, so this setter raises no
    ''' TextChanged.
    ''' </summary>
    Public Overrides Property Text() As String
        Get
            Return _Text
        End Get
        Set(ByVal value As String)
            _Text = value
            Me.Invalidate()
        End Set
    End Property
    Dim _AuxText As String = ""
    Property AuxText() As String Implements Interfaces_VB.iKBText.AuxText
        Get
            Return _AuxText
        End Get
        Set(ByVal value As String)
            _AuxText = value
            Me.Invalidate()
        End Set
    End Property

    Dim _AuxFont As Font = eFont.Font("Calibri", sn(10), FontStyle.Regular)
    Property AuxFont() As Font
        Get
            Return _AuxFont
        End Get
        Set(ByVal value As Font)
            _AuxFont = value
            Me.Invalidate()
        End Set
    End Property

    Dim _AuxForeColor As Color = Color.Gray
    Property AuxForeColor As Color
        Get
            Return _AuxForeColor
        End Get
        Set(ByVal value As Color)
            _AuxForeColor = value
            Me.Invalidate()
        End Set
    End Property

    Dim _AuxTextAlign As ContentAlignment = ContentAlignment.MiddleCenter
    Property AuxTextAlign As ContentAlignment
        Get
            Return _AuxTextAlign
        End Get
        Set(ByVal value As ContentAlignment)
            _AuxTextAlign = value
            Me.Invalidate()
        End Set
    End Property
    Dim _AuxTextMargin As New Padding(2)
    Property AuxTextMargin As Padding
        Get
            Return _AuxTextMargin
        End Get
        Set(ByVal value As Padding)
            _AuxTextMargin = value
            Me.Invalidate()

        End Set
    End Property
    Dim _AuxSpacePercent As Single
    Property AuxSpacePercent As Single
        Get
            Return (_AuxSpacePercent * 100)
        End Get
        Set(ByVal value As Single)
            ' The value is stored as a fraction and exposed as a percentage, so setting 40 stores
            ' 0.4 and reads back 40.
            _AuxSpacePercent = value / 100
            Me.Invalidate()
        End Set
    End Property


    Dim _Aux2Hide As Boolean = True
    Property Aux2Hide As Boolean
        Get
            Return _Aux2Hide
        End Get
        Set(ByVal value As Boolean)

            _Aux2Hide = value
            ' Showing Aux2 resets its width share to zero, so Aux2SpacePercent must be assigned
            ' after Aux2Hide is set to False or the value is lost.
            If value = False Then _Aux2SpacePercent = 0
            Me.Invalidate()
        End Set
    End Property

    Dim _Aux2Text As String = ""
    Property Aux2Text() As String
        Get
            Return _Aux2Text
        End Get
        Set(ByVal value As String)
            _Aux2Text = value
            Me.Invalidate()
        End Set
    End Property

    Dim _Aux2Font As Font = eFont.Font("Calibri", sn(10), FontStyle.Regular)
    Property Aux2Font() As Font
        Get
            Return _Aux2Font
        End Get
        Set(ByVal value As Font)
            _Aux2Font = value
            Me.Invalidate()
        End Set
    End Property

    Dim _Aux2ForeColor As Color = Color.Gray
    Property Aux2ForeColor As Color
        Get
            Return _Aux2ForeColor
        End Get
        Set(ByVal value As Color)
            _Aux2ForeColor = value
            Me.Invalidate()
        End Set
    End Property

    Dim _Aux2TextAlign As ContentAlignment = ContentAlignment.MiddleCenter
    Property Aux2TextAlign As ContentAlignment
        Get
            Return _Aux2TextAlign
        End Get
        Set(ByVal value As ContentAlignment)
            _Aux2TextAlign = value
            Me.Invalidate()
        End Set
    End Property
    Dim _Aux2TextMargin As New Padding(2)
    Property Aux2TextMargin As Padding
        Get
            Return _Aux2TextMargin
        End Get
        Set(ByVal value As Padding)
            _Aux2TextMargin = value
            Me.Invalidate()

        End Set
    End Property
    Dim _Aux2SpacePercent As Single
    Property Aux2SpacePercent As Single
        Get
            Return (_Aux2SpacePercent * 100)
        End Get
        Set(ByVal value As Single)
            _Aux2SpacePercent = value / 100
            Me.Invalidate()
        End Set
    End Property

    Dim _TextSmoothingMode As Text.TextRenderingHint = System.Drawing.Text.TextRenderingHint.ClearTypeGridFit
    Property TextSmoothingMode As Text.TextRenderingHint
        Get
            Return _TextSmoothingMode

        End Get
        Set(value As Text.TextRenderingHint)
            _TextSmoothingMode = value
            Me.Invalidate()

        End Set
    End Property

    Dim _TextAlign As ContentAlignment = ContentAlignment.MiddleCenter
    Property TextAlign As ContentAlignment
        Get
            Return _TextAlign
        End Get
        Set(ByVal value As ContentAlignment)
            _TextAlign = value
            Me.Invalidate()
        End Set
    End Property

    Dim _TextMargin As New Padding(2)
    Property TextMargin As Padding
        Get
            Return _TextMargin
        End Get
        Set(ByVal value As Padding)
            _TextMargin = value
            Me.Invalidate()

        End Set
    End Property
    Dim _TextImageRelation As TextImageRelation = TextImageRelation.Overlay
    Property TextImageRelation As TextImageRelation
        Get
            Return _TextImageRelation
        End Get
        Set(ByVal value As TextImageRelation)
            _TextImageRelation = value
            Me.Invalidate()
        End Set
    End Property

    Dim _TextShadowShow As Boolean = False
    Property TextShadowShow As Boolean
        Get
            Return _TextShadowShow
        End Get
        Set(ByVal value As Boolean)
            _TextShadowShow = value
            Me.Invalidate()
        End Set
    End Property


    Dim _TextShadow As Color = Color.MidnightBlue
    Property TextShadow As Color
        Get
            Return _TextShadow
        End Get
        Set(ByVal value As Color)
            _TextShadow = value
            Me.Invalidate()
        End Set

    End Property

    Dim _HelpIndex As String
    Property HelpIndex As String
        Get
            Return _HelpIndex

        End Get
        Set(value As String)
            _HelpIndex = value
        End Set
    End Property

    Dim _CanLock As Boolean = True
    Property CanLock As Boolean
        Get
            Return _CanLock
        End Get
        Set(ByVal value As Boolean)
            _CanLock = value
        End Set
    End Property
    Dim _DisBorderFillBlend As New DaltaraControlClass(New Color() {Color.FromArgb(50, 50, 50), Color.FromArgb(50, 50, 50)}, New Single() {0.0F, 1.0F})
    Property DisBorderFillBlend As DaltaraControlClass
        Get
            Return _DisBorderFillBlend
        End Get
        Set(ByVal value As DaltaraControlClass)
            _DisBorderFillBlend = value
            UpdateDimBlends()
            Me.Invalidate()
        End Set
    End Property

    Dim _DisabledTextCol As Color = Color.FromArgb(50, 50, 50)
    Property DisabledTextCol As Color
        Get
            Return _DisabledTextCol
        End Get
        Set(ByVal value As Color)
            _DisabledTextCol = value
            Me.Invalidate()
        End Set

    End Property
    Dim _Image As Image = Nothing
    Property Image As Image
        Get
            Return _Image
        End Get
        Set(ByVal value As Image)
            _Image = value
            Me.Invalidate()

        End Set

    End Property

    Dim _ImageAlign As ContentAlignment = ContentAlignment.MiddleCenter
    Property ImageAlign As ContentAlignment
        Get
            Return _ImageAlign
        End Get
        Set(ByVal value As ContentAlignment)
            _ImageAlign = value
            Me.Invalidate()
        End Set

    End Property
    Dim _ImageSize As Size = New Size(16, 16)
    Property ImageSize As Size
        Get
            Return _ImageSize
        End Get
        Set(ByVal value As Size)
            _ImageSize = value
            Me.Invalidate()
        End Set


    End Property

    Dim _Imagelist As New ImageList
    Public Property Imagelist() As ImageList
        Get
            Return _Imagelist

        End Get
        Set(ByVal value As ImageList)
            _Imagelist = value
            Me.Invalidate()
        End Set
    End Property
    Dim _ImageIndex As Integer
    Public Property ImageIndex() As Integer
        Get
            Return _ImageIndex
        End Get
        Set(ByVal value As Integer)
            ' Out-of-range values and an empty ImageList are ignored silently, leaving ImageIndex
            ' and Image unchanged.
            If Me.Imagelist.Images.Count > 0 Then 'if we have images...

                If value >= 0 And value < Me.Imagelist.Images.Count Then
                    _ImageIndex = value
                    Me.Image = Me.Imagelist.Images(value)
                    Invalidate()
                End If
            End If
        End Set
    End Property

    Dim _SideImage As Image = Nothing
    Property SideImage As Image
        Get
            Return _SideImage
        End Get
        Set(ByVal value As Image)
            _SideImage = value
            If value IsNot Nothing Then
                ' The size is taken from the image, so a SideImageSize set before SideImage is
                ' overwritten. Set it afterwards to override.
                _SideImageSize = value.Size
            End If
            Me.Invalidate()
        End Set

    End Property

    Dim _SideImageSize As Size = New Size(48, 48)
    Property SideImageSize As Size
        Get
            Return _SideImageSize
        End Get
        Set(ByVal value As Size)
            _SideImageSize = value
            Me.Invalidate()
        End Set
    End Property

    Dim _SideImageIsClickable As Boolean = False
    Property SideImageIsClickable As Boolean
        Get
            Return _SideImageIsClickable
        End Get
        Set(ByVal value As Boolean)
            _SideImageIsClickable = value
        End Set
    End Property

    Dim _SideImageBehindText As Boolean = True
    Property SideImageBehindText As Boolean
        Get
            Return _SideImageBehindText
        End Get
        Set(ByVal value As Boolean)
            _SideImageBehindText = value
            Me.Invalidate()
        End Set
    End Property

    Dim _SideImageAlign As ContentAlignment = ContentAlignment.MiddleLeft
    Property SideImageAlign As ContentAlignment
        Get
            Return _SideImageAlign
        End Get
        Set(ByVal value As ContentAlignment)
            _SideImageAlign = value
            Me.Invalidate()
        End Set
    End Property

    Dim _FocalPoints As New cFocalPoints(0.5F, 0.5F, 0, 0)
    Property FocalPoints As cFocalPoints
        Get
            Return _FocalPoints
        End Get
        Set(ByVal value As cFocalPoints)
            _FocalPoints = value
            Me.Invalidate()
        End Set
    End Property

#End Region
#Region "Control Paint"
    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)


        'set the smoothing mode (anti-aliasing) of the graphics to anti alias. This makes the rendering smoother.
        e.Graphics.SmoothingMode = SmoothingMode.AntiAlias

        e.Graphics.TextRenderingHint = _TextSmoothingMode

        LineOffset = 0

        'set up the brushes needed to paint (we can reuse them and just change the colors
        Dim _BorderFillBlendUse As DaltaraControlClass
        Dim _TextForeColorUse As Color
        Dim _AuxForeColorUse As Color
        Dim _Aux2ForeColorUse As Color
        Dim _TextShadowUse As Color


        ' When disabled, DefaultFillType is not reassigned, so it keeps the value from FillType or
        ' from the last enabled paint.
        If Me.Enabled = True Then


#Region "Elements"
            ' Authlock is assigned only here, so the mouse handlers follow the permission as it
            ' stood at the last paint. A change to AuthTask or to the signed-in user takes effect
            ' for input once the control has repainted.
            If Authority.IsAuthorised(_AuthTask) Then
                Me.Authlock = False

                _BorderFillBlendUse = _BorderFillBlend
                _TextForeColorUse = ForeColor
                _AuxForeColorUse = _AuxForeColor
                _Aux2ForeColorUse = _Aux2ForeColor
                _TextShadowUse = _TextShadow
                DefaultFillType = Me.FillType

            Else
                Me.Authlock = True

                _BorderFillBlendUse = _DisBorderFillBlend
                _TextForeColorUse = ForeColor
                _AuxForeColorUse = _AuxForeColor
                _Aux2ForeColorUse = _Aux2ForeColor
                _TextShadowUse = _TextShadow
                DefaultFillType = eFillType.Solid
            End If

#End Region

            ' This block runs after the permission block and assigns every colour and
            ' DefaultFillType again, so while enabled the values used for drawing are the ones set
            ' here. Authlock keeps the result of the check above.
            If ListLocked = False Then
                _BorderFillBlendUse = _BorderFillBlend
                _TextForeColorUse = ForeColor
                _AuxForeColorUse = _AuxForeColor
                _Aux2ForeColorUse = _Aux2ForeColor
                _TextShadowUse = _TextShadow
                DefaultFillType = Me.FillType
            Else
                _BorderFillBlendUse = _DisBorderFillBlend
                _TextForeColorUse = ForeColor
                _AuxForeColorUse = _AuxForeColor
                _Aux2ForeColorUse = _Aux2ForeColor
                _TextShadowUse = _TextShadow
                DefaultFillType = Me.FillType
            End If

        Else

            _BorderFillBlendUse = _DisBorderFillBlend
            _TextForeColorUse = _DisabledTextCol
            _AuxForeColorUse = _DisabledTextCol
            _Aux2ForeColorUse = _DisabledTextCol
            _TextShadowUse = GroupColors.GrayTheColor(_TextShadow)


        End If


        If Me.BorderShow And Me.BorderWidth > 0 Then
            ' ButtonArea is computed only here. GetPath, hit testing in the mouse handlers and the
            ' partial invalidations all use the area from the last paint, and it is empty before
            ' the first one. With a border, the right and bottom edges are pulled in one pixel so
            ' the stroke stays inside the client area; for example, a 90x25 control gives
            ' 0,0,89,24 before Padding is applied.
            Me.ButtonArea = daltaRa.Controls.AdjustRect(New RectangleF(0, 0, Me.Size.Width - 1, Me.Size.Height - 1), Me.Padding)
        Else
            Me.ButtonArea = daltaRa.Controls.AdjustRect(New RectangleF(0, 0, Me.Size.Width, Me.Size.Height), Me.Padding)
        End If

#Region "Paint Button"
        Dim lnPen As Drawing.Pen

        Dim gp As GraphicsPath = GetPath()
        ' A skipped button is always filled solid. GetFill returns Transparent for it unless it is
        ' pressed or highlighted, so normally only the border and the marker show.
        If SkipStatus = eSkip.Skipped Then
            DefaultFillType = eFillType.Solid

        End If

        ' The fill and the skip marker are drawn only when there is no BackgroundImage. The
        ' border, lines and text are drawn either way.
        If Me.BackgroundImage Is Nothing Then

            Select Case DefaultFillType
                Case eFillType.Solid

                    Using brushBut As New SolidBrush(GetFill())
                        e.Graphics.FillPath(brushBut, gp)
                    End Using
                Case eFillType.GradientPath

                    Using PathBrush As New PathGradientBrush(gp)
                        Dim CB As New ColorBlend
                        CB.Colors = GetFillBlend()
                        ' InterpolationColors needs Colors and Positions of equal length, starting
                        ' at 0 and ending at 1. ColorFillBlend.iPoint must therefore have one
                        ' entry per colour in whichever array is used, including HLColorClick, the
                        ' grayed copy and the four-colour flag blend.
                        CB.Positions = ColorFillBlend.iPoint
                        PathBrush.FocusScales = FocalPoints.FocusScales
                        ' FocalPoints.CenterPoint holds fractions of the control size. For
                        ' example, 0.5, 0.5 on a 90x25 control puts the centre at 45, 12.5.
                        PathBrush.CenterPoint = New PointF(Me.Width * FocalPoints.CenterPoint().X, Me.Height * FocalPoints.CenterPoint().Y)
                        PathBrush.InterpolationColors = CB
                        e.Graphics.FillPath(PathBrush, gp)
                    End Using

                Case eFillType.GradientLinear
                    ' The two white colours are placeholders replaced by InterpolationColors
                    ' below. LinearGradientBrush rejects a rectangle with zero width or height, so
                    ' ButtonArea must stay non-empty after Padding.
                    Using ShadeBrush As New LinearGradientBrush(Me.ButtonArea, Color.White, Color.White, FillTypeLinear)
                        Dim Cb As New ColorBlend
                        If ShowFlagColor Then

                            Cb.Colors = setFillBlend().Colors
                        Else

                            Cb.Colors = GetFillBlend()
                        End If
                        ' Each colour from setFillBlend is repeated, giving flat bands. Positions
                        ' 0, 0.8, 0.8, 1 fill the first 80% with the button colour and the last
                        ' 20% with FlagColor, with a hard edge between them.
                        If ShowFlagColor AndAlso ColorFillBlend.iPoint.Length <> Cb.Colors.Length Then
                            Cb.Positions = New Single() {0.0F, 0.8F, 0.8F, 1.0F}
                        Else
                            Cb.Positions = ColorFillBlend.iPoint
                        End If
                        ShadeBrush.InterpolationColors = Cb
                        e.Graphics.FillPath(ShadeBrush, gp)
                    End Using
            End Select
            Try
                If _SkipStatus = eSkip.CanSkip Then

                    Dim trianglePath3 As New GraphicsPath
                    ' The marker is a right-pointing triangle whose lower-left corner is
                    ' CanSkipLocation, so it sits above that point. With location 10,20 and size
                    ' 10 the points are 10,20, then 20,15, then 10,10. CInt rounds the middle Y
                    ' half to even, so size 11 gives 14.5, drawn at 14.
                    Dim points3() As PointF = New PointF() {New PointF(_CanSkipLocation.X, _CanSkipLocation.Y),
                                                            New PointF(_CanSkipLocation.X + _CanSkipSize, CInt(_CanSkipLocation.Y - _CanSkipSize / 2)),
                                                            New PointF(_CanSkipLocation.X, _CanSkipLocation.Y - _CanSkipSize)}
                    trianglePath3.AddPolygon(points3)
                    Using brush2 As New SolidBrush(Color.White)
                        e.Graphics.FillPath(brush2, trianglePath3)
                    End Using
                    trianglePath3.Dispose()


                ElseIf _SkipStatus = eSkip.Skipped Then
                    Dim trianglePath3 As New GraphicsPath
                    Dim points3() As PointF = New PointF() {New PointF(_CanSkipLocation.X, _CanSkipLocation.Y),
                                                            New PointF(_CanSkipLocation.X + _CanSkipSize, CInt(_CanSkipLocation.Y - _CanSkipSize / 2)),
                                                            New PointF(_CanSkipLocation.X, _CanSkipLocation.Y - _CanSkipSize)}
                    trianglePath3.AddPolygon(points3)
                    Using brush2 As New SolidBrush(Color.White)
                        e.Graphics.FillPath(brush2, trianglePath3)
                    End Using
                    trianglePath3.Dispose()

                    ' The border blend is replaced here, before the border is stroked below, so a
                    ' skipped button gets a dark gray border whatever its lock or permission
                    ' state. This only happens when there is no BackgroundImage.
                    _BorderFillBlendUse = New DaltaraControlClass(New Color() {Color.DarkGray, Color.DarkGray}, New Single() {0.0F, 1.0F})
                End If
            Catch Ex As Exception
                ' Any exception while drawing the marker is discarded, so the rest of the button
                ' still paints.
                Dim X As String = Ex.Message
            End Try


        End If

        If Me.BorderShow And Me.BorderWidth > 0 Then
            Using penShade As New LinearGradientBrush(ButtonArea, Color.White, Color.White, BorderShadeType)

                Dim clrBlendar As New ColorBlend

                clrBlendar.Colors = _BorderFillBlendUse.iColor
                clrBlendar.Positions = _BorderFillBlendUse.iPoint
                penShade.InterpolationColors = clrBlendar
                lnPen = New Pen(penShade, _BorderWidth)
                ' Inset keeps the stroke inside the path, so a wide border does not spill past
                ' ButtonArea.
                lnPen.Alignment = Drawing2D.PenAlignment.Inset
            End Using
            e.Graphics.DrawPath(lnPen, gp)
            lnPen.Dispose()

        End If

        If Me.LineWidth > 0 Then

            Dim vGap As Integer = _VLineGap
            Dim hGap As Integer = _HLineGap
            Dim pt1 As Drawing.Point
            Dim pt2 As Drawing.Point
            Using LineBrush As New Pen(Me.HLColor, Me.LineWidth)
                If Me.Linepos = Line_Pos.TopAndBottom Or Me.Linepos = Line_Pos.Top Then
                    ' vGap insets the ends of a horizontal line from the left and right edges, and
                    ' hGap is its distance from the top or bottom. Adding half the width puts the
                    ' line's outer edge at hGap; for example, hGap 10 and LineWidth 4 draw along y
                    ' = 12. The division yields a Double, which is rounded to the integer point.
                    pt1 = New Point(vGap, hGap + (Me.LineWidth / 2))
                    pt2 = New Point(Me.Width - vGap, hGap + (Me.LineWidth / 2))

                    e.Graphics.DrawLine(LineBrush, pt1, pt2)
                End If
                If Me.Linepos = Line_Pos.TopAndBottom Or Me.Linepos = Line_Pos.Bottom Then
                    pt1 = New Point(vGap, Me.Height - hGap - (Me.LineWidth / 2))
                    pt2 = New Point(Me.Width - vGap, Me.Height - hGap - (Me.LineWidth / 2))

                    e.Graphics.DrawLine(LineBrush, pt1, pt2)
                End If

                ' Left draws one vertical line at x = vGap, from hGap to Height minus hGap, and it
                ' is not offset by half its width like the horizontal lines.
                If Me.Linepos = Line_Pos.Left Then
                    pt1 = New Point(vGap, hGap)
                    pt2 = New Point(vGap, Me.Height - hGap)

                    e.Graphics.DrawLine(LineBrush, pt1, pt2)
                End If
                LineBrush.Dispose()
            End Using
        End If

        ' This fills TextArea, TextArea2 and TextArea3, which the shadow and text drawing below
        ' rely on, so it must run first.
        SetImageAndText(e.Graphics)

        gp.Dispose()


#End Region
#Region "Text Shadow"

        If Me.TextShadowShow = True Then
            ' The shadow is drawn one pixel down and right. The rectangle is moved back because
            ' the same field is used for the real text below.
            Using shadowBrush As New SolidBrush(_TextShadowUse)
                TextArea.Offset(1, 1)
                e.Graphics.DrawString(Me.Text, Me.Font, shadowBrush, TextArea, daltaRa.Controls.GetStringFormat(TextAlign))
                TextArea.Offset(-1, -1)
                TextArea2.Offset(1, 1)
                e.Graphics.DrawString(Me.AuxText, _AuxFont, shadowBrush, TextArea2, daltaRa.Controls.GetStringFormat(AuxTextAlign))
                TextArea2.Offset(-1, -1)
                If Me.Aux2Hide = False Then

                    TextArea3.Offset(1, 1)
                    e.Graphics.DrawString(Me.Aux2Text, _Aux2Font, shadowBrush, TextArea3, daltaRa.Controls.GetStringFormat(Aux2TextAlign))
                    TextArea3.Offset(-1, -1)
                End If
            End Using
        End If
#End Region
#Region "SubTextAndPaint"
        ' Button and Panel draw only Text, Vars adds AuxText, and Task adds AuxText plus Aux2Text
        ' when Aux2Hide is False.
        Using textBrush As New SolidBrush(_TextForeColorUse), auxBrush As New SolidBrush(_AuxForeColorUse), aux2Brush As New SolidBrush(_Aux2ForeColorUse)
            If _Style = eStyle.Button Or _Style = eStyle.Panel Then
                e.Graphics.DrawString(Me.Text, Me.Font, textBrush, TextArea, daltaRa.Controls.GetStringFormat(TextAlign))
            ElseIf _Style = eStyle.Task Then
                e.Graphics.DrawString(Me.Text, Me.Font, textBrush, TextArea, daltaRa.Controls.GetStringFormat(TextAlign))
                e.Graphics.DrawString(Me.AuxText, _AuxFont, auxBrush, TextArea2, daltaRa.Controls.GetStringFormat(AuxTextAlign))
                If Not Me.Aux2Hide Then e.Graphics.DrawString(Me.Aux2Text, _Aux2Font, aux2Brush, TextArea3, daltaRa.Controls.GetStringFormat(Aux2TextAlign))
            ElseIf _Style = eStyle.Vars Then
                e.Graphics.DrawString(Me.Text, Me.Font, textBrush, TextArea, daltaRa.Controls.GetStringFormat(TextAlign))
                e.Graphics.DrawString(Me.AuxText, _AuxFont, auxBrush, TextArea2, daltaRa.Controls.GetStringFormat(AuxTextAlign))

            End If
        End Using
#End Region

    End Sub
    ''' <summary>
    ''' Only Ellipse and Rectangle build a path. Any other shape returns an empty path, which fills
    ''' nothing and is never hit by IsVisible.
    ''' </summary>
    Private Function GetPath() As GraphicsPath
        Dim Path As New GraphicsPath
        Select Case _Shape
            Case eShape.Ellipse
                Path.AddEllipse(ButtonArea)
            Case eShape.Rectangle
                Path = daltaRa.Controls.GetRoundedRectPath(ButtonArea, Corners, True)
        End Select

        Return Path

    End Function

    ''' <summary>
    ''' This builds a right-angled triangle in the lower right. The right angle is at Width minus
    ''' ButOffsetX, Height minus ButOffsetY, with one leg DownWidth long to the left and the other
    ''' DownHeight long upward. Coordinates start at 0,0, not at ButtonArea's location.
    ''' </summary>
    Public Function CreateCornerFill() As GraphicsPath
        Dim ret As New GraphicsPath
        Dim X1, Y1, X2, Y2, X3, Y3 As Integer
        Dim ButOffsetX As Integer = sn(5)
        Dim ButOffsetY As Integer = sn(5)
        Dim Width As Integer
        Dim Height As Integer
        Dim DownWidth As Integer = sn(25)
        Dim DownHeight As Integer = sn(10)


        'Define size of box
        Width = CInt(ButtonArea.Width)
        Height = CInt(ButtonArea.Height)

        X1 = Width - ButOffsetX - DownWidth
        Y1 = Height - ButOffsetY

        X2 = Width - ButOffsetX
        Y2 = Height - ButOffsetY

        X3 = Width - ButOffsetX
        Y3 = Height - ButOffsetY - DownHeight

        ' Create the triangle.
        With ret
            .AddLine(X1, Y1, X2, Y2)
            .AddLine(X2, Y2, X3, Y3)
            .AddLine(X3, Y3, X1, Y1)
            .CloseFigure()
        End With

        Return ret

    End Function
    ''' <summary>
    ''' This builds an ellipse whose top-left corner is ButOffsetX and ButOffsetY in from the lower
    ''' right. It uses only ButtonArea's size, not its location.
    ''' </summary>
    Public Function CreateCornerFill_A() As GraphicsPath
        Dim ret As New GraphicsPath
        Dim Width, Height As Integer
        Dim ButOffsetX As Integer = sn(13)
        Dim ButOffsetY As Integer = sn(13)
        Dim lwidth As Integer = sn(10)
        Dim DownHeight As Integer = sn(10)


        'Define size of box
        Width = CInt(ButtonArea.Width)
        Height = CInt(ButtonArea.Height)

        'Draw area update dot
        With ret
            .AddEllipse(Width - ButOffsetX, Height - ButOffsetY, lwidth, DownHeight)

        End With


        Return ret
    End Function

    Private Sub SetImageAndText(ByVal g As Graphics)

        ' Text moves down one pixel only in the Down state. Every text rectangle gets the same
        ' shift, so the parts stay aligned.
        PressedOffset = 0
        If Me.MouseDrawState = eMouseDrawState.Down Then
            PressedOffset = 1

        End If
        'need to deal with settings to make sure image fits in the button
        If Not Me.Image Is Nothing Then
            ImageSizeUse = ImageSize
        Else
            ImageSizeUse = New Size(0, 0) 'there is no image size
        End If
        'here we check to see if we are going to paint a text image or a button
        If _Style = eStyle.Button Or _Style = eStyle.Panel Then 'This is a regular button
            'adjust rectangle for border
            TextArea = daltaRa.Controls.AdjustRect(Me.ButtonArea, _TextMargin) 'setup for button

            ImageArea = Me.ButtonArea 'this is the whole area
            TextArea.Y += PressedOffset
            'get image location
            Imagept = daltaRa.Controls.ImageLocation(daltaRa.Controls.GetStringFormat(ImageAlign), Me.ButtonArea.Size, ImageSizeUse)
            Imagept.X += Me.ButtonArea.X

        ElseIf _Style = eStyle.Task Then 'This is a text image
            'set margins for text
            Dim DestWidth As Integer = CInt(ButtonArea.Width * _Aux2SpacePercent)
            Dim DestHeight As Integer = CInt(ButtonArea.Height * _AuxSpacePercent)
            With _TextMargin


                Dim Tsize As SizeF = g.MeasureString(Me.Text, Me.Font)

                TextArea = daltaRa.Controls.AdjustRect(Me.ButtonArea, New Padding(.Left, .Top, .Right + DestWidth, DestHeight + .Bottom))

                TextArea.Y += PressedOffset

            End With

            With _AuxTextMargin

                DestHeight = CInt(ButtonArea.Height - ButtonArea.Height * _AuxSpacePercent)

                Dim Tsize As SizeF = g.MeasureString(Me.AuxText, Me.AuxFont)
                TextArea2 = daltaRa.Controls.AdjustRect(Me.ButtonArea, New Padding(.Left, DestHeight + .Top, .Right + DestWidth, .Bottom))
                'Offset area depending on pressed
                TextArea2.Y += PressedOffset

            End With
            If Me.Aux2Hide = False Then

                With _Aux2TextMargin

                    DestWidth = CInt(ButtonArea.Width - ButtonArea.Width * _Aux2SpacePercent)

                    Dim Tsize As SizeF = g.MeasureString(Me.Aux2Text, Me.Aux2Font)
                    TextArea3 = daltaRa.Controls.AdjustRect(Me.ButtonArea, New Padding(.Left + DestWidth, .Top, .Right, .Bottom))
                    'Offset area depending on pressed
                    TextArea3.Y += PressedOffset

                End With


            End If

        ElseIf _Style = eStyle.Vars Then

            ' In Vars the split runs across instead: _AuxSpacePercent is the share of the width
            ' given to AuxText at the right. With width 200 and AuxSpacePercent 30, Text's right
            ' padding is 60 plus Right, and AuxText starts at 140 plus Left.
            With _TextMargin
                Dim DestWidth As Integer = CInt(ButtonArea.Width * _AuxSpacePercent)
                Dim Tsize As SizeF = g.MeasureString(Me.Text, Me.Font)

                TextArea = daltaRa.Controls.AdjustRect(Me.ButtonArea, New Padding(.Left, .Top, DestWidth + .Right, .Bottom))
                TextArea.Y += PressedOffset

            End With

            With _AuxTextMargin


                Dim DestWidth As Integer = CInt(ButtonArea.Width - ButtonArea.Width * _AuxSpacePercent)

                Dim Tsize As SizeF = g.MeasureString(Me.AuxText, Me.AuxFont)

                TextArea2 = daltaRa.Controls.AdjustRect(Me.ButtonArea, New Padding(DestWidth + .Left, .Top, .Right, .Bottom))

                TextArea2.Y += PressedOffset
            End With

        End If

    End Sub

#Region "ColorBlend routines"

    Private Sub UpdateDimBlends()
        'Set arrays of possible colors here so we do not have to figure out what to send
        _ClickColorBlend = DirectCast(_ColorFillBlend.iColor.Clone, Color())
        _DisabledBlend = DirectCast(_ColorFillBlend.iColor.Clone, Color())
        Dim t_color As Color
        For x As Integer = 0 To _ColorFillBlend.iColor.Length - 1
            t_color = _ColorFillBlend.iColor(x)
            _ClickColorBlend(x) = GroupColors.DimTheColorByFactor(t_color, _DimFactorClick)
            _DisabledBlend(x) = GroupColors.GrayTheColor(t_color)
        Next

    End Sub
    Private Sub UpdateDimColors()
        'set solid colors as well
        _ClickColorSolid = GroupColors.DimTheColorByFactor(_ColorFillSolid, _DimFactorClick)
        _DisabledSolid = GroupColors.GrayTheColor(_ColorFillSolid)

    End Sub

    ''' <summary>
    ''' GetFillBlend is now made to setup color blend on the fly If we use different modes
    ''' </summary>
    ''' <returns>Colors to be filled</returns>
    ''' <remarks></remarks>
    Private Function GetFillBlend() As Color()

        ' Pressed or highlighted, including the timer blink, takes the HLColorClick colours.
        ' Disabled takes the grayed copy of ColorFillBlend.
        If Me.Enabled = True Then
            If Me.MouseDrawState = eMouseDrawState.Down Or _HLState Then
                Return _HLColorCLick.iColor

            Else
                Return _ColorFillBlend.iColor
            End If
        Else
            UpdateDimBlends()
            Return _DisabledBlend
        End If

    End Function
    Private Function setFillBlend() As ColorBlend
        Dim colors As New ColorBlend

        If Me.Enabled = True Then
            If Me.MouseDrawState = eMouseDrawState.Down Or _HLState Then
                ' Two fill entries are followed by two flag entries, matching four positions.
                colors.Colors = New Color() {HLColorClickSolid, HLColorClickSolid, FlagColor, FlagColor}

            Else
                colors.Colors = New Color() {ColorFillSolid, ColorFillSolid, FlagColor, FlagColor}

            End If
        Else
            ' This is refreshed on each disabled paint, so _DisabledSolid follows the current
            ' ColorFillSolid.
            UpdateDimColors()
            colors.Colors = New Color() {_DisabledSolid, _DisabledSolid, FlagColor, FlagColor}

        End If

        Return colors

    End Function
    ''' <summary>
    ''' Gets the Fill Color for both buttons and flags. If these go to solids we need to fix
    ''' 
    ''' </summary>
    ''' <returns>Color for fills</returns>
    ''' <remarks>This will probably need updating if we are to put in colorblends in future</remarks>
    Private Function GetFill() As Color

        ' Pressed or highlighted is tested before Skipped, so a skipped button still shows
        ' HLColorClickSolid while held or highlighted.
        If Me.Enabled = True Then
            If Me.MouseDrawState = eMouseDrawState.Down Or _HLState Then
                Return _HLColorCLickSolid

            ElseIf Me.SkipStatus = eSkip.Skipped Then
                Return Color.Transparent

            Else
                Return _ColorFillSolid
            End If

        Else

            ' GetFill does not refresh _DisabledSolid itself; only UpdateDimColors does.
            Return _DisabledSolid
        End If


    End Function

#End Region

    ''' <summary>
    ''' This builds an open path along the bottom, left and top edges only; the right side and the
    ''' lower-right and upper-right arcs are not added. AddArc takes a bounding box, so a corner
    ''' size of 6 becomes a 12x12 box.
    ''' </summary>
    Private Function GetListPanelPath(ByVal BaseRect As RectangleF) As GraphicsPath
        Dim ptlist As New GraphicsPath

        'Adjust things if not a panel.

        Dim PadL, PadT, Width, Height As Integer

        If Not Style = eStyle.Panel Then
            If _BorderWidth Mod 2 = 0 Then
                PadL = 0
                PadT = 0
                Width = CInt(BaseRect.Width)
                Height = CInt(BaseRect.Height)

            Else
                PadL = 0
                PadT = 0
                Width = CInt(BaseRect.Width)
                Height = CInt(BaseRect.Height)
            End If

        Else
            PadL = 0
            PadT = 0
            Width = CInt(BaseRect.Width)
            Height = CInt(BaseRect.Height)

        End If
        Dim XS As Integer 'X size -corner size
        Dim YS As Integer 'corner size
        Dim Corners As CornersProperty = daltaRa.Controls.CheckCorners(Me.Corners, BaseRect, True)
        With ptlist
            'Lower right corner and line

            XS = Corners.LowerRight
            YS = Corners.LowerLeft
            .AddLine(PadL + Width - XS, PadT + Height, PadL + YS, PadT + Height)
            If YS > 0 Then
                YS = YS * 2
                .AddArc(PadL, PadT + Height - YS, YS, YS, 90.0F, 90.0F)
            End If

            'Lower left corner and line
            XS = Corners.LowerLeft
            YS = Corners.UpperLeft
            .AddLine(PadL, PadT + Height - XS, PadL, PadT + YS)
            If YS > 0 Then
                YS = YS * 2
                .AddArc(PadL, PadT, YS, YS, 180, 90)
            End If

            'Upper Left corner and line
            XS = Corners.UpperLeft
            YS = Corners.UpperRight
            .AddLine(PadL + XS, PadT, PadL + Width - YS, PadT)

        End With
        Return ptlist
    End Function

#Region "Click Functions"
    ''' <summary>
    ''' ButCLick is raised with Nothing as the args, so handlers must not rely on e. No lock,
    ''' permission or audit check is made on this path.
    ''' </summary>
    Public Sub PerformClick()
        Me.Invalidate(Rectangle.Round(Me.ButtonArea))

        RaiseEvent ButCLick(Me, Nothing)
    End Sub
#End Region
#End Region
#Region "Mouse Events"

    Private Sub Button_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDoubleClick
        ' And binds tighter than Or, so the button counts as locked when Locked is set, or when
        ' CanLock is set and the session user is locked.
        If Me.Locked = True Or Me.CanLock = True And ActiveSession.User.IsLocked Then

            SysAudit.WriteAuditButton(AppGlobals.MyActiveForm & vbTab & " Button Locked: " & vbTab & Me.Text)
        Else
            ' Only List style reacts to double-clicks.
            If _HLStyle = eHLStyle.List Then 'Because of problem in task scroll and double clicks

                ActiveSession.SetNextLogoff(0)

                If Me.Locked = False And Me._ListLocked = False And Me.Authlock = False Then

                    SysAudit.WriteAuditButton(AppGlobals.MyActiveForm & vbTab & " Button Press: " & vbTab & Me.Text & vbTab & "( ButDoubleClick Event)")
                    RaiseEvent ButDoubleCLick(Me, e)
                    Dim gp As GraphicsPath = GetPath()
                    ' ButDoubleCLick is raised first. The message is passed to the parent as
                    ' WM_LBUTTONDBLCLK only when the point is outside both the drawn shape and
                    ' rectSideImage, so double-clicks in transparent corners reach the parent.
                    If Not gp.IsVisible(e.X, e.Y) AndAlso Not rectSideImage.Contains(e.Location) Then

                        SendMessage(Me.Parent.Handle, WM_LBUTTONDBLCLK, IntPtr.Zero, IntPtr.Zero)
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' The press point in client coordinates is the origin for the move threshold and the
    ''' GestureMove offsets.
    ''' </summary>
    Dim StartYVal, StartXVal As Single
    Private Sub Button_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDown
        ' This clears a Move or Down state left over from an earlier press that never saw its
        ' MouseUp.
        If Me.MouseDrawState = eMouseDrawState.Move Or Me.MouseDrawState = eMouseDrawState.Down Then _
        Me.MouseDrawState = eMouseDrawState.None

        If Me.Locked = True Or Me.CanLock = True And ActiveSession.User.IsLocked Then

            SysAudit.WriteAuditButton(AppGlobals.MyActiveForm & vbTab & " Button Locked: " & vbTab & Me.Text)
        Else
            ActiveSession.SetNextLogoff(0)
            TempDat = AppGlobals.MyActiveForm & vbTab & " Button Press: " & vbTab & Me.Text
            ' In help mode the press does nothing and nothing is audited; the release in MouseUp
            ' opens help.
            If Help_ButMode = True Then
                Exit Sub
            End If
            DoublePressed = False


            'I want to get focus on my control so that the focusable parent will be able to Particularly on right panel actions
            'the focus point is not on the control so we need to set the focus. This may wreak havok some where
            If Not Me.Authlock Then
                Me.Focus()
                ' The second press of a double-click only sets DoublePressed. MouseUp then returns
                ' early, so no ButCLick follows, and the MouseDoubleClick handler does the work.
                If e.Clicks = 2 Then
                    DoublePressed = True
                    Exit Sub
                End If
                Dim mybool As Boolean
                ' An ellipse counts every point in the control as a hit. Other shapes use the
                ' path, so the rounded corners are excluded.
                If Me.Shape = eShape.Ellipse Then
                    mybool = True

                Else

                    Using hitPath As GraphicsPath = GetPath()
                        If hitPath.IsVisible(e.X, e.Y) Then
                            mybool = True
                        Else
                            mybool = False
                        End If
                    End Using
                End If
                ' ButPressed is set even when the press misses the shape, and MouseUp requires it
                ' before raising any event.
                ButPressed = True

                If mybool Then
                    Me.MouseDrawState = eMouseDrawState.Selected
                    StartYVal = e.Y
                    StartXVal = e.X
                    RaiseEvent ButMouseDown(Me, e)
                    TempDat &= vbTab & " (" & "Set List scroll start" & ")"

                    If _HLStyle = eHLStyle.Normal Then
                        Me._HLState = True
                        Me.Invalidate(Rectangle.Round(Me.ButtonArea))
                    ElseIf _HLStyle = eHLStyle.Menu Then
                        ' The left 200 pixels of a Menu button open the menu on press, while
                        ' MouseUp raises ButCLick only for X above 200. A press and a release both
                        ' at exactly 200 raise neither.
                        If e.X < 200 Then
                            RaiseEvent MenuOpen(Me, e)
                        End If
                    End If
                End If
            End If
            ' The refresh and the audit write happen even when Authlock blocked the press.
            Me.Refresh()
            SysAudit.WriteAuditButton(TempDat)
        End If
    End Sub
    Private Sub Button_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseMove
        ' This runs for every mouse-move message, so while the button is locked each one raises
        ' LockedButClick and writes an audit line.
        If Me.Locked = True Or Me.CanLock = True And ActiveSession.User.IsLocked Then

            RaiseEvent LockedButClick(Me, e)
            SysAudit.WriteAuditButton(AppGlobals.MyActiveForm & vbTab & " Button Locked: " & vbTab & Me.Text)

        Else

            If Me.MouseDrawState = eMouseDrawState.Selected Then

                ' A press becomes a gesture once the pointer has moved more than 4 pixels on
                ' either axis from the press point, for example from 10,10 to 15,10.
                If Math.Abs(e.Y - StartYVal) > 4 Or Math.Abs(e.X - StartXVal) > 4 Then
                    Me.MouseDrawState = eMouseDrawState.Move

                End If

            End If


            If Me.MouseDrawState = eMouseDrawState.Move Then
                ' Offsets are measured from the press point, not from the previous move, so
                ' GestureMove carries the total displacement so far.
                Dim yval As Single = e.Y - StartYVal
                Dim xval As Single = e.X - StartXVal
                If yval <> 0 Or xval <> 0 Then
                    ' TempMoving limits the audit to one line per gesture, and MouseUp clears it.
                    If TempMoving = False Then
                        SysAudit.WriteAuditButton(AppGlobals.MyActiveForm & vbTab & " Button Gesture " & vbTab & Me.Text & "...")
                        TempMoving = True
                    End If


                    RaiseEvent GestureMove(Me, xval, yval)
                End If
            End If
        End If
    End Sub

    Private Sub RC_List_Button_MouseEnter(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.MouseEnter
        ' A gesture still in Move state drops back to Up when the pointer re-enters, so the
        ' following MouseUp is handled as a plain release rather than a GestureStop.
        If Me.MouseDrawState = eMouseDrawState.Move Then Me.MouseDrawState = eMouseDrawState.Up
    End Sub
    Private Sub Button_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.MouseLeave

    End Sub
    Dim ButPressed As Boolean = False
    Private Sub Button_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseUp
        ' Unlike the other handlers, this check leaves out Locked. Locked is tested further down,
        ' before any event is raised.
        If Me.CanLock = True And ActiveSession.User.IsLocked Then

            SysAudit.WriteAuditButton(AppGlobals.MyActiveForm & vbTab & " Button Locked: " & vbTab & Me.Text)
        Else

            ' The release opens help for this button's HelpIndex and clears Help_ButMode, so one
            ' activation serves one help request. ShowDialog blocks until the help form closes.
            If Help_ButMode = True Then
                SysAudit.WriteAuditButton(AppGlobals.MyActiveForm & vbTab & " Help Active")

                Me.MouseDrawState = eMouseDrawState.Up
                ActiveHelpBut_New.Flashrate = 0 'StopIt
                ActiveHelpBut_New.HLState = False 'Turn off
                Help_ButMode = False
                Dim Fnew As New frmHelp
                Fnew.LoadForm(_HelpIndex, enumHelpType.Normal)
                Fnew.ShowDialog()
                Fnew.Dispose()
                Fnew = Nothing
            Else
                If Me.DoublePressed = True Then

                    Exit Sub
                End If
                TempDat = AppGlobals.MyActiveForm & vbTab & " Button Up: " & vbTab & Me.Text
                If Me.Locked = False And Me.Authlock = False And ButPressed = True Then
                    ' Move is tested first, so a drag never produces a click.
                    If Me.MouseDrawState = eMouseDrawState.Move Then
                        Me.MouseDrawState = eMouseDrawState.Up
                        TempMoving = False

                        TempDat &= vbTab & " (" & "GestureStop Event" & ")"
                        RaiseEvent GestureStop(Me, e)

                    ElseIf Me._HLStyle = eHLStyle.List And Me._ListLocked = False Then
                        Me.Invalidate(Rectangle.Round(Me.ButtonArea))
                        Me.MouseDrawState = eMouseDrawState.Up

                        TempMoving = False
                        TempDat &= vbTab & " (" & "ButClick Event (List)" & ")"
                        RaiseEvent ButCLick(Me, e)
                    ElseIf Me._HLStyle = eHLStyle.Normal And Me.Locked = False Then
                        Me.MouseDrawState = eMouseDrawState.Up
                        Me._HLState = False
                        Me.Invalidate(Rectangle.Round(Me.ButtonArea))
                        TempDat &= vbTab & " (" & "ButMouseUp Event" & ")"
                        RaiseEvent ButMouseUp(Me, e)
                    ElseIf Me._HLStyle = eHLStyle.Menu And Me.Locked = False Then
                        Me.MouseDrawState = eMouseDrawState.Up
                        If e.X > 200 Then
                            Me._HLState = False
                            Me.Invalidate(Rectangle.Round(Me.ButtonArea))
                            TempDat &= vbTab & " (" & "ButMouseUp Event" & ")"
                            RaiseEvent ButCLick(Me, e)
                        End If

                    ElseIf Me._HLStyle = eHLStyle.HLList And Me._ListLocked = False Then
                        Me._HLState = True
                        Me.Invalidate(Rectangle.Round(Me.ButtonArea))
                        Me.MouseDrawState = eMouseDrawState.Up
                        TempMoving = False
                        TempDat &= vbTab & " (" & "ButClick Event (List)" & ")"
                        RaiseEvent ButCLick(Me, e)


                    End If
                End If
                Me.Refresh()
                SysAudit.WriteAuditButton(TempDat)
                ' ButPressed is cleared only here. The DoublePressed early return leaves it set.
                ButPressed = False
            End If
        End If
    End Sub
#End Region
#Region "Mnemonic"

    Protected Overrides Function ProcessMnemonic(ByVal charCode As Char) As Boolean
        ' IsMnemonic looks for the &-prefixed character in Text. As with PerformClick, ButCLick is
        ' raised with Nothing as the args; a locked or unauthorised button does not raise it.
        If CanSelect And IsMnemonic(charCode, Text) Then
            If Me.Locked Or Me.Authlock Or (Me.CanLock And ActiveSession.User.IsLocked) Then Return True
            Me.Select()
            RaiseEvent ButCLick(Me, Nothing)
            Return True
        Else
            Return False
        End If

    End Function
#End Region

    '---------------Clone Members---------------
#Region "Clone Members"

    Function Clone() As Object Implements System.ICloneable.Clone
        ' This is a shallow copy. Blends, fonts, images, the ImageList and the event handler lists
        ' are shared with the original rather than duplicated.
        Return (Me.MemberwiseClone())
    End Function

#End Region
    '---------------Clone Members End---------

    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick

        ' This flips the _HLState field rather than the HLState property, so MouseDrawState is
        ' left alone. One on-off cycle takes two Interval periods.
        If _HLState = True Then
            _HLState = False
        Else
            _HLState = True

        End If
        Me.Invalidate()

    End Sub

#Region "List Button Modes"

    Enum eHLStyle
        None
        Normal
        List
        HLList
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
        Help
        Draging
    End Enum

    Enum eShape
        Ellipse
        Rectangle
        ListPanel
    End Enum

    Enum eSkip
        Normal
        CanSkip
        Skipped
    End Enum

    Enum eStyle
        Button
        Task
        Vars
        Panel
    End Enum

#End Region

End Class
#End Region
