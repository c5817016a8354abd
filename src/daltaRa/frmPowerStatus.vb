Imports daltaRa.Sampler
Imports daltaRa.Data


Public Class frmPowerStatus
    Dim Include_GetVoltage As Boolean = False
    ''' <summary>
    ''' These values are read when the form is created and read again on each UpdatePowerStatus
    ''' call.
    ''' </summary>
    Dim power As PowerReading = PowerReading.Read()
    Dim status As PowerLineStatus = power.PowerLineStatus
    Dim percent As Single = power.BatteryLifePercent
    Dim charging As PowerLineStatus = power.PowerLineStatus


    Private Sub frmPowerStatus_Deactivate(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Deactivate

    End Sub

    ''' <summary>
    ''' Stopping the timer here keeps ticks from updating controls after the dialog has closed.
    ''' </summary>
    Private Sub frmPowerStatus_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Closed
        BaseForm.but_bat_new.HLState = False
        Timer1.Enabled = False
    End Sub

    Private Sub frmPowerStatus_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Disposed

    End Sub

    Private Sub frmPowerStatus_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Visible = False


        ' Set Style
        SetStyle(ControlStyles.DoubleBuffer, True)
        SetStyle(ControlStyles.AllPaintingInWmPaint, False)
        SetStyle(ControlStyles.UserPaint, True)
        SetStyle(ControlStyles.SupportsTransparentBackColor, True)

        ' DrawDisplay sizes the panels from this width. The height is only a starting value,
        ' because DrawDisplay shrinks the form to fit its contents.
        Width = 500
        Height = 600
        CenterToScreen()
        ' The form is built while hidden and at zero opacity, so the fade-in is the first thing
        ' shown.
        Me.Opacity = 0
        Me.BackColor = Color.LimeGreen
        ' Any part of the form not covered by the panel becomes see-through.
        Me.TransparencyKey = Me.BackColor

        DrawDisplay()

        Visible = True
        Transition.fade_in(Me, 4)
        Timer1.Enabled = True
        Timer1.Interval = 1000
    End Sub

    Private Sub DrawDisplay()

        Dim defaultSpace As Integer = sn(15)

        'main container
        Dim pnl As New pnl_SimplePanel
        With pnl
            .Parent = Me
            Skin_1.Set_Dialog_New(pnl)
            .Left = 0
            .Top = 0
            .Width = Me.Width - (.Left * 2)
            .Height = sn(400)
            .TextAlign = ContentAlignment.TopCenter
            .TextMargin = New Padding(0, sn(10), 0, 0)
            .Text = "Power Status"
        End With

        pnlTablet = New but_Button
        With pnlTablet
            .Parent = pnl
            Button_Settings.Set_SimplePanel(pnlTablet)
            .Left = sn(10)
            .Top = sn(30)
            .Corners.All = sn(10)
            .Width = Me.Width - (.Left * 2)
            .Height = sn(400)
            .TextAlign = ContentAlignment.TopCenter
            .TextMargin = New Padding(0, sn(10), 0, 0)
            .Text = "Control Tablet"
            .ColorFillSolid = Color.Transparent
        End With

        Dim space As Integer = sn(10)
        ' This is a percentage for AuxSpacePercent, not a pixel size, so it is not scaled.
        Dim auxSpace As Integer = 37
        pnlTabletPower = New List_Button
        With pnlTabletPower
            .Parent = pnlTablet
            Button_Settings.Set_SimpleListPanelforList_Button(pnlTabletPower)
            .Style = List_Button.eStyle.Vars
            .Font = eFont.Font("Calibri", sn(10), FontStyle.Regular)
            .AuxFont = eFont.Font("Calibri", sn(10), FontStyle.Bold)
            .AuxForeColor = Color.White
            .Top = sn(45)
            .Left = defaultSpace
            .Width = pnlTablet.Width - (.Left * 2)
            .Height = sn(30)
            .TextAlign = ContentAlignment.MiddleLeft
            .AuxTextAlign = ContentAlignment.MiddleLeft
            .BorderShow = False
            .Text = "Current Power Source"
            .AuxText = "Retrieving..."
            .AuxSpacePercent = auxSpace
        End With

        'power remaining
        pnlTabletPowerRem = New List_Button
        With pnlTabletPowerRem
            .Parent = pnlTablet
            Button_Settings.Set_SimpleListPanelforList_Button(pnlTabletPowerRem)
            .Style = List_Button.eStyle.Vars
            .Font = eFont.Font("Calibri", sn(10), FontStyle.Regular)
            .AuxFont = eFont.Font("Calibri", sn(10), FontStyle.Bold)
            .AuxForeColor = Color.White
            .Top = pnlTabletPower.Top + pnlTabletPower.Height + space
            .Left = defaultSpace
            .Width = pnlTablet.Width - (.Left * 2)
            .TextAlign = ContentAlignment.MiddleLeft
            .AuxTextAlign = ContentAlignment.MiddleLeft
            .Height = sn(30)
            .BorderShow = False
            .Text = "Total battery power remaining"
            .AuxText = "Retrieving..."
            .AuxSpacePercent = auxSpace
        End With

        'set size of container to be snug
        pnlTablet.Height = pnlTabletPowerRem.Top + pnlTabletPowerRem.Height + space

        '-----------------------------
        pnlDaltara = New but_Button
        With pnlDaltara
            .Parent = pnl
            Button_Settings.Set_SimplePanel(pnlDaltara)
            .Left = sn(10)
            .Top = pnlTablet.Top + pnlTablet.Height + sn(10)
            .Corners.All = sn(10)
            .Width = Me.Width - (.Left * 2)
            .Height = sn(400)
            .TextAlign = ContentAlignment.TopCenter
            .TextMargin = New Padding(0, sn(10), 0, 0)
            .Text = "daltaRa WorkStation"
            .ColorFillSolid = Color.Transparent
        End With

        pnlDaltaraPowerSource = New List_Button
        With pnlDaltaraPowerSource
            .Parent = pnlDaltara
            Button_Settings.Set_SimpleListPanelforList_Button(pnlDaltaraPowerSource)
            .Style = List_Button.eStyle.Vars
            .Font = eFont.Font("Calibri", sn(10), FontStyle.Regular)
            .AuxFont = eFont.Font("Calibri", sn(10), FontStyle.Bold)
            .AuxForeColor = Color.White
            .Top = sn(45)
            .Left = defaultSpace
            ' pnlTablet and pnlDaltara both take the form width less twice the same margin, so
            ' the rows line up across both groups.
            .Width = pnlTablet.Width - (.Left * 2)
            .TextAlign = ContentAlignment.MiddleLeft
            .AuxTextAlign = ContentAlignment.MiddleLeft
            .Height = sn(30)
            .BorderShow = False
            .Text = "daltaRa power source"
            .AuxText = "Retrieving..."
            .AuxSpacePercent = auxSpace
        End With

        pnlDaltaraBatteryVolts = New List_Button
        With pnlDaltaraBatteryVolts
            .Parent = pnlDaltara
            Button_Settings.Set_SimpleListPanelforList_Button(pnlDaltaraBatteryVolts)
            .Style = List_Button.eStyle.Vars
            .Font = eFont.Font("Calibri", sn(10), FontStyle.Regular)
            .AuxFont = eFont.Font("Calibri", sn(10), FontStyle.Bold)
            .AuxForeColor = Color.White
            .Top = pnlDaltaraPowerSource.Top + pnlDaltaraPowerSource.Height + space
            .Left = defaultSpace
            .Width = pnlTablet.Width - (.Left * 2)
            .TextAlign = ContentAlignment.MiddleLeft
            .AuxTextAlign = ContentAlignment.MiddleLeft
            .Height = sn(30)
            .BorderShow = False
            .Text = "daltaRa back-up battery voltage"
            .AuxText = "Retrieving..."
            .AuxSpacePercent = auxSpace
        End With

        pnlDaltara.Height = pnlDaltaraBatteryVolts.Top + pnlDaltaraBatteryVolts.Height + space

        '----------------------
        Dim btnClose As New but_SimpleButton
        With btnClose
            .Parent = pnl
            .Height = sn(30)
            Skin_1.Set_FunctionButton_New(btnClose, -1)
            .Top = pnlDaltara.Top + pnlDaltara.Height + sn(5)
            .Width = sn(100)
            .Left = pnlDaltara.Left + pnlDaltara.Width - .Width - sn(10)
            .Text = "Close"
            AddHandler .ButMouseUp, AddressOf CloseMsg
        End With

        ' The panel and form end 10 units below the Close button, replacing the height set in
        ' Load.
        pnl.Height = btnClose.Top + btnClose.Height + sn(10)
        Me.Height = pnl.Height
        pnl.Refresh()

    End Sub

    ''' <summary>
    ''' Only the listed states count as not running. Any other state, including new ones, makes
    ''' UpdatePowerStatus skip the device queries.
    ''' </summary>
    Private Function RunningWorkflow() As Boolean
        Select Case Commands.CommandBase.RunState
            Case Common.EnumRunState.Error_Pause, Common.EnumRunState.Stopped, Common.EnumRunState.Aborted, Common.EnumRunState.Complete, Common.EnumRunState.Idle, Common.EnumRunState.StartUpPrep
                Return False
            Case Else
                Return True
        End Select
    End Function

    Private Sub UpdatePowerStatus()
        Dim daltaRaIsConnected As Boolean = True
        Dim daltaRaSource As daltaRaSampler.PowerType
        ' A failed connect attempt leaves both workstation rows unchanged; only the tablet rows
        ' update.
        If Not daltaRaSampler.Instance.IsConnected Then
            Dim rtn = RunCommands.ConnectToDaltara(True, False, False, True, True, True)
            If rtn <> CommandResult.Success Then
                daltaRaIsConnected = False
            End If
        End If

        If daltaRaIsConnected Then
            Dim daltaRaLastKnownSource As daltaRaSampler.PowerType = 0
            ' While busy, the device is not queried, so daltaRaLastKnownSource stays 0.
            If RunCommands.GettingStatus Or RunningWorkflow() Then 'or is in a prep routine
                daltaRaSampler.Instance.ReturnVoltage = 1 'dont return voltage
            Else
                ' A failed voltage read is ignored, and the row shows whatever batteryVoltage
                ' already holds.
                Try
                    daltaRaSampler.Instance.GetBatteryVoltage()
                Catch ex As Exception
                End Try
                daltaRaLastKnownSource = daltaRaSampler.Instance.GetPowerSource()
            End If

            daltaRaSource = CInt(IIf(daltaRaSampler.Instance.onPower, daltaRaSampler.PowerType.power, daltaRaSampler.PowerType.battery))

            ' If the connection dropped during the queries, the polled source is used instead; 0
            ' gives "Not Available".
            If Not daltaRaSampler.Instance.IsConnected Then
                daltaRaSource = daltaRaLastKnownSource
            End If

            Dim charging As String = ""
            If daltaRaSource = 0 Then
                pnlDaltaraPowerSource.AuxText = "Not Available"
            ElseIf daltaRaSource = daltaRaSampler.PowerType.power Then
                pnlDaltaraPowerSource.AuxText = "DC Mains power"
                ' Only on mains power is "(charging)" added to the voltage text.
                charging = "(charging)"
            ElseIf daltaRaSource = daltaRaSampler.PowerType.battery Then
                pnlDaltaraPowerSource.AuxText = "Back-up battery"
            Else
                pnlDaltaraPowerSource.AuxText = "Not Available"
            End If

            ' A voltage of exactly 0 is treated as no reading.
            If daltaRaSampler.Instance.batteryVoltage = 0 Then
                pnlDaltaraBatteryVolts.AuxText = "Not Available"
            Else
                ' For example, 12.34 on mains power shows "12.3  (charging)".
                pnlDaltaraBatteryVolts.AuxText = String.Format("{0:0.0}  {1}", daltaRaSampler.Instance.batteryVoltage, charging)
            End If

        End If

        power = PowerReading.Read()
        Me.status = power.PowerLineStatus
        Me.percent = power.BatteryLifePercent
        Me.charging = power.PowerLineStatus

        ' Here `charging` is the PowerLineStatus field, because the string declared above is only
        ' in scope inside the If block.
        If charging = PowerLineStatus.Offline Then
            pnlTabletPower.AuxText = "Batteries"
            ' percent runs from 0 to 1, so 0.853 shows as "85.3%".
            pnlTabletPowerRem.AuxText = String.Format("{0:0.0}%", percent * 100)
        Else
            pnlTabletPower.AuxText = "AC Power"
            ' At a full battery the text shows "100%" with no decimal and no "(charging)".
            If percent = 1 Then
                pnlTabletPowerRem.AuxText = String.Format("{0:0}%", percent * 100)
            Else
                pnlTabletPowerRem.AuxText = String.Format("{0:0.0}%  (charging)", percent * 100)
            End If
        End If

    End Sub

    ''' <summary>
    ''' The timer runs on the UI thread every second, so reconnects are limited to one attempt per
    ''' tick. Exceptions are swallowed to keep the timer running, and Finally restores the limit of
    ''' 100 even when the update throws.
    ''' </summary>
    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        Try
            daltaRa.Common.AppGlobals.maxReconnectAttempts = 1
            UpdatePowerStatus()
        Catch ex As Exception
        Finally
            daltaRa.Common.AppGlobals.maxReconnectAttempts = 100
        End Try
    End Sub

    ' Private declarations for button
    Private pnlTablet As but_Button
    Private pnlDaltara As but_Button

    Private pnlTabletPower As List_Button
    Private pnlTabletPowerRem As List_Button
    Private pnlTabletTimeRem As List_Button
    Public pnlDaltaraPowerSource As List_Button
    Public pnlDaltaraBatteryVolts As List_Button

    ''' <summary>
    ''' Closing here raises Closed, which stops the timer and clears the button highlight.
    ''' </summary>
    Private Sub CloseMsg(ByVal sender As Object, ByVal e As System.EventArgs)
        Close()
    End Sub

    Private Sub lblTimeText_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub

    Private Sub lblPower_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub

    Private Sub LblTime_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub

    Private Sub Label1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub

    Private Sub Label4_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub
End Class
