Imports Microsoft.VisualBasic.CallType
Imports System.Drawing.Drawing2D
Imports daltaRa.Common
Imports daltaRa.Data
Imports daltaRa.BL
Imports Validation
Imports System.Windows.Forms.VisualStyles.VisualStyleElement.ProgressBar
Imports System.Net.Mime.MediaTypeNames
Imports System.Windows.Forms.VisualStyles.VisualStyleElement
Imports System.Windows.Forms.VisualStyles.VisualStyleElement.Rebar

<System.Serializable()> Public Class but_SimpleButton
   Inherits Control
   Implements System.ICloneable, Interfaces_VB.iKBText

#Region "Interfaces"
   Public Event ButCLick(ByVal sender As but_SimpleButton, ByVal e As System.Windows.Forms.MouseEventArgs)
   Public Event ButHoldCLick(ByVal sender As but_SimpleButton, ByVal e As System.Windows.Forms.MouseEventArgs)
   Public Event ButMouseDown(ByVal sender As but_SimpleButton, ByVal e As System.Windows.Forms.MouseEventArgs)
   Public Event ButMouseUp(ByVal sender As but_SimpleButton, ByVal e As System.Windows.Forms.MouseEventArgs)
   Public Event ButDoubleCLick(ByVal sender As but_SimpleButton, ByVal e As System.Windows.Forms.MouseEventArgs)
   Public Event ShowHelp(ByVal sender As but_IndentedRound, ByVal e As HelpEventArgs)
   Public Event ButCLick_interface(ByVal sender As daltaRa.Common.Interfaces_C.iPageCtrls, ByVal e As System.Windows.Forms.MouseEventArgs)
   Public Event LockedButClick(ByVal sender As but_SimpleButton, ByVal e As System.EventArgs)
#End Region
#Region "Flags"
   Private Authlock As Boolean
#End Region
#Region "variables"
   Private StartYVal, StartXVal As Single
   Private Imagept As PointF
   Private ButtonArea, WarnArea, TextArea, TextArea2, TextArea3, TextArea4, ImageArea As RectangleF
   Private ImageSizeUse As Size
   Private LineOffset As Single = 0
   Private _HoverColorBlend, _ClickColorBlend, _DisabledBlend As Color()
   Private _HoverColorSolid, _ClickColorSolid, _DisabledSolid As Color
   Private rectSideImage As Rectangle

   Private TempDat As String
   Private TempMoving As Boolean
   Private DefaultFillType As eFillType

   Private Const WM_LBUTTONDBLCLK As Integer = 515
   Private Declare Function SendMessage Lib "user32" Alias "SendMessageA" (ByVal hwnd As IntPtr, ByVal wMsg As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As IntPtr

#End Region

   ''' <summary>
   ''' MemberwiseClone is a shallow copy, so the clone shares reference fields such as the blends,
   ''' image list, timers and fonts with this button.
   ''' </summary>
   Public Function Clone() As Object Implements System.ICloneable.Clone
      Return Me.MemberwiseClone()
   End Function

   Private components As System.ComponentModel.IContainer

   Private Sub InitializeComponent()
      Me.components = New System.ComponentModel.Container
      Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
      Me.Timer_Click = New System.Windows.Forms.Timer(Me.components)
      Me.Timer2 = New System.Windows.Forms.Timer(Me.components)
      Me.SuspendLayout()
      Me.ResumeLayout(False)

   End Sub

   Public Sub New()

      '' This must be first!!!
      Me.InitializeComponent()
      ' Double buffering with AllPaintingInWmPaint stops flicker on repaint.
      ' SupportsTransparentBackColor must be set before BackColor is set to Transparent below, or
      ' that assignment throws.
      Me.SetStyle(ControlStyles.UserPaint Or ControlStyles.ResizeRedraw Or
                  ControlStyles.SupportsTransparentBackColor Or
                  ControlStyles.AllPaintingInWmPaint Or ControlStyles.DoubleBuffer, True)
      Me.UpdateStyles()

      Me.Size = New Size(90, 25)
      Me.ForeColor = Color.White
      Me.BackColor = Color.Transparent
      Me.Font = eFont.Font("Arial", 10, FontStyle.Bold)
      Me.Timer1.Interval = 200
      Me.Timer1.Enabled = False
      UpdateDimBlends()
      UpdateDimColors()
   End Sub

#Region "New Button"
   <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Content)>
   <System.ComponentModel.Category("Appearance Button")>
   <System.ComponentModel.Description("Get or Set the Corner Radii")>
   Public Property Corners() As CornersProperty
      Get
         Return _Corners
      End Get
      Set(ByVal Value As CornersProperty)
         _Corners = Value
         Invalidate()
      End Set
   End Property
   ' Use this property storage model to provide a corners property of CornersProperty type: 
   Private _Corners As New CornersProperty


   <System.ComponentModel.Category("Appearance Button")>
   <System.ComponentModel.Description("The scroll pause setting as Integer")>
   Public Property ScrollPause As Integer = 300

   <System.ComponentModel.Category("Appearance Button")>
   <System.ComponentModel.Description("The acceleration rate for the scrolling as Integer")>
   Public Property ScrollAccelRate As Integer = 0

   Public Enum eShape
      Rectangle = 0
   End Enum

   Public Enum eStyle
      Button = 0
      Task = 1
   End Enum

   Public Enum eHLStyle
      Normal = 0
      List = 1
      None = 2
   End Enum

   <System.ComponentModel.Category("Appearance Button")>
   <System.ComponentModel.Description("The Shape of the Button as eShape choices (Ellipse, Rectangle, and Triangles)")>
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

   <System.ComponentModel.Category("Appearance Button")>
   <System.ComponentModel.Description("The Style of the Button as eStyle choices (Button, List, Task, Vars)")>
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

   <System.ComponentModel.Category("Appearance Button")>
   <System.ComponentModel.Description("The Highlight Style of the Button as eStyle choices (Button, List)")>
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

   <System.ComponentModel.Category("Appearance Button")>
   <System.ComponentModel.Description("The Highlight Status of the Button as boolean")>
   Public Property HLState() As Boolean
      Get
         Return _HLState
      End Get
      Set(ByVal Value As Boolean)
         _HLState = Value
         Invalidate()
      End Set
   End Property
   Private _HLState As Boolean = False

   Public Enum Line_Pos
      None = 0
      Top = 1
      Bottom = 2
      TopAndBottom = 3
      Left = 4
      Right = 5
      LeftAndRight = 6
   End Enum
   Public Property HL_Linepos() As Line_Pos
      Get
         Return _hl_LinePos
      End Get
      Set(ByVal Value As Line_Pos)
         _hl_LinePos = Value
         Invalidate()
      End Set
   End Property
   Dim _hl_LinePos As Line_Pos = Line_Pos.TopAndBottom

   Public Property HL_LineColor() As Color
      Get
         Return _HL_LineColor
      End Get
      Set(ByVal Value As Color)
         _HL_LineColor = Value
         Invalidate()
      End Set
   End Property
   Private _HL_LineColor As Color = Drawing.Color.Transparent

   Public Property HL_LineWidth() As Integer
      Get
         Return _hl_LineWidth
      End Get
      Set(ByVal Value As Integer)
         _hl_LineWidth = Value
         Invalidate()
      End Set
   End Property
   Private _hl_LineWidth As Integer = 0

   Public Property HL_VLineGap() As Integer
      Get
         Return _hl_VLineGap
      End Get
      Set(ByVal Value As Integer)
         _hl_VLineGap = Value
         Invalidate()
      End Set
   End Property
   Private _hl_VLineGap As Integer = 10

   Public Property HL_HLineGap() As Integer
      Get
         Return _hl_HLineGap
      End Get
      Set(ByVal Value As Integer)
         _hl_HLineGap = Value
         Invalidate()
      End Set
   End Property
   Private _hl_HLineGap As Integer = 10

   Public Property Index() As Integer
      Get
         Return _Index
      End Get
      Set(ByVal Value As Integer)
         _Index = Value
      End Set
   End Property
   Private _Index As Integer = 0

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

   Public Property AuthTask() As EnumPermission
      Get
         Return _AuthTask
      End Get
      Set(ByVal Value As EnumPermission)
         _AuthTask = Value
         Invalidate()
      End Set
   End Property
   Private _AuthTask As EnumPermission = Nothing

   Public Property AuthDisabled() As Boolean
      Get
         Return _authDisabled
      End Get
      Set(ByVal Value As Boolean)
         _authDisabled = Value
         Invalidate()
      End Set
   End Property
   Private _authDisabled As Boolean = True

   Public Property AuthShowWarn() As Boolean
      Get
         Return _authShowWarn
      End Get
      Set(ByVal Value As Boolean)
         _authShowWarn = Value
         Invalidate()
      End Set
   End Property
   Private _authShowWarn As Boolean = True

   <System.ComponentModel.Category("Appearance Button")>
   <System.ComponentModel.Description("Get or Set how much to dim the color on mouse rollover. Positive to Lighten and negative to Darken")>
   <System.ComponentModel.DefaultValue(50)>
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

   <System.ComponentModel.Category("Appearance Button")>
   <System.ComponentModel.Description("Get or Set how much to dim the color on mouse down. Positive to Lighten and negative to Darken")>
   <System.ComponentModel.DefaultValue(-25)>
   Public Property DimFactorClick() As Integer
      Get
         Return _DimFactorClick
      End Get
      Set(ByVal value As Integer)
         _DimFactorClick = value
         UpdateDimBlends()
         UpdateDimColors()
         Invalidate()
      End Set
   End Property
   Private _DimFactorClick As Integer = -25

   Public Property BorderShow() As Boolean
      Get
         Return _BorderShow
      End Get
      Set(ByVal value As Boolean)
         _BorderShow = value
         Invalidate()
      End Set
   End Property
   Private _BorderShow As Boolean = True

   Public Property BorderWidth() As Integer
      Get
         Return _BorderWidth
      End Get
      Set(ByVal value As Integer)
         _BorderWidth = value
         Invalidate()
      End Set
   End Property
   Private _BorderWidth As Integer = 1

   Public Property BorderShadeType() As LinearGradientMode
      Get
         Return _BorderShadeType
      End Get
      Set(ByVal value As LinearGradientMode)
         _BorderShadeType = value
         Invalidate()
      End Set
   End Property
   Private _BorderShadeType As LinearGradientMode = LinearGradientMode.Vertical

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
   Private _BorderFillBlend As New DaltaraControlClass(New Color() {Color.White, Color.Gray},
                     New Single() {0.0F, 1.0F})

   Public Property BorderColor() As Color
      Get
         Return _BorderColor
      End Get
      Set(ByVal Value As Color)
         _BorderColor = Value
         ' Setting BorderColor replaces any custom BorderFillBlend with a flat two-stop blend of
         ' that colour.
         BorderFillBlend = New DaltaraControlClass(New Color() {Value, Value},
                           New Single() {0.0F, 1.0F})
         UpdateDimBlends()
         Invalidate()
      End Set
   End Property
   Private _BorderColor As Color = Color.RoyalBlue

   Public Enum eFillType
      Solid
      GradientLinear
      GradientPath
   End Enum

   <System.ComponentModel.Category("Appearance Button")>
   <System.ComponentModel.Description("The Fill Type to apply to the Button")>
   Public Property FillType() As eFillType
      Get
         Return _FillType
      End Get
      Set(ByVal Value As eFillType)
         _FillType = Value
         ' OnPaint reads DefaultFillType, so it is kept in step with FillType here.
         DefaultFillType = _FillType
         Invalidate()
      End Set
   End Property
   Private _FillType As eFillType = eFillType.Solid

   <System.ComponentModel.Category("Appearance Button")>
   <System.ComponentModel.Description("The Linear Blend type")>
   Public Property FillTypeLinear() As LinearGradientMode
      Get
         Return _FillTypeLinear
      End Get
      Set(ByVal Value As LinearGradientMode)
         _FillTypeLinear = Value
         Invalidate()
      End Set
   End Property
   Private _FillTypeLinear As LinearGradientMode = LinearGradientMode.Vertical

   <System.ComponentModel.Category("Appearance Button")>
   <System.ComponentModel.Description("The Solid Color to fill the Button")>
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
   Private _ColorFillSolid As Color = SystemColors.Control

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
   Private _ColorFillBlend As New DaltaraControlClass(New Color() {Color.White, Color.DarkGray, Color.Black},
                     New Single() {0.0F, 0.5F, 1.0F})


   <System.ComponentModel.Category("Appearance Button")>
   <System.ComponentModel.Description("The ColorBlend used to fill the Button when the Mouse is down")>
   Public Property HLColorClick() As DaltaraControlClass
      Get
         Return _HLColorCLick
      End Get
      Set(ByVal Value As DaltaraControlClass)
         _HLColorCLick = Value
      End Set
   End Property
   Private _HLColorCLick As New DaltaraControlClass(New Color() {Color.Black, Color.DarkBlue, Color.RoyalBlue},
                  New Single() {0.0F, 0.5F, 1.0F})

   <System.ComponentModel.Description("The Solid Color used to fill the Button when the Mouse is down")>
   Public Property HLColorClickSolid() As Color
      Get
         Return _HLColorCLickSolid
      End Get
      Set(ByVal Value As Color)
         _HLColorCLickSolid = Value
      End Set
   End Property
   Private _HLColorCLickSolid As Color = SystemColors.Control

   <System.ComponentModel.Description("The Forecolor used for text when the Mouse is down")>
   Public Property HLForecolor() As Color
      Get
         Return _HLForeColor
      End Get
      Set(ByVal Value As Color)
         _HLForeColor = Value
      End Set
   End Property
   Private _HLForeColor As Color = SystemColors.Control

   Public Overrides Property Text() As String
      Get
         Return _Text
      End Get
      Set(ByVal Value As String)
         _Text = Value
         Invalidate()

      End Set
   End Property
   Private _Text As String = ""

   Public Property TextAlign() As ContentAlignment
      Get
         Return _TextAlign
      End Get
      Set(ByVal Value As ContentAlignment)
         _TextAlign = Value
         Invalidate()
      End Set
   End Property
   Private _TextAlign As ContentAlignment = ContentAlignment.MiddleCenter

   Public Property TextMargin() As Padding
      Get
         Return _TextMargin
      End Get
      Set(ByVal Value As Padding)
         _TextMargin = Value
         Invalidate()
      End Set
   End Property
   Private _TextMargin As New Padding(2)

   Public Property AuxText() As String Implements Interfaces_VB.iKBText.AuxText
      Get
         Return _AuxText
      End Get
      Set(ByVal Value As String)
         _AuxText = Value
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
   Private _AuxFont As Font = eFont.Font("Calibri", sn(10), FontStyle.Regular)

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

   Public Property AuxTextAlign() As ContentAlignment
      Get
         Return _AuxTextAlign
      End Get
      Set(ByVal Value As ContentAlignment)
         _AuxTextAlign = Value
         Invalidate()
      End Set
   End Property
   Private _AuxTextAlign As ContentAlignment = ContentAlignment.MiddleCenter

   Public Property AuxTextMargin() As Padding
      Get
         Return _AuxTextMargin
      End Get
      Set(ByVal Value As Padding)
         _AuxTextMargin = Value
         Invalidate()
      End Set
   End Property
   Private _AuxTextMargin As New Padding(2)

   Public Property AuxSpacePercent() As Single
      Get
         ' The value is exposed as a percent but stored as a fraction, so 40 is kept as 0.4.
         Return _AuxSpacePercent * 100
      End Get
      Set(ByVal Value As Single)
         _AuxSpacePercent = Value / 100
         Invalidate()
      End Set
   End Property
   Private _AuxSpacePercent As Single

   Public Property TextSmoothingMode() As Drawing.Text.TextRenderingHint
      Get
         Return _TextSmoothingMode
      End Get
      Set(ByVal Value As Drawing.Text.TextRenderingHint)
         _TextSmoothingMode = Value
         Invalidate()
      End Set
   End Property
   Private _TextSmoothingMode As Drawing.Text.TextRenderingHint = Drawing.Text.TextRenderingHint.ClearTypeGridFit

   Public Property TextImageRelation() As TextImageRelation
      Get
         Return _TextImageRelation
      End Get
      Set(ByVal Value As TextImageRelation)
         _TextImageRelation = Value
         Invalidate()
      End Set
   End Property
   Private _TextImageRelation As TextImageRelation = TextImageRelation.Overlay

   Public Property Image() As Drawing.Image
      Get
         Return _Image
      End Get
      Set(ByVal Value As Drawing.Image)
         _Image = Value
         Invalidate()
      End Set
   End Property
   Private _Image As Drawing.Image = Nothing

   Public Property ImageAlign() As ContentAlignment
      Get
         Return _ImageAlign
      End Get
      Set(ByVal Value As ContentAlignment)
         _ImageAlign = Value
         Invalidate()
      End Set
   End Property
   Private _ImageAlign As ContentAlignment = ContentAlignment.MiddleCenter

   Public Property ImageSize() As Size
      Get
         Return _ImageSize
      End Get
      Set(ByVal Value As Size)
         _ImageSize = Value
         Invalidate()
      End Set
   End Property
   Private _ImageSize As New Size(16, 16)

   Public Property ImagePosition() As PointF
      Get
         Return _ImagePosition
      End Get
      Set(ByVal Value As PointF)
         _ImagePosition = Value
         Invalidate()
      End Set
   End Property
   Private _ImagePosition As New PointF(-1, -1)


   Public Property Imagelist() As ImageList
      Get
         Return _Imagelist
      End Get
      Set(ByVal Value As ImageList)
         _Imagelist = Value
         Invalidate()
      End Set
   End Property
   Private _Imagelist As New ImageList()

   Public Property ImageIndex() As Integer


      Get
         Return _ImageIndex
      End Get
      Set(ByVal Value As Integer)
         ' An empty list or an out-of-range index is ignored silently. A valid index also replaces
         ' Image.
         If Imagelist.Images.Count > 0 Then
            If (Value >= 0) And (Value < Imagelist.Images.Count) Then
               _ImageIndex = Value
               Image = Imagelist.Images.Item(Value)
               Invalidate()
            End If
         End If
      End Set
   End Property
   Private _ImageIndex As Integer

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
   Private _DisBorderFillBlend As New DaltaraControlClass(New Color() {Color.FromArgb(50, 50, 50), Color.FromArgb(50, 50, 50)},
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

   Private _FocalPoints As New cFocalPoints(0.5, 0.5, 0, 0)
   Public Property FocalPoints() As cFocalPoints
      Get
         Return _FocalPoints
      End Get
      Set(ByVal Value As cFocalPoints)
         _FocalPoints = Value
         CenterPtTracker.TrackerRectangle = CenterPtTrackerRectangle()
         FocusPtTracker.TrackerRectangle = FocusPtTrackerRectangle()
         Invalidate()
      End Set
   End Property
   Private Function CenterPtTrackerRectangle() As RectangleF
      ' The tracker is a 10x10 square centred on the point scaled to the control. For example, X
      ' 0.5 on a width of 90 gives 40 to 50.
      Return New RectangleF(_FocalPoints.CenterPoint.X * Me.Width - 5, _FocalPoints.CenterPoint.Y * Me.Height - 5, 10, 10)
   End Function
   Private Function FocusPtTrackerRectangle() As RectangleF
      Return New RectangleF(_FocalPoints.FocusScales.X * Me.Width - 5, _FocalPoints.FocusScales.Y * Me.Height - 5, 10, 10)
   End Function
   Public Property CenterPtTracker As New DesignerRectTracker()
   Public Property FocusPtTracker As New DesignerRectTracker()

#End Region

#Region "Paint Button Code"
   Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
      e.Graphics.SmoothingMode = SmoothingMode.AntiAlias
      e.Graphics.TextRenderingHint = _TextSmoothingMode

      LineOffset = 0

      '#Region "Set Color Casses"
      Dim BorderCB As DaltaraControlClass
      Dim bColor As Color
      Dim auxColor As Color

      If Me.Enabled Then
         ' Authorisation is checked on every paint. A button the operator may not use is drawn in
         ' the disabled colours while still Enabled, and Authlock records that. With AuthDisabled
         ' off, an unauthorised button looks normal, but the mouse handlers still refuse it.
         If Not Data.Authority.IsAuthorised(_AuthTask) And AuthDisabled Then
            Authlock = True

            BorderCB = _DisBorderFillBlend
            bColor = _DisabledTextCol
            auxColor = _DisabledTextCol
         Else
            Authlock = False

            BorderCB = _BorderFillBlend
            bColor = Me.ForeColor
            If HLState Then bColor = Me.HLForecolor

            auxColor = _AuxForeColor
            ' FillType is restored here only on the authorised path, so a FillType change is seen
            ' on the next paint that passes this check.
            DefaultFillType = FillType
         End If
      Else
         BorderCB = _DisBorderFillBlend
         bColor = _DisabledTextCol
         auxColor = _DisabledTextCol

      End If

      '#End Region

      If BorderShow And BorderWidth > 0 Then
         ' With a border, the area shrinks by one pixel so the right and bottom edges of the
         ' stroke stay inside the client area. For example, 90x25 gives an 89x24 area.
         ButtonArea = AdjustRect(New RectangleF(0, 0, Me.Size.Width - 1, Me.Size.Height - 1), Padding)
      Else
         ButtonArea = AdjustRect(New RectangleF(0, 0, Me.Size.Width, Me.Size.Height), Padding)
      End If

      Dim borderPen As Pen

      '#Region "Draw Button Area"
      '------------------------- DRAW BUTTON ------------------------------
      Dim myPath As Drawing2D.GraphicsPath = GetPath()

      '-------------------------Fill Button Area---------------------------
      If Me.BackgroundImage Is Nothing Then

         Select Case DefaultFillType
            Case eFillType.Solid
               Using mybrush As Brush = New SolidBrush(GetFill)
                  e.Graphics.FillPath(mybrush, myPath)
               End Using

            Case eFillType.GradientPath

               Using PathGradBrush As New PathGradientBrush(myPath)
                  Dim objclrblnd As New ColorBlend
                  objclrblnd.Colors = GetFillBlend()
                  ' Positions always come from ColorFillBlend, whichever colour array is used. A
                  ' ColorBlend needs as many colours as positions, so HLColorClick and the
                  ' disabled blend must have the same count as ColorFillBlend.
                  objclrblnd.Positions = ColorFillBlend.iPoint

                  PathGradBrush.FocusScales = FocalPoints.FocusScales
                  ' The centre point is given as fractions of the size. For example, 0.5, 0.5 on a
                  ' 90x25 button gives (45, 12.5), rounded to whole pixels.
                  PathGradBrush.CenterPoint = New Point(Width * FocalPoints.CenterPoint.X, Height * FocalPoints.CenterPoint.Y)
                  PathGradBrush.InterpolationColors = objclrblnd
                  e.Graphics.FillPath(PathGradBrush, myPath)
               End Using

            Case eFillType.GradientLinear

               Using LinearGradBrush As System.Drawing.Drawing2D.LinearGradientBrush =
                                    New System.Drawing.Drawing2D.LinearGradientBrush(ButtonArea, Color.White, Color.White, FillTypeLinear)

                  Dim objclrblnd As New ColorBlend
                  objclrblnd.Colors = GetFillBlend()
                  objclrblnd.Positions = ColorFillBlend.iPoint
                  LinearGradBrush.InterpolationColors = objclrblnd
                  '-----------------------Draw Button--------------------------------------------------
                  e.Graphics.FillPath(LinearGradBrush, myPath)
               End Using
         End Select

      End If
      '----------------------Draw Border---------------------------
      If BorderShow And BorderWidth > 0 Then

         Using BorderBrush As System.Drawing.Drawing2D.LinearGradientBrush =
               New LinearGradientBrush(ButtonArea, Color.White, Color.White, BorderShadeType)
            Dim objclrblnd As New ColorBlend
            objclrblnd.Colors = BorderCB.iColor
            objclrblnd.Positions = BorderCB.iPoint
            BorderBrush.InterpolationColors = objclrblnd

            borderPen = New Pen(BorderBrush, BorderWidth)
            ' Inset keeps the whole border width inside the path, so wide borders are not clipped
            ' at the control edge.
            borderPen.Alignment = PenAlignment.Inset
         End Using
         e.Graphics.DrawPath(borderPen, myPath)
         borderPen.Dispose()
      End If

      myPath.Dispose()
      '#End Region

      '#Region "Draw Highlight Line"
      If HL_LineWidth > 0 Then
         Dim point1 As Point
         Dim point2 As Point
         Dim HL_VLineGap As Integer = _hl_VLineGap
         Dim HL_HLineGap As Integer = _hl_HLineGap

         Using HL_pen = New Pen(HL_LineColor, HL_LineWidth)
            HL_pen.StartCap = LineCap.Round
            HL_pen.EndCap = LineCap.Round

            'HL_ A line from the top:
            If HL_Linepos = Line_Pos.TopAndBottom Or HL_Linepos = Line_Pos.Top Then
               ' The line is offset by half its width so that its edge, not its centre, sits
               ' HL_HLineGap pixels from the top. With a gap of 10 and width 4, y is 12 and the
               ' stroke covers 10 to 14. Round caps extend each end by another half width.
               point1 = New Point(HL_VLineGap, ((HL_HLineGap) + HL_LineWidth / 2))
               point2 = New Point(Me.Width - HL_VLineGap, ((HL_HLineGap) + HL_LineWidth / 2))
               e.Graphics.DrawLine(HL_pen, point1, point2)
            End If

            'HL_ A line from the bottom:
            If HL_Linepos = Line_Pos.TopAndBottom Or HL_Linepos = Line_Pos.Bottom Then
               ' This mirrors the top line. With height 40, gap 10 and width 4, y is 28 and the
               ' stroke covers 26 to 30.
               point1 = New Point(HL_VLineGap, (Me.Height - (HL_HLineGap) - HL_LineWidth / 2))
               point2 = New Point(Me.Width - HL_VLineGap, (Me.Height - (HL_HLineGap) - HL_LineWidth / 2))
               e.Graphics.DrawLine(HL_pen, point1, point2)

            End If

            'HL_A line from the left:
            If HL_Linepos = Line_Pos.LeftAndRight Or HL_Linepos = Line_Pos.Left Then
               ' Vertical lines use the same half-width offset, measured from the left edge by
               ' HL_VLineGap.
               point1 = New Point(HL_VLineGap + HL_LineWidth / 2, HL_HLineGap)
               point2 = New Point(HL_VLineGap + HL_LineWidth / 2, Me.Height - (HL_HLineGap))
               e.Graphics.DrawLine(HL_pen, point1, point2)
            End If

            'HL_ A line from the right:
            If HL_Linepos = Line_Pos.LeftAndRight Or HL_Linepos = Line_Pos.Right Then

               point1 = New Point(Me.Width - HL_VLineGap - HL_LineWidth / 2, HL_HLineGap)
               point2 = New Point(Me.Width - HL_VLineGap - HL_LineWidth / 2, Me.Height - (HL_HLineGap))
               e.Graphics.DrawLine(HL_pen, point1, point2)
            End If

            HL_pen.Dispose()
            point1 = Nothing
            point2 = Nothing

         End Using
      End If
      '#End Region

      '#Region "Draw Text and Image"
      'Set the position of the Image and Text for the control
      SetImageAndText(e.Graphics)

      'Draw the Image
      If Not Me.Image Is Nothing Then
         If Enabled.Equals(True) Then
            If Me.BackgroundImageLayout = ImageLayout.Stretch Then
               ' A stretched image is clipped to the rounded button path and inset by the border
               ' width on every side, so it does not cover the corners or the border.
               Using clipPath As Drawing2D.GraphicsPath = GetPath()
                  e.Graphics.SetClip(clipPath)
                  e.Graphics.DrawImage(Me.Image, _BorderWidth, _BorderWidth, Me.Width - _BorderWidth * 2, Me.Height - _BorderWidth * 2)
                  e.Graphics.ResetClip()
               End Using
            Else
               ' Drawing uses ImageSize, while the layout in SetImageAndText measures the image's
               ' own pixel size.
               e.Graphics.DrawImage(Me.Image, Imagept.X, Imagept.Y, _ImageSize.Width, _ImageSize.Height)
            End If
         Else
            e.Graphics.DrawImage(Me.Image, Imagept.X, Imagept.Y, _ImageSize.Width, _ImageSize.Height)
         End If
      End If

      ' The Button style draws only the main text. AuxText appears only in the Task style.
      If _Style = eStyle.Button Then
         Using textBrush As New SolidBrush(bColor)
            e.Graphics.DrawString(Me.Text, Me.Font, textBrush, TextArea, GetStringFormat(Me.TextAlign))
         End Using

      ElseIf _Style = eStyle.Task Then
         Using textBrush As New SolidBrush(bColor), auxBrush As New SolidBrush(auxColor)
            e.Graphics.DrawString(Me.Text, Me.Font, textBrush, TextArea, GetStringFormat(Me.TextAlign))
            e.Graphics.DrawString(_AuxText, _AuxFont, auxBrush, TextArea2, GetStringFormat(_AuxTextAlign))
         End Using
      End If

      '#End Region

   End Sub

#End Region

#Region "Font Change"
   Dim fnt() As Drawing.Font
   Private CurrentFont As Drawing.Font

   Private Sub SetCurrentFont(ByVal Index As Integer)
      Try
         ' If fnt is unset or Index is out of range, the exception falls back to Calibri 12.
         CurrentFont = eFont.Font(fnt(Index).Name, fnt(Index).SizeInPoints, fnt(Index).Style)
      Catch ex As Exception
         CurrentFont = eFont.Font("Calibri", 12, FontStyle.Regular)
      End Try
   End Sub
   Private Sub ChangeFontName(fname As String)
      CurrentFont = eFont.Font(fname, CurrentFont.SizeInPoints, CurrentFont.Style)
   End Sub
   Private Sub ChangeFontSize(fsize As Integer)
      CurrentFont = eFont.Font(CurrentFont.Name, fsize, CurrentFont.Style)
   End Sub
   ''' <summary>
   ''' Val = 1 adds the style with Or. Any other value toggles it with Xor, so calling twice with
   ''' the same style removes it again.
   ''' </summary>
   Private Sub ChangeFontStyle(FStyle As FontStyle, Optional Val As Integer = 1)
      If Val = 1 Then
         CurrentFont = eFont.Font(CurrentFont.Name, CurrentFont.SizeInPoints, CurrentFont.Style Or FStyle)
      Else
         CurrentFont = eFont.Font(CurrentFont.Name, CurrentFont.SizeInPoints, CurrentFont.Style Xor FStyle)
      End If
   End Sub

#End Region

#Region "GraphicsUtils"

   ''' <summary>
   ''' -1 means "use the default of 50". Each channel is reduced and clamped at 0, so (100, 30, 200)
   ''' gives (50, 0, 150). The three-argument FromArgb makes the result opaque.
   ''' </summary>
   Private Function GetShadeColor(ByVal C As Color, Optional ByVal DisShadeFactor As Integer = -1) As Color
      Dim Fact As Integer
      If DisShadeFactor <> -1 Then
         Fact = DisShadeFactor
      Else
         Fact = 50
      End If

      Dim RR As Integer = C.R - Fact
      If RR < 0 Then RR = 0
      Dim BB As Integer = C.B - Fact
      If BB < 0 Then BB = 0
      Dim GG As Integer = C.G - Fact
      If GG < 0 Then GG = 0

      Return Color.FromArgb(RR, GG, BB)
   End Function

   Private Function GetPath() As Drawing2D.GraphicsPath
      Dim myPath As Drawing2D.GraphicsPath
      myPath = GetRoundedRectPath(ButtonArea, Corners, True)
      '------------------------------------------------------------------
      Return myPath
   End Function

   Private Function CheckCorners(ByVal c As CornersProperty, ByVal butRect As RectangleF) As CornersProperty
      Dim Change As Single
      ' Each pair of adjacent radii is scaled down together when their sum exceeds the side they
      ' share. For example, width 40 with UpperLeft 30 and UpperRight 30 gives a ratio of 0.667,
      ' so both become 20. A zero sum gives an infinite ratio, which is not below 1, so nothing
      ' changes.
      Change = butRect.Width / (c.UpperLeft + c.UpperRight)
      If Change < 1 Then
         c.UpperLeft = c.UpperLeft * Change
         c.UpperRight = c.UpperRight * Change
      End If
      Change = butRect.Height / (c.UpperRight + c.LowerRight)
      If Change < 1 Then
         c.UpperRight = c.UpperRight * Change
         c.LowerRight = c.LowerRight * Change
      End If
      Change = butRect.Width / (c.LowerRight + c.LowerLeft)
      If Change < 1 Then
         c.LowerRight = c.LowerRight * Change
         c.LowerLeft = c.LowerLeft * Change
      End If
      Change = butRect.Height / (c.UpperLeft + c.LowerLeft)
      If Change < 1 Then
         c.UpperLeft = c.UpperLeft * Change
         c.LowerLeft = c.LowerLeft * Change
      End If
      Return c
   End Function

   Private Sub SetImageAndText(ByVal g As Graphics)
      ' Layout works from the image's own size; with no image, the text gets the whole area.
      ImageSizeUse = New Size(0, 0)
      If Not Image Is Nothing Then
         ImageSizeUse = Image.Size
      Else
         ImageSizeUse = New Size(0, 0)
      End If

      Dim line As Integer
      Dim SF As SizeF

      If _Style = eStyle.Button Then

         Select Case TextImageRelation
            Case System.Windows.Forms.TextImageRelation.Overlay, System.Windows.Forms.TextImageRelation.ImageAboveText, System.Windows.Forms.TextImageRelation.TextAboveImage
               'Under Construction - treat these as text over image
               TextArea = AdjustRect(ButtonArea, _TextMargin)
               ImageArea = ButtonArea
               ' ImageLocation returns coordinates relative to the area size, so the area origin
               ' is added back to X.
               Imagept = ImageLocation(GetStringFormat(Me.ImageAlign), ButtonArea.Size, ImageSizeUse)

               Imagept.X += ButtonArea.X

            Case System.Windows.Forms.TextImageRelation.ImageBeforeText
               ' Image at the left of text
               SF = g.MeasureString(Text, Me.Font)

               TextArea = AdjustRect(ButtonArea, _TextMargin)
               ' The text area gives up the image width, less 4 pixels of overlap, to make room
               ' for the image on its left.
               TextArea.Width -= (ImageSizeUse.Width - 4)
               ImageArea = New RectangleF(TextArea.X - ImageSizeUse.Width, ButtonArea.Y, ImageSizeUse.Width, ImageSizeUse.Height)
               Imagept = ImageLocation(GetStringFormat(Me.ImageAlign), ButtonArea.Size, ImageArea.Size)

               'Set the position of the image correctly for text alignment
               Select Case GetStringFormat(TextAlign).Alignment
                  Case StringAlignment.Center
                     ' The image and the measured text are centred as one block. With an area 100
                     ' wide, text 40 wide and an image of 16, the image starts at 22.
                     Imagept.X = ButtonArea.X _
                              + (ButtonArea.Width - SF.Width - ImageSizeUse.Width) / 2
                     TextArea.X = ButtonArea.X _
                                    + ImageSizeUse.Width

                  Case StringAlignment.Near
                     Imagept.X = ButtonArea.X + 4
                     TextArea.X = ButtonArea.X + ImageSizeUse.Width + 4

                  Case StringAlignment.Far
                     ' Far alignment places the image left of the measured text, with a fixed
                     ' 12-pixel gap from the right of the text area.
                     Imagept.X = ButtonArea.X + TextArea.Width - SF.Width - 12
                     TextArea.X = ButtonArea.X + ImageSizeUse.Width - 8

               End Select

            Case Else
               TextArea = AdjustRect(ButtonArea, _TextMargin)
         End Select

      ElseIf _Style = eStyle.Task Then

         'Set the text are of the control
         line = CInt(ButtonArea.Height * _AuxSpacePercent)
         With _TextMargin
            ' resize for the text and set the margins for the text
            SF = g.MeasureString(Text, Font)
            TextArea = AdjustRect(ButtonArea, New Padding(.Left, .Top, .Right, (line + .Bottom)))
         End With

         'Set the area for the auxillary text if applicable
         line = CInt(ButtonArea.Height - ButtonArea.Height * _AuxSpacePercent)

         ' resize for the aux text and set the margins for the auxiliary text
         With _AuxTextMargin
            SF = g.MeasureString(AuxText, AuxFont)
            TextArea2 = AdjustRect(ButtonArea, New Padding(.Left, line + .Top, .Right, .Bottom))
         End With

      End If
   End Sub
   Private Function ImageLocation(ByVal sf As StringFormat, ByVal Area As SizeF, ByVal ImageArea As SizeF) As PointF
      Dim p As PointF
      'Set the position of the image correctly for text alignment
      Select Case sf.Alignment
         Case StringAlignment.Center
            ' The 2-pixel offsets keep near- and far-aligned images off the edge.
            p.X = (Area.Width - ImageArea.Width) / 2 'Center
         Case StringAlignment.Near
            p.X = 2 'Left area
         Case StringAlignment.Far
            p.X = Area.Width - ImageArea.Width - 2 'Right
      End Select

      Select Case sf.LineAlignment
         Case StringAlignment.Center
            p.Y = (Area.Height - ImageArea.Height) / 2 'Center
         Case StringAlignment.Near
            p.Y = 2 'Top area
         Case StringAlignment.Far
            p.Y = Area.Height - ImageArea.Height - 2 'Bottom
      End Select

      Return p
   End Function

   Private Sub UpdateDimBlends()
      ' The arrays are cloned so that writing dimmed or grey colours never alters ColorFillBlend.
      ' Color is a value type, so each copied element is independent.
      _ClickColorBlend = _ColorFillBlend.iColor.Clone
      _DisabledBlend = _ColorFillBlend.iColor.Clone

      Dim c As Color
      For n = 0 To _ColorFillBlend.iColor.Length - 1
         c = _ColorFillBlend.iColor(n)

         _ClickColorBlend(n) = DimTheColor(c, _DimFactorClick)
         _DisabledBlend(n) = GrayTheColor(c)
      Next
   End Sub
   Private Sub UpdateDimColors()
      ' The hover, click and disabled solid colours are cached here and must be rebuilt whenever
      ' the base colour or a dim factor changes, as the setters do.
      _HoverColorSolid = DimTheColor(_ColorFillSolid, _DimFactorHover)
      _ClickColorSolid = DimTheColor(_ColorFillSolid, _DimFactorClick)
      _DisabledSolid = GrayTheColor(_ColorFillSolid)
   End Sub
   Public Function DimTheColor(ByVal DimColor As Color, ByVal DimDegree As Integer) As Color
      ' Only the named Transparent colour matches here, because Color equality also compares the
      ' name. Any other colour comes back opaque, since the alpha is dropped.
      If DimColor = Color.Transparent Or DimDegree = 0 Then Return DimColor
      ' The same amount is added to each channel and clamped to 0 to 255. For example, (200, 100,
      ' 20) with +50 gives (250, 150, 70), and with -25 gives (175, 75, 0).
      Dim DRed As Integer = DimColor.R + DimDegree
      Dim DGreen As Integer = DimColor.G + DimDegree
      Dim DBlue As Integer = DimColor.B + DimDegree

      If DRed > 255 Then DRed = 255
      If DGreen > 255 Then DGreen = 255
      If DBlue > 255 Then DBlue = 255

      If DRed < 0 Then DRed = 0
      If DGreen < 0 Then DGreen = 0
      If DBlue < 0 Then DBlue = 0

      Return Color.FromArgb(DRed, DGreen, DBlue)
   End Function

   Public Function GrayTheColor(ByVal GrayColor As Color) As Color
      ' The luminance weights sum to 1, so the grey stays within 0 to 255, and the alpha is kept.
      ' For example, (200, 100, 0) gives 119.
      Dim Temp = CInt(GrayColor.R * 0.3 + GrayColor.G * 0.59 + GrayColor.B * 0.11)
      Return Color.FromArgb(GrayColor.A, Temp, Temp, Temp)
   End Function

   ''' <summary>
   ''' While HLState is set, the click blend replaces the normal fill. A disabled button always uses
   ''' the grey blend, whatever HLState is.
   ''' </summary>
   Private Function GetFillBlend() As Color()
      If Enabled Then
         If _HLState Then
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
         If _HLState Then
            Return _HLColorCLickSolid
         Else
            Return _ColorFillSolid
         End If
      Else
         Return _DisabledSolid
      End If
   End Function

#End Region

#Region "MouseEvents"
   Private ButPressed As Boolean = False
   Friend WithEvents Timer1 As System.Windows.Forms.Timer
   Friend WithEvents Timer_Click As System.Windows.Forms.Timer
   Friend WithEvents Timer2 As System.Windows.Forms.Timer
   Public DoublePressed As Boolean
   Public AsHelpButton As Boolean = False

   Private Sub Button_MouseDoubleClick(ByVal sender As but_SimpleButton, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDoubleClick
      ' Locked, session-locked and unauthorised buttons ignore double clicks entirely. CanLock
      ' lets a button stay usable while the user's session is locked.
      If Locked Or (CanLock And ActiveSession.User.IsLocked) Then Exit Sub
      If Not Data.Authority.IsAuthorised(AuthTask) Then Exit Sub

      Common.ActiveSession.SetNextLogoff(0)

      If Not Locked Then
         RaiseEvent ButDoubleCLick(Me, e)
         ' A double click on the rounded corners, outside the drawn path, is passed to the parent
         ' as its own double click.
         Using hitPath As Drawing2D.GraphicsPath = GetPath()
            If Not hitPath.IsVisible(e.X, e.Y) Then
               SendMessage(Parent.Handle, WM_LBUTTONDBLCLK, IntPtr.Zero, IntPtr.Zero)
            End If
         End Using
      End If
   End Sub

   Private Sub Button_MouseDown(ByVal sender As but_SimpleButton, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDown
      ' A locked press still raises LockedButClick so the page can react, but no click events
      ' follow.
      If Locked Or (CanLock And ActiveSession.User.IsLocked) Then
         RaiseEvent LockedButClick(Me, e)
         Exit Sub
      End If


      Common.ActiveSession.SetNextLogoff(0)
      ' In help mode, only the help button itself acts on a press. Other buttons swallow it so
      ' that their release opens help instead.
      If Help_ButMode And Not AsHelpButton Then
         Exit Sub
      End If

      ' ButPressed is set before the authorisation check. MouseUp repeats that check before
      ' acting.
      ButPressed = True
      Timer2.Interval = 3000
      Timer2.Start()
      DoublePressed = False
      If Not Data.Authority.IsAuthorised(AuthTask) Then Exit Sub

      If Not Locked Then
         ' The second press of a double click only sets DoublePressed. It skips the click events
         ' so ButCLick is not raised twice.
         If e.Clicks = 2 Then
            DoublePressed = True
            Exit Sub
         End If
      End If

      ' Update forces the highlight to paint at once, before the click handlers run and possibly
      ' block the UI thread.
      If Not HLStyle = eHLStyle.None Then
         _HLState = True
         Invalidate()
         Update()
      End If

      ' ButCLick fires on press, not on release. Handlers of ButCLick_interface always receive
      ' Nothing as sender.
      RaiseEvent ButCLick(Me, e)
      RaiseEvent ButMouseDown(Me, e)
      RaiseEvent ButCLick_interface(Nothing, e)
   End Sub
   Private Sub Button_MouseUp(ByVal sender As but_SimpleButton, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseUp
      If Locked Or (CanLock And ActiveSession.User.IsLocked) Then Exit Sub

      If Help_ButMode And Not AsHelpButton Then
         ' Help mode is single-shot. The flashing help button is reset and the mode cleared before
         ' the modal help dialog opens for HelpIndex.
         ActiveHelpBut_New.Flashrate = 0
         ActiveHelpBut_New.HLState = False

         ActiveHelpBut_New.Refresh()
         Help_ButMode = False

         Dim h As New frmHelp
         h.LoadForm(_HelpIndex, enumHelpType.Normal)
         h.ShowDialog()
         h.Dispose()
         h = Nothing
         Exit Sub
      End If

      Timer2.Stop()
      ' A release with no press recorded by this button is ignored.
      If Not ButPressed Then Exit Sub
      If Not Data.Authority.IsAuthorised(AuthTask) Then Exit Sub


      ' Only the Normal style clears the highlight on release, and Timer1 clears it again 200 ms
      ' later. In the List style the button stays highlighted until HLState is reset from outside.
      If HLStyle = eHLStyle.Normal Then
         _HLState = False
         Invalidate()
         Update()
         Timer1.Enabled = True
      End If

      RaiseEvent ButMouseUp(Me, e)
      ButPressed = False

   End Sub

   Private Sub Button_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
      If Me.DesignMode Then
         ' control is being resized in a design environment i.e.in the form designer
         ' CenterPtTracker.TrackerRectangle is set to the center point
         'Calculate the rectangle to ensure the center point is below the mouse cursor when it is clicked
         CenterPtTracker.TrackerRectangle = CenterPtTrackerRectangle()
         FocusPtTracker.TrackerRectangle = FocusPtTrackerRectangle()
      End If
   End Sub
#End Region

   Private Sub Timer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Timer_Click.Tick
      Dim MouseArgs As MouseEventArgs = Nothing
      If Enabled = True Then
         RaiseEvent ButCLick(Me, MouseArgs)
         ' Each repeat shortens the interval by ScrollAccelRate, with a floor of 100 ms. For
         ' example, starting at 300 with a rate of 50 gives 250, 200, 150, 100, 100. Handlers
         ' receive Nothing for the mouse arguments.
         Me.Timer_Click.Interval -= Me._ScrollAccelRate
         If Me.Timer_Click.Interval < 100 Then
            Me.Timer_Click.Interval = 100
         End If
         MouseArgs = Nothing
      Else
         ' A disabled button stops the repeat and drops its highlight.
         Me.Timer_Click.Enabled = False
         Me.HLState = False
      End If
   End Sub

   Private Sub Timer1_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Timer1.Tick
      ' Timer1 is one-shot: it disables itself before clearing the highlight.
      Timer1.Enabled = False

      _HLState = False
      Invalidate()
      Update()

   End Sub

   Private Sub Timer2_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Timer2.Tick

   End Sub

End Class
