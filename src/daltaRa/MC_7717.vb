Imports daltaRa.Common
Imports daltaRa.Data
Imports daltaRa.Common.Msg
Imports daltaRa.Commands

Public Module MC_7717

#Region "Declaration"
    Private Enum eHCDispType
        None = 0
        TurnOff = 1
        SetTemp = 2
    End Enum

    Private tempTimer As Timer

    ''' <summary>
    ''' This is set by CheckInit and by the Initialize button, and it gates the action buttons through
    ''' EnableManualControl.
    ''' </summary>
    Private init As Boolean = False
    Private but_7717_Init As but_ListButton = Nothing
    Private but_7717_1 As but_ListButton = Nothing
    Private but_7717_2 As but_ListButton = Nothing
    Private but_7717_3 As but_ListButton = Nothing
    Private lft As Integer = 0
    Private wdth As Integer = 0
    Private hght As Integer = 0
    Private Owner As Object = Nothing
    Private myParentForm As Form = Nothing

    ''' <summary>
    ''' This is the default value offered in the keypad when setting a rack temperature.
    ''' </summary>
    Private RackTemp As Single = 30
    ''' <summary>
    ''' A value of -1 means no set temperature is known. DisplayRackTemp shows a set temperature
    ''' only when this is above -1.
    ''' </summary>
    Private SetTemp As Single = -1
#End Region

#Region "Public Procedures"
    Public Sub ManualControls(ByVal myParent As Object, ByVal parentForm As Form)
        Dim mx As Integer
        Dim leftMargin As Integer
        Dim butWidth As Integer
        Dim butHeight As Integer
        Dim intCnt As Integer = 0
        Dim vStatus As Integer = 0
        Dim temp As String = String.Empty

        Owner = myParent
        myParentForm = parentForm

        Owner.Text = "Checking Vacuum Manifold status..."
        Owner.AuxText = ""
        init = CBool(CheckInit())

        If init Then
            intCnt = 0
            temp = String.Empty
            vStatus = -1
            ' Up to five status queries are made, 100 ms apart. The fifth failure throws.
            Do
                intCnt += 1
                vStatus = CInt(Accessories.AccessoryBase.AccCommand(New Object() {-1, -1, -1}, "Return_Status", "7717"))
                If vStatus > -1 Then Exit Do
                If intCnt > 4 Then
                    Throw New Exception(String.Format("FAILED TO CONNECT WITH THE VACUUM MANIFOLD"))
                End If
                System.Threading.Thread.Sleep(100)
            Loop

            ' Status 8 is treated as active temperature control and status 1 as off. Any other
            ' status leaves AuxText empty.
            If vStatus = 8 Then
                ' This makes up to five reads, 100 ms apart, until the parameter read returns text.
                ' A non-numeric reply leaves the loop without changing SetTemp.
                intCnt = 0
                Do
                    intCnt += 1
                    temp = CStr(Accessories.AccessoryBase.AccCommand(New Object() {0, 22, -1, -1, -1}, "Read_Write_Parameter", "7720"))
                    If temp <> String.Empty Then
                        If IsNumeric(temp) Then
                            ' The stored parameter is in hundredths of a degree, so a reply of
                            ' "2550" shows as 25.5 °C.
                            SetTemp = CSng(temp)
                            Owner.AuxText = String.Format("Rack temperature control set to: {0} °C", SetTemp / 100)
                        End If
                        Exit Do
                    End If
                    If intCnt >= 5 Then Exit Do
                    System.Threading.Thread.Sleep(100)
                Loop
                If temp = String.Empty Then
                    Throw New Exception(String.Format("FAILED TO READ THE HEATER-COOLER RACK TEMPERATURE"))
                End If
            ElseIf vStatus = 1 Then
                Owner.AuxText = "Rack temperatrure control is set to: OFF"
            End If
        End If

        Owner.Text = "Tempertaure Controller"

        ' The buttons are stacked vertically with a gap of mx between them. The first button sits
        ' at sn(70).
        mx = sn(15)
        leftMargin = sn(60)
        butWidth = CInt(Owner.width - leftMargin * 2)
        butHeight = sn(45)

        'create initialize button: 
        If but_7717_Init Is Nothing Then
            but_7717_Init = New but_ListButton
        End If
        With but_7717_Init
            .Parent = Owner
            .Height = butHeight
            Skin_1.Set_ListButton_New(but_7717_Init, but_ListButton.eStyle.Vars)
            .Top = sn(70)
            .Left = leftMargin
            .Width = butWidth
            .Text = "Initialize"
            .Tag = "INIT"
            .TextAlign = ContentAlignment.MiddleLeft
            .Visible = True
            .ColorFillSolid = System.Drawing.Color.Black
            AddHandler .ButCLick, AddressOf ButClick
        End With

        'create 7717_1 button: 
        If but_7717_1 Is Nothing Then
            but_7717_1 = New but_ListButton
        End If
        With but_7717_1
            .Parent = Owner
            .Height = butHeight
            Skin_1.Set_ListButton_New(but_7717_1, but_ListButton.eStyle.Vars)
            .Top = but_7717_Init.Top + but_7717_Init.Height + mx
            .Left = leftMargin
            .Width = butWidth
            .Text = "Reset temperature (°C)"
            .Tag = "TEMPSET"
            .AuxSpacePercent = 20
            .TextAlign = ContentAlignment.MiddleLeft
            .Visible = True
            ' The action buttons start disabled when the controller failed its status check.
            .Enabled = init
            .ColorFillSolid = System.Drawing.Color.Black
            AddHandler .ButCLick, AddressOf ButClick
        End With

        'create 7717_2 button: 
        If but_7717_2 Is Nothing Then
            but_7717_2 = New but_ListButton
        End If
        With but_7717_2
            .Parent = Owner
            .Height = butHeight
            Skin_1.Set_ListButton_New(but_7717_2, but_ListButton.eStyle.Vars)
            .Top = but_7717_1.Top + but_7717_1.Height + mx
            .Left = leftMargin
            .Width = butWidth
            .Text = "Fast Cool to Room Temperature"
            .Tag = "FASTCOOL"
            .TextAlign = ContentAlignment.MiddleLeft
            .AuxSpacePercent = 0
            .Visible = True
            .Enabled = init
            .ColorFillSolid = System.Drawing.Color.Black
            AddHandler .ButCLick, AddressOf ButClick
        End With

        'create 7717_3 button: 
        If but_7717_3 Is Nothing Then
            but_7717_3 = New but_ListButton
        End If
        With but_7717_3
            .Parent = Owner
            .Height = butHeight
            Skin_1.Set_ListButton_New(but_7717_3, but_ListButton.eStyle.Vars)
            .Top = but_7717_2.Top + but_7717_2.Height + mx
            .Left = leftMargin
            .Width = butWidth
            .Text = "Turn off temperature control"
            .Tag = "TURNOFF"
            .TextAlign = ContentAlignment.MiddleLeft
            .AuxSpacePercent = 0
            .Visible = True
            .Enabled = init
            .ColorFillSolid = System.Drawing.Color.Black
            AddHandler .ButCLick, AddressOf ButClick
        End With

    End Sub

    Private Function CheckInit() As Object
        Owner.Text = "Checking Status of Temperature Controller"
        ' In demo mode the controller counts as initialised so the buttons are enabled. Each
        ' action then shows the off-line message instead of sending commands.
        If Mode.IsDemo Then
            Return True
        Else
            Accessories.AccessoryBase.AccCommand(New Object() {-1, -1, -1, -1}, "SetPorts", "7720")
            Return CInt(Accessories.AccessoryBase.AccCommand(New Object() {-1, -1, -1}, "Return_Status", "7720")) > 0
        End If
    End Function

    ''' <summary>
    ''' Only the Init button is checked, because ManualControls always creates all four buttons
    ''' together.
    ''' </summary>
    Public Sub CloseManualControl()
        If Not IsNothing(but_7717_Init) Then
            but_7717_Init.Hide()
            but_7717_Init = Nothing
            but_7717_1.Hide()
            but_7717_1 = Nothing
            but_7717_2.Hide()
            but_7717_2 = Nothing
            but_7717_3.Hide()
            but_7717_3 = Nothing
        End If
    End Sub

    ''' <summary>
    ''' The Initialize button follows status; the other buttons are enabled only when status and
    ''' init are both True.
    ''' </summary>
    Public Sub EnableManualControl(ByVal status As Boolean)
        but_7717_Init.Enabled = status
        but_7717_1.Enabled = status And init
        but_7717_2.Enabled = status And init
        but_7717_3.Enabled = status And init
    End Sub
#End Region

#Region "Button Handlers"
    Private Sub ButClick(ByVal sender As but_ListButton, ByVal e As EventArgs)
        Dim temp As Integer = Nothing
        ' The buttons stay disabled while commands run, so a second click cannot start an
        ' overlapping command sequence.
        EnableManualControl(False)
        Dim demoMode As Object = False
        Dim actionPerformed As Boolean = False
        Dim intCnt As Integer = 0
        Dim dispType As eHCDispType

        ' The commands below run with tool "#0150" as both the task tool and the active tool.
        CommandBase.TaskTool = SysData.UofW.Tools.GetSingle("#0150", False)
        CommandBase.ActiveTool = CommandBase.TaskTool

        Select Case CStr(sender.Tag)
            Case "INIT"
                If Mode.IsDemo Then
                    demoMode = True
                Else
                    Owner.Auxtext = "Initializing the Heater Cooler"

                    ' CInt(True) is -1 in Visual Basic, so a successful Initialize gives input =
                    ' -1; only 0 counts as a failure.
                    Dim input As Integer = CInt(CInt(Accessories.AccessoryBase.AccCommand(New Object() {0, -1, -1, -1}, "Initialize", "7720")) > 0)
                    If input = 0 Then
                        FrmDialog.DisplayMessage("Error occurred when initialising the Probe Dispenser accessory", "OK", Nothing, "", -1, -1, True, False, False, "", Nothing, True, False, ContentAlignment.TopCenter)
                        FrmDialog.ShowDialog()
                        init = False
                    Else
                        init = True
                    End If

                    Owner.Auxtext = ""
                End If

            Case "TEMPSET"
                'track temperature set
                KB_Numeric.Display(AppGlobals.ActiveForm, but_7717_1, True, "Enter Rack Temperature", RackTemp.ToString, "3" + " - " + "70", "°C", EnumDataType.Numeric, Declarations.eEntryMode.FromBottom, False, "", "", -1, Nothing, False, Nothing)
                KB_Numeric.ShowDialog(AppGlobals.ActiveForm)
                ' An empty dialogMessage means the keypad was cancelled, so nothing is sent.
                If dialogMessage = "" Then
                    EnableManualControl(True)
                    Exit Sub
                End If

                If Mode.IsDemo Then
                    demoMode = True
                Else

                    ' The entry is sent in hundredths of a degree, so 25.5 becomes 2550. The
                    ' status line below divides by 100 again for display.
                    SetTemp = CSng(dialogMessage) * 100

                    'because even if no error is generated it is possible cooler/heater did not
                    'accept the set parameters (Vals could be outside the range)

                    Do
                        intCnt += 1
                        actionPerformed = CBool(Accessories.AccessoryBase.AccCommand(New Object() {SetTemp, 0, AccData.HeaterCooler.EnumEndMode.End_Temp, -1, -1, -1}, "Set_Isocratic_Temp", "7720"))
                        If actionPerformed Then actionPerformed = CBool(Accessories.AccessoryBase.AccCommand(New Object() {-1, -1, -1}, "Start", "7720"))
                    Loop While Not actionPerformed AndAlso intCnt < 5
                    If Not actionPerformed Then
                        EnableManualControl(True)
                        Throw New Exception(String.Format("FAILED TO SET THE HEATER-COOLER TEMPERATURE"))
                    End If

                    Owner.AuxText = String.Format("Rack temperature control set to: {0} °C", SetTemp / 100)

                    ' The old handler is detached first so that only the new timer updates the
                    ' status line.
                    If Not IsNothing(tempTimer) Then
                        RemoveHandler tempTimer.Tick, AddressOf DisplayRackTemp
                        tempTimer.Stop()
                        tempTimer.Dispose()
                        tempTimer = Nothing
                    End If
                    tempTimer = New Timer
                    With tempTimer
                        ' The rack temperature is polled every 5000 ms, that is every 5 seconds.
                        .Interval = 5000
                        AddHandler tempTimer.Tick, AddressOf DisplayRackTemp
                        .Start()
                    End With
                End If

            Case "FASTCOOL"
                'cool rack
                Dim temperature As Single = -1
                AccData.HeaterCooler.RoomTemp = -1
                Do
                    ' The room reading is scaled to hundredths to match the controller, so 21.5
                    ' becomes 2150.
                    temperature = Convert.ToSingle(Sampler.daltaRaSampler.Instance.GetHardware(Sampler.daltaRaSampler.EnumHardware.Temperature)) * 100
                    If temperature > -1 Then
                        AccData.HeaterCooler.RoomTemp = Convert.ToInt16(temperature)
                        temp = AccData.HeaterCooler.RoomTemp
                        Exit Do
                    Else
                        intCnt += 1
                        If intCnt > 3 Then
                            ' After four failed reads, room temperature falls back to 2200, which
                            ' is 22.00 °C.
                            AccData.HeaterCooler.RoomTemp = 2200
                            Exit Do
                        Else
                            ' An offset of 1000 is 10.00 °C in hundredths. Its direction depends
                            ' on whether RoomTemp is below CurrentTemp.
                            temp = AccData.HeaterCooler.RoomTemp
                            If AccData.HeaterCooler.RoomTemp < AccData.HeaterCooler.CurrentTemp Then
                                temp -= 1000
                            Else
                                temp += 1000
                            End If
                        End If
                    End If
                Loop
                intCnt = 0
                Do
                    intCnt += 1
                    actionPerformed = CBool(Accessories.AccessoryBase.AccCommand(New Object() {temp, 0, AccData.HeaterCooler.EnumEndMode.Stop_at_End_Temp, -1, -1, -1}, "Set_Isocratic_Temp", "7720"))
                    If actionPerformed Then actionPerformed = CBool(Accessories.AccessoryBase.AccCommand(New Object() {-1, -1, -1}, "Start", "7720"))
                    ' Clearing SetTemp stops the polled status line from showing a set temperature
                    ' while fast cooling.
                    SetTemp = -1
                Loop While Not actionPerformed AndAlso intCnt < 5
                If Not actionPerformed Then
                    EnableManualControl(True)
                    Throw New Exception(String.Format("FAILED TO SET THE HEATER-COOLER FAST-COOL TEMPERATURE"))
                End If
                Owner.AuxText = String.Format("Fast cooling to Room Temperature (approx {0} °C)", CDbl(AccData.HeaterCooler.RoomTemp) / 100)
                AccData.HeaterCooler.DisplayMode = AccData.HeaterCooler.EnumDisplayMode.Rack
                AccData.HeaterCooler.Temp1 = temp
                AccData.HeaterCooler.Temp2 = temp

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
                ' Abort is retried up to five times before an exception is raised.
                Do
                    intCnt += 1
                    actionPerformed = CBool(Accessories.AccessoryBase.AccCommand(New Object() {-1, -1, -1}, "Abort", "7720"))
                Loop While Not actionPerformed AndAlso intCnt < 5
                If Not actionPerformed Then
                    EnableManualControl(True)
                    Throw New Exception(String.Format("FAILED TO ShHUT DOWN THE HEATER-COOLER"))
                End If
                ' Polling stops once control is off, so the OFF text is not overwritten.
                If Not IsNothing(tempTimer) Then
                    RemoveHandler tempTimer.Tick, AddressOf DisplayRackTemp
                    tempTimer.Stop()
                    tempTimer = Nothing
                End If
                Owner.AuxText = "Rack temperatrure control is set to: OFF"
        End Select

        ' This message only appears for actions that set demoMode, which are Init and Temperature
        ' set.
        If demoMode Then
            FrmDialog.DisplayMessage("This function is not available in Off-Line mode", 1, Nothing, "", -1, -1, True, False, False, "", Nothing, True, False, ContentAlignment.TopCenter)
            FrmDialog.ShowDialog()
        End If
        EnableManualControl(True)
    End Sub

    ''' <summary>
    ''' This makes up to five status queries, 100 ms apart, on the calling thread.
    ''' </summary>
    Public Sub DisplayRackTemp(ByVal sender As Object, ByVal e As EventArgs)
        Dim intCnt As Integer = 0
        Dim vStatus As Integer = -1
        Dim temp As String = String.Empty
        Do
            intCnt += 1
            vStatus = CInt(Accessories.AccessoryBase.AccCommand(New Object() {-1, -1, -1}, "Return_Status", "7720"))
            If vStatus > -1 Then Exit Do
            If intCnt >= 5 Then Exit Do
            System.Threading.Thread.Sleep(100)
        Loop
        ' Status 1 means control is off, so the timer detaches and stops itself.
        If vStatus = 1 Then
            Owner.AuxText = "Rack temperatrure control is set to: OFF"
            RemoveHandler tempTimer.Tick, AddressOf DisplayRackTemp
            tempTimer.Stop()
            tempTimer = Nothing
        ElseIf vStatus = 8 Then
            ' The rack temperature comes back in hundredths, so "2537" is shown as 25.37 °C.
            temp = CStr(Accessories.AccessoryBase.AccCommand(New Object() {-1, -1, -1}, "Get_Rack_Temp", "7720"))
            If temp <> String.Empty Then
                If IsNumeric(temp) Then
                    If SetTemp > -1 Then
                        Owner.AuxText = String.Format("Rack temperature is {0:00.00} °C (Set Temp: {1} °C", CDbl(temp) / 100, SetTemp / 100)
                    Else
                        Owner.AuxText = String.Format("Rack temperature is {0:00.00} °C", CDbl(temp) / 100)
                    End If
                End If
            End If
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Returns True when Initialize gives a positive status for HCUnitID.
    ''' </summary>
    Private Function InitTempControler(ByVal HCUnitID As Integer) As Boolean
        Dim initStatus As Integer

        initStatus = CInt(Accessories.AccessoryBase.AccCommand(New Object() {HCUnitID, -1, -1, -1}, "Initialize", "7720"))
        Return initStatus > 0
    End Function

End Module
