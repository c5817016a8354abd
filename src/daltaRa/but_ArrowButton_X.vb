Imports System.Drawing.Drawing2D

<System.Serializable(), System.ComponentModel.ToolboxItem(True), System.Drawing.ToolboxBitmap(GetType(but_ArrowButton), "but_ArrowButtonLib.Button.bmp")> Partial Public Class but_ArrowButton_X
    Implements System.ICloneable

    ''' <summary>
    ''' Only Down is read when painting: it picks the click fill and shifts the letter.
    ''' </summary>
    Enum eMouseDrawState
        None
        Down
        Up
        Selected
        UnSelected
        Help
    End Enum

#Region "Corners"
    Private _Corners As New CornersProperty(6)
    Private MouseDrawState As eMouseDrawState = eMouseDrawState.Up
    Private ButtonArea As RectangleF
    Private ButtonArea_Outer As RectangleF
    Private ButtonArea_Inner As RectangleF
    Private PressedOffset As Integer = 0
    Private _ClickColorBlend() As Color
    Private _DisabledBlend() As Color
    Private _HoverColorSolid As System.Drawing.Color
    Private _ClickColorSolid As System.Drawing.Color
    Private _DisabledSolid As System.Drawing.Color
    Private rectSideImage As Rectangle
    Public DoublePressed As Boolean

    ''' <summary>
    ''' Solid uses ColorFillSolid and the two gradients use ColorFillBlend; while the mouse is down
    ''' or HLState is set, the HLColorClick values are used instead.
    ''' </summary>
    Enum eFillType
        Solid
        GradientLinear
        GradientPath
    End Enum

    Private FillGraphicsPath As Drawing2D.GraphicsPath
    Private TextArea As RectangleF

#End Region

    Private TempDat As String
    Private TempMoving As Boolean
    Private DefaultFillType As eFillType

    Public Event ButCLick(ByVal sender As but_ArrowButton_X, ByVal e As System.Windows.Forms.MouseEventArgs)
    Public Event ButMouseDown(ByVal sender As but_ArrowButton_X, ByVal e As System.Windows.Forms.MouseEventArgs)
    Public Event ButMouseUp(ByVal sender As but_ArrowButton_X, ByVal e As System.Windows.Forms.MouseEventArgs)
    Public Event ButDoubleCLick(ByVal sender As but_ArrowButton_X, ByVal e As System.Windows.Forms.MouseEventArgs)
    Public Event ShowHelp(ByVal sender As but_ArrowButton_X, ByVal e As HelpEventArgs)
    Public Event ButCLick_interface(ByVal sender As daltaRa.Common.Interfaces_C.iPageCtrls, ByVal e As System.Windows.Forms.MouseEventArgs)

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

    Private Declare Function SendMessage Lib "user32" Alias "SendMessageA" (ByVal hwnd As IntPtr, ByVal wMsg As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As IntPtr
    Private fnt() As Font
    Private fcolor() As Color


    ''' <summary>
    ''' MemberwiseClone is shallow: the clone shares every reference-type field with this button,
    ''' including the blends, the Corners, the trackers and the timers.
    ''' </summary>
    Public Function Clone() As Object Implements System.ICloneable.Clone
        Return MemberwiseClone()
    End Function

    Public Sub New()
        InitializeComponent()
        ' SupportsTransparentBackColor must be set before BackColor is made Transparent below, or
        ' Windows Forms rejects that colour. UserPaint, AllPaintingInWmPaint and DoubleBuffer put
        ' all drawing into OnPaint, drawn off screen.
        SetStyle(ControlStyles.UserPaint Or ControlStyles.ResizeRedraw Or ControlStyles.SupportsTransparentBackColor Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.DoubleBuffer, True)
        Me.Size = New Size(90, 25)
        Me.ForeColor = Color.White
        Me.BackColor = Color.Transparent
        Me.Font = eFont.Font("Arial", 10.0F, FontStyle.Bold)
    End Sub

#Region "Timer Initialization"
    Private CurrentFont As System.Drawing.Font
    Private ButPressed As Boolean
    Private _ScrollPause As Integer = 300
    Private _ScrollAccelRate As Integer = 30
    Private _HLState As Boolean = False
    Private _ArrowDir As eArrow_Dir = eArrow_Dir.Up
    Private _Locked As Boolean = False
    Private _AuthTask As daltaRa.Common.EnumPermission = daltaRa.Common.EnumPermission.NoAuth


    Enum eArrow_Dir
        Up
        Down
        Right
        Left
    End Enum

#End Region
#Region "Variable decleration"
    ''' <summary>
    ''' Get or Set the Corner Radii
    ''' </summary>
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Content), _
    System.ComponentModel.Category("Appearance Button"), _
    System.ComponentModel.Description("Get or Set the Corner Radii")> _
    Public Property Corners() As CornersProperty
        Get
            Return Me._Corners
        End Get
        Set(ByVal value As CornersProperty)
            Me._Corners = value
            Me.Invalidate()
        End Set
    End Property

    <System.ComponentModel.Category("Appearance Button"), _
    System.ComponentModel.Description("The scroll pause setting as Integer")> _
    Public Property ScrollPause() As Integer
        Get
            Return Me._ScrollPause
        End Get
        Set(ByVal value As Integer)
            Me._ScrollPause = value
        End Set
    End Property

    <System.ComponentModel.Category("Appearance Button"), _
    System.ComponentModel.Description("The acceleration rate for the scrolling as Integer")> _
    Public Property ScrollAccelRate() As Integer
        Get
            Return Me._ScrollAccelRate
        End Get
        Set(ByVal value As Integer)
            Me._ScrollAccelRate = value
        End Set
    End Property

    <System.ComponentModel.Category("Appearance Button"), _
    System.ComponentModel.Description("The Highlight Status of the Button as boolean")> _
    Public Property HLState() As Boolean
        Get
            Return Me._HLState
        End Get
        Set(ByVal value As Boolean)
            Me._HLState = value
            Me.Invalidate()
        End Set
    End Property

    <System.ComponentModel.Category("Appearance Button"), _
    System.ComponentModel.Description("The direction of the Arrow Button as eArrow_Dir")> _
    Public Property ArrowDir() As eArrow_Dir
        Get
            Return Me._ArrowDir
        End Get
        Set(ByVal value As eArrow_Dir)
            Me._ArrowDir = value
            Me.Invalidate()
        End Set
    End Property

    <System.ComponentModel.Category("Control Button"), _
    System.ComponentModel.Description("The Locked Status of the Button as boolean")> _
    Public Property Locked() As Boolean
        Get
            Return Me._Locked
        End Get
        Set(ByVal value As Boolean)
            Me._Locked = value
            Me.Invalidate()
        End Set
    End Property

    <System.ComponentModel.Category("Contol Button"), _
    System.ComponentModel.Description("Get or Set the Access Level for this button"), _
    System.ComponentModel.DefaultValue(1)> _
    Public Property AuthTask() As daltaRa.Common.EnumPermission
        Get
            Return Me._AuthTask
        End Get
        Set(ByVal value As daltaRa.Common.EnumPermission)
            Me._AuthTask = value
            Me.Invalidate()
        End Set
    End Property

    Private _DimFactorHover As Integer = 50
    ''' <summary>
    ''' Get or Set how much to dim the color on mouse rollover. Positive to Lighten and negative to Darken
    ''' </summary>
    ''' <returns>The amount that the color will be dimmed by as Integer</returns>
    <System.ComponentModel.Category("Appearance Button"), _
    System.ComponentModel.Description("Get or Set how much to dim the color on mouse rollover. Positive to Lighten and negative to Darken"), _
    System.ComponentModel.DefaultValue(50)> _
    Public Property DimFactorHover() As Integer
        Get
            Return Me._DimFactorHover
        End Get
        Set(ByVal value As Integer)
            Me._DimFactorHover = value
            UpdateDimBlends()
            UpdateDimColors()
            Me.Invalidate()
        End Set
    End Property

    Private _DimFactorClick As Integer = -25
    ''' <summary>
    ''' Get or Set how much to dim the color on mouse down. Positive to Lighten and negative to Darken
    ''' </summary>
    ''' <returns>The amount that the color will be dimmed by as integer</returns>
    <System.ComponentModel.Category("Appearance Button"), _
    System.ComponentModel.Description("Get or Set how much to dim the color on mouse down. Positive to Lighten and negative to Darken"), _
    System.ComponentModel.DefaultValue(-25)> _
    Public Property DimFactorClick() As Integer
        Get
            Return Me._DimFactorClick
        End Get
        Set(ByVal value As Integer)
            Me._DimFactorClick = value
            UpdateDimBlends()
            UpdateDimColors()
            Me.Invalidate()
        End Set
    End Property

    Private _BorderWidth As Int32 = sn(1)

    <System.ComponentModel.Description("Get or Set the Border width")> _
    Public Property BorderWidth() As Int32
        Get
            Return Me._BorderWidth
        End Get
        Set(ByVal value As Int32)
            _BorderWidth = value
            Me.Invalidate()
        End Set
    End Property

    Private _BorderFillBlend As DaltaraControlClass = New DaltaraControlClass({Color.FromArgb(128, 129, 132), _
                                                                           Color.FromArgb(128, 129, 132)}, _
                                                                          {0.0F, 1.0F})
    <System.ComponentModel.Description("The ColorBlend used to fill the border")> _
    Public Property BorderFillBlend() As DaltaraControlClass
        Get
            Return _BorderFillBlend
        End Get
        Set(ByVal value As DaltaraControlClass)
            _BorderFillBlend = value
            UpdateDimBlends()
            Invalidate()
        End Set
    End Property
    Private _EdgeWidth As Int32 = sn(4)

    <System.ComponentModel.Description("Get or Set the Border width")> _
    Public Property EdgeWidth() As Int32
        Get
            Return Me._EdgeWidth
        End Get
        Set(ByVal value As Int32)
            _EdgeWidth = value
            Me.Invalidate()
        End Set
    End Property

    Private _EdgeFillBlend As DaltaraControlClass = New DaltaraControlClass({Color.FromArgb(141, 141, 141), _
                                                                           Color.FromArgb(241, 241, 241), _
                                                                           Color.FromArgb(241, 241, 241)}, _
                                                                          {0.0F, 0.5F, 1.0F})
    <System.ComponentModel.Description("The ColorBlend used the button edge border")> _
    Public Property EdgeFillBlend() As DaltaraControlClass
        Get
            Return _EdgeFillBlend
        End Get
        Set(ByVal value As DaltaraControlClass)
            _EdgeFillBlend = value
            Invalidate()
        End Set
    End Property

    Private _SurroundColor As Drawing.Color = Color.White
    <System.ComponentModel.Description("The Color of the panel holding the button")> _
    Public Property SurroundColor() As Color
        Get
            Return Me._SurroundColor
        End Get
        Set(ByVal value As Color)
            _SurroundColor = value
            Me.Invalidate()
        End Set
    End Property

    Private _FillType As eFillType = eFillType.GradientLinear
    <System.ComponentModel.Description("The Fill Type to apply to the Button")> _
    Public Property FillType() As eFillType
        Get
            Return Me._FillType
        End Get
        Set(ByVal value As eFillType)
            Me._FillType = value
            ' OnPaint resets DefaultFillType from FillType while enabled and authorised, and
            ' forces Solid while disabled.
            DefaultFillType = Me._FillType
            Me.Invalidate()
        End Set
    End Property

    Private _FillTypeLinear As Drawing2D.LinearGradientMode = System.Drawing.Drawing2D.LinearGradientMode.Vertical
    <System.ComponentModel.Description("The Linear Blend type")> _
    Public Property FillTypeLinear() As System.Drawing.Drawing2D.LinearGradientMode
        Get
            Return Me._FillTypeLinear
        End Get
        Set(ByVal value As System.Drawing.Drawing2D.LinearGradientMode)
            Me._FillTypeLinear = value
            Me.Invalidate()
        End Set
    End Property

    Private _ColorFillSolid As System.Drawing.Color = System.Drawing.SystemColors.Control
    <System.ComponentModel.Description("The Solid Color to fill the Button")> _
    Public Property ColorFillSolid() As System.Drawing.Color
        Get
            Return Me._ColorFillSolid
        End Get
        Set(ByVal value As System.Drawing.Color)
            Me._ColorFillSolid = value
            UpdateDimColors()
            Me.Invalidate()
        End Set
    End Property

    Private _ColorFillBlend As DaltaraControlClass = New DaltaraControlClass({Color.FromArgb(255, 255, 255), _
                                                                           Color.FromArgb(180, 183, 185)}, _
                                                                          {0.0F, 1.0F})
    Public Property ColorFillBlend() As DaltaraControlClass
        Get
            Return Me._ColorFillBlend
        End Get
        Set(ByVal value As DaltaraControlClass)
            _ColorFillBlend = value
            UpdateDimBlends()
            Me.Invalidate()
        End Set
    End Property
    Private _HLColorCLick As DaltaraControlClass = New DaltaraControlClass({Color.Black, Color.DarkBlue, Color.RoyalBlue}, {0.0F, 0.5F, 1.0F})
    <System.ComponentModel.Description("The ColorBlend used to fill the Button when the Mouse is down")> _
    Public Property HLColorClick() As DaltaraControlClass
        Get
            Return Me._HLColorCLick
        End Get
        Set(ByVal value As DaltaraControlClass)
            Me._HLColorCLick = value
        End Set
    End Property
    Private _HLColorCLickSolid As System.Drawing.Color = System.Drawing.SystemColors.Control
    <System.ComponentModel.Description("The Solid Color used to fill the Button when the Mouse is down")> _
    Public Property HLColorClickSolid() As System.Drawing.Color
        Get
            Return Me._HLColorCLickSolid
        End Get
        Set(ByVal value As System.Drawing.Color)
            Me._HLColorCLickSolid = value
        End Set
    End Property
    Private _HelpIndex As String
    ''' <summary>
    ''' Get or Set the Help file message index
    ''' </summary>
    ''' <returns>The index of the message to display as String</returns>
    <System.ComponentModel.Category("Appearance Button"), _
    System.ComponentModel.Description("Get or Set the Help file message index")> _
    Public Property HelpIndex() As String
        Get
            Return Me._HelpIndex
        End Get
        Set(ByVal value As String)
            Me._HelpIndex = value
        End Set
    End Property

    Private _CanLock As Boolean = True

    <System.ComponentModel.Description("Allows the button to be locked when System_lock =true"), _
    System.ComponentModel.Category("Appearance Button")> _
    Public Property CanLock() As Boolean
        Get
            Return Me._CanLock
        End Get
        Set(ByVal value As Boolean)
            Me._CanLock = value
        End Set
    End Property

    Private _DisColorFillBlend As DaltaraControlClass = Nothing

    Public Property DisColorFillBlend() As DaltaraControlClass
        Get
            Return Me._DisColorFillBlend
        End Get
        Set(ByVal value As DaltaraControlClass)
            _DisColorFillBlend = value
            UpdateDimBlends()
            Me.Invalidate()
        End Set
    End Property

    Private _DisBorderFillBlend As DaltaraControlClass = New DaltaraControlClass({Color.FromArgb(50, 50, 50), _
                                                                            Color.FromArgb(50, 50, 50)}, _
                                                                           {0.0F, 1.0F})

    Public Property DisBorderFillBlend() As DaltaraControlClass
        Get
            Return Me._DisBorderFillBlend
        End Get
        Set(ByVal value As DaltaraControlClass)
            _DisBorderFillBlend = value
            UpdateDimBlends()
            Me.Invalidate()
        End Set
    End Property

    Private _DisabledTextCol As Color = Color.FromArgb(50, 50, 50)
    ''' <summary>
    ''' Get or Set the color of the disabled button Text
    ''' </summary>
    ''' <returns>The Color of the disabled button Text</returns>
    <System.ComponentModel.Category("Appearance Button"), _
    System.ComponentModel.Description("Get or Set the color of the disabled button Text"), _
    System.ComponentModel.DefaultValue(GetType(System.Drawing.Color), "DimGray")> _
    Public Property DisabledTextCol() As Color
        Get
            Return Me._DisabledTextCol
        End Get
        Set(ByVal value As Color)
            Me._DisabledTextCol = value
            Me.Invalidate()
        End Set
    End Property

    Private _FocalPoints As New cFocalPoints(0.5, 0.5, 0.0, 0.0)

    ''' <summary>
    ''' The CenterPoint and FocusScales for the ColorBlend
    ''' </summary>
    ''' <returns>The CenterPoint, FocusScales and Focus points as cFocalPoints</returns>
    <System.ComponentModel.Description("The CenterPoint and FocusScales for the ColorBlend"), _
    System.ComponentModel.Category("Appearance Button"), _
    System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Content)> _
     Public Property FocalPoints() As cFocalPoints
        Get
            Return Me._FocalPoints
        End Get

        Set(ByVal value As cFocalPoints)
            _FocalPoints = value
            Me.Invalidate()
        End Set
    End Property

    ''' <summary>
    ''' Gives a 10 by 10 marker centred on the focal point, which is stored as a fraction of the
    ''' control size.
    ''' </summary>
    Private Function CenterPtTrackerRectangle() As RectangleF
        Return New RectangleF(_FocalPoints.CenterPoint.X * Me.Width - 5, _
                              _FocalPoints.CenterPoint.Y * Me.Height - 5, 10, 10)
    End Function

    Private Function FocusPtTrackerRectangle() As RectangleF
        Return New RectangleF(_FocalPoints.FocusScales.X * Me.Width - 5, _
                              _FocalPoints.FocusScales.Y * Me.Height - 5, 10, 10)
    End Function

    Private _CenterPtTracker As New DesignerRectTracker

    <System.ComponentModel.Category("Shape"), _
  System.ComponentModel.Browsable(False)> _
    Public Property CenterPtTracker() As DesignerRectTracker
        Get
            Return _CenterPtTracker
        End Get
        Set(ByVal value As DesignerRectTracker)
            _CenterPtTracker = value
        End Set
    End Property

    Private _FocusPtTracker As New DesignerRectTracker
    <System.ComponentModel.Category("Shape"), _
      System.ComponentModel.Browsable(False)> _
    Public Property FocusPtTracker() As DesignerRectTracker
        Get
            Return _FocusPtTracker
        End Get
        Set(ByVal value As DesignerRectTracker)
            _FocusPtTracker = value
        End Set
    End Property
#End Region


    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
        e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        Me.BackColor = Color.Transparent

        Dim textColor As System.Drawing.Color

        If Me.Enabled Then
            If daltaRa.Data.Authority.IsAuthorised(_AuthTask) Then
                ' While enabled, _Locked is recomputed from AuthTask on every paint. A value set
                ' through Locked lasts only until the next repaint.
                _Locked = False
                textColor = Me.ForeColor
                DefaultFillType = Me.FillType
            Else
                _Locked = True
                ' When not authorised, DefaultFillType keeps whatever the last paint left in it.
                textColor = Me.ForeColor
            End If
        Else
            textColor = Me._DisabledTextCol
            Dim fillColorDarker As System.Drawing.Color = Me._DisabledTextCol
            ' A disabled button is always filled solid, whatever FillType says.
            DefaultFillType = eFillType.Solid
        End If

        Dim SurCol As DaltaraControlClass = SetEdgeBlend(Me.SurroundColor)

        ButtonArea = AdjustRect(New RectangleF(0, 0, Me.Size.Width, Me.Size.Height), Me.Padding)
        If BorderWidth > 0 Then
            ' Both sides take the control width, so the outer shape is a circle sized by Width,
            ' not Height. For example, Width 40 with no padding gives a 39 by 39 circle.
            ButtonArea_Outer = AdjustRect(New RectangleF(0, 0, Me.Size.Width - 1, Me.Size.Width - 1), Me.Padding)
            ' The inner circle is inset by EdgeWidth on every side. With Width 40 and an EdgeWidth
            ' of 4 it starts at 4,4 and is 31 across, leaving a 4 pixel ring for the edge.
            ButtonArea_Inner = AdjustRect(New RectangleF(0 + _EdgeWidth, 0 + _EdgeWidth, _
                                                         Me.Size.Width - 1 - (_EdgeWidth * 2), _
                                                         Me.Size.Width - 1 - (_EdgeWidth * 2)), Me.Padding)
        Else
            ButtonArea_Outer = Nothing
            ' With no border, the inner circle takes the full width.
            ButtonArea_Inner = AdjustRect(New RectangleF(0, 0, Me.Size.Width - 1, Me.Size.Width - 1), Me.Padding)
        End If

        Dim pn As [Pen]

        Dim GrPathBut As System.Drawing.Drawing2D.GraphicsPath
        If BorderWidth > 0 Then
            'Draw the border
            GrPathBut = GetPath_Border()
            ' The White start and end colours are replaced by InterpolationColors. Only the
            ' rectangle and gradient mode matter, and the blend positions must run from 0.0 to 1.0
            ' with one per colour.
            Using brBorder As New System.Drawing.Drawing2D.LinearGradientBrush(ButtonArea_Outer, Color.White, Color.White, Me.FillTypeLinear)
                Dim clrbld As New ColorBlend
                clrbld.Colors = SurCol.iColor
                clrbld.Positions = SurCol.iPoint
                brBorder.InterpolationColors = clrbld
                e.Graphics.FillPath(brBorder, GrPathBut)
            End Using
            GrPathBut.Dispose()
        End If

        'Draw the Button
        GrPathBut = Nothing
        GrPathBut = GetPath_Inner()
        ' A background image skips the fill, but the outline and the arrow letter are still drawn
        ' over it.
        If Me.BackgroundImage Is Nothing Then

            Select Case DefaultFillType
                Case eFillType.Solid
                    Using brFill As System.Drawing.Brush = New System.Drawing.SolidBrush(GetFill)
                        e.Graphics.FillPath(brFill, GrPathBut)
                    End Using
                Case eFillType.GradientPath
                    Using brFill As New System.Drawing.Drawing2D.PathGradientBrush(GrPathBut)
                        Dim clrbld As New ColorBlend
                        clrbld.Colors = GetFillBlend.iColor
                        clrbld.Positions = GetFillBlend.iPoint
                        brFill.FocusScales = Me.FocalPoints.FocusScales
                        ' CenterPoint is stored as a fraction of the control size. For example,
                        ' 0.5 on a 90 pixel wide control puts the centre at X = 45.
                        brFill.CenterPoint = New PointF(Me.Width * Me.FocalPoints.CenterPoint.X, Me.Height * Me.FocalPoints.CenterPoint.Y)
                        brFill.InterpolationColors = clrbld
                        e.Graphics.FillPath(brFill, GrPathBut)
                    End Using
                Case eFillType.GradientLinear
                    ' The gradient spans the inner rectangle, so its first and last colours fall
                    ' on the edges of the inner ellipse.
                    Using brFill As New System.Drawing.Drawing2D.LinearGradientBrush(ButtonArea_Inner, Color.Black, Color.Black, Me.FillTypeLinear)
                        Dim clrbld As New ColorBlend
                        clrbld.Colors = GetFillBlend.iColor
                        clrbld.Positions = GetFillBlend.iPoint
                        brFill.InterpolationColors = clrbld
                        e.Graphics.FillPath(brFill, GrPathBut)
                    End Using
            End Select

        End If

        Using br As New System.Drawing.Drawing2D.LinearGradientBrush(ButtonArea_Inner, Color.White, Color.White, Drawing2D.LinearGradientMode.Vertical)
            Dim clrbldBor As New ColorBlend
            clrbldBor.Colors = Me._BorderFillBlend.iColor
            clrbldBor.Positions = Me.BorderFillBlend.iPoint
            br.InterpolationColors = clrbldBor
            pn = New Pen(br, 1.0F)
            ' Inset keeps the 1 pixel outline inside the inner ellipse rather than straddling its
            ' edge.
            pn.Alignment = Drawing2D.PenAlignment.Inset
        End Using

        e.Graphics.DrawPath(pn, GrPathBut)
        pn.Dispose()
        GrPathBut.Dispose()

        'Draw the inner circle button text
        PressedOffset = 0
        ' A pressed button draws its letter 1 pixel lower.
        If Me.MouseDrawState = eMouseDrawState.Down Then PressedOffset = 1
        TextArea = AdjustRect(ButtonArea_Inner, New Padding(0))
        TextArea.Y += PressedOffset
        ' Text is overwritten on every paint with one letter per direction, so any Text set from
        ' outside is replaced.
        Select Case ArrowDir
            Case eArrow_Dir.Up
                Me.Text = "U"
            Case eArrow_Dir.Down
                Me.Text = "D"
            Case eArrow_Dir.Left
                Me.Text = "L"
            Case eArrow_Dir.Right
                Me.Text = "R"
        End Select

        If Me.Text <> "" Then
            Using brText As New SolidBrush(textColor)
                e.Graphics.DrawString(Me.Text, Me.Font, brText, TextArea, daltaRa.Controls.GetStringFormat(ContentAlignment.MiddleCenter))
            End Using
        End If

    End Sub

    ''' <summary>
    ''' Builds the three-stop edge blend from the colour around the button. Each channel is lowered
    ''' by 114 for the first stop and by 14 for the other two, clamped at 0. For example, White
    ''' (255) gives 141 and 241, the same greys as the default EdgeFillBlend.
    ''' </summary>
    Public Function SetEdgeBlend(ByVal SurroundColor As Drawing.Color) As DaltaraControlClass
        Dim calcCol(1) As Drawing.Color
        Dim brightCol(1) As Integer
        Dim baseCol As Integer = 0
        Dim r, g, b As Integer

        brightCol(0) = 114
        brightCol(1) = 14

        For i As Integer = 0 To 1
            If SurroundColor.R - brightCol(i) < baseCol Then
                r = baseCol
            Else
                r = SurroundColor.R - brightCol(i)
            End If
            If SurroundColor.G - brightCol(i) < baseCol Then
                g = baseCol
            Else
                g = SurroundColor.G - brightCol(i)
            End If
            If SurroundColor.B - brightCol(i) < baseCol Then
                b = baseCol
            Else
                b = SurroundColor.B - brightCol(i)
            End If
            calcCol(i) = Drawing.Color.FromArgb(r, g, b)
        Next

        ' The darker colour sits at 0.0 and the lighter one holds from 0.5 to 1.0.
        Return New DaltaraControlClass({calcCol(0), calcCol(1), calcCol(1)}, {0.0F, 0.5F, 1.0F})
    End Function
    Private Function GetPath_Border() As Drawing2D.GraphicsPath
        Dim gPath As New System.Drawing.Drawing2D.GraphicsPath
        gPath.AddEllipse(ButtonArea_Outer)
        Return gPath
    End Function

    Private Function GetPath_Inner() As Drawing2D.GraphicsPath
        Dim gPath As New System.Drawing.Drawing2D.GraphicsPath
        gPath.AddEllipse(ButtonArea_Inner)
        Return gPath
    End Function
    ''' <summary>
    ''' Darkens each channel by DisShadeFactor, clamped at 0; -1 selects the default of 50, so a
    ''' factor of -1 itself cannot be asked for. For example, (100, 30, 200) with 50 gives (50, 0,
    ''' 150). The result is always opaque.
    ''' </summary>
    Private Function GetShadeColor(ByVal C As System.Drawing.Color, Optional ByVal DisShadeFactor As Integer = -1) As System.Drawing.Color

        Dim ShadeFac As Integer
        If DisShadeFactor <> -1 Then
            ShadeFac = DisShadeFactor
        Else
            ShadeFac = 50
        End If

        Dim Rvalue As Integer = C.R - ShadeFac
        If Rvalue < 0 Then Rvalue = 0

        Dim Bvalue As Integer = C.B - ShadeFac
        If Bvalue < 0 Then Bvalue = 0

        Dim Gvalue As Integer = C.G - ShadeFac
        If Gvalue < 0 Then Gvalue = 0

        Dim RetShadeClr As Color = System.Drawing.Color.FromArgb(Rvalue, Gvalue, Bvalue)
        Return RetShadeClr
    End Function

    ''' <summary>
    ''' Scales each pair of adjacent radii down so their sum fits the side they share. For example,
    ''' width 10 with UpperLeft 6 and UpperRight 6 gives a factor of 10/12 and radii of 5 each. A
    ''' zero sum divides to Infinity, which is not below 1, so those radii stay unchanged.
    ''' </summary>
    Private Function CheckCorners(ByVal c As CornersProperty, ByVal butRect As RectangleF) As CornersProperty

        Dim diameter As Single = butRect.Width / (c.UpperLeft + c.UpperRight)
        If diameter < 1.0F Then
            c.UpperLeft = (c.UpperLeft * diameter)
            c.UpperRight = (c.UpperRight * diameter)
        End If
        ' Later pairs can shrink a radius that an earlier pair already scaled.
        diameter = butRect.Height / (c.UpperRight + c.LowerRight)
        If diameter < 1.0F Then
            c.UpperRight = (c.UpperRight * diameter)
            c.LowerRight = (c.LowerRight * diameter)
        End If
        diameter = butRect.Width / (c.LowerRight + c.LowerLeft)
        If diameter < 1.0F Then
            c.LowerRight = (c.LowerRight * diameter)
            c.LowerLeft = (c.LowerLeft * diameter)
        End If
        diameter = butRect.Height / (c.UpperLeft + c.LowerLeft)
        If diameter < 1.0F Then
            c.UpperLeft = (c.UpperLeft * diameter)
            c.LowerLeft = (c.LowerLeft * diameter)
        End If
        Return c

    End Function

    ''' <summary>
    ''' The arrays are cloned first so that dimming writes to copies and leaves the ColorFillBlend
    ''' colours untouched. The copies have the same length as the source.
    ''' </summary>
    Private Sub UpdateDimBlends()
        _ClickColorBlend = _ColorFillBlend.iColor.Clone
        _DisabledBlend = _ColorFillBlend.iColor.Clone
        For x As Integer = 0 To _ColorFillBlend.iColor.Length - 1
            Dim adjClr As Drawing.Color = _ColorFillBlend.iColor(x)
            _ClickColorBlend(x) = GroupColors.DimTheColorByFactor(adjClr, _DimFactorClick)
            _DisabledBlend(x) = GroupColors.GrayTheColor(adjClr)
        Next
    End Sub

    Private Sub UpdateDimColors()
        _DisabledSolid = GroupColors.GrayTheColor(_ColorFillSolid)
    End Sub

    Private Function GetFillBlend() As DaltaraControlClass
        If Me.Enabled = True Then
            If Me.MouseDrawState = eMouseDrawState.Down Or _HLState Then
                Return _HLColorCLick
            Else
                Return _ColorFillBlend
            End If
        Else
            Return _ColorFillBlend
        End If

    End Function

    Private Function GetFill() As Color
        If Me.Enabled Then
            If Me.MouseDrawState = eMouseDrawState.Down Or _HLState Then
                Return _HLColorCLickSolid
            Else
                Return _ColorFillSolid
            End If
        Else
            ' When disabled, the solid fill is the second ColorFillBlend colour, so that blend
            ' needs at least two colours.
            Return Me._ColorFillBlend.iColor(1)
        End If
    End Function

    Private Function GetBorderFillBlend() As DaltaraControlClass
        Return _BorderFillBlend
    End Function
    ''' <summary>
    ''' Shrinks by the padding and moves by Left and Top. For example, 90 by 25 with Padding 2 on
    ''' all sides gives (2, 2, 86, 21). Padding larger than the size leaves a negative width or
    ''' height.
    ''' </summary>
    Private Function AdjustRect(ByVal BaseRect As RectangleF, ByVal Pad As Padding) As RectangleF

        Dim r As RectangleF = BaseRect
        r.Width -= Pad.Horizontal
        r.Height -= Pad.Vertical
        r.Offset(Pad.Left, Pad.Top)
        AdjustRect = r

    End Function
    Private Function AdjustRectMan(ByVal BaseRect As RectangleF, ByVal Pad As Padding) As RectangleF

        Dim r As RectangleF = BaseRect
        r.Width -= Pad.Horizontal
        r.Height -= Pad.Vertical
        r.Offset(Pad.Left, Pad.Top)
        AdjustRectMan = r

    End Function

    Private Function AdjustRect(ByVal BaseRect As Rectangle, ByVal Pad As Padding) As Rectangle

        Dim r As Rectangle = BaseRect
        r.Width -= Pad.Horizontal
        r.Height -= Pad.Vertical
        r.Offset(Pad.Left, Pad.Top)
        AdjustRect = r

    End Function

    Private Sub Button_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDoubleClick
        ' The session lock applies only when CanLock is set; Locked blocks the button regardless.
        If Me.Locked Or (Me.CanLock And daltaRa.Common.ActiveSession.User.IsLocked) Then Exit Sub
        daltaRa.Common.ActiveSession.SetNextLogoff(0)
        If Me.Locked = False Then
            RaiseEvent ButDoubleCLick(Me, e)


            ' A double-click on the border stays with this button; anywhere else it is also sent
            ' on to the parent as WM_LBUTTONDBLCLK with no coordinates. Parent must not be Nothing
            ' here.
            Using gpBorder As Drawing2D.GraphicsPath = GetPath_Border()
                If gpBorder.IsVisible(e.X, e.Y) = True Then Exit Sub
            End Using
            SendMessage(Me.Parent.Handle, WM_LBUTTONDBLCLK, IntPtr.Zero, IntPtr.Zero)
            Exit Sub
        End If
    End Sub
    Private Sub Button_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDown
        ' Timer_Click is started only once the lock and help checks below have passed.
        If Me.Locked Or (Me.CanLock And daltaRa.Common.ActiveSession.User.IsLocked) Then Exit Sub
        daltaRa.Common.ActiveSession.SetNextLogoff(0)
        ' In help mode a press does nothing, so that MouseUp can open help without raising any
        ' click.
        If Declarations.Help_ButMode = True Then Exit Sub
        Timer_Click.Enabled = True
        ButPressed = True
        DoublePressed = False

        If Me.Locked = False Then

            ' The second press of a double-click only sets DoublePressed. It raises no click
            ' events and draws no highlight; MouseDoubleClick handles the rest.
            If e.Clicks = 2 Then
                DoublePressed = True
                Exit Sub
            End If

            _HLState = True
            ' The inner area is repainted at once, before the handlers below run. MouseDrawState
            ' is still not Down during this paint, so the highlight comes from _HLState alone and
            ' the text is not yet offset.
            Me.Invalidate(Rectangle.Round(ButtonArea_Inner))
            Me.Refresh()
            Me.MouseDrawState = eMouseDrawState.Down
            RaiseEvent ButCLick(Me, e)
            RaiseEvent ButMouseDown(Me, e)
            ' Handlers of ButCLick_interface always receive Nothing as sender.
            RaiseEvent ButCLick_interface(Nothing, e)
        End If

    End Sub

    Private Sub Button_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseUp
        If Me.Locked Or (Me.CanLock And daltaRa.Common.ActiveSession.User.IsLocked) Then Exit Sub
        ' Help mode is single use: it clears the active help button's flash and highlight, turns
        ' help mode off, then shows help for HelpIndex modally. ButMouseUp is not raised in this
        ' case.
        If Declarations.Help_ButMode Then
            Me.MouseDrawState = eMouseDrawState.Up
            Declarations.ActiveHelpBut_New.Flashrate = 0
            Declarations.ActiveHelpBut_New.HLState = False
            Declarations.Help_ButMode = False
            Dim F As New frmHelp
            F.LoadForm(_HelpIndex, Declarations.enumHelpType.Normal)
            F.ShowDialog()
            F.Dispose()
            F = Nothing
        Else
            RaiseEvent ButMouseUp(Me, e)
            ButPressed = False
            Me.MouseDrawState = eMouseDrawState.Up
            Timer1.Enabled = False
            Timer_Click.Enabled = False
            HLState = False
        End If
    End Sub

    Private Sub Timer_Click_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Timer_Click.Tick
        ' ScrollPause is only tested against zero here: zero, or a disabled control, stops the
        ' repeat and clears the highlight.
        If Enabled = True And ScrollPause <> 0 Then
            Dim MeMouseArgs As System.Windows.Forms.MouseEventArgs = Nothing
            ' Repeated clicks carry e = Nothing, so ButCLick handlers must not read the mouse
            ' arguments without checking.
            RaiseEvent ButCLick(Me, MeMouseArgs)
            ' Each tick shortens the interval by ScrollAccelRate, down to a floor of 100 ms. For
            ' example, an interval of 300 with a rate of 30 gives 270, 240 and so on, and reaches
            ' 100 on the seventh tick.
            Timer_Click.Interval = Math.Max(100, Timer_Click.Interval - _ScrollAccelRate)
            MeMouseArgs = Nothing
        Else
            Timer_Click.Enabled = False
            HLState = False
        End If

    End Sub

    Private Sub Timer1_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Timer1.Tick

    End Sub
End Class
