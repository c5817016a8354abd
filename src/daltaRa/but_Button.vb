Imports daltaRa.Common
Imports daltaRa.Data
Imports System.ComponentModel
<Serializable()> _
Public Class but_Button
    Inherits System.Windows.Forms.Control
    Implements ICloneable, Interfaces_VB.iKBText, Interfaces_VB.iFontToFit
    ''' <summary>
    ''' Set only by OnPaint. It is True while the current user lacks AuthTask permission.
    ''' </summary>
    Private AuthLock As Boolean
    Private MouseDrawState As eMouseDrawState = eMouseDrawState.Up
    Private PressedOffset As Integer = 0
    Private Imagept As PointF
    Private ButtonArea, TextArea, TextArea2, TextArea3, TextArea4, ImageArea As RectangleF
    Private ImageSizeUse As Size
    Private LineOffset As Single = 0
    Private _HoverColorBlend(), _ClickColorBlend(), _DisabledBlend() As Color
    Private _HoverColorSolid, _ClickColorSolid, _DisabledSolid As Color
    Private rectSideImage As Rectangle
    ''' <summary>
    ''' Set on the second press of a double-click. MouseUp skips its work while it is True.
    ''' </summary>
    Public DoublePressed As Boolean
    ''' <summary>
    ''' True from an accepted press until the end of the matching MouseUp.
    ''' </summary>
    Private ButPressed As Boolean
    Private TempDat As String
    Private TempMoving As Boolean
    Private DefaultFillType As eFillType
    Public Event SideImageClicked(ByVal sender As but_Button, ByVal e As MouseEventArgs)
    ''' <summary>
    ''' Press coordinates kept between presses. Move deltas and the Drag start test are measured
    ''' against them.
    ''' </summary>
    Private StartYVal As Single
    Private StartXVal As Single

    ''' <summary>
    ''' MemberwiseClone is shallow. Reference fields such as blends, fonts, images, timers and event
    ''' handler lists are shared with the original.
    ''' </summary>
    Public Function Clone() As Object Implements ICloneable.Clone
        Return Me.MemberwiseClone()
    End Function

#Region "_Events"

    Public Event ButCLick(ByVal sender As but_Button, ByVal e As MouseEventArgs)
    Public Event ButCLick_interface(ByVal sender As but_Button, ByVal e As MouseEventArgs)
    Public Event ButMouseUp(ByVal sender As but_Button, ByVal e As MouseEventArgs)
    Public Event ButMouseDown(ByVal sender As but_Button, ByVal e As MouseEventArgs)
    Public Event ButDoubleCLick(ByVal sender As but_Button, ByVal e As MouseEventArgs)
    Public Event ButDrag(ByVal sender As but_Button, ByVal e As MouseEventArgs)
    Public Event ButDragDrop(ByVal sender As but_Button, ByVal e As MouseEventArgs)
    Public Event LockedButClick(ByVal sender As but_Button, ByVal e As System.EventArgs)
    Public Event ButLostFocus(ByVal sender As but_Button, ByVal e As System.EventArgs)
    Public Event GestureMoveSet(ByVal sender As but_Button)
    Public Event GestureMove(ByVal sender As but_Button, ByVal XVal As Single, ByVal YVal As Single)
    Public Event GestureStart(ByVal sender As but_Button, ByVal XVal As Single, ByVal YVal As Single)
    Public Event GestureStop(ByVal sender As but_Button, ByVal e As MouseEventArgs)
    Public Event DragMove(ByVal sender As but_Button, ByVal XVal As Single, ByVal YVal As Single)
    Public Event DragSlide(ByVal sender As but_Button, ByVal XVal As Single, ByVal YVal As Single)
    Public Event AuxTextChanged(ByVal sender As but_Button, ByVal NewVal As String)
    Public Event ShowHelp(ByVal HelpIndex As String)


#End Region

    <System.Runtime.InteropServices.DllImport("user32", EntryPoint:="SendMessageA", CharSet:=System.Runtime.InteropServices.CharSet.Ansi, SetLastError:=True, ExactSpelling:=True)> _
    Private Shared Function SendMessage(ByVal hwnd As IntPtr, ByVal wMsg As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As IntPtr
    End Function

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

    Private fnt() As Font
    Private fcolor() As Color
    Private CurrentFont As Font
    Public Sub New()
        MyBase.New()
        'This call is required by the Windows Form Designer.
        InitializeComponent()
        'Add any initialization after the InitializeComponent() call.
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.ResizeRedraw _
                    Or ControlStyles.UserPaint Or ControlStyles.DoubleBuffer _
               Or ControlStyles.SupportsTransparentBackColor, True)
        UpdateStyles()
        Me.Size = New Size(90, 25)
        ForeColor = System.Drawing.Color.White
        BackColor = System.Drawing.Color.Transparent
        Font = eFont.Font("Arial", 10, FontStyle.Bold)
        UpdateDimBlends()
        UpdateDimColors()

    End Sub

    Public Overrides Function ToString() As String

        ' ToString prefers Text, then a non-empty Tag, then the base description.
        If Me.Text <> "" Then Return Text
        If Tag IsNot Nothing AndAlso Not String.IsNullOrEmpty(Tag.ToString) Then Return Tag.ToString

        Return MyBase.ToString

    End Function

#Region "Properties"

    ''' <summary> Get or Set the Corner Radii </summary>
    <ComponentModel.DesignerSerializationVisibility(ComponentModel.DesignerSerializationVisibility.Content), _
     ComponentModel.Category("Appearance Button"), ComponentModel.Description("Get or Set the Corner Radii")> _
    Public Property Corners() As CornersProperty

        Get
            Return _Corners
        End Get

        Set(ByVal Value As CornersProperty)
            _Corners = Value
            Invalidate()
        End Set
    End Property
    Private _Corners As New CornersProperty(6)

    Public Enum eShape
        Ellipse
        Rectangle
        TriangleUp
        TriangleDown
        TriangleLeft
        TriangleRight
        ListPanel
    End Enum
    <ComponentModel.Category("Appearance Button"), ComponentModel.Description("The Shape of the Button as eShape choices (Ellipse, Rectangle, and Triangles)")> _
    Public Property Shape() As eShape
        Get
            Return _Shape
        End Get

        Set(ByVal Value As eShape)
            _Shape = Value
            Invalidate()
        End Set
    End Property
    Private _Shape As eShape = eShape.Rectangle

    Public Enum eStyle
        Button
        Task
        Vars
        Panel
    End Enum
    <ComponentModel.Category("Appearance Button"), ComponentModel.Description("The Style of the Button as eStyle choices (Button, List, Task, Vars)")> _
    Public Property Style() As eStyle
        Get
            Return _Style
        End Get

        Set(ByVal Value As eStyle)
            _Style = Value
            Invalidate()
        End Set
    End Property
    Private _Style As eStyle = eStyle.Button
    Public Enum eHLStyle
        Normal
        List
        Flash
        None
        Scroll
        Drag
        KeyBoard
        HoldDown
    End Enum
    <ComponentModel.Category("Appearance Button"), ComponentModel.Description("The Highlight Style of the Button as eStyle choices (Button, List)")> _
    Public Property HLStyle() As eHLStyle
        Get
            Return _HLStyle
        End Get

        Set(ByVal Value As eHLStyle)
            _HLStyle = Value
            Invalidate()
        End Set
    End Property
    Private _HLStyle As eHLStyle = eHLStyle.Normal
    <ComponentModel.Category("Appearance Button"), ComponentModel.Description("The scroll pause setting as Integer")> _
     Public Property ScrollPAuse() As Integer
        Get
            Return _ScrollPause
        End Get
        Set(ByVal value As Integer)
            _ScrollPause = value
        End Set
    End Property
    Private _ScrollPause As Integer = 300
    <ComponentModel.Category("Appearance Button"), ComponentModel.Description("The acceleration rate for the scrolling as Integer")> _
     Public Property ScrollAccelRate() As Integer
        Get
            Return _ScrollAccelRate
        End Get
        Set(ByVal value As Integer)
            _ScrollAccelRate = value
        End Set
    End Property
    Private _ScrollAccelRate As Integer = 0
    <ComponentModel.Category("Appearance Button"), ComponentModel.Description("Get or Set the Border width"), ComponentModel.DefaultValue(1)> _
    Public Property Flashrate() As Single
        Get
            Return _Flashrate
        End Get
        Set(ByVal value As Single)
            _Flashrate = value
            If _Flashrate = 0 Then
                Timer1.Enabled = False
                ' A button named HELPING_BUT switches the shared help mode on and off with its
                ' flashing. While help mode is on, a press on any button opens help instead of
                ' acting.
                If Me.Name = "HELPING_BUT" Then Help_ButMode = False
            Else
                Timer1.Enabled = True
                ' Flashrate is in seconds and Interval is in milliseconds, so 0.5 gives 500 ms.
                ' Timer.Interval rejects values that round below 1, which includes negative rates.
                Timer1.Interval = _Flashrate * 1000
                If Me.Name = "HELPING_BUT" Then Help_ButMode = True
            End If
        End Set
    End Property
    Private _Flashrate As Single

    <ComponentModel.Category("Appearance Button"), ComponentModel.Description("The Highlight Status of the Button as boolean")> _
    Public Property HLState() As Boolean
        Get
            Return _HLState
        End Get

        Set(ByVal Value As Boolean)
            _HLState = Value
            ' Setting HLState through the property drops any Down or Selected state. Code that
            ' must keep the press state writes _HLState directly.
            MouseDrawState = eMouseDrawState.None
            Invalidate()
        End Set
    End Property
    Private _HLState As Boolean = False
    Public Property Locked() As Boolean
        Get
            Return _Locked
        End Get

        Set(ByVal Value As Boolean)
            _Locked = Value
            Invalidate()
        End Set
    End Property
    Private _Locked As Boolean = False
    Public Property AuthTask() As Common.EnumPermission
        Get
            Return _permission
        End Get

        Set(ByVal Value As EnumPermission)
            _permission = Value
        End Set
    End Property
    Private _permission As EnumPermission
    Public Property ExtraTag() As Object
        Get
            Return _extraTag
        End Get
        Set(ByVal Value As Object)
            _extraTag = Value
        End Set
    End Property
    Private _extraTag As Object = Nothing
    Public Enum eMouseDrawState
        None
        Over
        Down
        Up
        Selected
        UnSelected
        Move
        Draging
    End Enum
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
    Private _DimFactorHover As Integer = 50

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
    Private _DimFactorClick As Integer = -25
#Region "Border Fill"
    Public Property BorderShow() As Boolean
        Get
            Return _BorderShow
        End Get

        Set(ByVal Value As Boolean)
            _BorderShow = Value
            ' Hiding the border zeroes its width. Setting BorderShow back to True leaves the width
            ' at 0, so BorderWidth must be set again for a border to appear.
            If Not Value Then _BorderWidth = 0
            Invalidate()
        End Set
    End Property
    Private _BorderShow As Boolean = True
    ''' <summary> Get or Set the Border width </summary>
    Public Property BorderWidth() As Integer
        Get
            Return _BorderWidth
        End Get

        Set(ByVal Value As Integer)
            _BorderWidth = Value
            Invalidate()
        End Set
    End Property
    Private _BorderWidth As Integer = 1
    Public Property BorderShadeType() As System.Drawing.Drawing2D.LinearGradientMode
        Get
            Return _BorderShadeType
        End Get

        Set(ByVal Value As System.Drawing.Drawing2D.LinearGradientMode)
            _BorderShadeType = Value
            Invalidate()
        End Set
    End Property
    Private _BorderShadeType As Drawing2D.LinearGradientMode = Drawing2D.LinearGradientMode.Vertical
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
    Private _BorderFillBlend As DaltaraControlClass = New DaltaraControlClass( _
         New Color() {Color.White, Color.Gray}, New Single() {0.0F, 1.0F})
#End Region

#Region "color fill"
    Public Enum eFillType
        Solid
        GradientLinear
        GradientPath
    End Enum
    Public Property FillType() As eFillType
        Get
            Return _FillType
        End Get

        Set(ByVal Value As eFillType)
            _FillType = Value
            ' OnPaint reloads DefaultFillType from FillType on each authorised paint, and forces
            ' Solid while unauthorised.
            DefaultFillType = _FillType
            Invalidate()
        End Set
    End Property
    Private _FillType As eFillType = eFillType.Solid
    Public Property FillTypeLinear() As Drawing2D.LinearGradientMode
        Get
            Return _FillTypeLinear
        End Get

        Set(ByVal Value As Drawing2D.LinearGradientMode)
            _FillTypeLinear = Value
            Invalidate()
        End Set
    End Property
    Private _FillTypeLinear As Drawing2D.LinearGradientMode = Drawing2D.LinearGradientMode.Vertical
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
    Private _ColorFillSolid As Color = System.Drawing.SystemColors.Control
    Public Property ColorFillBlend() As daltaraControlClass
        Get
            Return _ColorFillBlend
        End Get

        Set(ByVal Value As daltaraControlClass)
            _ColorFillBlend = Value
            UpdateDimBlends()
            Invalidate()
        End Set
    End Property
    Private _ColorFillBlend As DaltaraControlClass = New DaltaraControlClass( _
         New Color() {Color.White, Drawing.Color.DarkGray, Drawing.Color.Black}, _
                 New Single() {0.0F, 1.0F / 2.0F, 1.0F})


    Public Property HLColorClick() As DaltaraControlClass
        Get
            Return _HLColorCLick
        End Get

        Set(ByVal value As DaltaraControlClass)
            _HLColorCLick = value
        End Set
    End Property
    Private _HLColorCLick As DaltaraControlClass = New DaltaraControlClass( _
         New Color() {Color.Black, Color.DarkBlue, Color.RoyalBlue}, _
                 New Single() {0.0F, 1.0F / 2.0F, 1.0F})
    Public Property HLColorClickSolid() As Color
        Get
            Return _HLColorCLickSolid
        End Get

        Set(ByVal value As Color)
            _HLColorCLickSolid = value
        End Set
    End Property
    Private _HLColorCLickSolid As Color = System.Drawing.SystemColors.Control

#End Region

#Region "TextForm"
    ''' <summary> Primary text </summary>
    Public Overrides Property Text As String
        Get
            Return _Text
        End Get

        Set(ByVal value As String)
            _Text = Value

            Invalidate()
        End Set
    End Property
    Private _Text As String = ""

    Public Property AuxText() As String Implements Interfaces_VB.iKBText.AuxText
        Get
            Return _AuxText
        End Get

        Set(ByVal Value As String)
            _AuxText = Value
            RaiseEvent AuxTextChanged(Me, Value)
            Invalidate()
        End Set
    End Property
    Private _AuxText As String = ""

    Public Property AuxFont() As Font
        Get
            Return _AuxFont
        End Get

        Set(ByVal Value As Font)
            _AuxFont = Value

            Invalidate()
        End Set
    End Property
    Private _AuxFont As Font = eFont.Font("Calibri", SysTools.sn(10), FontStyle.Regular)

    Public Property AuxForeColor() As Color
        Get
            Return _AuxForeColor
        End Get

        Set(ByVal Value As Color)
            _AuxForeColor = Value
            Invalidate()
        End Set
    End Property
    Private _AuxForeColor As Color = Color.Gray

    Public Property AuxTextAlign() As System.Drawing.ContentAlignment
        Get
            Return _AuxTextAlign
        End Get

        Set(ByVal Value As System.Drawing.ContentAlignment)
            _AuxTextAlign = Value
            Invalidate()
        End Set
    End Property
    Private _AuxTextAlign As System.Drawing.ContentAlignment = System.Drawing.ContentAlignment.MiddleCenter

    Public Property AuxTextMargin() As System.Windows.Forms.Padding
        Get
            Return _AuxTextMargin
        End Get

        Set(ByVal Value As Windows.Forms.Padding)
            _AuxTextMargin = Value
            Invalidate()
        End Set
    End Property
    Private _AuxTextMargin As System.Windows.Forms.Padding = New Padding(2)

    Public Property AuxSpacePercent() As Single
        Get
            ' Stored as a fraction and exposed as a percentage. Setting 40 stores 0.4, and the
            ' getter returns 40.
            Return _AuxSpacePercent * 100
        End Get

        Set(ByVal Value As Single)
            _AuxSpacePercent = Value / 100
            Invalidate()
        End Set
    End Property
    Private _AuxSpacePercent As Single

    Public Property TextSmoothingMode() As System.Drawing.Text.TextRenderingHint
        Get
            Return _TextSmoothingMode
        End Get

        Set(ByVal Value As System.Drawing.Text.TextRenderingHint)
            _TextSmoothingMode = Value
            Invalidate()
        End Set
    End Property
    Private _TextSmoothingMode As System.Drawing.Text.TextRenderingHint = System.Drawing.Text.TextRenderingHint.ClearTypeGridFit

    Public Property TextAlign() As System.Drawing.ContentAlignment
        Get
            Return _TextAlign
        End Get

        Set(ByVal Value As System.Drawing.ContentAlignment)
            _TextAlign = Value
            Invalidate()
        End Set
    End Property
    Private _TextAlign As System.Drawing.ContentAlignment = System.Drawing.ContentAlignment.MiddleCenter

    Public Property TextMargin() As System.Windows.Forms.Padding
        Get
            Return _TextMargin
        End Get

        Set(ByVal Value As System.Windows.Forms.Padding)
            _TextMargin = Value
            Invalidate()
        End Set
    End Property
    Private _TextMargin As System.Windows.Forms.Padding = New Padding(2)

    Public Property TextImageRelation() As System.Windows.Forms.TextImageRelation
        Get
            Return _TextImageRelation
        End Get

        Set(ByVal Value As System.Windows.Forms.TextImageRelation)
            _TextImageRelation = Value
            Invalidate()
        End Set
    End Property
    Private _TextImageRelation As System.Windows.Forms.TextImageRelation = System.Windows.Forms.TextImageRelation.Overlay

    Public Property TextShadowShow() As Boolean
        Get
            Return _TextShadowShow
        End Get

        Set(ByVal Value As Boolean)
            _TextShadowShow = Value
            Invalidate()
        End Set
    End Property
    Private _TextShadowShow As Boolean = False

    Public Property TextShadow() As Color
        Get
            Return _TextShadow
        End Get

        Set(ByVal Value As Color)
            _TextShadow = Value

            Invalidate()
        End Set
    End Property
    Private _TextShadow As Color = Color.MidnightBlue
    Public Property HelpIndex() As String
        Get
            Return _HelpIndex
        End Get
        Set(ByVal Value As String)
            _HelpIndex = Value
        End Set
    End Property
    Private _HelpIndex As String
    Public Property CanLock() As Boolean
        Get
            Return _CanLock
        End Get
        Set(ByVal Value As Boolean)
            _CanLock = Value
        End Set
    End Property
    Private _CanLock As Boolean = True

#Region "Disabled"
    ''' <summary> Disabled overlay </summary>
    Public Property DisColorFillBlend() As daltaraControlClass
        Get
            Return _DisColorFillBlend
        End Get

        Set(ByVal Value As DaltaraControlClass)
            _DisColorFillBlend = Value
            UpdateDimBlends()
            Invalidate()
        End Set
    End Property
    Private _DisColorFillBlend As DaltaraControlClass = Nothing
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
    Private _DisBorderFillBlend As DaltaraControlClass = New DaltaraControlClass( _
         New Color() {Color.FromArgb(50, 50, 50), Color.FromArgb(50, 50, 50)}, _
                 New Single() {0.0F, 1.0F})
    Public Property DisabledTextCol() As Color
        Get
            Return _DisabledTextCol
        End Get

        Set(ByVal Value As Color)
            _DisabledTextCol = Value
            Invalidate()
        End Set
    End Property
    Private _DisabledTextCol As Color = Color.FromArgb(50, 50, 50)

#End Region

#End Region

#Region "ImageForm"
    Public Property Image() As System.Drawing.Image
        Get
            Return _Image
        End Get

        Set(ByVal Value As System.Drawing.Image)
            _Image = Value
            Invalidate()
        End Set
    End Property
    Private _Image As System.Drawing.Image = Nothing

    Public Property ImageAlign() As System.Drawing.ContentAlignment
        Get
            Return _ImageAlign
        End Get

        Set(ByVal Value As System.Drawing.ContentAlignment)
            _ImageAlign = Value
            Invalidate()
        End Set
    End Property
    Private _ImageAlign As System.Drawing.ContentAlignment = System.Drawing.ContentAlignment.MiddleCenter

    Public Property ImageSize() As Size
        Get
            Return _ImageSize
        End Get

        Set(ByVal Value As Size)
            _ImageSize = Value
            Invalidate()
        End Set
    End Property
    Private _ImageSize As Size = New Size(16, 16)

    Public Property ImagePosition() As PointF
        Get
            Return _ImagePosition
        End Get

        Set(ByVal Value As PointF)
            _ImagePosition = Value
            Invalidate()
        End Set
    End Property
    Private _ImagePosition As PointF = New PointF(-1, -1)

    Public Property Imagelist() As ImageList
        Get
            Return _Imagelist
        End Get

        Set(ByVal Value As ImageList)
            _Imagelist = Value
            Invalidate()
        End Set
    End Property
    Private _Imagelist As New ImageList
    Public Property ImageIndex() As Integer
        Get
            Return _ImageIndex
        End Get

        Set(ByVal Value As Integer)
            ' An index out of range, or an empty list, is ignored. Both ImageIndex and Image keep
            ' their previous values.
            If Imagelist.Images.Count > 0 Then
                If Value >= 0 And Value < Imagelist.Images.Count Then
                    _ImageIndex = Value
                    Image = Imagelist.Images(Value)
                    Invalidate()
                End If
            End If
        End Set
    End Property
    Private _ImageIndex As Integer
#End Region

#Region "side image"
    Public Property SideImage() As System.Drawing.Image
        Get
            Return _SideImage
        End Get

        Set(ByVal Value As System.Drawing.Image)
            _SideImage = Value
            ' set default
            If Not Value Is Nothing Then _SideImageSize = Value.Size
            Invalidate()
        End Set
    End Property

    Private _SideImage As System.Drawing.Image = Nothing
    Public Property SideImageSize() As Size
        Get
            Return _SideImageSize
        End Get

        Set(ByVal Value As Size)
            _SideImageSize = Value
            Invalidate()
        End Set
    End Property

    Private _SideImageSize As Size = New Size(48, 48)
    Public Property SideImageIsClickable() As Boolean
        Get
            Return _SideImageIsClickable
        End Get

        Set(ByVal Value As Boolean)
            _SideImageIsClickable = Value
        End Set
    End Property
    Private _SideImageIsClickable As Boolean = False
    Public Property SideImageBehindText() As Boolean
        Get
            Return _SideImageBehindText
        End Get
        Set(ByVal Value As Boolean)
            _SideImageBehindText = Value
            Invalidate()
        End Set
    End Property
    Private _SideImageBehindText As Boolean = True
    Public Property SideImageAlign() As System.Drawing.ContentAlignment
        Get
            Return _SideImageAlign
        End Get
        Set(ByVal value As System.Drawing.ContentAlignment)
            _SideImageAlign = value
            Invalidate()
        End Set
    End Property
    Private _SideImageAlign As System.Drawing.ContentAlignment = System.Drawing.ContentAlignment.MiddleLeft


    ''' <summary> Center and Focal points for Path Gradient blend </summary>
    Public Property FocalPoints() As cFocalPoints
        Get
            Return _FocalPoints
        End Get

        Set(ByVal Value As cFocalPoints)
            _FocalPoints = Value
            Me.CenterPtTracker.TrackerRectangle = Me.CenterPtTrackerRectangle
            Me.FocusPtTracker.TrackerRectangle = Me.FocusPtTrackerRectangle
            Invalidate()
        End Set
    End Property
    Private _FocalPoints As cFocalPoints = New cFocalPoints(0.5, 0.5, 0, 0)
    ''' <summary>
    ''' The tracker is a 10 x 10 box centred on the scaled point. 0.5, 0.5 on a 90 x 25 control
    ''' gives (40, 7.5, 10, 10).
    ''' </summary>
    Private Function CenterPtTrackerRectangle() As RectangleF
        Return New RectangleF(FocalPoints.CenterPoint.X * Width - 5, _
                              FocalPoints.CenterPoint.Y * Height - 5, _
                              10, 10)
    End Function
    Private Function FocusPtTrackerRectangle() As RectangleF
        Return New RectangleF(FocalPoints.FocusScales.X * Width - 5, _
                              FocalPoints.FocusScales.Y * Height - 5, _
                              10, 10)
    End Function
    Public Property CenterPtTracker() As DesignerRectTracker
        Get
            Return _CenterPtTracker
        End Get
        Set(ByVal Value As DesignerRectTracker)
            _CenterPtTracker = Value
        End Set
    End Property
    Private _CenterPtTracker As DesignerRectTracker = New DesignerRectTracker
    Public Property FocusPtTracker() As DesignerRectTracker
        Get
            Return _FocusPtTracker
        End Get
        Set(ByVal Value As DesignerRectTracker)
            _FocusPtTracker = Value
        End Set
    End Property
    Private _FocusPtTracker As DesignerRectTracker = New DesignerRectTracker
#End Region

#End Region

#Region "FigureSizes"

    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)

        e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        e.Graphics.TextRenderingHint = Me._TextSmoothingMode
        LineOffset = 0.0F
        Dim Bordcol As DaltaraControlClass
        Dim TextColor, AuxTextColor, TextShadowCol As Color

        If Enabled Then
            ' Permission is checked at paint time only. The mouse handlers read AuthLock as set by
            ' the most recent paint while enabled. An unauthorised button gets the disabled border
            ' and a solid fill, but keeps its normal text colours.
            If Data.Authority.IsAuthorised(_permission) Then
                AuthLock = False
                Bordcol = BorderFillBlend
                TextColor = ForeColor
                AuxTextColor = AuxForeColor
                TextShadowCol = TextShadow
                DefaultFillType = FillType
            Else
                AuthLock = True
                Bordcol = _DisBorderFillBlend
                TextColor = ForeColor
                AuxTextColor = AuxForeColor
                TextShadowCol = TextShadow
                DefaultFillType = eFillType.Solid
            End If
        Else
            Bordcol = _DisBorderFillBlend
            TextColor = DisabledTextCol
            AuxTextColor = DisabledTextCol
            TextShadowCol = GroupColors.GrayTheColor(TextShadow)
        End If

        ' With a border, the path is one pixel smaller than the control so the outline's right and
        ' bottom edges land on pixels inside the control. Together with the Inset pen below, this
        ' keeps the stroke inside the path.
        If BorderShow And BorderWidth > 0 Then
            ButtonArea = AdjustRect(New RectangleF(0, 0, Size.Width - 1, Size.Height - 1), Me.Padding)
        Else
            ButtonArea = AdjustRect(New RectangleF(0, 0, Size.Width, Size.Height), Me.Padding)
        End If

        Dim mypen As Pen
        Dim drawPath As Drawing2D.GraphicsPath
        drawPath = Me.GetPath()
        Dim ImagePos As PointF

        ' A BackgroundImage replaces the fill completely. The border, images and text are still
        ' drawn.
        If BackgroundImage Is Nothing Then
            Select Case DefaultFillType

                Case eFillType.Solid
                    'SET SOLID FILL TO drawPath
                    Using bfill As Brush = New SolidBrush(Me.GetFill())
                        e.Graphics.FillPath(bfill, drawPath)
                    End Using

                Case eFillType.GradientPath
                    Using pthgrad As Drawing2D.PathGradientBrush = New Drawing2D.PathGradientBrush(drawPath)
                        Dim cblnd As New Drawing2D.ColorBlend
                        cblnd.Colors = GetFillBlend()
                        ' Positions always come from ColorFillBlend, even when the colours come
                        ' from the click or disabled blend. ColorBlend needs Colors and Positions
                        ' of equal length, so HLColorClick and DisColorFillBlend must hold as many
                        ' colours as ColorFillBlend.
                        cblnd.Positions = ColorFillBlend.iPoint
                        pthgrad.FocusScales = Me.FocalPoints.FocusScales
                        ' FocalPoints.CenterPoint holds fractions of the control size. For
                        ' example, 0.5, 0.5 on a 90 x 25 control gives a centre of (45, 12.5).
                        ' FocusScales is passed through unchanged.
                        pthgrad.centerpoint = New PointF(Width * FocalPoints.centerpoint.X, Height * FocalPoints.centerpoint.Y)
                        pthgrad.InterpolationColors = cblnd
                        e.Graphics.FillPath(pthgrad, drawPath)
                    End Using
                Case eFillType.GradientLinear
                    Using lingrad As New Drawing2D.LinearGradientBrush(Me.ButtonArea, Color.White, Color.White, FillTypeLinear)
                        Dim cblnd As New Drawing2D.ColorBlend
                        cblnd.Colors = GetFillBlend()
                        cblnd.Positions = ColorFillBlend.iPoint
                        lingrad.InterpolationColors = cblnd
                        e.Graphics.FillPath(lingrad, drawPath)
                    End Using
            End Select
        End If
        If BorderShow And BorderWidth > 0 Then
            Using lingrad As New Drawing2D.LinearGradientBrush(Me.ButtonArea, Color.White, Color.White, BorderShadeType)
                Dim cblnd As New Drawing2D.ColorBlend
                cblnd.Colors = Bordcol.iColor
                cblnd.Positions = Bordcol.iPoint
                lingrad.InterpolationColors = cblnd
                mypen = New Pen(lingrad, Me._BorderWidth)
                mypen.Alignment = Drawing2D.PenAlignment.Inset
            End Using
            e.Graphics.DrawPath(mypen, drawPath)
            mypen.Dispose()
        End If

        ' Drawing Side Image
        ImagePos = Me.ImageLocation(GetStringFormat(Me.SideImageAlign), _
                                    Me.Size, Me.SideImageSize)
        ' The side-image bounds are stored on every paint. The mouse handlers hit-test against
        ' this rectangle, so it reflects the last paint, not the current properties.
        rectSideImage = New Rectangle(CInt(ImagePos.X), CInt(ImagePos.Y), _
                SideImageSize.Width, SideImageSize.Height)
        ' SideImageBehindText decides the layer. When True the side image is drawn here, under the
        ' text. Otherwise it is drawn after the text, near the end of OnPaint.
        If SideImageBehindText AndAlso SideImage IsNot Nothing Then
            If Me.Enabled = True Then
                e.Graphics.DrawImage(SideImage, ImagePos.X, ImagePos.Y, _
                               SideImageSize.Width, SideImageSize.Height)
            Else
                Using disBmp As New Bitmap(SideImage, SideImageSize.Width, SideImageSize.Height)
                    ControlPaint.DrawImageDisabled(e.Graphics, disBmp, _
                                ImagePos.X, ImagePos.Y, BackColor)
                End Using
            End If
        End If

        Me.SetImageAndText(e.Graphics)

        Dim graph As Graphics
        If Me.Image IsNot Nothing Then
            If Me.Enabled = True Then
                If BackgroundImageLayout = ImageLayout.Stretch Then
                    graph = e.Graphics
                    graph.SetClip(drawPath)
                    graph.DrawImage(Me.Image, Me._BorderWidth, Me._BorderWidth, _
                                    Me.Width - Me._BorderWidth * 2, Me.Height - Me._BorderWidth * 2)
                    graph.ResetClip()
                Else
                    e.Graphics.DrawImage(Me.Image, Imagept.X, Imagept.Y, Me.ImageSize.Width, Me.ImageSize.Height)
                End If
            Else
                ControlPaint.DrawImageDisabled(e.Graphics, Me.Image, CInt(Imagept.X), CInt(Imagept.Y), Me.BackColor)
            End If
        End If
        drawPath.Dispose()
        '  Drawing  Text Shadow
        If TextShadowShow Then
            ' TextArea and TextArea2 are fields reused by the main text drawing below, so each
            ' shadow offset is undone straight after its draw.
            Using shadowBrush As New SolidBrush(TextShadowCol)
                TextArea.Offset(1, 1)
                e.Graphics.DrawString(Text, Font, shadowBrush, _
                                TextArea, GetStringFormat(TextAlign))
                TextArea.Offset(-1, -1)
                If _Style = eStyle.Task Or _Style = eStyle.Vars Then
                    TextArea2.Offset(1, 1)
                    e.Graphics.DrawString(AuxText, _AuxFont, shadowBrush, _
                                    TextArea2, GetStringFormat(AuxTextAlign))
                    TextArea2.Offset(-1, -1)
                End If
            End Using
        End If

        'Drawing Text 
        Using textBrush As New SolidBrush(TextColor), auxBrush As New SolidBrush(AuxTextColor)
            If _Style = eStyle.Button Or _Style = eStyle.Panel Then
                e.Graphics.DrawString(Text, Font, textBrush, _
                            TextArea, GetStringFormat(TextAlign))
            ElseIf _Style = eStyle.Task Then
                e.Graphics.DrawString(Text, Font, textBrush, _
                                TextArea, GetStringFormat(TextAlign))
                e.Graphics.DrawString(AuxText, _AuxFont, auxBrush, _
                                TextArea2, GetStringFormat(AuxTextAlign))
            ElseIf _Style = eStyle.Vars Then
                e.Graphics.DrawString(Text, Font, textBrush, _
                                TextArea, GetStringFormat(TextAlign))
                e.Graphics.DrawString(AuxText, _AuxFont, auxBrush, _
                                TextArea2, GetStringFormat(AuxTextAlign))
            End If
        End Using


        If Not SideImageBehindText AndAlso SideImage IsNot Nothing Then
            If Me.Enabled = True Then
                e.Graphics.DrawImage(SideImage, ImagePos.X, ImagePos.Y, SideImageSize.Width, SideImageSize.Height)
            Else
                Using disBmp As New Bitmap(SideImage, SideImageSize.Width, SideImageSize.Height)
                    ControlPaint.DrawImageDisabled(e.Graphics, disBmp, ImagePos.X, ImagePos.Y, BackColor)
                End Using
            End If
        End If
    End Sub
#End Region

#Region "Private Functions"
    ''' <summary>
    ''' When fnt is set, Index must lie within its bounds. When fnt is Nothing, the font falls back
    ''' to Calibri 12 regardless of Index.
    ''' </summary>
    Private Sub SetCurrentFont(ByVal Index As Integer)
        If IsNothing(fnt) Then
            CurrentFont = eFont.Font("Calibri", 12, FontStyle.Regular)
        Else
            CurrentFont = eFont.Font(fnt(Index).Name, fnt(Index).SizeInPoints, fnt(Index).Style)
        End If
    End Sub
    Private Sub ChangeFontName(ByVal fname As String)
        CurrentFont = eFont.Font(fname, CurrentFont.SizeInPoints, CurrentFont.Style)
    End Sub

    Private Sub ChangeFontSize(ByVal fsize As Integer)
        CurrentFont = eFont.Font(CurrentFont.Name, fsize, CurrentFont.Style)
    End Sub
    ''' <summary>
    ''' Val 1 adds the style bits. Any other value toggles them, so calling it twice with the same
    ''' style restores the original. For example, Bold Or Italic, toggled with Bold, leaves Italic.
    ''' </summary>
    Private Sub ChangeFontStyle(ByVal FStyle As Drawing.FontStyle, Optional ByVal Val As Integer = 1)
        If Val = 1 Then
            CurrentFont = eFont.Font(CurrentFont.Name, CurrentFont.SizeInPoints, CurrentFont.Style Or FStyle)
        Else
            CurrentFont = eFont.Font(CurrentFont.Name, CurrentFont.SizeInPoints, CurrentFont.Style Xor FStyle)
        End If
    End Sub

    ''' <summary>
    ''' Returns a new path on each call, and the caller owns it. OnPaint disposes its own copy. The
    ''' triangle shapes are built from ButtonArea.
    ''' </summary>
    Private Function GetPath() As Drawing2D.GraphicsPath
        Dim drawPath As New Drawing2D.GraphicsPath
        Select Case _Shape
            Case eShape.Ellipse
                drawPath.AddEllipse(ButtonArea)
            Case eShape.Rectangle
                drawPath.Dispose()
                drawPath = GetRoundedRectPath(ButtonArea, Corners, True)

            Case eShape.ListPanel
                drawPath.Dispose()
                drawPath = GetListPanelPath(ButtonArea)
            Case eShape.TriangleUp
                Dim oPtsF() As PointF = New PointF() {New PointF(CSng(ButtonArea.X + ButtonArea.Width / 2), _
                ButtonArea.Y), _
                New PointF(ButtonArea.X + ButtonArea.Width, _
                ButtonArea.Y + ButtonArea.Height), _
                New PointF(ButtonArea.X, _
                ButtonArea.Y + ButtonArea.Height)}
                drawPath.AddPolygon(oPtsF)
            Case eShape.TriangleDown
                Dim oPtsF() As PointF = New PointF() {New PointF(ButtonArea.X, _
                    ButtonArea.Y), _
                    New PointF(CSng(ButtonArea.X + (ButtonArea.Width / 2)), _
                    ButtonArea.Y + ButtonArea.Height), _
                    New PointF(ButtonArea.X + ButtonArea.Width, _
                    ButtonArea.Y)}
                drawPath.AddPolygon(oPtsF)
            Case eShape.TriangleLeft
                Dim oPtsF() As PointF = New PointF() {New PointF(ButtonArea.X, _
                    CSng((ButtonArea.Y + (ButtonArea.Height / 2)))), _
                    New PointF(ButtonArea.X + ButtonArea.Width, _
                    ButtonArea.Y), _
                    New PointF(ButtonArea.X + ButtonArea.Width, _
                    ButtonArea.Y + ButtonArea.Height)}
                drawPath.AddPolygon(oPtsF)
            Case eShape.TriangleRight
                Dim oPtsF() As PointF = New PointF() {New PointF(ButtonArea.X, _
                    ButtonArea.Y), _
                    New PointF(ButtonArea.X + ButtonArea.Width, _
                    CSng((ButtonArea.Y + (ButtonArea.Height / 2)))), _
                    New PointF(ButtonArea.X, _
                    ButtonArea.Y + ButtonArea.Height)}
                drawPath.AddPolygon(oPtsF)
        End Select
        Return drawPath

    End Function

    ''' <summary>
    ''' PressedOffset shifts the text and image down 1 pixel while the button is held down.
    ''' ImageSizeUse is zero when there is no Image, so no space is reserved for it.
    ''' </summary>
    Private Sub SetImageAndText(ByVal g As Graphics)
        PressedOffset = 0
        If MouseDrawState = eMouseDrawState.Down Then
            PressedOffset = 1
        End If

        Dim TextSize As SizeF
        If (Not (Me.Image) Is Nothing) Then
            Me.ImageSizeUse = Me.ImageSize
        Else
            Me.ImageSizeUse = New Size(0, 0)
        End If

        If _Style = eStyle.Button Or _Style = eStyle.Panel Then
            Select Case Me.TextImageRelation
                Case Windows.Forms.TextImageRelation.Overlay,
                    Windows.Forms.TextImageRelation.ImageAboveText,
                    Windows.Forms.TextImageRelation.TextAboveImage
                    TextArea = AdjustRect(Me.ButtonArea, Me._TextMargin)
                    Me.ImageArea = Me.ButtonArea
                    TextArea.Y += Me.PressedOffset
                    Me.Imagept = Me.ImageLocation(GetStringFormat(Me.ImageAlign), _
                                                Me.ButtonArea.Size, Me.ImageSizeUse)
                    Me.Imagept.X += Me.ButtonArea.X

                Case Windows.Forms.TextImageRelation.ImageBeforeText
                    TextSize = g.MeasureString(Me.Text, Me.Font)
                    TextArea = AdjustRect(Me.ButtonArea, Me._TextMargin)
                    TextArea.Width -= (Me.ImageSizeUse.Width - 4)
                    TextArea.Y += Me.PressedOffset
                    Me.ImageArea = New RectangleF((Me.TextArea.X - Me.ImageSizeUse.Width), (Me.ButtonArea.Y), Me.ImageSizeUse.Width, Me.ImageSizeUse.Height)

                    Me.Imagept = Me.ImageLocation(GetStringFormat(Me.ImageAlign), _
                                                Me.ButtonArea.Size, Me.ImageArea.Size)
                    Select Case GetStringFormat(TextAlign).Alignment
                        Case StringAlignment.Center
                            ' Centres the image-plus-text pair. ButtonArea X 0 and width 90, with
                            ' text 40 wide and image 16 wide, gives Imagept.X = (90 - 40 - 16) / 2
                            ' = 17.
                            Imagept.X = Me.ButtonArea.X + (Me.ButtonArea.Width - TextSize.Width - Me.ImageSizeUse.Width) / 2
                            TextArea.X = Me.ButtonArea.X + Me.ImageSizeUse.Width
                        Case StringAlignment.Near
                            Imagept.X = Me.ButtonArea.X + 4
                            TextArea.X = Me.ButtonArea.X + Me.ImageSizeUse.Width + 4
                        Case StringAlignment.Far
                            Imagept.X = Me.ButtonArea.X + TextArea.Width - TextSize.Width - 12
                            TextArea.X = Me.ButtonArea.X + Me.ImageSizeUse.Width - 8
                    End Select
                Case Windows.Forms.TextImageRelation.TextBeforeImage
                    TextSize = g.MeasureString(Me.Text, Me.Font)
                    TextArea = AdjustRect(Me.ButtonArea, Me._TextMargin)
                    TextArea.Width -= (Me.ImageSizeUse.Width - 8)
                    TextArea.Y += Me.PressedOffset
                    Me.ImageArea = New RectangleF((Me.TextArea.X), (Me.ButtonArea.Y), Me.ImageSizeUse.Width, Me.ImageSizeUse.Height)

                    Me.Imagept = Me.ImageLocation(GetStringFormat(Me.ImageAlign), _
                                                Me.ButtonArea.Size, Me.ImageArea.Size)
                    Select Case GetStringFormat(TextAlign).Alignment
                        Case StringAlignment.Center
                            Imagept.X = (TextArea.Width - TextSize.Width) / 2 + TextSize.Width
                            TextArea.X = -4
                        Case StringAlignment.Near
                            Imagept.X = TextSize.Width + 8
                            TextArea.X = 4
                        Case StringAlignment.Far
                            Imagept.X = TextArea.Width - 12
                            TextArea.X = -16
                    End Select
            End Select
            ' The vertical offset is applied after any of the three relation branches, so every
            ' image position includes the pressed shift.
            Me.Imagept.Y += (PressedOffset + Me.ButtonArea.Y)

        ElseIf _Style = eStyle.Task Then
            ' _AuxSpacePercent is a fraction of the height. At 40% and height 50, HeightHalf is
            ' 20, which goes into the main text's bottom padding. The aux text's top padding gets
            ' the remaining 30. With the default of 0, the aux area starts at the full height.
            Dim HeightHalf As Integer = CInt(ButtonArea.Height * _AuxSpacePercent)
            With Me._TextMargin
                TextSize = g.MeasureString(Me.Text, Me.Font)
                TextArea = AdjustRect(Me.ButtonArea, New Padding(.Left, .Top, .Right, HeightHalf + .Bottom))
                TextArea.Y += Me.PressedOffset
            End With
            Dim TheAuxArea As Integer = CInt(ButtonArea.Height - ButtonArea.Height * _AuxSpacePercent)
            With Me._AuxTextMargin
                TextSize = g.MeasureString(Me.Auxtext, Me.AuxFont)
                TextArea2 = AdjustRect(Me.ButtonArea, New Padding(.Left, TheAuxArea + .Top, .Right, .Bottom))
                TextArea2.Y += Me.PressedOffset
            End With

        ElseIf _Style = eStyle.Vars Then
            ' The same split is made across the width. At 30% and width 100, HalfWidth is 30 on
            ' the main text's right padding, and the aux text's left padding is 70.
            Dim HalfWidth As Integer = CInt(ButtonArea.Width * _AuxSpacePercent)
            With Me._TextMargin
                TextSize = g.MeasureString(Me.Text, Me.Font)
                TextArea = AdjustRect(Me.ButtonArea, New Padding(.Left, .Top, HalfWidth + .Right, .Bottom))
                TextArea.Y += Me.PressedOffset
            End With
            Dim TheAuxArea As Integer = CInt(ButtonArea.Width - ButtonArea.Width * _AuxSpacePercent)
            With Me._AuxTextMargin
                TextSize = g.MeasureString(Me.Auxtext, Me.AuxFont)
                TextArea2 = AdjustRect(Me.ButtonArea, New Padding(TheAuxArea + .Left, .Top, .Right, .Bottom))
                TextArea2.Y += Me.PressedOffset
            End With
        End If
    End Sub

    ''' <summary>
    ''' Places an image inside an area. Near and Far inset it by 2 pixels. Centring a 16 x 16 image
    ''' in 90 x 25 gives (37, 4.5). An ImagePosition coordinate other than -1 overrides the computed
    ''' value on that axis only, so -1 cannot be used as a real position.
    ''' </summary>
    Private Function ImageLocation(ByVal sf As StringFormat, ByVal Area As SizeF, ByVal ImageArea As SizeF) As PointF
        Dim rslt As PointF

        Select Case sf.Alignment
            Case StringAlignment.Center
                rslt.X = (Area.Width - ImageArea.Width) / 2
            Case StringAlignment.Near
                rslt.X = 2
            Case StringAlignment.Far
                rslt.X = Area.Width - ImageArea.Width - 2
        End Select

        Select Case sf.LineAlignment
            Case StringAlignment.Center
                rslt.Y = (Area.Height - ImageArea.Height) / 2

            Case StringAlignment.Near
                rslt.Y = 2
            Case StringAlignment.Far
                rslt.Y = Area.Height - ImageArea.Height - 2
        End Select

        If ImagePosition.X <> -1 Then
            rslt.X = ImagePosition.X
        End If
        If ImagePosition.Y <> -1 Then
            rslt.Y = ImagePosition.Y
        End If

        Return rslt
    End Function

    ''' <summary>
    ''' Builds the disabled colours when no DisColorFillBlend is set: each ColorFillBlend colour is
    ''' greyed, and a dimmed click copy is made as well. Cloning keeps ColorFillBlend's own array
    ''' unchanged, and the results have the same length as ColorFillBlend. When DisColorFillBlend is
    ''' set, its colours are used as they are.
    ''' </summary>
    Private Sub UpdateDimBlends()
        If DisColorFillBlend Is Nothing Then
            _ClickColorBlend = _ColorFillBlend.iColor.Clone
            _DisabledBlend = _ColorFillBlend.iColor.Clone
            Dim abc As Color
            For m As Integer = 0 To _ColorFillBlend.iColor.Length - 1
                abc = _ColorFillBlend.iColor(m)
                _ClickColorBlend(m) = GroupColors.DimTheColorByFactor(abc, _DimFactorClick)
                _DisabledBlend(m) = GroupColors.GrayTheColor(abc)
            Next

        Else
            _DisabledBlend = DisColorFillBlend.iColor.Clone
        End If
    End Sub
    Private Sub UpdateDimColors()
        _HoverColorSolid = GroupColors.DimTheColorByFactor(_ColorFillSolid, _DimFactorHover)
        _ClickColorSolid = GroupColors.DimTheColorByFactor(_ColorFillSolid, _DimFactorClick)
        _DisabledSolid = GroupColors.GrayTheColor(_ColorFillSolid)
    End Sub
    ''' <summary>
    ''' A pressed or highlighted button uses the click colours. The disabled blend wins over both
    ''' whenever the control is disabled.
    ''' </summary>
    Private Function GetFillBlend() As Color()
        If Enabled Then
            If MouseDrawState = eMouseDrawState.Down Or _HLState Then
                Return _HLColorCLick.iColor
            Else
                Return _ColorFillBlend.iColor
            End If
        Else
            Return _DisabledBlend
        End If

    End Function
    Private Function GetFill() As Color
        If Enabled Then
            If MouseDrawState = eMouseDrawState.Down Or _HLState Then
                Return _HLColorCLickSolid
            Else
                Return _ColorFillSolid
            End If
        Else
            Return _DisabledSolid
        End If

    End Function

    ''' <summary>
    ''' Builds only the bottom edge, lower-left arc, left edge, upper-left arc and top edge. No
    ''' right edge or right-hand arcs are added. The drawn outline is therefore open on the right,
    ''' while FillPath closes the figure with a straight line.
    ''' </summary>
    Private Function GetListPanelPath(ByVal BaseRect As RectangleF) As Drawing2D.GraphicsPath

        Dim rrPath As New Drawing2D.GraphicsPath()
        Dim yoff, xoff, H, W As Integer
        If Style <> eStyle.Panel Then
            If _BorderWidth Mod 2 = 0 Then
                xoff = 0
                yoff = yoff
                W = CInt(BaseRect.Width)
                H = CInt(BaseRect.Height)
            Else
                xoff = 0
                yoff = 0
                W = CInt(BaseRect.Width)
                H = CInt(BaseRect.Height)
            End If
        Else
            xoff = 0
            yoff = 0
            W = CInt(BaseRect.Width)
            H = CInt(BaseRect.Height)

        End If

        ' Add the lines and arcs to the GraphicsPath object.

        ' Add line from corner 1 to corner 2
        Dim getC As CornersProperty = CheckCorners(Corners, BaseRect, True)
        Dim yOff1, xoff1 As Integer
        With rrPath
            yOff1 = getC.LowerRight
            xoff1 = getC.LowerLeft
            rrPath.AddLine(xoff + W - yOff1, yoff + H, xoff + xoff1, yoff + H)

            ' Add arc for corner 3
            If xoff1 > 0 Then
                ' Arc sizes are diameters, twice the corner radius. A LowerLeft of 6 gives a 12 x
                ' 12 arc box.
                xoff1 *= 2
                rrPath.AddArc(xoff, yoff + H - xoff1, xoff1, xoff1, 90, 90)
            End If
            ' Add line from corner 3 to corner 4
            yOff1 = getC.LowerLeft
            xoff1 = getC.UpperLeft
            rrPath.AddLine(xoff, yoff + H - yOff1, xoff, yoff + xoff1)

            If xoff1 > 0 Then
                xoff1 *= 2
                rrPath.AddArc(xoff, yoff, xoff1, xoff1, 180, 90)
            End If
            ' Add line from corner 4 to corner 1
            yOff1 = getC.UpperLeft
            xoff1 = getC.UpperRight
            rrPath.AddLine(xoff + yOff1, yoff, xoff + W - xoff1, yoff)
        End With
        Return rrPath
    End Function

#End Region


#Region "Events"
    Private Sub Button_DragOver(ByVal sender As System.Object, _
            ByVal e As System.Windows.Forms.DragEventArgs) Handles Me.DragOver
        '___________________________________________________All
    End Sub

    Private Sub Button_LostFocus(ByVal sender As System.Object, _
        ByVal e As System.EventArgs) Handles Me.LostFocus
        RaiseEvent ButLostFocus(Me, e)
    End Sub

    ''' <summary>
    ''' The lock check comes before the KeyBoard exit, so locked presses are audited in every
    ''' highlight style.
    ''' </summary>
    Private Sub Button_MouseDoubleClick(ByVal sender As System.Object, _
        ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDoubleClick
        If Locked Or (CanLock And Common.ActiveSession.User.IsLocked) Then
            Common.SysAudit.WriteAuditButton(Common.AppGlobals.MyActiveForm & vbTab & " Button Locked: " & vbTab & Text)
            Exit Sub
        End If
        If HLStyle = eHLStyle.KeyBoard Then Exit Sub
        ActiveSession.SetNextLogoff(0)
        '___________________________________________________All
        If Locked Or AuthLock Then Exit Sub

        Common.SysAudit.WriteAuditButton(Common.AppGlobals.MyActiveForm & vbTab & " Button Press: " & vbTab & Me.Text & vbTab & "( ButDoubleClick Event)")
        RaiseEvent ButDoubleCLick(Me, e)

        ' A double-click outside the shape and outside the side image is passed on to the parent.
        ' lParam is zero, so the parent receives coordinates (0, 0), not the real click position.
        Using hitPath As Drawing2D.GraphicsPath = GetPath()
            If Not hitPath.IsVisible(e.X, e.Y) AndAlso Not rectSideImage.Contains(e.Location) Then
                SendMessage(Parent.Handle, WM_LBUTTONDBLCLK, IntPtr.Zero, IntPtr.Zero)
            End If
        End Using
    End Sub

    Private Sub Button_MouseDown(ByVal sender As System.Object, _
        ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDown
        ' A press never starts in the Move or Down state left over from an earlier press.
        If MouseDrawState = eMouseDrawState.Move Or MouseDrawState = eMouseDrawState.Down Then MouseDrawState = eMouseDrawState.None
        ' A locked press raises LockedButClick and is audited, then stops. No state below changes.
        If Locked Or (CanLock And Common.ActiveSession.User.IsLocked) Then
            RaiseEvent LockedButClick(Me, e)

            Common.SysAudit.WriteAuditButton(Common.AppGlobals.MyActiveForm & vbTab & " Button Locked: " & vbTab & Text)
            Exit Sub
        End If
        ActiveSession.SetNextLogoff(0)

        TempDat = Common.AppGlobals.MyActiveForm & vbTab & " Button Press: " & vbTab & Me.Text
        '___________________________________________________All
        If Help_ButMode Then Exit Sub
        DoublePressed = False
        If Locked Or AuthLock Then Exit Sub
        Me.Focus()
        ' The second press of a double-click sets DoublePressed and raises nothing more. MouseUp
        ' sees the flag and skips, leaving the action to MouseDoubleClick.
        If e.Clicks = 2 Then
            DoublePressed = True
            Exit Sub
        End If

        ButPressed = True
        Dim OkToGo As Boolean
        ' Ellipse buttons accept a press anywhere in the control. Other shapes accept it only
        ' inside their path. Presses outside the path can still hit a clickable side image.
        If Shape = eShape.Ellipse Then
            OkToGo = True
        Else
            Using hitPath As Drawing2D.GraphicsPath = GetPath()
                If hitPath.IsVisible(e.X, e.Y) Then
                    OkToGo = True
                Else
                    OkToGo = False
                End If
            End Using
        End If
        If OkToGo Then
            ' KeyBoard style acts on the press only. MouseUp does nothing for it, so holding and
            ' dragging off the button cannot cancel.
            If _HLStyle = eHLStyle.KeyBoard Then
                RaiseEvent ButCLick(Me, e)

            ElseIf _HLStyle = eHLStyle.HoldDown Then
                '___________________________________________________List
                HLState = True
                ' The first repeat waits ScrollPAuse ms. The timer rejects values below 1.
                Timer2.Interval = ScrollPAuse
                Timer2.Enabled = True
                RaiseEvent ButCLick(Me, e)
            ElseIf _HLStyle = eHLStyle.Normal And Not Locked Then
                '___________________________________________________Normal
                _HLState = True
                Invalidate(Rectangle.Round(ButtonArea))
                Refresh()
                TempDat += vbTab & " (ButClick Event)"
                MouseDrawState = eMouseDrawState.Down
                RaiseEvent ButCLick(Me, e)
                ' The interface event always has a Nothing sender, so handlers cannot tell which
                ' button raised it.
                RaiseEvent ButCLick_interface(Nothing, e)
            ElseIf _HLStyle = eHLStyle.Flash Then
                '___________________________________________________Flash
                HLState = True
                Invalidate(Rectangle.Round(ButtonArea))
                Refresh()
                MouseDrawState = eMouseDrawState.Down
                RaiseEvent ButCLick(Me, e)
                RaiseEvent ButCLick_interface(Nothing, e)
            ElseIf _HLStyle = eHLStyle.List Then
                ' List style raises ButCLick on the press and records the start point. MouseUp
                ' raises ButCLick again if the finger did not move, or GestureStop if it did.
                MouseDrawState = eMouseDrawState.Selected
                RaiseEvent ButCLick(Me, e)
                RaiseEvent ButMouseDown(Me, e)
                RaiseEvent ButCLick_interface(Nothing, e)
                StartYVal = e.Y
                StartXVal = e.X
                TempDat += vbTab & " (Set List scroll start)"
            ElseIf _HLStyle = eHLStyle.Scroll Then
                MouseDrawState = eMouseDrawState.Selected
                StartYVal = e.Y
                StartXVal = e.X
                TempDat += vbTab & " (Set Scroll start)"
                RaiseEvent GestureMoveSet(Me)
            ElseIf _HLStyle = eHLStyle.Drag Then
                ' StartYVal keeps its value from the previous press. A Drag press therefore starts
                ' only when it is more than 4 pixels vertically from the last recorded start
                ' point.
                If Math.Abs(e.Y - StartYVal) > 4 Then
                    MouseDrawState = eMouseDrawState.Selected
                    StartYVal = e.Y
                    StartXVal = e.X
                    TempDat += vbTab & " (Set Drag start)"
                    RaiseEvent ButDrag(Me, e)
                End If
            End If
        Else
            If SideImageIsClickable AndAlso rectSideImage.Contains(e.Location) Then
                RaiseEvent SideImageClicked(Me, e)
            End If
        End If

    End Sub

    Private Sub Button_MouseMove(ByVal sender As System.Object, _
        ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseMove
        If Locked Or (CanLock And Common.ActiveSession.User.IsLocked) Then
            Common.SysAudit.WriteAuditButton(Common.AppGlobals.MyActiveForm & vbTab & " Button Locked: " & vbTab & Text)
            Exit Sub
        End If
        ' Movement beyond 4 pixels on either axis turns a selection into a move, so small finger
        ' jitter still counts as a tap.
        If MouseDrawState = eMouseDrawState.Selected Then
            If Math.Abs(e.Y - StartYVal) > 4 Or Math.Abs(e.X - StartXVal) > 4 Then MouseDrawState = eMouseDrawState.Move
        End If

        If MouseDrawState = eMouseDrawState.Move Then
            ' Deltas are measured from the press point, not from the previous move, so they are
            ' cumulative. A press at y = 10 now at y = 25 gives YVal 15.
            Dim YVal As Single = e.Y - StartYVal
            Dim xVal As Single = e.X - StartXVal

            If YVal = 0 And xVal = 0 Then Exit Sub
            If HLStyle = eHLStyle.Drag Then
                If Not TempMoving Then TempMoving = True
                RaiseEvent DragMove(Me, xVal, YVal)
            Else
                If Not TempMoving Then TempMoving = True
                RaiseEvent GestureMove(Me, xVal, YVal)
            End If
        End If

    End Sub

    Private Sub Button_MouseLeave(ByVal sender As System.Object, _
     ByVal e As System.EventArgs) Handles Me.MouseLeave
        '___________________________________________________All
    End Sub

    Private Sub Button_MouseUp(ByVal sender As System.Object, _
        ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseUp

        If Locked Or (CanLock And Common.ActiveSession.User.IsLocked) Then Exit Sub
        ' Help mode stops the flashing of the active help button and clears help mode before the
        ' dialog opens. The dialog is shown only when the button's HelpIndex resolves to a help
        ' ID.
        If Help_ButMode Then
            '_______________________________________________________Help
            '__________________________________________________Help Menu
            MouseDrawState = eMouseDrawState.Up
            ActiveHelpBut_New.Flashrate = 0
            ActiveHelpBut_New.HLState = False
            Help_ButMode = False
            Dim help_Data As New frmHelp
            help_Data.LoadForm(HelpIndex, enumHelpType.Normal)
            Try
                If Not help_Data.GetHelpID = "" Then
                    help_Data.ShowDialog()
                End If
                help_Data.Dispose()
                help_Data = Nothing
            Catch ex As Exception
                Call SysDebug.WriteDebugError(ex)
            End Try
        Else
            ' Ignores the release that ends a double-click. See the Clicks = 2 handling in
            ' MouseDown.
            If DoublePressed Then Exit Sub

            TempDat = Common.AppGlobals.MyActiveForm & vbTab & " Button Up: " & vbTab & Me.Text
            '___________________________________________________All
            If Not Locked And Not AuthLock And ButPressed Then
                If _HLStyle = eHLStyle.KeyBoard Then
                ElseIf _HLStyle = eHLStyle.HoldDown Then
                    '___________________________________________________List
                    Timer2.Enabled = False
                    _HLState = False
                    Invalidate(Rectangle.Round(ButtonArea))
                    Refresh()
                ElseIf _HLStyle = eHLStyle.Normal And Not Locked Then
                    '___________________________________________________Normal
                    MouseDrawState = eMouseDrawState.Up
                    _HLState = False
                    Invalidate(Rectangle.Round(ButtonArea))
                    Refresh()
                    TempDat += vbTab & " (ButMouseUp Event)"
                    RaiseEvent ButMouseUp(Me, e)
                ElseIf _HLStyle = eHLStyle.Flash And Not Locked Then
                    '___________________________________________________Flash
                    MouseDrawState = eMouseDrawState.Up
                    Invalidate(Rectangle.Round(ButtonArea))
                    Refresh()
                    TempDat += vbTab & " (ButClick & ButMouseUp Event)"
                    ' Flash style raises ButCLick on both press and release, so handlers see two
                    ' clicks per tap.
                    RaiseEvent ButCLick(Me, e)
                    RaiseEvent ButMouseUp(Me, e)
                ElseIf _HLStyle = eHLStyle.List Or HLStyle = eHLStyle.Drag Then    'Drag
                    '___________________________________________________List
                    If MouseDrawState = eMouseDrawState.Selected Then
                        Invalidate(Rectangle.Round(ButtonArea))
                        MouseDrawState = eMouseDrawState.Up
                        TempMoving = False
                        If HLStyle = eHLStyle.Drag Then
                            TempDat += vbTab & " (ButDragDrop Event (Drag))"
                            RaiseEvent ButDragDrop(Me, e)
                        Else
                            If Not Locked Then
                                TempDat += vbTab & " (ButClick Event (List))"
                                RaiseEvent ButCLick(Me, e)
                            End If
                        End If
                    ElseIf MouseDrawState = eMouseDrawState.Move Then
                        MouseDrawState = eMouseDrawState.Up
                        TempMoving = False
                        If HLStyle = eHLStyle.Drag Then
                            TempDat += vbTab & " (ButDragDrop Event (Drag))"
                            RaiseEvent ButDragDrop(Me, e)
                        Else
                            TempDat += vbTab & " (GestureStop Event)"
                            RaiseEvent GestureStop(Me, e)
                        End If
                    End If
                ElseIf _HLStyle = eHLStyle.Scroll Then
                    If MouseDrawState = eMouseDrawState.Move Or MouseDrawState = eMouseDrawState.Selected Then
                        MouseDrawState = eMouseDrawState.Up
                    End If
                End If
            End If
            ' Repaints on every release and clears ButPressed, so the next release needs a fresh
            ' accepted press.
            Me.Refresh()
            ButPressed = False
        End If

    End Sub
    Private Sub Button_Resize(ByVal sender As System.Object, _
        ByVal e As System.EventArgs) Handles Me.Resize
        '___________________________________________________Authoring
        If Me.DesignMode Then
            Me.CenterPtTracker.TrackerRectangle = Me.CenterPtTrackerRectangle
            Me.FocusPtTracker.TrackerRectangle = Me.FocusPtTrackerRectangle
        End If

    End Sub
    Protected Overrides Function ProcessMnemonic(ByVal charCode As Char) As Boolean
        If CanSelect AndAlso IsMnemonic(charCode, Me.Text) AndAlso Not (Locked Or AuthLock Or (CanLock And Common.ActiveSession.User.IsLocked)) Then
            Me.Select()
            ' The mnemonic path raises ButCLick with synthesized left-button args at (0, 0) with
            ' one click. It skips MouseDown's hit test and state changes. Returning True marks the
            ' key as handled.
            RaiseEvent ButCLick(Me, New MouseEventArgs(MouseButtons.Left, 1, 0, 0, 0))
            Return True
        Else
            Return False
        End If
    End Function
#End Region

    ''' <summary>
    ''' Flashing toggles the highlight on each tick, so the fill alternates between the click
    ''' colours and the normal colours every Flashrate seconds. It writes _HLState directly, which
    ''' leaves MouseDrawState unchanged, unlike the HLState setter.
    ''' </summary>
    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        If _HLState Then
            _HLState = False
        Else
            _HLState = True
        End If
        Me.Invalidate()
    End Sub

    ''' <summary>
    ''' Hold-to-repeat tick. The first repeat comes ScrollPAuse ms after the press, and each later
    ''' gap is ScrollAccelRate ms shorter, down to a floor of 100 ms. For example, pause 300 and
    ''' rate 50 give gaps of 300, 250, 200, 150, 100, 100 and so on. With the default rate of 0 the
    ''' gap stays constant. If the control becomes disabled while held, the repeat stops and the
    ''' highlight is cleared.
    ''' </summary>
    Private Sub Timer2_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer2.Tick
        If Enabled Then
            Dim ClickArgs As MouseEventArgs = Nothing
            ' Repeat clicks pass Nothing as the MouseEventArgs, so every ButCLick handler must
            ' accept a null e.
            RaiseEvent ButCLick(Me, ClickArgs)
            Timer2.Interval = Math.Max(100, Timer2.Interval - Me._ScrollAccelRate)
            ClickArgs = Nothing
        Else
            Timer2.Enabled = False
            HLState = False
        End If
    End Sub

    Private Sub Button_Paint(ByVal sender As daltaRa.but_Button, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint

    End Sub
End Class
