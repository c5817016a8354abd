Imports daltaRa.common.funcs
Imports daltaRa.common.AppGlobals
Imports daltaRa.common.AccData
Imports daltaRa.Common
Imports daltaRa.Data

Imports daltaRa.Accessories.AccessoryBase
Imports daltaRa.Commands.CommandBase

''' <summary>
''' Operator controls for the 7720 heater-cooler. All state lives in module fields, so only one set
''' of these controls can be live at a time.
''' </summary>
Public Module MC_7720

#Region "Top Level Control"

    Private Enum eHCDispType
        None = 0
        TurnOff = 1
        SetTemp = 2
    End Enum
    ''' <summary>
    ''' Polls DisplayRackTemp every 5 s. TEMPSET and FASTCOOL replace it, while TURNOFF and a status
    ''' of 1 stop it.
    ''' </summary>
    Private tempTimer As Timer

#End Region

#Region "Class Main Variables"
    '----------------------------------------------------------------------------------------------
    ' BUILD CONTROLS - manual setting controls
    '----------------------------------------------------------------------------------------------
    Private init As Boolean = False
    Private but_7720_Init As but_ListButton = Nothing
    Private but_7720_1 As but_ListButton = Nothing
    Private but_7720_2 As but_ListButton = Nothing
    Private but_7720_3 As but_ListButton = Nothing

    Private lft As Integer = 0
    Private wdth As Integer = 0
    Private hght As Integer = 0

    ' form independant - localised this for ACTIVEFORM - need an application process such as stored procedure to restore it.
    Private Owner As Object = Nothing    ' the form onto which the buttons for control are displayed
    Private myParentForm As Form = Nothing
    ''' <summary>
    ''' Only used as the starting value offered on the temperature keypad.
    ''' </summary>
    Private RackTemp As Single = 30
    ''' <summary>
    ''' -1 means no set point is known, and DisplayRackTemp then shows the rack temperature alone.
    ''' </summary>
    Private SetTemp As Single = -1
    '----------------------------------------------------------------------------------------------
#End Region

    '-----------------------------------------------------------------------------------------------
    ' Heating Cooling Accessory - Initialize 
    '-----------------------------------------------------------------------------------------------
    Public Sub ManualControls(ByVal myParent As Object, ByVal parentForm As Form)

        Owner = myParent
        myParentForm = parentForm
        Owner.Text = "Checking Peltier Heater-Cooler status..."
        Owner.AuxText = ""

        ' ----------------------------------------------------------------------------------------------
        ' INITIALISE ACCESSORY ON DECKLOAD - actual initialising must be performed in sampler
        ' ----------------------------------------------------------------------------------------------
        init = CheckInit()
        ' The remaining buttons stay disabled unless the controller reports as initialised, so the
        ' status and set point are only read in that case.
        If init = True Then
            Dim cnt As Integer = 0
            Dim strReply As String = String.Empty
            Dim res As Integer = -1
            ' Up to 5 status reads, 100 ms apart. A reply of -1 or lower each time throws after
            ' the fifth read.
            Do
                cnt += 1
                res = CInt(AccCommand(HardwareCommand:="Return_Status", deviceID:="7720"))
                If res > -1 Then Exit Do
                If cnt >= 5 Then Throw New Exception(String.Format("FAILED TO READ THE HEATER-COOLER RACK TEMPERATURE"))
                System.Threading.Thread.Sleep(100)
            Loop

            ' Only status 8 (set point active) and 1 (off) change the text. Any other status
            ' leaves the aux text blank.
            If res = 8 Then             ' READ tHE HEATER-COOLER STATUS AND THER TEMPERATURE IF SET - status=5 IF NO PLATE AT SPINDLE, 13=temperature reached
                ' Parameter 22 is returned in hundredths of °C, e.g. "2500" gives 25 °C. A
                ' non-numeric reply leaves SetTemp unchanged but still ends the loop.
                cnt = 0
                Do
                    ' Get Rack Temperatue - Command 0022=Rack Temperature
                    strReply = AccCommand(HardwareCommand:="Read_Write_Parameter", deviceID:="7720", CmdId:=0, CmdParm:=22)
                    If Not strReply = String.Empty Then
                        If IsNumeric(strReply) Then
                            SetTemp = CSng(strReply)
                            Owner.AuxText = String.Format("Rack temperature control set to: {0} °C", SetTemp / 100)
                        End If
                        Exit Do
                    End If
                    cnt += 1
                    If cnt >= 5 Then Exit Do
                    System.Threading.Thread.Sleep(100)
                Loop
                If strReply = String.Empty Then Throw New Exception(String.Format("FAILED TO READ THE HEATER-COOLER RACK TEMPERATURE"))
            ElseIf res = 1 Then
                Owner.AuxText = "Rack temperatrure control is set to: OFF"
            End If
        End If

        ' ----------------------------------------------------------------------------------------------

        Owner.Text = "Tempertaure Controller"

        Dim sp As Integer = sn(15)
        Dim sh As Integer = sn(60)

        ' Leaves a margin of sh on both sides, so the buttons are centred in Owner.
        Dim w As Integer = (Owner.width - (sh * 2))
        Dim h As Integer = sn(45)

        '----------------------------------------------------------------------------------------------
        ' INIT ACCESSORY  BUTTON
        '----------------------------------------------------------------------------------------------
        If but_7720_Init Is Nothing Then
            but_7720_Init = New but_ListButton
        End If
        With but_7720_Init
            .Parent = Owner
            .Height = h
            Skin_1.Set_ListButton_New(but_7720_Init)
            .Top = sn(70)
            .Left = sh
            .Width = w
            .Text = "Initialize"
            .Tag = "INIT"

            .TextAlign = ContentAlignment.MiddleLeft
            .Visible = True
            .ColorFillSolid = Color.Black

            AddHandler .ButCLick, AddressOf ButClick
        End With

        '----------------------------------------------------------------------------------------------
        ' SET PELTIER CONTROL TEMPERATURE  BUTTON
        '----------------------------------------------------------------------------------------------
        If but_7720_1 Is Nothing Then
            but_7720_1 = New but_ListButton
        End If
        With but_7720_1
            .Parent = Owner
            .Height = h
            Skin_1.Set_ListButton_New(but_7720_1)
            ' Each button sits sp below the one above it, so the order of these blocks fixes the
            ' stacking order.
            .Top = but_7720_Init.Top + but_7720_Init.Height + sp
            .Left = sh
            .Width = w
            .Text = "Reset temperature (°C)"
            .Tag = "TEMPSET"
            .AuxSpacePercent = 20
            .TextAlign = ContentAlignment.MiddleLeft

            .Visible = True
            ' Only the Initialize button is usable before the controller reports as initialised.
            .Enabled = init
            .ColorFillSolid = Color.Black

            AddHandler .ButCLick, AddressOf ButClick
        End With

        '----------------------------------------------------------------------------------------------
        ' FORCE PELTIER TO A FAST COOL TO ROOING TEMPERATURE TO SUBSEQUENT REDUCE BLOCK TEMPERATURE
        '----------------------------------------------------------------------------------------------
        If but_7720_2 Is Nothing Then
            but_7720_2 = New but_ListButton
        End If
        With but_7720_2
            .Parent = Owner
            .Height = h
            Skin_1.Set_ListButton_New(but_7720_2)
            .Top = but_7720_1.Top + but_7720_1.Height + sp
            .Left = sh
            .Width = w
            .Text = "Fast Cool to Room Temperature"
            .Tag = "FASTCOOL"

            .TextAlign = ContentAlignment.MiddleLeft
            .AuxSpacePercent = 0

            .Visible = True
            .Enabled = init
            .ColorFillSolid = Color.Black

            AddHandler .ButCLick, AddressOf ButClick
        End With

        '----------------------------------------------------------------------------------------------
        ' TURN OFF PELTIER
        '----------------------------------------------------------------------------------------------
        If but_7720_3 Is Nothing Then
            but_7720_3 = New but_ListButton
        End If
        With but_7720_3
            .Parent = Owner
            .Height = h
            Skin_1.Set_ListButton_New(but_7720_3)
            .Top = but_7720_2.Top + but_7720_2.Height + sp
            .Left = sh
            .Width = w
            .Text = "Turn off temperature control"
            .Tag = "TURNOFF"

            .TextAlign = ContentAlignment.MiddleLeft
            .AuxSpacePercent = 0

            .Visible = True
            .Enabled = init
            .ColorFillSolid = Color.Black


            AddHandler .ButCLick, AddressOf ButClick
        End With

    End Sub

    '=============================================================================================================
    '                                           Manual Setting Controls - 7720 Temperature Controllers
    '=============================================================================================================
    '
    '--------------------------------------------------------------------------------------------------------------
    ' Checking initialisation status of the temperature controller
    '--------------------------------------------------------------------------------------------------------------
    '
    Private Function CheckInit()
        Owner.Text = "Checking Status of Temperature Controller"
        ' In demo mode the status is never queried, and the controller counts as initialised.
        If Mode.IsDemo Then Return True ' DEMO MODE - STATUS SIMULATED 

        ' The ports are set before the status query. A status of 0 or lower counts as not
        ' initialised.
        AccCommand(-1, -1, -1, "SetPorts", "7720")
        Dim res As Integer = CInt(AccCommand(-1, -1, -1, "Return_Status", "7720"))
        Return res > 0
    End Function
    Public Sub CloseManualControl()

        ' Only the Initialize button is tested, because ManualControls always creates all four
        ' together. Clearing them makes the next ManualControls build new ones.
        If Not IsNothing(but_7720_Init) Then
            but_7720_Init.Hide()
            RemoveHandler but_7720_Init.ButCLick, AddressOf ButClick
            but_7720_Init.Dispose()
            but_7720_Init = Nothing

            but_7720_1.Hide()
            RemoveHandler but_7720_1.ButCLick, AddressOf ButClick
            but_7720_1.Dispose()
            but_7720_1 = Nothing

            but_7720_2.Hide()
            RemoveHandler but_7720_2.ButCLick, AddressOf ButClick
            but_7720_2.Dispose()
            but_7720_2 = Nothing

            but_7720_3.Hide()
            RemoveHandler but_7720_3.ButCLick, AddressOf ButClick
            but_7720_3.Dispose()
            but_7720_3 = Nothing

        End If

    End Sub

    '-----------------------------------------------------------------------------------------------
    ' Enable Manual control commands
    '-----------------------------------------------------------------------------------------------
    Public Sub EnableManualControl(ByVal status As Boolean)
        ' Requires ManualControls to have run first. The other buttons are enabled only when both
        ' status and init are True; Initialize follows status alone.
        but_7720_Init.Enabled = status
        but_7720_1.Enabled = status And init
        but_7720_2.Enabled = status And init
        but_7720_3.Enabled = status And init
    End Sub

    '-----------------------------------------------------------------------------------------------
    ' But ButClick Event handler
    '-----------------------------------------------------------------------------------------------
    Private Sub ButClick(ByVal sender As but_ListButton, ByVal e As EventArgs)

        Dim colSettletemp As Integer

        ' The buttons are disabled while a command runs. They are re-enabled on keypad cancel,
        ' before a failure is thrown and at the end.
        EnableManualControl(False)
        Dim offline As Object = False
        Dim cmd As Boolean = False
        Dim cnt As Integer = 0

        TaskTool = SysData.UofW.Tools.GetSingle("#0150", False)
        ActiveTool = TaskTool
        Select Case CStr(sender.Tag)

            '--------------------------------------------------------------------------------------------------------------
            ' Initialising the HeaterCooler Unit and the gripper attached to the end of it
            '--------------------------------------------------------------------------------------------------------------
            Case "INIT"

                If Mode.IsDemo Then
                    offline = True
                Else
                    Owner.Auxtext = "Initializing the Heater Cooler"
                    Dim result As Integer = CInt(AccCommand(0, HardwareCommand:="Initialize", deviceID:="7720")) > 0
                    If result = False Then
                        FrmDialog.DisplayMessage("Error occurred when initialising the Probe Dispenser accessory", "OK", Nothing, "", -1, -1, True, False, False, "", Nothing, True, False, ContentAlignment.TopCenter)
                        FrmDialog.ShowDialog()
                        init = False
                    Else
                        init = True
                    End If
                    Owner.Auxtext = ""

                End If

                '---------------------------------------------------------------------------------------------------------------
                ' Reset Deck Temperature of the Deck from Deck GUI rather than from Root menu
                ' This then updates FromControlTemp.
                '---------------------------------------------------------------------------------------------------------------
            Case "TEMPSET"
                '
                ' USE keypad to enter deck temperature 
                '
                KB_Numeric.Display(ActiveForm, but_7720_1, True, "Enter Rack Temperature", RackTemp.ToString, "3 - 70", "°C", EnumDataType.SngDat, Declarations.eEntryMode.FromBottom, False, "", "", -1, Nothing, False, Nothing)
                KB_Numeric.ShowDialog(ActiveForm)
                If dialogMessage = "" Then     ' user cancel
                    EnableManualControl(True)
                    Exit Sub
                End If

                If Mode.IsDemo Then
                    offline = True
                Else
                    ' Converted to hundredths of °C for the controller, e.g. 25.5 becomes 2550.
                    SetTemp = CSng(dialogMessage) * 100

                    ' set rack control temperature
                    Do
                        cnt += 1
                        cmd = AccCommand(SetTemp, 0, EnumEndMode.closeLoop, HardwareCommand:="Set_Isocratic_Temp", deviceID:="7720")
                        If cmd = True Then cmd = AccCommand(HardwareCommand:="Start", deviceID:="7720")
                    Loop While cmd = False AndAlso cnt < 5
                    If cmd = False Then
                        EnableManualControl(True)
                        Throw New Exception(String.Format("FAILED TO SET THE HEATER-COOLER TEMPERATURE"))
                    End If

                    Owner.AuxText = String.Format("Rack temperature control set to: {0} °C", SetTemp / 100)

                    ' The old handler is detached before the timer is replaced, so only one
                    ' DisplayRackTemp poll is attached.
                    If Not IsNothing(tempTimer) Then
                        RemoveHandler tempTimer.Tick, AddressOf DisplayRackTemp
                        tempTimer.Stop()
                        tempTimer.Dispose()
                        tempTimer = Nothing
                    End If
                    tempTimer = New Timer
                    With tempTimer
                        .Interval = 5000
                        AddHandler tempTimer.Tick, AddressOf DisplayRackTemp
                        .Start()
                    End With
                End If

                '---------------------------------------------------------------------------------------------------------------
                ' This routine fast cools the rack down.
                '---------------------------------------------------------------------------------------------------------------
            Case "FASTCOOL"          ' turns the system on at room temperature
                Dim deckTemp As Single = -1
                RoomTemp = -1
                Do
                    ' Setting the Room Temperature - Attempts to read the backplate temperature which used as room temperature 
                    deckTemp = Convert.ToSingle(Sampler.daltaRaSampler.Instance.GetHardware(Sampler.daltaRaSampler.EnumHardware.BlockTemp)) * 100
                    If deckTemp > -1 Then
                        RoomTemp = Convert.ToInt16(deckTemp)
                        Exit Do
                    End If

                    ' Up to 4 reads with no delay between them. After that, 2200 (22.00 °C) is
                    ' used as the room temperature.
                    cnt += 1
                    If cnt > 3 Then
                        RoomTemp = 2200
                        Exit Do
                    End If

                Loop
                ' The target overshoots room temperature by 10 °C (1000) in the direction of
                ' travel. For example, room 2200 gives 1200 when cooling or 3200 when heating.
                colSettletemp = RoomTemp
                If RoomTemp < CurrentTemp Then
                    colSettletemp -= 1000
                Else
                    colSettletemp += 1000
                End If
                ' The counter is reset here because the room-temperature loop above reuses it.
                cnt = 0

                ' set rack control temperature
                Do
                    cnt += 1
                    ' This uses open-loop end mode, whereas TEMPSET uses closed loop.
                    cmd = AccCommand(colSettletemp, 0, EnumEndMode.openLoop, HardwareCommand:="Set_Isocratic_Temp", deviceID:="7720")
                    If cmd = True Then cmd = AccCommand(HardwareCommand:="Start", deviceID:="7720")
                    ' Clearing SetTemp means the poll shows no set point during fast-cool.
                    SetTemp = -1
                Loop While cmd = False AndAlso cnt < 5
                If cmd = False Then
                    EnableManualControl(True)
                    Throw New Exception(String.Format("FAILED TO SET THE HEATER-COOLER FAST-COOL TEMPERATURE"))
                End If

                ' The text shows the room temperature, not the overshoot target actually sent.
                Owner.AuxText = String.Format("Fast cooling to Room Temperature (approx {0} °C)", RoomTemp / 100)

                HeaterCooler.DisplayMode = EnumDisplayMode.FastCool

                HeaterCooler.Temp1 = colSettletemp
                HeaterCooler.Temp2 = colSettletemp

                If Not IsNothing(tempTimer) Then
                    RemoveHandler tempTimer.Tick, AddressOf DisplayRackTemp
                    tempTimer.Stop()
                    tempTimer.Dispose()
                    tempTimer = Nothing
                End If
                tempTimer = New Timer
                With tempTimer
                    .Interval = 5000
                    AddHandler tempTimer.Tick, AddressOf DisplayRackTemp
                    .Start()
                End With

            Case "TURNOFF"
                ' turn off the peltier heater-cooler
                Do
                    cnt += 1
                    cmd = AccCommand(HardwareCommand:="Abort", deviceID:="7720")
                Loop While cmd = False AndAlso cnt < 5
                If cmd = False Then
                    EnableManualControl(True)
                    Throw New Exception(String.Format("FAILED TO ShHUT DOWN THE HEATER-COOLER"))
                End If
                ' turn off access of the current rack temperature
                If Not IsNothing(tempTimer) Then
                    RemoveHandler tempTimer.Tick, AddressOf DisplayRackTemp
                    ' The timer is stopped so no further status polls reach the controller once it
                    ' is off.
                    tempTimer.Stop()
                    tempTimer = Nothing
                End If
                Owner.AuxText = "Rack temperatrure control is set to: OFF"
        End Select

        ' Only the demo branches of INIT and TEMPSET set this flag.
        If offline Then
            FrmDialog.DisplayMessage("This function is not available in Off-Line mode", 1, Nothing, "", -1, -1, True, False, False, "", Nothing, True, False, ContentAlignment.TopCenter)
            FrmDialog.ShowDialog()
        End If
        EnableManualControl(True)

    End Sub

    ''' <summary>
    ''' Tick handler for tempTimer. Forms timer ticks run on the UI thread, so the retry sleeps
    ''' below pause the form for up to 400 ms.
    ''' </summary>
    Public Sub DisplayRackTemp(ByVal sender As Object, ByVal e As System.EventArgs)

        Dim cnt As Integer = 0
        Dim res As Integer = -1
        Do
            cnt += 1
            res = CInt(AccCommand(HardwareCommand:="Return_Status", deviceID:="7720"))
            If res > -1 Then Exit Do
            ' After 5 failed reads this gives up silently. res stays -1, and neither the text nor
            ' the timer changes.
            If cnt >= 5 Then Exit Do
            System.Threading.Thread.Sleep(100)
        Loop

        ' Status 1 means the controller is off, so the timer stops itself.
        If res = 1 Then
            Owner.AuxText = "Rack temperatrure control is set to: OFF"
            RemoveHandler tempTimer.Tick, AddressOf DisplayRackTemp
            tempTimer.Stop()
            tempTimer = Nothing
        ElseIf res = 8 Then             ' READ tHE HEATER-COOLER STATUS AND THER TEMPERATURE IF SET - status=5 IF NO PLATE AT SPINDLE, 13=temperature reached
            Dim strReply As String = String.Empty

            ' Get Rack Temperature
            strReply = AccCommand(HardwareCommand:="Get_Rack_Temp", deviceID:="7720")
            If Not strReply = String.Empty Then
                If IsNumeric(strReply) Then
                    If SetTemp > -1 Then
                        ' The reply is in hundredths of °C, e.g. "2537" is shown as 25.37 °C.
                        Owner.AuxText = String.Format("Rack temperature is {0:00.00} °C (Set Temp: {1} °C)", CDbl(strReply) / 100, SetTemp / 100)
                    Else
                        Owner.AuxText = String.Format("Rack temperature is {0:00.00} °C", CDbl(strReply) / 100)
                    End If
                End If
            End If
        End If

    End Sub

    '-----------------------------------------------------------------------------------------------
    ' Heating Cooling Accessory - Initialize 
    '-----------------------------------------------------------------------------------------------
    Private Function InitTempControler(ByVal HCUnitID As Integer) As Boolean

        Dim res As Integer = CInt(AccCommand(HCUnitID, HardwareCommand:="Initialize", deviceID:="7720"))
        Return res > 0

    End Function

End Module
