Imports daltaRa.Common
Public Class Battery_Meter
    Inherits Control
    Implements ICloneable

    Private ButtonArea As RectangleF
    Private Borderwidth As Integer = 2

    Public Event ButMouseUp(ByVal sender As Object, ByVal e As MouseEventArgs)
    Public Event DoFlash(ByVal sender As Battery_Meter, ByVal FlashON As Boolean)
    Public Event BatteryPowerWarning(ByVal sender As Object)
    Public Event BatteryPowered(ByVal sender As Object, ByVal status As Boolean)
    Public Event ButCLick(ByVal sender As Battery_Meter, ByVal e As MouseEventArgs)
    Public Event ShowHelp(ByVal sender As Object, ByVal e As HelpEventArgs)

#Region "Create handles for Custom Paint objects "
    ''' <summary>
    ''' MemberwiseClone is a shallow copy, so a clone shares the same Timer1, Timer2 and Timer3
    ''' instances as the original.
    ''' </summary>
    Public Function Clone() As Object Implements ICloneable.Clone
        Return MemberwiseClone()
    End Function
#End Region
    Public Sub New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        ' SupportsTransparentBackColor must be set before BackColor is made Transparent below,
        ' otherwise Windows Forms throws on that assignment.
        SetStyle(ControlStyles.ResizeRedraw Or _
                ControlStyles.SupportsTransparentBackColor Or _
                ControlStyles.DoubleBuffer Or _
                ControlStyles.UserPaint Or _
                ControlStyles.AllPaintingInWmPaint, True)
        Size = New Size(90, 25)
        ForeColor = Color.White
        BackColor = Color.Transparent

        Font = eFont.Font("Arial", 10, FontStyle.Bold)

    End Sub
    Private _Flash As Boolean = False
    Private Prev_flash As Boolean = False
    Private percent As Single

    Public Property Flash() As Boolean
        Get
            Return _Flash
        End Get
        Set(ByVal value As Boolean)
            Prev_flash = _Flash
            _Flash = value
            ' DoFlash(False) is raised only on a true-to-false change, so a flashing host is told
            ' to stop once. Repeated False sets from each paint raise nothing.
            If _Flash = False Then
                Timer2.Enabled = False
                If Prev_flash = True Then
                    RaiseEvent DoFlash(Me, False)
                End If
            Else
                Timer2.Enabled = True
                Timer2.Interval = 1000
            End If
        End Set
    End Property

    Private UpdatePower As Boolean = False


    Private Function GetPowerMeterPath(ByVal BaseRect As RectangleF, ByVal percent As Single) As Drawing2D.GraphicsPath

        Dim SelectedPath As New Drawing2D.GraphicsPath

        Dim sx As Integer = 0 + Borderwidth + Padding.Left
        Dim sy As Integer = 0 + Borderwidth + Padding.Top
        Dim BatteryMeterWidth As Integer = BaseRect.Width - (Borderwidth * 2) - Padding.Right
        ' Only 95% of the inner width is used, matching the body that DrawBattery leaves before
        ' the terminal nub.
        Dim Tot_Width As Integer = BatteryMeterWidth * 0.95
        ' For example, at 90 wide with no padding, 86 * 0.95 rounds to 82, so at 0.5 the fill is
        ' 41 wide.
        Dim Power_Width As Integer = Tot_Width * percent




        Dim Full_Height As Integer = BaseRect.Height - (Borderwidth * 2) - Padding.Bottom
        With SelectedPath
            .AddLine(sx, sy, sx + Power_Width, sy)
            .AddLine(sx + Power_Width, sy, sx + Power_Width, sy + Full_Height)
            .AddLine(sx + Power_Width, sy + Full_Height, sx, sy + Full_Height)
            .AddLine(sx, sy + Full_Height, sx, sy)

            .CloseFigure()

        End With

        ' Return the GraphicsPath.
        Return SelectedPath

    End Function

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        ' Set graphics to SmoothingMode.AntiAlias for nicer pictures.
        e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias

        ' One pixel comes off the width and height so the outline's right and bottom edges stay
        ' inside the control.
        ButtonArea = AdjustRect(New RectangleF(0, 0, Size.Width - 1, Size.Height - 1), Padding)
        ' Use a helper function to create the path.
        Dim AddButtonPath As Drawing2D.GraphicsPath
        AddButtonPath = DrawBattery(ButtonArea)
        Using Background_brush As Brush = New SolidBrush(Color.Black)
            e.Graphics.FillPath(Background_brush, AddButtonPath)
        End Using
        'now draw the outline
        Using NotSelectedPen As Pen = New Pen(Color.White, Borderwidth)
            e.Graphics.DrawPath(NotSelectedPen, AddButtonPath)
        End Using

        'Draw the Battery power meter
        'get the state of the battery
        Dim pwr As PowerReading = PowerReading.Read()
        ' This local shadows the percent field, so each paint uses a fresh reading rather than the
        ' last UpdateStatus value.
        Dim percent As Single = pwr.BatteryLifePercent
        Dim status As BatteryChargeStatus = pwr.BatteryChargeStatus
        Dim PowerState As PowerLineStatus = pwr.PowerLineStatus
        'Devuelve una ruta de gráficos en el medidor de batería.
        AddButtonPath.Dispose()
        AddButtonPath = GetPowerMeterPath(ButtonArea, percent)
        Dim BorderColor As Color
        Using Background_brush As Brush = New SolidBrush(Color.Black)
            e.Graphics.FillPath(Background_brush, AddButtonPath)
        End Using

        ' A fraction of 0.3 or more is green, above 0.15 is orange, and above 0.1 is red. At 0.1
        ' or below it is red and flashes only when running on battery.
        If percent >= 0.3 Then
            BorderColor = Color.LimeGreen
            Flash = False
        ElseIf percent < 0.3 And percent > 0.15 Then
            BorderColor = Color.Orange
            Flash = False
        ElseIf percent <= 0.15 And percent > 0.1 Then
            BorderColor = Color.Red
            Flash = False
        ElseIf percent <= 0.1 Then
            BorderColor = Color.Red
            If PowerState = PowerLineStatus.Offline Then
                Flash = True
            Else
                Flash = False
            End If
        End If

      
        Using SelectedBrush As Brush = New SolidBrush(BorderColor)
        e.Graphics.FillPath(SelectedBrush, AddButtonPath)
     End Using

     'draw battery symbol to show batterys are on charge
        If PowerState = PowerLineStatus.Online Then
            ' CurrentStatus is shared with UpdateStatus, so BatteryPowered fires once per change
            ' of source, whichever of the two sees it first. True means battery, False means
            ' mains.
            If CurrentStatus <> PowerState Then
                RaiseEvent BatteryPowered(Me, False)
                CurrentStatus = PowerState
            End If
            Dim res As Image = My.Resources.Charging
            Dim bmp As Image
            bmp = Images.SetBitmap(res, 1, 1)
            Dim w, h, x1, y1 As Integer
            w = 20
            h = 20
            ' This centres the 20x20 icon. At 90x25, x1 = 45 - 10 = 35 and y1 = 12.5 - 10 = 2.5,
            ' which rounds to 2.
            x1 = (Width / 2) - w / 2
            y1 = (Height / 2 - h / 2)
            Dim r As New Rectangle(x1, y1, w, h)
            If Enabled Then e.Graphics.DrawImage(bmp, x1, y1, w, h)
            bmp.Dispose()
            res.Dispose()
        ElseIf PowerState = PowerLineStatus.Offline Then
            If CurrentStatus <> PowerState Then
                RaiseEvent BatteryPowered(Me, True)
                CurrentStatus = PowerState
            End If
            'check for critical level and take action
            If percent <= 0.1 Then
                'put up a power warning
                If Not IsNothing(GlobalForms.wr) Then
                    If Not IsNothing(GlobalForms.wr.m_workflowController) Then
                        ' The warning is raised on every repaint while on battery at 10% or less
                        ' in Shutdown mode, not just once.
                        If GlobalForms.wr.m_workflowController.m_processMode = EnumProcessMode.Shutdown Then   'Shutdown Mode
                            RaiseEvent BatteryPowerWarning(Me)
                        End If
                    End If
                End If
            End If
        End If

        AddButtonPath.Dispose()

        UpdatePower = True
    End Sub
    Private CurrentStatus As PowerLineStatus = PowerLineStatus.Unknown
    Public Sub UpdateStatus()

        Dim pwr As PowerReading = PowerReading.Read()
        percent = pwr.BatteryLifePercent
        Dim status As BatteryChargeStatus = pwr.BatteryChargeStatus
        Dim PowerState As PowerLineStatus = pwr.PowerLineStatus
        If CurrentStatus <> PowerState Then
            If PowerState = PowerLineStatus.Offline Then
                RaiseEvent BatteryPowered(Me, True)
            Else
                RaiseEvent BatteryPowered(Me, False)
            End If
            CurrentStatus = PowerState
        End If
    End Sub
    Private Function DrawBattery(ByVal BaseRect As RectangleF) As Drawing2D.GraphicsPath
        Dim SelectedPath As New Drawing2D.GraphicsPath

        Dim x1, x2, x3 As Integer
        Dim y0, y1, y2 As Integer

        x1 = 0
        y0 = 0
        x2 = 0 + Padding.Left
        y1 = 0 + Padding.Top
        x3 = BaseRect.Width - Padding.Right
        y2 = BaseRect.Height - Padding.Bottom
        ' The body takes 95% of the width, and the nub spans 30% to 70% of the height. For an
        ' 89x24 area, the body is 85 wide and the nub runs from y 7 to y 17.
        Dim Tot_Width As Integer = x3 * 0.95
        Dim Rad_Height As Integer = y2 * 0.3
        Dim Tot_Height As Integer = y2 * 0.7
        Dim off1 As Integer = 4
        Dim off2 As Integer = 4
        With SelectedPath
            .AddLine(x2, y1, x2 + Tot_Width, y1)
            .AddLine(x2 + Tot_Width, y1, x2 + Tot_Width, y1 + Rad_Height)
            .AddLine(x2 + Tot_Width, y1 + Rad_Height, x2 + x3, y1 + Rad_Height)
            .AddLine(x2 + x3, y1 + Rad_Height, x2 + x3, y1 + Tot_Height)
            .AddLine(x2 + x3, y1 + Tot_Height, x2 + Tot_Width, y1 + Tot_Height)
            .AddLine(x2 + Tot_Width, y1 + Tot_Height, x2 + Tot_Width, y1 + y2)
            .AddLine(x2 + Tot_Width, y1 + y2, x2, y1 + y2)
            .AddLine(x2, y1 + y2, x2, y1)

            .CloseFigure()

        End With

        ' Return the GraphicsPath.
        Return SelectedPath

    End Function

    Private Function AdjustRect(ByVal BaseRect As RectangleF, ByVal Pad As Padding) As RectangleF
        BaseRect.Width = BaseRect.Width - Pad.Horizontal
        BaseRect.Height = BaseRect.Height - Pad.Vertical
        BaseRect.Offset(Pad.Left, Pad.Top)
        Return BaseRect
    End Function
    Dim FlashOn As Boolean

    ''' <summary>
    ''' Timer1 polls every 5 s. Any exception is discarded so that one failed poll does not stop the
    ''' timer.
    ''' </summary>
    Private Sub UpdatePowerMeter(ByVal sender As Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        Try
            UpdateStatus()
            Invalidate()

        Catch ex As Exception

        End Try

    End Sub

    Private Sub RC_Battery_Meter_MouseDown(ByVal sender As System.Object, ByVal e As MouseEventArgs) Handles Me.MouseDown
        ' The parent must be a but_IndentedRound, or CType throws on the first mouse press.
        With CType(Parent, but_IndentedRound)
            .HLState = True
            .Invalidate()
            .Refresh()
        End With
        RaiseEvent ButCLick(Me, e)

    End Sub

    Private Sub RC_Battery_Meter_MouseUp(ByVal sender As System.Object, ByVal e As MouseEventArgs) Handles Me.MouseUp
        RaiseEvent ButMouseUp(Me, e)
        Timer3.Enabled = True
    End Sub
    Private Sub Timer2_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer2.Tick
              If FlashOn = True Then
            FlashOn = False
        Else
            FlashOn = True
        End If
        RaiseEvent DoFlash(Me, FlashOn)

    End Sub

    ''' <summary>
    ''' Timer3 is never disabled here, so after the first release it stops Timer1 polling and
    ''' repaints every 200 ms instead. OnPaint reads the power status itself on each of those
    ''' repaints.
    ''' </summary>
    Private Sub Timer3_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer3.Tick
        Timer1.Enabled = False
        Invalidate()
        Refresh()
    End Sub

End Class
