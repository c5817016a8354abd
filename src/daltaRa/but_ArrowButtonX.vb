Imports System.ComponentModel
Imports daltaRa.Common
Imports daltaRa.Common.Interfaces_C
Imports daltaRa.Data
Imports daltaRa.Common.Declarations

''' <summary>
''' Round button drawn as an outer ring plus an inner face ellipse. Timer1 drives single flashes,
''' and Timer repeats ButCLick while the button is held.
''' </summary>
<Serializable()>
Public Class but_ArrowButtonX
    Inherits Control    'Possibly use new Button control
    Implements ICloneable
    Implements Interfaces_VB.iKBText


    Private MouseDrawState As eMouseDrawState = eMouseDrawState.Up
    Private PressedOffset As Integer = 0
    Private Imagept As PointF
    Private ButtonArea As RectangleF 'Area of the button that can be seen  
    Private ButtonArea_Outer As RectangleF 'Area of the button that can be seen  
    Private ButtonArea_Inner As RectangleF 'Area of the button that can be seen  
    Private ImageArea As RectangleF 'Area of the button that can be seen  
    Private TextArea As RectangleF 'Area of the button that text will be drawn
    Private TextArea2 As RectangleF 'Area of the button that text will be drawn
    Private AuxTextHeight As Integer = 0   'Height of the Auxiliary text
    Private ImageSizeUse As Size   'Used to hold the size of the image so it can be positioned and drawn correctly.
    Private LineOffset As Single = 0 'Offset from Image that the text should start printing.

    Private _ClickColorBlend() As Color  'Used to determine Blend colors when clicked
    Private _DisabledBlend As DaltaraControlClass 'Used to determine Blend colors when disabled
    Private _ClickColorSolid As Color   'Used to determine Solid colors when clicked
    Private _DisabledSolid As Color     'used to determine Solid colors when disabled
    Private DefaultFillType As eFillType
    Private rectImage As Rectangle
    '-------------------------------------------------------------------------------------------------------------------
    '---Initialize properties
    '-------------------------------------------------------------------------------------------------------------------
    Public Event ButCLick(ByVal sender As but_ArrowButtonX, ByVal e As MouseEventArgs)
    Public Event ShowHelp(ByVal sender As but_ArrowButton, e As HelpEventArgs)
    Public Event ButCLick_interface(ByVal sender As iPageCtrls, ByVal e As MouseEventArgs)

    Public Enum eShape 'Not used, but allows different shapes of buttons to be created in the future
        Ellipse
    End Enum

    'Used to access the SendMessage API function
    Private Declare Function SendMessage Lib "user32" Alias "SendMessageA" ( _
    ByVal hwnd As IntPtr,
    ByVal wMsg As Long,
    ByVal wParam As Long,
    ByVal lParam As IntPtr) As Long

    ''' <summary>
    ''' MemberwiseClone is shallow, so the copy shares the blends, timers, image list and fonts of
    ''' this button.
    ''' </summary>
    Public Function Clone() As Object Implements ICloneable.Clone
        Return MyBase.MemberwiseClone()
    End Function

    ' Constants for Mouse Messages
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

    Private fnt() As Font    'Holds fonts 
    Private fcolor() As Color  'Holds colors

    Private CurrentFont As Font

    Public Enum eArrow_Dir
        Up
        Down
        Right
        Left
    End Enum
    Public Enum eMouseDrawState
        None
        Down
        Up
        Selected
        UnSelected
        Help
    End Enum
    Public Enum eFillType
        Solid
        GradientLinear
        GradientPath
    End Enum

    Private ButPressed As Boolean
    '-------------------------------------------------------------------------------------------------------------------
    '---Custom Properties
    '-------------------------------------------------------------------------------------------------------------------
 
    Private _Corners As CornersProperty = New CornersProperty(6)
    Private _HLState As Boolean = False
    Private _Flashrate As Single = 0
    Private _ArrowDir As eArrow_Dir = eArrow_Dir.Up
    Private _Locked As Boolean = False
    Private _AuthTask As EnumPermission = 0
    Private _BorderWidth As Integer = SysTools.sn(1)
    Private _BorderFillBlend As New DaltaraControlClass( _
        New Color() {Color.FromArgb(128, 129, 132), Color.FromArgb(128, 129, 132)}, _
        New Single() {0.0F, 1.0F})
    Private _EdgeWidth As Integer = SysTools.sn(3)
    Private _EdgeFillBlend As New DaltaraControlClass( _
      New Color() {Color.FromArgb(141, 141, 141), Color.FromArgb(241, 241, 241), Color.FromArgb(241, 241, 241)}, _
      New Single() {0.0F, 0.5F, 1.0F})
    Private _SurroundColor As Color = Color.White
    Private _FillType As eFillType = eFillType.GradientLinear
    Private _FillTypeLinear As System.Drawing.Drawing2D.LinearGradientMode = Drawing2D.LinearGradientMode.Vertical
    Private _ColorFillSolid As Color = SystemColors.Control
    Private _ColorFillBlend As New DaltaraControlClass( _
        New Color() {Color.FromArgb(255, 255, 255), Color.FromArgb(180, 183, 185)}, _
        New Single() {0.0F, 1.0F})
    Private _HLColorCLick As New DaltaraControlClass(New Color() _
        {Color.Black, Color.DarkBlue, Color.RoyalBlue}, _
        New Single() {0.0F, 0.5F, 1.0F})
    Private _HLColorCLickSolid As Color = SystemColors.Control
    Private _Text As String = ""
    Private _AuxText As String = ""
    Private _TextSmoothingMode As Drawing.Text.TextRenderingHint = Drawing.Text.TextRenderingHint.ClearTypeGridFit
    Private _TextAlign As ContentAlignment = ContentAlignment.MiddleCenter
    Private _TextMargin As New Padding(2)
    Private _HelpIndex As String
    Private _CanLock As Boolean = True                                  'Determines if this button can be locked by the default daltaRa Authority method
    Private _DisBorderFillBlend As New DaltaraControlClass( _
    New Color() {Color.FromArgb(50, 50, 50), Color.FromArgb(50, 50, 50)}, _
    New Single() {0.0F, 1.0F})
    Private _DisabledTextCol As Color = Color.FromArgb(50, 50, 50)
    Private _Image As Image = Nothing
    Private _ImageAlign As ContentAlignment = ContentAlignment.MiddleCenter
    Private _ImageSize As New Size(16, 16)
    Private _ImagePosition As New PointF(-1, -1)
    Private _Imagelist As New ImageList
    Private _ImageIndex As Integer
    Private _ScrollPause As Integer = 300
    ''' <summary>
    ''' Milliseconds removed from the repeat interval on each tick.
    ''' </summary>
    Private _ScrollAccelRate As Integer = 30
    Private _FocalPoints As New cFocalPoints(0.5, 0.5, 0, 0)

    ''' <summary>
    ''' ResizeRedraw repaints on every resize. The timer intervals set here are replaced before use:
    ''' Flashrate sets Timer1's and MouseDown sets Timer's.
    ''' </summary>
    Public Sub New()

        InitializeComponent()

        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.UserPaint Or ControlStyles.DoubleBuffer Or ControlStyles.SupportsTransparentBackColor Or ControlStyles.ResizeRedraw, True)

        Size = New Size(40, 40)
        ForeColor = Color.White
        BackColor = Color.Transparent
        Font = eFont.Font("Arial", 10, FontStyle.Bold)
        Timer1.Interval = 200
        Timer1.Enabled = False
        Timer.Interval = 300
        Timer.Enabled = False

    End Sub
    Public Property Corners() As CornersProperty
        Get
            Return _Corners
        End Get
        Set(ByVal Value As CornersProperty)
            _Corners = Value
            Me.Invalidate()
        End Set
    End Property
    Public Property HLState() As Boolean        'Highlights the button.
        Get
            Return _HLState
        End Get
        Set(ByVal Value As Boolean)
            _HLState = Value
            ' Resetting the draw state means any highlight change drops the pressed look.
            MouseDrawState = eMouseDrawState.None
            Me.Invalidate()
        End Set
    End Property
    Public Property Flashrate() As Single       'Flashes the button 
        Get
            Return _Flashrate
        End Get
        Set(ByVal Value As Single)
            ' Value becomes Timer1's interval in milliseconds. Zero stops the flash and re-applies
            ' ColorFillSolid so its gray copy is recomputed. Any other value highlights at once
            ' and clears after that delay. Nonzero values that round below 1 are rejected by
            ' Timer.Interval.
            _Flashrate = Value
            If _Flashrate = 0 Then
                Timer1.Enabled = False
                HLState = False
                ColorFillSolid = _ColorFillSolid
                Me.Invalidate()
                Exit Property
            End If
            HLState = True
            Timer1.Enabled = True
            Timer1.Interval = _Flashrate
        End Set
    End Property
    <Description("The direction of the Arrow Button as eArrow_Dir")> _
    Public Property ArrowDir() As eArrow_Dir    'The direction of the arrow
        Get
            Return _ArrowDir
        End Get
        Set(ByVal Value As eArrow_Dir)
            _ArrowDir = Value
            Me.Invalidate()
        End Set
    End Property
    Public Property Locked() As Boolean         'Locks the control.
        Get
            Return _Locked
        End Get
        Set(ByVal Value As Boolean)
            ' OnPaint overwrites this from Authority on each paint, so a value set here lasts only
            ' until the next repaint.
            _Locked = Value
            Me.Invalidate()

        End Set
    End Property
    Public Property AuthTask() As EnumPermission
        Get
            Return _AuthTask
        End Get
        Set(ByVal Value As EnumPermission)
            _AuthTask = Value
            Me.Invalidate()
        End Set
    End Property
    Public Property BorderWidth() As Integer
        Get
            Return _BorderWidth
        End Get
        Set(ByVal Value As Integer)
            _BorderWidth = Value
            Me.Invalidate()
        End Set
    End Property
    Public Property BorderFillBlend() As DaltaraControlClass      'Special Blend Property
        Get
            Return _BorderFillBlend
        End Get
        Set(ByVal Value As DaltaraControlClass)
            _BorderFillBlend = Value
            UpdateDimBlends()
            Me.Invalidate()
        End Set
    End Property
    Public Property EdgeWidth() As Integer
        Get
            Return _EdgeWidth
        End Get
        Set(ByVal Value As Integer)
            _EdgeWidth = Value
            Me.Invalidate()
        End Set
    End Property
    Public Property EdgeFillBlend() As DaltaraControlClass      'Special Blend Property
        Get
            Return _EdgeFillBlend
        End Get
        Set(ByVal Value As DaltaraControlClass)
            _EdgeFillBlend = Value
            Me.Invalidate()
        End Set
    End Property
    Public Property SurroundColor() As Color
        Get
            Return _SurroundColor
        End Get
        Set(ByVal Value As Color)
            _SurroundColor = Value
            Me.Invalidate()

        End Set
    End Property
    Public Property FillType() As eFillType      'Type of Fill to be used: Solid, GradientLinear, GradientPath
        Get
            Return _FillType
        End Get
        Set(ByVal Value As eFillType)
            _FillType = Value
            ' DefaultFillType is what OnPaint draws with. OnPaint swaps it to Solid while disabled
            ' and back to FillType when enabled and authorised.
            DefaultFillType = _FillType
            Me.Invalidate()
        End Set
    End Property
    Public Property FillTypeLinear() As System.Drawing.Drawing2D.LinearGradientMode      'Type of Fill to be used: Horizontal, forwardDiagonal, Vertical,backwarddiagonal
        Get
            Return _FillTypeLinear
        End Get
        Set(ByVal Value As System.Drawing.Drawing2D.LinearGradientMode)
            _FillTypeLinear = Value
            Me.Invalidate()
        End Set
    End Property
    Public Property ColorFillSolid() As Color   'Inside Background Color
        Get
            Return _ColorFillSolid
        End Get
        Set(ByVal Value As Color)
            _ColorFillSolid = Value
            UpdateDimColors()
            Me.Invalidate()
        End Set
    End Property
    Public Property ColorFillBlend() As DaltaraControlClass      'Special Blend Property
        Get
            Return _ColorFillBlend
        End Get
        Set(ByVal Value As DaltaraControlClass)
            _ColorFillBlend = Value
            UpdateDimBlends()
            Me.Invalidate()
        End Set
    End Property
    Public Property HLColorClick() As DaltaraControlClass      'Special Blend Property
        Get
            Return _HLColorCLick
        End Get
        Set(ByVal Value As DaltaraControlClass)
            _HLColorCLick = Value
        End Set
    End Property
    Public Property HLColorClickSolid() As Color   'Inside Background Color
        Get
            Return _HLColorCLickSolid
        End Get
        Set(ByVal Value As Color)
            _HLColorCLickSolid = Value
        End Set
    End Property
    Public Overrides Property Text() As String
        Get
            Return _Text
        End Get
        Set(ByVal Value As String)
            _Text = Value
            Me.Invalidate()
        End Set
    End Property
    Public Property AuxText() As String Implements Interfaces_VB.iKBText.AuxText      ' Auxiliary Text at the bottom of the button
        Get
            Return _AuxText
        End Get
        Set(ByVal Value As String)
            _AuxText = Value
            Me.Invalidate()
        End Set
    End Property
    Public Property TextSmoothingMode() As Drawing.Text.TextRenderingHint      ' Text Smoothing option
        Get
            Return _TextSmoothingMode
        End Get
        Set(ByVal Value As Drawing.Text.TextRenderingHint)
            _TextSmoothingMode = Value
            Me.Invalidate()
        End Set
    End Property
    Public Property TextAlign() As ContentAlignment  'Text alignment
        Get
            Return _TextAlign
        End Get
        Set(ByVal Value As ContentAlignment)
            _TextAlign = Value
            Me.Invalidate()
        End Set
    End Property
    Public Property TextMargin() As Padding      ' Margin to make text smaller than button image area.
        Get
            Return _TextMargin
        End Get
        Set(ByVal Value As Padding)
            _TextMargin = Value
            Me.Invalidate()
        End Set
    End Property
    Public Property HelpIndex() As String
        Get
            Return _HelpIndex
        End Get
        Set(ByVal Value As String)
            _HelpIndex = Value

        End Set
    End Property
    Public Property CanLock() As Boolean        'Determines if this button can be locked by the default daltaRa Authority method
        Get
            Return _CanLock
        End Get
        Set(ByVal Value As Boolean)
            _CanLock = Value
        End Set
    End Property
    Public Property DisBorderFillBlend() As DaltaraControlClass      'Used to set the Blend on the Border when this is disabled.
        Get
            Return _DisBorderFillBlend
        End Get
        Set(ByVal Value As DaltaraControlClass)
            _DisBorderFillBlend = Value
            UpdateDimBlends()
            Me.Invalidate()
        End Set
    End Property
    Public Property DisabledTextCol() As Color
        Get
            Return _DisabledTextCol
        End Get
        Set(ByVal Value As Color)
            _DisabledTextCol = Value
            Me.Invalidate()
        End Set
    End Property
    Public Property Image() As Image      'Defines the image.
        Get
            Return _Image
        End Get
        Set(ByVal Value As Image)
            _Image = Value
            Me.Invalidate()
        End Set
    End Property
    Public Property ImageAlign() As Drawing.ContentAlignment  'Defines how the Image is aligned relative to the button.
        Get
            Return _ImageAlign
        End Get
        Set(ByVal Value As ContentAlignment)
            _ImageAlign = Value
            Me.Invalidate()
        End Set
    End Property
    Public Property ImageSize() As Size      ' Must be the same size or smaller than the Arrow Button.   
        Get
            Return _ImageSize
        End Get
        Set(ByVal Value As Size)
            _ImageSize = Value
            Me.Invalidate()
        End Set
    End Property
    Public Property ImagePosition() As PointF      'Image Position offset
        Get
            Return _ImagePosition
        End Get
        Set(ByVal Value As PointF)
            _ImagePosition = Value
            Me.Invalidate()
        End Set
    End Property
    Public Property Imagelist() As ImageList
        Get
            Return _Imagelist
        End Get
        Set(ByVal Value As ImageList)
            _Imagelist = Value
            Invalidate()
        End Set
    End Property
    Public Property ImageIndex() As Integer         'Used to store the Image Index which can then be passed between different applications
        Get
            Return _ImageIndex
        End Get
        Set(ByVal Value As Integer)
            ' An empty list or an out-of-range index is ignored, and ImageIndex and Image keep
            ' their previous values. A valid index replaces Image with that list entry.
            If Not (Me.Imagelist.Images.Count > 0) Then Exit Property
            If Value >= 0 And Value < Me.Imagelist.Images.Count Then
                _ImageIndex = Value
                Me.Image = Me.Imagelist.Images(Value)
                Me.Invalidate()
            End If
        End Set
    End Property
    Public Property ScrollPause() As Integer
        Get
            Return _ScrollPause
        End Get
        Set(ByVal Value As Integer)
            _ScrollPause = Value
        End Set
    End Property
    Public Property ScrollAccelRate() As Integer
        Get
            Return _ScrollAccelRate
        End Get
        Set(ByVal Value As Integer)
            _ScrollAccelRate = Value
        End Set
    End Property
    Public Property FocalPoints() As cFocalPoints
        Get
            Return _FocalPoints
        End Get
        Set(ByVal Value As cFocalPoints)
            _FocalPoints = Value
            Me.Invalidate()
        End Set
    End Property

    '-------------------------------------------------------------------------------------------------------------------
    '---Draw Button.
    '-------------------------------------------------------------------------------------------------------------------
    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
        e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        e.Graphics.TextRenderingHint = _TextSmoothingMode
        Console.WriteLine("KKKKK")
        BackColor = Color.Transparent  'Note: BackColor must be set to this to line up the rendering with the existing background.
        LineOffset = 0          'Reset the LineOffset to 0

        Dim c1 As Color
        Dim c2 As Color
        Dim edgeBlend As DaltaraControlClass
        If Enabled = True Then
            If Authority.IsAuthorised(_AuthTask) Then
                ' Writes the field, not the Locked property, because the property setter
                ' invalidates and would queue another paint from inside this one. Authorisation is
                ' rechecked on every paint, so Locked follows the current user's permission for
                ' AuthTask.
                _Locked = False
                c1 = ForeColor
                DefaultFillType = FillType
            Else
                _Locked = True
                c1 = ForeColor
            End If
        Else
            c1 = _DisabledTextCol
            c2 = _DisabledTextCol
            DefaultFillType = eFillType.Solid
        End If

        ' The ring blend comes from SurroundColor on every paint. EdgeFillBlend is not read when
        ' painting here.
        edgeBlend = SetEdgeBlend(Me.SurroundColor)
        'Set Sizes
        ButtonArea = daltaRa.Controls.AdjustRect(New RectangleF(0, 0, Me.Size.Width, Me.Size.Height), Me.Padding)

        If BorderWidth > 0 Then
            ' Width is used for both sides, so the ring and the face are circles sized by the
            ' width. With Width 40 and EdgeWidth 3, before Padding, the outer box is 39 x 39 and
            ' the inner is 33 x 33 at (3,3).
            Me.ButtonArea_Outer = daltaRa.Controls.AdjustRect(New RectangleF(0, 0, Me.Size.Width - 1, Me.Size.Width - 1), Me.Padding)
            Me.ButtonArea_Inner = daltaRa.Controls.AdjustRect(New RectangleF(0 + _EdgeWidth, 0 + _EdgeWidth, Me.Size.Width - 1 - _EdgeWidth * 2, Me.Size.Width - 1 - _EdgeWidth * 2), Me.Padding)
        Else
            Me.ButtonArea_Outer = Nothing
            Me.ButtonArea_Inner = daltaRa.Controls.AdjustRect(New RectangleF(0, 0, Me.Size.Width - 1, Me.Size.Width - 1), Me.Padding)
        End If

        Dim p As Pen
        Dim gp2 As Drawing2D.GraphicsPath

        If BorderWidth > 0 Then
            gp2 = GetPath_Border()
            Using gb As New Drawing2D.LinearGradientBrush(ButtonArea_Outer, Color.White, Color.White, FillTypeLinear)
                Dim cb As New Drawing2D.ColorBlend
                cb.Colors = edgeBlend.iColor
                cb.Positions = edgeBlend.iPoint
                ' A ColorBlend needs as many positions as colors, starting at 0 and ending at 1,
                ' or assigning InterpolationColors throws. Every DaltaraControlClass used for
                ' painting must keep that shape.
                gb.InterpolationColors = cb
                e.Graphics.FillPath(gb, gp2)
            End Using
            gp2.Dispose()
        End If
        gp2 = Nothing
        gp2 = GetPath_Inner()


        If BackgroundImage Is Nothing Then
            
            Select Case DefaultFillType
                Case eFillType.Solid
                    Using b As Brush = New SolidBrush(GetFill())
                        e.Graphics.FillPath(b, gp2)
                    End Using
                Case eFillType.GradientPath
                    Using b As New Drawing2D.PathGradientBrush(gp2)
                        Dim cb2 As New Drawing2D.ColorBlend
                        cb2.Colors = GetFillBlend.iColor
                        cb2.Positions = GetFillBlend.iPoint
                        b.FocusScales = FocalPoints.FocusScales
                        ' CenterPoint is in control pixels, while FocalPoints.CenterPoint is a
                        ' fraction of the size. The default 0.5, 0.5 on a 40 x 40 button gives
                        ' (20, 20).
                        b.CenterPoint = New PointF(Me.Width * FocalPoints.CenterPoint.X, Me.Height * FocalPoints.CenterPoint.Y)
                        b.InterpolationColors = cb2
                        e.Graphics.FillPath(b, gp2)
                    End Using
                Case eFillType.GradientLinear
                    ' LinearGradientBrush rejects a rectangle with zero width or height. EdgeWidth
                    ' and Padding must leave the inner area positive.
                    Using b As New Drawing2D.LinearGradientBrush(ButtonArea_Inner, Color.Black, Color.Black, FillTypeLinear)
                        Dim cb2 As New Drawing2D.ColorBlend
                        cb2.Colors = GetFillBlend.iColor
                        cb2.Positions = GetFillBlend.iPoint
                        b.InterpolationColors = cb2
                        e.Graphics.FillPath(b, gp2)
                    End Using
            End Select
        End If  'Draw the interior and border of the Rect.
        Using lb As New Drawing2D.LinearGradientBrush(ButtonArea_Inner, Color.White, Color.White, Drawing2D.LinearGradientMode.Vertical)
            Dim cb As New Drawing2D.ColorBlend
            cb.Colors = _BorderFillBlend.iColor
            cb.Positions = BorderFillBlend.iPoint
            lb.InterpolationColors = cb
            p = New Pen(lb, 1)
            ' Inset keeps the 1-pixel outline inside the face ellipse.
            p.Alignment = Drawing2D.PenAlignment.Inset
        End Using
        e.Graphics.DrawPath(p, gp2)
        p.Dispose()
        gp2.Dispose()

        SetImageAndText(e.Graphics)

        If Me.Image IsNot Nothing Then
            If Enabled Then
                If Me.BackgroundImageLayout = ImageLayout.Stretch Then
                    Dim state As Drawing2D.GraphicsState = e.Graphics.Save()
                    e.Graphics.SetClip(ButtonArea_Inner)
                    e.Graphics.DrawImage(Me.Image, BorderWidth, BorderWidth, Width - BorderWidth * 2, Height - BorderWidth * 2)
                    e.Graphics.Restore(state)
                Else
                    e.Graphics.DrawImage(Me.Image, Me.Imagept.X, Me.Imagept.Y, Me.ImageSize.Width, Me.ImageSize.Height)
                End If

            Else
                ControlPaint.DrawImageDisabled(e.Graphics, Me.Image, CInt(Me.Imagept.X), CInt(Me.Imagept.Y), Me.BackColor)
            End If
        End If

        If Text <> "" Then
            If Text <> "" Then
                e.Graphics.DrawString(Text, Font, New SolidBrush(c1), TextArea, GetStringFormat(TextAlign))
            End If
        End If

    End Sub
    ''' <summary>
    ''' Builds the outer ring blend by darkening SurroundColor by 114 and then by 14 per channel,
    ''' clamped at 0. White gives (141,141,141) and then (241,241,241), the same as the default
    ''' EdgeFillBlend. Alpha is dropped, so the ring is always opaque.
    ''' </summary>
    Function SetEdgeBlend(ByVal SurroundColor As Color) As DaltaraControlClass

        Dim SurroundArr(1) As Color
        Dim ColorArr(1) As Integer 'Will hold the color offset values
        Dim MinimumColor As Integer = 0
        Dim R As Integer, G As Integer, B As Integer 'Will hold the Color Values

        ColorArr(0) = 114
        ColorArr(1) = 14

        For i As Integer = 0 To 1
            If SurroundColor.R - ColorArr(i) < MinimumColor Then
                R = MinimumColor
            Else
                R = SurroundColor.R - ColorArr(i)
            End If
            If SurroundColor.G - ColorArr(i) < MinimumColor Then
                G = MinimumColor
            Else
                G = SurroundColor.G - ColorArr(i)
            End If
            If SurroundColor.B - ColorArr(i) < MinimumColor Then
                B = MinimumColor
            Else
                B = SurroundColor.B - ColorArr(i)
            End If
            SurroundArr(i) = Color.FromArgb(R, G, B)
        Next

        Return New DaltaraControlClass(New Color() {SurroundArr(0), SurroundArr(1), SurroundArr(1)}, New Single() {0.0F, 0.5F, 1.0F})

    End Function
    Private Function GetPath_Border() As Drawing2D.GraphicsPath

        Dim r As New Drawing2D.GraphicsPath
        r.AddEllipse(ButtonArea_Outer)
        Return r

    End Function
    Private Function GetPath_Inner() As Drawing2D.GraphicsPath

        Dim r As New Drawing2D.GraphicsPath
        r.AddEllipse(ButtonArea_Inner)
        Return r
    End Function
    Private Sub SetImageAndText(ByVal g As Graphics)
        PressedOffset = 0 ' Reset pressed down offset
        ' Text drops 1 pixel while the button is drawn pressed.
        If MouseDrawState = eMouseDrawState.Down Then PressedOffset = 1

        ImageSizeUse = ImageSize

        TextArea = AdjustRect(ButtonArea_Inner, _TextMargin)
        ImageArea = ButtonArea_Inner

        TextArea.Y += PressedOffset
        Imagept = ImageLocation(GetStringFormat(ImageAlign), ButtonArea_Inner.Size, ImageSizeUse)
        Imagept.X += ButtonArea_Inner.X
        Imagept.Y += ButtonArea_Inner.Y

        TextArea2 = AdjustRect(ButtonArea, New Padding(0, ButtonArea.Height - AuxTextHeight, 0, 0))
    End Sub
    ''' <summary>
    ''' Maps the horizontal and vertical parts of the alignment to an offset from the top-left of
    ''' Area, with a 2-pixel margin at Near and Far. A 16 x 16 image in a 33 x 33 area gives 8.5
    ''' when centred and 15 when Far.
    ''' </summary>
    Private Function ImageLocation(ByVal sf As StringFormat, ByVal Area As SizeF, ByVal ImageArea As SizeF) As PointF
        Dim DrawPT As PointF

        Select Case sf.Alignment
            Case StringAlignment.Center
                DrawPT.X = (Area.Width - ImageArea.Width) / 2
            Case StringAlignment.Near
                DrawPT.X = 2
            Case StringAlignment.Far
                DrawPT.X = Area.Width - ImageArea.Width - 2
        End Select

        Select Case sf.LineAlignment
            Case StringAlignment.Center
                DrawPT.Y = (Area.Height - ImageArea.Height) / 2
            Case StringAlignment.Near
                DrawPT.Y = 2
            Case StringAlignment.Far
                DrawPT.Y = Area.Height - ImageArea.Height - 2
        End Select

        Return DrawPT
    End Function

    ''' <summary>
    ''' _ClickColorBlend and _DisabledBlend are assigned only here. This runs only when
    ''' BorderFillBlend, ColorFillBlend or DisBorderFillBlend is set. GetFillBlend returns
    ''' _DisabledBlend while the button is disabled.
    ''' </summary>
    Private Sub UpdateDimBlends()

        _ClickColorBlend = _ColorFillBlend.iColor.Clone

        _DisabledBlend = New DaltaraControlClass(CType(_ColorFillBlend.iColor.Clone, Color()), CType(_ColorFillBlend.iPoint.Clone, Single()))
        Dim tempColor As Color
        For i As Integer = 0 To _ColorFillBlend.iColor.Length - 1
            tempColor = _ColorFillBlend.iColor(i)
            _DisabledBlend.iColor(i) = GroupColors.GrayTheColor(tempColor)
            _DisabledBlend.iPoint(i) = _ColorFillBlend.iPoint(i)
        Next
    End Sub
    Private Sub UpdateDimColors()

        _DisabledSolid = GroupColors.GrayTheColor(_ColorFillSolid)

    End Sub
    Private Function GetFillBlend() As DaltaraControlClass

        If Enabled Then
            ' Pressed or highlighted, including during a flash, shows HLColorClick instead of the
            ' normal fill.
            If MouseDrawState = eMouseDrawState.Down Or _HLState Then
                Return _HLColorCLick
            Else
                Return _ColorFillBlend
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
            ' The disabled solid fill takes the second stop of ColorFillBlend, so that blend needs
            ' at least two colors.
            Return _ColorFillBlend.iColor(1)
        End If

    End Function
    Private Function GetBorderFillBlend() As DaltaraControlClass

        Return _BorderFillBlend

    End Function
    Private Sub Button_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDown
        ' VB gives And higher precedence than Or, so this reads Locked Or (CanLock And user
        ' locked). With CanLock False a locked user can still press the button unless Locked is
        ' set.
        If Locked Or CanLock And daltaRa.Common.ActiveSession.User.IsLocked Then Exit Sub ' Prevent problem with buttons re-drawing when user is locked
        ActiveSession.SetNextLogoff(0)
        ' SetNextLogoff is called before the help check, so presses in help mode reach it too.
        If Declarations.Help_ButMode Then Exit Sub
        ButPressed = True
        If Not Locked Then
            Timer.Start()
            ' Writes the field so the HLState setter does not reset MouseDrawState. Refresh paints
            ' straight away, so the highlight shows before the handler returns.
            _HLState = True
            Invalidate(Rectangle.Round(ButtonArea_Inner))
            Refresh()
            ' The first repeat click comes 1000 ms after the press. Later ones speed up in
            ' Timer_Tick.
            Timer.Interval = 1000
            MouseDrawState = eMouseDrawState.Down
            ' The first click is raised on the press; the timer only supplies the repeats.
            RaiseEvent ButCLick(Me, e)
        End If
    End Sub

    Private Sub Button_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseUp
        If Locked Or CanLock And daltaRa.Common.ActiveSession.User.IsLocked Then Exit Sub ' Prevent problem with buttons re-drawing when user is locked
        ' Help mode is global and turns this press into a help request. The flashing help button
        ' is stopped, help mode ends, and the help text for HelpIndex opens modally. MouseDown
        ' started no repeat in this mode, so there is no timer to stop.
        If Declarations.Help_ButMode Then
            MouseDrawState = eMouseDrawState.Up

            Declarations.ActiveHelpBut_New.Flashrate = 0
            Declarations.ActiveHelpBut_New.HLState = False
            Declarations.Help_ButMode = False
            Dim s As New frmHelp
            s.LoadForm(_HelpIndex, Declarations.enumHelpType.Normal)
            s.ShowDialog()
            s.Dispose()
            s = Nothing
            Exit Sub
        End If

        Timer.Stop()

        _HLState = False
        Invalidate(Rectangle.Round(ButtonArea_Inner))
        Refresh()
        ButPressed = False
        MouseDrawState = eMouseDrawState.Up
    End Sub

    ''' <summary>
    ''' Timer1 is one-shot. The highlight set by Flashrate is cleared once, and Timer1 stays off
    ''' until Flashrate is set again.
    ''' </summary>
    Private Sub Timer1_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        Timer1.Enabled = False
        _HLState = False
        Me.Invalidate()
        Me.Refresh()
    End Sub


    Private Sub Timer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Timer.Tick
        ' A ScrollPause of 0, or a disabled control, ends repeating on the first tick. Within this
        ' class only whether ScrollPause is zero is used.
        If Enabled = True And ScrollPause <> 0 Then
            RaiseEvent ButCLick(Me, Nothing)
            ' Each repeat shortens the gap by ScrollAccelRate ms, down to 100 ms. With the
            ' defaults the gaps are 1000, 970, 940 and so on, reaching 100 after 30 ticks.
            Timer.Interval = Math.Max(100, Timer.Interval - ScrollAccelRate) 'Code to accelerate the speed at which the arrow goes up, up to the upper speed limit.

            Exit Sub
        End If
        Timer.Enabled = False
        HLState = False
    End Sub

End Class
