Partial Public Class Foot
    Implements System.ICloneable

    ''' <summary>
    ''' MemberwiseClone makes a shallow copy. The clone shares the two DaltaraControlClass blend
    ''' objects and the ShowHelp subscribers with the original, so changing a blend's contents
    ''' affects both controls.
    ''' </summary>
    Public Function Clone() As Object Implements System.ICloneable.Clone
        Return MemberwiseClone()
    End Function


    Private ButtonArea As RectangleF
    Public Event ShowHelp(ByVal sender As Object, ByVal e As HelpEventArgs)
    ''' <summary>
    ''' Slope of the foot's angled edge. Get_pFootPath sets it and Get_pPath reuses it, so Get_pPath
    ''' must never run before Get_pFootPath.
    ''' </summary>
    Private grad As Single

#Region "Properties"

    Private _FootDriveTop As Integer = 0
    Private _pFootOffset As Integer = 0 'added on 4/17/2019

    ''' <summary>
    ''' Field initializers run before the body of Sub New, so this takes the base control's Height
    ''' at that moment, not the 25 set by the constructor.
    ''' </summary>
    Private _FootDriveHeight As Integer = Height
    Private _FootRotation As Single = 0
    Private _FootDriveWidth As Integer = 10
    Private _FootDriveFillBlend As New DaltaraControlClass(New Color() {Color.White, Color.Gray}, New Single() {0F, 1.0F})

    Private _FootHeight As Integer = 9
    Private _FootLeft As Integer = 0
    Private _AngleHeight As Integer = 10
    ''' <summary>
    ''' Written only by Get_eFootPath. Get_pFootPath and Get_pPath read it later in the same paint,
    ''' so it must be computed first.
    ''' </summary>
    Private newFootlength As Integer
    Private _FootLength As Integer = 10
    Private _FootFlatPercent As Single = 50F
    Private _FootFillBlend As New DaltaraControlClass(New Color() {Color.White, Color.Gray}, New Single() {0F, 1.0F})

#End Region

    Sub New()
        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

        SetStyle(ControlStyles.SupportsTransparentBackColor Or ControlStyles.ResizeRedraw Or ControlStyles.DoubleBuffer Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.UserPaint, True)


        Size = New Drawing.Size(90, 25)
        ForeColor = Color.White
        ' Windows Forms accepts Color.Transparent here only because SupportsTransparentBackColor
        ' was set above; without that style it throws.
        BackColor = Color.Transparent
        Font = eFont.Font("Arial", 10, FontStyle.Bold)

    End Sub


#Region "Top"

    Public Property FootDriveTop() As Integer
        Get
            Return _FootDriveTop
        End Get
        Set(ByVal value As Integer)
            _FootDriveTop = value
            Invalidate()
        End Set
    End Property

#End Region

#Region "Top - p Foot (Deck)"

    Public Property pFootoffset() As Integer
        Get
            Return _pFootOffset
        End Get
        Set(ByVal value As Integer)
            _pFootOffset = value
            Invalidate()
        End Set
    End Property

#End Region

#Region "Height"

    Public Property FootDriveHeight() As Integer
        Get
            Return _FootDriveHeight
        End Get
        Set(ByVal value As Integer)
            _FootDriveHeight = value
            Invalidate()
        End Set
    End Property

#End Region

#Region "Rotation"

    Public Property FootRotation() As Single
        Get
            Return _FootRotation
        End Get
        Set(ByVal value As Single)
            _FootRotation = value
            Invalidate()
        End Set
    End Property

#End Region

#Region "Width"

    Public Property FootDriveWidth() As Integer
        Get
            Return _FootDriveWidth
        End Get
        Set(ByVal value As Integer)
            _FootDriveWidth = value
            Invalidate()
        End Set
    End Property

#End Region

#Region "Drive Fill Blend"

    Public Property FootDriveFillBlend() As DaltaraControlClass
        Get
            Return _FootDriveFillBlend
        End Get
        Set(ByVal value As DaltaraControlClass)
            _FootDriveFillBlend = value
            Invalidate()
        End Set
    End Property

#End Region

#Region "Foot Height"

    Public Property Footheight() As Integer
        Get
            Return _FootHeight
        End Get
        Set(ByVal value As Integer)
            _FootHeight = value
            Invalidate()
        End Set
    End Property
#End Region

#Region "Foot Left"

    Public Property FootLeft() As Integer
        Get
            Return _FootLeft
        End Get
        Set(ByVal value As Integer)
            _FootLeft = value
            Invalidate()
        End Set
    End Property

#End Region


#Region "Top-to-Foot Angle Height"

    'This is the height in the drive shaft at a 45 degree angle from the top of the pusher to the foot.

    <System.ComponentModel.DefaultValue(10)> _
    Public Property AngleHeight() As Integer
        Get
            Return _AngleHeight
        End Get
        Set(ByVal value As Integer)
            _AngleHeight = value
            Invalidate()
        End Set
    End Property

#End Region

#Region "Length"

    Public Property FootLength() As Integer
        Get
            Return _FootLength
        End Get
        Set(ByVal value As Integer)
            _FootLength = value
            Invalidate()
        End Set
    End Property

#End Region

#Region "Flat Length Percent"

    Public Property FootFlatPercent() As Single
        Get
            Return _FootFlatPercent
        End Get
        Set(ByVal value As Single)
            _FootFlatPercent = value
            Invalidate()
        End Set
    End Property

#End Region

#Region "Foot Fill Blend"

    Public Property FootFillBlend() As DaltaraControlClass
        Get
            Return _FootFillBlend
        End Get
        Set(ByVal value As DaltaraControlClass)
            _FootFillBlend = value
            Invalidate()
        End Set
    End Property

#End Region


    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
        Dim foot_highlight As Integer

        e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias

        ' Only the eFoot paths add ButtonArea.Y. The pFoot and pusher coordinates are in plain
        ' control space.
        ButtonArea = Global.daltaRa.Controls.AdjustRect(New RectangleF(0, 0, Size.Width, Size.Height), Padding)
        ' Keep this order: the first call sets newFootlength and the second sets grad, and each
        ' later call depends on those values.
        Dim eFootPath As Drawing2D.GraphicsPath = Get_eFootPath()
        Dim pFootPath As Drawing2D.GraphicsPath = Get_pFootPath()
        Dim pPath As Drawing2D.GraphicsPath = Get_pPath()

        'Draws even FootPath boarder
        Using p As New Pen(Color.FromArgb(250, 250, 250), 2)
            e.Graphics.DrawPath(p, eFootPath)
        End Using

        foot_highlight = 2

        'Lines to add highlight to Foot at 0 degree rotation
        If FootRotation < 4 Or FootRotation > 176 Then foot_highlight = 1

        'Draws even FootPath boarder
        Using p As New Pen(Color.FromArgb(250, 250, 250), foot_highlight)
            e.Graphics.DrawPath(p, pFootPath)
        End Using

        'Draws even FootPath boarder
        Using p As New Pen(Color.Yellow, 1)
            e.Graphics.DrawPath(p, pPath)
        End Using

        eFootPath.Dispose()
        pFootPath.Dispose()
        pPath.Dispose()

        'if rotation < 4 then use empty path
        If FootRotation < 4 Then
            Dim eFootPath_Hidden As Drawing2D.GraphicsPath = Get_eFootPath_Hidden()

            Using p As New Pen(Color.FromArgb(250, 250, 250), 1)
                e.Graphics.DrawPath(p, eFootPath_Hidden)
            End Using

            eFootPath_Hidden.Dispose()
        End If


    End Sub

    Private Function Get_eFootPath() As Drawing2D.GraphicsPath

        Dim p As New Drawing2D.GraphicsPath
        Dim left As Integer
        Dim top As Integer
        Dim btnWidth As Integer
        Dim FootDriveBottom As Integer
        Dim foot_top, foot_width, foot_height, foot_length, flat_length, angle_height, angle_length, spacing, spacing2 As Integer
        Dim FootRotation_temp As Single


        FootRotation_temp = FootRotation
        ' Only the length calculation is clamped at 0. FootRotation itself stays negative, and
        ' that matters in Get_pPath.
        If FootRotation_temp < 0 Then FootRotation_temp = 0

        'Calculates the new foot length based on rotation
        If FootRotation_temp >= 0 And FootRotation_temp <= 90 Then
            ' Example: FootLength 10 at 45 degrees gives 10 * 0.5 = 5. At 180 degrees or more
            ' neither branch runs, and the value from the previous paint is kept.
            newFootlength = FootLength * (FootRotation_temp / 90)
        ElseIf FootRotation_temp > 90 And FootRotation_temp < 180 Then
            newFootlength = FootLength * ((180 - FootRotation_temp) / 90)
        End If

        left = FootLeft
        top = ButtonArea.Y
        btnWidth = ButtonArea.Width
        ' Clamping goes through the property, so it calls Invalidate and queues another paint.
        ' newFootlength above was already computed from the unclamped value.
        If FootLength > btnWidth Then FootLength = btnWidth

        FootDriveBottom = FootDriveTop + FootDriveHeight
        foot_top = FootDriveTop
        foot_width = FootDriveWidth
        foot_height = Footheight
        foot_length = newFootlength
        ' Example: foot_length 10 with FootFlatPercent 50 gives flat_length 5 and angle_length 5.
        flat_length = foot_length * (FootFlatPercent / 100)
        angle_height = AngleHeight
        angle_length = foot_length - flat_length
        spacing = SysTools.sn(5)
        spacing2 = spacing * 2

        With p
            'Foot Top & Left
            .AddLine(left, top + foot_top, left + foot_width, top + foot_top)

            ' This tests FootRotation, not the clamped copy, so any negative rotation takes the
            ' Else branch.
            If FootRotation >= 4 Then
                'Left vertical line on the foot
                .AddLine(left + foot_width, top + foot_top, left + foot_width, top + FootDriveBottom - angle_height)
                'Angled line on the foot
                .AddLine(left + foot_width, top + FootDriveBottom - angle_height, left + foot_width + angle_length, top + FootDriveBottom - foot_height)
                'Flat top line on the foot
                .AddLine(left + foot_width + angle_length, top + FootDriveBottom - foot_height, left + foot_width + angle_length + flat_length, top + FootDriveBottom - foot_height)
                'Vertical end of the foot
                .AddLine(left + foot_width + angle_length + flat_length, top + FootDriveBottom - foot_height, left + foot_width + angle_length + flat_length, top + FootDriveBottom)
                'Bottom of the foot
                .AddLine(left + foot_width + angle_length + flat_length, top + FootDriveBottom, left, top + FootDriveBottom)
            Else
                .AddLine(left + foot_width, top + FootDriveBottom, left, top + FootDriveBottom)
            End If

            .AddLine(left, top + FootDriveBottom, left, top + foot_top)
        End With

        Return p

    End Function

    Private Function Get_pFootPath() As Drawing2D.GraphicsPath

        Dim p As New Drawing2D.GraphicsPath
        Dim x1, y1, x2, y2 As Integer
        Dim topandBottom_line_thickness As Integer = 1
        Dim newFootFlatLength As Integer
        Dim endpointofcurve As Integer

        newFootFlatLength = newFootlength * (FootFlatPercent / 100)

        Dim x11 As Integer = FootLeft + FootDriveWidth
        endpointofcurve = x11 + newFootlength

        'slope intercept method ************************

        Dim y11 As Integer = FootDriveTop + FootDriveHeight - Footheight - AngleHeight
        Dim x22 As Integer = x11
        Dim y22 As Integer = FootDriveTop + FootDriveHeight - Footheight

        Dim endpointoflineX As Integer = endpointofcurve - newFootFlatLength
        Dim endpointoflineY As Integer = y22

        ' This is AngleHeight divided by the angled length, for example 10 / 5 = 2. With zero
        ' angled length the division gives an infinite grad and x1, x2 equal x11. A flat foot
        ' (AngleHeight 0) has no angled edge either, so its grad is infinite too.
        grad = (y11 - endpointoflineY) / (x11 - endpointoflineX)
        If AngleHeight = 0 Then grad = Single.PositiveInfinity

        y1 = FootDriveTop + FootDriveHeight + pFootoffset - Footheight

        ' This finds where height y1 meets the angled edge: x = x11 + (y1 - y11) / grad. For
        ' example, y1 - y11 = 4 with grad 2 gives x11 + 2.
        x1 = x11 + ((y1 - y11) / grad)

        x2 = x11 + ((y1 + Footheight - y11) / grad)

        '**************************************************

        y2 = FootDriveTop + FootDriveHeight + pFootoffset


        If FootRotation >= 4 Then

            'Added on 4/17/2019 because when sensor is covered the foot hides behind the pusher up too far and makes me think its broken...

            If Math.Abs(pFootoffset) >= Footheight Then

                With p
                    .AddLine(x1, y1, endpointofcurve, y1)  'Top line
                    .AddLine(endpointofcurve, y1, endpointofcurve, y2)  'Vertical line
                    .AddLine(endpointofcurve, y2, x2, y2)  'Bottom line
                End With
            Else
                'THIS IS PUSHER PLATFORM: Added on 4/17/2019

                With p
                    ' Otherwise the outline is closed down to y22, the top of the foot's flat
                    ' part.
                    .AddLine(x1, y1, endpointofcurve, y1)  'Top line
                    .AddLine(endpointofcurve, y1, endpointofcurve, y22)  'Vertical line
                    .CloseFigure()
                End With
            End If

        Else
            ' Under 4 degrees only a horizontal line across the drive width is drawn.
            p.AddLine(FootLeft, y1, x11, y1)
        End If


        Return p

    End Function

    Private Function Get_eFootPath_Hidden() As Drawing2D.GraphicsPath

        Dim p As New Drawing2D.GraphicsPath
        Dim left As Integer
        Dim top As Integer
        Dim btnWidth As Integer


        left = FootLeft
        top = ButtonArea.Y
        btnWidth = ButtonArea.Width

        If FootLength > btnWidth Then FootLength = btnWidth

        Dim foot_bottom As Integer = FootDriveTop + FootDriveHeight
        Dim foot_top As Integer = FootDriveTop
        Dim foot_width As Integer = FootDriveWidth

        With p
            ' Example: FootDriveTop 2, FootDriveHeight 20 and Footheight 9 give a rectangle from y
            ' = top + 13 to y = top + 22.
            .AddRectangle(New RectangleF(left, top + foot_bottom - Footheight, foot_width, Footheight))
        End With

        Return p

    End Function

    Private Function Get_pFootPath_Hidden() As Drawing2D.GraphicsPath

        Dim p As New Drawing2D.GraphicsPath

        Dim x1, y1, y2 As Integer


        x1 = FootLeft + FootDriveWidth
        y1 = FootDriveTop + FootDriveHeight + pFootoffset - Footheight

        y2 = FootDriveTop + FootDriveHeight + pFootoffset

        With p
            .AddLine(FootLeft, y1, x1, y1)  'Draw Only Top
            .AddLine(FootLeft, y2, x1, y2)  'Draw Only Bottom
        End With


        Return p
    End Function

    Private Function Get_pPath() As Drawing2D.GraphicsPath

        Dim p As New Drawing2D.GraphicsPath
        Dim pusherhooklinethickness As Integer = 2
        Dim pusherlinelength As Integer = 12
        Dim newFootlength_temp As Single
        Dim newFootFlatLength As Single
        Dim x_top_androfPushLine, y_top_androfPushLine, y_bottom_and As Single
        Dim x_top_and_Angled, y_bottom_and_Angled As Single
        Dim endpointofcurve As Single

        newFootlength_temp = newFootlength
        newFootFlatLength = newFootlength_temp * (FootFlatPercent / 100)

        Dim x11 As Single = FootLeft + FootDriveWidth
        endpointofcurve = x11 + newFootlength_temp

        'slope intercept method ************************

        Dim y11 As Single = FootDriveTop + FootDriveHeight - Footheight - AngleHeight

        y_bottom_and = FootDriveTop + FootDriveHeight + pFootoffset - Footheight
        ' This uses grad from the most recent Get_pFootPath call, not a value computed here.
        x_top_and_Angled = x11 + ((y_bottom_and + Footheight - y11) / grad)


        y_bottom_and_Angled = FootDriveTop + FootDriveHeight + pFootoffset
        '*************************************************

        If FootRotation >= 4 Then    'Flat line taking space from the angle.
            ' This centres the hook on the flat part. Example: endpoint 30 with flat 6 gives 30 -
            ' (3 - 1) = 28.
            x_top_androfPushLine = endpointofcurve - (newFootFlatLength / 2 - pusherhooklinethickness / 2)

            y_top_androfPushLine = y_bottom_and_Angled
            pusherlinelength = 20

        ElseIf FootRotation >= 0 And FootRotation < 4 Then

            ' Below 4 degrees the hook slides left by 2 pixels per degree short of 4; at 0 degrees
            ' that is 8 pixels.
            x_top_androfPushLine = endpointofcurve - (newFootFlatLength / 2 - pusherhooklinethickness / 2) - ((4 - FootRotation) * 2)

            y_top_androfPushLine = FootDriveTop + FootDriveHeight
            pusherlinelength += pFootoffset

        ElseIf FootRotation < 0 Then

            ' This writes the property, so the stored rotation becomes -4 and another paint is
            ' queued.
            If FootRotation < -4 Then FootRotation = -4

            x_top_androfPushLine = endpointofcurve + (newFootFlatLength / 2 - pusherhooklinethickness / 2) - ((4 - FootRotation) * 2)
            y_top_androfPushLine = FootDriveTop + FootDriveHeight
            pusherlinelength += pFootoffset

        End If


        With p
            ' The hook is traced down the right side, across its 2-pixel width, back up, and then
            ' horizontally to the angled edge.
            .AddLine(x_top_androfPushLine, y_top_androfPushLine, x_top_androfPushLine, y_top_androfPushLine + pusherlinelength)
            .AddLine(x_top_androfPushLine, y_top_androfPushLine + pusherlinelength, x_top_androfPushLine - pusherhooklinethickness, y_top_androfPushLine + pusherlinelength)
            .AddLine(x_top_androfPushLine - pusherhooklinethickness, y_top_androfPushLine + pusherlinelength, x_top_androfPushLine - pusherhooklinethickness, y_top_androfPushLine)
            .AddLine(x_top_androfPushLine - pusherhooklinethickness, y_top_androfPushLine, x_top_and_Angled, y_top_androfPushLine)
        End With


        Return p
    End Function

End Class
