Imports System.ComponentModel
Imports System.Drawing.Drawing2D
Imports System.IO
Imports System.Runtime.InteropServices
Imports daltaRa.data.extensions

''' <summary>
''' This is the new Button for the daltaRa
''' </summary>
''' <remarks></remarks>
Public Class pnl_SplashPanel
    Inherits Control
    Implements ICloneable


    Private AuthLock As Boolean
    ''' <summary>
    ''' Saves the Designer Location
    ''' </summary>
    ''' <remarks></remarks>
    Private PressedOffset As Integer = 0

    ''' <summary>
    ''' Location of the Image in the Area
    ''' </summary>
    ''' <remarks></remarks>
    Private Imagept As PointF

    ''' <summary>
    ''' Rectangle of the Button
    ''' </summary>
    ''' <remarks></remarks>
    Private ButtonArea As RectangleF

    ''' <summary>
    ''' Rectangle to Place the Text in
    ''' </summary>
    ''' <remarks></remarks>
    Private TextArea As RectangleF
    Private TextArea2 As RectangleF
    Private TextArea3 As RectangleF
    Private TextArea4 As RectangleF

    ''' <summary>
    ''' Rectangle to Place the Image in
    ''' </summary>
    ''' <remarks></remarks>
    Private ImageArea As RectangleF

    ''' <summary>
    ''' Size of the Image
    ''' </summary>
    ''' <remarks></remarks>
    Private ImageSizeUse As Size

    ''' <summary>
    ''' Array of Fonts for the Text
    ''' </summary>
    ''' <remarks></remarks>
    Private fnt As Font()
    ''' <summary>
    ''' Array of the Font colors for Text
    ''' </summary>
    ''' <remarks></remarks>
    Private fcolor As Color()

    ''' <summary>
    ''' Set the Current Font
    ''' </summary>
    ''' <param name="Index"></param>
    ''' <remarks></remarks>
    Private Sub SetCurrentFont(Index As Integer)
        ' Without a font array the font is Calibri 12 regular. Otherwise Index must be within the
        ' bounds of fnt.
        If IsNothing(fnt) Then
            CurrentFont = eFont.Font("Calibri", 12, FontStyle.Regular)
        Else
            CurrentFont = eFont.Font(fnt(Index).Name, fnt(Index).SizeInPoints, fnt(Index).Style)
        End If
    End Sub

    Private CurrentFont As Font
    ''' <summary>
    ''' Change Font Name
    ''' </summary>
    ''' <param name="fname"></param>
    ''' <remarks></remarks>
    Private Sub ChangeFontName(fname As String)
        ' Only the name changes; size and style are carried over, so CurrentFont must already be
        ' set.
        CurrentFont = eFont.Font(fname, CurrentFont.SizeInPoints, CurrentFont.Style)
    End Sub

    ''' <summary>
    ''' Change Font size
    ''' </summary>
    ''' <param name="fsize"></param>
    ''' <remarks></remarks>
    Private Sub ChangeFontSize(fsize As Integer)
        CurrentFont = eFont.Font(CurrentFont.Name, fsize, CurrentFont.Style)
    End Sub

    ''' <summary>
    ''' Change FontStyle
    ''' </summary>
    ''' <param name="FStyle"></param>
    ''' <param name="Val"></param>
    ''' <remarks></remarks>
    Private Sub ChangeFontStyle(FStyle As FontStyle, Optional ByVal Val As Integer = 1)
        ' Val 1 adds the style with Or. Any other value toggles it with Xor, which also adds it
        ' when absent. Bold Or Italic Xor Bold leaves Italic.
        If Val = 1 Then
            CurrentFont = eFont.Font(CurrentFont.Name, CurrentFont.SizeInPoints, CurrentFont.Style Or FStyle)
        Else
            CurrentFont = eFont.Font(CurrentFont.Name, CurrentFont.SizeInPoints, CurrentFont.Style Xor FStyle)
        End If
    End Sub

    Private LineOffset As Single = 0.0F

    ''' <summary>
    ''' Colors when Hovering over is different
    ''' </summary>
    ''' <remarks></remarks>
    Private _HoverColorBlend As Color()

    ''' <summary>
    ''' Color to show when Button_Button is clicked
    ''' </summary>
    ''' <remarks></remarks>
    Private _ClickColorBlend As Color()

    ''' <summary>
    ''' We need To use a different color for the inActive one.
    ''' </summary>
    ''' <remarks></remarks>
    Private _DisabledBlend As Color()

    ''' <summary>
    ''' Colors when Hovering over is different
    ''' </summary>
    ''' <remarks></remarks>
    Private _HoverColorSolid As Color

    ''' <summary>
    ''' Color to show when Button_Button is clicked
    ''' </summary>
    ''' <remarks></remarks>
    Private _ClickColorSolid As Color

    ''' <summary>
    ''' We need To use a different color for the inActive one.
    ''' </summary>
    ''' <remarks></remarks>
    Private _DisabledSolid As Color

    ''' <summary>
    ''' Rectangle definition for the little Image at the side
    ''' </summary>
    ''' <remarks></remarks>
    Private rectSideImage As Rectangle

    Public Event SideImageClicked(ByVal sender As Object, ByVal e As MouseEventArgs)

    ''' <summary>
    ''' Line offset base on the lines 
    ''' </summary>
    ''' <remarks></remarks>
    Private StartYVal As Single
    ''' <summary>
    ''' Line offset base on the lines 
    ''' </summary>
    ''' <remarks></remarks>
    Private StartXVal As Single

    Private DoublePressed As Boolean
    Private ButPressed As Boolean

#Region "Button Events"
    Private TempDat As String
    Private TempMoving As Boolean

    Public Enum eFillType As Integer
        [Solid] = 0
        GradientLinear = 1
        GradientPath = 2
    End Enum

    Private DefaultFillType As eFillType = eFillType.GradientLinear
#Region "Event Declarations"

    ''' <summary>
    ''' Event Raised When when Button is clicks
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Public Event ButCLick(ByVal sender As Object, ByVal e As MouseEventArgs)

    ''' <summary>
    ''' Default Click event remote detect, no address argument needed for multi-instance controls
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Public Event ButMouseUp(ByVal sender As Object, ByVal e As MouseEventArgs)

    ''' <summary>
    ''' Event raised when double click occurs
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Public Event ButDoubleCLick(ByVal sender As Object, ByVal e As MouseEventArgs)

    ''' <summary>
    ''' Event raised After User is done with Drag
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Public Event ButDrag(ByVal sender As Object, ByVal e As MouseEventArgs)

    ''' <summary>
    ''' Event Raised when Drag and drop occurs
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Public Event ButDragDrop(ByVal sender As Object, ByVal e As MouseEventArgs)

    ''' <summary>
    ''' Event Raised when Button_Button loses focus
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Public Event ButLostFocus(ByVal sender As Object, ByVal e As EventArgs)

    ''' <summary>
    ''' Process we add a way to raise events for moving
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <remarks></remarks>
    Public Event GestureMoveSet(ByVal sender As Object)

    ''' <summary>
    ''' The Move event for the Button
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="XVal"></param>
    ''' <param name="YVal"></param>
    ''' <remarks></remarks>
    Public Event GestureMove(ByVal sender As Object, ByVal XVal As Single, ByVal YVal As Single)

    ''' <summary>
    ''' This event is raised when the Relmo Starts moving.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="XVal"></param>
    ''' <param name="YVal"></param>
    ''' <remarks></remarks>
    Public Event GestureStart(ByVal sender As Object, ByVal XVal As Single, ByVal YVal As Single)

    ''' <summary>
    ''' This event handles the move stoppage
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <remarks></remarks>
    Public Event GestureStop(ByVal sender As Object, ByVal e As MouseEventArgs)

    Public Event DragMove(ByVal sender As Object, ByVal XVal As Single, ByVal YVal As Single)

    Public Event ShowHelp(ByVal HelpIndex As String)

#End Region
#Region "Properties to Change Functional Looks"

    ''' <summary>
    ''' Sets the Type of Fill Brush to apply
    ''' </summary>
    ''' <remarks></remarks>
    <Description("The Fill Type to apply to the Button"), Category("Appearance Button")>
    Public Property FillType() As eFillType
        Get
            Return _FillType
        End Get
        Set(value As eFillType)
            _FillType = Value
            ' Kept in step with _FillType because OnPaint reads DefaultFillType.
            DefaultFillType = _FillType
            Invalidate()
        End Set
    End Property
    ''' <summary>
    ''' Check when drawing the state of the button and Draw All Properties
    ''' </summary>
    ''' <remarks></remarks>
    Private _FillType As eFillType = eFillType.GradientLinear

    ''' <summary>
    ''' Sets the LinearGradientType for the FilleType
    ''' </summary>
    ''' <remarks></remarks>
    <Description("The Linear Blend type"), Category("Appearance Button")>
    Public Property FillTypeLinear() As LinearGradientMode
        Get
            Return _FillTypeLinear
        End Get
        Set(value As LinearGradientMode)
            _FillTypeLinear = Value
            Invalidate()
        End Set
    End Property

    ''' <summary>
    ''' The Fill color when FillType is a Solid
    ''' </summary>
    ''' <remarks></remarks>
    Private _FillTypeLinear As LinearGradientMode = LinearGradientMode.Vertical
    ''' <summary>
    ''' Sets the color of the Button Control
    ''' </summary>
    ''' <remarks></remarks>
    <Description("The Solid Color to fill the Button"), Category("Appearance Button")>
    Public Property ColorFillSolid() As Color
        Get
            Return _ColorFillSolid
        End Get
        Set(value As Color)
            _ColorFillSolid = Value
            Invalidate()
        End Set
    End Property
    ''' <summary>
    ''' Property for the ColorBlend Setting
    ''' </summary>
    ''' <remarks></remarks>
    Private _ColorFillSolid As Color = SystemColors.Control

    Public Property ColorFillBlend() As DaltaraControlClass
        Get
            Return _ColorFillBlend
        End Get
        Set(value As DaltaraControlClass)
            _ColorFillBlend = value
            Invalidate()
        End Set
    End Property
    Private _ColorFillBlend As New DaltaraControlClass(New Color() {Color.White, Color.DarkGray, Color.Black},
                                                     New Single() {0.0F, 0.5F, 1.0F})

#End Region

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

    <DllImport("user32", EntryPoint:="SendMessageA", ExactSpelling:=True, CharSet:=CharSet.Ansi,
               SetLastError:=True)>
    Private Shared Function SendMessage(ByVal hwnd As IntPtr, ByVal wMsg As Long, ByVal wParam As Long,
                                        ByVal lParam As IntPtr) _
        As Long
    End Function

    Public Function Clone() As Object Implements ICloneable.Clone
        ' MemberwiseClone is a shallow copy. The clone shares reference fields such as the blends,
        ' Corners, FocalPoints, Image and the trackers with this instance.
        Return MyBase.MemberwiseClone()
    End Function

    Public Sub New()
        ' SupportsTransparentBackColor must be set before BackColor is made Transparent below,
        ' otherwise that setter throws. UserPaint, AllPaintingInWmPaint and DoubleBuffer do all
        ' drawing in OnPaint off screen to avoid flicker. ResizeRedraw repaints on every resize so
        ' the path follows the new size.
        SetStyle(ControlStyles.DoubleBuffer _
        Or ControlStyles.ResizeRedraw _
        Or ControlStyles.AllPaintingInWmPaint _
        Or ControlStyles.SupportsTransparentBackColor _
         Or ControlStyles.UserPaint, True)

        ' Set the width and height
        Size = New Size(90, 25)
        ForeColor = Color.White
        BackColor = Color.Transparent
        Font = eFont.Font("Arial", 10, FontStyle.Bold)
    End Sub

    ''' <summary>
    ''' Show a Good descriptive Help text, there are a number of text that we can Print
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function ToString() As String
        ' Text wins over Tag, and Tag wins over the base class name.
        If (Not String.IsNullOrEmpty(Text)) Then
            Return Text
        ElseIf Tag IsNot Nothing AndAlso Not String.IsNullOrEmpty(Tag.ToString) Then
            Return Tag.ToString
        Else
            Return MyBase.ToString
        End If
    End Function


#Region "Different Static Properties to draw"

    ''' <summary>
    ''' Setter for all Corners
    ''' </summary>
    ''' <remarks></remarks>
    <Description("Get or Set the Corner Radii"), Category("Appearance Button"),
     DesignerSerializationVisibility(DesignerSerializationVisibility.Content)>
    Public Property Corners() As CornersProperty
        Get
            Return _Corners
        End Get
        Set(value As CornersProperty)
            _Corners = Value
            Me.Invalidate()
        End Set
    End Property
    ''' <summary>
    ''' Property for Corners
    ''' </summary>
    ''' <remarks></remarks>
    Private _Corners As New CornersProperty(6)

    ''' <summary>
    ''' Permits to show or hide the outline around the Button_Button
    ''' </summary>
    ''' <remarks></remarks>
    <Description("Get or Set whether to show the Border"), Category("Appearance Button"), DefaultValue(True)>
    Public Property BorderShow() As Boolean
        Get
            Return _BorderShow
        End Get
        Set(value As Boolean)
            _BorderShow = Value
            Invalidate()
        End Set
    End Property
    Private _BorderShow As Boolean = True

    ''' <summary>
    ''' Change the width of the border,
    ''' </summary>
    ''' <remarks></remarks>
    <Description("Get or Set the Border width"), Category("Appearance Button"), DefaultValue(1)>
    Public Property BorderWidth() As Integer
        Get
            Return _BorderWidth
        End Get
        Set(value As Integer)
            _BorderWidth = Value
            Invalidate()
        End Set
    End Property
    Private _BorderWidth As Integer = 1

    ''' <summary>
    ''' Change the Shading Type
    ''' </summary>
    ''' <remarks></remarks>
    <Description("The Linear Blend type"), Category("Appearance Button")>
    Public Property BorderShadeType() As LinearGradientMode
        Get
            Return _BorderShadeType
        End Get
        Set(value As LinearGradientMode)
            _BorderShadeType = Value
            Invalidate()
        End Set
    End Property
    Private _BorderShadeType As LinearGradientMode = LinearGradientMode.Vertical

    Public Property BorderFillBlend() As DaltaraControlClass
        Get
            Return _BorderFillBlend
        End Get
        Set(value As DaltaraControlClass)
            _BorderFillBlend = value
            Invalidate()
        End Set
    End Property
    Private _BorderFillBlend As New DaltaraControlClass(New Color() {Color.White, Color.Gray},
                                                      New Single() {0.0F, 1.0F})


#End Region
#Region "Help Index Interaction"

    ''' <summary>
    ''' Label the Pages
    ''' </summary>
    ''' <remarks></remarks>
    <Description("Get or Set the Help file message index"), Category("Appearance Button")>
    Public Property HelpIndex() As String
        Get
            Return _HelpIndex
        End Get
        Set(value As String)
            _HelpIndex = Value
        End Set
    End Property

    Private _HelpIndex As String
#End Region

#Region "Button With Image_Button"

    ''' <summary>
    '''  Get or Set the small Image next to text
    ''' </summary>
    '''
    <Description("Get or Set the small Image next to text"), Category("Appearance Button"), DefaultValue("(None)")>
    Public Property Image() As Image
        Get
            Return _Image
        End Get
        Set(value As Image)
            _Image = Value
            Invalidate()
        End Set
    End Property
    Private _Image As Image = Nothing

    ''' <summary>
    ''' Get or Set the Alignment of the Image, 
    ''' </summary>
    ''' <remarks></remarks>
    <Description("Get or Set the placement of the Image"), Category("Appearance Button"), DefaultValue(ContentAlignment.MiddleCenter)>
    Public Property ImageAlign() As ContentAlignment
        Get
            Return _ImageAlign
        End Get
        Set(value As ContentAlignment)
            _ImageAlign = Value
            Invalidate()
        End Set
    End Property
    Private _ImageAlign As ContentAlignment = ContentAlignment.MiddleCenter

    ''' <summary>
    ''' Get or Set the Size of the Image
    ''' </summary>
    ''' <remarks></remarks>
    <Description("Get or Set the Size of the Image"), Category("Appearance Button"), DefaultValue("16, 16")>
    Public Property ImageSize() As Size
        Get
            Return _ImageSize
        End Get
        Set(value As Size)
            _ImageSize = Value
            Invalidate()
        End Set
    End Property
    Private _ImageSize As Size = New Size(16, 16)


    ''' <summary>
    ''' The ColorBlend Focal Point 
    ''' </summary>
    ''' <remarks></remarks>
    <Description("The CenterPoint and FocusScales for the ColorBlend"), Category("Appearance Button"),
     DesignerSerializationVisibility(DesignerSerializationVisibility.Content)>
    Public Property FocalPoints() As cFocalPoints
        Get
            Return _FocalPoints
        End Get
        Set(value As cFocalPoints)
            _FocalPoints = value
            ' The trackers are placed from the focal points, so they are moved with each new
            ' value.
            CenterPtTracker.TrackerRectangle = CenterPtTrackerRectangle()
            FocusPtTracker.TrackerRectangle = FocusPtTrackerRectangle()
            Invalidate()
        End Set
    End Property
    Private _FocalPoints As cFocalPoints = New cFocalPoints(0.5F, 0.5F, 0.0F, 0.0F)

    ''' <summary>
    ''' Return the position of the Tracker Rectangle based on CenterPoint
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function CenterPtTrackerRectangle() As RectangleF
        ' A 10 by 10 box centered on the fractional point. A CenterPoint of 0.5, 0.5 on 90 by 25
        ' gives 40, 7.5.
        Dim TrackerRectangle =
                New RectangleF(FocalPoints.CenterPoint().X * Width - 5,
                               FocalPoints.CenterPoint().Y * Height - 5, 10, 10)
        Return TrackerRectangle
    End Function

    ''' <summary>
    ''' Return the position of the Tracker Rectangle based on FocusScale
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function FocusPtTrackerRectangle() As RectangleF
        Dim TrackerRectangle =
                New RectangleF(FocalPoints.FocusScales().X * Width - 5, FocalPoints.FocusScales().Y * Height - 5, 10,
                               10)
        Return TrackerRectangle
    End Function

    ''' <summary>
    ''' Focal Point Trackers
    ''' </summary>
    ''' <remarks></remarks>
    <Category("Shape"), Browsable(False)>
    Public Property CenterPtTracker() As DesignerRectTracker = New DesignerRectTracker()

    <Category("Shape"), Browsable(False)>
    Public Property FocusPtTracker() As DesignerRectTracker = New DesignerRectTracker()

#End Region

#End Region

    ''' <summary>
    ''' Draw the Button
    ''' </summary>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        e.Graphics.SmoothingMode = SmoothingMode.AntiAlias

        ' Reset on every paint so the offset does not build up between paints.
        LineOffset = 0

        ' Recomputed on every paint so size and Padding changes take effect.
        ButtonArea = AdjustRect(New RectangleF(0, 0, Size.Width, Size.Height), Padding)

        ' Button Area
        Dim ToDraw = GetPath()
        ' With a BackgroundImage the fill is skipped, so it does not cover the image painted by
        ' the base background.
        If Me.BackgroundImage Is Nothing Then

            ' Painting reads DefaultFillType rather than _FillType. Only the FillType setter
            ' copies the value across, and both fields start as GradientLinear.
            Select Case DefaultFillType
                Case eFillType.Solid
                    Using BrushFill = New SolidBrush(GetFill())
                        e.Graphics.FillPath(BrushFill, ToDraw)
                    End Using

                Case eFillType.GradientPath

                    Using BrushFill = New PathGradientBrush(ToDraw)

                        ' GDI+ requires Colors and Positions to have the same length, with
                        ' positions starting at 0.0 and ending at 1.0. Otherwise assigning
                        ' InterpolationColors throws. The default blend meets this with three
                        ' colors at 0, 0.5 and 1.
                        Dim ColorBlend As New ColorBlend()
                        ColorBlend.Colors = GetFillBlend()
                        ColorBlend.Positions = ColorFillBlend.iPoint

                        ' FocusScales are the fraction of the path filled with the center color
                        ' before the blend starts. A value of 0, 0 gives a single center point.
                        BrushFill.FocusScales = FocalPoints.FocusScales()
                        ' CenterPoint is in control pixels, so the stored fractions are scaled by
                        ' the size. At 0.5, 0.5 on a 90 by 25 control the center is 45, 12.5.
                        BrushFill.CenterPoint = New PointF(Width*FocalPoints.CenterPoint().X,
                                                           Height*FocalPoints.CenterPoint().Y)
                        BrushFill.InterpolationColors = ColorBlend

                        ' Button_Button is done, draw it
                        e.Graphics.FillPath(BrushFill, ToDraw)

                    End Using

                Case eFillType.GradientLinear

                    ' The two white colors only satisfy the constructor. InterpolationColors below
                    ' replaces them across ButtonArea in the FillTypeLinear direction.
                    Using BrushFill = New LinearGradientBrush(ButtonArea, Color.White, Color.White, FillTypeLinear)

                        Dim ColorBlend As New ColorBlend()
                        ColorBlend.Colors = GetFillBlend()
                        ColorBlend.Positions = ColorFillBlend.iPoint

                        BrushFill.InterpolationColors = ColorBlend

                        ' Button_Button is done, draw it
                        e.Graphics.FillPath(BrushFill, ToDraw)

                    End Using
            End Select
        End If

        ' A zero or negative width skips the border, even when BorderShow is True.
        If BorderShow And BorderWidth > 0 Then
            Dim PenCont As Pen

            Using BrushFill = New LinearGradientBrush(ButtonArea, Color.White, Color.White, BorderShadeType)

                Dim ColorBlend As New ColorBlend()
                ' The border blend follows the same rule as the fill: matching lengths, with
                ' positions running from 0.0 to 1.0.
                ColorBlend.Colors = _BorderFillBlend.iColor
                ColorBlend.Positions = BorderFillBlend.iPoint

                BrushFill.InterpolationColors = ColorBlend
                ' Inset alignment keeps the whole stroke inside the path, so a wider border grows
                ' inward instead of past the control's edge.
                PenCont = New Pen(BrushFill, _BorderWidth) With {.Alignment = PenAlignment.Inset}

            End Using

            ' The pen outlives the Using block of its brush, so it is disposed by hand after
            ' drawing.
            e.Graphics.DrawPath(PenCont, ToDraw)
            PenCont.Dispose()
        End If


        Imagept = ImageLocation(GetStringFormat(ImageAlign), ButtonArea.Size, ImageSize)
        ' The X from ImageLocation is overwritten, so the image always sits flush against the
        ' right edge and ImageAlign only decides its height. With ButtonArea at X 0 and 90 wide, a
        ' 16 pixel image starts at X 74.
        Imagept.X = ButtonArea.X + ButtonArea.Width - ImageSize.Width

        If Me.Image IsNot Nothing Then
            If Me.Enabled = True Then
                If Me.BackgroundImageLayout = ImageLayout.Stretch Then
                    Dim g = e.Graphics
                    Dim state = g.Save()
                    g.SetClip(ToDraw)
                    ' The image is stretched over the whole control, inset by the border width on
                    ' every side and clipped to the rounded outline. On 90 by 25 with a 1 pixel
                    ' border it fills 88 by 23 starting at 1, 1.
                    g.DrawImage(Me.Image, _BorderWidth, _BorderWidth, Me.Width - _BorderWidth*2,
                                Me.Height - _BorderWidth*2)
                    g.Restore(state)
                Else
                    e.Graphics.DrawImage(Me.Image, Imagept.X, Imagept.Y, ImageSize.Width, ImageSize.Height)
                End If
            Else
                ' Disabled images are drawn at the image's own size. ImageSize is not applied
                ' here.
                ControlPaint.DrawImageDisabled(e.Graphics, Me.Image, CInt(Imagept.X), CInt(Imagept.Y), Me.BackColor)
            End If

        End If
        ' Done with the drawing
        ToDraw.Dispose()

    End Sub

    ''' <summary>
    ''' Build the rounded outline of the Button
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>Get GraphicsPath</remarks>
    Private Function GetPath() As GraphicsPath

        ' Adjust the Rectangle
        Dim path = New GraphicsPath()
        Dim ULeft = CInt(ButtonArea.X + Padding.Left)
        Dim UTop = CInt(ButtonArea.Y + Padding.Top)
        Dim UWidth = CInt(ButtonArea.Width - Padding.Right - Padding.Left)
        Dim UHeight = CInt(ButtonArea.Height - Padding.Bottom - Padding.Top)
        Dim d As Integer, m As Integer

        With path
            ' Radii come from CheckCorners against ButtonArea, not from Corners directly.
            Dim ValidCorners As CornersProperty = CheckCorners(Corners, ButtonArea, True)

            ' ----- pass the padding
            d = ValidCorners.UpperLeft
            m = ValidCorners.UpperRight
            ' Each edge starts after the previous corner's radius and stops before the next one,
            ' so the lines meet the arcs. With a zero radius the line runs to the corner and the
            ' arc is skipped.
            .AddLine(ULeft + d, UTop, ULeft + UWidth - m, UTop)

            ' ----- upper right corner
            If m > 0 Then
                ' AddArc takes a bounding box, which is the diameter, so the radius is doubled. A
                ' radius of 6 gives a 12 by 12 box.
                m *= 2
                ' GDI+ angles run clockwise from the positive X axis. A start of 270 with a 90
                ' sweep is therefore the quarter from the top edge to the right edge.
                .AddArc(ULeft + UWidth - m, UTop, m, m, 270, 90)
            End If

            d = ValidCorners.UpperRight
            m = ValidCorners.LowerRight
            .AddLine(ULeft + UWidth, UTop + d, ULeft + UWidth, UTop + UHeight - m)

            ' ----- lower right corner
            If m > 0 Then
                m *= 2
                .AddArc(ULeft + UWidth - m, +UTop + UHeight - m, m, m, 0, 90)
            End If

            d = ValidCorners.LowerRight
            m = ValidCorners.LowerLeft
            .AddLine(ULeft + UWidth - d, UTop + UHeight, ULeft + m, UTop + UHeight)

            ' ----- lower left corner
            If m > 0 Then
                m *= 2
                .AddArc(ULeft, UTop + UHeight - m, m, m, 90, 90)
            End If

            d = ValidCorners.LowerLeft
            m = ValidCorners.UpperLeft
            .AddLine(ULeft, UTop + UHeight - d, ULeft, UTop + m)

            ' ----- upper left corner
            If m > 0 Then
                m *= 2
                .AddArc(ULeft, UTop, m, m, 180, 90)
            End If

            d = ValidCorners.UpperLeft
            m = ValidCorners.UpperRight
            ' Repeats the first top edge so the outline ends where it began. The figure is never
            ' closed with CloseFigure; FillPath closes open figures itself.
            .AddLine(ULeft + d, UTop, ULeft + UWidth - m, UTop)
        End With

        Return path
    End Function

    ''' <summary>
    '''  Return the position of the image inside 'area' depending on
    '''  the desired placement of 'alignment'
    ''' </summary>
    ''' <param name="sf"></param>
    ''' <param name="Area"></param>
    ''' <param name="ImageArea"></param>
    ''' <returns>Returns Where to draw the Image</returns>
    ''' <remarks></remarks>
    Private Function ImageLocation(sf As StringFormat, Area As SizeF, ImageArea As SizeF) As PointF
        Dim pt As New PointF
        ' Find point for x-coordinate of image, based on Value of
        ' StringAlignment enumeration.
        Select Case sf.Alignment
            Case StringAlignment.Center
                ' Near and Far keep a 2 pixel margin, and Center splits the spare space. An area
                ' 90 wide with a 16 wide image gives X 37.
                pt.X = CSng(((Area.Width - ImageArea.Width)/2))
            Case StringAlignment.Near
                pt.X = 2F
            Case StringAlignment.Far
                pt.X = Area.Width - ImageArea.Width - 2F
        End Select

        ' Find point for y-coordinate of rectangle, based on Value of
        ' StringAlignment enum.
        Select Case sf.LineAlignment
            Case StringAlignment.Center
                pt.Y = CSng(((Area.Height - ImageArea.Height)/2))
            Case StringAlignment.Near
                pt.Y = 2F
            Case StringAlignment.Far
                pt.Y = Area.Height - ImageArea.Height - 2F
        End Select

        Return pt
    End Function

    ''' <summary>
    ''' Get the right color based on the state of BarButton
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetFillBlend() As Color()
        If Me.Enabled OrElse _DisabledBlend Is Nothing Then
            Return ColorFillBlend.iColor
        Else : Return _DisabledBlend
        End If
    End Function

    ''' <summary>
    ''' Get the right Solid color based on the state of BarButton
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetFill() As Color
        If Me.Enabled = True Then Return _ColorFillSolid
        Return _DisabledSolid
    End Function

    Private Sub Button_DragOver(sender As Object, e As DragEventArgs) Handles Me.DragOver
    End Sub

    ''' <summary>
    ''' The Button can lost the Focus.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub Button_LostFocus(sender As Object, e As EventArgs) Handles MyBase.LostFocus
        RaiseEvent ButLostFocus(Me, e)
    End Sub

    Private Sub Button_Resize(sender As Object, e As EventArgs) Handles Me.Resize
        ' Trackers are refreshed only in the designer. At run time they keep their last rectangle
        ' after a resize.
        If Me.DesignMode = True Then
            CenterPtTracker.TrackerRectangle = CenterPtTrackerRectangle()
            FocusPtTracker.TrackerRectangle = FocusPtTrackerRectangle()
        End If
    End Sub

    ''' <summary>
    ''' Property for UseMnemonic
    ''' </summary>
    ''' <remarks></remarks>
    Private _UseMnemonic As Boolean = True

    ''' <summary>
    ''' Note that you have to use (  & ) or (  && ) if using a value that is supposed to have No action associated with it.
    ''' To show the click use RaiseEvent ButCLick(Me, New MouseEventArgs(MouseButtons.None, 1, 1, 1, 1)) if you want to raise the click event
    ''' </summary>
    ''' <remarks></remarks>
    <Description("If true, the first character proceeded by an ampersand (&) will be used as the button's mnemonic key."), Category("Appearance Button"), DefaultValue(True)>
    Public Property UseMnemonic() As Boolean
        Get
            Return _UseMnemonic
        End Get
        Set(value As Boolean)
            _UseMnemonic = Value
            Invalidate()
        End Set
    End Property

    Protected Overrides Function ProcessMnemonic(charCode As Char) As Boolean
        ' IsMnemonic matches the character after an ampersand in Text. Returning True marks the
        ' key as handled so it is not passed on.
        If UseMnemonic AndAlso CanSelect And IsMnemonic(charCode, Text) Then
            [Select]()
            ' No mouse is involved, so the event carries no button, one click and position 1, 1.
            RaiseEvent ButCLick(Me, New MouseEventArgs(MouseButtons.None, 1, 1, 1, 1))
            Return True
        End If
        Return False
    End Function

End Class
